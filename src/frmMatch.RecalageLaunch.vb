Option Explicit On
Option Infer On
Option Strict On
Imports OpenCvSharp
Imports Femto.BackgammonLegacy.Sdk
Imports Femto.BackgammonTypes
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class frmMatch
    Inherits Form

    Private Async Sub RecalagePlateau_Click(sender As Object, e As EventArgs)
        ' This stops a second click from starting a recalage or correction on top of one that is
        ' running.
        If RecalagePlateauEnCours OrElse CorrectionPositionEnCours Then Return

        ' Garde-fous : pas de match, pas en mode manuel, pas de manche entamée (le contrôle
        ' de départ s'en charge à ce stade-là), une photo déjà en cours d'analyse, une
        ' correction ou un retraitement en cours, ou un coup annulé en attente.
        Dim refus As String = Nothing
        ' The checks run in order and only the first refusal is shown.
        If Not _matchInitialized Then
            refus = Traduction.Tr("recalagePlateau.refusMatch", "Créez d'abord un match.")
        ElseIf Not _modeAutomatique Then
            refus = Traduction.Tr("recalagePlateau.refusManuel", "En mode manuel, utilisez « Corriger la position… ».")
        ElseIf _etatPrecedent Is Nothing Then
            refus = Traduction.Tr("recalagePlateau.refusDepart", "La manche n'a pas encore commencé : utilisez le contrôle de départ.")
        ElseIf _visionOperationInProgress OrElse _appuiAnalyseEnCours Then
            refus = Traduction.Tr("recalagePlateau.refusPhoto", "Une photo est en cours d'analyse : réessayez dans un instant.")
        ElseIf RetraitementEnCours OrElse CorrectionCoupEnCours Then
            refus = Traduction.Tr("recalagePlateau.refusCorrection", "Terminez d'abord la correction ou le retraitement en cours.")
        ElseIf AnnulationCoupEnAttente Then
            refus = Traduction.Tr("recalagePlateau.refusAnnulation", "Un coup annulé attend d'être rejoué : rejouez-le d'abord.")
        End If
        If refus IsNot Nothing Then
            MessageBox.Show(Me, refus, Traduction.Tr("recalagePlateau.titre", "Repartir de la position du plateau"),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Videau proposé mais pas encore pris ni refusé : on propose de l'annuler d'abord.
        If boardPanel.DoublingCubeProposed Then
            Dim choix = MessageBox.Show(Me, Traduction.Tr("recalagePlateau.questionVideau",
                "Une proposition de videau est en cours. L'annuler (« Doubles » retiré de la notation) " &
                "et repartir de la position du plateau ?"),
                Traduction.Tr("recalagePlateau.titre", "Repartir de la position du plateau"),
                MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If choix <> DialogResult.Yes Then Return
            ' Cancelling the proposal can fail. The recalage then stops and the cube must be
            ' answered first.
            If Not AnnulerPresentationEnCours() Then
                MessageBox.Show(Me, Traduction.Tr("recalagePlateau.refusVideau",
                    "La proposition de videau n'a pas pu être annulée : répondez-y d'abord (1 ou 0 du pavé, ou Prend / Passe)."),
                    Traduction.Tr("recalagePlateau.titre", "Repartir de la position du plateau"),
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        End If
        ' Retour à la position en direct si l'on consultait une position passée.
        If _inspecting Then RestoreLivePosition()

        ' Recalage demandé : nouvelle photo, le trait revient au joueur opposé au joueur actif.
        Await LancerRecalagePlateauAsync(Nothing,
            joueurAuTrait:=If(_joueurActif = BackgammonTypes.PlayerColor.Black, BackgammonTypes.PlayerColor.White, BackgammonTypes.PlayerColor.Black),
            couleurDecrochage:=0)
    End Sub

    ''' <summary>
    ''' Lance le recalage du plateau : met la pendule en pause, garde le plateau tel qu'il est,
    ''' ramasse les dés lus à la dernière capture, prend (ou reprend) une photo du plateau et
    ''' ouvre la feuille de correction de position avec la position proposée. Voir
    ''' FinRecalagePlateau pour la suite.
    ''' </summary>
    ''' <param name="warpExistant">Photo déjà recadrée à reprendre telle quelle ; Nothing →
    ''' nouvelle capture.</param>
    ''' <param name="joueurAuTrait">Le joueur à qui c'est le tour de jouer dans la position à
    ''' recaler.</param>
    ''' <param name="couleurDecrochage">1 ou 2 : couleur interne du joueur dont le coup n'a pas
    ''' été compris au décrochage ; 0 → recalage demandé depuis le menu.</param>
    Private Async Function LancerRecalagePlateauAsync(warpExistant As String,
                                                      joueurAuTrait As PlayerColor,
                                                      couleurDecrochage As Integer) As Task
        ' The clock state is recorded before Stop, because after Stop it can no longer tell
        ' whether the clock was running or already paused.
        _recalagePenduleTournait = tmrClock.Enabled
        _recalagePauseAvant = _penduleEnPause
        tmrClock.Stop()
        _penduleEnPause = True  ' pendule arrêtée pendant la correction de position
        AfficherBoutonPause()
        _recalagePlateauEnCours = True
        ' Only 1 or 2 mark a launch after a misread move. Any other value, including 0, is treated
        ' as a request from the menu.
        _recalageDecrochage = (couleurDecrochage = 1 OrElse couleurDecrochage = 2)
        _recalageCouleurDecrochage = couleurDecrochage
        ' Plateau tel qu'il est là, avant le recalage.
        _recalagePlateauAvant = _boardManager.CloneSnapshot
        _recalageJoueurAuTrait = joueurAuTrait
        _recalageExplication = Nothing
        _recalageDesSaisis = (0, 0)
        _recalageVideauModifie = False
        _recalageFenetreOuverte = False
        _recalageDesDerniereFenetre = (0, 0)
        _recalageDesGardesMalgreAvis = False
        _recalageCoupIllegalInscrit = ""
        ' Les valeurs de dés lues à la dernière capture (1 à 6 seulement).
        _recalageDesLus = If(_desLusDerniereCapture, New List(Of (Couleur As Integer, X As Double, Y As Double))) _
            .Select(Function(d) d.Item1).Where(Function(v) v >= 1 AndAlso v <= 6).ToList
        MasquerPhotoSurPlateau()
        EffacerAlerteJeu()
        JournaliserEvenement("Repartir de la position du plateau : " &
            If(_recalageDecrochage, $"lancé au décrochage (coup de {NomJoueurCouleur(JoueurDepuisCouleurInterne(couleurDecrochage))} non compris)", "demandé") &
            ", pendule en pause.")

        ' The photo is taken and read before the sheet opens, so the sheet opens on the proposed
        ' position already written to the board.
        Dim photoNonLue As Boolean = Not Await PrendrePhotoRecalageAsync(warpExistant)
        ' A False result with RecalageSansAnnulation() true still opens the sheet, with no
        ' position, waiting for a new photo. Otherwise an empty _recalageWarp means nothing was
        ' read and the recalage is abandoned.
        If photoNonLue AndAlso RecalageSansAnnulation() Then
            ' Photo illisible : la feuille s'ouvre quand même, en attente d'une nouvelle photo.
            CommencerCorrectionPositionDepart(Nothing, AddressOf FinRecalagePlateau)
            AfficherMessageRecalage()
            AlerteRecalage(Traduction.Tr("recalagePlateau.alerte.PhotoAttendue",
                    "Femto n'a pas compris le coup de {0} et la photo est illisible : " &
                    "« Nouvelle photo » (ou Espace), vérifiez le plateau, puis Valider.",
                    NomJoueurCouleur(JoueurDepuisCouleurInterne(_recalageCouleurDecrochage))), 0, False)
        ElseIf String.IsNullOrEmpty(_recalageWarp) Then
            ' Aucune photo lisible : rien n'est changé, autant le dire.
            TerminerRecalagePlateau(False)
            AfficherAlerteJeu(Traduction.Tr("recalagePlateau.alerte.Abandon",
                "Repartir de la position du plateau : pas de photo lisible, rien n'est changé. " &
                "Réveillez la caméra, puis relancez Outils > Repartir de la position du plateau."), 0, False)
        Else
            ' La position proposée est affichée : la feuille de correction s'ouvre dessus.
            CommencerCorrectionPositionDepart(Nothing, AddressOf FinRecalagePlateau)
            AfficherMessageRecalage()
            ValiderRecalageSiCoupRetrouve()
        End If
    End Function

    ''' <summary>
    ''' Lance le recalage du plateau après un désaccord de la reconnaissance du dernier coup :
    ''' attend que la caméra soit libre, vérifie que le recalage est toujours possible, puis
    ''' recale le plateau en donnant le trait à l'autre joueur.
    ''' </summary>
    ''' <param name="warpFileName">Nom de fichier du recadrage du plateau à reprendre.</param>
    ''' <param name="couleurJoueur">Couleur interne (1 ou 2) du joueur dont le coup n'a pas
    ''' été compris.</param>
    Private Async Sub LancerRecalageApresDecrochage(warpFileName As String, couleurJoueur As Integer)
        Try
            ' Une analyse encore en cours lit elle aussi la caméra : on attend qu'elle se
            ' termine, dans une limite de tentatives.
            Dim tentatives As Integer = 0
            ' The wait is bounded at 600 times the MinimumPixelsCouleurUniqueDepart delay. The
            ' conditions are rechecked below in case the camera is still busy.
            Do While (_appuiAnalyseEnCours OrElse _repriseAnalyseEnCours OrElse _visionOperationInProgress) AndAlso tentatives < 600
                Await Task.Delay(MinimumPixelsCouleurUniqueDepart)
                tentatives += 1
            Loop
            ' La situation a pu changer pendant l'attente : on ne recale que si tout le permet encore.
            If _appuiAnalyseEnCours OrElse _repriseAnalyseEnCours OrElse _visionOperationInProgress OrElse
               Not RecalageAuDecrochagePossible() OrElse
               Not DiffereEnCours() OrElse Not _matchInitialized OrElse _matchTermine OrElse
               boardPanel.DoublingCubeProposed OrElse
               _differe.PeriodeEnCours Is Nothing OrElse _differe.PeriodeEnCours.Coups.Count <> 1 Then
                ' The flag is cleared here and again in Finally, which runs on this Return as
                ' well.
                _recalageAuDecrochageImminent = False
                RafraichirAffichageDiffere()
                Return
            End If
            ' Retour à la position en direct si l'on consultait une position passée.
            If _inspecting Then RestoreLivePosition()
            ' Internal colours are 1 and 2, so 3 - c gives the opponent: 1 → 2 and 2 → 1. The move
            ' goes to the other player.
            Dim joueurAuTrait = JoueurDepuisCouleurInterne(3 - couleurJoueur)
            Await LancerRecalagePlateauAsync(warpFileName, joueurAuTrait, couleurJoueur)
        Catch
        Finally
            _recalageAuDecrochageImminent = False
            ' The display is refreshed only when no recalage stayed open. An open sheet manages
            ' its own display.
            If Not RecalagePlateauEnCours Then RafraichirAffichageDiffere()
        End Try
    End Sub

    ''' <summary>
    ''' Prend (ou reprend) une photo du plateau pour le recalage, la lit et affiche la position
    ''' proposée sur le plateau.
    ''' </summary>
    ''' <param name="warpExistant">Photo déjà recadrée à reprendre si elle est encore
    ''' disponible ; Nothing → nouvelle capture.</param>
    ''' <returns>True quand la position proposée est affichée ; False si une photo est déjà en
    ''' cours ; sinon, en cas d'échec, True seulement si une photo précédente du recalage reste
    ''' retenue.</returns>
    Private Async Function PrendrePhotoRecalageAsync(Optional warpExistant As String = Nothing) As Task(Of Boolean)
        ' Re-entrancy guard. The Finally clears it on every path, exceptions included. Returning
        ' False here makes the caller treat the attempt as unread.
        If _recalagePhotoEnCours Then Return False
        _recalagePhotoEnCours = True
        Try
            Dim reprise = warpExistant
            ' A warp that is no longer available falls back to a new capture instead of failing.
            If Not String.IsNullOrEmpty(reprise) AndAlso Not WarpDisponible(reprise) Then reprise = Nothing
            If String.IsNullOrEmpty(reprise) Then
                ' Pas (ou plus) de photo dont reprendre les données : on en prend une.
                RefreshStatus(Traduction.Tr("recalagePlateau.etat.Photo", "Repartir de la position du plateau : photo en cours…"))
                ChronoDemarrer()
                Dim result = Await CaptureAndCreateWarpAsync(False, 0, Nothing)
                If result IsNot Nothing Then ChronoTerminer(result.WarpFileName, "recalage du plateau")
                If result Is Nothing OrElse String.IsNullOrEmpty(result.WarpFileName) Then
                    AlerteRecalage(Traduction.Tr("recalagePlateau.alerte.PasDePhoto",
                        "Repartir de la position du plateau : aucune photo reçue de la caméra. " &
                        "Réveillez la caméra, puis « Nouvelle photo » (ou Espace)."), 0, False)
                    ' Nothing and "" compare equal in VB, so this returns True only when an
                    ' earlier photo of this recalage is still kept. The caller then keeps the
                    ' sheet open; on a first attempt it abandons.
                    Return _recalageWarp <> ""  ' feuille neuve pas encore ouverte : on abandonne ; feuille ouverte : on reste
                End If
                reprise = result.WarpFileName
            End If
            Dim lecture As List(Of CheckerDetector.ZoneDetectionResult) = Nothing
            Dim videau As VideauBande = Nothing
            ' These are the defaults kept when the strip is never measured, for example when the
            ' lambda returns early on a Nothing warp.
            videau.Trouve = False
            videau.Place = "absent"
            videau.Detail = "non mesuré"
            ' This is set before Task.Run so that the click guard and the wait loop see vision as
            ' busy. The inner Finally clears it even if the read throws.
            _visionOperationInProgress = True
            Try
                ' Lecture hors interface (voir CollecterLectureTraitEtDes dans
                ' FemtoBgMatch.PriseDecisions.vb) : le thread visuel ne doit pas rester bloqué.
                Await Task.Run(Sub()
                    ' reprise always holds a photo here: a missing one was captured above.
                    Dim warp As String = reprise
                    ' Returning here leaves lecture as Nothing, which leads to the
                    ' unreadable-photo branch below.
                    If warp Is Nothing Then Return
                    ' Bande du videau lue sur la photo recadrée.
                    videau = LocaliserVideauBande(warp)
                    ' Lecture de la position ; l'état précédent sert de référence à la position
                    ' proposée (PositionProposeeRecalage).
                    lecture = TwoStepFromWarp(warp)
                End Sub)
            Finally
                _visionOperationInProgress = False
            End Try
            If lecture Is Nothing Then
                AlerteRecalage(Traduction.Tr("recalagePlateau.alerte.PhotoIllisible",
                    "Repartir de la position du plateau : photo illisible. « Nouvelle photo » (ou Espace)."), 0, False)
                ' Feuille neuve pas encore ouverte : on abandonne ; feuille ouverte : on reste
                Return _recalageWarp <> ""
            End If
            ' The reference state combines the previous position with its bar and borne-off
            ' counts, so the proposal is built against the full prior state.
            Dim etatRef = EtatJeuDepuisReference(_etatPrecedent, _barrePrecedente, _sortiesPrecedentes)
            Dim notes As New List(Of String)
            Dim etatNouveau = PositionProposeeRecalage(lecture, etatRef, notes)
            ' The warp is recorded only after a successful read. A later failed photo therefore
            ' leaves the previous one in place, and the failure returns in this method report True
            ' against it.
            _recalageWarp = reprise
            _recalageVideau = videau
            _recalageNote = String.Join(" ; ", notes)
            ' Position proposée affichée telle quelle, sans validation.
            EcrireEtatSurPlateauRecalage(etatNouveau)
            ' Une feuille déjà ouverte (« nouvelle photo ») est simplement rafraîchie.
            If CorrectionPositionEnCours Then
                AfficherMessageRecalage()
            End If
            Return True
        Catch ex As Exception
            AlerteRecalage(Traduction.Tr("recalagePlateau.alerte.Erreur",
                "Repartir de la position du plateau : erreur pendant la photo ({0}). " &
                "« Nouvelle photo » (ou Espace).", ex.Message), 0, False)
            Return _recalageWarp <> ""
        Finally
            _recalagePhotoEnCours = False
        End Try
    End Function

    ''' <summary>
    ''' Lecture d'une photo redressée du recalage en deux temps : les dés d'abord (ceux que la
    ''' dernière capture a localisés, sans comparaison à la photo d'avant le coup), dont les slots
    ''' sont écartés, puis les dames, sans attendu puisque la position est à retrouver. Zones au
    ''' repère caméra (PositionProposeeRecalage les ramène au jeu) ; Nothing si la photo est
    ''' illisible.
    ''' </summary>
    Private Function TwoStepFromWarp(warp As String) As List(Of CheckerDetector.ZoneDetectionResult)
        Using image As Mat = LireWarp(warp)
            If image Is Nothing OrElse image.Empty() Then Return Nothing
            Dim slotsDes As HashSet(Of String) = ConstruireSlotsOccupesParDes(_desLocalisesDerniereCapture)
            Using annote As Mat = image.Clone()
                Return CheckerDetector.AnalyserPlateau(_warpCalibration, image, annote, slotsDes)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' « Nouvelle photo » (ou Espace) pendant que la feuille de recalage est ouverte : reprend
    ''' une photo du plateau et affiche la position proposée.
    ''' </summary>
    Private Async Function NouvellePhotoRecalageAsync() As Task
        ' This is ignored outside a recalage, while a photo is being taken, or while the window is
        ' open. This keeps a new capture from competing with an open dialog.
        If Not RecalagePlateauEnCours OrElse _recalagePhotoEnCours OrElse _recalageFenetreOuverte Then Return
        JournaliserEvenement("Repartir de la position du plateau : nouvelle photo.")
        ' The move check runs only when a position was actually shown.
        If Await PrendrePhotoRecalageAsync() Then
            ValiderRecalageSiCoupRetrouve()
        End If
    End Function

End Class
