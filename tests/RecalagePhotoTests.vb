Imports Femto

' The recalage's photo (Repartir de la position du plateau): the position read on it is the one
' proposed on the board.
Public Class RecalagePhotoTests

    <Fact>
    Public Sub LaPhotoDuRecalageProposeLaPositionVue()
        ' After White's 31, the dice still on the board.
        Const Position As String = "-b---BD-B---eE---c-e----B-"
        Dim fichier = Path.Combine(Path.GetTempPath(), "femto-recalage.png")
        Dim profil = PhotosPlateau.ProfilPourPhoto()
        ' Saving the profile where the program looks for it makes the window read the warp with
        ' the same zones and colours the photo was drawn with.
        profil.SaveModel(CalibrationProfileStore.GetCurrentProfilePath())
        ' The file holds the straightened board (dice 3 and 1, cube drawn as 64), not the raw
        ' photo, so the recalage reads it without a second warp.
        Using photo = PhotosPlateau.DessinerPhoto(Position, 3, 1, videau:=1), warp = New WarpEngine().CorrectPerspective(photo, profil)
            warp.Save(fichier, Imaging.ImageFormat.Png)
        End Using
        Try
            Using f As New frmMatch()
                Appeler(f, "InitializeBoard")
                Assert.True(Attendre(CType(Appeler(f, "PrendrePhotoRecalageAsync", fichier), Task(Of Boolean))))
                Dim plateau = CType(Champ(f, "_boardManager"), BoardManager)
                For point As Integer = 1 To 24
                    Dim c As Char = Position(point)
                    ' Letter to count as PhotosPlateau.Compte does: 'B' gives 2, 'D' gives 4, '-'
                    ' gives none.
                    Dim n As Integer = If(c = "-"c, 0, AscW(Char.ToUpper(c)) - AscW("A"c) + 1)
                    ' Capitals count for White and small letters for Black, so each point is
                    ' checked for both colours at once.
                    Assert.Equal((If(Char.IsUpper(c), n, 0), If(Char.IsLower(c), n, 0)), (plateau.GetPointCounts(point).WhiteCount, plateau.GetPointCounts(point).BlackCount))
                Next
            End Using
        Finally
            ' Runs even when an assertion fails, so the file is removed either way.
            File.Delete(fichier)
        End Try
    End Sub

    ' During a match the photo before the move is kept (here the start's): the recalage still reads
    ' White's 41 (24/23 13/9) on its photo for itself.
    <Fact>
    Public Sub EnCoursDeMatchLaPhotoDuRecalageEstLuePourElleMeme()
        Dim profil = PhotosPlateau.ProfilPourPhoto()
        profil.SaveModel(CalibrationProfileStore.GetCurrentProfilePath())
        ' The start with no dice, then the board after White's 41 with its dice; the index i keeps
        ' the two file names apart.
        Dim fichiers = {("-b----E-C---eE---c-e----B-", 0, 0), ("-b----E-CA--eD---c-e---AA-", 4, 1)}.Select(
            Function(p, i)
                Dim fichier = Path.Combine(Path.GetTempPath(), $"femto-recalage-{i}.png")
                Using photo = PhotosPlateau.DessinerPhoto(p.Item1, p.Item2, p.Item3, videau:=1), warp = New WarpEngine().CorrectPerspective(photo, profil)
                    warp.Save(fichier, Imaging.ImageFormat.Png)
                End Using
                Return fichier
            End Function).ToArray()
        Using f As New frmMatch()
            Appeler(f, "InitializeBoard")
            Appeler(f, "MemoriserPhotoAvantCoup", fichiers(0), "départ conforme", True)
            Assert.True(Attendre(CType(Appeler(f, "PrendrePhotoRecalageAsync", fichiers(1)), Task(Of Boolean))))
            ' Skipping the five characters of "XGID=" leaves the 26-character board part, compared
            ' with the second photo's position rather than the start's.
            Assert.Equal("-b----E-CA--eD---c-e---AA-", CType(Champ(f, "_boardManager"), BoardManager).ExportXGID(BackgammonTypes.PlayerColor.Black, 0, 0, 1, "center", 0, 0, False, 7).Substring(5, 26))
        End Using
        Array.ForEach(fichiers, AddressOf File.Delete)
    End Sub

End Class
