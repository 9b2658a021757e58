' Reconstructs one player's turn from a rectified board photo (the warp) and records it in the
' match. AnalyserDeplacementTourAsync copies the form's capture state, then runs
' CalculerMouvementEtat on a background task. It applies the result back on the form: dice
' display, notation, board, reference position, refusal alerts, clock and end-of-game check.
' CalculerMouvementEtat reads the checkers with the dice slots masked, adjusts doubtful "1" dice,
' hands the comparison to AnalyserTourParEtatApplicatif, and may replace the result with a
' correction of the previous move. A turn can only be analysed once _etatPrecedent exists, and
' every accepted move replaces that reference for the next call.
Imports Femto.BackgammonTypes
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' True while a refused move is blamed on the dice reading. Set in the refusal branch when a
    ''' played-dice detail exists, when the message starts with "Joueur bloqué avec" or "Dés
    ''' illisibles", or in the doubtful-dice re-read branch; cleared whenever the outcome is not a
    ''' refusal by colour 1 or 2.
    ''' </summary>
    Private _refusLieAuxDes As Boolean

    ''' <summary>
    ''' couleurJoueur is the internal colour, and only 1 or 2 records anything. Code after the Await
    ''' touches controls and form fields, so it relies on resuming on the form's context. Any
    ''' exception ends in a status message rather than escaping.
    ''' </summary>
    Private Async Function AnalyserDeplacementTourAsync(warpFileName As String, couleurJoueur As Integer, desConnus As List(Of Integer)) As Task
        ' Without a reference position there is nothing to compare the photo with, so the call
        ' returns before any snapshot or state change.
        If _etatPrecedent Is Nothing Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.PasReferenceDisponiblePremierCoup", "Pas de référence disponible (premier coup pas encore analysé) — reconstruction du tour ignorée."))
            Return
        End If

        ' ON MÉMORISE L'ÉTAT AVANT CE COUP POUR PERMETTRE UNE CORRECTION DES DÉS
        MemoriserNotationAvantCoup()
        ' Both snapshots are taken before the analysis, so a later dice correction can bring the
        ' notation and the deferral state back to how they were before this move.
        MemoriserDiffereAvantCoup()
        ' Copies of the last capture's lists are handed to the background task, so the task does
        ' not read fields the form may overwrite meanwhile.
        Dim alternativesAvantCoup As New List(Of (saisis As Integer, ecartees As Integer))(_alternativesDesDerniereCapture)
        Dim douteuxAvantCoup As New List(Of Integer)(_desDouteuxDerniereCapture)

        Try
            Dim etatAvantCoup = _etatPrecedent

            ' --- INITIALISATION DE LA TRAÇABILITÉ ---
            Dim tracesVerification As New List(Of String)
            ' The dice located on the capture, the suspect points and the doubtful "1" data are
            ' likewise copied before the task starts.
            Dim desLocalises As New List(Of DiceDetectionResult)(_desLocalisesDerniereCapture)
            Dim desSuspects As New List(Of OpenCvSharp.Point)(_desSuspectsDerniereCapture)
            Dim unsDouteux = _unsDouteuxDerniereCapture
            Dim centresUnsDouteux As New List(Of Point2d)(_centresUnsDouteuxDerniereCapture)
            Dim remplacantsRefuses As New List(Of (Point2d, Point2d, Integer))(_remplacantsRefusesDerniereCapture)
            tracesVerification.Add($"Analyse du déplacement — {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
            tracesVerification.Add($"Photo : {warpFileName}")
            tracesVerification.Add("")

            Dim cheminDossierVerification As String = IO.Path.Combine(AppContext.BaseDirectory, "Warp", "Verification")

            Dim desEffectifsTour As List(Of Integer) = Nothing
            Dim listeMouvementsApplicatif As List(Of (Integer, Integer, Integer)) = Nothing

            ' --- BARRES ET SORTIES CONNUES AVANT LE COUP ---
            Dim barreAvant As (Integer, Integer) = _barrePrecedente
            ' Bar and borne-off counts before the move complete the dictionary position the
            ' comparison starts from.
            Dim sortiesAvant As (Integer, Integer) = _sortiesPrecedentes

            ' LE GUIDAGE PAR PARTIE N'EST UTILISÉ QUE S'IL EST PERMIS
            Dim guidageParPartie = GuidageParPartiePermis()
            ' Without guidance both totals fall back to PasAngleModeleVideau, the same constant
            ' later used to tell that one side has borne off every checker. The per-point minimum
            ' and maximum arrays are then Nothing, so the checker reading is unguided.
            Dim totauxVisibles = If(guidageParPartie, CalculerTotauxVisiblesMaximum(couleurJoueur), (PasAngleModeleVideau, PasAngleModeleVideau))
            Dim dessAvant = If(guidageParPartie, DamesAttenduesCameraDepuisEtat(etatAvantCoup), Nothing)
            Dim dessMax = If(guidageParPartie, DamesMaximumCameraDepuisEtat(etatAvantCoup, barreAvant, sortiesAvant, couleurJoueur), Nothing)
            ' Passed as retourPossible; when true, the reading does not fill in this player's
            ' missing checkers, since some may already be off.
            Dim sortieVisible As Boolean = JoueurPeutSortirCeTour(couleurJoueur, desConnus)

            Dim listeMouvementsIA As List(Of CoupApplicatif) = Nothing
            Dim etatApresCoup As EtatJeu = Nothing
            Dim correctionOrientation As String = ""
            Dim etatAConfirmer As List(Of JeuCandidat) = Nothing
            Dim coupIllegalIA As Boolean = False
            Dim cannotMoveIllegal As Boolean = False
            Dim detailCoup As String = ""
            Dim blocageIllegal As Boolean = False
            Dim signalementPendule As String = ""
            Dim ouvertureCorrigeableAvant = _ouvertureCorrigeable
            Dim ouvCouleurInscriteAvant = _ouvCouleurInscrite
            Dim correctionOuvertureRequise As Boolean = False
            Dim recalage As String = ""
            Dim meilleurJeuForce As Boolean = _forcerMeilleurJeuProchaineAnalyse
            ' The forced-best-play request is consumed here, before the task, so it applies to
            ' this analysis only, even if the analysis then fails.
            _forcerMeilleurJeuProchaineAnalyse = False
            Dim differeEnCoup As Boolean = DiffereEnCours()
            Dim xgidDiffere As String = XgidAvantCoupPourDiffere(couleurJoueur)
            Dim decisionDiffere As String = ""
            Dim instantCongeleDiffere As ResultatEtatApplicatif = Nothing
            Dim contexteDiffere As ContexteDiffere = PreparerContexteDiffere()

            ' LA CORRECTION DE DÉS PAR LE COUP SUIVANT EST CHERCHÉE AVANT LE LANCEMENT
            Dim coupPrecCorrection = CoupPrecedentPourCorrectionAuto(couleurJoueur, differeEnCoup)
            Dim alternativesPrecCorrection As List(Of JeuCandidat) = If(coupPrecCorrection Is Nothing, Nothing, New List(Of JeuCandidat)(coupPrecCorrection.Analyse.Alternatives))
            Dim etatRestaurationPrec As EtatJeu = If(coupPrecCorrection Is Nothing, Nothing, coupPrecCorrection.Analyse.EtatApres.Cloner())
            Dim retenueCorrection As EssaiCoupPrecedent = Nothing

            ' ON LANCE L'ANALYSE DU COUP EN TÂCHE DE FOND POUR GARDER L'INTERFACE RÉACTIVE
            Await Task.Run(Sub()
                               ' The analysis only reports the new position; the form applies it
                               ' itself with AppliquerEtatAuPlateau.
                               Dim resultat As ResultatEtatApplicatif = CalculerMouvementEtat(warpFileName, etatAvantCoup, barreAvant, sortiesAvant, couleurJoueur, desConnus,
                                   sortieVisible, False, totauxVisibles, dessAvant, dessMax, desLocalises, desSuspects, unsDouteux, centresUnsDouteux, remplacantsRefuses,
                                   alternativesAvantCoup, douteuxAvantCoup, tracesVerification, meilleurJeuForce, alternativesPrecCorrection, etatRestaurationPrec, retenueCorrection,
                                   If(ouvertureCorrigeableAvant, ouvCouleurInscriteAvant, 0), correctionOuvertureRequise)
                               If resultat Is Nothing Then Return
                               ' The deferral decision is taken inside the task, with the
                               ' verification traces, before the result's fields are copied out.
                               decisionDiffere = DeciderEtConvertirDiffere(resultat, tracesVerification, contexteDiffere, couleurJoueur, desConnus)
                               instantCongeleDiffere = resultat
                               etatApresCoup = resultat.EtatFinal
                               listeMouvementsIA = resultat.Coups
                               desEffectifsTour = resultat.DesJoues
                               correctionOrientation = resultat.Statut
                               coupIllegalIA = resultat.CoupIllegal
                               cannotMoveIllegal = resultat.CannotMoveIllegal
                               ' The same flag lands in two locals: cannotMoveIllegal drives
                               ' reporting after a recorded move, and blocageIllegal drives the
                               ' "Cannot Move" branch.
                               blocageIllegal = resultat.CannotMoveIllegal
                               detailCoup = resultat.ExempleCoupLegal
                               signalementPendule = resultat.Message
                               recalage = resultat.Recalage
                               etatAConfirmer = resultat.JetsAConfirmer
                           End Sub)

            ChronoEtape("(retour interface)")

            ' CORRECTION AUTOMATIQUE DU COUP PRÉCÉDENT PAR LA LECTURE COHÉRENTE DU COUP SUIVANT
            If retenueCorrection IsNot Nothing Then
                ' retenueCorrection was filled ByRef by CalculerMouvementEtat. Applying it here,
                ' after the Await, changes the previous move's record on the form's thread.
                AppliquerCorrectionCoupPrecedentAuto(coupPrecCorrection, retenueCorrection)
            End If

            ' --- LES DÉS TIRÉS SONT AFFICHÉS SUR LE PLATEAU ---
            If (correctionOrientation = "" OrElse StatutsCoupEnregistre.Contains(correctionOrientation)) AndAlso desEffectifsTour IsNot Nothing AndAlso desEffectifsTour.Count > 0 Then
                If desEffectifsTour.Count = 1 Then
                    boardPanel.Dice1Value = desEffectifsTour(0)
                    boardPanel.Dice2Value = desEffectifsTour(0)
                Else
                    boardPanel.Dice1Value = desEffectifsTour(0)
                    boardPanel.Dice2Value = desEffectifsTour(1)
                End If

                ' ON MET À JOUR LE PROPRIÉTAIRE DES DÉS POUR UN AFFICHAGE PRÉCIS AU PLATEAU
                If couleurJoueur = 1 OrElse couleurJoueur = 2 Then
                    boardPanel.DiceOwner = JoueurDepuisCouleurInterne(couleurJoueur)
                End If
                RefreshBoardUI()
            End If

            ' --- MOUVEMENTS APPLICATIFS ---
            If listeMouvementsApplicatif IsNot Nothing AndAlso listeMouvementsApplicatif.Count > 0 Then
                Dim couleur As BackgammonTypes.PlayerColor
                If couleurJoueur = 1 OrElse couleurJoueur = 2 Then
                    couleur = JoueurDepuisCouleurInterne(couleurJoueur)
                    _moveManager.SetCurrentPlayer(couleur)
                    _currentTurnDice = String.Join("", desEffectifsTour.OrderByDescending(Function(d) d))

                    For Each coup In listeMouvementsApplicatif
                        AddMoveToList(
                            NumeroPourMoveManager(coup.Item1), NumeroPourMoveManager(coup.Item2), False)
                    Next

                    Me.SaveTurn()
                    _moveManager.EndTurn()
                End If
            End If

            ' LE DIFFÉRÉ EST INSCRIT SELON LE CHOIX DE L'UTILISATEUR
            If decisionDiffere = DecisionDiffereRattrapage OrElse decisionDiffere = DecisionDiffereReancrage Then
                PreparerInscriptionApresDiffere(decisionDiffere, instantCongeleDiffere)
            End If

            ' The board shows the read position even for a refused move or the wrong player; only
            ' the reference update below depends on the status.
            If etatApresCoup IsNot Nothing Then
                AppliquerEtatAuPlateau(etatApresCoup)
            End If
            ' As for the opening move, the position after the move becomes the reference of the next
            ' comparison and the previous one its backup; a refused move or the wrong player's keeps
            ' both.
            If etatApresCoup IsNot Nothing AndAlso correctionOrientation <> "CoupRefuse" AndAlso correctionOrientation <> "MauvaisJoueur" Then
                ' The current reference moves to the backup before being overwritten, so one
                ' earlier position is always kept alongside the new one.
                _etatPrecedentSauvegarde = _etatPrecedent
                _barrePrecedenteSauvegarde = _barrePrecedente
                _sortiesPrecedentesSauvegarde = _sortiesPrecedentes
                ' VersDictionnaire turns the position into the dictionary form that the next call
                ' passes as etatPrecedent.
                _etatPrecedent = etatApresCoup.VersDictionnaire()
                _barrePrecedente = (etatApresCoup.BarreClair, etatApresCoup.BarreFoncee)
                _sortiesPrecedentes = (etatApresCoup.SortiesClair, etatApresCoup.SortiesFoncee)
            End If

            ' --- LE COUP RECONSTRUIT EST INSCRIT DANS LA NOTATION ---
            If listeMouvementsIA IsNot Nothing AndAlso listeMouvementsIA.Count > 0 Then
                If couleurJoueur = 1 OrElse couleurJoueur = 2 Then
                    _moveManager.SetCurrentPlayer(JoueurDepuisCouleurInterne(couleurJoueur))
                    ' Dice are written highest first, for example 3 and 5 give "53"; Nothing gives
                    ' an empty string.
                    _currentTurnDice = If(desEffectifsTour IsNot Nothing, String.Join("", desEffectifsTour.OrderByDescending(Function(d) d)), "")
                    For Each coup In listeMouvementsIA
                        AddMoveToList(
                            NumeroPourMoveManager(coup.Source), NumeroPourMoveManager(coup.Destination), coup.Prise)
                    Next

                    ' The illegal mark is set before SaveTurn, so it lands on the turn being
                    ' saved. No mark is set under a deferral decision, for an unrecorded status,
                    ' or for DecisionDiffereDecrocher.
                    If coupIllegalIA AndAlso decisionDiffere = "" AndAlso StatutsCoupEnregistre.Contains(correctionOrientation) AndAlso correctionOrientation <> DecisionDiffereDecrocher Then
                        MarquerCoupIllegal()
                    End If

                    Me.SaveTurn()
                    _moveManager.EndTurn()

                    ' A roll to confirm and a dice-change report are mutually exclusive: the first
                    ' needs candidate plays, the second needs none. Both are skipped while a
                    ' deferral is running or has been decided.
                    If etatAConfirmer IsNot Nothing AndAlso Not differeEnCoup AndAlso decisionDiffere = "" AndAlso StatutsCoupEnregistre.Contains(correctionOrientation) Then
                        EnregistrerJetAConfirmer(warpFileName, couleurJoueur, etatAConfirmer, coupIllegalIA)
                    End If

                    If etatAConfirmer Is Nothing AndAlso Not differeEnCoup AndAlso decisionDiffere = "" AndAlso StatutsCoupEnregistre.Contains(correctionOrientation) AndAlso correctionOrientation <> DecisionDiffereDecrocher Then
                        SignalerDesChanges(warpFileName, couleurJoueur, desConnus, desEffectifsTour)
                    End If
                    ' An illegal move takes precedence over an illegal blocking claim; only the
                    ' latter passes detailCoup, the example of a legal play.
                    If _signalerCoupsIllegaux Then
                        If coupIllegalIA AndAlso decisionDiffere = "" AndAlso StatutsCoupEnregistre.Contains(correctionOrientation) AndAlso correctionOrientation <> DecisionDiffereDecrocher Then
                            SignalerCoupIllegal(couleurJoueur, listeMouvementsIA, desEffectifsTour, "")
                        ElseIf cannotMoveIllegal AndAlso decisionDiffere = "" AndAlso StatutsCoupEnregistre.Contains(correctionOrientation) AndAlso correctionOrientation <> DecisionDiffereDecrocher Then
                            SignalerCoupIllegal(couleurJoueur, listeMouvementsIA, desEffectifsTour, detailCoup)
                        End If
                    End If
                End If
            End If

            ' --- COUP NON RECONSTRUIT ---
            If correctionOrientation = "Echec" OrElse correctionOrientation = "AucunCoup" Then
                If couleurJoueur = 1 OrElse couleurJoueur = 2 Then
                    _moveManager.SetCurrentPlayer(JoueurDepuisCouleurInterne(couleurJoueur))
                    ' Only values from 1 to 6 are kept in the dice text here, so a misread value
                    ' does not reach the notation.
                    _currentTurnDice = If(desEffectifsTour IsNot Nothing, String.Join("", desEffectifsTour.Where(Function(d) d >= 1 AndAlso d <= 6).OrderByDescending(Function(d) d)), "")
                    ' DÉGAGEMENT POUR ÉVITER LE DOUBLE ENREGISTREMENT DU TOUR
                    _currentTurnMoves.Clear()
                    ' LE COUP N'EST PAS RECONSTRUIT : LA POSITION RÉELLE N'EST PAS SUPPOSÉE.
                    ' ON LE NOTE « ???? » POUR QU'IL SOIT CORRIGÉ À LA MAIN.
                    _currentTurnMoves.Add("????")
                    Me.SaveTurn()
                    _moveManager.EndTurn()
                    RefreshStatus(
                        Traduction.Tr("frmMatch.etat.CoupNonReconstruitInscritDans", "Coup de {0} non reconstruit ({1}) — inscrit « ???? » dans la notation, à corriger à la main.", NomJoueurCouleur(JoueurDepuisCouleurInterne(couleurJoueur)), correctionOrientation))
                End If
            End If

            ' --- JOUEUR BLOQUÉ : CANNOT MOVE ---
            If correctionOrientation = "Bloque" Then
                If couleurJoueur = 1 OrElse couleurJoueur = 2 Then
                    _moveManager.SetCurrentPlayer(JoueurDepuisCouleurInterne(couleurJoueur))
                    _currentTurnDice = If(desEffectifsTour IsNot Nothing, String.Join("", desEffectifsTour.OrderByDescending(Function(d) d)), "")
                    _currentTurnMoves.Add("Cannot Move")

                    ' LE CANNOT MOVE ILLÉGAL N'EST PAS MARQUÉ SI UN DIFFÉRÉ EST EN COURS
                    Dim marquerCurrentPlayerCannotMove As Boolean = blocageIllegal AndAlso decisionDiffere = "" AndAlso differeEnCoup = False
                    If marquerCurrentPlayerCannotMove Then
                        MarquerCoupIllegal()
                    End If

                    Me.SaveTurn()
                    _moveManager.EndTurn()
                    If marquerCurrentPlayerCannotMove Then
                        If etatAConfirmer IsNot Nothing Then
                            ' True is passed as the illegal flag, since this branch only runs for
                            ' an illegal blocking claim.
                            EnregistrerJetAConfirmer(warpFileName, couleurJoueur, etatAConfirmer, True)
                        End If
                        MemoriserCannotMoveIllegal(couleurJoueur, desEffectifsTour)
                        If _signalerCoupsIllegaux Then
                            SignalerCannotMoveIllegal(couleurJoueur, desEffectifsTour, detailCoup)
                        End If
                    End If
                End If
            End If

            ' LE DIFFÉRÉ EST TRAITÉ ICI AVEC TOUS LES DÉTAILS SUR L'ANALYSE
            Dim differeTraite = TraiterDiffereApresAnalyse(decisionDiffere, correctionOrientation, warpFileName, couleurJoueur, desEffectifsTour, xgidDiffere, signalementPendule, differeEnCoup, instantCongeleDiffere)

            ' LA SUITE DOIT SAVOIR SI UNE PARTIE EST FINIE
            Dim finPartieDetectee As Boolean = False

            ' --- FIN DE PARTIE : TOUTES LES DAMES D'UN CAMP SONT SORTIES ---
            If etatApresCoup IsNot Nothing AndAlso listeMouvementsIA IsNot Nothing AndAlso listeMouvementsIA.Count > 0 Then
                ' Checked only when moves were recorded. A side whose borne-off count reaches
                ' PasAngleModeleVideau ends the game.
                If etatApresCoup.SortiesClair >= PasAngleModeleVideau OrElse etatApresCoup.SortiesFoncee >= PasAngleModeleVideau Then
                    finPartieDetectee = True
                End If
            End If

            ' LE DIFFÉRÉ PEUT OPÉRER SUR UN COUP NON RECONSTRUIT
            If differeTraite Then finPartieDetectee = True

            ' The request computed by the background reading is stored for the form; once a move
            ' is recorded without such a request, the opening can no longer be corrected.
            _correctionOuvertureDemandee = correctionOuvertureRequise

            If Not correctionOuvertureRequise AndAlso StatutsCoupEnregistre.Contains(correctionOrientation) Then
                _ouvertureCorrigeable = False
            End If

            ' SI LE COUP EST REFUSÉ, LA PENDULE RESTE À CE JOUEUR ET UNE ALERTE EXPLIQUE QUOI FAIRE
            If correctionOrientation = "CoupRefuse" AndAlso (couleurJoueur = 1 OrElse couleurJoueur = 2) Then

                Dim coureurRefuse As PlayerColor = JoueurDepuisCouleurInterne(couleurJoueur)
                _coupRefusePourCouleur = couleurJoueur
                ' Recorded before the alerts, from the same tests that choose them, except the
                ' doubtful-dice re-read, which sets it again below.
                _refusLieAuxDes = Not String.IsNullOrEmpty(_detailRefusDesJoues) OrElse signalementPendule.StartsWith("Joueur bloqué avec", StringComparison.Ordinal) OrElse signalementPendule.StartsWith("Dés illisibles", StringComparison.Ordinal)

                ' The clock and the highlight go back to the refused player, so the same player
                ' presses the clock again after fixing the board.
                boardPanel.ActivePlayer = coureurRefuse
                _joueurActif = coureurRefuse
                UpdateClockHighlight()
                RefreshMatchUI()

                ' Order matters: a played-dice detail wins over every message test, then blocking,
                ' illegible dice, and finally the several "Aucun déplacement vu" cases.
                If Not String.IsNullOrEmpty(_detailRefusDesJoues) Then
                    ' LE COUP EST REFUSÉ SUR LA DÉTECTION DES DÉS JOUÉS
                    AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.CoupNonEnregistreRemettezDames", "Coup de {0} NON enregistré : {1}. Remettez les dames comme sur le plateau affiché, rejouez avec les dés tirés, puis {2} rappuie sur sa pendule. Si ce sont les dés qui ont été mal lus, « Reprendre photo » (Espace) retiendra le coup tel qu'il est joué.", NomJoueurCouleur(coureurRefuse), If(_detailRefusDesJouesAffiche <> "", _detailRefusDesJouesAffiche, _detailRefusDesJoues), NomJoueurCouleur(coureurRefuse)), 0, True)
                ElseIf signalementPendule.StartsWith("Joueur bloqué avec", StringComparison.Ordinal) Then
                    ' LE BLOCAGE N'EST SIGNALÉ QU'AVEC DES DÉS DOUTEUX
                    AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.CoupNonEnregistreSembleBloque", "Coup de {0} NON enregistré : {1} semble bloqué, mais un dé est lu de façon douteuse. Écartez les deux dés l'un de l'autre, puis {2} rappuie sur sa pendule. Si les dés lus sont justes, « Reprendre photo » (Espace) enregistre le blocage.", NomJoueurCouleur(coureurRefuse), NomJoueurCouleur(coureurRefuse), NomJoueurCouleur(coureurRefuse)), 0, True)
                ElseIf signalementPendule.StartsWith("Dés illisibles", StringComparison.Ordinal) Then
                    AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.CoupNonEnregistreDeplacezDes", "Coup de {0} NON enregistré : un dé n'a pas pu être lu et plusieurs jets expliquent le déplacement. Déplacez un peu les dés, sans toucher aux dames, puis {1} rappuie sur sa pendule. Si les dés restent illisibles, « Reprendre photo » (Espace) retiendra le jeu le plus proche.", NomJoueurCouleur(coureurRefuse), NomJoueurCouleur(coureurRefuse)), 0, True)
                ElseIf signalementPendule.StartsWith("Aucun déplacement vu", StringComparison.Ordinal) AndAlso PresentationRepecheeApresAucunDeplacement(coureurRefuse) Then
                ElseIf signalementPendule.StartsWith("Aucun déplacement vu", StringComparison.Ordinal) AndAlso PresentationParDesInchanges(coureurRefuse) Then
                ElseIf signalementPendule.StartsWith("Aucun déplacement vu", StringComparison.Ordinal) AndAlso signalementPendule.Contains(MarqueConsigneDesDouteux) AndAlso _joueurApresPriseVideau <> coureurRefuse AndAlso Not differeEnCoup AndAlso _repriseDesDouteuxDemandeePour <> couleurJoueur Then
                    ' LIMITÉ À UNE RELECTURE PAR PRÉSENTATION DE JEU
                    _repriseDesDouteuxDemandeePour = couleurJoueur
                    _refusLieAuxDes = True
                    ' For example, dice {6, 2} give "6-2"; an empty list or Nothing gives "aucun".
                    Dim desDouteuxPrec As String = If(desEffectifsTour IsNot Nothing AndAlso desEffectifsTour.Count <> 0, String.Join("-", desEffectifsTour.Where(Function(d) d >= 1 AndAlso d <= 6)), "aucun")

                    JournaliserEvenement($"Coup de {NomJoueurCouleur(coureurRefuse)} refusé, dés lus {desDouteuxPrec} douteux : " & "« écartez les dés, rappuyez sur la pendule » (reprise avant le différé).")
                    AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.CoupNonEnregistreEcartezDes", "Coup de {0} NON enregistré : les dés sont mal lus (lus {1}). Écartez les deux dés l'un de l'autre, sans toucher aux dames, puis {0} rappuie sur sa pendule (ou Espace).", NomJoueurCouleur(coureurRefuse), desDouteuxPrec), 0, True)
                ElseIf signalementPendule.StartsWith("Aucun déplacement vu", StringComparison.Ordinal) AndAlso _joueurApresPriseVideau <> coureurRefuse AndAlso DiffererAucunDeplacementVu(warpFileName, couleurJoueur, desEffectifsTour, xgidDiffere, signalementPendule, differeEnCoup, instantCongeleDiffere) Then
                    ' Changing the status here means the later tests see DecisionDiffereDecrocher
                    ' instead of "CoupRefuse", which clears the doubtful-dice request below.
                    correctionOrientation = DecisionDiffereDecrocher
                ElseIf signalementPendule.StartsWith("Aucun déplacement vu", StringComparison.Ordinal) Then
                    ' When the cube was just taken by this player, no checker movement is expected
                    ' yet, so the alert asks for a roll rather than a replay.
                    If _joueurApresPriseVideau = coureurRefuse Then
                        AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.PasEncoreJoueVideauEte", "{0} n'a pas encore joué : le videau a été pris, c'est à {1} de lancer les dés, de jouer, puis d'appuyer sur sa pendule. (Coup non enregistré : aucun déplacement de dames vu sur la photo.)", NomJoueurCouleur(coureurRefuse), NomJoueurCouleur(coureurRefuse)), 0, True)
                    Else
                        AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.CoupNonEnregistreAucunDeplacement", "Coup de {0} NON enregistré : aucun déplacement de dames vu sur la photo. Jouez le coup (lancez les dés si ce n'est pas fait), puis {1} rappuie sur sa pendule. Si le coup est déjà joué et la position juste, « Reprendre photo » (Espace) retiendra le coup légal le plus proche.", NomJoueurCouleur(coureurRefuse), NomJoueurCouleur(coureurRefuse)), 0, True)
                    End If
                Else
                    ' Any other refusal means the photo matched no legal play.
                    AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.CoupNonEnregistreAucunCoup", "Coup de {0} NON enregistré : aucun coup légal ne correspond à la photo. Remettez les dames comme sur le plateau affiché, rejouez le coup correctement, puis {1} rappuie sur sa pendule. Si la position est déjà juste, « Reprendre photo » (Espace) retiendra le coup légal le plus proche.", NomJoueurCouleur(coureurRefuse), NomJoueurCouleur(coureurRefuse)), 0, True)
                End If
            Else
                ' Any outcome other than a refusal for colour 1 or 2 drops the refused-move state.
                _coupRefusePourCouleur = 0
                _refusLieAuxDes = False
            End If

            ' TOUT AUTRE RÉSULTAT QU'UN COUP REFUSÉ ABANDONNE LE DOUTE SUR LES DÉS
            If correctionOrientation <> "CoupRefuse" Then
                ' This reset is what allows a new doubtful-dice re-read for the same colour after
                ' the next refusal.
                _repriseDesDouteuxDemandeePour = 0
            End If

            ' UN COUP ENREGISTRÉ COMMENCE UNE NOUVELLE PRÉSENTATION DE JEU
            If StatutsCoupEnregistre.Contains(correctionOrientation) Then _joueurApresPriseVideau = PlayerColor.Aucun

            ' --- MAUVAIS JOUEUR : CE NE SONT PAS LES DAMES DU JOUEUR ATTENDU QUI ONT BOUGÉ ---
            _presentationEcarteeParDeplacement = PlayerColor.Aucun
            If correctionOrientation = "MauvaisJoueur" Then
                If couleurJoueur = 1 OrElse couleurJoueur = 2 Then
                    Dim mauvaisJoueur As PlayerColor = JoueurDepuisCouleurInterne(couleurJoueur)

                    boardPanel.ActivePlayer = mauvaisJoueur
                    _joueurActif = mauvaisJoueur
                    UpdateClockHighlight()
                    RefreshMatchUI()
                    ' The alert names the other colour as the one that moved: if couleurJoueur
                    ' maps to Black, White's checkers are said to have moved.
                    AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.CeSontDamesQuiOnt", "Ce sont les dames de {0} qui ont bougé alors que c'était à {1} de jouer. Coup NON enregistré : remettez les dames en place, {2} joue puis rappuie sur sa pendule.", NomJoueurCouleur(If(mauvaisJoueur = PlayerColor.Black, PlayerColor.White, PlayerColor.Black)), NomJoueurCouleur(mauvaisJoueur), NomJoueurCouleur(mauvaisJoueur)), 0, True)
                End If
            End If

            ' --- PENDULE ---
            If _modeAutomatique AndAlso (couleurJoueur = 1 OrElse couleurJoueur = 2) Then

                ' The clock passes only if the mover is still the active player, so it is not
                ' handed back when the active player has already changed. 3 - couleurJoueur swaps
                ' 1 and 2, and the delay restarts.
                If StatutsCoupEnregistre.Contains(correctionOrientation) Then
                    If _joueurActif = JoueurDepuisCouleurInterne(couleurJoueur) Then
                        Dim prochainJoueur = JoueurDepuisCouleurInterne(3 - couleurJoueur)
                        _joueurActif = prochainJoueur
                        boardPanel.ActivePlayer = prochainJoueur
                        _delayRestant = _delayInitial
                        UpdateClockHighlight()
                        RefreshMatchUI()
                        EffacerAlerteJeu()
                    End If
                End If

            End If

            ' ON AFFICHE UN ÉVENTUEL RECALAGE DU PLATEAU GRAPHIQUE SUR LE PLATEAU RÉEL
            If Not String.IsNullOrEmpty(recalage) Then
                ' A pending notation correction is applied first, and its text is appended to the
                ' recalibration message.
                Dim corrPosRealite As String = AppliquerCorrectionNotationEnAttente()
                Dim messageRecalage As String = Traduction.Tr("frmMatch.recalage", "Plateau graphique recalé sur le plateau réel ({0}).{1}", recalage, corrPosRealite)
                ' While the notation is still uncorrected, the message is raised as an alert;
                ' otherwise it only goes to the status bar.
                If _notationNonCorrigee Then
                    AfficherAlerteJeu(messageRecalage, SurfaceMaxVideauPlateauSansReference, True)
                Else
                    RefreshStatus(messageRecalage)
                End If
            End If

            ' SANS FIN DE PARTIE, ON REGARDE SI L'ADVERSAIRE EST BLOQUÉ PAR UN JAN FERMÉ
            If _modeAutomatique AndAlso Not finPartieDetectee AndAlso etatApresCoup IsNot Nothing AndAlso listeMouvementsIA IsNot Nothing AndAlso listeMouvementsIA.Count > 0 Then

                If couleurJoueur = 1 OrElse couleurJoueur = 2 Then

                    ' Checked only in automatic mode, after moves were recorded and without a game
                    ' end. The opponent, 3 - couleurJoueur, is passed with the count returned by
                    ' Barre for that colour.
                    If JoueurBloqueJanFerme(etatApresCoup, 3 - couleurJoueur) Then
                        PasserTourJoueurBloque(3 - couleurJoueur, couleurJoueur, etatApresCoup.Barre(3 - couleurJoueur), tracesVerification)
                    End If

                End If

            End If

            ChronoEtape("coup : affichage, journaux, passe éventuelle")

            Me.RefreshStatus(Traduction.Tr("frmMatch.etat.AnalyseDeplacementTerminee", "Analyse du déplacement terminée."))

            ' The timing is closed with the final status, which may have been rewritten in the
            ' refusal branch, plus the suffix for the read dice.
            ChronoTerminer(warpFileName, correctionOrientation & SuffixeJournalDesSaisis())

            If finPartieDetectee Then
                ' The game-end check runs last, after the clock, the alerts and any turn pass.
                Me.CheckGameEnd()
            End If

        Catch ex As Exception
            ' The snapshots taken before the move remain, so a dice correction can still restore
            ' the earlier state.
            Me.RefreshStatus(Traduction.Tr("frmMatch.etat.ErreurPendantAnalyseDeplacement", "Erreur pendant l'analyse du déplacement : {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Calcul du mouvement de l'état sur le warp d'un coup : dames lues guidées par la partie (dés
    ''' masquant leurs cases), « 1 » douteux levés ou remplacés, barre lue en direct, puis croisement
    ''' des jeux candidats et des jets. Avec les autres jeux du coup précédent, ce coup corrige au
    ''' besoin le précédent (retenue). La référence du décor et la photo d'avant le coup suivent le
    ''' coup lu. Les dames d'une ouverture encore corrigeable revenues au départ le signalent
    ''' (ouvertureRevenue). Nothing quand le warp est illisible.
    ''' </summary>
    Private Function CalculerMouvementEtat(warpFileName As String, etatPrecedent As Dictionary(Of Integer, (Clair As Integer, Fonce As Integer)),
                                           barrePrecedente As (Clair As Integer, Fonce As Integer), sortiesPrecedentes As (Clair As Integer, Fonce As Integer),
                                           couleur As Integer, valeurs As List(Of Integer), retourPossible As Boolean, premierDeManche As Boolean,
                                           totauxMax As (Integer, Integer), dameMin As Integer(,), dameMax As Integer(,),
                                           desLocalises As List(Of DiceDetectionResult), desSuspects As List(Of OpenCvSharp.Point),
                                           unsDouteux As Integer, centresUnsDouteux As List(Of Point2d), remplacantsRefuses As List(Of (Point2d, Point2d, Integer)),
                                           alternativesDes As List(Of (Integer, Integer)), desDouteux As List(Of Integer),
                                           lignes As List(Of String), meilleurJeuForce As Boolean,
                                           Optional alternativesPrecedent As List(Of JeuCandidat) = Nothing, Optional etatInscritPrecedent As EtatJeu = Nothing,
                                           Optional ByRef retenue As EssaiCoupPrecedent = Nothing,
                                           Optional couleurOuverture As Integer = 0, Optional ByRef ouvertureRevenue As Boolean = False) As ResultatEtatApplicatif
        ' Declared outside the Using blocks, so the readings survive the disposal of the warp and
        ' its clones.
        Dim zonesCamera As List(Of CheckerDetector.ZoneDetectionResult)
        Dim slotsOccupes As HashSet(Of String)
        Dim arriveesDecor As HashSet(Of Integer)
        Using warp As Mat = LireWarp(warpFileName)
            ' An unreadable warp returns Nothing, which the caller takes as "no result".
            If warp Is Nothing OrElse warp.Empty() Then Return Nothing
            Using image As Mat = warp.Clone(), annote As Mat = warp.Clone()
                ' Without dice localised on the capture, the fallback search keeps away from the suspects.
                slotsOccupes = ConstruireSlotsOccupesParDes(If(desLocalises IsNot Nothing AndAlso desLocalises.Count > 0, desLocalises, DetecterDesPourMasqueRepli(warp, desSuspects)))
                ' Computed from the raw warp with the dice slots masked, and passed to the move
                ' comparison.
                arriveesDecor = FlechesSlot0ChangeesSelonDecor(warp, slotsOccupes, lignes)
                ' A player who can bear off this turn may have fewer checkers than the game holds, so
                ' the second pass does not complete his.
                zonesCamera = CheckerDetector.AnalyserPlateau(_warpCalibration, image, annote, slotsOccupes, totauxMax.Item1, totauxMax.Item2,
                                                              Not (retourPossible AndAlso couleur = 1), Not (retourPossible AndAlso couleur = 2), dameMin, couleur, dameMax)
            End Using
            ' The opening still open to correction (couleurOuverture) is to be corrected when its
            ' checkers are back at the start. The guided reading above keeps the other colour to the
            ' game's position, so they are read unguided, as the opening's colour is checked.
            If couleurOuverture <> 0 Then
                ' Fresh clones are used because AnalyserPlateau draws on the annotated image.
                ' Totals at PasAngleModeleVideau and Nothing bounds make this pass unguided.
                Using image As Mat = warp.Clone(), annote As Mat = warp.Clone()
                    ouvertureRevenue = DamesOuvertureRevenuesAuDepart(ZonesDansRepereJeu(CheckerDetector.AnalyserPlateau(_warpCalibration, image, annote, slotsOccupes,
                        PasAngleModeleVideau, PasAngleModeleVideau, True, True, Nothing, 0, Nothing)), etatPrecedent, couleurOuverture, lignes)
                End Using
            End If
        End Using
        ' The game-frame zones feed the move analysis, while the camera-frame zones and slots are
        ' still used below to check the doubtful "1" dice.
        Dim zones As List(Of CheckerDetector.ZoneDetectionResult) = ZonesDansRepereJeu(zonesCamera)
        Dim slotsMasques As HashSet(Of String) = SlotsDansRepereJeu(slotsOccupes)

        ' « 1 » douteux : sans dame dessous, comptés comme dés lus ; sur une dame vue, remplacés par
        ' le dé lu refusé plus tôt.
        Dim desMoteur As New List(Of Integer)(If(valeurs, New List(Of Integer)()))
        Dim unsMoteur As Integer = unsDouteux
        Dim leves As Integer = CompterUnsSansDameSousLui(centresUnsDouteux, unsMoteur, desMoteur, zonesCamera, slotsOccupes, dameMin, lignes)
        For i As Integer = 1 To leves
            desMoteur.Add(1)
        Next
        ' For example, with two doubtful "1" dice of which one has no checker under it, one 1 is
        ' added to the dice and one doubtful "1" remains for the analysis.
        unsMoteur -= leves
        AppliquerUnSurDameVue(remplacantsRefuses, centresUnsDouteux, zonesCamera, desMoteur, unsMoteur, lignes)

        Dim resultat As ResultatEtatApplicatif
        ' The live bar reading is prepared outside the Try, and the Finally always drops it, even
        ' when the analysis throws.
        PreparerBarreEnDirect(warpFileName, couleur, etatPrecedent, barrePrecedente.Clair, lignes)
        Try
            resultat = AnalyserTourParEtatApplicatif(zones, etatPrecedent, barrePrecedente, sortiesPrecedentes, couleur, desMoteur, lignes,
                                                     premierDeManche, False, True, meilleurJeuForce, slotsMasques, alternativesDes, desDouteux, unsMoteur, arriveesDecor)
            ' Only when the caller found a previous move to correct: a retained alternative
            ' replaces this move's result, and retenue reports it back ByRef.
            If alternativesPrecedent IsNot Nothing Then
                retenue = EssayerCoupPrecedentAlternatif(resultat, alternativesPrecedent, etatInscritPrecedent, etatPrecedent, barrePrecedente, sortiesPrecedentes, zones, couleur, desMoteur, lignes,
                                                         slotsMasques, alternativesDes, desDouteux, unsMoteur, arriveesDecor, True, meilleurJeuForce, True)
                If retenue IsNot Nothing Then resultat = retenue.Resultat
            End If
        Finally
            OublierBarreEnDirect()
        End Try

        ' As for the opening move: a refused move leaves the decor reference, and only a recorded
        ' one becomes the photo before the next move.
        If resultat.Statut <> "CoupRefuse" Then
            ' Started without being awaited, so returning the result does not wait for the decor
            ' reference update.
            Task.Run(Sub() MettreAJourReferenceDecorTour(warpFileName, zones, resultat, slotsOccupes))
        End If
        If StatutsCoupEnregistre.Contains(resultat.Statut) Then
            ' The last argument is true only when no recalibration was reported.
            MemoriserPhotoAvantCoup(warpFileName, "coup " & resultat.Statut, String.IsNullOrEmpty(resultat.Recalage))
        End If
        Return resultat
    End Function

End Class
