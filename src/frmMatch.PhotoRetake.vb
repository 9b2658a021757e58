' Retakes the photo of the last analysed move. The click handler runs its guards in a fixed order,
' marks a retake as running and hands off to ReprendrePhotoAnalyseAsync. When the dice are
' required to have moved, that function first takes a comparison photo against the saved pre-move
' position. It keeps the recorded move if the capture fails, the dice stayed still, or the move
' fits the board but cannot be played with the new dice. Otherwise it rolls the move back
' (notation, board state, clock, photo) and reanalyses it from the new capture. The four fields
' below are one-shot or short-lived flags shared with the capture and analysis code.
Option Strict On

Imports System.Data
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports Femto.BackgammonTypes
Imports Femto.VitalsModels
Imports Femto.VitalsUi

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' Cleared before each capture and read right after it; when true, the dice did not move, so
    ''' the recorded move is kept, or a warning is shown after reprocessing. Reset to False on every
    ''' path that reads it.
    ''' </summary>
    Private _desImmobilesDerniereCapture As Boolean
    ''' <summary>
    ''' Raised only around the CaptureAndCreateWarpAsync calls of a retake and lowered straight
    ''' after; the first such call lowers it in a Finally block.
    ''' </summary>
    Private _comparerDesAvecCapturePrecedente As Boolean
    ''' <summary>
    ''' When true, the next retake only removes the move if the dice moved. The board-realignment
    ''' path clears it, and ReprendrePhotoAnalyseAsync consumes and clears it on entry.
    ''' </summary>
    Private _repriseExigeDesDeplaces As Boolean
    ''' <summary>
    ''' One-shot dice override where Item1 = 0 means none. It cancels the dice-moved check, skips
    ''' dice statistics, replaces the read values and clears the doubtful-read lists.
    ''' </summary>
    Private _desImposesProchaineReprise As (Integer, Integer)

#Region "Reprise de photo (touche Espace)"


    ' Option/Edition > « Reprendre photo » et la touche Espace : annule le coup
    ' courant (photos, plateau, variables, pendule) et relance la capture.
    ' Autorisée aussi pendant la saisie des joueurs ou du gagnant : elle annule
    ' alors aussi la saisie, avant la reprise.

    Private Async Sub pbRetakePhoto_Click(sender As Object, e As EventArgs) Handles pbRetakePhoto.Click, lblRetakePhotoState.Click
        ' The guards below are ordered: realignment first, then pending cancellation, mode, busy
        ' capture, the photo-impossible press, nothing to retake, and analysis already running.
        If RepriseIgnoreeMatchTermine() Then Return
        ' During board realignment the press only takes a new realignment photo, and the next
        ' retake no longer requires the dice to have moved.
        If RecalagePlateauEnCours Then
            _repriseExigeDesDeplaces = False
            Await NouvellePhotoRecalageAsync()
            Return
        End If
        ' Any keyboard dice entry is closed before the retake, so that entry cannot outlive the
        ' undone move.
        TerminerSaisieDesClavier("Reprendre photo")
        If AnnulationCoupEnAttente Then
            SignalerAnnulationCoupEnAttente()
            Return
        End If
        If Not _modeAutomatique Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.ReprisePhotoDisponibleUniquementMode", "Reprise de photo disponible uniquement en mode Automatique"))
            Return
        End If
        If _visionOperationInProgress Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.CaptureEstDejaCours", "Une capture est déjà en cours"))
            Return
        End If
        ' A pending "photo impossible" press for a colour takes priority: it is analysed now
        ' through the clock click, and nothing is undone. This does not apply while the first roll
        ' is pending.
        If _appuiPhotoImpossible <> PlayerColor.Aucun AndAlso Not _firstRollPending Then
            Dim couleur As PlayerColor = _appuiPhotoImpossible
            Dim horloge As Control = If(couleur = PlayerColor.White, CType(pnlClockWhite, Control), pnlClockBlack)
            If horloge IsNot Nothing Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.RepriseAppuiPhotoImpossible", "Reprise : le coup de {0} (photo impossible) est analysé maintenant.", NomJoueurCouleur(couleur)))
                ClockControl_Click(horloge, EventArgs.Empty)
                Return
            End If
        End If
        If _dernierJoueurTraite = PlayerColor.Aucun Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.AucunCoupReprendrePourInstant", "Aucun coup à reprendre pour l'instant."))
            Return
        End If
        ' Blocks re-entry while an analysis from a press or an earlier retake is still running.
        If _appuiAnalyseEnCours OrElse _repriseAnalyseEnCours Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.RepriseIgnoreeAnalyseEnCours", "Analyse d'un coup en cours : « Reprendre photo » ignoré. Attendez la fin de l'analyse."))
            Return
        End If
        ' Set before the first await, so a second press during the retake is stopped by the guard
        ' above; the Finally block clears it even if the retake throws.
        _repriseAnalyseEnCours = True
        If _repriseExigeDesDeplaces Then
            JournaliserEvenement(String.Format("« Reprendre photo » : nouvelle photo du dernier coup analysé ({0}), retiré seulement si les dés ont bougé.", NomJoueurCouleur(_dernierJoueurTraite)))
        Else
            JournaliserEvenement(String.Format("« Reprendre photo » : le dernier coup analysé ({0}) est retiré, nouvelle photo.", NomJoueurCouleur(_dernierJoueurTraite)))
        End If
        Try
            Await ReprendrePhotoAnalyseAsync()
        Finally
            _repriseAnalyseEnCours = False
        End Try
    End Sub

    Private Async Function ReprendrePhotoAnalyseAsync() As Task
        ' Read and reset at once, so an override applies to exactly one retake, even a failed one.
        Dim desImposes As (Integer, Integer) = _desImposesProchaineReprise
        _desImposesProchaineReprise = (0, 0)
        ' The move count is kept here because the captures below may change
        ' _coupsXgidAvantCapture; it is restored after each successful capture.
        Dim coupsXgid As Integer = _coupsXgidAvantCapture
        Dim exigeDesDeplaces As Boolean = _repriseExigeDesDeplaces AndAlso desImposes.Item1 = 0
        _repriseExigeDesDeplaces = False
        If _inspecting Then
            RestoreLivePosition()
        End If
        ' If AnnulerPresentationEnCours reports true, the retake stops there and nothing else is
        ' rolled back.
        If AnnulerPresentationEnCours() Then Return
        Dim capture As CaptureResult = Nothing
        ' The dice-moved check never applies to a first move, which always goes straight to
        ' rollback.
        If exigeDesDeplaces AndAlso Not _dernierEtaitPremierCoup Then
            ' The current previous-state fields are saved and replaced by their pre-move copies,
            ' so the comparison capture measures against the position before the move. The Finally
            ' block puts the saved values back.
            Dim etatSauve As Dictionary(Of Integer, (Integer, Integer)) = _etatPrecedent
            Dim barreSauvee As (Integer, Integer) = _barrePrecedente
            Dim sortiesSauvees As (Integer, Integer) = _sortiesPrecedentes
            _etatPrecedent = _etatPrecedentSauvegarde
            _barrePrecedente = _barrePrecedenteSauvegarde
            _sortiesPrecedentes = _sortiesPrecedentesSauvegarde
            _desImmobilesDerniereCapture = False
            _comparerDesAvecCapturePrecedente = True
            Dim photosEchangees As Boolean = False
            Dim nomAuDebut As String = Nothing
            ' Under the photo lock, the before-move photo and its previous copy are swapped when
            ' the current name differs from the one recorded at capture start. The Finally block
            ' undoes the swap and restores that start name, so the shared photo slots end as they
            ' began.
            SyncLock _verrouPhotoAvantCoup
                nomAuDebut = _photoAvantCoupNomAuDebutCapture
                If _photoAvantCoupPrecedente IsNot Nothing AndAlso Not String.Equals(_photoAvantCoupNom, _photoAvantCoupNomAuDebutCapture, StringComparison.OrdinalIgnoreCase) Then
                    EchangerPhotoAvantCoupEtPrecedente()
                    photosEchangees = True
                End If
            End SyncLock
            Try
                capture = Await CaptureAndCreateWarpAsync(True, CouleurInterne(_dernierJoueurTraite), Nothing)
            Finally
                SyncLock _verrouPhotoAvantCoup
                    If photosEchangees Then
                        EchangerPhotoAvantCoupEtPrecedente()
                    End If
                    _photoAvantCoupNomAuDebutCapture = nomAuDebut
                End SyncLock
                _comparerDesAvecCapturePrecedente = False
                _etatPrecedent = etatSauve
                _barrePrecedente = barreSauvee
                _sortiesPrecedentes = sortiesSauvees
                _coupsXgidAvantCapture = coupsXgid
            End Try
            ' Without a comparison photo nothing is undone and the recorded move stays.
            If capture Is Nothing OrElse String.IsNullOrEmpty(capture.WarpFileName) Then
                _desImmobilesDerniereCapture = False
                RefreshStatus(Traduction.Tr("frmMatch.etat.ReprisePhotoEchoueeCaptureNon", "Reprise de photo échouée — capture non obtenue"))
                JournaliserEvenement("Touche Espace : photo non obtenue, le coup inscrit est gardé.")
                Return
            End If
            ' Still dice mean the press was not a real reroll; the move is kept and an 8-second
            ' alert tells the player to move the dice first.
            If _desImmobilesDerniereCapture Then
                _desImmobilesDerniereCapture = False
                Dim valeurs As String = String.Join("-", _desLusDerniereCapture.Select(Function(d) d.Item1.ToString()))
                JournaliserEvenement(String.Format("Touche Espace : dés immobiles ({0}), le coup inscrit est gardé.", valeurs))
                Dim message As String = Traduction.Tr("frmMatch.etat.EspaceDesImmobiles", "Espace : les dés n'ont pas bougé, le coup inscrit est gardé. Pour le reprendre, déplacez les dés puis rappuyez sur Espace.")
                RefreshStatus(message)
                AfficherAlerteJeu(message, 8000, False)
                CompterActionStatistique(ActionStatistique.EspaceRefuse, _dernierJoueurTraite)
                Return
            End If
            Dim desLus As String = ""
            ' desLus is filled by the call. A true result means the recorded move fits the board
            ' exactly but cannot be played with the dice now read.
            If CoupConformeInjouableAvecNouveauxDes(etatSauve, barreSauvee, sortiesSauvees, desLus) Then
                Dim desCoup As String = String.Format("{0}-{1}", _desCoupConforme.Item1, _desCoupConforme.Item2)
                ' Example: 5-3 is recorded, the same player's last press also read 5-3, and the
                ' dice now read 6-3. The photo at the move agreed with the board, so a die moved
                ' after the move, and that is remembered for later undo requests.
                If _joueurDesLusDernierAppui = _dernierJoueurTraite AndAlso MemeJetAnnulation(_desLusDernierAppui.Item1, _desLusDernierAppui.Item2, _desCoupConforme.Item1, _desCoupConforme.Item2) Then
                    JournaliserEvenement(String.Format("Touche Espace : DÉ BOUGÉ APRÈS LE COUP ({0} -> {1}) : la photo du coup lisait ", desCoup, desLus) & String.Format("{0}, conforme au plateau ; le coup inscrit est gardé, Ctrl + Z refusera l'annulation.", desCoup))
                    MemoriserDeBougeApresCoup(_dernierJoueurTraite, desCoup, desLus)
                    Dim messageBouge As String = Traduction.Tr("frmMatch.etat.EspaceDeBougeApresCoup", "Espace : sur la photo du coup, les dés montraient {1} ; ils montrent {0} maintenant : un dé a bougé après le coup. Le coup en {1}, conforme au plateau, est gardé. Le jeu continue.", desLus, desCoup)
                    RefreshStatus(messageBouge)
                    AfficherAlerteJeu(messageBouge, 10000, False)
                    CompterActionStatistique(ActionStatistique.EspaceRefuse, _dernierJoueurTraite)
                    Return
                End If
                JournaliserEvenement(String.Format("Touche Espace : dés changés ({0} -> {1}) après un coup conforme que {2} ", desCoup, desLus, desLus) & "ne peut pas jouer : le coup inscrit est gardé.")
                ' A Nothing list counts as empty, and only values 1 to 6 are kept; the dice are
                ' remembered only when exactly two valid values remain.
                Dim valeursLues As List(Of Integer) = If(_desLusDerniereCapture, New List(Of (Integer, Double, Double))()).Select(Function(d) d.Item1).Where(Function(v) v >= 1 AndAlso v <= 6).ToList()
                If valeursLues.Count = 2 Then
                    MemoriserDesEspaceGarde(_dernierJoueurTraite, valeursLues(0), valeursLues(1))
                End If
                Dim messageGarde As String = Traduction.Tr("frmMatch.etat.EspaceCoupConformeGarde2", "Espace : les dés montrent {0}, mais le coup inscrit en {1} correspond exactement au plateau et ne se joue pas avec {0} : coup gardé. Si le jet était bien {0} : Ctrl + Z (dés laissés en place), ou Outils > Repartir de la position du plateau.", desLus, desCoup)
                RefreshStatus(messageGarde)
                AfficherAlerteJeu(messageGarde, 10000, False)
                CompterActionStatistique(ActionStatistique.EspaceRefuse, _dernierJoueurTraite)
                Return
            End If
            ' Falling through reuses the comparison capture below instead of taking a second
            ' photo.
            JournaliserEvenement("Touche Espace : dés déplacés, le coup est retraité avec la nouvelle photo.")
        End If

        ' The move is being undone, so a paused clock is resumed.
        If _penduleEnPause Then
            _penduleEnPause = False
            tmrClock.Start()
            AfficherBoutonPause()
        End If
        RestaurerNotationAvantCoup()
        RestaurerDiffereAvantCoup()
        EffacerAlerteJeu()
        ' Best play is forced on the next analysis only for a non-first move whose refused move
        ' belongs to this colour, and only if a doubtful-dice retake was not already requested for
        ' that colour.
        _forcerMeilleurJeuProchaineAnalyse = Not _dernierEtaitPremierCoup AndAlso _coupRefusePourCouleur <> 0 AndAlso _coupRefusePourCouleur = CouleurInterne(_dernierJoueurTraite) AndAlso _repriseDesDouteuxDemandeePour <> _coupRefusePourCouleur
        ' Rolls the board back to the state saved before the move, including the live-board
        ' deviations.
        _etatPrecedent = _etatPrecedentSauvegarde
        _barrePrecedente = _barrePrecedenteSauvegarde
        _sortiesPrecedentes = _sortiesPrecedentesSauvegarde
        _ecartsPlateauLive = _ecartsPlateauLiveSauvegarde
        RendrePhotoAvantCoupPourReprise()
        boardPanel.Dice1Value = 0
        boardPanel.Dice2Value = 0
        RefreshBoardUI()
        RefreshStatus(Traduction.Tr("frmMatch.etat.ReprisePhotoPourNouvelleCapture", "Reprise de photo pour {0} — nouvelle capture en cours...", NomJoueurCouleur(_dernierJoueurTraite)))
        _desImmobilesDerniereCapture = False

        Dim resultat As CaptureResult
        ' A valid comparison capture is reused; otherwise a fresh photo is taken, with colour 0
        ' for a first move.
        If capture IsNot Nothing AndAlso Not String.IsNullOrEmpty(capture.WarpFileName) Then
            resultat = capture
        Else
            _comparerDesAvecCapturePrecedente = True
            resultat = Await CaptureAndCreateWarpAsync(True, If(_dernierEtaitPremierCoup, 0, CouleurInterne(_dernierJoueurTraite)), Nothing)
            _comparerDesAvecCapturePrecedente = False
        End If

        If resultat IsNot Nothing AndAlso Not String.IsNullOrEmpty(resultat.WarpFileName) Then
            _coupsXgidAvantCapture = coupsXgid
        End If
        ' A failed capture leaves the move already rolled back; only the status reports the
        ' failure.
        If resultat Is Nothing OrElse String.IsNullOrEmpty(resultat.WarpFileName) Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.ReprisePhotoEchoueeCaptureNon", "Reprise de photo échouée — capture non obtenue"))
            Return
        End If
        CompterActionStatistique(ActionStatistique.ReprisePhoto, _dernierJoueurTraite)
        Await VerifierPropositionVideauAsync(resultat.WarpFileName)
        ' A cube presentation seen on the new photo is handled instead of the move. This is
        ' skipped for a first move, under imposed dice, after a refusal was ignored, or when the
        ' cube belongs to the opponent.
        If _modeAutomatique AndAlso Not _dernierEtaitPremierCoup AndAlso desImposes.Item1 = 0 AndAlso Not PresentationIgnoreeApresRefus(_dernierJoueurTraite) AndAlso Not VideauAppartientAAdversaire(_dernierJoueurTraite) AndAlso PresentationVideauDetectee(_dernierJoueurTraite) Then
            _forcerMeilleurJeuProchaineAnalyse = False
            _coupRefusePourCouleur = 0
            EffacerAlerteJeu()
            TraiterPresentationVideau(_dernierJoueurTraite)
            Return
        End If
        ApprendrePileSorties(_dernierJoueurTraite)
        MettreAJourReferenceVideauPhotoNormale()
        If desImposes.Item1 = 0 Then
            NoterLectureDesStatistiques(_dernierJoueurTraite, resultat.PipValues, True)
        End If
        Await SynchroniserPlateauDepuisPhotoAsync(resultat.WarpFileName, resultat.PipValues, _dernierEtaitPremierCoup OrElse _modeAutomatique, Not _dernierEtaitPremierCoup AndAlso _etatPrecedent IsNot Nothing)

        Dim couleur As Integer = CouleurInterne(_dernierJoueurTraite)
        ' Missing dice readings become 0; for example, a capture with one pip value gives de2 = 0.
        Dim de1 As Integer = If(resultat.PipValues.Count >= 1, resultat.PipValues(0), 0)
        Dim de2 As Integer = If(resultat.PipValues.Count >= 2, resultat.PipValues(1), 0)
        ' Imposed dice replace the read values, and all doubtful or alternative readings from the
        ' capture are emptied so the analysis cannot fall back on them.
        If desImposes.Item1 > 0 Then
            de1 = desImposes.Item1
            de2 = desImposes.Item2
            _alternativesDesDerniereCapture = New List(Of (Integer, Integer))()
            _desDouteuxDerniereCapture = New List(Of Integer)()
            _unsDouteuxDerniereCapture = 0
            _centresUnsDouteuxDerniereCapture = New List(Of Point2d)()
            _remplacantsRefusesDerniereCapture = New List(Of (Point2d, Point2d, Integer))()
        End If

        ' A first move is handled by counting checkers in the starting zones; any other move goes
        ' through move analysis, followed by the opening correction when one was requested.
        If _dernierEtaitPremierCoup Then
            Await CompterDamesZonesDepart(resultat.WarpFileName, couleur, New List(Of Integer) From {de1, de2})
        Else
            Await AnalyserDeplacementTourAsync(resultat.WarpFileName, couleur, New List(Of Integer) From {de1, de2})
            If _correctionOuvertureDemandee Then
                Await CorrigerOuvertureAsync(resultat.WarpFileName, couleur, New List(Of Integer) From {de1, de2})
            End If
        End If

        ' The flag may have been raised during this reprocessing; it is reported once and then
        ' cleared.
        If _desImmobilesDerniereCapture Then
            AfficherAvertissementDesImmobiles()
        End If
        _desImmobilesDerniereCapture = False
    End Function

#End Region

End Class
