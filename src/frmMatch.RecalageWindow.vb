' Provides a modal dialog for correcting one recorded move's dice, cube and player on roll, along
' with the types used by the board image analysis. The dialog asks its owner frmMatch for the move
' data and for a verdict on each dice choice, shows one button per candidate roll, and passes the
' chosen values back through its properties. The _chargement flag and _prochainDe are shared by
' the dialog's methods and keep programmatic combo changes from re-evaluating the dice. EtatJeu
' stores a position as per-point checker counts for two colours, numbered 1 and 2, and can play a
' die, compare itself with detected piles and build a key. TraceVersFichier writes trace output to
' one timestamped file per day.
Imports System.Globalization
Imports System.IO
Imports Femto.BackgammonTypes
Imports CvPoint = OpenCvSharp.Point
Imports CvRect = OpenCvSharp.Rect
Partial Public Class frmMatch
    Inherits Form

#Region "Fenêtre de récalage du plateau (frmMatch)"

    ''' <summary>
    ''' Fenêtre de récalage d'un coup : elle ne porte que sur les dés, le videau et le joueur au trait.
    ''' Elle n'applique rien elle-même : elle remplit les propriétés DeFort, DeFaible, VideauValeur,
    ''' VideauProprietaire et JoueurAuTrait.
    ''' </summary>
    Partial Private Class FenetreRecalage
        Inherits Form

        ''' <summary>
        ''' Owner form that supplies the move data, the localised texts, the dice verdicts and the
        ''' event log. This dialog never changes it directly.
        ''' </summary>
        Private ReadOnly _f As frmMatch
        ''' <summary>
        ''' Position passed to PreparerInfoCoupRecalage on each reload. The player on roll is the
        ''' only other input.
        ''' </summary>
        Private ReadOnly _etat As EtatJeu
        ''' <summary>
        ''' Rebuilt by every ChargerCoup. When it is Nothing or its Couleur is 0, there is no move
        ''' to correct, and the dice controls stay disabled.
        ''' </summary>
        Private _info As InfoCoupRecalage
        Private ReadOnly _lblCoup As Label
        Private ReadOnly _lblJets As Label
        ''' <summary>
        ''' Holds one button per candidate roll. It is emptied and refilled on each load.
        ''' </summary>
        Private ReadOnly _pnlJets As FlowLayoutPanel
        Private ReadOnly _lblAvis As Label
        ' Private _desInitiaux As (Integer, Integer)

        Private Sub ChargerCoup()
            ' The move depends on JoueurAuTrait, so changing the player on roll means calling this
            ' again.
            _info = _f.PreparerInfoCoupRecalage(_etat, JoueurAuTrait)
            ' ToList takes a snapshot, so removing controls does not disturb the enumeration. Each
            ' old button is disposed because it is discarded rather than reused.
            For Each c As Control In _pnlJets.Controls.Cast(Of Control)().ToList()
                _pnlJets.Controls.Remove(c)
                c.Dispose()
            Next
            Dim aDes As Boolean = _info IsNot Nothing AndAlso _info.Couleur <> 0
            _cbDe1.Enabled = aDes
            _cbDe2.Enabled = aDes
            _btnEffacer.Enabled = aDes
            If Not aDes Then
                _lblCoup.Text = _f.TexteFenetre(
                    "recalagePlateau.fenetre.SansCoup",
                    "Aucun coup à corriger (début de manche, ou dernier coup « ???? »).")
                _lblJets.Text = ""
                ChoisirDes(0, 0)
                Return
            End If
            _lblCoup.Text = _info.Libelle
            For Each jet As JeuCandidat In _info.Jets
                ' Buttons always show the higher die first, so 2-5 and 5-2 both read "5-2".
                Dim de1 As Integer = Math.Max(jet.De1, jet.De2)
                Dim de2 As Integer = Math.Min(jet.De1, jet.De2)
                Dim b As New Button()
                b.Text = String.Format("{0}-{1}", de1, de2)
                b.AutoSize = True
                b.Margin = New Padding(2)
                ' de1 and de2 are declared inside the loop, so each lambda captures its own pair.
                ' Clicking any button gives the roll that button shows.
                AddHandler b.Click, Sub() ChoisirDes(de1, de2)
                _pnlJets.Controls.Add(b)
            Next
            ' Les dés lus sur la photo, s'ils ne correspondent à aucun jet menant au plateau, sont
            ' proposés comme un jet en propre.
            Dim desLus As List(Of Integer) = _info.DesLus.Where(Function(v) v >= 1 AndAlso v <= 6).ToList()
            Dim messageDesLus As String = ""
            If desLus.Count >= 2 Then
                Dim de1 As Integer = Math.Max(desLus(0), desLus(1))
                Dim de2 As Integer = Math.Min(desLus(0), desLus(1))
                If Not _info.Jets.Any(Function(j) MemeJetDes(j.De1, j.De2, de1, de2)) Then
                    Dim bouton As New Button()
                    bouton.Text = _f.TexteFenetre(
                        "recalagePlateau.fenetre.BoutonDesLus",
                        "{0}-{1} (dés lus)",
                        de1.ToString(), de2.ToString())
                    bouton.AutoSize = True
                    bouton.Margin = New Padding(2)
                    bouton.ForeColor = Color.Firebrick
                    AddHandler bouton.Click, Sub() ChoisirDes(de1, de2)
                    _pnlJets.Controls.Add(bouton)
                    messageDesLus = " " & _f.TexteFenetre(
                        "recalagePlateau.fenetre.DesLusHorsPlateau",
                        "Dés lus sur la photo : {0}-{1}, mais aucun coup légal de ces dés ne mène à ce plateau (coup incomplet ou illégal ?).",
                        de1.ToString(), de2.ToString())
                End If
            End If
            ' Always computed, because it also supplies the default selection. The "proposed"
            ' sentence is added only when its third item is true and its first die is positive.
            Dim proposition As (Integer, Integer, Boolean) = _f.JetProposeRecalage(_info)
            Select Case _info.Jets.Count
                Case 0
                    _lblJets.Text = _f.TexteFenetre(
                        "recalagePlateau.fenetre.AucunJet",
                        "Aucun jet ne mène de la position d'avant le coup à ce plateau : corrigez les dames (« Revenir au plateau »), ou tapez les dés réels si le coup était illégal.")
                Case 1
                    _lblJets.Text = _f.TexteFenetre(
                        "recalagePlateau.fenetre.UnJet",
                        "Un seul jet mène à ce plateau :")
                Case Else
                    _lblJets.Text = _f.TexteFenetre(
                        "recalagePlateau.fenetre.PlusieursJets",
                        "{0} jets mènent à ce plateau : vérifiez les dés réels (clic sur un jet, ou deux chiffres au clavier).",
                        _info.Jets.Count.ToString()) &
                        If(proposition.Item3 AndAlso proposition.Item1 > 0, " " & _f.TexteFenetre(
                            "recalagePlateau.fenetre.Propose",
                            "Femto propose {0}-{1}, sans certitude.",
                            proposition.Item1.ToString(), proposition.Item2.ToString()), "")
            End Select
            ' The note about read dice is appended after any of the three count messages,
            ' including when no roll fits.
            _lblJets.Text &= messageDesLus
            ' Initial dice win only on the first load. A reload triggered by changing the player
            ' on roll falls back to the proposal.
            If _premierChargement AndAlso (_desInitiaux.Item1 >= 1 AndAlso _desInitiaux.Item2 >= 1) Then
                ' Au premier chargement, les dés initiaux connus sont proposés en premier lieu.
                ChoisirDes(_desInitiaux.Item1, _desInitiaux.Item2)
            Else
                ChoisirDes(proposition.Item1, proposition.Item2)
            End If
            ' Cleared here, so later reloads never reuse the initial dice.
            _premierChargement = False
        End Sub

        ''' <summary>
        ''' Each combo's index equals the die value, and index 0 means blank. Out-of-range values
        ''' such as 0 or 7 clear the combo.
        ''' </summary>
        Private Sub ChoisirDes(a As Integer, b As Integer)
            ' The previous value of _chargement is restored rather than reset. Called from
            ' ChargerCoup while Trait_Change holds the flag, this skips Actualiser, and
            ' Trait_Change then calls it once itself.
            Dim chargementAvant As Boolean = _chargement
            _chargement = True
            _cbDe1.SelectedIndex = If(a >= 1 AndAlso a <= 6, a, 0)
            _cbDe2.SelectedIndex = If(b >= 1 AndAlso b <= 6, b, 0)
            _chargement = chargementAvant
            ' The next digit typed starts a fresh pair on the first die.
            _prochainDe = 1
            If Not _chargement Then Actualiser()
        End Sub

        Private Sub Des_Changes(sender As Object, e As EventArgs)
            If _chargement Then Return
            Actualiser()
        End Sub

        ''' <summary>
        ''' Both dice are sent as higher then lower, or both as 0 when either combo is blank, so a
        ''' half-entered roll is judged as no roll. The verdict's first item is the message text,
        ''' and its second item chooses green or red.
        ''' </summary>
        Private Sub Actualiser()
            Dim a As Integer = Math.Max(0, _cbDe1.SelectedIndex)
            Dim b As Integer = Math.Max(0, _cbDe2.SelectedIndex)
            Dim avis = _f.AvisJetRecalage(_info,
                If((a = 0 OrElse b = 0), 0, Math.Max(a, b)),
                If((a = 0 OrElse b = 0), 0, Math.Min(a, b)))
            _lblAvis.Text = avis.Item1
            _lblAvis.ForeColor = If(avis.Item2, Color.DarkGreen, Color.Firebrick)
        End Sub

        ''' <summary>
        ''' A cube value of 1 can only sit in the centre, so both owner buttons are locked. Any
        ''' other value unchecks and disables the centre. For example, switching to 2 while the
        ''' centre was checked leaves no owner selected until the user picks one, which
        ''' Valider_Click requires.
        ''' </summary>
        Private Sub AppliquerReglesVideau()
            Dim vl As Integer = _valeursVideau(Math.Max(0, _cbVideau.SelectedIndex))
            If vl = 1 Then
                _rbCentre.Enabled = True
                _rbCentre.Checked = True
                _rbVideauBlanc.Enabled = False
                _rbVideauNoir.Enabled = False
            Else
                _rbVideauBlanc.Enabled = True
                _rbVideauNoir.Enabled = True
                If _rbCentre.Checked Then _rbCentre.Checked = False
                _rbCentre.Enabled = False
            End If
        End Sub

        Private Sub Trait_Change(sender As Object, e As EventArgs)
            If _chargement Then Return
            Dim b As RadioButton = TryCast(sender, RadioButton)
            ' Radio buttons raise this event for the button losing its check as well. Only the
            ' newly checked one goes on, so the move reloads once per change.
            If b Is Nothing OrElse Not b.Checked Then Return
            JoueurAuTrait = If(_rbTraitNoir.Checked, PlayerColor.Black, PlayerColor.White)
            ' Le joueur au trait conditionne le coup à corriger : on recharge donc le coup.
            _chargement = True
            ChargerCoup()
            _chargement = False
            Actualiser()
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            Dim d As Integer = ValeurTouche(e.KeyCode)
            Dim aDes As Boolean = _info IsNot Nothing AndAlso _info.Couleur <> 0
            ' Digits are taken only without modifiers and only when there is a move to correct.
            ' Otherwise the key goes to the base handler.
            If d > 0 AndAlso aDes AndAlso e.Modifiers = 0 Then
                ' Les touches numériques alimentent alternativement les deux dés : qui tape « 5 » puis
                ' « 1 » obtient ainsi 5-1.
                If _prochainDe = 1 Then
                    ' The first digit clears the second die under _chargement. The combo events
                    ' therefore do not judge a one-die roll, and Actualiser below judges the pair
                    ' as blank.
                    _chargement = True
                    _cbDe1.SelectedIndex = d
                    _cbDe2.SelectedIndex = 0
                    _chargement = False
                    _prochainDe = 2
                Else
                    ' The pair is complete after this digit. Typing "5" then "1" selects 5 and 1,
                    ' and a third digit starts over on the first die.
                    _cbDe2.SelectedIndex = d
                    _prochainDe = 1
                End If
                Actualiser()
                e.Handled = True
                e.SuppressKeyPress = True
                Return
            ElseIf e.KeyCode = Keys.Back AndAlso aDes Then
                ' Backspace clears both dice and resets entry to the first die.
                ChoisirDes(0, 0)
                e.Handled = True
                e.SuppressKeyPress = True
                Return
            End If
            MyBase.OnKeyDown(e)
        End Sub

        ''' <summary>
        ''' Maps the top-row and numeric-keypad digits 1 to 6 to their value. Every other key,
        ''' including 0 and 7 to 9, gives 0.
        ''' </summary>
        Private Shared Function ValeurTouche(touche As Keys) As Integer
            Select Case touche
                Case Keys.D1, Keys.NumPad1 : Return 1
                Case Keys.D2, Keys.NumPad2 : Return 2
                Case Keys.D3, Keys.NumPad3 : Return 3
                Case Keys.D4, Keys.NumPad4 : Return 4
                Case Keys.D5, Keys.NumPad5 : Return 5
                Case Keys.D6, Keys.NumPad6 : Return 6
                Case Else : Return 0
            End Select
        End Function

        Private Sub Valider_Click(sender As Object, e As EventArgs)
            ' The owner string is "center" only for a cube of 1. For a higher value, one owner
            ' must be checked, or the dialog stays open after the message.
            Dim v As Integer = _valeursVideau(Math.Max(0, _cbVideau.SelectedIndex))
            Dim base As String
            If v = 1 Then
                base = "center"
            ElseIf _rbVideauBlanc.Checked Then
                base = "white"
            ElseIf _rbVideauNoir.Checked Then
                base = "black"
            Else
                MessageBox.Show(Me, _f.TexteFenetre(
                    "recalagePlateau.fenetre.VideauSansJoueur",
                    "Un videau à {0} appartient à un joueur : choisissez lequel.",
                    v.ToString()),
                    Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim de1 As Integer = Math.Max(0, _cbDe1.SelectedIndex)
            Dim de2 As Integer = Math.Max(0, _cbDe2.SelectedIndex)
            ' Without a move to correct, any dice in the combos are ignored and 0-0 is returned.
            If _info Is Nothing OrElse _info.Couleur = 0 Then
                de1 = 0 : de2 = 0
            Else
                ' Exactly one blank die is refused. Two blank dice are accepted and returned as
                ' 0-0.
                If (de1 = 0) <> (de2 = 0) Then
                    MessageBox.Show(Me, _f.TexteFenetre(
                        "recalagePlateau.fenetre.UnSeulDe",
                        "Tapez les deux dés, ou effacez-les pour laisser Femto choisir."),
                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                ElseIf de1 > 0 Then
                    Dim avis = _f.AvisJetRecalage(_info, Math.Max(de1, de2), Math.Min(de1, de2))
                    ' Dice with no legal move to the board are still accepted, but they are logged
                    ' and flagged.
                    If Not avis.Item2 Then
                        ' Tels que les joueurs les rapportent, les dés ne mènent à aucun coup légal de
                        ' la position : on ne les refuse pas, mais l'absence de coup légal est
                        ' journalisée.
                        _f.JournaliserEvenement("Repartir de la position du plateau : dés " &
                            $"{Math.Max(de1, de2)}-{Math.Min(de1, de2)} donnés par les joueurs, " &
                            "aucun coup légal de ces dés ne mène au plateau — pris tels quels.")
                        DesGardesMalgreAvis = True
                    End If
                End If
            End If
            ' Des dés menant à un coup légal ne sont pas gardés malgré l'avis.
            If de1 > 0 AndAlso _f.AvisJetRecalage(_info, Math.Max(de1, de2), Math.Min(de1, de2)).Item2 Then
                DesGardesMalgreAvis = False
            End If
            ' Results are normalised to higher and lower die, whatever order the combos hold.
            DeFort = Math.Max(de1, de2)
            DeFaible = Math.Min(de1, de2)
            VideauValeur = v
            VideauProprietaire = base
            JoueurAuTrait = If(_rbTraitNoir.Checked, PlayerColor.Black, PlayerColor.White)
            ' Setting DialogResult is the only path that returns OK. Every refused case above
            ' returns before reaching it.
            DialogResult = DialogResult.OK
        End Sub

    End Class

#End Region

#Region "Analyses d'images pour récupérer le jeu de backgammon"

    ''' <summary>
    ''' Record for one move, holding the header index, move number, side, game, notation, and the
    ''' XGID strings before and after the move.
    ''' </summary>
    Private Class CoupDirectXgid
        Property IndexEntete As Integer
        Property Numero As Integer
        Property Blanc As Boolean
        Property Manche As Integer
        Property Notation As String
        Property XgidAvant As String
        Property XgidApres As String
    End Class

    ''' <summary>
    ''' Record for one turn, holding the game, number, side, both dice, and flags for no possible
    ''' move, random roll and illegal move.
    ''' </summary>
    Private Class TourStatistique
        Property Manche As Integer
        Property Numero As Integer
        Property Blanc As Boolean
        Property De1 As Integer
        Property De2 As Integer
        Property CannotMove As Boolean
        Property JetAuHasard As Boolean
        Property CoupIllegal As Boolean
    End Class

    ''' <summary>
    ''' Trace listener that appends to "Trace_yyyyMMdd.txt" in the given folder. It switches to a
    ''' new file when the day changes.
    ''' </summary>
    Private NotInheritable Class TraceVersFichier
        Inherits TraceListener

        Private ReadOnly _dossier As String
        ''' <summary>
        ''' Serialises Write and Dispose, because trace calls may come from several threads.
        ''' </summary>
        Private ReadOnly _verrou As New Object()
        Private _ecrivain As StreamWriter = Nothing
        Private _jour As String = ""
        ''' <summary>
        ''' Tracks whether the next character starts a line, which is where a timestamp is due. The
        ''' flag persists across calls, so a message split over several Write calls gets one
        ''' timestamp.
        ''' </summary>
        Private _debutDeLigne As Boolean = True

        Public Sub New(dossier As String)
            MyBase.New()
            _dossier = dossier
            ' Creating the folder is harmless when it already exists, and the first file is opened
            ' immediately.
            IO.Directory.CreateDirectory(_dossier)
            OuvrirPourAujourdhui()
        End Sub

        Public ReadOnly Property CheminActuel As String
            Get
                Return IO.Path.Combine(_dossier, "Trace_" & _jour & ".txt")
            End Get
        End Property

        Private Sub OuvrirPourAujourdhui()
            Dim jourActuel As String = Date.Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            ' Reopens only on a new day or when no writer exists. This check runs on every Write.
            If jourActuel <> _jour OrElse _ecrivain Is Nothing Then
                If _ecrivain IsNot Nothing Then _ecrivain.Dispose()
                _jour = jourActuel
                ' Append keeps earlier traces from the same day. ReadWrite sharing lets other
                ' processes open the file while it is being written.
                Dim flux As New IO.FileStream(CheminActuel, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
                ' UTF-8 without a byte order mark. AutoFlush writes each call to disk, so a crash
                ' loses no trace.
                _ecrivain = New StreamWriter(flux, New System.Text.UTF8Encoding(False)) With {
                    .AutoFlush = True
                }
                _debutDeLigne = True
            End If
        End Sub

        Public Overrides Sub Write(message As String)
            If message Is Nothing Then Exit Sub
            SyncLock _verrou
                Try
                    OuvrirPourAujourdhui()
                    ' CRLF is first reduced to LF, so both line endings split the same way. For
                    ' example, "a" & vbLf & "b" is written as a timestamp, a tab and "a", then
                    ' CRLF, then a timestamp, a tab and "b".
                    Dim lignes As String() = message.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                    For i As Integer = 0 To lignes.Length - 1
                        If i > 0 Then
                            _ecrivain.Write(vbCrLf)
                            _debutDeLigne = True
                        End If
                        ' Empty pieces write nothing. A trailing LF therefore ends the line
                        ' without writing a timestamp, and the next Write supplies one.
                        If lignes(i).Length = 0 Then Continue For
                        If _debutDeLigne Then
                            _ecrivain.Write(Date.Now.ToString("HH:mm:ss:fff", CultureInfo.InvariantCulture) & vbTab)
                            _debutDeLigne = False
                        End If
                        _ecrivain.Write(lignes(i))
                    Next
                Catch
                    ' Une trace ne doit jamais compromettre l'exécution de l'application
                End Try
            End SyncLock
        End Sub

        Public Overrides Sub WriteLine(message As String)
            ' A line is just the message followed by LF, so it passes through the same splitting
            ' and timestamping as Write.
            Write(message & vbLf)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ' The lock keeps the writer from being disposed in the middle of a concurrent
                ' Write.
                SyncLock _verrou
                    If _ecrivain IsNot Nothing Then
                        _ecrivain.Dispose()
                        _ecrivain = Nothing
                    End If
                End SyncLock
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

    ''' <summary>
    ''' Bounding box, centre, area and size of one die found in an image.
    ''' </summary>
    Private Class DiceDetectionResult
        Property Bounds As CvRect
        Property Center As CvPoint
        Property Area As Double
        Property Width As Double
        Property Height As Double
    End Class

    ''' <summary>
    ''' Image area of one checker slot, identified by point number and slot number.
    ''' </summary>
    Private Class OccupiedSlotRegion
        Property PointNumber As Integer
        Property SlotNumber As Integer
        Property Bounds As CvRect
    End Class

    ''' <summary>
    ''' Indices 1 to 24 hold the checker count of each colour per point, and index 0 is unused.
    ''' Colour 1 selects the Clair fields, and any other value selects the Fonce fields.
    ''' </summary>
    Private Class EtatJeu
        Public Clair(24) As Integer
        Public Fonce(24) As Integer
        Public BarreClair As Integer
        Public BarreFoncee As Integer
        Public SortiesClair As Integer
        Public SortiesFoncee As Integer

        Public Function Cloner() As EtatJeu
            Dim e As New EtatJeu()
            ' The arrays are copied element by element, so changes to the clone do not affect this
            ' state.
            Array.Copy(Clair, e.Clair, Clair.Length)
            Array.Copy(Fonce, e.Fonce, Fonce.Length)
            e.BarreClair = BarreClair
            e.BarreFoncee = BarreFoncee
            e.SortiesClair = SortiesClair
            e.SortiesFoncee = SortiesFoncee
            Return e
        End Function

        Public Function Dames(couleur As Integer) As Integer()
            Return If(couleur = 1, Clair, Fonce)
        End Function

        Public Function Barre(couleur As Integer) As Integer
            Return If(couleur = 1, BarreClair, BarreFoncee)
        End Function

        Public Sub AjouterBarre(couleur As Integer, delta As Integer)
            If couleur = 1 Then
                BarreClair += delta
            Else
                BarreFoncee += delta
            End If
        End Sub

        Public Function Sorties(couleur As Integer) As Integer
            Return If(couleur = 1, SortiesClair, SortiesFoncee)
        End Function

        Public Sub AjouterSorties(couleur As Integer, delta As Integer)
            If couleur = 1 Then
                SortiesClair += delta
            Else
                SortiesFoncee += delta
            End If
        End Sub

        ''' <summary>
        ''' Sums the bar, the borne-off checkers and the 24 points for one colour.
        ''' </summary>
        Public Function Total(couleur As Integer) As Integer
            Dim t As Integer = Barre(couleur) + Sorties(couleur)
            Dim d() As Integer = Dames(couleur)
            For i As Integer = 1 To 24
                t += d(i)
            Next
            Return t
        End Function

        ''' <summary>Clé canonique de l'état.</summary>
        Public Function Cle() As String
            ' Every count is written, so two states give the same key only when all their counts
            ' match. A start might read "0,2;0,0;…" followed by the bar pair and the borne-off
            ' pair.
            Dim sb As New System.Text.StringBuilder(160)
            For i As Integer = 1 To 24
                sb.Append(Clair(i)).Append(","c).Append(Fonce(i)).Append(";"c)
            Next
            sb.Append(BarreClair).Append(","c).Append(BarreFoncee).Append(";"c)
            sb.Append(SortiesClair).Append(","c).Append(SortiesFoncee)
            Return sb.ToString()
        End Function

        ''' <summary>Vrai si une dame de la couleur peut jouer le dé vers une flèche libre (moins de
        ''' deux dames adverses) : dans son sens de jeu, ou à l'envers (sens) quand enArriere.</summary>
        Public Function PeutBougerDe(enArriere As Boolean, de As Integer, couleur As Integer, adverse As Integer, sens As Integer) As Boolean
            Return SourceBougerDe(enArriere, de, couleur, adverse, sens) > 0
        End Function

        ''' <summary>Joue le dé sur cet état avec la dame la plus en arrière qui le peut (prise d'une
        ''' dame adverse seule comprise) et renvoie le coup, p. ex. « 13/8 » ou, à l'envers, « 8/13* ».
        ''' "" si aucune dame ne le peut.</summary>
        Public Function BougerDe(enArriere As Boolean, de As Integer, couleur As Integer, sens As Integer) As String
            ' The two colours are numbered 1 and 2, so the opponent of 1 is 2 and the opponent of
            ' 2 is 1.
            Dim adverse As Integer = 3 - couleur
            Dim source As Integer = SourceBougerDe(enArriere, de, couleur, adverse, sens)
            If source = 0 Then Return ""
            ' The step is the same one SourceBougerDe tested, so the destination is always on
            ' points 1 to 24. Bearing off is never produced here.
            Dim destination As Integer = source + If(enArriere, sens, -sens) * de
            ' Only a single opposing checker is hit, since the source search already rejected
            ' points holding two or more.
            Dim prise As Boolean = Dames(adverse)(destination) = 1
            If prise Then
                Dames(adverse)(destination) = 0
                AjouterBarre(adverse, 1)
            End If
            Dames(couleur)(source) -= 1
            Dames(couleur)(destination) += 1
            ' Points are shown in the player's numbering through PointJoueurZone, and a hit adds
            ' "*".
            Return $"{PointJoueurZone(couleur, source)}/{PointJoueurZone(couleur, destination)}{If(prise, "*", "")}"
        End Function

        ' Flèche de départ du dé : la plus en arrière dans le sens de jeu de la couleur (sens est le
        ' sens contraire), 0 si aucune.
        Private Function SourceBougerDe(enArriere As Boolean, de As Integer, couleur As Integer, adverse As Integer, sens As Integer) As Integer
            ' Playing forward moves against sens, and enArriere moves with it. For example, with
            ' sens = 1 and die 5, a checker on 13 goes to 8.
            Dim pas As Integer = If(enArriere, sens, -sens) * de
            For i As Integer = 0 To 23
                ' When sens is positive the scan runs from 24 down to 1, otherwise from 1 up to
                ' 24. The first point that has an own checker and an open destination is chosen.
                Dim source As Integer = If(sens > 0, 24 - i, i + 1)
                Dim destination As Integer = source + pas
                If Dames(couleur)(source) > 0 AndAlso destination >= 1 AndAlso destination <= 24 AndAlso Dames(adverse)(destination) < 2 Then Return source
            Next
            Return 0
        End Function

        ''' <summary>Flèches (numéros du joueur) où la pile de la couleur, telle que la caméra la voit
        ''' (5 dames au plus), diffère des dames vues de cette couleur : « 8:3/2 » pour 3 attendues et
        ''' 2 vues, séparées par des espaces.</summary>
        Public Function Fleches(couleur As Integer, detecteClair() As Integer, detecteFonce() As Integer, inconnus() As Integer, masqueInconnus() As Integer) As String
            Dim detecte() As Integer = If(couleur = 1, detecteClair, detecteFonce)
            Dim ecarts As New List(Of String)
            For p As Integer = 1 To 24
                ' Expected counts are capped at 5, so a pile of 7 is compared as 5.
                Dim attendu As Integer = Math.Min(5, Dames(couleur)(p))
                Dim vu As Integer = DamesVues(p, attendu, detecte, inconnus, masqueInconnus)
                ' Each mismatch reads as point, expected and seen, for example "8:3/2". The result
                ' is an empty string when every point matches.
                If vu <> attendu Then ecarts.Add($"{PointJoueurZone(couleur, p)}:{attendu}/{vu}")
            Next
            Return String.Join(" ", ecarts)
        End Function

        ''' <summary>Sorties de la couleur dans cet état, et dames de ses piles que la photo ne montre
        ''' pas : « sorties 2 (non vues 1) ».</summary>
        Public Function StringSorties(couleur As Integer, detecteClair() As Integer, detecteFonce() As Integer, inconnus() As Integer, masque() As Integer) As String
            Dim detecte() As Integer = If(couleur = 1, detecteClair, detecteFonce)
            Dim nonVues As Integer = 0
            For p As Integer = 1 To 24
                Dim attendu As Integer = Math.Min(5, Dames(couleur)(p))
                ' Counts only missing checkers, never extra ones. With 3 expected and 1 seen, 2
                ' are added.
                nonVues += Math.Max(0, attendu - DamesVues(p, attendu, detecte, inconnus, masque))
            Next
            Return $"sorties {Sorties(couleur)} (non vues {nonVues})"
        End Function

        ' Dames de la couleur vues sur la flèche : les détectées, complétées jusqu'à la pile attendue
        ' par les dames vues sans couleur (sur une flèche marquée dans le masque, s'il y en a un).
        Private Shared Function DamesVues(p As Integer, attendu As Integer, detecte() As Integer, inconnus() As Integer, masque() As Integer) As Integer
            ' Colourless checkers are ignored when no counts are given, or when a mask is given
            ' and this point is 0 in it.
            Dim sansCouleur As Integer = If(inconnus Is Nothing OrElse (masque IsNot Nothing AndAlso masque(p) = 0), 0, inconnus(p))
            ' Colourless checkers only fill the gap up to the expected pile. For example, with 3
            ' expected, 1 detected and 4 colourless, the result is 1 + min(4, 2) = 3.
            Return detecte(p) + Math.Min(sansCouleur, Math.Max(0, attendu - detecte(p)))
        End Function

        ''' <summary>Dictionnaire Point → (Clair, Fonce).</summary>
        Public Function VersDictionnaire() As Dictionary(Of Integer, (Clair As Integer, Fonce As Integer))
            ' Covers points 1 to 24 only. The bar and borne-off counts are not included.
            Dim d As New Dictionary(Of Integer, (Clair As Integer, Fonce As Integer))()
            For i As Integer = 1 To 24
                d(i) = (Clair(i), Fonce(i))
            Next
            Return d
        End Function
    End Class

    Partial Private Class CoupApplicatif
        Public Property Source As Integer
        Public Property Destination As Integer
    End Class

    ''' <summary>
    ''' Each array has two slots, indexed 0 and 1, one per player. They hold counts of doubles,
    ''' starts, pips, blocked turns, turns, illegal moves, misread dice and unread dice.
    ''' </summary>
    Private Class StatistiquesJoueurs
        Public Doubles() As Integer = New Integer(1) {}
        Public Demarrages() As Integer = New Integer(1) {}
        Public Pips() As Integer = New Integer(1) {}
        Public CannotMove() As Integer = New Integer(1) {}
        Public Tours() As Integer = New Integer(1) {}
        Public CoupsIllegaux() As Integer = New Integer(1) {}
        Public DesMalLus() As Integer = New Integer(1) {}
        Public DesNonLus() As Integer = New Integer(1) {}
    End Class

#End Region


End Class
