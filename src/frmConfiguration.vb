' Lets the user choose the interface language, an e-mail address and whether a .mat copy is sent
' to it, then saves these to the shared configuration. On load the language combo is filled from
' the available languages and then, if enabled, replaced by a column of radio buttons with flag
' images built from the combo's items. On OK the e-mail is validated, the language is read from
' the checked radio button or else from the combo, and the configuration is saved. The new
' language is applied only after a successful save. The static Ouvrir wraps the whole dialog and
' tells the caller whether it ended with OK.
Imports System.Drawing.Drawing2D
Imports System.IO

Public Class frmConfiguration

    ''' <summary>
    ''' Language code read at load, compared case-insensitively with the saved code on OK to decide
    ''' whether the language changed.
    ''' </summary>
    Private _langueDepart As String = ""

    ' --- Sélection de la langue par drapeaux ---
    Private Const ActiverLanguesParDrapeaux As Boolean = True
    ''' <summary>
    ''' Flag bitmap size in pixels; every flag, loaded from a file or drawn, is produced at exactly
    ''' this size.
    ''' </summary>
    Private Const LargeurDrapeau As Integer = 36
    Private Const HauteurDrapeau As Integer = 24
    Private _panneauLangues As FlowLayoutPanel = Nothing
    ''' <summary>
    ''' Filled only by CreerBoutonsLangues; once it holds buttons, btnOK_Click reads the language
    ''' from them instead of from the combo.
    ''' </summary>
    Private ReadOnly _boutonsLangue As New List(Of RadioButton)
    Private _langueModifiee As Boolean = False

    ''' <summary>Vrai si l'utilisateur a choisi une langue différente de la langue active au
    ''' moment de l'ouverture.</summary>
    Public ReadOnly Property LangueModifiee As Boolean
        Get
            Return _langueModifiee
        End Get
    End Property

    ''' <summary>Affiche la fenêtre en mode modal. Retourne True si la configuration a été
    ''' enregistrée avec succès.</summary>
    Public Shared Function Ouvrir(proprietaire As IWin32Window) As Boolean
        ' The Using disposes the dialog once its result and LangueModifiee have been read.
        Using f As New frmConfiguration
            Dim ok As Boolean = (f.ShowDialog(proprietaire) = DialogResult.OK)
            ' The restart notice appears only when the dialog ended with OK and the saved language
            ' differs from the one at opening.
            If ok AndAlso f.LangueModifiee Then
                MessageBox.Show(proprietaire,
                                Traduction.Tr("frmConfiguration.msgRedemarrer",
                                   "La nouvelle langue s'applique aux fenêtres ouvertes à partir de maintenant ; la fenêtre principale sera entièrement traduite au prochain démarrage de Femto."),
                                Traduction.Tr("frmConfiguration", "Configuration"),
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return ok
        End Using
    End Function

    Private Sub frmConfiguration_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Langue.TraduireFenetre(Me)

        Dim c As ConfigurationFemto = ConfigurationFemto.Actuelle

        ' The same shared configuration object is read here and written back in btnOK_Click.
        _langueDepart = c.Langue
        cboLangue.Items.Clear()
        For Each l As LangueDisponible In Langue.LanguesDisponibles()
            Dim idx As Integer = cboLangue.Items.Add(l)
            ' Codes are matched case-insensitively; if none matches, the check below selects the
            ' first language instead.
            If String.Equals(l.Code, c.Langue, StringComparison.OrdinalIgnoreCase) Then
                cboLangue.SelectedIndex = idx
            End If
        Next
        If cboLangue.SelectedIndex < 0 AndAlso cboLangue.Items.Count > 0 Then
            cboLangue.SelectedIndex = 0
        End If

        ' Remplacement de la combo par la sélection de drapeaux (si activé).
        CreerBoutonsLangues()

        ' Si certains fichiers de langue n'ont pas pu être lus, l'indiquer à l'utilisateur.
        Dim etatFich As String = Langue.EtatFichierTextes
        ' An empty status string means every language file could be read, so the remark label is
        ' left unchanged.
        If etatFich.Length > 0 Then
            lblRemarque.ForeColor = Color.Firebrick
            lblRemarque.Text = Traduction.Tr("frmConfiguration.msgFichierLangues",
                                  "Autres langues indisponibles : {0}", etatFich)
        End If

        txtEmail.Text = c.EmailUtilisateur
        chkCopieMat.Checked = c.CopieMatUtilisateur
        ' Sets the checkbox's enabled state for the loaded address, since TextChanged may not
        ' reflect the initial value.
        MettreAJourCopieMat()
    End Sub

    ' La copie du .mat n'est d'aucune utilité sans adresse : on ne la rend active que si
    ' celle-ci est renseignée.
    Private Sub txtEmail_TextChanged(sender As Object, e As EventArgs) Handles txtEmail.TextChanged
        MettreAJourCopieMat()
    End Sub

    Private Sub MettreAJourCopieMat()
        ' A blank or whitespace-only address disables the checkbox.
        chkCopieMat.Enabled = txtEmail.Text.Trim().Length > 0
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim email As String = txtEmail.Text.Trim()
        ' An empty address is accepted and clears the stored address; only a non-empty one must
        ' pass validation.
        If email.Length > 0 AndAlso Not ConfigurationFemto.EmailValide(email) Then
            MessageBox.Show(Me,
                            Traduction.Tr("frmConfiguration.msgEmailInvalide",
                               "L'adresse e-mail « {0} » n'est pas valide.", email),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtEmail.Focus()
            txtEmail.SelectAll()
            Return
        End If
        ' If no radio button is checked, the combo's selection is kept; if several were checked,
        ' the last one in the list would win.
        Dim l As LangueDisponible = TryCast(cboLangue.SelectedItem, LangueDisponible)
        If _boutonsLangue.Count > 0 Then
            For Each b As RadioButton In _boutonsLangue
                If b.Checked Then l = TryCast(b.Tag, LangueDisponible)
            Next
        End If
        Dim c As ConfigurationFemto = ConfigurationFemto.Actuelle
        ' With no usable language item, French is stored.
        c.Langue = If(l Is Nothing, "fr", l.Code)
        c.EmailUtilisateur = email
        ' Pas de copie du .mat sans adresse vers laquelle l'envoyer.
        c.CopieMatUtilisateur = chkCopieMat.Checked AndAlso email.Length > 0
        Try
            c.Enregistrer()
        Catch ex As Exception
            MessageBox.Show(Me,
                            Traduction.Tr("frmConfiguration.msgErreurEnregistrement",
                               "La configuration n'a pas pu être enregistrée :{0}{1}",
                               Environment.NewLine, ex.Message),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On a save failure the dialog stays open, no DialogResult is set and the language is
            ' not applied.
            Return
        End Try
        ' La nouvelle langue est appliquée immédiatement aux fenêtres ouvertes à partir de
        ' maintenant ; la principale, déjà chargée, le sera entièrement au prochain démarrage.
        _langueModifiee = Not String.Equals(_langueDepart, c.Langue, StringComparison.OrdinalIgnoreCase)
        ' Applying the language only after a successful save means a failed save never switches
        ' the active language.
        If _langueModifiee Then Langue.Appliquer(c.Langue)
        DialogResult = DialogResult.OK
        Close()
    End Sub

#Region "Sélection de la langue par drapeaux"

    ''' <summary>Remplace la liste déroulante par un bouton-radio par langue, portant le drapeau
    ''' et le nom de la langue (avec son avancement). Si le panneau ne peut être créé, la liste
    ''' déroulante reste en place.</summary>
    Private Sub CreerBoutonsLangues()
        ' With the constant set to False, the combo stays as the only language selector.
        If Not ActiverLanguesParDrapeaux Then Return
        Try
            ' The panel takes the combo's position and tab index so it sits in the combo's place
            ' in the layout and the tab order.
            _panneauLangues = New FlowLayoutPanel With {
                .FlowDirection = FlowDirection.TopDown,
                .WrapContents = False,
                .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .Location = cboLangue.Location,
                .Margin = New Padding(0),
                .Padding = New Padding(0),
                .TabIndex = cboLangue.TabIndex
            }
            For Each o As Object In cboLangue.Items
                Dim lg As LangueDisponible = TryCast(o, LangueDisponible)
                If lg Is Nothing Then Continue For
                Dim rb As New RadioButton()
                rb.Text = "  " & TexteBoutonLangue(lg)
                rb.Image = DrapeauLangue(lg.Code)
                rb.ImageAlign = ContentAlignment.MiddleLeft
                rb.TextImageRelation = TextImageRelation.ImageBeforeText
                rb.TextAlign = ContentAlignment.MiddleLeft
                rb.AutoSize = True
                ' The minimum height is the flag height plus 8, so each row fits its flag even
                ' when the text is shorter.
                rb.MinimumSize = New Size(0, HauteurDrapeau + 8)
                rb.Margin = New Padding(0, 0, 0, 4)
                rb.Tag = lg
                ' Reference comparison with the combo's selected item carries the selection made
                ' at load over to the buttons.
                rb.Checked = (cboLangue.SelectedItem Is o)
                _boutonsLangue.Add(rb)
                _panneauLangues.Controls.Add(rb)
            Next
            ' With no language items, the panel is not added and the combo stays visible.
            If _boutonsLangue.Count = 0 Then Return
            Me.Controls.Add(_panneauLangues)
            cboLangue.Visible = False
            ' Agrandit la fenêtre si le panneau déborde de l'espace prévu pour la liste.
            _panneauLangues.PerformLayout()
            ' Extra height needed beyond the combo's space; for example a panel preferring 108 px
            ' over a 23 px combo gives 85.
            Dim surplus As Integer = Math.Max(0, _panneauLangues.PreferredSize.Height - cboLangue.Height)
            If surplus > 0 Then
                For Each ctl As Control In Me.Controls
                    ' Only controls below the combo move down by the surplus; the panel, the combo
                    ' and the language label keep their places.
                    If ctl IsNot _panneauLangues AndAlso ctl IsNot cboLangue AndAlso
                       ctl IsNot lblLangue AndAlso ctl.Top > cboLangue.Top Then
                        ctl.Top += surplus
                    End If
                Next
                ' The form grows by the same surplus so the shifted controls stay visible.
                Me.ClientSize = New Size(Me.ClientSize.Width, Me.ClientSize.Height + surplus)
            End If
        Catch ex As Exception
            ' On any failure the combo is shown again so a language can still be chosen.
            cboLangue.Visible = True
        End Try
    End Sub

    Private Shared Function TexteBoutonLangue(l As LangueDisponible) As String
        ' Progress is clamped to 0–1 and shown as a floored percentage; the tiny addend offsets
        ' rounding error, so 0.57 gives 57 instead of 56 from 56.9999…, and 1.3 gives 100.
        Dim av As Integer = CInt(Math.Floor(Math.Max(0, Math.Min(1, l.Avancement)) * 100 + 0.000001))
        Return $"{l.Nom} ({av} %)"
    End Function

    ''' <summary>Drapeau associé à une langue : fichier "Langues/Drapeaux/&lt;code&gt;.png"
    ''' s'il existe, sinon un drapeau dessiné aux couleurs nationales.</summary>
    Private Shared Function DrapeauLangue(code As String) As Image
        ' Fichier de drapeau dans Langues/Drapeaux.
        Dim c As String = (If(code, "")).Trim().ToLowerInvariant()
        Try
            Dim cheminDrapeau As String =
                Path.Combine(AppContext.BaseDirectory, "Langues", "Drapeaux", c & ".png")
            If File.Exists(cheminDrapeau) Then
                ' The image is copied into a new resized bitmap and the original disposed, so the
                ' returned flag does not keep the file open.
                Using orig As Image = Image.FromFile(cheminDrapeau)
                    Return New Bitmap(orig, New Size(LargeurDrapeau, HauteurDrapeau))
                End Using
            End If
        Catch
        End Try
        ' Drapeau dessiné aux couleurs nationales
        Dim b As New Bitmap(LargeurDrapeau, HauteurDrapeau)
        Dim w As Integer = LargeurDrapeau, h As Integer = HauteurDrapeau
        Using g As Graphics = Graphics.FromImage(b)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Select Case c
                Case "fr"
                    BandesVerticales(g, w, h,
                                     Color.FromArgb(0, 35, 149), Color.White,
                                     Color.FromArgb(237, 41, 57))
                Case "it"
                    BandesVerticales(g, w, h,
                                     Color.FromArgb(0, 146, 70), Color.White,
                                     Color.FromArgb(206, 43, 55))
                Case "de"
                    BandesHorizontales(g, w, h, {1, 1, 1},
                                       Color.Black, Color.FromArgb(221, 0, 0),
                                       Color.FromArgb(255, 206, 0))
                Case "nl"
                    BandesHorizontales(g, w, h, {1, 1, 1},
                                       Color.FromArgb(174, 28, 40), Color.White,
                                       Color.FromArgb(33, 70, 139))
                Case "es"
                    BandesHorizontales(g, w, h, {1, 2, 1},
                                       Color.FromArgb(170, 21, 27), Color.FromArgb(241, 191, 0),
                                       Color.FromArgb(170, 21, 27))
                Case "pt"
                    Using pVert As New SolidBrush(Color.FromArgb(0, 102, 0)),
                          pRouge As New SolidBrush(Color.FromArgb(255, 0, 0)),
                          pOr As New SolidBrush(Color.FromArgb(255, 204, 0))
                        ' The split is at 40 % of the width: 14 px of a 36 px flag, with the red
                        ' part taking the remaining 22.
                        g.FillRectangle(pVert, 0, 0, CInt(w * 0.4), h)
                        g.FillRectangle(pRouge, CInt(w * 0.4), 0, w - CInt(w * 0.4), h)
                        Dim r As Integer = CInt(h * 0.3)
                        ' The disc is centred on the split at mid-height with a radius of 30 % of
                        ' the height, 7 px for a 24 px flag.
                        g.FillEllipse(pOr, CInt(w * 0.4) - r, h \ 2 - r, 2 * r, 2 * r)
                    End Using
                Case "tr"
                    Using pRouge As New SolidBrush(Color.FromArgb(227, 10, 23)),
                          pBlanc As New SolidBrush(Color.White)
                        g.FillRectangle(pRouge, 0, 0, w, h)
                        Dim rb As Single = h * 0.3F, cx As Single = w * 0.36F, cy As Single = h / 2.0F
                        g.FillEllipse(pBlanc, cx - rb, cy - rb, 2 * rb, 2 * rb)
                        Dim rr As Single = h * 0.24F
                        ' A smaller red disc, shifted right by 8 % of the height, covers most of
                        ' the white one and leaves a crescent.
                        g.FillEllipse(pRouge, cx - rr + h * 0.08F, cy - rr, 2 * rr, 2 * rr)
                        ' The star sits to the right of the crescent, with its centre 0.36 height
                        ' past the disc centre.
                        EtoileCinqBranches(g, pBlanc, cx + h * 0.36F, cy, h * 0.13F)
                    End Using
                Case "en"
                    DessinerUnionJack(g, w, h)
                Case Else
                    ' Langue sans couleurs fixées : drapeau neutre portant le code de la langue
                    Using fond As New SolidBrush(Color.Gainsboro),
                          ombre As New SolidBrush(Color.DimGray),
                          police As New Font("Segoe UI", 8, FontStyle.Bold)
                        g.FillRectangle(fond, 0, 0, w, h)
                        Dim t As String = c.ToUpperInvariant()
                        Dim tm As SizeF = g.MeasureString(t, police)
                        ' The upper-case code is measured so it can be centred in the neutral
                        ' flag.
                        g.DrawString(t, police, ombre, (w - tm.Width) / 2, (h - tm.Height) / 2)
                    End Using
            End Select
            ' Semi-transparent outline; drawing to w−1 and h−1 keeps the right and bottom edges
            ' inside the bitmap.
            Using cadre As New Pen(Color.FromArgb(120, 0, 0, 0))
                g.DrawRectangle(cadre, 0, 0, w - 1, h - 1)
            End Using
        End Using
        Return b
    End Function

    Private Shared Sub BandesVerticales(g As Graphics, w As Integer, h As Integer,
                                        c1 As Color, c2 As Color, c3 As Color)
        ' Integer thirds; the last band takes the rest, so a width not divisible by 3 leaves no
        ' gap (36 gives 12, 12, 12).
        Dim bw As Integer = w \ 3
        Using b1 As New SolidBrush(c1), b2 As New SolidBrush(c2), b3 As New SolidBrush(c3)
            g.FillRectangle(b1, 0, 0, bw, h)
            g.FillRectangle(b2, bw, 0, bw, h)
            g.FillRectangle(b3, 2 * bw, 0, w - 2 * bw, h)
        End Using
    End Sub

    Private Shared Sub BandesHorizontales(g As Graphics, w As Integer, h As Integer, parts() As Integer,
                                          c1 As Color, c2 As Color, c3 As Color)
        ' parts gives relative heights; {1, 2, 1} with h = 24 yields bands of 6, 12 and 6 px.
        Dim total As Integer = parts(0) + parts(1) + parts(2)
        Dim h1 As Integer = CInt(h * parts(0) / total)
        ' Both boundaries are computed from cumulative shares, so rounding cannot make the three
        ' bands overrun or fall short of h.
        Dim h2 As Integer = CInt(h * (parts(0) + parts(1)) / total)
        Using b1 As New SolidBrush(c1), b2 As New SolidBrush(c2), b3 As New SolidBrush(c3)
            g.FillRectangle(b1, 0, 0, w, h1)
            g.FillRectangle(b2, 0, h1, w, h2 - h1)
            g.FillRectangle(b3, 0, h2, w, h - h2)
        End Using
    End Sub

    Private Shared Sub DessinerUnionJack(g As Graphics, w As Integer, h As Integer)
        Dim bleu As Color = Color.FromArgb(1, 33, 105)
        Dim rouge As Color = Color.FromArgb(200, 16, 46)
        Using fond As New SolidBrush(bleu)
            g.FillRectangle(fond, 0, 0, w, h)
        End Using
        ' croix diagonales : blanc puis rouge
        Using penBlanc As New Pen(Color.White, h * 0.2F), penRouge As New Pen(rouge, h * 0.07F)
            g.DrawLine(penBlanc, 0, 0, w, h) : g.DrawLine(penBlanc, w, 0, 0, h)
            g.DrawLine(penRouge, 0, 0, w, h) : g.DrawLine(penRouge, w, 0, 0, h)
        End Using
        ' croix de Saint-Georges (centrale : blanc + rouge)
        Dim bb As Single = h * 0.34F, br As Single = h * 0.2F
        Using pBlanc As New SolidBrush(Color.White), pRouge As New SolidBrush(rouge)
            g.FillRectangle(pBlanc, 0, (h - bb) / 2.0F, w, bb)
            g.FillRectangle(pBlanc, (w - bb) / 2.0F, 0, bb, h)
            g.FillRectangle(pRouge, 0, (h - br) / 2.0F, w, br)
            g.FillRectangle(pRouge, (w - br) / 2.0F, 0, br, h)
        End Using
    End Sub

    Private Shared Sub EtoileCinqBranches(g As Graphics, pinceau As Brush,
                                           cx As Single, cy As Single, rayon As Single)
        Dim poly(9) As PointF
        ' Ten vertices alternate between the outer radius (even indices) and 40 % of it (odd
        ' indices) to form five points.
        For i As Integer = 0 To 9
            Dim r As Single = If(i Mod 2 = 0, rayon, rayon * 0.4F)
            ' Angles advance by 36° starting from −π, so vertex 0 is the outer point to the left
            ' of the centre.
            Dim a As Double = Math.PI * i / 5 - Math.PI
            poly(i) = New PointF(cx + CSng(r * Math.Cos(a)), cy + CSng(r * Math.Sin(a)))
        Next
        g.FillPolygon(pinceau, poly)
    End Sub

#End Region

End Class
