Imports Femto

' A photo from the camera, through the camera stand-in (stubs/Serveurs) on 127.0.0.1.
Public Class CaptureTests

    <Fact>
    Public Sub LaCaptureRameneLaPhotoDeLaCamera()
        Dim dossier = Path.Combine(Path.GetTempPath(), "femto-camera")
        Directory.CreateDirectory(dossier)
        PhotosPlateau.EcrirePhoto(Path.Combine(dossier, "01.jpg"), "-b----E-C---eE---c-e----B-", 3, 1)
        Dim camera = Serveurs.Demarrer({"--camera", "8181", dossier})
        Try
            Dim profil = PhotosPlateau.ProfilPourPhoto()
            profil.CameraIpWebcamUrl = "http://127.0.0.1:8181"
            ModuleCapture.ConfigurerDepuisProfil(profil)
            Dim cle = ModuleCapture.CaptureWiFiAsync(Sub(message) Return).Result
            Assert.True(cle IsNot Nothing, ModuleCapture.DerniereErreurCapture)
            Using photo = ModuleCapture.OuvrirPhoto(cle)
                Assert.Equal(New Drawing.Size(PhotosPlateau.LargeurPhoto, PhotosPlateau.HauteurPhoto), photo.Size)
            End Using
        Finally
            camera.Stop()
            Directory.Delete(dossier, True)
        End Try
    End Sub

End Class
