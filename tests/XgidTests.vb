Imports Femto

' Job 8: Outils > « Générer XGID » puts the board's XGID in its box and on the clipboard;
' « Charger XGID » starts a new match from it, behind the licence check.
Public Class XgidTests

    <Fact>
    Public Sub LeXgidGenereSeRechargeALaMemePosition()
        Dim dossier = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "femto-xgid")).FullName
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Path.Combine(dossier, "xgid.mat"))
            JouerOuverture53(f)
            Appeler(f, "BoardPanel_DiceClicked", Nothing, EventArgs.Empty)
            Dim generer As ToolStripMenuItem = Champ(f, "GenererXGIDToolStripMenuItem")
            generer.PerformClick()
            Dim xgid = CType(Champ(f, "txtXGID"), TextBox).Text
            Assert.StartsWith("XGID=-b-B--D-B---eE---c-e----B-:", xgid)
            Assert.Equal(xgid, Clipboard.GetText())

            ' A new match at the start; « Charger XGID » answered Yes: the board takes the position,
            ' and the licence check refuses the match it would start.
            NouveauMatch(f, Path.Combine(dossier, "xgid.mat"))
            Using New Repondeur(Function(fenetre, texte) If(TypeOf fenetre Is frmLicence, DialogResult.Cancel, DialogResult.Yes))
                CType(Champ(f, "ChargerXGIDToolStripMenuItem"), ToolStripMenuItem).PerformClick()
            End Using
            Assert.StartsWith("Licence non active sur ce PC", Statut(f))
            ' Right after Licence.AutoriserNouveauMatch, StartNewMatch sets up the match and hands
            ' the start that Charger XGID read to DemarrerDepuisXgid.
            Dim plateau As BoardManager = Champ(f, "_boardManager")
            Dim depart = Nouveau("DepartXgid", ("Texte", xgid), ("Position", plateau.CloneSnapshot()), ("Joueur", Champ(f, "_currentPlayer")), ("Longueur", 1), ("InfosMatch", True))
            NouveauMatch(f, Path.Combine(dossier, "xgid.mat"))
            plateau.RestoreSnapshot(depart.Position)
            Appeler(f, "DemarrerDepuisXgid", depart)
            ' Black is to roll in the new match, from the same position.
            Assert.False(CBool(Champ(f, "_firstRollPending")))
            generer.PerformClick()
            Assert.Equal(xgid, CType(Champ(f, "txtXGID"), TextBox).Text)
        Finally
            f.Close()
            Directory.Delete(dossier, True)
        End Try
    End Sub

    <Fact>
    Public Sub UnDepartXgidEnModeAutomatiqueDemarreApresLeControle()
        ' The camera shows the XGID's position (White's 31 played), Black to roll.
        Const position As String = "-b---BD-B---eE---c-e----B-"
        Dim dossier = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "femto-xgid-auto")).FullName
        PhotosPlateau.EcrirePhoto(Path.Combine(dossier, "01.jpg"), position, videau:=1)
        Dim profil = PhotosPlateau.ProfilPourPhoto()
        profil.CameraIpWebcamUrl = "http://127.0.0.1:8250"
        profil.SaveModel(CalibrationProfileStore.GetCurrentProfilePath())
        Dim camera = Serveurs.Demarrer({"--camera", "8250", dossier})
        Dim verifications = Directory.CreateDirectory(Path.Combine(AppContext.BaseDirectory, "Warp", "Verification")).FullName
        Dim verificationsAvant = Directory.GetFiles(verifications)
        Dim f = Demarrer()
        Try
            ' StartNewMatch's XGID start in automatic mode: no opening roll, the start check to come.
            NouveauMatch(f, Path.Combine(dossier, "xgid.mat"))
            Dim xgid = "XGID=" & position & ":0:0:-1:00:0:0:0:1:10"
            Fixer(f, "_departXgid", Nouveau("DepartXgid", ("Texte", xgid), ("Position", Appeler(Nothing, "SnapshotDepuisXgidBanc", xgid)), ("Joueur", BackgammonTypes.PlayerColor.Black)))
            Fixer(f, "_modeAutomatique", True)
            Fixer(f, "_firstRollPending", False)
            Attendre(CType(Appeler(f, "VerifierPositionDepartAsync"), Task))
            Assert.StartsWith("Match démarré depuis l'XGID", Statut(f))
        Finally
            f.Close()
            camera.Stop()
            Directory.Delete(dossier, True)
            For Each verification In Directory.GetFiles(verifications).Except(verificationsAvant)
                File.Delete(verification)
            Next
        End Try
    End Sub

End Class
