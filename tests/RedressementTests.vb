Imports Femto
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

' Reading a camera photo: straightening with the calibration profile, then the checkers.
Public Class RedressementTests

    Private Const Depart As String = "-b----E-C---eE---c-e----B-"

    <Fact>
    Public Sub UnePhotoPencheeEstRedresseeALaTailleDuPlateau()
        Dim profil = PhotosPlateau.ProfilPourPhoto(0.1)
        Using warp = New WarpEngine().CorrectPerspective(PhotosPlateau.DessinerPhoto(Depart, inclinaison:=0.1), profil)
            Assert.Equal(New Drawing.Size(profil.WarpWidth, profil.WarpHeight), warp.Size)
            ' The first white checker of point 13 lies at the top left, the bar in the middle.
            Dim dame = warp.GetPixel(58, 55), barre = warp.GetPixel(745, 300)
            Assert.InRange(Math.Abs(CInt(dame.R) - PhotosPlateau.DameClaire.R) + Math.Abs(CInt(dame.B) - PhotosPlateau.DameClaire.B), 0, 20)
            Assert.InRange(Math.Abs(CInt(barre.R) - PhotosPlateau.Bordure.R) + Math.Abs(CInt(barre.G) - PhotosPlateau.Bordure.G), 0, 20)
        End Using
    End Sub

    <Fact>
    Public Sub LesDamesSontLuesSurLesPointsOuEllesSont()
        ' A JPEG, as the camera sends it, taken from a slight angle.
        Dim fichier = Path.Combine(Path.GetTempPath(), "femto-depart.jpg")
        PhotosPlateau.EcrirePhoto(fichier, Depart, inclinaison:=0.05)
        Dim profil = PhotosPlateau.ProfilPourPhoto(0.05)
        Using photo As New Bitmap(fichier), warp = New WarpEngine().CorrectPerspective(photo, profil), image As Mat = warp.ToMat(), analyse As Mat = image.Clone()
            Dim zones = CheckerDetector.AnalyserPlateau(profil, image, analyse)
            Assert.Equal(24, zones.Count)
            For Each zone In zones
                Dim c As Char = Depart(zone.NumeroZone)
                Dim n As Integer = If(c = "-"c, 0, AscW(Char.ToUpper(c)) - AscW("A"c) + 1)
                Assert.Equal(If(Char.IsUpper(c), n, 0), zone.Slots.Where(Function(s) s.Etat = 1).Count())
                Assert.Equal(If(Char.IsLower(c), n, 0), zone.Slots.Where(Function(s) s.Etat = 2).Count())
            Next
        End Using
        File.Delete(fichier)
    End Sub

End Class
