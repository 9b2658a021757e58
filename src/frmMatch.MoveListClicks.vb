Imports System.IO.Compression
Imports System.Linq
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Partial Public Class frmMatch
    Inherits Form

#Region "Déclarations des variables globales"
    Private _ouvertureRefuseePour As Integer

    ' Decor

#Region "ListeCoups"
    ' Private Const DilatationDifferenceReferenceLogo = 19, TailleIconeFemtoSousMenu = 32

#End Region
    ' ─── Variables UI ────────────────────────────────────────────────────

    ''' <summary>
    ''' Mémorise la manche pour laquelle le joueur a déjà répondu à la proposition de reprise des coups
    ''' douteux. Réinitialisée à 0 en changeant de manche.
    ''' </summary>
    Private _repriseDesDouteuxDemandeePour As Integer

    ''' <summary>
    ''' Mémorise le choix de l'utilisateur de corriger le 1er coup alors qu'il est déjà joué
    ''' </summary>
    Private _correctionOuvertureDemandee As Boolean

    ''' <summary>
    ''' Force l'affichage du meilleur coup lors de la prochaine analyse
    ''' </summary>
    Private _forcerMeilleurJeuProchaineAnalyse As Boolean

    ' ─── État de partie ──────────────────────────────────────────────────

    ' Premier lancer de dés

    ' ─── Enregistrement et rejeu de partie ───────────────────────────────
    ' Lignes de coups du tour courant (ex : {"(51)", "13/8", "6/4"})
    ' Toutes les lignes de la partie en cours (accumulation pour l'enregistrement fichier)
    ' Ligne blanche en attente de sa contrepartie noire

    ' ─── Pendule ─────────────────────────────────────────────────────────

    ' ─── État derniere manche

    ' ─── Inspection d'une position de la liste des coups ─────────────────
    Private _savedLiveXGID As String
    Private _savedCubeOwner As String
    Private _savedCubeValue As Integer
    Private _clockWasRunningBeforeInspection As Boolean
    Private _inspectedItemIndex As Integer
    Private _inspectedIsWhiteColumn As Boolean
    Private _savedDice1 As Integer
    Private _savedDice2 As Integer

    ' ─── Instance unique ─────────────────────────────────────────────────
    Private Const NomMutexFemto As String = "Local\Femto_InstanceUnique"
    Private _mutexFemto As Threading.Mutex
    Private _mutexFemtoPris As Boolean
    Private _secondFemto As Boolean
    ' Sous Mono, un mutex nommé ne vaut que dans son processus : l'instance unique y est un verrou
    ' flock (LOCK_EX | LOCK_NB) sur un fichier, que le système rend à la fin du processus. Comme le
    ' mutex, il est repris sans attente par le même processus (compté dans _prisesInstanceFemto).
    Private Declare Function flock Lib "libc" (fd As Integer, operation As Integer) As Integer
    Private Const VerrouExclusifSansAttente As Integer = 2 Or 4
    Private Shared _fichierInstanceFemto As IO.FileStream
    Private Shared _prisesInstanceFemto As Integer

    Private ReadOnly _aleaAbandon As Random
#End Region


    ''' <summary>
    ''' Ordering matters here. The deferred end of the previous game is closed and any pending undo
    ''' is abandoned first, so neither of them acts on the state this method resets below.
    ''' </summary>
    Private Sub InitNewGame()
        ' Termine la fin de manche différée éventuellement encore en attente
        FermerDiffereFinDeManche()

        ' abandonner l'annulation éventuellement en cours de la partie précédente
        AbandonnerAnnulationCoup("nouvelle manche")

        _turnNumber = 0
        ' Relâche l'état de notation retenu depuis la manche précédente
        ReinitialiserCorrectionNotation()
        _joueurApresPriseVideau = BackgammonTypes.PlayerColor.Aucun
        _presentationEcarteeParDeplacement = BackgammonTypes.PlayerColor.Aucun
        _snapshotAvantCoup = Nothing
        _premierCoupXgidDeManche = True
        _ouvertureCorrigeable = False
        _correctionOuvertureDemandee = False
        _ouvertureRefuseePour = 0
        _pendingWhiteLine = ""
        _currentTurnMoves.Clear()
        _currentTurnDice = ""
        ' Separator rows are added only from game 2 onward. They have five cells and no hidden
        ' XGID cells at indexes 6 and 7, so a click on them in ClicListeCoups stops at "no
        ' recorded position".
        If _match.CurrentGame > 1 Then
            Dim separateurItem_1 As New ListViewItem("")
            separateurItem_1.SubItems.Add("")
            separateurItem_1.SubItems.Add("")
            separateurItem_1.SubItems.Add("")
            separateurItem_1.SubItems.Add("")
            separateurItem_1.Tag = "separator"
            lvMoves.Items.Add(separateurItem_1)
            Dim separateurItem_2 As New ListViewItem("")
            separateurItem_2.SubItems.Add("")
            separateurItem_2.SubItems.Add("── Manche " & _match.CurrentGame.ToString() & " ──")
            separateurItem_2.SubItems.Add("")
            separateurItem_2.SubItems.Add("")
            separateurItem_2.Tag = "separator"
            separateurItem_2.BackColor = Color.LightSteelBlue
            separateurItem_2.ForeColor = Color.DarkBlue
            separateurItem_2.Font = New Font(lvMoves.Font, FontStyle.Bold)
            lvMoves.Items.Add(separateurItem_2)
            _gameLines.Add("")
            ' The game file gets a blank line, " Game N", then both scores, with the Player1 part
            ' padded to 40 characters. For example "P1 : 3" is padded to 40 characters and then
            ' followed by "P2 : 1".
            _gameLines.Add(" Game " & _match.CurrentGame.ToString())
            _gameLines.Add(" " & (_match.Player1 & " : " & _match.Score1.ToString()).PadRight(40) & _match.Player2 & " : " & _match.Score2.ToString())
        End If

        ' This is guarded because an empty list would make EnsureVisible receive -1.
        If lvMoves.Items.Count > 0 Then lvMoves.EnsureVisible(lvMoves.Items.Count - 1)

        ' The file is rewritten even for game 1, when nothing was added to _gameLines here.
        WriteGameFile()

    End Sub


    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' A second instance does not install the keyboard hook. OnFormClosed skips removing it for
        ' the same flag, so the two stay paired.
        If _secondFemto Then Return
        lvMoves.Visible = True
        boardPanel.Invalidate()
        InstallerCrochetClavier()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' A second instance never owned the mutex or the hook, so it skips all the release steps.
        If _secondFemto Then
            MyBase.OnFormClosed(e)
            Return
        End If

        Call DesactiverJugeDecor()
        Call RetirerCrochetClavier()
        Call RetirerTraceFichier()
        Call RendreInstanceUnique()
        MyBase.OnFormClosed(e)
    End Sub


    ''' <summary>Prend l'instance unique de Femto. Renvoie True si cette instance est seule en fonctionnement</summary>
    Private Function PrendreInstanceUnique() As Boolean
        Try
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                If _fichierInstanceFemto Is Nothing Then
                    Dim dossier As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Femto")
                    IO.Directory.CreateDirectory(dossier)
                    Dim fichier As New IO.FileStream(IO.Path.Combine(dossier, "InstanceUnique.verrou"), IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                    If flock(fichier.SafeFileHandle.DangerousGetHandle().ToInt32(), VerrouExclusifSansAttente) <> 0 Then
                        fichier.Dispose()
                        Return False
                    End If
                    _fichierInstanceFemto = fichier
                End If
                _prisesInstanceFemto += 1
                _mutexFemtoPris = True
                Return True
            End If
            ' On crée le mutex nommé et on tente d'en prendre la main sans attendre
            _mutexFemto = New Threading.Mutex(False, NomMutexFemto)
            Try
                ' A zero timeout makes this a non-blocking test. The result is False when another
                ' instance already owns the mutex.
                _mutexFemtoPris = _mutexFemto.WaitOne(0, False)
            Catch ex As Threading.AbandonedMutexException
                ' Femto s'était mal fermé précédemment, on prend la main
                _mutexFemtoPris = True
            End Try

            Return _mutexFemtoPris
        Catch ex As Exception
            ' En cas d'erreur technique exceptionnelle, on laisse Femto démarrer,
            ' on adopte une position sécuritaire en considérant qu'on est seul
            Return True
        End Try
    End Function

    Private Sub RendreInstanceUnique()
        Try
            If _mutexFemto IsNot Nothing Then
                ' ReleaseMutex throws if this thread does not own the mutex, hence the flag check.
                ' It must run on the thread that called WaitOne, which is the UI thread for both
                ' calls.
                If _mutexFemtoPris Then _mutexFemto.ReleaseMutex()
                _mutexFemto.Dispose()
            End If
            ' Fermer le fichier rend le verrou flock, à la dernière prise du processus.
            If _mutexFemtoPris AndAlso _fichierInstanceFemto IsNot Nothing Then
                _prisesInstanceFemto -= 1
                If _prisesInstanceFemto = 0 Then
                    _fichierInstanceFemto.Dispose()
                    _fichierInstanceFemto = Nothing
                End If
            End If

        Catch ex As Exception

        Finally
            ' Clearing the fields in Finally makes a second call a no-op.
            _mutexFemto = Nothing
            _mutexFemtoPris = False
        End Try
    End Sub

    ' ─── Méthodes UI ─────────────────────────────────────────────────────

    Private Sub RefreshMatchUI()
        If _match Is Nothing Then Return
        lblCurrentPlayer.Text = Traduction.Tr("frmMatch.joueurActuel", "Joueur : {0}", CurrentPlayerName())
        tslblCurrentPlayer.Text = Traduction.Tr("frmMatch.joueurActuel", "Joueur : {0}", CurrentPlayerName())
        ' Score2 is Black and Score1 is White, because Player1 plays White throughout this form.
        boardPanel.ScoreBlack = _match.Score2
        boardPanel.ScoreWhite = _match.Score1
        boardPanel.MatchLength = _match.MatchLength
        boardPanel.PartieCrawford = _isCrawfordGame
        boardPanel.Invalidate()
    End Sub

    Private Sub RefreshBoardUI()
        boardPanel.ModeAutomatique = _modeAutomatique
        boardPanel.Invalidate()
        ' Met à jour les sorties des deux joueurs et la mise en évidence de la pendule
        boardPanel.OffWhite = _boardManager.GetOffCount(BackgammonTypes.PlayerColor.White)
        boardPanel.OffBlack = _boardManager.GetOffCount(BackgammonTypes.PlayerColor.Black)
        UpdateClockHighlight()
    End Sub

    Private Sub RefreshStatus(message As String)
        If Not String.IsNullOrEmpty(message) Then

            ' Multi-line messages are collapsed onto one line for the label. For example "A" &
            ' vbCrLf & "  " & vbCrLf & "B " becomes "A — B". Lines that hold only blanks are
            ' dropped after trimming.
            Dim parts = message.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            Dim trimmed = parts.Select(Function(l) l.Trim())
            Dim nonVide = trimmed.Where(Function(l) l <> "")
            message = String.Join(" — ", nonVide)
        End If

        ' An empty or Nothing message is passed through unchanged and clears both labels.
        lblStatusMessage.Text = message
        ' Met à jour aussi l'étiquette de la barre d'état
        tslblStatusMessage.Text = message
    End Sub

    Private Sub RefreshDiceColors()
        ' Réinitialise l'apparence des PictureBox des dés
        Dim diePics = New PictureBox() {pbTopDie1, pbTopDie2, pbTopDie3, pbTopDie4, pbTopDie5, pbTopDie6}
        For Each pic As PictureBox In diePics
            pic.BackColor = Color.WhiteSmoke
            pic.BorderStyle = BorderStyle.FixedSingle
            pic.SizeMode = PictureBoxSizeMode.CenterImage
        Next
    End Sub

    ''' <summary>
    ''' Clic sur la liste des coups resté sans effet : affiche le cas échéant un message dans la barre d'état
    ''' </summary>
    ''' <param name="raison">Raison courte du refus</param>
    ''' <param name="messageBarre">Message affiché dans la barre d'état. Si vide, rien n'est affiché</param>
    Private Sub ClicListeCoupsSansEffet(raison As String, Optional messageBarre As String = "")
        ' When messageBarre is empty, the status bar keeps its current text.
        If messageBarre <> "" Then RefreshStatus(messageBarre)
    End Sub

    ''' <summary>
    ''' Clic sur la liste des coups.
    ''' L'utilisateur clique sur le coup de Blanc (colonne 2) ou de Noir (colonne 3) et voit la position
    ''' du plateau avant ce coup. Un second clic sur la même ligne revient à la position actuelle.
    ''' </summary>
    Private Sub lvMoves_MouseClick(sender As Object, e As MouseEventArgs) Handles lvMoves.MouseClick
        ' Filet de sécurité : une exception pendant la consultation est affichée dans la barre d'état
        ' et le programme continue.
        Try
            ClicListeCoups(e)
        Catch ex As Exception
            RefreshStatus(Traduction.Tr("frmMatch.etat.ConsultationErreur", "Consultation du coup impossible (erreur, détail dans la trace) : {0}", ex.Message))
        End Try
    End Sub

    Private Sub ClicListeCoups(e As MouseEventArgs)
        ' Clic droit sur la liste des coups : réservé au menu « Corriger ce coup… »
        If e.Button = MouseButtons.Right Then
            ' Right click is tested first so that opening the context menu never starts an
            ' inspection.
            ClicListeCoupsSansEffet("clic droit (menu « Corriger ce coup… »).")
            Return
        End If

        ' Une consultation XGID pendant la correction d'un coup mélangerait les deux affichages
        If CorrectionCoupEnCours Then
            ClicListeCoupsSansEffet("correction d'un coup en cours.",
                    Traduction.Tr("frmMatch.etat.ConsultationPendantCorrection", "Correction d'un coup en cours : terminez-la avant de consulter les coups."))
            Return
        End If

        Dim hitTestInfo = lvMoves.HitTest(e.Location)
        If hitTestInfo.Item Is Nothing Then
            ClicListeCoupsSansEffet("aucune ligne sous le clic.")
            Return
        End If

        Dim itemIndex = hitTestInfo.Item.Index

        ' Si le match est terminé et que la fenêtre de l'éditeur est ouverte et visible, on la réduit
        If _matchTermine AndAlso _fenetreEditeurMat IsNot Nothing AndAlso
                                                Not _fenetreEditeurMat.IsDisposed AndAlso
                                                _fenetreEditeurMat.Visible AndAlso
                                                _fenetreEditeurMat.WindowState <> FormWindowState.Minimized Then
            _fenetreEditeurMat.WindowState = FormWindowState.Minimized
        End If

        ' Second clic sur la même ligne (ou sur la dernière ligne) : retour à la position actuelle.
        If _inspecting Then
            ' This is checked before the column test, so any cell of the inspected row, or of the
            ' last row, returns to the live position.
            If itemIndex = _inspectedItemIndex OrElse itemIndex = lvMoves.Items.Count - 1 Then
                RestoreLivePosition()
                Return
            End If
        End If

        Dim subIndex = If(hitTestInfo.SubItem IsNot Nothing, hitTestInfo.Item.SubItems.IndexOf(hitTestInfo.SubItem), -1)
        Dim isWhiteColumn As Boolean
        If subIndex = 2 Then
            isWhiteColumn = True            ' colonne « Blanc » : voir la position avant ce coup
        ElseIf subIndex = 3 Then
            isWhiteColumn = False           ' colonne « Noir » : voir la position avant ce coup
        Else
            ClicListeCoupsSansEffet($"ligne {itemIndex + 1}, colonne {subIndex} (ni Blanc ni Noir).",
                                    Traduction.Tr("frmMatch.etat.ConsultationColonne", "Cliquez sur le coup de Blanc ou de Noir pour voir la position."))
            Return
        End If

        ' A deferred photo for this row gets the first chance to handle the click before the XGID
        ' cells are read.
        If InspecterPhotoDiffere(itemIndex, isWhiteColumn) Then Return

        ' Le XGID de la position avant le coup est enregistré dans une colonne cachée
        ' Pour Blanc, c'est SubItems(6), pour Noir, c'est SubItems(7)
        Dim posCol As Integer = If(isWhiteColumn, 6, 7)
        ' Rows without the hidden cells, such as separators, end here.
        If hitTestInfo.Item.SubItems.Count <= posCol OrElse String.IsNullOrEmpty(hitTestInfo.Item.SubItems(posCol).Text) Then
            ClicListeCoupsSansEffet($"ligne {itemIndex + 1}, colonne {If(isWhiteColumn, "Blanc", "Noir")} : aucune position enregistrée " &
                    $"({hitTestInfo.Item.SubItems.Count} cellule(s) sur la ligne).",
                    Traduction.Tr("frmMatch.etat.ConsultationSansPosition", "Pas de position enregistrée pour ce coup."))
            Return
        End If

        Dim savedXgid = hitTestInfo.Item.SubItems(posCol).Text
        ' Live state is captured only on entering inspection. Moving from one inspected row to
        ' another must not overwrite the saved live XGID, dice and cube with an inspected
        ' position.
        If Not _inspecting Then EntrerModeInspection()

        If Not LoadXGIDForInspection(savedXgid, $"ligne {itemIndex + 1}, colonne {If(isWhiteColumn, "Blanc", "Noir")}") Then
            RestoreLivePosition()
            ' This message replaces any status that RestoreLivePosition may have set.
            RefreshStatus(Traduction.Tr("frmMatch.etat.PositionCeCoupIllisibleXgid", "Position de ce coup illisible (XGID invalide, détail dans la trace) — retour à la position actuelle."))
            Return
        End If

        _inspectedItemIndex = itemIndex
        _inspectedIsWhiteColumn = isWhiteColumn
        RefreshStatus(Traduction.Tr("frmMatch.etat.InspectionCliquezNouveauSurCette", "Inspection — cliquez à nouveau sur cette ligne pour revenir à la position actuelle"))
    End Sub

    Private Sub EntrerModeInspection()
        ' Everything is captured before _inspecting is set and the board switches to inspection
        ' display, so what is saved is the live position.
        _savedLiveXGID = CaptureCurrentXGID(_moveManager.CurrentPlayer)
        _savedDice1 = boardPanel.Dice1Value
        _savedDice2 = boardPanel.Dice2Value
        _savedCubeOwner = boardPanel.CubeOwner
        _savedCubeValue = boardPanel.CubeValue
        ' The timer state is remembered so leaving inspection can restart the clock only if it was
        ' already running.
        _clockWasRunningBeforeInspection = tmrClock.Enabled
        tmrClock.Stop()
        _inspecting = True
        boardPanel.InspectionMode = True
    End Sub

    Private Sub NouveauMatch_Click(sender As Object, e As EventArgs) Handles NouveauMatchToolStripMenuItem.Click
        ' While inspecting, the board shows a past position and the live one exists only in the
        ' saved fields.
        If _inspecting Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.TerminezInspectionCoursAvantDemarrer", "Terminez l'inspection en cours avant de démarrer un nouveau match"))
            Return
        End If
        StartNewMatch(Nothing)
    End Sub

    Private Sub Quitter_Click(sender As Object, e As EventArgs) Handles QuitterToolStripMenuItem.Click
        ' Close() déclenche OnFormClosed qui libère les ressources
        Me.Close()
        ' Si la fenêtre est fermée, on quitte l'application
        If Me.IsDisposed Then System.Windows.Forms.Application.Exit()
    End Sub

    Private Sub btnNewTurn_Click(sender As Object, e As EventArgs)
        ValidateTurn()
    End Sub

    Private Sub btnRedo_Click(sender As Object, e As EventArgs)
        RefreshStatus(Traduction.Tr("frmMatch.etat.RedoDemande", "Redo demandé"))
    End Sub

    ' Appuyer sur la pendule du joueur dont ce n'est pas le tour réinitialise le délai
    ' du joueur actif, sans message ni bruit.
    ' Renvoie Vrai (handled) si le clic a pu être traité
    Private Function AppuiPenduleJoueurNonActif(sender As Object) As Boolean
        ' Pas de traitement si pas de match en cours
        If Not _matchInitialized OrElse _moveManager Is Nothing Then Return False
        ' Pas de traitement avant le premier lancer
        If _firstRollPending Then Return False

        ' Il faut que le contrôle cliqué soit une pendule (Blanc ou Noir)
        Dim joueurPendule = JoueurDePendule(TryCast(sender, Control))
        ' A False result leaves the click to the normal clock handling.
        If joueurPendule <> BackgammonTypes.PlayerColor.White AndAlso joueurPendule <> BackgammonTypes.PlayerColor.Black Then Return False

        ' Détermine le joueur dont c'est le tour
        Dim joueurActif = If(_modeAutomatique, _joueurActif, _moveManager.CurrentPlayer)
        ' Il faut que ce soit un tour réel (Blanc ou Noir)
        If joueurActif <> BackgammonTypes.PlayerColor.White AndAlso joueurActif <> BackgammonTypes.PlayerColor.Black Then Return False

        ' Un appui sur la pendule du joueur actif n'est pas traité ici
        If joueurPendule = joueurActif Then Return False

        pbResetDelay_Click(pbResetDelay, EventArgs.Empty)

        Return True
    End Function


    Private Sub btnAbandon_Click(sender As Object, e As EventArgs) Handles PbAbandon.Click, Label2.Click
        ' This state object carries the form and the clock state to ReprendrePartie, which runs
        ' whenever the resignation does not happen.
        Dim etatAbandon As New EventStates With {.Formulaire = Me}        ' Portée par le délégué

        ' Nothing happens, and no message is shown, when no match is initialized.
        If _matchInitialized Then
            Dim moveManager = _moveManager
            If moveManager Is Nothing Then Return

            If _firstRollPending Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.ImpossibleAbandonnerAvantPremierJet", "Impossible d'abandonner avant le premier jet de la manche"))
                Return
            End If

            If _visionOperationInProgress Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.AnalysePhotoCoursReessayezAbandon", "Analyse de photo en cours — réessayez l'abandon dans un instant"))
                Return
            End If

            ' Une proposition de videau en cours doit d'abord recevoir une réponse
            If boardPanel.DoublingCubeProposed Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.RepondezAbordPropositionVideauCours", "Répondez d'abord à la proposition de videau en cours"))
                Return
            End If

            ' Revenir sur la position actuelle avant l'abandon
            If _inspecting Then Call RestoreLivePosition()

            ' Arrêt de la pendule le temps de la demande de confirmation
            etatAbandon.PenduleEnMarche = tmrClock.Enabled
            tmrClock.Stop()

            ' Exécuté si l'abandon n'a pas lieu
            Dim SiClickRefus = New Action(AddressOf etatAbandon.ReprendrePartie)

            ' Détermine le joueur dont c'est le tour
            Dim couleurDonnant = If(_joueurActif = BackgammonTypes.PlayerColor.White OrElse _joueurActif = BackgammonTypes.PlayerColor.Black, _joueurActif, moveManager.CurrentPlayer)

            If couleurDonnant <> BackgammonTypes.PlayerColor.White AndAlso couleurDonnant <> BackgammonTypes.PlayerColor.Black Then
                SiClickRefus.Invoke()
                Exit Sub
            End If

            ' Déterminer le futur vainqueur (l'autre)
            Dim couleurGagnante As BackgammonTypes.PlayerColor = If(couleurDonnant = BackgammonTypes.PlayerColor.White, BackgammonTypes.PlayerColor.Black, BackgammonTypes.PlayerColor.White)

            ' Determine la nature de l'abandon
            Dim archive = False     ' Abandon du match entier si True

            Dim pointsVideau As Integer             ' Valeur de l'abandon en points de match
            Dim texteReprise As String              ' Motif de fin de manche
            Dim texteAbandon As String              ' Résumé de l'abandon affiché à la confirmation

            Dim natureAbandon_ As String = ""          ' Nature de l'abandon

            Dim pointsGagnes As Integer
            Dim pointsGagnes_ As (Integer, String)
            Dim pointsGagnesArchive As String           ' Nature affichée dans le résumé de fin de manche

            If archive Then

                Dim scoreGagnant = If(couleurGagnante = BackgammonTypes.PlayerColor.White, _match.Score1, _match.Score2)
                pointsGagnes = Math.Max(_matchLength - scoreGagnant, 1)

                texteReprise = Traduction.Tr("frmMatch.victoire.AbandonMatchPar", "abandon du match par {0}", NomJoueurAffiche(couleurDonnant))
                texteAbandon = Traduction.Tr("frmMatch.abandon.GagneLeMatch", "{0} gagne le match ({1} point(s)).", NomJoueurAffiche(couleurGagnante), pointsGagnes)

            Else

                pointsGagnes_ = ValeurFinDeManche(couleurGagnante)
                ' A cube value of 0 counts as 1. For example, a gammon (2) with the cube on 4
                ' gives 8 points.
                pointsGagnes = Math.Max(1, _match.CubeValue) * pointsGagnes_.Item1

                natureAbandon_ = If(pointsGagnes_.Item2 = "backgammon", "BACKGAMMON",
                                    If(pointsGagnes_.Item2 = "gammon", "GAMMON", "simple"))

                pointsGagnesArchive = If(natureAbandon_ = "simple", Traduction.Tr("frmMatch.abandon.Simple", "simple"), natureAbandon_)

                ' Motif vu du côté de celui qui abandonne
                texteReprise = Traduction.Tr("frmMatch.victoire.AbandonDe", "abandon de {0} — {1}", NomJoueurAffiche(couleurDonnant), pointsGagnesArchive)

                ' Conséquence pour celui qui gagne
                texteAbandon = Traduction.Tr("frmMatch.abandon.GagnePoints", "{0} gagne {1} point(s) : {2}", NomJoueurAffiche(couleurGagnante), pointsGagnes, pointsGagnesArchive) &
                                     If(_match.CubeValue > 1, " " & Traduction.Tr("frmMatch.abandon.FoisVideau", "x videau {0}", _match.CubeValue), "") & "."
            End If

            ' Demande à l'utilisateur de valider l'abandon de la manche
            If MessageBox.Show(Traduction.Tr("frmMatch.abandon.AbandonneLaManche", "{0} abandonne la manche", NomJoueurAffiche(couleurDonnant)) &
                               If(natureAbandon_ = "simple", " " & Traduction.Tr("frmMatch.abandon.PartieSimple", "(partie simple)."), $" ({natureAbandon_}).") & vbCrLf &
                               texteAbandon & vbCrLf & vbCrLf &
                               Traduction.Tr("frmMatch.abandon.ConfirmerOuReprendre", "OK : confirmer l'abandon (Entrée).{0}Annuler : reprendre la partie (Échap).", vbCrLf),
                               Traduction.Tr("frmMatch.abandon.Titre", "Abandon"), MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) <> DialogResult.OK Then

                SiClickRefus.Invoke()
                Return
            End If

            _penduleEnPause = False
            AfficherBoutonPause()

            _doubleurAutomatique = BackgammonTypes.PlayerColor.Aucun
            _coupRefusePourCouleur = 0
            _repriseDesDouteuxDemandeePour = 0
            _forcerMeilleurJeuProchaineAnalyse = False
            _notationAvantDernierCoup = Nothing
            EffacerAlerteJeu()

            ' Jet tiré au hasard pour compléter l'enregistrement du tour d'abandon
            Dim jet1 = _aleaAbandon.Next(1, 7)
            Dim jet2 = _aleaAbandon.Next(1, 7)
            Dim maxJet = Math.Max(jet1, jet2)
            Dim lowJet = Math.Min(jet1, jet2)
            Dim strDé1Dé2 As String = maxJet.ToString() & lowJet.ToString()

            ' The turn is recorded under the resigning player, so the current player is set before
            ' SaveTurn.
            Call moveManager.SetCurrentPlayer(couleurDonnant)     ' Le joueur actif est le joueur qui abandonne.
            _currentTurnDice = strDé1Dé2    ' Jet tiré par le programme, non joué
            _currentTurnMoves.Clear()
            ' "????" marks a turn with no move played. SaveTurn must run before EndGameWithWinner
            ' so this line is written before the game closes.
            _currentTurnMoves.Add("????") ' Aucun coup joué pour ce tour

            MarquerJetTireAuHasard()

            ' Traite l'abandon comme un tour, puis termine la manche
            SaveTurn()
            EndGameWithWinner(couleurGagnante, pointsGagnes, False, texteReprise)

        End If

    End Sub

    ''' <summary>État porté par le délégué de l'abandon : la pendule, arrêtée le temps de la
    ''' confirmation, repart si l'abandon n'a pas lieu et si elle tournait.</summary>
    Private NotInheritable Class EventStates
        Public Formulaire As frmMatch
        Public PenduleEnMarche As Boolean

        Public Sub ReprendrePartie()
            If PenduleEnMarche Then Formulaire.tmrClock.Start()
        End Sub
    End Class

    ''' <summary>Calcule la valeur d'une fin de manche pour @gagnant selon l'état du plateau, et sa nature</summary>
    ''' <param name="gagnant">Joueur qui gagne la manche</param>
    ''' <returns>Le nombre de points de la victoire et sa nature sous forme de chaîne de caractères</returns>
    Private Function ValeurFinDeManche(gagnant As BackgammonTypes.PlayerColor) As (Integer, String)
        Dim perdant As BackgammonTypes.PlayerColor = If(gagnant = BackgammonTypes.PlayerColor.White, BackgammonTypes.PlayerColor.Black, BackgammonTypes.PlayerColor.White)

        ' La photo est toujours consultée d'abord
        Dim valeur_ As (Integer, String) = (0, "")

        ' A value read from the photo takes precedence over the board model.
        If ValeurFinDeMancheDepuisPhoto(gagnant, valeur_) Then Return valeur_

        ' If the loser has borne off at least one checker, the game is single whatever else is on
        ' the board.
        If _boardManager.GetOffCount(perdant) > 0 Then Return (1, "simple")
        Dim perdantEnBarre = _boardManager.GetBarCount(perdant) > 0
        If gagnant = BackgammonTypes.PlayerColor.White Then
            ' When White wins, Black checkers on points 1 to 6 count like a checker on the bar and
            ' make the game a backgammon.
            For Each ptn In Enumerable.Range(1, 6)
                If _boardManager.GetPointCounts(ptn).BlackCount > 0 Then perdantEnBarre = True
            Next
        Else
            ' Enumerable.Range(19, 6) gives points 19 to 24, White's checkers there count for a
            ' Black win.
            For Each ptn In Enumerable.Range(19, 6)
                If _boardManager.GetPointCounts(ptn).WhiteCount > 0 Then perdantEnBarre = True
            Next
        End If
        If perdantEnBarre Then Return (3, "backgammon") Else Return (2, "gammon")
    End Function

    Private Sub AbandonAvecValidationAncien()
        If Not _matchInitialized OrElse _inspecting Then Exit Sub

        If _firstRollPending Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.ImpossibleProposerAbandonAvantPremier", "Impossible de proposer un abandon avant le premier jet"))
            Return
        End If

        If boardPanel.DoublingCubeProposed Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.RepondezAbordPropositionVideauCours", "Répondez d'abord à la proposition de videau en cours"))
            Return
        End If

        Dim joueurCourant = _moveManager.CurrentPlayer
        Dim nomJoueur = If(joueurCourant = BackgammonTypes.PlayerColor.White, _match.Player1, _match.Player2)
        Dim nomAdversaire = If(joueurCourant = BackgammonTypes.PlayerColor.White, _match.Player2, _match.Player1)

        ' Étape 1 : choix du type d'abandon
        Dim choixType As DialogResult = ChoixRetraitement(
        "Quel type d'abandon proposez-vous ?",
        "Proposition d'abandon",
        New Dictionary(Of String, DialogResult) From {
                {"Simple", DialogResult.Yes},
                {"Gammon", DialogResult.Retry},
                {"Backgammon", DialogResult.Ignore},
                {"Match", DialogResult.Abort},
                {"Annuler", DialogResult.Cancel}
            })

        If choixType = DialogResult.Cancel Then Exit Sub

        ' Détermine la nature de l'abandon et la valeur fixe correspondante
        Dim natureAbandon As String
        Dim valeurAbandon As Integer = 0
        Dim estMatchEntier As Boolean = False

        Select Case choixType
            ' Each accepted choice sets natureAbandon. Any other result returns without a
            ' resignation.
            Case DialogResult.Yes : natureAbandon = "Manche simple" : valeurAbandon = 1
            Case DialogResult.Retry : natureAbandon = "Gammon" : valeurAbandon = 2
            Case DialogResult.Ignore : natureAbandon = "Backgammon" : valeurAbandon = 3
            Case DialogResult.Abort : natureAbandon = "Match entier" : estMatchEntier = True
            Case Else : Return
        End Select

        ' Étape 2 : validation par l'adversaire
        Dim reponse As DialogResult = ChoixRetraitement(
        $"{nomJoueur} propose un abandon : {natureAbandon}. {nomAdversaire}, acceptez-vous ?",
        "Proposition d'abandon",
        New Dictionary(Of String, DialogResult) From {
                {"Accepter", DialogResult.Yes},
                {"Refuser", DialogResult.No}
            })

        If reponse <> DialogResult.Yes Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.AbandonRefusePartieContinue", "Abandon refusé — la partie continue"))
            Exit Sub
        End If

        ' Abandon accepté : on attribue la manche à l'adversaire
        tmrClock.Stop()

        Dim gagnant As BackgammonTypes.PlayerColor = If(joueurCourant = BackgammonTypes.PlayerColor.White, BackgammonTypes.PlayerColor.Black, BackgammonTypes.PlayerColor.White)

        ' Calcul des points gagnés
        Dim pointsGagnes As Integer
        If estMatchEntier Then
            Dim score = If(gagnant = BackgammonTypes.PlayerColor.White, _match.Score1, _match.Score2)
            ' The whole match gives whatever the winner still needs. For example, a 7-point match
            ' with a score of 5 gives 2, and a score already at or above the length gives 1.
            pointsGagnes = Math.Max(_matchLength - score, 1)
        Else
            pointsGagnes = valeurAbandon * _match.CubeValue
        End If

        ' Attribution d'un tour fictif (dés aléatoires) pour compléter l'enregistrement
        Dim rng As New Random()
        ' The dice are recorded in drawn order here, unlike btnAbandon_Click, which puts the
        ' higher die first.
        _currentTurnDice = rng.Next(1, 7).ToString() & rng.Next(1, 7).ToString()
        _currentTurnMoves.Clear()
        _currentTurnMoves.Add("????")    ' placeholder, pas de modification de position
        MarquerJetTireAuHasard()
        SaveTurn()

        EndGameWithWinner(gagnant, pointsGagnes, False,
                      If(estMatchEntier,
                         Traduction.Tr("frmMatch.victoire.AbandonMatch", "abandon du match"),
                         If(valeurAbandon = 3, Traduction.Tr("frmMatch.victoire.BackgammonAbandon", "backgammon (abandon)"),
                        If(valeurAbandon = 2, Traduction.Tr("frmMatch.victoire.GammonAbandon", "gammon (abandon)"),
                                    Traduction.Tr("frmMatch.victoire.AbandonSimple", "abandon simple")))))
    End Sub

    Private Sub btnTakeCube_Click(sender As Object, e As EventArgs)
        ' Change le propriétaire du videau et double sa valeur
        _match.CubeOwner = If(_moveManager IsNot Nothing AndAlso _moveManager.CurrentPlayer = BackgammonTypes.PlayerColor.Black, "black", "white")
        ' The value doubles on each take, for example 2 becomes 4.
        _match.CubeValue *= 2
        RefreshMatchUI()
        RefreshStatus(Traduction.Tr("frmMatch.etat.VideauPris", "Videau pris"))
    End Sub

    Private Sub btnDropCube_Click(sender As Object, e As EventArgs)
        RefreshStatus(Traduction.Tr("frmMatch.etat.VideauRefuse", "Videau refusé"))
    End Sub

    Private Sub BoardPanel_DiceClicked(sender As Object, e As EventArgs)

        ' Clic sur les dés pendant la correction d'un coup déjà joué : termine la correction.
        If CorrectionCoupEnCours Then
            CorrectionCoupValider()
            Return
        End If

        If ClicPlateauIgnore("Clic sur les dés") Then Return
        ' Cas 1 : les valeurs de dés sont affichées = premier clic, on les valide
        If _diceDisplayedNotValidated Then
            _diceDisplayedNotValidated = False
            UpdateDiceAvailable()
            ' The string is filled only if empty, so the opening roll written by
            ' DemarrerApresPremierJet is kept.
            If String.IsNullOrEmpty(_currentTurnDice) Then _currentTurnDice = boardPanel.Dice1Value.ToString() & boardPanel.Dice2Value.ToString()

            ' Vérifier si le joueur a des coups légaux avec ces dés
            If Not HasLegalMoves() Then
                ' Aucun coup possible : passer automatiquement le tour
                _currentTurnMoves.Add("Cannot Move")
                ' The blocked turn is saved before EndTurn so that it is recorded under the player
                ' who rolled.
                SaveTurn()
                _diceAvailable.Clear()
                boardPanel.Dice1Value = 0
                boardPanel.Dice2Value = 0
                _moveManager.EndTurn()
                boardPanel.CurrentTurn = _moveManager.CurrentPlayer
                boardPanel.ActivePlayer = _moveManager.CurrentPlayer
                _joueurActif = _moveManager.CurrentPlayer

                ' The next player starts with a full delay.
                _delayRestant = _delayInitial
                boardPanel.Invalidate()
                RefreshDiceColors()
                RefreshMatchUI()
                RefreshBoardUI()
                RefreshStatus(Traduction.Tr("frmMatch.etat.Joue", "{0} joue", CurrentPlayerName()))
                Exit Sub
            End If

            Exit Sub
        End If

        ' Cas 2 : dés déjà utilisés, on valide les coups et on passe le tour
        ' tant qu'aucun coup possible ne subsiste
        If _diceAvailable.Count > 0 AndAlso HasLegalMoves() Then
            RefreshStatus(Traduction.Tr("frmMatch.etat.IlResteDeplacementsPossiblesJouez", "Il reste des déplacements possibles — jouez tous vos dés"))
            Exit Sub
        End If
        ValidateTurn()

    End Sub

    Private Sub DemarrerApresPremierJet(Optional penduleDejaDemarree As Boolean = False)
        EffacerFinMancheZoneGauche()
        _diceDisplayedNotValidated = False
        _firstRollPending = False
        ' The higher opening die moves first. On equal values Black is chosen.
        Dim couleurGagnante = If(_firstRollWhite > _firstRollBlack, BackgammonTypes.PlayerColor.White, BackgammonTypes.PlayerColor.Black)
        _moveManager.StartNewGame(couleurGagnante)
        boardPanel.ActivePlayer = couleurGagnante
        ' The dice owner is set only in manual mode.
        If Not _modeAutomatique Then boardPanel.DiceOwner = couleurGagnante
        _joueurActif = couleurGagnante
        ' When the caller has already started the clock, its remaining delay is not reset here.
        If Not penduleDejaDemarree Then
            _delayRestant = _delayInitial
            tmrClock.Start()
        End If
        _penduleEnPause = False
        AfficherBoutonPause()
        boardPanel.OpeningRoll = False
        ' The cube is disabled during the Crawford game.
        boardPanel.EnableDoublingCube(Not _isCrawfordGame)
        boardPanel.PartieCrawford = _isCrawfordGame
        ' Initialiser les dés avec les valeurs du premier lancer
        _diceAvailable.Clear()
        _diceAvailable.Add(_firstRollWhite)
        _diceAvailable.Add(_firstRollBlack)
        ' White's die is written first, unsorted. White 3 and Black 5 give "35".
        _currentTurnDice = _firstRollWhite.ToString() & _firstRollBlack.ToString()
        _currentTurnMoves.Clear()
        ' The opening values are cleared once copied into the available dice.
        _firstRollWhite = 0
        _firstRollBlack = 0
        RefreshMatchUI()
        RefreshBoardUI()
    End Sub

    ' ─── Sous-routines communes aux deux modes (Manuel / Automatique) ─────────

    ''' <summary>Applique une position lue sur la photo au plateau</summary>
    ''' <param name="etat">État lu sur la photo : Fonce pour Noir, Clair pour Blanc</param>
    Private Sub AppliquerEtatAuPlateau(etat As EtatJeu)
        If etat Is Nothing OrElse _boardManager Is Nothing Then Return
        ' The position before the photo is kept so the move can be reverted.
        _snapshotAvantCoup = _boardManager.CloneSnapshot()
        For p = 1 To 24
            ' SetPointCount takes the Black count first and then the White count, matching Fonce
            ' (Black) and Clair (White).
            _boardManager.SetPointCount(p, etat.Fonce(p), etat.Clair(p))
        Next
        _boardManager.SetBarCount(BackgammonTypes.PlayerColor.White, etat.BarreClair)
        _boardManager.SetBarCount(BackgammonTypes.PlayerColor.Black, etat.BarreFoncee)
        _boardManager.SetOffCount(BackgammonTypes.PlayerColor.White, etat.SortiesClair)
        _boardManager.SetOffCount(BackgammonTypes.PlayerColor.Black, etat.SortiesFoncee)
        boardPanel.BoardManager = _boardManager
        RefreshBoardUI()
    End Sub

End Class
