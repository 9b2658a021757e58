Imports Femto

' The start check (Contrôle de départ): the camera's photo against the starting position.
Public Class ControleDepartTests

    Private Const Depart As String = "-b----E-C---eE---c-e----B-"
    ' The camera stand-in's port: each class has its own (a port stays taken a while after use).
    Private Const PortCamera As String = "8210"

    <Fact>
    Public Sub LeControleRefuseUneDameDeplaceeEtAccepteLeDepart()
        Dim dossier = Path.Combine(Path.GetTempPath(), "femto-controle-depart")
        Directory.CreateDirectory(dossier)
        Dim profil = PhotosPlateau.ProfilPourPhoto()
        profil.CameraIpWebcamUrl = "http://127.0.0.1:" & PortCamera
        profil.SaveModel(CalibrationProfileStore.GetCurrentProfilePath())
        ModuleCapture.ConfigurerDepuisProfil(profil)
        Dim camera = Serveurs.Demarrer({"--camera", PortCamera, dossier})
        ' Each check keeps its photo beside the program.
        Dim verifications = Directory.CreateDirectory(Path.Combine(AppContext.BaseDirectory, "Warp", "Verification")).FullName
        Dim verificationsAvant = Directory.GetFiles(verifications)
        Try
            Using f As New frmMatch()
                ' The board and its profile, as the window's Load sets them; then a new match in
                ' automatic mode, its opening roll to come, as StartNewMatch leaves it.
                Appeler(f, "InitializeBoard")
                Fixer(f, "_modeAutomatique", True)
                Fixer(f, "_firstRollPending", True)
                ' One white checker of point 6 left on point 5, the cube in the middle.
                PhotosPlateau.EcrirePhoto(Path.Combine(dossier, "01.jpg"), "-b---AD-C---eE---c-e----B-", videau:=1)
                Attendre(CType(Appeler(f, "VerifierPositionDepartAsync"), Task))
                Dim erreurs = CType(Champ(f, "_pointsErreurDepart"), Dictionary(Of Integer, Integer))
                Assert.Equal({5, 6}, erreurs.Keys.OrderBy(Function(p) p).ToArray())
                Assert.StartsWith("Anomalie au départ", Statut(f))

                ' The checker put back: the start is accepted and set on the board.
                PhotosPlateau.EcrirePhoto(Path.Combine(dossier, "02.jpg"), Depart, videau:=1)
                File.SetLastWriteTime(Path.Combine(dossier, "02.jpg"), DateTime.Now.AddSeconds(5))
                Attendre(CType(Appeler(f, "VerifierPositionDepartAsync"), Task))
                Assert.Empty(CType(Champ(f, "_pointsErreurDepart"), Dictionary(Of Integer, Integer)))
                Assert.StartsWith("Position de départ", Statut(f))
                ' Zone N shows point N on these photos: the board is seen turned round.
                Assert.True(CBool(Champ(f, "_orientationRetournee")))
            End Using
        Finally
            camera.Stop()
            Directory.Delete(dossier, True)
            For Each verification In Directory.GetFiles(verifications).Except(verificationsAvant)
                File.Delete(verification)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub LeControleSignaleLesDesLaissesSurLePlateau()
        Dim dossier = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "femto-controle-des")).FullName
        Dim profil = PhotosPlateau.ProfilPourPhoto()
        profil.CameraIpWebcamUrl = "http://127.0.0.1:8211"
        profil.SaveModel(CalibrationProfileStore.GetCurrentProfilePath())
        ModuleCapture.ConfigurerDepuisProfil(profil)
        ' The starting position with the dice 5-2 left on it.
        PhotosPlateau.EcrirePhoto(Path.Combine(dossier, "01.jpg"), Depart, 5, 2, videau:=1)
        Dim camera = Serveurs.Demarrer({"--camera", "8211", dossier})
        Dim verifications = Directory.CreateDirectory(Path.Combine(AppContext.BaseDirectory, "Warp", "Verification")).FullName
        Dim verificationsAvant = Directory.GetFiles(verifications)
        Try
            Using f As New frmMatch()
                Appeler(f, "InitializeBoard")
                Fixer(f, "_modeAutomatique", True)
                Fixer(f, "_firstRollPending", True)
                Attendre(CType(Appeler(f, "VerifierPositionDepartAsync"), Task))
                ' The dice are marked on the board and the player asked to remove them.
                Assert.NotNull(CType(Champ(f, "boardPanel"), BoardPanel).DesDepart)
                Assert.Contains("Retirez les dés", CType(Champ(f, "_lblAlerteJeu"), Label).Text)
            End Using
        Finally
            camera.Stop()
            Directory.Delete(dossier, True)
            For Each verification In Directory.GetFiles(verifications).Except(verificationsAvant)
                File.Delete(verification)
            Next
        End Try
    End Sub

End Class
