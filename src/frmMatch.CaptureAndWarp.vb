Imports System.Diagnostics
Imports System.Net.Mail
Imports System.IO
Imports Microsoft.VisualBasic.Devices
Imports System.Threading
Imports SD = System.Drawing
Imports SDI = System.Drawing.Imaging
Imports WF = System.Windows.Forms
Imports System.Runtime.InteropServices

Imports System.Text.Json
Imports System.Threading.Tasks
Imports Microsoft.Web.WebView2.Core
Imports System.Collections.Generic
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports System.Text.RegularExpressions


Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    Private _photoRecueCapture As Boolean
    Private _reussi As Boolean
    Private _dernierDiceOutputDirectoryDes As String
    Private _dernierBaseFileNameDes As String

#Region "Vérification de l'etat du plateau"

    Private Async Function RejouerPhotoBancAsync(chemin As String, entree As EntreeXgidBanc, precedente As String,
                                                 Optional etatChaine As EtatJeu = Nothing,
                                                 Optional ctxDiffere As ContexteDiffere = Nothing,
                                                 Optional desSaisis As (Integer, Integer) = Nothing,
                                                 Optional correctionAuto As ContexteCorrectionAutoBanc = Nothing) As Task(Of (BonCoup As String, NotationBanc As String, LigneJournal As String, Message As String, ResumeControle As String, ResumeCorrection As String, Resultat As ResultatEtatApplicatif))
        _lignesDernierTourBanc = Nothing
        _lignePhotoDepartBanc = ""
        ' Chaque photo est rejouée depuis zéro : on purge toute trace laissée
        ' par le coup précédent (essai/raison d'une correction auto le cas
        ' échéant).
        _essaiCorrectionAutoBanc = Nothing
        _raisonCorrectionAutoBanc = ""
        ' Chargement du warp de la photo, sans aucun mouvement de caméra.
        If Not ChargerWarpPourBanc(chemin) Then Return ("warp illisible", "", "-", "", "", "", Nothing)

        ' Seed strict : le XGID (avant le coup) donne la posture de départ ;
        ' sans XGID exploitable, le banc ne peut pas se caler et le coup est refusé.
        ' Au premier coup d'une manche, la posture d'avant le coup est la
        ' position de départ, qui ne dépend pas du joueur au trait.
        Dim depart As BackgammonTypes.BoardSnapshot
        If entree.PremierDeManche Then
            ' A separate BoardManager yields the starting snapshot without touching the current
            ' board.
            Dim bmGenese As New BoardManager()
            bmGenese.ResetStartingPosition()
            depart = bmGenese.CloneSnapshot()
        Else
            depart = SnapshotDepuisXgidBanc(entree.Avant)
        End If
        ' A missing XGID is tolerated only when a chained state can seed the board instead. The
        ' first move of a game always seeds from the fresh starting position.
        If depart Is Nothing AndAlso (etatChaine Is Nothing OrElse entree.PremierDeManche) Then Return ("XGID illisible", "", "-", "", "", "", Nothing)

        ' Seed incrémental : hors premier coup d'une manche, chaque photo
        ' démarre de l'état reconstitué du coup précédent quand il est fourni.
        If etatChaine IsNot Nothing AndAlso Not entree.PremierDeManche Then
            AppliquerEtatAuPlateau(etatChaine)
            _etatPrecedent = etatChaine.VersDictionnaire()
            _barrePrecedente = (etatChaine.BarreClair, etatChaine.BarreFoncee)
            _sortiesPrecedentes = (etatChaine.SortiesClair, etatChaine.SortiesFoncee)
        Else
            AppliquerPositionPourBanc(depart)
        End If

        Dim joueurCouleur = If(entree.Blanc, BackgammonTypes.PlayerColor.White, BackgammonTypes.PlayerColor.Black)
        Dim couleurAuTrait = CouleurInterne(joueurCouleur)
        ' Photo d'avant le coup : celle du coup précédent quand elle est
        ' disponible. Faute de quoi, aucune photo jointe n'est chargée.
        SyncLock _verrouPhotoAvantCoup
            ' The previous photo is released under the lock before clearing, so a first move never
            ' inherits the last game's photo.
            _photoAvantCoup?.Dispose()
            _photoAvantCoup = Nothing
            _photoAvantCoupNom = ""
        End SyncLock
        If Not String.IsNullOrEmpty(precedente) AndAlso Not entree.PremierDeManche AndAlso ChargerWarpPourBanc(precedente) Then
            MemoriserPhotoAvantCoup(precedente, "banc d'essai", ctxDiffere Is Nothing OrElse Not ctxDiffere.EnDiffere)
        ElseIf entree.PremierDeManche Then
            ' Au premier coup d'une manche, on cherche une photo de contrôle
            ' de départ conforme (verif_*.png). Faute de quoi, aucune photo
            ' jointe n'est chargée.
            Dim photoDepart = PhotoDepartConformeBanc(chemin, _dernierePhotoAutreMancheBanc)
            If photoDepart <> "" AndAlso ChargerWarpPourBanc(photoDepart) Then
                MemoriserPhotoAvantCoup(photoDepart, "départ conforme (banc d'essai)", True)
                _lignePhotoDepartBanc = $"         photo d'avant le premier coup : {Path.GetFileName(photoDepart)} (contrôle de départ, comme en match)"
            Else
                _lignePhotoDepartBanc = "         photo d'avant le premier coup : aucune photo de contrôle (verif_*.png) trouvée — dés cherchés sans elle, contrairement au match"
            End If
        End If
        ' Lecture des dés sur le warp existant de la photo, sans nouvelle
        ' prise de vue.
        _guidageSuspenduBanc = ctxDiffere IsNot Nothing AndAlso ctxDiffere.EnDiffere
        Dim captureResult = Await CaptureAndCreateWarpAsync(lireDes:=True, couleurJoueurAuTrait:=couleurAuTrait, warpExistant:=chemin)
        Dim valeurs = New List(Of Integer)(If(captureResult?.PipValues, New List(Of Integer)))
        Dim resumeDes = If(valeurs.Count = 0, "aucun", String.Join("-", valeurs)) &
                        If(_unsDouteuxDerniereCapture > 0, $" + {_unsDouteuxDerniereCapture} « 1 » douteux", "")
        ' L'état reconstitué du coup précédent
        Dim etatPrecedentCoup = _etatPrecedent
        Dim barrePrecedente = _barrePrecedente
        Dim sortiesPrecedentes = _sortiesPrecedentes
        Dim alternativesPossibles = New List(Of (Integer, Integer))(_alternativesDesDerniereCapture)
        Dim desDouteusCapture = New List(Of Integer)(_desDouteuxDerniereCapture)
        Dim desLocalisesCapture = New List(Of DiceDetectionResult)(_desLocalisesDerniereCapture)
        Dim desSuspectsCapture = New List(Of OpenCvSharp.Point)(_desSuspectsDerniereCapture)
        Dim nbUnsDouteuxCapture = _unsDouteuxDerniereCapture
        Dim centresUnsDouteuxCapture = New List(Of Point2d)(_centresUnsDouteuxDerniereCapture)
        Dim remplacantsRefuses = New List(Of (Point2d, Point2d, Integer))(_remplacantsRefusesDerniereCapture)

        ' Dés fixés à la saisie : purge de tout ce qui aurait pu être déduit
        ' autrement du cliché, pour que la phase qui suit ne voie que les valeurs
        ' de l'utilisateur.
        If desSaisis.Item1 >= 1 AndAlso desSaisis.Item1 <= 6 AndAlso
           desSaisis.Item2 >= 1 AndAlso desSaisis.Item2 <= 6 Then
            valeurs = New List(Of Integer) From {desSaisis.Item1, desSaisis.Item2}
            alternativesPossibles.Clear()
            desDouteusCapture.Clear()
            nbUnsDouteuxCapture = 0
            centresUnsDouteuxCapture.Clear()
            remplacantsRefuses.Clear()
        End If

        ' Plafonds calculés sur l'état du coup précédent, seulement quand le
        ' guidage par partie est permis.
        Dim parPartiePossible = GuidageParPartiePermis()
        ' Without per-game guidance, both totals get the same fixed value instead of being derived
        ' from the previous state.
        Dim totauxMax = If(parPartiePossible, CalculerTotauxVisiblesMaximum(couleurAuTrait), (PasAngleModeleVideau, PasAngleModeleVideau))
        Dim dameMinMax = If(parPartiePossible, DamesAttenduesCameraDepuisEtat(etatPrecedentCoup), Nothing)
        Dim dameMaxMax = If(parPartiePossible, DamesMaximumCameraDepuisEtat(etatPrecedentCoup, barrePrecedente, sortiesPrecedentes, couleurAuTrait), Nothing)
        ' Uses the values after any override by entered dice, so a bear-off check always matches
        ' the dice the analysis receives.
        Dim retourPossible = JoueurPeutSortirCeTour(couleurAuTrait, valeurs)
        Dim premierDeManche = entree.PremierDeManche

        ' Calcul du mouvement de l'état, hors du thread de l'interface.
        Dim lignesTour = New List(Of String)()
        ' The field and the local name the same list, so lines added during the turn are visible
        ' through the field. It was reset to Nothing at entry.
        _lignesDernierTourBanc = lignesTour
        Dim resumeCorrection = ""
        ' Runs on the thread pool so the interface stays responsive. Every other argument was
        ' computed beforehand on the calling thread.
        Dim resultRejoueur = Await Task.Run(Function() CalculerMouvementEtat(chemin, _etatPrecedent, barrePrecedente, sortiesPrecedentes, couleurAuTrait, valeurs, retourPossible, premierDeManche, totauxMax, dameMinMax, dameMaxMax,
                                                                          desLocalisesCapture, desSuspectsCapture, nbUnsDouteuxCapture, centresUnsDouteuxCapture, remplacantsRefuses,
                                                                          alternativesPossibles, desDouteusCapture, lignesTour, False))

        If resultRejoueur Is Nothing Then Return ("analyse impossible", "", resumeDes, "", "", "", Nothing)
        ' CRLF must be replaced before LF. In the other order, a CR would be left behind in the
        ' single-line summary.
        Dim resumeControle = If(resultRejoueur.ResumeControle, "").Replace(vbCrLf, " ").Replace(vbLf, " ").Trim()
        Return (resultRejoueur.Statut, NotationBanc(resultRejoueur, joueurCouleur), resumeDes,
                If(resultRejoueur.Message, ""), resumeControle, resumeCorrection, resultRejoueur)
    End Function

    ' Prend une photo (ou reprend un warp existant), crée le warp et lit
    ' les dés.
    Private Async Function CaptureAndCreateWarpAsync(Optional lireDes As Boolean = True, Optional couleurJoueurAuTrait As Integer = 0, Optional warpExistant As String = Nothing) As Task(Of CaptureResult)
        ' A second capture is refused with an empty result rather than an exception, so callers
        ' just see no dice.
        If _visionOperationInProgress Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.CaptureEstDejaCours", "Une capture est déjà en cours"))
            Return New CaptureResult()
        End If
        ' Banc d'essai sans warp existant : aucune capture n'est faite.
        If _bancEssaiActif AndAlso String.IsNullOrEmpty(warpExistant) Then
            Return New CaptureResult()
        End If
        _visionOperationInProgress = True
        ' Every per-capture result is cleared first, so an early return never exposes a previous
        ' capture's dice.
        _desLocalisesDerniereCapture = New List(Of DiceDetectionResult)()
        _desSuspectsDerniereCapture = New List(Of OpenCvSharp.Point)()
        _unsDouteuxDerniereCapture = 0
        _unsMisEnDoute = New List(Of DiceCandidateEvaluation)()
        _analysesUnsDouteux = New HashSet(Of DicePipAnalysis)()
        _centresUnsDouteuxDerniereCapture = New List(Of Point2d)()
        _remplacantsRefusesDerniereCapture = New List(Of (Point2d, Point2d, Integer))()

        ' Only a fresh photo records the XGID count and the photo from before the move. A reused
        ' warp leaves them unchanged.
        If String.IsNullOrEmpty(warpExistant) Then
            _coupsXgidAvantCapture = NombreCoupsXgidInscrits()
            _notationMoteurPhoto = ""
            ' Début propre de chaque capture : on note la photo d'avant le
            ' coup avant toute chose.
            NoterPhotoAvantCoupAuDebutCapture()
        End If
        FixerContexteDesCampImmobile(couleurJoueurAuTrait)

        Try
            RefreshStatus(Traduction.Tr("frmMatch.etat.CapturePhotoCours", "Capture de la photo en cours..."))

            _photoRecueCapture = False
            Dim photoPriseVector = "" ' pour utilisation dans un thread

            If String.IsNullOrEmpty(warpExistant) Then
                Try
                    ' on passe en mode Wi-Fi et obtient un chemin d'image
                    photoPriseVector = Await ModuleCapture.CaptureWiFiAsync(AddressOf NotifierCamera)
                Finally
                    ' Set even when the capture throws, so waiters are not left pending.
                    _photoRecueCapture = True
                End Try
                ChronoEtape("capture photo (Wi-Fi)")
                ' An empty path ends the capture here, and the Finally block still clears the busy
                ' flag.
                If String.IsNullOrWhiteSpace(photoPriseVector) Then
                    RefreshStatus(Traduction.Tr("frmMatch.etat.AucunePhotoRecue", "Aucune photo reçue"))
                    Return New CaptureResult()
                End If
            Else
                _photoRecueCapture = True
            End If

            ' Résolution du chemin d'analyse et chargement du profil
            Dim cheminProfilAnalyse = Me.CheminProfilAnalyse()
            Dim dossierWarp = Path.Combine(AppContext.BaseDirectory, "Warp")
            ' Thrown into the Catch below, which shows the message and returns an empty result.
            If Not _warpCalibration.LoadModel(cheminProfilAnalyse) Then
                Throw New InvalidOperationException("Impossible de charger ProfilActuel.json.")
            End If
            ModuleCapture.ConfigurerDepuisProfil(_warpCalibration)
            ChronoEtape("chargement du profil")

            ' Chaque modification remonte dans l'historique, pour qu'on puisse
            ' toujours revenir à une valeur antérieure.
            ArchiverProfilSiModifie()

            ' La photo claire (originale) est sauvegardée sans correction colorimétrique.
            Dim clairImageFileName As String = If(String.IsNullOrEmpty(warpExistant),
                                            Path.Combine(dossierWarp, "warp_" & DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") & ".png"),
                                            warpExistant)

            If String.IsNullOrEmpty(warpExistant) Then
                ' An existing warp is read as is and never rewritten.
                Await Task.Run(Sub() ModuleCapture.SauvegarderWarpClair(_reussi, _warpCalibration, clairImageFileName))
                If _reussi Then ArchiverWarpFichier(clairImageFileName)
            End If
            ' Without dice reading, the result carries only the file name and PipValues stays
            ' unset.
            If Not lireDes Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.PhotoPriseSansLecture", "Photo prise (sans lecture des dés)."))
                Return New CaptureResult() With {.WarpFileName = clairImageFileName}
            End If

            Dim templatesDirectory = Path.Combine(AppContext.BaseDirectory, "Warp", "Dice")

            Dim erreurFinale As Integer = 0

            Dim diceValues As New List(Of Integer)
            Dim detectionsDes As New List(Of DiceDetectionResult)
            Dim mesuresDes As New List(Of (Valeur As Integer, X As Double, Y As Double))

            Dim valeurCandidate = Await Task.Run(Function() LireDesCoupAvecFallback(_reussi, _warpCalibration, photoPriseVector, warpExistant, templatesDirectory, diceValues, detectionsDes, mesuresDes, erreurFinale))
            _desLocalisesDerniereCapture = detectionsDes
            ' Comparaison avec les dés lus à la capture précédente.
            _desImmobilesDerniereCapture = _comparerDesAvecCapturePrecedente AndAlso DesImmobiles(_desLusDerniereCapture, mesuresDes)
            _comparerDesAvecCapturePrecedente = False
            _desLusDerniereCapture = mesuresDes

            Dim texteDes As String
            If diceValues.Count = 2 Then
                texteDes = $"Dés lus : {diceValues(0)} et {diceValues(1)}."
            ElseIf diceValues.Count = 1 Then
                texteDes = "Lecture incomplète : 1/2 " & $"(valeur lue : {diceValues(0)})."
            Else
                texteDes = "Lecture des dés impossible : 0/2."
            End If

            RefreshStatus(Traduction.Tr("frmMatch.etat.CandidatsDetectes", "{0} Dés candidats détectés : {1}.{2}", texteDes, valeurCandidate, ""))

            Return New CaptureResult() With {.WarpFileName = clairImageFileName, .PipValues = diceValues}

        Catch ex As Exception
            MessageBox.Show(ex.Message, Traduction.Tr("frmMatch.titre.CaptureWarp", "Capture et warp"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            RefreshStatus(Traduction.Tr("frmMatch.etat.EchecCreationWarp", "Échec de la création du warp"))
            Return New CaptureResult()
        Finally
            _visionOperationInProgress = False
        End Try
    End Function

    ''' <summary>
    ''' Traite les commandes de correction de la position de départ :
    ''' « photo » (nouvelle photo de recalage), « trait » (bascule la couleur
    ''' au trait), « depart » (position de départ), « vider » (vide la
    ''' position), « valider » (valide la correction), « annuler »
    ''' (abandonne la correction).
    ''' </summary>
    Private Async Sub Edition_Commande(sender As Object, commande As String)
        ' Hors d'une correction de position, la commande est ignorée.
        If Not CorrectionPositionEnCours Then Return
        ' Pendant la prise d'une photo de recalage, les commandes sont ignorées.
        If RecalagePlateauEnCours AndAlso _recalagePhotoEnCours Then Return
        ' Quand le recalage n'était pas nécessaire, l'annulation est déjà
        ' traitée par RecalageSansAnnulation.
        If commande = "annuler" AndAlso RecalageSansAnnulation() Then Return
        ' Unknown commands fall through with no effect. The Async Sub means exceptions from the
        ' photo command cannot reach the caller.
        Select Case commande
            Case "photo" : Await NouvellePhotoRecalageAsync()
            Case "trait" : ChangerJoueurAuTraitRecalage()
            Case "depart" : Correction_PositionDepart()
            Case "vider" : Correction_Vider()
            Case "valider" : Correction_Valider()
            Case "annuler" : Correction_Annuler()
        End Select
    End Sub

#End Region


End Class
