Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    Private _pointsCouleursInverseesDepart As HashSet(Of Integer)
    Private _avertissementContrasteDepart As String
    Private _avertissementContrasteDepartSignale As Integer

    ''' <summary>Lance la vérification caméra de la position de départ (dames et videau comparés au
    ''' départ attendu), l'analyse se faisant sur le thread pool. Un appel lancé alors qu'une
    ''' capture est déjà en cours est simplement ignoré.</summary>
    Private Async Function VerifierPositionDepartAsync() As Task
        ' Both early exits below run before the busy flag is set, so the Finally that clears it
        ' only covers runs that actually started.
        If _visionOperationInProgress Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.CaptureEstDejaCours", "Une capture est déjà en cours"))
            Return
        End If
        If MancheDejaCommencee() Then
            ' La manche a déjà commencé : la position de départ n'est plus à contrôler
            ' (sécurité par rapport à un lancement tardif).
            AbandonnerControleDepartEnAttente()
            RefreshStatus(Traduction.Tr("frmMatch.etat.ControleDepartIgnoreMancheCommencee", "Manche commencée : la position de départ n'est plus contrôlée."))
            Return
        End If
        _visionOperationInProgress = True
        ' Every exit from this Try, including the no-photo Return and any exception, passes
        ' through the Finally that clears _visionOperationInProgress.
        Try

            RefreshStatus(Traduction.Tr("frmMatch.etat.VerificationPositionDepart", "Vérification de la position de départ..."))
            ' Earlier results and board marks are cleared before capturing, so a failed capture
            ' never leaves the previous check's errors displayed.
            _pointsErreurDepart.Clear()
            _pointsCouleursInverseesDepart.Clear()
            _orientationNormaleErreursDepart = Nothing
            boardPanel.PointsErreurDepart = Nothing
            boardPanel.VideauErreurDepart = Nothing
            boardPanel.DesDepart = Nothing

            Dim imgPath As String = Await ModuleCapture.CaptureWiFiAsync(AddressOf NotifierCamera)

            ' An empty path means no frame arrived. The check ends here, but the board stays
            ' clickable to retry.
            If String.IsNullOrWhiteSpace(imgPath) Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.AucunePhotoRecueVerificationAnnulee", "Aucune photo reçue - vérification annulée"))
                ' Aucune photo si aucune trame n'est arrivée (caméra endormie ou réseau coupé) :
                ' on le signale clairement au lieu de laisser la manche démarrer sans contrôle,
                ' et on permet de relancer la vérification d'un clic.
                AfficherAlerteJeu(Traduction.Tr("frmMatch.depart.AucunePhotoRelance",
                    "Aucune photo reçue de la caméra : position de départ non vérifiée. Réveillez la caméra " &
                    "(iPad : DroidCam au premier plan, vidéo prête), puis cliquez sur ce message ou sur le plateau " &
                    "pour relancer la vérification."), 0, True)
                ' Marks the alert as clickable. A later run clears it with EffacerAlerteJeu once
                ' it has a fresh result.
                _revalidationDepartEnAttente = True
                If _lblAlerteJeu IsNot Nothing Then _lblAlerteJeu.Cursor = Cursors.Hand
                boardPanel.RevalidationSurClic = True
                boardPanel.Invalidate()
                Return
            End If

            Dim profilPath As String = CalibrationProfileStore.GetCurrentProfilePath()

            ' A profile that fails to load throws. The Catch below shows it in a message box and
            ' the status bar.
            If Not _warpCalibration.LoadModel(profilPath) Then
                Throw New InvalidOperationException(
                    "Impossible de charger ProfilActuel.json.")
            End If

            ModuleCapture.ConfigurerDepuisProfil(_warpCalibration)

            ' The millisecond timestamp keeps two checks in the same second from overwriting each
            ' other's image.
            Dim verifDir As String = Path.Combine(AppContext.BaseDirectory, "Warp", "Verification")
            Directory.CreateDirectory(verifDir)
            Dim verifPath As String = Path.Combine(
                verifDir,
                "verif_" & System.DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") & ".png")
            _photoControleDepart = verifPath

            ' ── Lancement de l'analyse sur thread pool ────────────────────────
            Await Task.Run(Sub()

                               ' ── Traitement sur thread pool ────────────────────────

                               'on relance la détection des dames sur la photo de verif que cette fois on sauvegardera
                               Dim warped = _warpCalibration.WarpImageFromFile(imgPath)
                               If warped Is Nothing Then Throw New Exception("Echec du warp image")

                               ' This image at verifPath is the one later reused for the logo
                               ' reference, the remembered photo and the refused-photo view. That
                               ' is why this task is awaited before those steps.
                               Cv2.ImWrite(verifPath, warped)

                           End Sub)

            Dim coupleOK As Boolean = False
            ' Nothing here means the standard starting position. Otherwise the .xgid position and
            ' cube are enforced.
            Dim departConforme As DepartXgid = _departXgid
            Dim messageDepart As String = ""
            Dim inverseOK As Boolean = False
            Dim inverseCeKo As String = ""
            Dim referenceLogo As Object = Nothing
            Dim desVus As String = ""

            ' The lambda writes coupleOK, desVus, inverseOK and inverseCeKo. They are read only after
            ' the Await, back on the UI thread.
            Await Task.Run(Sub()

                               '******** les dames *******
                               Dim dicErrorDepart As New Dictionary(Of Integer, Integer)
                               Dim couleursInverseesDepart As New HashSet(Of Integer)
                               Dim orientationNormaleDepart As Nullable(Of Boolean) = Nothing
                               _remarqueControleDepart = ""
                               coupleOK = ComparerAuDepart(
                                   dicErrorDepart,
                                   messageDepart,
                                   PositionDeXgid(departConforme?.Texte),
                                   couleursInverseesDepart,
                                   orientationNormaleDepart,
                                   MemeAspectPoints:=True,
                                   VerifierCouleurDames:=True,
                                   RemarqueControle:=_remarqueControleDepart)
                               ' The contrast warning is read only while the flag is still 0.
                               ' Exchange sets it to 1, so later checks keep the first warning.
                               If System.Threading.Interlocked.Exchange(_avertissementContrasteDepartSignale, 1) = 0 Then _avertissementContrasteDepart = DernierAvertissementContrasteDepart()
                               ' The fields are replaced by new collections rather than filled.
                               ' The Clear calls at the start acted on the previous instances.
                               _pointsErreurDepart = dicErrorDepart
                               _pointsCouleursInverseesDepart = couleursInverseesDepart
                               _orientationNormaleErreursDepart = orientationNormaleDepart
                               ' Des dés laissés sur le plateau refusent le départ : ils sont marqués et à retirer.
                               Using warp As Mat = LireWarp(verifPath)
                                   desVus = DesPosesAuDepart(warp, Nothing, departConforme)
                               End Using
                               If desVus <> "" Then coupleOK = False

                               '****************************** le videau *******************

                               inverseOK = ComparerVideauAuDepart(departConforme?.VideauProprietaire, inverseCeKo)

                           End Sub)

            ' ── Application des résultats sur le thread UI ────────────────────
            ' Sens d'affichage : orientation confirmée, ou celle vue lors du contrôle des dames en
            ' erreur ; les dés vus sont marqués sur le plateau.
            boardPanel.AffichageInverse = _orientationNormaleConfirmee
            ' The orientation seen during the checker check overrides the confirmed one only when
            ' that check failed and actually read an orientation.
            If Not coupleOK AndAlso _orientationNormaleErreursDepart.HasValue Then
                boardPanel.AffichageInverse = _orientationNormaleErreursDepart.Value
            End If
            If desVus.Length > 0 Then

                boardPanel.DesDepart = MarquesDesDepartPlateau()
            End If

            ' These four success steps run in this order. The logo reference is recorded before
            ' the photo is remembered and before the background export.
            If coupleOK Then
                ' Warp réel (confirmation UI ET log physique)
                EnregistrerReferenceLogo(verifPath, referenceLogo)
            End If
            If coupleOK Then
                ' L'image est strictement identique au départ : on évite l'extraction.
                MemoriserPhotoAvantCoup(verifPath, "départ conforme", True)
            End If
            If coupleOK Then
                NoterDepartConformeApresFin()
            End If
            If coupleOK Then
                ' Not awaited. The logo export runs in the background while the UI carries on, and
                ' its outcome is not observed here.
                Task.Run(Sub()
                             ExporterLogoMemePerspective(verifPath, Path.Combine(AppContext.BaseDirectory, "logo_refcalib.json"))
                         End Sub)
            End If

            If coupleOK AndAlso inverseOK Then

                RefreshStatus(Traduction.Tr("frmMatch.etat.PositionDepartVerifieeConformeDames", "Position de départ vérifiée : conforme (dames et videau)."))
                ' When a remark exists, this second status replaces the plain one just set.
                If _remarqueControleDepart <> "" Then
                    RefreshStatus(Traduction.Tr("frmMatch.etat.PositionDepartVerifieeConformeDames2", "Position de départ vérifiée : conforme (dames et videau) — {0}", _remarqueControleDepart))
                End If

                boardPanel.WarningMessage = Nothing
                FermerPhotoDepartRefuse()
                ' Plus aucune anomalie : le plateau redevient insensible aux clics.
                boardPanel.RevalidationSurClic = False
                If _revalidationDepartEnAttente Then
                    ' L'alerte de la vérification précédente est périmée.
                    EffacerAlerteJeu()
                End If
                ' For an .xgid start the snapshot carries the cube as well, so no cube reset
                ' happens on this branch.
                If departConforme IsNot Nothing Then
                    ' Position de départ issue d'un .xgid : plateau ET videau sont pris tels quels.
                    _boardManager.RestoreSnapshot(departConforme.Position)
                    boardPanel.BoardManager = _boardManager
                    DemarrerDepuisXgid(departConforme)
                Else
                    ' Position de départ standard, videau au centre.
                    _boardManager.ResetStartingPosition()
                    boardPanel.BoardManager = _boardManager
                    ' The panel uses "Center" while the match object uses "center". Each keeps its
                    ' own casing.
                    boardPanel.CubeValue = 1
                    boardPanel.CubeOwner = "Center"
                    If _match IsNot Nothing Then
                        _match.CubeOwner = "center"
                    End If
                    boardPanel.ShowDoublingCubeNeutral()
                    RefreshBoardUI()
                End If
                If _avertissementContrasteDepart <> "" Then
                    ' False leaves this warning non-clickable, since the position is already
                    ' accepted.
                    AfficherAlerteJeu(_avertissementContrasteDepart, 0, False)
                End If
            Else

                RefreshStatus(Traduction.Tr("frmMatch.etat.AnomalieDetecteeSurPositionDepart", "Anomalie détectée sur la position de départ."))

                Dim lignes As New List(Of String)
                Dim remarqueCouleurs As String = ""
                If Not coupleOK Then
                    lignes.Add(messageDepart)
                    If _pointsErreurDepart.Count > 0 Then
                        ' These are the error points whose fault is a colour swap.
                        Dim couleursInverseesVues = _pointsCouleursInverseesDepart.Where(
                            Function(p) _pointsErreurDepart.ContainsKey(p)).ToList()
                        ' The arrow list is shown unless every error is a colour swap. For
                        ' example, 3 error points with 1 swap gives both the list and the colour
                        ' remark. Points are listed highest first.
                        If couleursInverseesVues.Count = 0 OrElse
                           couleursInverseesVues.Count < _pointsErreurDepart.Count Then
                            lignes.Add(Traduction.Tr("frmMatch.depart.FlechesAVerifier", "Flèche(s) à vérifier (numérotation de {0}) : {1}.{2}Sur le plateau : rouge = dame manquante, orange = dame en trop ou de la mauvaise couleur.", NomJoueurCouleur(BackgammonTypes.PlayerColor.White), String.Join(", ", _pointsErreurDepart.Keys.OrderByDescending(Function(p) p)), vbCrLf))
                        End If
                        If couleursInverseesVues.Count > 0 Then
                            remarqueCouleurs = Traduction.Tr("frmMatch.depart.CouleursInversees", "Couleurs inversées sur les flèches {0}.", ListeFlechesDepart(couleursInverseesVues))
                            lignes.Add(remarqueCouleurs)
                        End If
                        ' A copy is handed to the panel, so it does not share the field's
                        ' dictionary.
                        boardPanel.PointsErreurDepart = New Dictionary(Of Integer, Integer)(_pointsErreurDepart)
                        Dim descPhotoLogo = DescriptionPhotoFlechesDepart(_pointsErreurDepart.Keys)
                        If descPhotoLogo <> "" Then
                            lignes.Add(Traduction.Tr("frmMatch.depart.FlechesSurLaPhoto", "Sur la photo de la caméra (étalonnage) : {0}.", descPhotoLogo))
                        End If
                    End If
                    lignes.Add(Traduction.Tr("frmMatch.depart.PasDeDes", "Vérifiez qu'il n'y a pas de dés sur le plateau."))
                End If
                If Not inverseOK Then lignes.Add(inverseCeKo)
                Dim avertissementHauteurs = AlerteHauteursSlotsDepart()
                If avertissementHauteurs <> "" Then lignes.Add(avertissementHauteurs)
                ' The refused photo is shown only for checker errors or suspicious stack heights.
                ' A cube-only error closes it.
                If _pointsErreurDepart.Count > 0 OrElse avertissementHauteurs <> "" Then
                    ' Dames en erreur ou empilements suspects : on montre la photo refusée.
                    AfficherPhotoDepartRefuse(verifPath)
                Else
                    FermerPhotoDepartRefuse()
                End If
                boardPanel.WarningMessage = Nothing
                If _revalidationDepartEnAttente Then
                    ' Nouvelle vérification : l'ancienne alerte est périmée et effacée,
                    ' seul le résultat fait foi.
                    EffacerAlerteJeu()
                End If

                If Not inverseOK Then
                    ' With no .xgid, or no owner in it, the expected cube is "center". Otherwise
                    ' the owner is lowercased for comparison.
                    Dim videauCourant As String = If(departConforme Is Nothing, "center", If(departConforme.VideauProprietaire, "center").ToLowerInvariant())

                    ' Any value other than "white" or "black" is passed to the panel as "centre".
                    boardPanel.VideauErreurDepart = If(videauCourant = "white" OrElse videauCourant = "black", videauCourant, "centre")
                End If
                ' La revérification au clic porte sur tout : plateau, dés et videau.
                boardPanel.RevalidationSurClic = True

                If desVus.Length > 0 Then
                    ' Marquage des dés vus sur le plateau ; le message demande de les retirer
                    ' avant de cliquer pour revérifier.
                    AfficherAlerteJeu(messageDepart & vbCrLf & vbCrLf &
                                      If(boardPanel.DesDepart IsNot Nothing,
                                         Traduction.Tr("frmMatch.depart.DesEntoures", "Le ou les dés vus sont entourés en rouge sur le plateau.") & vbCrLf & vbCrLf, "") &
                                      Traduction.Tr("frmMatch.depart.CliquezPourReverifier", "Retirez les dés, puis cliquez sur ce message ou sur le plateau pour revérifier."), 0, True)
                    _revalidationDepartEnAttente = True
                    If _lblAlerteJeu IsNot Nothing Then _lblAlerteJeu.Cursor = Cursors.Hand
                ElseIf remarqueCouleurs <> "" Then
                    ' Couleurs inversées : alerte, et revérification au clic une fois les
                    ' couleurs corrigées sur le plateau.
                    AfficherAlerteJeu(remarqueCouleurs, 0, True)
                    _revalidationDepartEnAttente = True
                    If _lblAlerteJeu IsNot Nothing Then _lblAlerteJeu.Cursor = Cursors.Hand
                End If

                ' Uniquement des couleurs inversées (videau conforme, pas de dés ni d'empilement
                ' suspect) : la remarque sur les couleurs suffit dans la barre d'état.
                If remarqueCouleurs <> "" AndAlso
                   _pointsCouleursInverseesDepart.Count >= _pointsErreurDepart.Count AndAlso
                   inverseOK AndAlso desVus.Length = 0 AndAlso avertissementHauteurs = "" Then
                    RefreshStatus(remarqueCouleurs)
                Else
                    ' Empty lines are dropped and the rest joined with spaces into a single status
                    ' line.
                    RefreshStatus(Traduction.Tr("frmMatch.etat.AnomalieDepartCliquezSurPlateau", "Anomalie au départ — {0} Cliquez sur le plateau une fois corrigé pour revérifier.", String.Join(" ", lignes.Where(Function(l) l <> ""))))
                End If

            End If
            'OK, plateau et videau conformes
            If coupleOK AndAlso inverseOK Then
                ' Frame check display runs only when both checkers and cube passed.
                AfficherControleCadresDepart()
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message,
                Traduction.Tr("frmMatch.titre.VerificationPlateau", "Vérification du plateau"),
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            RefreshStatus(Traduction.Tr("frmMatch.etat.EchecVerificationPlateau", "Échec de la vérification du plateau"))
        Finally
            _visionOperationInProgress = False
        End Try
    End Function

    ''' <summary>Banc d'essai : rejoue l'archive d'un match passé (voir ExecuterBancEssaiAsync).
    ''' Refusé s'il est déjà en cours ; attend jusqu'à 60 s la fin d'une capture en cours, faute de
    ''' quoi on abandonne ; confirmation demandée si une pendule tourne. Deux choix : traces de
    ''' toutes les photos, puis mode enchaîné. La trace écrite est ouverte dans le Bloc-notes.</summary>
    Private Async Sub BancEssai_Click(sender As Object, e As EventArgs)
        ' A second click while the bench is running is refused outright.
        If _bancEssaiActif Then
            MessageBox.Show("Le banc d'essai est déjà en cours.", "Banc d'essai", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If _visionOperationInProgress Then
            RefreshStatus("Banc d'essai : attente de la fin de la capture en cours (caméra)…")
            Dim debutAttente As DateTime = DateTime.Now
            ' Polls every 500 ms for up to 60 s, about 120 checks. The await keeps the UI
            ' responsive meanwhile.
            While _visionOperationInProgress AndAlso (DateTime.Now - debutAttente).TotalSeconds < 60
                Await Task.Delay(500)
            End While
            If _visionOperationInProgress Then
                MessageBox.Show("Une capture est toujours en cours (Femto attend sans doute la caméra pour la vérification de départ). Attendez qu'elle se termine, ou fermez la caméra puis relancez le banc d'essai.", "Banc d'essai", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        End If
        If tmrClock IsNot Nothing AndAlso tmrClock.Enabled Then
            If MessageBox.Show("Une pendule tourne : le banc d'essai remet l'état du match en place à la fin, mais il vaut mieux le lancer hors match. Continuer ?",
                               "Banc d'essai", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return
            End If
        End If
        Dim racineArchives As String = DossierRacineArchivesMatchs()
        Using dialogue As New FolderBrowserDialog()
            dialogue.Description = "Dossier du match à rejouer (Documents\Femto\Matchs\<match>)"
            ' The archive root is preselected only if it exists. Otherwise the dialog opens at its
            ' default.
            If Directory.Exists(racineArchives) Then dialogue.SelectedPath = racineArchives
            If dialogue.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim reponseTouteLesPhotos As DialogResult = MessageBox.Show(
                "Écrire la trace de TOUTES les photos dans Banc_traces\ (coups « OK » compris) ?" & vbCrLf & vbCrLf &
                "Oui : toutes les photos (pour étudier un coup jugé « OK » parce que le match a fait la même erreur)." & vbCrLf &
                "Non : seulement les photos en écart (comme avant).",
                "Banc d'essai", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            ' Cancel on either question aborts before anything is replayed.
            If reponseTouteLesPhotos = DialogResult.Cancel Then Return
            Dim reponseDifferes As DialogResult = DialogResult.No
            reponseDifferes = MessageBox.Show(
                "Mode ENCHAÎNÉ (traitement du différé) ?" & vbCrLf & vbCrLf &
                "Oui : les coups s'enchaînent sur la position tenue par le banc, avec décrochage, rattrapage, réancrage et fin de manche comme en match." & vbCrLf &
                "Non : chaque photo contre la position du .xgid (comme avant).",
                "Banc d'essai", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If reponseDifferes = DialogResult.Cancel Then Return
            Try
                ' Yes to the first question traces every photo. Yes to the second selects chained
                ' mode.
                Dim traceEcrite As String = Await ExecuterBancEssaiAsync(dialogue.SelectedPath, reponseTouteLesPhotos = DialogResult.Yes, reponseDifferes = DialogResult.Yes)
                ' Notepad is Windows only; elsewhere the report stays in the match folder.
                If Not String.IsNullOrEmpty(traceEcrite) AndAlso File.Exists(traceEcrite) AndAlso Environment.OSVersion.Platform = PlatformID.Win32NT Then
                    ' The path is quoted so folders with spaces open correctly in Notepad.
                    Process.Start(New ProcessStartInfo("notepad.exe", """" & traceEcrite & """") With {.UseShellExecute = True})
                End If
            Catch ex As Exception
                MessageBox.Show("Banc d'essai interrompu : " & ex.Message, "Banc d'essai", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

End Class
