Imports System.Drawing.Imaging
Imports System.Security
Imports System.Text.Json
Imports OpenCvSharp
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' Traite le clic sur la pendule au jet d'ouverture : capture par la caméra
    ''' des dés d'ouverture, contrôle du lancer et attribution du premier jet.
    ''' </summary>
    Private Async Function GererPremierJetParCameraAsync(sender As Object) As Task
        Dim joueurConcerne = Me.JoueurDePendule(TryCast(sender, Control))
        If joueurConcerne = PlayerColor.Aucun Then Exit Function

        ' ------------------------------------------------------------------
        ' Capture du coup d'ouverture : « coup joué » = clic sur la pendule
        ' du joueur ayant le dé le plus fort.
        ' ------------------------------------------------------------------
        Dim nomJoueurClique As String = Me.NomJoueurCouleur(joueurConcerne)
        Me.EffacerAlerteJeu()

        Dim attenteJoueur As PlayerColor = _joueurActif
        Dim couleurPrecedente As PlayerColor = Me.boardPanel.ActivePlayer
        ' Pressing the clock hands the turn to the other side, so the clicker's opponent becomes
        ' active while the photo is processed.
        Dim couleurClic As PlayerColor = If(joueurConcerne = PlayerColor.White, PlayerColor.Black, PlayerColor.White)
        Me.boardPanel.ActivePlayer = couleurClic
        _joueurActif = couleurClic
        ' Instantané de l'état d'avant-jeu pour pouvoir « annuler le clic » si la
        ' capture d'ouverture échoue ou revient sur des lancers de dés identiques.
        Dim tempsBlancAvant = _tempsBlanc
        ' These times are taken after the click's changes to the turn but before the clock starts.
        ' Restoring them later cancels whatever ticked during the capture.
        Dim tempsNoirAvant = _tempsNoir
        Dim delayEmprunteAvant As Boolean = False
        _delayRestant = _delayInitial
        _penduleEnPause = False
        Me.AfficherBoutonPause()
        Me.tmrClock.Start()
        Me.AfficherDelai()
        delayEmprunteAvant = True
        Dim restaurerInstantaneAvant As Action =
            Sub()
                _tempsBlanc = tempsBlancAvant
                _tempsNoir = tempsNoirAvant
            End Sub

        Me.UpdateClockHighlight()
        Me.RefreshMatchUI()
        Me.RefreshStatus(Traduction.Tr("frmMatch.etat.CaptureJetOuvertureScorePlus", "Capture du jet d'ouverture ({0} a le score le plus fort et vient de jouer)...", nomJoueurClique))

        ' The capture is deliberately not awaited here, so it can race the suspension delay below.
        Dim coup1Future = CaptureAndCreateWarpAsync(True, 0, Nothing)
        Dim photoInitialePrisesEnCompte As Boolean = False

        ' ------------------------------------------------------------------------------------------
        ' SI LA CAMERA SATURE
        ' ------------------------------------------------------------------------------------------
        ' Attend le résultat au plus DelaiPhotoAvantSuspensionMs ; au-delà,
        ' la pendule est suspendue jusqu'à l'arrivée de la photo.
        ' ------------------------------------------------------------------------------------------
        Dim premiereTerminee As Task = Await Task.WhenAny(coup1Future, Task.Delay(DelaiPhotoAvantSuspensionMs))

        ' The clock is suspended only if the delay won the race, no photo has arrived yet, and the
        ' clock is running. The turn goes back to the waiting player so no one is charged time for
        ' a move that has not been recorded.
        If premiereTerminee IsNot coup1Future AndAlso
           Not _photoRecueCapture AndAlso Me.tmrClock.Enabled Then
            ' ------------------------------------------------------------------------------------------
            ' CAMERA TROP LONGUE
            ' ------------------------------------------------------------------------------------------
            ' Le coup d'ouverture n'a pas encore été enregistré :
            ' on suspend la pendule comme pour une photo manquante de
            ' départ de jeu.
            ' ------------------------------------------------------------------------------------------
            Me.tmrClock.Stop()
            ' This flag marks the suspension, so the resume block below runs only in that case.
            photoInitialePrisesEnCompte = True
            Me.boardPanel.ActivePlayer = couleurPrecedente
            _joueurActif = attenteJoueur
            Me.UpdateClockHighlight()
            Me.RefreshMatchUI()
            Me.AfficherAlerteJeu(
                Traduction.Tr("frmMatch.alerte.CameraInjoignableRechercheCoursCoup2", "Caméra injoignable : recherche en cours. Le coup d'ouverture de {0} n'est PAS encore pris en compte, pendule arrêtée. Ne touchez pas aux dames.", nomJoueurClique),
                0, True)
        End If

        ' The capture is not cancelled at the timeout. This waits for it however long it takes.
        Dim resultat As CaptureResult = Await coup1Future

        ' Si la pendule a été suspendue en attendant la photo et que la capture
        ' a finalement réussi, la remettre en marche au point du clic.
        If photoInitialePrisesEnCompte AndAlso
           Not String.IsNullOrEmpty(resultat.WarpFileName) Then
            Me.boardPanel.ActivePlayer = couleurClic
            _joueurActif = couleurClic
            Me.EffacerAlerteJeu()
            Me.UpdateClockHighlight()
            Me.RefreshMatchUI()
            ' The clocks go back to the click-time values, so the suspension is not charged. The
            ' labels are rewritten directly because no tick has run.
            _tempsBlanc = tempsBlancAvant
            _tempsNoir = tempsNoirAvant
            Me.lblWhiteMain.Text = _tempsBlanc.ToString("mm\:ss")
            Me.lblBlackMain.Text = _tempsNoir.ToString("mm\:ss")
            _delayRestant = _delayInitial
            Me.AfficherDelai()
            ' A pause requested while waiting for the photo is kept.
            If Not _penduleEnPause Then
                Me.tmrClock.Start()
            End If
        End If

        ' Si la capture d'ouverture n'a pas abouti, annuler aussi l'évolution
        ' de la pendule provoquée par ce clic initial.
        If String.IsNullOrEmpty(resultat.WarpFileName) Then
            ' An empty warp file name means the capture failed. The clocks and the turn are put
            ' back so the player can press again.
            Me.tmrClock.Stop()
            restaurerInstantaneAvant.Invoke()
            _joueurActif = attenteJoueur
            Me.boardPanel.ActivePlayer = couleurPrecedente
            Me.UpdateClockHighlight()
            Me.RefreshMatchUI()
            Me.RefreshStatus(Traduction.Tr("frmMatch.etat.CaptureEchoueeRepressezPenduleFois", "Capture échouée — repressez la pendule une fois le coup joué"))
            Exit Function
        End If

        ' Évaluer la capture : les deux premiers pips sont le résultat du lancer
        Dim coulId As Integer = If(resultat.PipValues.Count >= 1, resultat.PipValues(0), 0)
        Dim cou2Id As Integer = If(resultat.PipValues.Count >= 2, resultat.PipValues(1), 0)

        ' Deux lancers identiques impossibles au premier coup.
        Dim ancienUi As List(Of Integer) = New List(Of Integer)(resultat.PipValues)
        ' A double is kept as one die. For example, 4-4 becomes PipValues {4} with dice 4 and 0,
        ' and it continues through the incomplete-reading path.
        If resultat.PipValues.Count >= 2 AndAlso coulId = cou2Id Then
            resultat.PipValues = New List(Of Integer) From {coulId}
            cou2Id = 0
            Me.RefreshStatus(Traduction.Tr("frmMatch.etat.OuvertureLusDoubleImpossiblePremier", "Dés d'ouverture lus {0}-{1} : double impossible au premier coup, lecture fausse — le jet est déduit du coup joué sur la photo.", coulId, coulId))
        End If


        ' Contrôle de sécurité : deux lancers identiques impossibles à l'ouverture
        If resultat.PipValues.Count >= 2 AndAlso coulId = cou2Id Then
            restaurerInstantaneAvant.Invoke()
            _joueurActif = attenteJoueur
            Me.boardPanel.ActivePlayer = couleurPrecedente
            Me.boardPanel.Dice1Value = coulId
            Me.boardPanel.Dice2Value = cou2Id
            Me.UpdateClockHighlight()
            Me.RefreshMatchUI()
            Me.RefreshBoardUI()
            Me.AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.DoubleJetOuvertureInterditChaque", "Double au jet d'ouverture ({0}-{1}) : interdit, chaque joueur relance son dé. Remettez les dames en place si elles ont été déplacées, puis le joueur au plus fort joue et presse sa pendule.", coulId, cou2Id), 0, True)
            Exit Function
        End If

        ' An incomplete reading does not stop the opening; its values are used as they stand.
        If resultat.PipValues.Count < 2 Then
            Me.RefreshStatus(Traduction.Tr("frmMatch.etat.LectureOuvertureIncompleteValeursMises", "Lecture des dés d'ouverture incomplète ({0}/2) — valeurs mises en place telles quelles, à corriger manuellement si besoin.", resultat.PipValues.Count))
        End If


        ' Attribuer les valeurs de lancer au joueur ayant pressé la pendule
        Dim grand = Math.Max(coulId, cou2Id)
        Dim petit = Math.Min(coulId, cou2Id)
        If joueurConcerne = PlayerColor.White Then
            _firstRollWhite = grand
            _firstRollBlack = petit
        Else
            _firstRollBlack = grand
            _firstRollWhite = petit
        End If

        Me.boardPanel.DiceOwner = joueurConcerne
        ' The dice are shown in reading order, not sorted.
        Me.boardPanel.Dice1Value = coulId
        Me.boardPanel.Dice2Value = cou2Id

        ' Mise à l'écran immédiate des données acquises.
        Me.RefreshBoardUI()
        Me.DemarrerApresPremierJet(delayEmprunteAvant)

        ' La main passe à l'adversaire du joueur qui a pressé la pendule :
        Me.boardPanel.ActivePlayer = couleurClic
        ' The turn is set again after play starts, so it ends on the clicker's opponent.
        _joueurActif = couleurClic
        Me.UpdateClockHighlight()
        Me.RefreshMatchUI()

        ' Noter la lecture des dés d'ouverture dans les statistiques.
        Me.NoterLectureDesStatistiques(joueurConcerne, ancienUi, False)

        ' Analyse OpenCV de la photo pour synchroniser le plateau.
        Await Me.SynchroniserPlateauDepuisPhotoAsync(resultat.WarpFileName, resultat.PipValues, True, False)

        ' Compter les dames dans les zones de départ.
        Dim couleur = Me.CouleurInterne(joueurConcerne)
        ' These are set before the await, so the count that follows is recorded as
        ' joueurConcerne's opening move.
        _dernierJoueurTraite = joueurConcerne
        _dernierEtaitPremierCoup = True
        ' Both dice are passed, including a 0 for a die that was not read.
        Await Me.CompterDamesZonesDepart(resultat.WarpFileName, couleur, New List(Of Integer) From {
            coulId, cou2Id
        })
    End Function

    Private Async Sub EtiquetteAlerteJeu_Click(sender As Object, e As EventArgs)
        If Me.ClicSurFinMancheZoneGauche() Then Exit Sub
        ' This acts only when a revalidation is pending and no vision analysis is running.
        If Not _revalidationDepartEnAttente OrElse _visionOperationInProgress Then Exit Sub
        Me.RefreshStatus(Traduction.Tr("frmMatch.etat.NouvelleVerificationDemandee", "Nouvelle vérification demandée..."))
        Me.AfficherTexteAlerteJeu("Vérification en cours...")
        Await Me.VerifierPositionDepartAsync()
    End Sub

    Private Async Sub BoardPanel_RevalidationRequested(sender As Object, e As EventArgs)
        Me.RefreshStatus(Traduction.Tr("frmMatch.etat.NouvelleVerificationDemandee", "Nouvelle vérification demandée..."))
        ' The waiting message is shown only when the board does not revalidate on click.
        If Not Me.boardPanel.RevalidationSurClic Then
            Me.boardPanel.WarningMessage = Traduction.Tr("frmMatch.alerte.VerificationEnCours", "Vérification en cours...")
        End If
        Await Me.VerifierPositionDepartAsync()
    End Sub

    ''' <summary>
    ''' Vérifie sur la photo si le videau a quitté sa zone neutre
    ''' (proposition de doublement).
    ''' </summary>
    Private Async Function VerifierPropositionVideauAsync(warpFileName As String) As Task
        ' The results are cleared before the guard, so a skipped check still leaves a "not found,
        ' not measured" state.
        _videauHorsZoneNeutre = False
        _videauTrouvePhoto = False
        _zonesDerniereVerificationVideau = Nothing
        _videauBandePhoto = New VideauBande With {.Trouve = False, .Place = Nothing, .Detail = "non mesuré"}
        _videauSurfacePhoto = New VideauBande With {.Trouve = False, .Place = Nothing, .Detail = "non mesurée"}
        Dim damesAttendues = If(_etatPrecedent IsNot Nothing, Me.DamesAttenduesCameraDepuisEtat(_etatPrecedent), Nothing)
        ' This takes a copy so the background analysis does not share the list with later
        ' captures.
        Dim desLocalises As New List(Of DiceDetectionResult)(If(_desLocalisesDerniereCapture, New List(Of DiceDetectionResult)()))
        ' ------------------------------------------------------------------
        ' Anti-rafale : plusieurs captures Warp rapprochées peuvent se
        ' terminer quasi simultanément et démarrer chacune leur propre
        ' tâche de vérification du videau. On ne laisse donc s'exécuter
        ' qu'une seule vérification à la fois : la suivante reste inerte
        ' et la prochaine capture se chargera d'elle-même de la vérification.
        ' ------------------------------------------------------------------
        If _visionOperationInProgress OrElse Me.boardPanel.DoublingCubeProposed Then
            Return
        End If
        ' The flag is raised only after the guard. It also blocks start-position revalidation from
        ' the alert label.
        _visionOperationInProgress = True
        Try
            Dim horsZone As Boolean = False
            Dim detail As String = ""
            ' A cube with no owner is treated as "center". The value is lowercased before it is
            ' passed on.
            Dim proprietaireVideau As String = If(Me.boardPanel.CubeOwner, "center").ToLower()
            Dim valeurVideau = Me.boardPanel.CubeValue
            ' Inputs are read before Task.Run. horsZone and detail are written inside and read
            ' only after the await.
            Await Task.Run(Sub()
                               horsZone = Me.TraiterVideauPourPropose(warpFileName, damesAttendues, desLocalises, proprietaireVideau, valeurVideau, detail)
                           End Sub)
            ' This is reached only when the analysis completed without throwing.
            _videauHorsZoneNeutre = horsZone
            If horsZone Then
                Me.RefreshStatus(Traduction.Tr("frmMatch.etat.VideauRetireBarrePropositionDoublement", "Videau retiré de la barre : proposition de doublement détectée. {0}", detail))
            End If
        Catch ex As Exception
            Me.RefreshStatus(Traduction.Tr("frmMatch.etat.ErreurPendantVerificationVideau", "Erreur pendant la vérification du videau : {0}", ex.Message))
            MessageBox.Show(ex.ToString(), "Erreur - VerifierPropositionVideauAsync",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The flag is released even after an error; otherwise every later cube check and label
            ' revalidation would stay blocked.
            _visionOperationInProgress = False
        End Try
    End Function

    ''' <summary>
    ''' Contrôle videau d'une photo de coup, hors du thread de l'interface : détection des dames
    ''' n°1 (gardée pour comparer la photo au plateau), videau sur sa bande (à une place permise
    ''' par son propriétaire) et sur la surface de jeu, zone et couleur du videau de la photo.
    ''' Renvoie True quand le videau au centre a quitté sa position (proposition de doublement).
    ''' </summary>
    Private Function TraiterVideauPourPropose(warpFileName As String, damesAttendues As Integer(,), desLocalises As List(Of DiceDetectionResult),
                                              proprietaire As String, valeur As Integer, ByRef detail As String) As Boolean
        Using warp As Mat = LireWarp(warpFileName), annote As Mat = warp.Clone()
            If warp.Empty() Then
                detail = "warp absent"
                Return False
            End If
            _zonesDerniereVerificationVideau = CheckerDetector.AnalyserPlateau(_warpCalibration, warp, annote, ConstruireSlotsOccupesParDes(desLocalises))
        End Using
        _videauBandePhoto = FiltrerVideauSelonProprietaire(LocaliserVideauBande(warpFileName), proprietaire)
        _videauSurfacePhoto = LocaliserVideauSurPlateau(warpFileName, damesAttendues, desLocalises)
        _videauTrouvePhoto = _videauBandePhoto.Trouve
        _videauXPhoto = _videauBandePhoto.X
        _videauYPhoto = _videauBandePhoto.Y
        ' The previous zone is released once replaced; the reference keeps its own clone.
        Dim zoneAvant As Mat = _zoneVideauPhoto
        _zoneVideauPhoto = ExtraireZoneVideauGrisFichier(warpFileName)
        zoneAvant?.Dispose()
        _couleurVideauPhoto = MesurerCouleurVideau(warpFileName)
        detail = String.Format("videau {0} ({1}) : {2}", valeur, PlaceVideauAffichee(_videauBandePhoto.Place), _videauBandePhoto.Detail)
        ' Only a cube in the middle can be offered from its neutral place.
        Return proprietaire = "center" AndAlso VideauAQuitteSaPosition()
    End Function

End Class
