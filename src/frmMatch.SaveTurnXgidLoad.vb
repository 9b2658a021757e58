' Records each turn of a backgammon match in three places: the moves list view, the .mat lines in
' _gameLines and the XGID block in _lignesXgidCoups, and rewrites the game files after every
' entry. A White move stays in _pendingWhiteLine until Black's move or a terminal line completes
' the row (SaveTurn, WriteTerminalLine). Separate paths load a typed XGID, which can start a new
' match, and check a detected board against an XGID position in both orientations. They also place
' a DPI-scaled icon in the top bar. An end-of-game snapshot (MemoriserAvantFinDeManche,
' NoterLigneWinsFinDeManche, NoterDepartConformeApresFin) lets FinDeMancheModifiable allow
' corrections to the last finished game only until the next game's first turn is saved.
Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Player on roll as read by ChargerXGID_Click from the loaded XGID; it is separate from
    ''' _moveManager.CurrentPlayer, which drives turn recording.
    ''' </summary>
    Private _currentPlayer As BackgammonTypes.PlayerColor
    ''' <summary>
    ''' Start description taken from an XGID; DemarrerDepuisXgid clears it as its first step.
    ''' </summary>
    Private _departXgid As DepartXgid
    ' Icône de Femto (coin supérieur gauche de la barre du haut)
    Private Const RessourceIconeFemto As String = "femto_icone_petite"
    ''' <summary>
    ''' Icon control in the top bar; Nothing until AjouterIconeFemto succeeds, and the guard that
    ''' stops it being added twice.
    ''' </summary>
    Private _iconeFemto As Windows.Forms.PictureBox
    ''' <summary>
    ''' Full-size source image, kept so that every resize scales from the original rather than from
    ''' an already reduced copy.
    ''' </summary>
    Private _imageSourceIconeFemto As Image
    ''' <summary>
    ''' Tooltip that shows the application version over the icon.
    ''' </summary>
    Private _infobulleIconeFemto As ToolTip
    ' Finale de manche par sortie : mémorise l'état de la pendule AVANT l'arrêt du chrono.
    Private _prochaineFinParSortie As Boolean
    ''' <summary>
    ''' Clock state recorded by PreparerFinParSortie; it is meaningful only while
    ''' _prochaineFinParSortie is True.
    ''' </summary>
    Private _penduleAvantFinParSortie As Boolean
    ' =========================================================================
    ' INSTANTANÉE DE FIN DE MANCHE
    ' -------------------------------------------------------------------------
    ' Cette instantanée garde l'état de la manche qui vient de se terminer,
    ' afin de pouvoir la corriger tant que la manche suivante n'a pas commencé.
    ' Une seule instantanée, pour la manche qui vient de se terminer ; elle est
    ' remplacée à chaque nouvelle fin de manche.
    ' =========================================================================

    Private _photosNormalesVideauAbsent As Integer

    ' Private _couleurVideauReference As (Couleur As Integer, PhotoX As Double, PhotoY As Double)?
    Private _placeVideauReference As String
    ''' <summary>
    ''' Copied as it stands into the end-of-game snapshot.
    ''' </summary>
    Private _surfaceVideauReference As Integer
    ' Description structurée de la bande du videau de la photo de référence.
    Private _videauBandePhoto As VideauBande
    ''' <summary>
    ''' Whether reference coordinates are held; saved with _videauRefX and _videauRefY in the
    ''' snapshot.
    ''' </summary>
    Private _videauRefTrouve As Boolean
    Private _videauRefX As Double
    Private _videauRefY As Double

    ''' <summary>
    ''' Copied into the end-of-game snapshot as AttenteDeuxiemeDe; DemarrerDepuisXgid resets it.
    ''' </summary>
    Private _waitingForSecondDice As Boolean
    ''' <summary>
    ''' Identifies the current match; the snapshot and memorised-move helpers compare against it so
    ''' that a snapshot from another match is ignored.
    ''' </summary>
    Private _matchDate As Date
    ''' <summary>
    ''' Must still be True (next game created, first roll not yet played) for FinDeMancheModifiable
    ''' to allow a correction when the match is not over.
    ''' </summary>
    Private _firstRollPending As Boolean

    ' --- Diagnostic mat et coups enregistrés ---
    ' Etat du plateau au dernier coup enregistré (clé = numéro de case, valeur = (Blanc, Noir))
    ' Barres et sorties du coup enregistré précédent.
    ' Private _barrePrecedente As (Blanc As Integer, Noir As Integer)
    ' Private _sortiesPrecedentes As (Blanc As Integer, Noir As Integer)
    ' Private _barrePrecedenteSauvegarde As (Blanc As Integer, Noir As Integer)
    ' Private _sortiesPrecedentesSauvegarde As (Blanc As Integer, Noir As Integer)
    ' Dés du coup déjà enregistré
    Private _desDernierCoupEnregistre As List(Of (De As Integer, Xbie As Double, Ybie As Double))
    ''' <summary>
    ''' Player whose move SaveTurn last recorded with dice; it is not updated for cube actions.
    ''' </summary>
    Private _joueurDernierCoupEnregistre As BackgammonTypes.PlayerColor
    ' --- Diagnostic mat parallèle ---
    Private _modeDiagnosticParallele As Boolean
    ' ─── Orientation du plateau ───
    Private _firstRollWhite As Integer
    ''' <summary>
    ''' Opening-roll values, reset to 0 when a match starts from an XGID and saved in the snapshot.
    ''' </summary>
    Private _firstRollBlack As Integer
    ''' <summary>
    ''' .mat lines of the match so far; a White line joins the list only once it is completed or
    ''' closed.
    ''' </summary>
    Private _gameLines As List(Of String)
    ''' <summary>
    ''' White's row prefix plus move text, padded to 38 characters, waiting for Black's move to be
    ''' appended; empty when no row is open.
    ''' </summary>
    Private _pendingWhiteLine As String
    ' --- Diagnostic du match live XGID ---
    ' Instantané du plateau central juste avant les mouvements du coup.
    Private _premierCoupXgidDeManche As Boolean
    ' Vrai quand les dés sont affichés sur le plateau mais pas encore validés à la table
    Private _diceDisplayedNotValidated As Boolean
    ' --- Pendule partagée ---
    ' --- Crawford ---
    Private _effectiveMatchLength As Integer
    ''' <summary>
    ''' Saved with _effectiveMatchLength in the end-of-game snapshot.
    ''' </summary>
    Private _crawfordGameUsed As Boolean
    ' Indique qu'une analyse de photo est en cours.
    ' --- Édition directe du .mat (diagnostic) ---
    Private _fenetreEditeurMat As Windows.Forms.Form
    ''' <summary>
    ''' Editor text box whose Modified flag decides whether ConfirmerFermetureEditeurMat must ask
    ''' before the .mat is rewritten.
    ''' </summary>
    Private _editeurMat As Windows.Forms.TextBox
    ''' <summary>
    ''' Copied into the end-of-game snapshot as PresentationEcartee.
    ''' </summary>
    Private _presentationEcarteeParDeplacement As BackgammonTypes.PlayerColor
    ' ─── Variables de suivi de la prise de videau ─────────────────────────────
    Private _joueurApresPriseVideau As BackgammonTypes.PlayerColor ' A qui le videau est resté (celui qui le possède après la prise)

    ''' <summary>
    ''' Right-aligns the turn number in three characters, then adds ") ": 7 gives "  7) " and 12
    ''' gives " 12) ". PadLeft never truncates, so from 1000 on the prefix grows by one character.
    ''' </summary>
    Private Shared Function PrefixeCoupMat(numero As Integer) As String
        Dim prefixe As String = numero.ToString().PadLeft(3) & ") "
        Return prefixe
    End Function

    ''' <summary>
    ''' Writes a line that closes a row. A White line first flushes any pending White row on its
    ''' own, then opens a new row with the text in White's column. A Black line fills the pending
    ''' row if there is one, otherwise it opens a row with White's column empty. The new row ends
    ''' with the XGID seen by the other player, and the game file is rewritten at the end.
    ''' </summary>
    Private Sub WriteTerminalLine(playerColorForColumn As BackgammonTypes.PlayerColor, text As String)
        Dim texteFichier As String = FileAnnounceText(text)
        ' A pending White row cannot share a row with another White line, so it is written trimmed
        ' on its own and its list row is re-tagged from "white" to "complete".
        If playerColorForColumn = BackgammonTypes.PlayerColor.White AndAlso Not String.IsNullOrEmpty(_pendingWhiteLine) Then
            _gameLines.Add(_pendingWhiteLine.TrimEnd())
            _pendingWhiteLine = ""
            If lvMoves.Items.Count > 0 Then
                Dim derniere As ListViewItem = lvMoves.Items(lvMoves.Items.Count - 1)
                If derniere.Tag IsNot Nothing AndAlso derniere.Tag.ToString() = "white" Then
                    derniere.Tag = "complete"
                End If
            End If
        End If
        ' Reached with a pending line only for Black, because the White case has just emptied it;
        ' Black's text goes into column 3, next to White's move.
        If Not String.IsNullOrEmpty(_pendingWhiteLine) Then
            Dim ligne As ListViewItem = lvMoves.Items(lvMoves.Items.Count - 1)
            ligne.SubItems(3).Text = text
            ligne.Tag = "complete"
            ligne.SubItems.Add(CaptureCurrentXGID(BackgammonTypes.PlayerColor.White))
            ' The pending line is already padded to 38 characters, so Black's text starts in
            ' Black's column: "  3) 53: 8/5 6/5" plus spaces, then Black's move.
            _gameLines.Add(_pendingWhiteLine & texteFichier)
            _pendingWhiteLine = ""
        Else
            ' No open row, so this line gets its own turn number and list row.
            _turnNumber += 1
            Dim nouvelleLigne As New ListViewItem(_turnNumber.ToString())
            nouvelleLigne.SubItems.Add(_match.CurrentGame.ToString())
            If playerColorForColumn = BackgammonTypes.PlayerColor.White Then
                nouvelleLigne.SubItems.Add(text)
                nouvelleLigne.SubItems.Add("")
            Else
                nouvelleLigne.SubItems.Add("")
                nouvelleLigne.SubItems.Add(text)
            End If
            ' The sub-items after the two move columns are filled the same way as in SaveTurn, so
            ' the XGID ends up in the last column.
            nouvelleLigne.SubItems.Add("")
            nouvelleLigne.Tag = "complete"
            If playerColorForColumn = BackgammonTypes.PlayerColor.White Then
                nouvelleLigne.SubItems.Add("")
                nouvelleLigne.SubItems.Add(CaptureCurrentXGID(BackgammonTypes.PlayerColor.Black))
            Else
                nouvelleLigne.SubItems.Add("")
                nouvelleLigne.SubItems.Add(CaptureCurrentXGID(BackgammonTypes.PlayerColor.White))
            End If
            lvMoves.Items.Add(nouvelleLigne)
            If playerColorForColumn = BackgammonTypes.PlayerColor.White Then
                _gameLines.Add(PrefixeCoupMat(_turnNumber) & texteFichier)
            Else
                ' A Black-only row leaves White's 38 columns blank so the text lines up with
                ' Black's column in rows that have both moves.
                _gameLines.Add(PrefixeCoupMat(_turnNumber) & "".PadRight(38) & texteFichier)
            End If
        End If
        ' Guard for EnsureVisible, which needs a valid index; the branches above normally leave at
        ' least one row.
        If lvMoves.Items.Count > 0 Then
            lvMoves.EnsureVisible(lvMoves.Items.Count - 1)
        End If
        WriteGameFile()
    End Sub

    ''' <summary>
    ''' Inscrit le tour du joueur courant (_currentTurnDice, _currentTurnMoves) : cellule de la liste
    ''' des coups, ligne du .mat (celle de Blanc attend le coup de Noir dans _pendingWhiteLine), bloc
    ''' du .xgid (en-tête, XGID avant et après le coup ; XGID du videau pour une action de videau),
    ''' puis réécrit les fichiers du match. Le tour inscrit est ensuite vidé.
    ''' </summary>
    Private Sub SaveTurn()
        ' The player is taken from _moveManager at save time, so SaveTurn must run before the turn
        ' passes to the other player.
        Dim joueur As BackgammonTypes.PlayerColor = _moveManager.CurrentPlayer
        Dim blanc As Boolean = joueur = BackgammonTypes.PlayerColor.White
        Dim adversaire As BackgammonTypes.PlayerColor = If(blanc, BackgammonTypes.PlayerColor.Black, BackgammonTypes.PlayerColor.White)
        ' A Nothing dice string counts as empty, which marks a turn with no dice such as a cube
        ' action.
        Dim des As String = If(_currentTurnDice, "").Trim()
        ' "53: 8/5 6/5", "5: ????", or an action of the cube with no dice: "Doubles ==> 2".
        Dim texte As String = If(des = "", "", des & ": ") & String.Join(" ", _currentTurnMoves)
        ' Differs from texte only for cube announcements, which is how the XGID block below tells
        ' a cube action apart from a move.
        Dim texteFichier As String = FileAnnounceText(texte)

        If blanc Then
            ' White always opens a row; a White row still waiting for Black is closed alone first.
            If Not String.IsNullOrEmpty(_pendingWhiteLine) Then
                _gameLines.Add(_pendingWhiteLine.TrimEnd())
                _pendingWhiteLine = ""
                If lvMoves.Items.Count > 0 AndAlso Convert.ToString(lvMoves.Items(lvMoves.Items.Count - 1).Tag) = "white" Then
                    lvMoves.Items(lvMoves.Items.Count - 1).Tag = "complete"
                End If
            End If
            ' Each White move opens a new numbered row whose last column holds the XGID seen by
            ' Black.
            _turnNumber += 1
            Dim nouvelleLigne As New ListViewItem(_turnNumber.ToString())
            nouvelleLigne.SubItems.AddRange({_match.CurrentGame.ToString(), texte, "", "", "", CaptureCurrentXGID(BackgammonTypes.PlayerColor.Black)})
            ' The "white" tag marks a row still waiting for Black; WriteTerminalLine and the White
            ' branch here change it to "complete".
            nouvelleLigne.Tag = "white"
            lvMoves.Items.Add(nouvelleLigne)
            ' White's column is 38 characters wide; Black's move completes the line.
            _pendingWhiteLine = PrefixeCoupMat(_turnNumber) & texteFichier.PadRight(38)
        Else
            ' Black completes White's row, or opens one of its own, as a terminal line does.
            WriteTerminalLine(joueur, texte)
        End If

        ' Bloc du .xgid : FileAnnounceText ne décale que les annonces du videau.
        _lignesXgidCoups.Add($"{_turnNumber}) {If(blanc, "Blanc", "Noir")} — manche {_match.CurrentGame} — {texte}")
        ' A cube action (no dice and a text reshaped by FileAnnounceText) records only the XGID
        ' after the action, seen by the opponent; it neither reads dice nor updates the
        ' last-recorded player.
        If des = "" AndAlso texteFichier <> texte Then
            _lignesXgidCoups.Add("    videau        : " & CaptureCurrentXGID(adversaire))
        Else
            Dim de1 As Integer = 0, de2 As Integer = 0
            ' Dice are parsed only from exactly two digits, for example "53" gives 5 and 3 (char
            ' code minus the code of "0"); "5" or "" leave both at 0 in the XGID.
            If des.Length = 2 AndAlso Char.IsDigit(des(0)) AndAlso Char.IsDigit(des(1)) Then
                de1 = AscW(des(0)) - 48
                de2 = AscW(des(1)) - 48
            End If
            ' The position before the move comes from, in order: the catch-up start XGID, the
            ' stored snapshot, or the standard starting position.
            Dim xgidAvant As String = Nothing
            ' After a catch-up the position before the first replayed move was captured apart.
            If Not String.IsNullOrEmpty(_xgidDepartRattrapage) Then
                xgidAvant = LigneAvecDes(_xgidDepartRattrapage, de1, de2)
                ' The catch-up XGID is used once and then cleared, so the next move falls back to
                ' the snapshot.
                _xgidDepartRattrapage = ""
            End If
            If xgidAvant Is Nothing Then
                ' The first move of a game starts from the standard starting position.
                Dim plateauAvant As New BoardManager With {.CubeMaximum = _boardManager.CubeMaximum}
                ' The starting position is used for the first move of a game, or when no snapshot
                ' exists; otherwise the position saved after the previous move is restored.
                If _premierCoupXgidDeManche OrElse _snapshotAvantCoup Is Nothing Then plateauAvant.ResetStartingPosition() Else plateauAvant.RestoreSnapshot(_snapshotAvantCoup)
                xgidAvant = plateauAvant.ExportXGID(joueur, de1, de2, _match.CubeValue, _match.CubeOwner, _match.Score1, _match.Score2, _isCrawfordGame, _matchLength)
            End If
            ' Whatever its source, the before-move XGID then goes through AvantCoupXgidVerifie and
            ' AvantCoupXgidApresRecalage before it is written.
            xgidAvant = AvantCoupXgidApresRecalage(AvantCoupXgidVerifie(xgidAvant, joueur, de1, de2))
            _lignesXgidCoups.Add(PrefixeAvantCoupXgid & xgidAvant)
            _lignesXgidCoups.Add(PrefixeApresCoupXgid & CaptureCurrentXGID(adversaire))
            ' Dés lus pour ce coup : l'adversaire qui présente le videau les laisse en place.
            _joueurDernierCoupEnregistre = joueur
            ' Copies the dice read at the last capture, or an empty list if there are none; the
            ' tuples convert by position even though their element names differ.
            _desDernierCoupEnregistre = New List(Of (De As Integer, Xbie As Double, Ybie As Double))(If(_desLusDerniereCapture, New List(Of (Valeur As Integer, X As Double, Y As Double))()))
        End If
        ' The board as it is now is the position before the next move.
        _snapshotAvantCoup = _boardManager.CloneSnapshot()
        ' Cleared so that only the first move of a game starts from the standard position.
        _premierCoupXgidDeManche = False

        EnregistrerStatistiquesTour(blanc)
        ' Runs before the clears below, because it still needs this turn's text.
        AttacherCoupMemorise(blanc, texte)
        ' The turn is emptied only after every output has been written from it.
        _currentTurnMoves.Clear()
        _currentTurnDice = ""
        ' Both branches above leave at least one row, so the index is valid here.
        lvMoves.EnsureVisible(lvMoves.Items.Count - 1)
        WriteGameFile()
    End Sub

    ''' <summary>
    ''' Returns (White, Black) counts for an XGID point, following _blancEstClair: when it is False
    ''' the counts are swapped, so a point holding 2 of WhiteCount and 0 of BlackCount gives (0, 2).
    ''' </summary>
    Private Function DamesXgid(position As BackgammonTypes.BoardSnapshot, point As Integer) As (Blanc As Integer, Noir As Integer)
        Dim resultat As (Blanc As Integer, Noir As Integer)
        Dim pile As BackgammonTypes.CheckerStack = position.Points(point)
        If _blancEstClair Then
            resultat = (pile.WhiteCount, pile.BlackCount)
        Else
            resultat = (pile.BlackCount, pile.WhiteCount)
        End If
        Return resultat
    End Function

    ''' <summary>
    ''' Compares detected zones with the XGID position under both orientations and, when needed,
    ''' settles the board orientation; message explains a failure.
    ''' </summary>
    Private Function VerifierPositionXgid(zones As List(Of CheckerDetector.ZoneDetectionResult),
                                          depart As DepartXgid,
                                          ByRef message As String) As Boolean
        If zones Is Nothing OrElse depart Is Nothing OrElse depart.Position Is Nothing Then
            message = "Position XGID indisponible."
            Return False
        End If

        ' The first count is the normal orientation, where zone n reads XGID point 25 - n.
        Dim zonePourCase = Function(asZero As Boolean) Function(pt As Integer) As (Blanc As Integer, Noir As Integer)
                Return DamesXgid(depart.Position, If(asZero, 25 - pt, pt))
            End Function
        Dim ecartZero As New List(Of String)
        Dim ecartUn As New List(Of String)
        Dim mauvaisZero = EcartsControleDepart(zones, zonePourCase.Invoke(True), ecartZero)
        Dim mauvaisUn = EcartsControleDepart(zones, zonePourCase.Invoke(False), ecartUn)
        ' When both orientations match exactly the orientation cannot be told apart, so it is left
        ' unchanged and the check passes.
        If mauvaisZero = 0 AndAlso mauvaisUn = 0 Then
            message = ""
            Return True
        End If

        ' Nothing means neither orientation was accepted, and message has been filled by
        ' ChoisirOrientationTolerante.
        Dim orientation = ChoisirOrientationTolerante(mauvaisZero, ecartZero, mauvaisUn, ecartUn, "XGID", message)
        If orientation Is Nothing Then Return False
        ' True selects the normal orientation, so both flags are set from the same value and
        ' always disagree.
        _orientationRetournee = Not orientation.Value
        _orientationNormaleConfirmee = orientation.Value
        Return True
    End Function
    ' ─── Chargement d'un XGID de départ : démarrage d'un match ───────────────
    ' Le joueur au trait peut doubler dès son premier coup.
    Private Sub DemarrerDepuisXgid(depart As DepartXgid)
        ' All opening-roll and dice state is cleared, because an XGID start skips the opening roll
        ' and the player on roll plays directly.
        _departXgid = Nothing
        EffacerFinMancheZoneGauche()
        _firstRollPending = False
        _diceDisplayedNotValidated = False
        _waitingForSecondDice = False
        _diceAvailable.Clear()
        _currentTurnMoves.Clear()
        _currentTurnDice = ""
        _firstRollWhite = 0
        _firstRollBlack = 0

        Dim joueur As BackgammonTypes.PlayerColor = depart.Joueur
        ' The XGID's player on roll is set as the move manager's current player, the active player
        ' and the dice owner together.
        _moveManager.SetCurrentPlayer(joueur)
        _joueurActif = joueur
        boardPanel.ActivePlayer = joueur
        boardPanel.DiceOwner = joueur
        boardPanel.OpeningRoll = False
        boardPanel.Dice1Value = 0
        boardPanel.Dice2Value = 0
        boardPanel.CubeValue = _match.CubeValue
        boardPanel.CubeOwner = _match.CubeOwner
        ' The cube is disabled during a Crawford game and enabled otherwise.
        boardPanel.EnableDoublingCube(Not _isCrawfordGame)
        boardPanel.PartieCrawford = _isCrawfordGame

        ' L'instantané stocké sert de XGID de départ du premier coup.
        _snapshotAvantCoup = _boardManager.CloneSnapshot()
        ' Kept False so that SaveTurn restores the snapshot above instead of the standard starting
        ' position for the first move.
        _premierCoupXgidDeManche = False

        ' Comme en début de match automatique, on établit explicitement les
        ' références du flux.
        If _modeAutomatique OrElse _modeDiagnosticParallele Then
            Dim etat As New Dictionary(Of Integer, (Blanc As Integer, Noir As Integer))
            Dim barBlanc As Integer, barNoir As Integer, offBlanc As Integer, offNoir As Integer
            For point As Integer = 1 To 24
                Dim xgid = DamesXgid(depart.Position, point)
                etat(point) = (xgid.Item1, xgid.Item2)
            Next
            barBlanc = If(_blancEstClair, depart.Position.BarWhite, depart.Position.BarBlack)
            barNoir = If(_blancEstClair, depart.Position.BarBlack, depart.Position.BarWhite)
            offBlanc = If(_blancEstClair, depart.Position.OffWhite, depart.Position.OffBlack)
            offNoir = If(_blancEstClair, depart.Position.OffBlack, depart.Position.OffWhite)

            _etatPrecedent = etat
            _barrePrecedente = (barBlanc, barNoir)
            _sortiesPrecedentes = (offBlanc, offNoir)
            ' The current and saved references share the same dictionary instance here, while the
            ' bar and borne-off tuples are copied by value.
            _etatPrecedentSauvegarde = etat
            _barrePrecedenteSauvegarde = _barrePrecedente
            _sortiesPrecedentesSauvegarde = _sortiesPrecedentes
            ' No player counts as already processed, so the next detected move is taken as a fresh
            ' one.
            _dernierJoueurTraite = BackgammonTypes.PlayerColor.Aucun
            _dernierEtaitPremierCoup = False
        End If

        ' The clock restarts from the initial delay, not paused, and the display is refreshed
        ' after that.
        _delayRestant = _delayInitial
        _penduleEnPause = False
        AfficherBoutonPause()
        tmrClock.Start()
        AfficherDelai()
        UpdateClockHighlight()
        RefreshMatchUI()
        RefreshBoardUI()
        RefreshStatus(Traduction.Tr("frmMatch.etat.MatchDemarreDepuisXgidScore",
                                    "Match démarré depuis l'XGID — score {0}-{1}{2}, videau {3} ({4}){5} — à {6} de jouer (videau possible dès ce coup).",
                                    _match.Score1, _match.Score2,
                                    If(_matchLength > 0, " " & Traduction.Tr("frmMatch.etat.EnNPoints", "en {0}", _matchLength), ""),
                                    _match.CubeValue, _match.CubeOwner,
                                    If(_isCrawfordGame, ", " & Traduction.Tr("frmMatch.etat.PartieCrawford", "partie Crawford"), ""),
                                    NomJoueurCouleur(joueur)))
    End Sub

    ''' <summary>
    ''' Loads the XGID from the text box onto the board for display, then asks whether to start a
    ''' new match from it; a refusal leaves only the displayed position.
    ''' </summary>
    Private Sub ChargerXGID_Click(sender As Object, e As EventArgs) Handles ChargerXGIDToolStripMenuItem.Click
        Dim xgid As String = txtXGID.Text.Trim()

        ' 🔹 On récupère toutes les valeurs depuis le BoardManager
        Dim checkerCount As Integer = 0
        Dim onRoll As BackgammonTypes.PlayerColor = BackgammonTypes.PlayerColor.White
        Dim die1 As Integer = 0, die2 As Integer = 0, cubeValue As Integer = 0
        Dim sEnjeu As String = ""
        Dim point1 As Integer = 0, point2 As Integer = 0
        Dim crawford As Boolean = False
        Dim longueurMatch As Integer = 0

        Try
            ' 🔹 Mise à jour du plateau
            _boardManager.LoadFromXGID(txtXGID.Text, checkerCount, onRoll, die1, die2, cubeValue, sEnjeu, point1, point2, crawford, longueurMatch)
            boardPanel.CubeOwner = sEnjeu
            ' A cube value of 0 is shown as 1.
            boardPanel.CubeValue = If(cubeValue = 0, 1, cubeValue)
            ' The cube stays disabled while the position is only displayed.
            boardPanel.EnableDoublingCube(False)
            boardPanel.Dice1Value = die1
            boardPanel.Dice2Value = die2
            _currentPlayer = onRoll
            boardPanel.Invalidate()

            ' L'XGID peut aussi amorcer un nouveau match, confirmé par l'utilisateur.
            If MessageBox.Show(Traduction.Tr("frmMatch.msg.DemarrerDepuisXGID", "Démarrer un nouveau match à partir de cette position ?{0}{0}Le joueur au trait, le score, la longueur du match, le videau et la partie Crawford sont repris de l'XGID ; le joueur au trait peut doubler dès son premier coup.{0}{0}Non : la position est seulement affichée, comme avant.", vbCrLf),
                    Traduction.Tr("frmMatch.ChargerXGIDToolStripMenuItem", "Charger XGID"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim infosMatch As String = xgid
                ' The leading marker is removed before the colon-separated fields are counted.
                If infosMatch.StartsWith(MarqueXgid, StringComparison.OrdinalIgnoreCase) Then infosMatch = infosMatch.Substring(5)
                ' Une partie Crawford est codifiée au huitième champ de l'XGID ;
                ' le neuvième donne la longueur du match.
                Dim champsCrawford = infosMatch.Trim().Split(":"c)
                ' Crawford can only be switched on here, when field 8 holds "1" and field 9 gives
                ' a length above 0; it never clears a value set by LoadFromXGID.
                If champsCrawford.Length >= 9 Then
                    Dim longueur As Integer = 0
                    Integer.TryParse(champsCrawford(8).Trim(), longueur)
                    If longueur > 0 AndAlso champsCrawford(7).Trim() = "1" Then crawford = True
                End If
                Dim depart = New DepartXgid With {
                    .Texte = xgid,
                    .Position = _boardManager.CloneSnapshot(),
                    .Joueur = CType(If(onRoll = BackgammonTypes.PlayerColor.Black, 1, 0), BackgammonTypes.PlayerColor),
                    .Score1 = point1,
                    .Score2 = point2,
                    .Longueur = longueurMatch,
                    .Crawford = crawford,
                    .VideauValeur = If(cubeValue <= 0, 1, cubeValue),
                    .VideauProprietaire = If(String.IsNullOrEmpty(sEnjeu), "center", sEnjeu.ToLower()),
                    .InfosMatch = (infosMatch.Split(":"c).Length >= 9)}
                StartNewMatch(depart)
            End If
        Catch ex As Exception
            MessageBox.Show(Traduction.Tr("frmMatch.msg.ErreurChargementXGID", "Erreur lors du chargement de l'XGID : {0}", ex.Message),
                    Traduction.Tr("frmMatch.titre.Erreur", "Erreur"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the icon to the top bar once. The image comes from a resource, or from the executable's
    ''' icon as a fallback; without either, nothing is added. On any exception _iconeFemto stays
    ''' Nothing, so a later call can try again.
    ''' </summary>
    Private Sub AjouterIconeFemto()
        If _iconeFemto IsNot Nothing OrElse pnlTopDice Is Nothing Then Return

        Try
            _imageSourceIconeFemto = ImageDeRessource(RessourceIconeFemto)
            If _imageSourceIconeFemto Is Nothing Then
                ' Repli : icône de l'exécutable.
                Dim iconeExecutable = Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
                If iconeExecutable IsNot Nothing Then _imageSourceIconeFemto = iconeExecutable.ToBitmap()
            End If
            If _imageSourceIconeFemto Is Nothing Then Return

            _iconeFemto = New PictureBox With {
                .Name = "picIconeFemto",
                .BackColor = Color.Transparent,
                .SizeMode = PictureBoxSizeMode.CenterImage,
                .TabStop = False,
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left
            }

            _infobulleIconeFemto = New ToolTip()
            _infobulleIconeFemto.SetToolTip(_iconeFemto, "Femto " & My.Application.Info.Version.ToString())
            pnlTopDice.Controls.Add(_iconeFemto)
            _iconeFemto.BringToFront()
            PlacerIconeFemto()
            ' The icon is repositioned and resized each time the bar changes size.
            AddHandler pnlTopDice.SizeChanged, AddressOf IconeFemto_BarreChangeDeTaille
        Catch
            _iconeFemto = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' True only for the icon instance itself, and False for every control while no icon exists.
    ''' </summary>
    Private Function EstIconeFemto(c As Control) As Boolean
        Return _iconeFemto IsNot Nothing AndAlso c Is _iconeFemto
    End Function

    ''' <summary>
    ''' X coordinate just past the icon with an 8-pixel gap, or 0 when the icon is absent or hidden,
    ''' so content can be laid out after it.
    ''' </summary>
    Private Function BordDroitIconeFemto() As Integer
        If _iconeFemto Is Nothing OrElse Not _iconeFemto.Visible Then Return 0
        Return _iconeFemto.Right + 8
    End Function

    Private Sub IconeFemto_BarreChangeDeTaille(sender As Object, e As EventArgs)
        PlacerIconeFemto()
    End Sub

    ''' <summary>
    ''' Sizes the icon for the current DPI and centres it vertically at x = 6. Nothing happens while
    ''' the bar is 8 pixels high or less.
    ''' </summary>
    Private Sub PlacerIconeFemto()
        If _iconeFemto Is Nothing OrElse _imageSourceIconeFemto Is Nothing Then Return

        Dim hauteurDisponible As Integer = pnlTopDice.ClientSize.Height
        If hauteurDisponible <= 8 Then Return

        Dim echelle As Single = 1
        Try
            Using g As Graphics = CreateGraphics()
                ' Scale relative to 96 DPI: 144 DPI gives 1.5. If the graphics object cannot be
                ' created, the scale stays 1.
                echelle = g.DpiX / 96!
            End Using
        Catch
        End Try

        Dim tailleIcone = CInt(TailleIconeFemtoSousMenu * echelle)
        ' The size is clamped to the bar height minus 4 and then raised to at least 12, so 12 wins
        ' when the bar is 9 to 15 pixels high; with a 30-pixel bar, a scaled size of 40 becomes
        ' 26.
        tailleIcone = Math.Max(12, Math.Min(tailleIcone, hauteurDisponible - 4))
        ' The bitmap is rebuilt only when the size changes; the old one is disposed after the new
        ' one is set, because the control no longer refers to it.
        If _iconeFemto.Image Is Nothing OrElse _iconeFemto.Image.Width <> tailleIcone Then
            Dim ancienne = _iconeFemto.Image
            _iconeFemto.Image = ImageReduiteIconeFemto(_imageSourceIconeFemto, tailleIcone)
            ancienne?.Dispose()
        End If

        _iconeFemto.Size = New Size(tailleIcone, tailleIcone)
        _iconeFemto.Location = New Point(6, (hauteurDisponible - tailleIcone) \ 2)
    End Sub

    ''' <summary>
    ''' Draws the source into a transparent square of the given side, keeping its aspect ratio and
    ''' centring it. A 256×128 source into 24 uses factor 0.09375, giving 24×12 drawn at (0, 6). The
    ''' caller owns the returned bitmap.
    ''' </summary>
    Private Shared Function ImageReduiteIconeFemto(source As Image, cote As Integer) As Bitmap
        Dim image As New Bitmap(cote, cote, Imaging.PixelFormat.Format32bppPArgb)
        Using g As Graphics = Graphics.FromImage(image)
            g.Clear(Color.Transparent)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

            Dim facteur As Double = Math.Min(CDbl(cote) / source.Width, CDbl(cote) / source.Height)
            Dim largeur As Integer = Math.Max(1, CInt(source.Width * facteur))
            Dim hauteur As Integer = Math.Max(1, CInt(source.Height * facteur))
            Using attributes As New Imaging.ImageAttributes()
                ' TileFlipXY keeps the high-quality filter from blending transparent pixels into
                ' the image edges.
                attributes.SetWrapMode(Drawing2D.WrapMode.TileFlipXY)
                g.DrawImage(source,
                            New Rectangle((cote - largeur) \ 2, (cote - hauteur) \ 2, largeur, hauteur),
                            0, 0, source.Width, source.Height, GraphicsUnit.Pixel, attributes)
            End Using
        End Using
        Return image
    End Function

    ''' <summary>
    ''' Must be called before the clock is stopped for a bear-off ending, so that the snapshot
    ''' records whether the clock was running before that stop.
    ''' </summary>
    Private Sub PreparerFinParSortie()
        _prochaineFinParSortie = True
        _penduleAvantFinParSortie = tmrClock.Enabled
    End Sub

    ''' <summary>
    ''' Takes the snapshot of the game that just ended. The old snapshot is cleared first, so a
    ''' sandbox session, a missing match or any failure leaves no snapshot at all.
    ''' </summary>
    Private Sub MemoriserAvantFinDeManche(winner As BackgammonTypes.PlayerColor, points As Integer, typeVictoire As String)
        Dim finParSortie As Boolean = _prochaineFinParSortie
        ' For a bear-off ending, the state recorded by PreparerFinParSortie is used; otherwise the
        ' clock is read now.
        Dim penduleTournait As Boolean = If(finParSortie, _penduleAvantFinParSortie, tmrClock.Enabled)
        _prochaineFinParSortie = False
        _penduleAvantFinParSortie = False
        _instantaneFinManche = Nothing

        ' En bac à sable, aucune instantanée.
        If _match Is Nothing OrElse _bancEssaiActif Then Return

        Try
            ' Lists and reference dictionaries are copied so that later play cannot change them;
            ' snapshots, the board cube state and the last list row are held as given.
            Dim m As New InstantaneFinManche With {
                .DateMatch = _matchDate,
                .Manche = _match.CurrentGame,
                .Score1 = _match.Score1,
                .Score2 = _match.Score2,
                .LongueurEffective = _effectiveMatchLength,
                .ValeurVideau = _match.CubeValue,
                .ProprietaireVideau = _match.CubeOwner,
                .PartieCrawford = _isCrawfordGame,
                .CrawfordUtilise = _crawfordGameUsed,
                .Gagnant = winner,
                .Points = points,
                .TypeVictoire = If(typeVictoire, ""),
                .FinParSortie = finParSortie,
                .LignesMat = New List(Of String)(_gameLines),
                .LigneBlancEnAttente = _pendingWhiteLine,
                .NumeroTour = _turnNumber,
                .NombreLignesListe = lvMoves.Items.Count,
                .SnapshotAvantCoup = _snapshotAvantCoup,
                .PremierCoupXgidDeManche = _premierCoupXgidDeManche,
                .Plateau = If(_boardManager Is Nothing, Nothing, _boardManager.CloneSnapshot()),
                .EtatPrecedent = CopieEtatReference(_etatPrecedent),
                .BarrePrecedente = _barrePrecedente,
                .SortiesPrecedentes = _sortiesPrecedentes,
                .EtatPrecedentSauvegarde = CopieEtatReference(_etatPrecedentSauvegarde),
                .BarrePrecedenteSauvegarde = _barrePrecedenteSauvegarde,
                .SortiesPrecedentesSauvegarde = _sortiesPrecedentesSauvegarde,
                .EcartsPlateauLive = _ecartsPlateauLive,
                .EcartsPlateauLiveSauvegarde = _ecartsPlateauLiveSauvegarde,
                .DernierJoueurTraite = _dernierJoueurTraite,
                .DesDernierCoup = New List(Of (De As Integer, Xbie As Double, Ybie As Double))(_desDernierCoupEnregistre),
                .JoueurDernierCoup = _joueurDernierCoupEnregistre,
                .JoueurCourant = _moveManager.CurrentPlayer,
                .JoueurActif = _joueurActif,
                .PenduleTournait = penduleTournait,
                .PremierJetEnAttente = _firstRollPending,
                .PremierJetBlanc = _firstRollWhite,
                .PremierJetNoir = _firstRollBlack,
                .DesDisponibles = New List(Of Integer)(_diceAvailable),
                .AttenteDeuxiemeDe = _waitingForSecondDice,
                .JoueurApresPriseVideau = _joueurApresPriseVideau,
                .PresentationEcartee = _presentationEcarteeParDeplacement,
                .De1 = boardPanel.Dice1Value,
                .De2 = boardPanel.Dice2Value,
                .ProprietaireDes = boardPanel.DiceOwner,
                .Actif = boardPanel.ActivePlayer,
                .Trait = boardPanel.CurrentTurn,
                .Ouverture = boardPanel.OpeningRoll,
                .Videau = boardPanel.SauvegarderEtatVideau(),
                .SurfaceVideauReference = _surfaceVideauReference,
                .PlaceVideauReference = _placeVideauReference,
                .VideauBandePhoto = _videauBandePhoto,
                .PhotosNormalesVideauAbsent = _photosNormalesVideauAbsent,
                .CouleurVideauReference = _couleurVideauReference,
                .VideauRefTrouve = _videauRefTrouve,
                .VideauRefX = _videauRefX,
                .VideauRefY = _videauRefY}
            m.CoupsMemorises(1) = _coupsMemorises(1)
            m.CoupsMemorises(2) = _coupsMemorises(2)
            If lvMoves.Items.Count > 0 Then
                Dim derniere = lvMoves.Items(lvMoves.Items.Count - 1)
                ' The row is kept by reference, and its tag and sub-item texts are copied apart so
                ' the row's content at the end of the game can be put back.
                m.DerniereLigne = derniere
                m.DerniereLigneTag = derniere.Tag
                m.DerniereLigneTextes = New List(Of String)()
                For Each sousElement As System.Windows.Forms.ListViewItem.ListViewSubItem In derniere.SubItems
                    m.DerniereLigneTextes.Add(sousElement.Text)
                Next
            End If
            ' Published only once the snapshot is complete.
            _instantaneFinManche = m
        Catch
            _instantaneFinManche = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Records the last list row as the win row, with its index and the row count;
    ''' FinDeMancheModifiable later compares these to detect that rows were added or moved.
    ''' </summary>
    Private Sub NoterLigneWinsFinDeManche(matchTermine As Boolean)
        Dim m = _instantaneFinManche
        If m Is Nothing OrElse lvMoves.Items.Count = 0 Then Return

        m.MatchTermine = matchTermine
        m.LigneWins = lvMoves.Items(lvMoves.Items.Count - 1)
        m.IndexLigneWins = lvMoves.Items.Count - 1
        m.NombreLignesApresFin = lvMoves.Items.Count
    End Sub

    ''' <summary>
    ''' Marks the snapshot once the next game exists, and only when the match is not over and the
    ''' current game is exactly the next number.
    ''' </summary>
    Private Sub NoterDepartConformeApresFin()
        Dim m = _instantaneFinManche
        If m IsNot Nothing AndAlso Not m.MatchTermine AndAlso _match IsNot Nothing AndAlso
           _match.CurrentGame = m.Manche + 1 Then
            m.DepartConfirme = True
        End If
    End Sub

    ''' <summary>
    ''' The dictionary is copied shallowly, which is enough because its values are value tuples;
    ''' Nothing stays Nothing.
    ''' </summary>
    Private Shared Function CopieEtatReference(etat As Dictionary(Of Integer, (Blanc As Integer, Noir As Integer))) As Dictionary(Of Integer, (Blanc As Integer, Noir As Integer))
        If etat Is Nothing Then Return Nothing
        Return New Dictionary(Of Integer, (Blanc As Integer, Noir As Integer))(etat)
    End Function

    ''' <summary>
    ''' Decides whether the last finished game can still be corrected, and gives the reason when it
    ''' cannot. The snapshot must belong to this match, and its win row must still be in this list.
    ''' </summary>
    Private Function FinDeMancheModifiable(ByRef raison As String) As Boolean
        raison = ""
        Dim m = _instantaneFinManche
        If m Is Nothing OrElse _match Is Nothing OrElse m.DateMatch <> _matchDate OrElse m.LigneWins Is Nothing OrElse m.LigneWins.ListView IsNot lvMoves Then
            raison = Traduction.Tr("issueManche.refus.Aucune", "Seule la dernière manche terminée peut être modifiée, tant que la manche suivante n'a pas commencé.")
            Return False
        End If
        If Not _matchInitialized Then
            raison = Traduction.Tr("issueManche.refus.MatchArrete", "Le match a été arrêté : son issue se corrige dans l'éditeur du .mat.")
            Return False
        End If

        ' When the match is over, the game number and the row count must be unchanged since the
        ' end was noted.
        If m.MatchTermine Then
            If _match.CurrentGame <> m.Manche OrElse lvMoves.Items.Count <> m.NombreLignesApresFin Then
                raison = Traduction.Tr("issueManche.refus.Aucune", "Seule la dernière manche terminée peut être modifiée, tant que la manche suivante n'a pas commencé.")
                Return False
            End If
        ElseIf _match.CurrentGame <> m.Manche + 1 OrElse Not _firstRollPending OrElse _turnNumber > 0 OrElse
               lvMoves.Items.Count < m.NombreLignesApresFin OrElse m.LigneWins.Index <> m.IndexLigneWins Then
            raison = Traduction.Tr("issueManche.refus.MancheCommencee", "La manche {0} a déjà commencé : l'issue de la manche {1} se corrige dans l'éditeur du .mat en fin de match.", m.Manche + 1, m.Manche)
            Return False
        End If

        ' Transient states block the correction even within the allowed window.
        If _visionOperationInProgress Then
            raison = Traduction.Tr("issueManche.refus.AnalyseEnCours", "Analyse de photo en cours — réessayez dans un instant.")
            Return False
        End If
        If boardPanel.DoublingCubeProposed Then
            raison = Traduction.Tr("correctionCoup.etat.RepondezAbordPropositionVideauCours", "Répondez d'abord à la proposition de videau en cours.")
            Return False
        End If
        If CorrectionPositionEnCours Then
            raison = Traduction.Tr("correctionCoup.etat.TerminezAbordCorrectionPosition", "Terminez d'abord la correction de la position.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' True when the move is one of the two memorised moves in the snapshot of the current match,
    ''' compared by reference.
    ''' </summary>
    Private Function CoupDeLaMancheTerminee(coup As CoupMemorise) As Boolean
        Dim m = _instantaneFinManche
        If coup Is Nothing OrElse m Is Nothing OrElse _match Is Nothing OrElse
           m.DateMatch <> _matchDate Then Return False
        Return m.CoupsMemorises(1) Is coup OrElse m.CoupsMemorises(2) Is coup
    End Function

    ''' <summary>
    ''' The current game's moves always come first. The snapshot's moves are added only when they
    ''' come from this match and a different game, so after the match ends only one source is
    ''' returned. _match must not be Nothing.
    ''' </summary>
    Private Function SourcesCoupsMemorises() As List(Of (Coups As CoupMemorise(), Manche As Integer))
        Dim sources As New List(Of (Coups As CoupMemorise(), Manche As Integer)) From {
            (_coupsMemorises, _match.CurrentGame)}
        Dim m = _instantaneFinManche
        If m IsNot Nothing AndAlso m.DateMatch = _matchDate AndAlso m.Manche <> _match.CurrentGame Then
            sources.Add((m.CoupsMemorises, m.Manche))
        End If
        Return sources
    End Function

    ''' <summary>
    ''' Rebuilds the reference game state, from the snapshot when the finished game is asked for and
    ''' exists, otherwise from the live reference; Nothing when no reference is held.
    ''' </summary>
    Private Function EtatActuelPourCorrection(mancheTerminee As Boolean) As EtatJeu
        If mancheTerminee AndAlso _instantaneFinManche IsNot Nothing Then
            With _instantaneFinManche
                If .EtatPrecedent Is Nothing Then Return Nothing
                Return EtatJeuDepuisReference(.EtatPrecedent, .BarrePrecedente, .SortiesPrecedentes)
            End With
        End If
        If _etatPrecedent Is Nothing Then Return Nothing
        Return EtatJeuDepuisReference(_etatPrecedent, _barrePrecedente, _sortiesPrecedentes)
    End Function

    ''' <summary>
    ''' Returns True without asking when there is no editor window, it has been disposed, or its
    ''' text is unmodified; otherwise only a Yes answer allows the rewrite that discards the edits.
    ''' </summary>
    Private Function ConfirmerFermetureEditeurMat() As Boolean
        If _fenetreEditeurMat Is Nothing OrElse _fenetreEditeurMat.IsDisposed Then Return True
        If _editeurMat Is Nothing OrElse Not _editeurMat.Modified Then Return True
        Return MessageBox.Show(Me,
            Traduction.Tr("issueManche.msg.EditeurModifie", "L'éditeur du .mat contient des modifications non enregistrées : elles seront perdues, le .mat étant réécrit.{0}Continuer ?", vbCrLf),
            Traduction.Tr("issueManche.titre", "Issue de la manche"),
            MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes
    End Function

End Class
