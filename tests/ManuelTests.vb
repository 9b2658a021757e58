Imports Femto

' Job 4: manual transcription. Dice clicked on the top bar, checkers dragged on the board, the
' turn validated by a click on the board's dice: the moves are in the list and in the match files.
Public Class ManuelTests

    <Fact>
    Public Sub UnTourSaisiALaSourisEstInscritDansLaListeEtLeMat()
        Dim dossier = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dossier)
        Dim f As frmMatch = Nothing
        FenetreMatchManuel.FenetresAnnulees(Sub() f = FenetreMatchManuel.Demarrer())
        Try
            FenetreMatchManuel.NouveauMatchManuel(f, Path.Combine(dossier, "Essai.mat"))
            ' Opening roll: White 3, Black 1, so White plays 31.
            FenetreMatchManuel.CliquerDeDuHaut(f, 3)
            FenetreMatchManuel.CliquerDeDuHaut(f, 1)
            FenetreMatchManuel.Glisser(f, 8, 5)
            FenetreMatchManuel.Glisser(f, 6, 5)
            FenetreMatchManuel.CliquerDesDuPlateau(f)
            FenetreMatchManuel.CliquerDeDuHaut(f, 6)
            FenetreMatchManuel.CliquerDeDuHaut(f, 4)
            FenetreMatchManuel.Glisser(f, 1, 7)
            FenetreMatchManuel.Glisser(f, 12, 16)
            FenetreMatchManuel.CliquerDesDuPlateau(f)

            Dim ligne = CType(FenetreMatchManuel.Lire(f, "lvMoves"), ListView).Items(0)
            Assert.Equal("31: 8/5 6/5", ligne.SubItems(2).Text)
            Assert.Equal("64: 24/18 13/9", ligne.SubItems(3).Text)
            Dim fichierMat = CStr(FenetreMatchManuel.Lire(f, "_saveFileName"))
            Assert.Matches("(?m)^  1\) 31: 8/5 6/5 {27}64: 24/18 13/9\r?$", File.ReadAllText(fichierMat))
            Dim xgid = File.ReadAllLines(Path.ChangeExtension(fichierMat, ".xgid"))
            Assert.Equal(2, xgid.Count(Function(l) l.StartsWith("    avant le coup : XGID=")))
        Finally
            f.Close()
        End Try
    End Sub

End Class
