' Writes the match transcript as a .mat text file and provides the tools around it. WriteGameFile
' first saves the companion XGID-move file and then rewrites the .mat: a tag header, the event
' name wrapped into lines, and each game line, with dice filled in for unknown moves. Before a
' move is recorded, its "before move" XGID is checked against the last position logged for the
' current game, or against a one-shot realigned position. The saved .mat can be reviewed in an
' editor window. OuvrirMatDansXG then opens the file in XG, first trying a remembered path, then a
' search, then asking the user.
Imports System.Buffers
Imports System.Drawing
Imports System.IO
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Femto.BackgammonTypes
Imports Femto.frmMatchBoardPanel

Partial Public Class frmMatch
    Inherits Form

    Private Const TaillePoliceEditeurMat As Single = 11.0F
    ''' <summary>
    ''' Opening of the Event tag, prefix of its continuation lines, and the closing token; the
    ''' closing token also ends every other header tag.
    ''' </summary>
    Private Const DebutLigneEvenementMat As String = "; [Event """
    Private Const DebutLigneSuiteEvenementMat As String = "; "
    Private Const FinElementEvenementMat As String = """]"

    ''' <summary>
    ''' Empty until the user finishes a resize in Normal state; from then on it replaces the size
    ''' measured from the text.
    ''' </summary>
    Private _tailleEditeurMatChoisie As Size
    Private _lblFichierMat As Label
    ''' <summary>
    ''' One-shot value: AvantCoupXgidApresRecalage reads it and clears it, so it affects at most one
    ''' recorded move.
    ''' </summary>
    Private _positionXgidRecalee As String
    ''' <summary>
    ''' Original lines already logged by LigneMatAvecDeuxDes, so a line rewritten on every save is
    ''' logged only the first time.
    ''' </summary>
    Private _lignesDeuxDesTracees As HashSet(Of String)


    ''' <summary>
    ''' Ramène l'interface à l'aplomb de la règle, uniquement pendant la
    ''' pré-validation de l'étape 1 : annule le clic-mémo et la surbrillance des
    ''' erreurs de la lecture caméra. N'agit pas hors de cette étape (saisie
    ''' directe des coups, déplacements manuels, etc.).
    ''' </summary>
    Private Sub AbandonnerControleDepartEnAttente()
        If boardPanel Is Nothing Then Return
        ' Returns early when no click revalidation, pending revalidation or error point is set, so
        ' idle calls neither clear nor repaint anything.
        If Not boardPanel.RevalidationSurClic AndAlso Not _revalidationDepartEnAttente AndAlso _pointsErreurDepart.Count = 0 Then Return

        boardPanel.RevalidationSurClic = False
        boardPanel.PointsErreurDepart = Nothing
        boardPanel.VideauErreurDepart = Nothing
        boardPanel.DesDepart = Nothing
        _pointsErreurDepart.Clear()
        _pointsCouleursInverseesDepart.Clear()

        ' The game alert and its cursor belong only to a pending revalidation, so they are cleared
        ' only in that case.
        If _revalidationDepartEnAttente Then
            _revalidationDepartEnAttente = False
            EffacerAlerteJeu()
            If _lblAlerteJeu IsNot Nothing Then _lblAlerteJeu.Cursor = Cursors.Default
        End If
        boardPanel.Invalidate()
    End Sub

    ''' <summary>
    ''' Walks _lignesXgidCoups backwards and finds the latest indented "after move" or cube line. It
    ''' then walks up past the indented lines to that block's unindented header. The position is
    ''' returned only when the header contains " — manche N — " for the current game. If an
    ''' unindented line from another game is met first, the result is "". This keeps a new game from
    ''' inheriting the last position of the previous one.
    ''' </summary>
    Private Function PositionApresDernierCoupXgidDeLaManche() As String
        If _match Is Nothing Then Return ""
        Dim enteteManche As String = String.Format(" — manche {0} — ", _match.CurrentGame)
        For i As Integer = _lignesXgidCoups.Count - 1 To 0 Step -1
            Dim ligne As String = _lignesXgidCoups(i)
            If ligne.StartsWith(PrefixeApresCoupXgid, StringComparison.Ordinal) OrElse ligne.StartsWith("    videau        : ", StringComparison.Ordinal) Then
                Dim j As Integer = i - 1
                While j >= 0 AndAlso _lignesXgidCoups(j).StartsWith("    ", StringComparison.Ordinal)
                    j -= 1
                End While
                If j < 0 OrElse Not _lignesXgidCoups(j).Contains(enteteManche) Then Return ""
                Return PositionDeXgid(ligne)
            End If
            If Not ligne.StartsWith("    ", StringComparison.Ordinal) AndAlso Not ligne.Contains(enteteManche) Then Return ""
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns the input unchanged except in one case. When the "before" position equals a fresh
    ''' starting position, and the expected position for this game is full length and differs, the
    ''' expected position is spliced in. Any exception also returns the input unchanged.
    ''' </summary>
    Private Function AvantCoupXgidVerifie(xgidAvant As String, joueur As PlayerColor, d1 As Integer, d2 As Integer) As String
        If String.IsNullOrEmpty(xgidAvant) Then Return xgidAvant
        Try
            Dim positionAttendue As String = PositionApresDernierCoupXgidDeLaManche()
            If positionAttendue.Length <> LongueurPositionXgid Then Return xgidAvant
            Dim positionAvant As String = PositionDeXgid(xgidAvant)
            If positionAvant = positionAttendue Then Return xgidAvant
            ' A separate board is used so that resetting it leaves the live board untouched. It
            ' copies CubeMaximum so the export matches the live settings, though only its position
            ' part is compared.
            Dim plateauDepart As New BoardManager With {.CubeMaximum = _boardManager.CubeMaximum}
            plateauDepart.ResetStartingPosition()
            Dim positionDepart As String = PositionDeXgid(plateauDepart.ExportXGID(joueur, d1, d2, _match.CubeValue, _match.CubeOwner, _match.Score1, _match.Score2, _isCrawfordGame, _matchLength))
            ' The position starts right after MarqueXgid, or at index 0 when the marker is absent.
            ' The length check that follows keeps Substring in range.
            Dim debut As Integer = xgidAvant.IndexOf(MarqueXgid, StringComparison.Ordinal)
            debut = If(debut < 0, 0, debut + MarqueXgid.Length)
            If positionAvant = positionDepart AndAlso xgidAvant.Length >= debut + LongueurPositionXgid Then
                Return xgidAvant.Substring(0, debut) & positionAttendue & xgidAvant.Substring(debut + LongueurPositionXgid)
            End If
        Catch ex As Exception
        End Try
        Return xgidAvant
    End Function

    Private Function AvantCoupXgidApresRecalage(xgidAvant As String) As String
        Dim positionRecalee As String = _positionXgidRecalee
        ' The field is cleared before any check, so even an early return uses up the remembered
        ' position.
        _positionXgidRecalee = ""
        If positionRecalee = "" OrElse String.IsNullOrEmpty(xgidAvant) Then Return xgidAvant
        Try
            If PositionDeXgid(xgidAvant) = positionRecalee Then Return xgidAvant
            Dim debut As Integer = xgidAvant.IndexOf(MarqueXgid, StringComparison.Ordinal)
            debut = If(debut < 0, 0, debut + MarqueXgid.Length)
            If xgidAvant.Length < debut + LongueurPositionXgid Then Return xgidAvant
            ' Only the position part is swapped; the prefix and the fields after the position are
            ' kept as they were.
            Return xgidAvant.Substring(0, debut) & positionRecalee & xgidAvant.Substring(debut + LongueurPositionXgid)
        Catch ex As Exception
            Return xgidAvant
        End Try
    End Function

    ''' <summary>Retient la position recalée, que reprend le XGID « avant le coup » du prochain
    ''' coup inscrit (AvantCoupXgidApresRecalage).</summary>
    Private Sub NoterPositionRecaleePourXgid(xgid As String)
        _positionXgidRecalee = PositionDeXgid(xgid)
    End Sub

    Private Sub EcrireFichierXgidCoups()
        If String.IsNullOrEmpty(_saveFileName) Then Return
        Try
            ' The companion file sits next to the .mat and uses its base name plus
            ' SuffixeFichierXgidCoups. Write errors are swallowed, so the .mat save that follows
            ' still runs.
            File.WriteAllLines(Path.Combine(Path.GetDirectoryName(_saveFileName), Path.GetFileNameWithoutExtension(_saveFileName) & SuffixeFichierXgidCoups), _lignesXgidCoups, Encoding.UTF8)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Text that starts with Doubles, Takes, Drops or Wins gets one extra leading space; any other
    ''' text is returned as is.
    ''' </summary>
    Private Function FileAnnounceText(text As String) As String
        Dim annonces As String() = {"Doubles", "Takes", "Drops", "Wins"}
        For Each annonce As String In annonces
            If text.StartsWith(annonce) Then Return " " & text
        Next
        Return text
    End Function

    ''' <summary>
    ''' Gives a die from 1 to 6 that depends only on the text and the rank. It computes a base-31
    ''' hash modulo 2147483647, seeded with VK_CONTROL + rang, and uses it to seed Random. The same
    ''' line therefore gets the same dice on every save. Because of the modulo, the hash stays below
    ''' Int32.MaxValue, so CInt fits.
    ''' </summary>
    Private Shared Function DeStable(texte As String, rang As Integer) As Integer
        Dim graine As Long = VK_CONTROL + rang
        For Each caractere As Char In texte
            graine = (graine * 31L + AscW(caractere)) Mod 2147483647L
        Next
        Return New Random(CInt(graine)).Next(1, 7)
    End Function

    ''' <summary>
    ''' Shortens a run of spaces by enTrop but keeps at least one space, so columns shift without
    ''' merging. For example, 5 spaces with enTrop 2 become 3, and with enTrop 6 they become 1. A
    ''' run of 0 or 1 space is returned unchanged.
    ''' </summary>
    Private Shared Function EspacesReduits(esp As String, enTrop As Integer) As String
        If esp.Length <= 1 Then Return esp
        Return New String(" "c, Math.Max(1, esp.Length - enTrop))
    End Function

    ''' <summary>
    ''' Ligne du .mat où chaque coup inconnu porte deux dés, comme XG les attend : « 5: ???? » reçoit
    ''' un second dé, « ???? » deux dés, tirés de façon stable du texte qui les précède (classe et) ;
    ''' les espaces qui suivent sont réduits pour garder les colonnes. Chaque ligne ainsi complétée
    ''' est notée une fois au journal.
    ''' </summary>
    Private Function LigneMatAvecDeuxDes(ligne As String) As String
        ' Lines without "????" need no dice, so they skip both regex passes.
        If String.IsNullOrEmpty(ligne) OrElse Not ligne.Contains("????") Then Return ligne
        Dim remplacement As New et With {.bwh = ligne}
        ' The one-die pattern runs on the original line, and the no-die pattern then runs on that
        ' result, so both kinds of unknown move in one line are handled.
        remplacement.bwi = MotifCoupInconnuUnDe.Replace(ligne, AddressOf remplacement.bwj)
        Dim resultat As String = MotifCoupInconnuSansDe.Replace(remplacement.bwi, AddressOf remplacement.bwk)
        ' HashSet.Add is False for a line already logged, so each changed line is logged once.
        If resultat <> ligne AndAlso _lignesDeuxDesTracees.Add(ligne) Then
            JournaliserEvenement(String.Format(".mat : dés tirés pour un coup inconnu « {0} » -> « {1} ».", ligne.Trim(), resultat.Trim()))
        End If
        Return resultat
    End Function

    ''' <summary>
    ''' Builds the Event tag lines, each at most 130 characters. Double quotes become single quotes
    ''' so they cannot close the tag early, whitespace runs collapse, and empty input becomes
    ''' "Match". A line breaks at the last space that fits and is cut hard when there is none. For
    ''' example, a single 200-character word gives 10+120 characters, then "; " plus the last 80
    ''' characters and the closing token.
    ''' </summary>
    Private Shared Function LignesEvenementMat(evenement As String) As List(Of String)
        Dim texte As String = If(evenement, "").Replace(""""c, "'"c)
        texte = Regex.Replace(texte, "\s+", " ").Trim()
        If texte = "" Then texte = "Match"
        Dim lignes As New List(Of String)()
        Dim reste As String = texte
        Dim debutLigne As String = DebutLigneEvenementMat
        Do
            Dim place As Integer = 130 - debutLigne.Length
            If reste.Length + FinElementEvenementMat.Length <= place Then
                lignes.Add(debutLigne & reste & FinElementEvenementMat)
                Return lignes
            End If
            Dim coupure As Integer = reste.LastIndexOf(" "c, Math.Min(place, reste.Length - 1))
            ' No usable space: the line is cut at the available width instead.
            If coupure <= 0 Then coupure = Math.Min(place, reste.Length)
            lignes.Add(debutLigne & reste.Substring(0, coupure).TrimEnd())
            reste = reste.Substring(coupure).TrimStart()
            debutLigne = DebutLigneSuiteEvenementMat
        Loop While reste <> ""
        ' Reached only when the remainder is exhausted by a cut. For example, a 120-character word
        ' fills the first line, so the closing token goes on its own continuation line.
        lignes.Add(debutLigne & FinElementEvenementMat)
        Return lignes
    End Function

    Private Sub WriteGameFile()
        If String.IsNullOrEmpty(_saveFileName) Then Return
        ' The companion XGID file is written before the .mat, and even when the .mat write then
        ' fails.
        EcrireFichierXgidCoups()
        Try
            ' False overwrites the whole file each time; Encoding.UTF8 writes a byte-order mark.
            Using ecrivain As New StreamWriter(_saveFileName, False, Encoding.UTF8)
                ecrivain.WriteLine("; [Site ""BackGammon Transcription en Live""]")
                For Each ligneEvenement As String In LignesEvenementMat(_tournamentName)
                    ecrivain.WriteLine(ligneEvenement)
                Next
                ecrivain.WriteLine("; [Blanc """ & _match.Player1 & FinElementEvenementMat)
                ecrivain.WriteLine("; [Noir """ & _match.Player2 & FinElementEvenementMat)
                ecrivain.WriteLine("; [Date du Match : """ & _matchDate.ToString("dd.MM.yyyy") & FinElementEvenementMat)
                ecrivain.WriteLine("; [Heure de début : """ & _matchDate.ToString("HH.mm") & FinElementEvenementMat)
                ecrivain.WriteLine("; [Transcripteur """ & _transcriptor & FinElementEvenementMat)
                ecrivain.WriteLine("; [Variation ""Backgammon""]")
                ecrivain.WriteLine("; [Type de match """ & frmNewMatch.NomTypeMatchFrancais(_typeMatch) & FinElementEvenementMat)
                ecrivain.WriteLine("; [Unrated ""Off""]")
                ecrivain.WriteLine("; [Crawford ""On""]")
                ecrivain.WriteLine("; [Limite Videau """ & If(_boardManager.CubeMaximum <= 0, "Sans videau", _boardManager.CubeMaximum.ToString()) & FinElementEvenementMat)
                ' Pendule at 0 or below writes "Sans pendule". Otherwise minutes and delay are
                ' written, the delay falling back to 12 when Delai is 0 or below, so Pendule 30
                ' and Delai 0 give "30mn / 12s".
                If _match.Pendule <= 0 Then
                    ecrivain.WriteLine("; [Horloge ""Sans pendule""]")
                Else
                    ecrivain.WriteLine("; [Horloge """ & If(_match.Pendule > 0, _match.Pendule, _matchLength * 2).ToString() & "mn / " & If(_match.Delai > 0, _match.Delai, 12).ToString() & "s""]")
                End If
                ecrivain.WriteLine()
                ecrivain.WriteLine(_matchLength.ToString() & " point match")
                ecrivain.WriteLine()
                ecrivain.WriteLine(" Game 1")
                ' The first player's label is padded to 40 characters so the second player's score
                ' starts in a fixed column.
                ecrivain.WriteLine(" " & (_match.Player1 & " : 0").PadRight(40) & _match.Player2 & " : 0")
                For Each ligneJeu As String In _gameLines
                    ecrivain.WriteLine(LigneMatAvecDeuxDes(ligneJeu))
                Next
            End Using
        Catch ex As Exception
            RefreshStatus(Traduction.Tr("frmMatch.etat.ErreurSauvegarde", "Erreur sauvegarde : {0}", ex.Message))
        End Try
        ' Archiving runs after both success and failure, once the writer is closed.
        ArchiverFichiersMatch()
    End Sub

    ''' <summary>
    ''' Points 0 and 25 are unchanged. For Black as current player, other points are mirrored, so
    ''' internal point 6 is shown as 19.
    ''' </summary>
    Private Function ToDisplay(internalPoint As Integer) As Integer
        If internalPoint = 25 OrElse internalPoint = 0 Then Return internalPoint
        If _moveManager.CurrentPlayer = PlayerColor.Black Then Return 25 - internalPoint
        Return internalPoint
    End Function

    Private Sub GenererXGID_Click(sender As Object, e As EventArgs) Handles GenererXGIDToolStripMenuItem.Click
        ' Uses the dice shown on the board panel; the XGID goes to both the clipboard and the text
        ' box.
        Dim xgid As String = boardPanel.BoardManager.ExportXGID(boardPanel.ActivePlayer, boardPanel.Dice1Value, boardPanel.Dice2Value, _match.CubeValue, _match.CubeOwner, _match.Score1, _match.Score2, _isCrawfordGame, _matchLength)
        Clipboard.SetText(xgid)
        txtXGID.Text = xgid
    End Sub

    Private Function CaptureCurrentXGID(nextToPlay As PlayerColor) As String
        ' Dice 0 and 0 record the position with no roll made yet.
        Return _boardManager.ExportXGID(nextToPlay, 0, 0, _match.CubeValue, _match.CubeOwner, _match.Score1, _match.Score2, _isCrawfordGame, _matchLength)
    End Function

    Private Sub AdjustMovesAndDebug()
        lvMoves.Height = boardPanel.Height
        lvMoves.Top = boardPanel.Top
    End Sub

    Private Sub InstallerEditeurMat(page As Control)
        ' Builds the editor only once: a non-null editor means this page, or a previous window,
        ' already has one.
        If _editeurMat IsNot Nothing Then Return
        Dim barre As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = True, .Padding = New Padding(2)}
        Dim btnEnregistrer As New Button With {.Text = Traduction.Tr("frmMatch.mat.Enregistrer", "Enregistrer"), .AutoSize = True}
        Dim btnRecharger As New Button With {.Text = Traduction.Tr("frmMatch.mat.Recharger", "Recharger"), .AutoSize = True}
        Dim btnEnregistrerOuvrirXG As New Button With {.Text = Traduction.Tr("frmMatch.mat.EnregistrerOuvrirXG", "Enregistrer et ouvrir dans XG"), .AutoSize = True}
        AddHandler btnEnregistrer.Click, AddressOf EnregistrerMatDepuisEditeur
        AddHandler btnRecharger.Click, AddressOf RechargerMatDansEditeur
        AddHandler btnEnregistrerOuvrirXG.Click, AddressOf EnregistrerEtOuvrirMatDansXG
        ' BoutonEnvoiMat may return Nothing, in which case the bar has no send button.
        Dim btnEnvoi As Button = BoutonEnvoiMat()
        _lblFichierMat = New Label With {.AutoSize = True, .Padding = New Padding(6, 8, 0, 0)}
        barre.Controls.AddRange(New Control() {btnEnregistrer, btnRecharger, btnEnregistrerOuvrirXG})
        If btnEnvoi IsNot Nothing Then barre.Controls.Add(btnEnvoi)
        barre.Controls.Add(_lblFichierMat)
        ' A fixed-width font with no word wrap keeps the .mat columns aligned as on disk.
        _editeurMat = New TextBox With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ScrollBars = ScrollBars.Both,
            .WordWrap = False,
            .AcceptsTab = True,
            .AcceptsReturn = True,
            .Font = New Font("Consolas", TaillePoliceEditeurMat),
            .HideSelection = False}
        page.SuspendLayout()
        ' WinForms docks controls in reverse order of addition. Adding the Fill editor before the
        ' Top bar lets the bar claim the top strip first, and the editor fills the rest.
        page.Controls.Add(_editeurMat)
        page.Controls.Add(barre)
        page.ResumeLayout(True)
    End Sub

    Private Sub ChargerMatDansEditeur(fichier As String)
        If _editeurMat Is Nothing OrElse String.IsNullOrEmpty(fichier) Then Return
        Try
            ' Converts CRLF to LF and then all LF to CRLF, so LF-only or mixed files show as
            ' separate lines. For example, "a\nb\r\nc" becomes "a\r\nb\r\nc".
            _editeurMat.Text = File.ReadAllText(fichier).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
            _editeurMat.SelectionStart = 0
            _editeurMat.ScrollToCaret()
            ' The edited path and its label change only after a successful read, so a failed load
            ' keeps the previous target.
            _fichierMatEdite = fichier
            _lblFichierMat.Text = Path.GetFileName(fichier)
        Catch ex As Exception
            MessageBox.Show(Traduction.Tr("frmMatch.msg.LectureMatImpossible", "Lecture du fichier .mat impossible : {0}", ex.Message), Traduction.Tr("frmMatch.titre.FichierMat", "Fichier .mat"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the text was written. With no editor or no target it returns False
    ''' without a message, and on a write error it shows a message box and returns False.
    ''' </summary>
    Private Function EnregistrerMatEdite(afficherMessage As Boolean) As Boolean
        If _editeurMat Is Nothing OrElse String.IsNullOrEmpty(_fichierMatEdite) Then Return False
        Try
            File.WriteAllText(_fichierMatEdite, _editeurMat.Text, New UTF8Encoding(True))
            JournaliserEvenement(String.Format("Éditeur du .mat : {0} enregistré.", Path.GetFileName(_fichierMatEdite)))
            ' Full paths are compared ignoring case. Only when the edited file is this match's own
            ' .mat are the XGID resync and archiving run.
            If Not String.IsNullOrEmpty(_saveFileName) AndAlso String.Equals(Path.GetFullPath(_fichierMatEdite), Path.GetFullPath(_saveFileName), StringComparison.OrdinalIgnoreCase) Then
                AccorderXgidSurMat("éditeur du .mat")
                ArchiverFichiersMatch()
            End If
            If afficherMessage Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.FichierMatEnregistre", "Fichier .mat enregistré : {0}", _fichierMatEdite))
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show(Traduction.Tr("frmMatch.msg.EnregistrementMatImpossible", "Enregistrement du fichier .mat impossible : {0}", ex.Message), Traduction.Tr("frmMatch.titre.FichierMat", "Fichier .mat"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    Private Sub EnregistrerMatDepuisEditeur(sender As Object, e As EventArgs)
        EnregistrerMatEdite(True)
    End Sub

    Private Sub RechargerMatDansEditeur(sender As Object, e As EventArgs)
        ' The file on disk replaces the text, unsaved edits included.
        ChargerMatDansEditeur(_fichierMatEdite)
    End Sub

    Private Sub EnregistrerEtOuvrirMatDansXG(sender As Object, e As EventArgs)
        ' XG opens the saved file only: a failed save opens nothing.
        If EnregistrerMatEdite(True) Then OuvrirMatDansXG()
    End Sub

    Private Sub AfficherFenetreEditeurMat(fichier As String)
        If _fenetreEditeurMat Is Nothing OrElse _fenetreEditeurMat.IsDisposed Then
            ' Clearing the editor lets InstallerEditeurMat build a fresh one in the new window;
            ' otherwise its guard would return at once.
            _editeurMat = Nothing
            Dim zone As Rectangle = Screen.FromControl(Me).WorkingArea
            _fenetreEditeurMat = New Form With {
                .Text = Traduction.Tr("frmMatch.titre.FichierMat", "Fichier .mat") & " — " & Path.GetFileName(fichier),
                .StartPosition = FormStartPosition.Manual,
                .ShowInTaskbar = True,
                .Size = New Size(CInt(zone.Width * 0.85), CInt(zone.Height * 0.85))}
            _fenetreEditeurMat.Location = New Point(zone.Left + (zone.Width - _fenetreEditeurMat.Width) \ 2, zone.Top + (zone.Height - _fenetreEditeurMat.Height) \ 2)
            AddHandler _fenetreEditeurMat.FormClosed, AddressOf FenetreEditeurMatFermee
            ' Only resizes in Normal state are remembered, so a maximized size is never reused.
            AddHandler _fenetreEditeurMat.ResizeEnd,
                Sub(expediteur As Object, args As EventArgs)
                    Dim fenetre As Form = TryCast(expediteur, Form)
                    If fenetre IsNot Nothing AndAlso fenetre.WindowState = FormWindowState.Normal Then
                        _tailleEditeurMatChoisie = fenetre.Size
                    End If
                End Sub
            InstallerEditeurMat(_fenetreEditeurMat)
            ' The file is loaded before sizing, because AjusterTailleFenetreEditeurMat measures
            ' the loaded lines.
            ChargerMatDansEditeur(fichier)
            AjusterTailleFenetreEditeurMat(zone)
        End If
        ' For a window that already exists, this reloads the file from disk and replaces the
        ' editor text.
        ChargerMatDansEditeur(fichier)
        _fenetreEditeurMat.Text = Traduction.Tr("frmMatch.titre.FichierMat", "Fichier .mat") & " — " & Path.GetFileName(fichier)
        ' Shown with this form as owner, so it stays above the match window.
        If Not _fenetreEditeurMat.Visible Then _fenetreEditeurMat.Show(Me)
        _fenetreEditeurMat.Activate()
        _editeurMat.Focus()
    End Sub

    Private Sub FenetreEditeurMatFermee(sender As Object, e As FormClosedEventArgs)
        ' A closed window is disposed: the next opening builds a new window and a new editor.
        _fenetreEditeurMat = Nothing
        _editeurMat = Nothing
    End Sub

    Private Sub AjusterTailleFenetreEditeurMat(zone As Rectangle)
        If _fenetreEditeurMat Is Nothing OrElse _editeurMat Is Nothing Then Return
        Dim taille As Size
        ' A size the user chose takes priority over the measured one.
        If Not _tailleEditeurMatChoisie.IsEmpty Then
            taille = _tailleEditeurMatChoisie
        Else
            Dim largeurTexte As Integer = 0
            Dim bordure, largeur As Integer
            For Each ligne As String In _editeurMat.Lines
                ' Tabs are measured as four spaces.
                largeurTexte = Math.Max(largeurTexte, TextRenderer.MeasureText(ligne.Replace(vbTab, "    "), _editeurMat.Font).Width)
            Next
            bordure = _fenetreEditeurMat.Width - _fenetreEditeurMat.ClientSize.Width
            largeur = largeurTexte + SystemInformation.VerticalScrollBarWidth + 40 + bordure
            ' The width is the widest line plus the scrollbar, 40 pixels of margin and the window
            ' border, kept between 600 and 85% of the work area. For example, 900 + 17 + 40 + 16 =
            ' 973, which stays as is on a 1920-wide area.
            largeur = Math.Max(600, Math.Min(CInt(zone.Width * 0.85), largeur))
            taille = New Size(largeur, CInt(zone.Height * 0.85))
        End If
        ' This final clamp keeps the window inside the work area even when 600 is wider than 85%
        ' of it, and the window is then centred.
        taille = New Size(Math.Min(taille.Width, zone.Width), Math.Min(taille.Height, zone.Height))
        _fenetreEditeurMat.Size = taille
        _fenetreEditeurMat.Location = New Point(zone.Left + (zone.Width - taille.Width) \ 2, zone.Top + (zone.Height - taille.Height) \ 2)
    End Sub

    Private Sub FinDeMatchFichierMat()
        ' When the saved .mat exists, the editor opens for review and the user moves on to XG from
        ' its button.
        If Not String.IsNullOrEmpty(_saveFileName) AndAlso File.Exists(_saveFileName) Then
            AfficherFenetreEditeurMat(Path.GetFullPath(_saveFileName))
            RefreshStatus(Traduction.Tr("frmMatch.etat.MatchTermineFichierMatEst", "Match terminé — le fichier .mat est ouvert dans l'éditeur : corrigez-le si besoin, puis « Enregistrer et ouvrir dans XG »."))
            Return
        End If
        ProposerEnvoiMat()
        OuvrirMatDansXG()
    End Sub

    Private Sub OuvrirMatDansXG()
        ' Tried in order: the remembered path, a search of the program folders, then a file
        ' dialog. Paths found by search or dialog are remembered, and a message gives the file
        ' path when all of them fail.
        If String.IsNullOrEmpty(_saveFileName) OrElse Not File.Exists(_saveFileName) Then Return
        Dim fichier As String = Path.GetFullPath(_saveFileName)
        Dim candidats As New List(Of String)()
        If _warpCalibration IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_warpCalibration.CheminExecutableXG) Then
            candidats.Add(_warpCalibration.CheminExecutableXG)
        End If
        If Not String.IsNullOrWhiteSpace("") Then
            candidats.Add("")
        End If
        For Each candidat As String In candidats
            ' A candidate is launched only if the file exists; the first launch that does not
            ' throw ends the search.
            If File.Exists(candidat) AndAlso LancerXG(candidat, fichier) Then Return
        Next
        Dim trouve As String = RechercherExecutableXG()
        If trouve IsNot Nothing AndAlso LancerXG(trouve, fichier) Then
            EnregistrerCheminXG(trouve)
            Return
        End If
        Using dialogue As New OpenFileDialog()
            dialogue.Title = "Où se trouve eXtreme Gammon ? (ouverture du match " & Path.GetFileName(fichier) & ")"
            dialogue.Filter = "Programme (*.exe)|*.exe"
            dialogue.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
            If dialogue.ShowDialog(Me) = DialogResult.OK AndAlso LancerXG(dialogue.FileName, fichier) Then
                EnregistrerCheminXG(dialogue.FileName)
                Return
            End If
        End Using
        MessageBox.Show(Traduction.Tr("frmMatch.msg.XGNonOuvert", "Le match n'a pas été ouvert dans eXtreme Gammon.{0}{0}Fichier du match :{0}{1}{0}{0}Ouvrez-le dans XG (Fichier > Importer), et indiquez le chemin d'XG dans la fenêtre Nouveau match (« eXtreme Gammon (XG) »).", vbCrLf, fichier), Traduction.Tr("frmMatch.titre.OuvertureXG", "Ouverture dans XG"), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub EnregistrerCheminXG(exe As String)
        ' Saves nothing when there is no calibration object or the path is unchanged
        ' (case-insensitive); save failures are ignored.
        If _warpCalibration Is Nothing OrElse String.Equals(_warpCalibration.CheminExecutableXG, exe, StringComparison.OrdinalIgnoreCase) Then Return
        Try
            _warpCalibration.CheminExecutableXG = exe
            _warpCalibration.AutoSaveCalibration()
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function LancerXG(exe As String, fichier As String) As Boolean
        Try
            ' The quotes keep a path with spaces as one argument; the working directory is the
            ' executable's folder.
            Process.Start(New ProcessStartInfo(exe) With {.Arguments = """" & fichier & """", .UseShellExecute = True, .WorkingDirectory = Path.GetDirectoryName(exe)})
            ' True only means Process.Start did not throw.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function RechercherExecutableXG() As String
        Dim racines As New List(Of String) From {Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)}
        ' Distinct removes the duplicate when both folder variables resolve to the same path.
        For Each racine As String In racines.Where(Function(r) Not String.IsNullOrEmpty(r) AndAlso Directory.Exists(r)).Distinct()
            Try
                For Each dossier As String In Directory.GetDirectories(racine)
                    Dim nom As String = Path.GetFileName(dossier)
                    ' Only folders whose name contains "Gammon" or starts with "GameSite" are
                    ' searched, at that level and one level of subfolders below; the first match
                    ' wins.
                    If nom.IndexOf("Gammon", StringComparison.OrdinalIgnoreCase) >= 0 OrElse nom.StartsWith("GameSite", StringComparison.OrdinalIgnoreCase) Then
                        Dim exe As String = ExecutableXGDans(dossier)
                        If exe IsNot Nothing Then Return exe
                        For Each sousDossier As String In Directory.GetDirectories(dossier)
                            exe = ExecutableXGDans(sousDossier)
                            If exe IsNot Nothing Then Return exe
                        Next
                    End If
                Next
            Catch ex As Exception
            End Try
        Next
        Return Nothing
    End Function

    Private Shared Function ExecutableXGDans(dossier As String) As String
        Try
            Dim fichiers As String() = Directory.GetFiles(dossier, "eXtremeGammon*.exe")
            ' When several files match eXtremeGammon*.exe, the first one returned by GetFiles is
            ' used.
            If fichiers.Length > 0 Then Return fichiers(0)
        Catch
        End Try
        Return Nothing
    End Function

End Class
