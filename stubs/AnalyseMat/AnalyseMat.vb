' Stand-in of the analysis program (eXtreme Gammon) that Femto starts to open a match: the .mat
' editor's "Enregistrer et ouvrir dans XG" and the end of a match (src/frmMatch.MatFileEditor.vb,
' OuvrirMatDansXG / LancerXG) run the program the profile names in CheminExecutableXG, with the
' .mat's full path, quoted, as its only argument. This one opens nothing: it adds the path it was
' given as a line of Ouvertures.txt beside itself, then ends.
' For tries: dotnet build stubs/AnalyseMat/AnalyseMat.vbproj, then set the profile's
' "CheminExecutableXG" to the full path of stubs/AnalyseMat/bin/Debug/net48/AnalyseMat.exe.
Public Module AnalyseMat

    Public Sub Main(args As String())
        File.AppendAllText(Path.Combine(AppContext.BaseDirectory, "Ouvertures.txt"), String.Join(" ", args) & Environment.NewLine)
    End Sub

End Module
