Imports Femto

' Automatic transcription (job 5): a press on the clock of the player who has moved takes the
' camera's photo, reads the move and writes it in the move list.
Public Class TranscriptionAutoTests

    Private Const Depart As String = "-b----E-C---eE---c-e----B-"
    ' Each match has its own camera port, from 8201 (a port stays taken a while after use).
    Private Shared _portCamera As Integer = 8200

    <Fact>
    Public Sub LaPhotoApresLeCoupEstLueCommeLeCoupJoue()
        ' White's 31 from the starting position: 8/5 6/5.
        Const apres As String = "-b---BD-B---eE---c-e----B-"
        AppuiBlancApresDepart(apres, 3, 1,
            Sub(f)
                Dim plateau As BoardManager = Champ(f, "_boardManager")
                Assert.Equal(apres, plateau.ExportXGID(BackgammonTypes.PlayerColor.Black, 0, 0, 1, "center", 0, 0, False, 7).Substring(5, 26))
                Assert.Equal("31: 8/5 6/5", DerniereLigne(f).SubItems(2).Text)
                ' The dice were read on the photo, not only deduced from the move.
                Dim desLus As (Integer, Integer) = Champ(f, "_desLusDernierAppui")
                Assert.Equal((3, 1), (Math.Max(desLus.Item1, desLus.Item2), Math.Min(desLus.Item1, desLus.Item2)))
                ' The match's archive holds the straightened photos and their log.
                Dim archive As String = Appeler(f, "DossierArchiveMatch")
                Assert.Equal(2, Directory.GetFiles(archive, "warp_*.png").Length)
                Assert.Contains("(inscrit)", File.ReadAllText(Path.Combine(archive, "Photos.txt")))
            End Sub)
    End Sub

    <Fact>
    Public Sub UnAppuiSansCoupAvecDesJouablesGardeLesDesLus()
        ' White rolls 52, which can be played, and presses without moving: no roll read otherwise
        ' would block White, so the Cannot Move is written with the dice read.
        AppuiBlancApresDepart(Depart, 5, 2, Sub(f) Assert.Equal("52: Cannot Move", DerniereLigne(f).SubItems(2).Text))
    End Sub

    <Fact>
    Public Sub UneOuvertureRepriseEtRejoueeParLAutreCouleurLuiEstAttribuee()
        ' White's 31 is counted as the opening. White takes it back and Black plays 42 instead: the
        ' opening becomes Black's. Black's 42 played after White's keeps White's.
        For Each cas In {(Noir:="-b----E-C---eE---b-d-b--B-", Ligne:=";42: 8/4 6/4"),
                         (Noir:="-b---BD-B---eE---b-d-b--B-", Ligne:="31: 8/5 6/5;42: 8/4 6/4")}
            MatchDepuisDepart(
                Sub(f, dossier)
                    ' The opening as the opening roll's press counts it, from the camera's photo,
                    ' Black then on turn.
                    PhotosPlateau.EcrirePhoto(Path.Combine(dossier, "02.jpg"), "-b---BD-B---eE---c-e----B-", 3, 1, videau:=1)
                    File.SetLastWriteTimeUtc(Path.Combine(dossier, "02.jpg"), DateTime.UtcNow.AddSeconds(5))
                    Dim capture As Task = Appeler(f, "CaptureAndCreateWarpAsync", False, 0, Nothing)
                    Attendre(capture)
                    Fixer(f, "_joueurActif", BackgammonTypes.PlayerColor.Black)
                    Fixer(f, "_dernierJoueurTraite", BackgammonTypes.PlayerColor.White)
                    Fixer(f, "_dernierEtaitPremierCoup", True)
                    Attendre(CType(Appeler(f, "CompterDamesZonesDepart", capture.GetType().GetProperty("Result").GetValue(capture).WarpFileName, 1, New List(Of Integer) From {3, 1}), Task))
                    Appui(f, dossier, "03.jpg", cas.Noir, 4, 2, "pnlClockBlack")
                    Dim plateau As BoardManager = Champ(f, "_boardManager")
                    Assert.Equal(cas.Noir, plateau.ExportXGID(BackgammonTypes.PlayerColor.White, 0, 0, 1, "center", 0, 0, False, 7).Substring(5, 26))
                    Assert.Equal(cas.Ligne, DerniereLigne(f).SubItems(2).Text & ";" & DerniereLigne(f).SubItems(3).Text)
                    Assert.Equal(BackgammonTypes.PlayerColor.White, Champ(f, "_joueurActif"))
                End Sub)
        Next
    End Sub

    Private Shared Function DerniereLigne(f As frmMatch) As ListViewItem
        Return CType(Champ(f, "lvMoves"), ListView).Items.Cast(Of ListViewItem)().Last()
    End Function

    ' A match from the starting position, then White's clock pressed with the camera showing
    ' apres and the dice de1, de2.
    Private Shared Sub AppuiBlancApresDepart(apres As String, de1 As Integer, de2 As Integer, verifier As Action(Of frmMatch))
        MatchDepuisDepart(
            Sub(f, dossier)
                Appui(f, dossier, "02.jpg", apres, de1, de2, "pnlClockWhite")
                verifier(f)
            End Sub)
    End Sub

    ' The player who has moved leaves the dice and presses his clock (pendule: its panel), the
    ' camera showing position and the dice de1, de2 as its newest photo nom.
    Private Shared Sub Appui(f As frmMatch, dossier As String, nom As String, position As String, de1 As Integer, de2 As Integer, pendule As String)
        PhotosPlateau.EcrirePhoto(Path.Combine(dossier, nom), position, de1, de2, videau:=1)
        File.SetLastWriteTimeUtc(Path.Combine(dossier, nom), DateTime.UtcNow.AddSeconds(5 * Directory.GetFiles(dossier).Length))
        Appeler(f, "ClockControl_Click", Champ(f, pendule), EventArgs.Empty)
        Attendre(Function() Not CBool(Champ(f, "_appuiAnalyseEnCours")))
    End Sub

    ' A match from the starting position in automatic mode, White on roll; jouer gets the window
    ' and the camera's folder.
    Private Shared Sub MatchDepuisDepart(jouer As Action(Of frmMatch, String))
        Dim dossier As String = Path.Combine(Path.GetTempPath(), "femto-auto-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dossier)
        Dim profil As WarpCalibration = PhotosPlateau.ProfilPourPhoto()
        Dim port As String = Threading.Interlocked.Increment(_portCamera).ToString()
        profil.CameraIpWebcamUrl = "http://127.0.0.1:" & port
        profil.SaveModel(CalibrationProfileStore.GetCurrentProfilePath())
        PhotosPlateau.EcrirePhoto(Path.Combine(dossier, "01.jpg"), Depart, videau:=1)
        Dim camera = Serveurs.Demarrer({"--camera", port, dossier})
        Dim warps As String = Path.Combine(AppContext.BaseDirectory, "Warp")
        Dim warpsAvant As String() = If(Directory.Exists(warps), Directory.GetFiles(warps), {})
        Try
            SurFilFenetre(
                Sub()
                    Using f As New frmMatch()
                        f.CreateControl()
                        ' The window's start, as frmMain_Load builds it for a match.
                        For Each etape In {"InitializeBoard", "InitializeDiceControls", "InitialiserDiffere", "InitializeClockClickHandlers"}
                            Appeler(f, etape)
                        Next
                        ' Behind Licence.AutoriserNouveauMatch, StartNewMatch with the dialog answered:
                        ' automatic mode, illegal moves signalled, a match from the starting position given
                        ' as an XGID, White on roll.
                        Dim bm As New BoardManager()
                        bm.ResetStartingPosition()
                        Dim xgid = Nouveau("DepartXgid")
                        xgid.Texte = "XGID=" & Depart & ":0:0:1:00:0:0:0:7:10"
                        xgid.Position = bm.CloneSnapshot()
                        Fixer(f, "_modeAutomatique", True)
                        Fixer(f, "_signalerCoupsIllegaux", True)
                        Fixer(f, "_blancEstClair", True)
                        Fixer(f, "_match", New BackgammonTypes.MatchState With {.Player1 = "Blanc", .Player2 = "Noir", .CurrentGame = 1, .MatchLength = 7, .Pendule = 30, .Delai = 12, .CubeOwner = "Center"})
                        Fixer(f, "_matchLength", 7)
                        Fixer(f, "_effectiveMatchLength", 7)
                        Fixer(f, "_saveFileName", Path.Combine(dossier, "match.mat"))
                        Appeler(f, "DemarrerDiffereMatch")
                        Fixer(f, "_matchInitialized", True)
                        Appeler(f, "InitNewGame")
                        Appeler(f, "InitialiserPendule", 30, 12)
                        ' The start check's photo (camera's photo 1) becomes the photo before the move,
                        ' and the XGID position the game's, as when the check finds it conforming.
                        Dim capture As Task = Appeler(f, "CaptureAndCreateWarpAsync", False, 0, Nothing)
                        Attendre(Function() capture.IsCompleted)
                        Dim verif As String = capture.GetType().GetProperty("Result").GetValue(capture).WarpFileName
                        Assert.True(File.Exists(verif), "warp de la photo de départ")
                        Appeler(f, "MemoriserPhotoAvantCoup", verif, "départ conforme", True)
                        CType(Champ(f, "_boardManager"), BoardManager).RestoreSnapshot(xgid.Position)
                        Appeler(f, "DemarrerDepuisXgid", xgid)

                        jouer(f, dossier)
                    End Using
                End Sub)
        Finally
            camera.Stop()
            Directory.Delete(dossier, True)
            For Each warp In Directory.GetFiles(warps).Except(warpsAvant)
                File.Delete(warp)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub LeCannotMoveIllegalDonneUnExempleDeCoup()
        ' White rolls 42 and presses without moving: the alert shows a move 42 allowed.
        AppuiBlancApresDepart(Depart, 4, 2, Sub(f) Assert.Matches("permettait de jouer \(ex\. [^)]", CType(Champ(f, "_lblAlerteJeu"), Label).Text))
    End Sub

End Class
