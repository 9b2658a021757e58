Imports System.Drawing.Text
Imports System.Text.Json
Imports System.Threading
Imports Femto.BackgammonTypes
Imports Femto.BoardManager
Imports Femto.BoardPanel
Imports Femto.BoardRenderer
Imports Femto.Clock
Imports Femto.IA
Imports Femto.MatchFile
Imports Femto.PlayerIAEngine
Imports Femto.PNGTools
Imports Femto.StockfishManager
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Partial Public Class frmMatch
    Inherits Form

    Private Const LargeurZoneNotificationMin As Integer = 260

    Private _gaucheConcepteurBarreHaut As Dictionary(Of Control, Integer)
    Private _alignementBarreHautEnCours As Boolean
    Private _barreHautPrete As Boolean

    ''' <summary>
    ''' Special modes take the click first: move correction, then cube-move cancellation. Only after
    ''' them come the inspection and position-correction guards. The die value is read from the
    ''' PictureBox Tag, so each top die's Tag must hold 1 to 6.
    ''' </summary>
    Private Sub TopDie_Click(sender As Object, e As EventArgs)
        ' Correction d'un coup en cours : le clic sur un dé sert à indiquer la valeur correcte.
        If CorrectionCoupEnCours Then
            CorrectionCoupDeDuHaut(sender)
            Return
        End If
        ' Annulation d'un coup en attente au cube : aucun déplacement n'est saisissable.
        If AnnulationCoupEnAttente Then
            SignalerDesNonSaisissablesAnnulation()
            Return
        End If
        If _inspecting Then Exit Sub
        If CorrectionPositionEnCours Then Exit Sub
        Dim pb = TryCast(sender, PictureBox)
        If pb Is Nothing Then Exit Sub


        If Not _matchInitialized Then
            MessageBox.Show(Tr("frmMatch.msg.CreerMatchDabord", "Veuillez d'abord créer un nouveau match."), Tr("frmMatch.titre.AucunMatch", "Aucun match"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim dieValue = CInt(pb.Tag)

        ' --- Premier jet ---
        If _firstRollPending Then
            ' Saisie en attente de confirmation par clic (import manuel) :
            If _diceDisplayedNotValidated Then

                ' On a saisi le premier dé affiche directement, on clique dessus pour corriger : ignorer le 2e dé par défaut
                _firstRollWhite = dieValue
                ' A click while the opening dice await confirmation makes the clicked value
                ' White's die and clears Black's. Entry then resumes at Black's die.
                _firstRollBlack = 0
                boardPanel.Dice1Value = dieValue
                boardPanel.Dice2Value = 0
                _diceDisplayedNotValidated = False
                _waitingForSecondDice = True
                RefreshStatus(Tr("frmMatch.etat.CorrigeSaisissez", "Dé de {0} corrigé : {1} — saisissez le dé de {2}",
                             NomJoueurCouleur(PlayerColor.White), dieValue, NomJoueurCouleur(PlayerColor.Black)))
                Return
            End If
            ' Die values are 1 to 6, so 0 means White's opening die has not been entered yet.
            If _firstRollWhite = 0 Then
                ' Premier dé saisi
                _firstRollWhite = dieValue
                boardPanel.Dice1Value = dieValue
                boardPanel.Dice2Value = 0
                _waitingForSecondDice = True
                RefreshStatus(Tr("frmMatch.etat.Saisissez", "Dé de {0} : {1} — saisissez le dé de {2}",
                                 NomJoueurCouleur(PlayerColor.White), dieValue, NomJoueurCouleur(PlayerColor.Black)))
                Return
            ElseIf _waitingForSecondDice Then
                ' Deuxième dé saisi
                _firstRollBlack = dieValue
                boardPanel.Dice2Value = dieValue
                ' A tie cannot decide who starts, so both dice are cleared and entry restarts from
                ' White's die.
                If _firstRollWhite = _firstRollBlack Then
                    MessageBox.Show(Tr("frmMatch.msg.EgaliteJetInitial", "Égalité ({0} = {1}) — recommencez le jet initial.", _firstRollWhite, _firstRollBlack), Tr("frmMatch.titre.Egalite", "Égalité"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    _firstRollWhite = 0 : _firstRollBlack = 0
                    boardPanel.Dice1Value = 0 : boardPanel.Dice2Value = 0
                    _waitingForSecondDice = False
                    RefreshStatus(Tr("frmMatch.etat.SaisissezNouveauPuisCelui", "Saisissez à nouveau le dé de {0} puis celui de {1}",
                                     NomJoueurCouleur(PlayerColor.White), NomJoueurCouleur(PlayerColor.Black)))
                    Return
                End If
                _waitingForSecondDice = False
                ' The dice are shown but not validated, so the next click on a die corrects them
                ' instead of starting a turn.
                _diceDisplayedNotValidated = True
                RefreshBoardUI()   ' affiche les dés du premier jet mais pas encore le tour
                RefreshStatus(Tr("frmMatch.etat.RecliquezPourCorriger", "Dés : {0} et {1} — recliquez un dé pour corriger",
                                 _firstRollWhite.ToString(), _firstRollBlack.ToString()))
                Return
            End If
        End If

        ' --- Guard : dés déjà validés → on ne peut plus éditer ---
        If _diceAvailable.Count > 0 Then
            RefreshStatus(Tr("frmMatch.etat.DejaValidesEffectuezVosDeplacements", "Dés déjà validés — effectuez vos déplacements"))
            Return
        End If

        ' --- Correction d'un dé déjà saisi avant validation ---
        ' Si les dés sont affichés mais pas encore validés, on permet de corriger en recliquant dessus.
        If _diceDisplayedNotValidated Then
            ' Premier dé correct → demander le deuxième
            boardPanel.Dice1Value = dieValue
            boardPanel.Dice2Value = 0
            _waitingForSecondDice = True
            _diceDisplayedNotValidated = False
            _currentTurnDice = dieValue.ToString()   ' un seul dé pour l'instant
            RefreshBoardUI()
            RefreshStatus(Tr("frmMatch.etat.CorrigeSaisissezDeuxieme", "Dé 1 corrigé : {0} — saisissez le deuxième dé", dieValue.ToString()))
            Return
        End If
        ' Outside the opening roll and outside a two-die entry, dice still on the board belong to
        ' a finished turn that has not been validated.
        If Not _firstRollPending AndAlso Not _waitingForSecondDice Then
            If boardPanel.Dice1Value > 0 OrElse boardPanel.Dice2Value > 0 Then
                ' On attend la validation du tour
                RefreshStatus(Tr("frmMatch.etat.TourTermineCliquezSurPour", "Tour terminé — cliquez sur les dés pour valider avant de rejouer"))
                Return
            End If
        End If
        ' --- Tours normaux ---
        If Not _waitingForSecondDice Then
            ' Premier dé → premier dé sélectionné
            boardPanel.Dice1Value = dieValue
            boardPanel.Dice2Value = 0
            boardPanel.ActivePlayer = _moveManager.CurrentPlayer
            ' In automatic mode the dice owner is left unchanged here.
            If Not _modeAutomatique Then boardPanel.DiceOwner = _moveManager.CurrentPlayer
            _waitingForSecondDice = True
            _currentTurnDice = dieValue.ToString()
            RefreshBoardUI()
            RefreshStatus(Tr("frmMatch.etat.SaisissezDeuxieme", "Dé 1 : {0} — saisissez le deuxième dé", dieValue.ToString()))
        Else
            ' Deuxième dé → saisie du tour complète → attendre validation par clic
            boardPanel.Dice2Value = dieValue
            _waitingForSecondDice = False
            _diceDisplayedNotValidated = True
            ' The turn's dice are stored as the two values concatenated in click order, e.g. 5
            ' then 3 gives "53".
            _currentTurnDice = boardPanel.Dice1Value.ToString() & dieValue.ToString()
            RefreshBoardUI()
            RefreshStatus(Tr("frmMatch.etat.RecliquezPourCorriger", "Dés : {0} et {1} — recliquez un dé pour corriger",
                             boardPanel.Dice1Value.ToString(), dieValue.ToString()))
        End If
    End Sub

    ' Affiche la valeur du dé cliqué
    Private Sub Die_Click(sender As Object, e As EventArgs)
        Dim pb = TryCast(sender, PictureBox)
        If pb Is Nothing Then Exit Sub

        Dim dieValue = CInt(pb.Tag)

        RefreshStatus(Tr("frmMatch.etat.Clique", "Dé cliqué : {0}", dieValue.ToString()))
    End Sub

#Region "Resize et alignement du plateau et des horloges"

    ' Gestionnaire partiel supplémentaire : recalcule la largeur du plateau à chaque redimensionnement du formulaire
    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize

        AdjustMovesAndDebug()

        AjusterLargeurPlateau()

    End Sub

    ' Ajuste la largeur du plateau (boardPanel) dans tlpMain en fonction de l'espace disponible.
    ' Le plateau prend sa largeur idéale dans l'espace restant (déduction faite de la colonne notifications
    ' et du panel de boutons) ; la colonne notifications (index 0) s'élargit avec la place restante,
    ' sans descendre sous LargeurZoneNotificationMin.
    Private Sub AjusterLargeurPlateau()
        If tlpMain Is Nothing OrElse boardPanel Is Nothing Then Exit Sub
        ' Column 0 is the notifications column and column 2 is the button panel, so at least three
        ' columns are required.
        If tlpMain.ColumnStyles.Count < 3 Then Exit Sub
        Dim panelButtonWidth As Integer = CInt(tlpMain.ColumnStyles(2).Width)
        Dim availableWidth As Integer = tlpMain.ClientSize.Width - WM_SYSKEYDOWN_LL - panelButtonWidth - boardPanel.Margin.Horizontal
        Dim availableHeight As Integer = boardPanel.Height
        ' A collapsed or minimised window gives non-positive sizes; the current layout is then
        ' kept.
        If availableWidth <= 0 OrElse availableHeight <= 0 Then Exit Sub
        Dim boardWidth As Integer = boardPanel.LargeurIdeale(availableWidth, availableHeight)
        ' Largeur donnée à la colonne notifications : la largeur minimale plus ce qui reste après le plateau.
        Dim desiredColWidth As Single = LargeurZoneNotificationMin + Math.Max(0, availableWidth - boardWidth)
        ' The width is rewritten only when it differs by at least one pixel. Setting a column
        ' width lays out tlpMain again, which raises the Layout and SizeChanged handlers that lead
        ' back here.
        If Math.Abs(tlpMain.ColumnStyles(0).Width - desiredColWidth) >= 1 Then
            tlpMain.ColumnStyles(0).Width = desiredColWidth
        End If

        ' Alignement de la barre du haut APRES toute modification de la grille.
        AlignerBarreDuHautSurPlateau()

    End Sub

    ' Gestionnaire partiel : réajuste la largeur du plateau à chaque changement de taille de tlpMain
    Private Sub tlpMain_SizeChanged(sender As Object, e As EventArgs) Handles tlpMain.SizeChanged

        AjusterLargeurPlateau()

    End Sub

    ' Aligne la barre du haut (pnlTopDice) sur le plateau : le bloc des deux horloges est centré
    ' sur le plateau à partir des positions d'origine du concepteur (_gaucheConcepteurBarreHaut),
    ' translatées d'un bloc, puis décalé pour ne pas déborder à droite du panel ni chevaucher
    ' l'icône Femto à gauche.
    Private Sub AlignerBarreDuHautSurPlateau()

        ' _alignementBarreHautEnCours blocks re-entry, because moving controls in pnlTopDice
        ' raises the size and layout events that call back here. Nothing moves until
        ' _barreHautPrete is set when the window is shown.
        If Not _barreHautPrete OrElse _alignementBarreHautEnCours OrElse pnlTopDice Is Nothing OrElse boardPanel Is Nothing OrElse pnlClockWhite Is Nothing OrElse pnlClockBlack Is Nothing OrElse boardPanel.Width <= 0 Then Exit Sub
        Dim parentWidth = pnlTopDice.ClientSize.Width
        If parentWidth <= 0 Then Exit Sub

        _alignementBarreHautEnCours = True
        Try

            ' Designer positions are captured once, on the first call, and every later alignment
            ' translates from them. Offsets therefore never pile up across resizes. The Femto icon
            ' is left out so it stays in place.
            If _gaucheConcepteurBarreHaut Is Nothing Then
                _gaucheConcepteurBarreHaut = New Dictionary(Of Control, Integer)
                For Each ctl As Control In pnlTopDice.Controls
                    ' L'icône n'est pas déplacée avec le bloc
                    If Not EstIconeFemto(ctl) Then
                        _gaucheConcepteurBarreHaut(ctl) = ctl.Left
                    End If
                Next
            End If

            Dim pointMilieu As Integer = GaucheDansFenetre(boardPanel)
            Dim gaucheParent As Integer = GaucheDansFenetre(pnlTopDice)
            ' Integer.MinValue means one of the controls is not under this form, so there is no
            ' common frame to align in.
            If pointMilieu = Integer.MinValue OrElse gaucheParent = Integer.MinValue Then Exit Sub

            ' Centre du plateau ramené au repère de pnlTopDice, puis origine du bloc
            ' horloge-écart-horloge centré sur ce point.
            Dim desiredOrigin As Integer = pointMilieu - gaucheParent + boardPanel.Width \ 2
            ' Both clock panels must be children of pnlTopDice when the positions are first
            ' captured, or their keys are missing from the dictionary.
            Dim clockLeftOrigin As Integer = _gaucheConcepteurBarreHaut(pnlClockWhite)
            Dim clockRightOrigin As Integer = _gaucheConcepteurBarreHaut(pnlClockBlack)
            Dim bloc0 As Integer = Math.Min(clockLeftOrigin, clockRightOrigin)
            Dim largeur0 As Integer = Math.Max(clockLeftOrigin + pnlClockWhite.Width, clockRightOrigin + pnlClockBlack.Width)
            ' Worked example: White clock at 100 (width 120), Black clock at 260 (width 120).
            ' bloc0 = 100 and largeur0 = max(220, 380) = 380, which is a right edge, not a width.
            ' The block midpoint is (100 + 380) \ 2 = 240, so coordStart = desiredOrigin - 240
            ' puts that midpoint on the board centre.
            Dim coordStart As Integer = desiredOrigin - (bloc0 + largeur0) \ 2

            ' Contraintes : bord droit du bloc borné par le panel,
            ' bord gauche du bloc borné par l'icône Femto.
            Dim bloc1 As Integer = Integer.MaxValue
            Dim blocFin As Integer = Integer.MinValue
            For Each kvp In _gaucheConcepteurBarreHaut
                If kvp.Key.Parent Is pnlTopDice Then
                    bloc1 = Math.Min(bloc1, kvp.Value + coordStart)
                    blocFin = Math.Max(blocFin, kvp.Value + coordStart + kvp.Key.Width)
                End If
            Next
            If bloc1 = Integer.MaxValue Then Return

            Dim offset As Integer = 0
            If blocFin > parentWidth Then offset = parentWidth - blocFin
            Dim freeRightStart As Integer = BordDroitIconeFemto()
            ' The icon limit is applied after the right-edge limit. When both conflict, the block
            ' stays clear of the icon and may overflow on the right.
            If bloc1 + offset < freeRightStart Then offset = freeRightStart - bloc1
            coordStart += offset

            pnlTopDice.SuspendLayout()
            Try
                For Each kvp In _gaucheConcepteurBarreHaut
                    If kvp.Key.Parent Is pnlTopDice Then
                        Dim cible As Integer = kvp.Value + coordStart
                        ' Left is written only when it changes, to avoid raising LocationChanged
                        ' for nothing.
                        If kvp.Key.Left <> cible Then kvp.Key.Left = cible
                    End If
                Next
            Finally
                ' ResumeLayout(False) does not force an immediate layout pass, so the moves do not
                ' trigger another round of layout events.
                pnlTopDice.ResumeLayout(False)
            End Try
        Catch ex As Exception
        Finally
            ' This Finally also runs after the Exit Sub inside the Try, so the re-entry flag is
            ' always cleared.
            _alignementBarreHautEnCours = False
        End Try
    End Sub

    ' Abscisse d'un contrôle dans le repère du formulaire, pour aligner la barre du haut
    ' sur le plateau alors que ce dernier ne lui est pas enfant.
    Private Function GaucheDansFenetre(c As Control) As Integer
        Dim x As Integer = 0
        Do While c IsNot Nothing AndAlso c IsNot Me
            x += c.Left
            Dim p = c.Parent
            ' Un parent décalé par sa bordure reporte ce décalage à chaque enfant ;
            ' sans objet si le parent est le formulaire.
            If p IsNot Nothing AndAlso p IsNot Me Then
                ' Half the difference between outer and client width is taken as the parent's
                ' border offset on the left side.
                x += p.ClientRectangle.Left + (p.Width - p.ClientSize.Width) \ 2
            End If
            c = p
        Loop
        ' The parent chain ended before reaching the form, so the control is detached and has no
        ' position in the form's frame.
        If c IsNot Me Then Return Integer.MinValue
        Return x
    End Function

    ' Alignement à l'affichage de la fenêtre, une fois la mise en page stabilisée.
    Private Sub BarreDuHaut_FenetreAffichee(sender As Object, e As EventArgs) Handles Me.Shown
        If _secondFemto Then Exit Sub
        PreparerBarreDuHaut()
    End Sub

    ' Premier alignement de la barre du haut : largeur du plateau puis centrage des horloges
    ' sur le plateau.
    Private Sub PreparerBarreDuHaut()
        ' The flag must be set before the calls, because alignment returns at once while it is
        ' False.
        _barreHautPrete = True
        ' Mono draws no text line that does not fit whole in its label (Windows clips it), and its
        ' stand-in for Segoe UI is taller: there the main times take their font's height.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            lblWhiteMain.Height = lblWhiteMain.PreferredHeight
            lblBlackMain.Height = lblBlackMain.PreferredHeight
        End If
        ' Largeur dynamique de la colonne notifications puis alignement des horloges sur le
        ' plateau réel.
        AjusterLargeurPlateau()
        ' Called again explicitly because AjusterLargeurPlateau can exit before reaching its own
        ' alignment call.
        AlignerBarreDuHautSurPlateau()
    End Sub

    ' Gestionnaire partiel : la taille de la barre du haut, la mise en page de tlpMain ou la taille
    ' et la position du plateau modifient l'alignement des horloges sur le plateau.
    Private Sub BarreDuHaut_TailleOuPlateauChange(sender As Object, e As EventArgs) Handles pnlTopDice.SizeChanged, tlpMain.Layout, boardPanel.SizeChanged, boardPanel.LocationChanged

        AlignerBarreDuHautSurPlateau()

    End Sub

#End Region

#Region "Interactions avec le plateau"

    ''' <summary>
    ''' Undo priority order: move correction, then the inspection guard, then a pending manual
    ''' double, and only then the last checker move.
    ''' </summary>
    Private Sub BoardPanel_UndoRequested(sender As Object, e As EventArgs)
        ' Correction d'un coup en cours : chaque clic sur la zone d'annulation annule le dernier dé
        If CorrectionCoupEnCours Then
            CorrectionCoupAnnulerDernierDe()
            Return
        End If
        If _inspecting Then Return
        ' En mode assisté, le videau proposé manuellement est annulé en priorité.
        If AnnulerVideauManuel() Then Return
        UndoLastMove()
    End Sub
    ' Gestion des interactions sur le plateau
    Private Sub BoardPanel_BearOffRequested(sender As Object, e As EventArgs)
        ' Correction d'un coup en cours : le clic désigne la sortie comme la destination correcte
        If CorrectionCoupEnCours Then
            CorrectionCoupSortie()
            Return
        End If
        If ClicPlateauIgnore("Clic sur la zone de sortie") Then Return

        If Not _matchInitialized Then Return
        SaisieManuelleSortie()

    End Sub

    ' Une dame est glissée d'un point vers un autre
    Private Sub BoardPanel_CheckerDragged(sender As Object, e As CheckerDraggedEventArgs)
        ' Correction d'un coup en cours : le glisser désigne directement le mouvement correct.
        If CorrectionCoupEnCours Then
            CorrectionCoupGlisser(e.SourcePoint, e.DestinationPoint)
            Return
        End If
        If ClicPlateauIgnore("Glisser de dame") Then Return

        If Not _matchInitialized Then Return
        SaisieManuelleGlisser(e.SourcePoint, e.DestinationPoint)
    End Sub

    ''' <summary>
    ''' A double yields four entries, e.g. 4-4 gives {4, 4, 4, 4} and 5-2 gives {5, 2}. A die
    ''' showing 0 adds nothing.
    ''' </summary>
    Private Sub UpdateDiceAvailable()
        _diceAvailable.Clear()

        If boardPanel.Dice1Value > 0 Then
            _diceAvailable.Add(boardPanel.Dice1Value)
        End If

        If boardPanel.Dice2Value > 0 Then
            _diceAvailable.Add(boardPanel.Dice2Value)
        End If

        If boardPanel.Dice1Value > 0 AndAlso boardPanel.Dice1Value = boardPanel.Dice2Value Then
            _diceAvailable.Add(boardPanel.Dice1Value)
            _diceAvailable.Add(boardPanel.Dice1Value)
        End If
    End Sub

    ' Retourne True s'il existe au moins un coup légal pour le joueur courant avec ses dés actuels.
    Private Function HasLegalMoves() As Boolean

        ' A checker on the bar must enter before any other move, so only moves from point 25 are
        ' tested.
        If _boardManager.GetBarCount(_moveManager.CurrentPlayer) > 0 Then
            For Each dieValue In _diceAvailable.Distinct()
                If _boardManager.CanMove(_moveManager.CurrentPlayer, 25, dieValue) Then Return True
            Next
            Return False
        Else
            For Each dieValue In _diceAvailable.Distinct()
                For source = 1 To 24
                    Dim stack = _boardManager.GetPointCounts(source)
                    ' Only points holding the current player's checkers can be sources.
                    If If(_moveManager.CurrentPlayer = PlayerColor.White, stack.WhiteCount > 0, stack.BlackCount > 0) Then
                        If _boardManager.CanMove(_moveManager.CurrentPlayer, source, dieValue) Then Return True
                    End If
                Next
            Next
            Return False
        End If

    End Function

    ' Charge un XGID en mode inspection pure (sans RefreshBoardUI, sans timer, sans modifier _inspecting) :
    ' sert à la prévisualisation des positions.
    ' Retourne True si l'XGID a pu être appliqué au plateau, False sinon (XGID invalide).
    Private Function LoadXGIDForInspection(xgid As String, Optional origine As String = "") As Boolean

        ' Any exception during loading becomes False. If LoadFromXGID throws, the panel properties
        ' below are left as they were.
        Try
            ChargerXgidInspection(xgid)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ' Charge l'état du jeu décrit par son XGID dans le plateau, en mode inspection pure.
    ' Lève une exception si l'XGID est invalide.
    Private Sub ChargerXgidInspection(xgid As String)
        Dim position As Integer = 0
        Dim joueurActif As PlayerColor = PlayerColor.White
        Dim de1 As Integer = 0
        Dim de2 As Integer = 0
        Dim valeurVideau As Integer = 0
        Dim proprietaireVideau As String = ""
        Dim scoreBlancs As Integer = 0
        Dim scoreNoirs As Integer = 0
        Dim enCoursDeJeu As Boolean = False
        Dim longueurMatch As Integer = 0
        _boardManager.LoadFromXGID(xgid, position, joueurActif, de1, de2, valeurVideau, proprietaireVideau, scoreBlancs, scoreNoirs, enCoursDeJeu, longueurMatch)
        boardPanel.CubeOwner = proprietaireVideau
        ' A cube value of 0 is displayed as 1.
        boardPanel.CubeValue = If(valeurVideau = 0, 1, valeurVideau)
        boardPanel.Dice1Value = de1
        boardPanel.Dice2Value = de2
        boardPanel.ActivePlayer = joueurActif
        boardPanel.Invalidate()

    End Sub

    ' Sort du mode inspection (ou consultation d'une position finale) et reconstruit l'état réel du jeu
    ' depuis son XGID sauvegardé.
    Private Sub RestoreLivePosition()

        LoadXGIDForInspection(_savedLiveXGID, "position actuelle")

        ' Restaurer le videau et les dés sauvegardés.
        If Not String.IsNullOrEmpty(_savedCubeOwner) Then
            boardPanel.CubeOwner = _savedCubeOwner
            If _savedCubeValue > 0 Then boardPanel.CubeValue = _savedCubeValue
        End If
        boardPanel.Dice1Value = _savedDice1
        boardPanel.Dice2Value = _savedDice2
        ' En mode automatique, le joueur actif mémorisé reste indicateur du trait.
        boardPanel.ActivePlayer = If(_modeAutomatique AndAlso (_joueurActif = PlayerColor.White OrElse _joueurActif = PlayerColor.Black), _joueurActif, _moveManager.CurrentPlayer)
        boardPanel.InspectionMode = False
        ' The clock restarts only if it was running when inspection began. The flag is then
        ' cleared so a later restore cannot restart it.
        If _clockWasRunningBeforeInspection Then
            tmrClock.Start()
        End If
        _clockWasRunningBeforeInspection = False
        UpdateClockHighlight()
        _inspecting = False
        _inspectedItemIndex = -1
        RefreshMatchUI()
        RefreshBoardUI()
        ' This stop comes after any restart above, so the clocks never run while a finished match
        ' is on display.
        If _matchTermine Then
            ' La position finale est affichée pour consultation : on arrête les horloges.
            tmrClock.Stop()
            RefreshStatus(Tr("frmMatch.etat.ConsultationPositionFinale", "Match terminé — position finale. Cliquez sur un coup pour le revoir."))
        Else
            RefreshStatus(Tr("frmMatch.etat.Joue", "{0} joue", CurrentPlayerName()))
        End If
        RafraichirAffichageDiffere()
    End Sub
    ' Valide le tour normal en cours : enregistre le tour, réinitialise les dés et la sélection,
    ' passe la main au joueur suivant et met à jour l'affichage.
    Private Sub ValidateTurn()
        ' The turn is saved before the dice, the move history and the current player are reset.
        SaveTurn()
        _moveHistory.Clear()
        boardPanel.Dice1Value = 0
        boardPanel.Dice2Value = 0
        _diceAvailable.Clear()
        _selectedSourcePoint = 0
        boardPanel.HighlightPoint = 0
        _waitingForSecondDice = False
        _moveManager.EndTurn()
        _diceDisplayedNotValidated = False   ' nouveau tour : le prochain clic sur dé est une vraie saisie
        boardPanel.CurrentTurn = _moveManager.CurrentPlayer
        _joueurActif = _moveManager.CurrentPlayer
        _delayRestant = _delayInitial
        boardPanel.Invalidate()

        boardPanel.ActivePlayer = _moveManager.CurrentPlayer   ' mis à jour
        ' Mise à jour de la couleur du bouton de dé
        RefreshDiceColors()
        ' Interdire le videau pendant (et seulement) une partie de Crawford
        boardPanel.EnableDoublingCube(Not _isCrawfordGame)
        boardPanel.PartieCrawford = _isCrawfordGame
        RefreshMatchUI()
        RefreshBoardUI()
        RefreshStatus(Tr("frmMatch.etat.TourValideJoue", "Tour validé — {0} joue", CurrentPlayerName()))


        ' The player who now has the turn may be fully primed; the check can pass several turns
        ' automatically.
        CheckAndAutoSkipFullPrime()
    End Sub

    ' Annule le dernier déplacement enregistré : le mouvement est retiré de l'historique, le dé correspondant
    ' est restitué dans _diceAvailable et le plateau est ramené à l'état d'avant ce mouvement.
    Private Sub UndoLastMove()
        If _moveHistory.Count = 0 Then
            RefreshStatus(Tr("frmMatch.etat.AucunDeplacementAnnuler", "Aucun déplacement à annuler")) : Return
        End If

        Dim move = _moveHistory.Pop()
        _diceAvailable.Add(move.DieValue)
        ' Restaurer le Board Manager dans l'état avant cette partie du mouvement.
        _boardManager.UndoMove(_moveManager.CurrentPlayer, move.Source, move.Destination, move.CapturedChecker)

        ' Synchroniser _currentTurnMoves : retirer la dernière entrée.
        If _currentTurnMoves.Count > 0 Then
            _currentTurnMoves.RemoveAt(_currentTurnMoves.Count - 1)
        End If

        RefreshBoardUI()

        RefreshStatus(Tr("frmMatch.etat.Annule", "Annulé : {0} → {1}", move.Destination.ToString(), move.Source.ToString()))
    End Sub

    ' --- Coup intermédiaire (déplacement en deux dés) ---
    '
    ' Cherche un coup en deux dés passant par un point intermédiaire pour aller de source à destination
    ' (destination = -1 : n'importe quelle destination).
    ' Retourne un Tuple (dé1, intermédiaire, dé2) ou Nothing si introuvable.
    Private Function FindIntermediateMove(source As Integer, destination As Integer) As Tuple(Of Integer, Integer, Integer)
        ' White moves toward lower point numbers and Black toward higher ones. The bar and bearing
        ' off are never used as the intermediate point.
        For Each dieValue In _diceAvailable.Distinct()
            If Not _boardManager.CanMove(_moveManager.CurrentPlayer, source, dieValue) Then Continue For
            Dim intermediate = If(_moveManager.CurrentPlayer = PlayerColor.White, source - dieValue, source + dieValue)
            If intermediate < 1 OrElse intermediate > 24 Then Continue For

            ' Appliquer temporairement le premier demi-coup sur le plateau
            _boardManager.ApplyTemporaryMove(_moveManager.CurrentPlayer, source, intermediate)
            For Each dieValue2 In _diceAvailable.Distinct()
                ' Using the same die value twice requires at least two copies of it, which only
                ' happens with a double.
                If dieValue2 = dieValue AndAlso _diceAvailable.Where(Function(d) d = dieValue).Count() < 2 Then Continue For
                Dim dest2 = If(_moveManager.CurrentPlayer = PlayerColor.White, intermediate - dieValue2, intermediate + dieValue2)
                ' A destination of -1 accepts any second step.
                If destination <> -1 AndAlso dest2 <> destination Then Continue For
                If _boardManager.CanMove(_moveManager.CurrentPlayer, intermediate, dieValue2) Then
                    _boardManager.UndoTemporaryMove(_moveManager.CurrentPlayer, source, intermediate)
                    Return Tuple.Create(dieValue, intermediate, dieValue2)
                End If
            Next
            _boardManager.UndoTemporaryMove(_moveManager.CurrentPlayer, source, intermediate)
        Next
        Return Nothing
    End Function

    Private Sub CheckGameEnd()
        ' A side has won once its borne-off count equals PasAngleModeleVideau.
        Dim whiteOff As Boolean = (_boardManager.GetOffCount(PlayerColor.White) = PasAngleModeleVideau)
        Dim blackOff As Boolean = (_boardManager.GetOffCount(PlayerColor.Black) = PasAngleModeleVideau)

        If whiteOff OrElse blackOff Then
            PreparerFinParSortie()
            tmrClock.Stop()

            Dim winner = If(whiteOff, PlayerColor.White, PlayerColor.Black)

            ' Multiplicateur et type de gain de la manche.
            Dim finDeManche = ValeurFinDeManche(winner)

            ' Points gagnés : valeur actuelle du cube × multiplicateur
            Dim points2 = _match.CubeValue * finDeManche.Item1
            Dim gagneType As String = finDeManche.Item2

            ' Pending refusal, retry and analysis state is cleared so it does not carry into the
            ' next game.
            _coupRefusePourCouleur = PlayerColor.Aucun
            _repriseDesDouteuxDemandeePour = PlayerColor.Aucun
            _forcerMeilleurJeuProchaineAnalyse = False
            _notationAvantDernierCoup = Nothing

            EndGameWithWinner(winner, points2, False, gagneType)
        End If
    End Sub

    ' Formate les points gagnés.
    Private Function FormatWin(points As Integer) As String
        Return "Wins " & points.ToString() & " point"
    End Function

    ' Le joueur courant
    Private Function CurrentPlayerName() As String
        If _moveManager Is Nothing Then Return "-"
        Return If(_moveManager.CurrentPlayer = PlayerColor.White, _match.Player1, _match.Player2)
    End Function

    ' Vrai si le déplacement du joueur vers destination frappe une dame adverse isolée
    Private Function WillCapture(player As PlayerColor, destination As Integer) As Boolean
        ' Moves to the bar or off the board never hit.
        If destination < 1 OrElse destination > 24 Then Return False
        Dim opponentStack = _boardManager.GetPointCounts(destination)
        ' Exactly one opposing checker is a blot that gets hit. Two or more block the point, and
        ' zero is an empty point.
        Return If(player = PlayerColor.White, opponentStack.BlackCount = 1, opponentStack.WhiteCount = 1)
    End Function

    ' Retourne True si le joueur player a une dame sur la barre et que toutes ses entrées sont bloquées
    Private Function IsFullPrimeBlocking(player As PlayerColor) As Boolean
        If _boardManager.GetBarCount(player) = 0 Then Return False
        ' Vérifie que la prison forme un Full Prime : prime sans entrées libres
        Dim primeStart = If(player = PlayerColor.White, DilatationDifferenceReferenceLogo, 1)
        Dim primeEnd = If(player = PlayerColor.White, 24, 6)
        For point = primeStart To primeEnd
            Dim stack = _boardManager.GetPointCounts(point)
            If If(player = PlayerColor.White, stack.BlackCount, stack.WhiteCount) < 2 Then
                Return False
            End If
        Next
        Return True
    End Function

    ' Ajoute une notification "Cannot Move" + un tour automatique.
    ' Génère un tour automatique et aléatoire
    Private Sub CheckAndAutoSkipFullPrime()
        Dim random As New Random()
        ' The loop keeps skipping turns while the player to move is fully blocked.
        Do While IsFullPrimeBlocking(_moveManager.CurrentPlayer)
            ' lancer deux dés et enregistrer "Cannot Move" dans l'historique
            _currentTurnDice = random.Next(1, 7).ToString() & random.Next(1, 7).ToString()
            _currentTurnMoves.Clear()
            _currentTurnMoves.Add("Cannot Move")
            MarquerJetTireAuHasard()   ' jet immédiat : ne doit pas être compté en jet manuel
            SaveTurn()
            _diceAvailable.Clear()
            boardPanel.Dice1Value = 0
            boardPanel.Dice2Value = 0
            _moveManager.EndTurn()
            boardPanel.CurrentTurn = _moveManager.CurrentPlayer
            boardPanel.ActivePlayer = _moveManager.CurrentPlayer   ' mis à jour
        Loop

        boardPanel.Invalidate()
        ' Mise à jour de la couleur des boutons dé
        RefreshDiceColors()
        RefreshMatchUI()
        RefreshBoardUI()
        RefreshStatus(Tr("frmMatch.etat.Joue", "{0} joue", CurrentPlayerName()))
    End Sub

    ' Appelé après un déplacement valide pour construire le texte
    ' du coup (notation humaine).
    Private Sub AddMoveToList(source As Integer, destination As Integer, Optional captured As Boolean = False)
        _currentTurnMoves.Add(FormatMove(source, destination, captured))
    End Sub

    ' Formate un mouvement en notation lisible par un humain
    ' source - point de départ (25 pour la barre)
    ' Si captured est vrai, la dame adverse est frappée : un suffixe le signale
    Private Function FormatMove(source As Integer, destination As Integer, Optional captured As Boolean = False) As String
        ' affichage de la source
        Dim displaySource = ToDisplay(source)
        ' symbole de capture : * si la dame est capturée, rien sinon
        Dim captureSymbol = If(captured, "*", "")

        ' Source 25 is the bar. A destination of 0, a negative value or a value above 24 is always
        ' written as "off". The "*" suffix marks a hit.
        If source = 25 Then
            Return "bar/" & ToDisplay(destination).ToString() & captureSymbol
        ElseIf destination = 0 Then
            Return displaySource.ToString() & "/off" & captureSymbol
        ElseIf destination < 0 Then
            Return displaySource.ToString() & "/off" & captureSymbol
        ElseIf destination > 24 Then
            Return displaySource.ToString() & "/off" & captureSymbol
        Else
            Return displaySource.ToString() & "/" & ToDisplay(destination).ToString() & captureSymbol
        End If
    End Function
    Private Sub btnRetour_Click(sender As Object, e As EventArgs)
        'Useless for now

    End Sub

    Private Sub BoardPanel_DoublingOffered(sender As Object)
        ' Un videau manuel peut être annulé : mémoriser la notation d'avant le coup.
        _notationAvantVideauManuel = Nothing
        ' The snapshot taken here is kept in _notationAvantVideauManuel, and the previous
        ' _notationAvantDernierCoup is put back so the double does not replace it. In automatic
        ' mode no snapshot is taken, so the double cannot be undone and no hint is shown.
        If Not _modeAutomatique Then
            ' Notation de la position d'avant ce coup : elle ne reste en mémoire que
            ' pour être retrouvée à l'annulation.
            Dim xgidAvantCoup As InstantaneNotation = _notationAvantDernierCoup
            MemoriserNotationAvantCoup()
            _notationAvantVideauManuel = _notationAvantDernierCoup
            _notationAvantDernierCoup = xgidAvantCoup
        End If

        ' Notation uses twice the cube value before doubling, e.g. cube 2 gives "Doubles ==> 4".
        _currentTurnMoves.Add("Doubles ==> " & (_match.CubeValue * 2).ToString())
        SaveTurn()
        RefreshMatchUI()
        If _notationAvantVideauManuel IsNot Nothing Then
            RefreshStatus(Tr("frmMatch.etat.VideauManuelAnnulable", "Videau proposé — clic par erreur ? Bouton d'annulation du plateau ou Retour arrière pour annuler."))
        End If
    End Sub

    ' Annule la proposition de videau manuelle (mode assisté) : l'état d'avant le coup
    ' (cube, liste et tour de jeu) est rétabli.
    Private Function AnnulerVideauManuel() As Boolean
        If _modeAutomatique OrElse _notationAvantVideauManuel Is Nothing OrElse boardPanel Is Nothing OrElse Not boardPanel.DoublingCubeProposed Then Return False
        ' If the panel refuses to withdraw the offer, nothing else changes.
        If Not boardPanel.AnnulerPropositionVideau() Then Return False

        ' RestaurerNotationAvantCoup is temporarily given the snapshot taken before the double,
        ' and _notationAvantDernierCoup then gets its own value back.
        Dim xgidAvantCoup As InstantaneNotation = _notationAvantDernierCoup
        _notationAvantDernierCoup = _notationAvantVideauManuel
        RestaurerNotationAvantCoup()
        _notationAvantDernierCoup = xgidAvantCoup
        ' Cleared so that a second undo cannot restore the double's snapshot again.
        _notationAvantVideauManuel = Nothing
        RefreshMatchUI()
        RefreshBoardUI()

        RefreshStatus(Tr("frmMatch.etat.VideauManuelAnnule", "Proposition du videau annulée — {0} joue.", CurrentPlayerName()))
        Return True
    End Function

#Region "Saisie manuelle des dés depuis le clavier"

    ' Vrai lorsque les chiffres saisis au clavier sont interprétés comme les dés du tour
    ' (mode assisté, aucun autre mode parallèle de saisie actif).
    Private Function SaisieDesManuelleClavierActive() As Boolean
        ' Keyboard digits count as dice only in assisted mode, with no inspection, correction or
        ' pending double.
        Return _matchInitialized AndAlso Not _modeAutomatique AndAlso Not _inspecting AndAlso Not CorrectionCoupEnCours AndAlso Not CorrectionPositionEnCours AndAlso boardPanel IsNot Nothing AndAlso Not boardPanel.DoublingCubeProposed
    End Function
    ' Simule un clic sur le dé du haut de valeur valeur (1 à 6).
    Private Sub TaperDeManuel(valeur As Integer)
        ' Values outside 1 to 6 are ignored.
        If valeur >= 1 AndAlso valeur <= 6 Then
            Dim des As PictureBox() = {pbTopDie1, pbTopDie2, pbTopDie3, pbTopDie4, pbTopDie5, pbTopDie6}
            ' The die is found by its Tag value. The array position is used only when no Tag
            ' matches.
            Dim de As PictureBox = des.FirstOrDefault(Function(pb) CInt(pb.Tag) = valeur)
            If de Is Nothing Then
                de = des(valeur - 1)
            End If
            TopDie_Click(de, EventArgs.Empty)
        End If
    End Sub

#End Region


#End Region

End Class
