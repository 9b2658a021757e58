Imports System.Diagnostics.Eventing.Reader
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Net.NetworkInformation
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Femto.BackgammonTypes
Imports Microsoft.Web.WebView2.Core
Imports OpenCvSharp.Extensions
Imports System.Windows.Forms

Partial Public Class frmMatch
    Inherits Form

    Private Sub RestaurerAvantFinDeManche()

        ' Rétablissement du plateau et de la feuille d'enregistrement tels
        ' qu'ils étaient juste avant la fin de la manche.

        Dim snapshot As frmMatch.InstantaneFinManche = _instantaneFinManche
        ' A second call returns here, because the field is cleared on the next line before
        ' anything else is restored.
        If snapshot Is Nothing Then Return

        _instantaneFinManche = Nothing

        ' Arrêt du décompte du temps
        tmrClock.Stop()
        _texteFinManche = ""

        ' Suppression de l'invite à double clic
        If _lblAlerteJeu IsNot Nothing Then
            _lblAlerteJeu.Cursor = Cursors.Default
        End If

        EffacerAlerteJeu()

        ' Suppression des erreurs au départ
        _pointsErreurDepart.Clear()
        boardPanel.PointsErreurDepart = Nothing
        boardPanel.VideauErreurDepart = Nothing
        boardPanel.DesDepart = Nothing
        boardPanel.WarningMessage = Nothing
        boardPanel.RevalidationSurClic = False
        _revalidationDepartEnAttente = False

        ' Fermeture de l'éditeur XGID s'il est ouvert
        If _fenetreEditeurMat IsNot Nothing AndAlso Not _fenetreEditeurMat.IsDisposed Then
            _fenetreEditeurMat.Close()
        End If

        MasquerTableauStatistiques()

        ' ----- État du match -----
        _match.CurrentGame = snapshot.Manche
        _match.Score1 = snapshot.Score1
        _match.Score2 = snapshot.Score2
        _effectiveMatchLength = snapshot.LongueurEffective
        _match.CubeValue = snapshot.ValeurVideau
        _match.CubeOwner = snapshot.ProprietaireVideau
        _isCrawfordGame = snapshot.PartieCrawford
        _crawfordGameUsed = snapshot.CrawfordUtilise

        ' ----- Feuille d'enregistrement -----
        While lvMoves.Items.Count > snapshot.NombreLignesListe
            lvMoves.Items.RemoveAt(lvMoves.Items.Count - 1)
        End While

        ' A row removed by the loop above is no longer attached to lvMoves, so its ListView is
        ' Nothing. Its texts are then not restored.
        If snapshot.DerniereLigne IsNot Nothing _
        AndAlso snapshot.DerniereLigneTextes IsNot Nothing _
        AndAlso snapshot.DerniereLigne.ListView Is lvMoves Then

            Dim derniereLigneDuMoves As ListViewItem = snapshot.DerniereLigne
            ' Trims surplus cells, overwrites the shared ones and appends missing ones, so the row
            ' ends with exactly the saved number of cells.
            While derniereLigneDuMoves.SubItems.Count > snapshot.DerniereLigneTextes.Count
                derniereLigneDuMoves.SubItems.RemoveAt(derniereLigneDuMoves.SubItems.Count - 1)
            End While

            For csi = 0 To snapshot.DerniereLigneTextes.Count - 1
                If csi < derniereLigneDuMoves.SubItems.Count Then
                    derniereLigneDuMoves.SubItems(csi).Text = snapshot.DerniereLigneTextes(csi)
                Else
                    derniereLigneDuMoves.SubItems.Add(snapshot.DerniereLigneTextes(csi))
                End If
            Next

            derniereLigneDuMoves.Tag = snapshot.DerniereLigneTag
        End If

        ' The list is cleared and refilled rather than replaced, so the same list object is kept.
        _gameLines.Clear()
        _gameLines.AddRange(snapshot.LignesMat)

        _pendingWhiteLine = snapshot.LigneBlancEnAttente
        _turnNumber = snapshot.NumeroTour
        _currentTurnMoves.Clear()
        _currentTurnDice = ""

        ' Coups de l'instantané remis en mémoire
        _coupsMemorises(1) = snapshot.CoupsMemorises(1)
        _coupsMemorises(2) = snapshot.CoupsMemorises(2)

        _correctionNotationEnAttente = Nothing
        _snapshotAvantCoup = snapshot.SnapshotAvantCoup

        ' Réinitialisation des référents de position de départ
        _premierCoupXgidDeManche = snapshot.PremierCoupXgidDeManche
        _ouvertureCorrigeable = False
        _correctionOuvertureDemandee = False

        ' ----- Plateau -----
        If snapshot.Plateau IsNot Nothing AndAlso _boardManager IsNot Nothing Then
            _boardManager.RestoreSnapshot(snapshot.Plateau)
        End If

        ' Rétablissement des états précédents (tour en cours et tour antérieur)
        _etatPrecedent = CopieEtatReference(snapshot.EtatPrecedent)
        _barrePrecedente = snapshot.BarrePrecedente
        _sortiesPrecedentes = snapshot.SortiesPrecedentes
        _etatPrecedentSauvegarde = CopieEtatReference(snapshot.EtatPrecedentSauvegarde)
        _barrePrecedenteSauvegarde = snapshot.BarrePrecedenteSauvegarde
        _sortiesPrecedentesSauvegarde = snapshot.SortiesPrecedentesSauvegarde

        ' Écarts de position courants
        _ecartsPlateauLive = snapshot.EcartsPlateauLive
        _ecartsPlateauLiveSauvegarde = snapshot.EcartsPlateauLiveSauvegarde

        ' ----- Tour courant -----
        _dernierJoueurTraite = snapshot.DernierJoueurTraite
        ' The List constructor copies the snapshot's dice, so later changes to this list leave the
        ' snapshot untouched.
        _desDernierCoupEnregistre = New List(Of (Integer, Double, Double))(snapshot.DesDernierCoup)
        _joueurDernierCoupEnregistre = snapshot.JoueurDernierCoup
        _coupRefusePourCouleur = 0
        _forcerMeilleurJeuProchaineAnalyse = False
        _notationAvantDernierCoup = Nothing
        ' The player is taken from the snapshot, not from the turn state cleared above.
        _moveManager.SetCurrentPlayer(snapshot.JoueurCourant)

        _joueurActif = snapshot.JoueurActif

        ' Premier jet de la manche
        _firstRollPending = snapshot.PremierJetEnAttente
        _firstRollWhite = snapshot.PremierJetBlanc
        _firstRollBlack = snapshot.PremierJetNoir

        ' Dés disponibles et attente du second dé, tels qu'avant la fin de manche
        _diceAvailable.Clear()
        _diceAvailable.AddRange(snapshot.DesDisponibles)
        _waitingForSecondDice = snapshot.AttenteDeuxiemeDe

        _joueurApresPriseVideau = snapshot.JoueurApresPriseVideau
        _presentationEcarteeParDeplacement = snapshot.PresentationEcartee

        ' ----- Détection du videau -----
        _surfaceVideauReference = snapshot.SurfaceVideauReference
        _placeVideauReference = snapshot.PlaceVideauReference
        _videauBandePhoto = snapshot.VideauBandePhoto
        _photosNormalesVideauAbsent = snapshot.PhotosNormalesVideauAbsent
        _couleurVideauReference = snapshot.CouleurVideauReference
        ' Videau de référence trouvé (faux signifie que sa recherche reste à faire)
        _videauRefTrouve = snapshot.VideauRefTrouve
        ' Position du videau de référence
        _videauRefX = snapshot.VideauRefX
        _videauRefY = snapshot.VideauRefY

        ' ----- Affichage du plateau -----
        boardPanel.BoardManager = _boardManager
        boardPanel.Dice1Value = snapshot.De1
        boardPanel.Dice2Value = snapshot.De2
        boardPanel.DiceOwner = snapshot.ProprietaireDes
        boardPanel.ActivePlayer = snapshot.Actif
        boardPanel.CurrentTurn = snapshot.Trait
        boardPanel.OpeningRoll = snapshot.Ouverture
        boardPanel.HighlightPoint = 0
        boardPanel.RestaurerEtatVideau(snapshot.Videau)
        boardPanel.PartieCrawford = _isCrawfordGame

        ' Mise en vue de la fin de l'enregistrement
        If lvMoves.Items.Count > 0 Then
            lvMoves.EnsureVisible(lvMoves.Items.Count - 1)
        End If

        ' The game file is rewritten only after every field has been restored, so it reflects the
        ' state before the end of the game.
        WriteGameFile()

        RefreshMatchUI()
        RefreshBoardUI()
    End Sub

    ''' <summary>
    ''' Termine la manche courante avec un gagnant et un nombre de points
    ''' choisis par le joueur (issue finale de la manche).
    ''' </summary>
    ''' <param name="issue">Gagnant, points et type de victoire retenus.</param>
    ''' <param name="finReversible">True si la manche s'est terminée par une sortie.</param>
    ''' <param name="penduleTournait">True si la pendule tournait avant la fin de manche.</param>
    Private Sub TerminerMancheAvecIssue(ByVal issue As IssueChoisie, ByVal finReversible As Boolean,
                                        ByVal penduleTournait As Boolean)
        ' Both values are stored before EndGameWithWinner is called.
        _prochaineFinParSortie = finReversible
        _penduleAvantFinParSortie = penduleTournait
        EndGameWithWinner(issue.Gagnant, issue.Points, False, issue.TypeVictoire)
    End Sub

    ''' <summary>
    ''' Corrige un coup joué alors que la manche est terminée. La fin de manche
    ''' est d'abord annulée, puis le coup est corrigé ; si la manche n'est plus
    ''' terminée, le joueur choisit de la reprendre ou d'en désigner le vainqueur.
    ''' </summary>
    ''' <param name="coup">Coup mémorisé à corriger.</param>
    ''' <param name="jeu">Jeu nouveau saisi par le joueur.</param>
    Private Sub AppliquerCorrectionCoupMancheTerminee(ByVal coup As CoupMemorise, ByVal jeu As JeuCandidat)
        Dim analyse As CoupAnalyse = coup.Analyse
        Dim nomJoueur As String = NomJoueurCouleur(coup.Joueur)

        ' Jeu inchangé : rien à corriger.
        If jeu.De1 = Math.Max(analyse.De1, analyse.De2) AndAlso
           jeu.De2 = Math.Min(analyse.De1, analyse.De2) AndAlso
           jeu.Etat.Cle() = analyse.EtatApres.Cle() Then
            ' Nothing has been undone at this point, so the recorded end of the game stays as it
            ' was.
            RefreshStatus(Traduction.Tr("correctionCoup.etat.CoupInchange", "Coup de {0} inchangé.", nomJoueur))
            Return
        End If

        ' Fin de manche non modifiable : on en donne la raison.
        Dim diagnosticFinModifiable As String = ""
        ' This check and the editor confirmation happen while the end of the game is still in
        ' place. _instantaneFinManche is then kept in snapshotFin because
        ' RestaurerAvantFinDeManche clears that field. snapshotFin is all that is left to rebuild
        ' the recorded end if the correction fails.
        If Not FinDeMancheModifiable(diagnosticFinModifiable) Then
            MessageBox.Show(Me, diagnosticFinModifiable, Traduction.Tr("correctionCoup.titre", "Corriger un coup"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Fermeture de l'éditeur XGID s'il est ouvert
        If Not ConfirmerFermetureEditeurMat() Then Return

        ' Instantané de la fin de manche, capturé avant la restauration :
        ' conservé en cas d'échec de la correction.
        Dim snapshotFin As frmMatch.InstantaneFinManche = _instantaneFinManche

        ' Annulation de la fin de la manche : la correction peut modifier
        ' ce qui s'est passé avant.
        RestaurerAvantFinDeManche()

        ' Application de la correction du coup proprement dite.
        If Not AppliquerCorrectionCoup(coup, jeu) Then
            ' Échec de la correction : retour à la fin de la manche
            ' telle qu'elle était inscrite.
            TerminerMancheAvecIssue(
                New frmMatch.IssueChoisie With {
                    .Gagnant = snapshotFin.Gagnant,
                    .Points = snapshotFin.Points,
                    .TypeVictoire = snapshotFin.TypeVictoire},
                snapshotFin.FinParSortie,
                snapshotFin.PenduleTournait)
            ' On failure, the end is rebuilt with the winner, points, victory type and clock state
            ' recorded in snapshotFin.
            Return
        End If

        ' La manche est-elle encore finie après correction ? Elle l'est si
        ' l'un des joueurs a sorti toutes ses dames.
        Dim mancheTerminee As Boolean = (_boardManager.GetOffCount(PlayerColor.White) = PasAngleModeleVideau OrElse
                                         _boardManager.GetOffCount(PlayerColor.Black) = PasAngleModeleVideau)

        ' The corrected position still ends the game, so CheckGameEnd decides the new end rather
        ' than reusing the old result.
        If mancheTerminee Then
            CheckGameEnd()
            Return
        End If

        ' La manche n'est plus considérée comme finie : la reprendre ou
        ' laisser le joueur désigner le vainqueur.
        Dim auTrait As PlayerColor = If(snapshotFin.JoueurActif = PlayerColor.Aucun,
                                        snapshotFin.JoueurCourant,
                                        snapshotFin.JoueurActif)
        Dim nomAuTrait As String = NomJoueurCouleur(auTrait)

        ' Départ déjà confirmé : les dames sont remises en position de
        ' départ, il ne reste qu'à désigner le vainqueur.
        Dim designerDirectement As Boolean
        ' Once the starting position has been confirmed, resuming is not offered and the user must
        ' designate a winner.
        If snapshotFin.DepartConfirme Then
            MessageBox.Show(Me, Traduction.Tr("issueManche.msg.DepartDejaVerifie", "Le coup corrigé ne termine plus la manche {0}, mais les dames ont déjà été remises en position de départ : désignez le vainqueur réel de la manche.", snapshotFin.Manche), Traduction.Tr("issueManche.titre", "Issue de la manche"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            designerDirectement = True
        Else
            ' Le joueur choisit de reprendre la manche ou d'en désigner le vainqueur
            Dim question As String = Traduction.Tr("issueManche.question.Reprise", "Le coup corrigé ne termine plus la manche {0} : sa fin est annulée.{1}{1}« Reprendre la manche » : la partie continue, {2} joue puis appuie sur sa pendule.{1}{1}« Désigner le vainqueur » : la manche s'est terminée depuis sans être transcrite (par exemple, {2} a sorti ses dernières dames).", snapshotFin.Manche, vbCrLf, nomAuTrait)
            Dim titreMsg As String = Traduction.Tr("issueManche.titre", "Issue de la manche")
            Dim boutons As New Dictionary(Of String, DialogResult)
            boutons.Add(Traduction.Tr("issueManche.btnReprendre", "Reprendre la manche"), DialogResult.Yes)
            boutons.Add(Traduction.Tr("issueManche.btnDesigner", "Désigner le vainqueur…"), DialogResult.No)
            ' Only DialogResult.No leads to designation. Any other result resumes the game.
            designerDirectement = (ChoixRetraitement(question, titreMsg, boutons) = DialogResult.No)
        End If

        ' Le joueur désigne le vainqueur de la manche et le nombre de
        ' points qu'il remporte.
        If designerDirectement Then
            ' Position à l'instant de la désignation, pour estimer par
            ' défaut le nombre de points du vainqueur désigné.
            Dim snapshotDesignation As Femto.BackgammonTypes.BoardSnapshot = _boardManager.CloneSnapshot()
            ' The multiplier is estimated from the board at this moment. pointsInscrits is left at
            ' 0 so that this estimate drives the preselected value.
            Dim issueSaisie As frmMatch.IssueChoisie = DemanderIssueManche(
                snapshotFin.Manche, auTrait,
                ValeurSelonPosition(snapshotDesignation, auTrait),
                _match.CubeValue, _match.Score1, _match.Score2,
                snapshotFin.LongueurEffective, snapshotDesignation,
                Nothing, PlayerColor.Aucun, 0)
            ' A cancelled dialog returns Nothing and falls through to resuming the game.
            If issueSaisie IsNot Nothing Then
                TerminerMancheAvecIssue(issueSaisie, True, snapshotFin.PenduleTournait)
                Return
            End If
        End If

        ' Reprise de la manche
        ReprendreMancheApresAnnulation(snapshotFin, auTrait)
    End Sub

    ''' <summary>
    ''' Reprend la manche dont la fin a été annulée : la pendule repart pour
    ''' le joueur au trait.
    ''' </summary>
    ''' <param name="i">Instantané de la fin de manche annulée.</param>
    ''' <param name="auTrait">Joueur au trait.</param>
    Private Sub ReprendreMancheApresAnnulation(ByVal i As InstantaneFinManche, ByVal auTrait As PlayerColor)

        ' The game is resumed with the pause cleared and the delay reset to its initial value.
        _penduleEnPause = False
        'Affichage du bouton de pause
        AfficherBoutonPause()
        _delayRestant = _delayInitial
        ' The clock restarts in automatic mode, or when it was running at the recorded end of the
        ' game.
        If _modeAutomatique OrElse i.PenduleTournait Then tmrClock.Start()
        UpdateClockHighlight()
        RefreshMatchUI()
        RefreshBoardUI()
        RefreshStatus(Traduction.Tr("issueManche.etat.Reprise",
                                    "Fin de la manche {0} annulée — {1} joue puis appuie sur sa pendule.",
                                    i.Manche, NomJoueurCouleur(auTrait)))
    End Sub

    ''' <summary>
    ''' Modifie l'issue (gagnant et valeur de la victoire) de la dernière manche
    ''' terminée. Lorsque la modification est acceptée, la partie est remise comme
    ''' avant la fin de la manche, puis la manche est terminée avec la nouvelle issue.
    ''' </summary>
    ''' <param name="ligne">Ligne cliquée d'une manche terminée.</param>
    Private Sub ModifierIssueManche(ByVal ligne As ListViewItem)
        ' Pendant la correction d'un coup, ne pas ouvrir de formulaire modal.
        If CorrectionCoupEnCours Then Return

        Dim motifRefus As String = ""
        If Not FinDeMancheModifiable(motifRefus) Then
            MessageBox.Show(Me, motifRefus, Traduction.Tr("issueManche.titre", "Issue de la manche"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim i As frmMatch.InstantaneFinManche = _instantaneFinManche
        ' This is a reference comparison, so only the exact row that holds the recorded result is
        ' accepted.
        If ligne IsNot i.LigneWins Then
            MessageBox.Show(Me, Traduction.Tr("issueManche.refus.AutreManche", "Seule l'issue de la dernière manche terminée (manche {0}) peut être modifiée ici.", i.Manche), Traduction.Tr("issueManche.titre", "Issue de la manche"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Retour à la position courante
        If _inspecting Then RestoreLivePosition()

        ' Pause du décompte pendant la modification de l'issue
        Dim penduleTournait As Boolean = tmrClock.Enabled
        tmrClock.Stop()

        ' Issue inscrite dans la feuille ; un gain par sortie reste signalé.
        Dim inscrit As String = Traduction.Tr("issueManche.inscrit", "Inscrit : {0} gagne {1} point(s){2}.", NomJoueurCouleur(i.Gagnant), i.Points, If(i.TypeVictoire = "", "", " (" & i.TypeVictoire & ")"))
        ' The bear-off warning is shown only if the game actually ended by bearing off.
        Dim gagnantPourSortie As PlayerColor = If(i.FinParSortie, i.Gagnant, PlayerColor.Aucun)
        ' The default multiplier is 0 and the recorded points are passed, so the preselection
        ' reproduces the recorded value.
        Dim issueSaisie As frmMatch.IssueChoisie = DemanderIssueManche(
            i.Manche, i.Gagnant, 0,
            i.ValeurVideau, i.Score1, i.Score2, i.LongueurEffective,
            i.Plateau, inscrit, gagnantPourSortie, i.Points)

        ' Fin de manche inchangée : la pendule reprend la course
        If issueSaisie Is Nothing OrElse
           (issueSaisie.Gagnant = i.Gagnant AndAlso issueSaisie.Points = i.Points) Then
            If penduleTournait Then tmrClock.Start()
            If issueSaisie IsNot Nothing Then
                RefreshStatus(Traduction.Tr("issueManche.etat.Inchangee", "Issue de la manche {0} inchangée.", i.Manche))
            End If
            Return
        End If

        ' Fermeture de l'éditeur XGID s'il est toujours ouvert
        If Not ConfirmerFermetureEditeurMat() Then
            If penduleTournait Then tmrClock.Start()
            Return
        End If

        ' Remise en place avant fin de manche, puis nouvelle fin de manche
        ' avec le vainqueur et le nombre de points désignés
        RestaurerAvantFinDeManche()
        ' The clock state from the original end is used, not penduleTournait. i still holds the
        ' snapshot after the restore clears the field.
        TerminerMancheAvecIssue(issueSaisie, i.FinParSortie, i.PenduleTournait)
    End Sub

    ''' <summary>
    ''' Valeur de la victoire selon la position : 1 si le perdant a sorti au moins
    ''' une dame, 3 (backgammon) s'il a encore une dame sur la barre ou dans le jan
    ''' intérieur du vainqueur, 2 (gammon) sinon.
    ''' </summary>
    Private Shared Function ValeurSelonPosition(ByVal position As BoardSnapshot, ByVal gagnant As PlayerColor) As Integer
        ' With no position, or on any exception below, the value is 1.
        If position Is Nothing Then Return 1
        Try
            ' A separate board is used, so the live board is never changed by this estimate.
            Dim plateau As New BoardManager()
            plateau.RestoreSnapshot(position)
            ' Any winner other than White makes White the loser, including Aucun.
            Dim perdant As PlayerColor = If(gagnant = PlayerColor.White, PlayerColor.Black, PlayerColor.White)

            ' Le perdant a-t-il déjà sorti au moins une dame ?
            If plateau.GetOffCount(perdant) > 0 Then Return 1

            ' Backgammon ? Le perdant a-t-il encore une dame sur la barre ou
            ' dans le jan intérieur du vainqueur ?
            Dim backgammon As Boolean = plateau.GetBarCount(perdant) > 0
            ' When White wins, Black checkers on points 1 to 6 make it a backgammon. When Black
            ' wins, White checkers from DilatationDifferenceReferenceLogo to 24 do.
            If gagnant = PlayerColor.White Then
                For p As Integer = 1 To 6
                    If plateau.GetPointCounts(p).BlackCount > 0 Then backgammon = True
                Next
            Else
                For p As Integer = DilatationDifferenceReferenceLogo To 24
                    If plateau.GetPointCounts(p).WhiteCount > 0 Then backgammon = True
                Next
            End If

            If backgammon Then Return 3
            Return 2
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Boîte de dialogue de l'issue d'une manche (gagnant, nombre de points et
    ''' type de victoire). Retourne l'issue choisie, ou Nothing si le joueur abandonne.
    ''' </summary>
    Private Function DemanderIssueManche(ByVal manche As Integer,
                                         ByVal gagnantDefaut As PlayerColor,
                                         ByVal multiplicateurDefaut As Integer,
                                         ByVal videau As Integer,
                                         ByVal score1Avant As Integer,
                                         ByVal score2Avant As Integer,
                                         ByVal longueur As Integer,
                                         ByVal position As BoardSnapshot,
                                         ByVal texteInscrit As String,
                                         ByVal gagnantParSortie As PlayerColor,
                                         Optional ByVal pointsInscrits As Integer = 0) As IssueChoisie

        ' gagnantParSortie différent de Aucun : ce joueur a gagné la manche
        ' en sortant toutes ses dames.

        ' Valeur de la victoire calculée sur un videau d'au moins 1.
        videau = Math.Max(1, videau)
        ' A cube value of 0 or below is treated as 1 for every point value shown.
        Const coefficientGammon As Integer = 2
        ' With the cube at 4, the choices are 4 (simple), 8 (gammon) and 12 (backgammon).
        Dim coefficientBackgammon As Integer = 3
        Dim nomJoueur1 As String = NomJoueurCouleur(PlayerColor.White)
        Dim nomJoueur2 As String = NomJoueurCouleur(PlayerColor.Black)

        Using dlg As New Form() With {
            .Text = Traduction.Tr("issueManche.fenetreTitre", "Issue de la manche {0}", manche),
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterParent,
            .MinimizeBox = False,
            .MaximizeBox = False,
            .ShowInTaskbar = False,
            .ClientSize = New Size(480, 470),
            .Font = New Font("Segoe UI", 10)}

            Dim y As Integer = SlotsMinControleGlobalDecor

            Dim afficherInscrit As Boolean = Not String.IsNullOrEmpty(texteInscrit)
            ' If() turns a Nothing text into an empty label, and the layout moves down only when
            ' the label is shown.
            Dim lblInscrit As New Label() With {.AutoSize = False, .Location = New Point(12, y), .Size = New Size(456, 24), .Text = If(texteInscrit, ""), .Visible = afficherInscrit}
            If afficherInscrit Then
                y += 30
            End If

            ' ----- Vainqueur -----
            Dim grpGagnant As New GroupBox() With {.Text = Traduction.Tr("issueManche.vainqueur", "Vainqueur"), .Location = New Point(12, y), .Size = New Size(456, 84)}
            Dim rbJ1 As New RadioButton() With {.Text = nomJoueur1, .Location = New Point(ScanRetourArriere, 22), .AutoSize = True}
            Dim rbJ2 As New RadioButton() With {.Text = nomJoueur2, .Location = New Point(ScanRetourArriere, SeuilMargeContrasteDames), .AutoSize = True}
            grpGagnant.Controls.AddRange(New Control() {rbJ1, rbJ2})
            y += 92

            ' ----- Valeur de la victoire -----
            Dim grpValeur As New GroupBox() With {.Text = Traduction.Tr("issueManche.valeur", "Valeur (videau à {0})", videau), .Location = New Point(12, y), .Size = New Size(456, 142)}
            Dim rbSimple As New RadioButton() With {.Text = Traduction.Tr("issueManche.simple", "Simple — {0} point(s)", videau), .Location = New Point(ScanRetourArriere, 22), .AutoSize = True}
            Dim rbGammon As New RadioButton() With {.Text = Traduction.Tr("issueManche.gammon", "Gammon — {0} point(s)", coefficientGammon * videau), .Location = New Point(ScanRetourArriere, SeuilMargeContrasteDames), .AutoSize = True}
            Dim rbBgm As New RadioButton() With {.Text = Traduction.Tr("issueManche.backgammon", "Backgammon — {0} point(s)", coefficientBackgammon * videau), .Location = New Point(ScanRetourArriere, 78), .AutoSize = True}
            Dim rbAutre As New RadioButton() With {.Text = Traduction.Tr("issueManche.autre", "Autre :"), .Location = New Point(ScanRetourArriere, 106), .AutoSize = True}
            Dim numAutre As New NumericUpDown() With {.Minimum = 1, .Maximum = 999, .Value = videau, .Location = New Point(110, 104), .Size = New Size(EcartGrisChiffresRelatifs, LongueurPositionXgid), .Enabled = False}
            Dim lblPts As New Label With {.AutoSize = True, .Location = New Point(186, 108), .Text = Traduction.Tr("issueManche.points", "point(s)")}
            grpValeur.Controls.AddRange(New Control() {rbSimple, rbGammon, rbBgm, rbAutre, numAutre, lblPts})

            ' ----- Information sur le score après la manche -----
            y += TailleFaisceau
            Dim lblInfo As New Label() With {.AutoSize = False, .Location = New Point(12, y), .Size = New Size(456, 46)}

            ' Avertissement
            y += SeuilMargeContrasteDames
            Dim lblAvertissement As New Label() With {.AutoSize = False, .Location = New Point(12, y), .Size = New Size(456, 76), .ForeColor = Color.DarkRed}

            Dim btnOK As New Button() With {.Text = Traduction.Tr("issueManche.btnValider", "Valider"), .Location = New Point(282, 432), .Size = New Size(90, 28), .DialogResult = DialogResult.OK}
            Dim btnAnnul As New Button() With {.Text = Traduction.Tr("correctionCoup.btnAnnuler", "Annuler"), .Location = New Point(378, 432), .Size = New Size(90, 28), .DialogResult = DialogResult.Cancel}

            ' White is the winner unless the second button is checked.
            Dim gagnantChoisi As Func(Of PlayerColor) = Function() If(rbJ2.Checked, PlayerColor.Black, PlayerColor.White)
            Dim pointsChoisis As Func(Of Integer) = Function()
                                                        If rbGammon.Checked Then Return coefficientGammon * videau
                                                        If rbBgm.Checked Then Return coefficientBackgammon * videau
                                                        If rbAutre.Checked Then Return CInt(numAutre.Value)
                                                        Return videau
                                                    End Function
            Dim selectionnerValeur As Action(Of Integer) = Sub(mult As Integer)
                                                               ' Only 3 and 2 select backgammon and gammon. Any
                                                               ' other multiplier, such as 1 or 5, selects a single
                                                               ' win.
                                                               If mult = coefficientBackgammon Then
                                                                   rbBgm.Checked = True
                                                               ElseIf mult = coefficientGammon Then
                                                                   rbGammon.Checked = True
                                                               Else
                                                                   rbSimple.Checked = True
                                                               End If
                                                           End Sub
            Dim majAffichage As Action = Sub()
                                             numAutre.Enabled = rbAutre.Checked
                                             Dim gagnant As PlayerColor = gagnantChoisi.Invoke()
                                             Dim pts As Integer = pointsChoisis.Invoke()
                                             ' For example, with scores 3–5 and a White gammon at
                                             ' cube 2, the label shows 7–5.
                                             Dim score1Apres As Integer = score1Avant + If(gagnant = PlayerColor.White, pts, 0)
                                             Dim score2Apres As Integer = score2Avant + If(gagnant = PlayerColor.Black, pts, 0)
                                             lblInfo.Text = Traduction.Tr("issueManche.info", "Score après la manche : {0} {1} – {2} {3} (match en {4}).", nomJoueur1, score1Apres, nomJoueur2, score2Apres, longueur)
                                             If gagnantParSortie <> PlayerColor.Aucun AndAlso gagnant <> gagnantParSortie Then
                                                 lblAvertissement.Text = Traduction.Tr("issueManche.avertSortie", "{0} a sorti toutes ses dames : il est normalement le vainqueur de la manche.", NomJoueurCouleur(gagnantParSortie))
                                                 lblAvertissement.Visible = True
                                             Else
                                                 lblAvertissement.Visible = False
                                             End If
                                         End Sub

            ' A default winner of Aucun preselects White.
            If gagnantDefaut = PlayerColor.Black Then
                rbJ2.Checked = True
            Else
                rbJ1.Checked = True
            End If

            ' Valeur présélectionnée : celle inscrite si elle est connue, sinon
            ' celle du multiplicateur par défaut ou déduite de la position.
            If pointsInscrits > 0 Then
                ' The recorded points are matched against the cube multiples. With the cube at 2,
                ' a recorded 6 selects backgammon and a recorded 5 selects "Autre" with 5.
                If pointsInscrits = videau Then
                    rbSimple.Checked = True
                ElseIf pointsInscrits = coefficientGammon * videau Then
                    rbGammon.Checked = True
                ElseIf pointsInscrits = coefficientBackgammon * videau Then
                    rbBgm.Checked = True
                Else
                    ' Recorded points above 999 are shown as 999, the spinner's maximum.
                    numAutre.Value = Math.Min(numAutre.Maximum, pointsInscrits)
                    rbAutre.Checked = True
                End If
            Else
                selectionnerValeur.Invoke(If(multiplicateurDefaut > 0, multiplicateurDefaut, ValeurSelonPosition(position, gagnantDefaut)))
            End If

            ' Gagnant changé
            Dim majGagnant As EventHandler = Sub(s As Object, ea As EventArgs)
                                                 majAffichage.Invoke()
                                             End Sub

            ' Handlers are attached only after the preselection, so setting the defaults does not
            ' run majAffichage. It is called explicitly below.
            AddHandler rbJ1.CheckedChanged, majGagnant
            AddHandler rbJ2.CheckedChanged, majGagnant

            ' Valeur de victoire changée
            For Each rb As RadioButton In New RadioButton() {rbSimple, rbGammon, rbBgm, rbAutre}
                AddHandler rb.CheckedChanged, Sub(s As Object, ea As EventArgs)
                                                  majAffichage.Invoke()
                                              End Sub
            Next
            AddHandler numAutre.ValueChanged, Sub(s As Object, ea As EventArgs)
                                                  majAffichage.Invoke()
                                              End Sub

            dlg.Controls.AddRange(New Control() {lblInscrit, grpGagnant, grpValeur, lblInfo, lblAvertissement, btnOK, btnAnnul})
            dlg.AcceptButton = btnOK
            dlg.CancelButton = btnAnnul

            ' Affichage initial du score et de l'avertissement
            majAffichage.Invoke()

            ' Cancel, Escape or closing the window returns Nothing.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return Nothing

            ' Type de victoire choisi par le joueur
            Dim typeVictoire As String

            ' The gammon, backgammon and simple types are stored as fixed untranslated words. Only
            ' "Autre" uses translated text.
            If rbGammon.Checked Then
                typeVictoire = "gammon"
            ElseIf rbBgm.Checked Then
                typeVictoire = "backgammon"
            ElseIf rbAutre.Checked Then
                typeVictoire = Traduction.Tr("issueManche.victoire.Corrigee", "issue corrigée")
            Else
                typeVictoire = "simple"
            End If

            Return New IssueChoisie() With {
                .Gagnant = gagnantChoisi.Invoke(),
                .Points = pointsChoisis.Invoke(),
                .TypeVictoire = typeVictoire
            }
        End Using
    End Function

    ''' <summary>
    ''' Décrit un centre de dé situé hors de la surface de jeu, d'après les cadres
    ''' des zones de l'étalonnage. Retourne une chaîne vide lorsque le centre est
    ''' dans une plage autorisée ou que le contrôle n'est pas possible.
    ''' </summary>
    Private Function CentreDeHorsSurfaceDeJeu(ByVal x As Double, ByVal y As Double, ByVal tailleDe As Double) As String
        ' An empty string means either that the die is inside an allowed range or that no check
        ' was possible.
        If _warpCalibration Is Nothing OrElse tailleDe <= 0R Then Return ""
        ' Marge intérieure du centre de chaque dé par rapport aux bords des cadres.
        Dim marge As Double = 0.1 * tailleDe
        ' Limites horizontales autorisées pour le centre, par paire de zones
        ' (0-1 et 2-3).
        Dim arrangementsDe As Integer()() = New Integer()() {New Integer() {0, 1}, New Integer() {2, 3}}
        ' For example, frames spanning 100–300 and 320–500 with a 40 px die give a 4 px margin and
        ' an allowed x range of 104 to 496.
        Dim limites As New List(Of (xMin As Double, xMax As Double))
        For Each arrangement In arrangementsDe
            Dim cadre1 As RectangleF = _warpCalibration.CadreZone(arrangement(0))
            Dim cadre2 As RectangleF = _warpCalibration.CadreZone(arrangement(1))
            ' Cadres non étalonnés : pas de contrôle
            If cadre1.Width <= 0R OrElse cadre1.Height <= 0R _
           OrElse cadre2.Width <= 0R OrElse cadre2.Height <= 0R Then Return ""
            Dim xMin As Double = Math.Min(cadre1.Left, cadre2.Left) + marge
            Dim xMax As Double = Math.Max(cadre1.Right, cadre2.Right) - marge
            ' Plage plus étroite qu'un dé : la contrainte est sautée.
            If xMax - xMin < tailleDe Then Return ""
            limites.Add((xMin, xMax))
        Next
        ' Le centre est conforme si son x appartient à l'une des plages autorisées.
        For Each lim As (xMin As Double, xMax As Double) In limites
            ' Only x is tested. y appears only in the message.
            If x >= lim.xMin AndAlso x <= lim.xMax Then Return ""
        Next

        Return $"centre ({x:F0};{y:F0}) hors de la surface de jeu (x autorisé : {String.Join(" ou ", limites.Select(Function(l) $"{l.xMin:F0} à {l.xMax:F0}"))}, retrait {marge:F0} px des cadres)"
    End Function

    ''' <summary>
    ''' Dimension d'un dé telle que mesurée sur l'étalonnage : la plus grande des
    ''' deux dimensions, ou 0 si aucune n'est connue.
    ''' </summary>
    Private Shared Function TailleUnDeEtalonne(ByVal largeur As Double, ByVal hauteur As Double) As Double
        ' For example, (0, 38) gives 38, (36, 40) gives 40, and two values at or below 0 give 0.
        Dim lgMax As Double = Math.Max(largeur, hauteur)
        Dim lgMin As Double = Math.Min(largeur, hauteur)

        ' Une seule dimension connue, on la considère la valeur correcte.
        If lgMin <= 0R Then Return Math.Max(0R, lgMax)

        ' Prise en compte de la valeur effective du dé (plus grande dimension)
        Return lgMax
    End Function

    ''' <summary>
    ''' Plus grande des dimensions moyennes des dés mesurées à l'étalonnage.
    ''' </summary>
    Private Function TailleDeEtalonnee() As Double
        ' Without calibration, or when all four averages are 0, the result is 0.
        If _warpCalibration Is Nothing Then Return 0R
        Return New Double() {_warpCalibration.Dice1AverageWidth,
                             _warpCalibration.Dice1AverageHeight,
                             _warpCalibration.Dice2AverageWidth,
                             _warpCalibration.Dice2AverageHeight}.Max()
    End Function

    ''' <summary>
    ''' Taille de dé utilisée pour la recherche, estimée d'après la hauteur d'une case.
    ''' </summary>
    Private Function TailleDePourRecherche(ByVal slotHeight As Double) As Double
        ' For example, a slot height of 50 px gives a search size of 30 px.
        Dim tailleDeEtalon = 0R             'Pas d'information avant étalonnage
        If tailleDeEtalon > 0R Then Return tailleDeEtalon
        ' Avant étalonnage, d'après la hauteur d'une case
        Return 0.6 * slotHeight
    End Function

End Class
