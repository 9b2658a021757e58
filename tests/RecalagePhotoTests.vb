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
        profil.SaveModel(CalibrationProfileStore.GetCurrentProfilePath())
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
                    Dim n As Integer = If(c = "-"c, 0, AscW(Char.ToUpper(c)) - AscW("A"c) + 1)
                    Assert.Equal((If(Char.IsUpper(c), n, 0), If(Char.IsLower(c), n, 0)), (plateau.GetPointCounts(point).WhiteCount, plateau.GetPointCounts(point).BlackCount))
                Next
            End Using
        Finally
            File.Delete(fichier)
        End Try
    End Sub

End Class
