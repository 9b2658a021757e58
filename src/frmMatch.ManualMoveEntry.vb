Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    ' Nombre de « 1 » douteux lus dans la dernière capture.


    ' Largeur de la colonne de texte des boutons de choix de retraitement.
    Private Const LargeurTexteChoixRetraitement As Integer = 560

    ' Indique qu'un coup illégal a été annulé dans le tour en cours.
    Private _coupIllegalEnAttente As Boolean
    ' Indique les tours où un coup illégal a été annulé.
    ' Indique qu'un jet a été tiré au hasard dans le tour en cours.
    Private _jetTireAuHasardEnAttente As Boolean
    ' Indique les tours dont le jet des dés a été tiré au hasard.
    Private ReadOnly _toursJetAuHasard As HashSet(Of String)

    ' Comptages des actions récurrentes du match (utilisateur uniquement) :
    ' par [action, joueur] (0 = Blanc, 1 = Noir).
    Private ReadOnly _actionsStatistiques As Integer(,)
    ' Date du match correspondant aux comptages des actions (permet de les réinitialiser
    ' entre deux matchs, même si la fenêtre d'indicateurs n'a pas été recréée).
    Private _dateMatchActions As Date
    ' Accuracy de la lecture des dés (OpenCvSharp) pour la photo en cours.
    ' Noté, puis associé à son tour dès que la correction du joueur est connue.
    Private _lectureDesEnAttente As (Joueur As PlayerColor, Lus As Integer())?
    Private ReadOnly _lecturesDesTours As Dictionary(Of String, Integer())
    Private ReadOnly _toursStatistiques As Dictionary(Of String, TourStatistique)
    Private _dateMatchStatistiques As Date

    ' Gestionnaires

    ' État UI

    ''' <summary>
    ''' Affiche une boîte de choix : un titre, un texte explicatif et, tout en bas, les boutons
    ''' de choix (le premier étant le bouton par défaut).
    ''' </summary>
    Private Function ChoixRetraitement(texte As String, titre As String, boutons As Dictionary(Of String, DialogResult)) As DialogResult
        Using dlg As New Form
            dlg.Text = titre
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            ' With no control box, the dialog can only be closed by one of its buttons.
            dlg.ControlBox = False
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ShowInTaskbar = False
            ' With GrowAndShrink, the dialog takes the size of its content.
            dlg.AutoSize = True
            dlg.AutoSizeMode = AutoSizeMode.GrowAndShrink
            dlg.Padding = New Padding(12)
            dlg.Font = Font

            Dim conteneur As New TableLayoutPanel
            conteneur.AutoSize = True
            conteneur.AutoSizeMode = AutoSizeMode.GrowAndShrink
            conteneur.ColumnCount = 2
            conteneur.RowCount = 2
            Dim icone As New PictureBox With {
                .Image = SystemIcons.Question.ToBitmap,
                .SizeMode = PictureBoxSizeMode.AutoSize,
                .Margin = New Padding(0, 0, 12, 0)}
            Dim textePse As New Label With {
                .Text = texte,
                .AutoSize = True,
                .MaximumSize = New Drawing.Size(LargeurTexteChoixRetraitement, 0),
                .Margin = New Padding(0, 0, 0, 12)}
            Dim pnlBoutons As New FlowLayoutPanel
            pnlBoutons.AutoSize = True
            pnlBoutons.AutoSizeMode = AutoSizeMode.GrowAndShrink
            pnlBoutons.FlowDirection = FlowDirection.LeftToRight
            pnlBoutons.WrapContents = False
            pnlBoutons.Anchor = AnchorStyles.Right
            pnlBoutons.Margin = New Padding(0)
            Dim premier As Boolean = True
            For Each kv In boutons
                Dim btn As New Button
                btn.Text = kv.Key
                btn.DialogResult = kv.Value
                btn.AutoSize = True
                btn.AutoSizeMode = AutoSizeMode.GrowAndShrink
                btn.MinimumSize = New Drawing.Size(90, 28)
                btn.Padding = New Padding(8, 2, 8, 2)
                btn.Margin = New Padding(6, 0, 0, 0)
                pnlBoutons.Controls.Add(btn)
                If premier Then
                    ' Enter activates the first button in the order the dictionary lists them.
                    dlg.AcceptButton = btn
                    premier = False
                End If
            Next
            conteneur.Controls.Add(icone, 0, 0)
            conteneur.Controls.Add(textePse, 1, 0)
            conteneur.Controls.Add(pnlBoutons, 0, 1)
            ' The button row spans both columns, under the icon and the text.
            conteneur.SetColumnSpan(pnlBoutons, 2)
            dlg.Controls.Add(conteneur)

            ' Using disposes the dialog and its controls after it closes.
            Return dlg.ShowDialog(Me)
        End Using
    End Function

    ''' <summary>Vrai en saisie manuelle pure (ni mode automatique ni diagnostic parallèle).</summary>
    Private Function ModeManuelPur() As Boolean
        Return Not _modeAutomatique AndAlso Not _modeDiagnosticParallele
    End Function

    ''' <summary>
    ''' Affiche la pendule et son état (pause, remise à zéro) selon le mode : retirés de
    ''' l'affichage en saisie manuelle pure.
    ''' </summary>
    Private Sub AppliquerPenduleSelonMode()
        Dim afficher As Boolean = Not ModeManuelPur()
        For Each ctrl As Control In {pbPause, lblPauseState, pbResetDelay, lblResetDelayState}
            ' Controls that were not created are skipped.
            If ctrl IsNot Nothing Then ctrl.Visible = afficher
        Next
        If Not afficher Then
            ' In pure manual entry the clock is stopped and its labels are blanked.
            tmrClock.Stop()
            lblWhiteMain.Text = "--:--"
            lblBlackMain.Text = "--:--"
            lblWhiteDelay.Text = ""
            lblBlackDelay.Text = ""
        End If
    End Sub

    ''' <summary>Réinitialise la sélection et affiche l'état du tour après un coup joué.</summary>
    Private Sub ApresCoupJoue(nbAvant As Integer)
        _selectedSourcePoint = 0
        boardPanel.HighlightPoint = 0
        Dim nbCoups = _currentTurnMoves.Count - nbAvant
        ' With all 15 checkers off, the game ends, and no move status is shown.
        If _boardManager.GetOffCount(_moveManager.CurrentPlayer) = 15 Then
            CheckGameEnd()
            RefreshBoardUI()
            Exit Sub
        End If
        Dim coups As String = If(nbCoups > 0, String.Join(" ", _currentTurnMoves.Skip(nbAvant)), "")
        If _diceAvailable.Count = 0 Then
            RefreshStatus($"Joué : {coups} — tous les dés sont joués : cliquez sur les dés pour valider le tour")
        ElseIf Not HasLegalMoves() Then
            RefreshStatus($"Joué : {coups} — plus aucun dé jouable : cliquez sur les dés pour valider le tour")
        Else
            RefreshStatus($"Joué : {coups} — dés restants : {String.Join(", ", _diceAvailable)}")
        End If
        RefreshBoardUI()
    End Sub

    ''' <summary>Clic d'une flèche en mode de saisie manuelle.</summary>
    Private Sub SaisieManuelleClicFleche(pointNo As Integer)
        If Not PreparerDesPourJouer() Then Exit Sub
        Dim joueur As PlayerColor = _moveManager.CurrentPlayer
        Dim nbAvant As Integer = _currentTurnMoves.Count
        ' A checker on the bar must enter first, so the clicked point is taken as its entry point
        ' and any selection is dropped.
        If _boardManager.GetBarCount(joueur) > 0 Then
            ' Une dame sur la barre doit rentrer en premier.
            _selectedSourcePoint = 0
            If JouerVers(25, pointNo) Then
                ApresCoupJoue(nbAvant)
            Else
                RefreshBoardUI()
            End If
            Exit Sub
        End If
        If _selectedSourcePoint > 0 Then
            ' Déplacer la dame sélectionnée vers la flèche cliquée.
            Dim source As Integer = _selectedSourcePoint
            _selectedSourcePoint = 0
            boardPanel.HighlightPoint = 0
            ' Clicking the selected point a second time cancels the selection.
            If source = pointNo Then
                RefreshStatus("Sélection annulée")
                RefreshBoardUI()
            ElseIf JouerVers(source, pointNo) Then
                ApresCoupJoue(nbAvant)
            Else
                RefreshBoardUI()
            End If
            Exit Sub
        End If
        ' Aucune dame sélectionnée.
        ' - Une dame de la couleur active est sur la flèche : jouer un coup direct si possible,
        '   sinon la sélectionner pour un second clic.
        ' - Sinon, une dame de la couleur active pouvant parvenir sur la flèche cliquée y est déplacée.
        Dim count As CheckerStack = _boardManager.GetPointCounts(pointNo)
        If If(joueur = PlayerColor.White, count.WhiteCount > 0, count.BlackCount > 0) Then
            ' Une dame de la couleur active est présente sur la flèche cliquée :
            ' proposer un coup direct depuis cette flèche s'il en existe un.
            For Each de As Integer In _diceAvailable.Distinct.OrderByDescending(Function(x) x)
                If RegleCoups.Possible(_boardManager, joueur, pointNo, de) AndAlso
                   RegleCoups.Verifier(_boardManager, joueur, _diceAvailable, DesDuTour(), pointNo, de) Is Nothing Then
                    JouerUnDe(pointNo, de, verifier:=False)
                    ApresCoupJoue(nbAvant)
                    Exit Sub
                End If
            Next
            ' Aucun coup direct : la dame devient sélectionnée pour une destination.
            _selectedSourcePoint = pointNo
            boardPanel.HighlightPoint = pointNo
            RefreshStatus($"Dame sélectionnée en {NomPoint(pointNo)} — cliquez la destination")
            RefreshBoardUI()
            Exit Sub
        End If
        ' Parmi les sources pouvant arriver sur la flèche cliquée, le chemin le plus court est
        ' choisi, puis, à égalité, la source la plus proche.
        Dim meilleurChemin As (Source As Integer, Chemin As List(Of Integer)) = Nothing
        For Each source As Integer In RegleCoups.Sources(_boardManager, joueur)
            Dim chemin As List(Of Integer) = RegleCoups.Chemin(_boardManager, joueur, _diceAvailable, DesDuTour(), source, pointNo, Nothing)
            If chemin IsNot Nothing Then
                ' A path with fewer dice wins. On a tie, the source closer to the clicked point
                ' wins.
                If meilleurChemin.Chemin Is Nothing OrElse
                   chemin.Count < meilleurChemin.Chemin.Count OrElse
                   (chemin.Count = meilleurChemin.Chemin.Count AndAlso
                    Math.Abs(source - pointNo) < Math.Abs(meilleurChemin.Source - pointNo)) Then
                    meilleurChemin = (source, chemin)
                End If
            End If
        Next
        If meilleurChemin.Chemin Is Nothing Then
            RefreshStatus($"Aucune dame ne peut aller en {NomPoint(pointNo)} avec les dés restants")
            RefreshBoardUI()
            Exit Sub
        End If
        If Not JouerVers(meilleurChemin.Source, pointNo) Then
            RefreshBoardUI()
            Exit Sub
        End If
        ' Si le coup n'a utilisé qu'un seul dé, une autre dame pouvant atteindre la même flèche
        ' d'un seul dé y est aussi déplacée.
        If meilleurChemin.Chemin.Count = 1 AndAlso _diceAvailable.Count > 0 Then
            For Each source As Integer In RegleCoups.Sources(_boardManager, joueur).OrderBy(Function(s) s)
                If source <> pointNo Then
                    Dim cheminPad As List(Of Integer) = RegleCoups.Chemin(_boardManager, joueur, _diceAvailable, DesDuTour(), source, pointNo, Nothing)
                    If cheminPad IsNot Nothing AndAlso cheminPad.Count = 1 Then
                        ' The result is not used. If the check refuses this second move, the first
                        ' move stands alone.
                        JouerUnDe(source, cheminPad(0), verifier:=True)
                        Exit For
                    End If
                End If
            Next
        End If
        ApresCoupJoue(nbAvant)
    End Sub

    ''' <summary>Dés disponibles ce tour-ci.</summary>
    Private Function DesDuTour() As List(Of Integer)
        Dim dts As New List(Of Integer)
        Dim de1 As Integer = boardPanel.Dice1Value
        Dim de2 As Integer = boardPanel.Dice2Value
        If de1 > 0 Then dts.Add(de1)
        If de2 > 0 Then dts.Add(de2)
        ' A double counts as four dice.
        If de1 > 0 AndAlso de1 = de2 Then
            dts.Add(de1)
            dts.Add(de1)
        End If
        ' This fallback applies only when neither die is shown on the board.
        If dts.Count = 0 Then
            ' Aucun dé affiché : utiliser les dés encore disponibles comme dés du tour.
            dts.AddRange(_diceAvailable)
        End If
        Return dts
    End Function

    ''' <summary>Vrai si les dés du tour sont prêts à être joués (en les validant si besoin).</summary>
    Private Function PreparerDesPourJouer() As Boolean
        ' Dice already in play take priority over every other state.
        If _diceAvailable.Count > 0 Then Return True
        If _firstRollPending Then
            ' Premier jet non cliqué : ne jouer que si les deux dés sont saisis
            ' et affichés, sinon demander de les saisir d'abord.
            If Not _diceDisplayedNotValidated Then
                RefreshStatus("Saisissez les deux dés avant de jouer")
                Return False
            End If
            DemarrerApresPremierJet(False)
            Return _diceAvailable.Count > 0
        End If
        If _diceDisplayedNotValidated Then
            ' Les dés ont été affichés mais pas encore validés par un clic : les valider ici.
            If boardPanel.Dice1Value = 0 OrElse boardPanel.Dice2Value = 0 Then
                RefreshStatus("Saisissez les deux dés avant de jouer")
                Return False
            End If
            ' The flag must be cleared before the remaining dice are rebuilt from the board.
            _diceDisplayedNotValidated = False
            UpdateDiceAvailable()
            ' Once the dice are validated, doubling is no longer offered this turn.
            boardPanel.CanDouble = False
            ' A dice string already set for this turn is kept, not overwritten by the board
            ' values.
            If String.IsNullOrEmpty(_currentTurnDice) Then
                _currentTurnDice = boardPanel.Dice1Value.ToString() + boardPanel.Dice2Value.ToString()
            End If
            ' Un jet qui ne donne aucun coup possible fait passer la main.
            If Not HasLegalMoves() Then
                TourSansCoupPossible()
                Return False
            End If
            Return True
        End If
        If boardPanel.Dice1Value > 0 OrElse boardPanel.Dice2Value > 0 Then
            RefreshStatus("Tour joué — cliquez sur les dés pour le valider")
        Else
            RefreshStatus("Saisissez les deux dés avant de jouer")
        End If
        Return False
    End Function

    ''' <summary>Traite le joueur actif qui ne peut pas jouer avec ses dés : le tour est
    ''' enregistré et la main passe à l'adversaire.</summary>
    Private Sub TourSansCoupPossible()
        ' The roll and the player's name are captured before EndTurn, because after it
        ' CurrentPlayerName gives the opponent.
        Dim jet As String = $"{boardPanel.Dice1Value}-{boardPanel.Dice2Value}"
        Dim joueurSansCoup As String = CurrentPlayerName()
        _currentTurnMoves.Add("Cannot Move")
        ' The turn is saved while "Cannot Move" is its last entry and before the dice are cleared.
        SaveTurn()
        _diceAvailable.Clear()
        _moveHistory.Clear()
        _selectedSourcePoint = 0
        boardPanel.HighlightPoint = 0
        boardPanel.Dice1Value = 0
        boardPanel.Dice2Value = 0
        _moveManager.EndTurn()
        boardPanel.CurrentTurn = _moveManager.CurrentPlayer
        boardPanel.ActivePlayer = _moveManager.CurrentPlayer
        _joueurActif = _moveManager.CurrentPlayer
        ' The opponent starts with the full delay.
        _delayRestant = _delayInitial
        ' Doubling is re-enabled for the new player unless this is a Crawford game.
        boardPanel.EnableDoublingCube(Not _isCrawfordGame)
        boardPanel.Invalidate()
        RefreshDiceColors()
        RefreshMatchUI()
        RefreshBoardUI()
        RefreshStatus($"{joueurSansCoup} ne peut pas jouer ({jet}) — {CurrentPlayerName()} joue")
    End Sub

    ''' <summary>Tente de jouer un dé depuis une source.</summary>
    Private Function JouerUnDe(source As Integer, de As Integer, Optional verifier As Boolean = True) As Boolean
        Dim joueur As PlayerColor = _moveManager.CurrentPlayer
        If verifier Then
            Dim refus As String = RegleCoups.Verifier(_boardManager, joueur, _diceAvailable, DesDuTour(), source, de)
            If refus IsNot Nothing Then
                RefreshStatus(refus)
                Return False
            End If
        End If
        ' The arrival point and the capture are computed before Move, because they must reflect
        ' the board as it was before the move.
        Dim arrivee As Integer = RegleCoups.Arrivee(_boardManager, joueur, source, de)
        Dim captu As Boolean = WillCapture(joueur, arrivee)
        Dim resultat As MoveResult = _boardManager.Move(joueur, source, de, False)
        If resultat <> MoveResult.Ok Then
            RefreshStatus("Déplacement invalide : " & resultat.ToString)
            Return False
        End If
        ' Remove takes out one die only, so with a double the other three stay available.
        _diceAvailable.Remove(de)
        _moveHistory.Push(New MoveHistory With {.Source = source, .Destination = arrivee, .DieValue = de, .CapturedChecker = captu})
        AddMoveToList(source, arrivee, captu)
        Return True
    End Function

    ''' <summary>Déplace une dame depuis un point source vers un point destination en
    ''' choisissant le chemin des dés disponibles (selon les règles), en plusieurs
    ''' mouvements d'un dé si nécessaire.</summary>
    Private Function JouerVers(source As Integer, destination As Integer) As Boolean
        Dim raison As String = Nothing
        Dim chemin As List(Of Integer) = RegleCoups.Chemin(_boardManager, _moveManager.CurrentPlayer, _diceAvailable, DesDuTour(), source, destination, raison)
        If chemin Is Nothing Then
            RefreshStatus(If(raison, $"Aucun déplacement possible de {NomPoint(source)} vers {NomPoint(destination)} avec les dés restants"))
            Return False
        End If
        Dim origine As Integer = source
        ' Each step starts from where the previous one arrived. If a step fails, the steps already
        ' played are not undone.
        For Each de In chemin
            Dim arrivee As Integer = RegleCoups.Arrivee(_boardManager, _moveManager.CurrentPlayer, origine, de)
            If Not JouerUnDe(origine, de) Then Return False
            origine = arrivee
        Next
        Return True
    End Function

    ''' <summary>Nom d'un point pour les messages : « la barre », « la sortie » ou le numéro affiché.</summary>
    Private Function NomPoint(p As Integer) As String
        ' 25 is the bar and 0 is off the board. Any other number is shown in display numbering.
        If p = 25 Then Return "la barre"
        If p = 0 Then Return "la sortie"
        Return ToDisplay(p).ToString
    End Function

    ''' <summary>Glisser d'une dame vers une flèche en saisie manuelle.</summary>
    Private Sub SaisieManuelleGlisser(source As Integer, destination As Integer)
        If Not PreparerDesPourJouer() Then Exit Sub
        Dim joueur As PlayerColor = _moveManager.CurrentPlayer
        _selectedSourcePoint = 0
        boardPanel.HighlightPoint = 0
        If source <> 25 Then
            Dim count As CheckerStack = _boardManager.GetPointCounts(source)
            ' A checker on the bar has no point count, so this colour check is skipped for it.
            If Not If(joueur = PlayerColor.White, count.WhiteCount > 0, count.BlackCount > 0) Then
                RefreshStatus("Pas de dame de votre couleur sur cette flèche")
                Exit Sub
            End If
        End If
        Dim nbAvant As Integer = _currentTurnMoves.Count
        If JouerVers(source, destination) Then
            ApresCoupJoue(nbAvant)
        Else
            RefreshBoardUI()
        End If
    End Sub

    ''' <summary>Sort les dames qui peuvent l'être.</summary>
    Private Sub SaisieManuelleSortie()
        If Not PreparerDesPourJouer() Then Exit Sub
        Dim joueur As PlayerColor = _moveManager.CurrentPlayer
        _selectedSourcePoint = 0
        boardPanel.HighlightPoint = 0
        If Not _boardManager.CanBearOff(joueur) Then
            RefreshStatus("Vous ne pouvez pas encore sortir vos dames")
            Exit Sub
        End If
        Dim nbAvant As Integer = _currentTurnMoves.Count
        Dim encore As Boolean = True
        ' The loop repeats as long as some die bears off a checker and dice remain.
        While encore AndAlso _diceAvailable.Count > 0
            encore = False
            ' The dice list is copied with ToList, because JouerUnDe removes dice from
            ' _diceAvailable during the loop.
            For Each de As Integer In _diceAvailable.Distinct.OrderByDescending(Function(x) x).ToList
                ' For White, a die bears off exactly from the point of the same number. For Black
                ' it is 25 minus the die, for example a 3 gives point 22.
                Dim nbExact As Integer = If(joueur = PlayerColor.White, de, 25 - de)
                ' La flèche exacte a priorité, puis les autres flèches.
                For Each source As Integer In RegleCoups.Sources(_boardManager, joueur).
                        Where(Function(p) p = nbExact OrElse If(joueur = PlayerColor.White, p < nbExact, p > nbExact)).
                        OrderBy(Function(p) If(p = nbExact, 0, 1)).
                        ThenByDescending(Function(p) p).ToList
                    If RegleCoups.Verifier(_boardManager, joueur, _diceAvailable, DesDuTour(), source, de) Is Nothing Then
                        JouerUnDe(source, de, verifier:=False)
                        encore = True
                        Exit For
                    End If
                Next
                If encore Then Exit For
            Next
            ' Stops once all 15 checkers are off, even if dice remain.
            If _boardManager.GetOffCount(joueur) = 15 Then Exit While
        End While
        ' If no move was added, nothing was borne off.
        If _currentTurnMoves.Count = nbAvant Then
            RefreshStatus("Aucune sortie possible avec les dés restants")
            RefreshBoardUI()
            Exit Sub
        End If
        ApresCoupJoue(nbAvant)
    End Sub

    ''' <summary>Mémorise la lecture du jet de dés pour le tour en cours, si un joueur est actif.</summary>
    Private Sub NoterLectureDesStatistiques(joueur As PlayerColor, pipValues As List(Of Integer), reprise As Boolean)
        If joueur = PlayerColor.White OrElse joueur = PlayerColor.Black Then
            Try
                ' When the photo is retaken, the first reading noted for the same player is kept.
                If reprise AndAlso _lectureDesEnAttente.HasValue AndAlso _lectureDesEnAttente.Value.Joueur = joueur Then Return
                ' Seules les valeurs de 1 à 6 entrent dans l'accuracy de lecture.
                Dim aMemoriser As New List(Of Integer)(If(pipValues, New List(Of Integer)()).Where(Function(v) v >= 1 AndAlso v <= 6))
                ' Chaque « 1 » douteux de la dernière capture est ajouté à la lecture.
                For i As Integer = 1 To Math.Max(0, _unsDouteuxDerniereCapture)
                    aMemoriser.Add(1)
                Next
                ' The doubtful ones are appended after the valid values, so they count only when
                ' fewer than two were read. For example, {4} with two doubtful ones gives {4, 1}.
                Dim lus As Integer() = aMemoriser.Take(2).ToArray
                _lectureDesEnAttente = (joueur, lus)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>Écart du jet lu par OpenCvSharp sur la photo par rapport au jet corrigé :
    ''' nombre de valeurs lues absentes du jet corrigé, et nombre de dés non lus (2 - lus.Length).</summary>
    Private Shared Function EcartLectureDes(lus As Integer(), d1 As Integer, d2 As Integer) As (Absentes As Integer, Erreurs As Integer)
        ' Remove takes out only one occurrence, so a value read twice matches a single die only
        ' once. For example, lus {4, 4} against 4-1 gives 1 absent and 0 errors. Lus {3, 5}
        ' against 5-2 gives 1 absent and 0 errors. A single value read gives 1 error.
        Dim corriges As New List(Of Integer) From {d1, d2}
        Dim correspondances As Integer = 0
        For Each v As Integer In lus
            If corriges.Remove(v) Then correspondances += 1
        Next
        Return (lus.Length - correspondances, 2 - lus.Length)
    End Function

    ''' <summary>Incrémente le compteur d'une action statistique pour un joueur (si le match a été créé).</summary>
    Private Sub CompterActionStatistique(action As ActionStatistique, joueur As PlayerColor)
        If _match IsNot Nothing AndAlso (joueur = PlayerColor.White OrElse joueur = PlayerColor.Black) Then
            Try
                ' Remise à zéro si une nouvelle session de jeu a été créée (nouveau match).
                If _dateMatchActions <> _matchDate Then
                    Array.Clear(_actionsStatistiques, 0, _actionsStatistiques.Length)
                    _dateMatchActions = _matchDate
                End If
                ' Column 0 is White and column 1 is Black. The value of the action must be a valid
                ' row of the array.
                Dim col As Integer = If(joueur = PlayerColor.White, 0, 1)
                _actionsStatistiques(CInt(action), col) += 1
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>Comptages (Blanc, Noir) d'une action statistique pour le match en cours.</summary>
    Private Function ActionsDuMatch(action As ActionStatistique) As Integer()
        ' Counts belonging to another match are reported as {0, 0}.
        If _dateMatchActions <> _matchDate Then Return New Integer(1) {}
        Return New Integer() {_actionsStatistiques(CInt(action), 0), _actionsStatistiques(CInt(action), 1)}
    End Function

    ''' <summary>Libellés et comptages des actions statistiques récurrentes du match.</summary>
    Private Function LignesActionsStatistiques() As List(Of (Libelle As String, Compte As Integer()))
        Dim lignes As New List(Of (Libelle As String, Compte As Integer()))
        lignes.Add((Traduction.Tr("statistiques.reprises", "Reprises de photo"), ActionsDuMatch(ActionStatistique.ReprisePhoto)))
        lignes.Add((Traduction.Tr("statistiques.espaceRefuse", "Espace refusé (dés immobiles)"), ActionsDuMatch(ActionStatistique.EspaceRefuse)))
        lignes.Add((Traduction.Tr("statistiques.annulations", "Annulations (Ctrl + Z)"), ActionsDuMatch(ActionStatistique.AnnulationCtrlZ)))
        lignes.Add((Traduction.Tr("statistiques.recalages", "Recalages du plateau"), ActionsDuMatch(ActionStatistique.Recalage)))
        Return lignes
    End Function

    ''' <summary>
    ''' Records the finished turn's statistics. Both pending flags are read and cleared first, so
    ''' they are consumed even when the turn is then left out of the statistics.
    ''' </summary>
    Private Sub EnregistrerStatistiquesTour(isWhite As Boolean)
        Dim lood As Boolean = _jetTireAuHasardEnAttente
        _jetTireAuHasardEnAttente = False
        Dim coupIllegal As Boolean = _coupIllegalEnAttente
        _coupIllegalEnAttente = False

        If _match IsNot Nothing Then

            Try

                ' Remise à zéro si une nouvelle session de jeu a été créée (nouveau match).
                If _dateMatchStatistiques <> _matchDate Then
                    _toursStatistiques.Clear()
                    _toursJetAuHasard.Clear()
                    _toursCoupIllegal.Clear()
                    _lecturesDesTours.Clear()
                    _dateMatchStatistiques = _matchDate
                End If

                Dim de As String = (If(_currentTurnDice, "")).Trim()
                Dim de1 As Integer = 0, de2 As Integer = 0
                ' The dice string must be exactly two digits from 1 to 6, for example "53" gives
                ' de1 = 5 and de2 = 3. Anything else returns without recording the turn.
                If de.Length <> 2 OrElse
                   Not Integer.TryParse(de.Substring(0, 1), de1) OrElse
                   Not Integer.TryParse(de.Substring(1, 1), de2) OrElse
                   de1 < 1 OrElse de1 > 6 OrElse de2 < 1 OrElse de2 > 6 Then
                    ' Saisie manuelle ou autre cas incertain : le tour n'est pas
                    ' inclus dans les statistiques.
                    Return
                End If

                ' The key has the form game|turn|colour. For example, game 2, turn 7 for White
                ' gives "2|7|B".
                Dim cle As String = $"{_match.CurrentGame}|{_turnNumber}|{If(isWhite, "B", "N")}"
                ' Accuracy de la lecture des dés : associée ici à son tour, grâce à la
                ' correction du joueur (qui donne le jet corrigé du tour).
                If _lectureDesEnAttente.HasValue AndAlso (_lectureDesEnAttente.Value.Joueur = PlayerColor.White) = isWhite Then
                    Dim lus As Integer() = _lectureDesEnAttente.Value.Lus
                    _lectureDesEnAttente = Nothing
                    ' The first reading stored for a key is kept. A turn whose roll was drawn at
                    ' random gets no reading, even though the pending reading is still consumed.
                    If Not lood AndAlso Not _lecturesDesTours.ContainsKey(cle) Then
                        _lecturesDesTours(cle) = lus
                    End If
                End If
                ' Un tour marqué jet tiré au hasard est exclu de l'accuracy de lecture par photo.
                If lood Then _toursJetAuHasard.Add(CleJetAuHasard(_match.CurrentGame, _turnNumber, isWhite, de1, de2))
                ' Le même marquage concerne aussi le tour où un coup illégal a été annulé.
                Dim leip As String = CleJetAuHasard(_match.CurrentGame, _turnNumber, isWhite, de1, de2)
                ' Recording the same turn again without an illegal move removes its earlier mark.
                If coupIllegal Then _toursCoupIllegal.Add(leip) Else _toursCoupIllegal.Remove(leip)
                ' The turn entry is overwritten on each call, so the last record of a turn wins.
                _toursStatistiques(cle) = New TourStatistique With {
                    .Manche = _match.CurrentGame,
                    .Numero = _turnNumber,
                    .Blanc = isWhite,
                    .De1 = de1,
                    .De2 = de2,
                    .CannotMove = _currentTurnMoves.Any(Function(c) c IsNot Nothing AndAlso c.IndexOf("Cannot Move", StringComparison.OrdinalIgnoreCase) >= 0),
                    .JetAuHasard = lood,
                    .CoupIllegal = coupIllegal}
            Catch ex As Exception
            End Try

        End If
    End Sub

    ''' <summary>Marque comme tiré au hasard le jet de dés du tour en cours.</summary>
    Private Sub MarquerJetTireAuHasard()
        _jetTireAuHasardEnAttente = True
    End Sub

    ''' <summary>Marque le coup illégal annulé dans le tour en cours.</summary>
    Private Sub MarquerCoupIllegal()
        _coupIllegalEnAttente = True
    End Sub

    ''' <summary>Clé d'un tour pour l'ensemble des jets tirés au hasard.</summary>
    Private Shared Function CleJetAuHasard(manche As Integer, numero As Integer, blanc As Boolean, d1 As Integer, d2 As Integer) As String
        ' The dice are written highest first, so 3-5 and 5-3 give the same key. For example, game
        ' 2, turn 7, White, dice 3 and 5 gives "2|7|B|53".
        Return $"{manche}|{numero}|{If(blanc, "B", "N")}|{Math.Max(d1, d2)}{Math.Min(d1, d2)}"
    End Function

End Class
