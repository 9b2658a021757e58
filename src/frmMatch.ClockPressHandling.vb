Option Strict On
Option Explicit On

Imports Femto.Config
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports OpenCvSharp
Imports System.Text.RegularExpressions
Imports System.Net.Sockets
Imports System.Drawing.Drawing2D
Imports System.Net.Mail
Imports Femto.Modules
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    Private Const DelaiPhotoAvantSuspensionMs As Integer = 3000

    Private _videauTrouvePhoto As Boolean
    Private _videauXPhoto As Double
    Private _videauYPhoto As Double

    ''' <summary>
    ''' Meme traitement que <see cref="BoardPanel_DiceClicked"/> (validation du tour via les des),
    ''' mais declenche par l'appui sur une pendule.
    ''' </summary>
    Private Async Function TraiterAppuiPenduleAsync(ByVal sender As Object, ByVal e As EventArgs, ByVal etat As EtatAppuiPendule) As Task
        ' This check comes first, so that during a correction a clock press never reaches any
        ' validation or capture path.
        If Me.CorrectionCoupEnCours Then
            ' Correction d'un coup en cours : pendule aveugle. L'utilisateur doit valider (clic dés) ou
            ' annuler (clic zone d'annulation). Appuyer sur la pendule elle-même ne change rien
            ' et ne doit surtout pas valider ou soumettre quoi que ce soit.
            RefreshStatus(Traduction.Tr("frmMatch.etat.CorrectionCoupCoursPenduleIgnoree", "Correction du coup en cours : pendule ignorée — validez (clic sur les dés du plateau) ou annulez (à gauche du plateau)."))
            Return
        End If

        ' A second capture must not overlap one that is still running.
        If _visionOperationInProgress Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.CaptureEstDejaCoursPendule", "Une capture est déjà en cours — pendule ignorée"))
            Return
        End If

        ' Le banc d'essai tourne hors match : un appui de pendule ne doit pas toucher a l'horloge
        ' ni declencher de photo tant qu'il est en cours.
        If _bancEssaiActif Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.BancEnCoursPenduleIgnoree", "Banc d'essai en cours : pendule ignorée."))
            Return
        End If

        ' Garde : avant initialisation ou sans moveManager, ignorer
        If Not _matchInitialized OrElse _moveManager Is Nothing Then Return

        If _matchTermine Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.MatchTerminePenduleIgnoree", "Match terminé : pendule ignorée."))
            Return
        End If

        ' Mode manuel : la pendule ne commande pas le calcul par camera. L'utilisateur valide son
        ' tour en cliquant sur les des du plateau, ou annule via la zone d'annulation a gauche.
        If ModeManuelPur() Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.ModeManuelPasPenduleValidez", "Mode manuel : pas de pendule — validez le tour en cliquant sur les dés du plateau."))
            Return
        End If

        ' En inspection d'un coup passe, une pression de pendule rend la position courante.
        ' Sans effet hors inspection.
        If _inspecting Then
            ' The live position is restored and processing continues. The press is still handled
            ' as a normal turn.
            RestoreLivePosition()
        End If

        If _firstRollPending Then
            If Not _modeAutomatique Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.ValidezAbordPremierJet", "Validez d'abord le premier jet"))
                Return
            End If
            Await GererPremierJetParCameraAsync(sender)
            Return
        End If

        Dim clock As Control = TryCast(sender, Control)
        Dim clockPlayer As PlayerColor = JoueurDePendule(clock)
        ' A sender that maps to no clock is ignored.
        If clockPlayer = PlayerColor.Aucun Then Return

        ' Videau propose : l'appui de pendule sert de reponse a la proposition ; il ne declenche
        ' pas le calcul d'un coup pendant ce lapse.
        If _modeAutomatique AndAlso boardPanel.DoublingCubeProposed Then
            ' Appui qui ne peut pas repondre a la proposition : ignore sans rien changer.
            If Not ReponseVideauParPenduleActive() Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.PropositionVideauCoursRepondezPar", "Proposition de videau en cours : répondez par Accepter ou Refuser sur le plateau."))
                Return
            End If
            Await TraiterReponseVideauParPenduleAsync(clockPlayer)
            Return
        End If

        Dim joueur As PlayerColor = clockPlayer

        ' This check runs only when the active player is White or Black. Pressing the clock of the
        ' player who just played is ignored and nothing is recorded.
        If _modeAutomatique AndAlso (_joueurActif = PlayerColor.White OrElse _joueurActif = PlayerColor.Black) AndAlso joueur <> _joueurActif Then
            AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.PendulePresseeDeuxFoisSuite", "Pendule de {0} pressée deux fois de suite : c'est à {1} de jouer. Appui ignoré, rien n'est enregistré.", NomJoueurCouleur(joueur), NomJoueurCouleur(_joueurActif)), 8000, True)
            Return
        End If

        If _modeAutomatique Then EffacerAlerteJeu()

        If Not _modeAutomatique Then
            ' Outside automatic mode, the move manager's current player decides which clock is
            ' valid.
            Dim currentColor As PlayerColor = _moveManager.CurrentPlayer
            If joueur <> currentColor Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.AppuyezSurPenduleJoueurActif", "Appuyez sur la pendule du joueur actif"))
                Return
            End If
        End If

        ' Si en pause, reprendre
        If _penduleEnPause Then
            _penduleEnPause = False
            tmrClock.Start()
            AfficherBoutonPause()
        End If

        ' En semi-auto et manuel : simplement appeler BoardPanel_DiceClicked
        If Not _modeAutomatique AndAlso Not _modeDiagnosticParallele Then
            ' Semi-automatic and manual modes stop here, so the clock snapshot and photo below are
            ' automatic and diagnostic only.
            BoardPanel_DiceClicked(boardPanel, EventArgs.Empty)
            Return
        End If

        ' En mode auto, gérer l'appui pendule comme un tour complet
        Dim sablierW As TimeSpan = _tempsBlanc
        ' Clock times are captured before the turn switch so that a camera timeout or a failed
        ' capture can put both clocks back to the moment of the press.
        Dim sablierB As TimeSpan = _tempsNoir
        Dim delaiCoupLie As Integer = _delayRestant

        ' Red-check: mémoriser les pendules à l'état d'appui du joueur actif
        MemoriserPendulesAppui(sablierW, sablierB)

        If _modeAutomatique Then

            boardPanel.DiceOwner = joueur
            boardPanel.Dice1Value = 0
            boardPanel.Dice2Value = 0
            ' The next player comes from the numeric values of PlayerColor: a press on White's
            ' clock gives 1 and any other colour gives 0, so this switch depends on those two enum
            ' values.
            Dim prochainJoueur As PlayerColor = CType(If(joueur <> PlayerColor.White, 0, 1), PlayerColor)  ' switch actif
            ' This is set before any await, so the late-photo branch below can tell that the turn
            ' switch has already been made.
            etat.Differe = True
            _joueurActif = prochainJoueur
            _delayRestant = _delayInitial
            ' Stop then Start restarts the timer interval, so the next tick for the new player
            ' counts from the press.
            If tmrClock.Enabled Then
                tmrClock.Stop()
                tmrClock.Start()
            End If
            AfficherDelai()
            UpdateClockHighlight()
            RefreshMatchUI()
            RefreshBoardUI()
            RefreshStatus(Traduction.Tr("frmMatch.etat.TourAnalyseCoupCours", "Tour de {0} — analyse du coup de {1} en cours...", NomJoueurCouleur(prochainJoueur), NomJoueurCouleur(joueur)))
        End If

        ' Reset du signal de photo impossible propre a cet appui, puis demarrage du chrono
        ' d'observation (mesure "pendule appuyee -> donnees lues").
        _appuiPhotoImpossible = PlayerColor.Aucun
        ChronoDemarrer()

        ' Capture active -> photo
        _desImmobilesDerniereCapture = False  ' Remis à zero avant la capture
        ' Comparaison des des avec la capture precedente seulement quand le refus est lie aux des
        ' et porte sur la couleur du joueur qui vient d'appuyer.
        _comparerDesAvecCapturePrecedente = _refusLieAuxDes AndAlso _coupRefusePourCouleur <> 0 AndAlso
            _coupRefusePourCouleur = CouleurInterne(joueur)
        ' The capture starts before the timeout race, so the delay measures the real capture time.
        Dim captureTask As Task(Of CaptureResult) = CaptureAndCreateWarpAsync(True, CouleurInterne(joueur), Nothing)
        Dim timeoutPhotoCoursPendule As Boolean = False

        ' En mode auto : si la photo n'est pas arrivee apres DelaiPhotoAvantSuspensionMs,
        ' l'horloge est arretee et le trait reste au joueur qui a appuye, en attendant la capture.
        If _modeAutomatique Then
            ' The timeout only suspends the clock. The capture task is not cancelled and is still
            ' awaited below.
            Dim captureCoursPendule As Task = Await Task.WhenAny(captureTask, Task.Delay(DelaiPhotoAvantSuspensionMs))
            ' The clock is stopped only if it is running, so a clock that is already paused gets
            ' no camera alert.
            If captureCoursPendule IsNot captureTask AndAlso Not _photoRecueCapture AndAlso tmrClock.Enabled Then
                tmrClock.Stop()
                timeoutPhotoCoursPendule = True
                ' The turn goes back to the presser while the photo is pending, because their move
                ' has not been taken into account yet.
                boardPanel.ActivePlayer = joueur
                _joueurActif = joueur
                UpdateClockHighlight()
                RefreshMatchUI()
                RefreshBoardUI()
                AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.CameraInjoignableRechercheCoursCoup", "Caméra injoignable : recherche en cours. Le coup de {0} n'est PAS encore pris en compte, pendule arrêtée. Ne touchez pas aux dames.", NomJoueurCouleur(joueur)), 0, True)
            End If
        End If

        Dim captureResult As CaptureResult = Await captureTask
        ' The comparison flag applies to this capture only, so it is cleared as soon as the
        ' capture returns.
        _comparerDesAvecCapturePrecedente = False
        Dim nextCarte As PlayerColor

        ' A photo that arrives after the timeout hands the turn over again and resets both clocks
        ' to the values at the press.
        If timeoutPhotoCoursPendule AndAlso Not String.IsNullOrEmpty(captureResult.WarpFileName) Then
            nextCarte = CType(If(joueur <> PlayerColor.White, 0, 1), PlayerColor)
            If Not etat.Differe Then boardPanel.ActivePlayer = nextCarte
            _joueurActif = nextCarte
            EffacerAlerteJeu()
            UpdateClockHighlight()
            RefreshMatchUI()
            RefreshBoardUI()
            _tempsBlanc = sablierW
            _tempsNoir = sablierB
            lblWhiteMain.Text = _tempsBlanc.ToString("mm\:ss")
            lblBlackMain.Text = _tempsNoir.ToString("mm\:ss")
            ' After a late photo, the full delay goes to the next player because the wait for the
            ' camera is charged to no one.
            _delayRestant = _delayInitial
            AfficherDelai()
            ' Relancer l'horloge, sauf si la pendule est en pause.
            If Not _penduleEnPause Then tmrClock.Start()
        End If

        ' Contrôle videau sur la photo capturee.
        If Not String.IsNullOrEmpty(captureResult.WarpFileName) Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.ControleVideauAnalysePhotoCours", "[Contrôle videau] Analyse de la photo en cours..."))
            ChronoEtape("(retour interface)")
            Await VerifierPropositionVideauAsync(captureResult.WarpFileName)
            ChronoEtape("videau : contrôle (dont détection des dames n°1)")
            ' Presentation du videau detectee : traitee a part, sans analyse du coup.
            If _modeAutomatique AndAlso Not AnnulationCoupAttenduePour(joueur) AndAlso Not PresentationIgnoreeApresRefus(joueur) AndAlso Not VideauAppartientAAdversaire(joueur) AndAlso PresentationVideauDetectee(joueur) Then
                ChronoTerminer(captureResult.WarpFileName, "présentation du videau")
                TraiterPresentationVideau(joueur)
                ' A cube presentation ends this press. No pile learning, cube reference update,
                ' board sync or move analysis is done for it.
                Return
            End If

            ' La base de la pile des sorties suit pas a pas.
            ApprendrePileSorties(joueur)

            ' La reference videau suit la derniere lecture videau reussie.
            MettreAJourReferenceVideauPhotoNormale()

            ' Grace a cette reference on définit la zone de recherche du videau.
            DefinirZoneVideauReference(_zoneVideauPhoto)

            ' Memorise la couleur du videau detectee, s'il est la, comme reference de couleur
            If _couleurVideauPhoto.HasValue Then _couleurVideauReference = _couleurVideauPhoto

            ' Memorise la derniere position trouvee du videau comme nouvelle reference.
            If _videauTrouvePhoto Then
                ' The reference position changes only when the cube was found. Otherwise the
                ' previous reference is kept.
                _videauRefTrouve = True
                _videauRefX = _videauXPhoto
                _videauRefY = _videauYPhoto
            End If
        Else
            ' Capture echouee : le videau n'est pas verifie.
            RefreshStatus(Traduction.Tr("frmMatch.etat.ControleVideauCaptureEchoueeVerification", "[Contrôle videau] Capture échouée, vérification non effectuée."))

            ' Capture echouee en mode auto : rendre le trait au joueur, restaurer les pendules
            ' et mettre en pause.
            If _modeAutomatique AndAlso (joueur = PlayerColor.White OrElse joueur = PlayerColor.Black) Then
                ' 1. Changement de trait
                _joueurActif = joueur
                boardPanel.ActivePlayer = joueur

                ' 2. Restore times and pause
                _tempsBlanc = sablierW
                _tempsNoir = sablierB
                lblWhiteMain.Text = _tempsBlanc.ToString("mm\:ss")
                lblBlackMain.Text = _tempsNoir.ToString("mm\:ss")
                ' The presser gets back their own remaining delay, not the full delay, because
                ' they will press again once the camera answers.
                _delayRestant = delaiCoupLie

                MettreEnPausePendule()
                ' This records who must press again. It is cleared at the start of every press.
                _appuiPhotoImpossible = joueur

                AfficherDelai()

                UpdateClockHighlight()
                RefreshMatchUI()
                RefreshBoardUI()

                AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.PhotoImpossibleCameraInjoignableCoup", "Photo impossible (caméra injoignable) : le coup de {0} n'a PAS été analysé. Pendule en pause. Laissez les dames en place ; quand la caméra répond, {1} rappuie sur sa pendule.", NomJoueurCouleur(joueur), NomJoueurCouleur(joueur)) & If(String.IsNullOrEmpty(ModuleCapture.DerniereErreurCapture), "", vbCrLf & vbCrLf & ModuleCapture.DerniereErreurCapture), 0, True)
                ' Clore le chrono de la pendule appuyee : la capture a echoue.
                ChronoTerminer("", "photo impossible")
                ' After a failed capture in automatic mode, the cube check, board sync and move
                ' analysis are skipped. In other modes a failure falls through, and the analysis
                ' below is guarded by the file name.
                Return
            End If
        End If

        ' Mode diagnostic parallele : confirmer le tour comme en mode manuel.
        If _modeDiagnosticParallele Then BoardPanel_DiceClicked(boardPanel, EventArgs.Empty)

        If Not String.IsNullOrEmpty(captureResult.WarpFileName) Then
            ChronoEtape("(référence videau)")
            NoterLectureDesStatistiques(joueur, captureResult.PipValues, False)
            Await SynchroniserPlateauDepuisPhotoAsync(captureResult.WarpFileName, captureResult.PipValues, _modeAutomatique, _etatPrecedent IsNot Nothing)
            ' Détection des dames n°2, juste apres la detection videau (qui inclut la detection des dames n°1).
            ChronoEtape("synchronisation du plateau (détection des dames n°2)")
            Dim couleurDetection As Integer = CouleurInterne(joueur)
            ' Dice that were not read count as 0. For example, with a single value read as 5, the
            ' dice become {5, 0}.
            Dim jetJoueur1 As Integer = If(captureResult.PipValues.Count >= 1, captureResult.PipValues(0), 0)
            Dim jetJoueur2 As Integer = If(captureResult.PipValues.Count >= 2, captureResult.PipValues(1), 0)
            ' L'attente d'annulation d'un coup est terminee par une lecture reussie de cette capture.
            TerminerAttenteAnnulationCoup(joueur, jetJoueur1, jetJoueur2)
            ' Red-check: mémoriser les des lus pendant l'appui du joueur actif
            MemoriserDesLusAppui(joueur, jetJoueur1, jetJoueur2)
            ' Ouverture refusee pour ce joueur sur un premier coup : compter les dames des zones de depart.
            If _ouvertureRefuseePour <> 0 AndAlso _ouvertureRefuseePour = couleurDetection AndAlso _etatPrecedent Is Nothing Then
                ' The last processed player is set before the await, so code that runs during the
                ' count sees this press.
                _dernierJoueurTraite = joueur
                _dernierEtaitPremierCoup = True
                Await CompterDamesZonesDepart(captureResult.WarpFileName, couleurDetection, New List(Of Integer) From {jetJoueur1, jetJoueur2})
            Else
                ' Avant d'ecraser _dernierEtaitPremierCoup, memoriser l'ouverture corrigeable.
                If _dernierEtaitPremierCoup Then MemoriserOuvertureCorrigeable()
                _dernierJoueurTraite = joueur
                _dernierEtaitPremierCoup = False
                Await AnalyserDeplacementTourAsync(captureResult.WarpFileName, couleurDetection, New List(Of Integer) From {jetJoueur1, jetJoueur2})
                ' Correction de l'ouverture si elle a ete demandee.
                If _correctionOuvertureDemandee Then Await CorrigerOuvertureAsync(captureResult.WarpFileName, couleurDetection, New List(Of Integer) From {jetJoueur1, jetJoueur2})
            End If
            ' Avertissement des des immobiles, emis apres les analyses, quand la derniere capture
            ' les a vus immobiles et que le coup refuse est celui de ce joueur.
            If _desImmobilesDerniereCapture AndAlso _coupRefusePourCouleur = couleurDetection Then AfficherAvertissementDesImmobiles()
        End If

        ' The flag is cleared again after the analyses, so a warning condition never carries over
        ' to the next press.
        _desImmobilesDerniereCapture = False
        ' The file name is empty when the capture failed outside automatic mode.
        ChronoTerminer(captureResult.WarpFileName, "")
    End Function

End Class
