Imports Femto
Imports Femto.BackgammonTypes

' Job 6: the clocks of a match entered by hand with the camera beside it (diagnostic mode), set up
' right after the licence check (FenetreMatch.NouveauMatch).
Public Class PenduleTests

    ' The camera stand-in's port, this class's own.
    Private Const PortCamera As String = "8240"

    <Fact>
    Public Sub UnAppuiPasseLaPenduleAuJoueurSuivantQuePauseEtDelaiCommandent()
        Dim dossier = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "femto-pendule")).FullName
        ' The camera shows the board after White's 53 (8/3 6/3), the dice still on it.
        PhotosPlateau.EcrirePhoto(Path.Combine(dossier, "01.jpg"), "-b-B--D-B---eE---c-e----B-", 5, 3, videau:=1)
        Dim profil = PhotosPlateau.ProfilPourPhoto()
        profil.CameraIpWebcamUrl = "http://127.0.0.1:" & PortCamera
        profil.SaveModel(CalibrationProfileStore.GetCurrentProfilePath())
        ModuleCapture.ConfigurerDepuisProfil(profil)
        Dim camera = Serveurs.Demarrer({"--camera", PortCamera, dossier})
        ' The press's straightened photo is written beside the program.
        Dim warps = Directory.CreateDirectory(Path.Combine(AppContext.BaseDirectory, "Warp")).GetFiles("warp_*")
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Path.Combine(dossier, "pendule.mat"), diagnostic:=True)
            JouerOuverture53(f)
            Dim horloge As Timer = Champ(f, "tmrClock")
            ' White, having moved, presses his clock: Black's clock runs, his delay counting down.
            Appeler(Champ(f, "pnlClockWhite"), "OnClick", EventArgs.Empty)
            Assert.True(Attendre(Function() Champ(f, "_joueurActif") = PlayerColor.Black AndAlso Champ(f, "_delayRestant") < 12, 30), Statut(f))
            Assert.True(horloge.Enabled)
            Assert.Equal("", CType(Champ(f, "lblWhiteDelay"), Label).Text)
            ' Pause stops the clock; the delay reset gives Black his whole delay again.
            Appeler(Champ(f, "pbPause"), "OnClick", EventArgs.Empty)
            Assert.False(horloge.Enabled)
            Appeler(Champ(f, "pbResetDelay"), "OnClick", EventArgs.Empty)
            Assert.Equal("12", CType(Champ(f, "lblBlackDelay"), Label).Text)
        Finally
            f.Close()
            camera.Stop()
            Directory.Delete(dossier, True)
            For Each warp In Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "Warp"), "warp_*").Except(warps.Select(Function(w) w.FullName))
                File.Delete(warp)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub LeTempsPrincipalDesPendulesSAffiche()
        Dim dossier = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "femto-temps")).FullName
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Path.Combine(dossier, "temps.mat"), diagnostic:=True)
            For Each nom In {"lblWhiteMain", "lblBlackMain"}
                Assert.Equal("10:00", Champ(f, nom).Text)
                Assert.True(PixelsDuTexte(Champ(f, nom)) > 0, nom)
            Next
            ' The delay the match was set up with (12 s) shows beside each main time.
            Assert.Equal("12", Champ(f, "lblWhiteDelay").Text)
        Finally
            f.Close()
            Directory.Delete(dossier, True)
        End Try
    End Sub

End Class
