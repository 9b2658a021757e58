' Adds a wizard of nine calibration steps to the form and lets the user move between them. A
' numbered bar above the picture area calls AllerEtape. AllerEtape checks earlier steps through
' VerifierEtape, swaps between the source and warped pictures, and saves the calibration when
' leaving step 2. It then calls AppliquerVisibiliteOutils and RafraichirNumerosEtapes so the
' visible tools and button colours match the step. InstallerEtapes must run before navigation does
' anything, because AllerEtape returns at once while _barreEtapes is Nothing. The editable frames
' are indexed 0 to 5: indices 4 and 5 are the logo zones, and index 6 is the band limit, for seven
' editable elements in all.
Partial Public Class frmWarpCalibrationV2
    Inherits Form

    ''' <summary>
    ''' Ajoute au-dessus du plateau la barre des étapes : boutons précédent / suivant,
    ''' numéros des 9 étapes et libellé de l'étape courante.
    ''' </summary>
    Private Sub InstallerEtapes()
        ' The whole bar is built once, so later calls add no duplicate controls or handlers.
        If _barreEtapes Is Nothing Then
            Dim tlp As TableLayoutPanel = TableLayoutPanel3
            ' Layout stays suspended while rows and cells are rearranged, so there is a single
            ' relayout at the end.
            tlp.SuspendLayout()
            Try
                ' The existing controls are copied to a list first, so each one can be moved by
                ' its recorded position after the row styles are rebuilt.
                Dim existants As List(Of Control) = tlp.Controls.Cast(Of Control)().ToList()
                tlp.RowCount = 2
                tlp.RowStyles.Clear()
                ' Row 0 becomes a fixed 58-pixel strip for the bar, and row 1 takes all remaining
                ' height.
                tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
                tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                For Each ctl As Control In existants
                    Dim pos As TableLayoutPanelCellPosition = tlp.GetPositionFromControl(ctl)
                    ' Each existing control keeps its column but moves down to row 1. AllerEtape
                    ' relies on this when it reads the pictures at cells (0,1) and (1,1).
                    tlp.SetCellPosition(ctl, New TableLayoutPanelCellPosition(pos.Column, 1))
                Next
                _barreEtapes = New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Margin = New Padding(3, 3, 3, 0), .BackColor = Color.FromArgb(232, 244, 236)}
                _barreEtapes.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
                _barreEtapes.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
                _barreEtapes.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
                ' The first three columns size to their content: previous button, step numbers,
                ' next button. The step label in the fourth column takes whatever width remains.
                _barreEtapes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
                _barreEtapes.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                Dim flux As New FlowLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = False, .Anchor = AnchorStyles.Left, .Margin = New Padding(6, 0, 6, 0), .BackColor = Color.Transparent}
                For i As Integer = 1 To 9
                    ' A VB For loop variable is shared by every lambda that captures it. This
                    ' per-iteration copy makes each button's handler go to its own step number
                    ' instead of the last one.
                    Dim numero As Integer = i
                    Dim btn As New Button With {.Text = numero.ToString(), .Size = New Size(32, 32), .Margin = New Padding(1), .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold), .FlatStyle = FlatStyle.Flat, .TabStop = False, .UseVisualStyleBackColor = False}
                    ' A click on a number counts as a user action, so AllerEtape may show messages
                    ' or ask questions.
                    AddHandler btn.Click, Sub(s, ev) AllerEtape(numero, True)
                    _bulleOutilsEtapes.SetToolTip(btn, String.Format("Étape {0} : {1}", numero, NomsEtapes(numero)))
                    flux.Controls.Add(btn)
                    ' The button at list index n-1 stands for step n. RafraichirNumerosEtapes
                    ' relies on this order.
                    _btnNumerosEtapes.Add(btn)
                Next
                _btnEtapePrecedente = New Button With {.Text = "← Étape précédente", .AutoSize = True, .Height = 34, .Anchor = AnchorStyles.Left, .Margin = New Padding(6, 3, 0, 3), .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold), .ForeColor = Color.White, .BackColor = Color.FromArgb(46, 139, 87), .FlatStyle = FlatStyle.Flat, .UseVisualStyleBackColor = False}
                _btnEtapePrecedente.FlatAppearance.BorderColor = Color.FromArgb(255, 214, 102)
                _btnEtapePrecedente.FlatAppearance.BorderSize = 2
                _lblEtape = New Label With {.AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold), .Padding = New Padding(8, 0, 8, 0), .ForeColor = Color.FromArgb(25, 70, EcartRotationRectanglesSuivisMax)}
                _btnEtapeSuivante = New Button With {.Text = "Étape suivante →", .AutoSize = True, .Height = 34, .Anchor = AnchorStyles.Left, .Margin = New Padding(0, 3, 4, 3), .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold), .ForeColor = Color.White, .BackColor = Color.FromArgb(46, 139, 87), .FlatStyle = FlatStyle.Flat, .UseVisualStyleBackColor = False}
                _btnEtapeSuivante.FlatAppearance.BorderColor = Color.FromArgb(255, 214, 102)
                _btnEtapeSuivante.FlatAppearance.BorderSize = 2
                _barreEtapes.Controls.Add(_btnEtapePrecedente, 0, 0)
                _barreEtapes.Controls.Add(flux, 1, 0)
                _barreEtapes.Controls.Add(_btnEtapeSuivante, 2, 0)
                _barreEtapes.Controls.Add(_lblEtape, 3, 0)
                AddHandler _btnEtapePrecedente.Click, AddressOf AllerEtapePrecedente
                AddHandler _btnEtapeSuivante.Click, AddressOf AllerEtapeSuivante
                AddHandler _lblEtape.SizeChanged, AddressOf LibelleEtapeRedimensionne
                tlp.Controls.Add(_barreEtapes, 0, 0)
                ' The bar spans both picture columns, so it stays visible whichever column
                ' AllerEtape shows.
                tlp.SetColumnSpan(_barreEtapes, 2)
            Finally
                ' ResumeLayout sits in Finally so layout is re-enabled even if building the bar
                ' throws.
                tlp.ResumeLayout(True)
            End Try
            If _pnlDefilementSource IsNot Nothing Then
                ' Sits inside the one-time guard, so the MouseDown handler is attached only once.
                AddHandler _pnlDefilementSource.MouseDown, AddressOf pnlDefilementSource_MouseDown
            End If
        End If
    End Sub

    ''' <summary>
    ''' Range les outils de chaque étape sur une même ligne et crée la question du logo
    ''' ainsi que le bouton de fin.
    ''' </summary>
    Private Sub DisposerOutilsEtapes()
        ' Every step-specific group starts at this x. Only one group is visible at a time, so the
        ' groups can share the same horizontal position.
        Dim x0 As Integer = lblRotation.Left
        ' The save, load and quit buttons move left by the distance from btnPhoto to btnSaveModel.
        ' btnSaveModel therefore lands where btnPhoto sits, and btnPhoto is hidden at every step.
        Dim decalage As Integer = btnSaveModel.Left - btnPhoto.Left
        For Each b As Button In New Button() {btnSaveModel, btnLoadModel, btnQuitter}
            b.Left -= decalage
        Next
        ' Places the rotation spinner 8 pixels after the text width of its label.
        nudRotation.Left = lblRotation.Left + lblRotation.PreferredWidth + 8
        ' The step 6 tools and the step 7 tools are each laid out in one row from x0.
        DisposerEnLigne(New Button() {btnChecker1, btnChecker2, btnDice1, btnDice2, btnCube}, x0)
        DisposerEnLigne(New Button() {btnFlecheClaire, btnFlecheSombre, btnFond, btnBordure}, x0)
        For Each b As Button In New Button() {btnChecker1, btnChecker2, btnDice1, btnDice2, btnCube, btnFlecheClaire, btnFlecheSombre, btnFond, btnBordure}
            _bulleOutilsEtapes.SetToolTip(b, "Une nouvelle photo est prise, puis cliquez " & CibleDuMode(ModeDuBoutonCouleur(b)) & " dans le plateau redressé.")
        Next
        ' The logo radio buttons are created only once. Once they exist, AppliquerVisibiliteOutils
        ' always hides the checkbox, so the question replaces it.
        If chkPlateauAvecLogo IsNot Nothing AndAlso _rdoLogoOui Is Nothing Then
            Dim conteneur As Control = chkPlateauAvecLogo.Parent
            _lblQuestionLogo = New Label With {.Text = "Votre plateau a-t-il un logo au centre ?", .AutoSize = True, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold), .Location = New Point(x0, 6), .Visible = False}
            _rdoLogoOui = New RadioButton With {.Text = "Oui, avec logo", .AutoSize = True, .Font = New Font("Segoe UI", 10.0F), .Location = New Point(x0 + 4, 34), .Visible = False}
            _rdoLogoNon = New RadioButton With {.Text = "Non, sans logo", .AutoSize = True, .Font = New Font("Segoe UI", 10.0F), .Location = New Point(x0 + 170, 34), .Visible = False}
            conteneur.Controls.AddRange(New Control() {_lblQuestionLogo, _rdoLogoOui, _rdoLogoNon})
            AddHandler _rdoLogoOui.CheckedChanged, AddressOf QuestionLogo_CheckedChanged
            AddHandler _rdoLogoNon.CheckedChanged, AddressOf QuestionLogo_CheckedChanged
            ' Sets the new radio buttons from the current calibration state before they are ever
            ' shown.
            SynchroniserQuestionLogo()
        End If
        If _btnEnregistrerEtTerminer Is Nothing Then
            _btnEnregistrerEtTerminer = New Button With {.Name = "btnEnregistrerEtTerminer", .Text = "Enregistrer et terminer ✓", .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold), .ForeColor = Color.White, .BackColor = Color.FromArgb(46, 139, 87), .FlatStyle = FlatStyle.Flat, .UseVisualStyleBackColor = False, .Location = New Point(x0, 3), .Visible = False}
            _btnEnregistrerEtTerminer.FlatAppearance.BorderColor = Color.FromArgb(255, 214, 102)
            _btnEnregistrerEtTerminer.FlatAppearance.BorderSize = 2
            ' The width is at least 240 pixels and grows with the measured caption. The height is
            ' fixed at 46.
            _btnEnregistrerEtTerminer.Size = New Size(Math.Max(240, TextRenderer.MeasureText(_btnEnregistrerEtTerminer.Text, _btnEnregistrerEtTerminer.Font).Width + MargeCanevasPoignees), 46)
            AddHandler _btnEnregistrerEtTerminer.Click, AddressOf EnregistrerEtTerminer
            btnQuitter.Parent.Controls.Add(_btnEnregistrerEtTerminer)
            _bulleOutilsEtapes.SetToolTip(_btnEnregistrerEtTerminer, "Enregistre le profil (ProfilActuel.json) et ferme l'étalonnage.")
        End If
        btnVerifierCadres.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        ' Gives the step 8 verification button the same font as the step 9 finish button, so the
        ' two end-of-step buttons match.
        btnVerifierCadres.Font = _btnEnregistrerEtTerminer.Font
        CentrerBoutonsFinEtapes()
    End Sub

    ''' <summary>
    ''' Lays buttons out left to right at y=3, with an 8-pixel gap. For example, with x0=10 and a
    ''' caption 100 pixels wide, the first button is 124 wide and ends at 134, so the next one
    ''' starts at 142. No button is narrower than 96 pixels.
    ''' </summary>
    Private Shared Sub DisposerEnLigne(boutons As Button(), x0 As Integer)
        Dim x As Integer = x0
        For Each b As Button In boutons
            b.Font = New Font("Segoe UI", 10.0F)
            b.Size = New Size(Math.Max(96, TextRenderer.MeasureText(b.Text, b.Font).Width + 24), MargeCanevasPoignees)
            b.Location = New Point(x, 3)
            x = b.Right + 8
        Next
    End Sub

    ''' <summary>
    ''' N'affiche que les outils utiles à l'étape donnée.
    ''' </summary>
    Private Sub AppliquerVisibiliteOutils(etape As Integer)
        ' Mapping of tools to steps: camera address and rotation at step 1, logo question at step
        ' 4, checker, dice and cube at step 6, colour picks at step 7, frame verification at step
        ' 8, finish at step 9.
        For Each c As Control In New Control() {Label1, txtAdresse, btnRechercheCamera, lblRotation, nudRotation}
            c.Visible = etape = 1
        Next
        For Each c As Control In New Control() {btnChecker1, btnChecker2, btnDice1, btnDice2, btnCube}
            c.Visible = etape = 6
        Next
        For Each c As Control In New Control() {btnFlecheClaire, btnFlecheSombre, btnFond, btnBordure}
            c.Visible = etape = 7
        Next
        ' The checkbox is shown at step 4 only while the radio-button question has not been
        ' created.
        If chkPlateauAvecLogo IsNot Nothing Then
            chkPlateauAvecLogo.Visible = _rdoLogoOui Is Nothing AndAlso etape = 4
        End If
        For Each c As Control In New Control() {_lblQuestionLogo, _rdoLogoOui, _rdoLogoNon}
            ' These controls are Nothing until DisposerOutilsEtapes has built the logo question.
            If c IsNot Nothing Then
                c.Visible = etape = 4
            End If
        Next
        btnVerifierCadres.Visible = etape = 8
        If _btnEnregistrerEtTerminer IsNot Nothing Then
            _btnEnregistrerEtTerminer.Visible = etape = 9
        End If
        ' The photo button is hidden at every step.
        btnPhoto.Visible = False
    End Sub

    Private Sub RafraichirNumerosEtapes()
        If _btnNumerosEtapes.Count <> 0 Then
            For n As Integer = 1 To _btnNumerosEtapes.Count
                Dim btn As Button = _btnNumerosEtapes(n - 1)
                Dim raison As String = ""
                Dim avertissement As Boolean = False
                ' VerifierEtape runs for every step, but its result only affects the colour of
                ' buttons that are not the current step.
                Dim terminee As Boolean = VerifierEtape(n, raison, avertissement)
                If n = _etape Then
                    ' The current step is always filled green with a yellow border, whether or not
                    ' it is complete.
                    btn.BackColor = Color.FromArgb(46, 139, 87)
                    btn.ForeColor = Color.White
                    btn.FlatAppearance.BorderColor = Color.FromArgb(255, 214, 102)
                    btn.FlatAppearance.BorderSize = 2
                Else
                    ' Other steps show light green with black text when complete, and white with
                    ' grey text when not.
                    btn.BackColor = If(terminee, Color.FromArgb(200, 235, 200), Color.White)
                    btn.ForeColor = If(terminee, Color.Black, Color.Gray)
                    btn.FlatAppearance.BorderColor = Color.Gray
                    btn.FlatAppearance.BorderSize = 1
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Passe à l'étape demandée ; pour avancer, les étapes précédentes doivent être terminées.
    ''' </summary>
    Private Function AllerEtape(etape As Integer, parUtilisateur As Boolean) As Boolean
        ' Until InstallerEtapes has built the bar, navigation changes nothing and reports success.
        If _barreEtapes Is Nothing Then
            Return True
        End If
        ' Requests are clamped to 1..9, so a request for step 0 or 10 becomes 1 or 9. A request
        ' for the current step then returns True with no change.
        etape = Math.Max(1, Math.Min(9, etape))
        If etape = _etape Then
            Return True
        End If
        ' Only forward moves are checked. Each step before the target must pass VerifierEtape, and
        ' moving back is always allowed.
        If etape > _etape Then
            For k As Integer = 1 To etape - 1
                Dim raison As String = ""
                Dim avertissement As Boolean = False
                If Not VerifierEtape(k, raison, avertissement) Then
                    Dim afficher As Boolean = parUtilisateur
                    ' A warning from a user action is asked as a Yes/No question, with No as the
                    ' default. Yes skips this step's check and goes on to the next one. No returns
                    ' to that step without a second message.
                    If avertissement AndAlso parUtilisateur Then
                        Dim question As String
                        If k = 2 Then
                            question = "Les rectangles GAUCHE et DROITE n'ont pas été déplacés depuis leur place par défaut." & vbCrLf & vbCrLf & "Sont-ils bien sur les bords des deux moitiés du plateau ?"
                        Else
                            question = String.Format("La vérification de l'installation (étape {0}) n'a pas été faite.", 8) & vbCrLf & vbCrLf & "Passer quand même à l'enregistrement ?"
                        End If
                        If MessageBox.Show(Me, question, String.Format("Étalonnage — étape {0}", k), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                            If k = 2 Then
                                ' Answering Yes at step 2 confirms the default rectangle positions
                                ' by marking the board calibrated and saving.
                                _warpCalibration.SourceBoardCalibrated = True
                                _warpCalibration.AutoSaveCalibration()
                            End If
                            Continue For
                        End If
                        afficher = False
                    End If
                    If afficher Then
                        MessageBox.Show(Me, String.Format("Étape {0} ({1}) pas terminée : {2}", k, NomsEtapes(k), raison) & If(k <> _etape, vbCrLf & vbCrLf & "Retour à cette étape.", ""), "Étalonnage", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' Navigation falls back to the first unfinished step. For example, from step 3
                    ' a click on 6 with step 4 unfinished calls AllerEtape(4, False), which checks
                    ' steps 1 to 3 again and lands on 4. The original call still returns False.
                    If k <> _etape Then
                        AllerEtape(k, False)
                    End If
                    Return False
                End If
            Next
        End If
        ' The old step is kept to decide below whether the warp must be recomputed and whether
        ' verification starts automatically.
        Dim etapePrecedente As Integer = _etape
        GelerDessin(True)
        Try
            ' _etape still holds the step being left here. Leaving step 2 deselects any rectangle
            ' handle and saves the source calibration.
            If _etape = 2 Then
                If _WarpEditor IsNot Nothing AndAlso _WarpEditor.PoigneeSelectionnee >= 0 Then
                    _WarpEditor.PoigneeSelectionnee = -1
                End If
                _warpCalibration.AutoSaveCalibration()
            End If
            ' Every step change clears the colour-pick mode and any frame selection or drag from
            ' the previous step.
            _checkerMode = CheckerCalibrationMode.Aucun
            _cadreSelectionne = -1
            _glisserCadre = False
            If etape = 8 Then
                ' Entering step 8 always requires the verification to be done again.
                _verificationFaite = False
            End If
            If etape = 4 Then
                SynchroniserQuestionLogo()
            End If
            _zoomWarp = 1.0F
            ' Steps 1 and 2 work on the source picture and steps 3 to 9 on the warped one. The two
            ' picture columns switch between 100% and 0% width.
            Dim modeSource As Boolean = etape <= 2
            Dim tlp As TableLayoutPanel = TableLayoutPanel3
            Dim ctlSource As Control = tlp.GetControlFromPosition(0, 1)
            Dim ctlWarp As Control = tlp.GetControlFromPosition(1, 1)
            tlp.SuspendLayout()
            tlp.ColumnStyles(0).SizeType = SizeType.Percent
            tlp.ColumnStyles(1).SizeType = SizeType.Percent
            tlp.ColumnStyles(0).Width = If(modeSource, 100.0F, 0.0F)
            tlp.ColumnStyles(1).Width = If(modeSource, 0.0F, 100.0F)
            If ctlSource IsNot Nothing Then
                ctlSource.Visible = modeSource
            End If
            If ctlWarp IsNot Nothing Then
                ctlWarp.Visible = Not modeSource
            End If
            tlp.ResumeLayout(True)
            _etape = etape
            _lblEtape.Text = TexteEtape(etape)
            AjusterHauteurBarreEtapes()
            _btnEtapePrecedente.Enabled = etape > 1
            _btnEtapeSuivante.Enabled = etape < 9
            Dim curseursActifs As Boolean
            For Each b As Button In New Button() {_btnEtapePrecedente, _btnEtapeSuivante}
                b.BackColor = If(b.Enabled, Color.FromArgb(46, 139, 87), Color.FromArgb(170, 190, 178))
            Next
            AppliquerVisibiliteOutils(etape)
            RafraichirNumerosEtapes()
            curseursActifs = True
            picSource.Cursor = If(curseursActifs AndAlso etape = 1, Cursors.Hand, Cursors.Default)
            picWarp.Cursor = If(curseursActifs AndAlso etape = 8, Cursors.Hand, Cursors.Default)
            If _pnlDefilementSource IsNot Nothing Then
                _pnlDefilementSource.Cursor = If(curseursActifs AndAlso modeSource, Cursors.Hand, Cursors.Default)
            End If
            If modeSource Then
                ' A manual zoom of zero makes AjusterCanevasSource size the source canvas again on
                ' each return to steps 1–2.
                _zoomManuelSource = 0.0F
                AjusterCanevasSource()
                picSource.Invalidate()
            Else
                ' The warp is recomputed only when coming from a source step, when no warped image
                ' exists yet, or when the source photo has changed since the last warp. Otherwise
                ' the existing image is just repainted.
                If etapePrecedente <= 2 OrElse picWarp.Image Is Nothing OrElse picSource.Image IsNot _photoDuWarpEtape Then
                    UpdateWarp()
                    _photoDuWarpEtape = picSource.Image
                End If
                picWarp.Invalidate()
            End If
            AfficherStatut(TexteEtape(etape))
            AlignerBoutonVerification()
            ' Verification starts automatically only on entering step 8 from an earlier step.
            ' BeginInvoke needs a window handle and runs the verification after this method
            ' finishes, including the Finally block that unfreezes drawing.
            If etape = 8 AndAlso etapePrecedente < 8 AndAlso etapePrecedente >= 1 AndAlso IsHandleCreated Then
                BeginInvoke(New Action(AddressOf LancerVerificationAutomatique))
            End If
            Return True
        Finally
            ' Drawing is unfrozen in Finally, so it resumes on every exit, including the early
            ' Return.
            GelerDessin(False)
        End Try
    End Function

    Private Sub AllerEtapePrecedente(sender As Object, e As EventArgs)
        ' At step 1 this asks for step 0, which is clamped back to 1 and does nothing.
        AllerEtape(_etape - 1, True)
    End Sub

    Private Sub AllerEtapeSuivante(sender As Object, e As EventArgs)
        AllerEtape(_etape + 1, True)
    End Sub

    ' La hauteur de la barre suit le texte de l'étape quand le libellé change de taille.
    Private Sub LibelleEtapeRedimensionne(sender As Object, e As EventArgs)
        AjusterHauteurBarreEtapes()
    End Sub

    ''' <summary>
    ''' Saves first. On a modal form, setting DialogResult closes the dialog and returns OK to the
    ''' caller. Otherwise the form is closed directly.
    ''' </summary>
    Private Sub EnregistrerEtTerminer()
        _warpCalibration.AutoSaveCalibration()
        If Modal Then
            Me.DialogResult = DialogResult.OK
            Return
        End If
        Close()
    End Sub

    Private Sub AlignerBoutonVerification()
        ' Once the step bar exists, the end-of-step buttons are placed by CentrerBoutonsFinEtapes
        ' instead of this right alignment.
        If _barreEtapes IsNot Nothing Then
            CentrerBoutonsFinEtapes()
            Return
        End If
        If IsHandleCreated AndAlso btnVerifierCadres.Parent IsNot Nothing Then
            Dim conteneur As Control = btnVerifierCadres.Parent
            ' Right-aligns the button with the right edge of TableLayoutPanel3, minus picWarp's
            ' right margin, converted into the container's coordinates. The edge is kept within
            ' the container's width.
            Dim x As Integer = Math.Min(conteneur.PointToClient(TableLayoutPanel3.PointToScreen(New Point(TableLayoutPanel3.ClientSize.Width, 0))).X - picWarp.Margin.Right, conteneur.ClientSize.Width - 1) - btnVerifierCadres.Width
            ' A negative position, which happens when the container is too narrow, leaves the
            ' button where it is. Assigning only when the value changes avoids needless moves.
            If x >= 0 AndAlso btnVerifierCadres.Left <> x Then
                btnVerifierCadres.Left = x
            End If
        End If
    End Sub

    ' Les boutons de fin d'étapes suivent la taille du bandeau d'outils et du tableau des images.
    Private Sub RedisposerPanel4(sender As Object, e As EventArgs)
        AlignerBoutonVerification()
    End Sub

    Private Sub RedisposerTableau3(sender As Object, e As EventArgs)
        AlignerBoutonVerification()
    End Sub

    Private Sub AfficherStatut(message As String)
        ' The status label is created on first use, and messages always go into the first strip
        ' item.
        If StatusStrip1.Items.Count = 0 Then
            StatusStrip1.Items.Add(New ToolStripStatusLabel())
        End If
        StatusStrip1.Items(0).Text = message
    End Sub

    Private Sub AjouterCasePlateauAvecLogo()
        If chkPlateauAvecLogo Is Nothing Then
            ' Created only once, 12 pixels right of btnBordure, and initialised from the
            ' calibration's logo setting.
            chkPlateauAvecLogo = New CheckBox With {.Name = "chkPlateauAvecLogo", .Text = "Plateau avec logo", .AutoSize = True, .Checked = _warpCalibration.PlateauAvecLogo, .Location = New Point(btnBordure.Right + 12, btnBordure.Top + 3)}
            btnBordure.Parent.Controls.Add(chkPlateauAvecLogo)
            Call New ToolTip().SetToolTip(chkPlateauAvecLogo, "Cochée : les 2 rectangles cyan délimitent le logo du plateau ; son image, prise à chaque vérification de départ, est ignorée par la recherche des dés." & vbCrLf & "Décochée : plateau sans logo, rectangles cachés, aucune référence.")
        End If
    End Sub

    Private Sub chkPlateauAvecLogo_CheckedChanged(sender As Object, e As EventArgs) Handles chkPlateauAvecLogo.CheckedChanged
        ' Acts only when the box differs from the calibration, so setting the box to its current
        ' value saves nothing.
        If _warpCalibration IsNot Nothing AndAlso _warpCalibration.PlateauAvecLogo <> chkPlateauAvecLogo.Checked Then
            _warpCalibration.PlateauAvecLogo = chkPlateauAvecLogo.Checked
            ' Unchecking hides the logo rectangles, so a selected logo zone (index 4 or 5) is
            ' deselected.
            If Not chkPlateauAvecLogo.Checked AndAlso EstZoneLogo(_cadreSelectionne) Then
                _cadreSelectionne = -1
            End If
            _warpCalibration.AutoSaveCalibration()
            AfficherStatut(If(chkPlateauAvecLogo.Checked, "Plateau avec logo : réglez les 2 rectangles cyan sur le logo ; référence prise à la prochaine vérification de départ.", "Plateau sans logo : rectangles du logo cachés, recherche des dés sans référence."))
            picWarp.Invalidate()
        End If
    End Sub

    Private Function CadresActifs() As Boolean
        ' Frames can be edited only once a warped image exists.
        Return picWarp.Image IsNot Nothing
    End Function

    Private Shared Function NombreRectanglesEditables() As Integer
        Return 6
    End Function

    Private Shared Function EstZoneLogo(k As Integer) As Boolean
        ' True only for rectangle indices 4 and 5.
        Return k >= 4 AndAlso k < NombreRectanglesEditables()
    End Function

    Private Shared Function IndexLimiteBandeVideau() As Integer
        ' The band limit comes right after the six rectangles, at index 6.
        Return NombreRectanglesEditables()
    End Function

    Private Shared Function EstLimiteBandeVideau(k As Integer) As Boolean
        Return k = IndexLimiteBandeVideau()
    End Function

    Private Shared Function NombreElementsEditables() As Integer
        ' Six rectangles plus the band limit give seven editable elements.
        Return NombreRectanglesEditables() + 1
    End Function

End Class
