<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewMatch
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblBlanc = New System.Windows.Forms.Label()
        Me.lblNoir = New System.Windows.Forms.Label()
        Me.txtBlanc = New System.Windows.Forms.TextBox()
        Me.txtNoir = New System.Windows.Forms.TextBox()
        Me.txtEmailBlanc = New System.Windows.Forms.TextBox()
        Me.txtEmailNoir = New System.Windows.Forms.TextBox()
        Me.lblLg = New System.Windows.Forms.Label()
        Me.cmbCouleurBlanc = New System.Windows.Forms.ComboBox()
        Me.cmbCouleurNoir = New System.Windows.Forms.ComboBox()
        Me.numLg = New System.Windows.Forms.NumericUpDown()
        Me.lblVideauMax = New System.Windows.Forms.Label()
        Me.cmbVideauMax = New System.Windows.Forms.ComboBox()
        Me.lblTranscripteur = New System.Windows.Forms.Label()
        Me.lblTournoi = New System.Windows.Forms.Label()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.lblDir = New System.Windows.Forms.Label()
        Me.btnDir = New System.Windows.Forms.Button()
        Me.txtTrans = New System.Windows.Forms.TextBox()
        Me.txtTournoi = New System.Windows.Forms.TextBox()
        Me.txtDate = New System.Windows.Forms.TextBox()
        Me.txtDir = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnRaz = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.txtPendule = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtDelai = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblXG = New System.Windows.Forms.Label()
        Me.txtXG = New System.Windows.Forms.TextBox()
        Me.btnXG = New System.Windows.Forms.Button()
        Me.lblMode = New System.Windows.Forms.Label()
        Me.cmbMode = New System.Windows.Forms.ComboBox()
        Me.lblTypeMatch = New System.Windows.Forms.Label()
        Me.cmbTypeMatch = New System.Windows.Forms.ComboBox()
        Me.lblSignalementCoupsIllegaux = New System.Windows.Forms.Label()
        Me.chkSansPendule = New System.Windows.Forms.CheckBox()
        CType(Me.numLg, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblBlanc
        '
        Me.lblBlanc.AutoSize = True
        Me.lblBlanc.Font = New System.Drawing.Font("Segoe UI", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBlanc.ForeColor = System.Drawing.Color.Maroon
        Me.lblBlanc.Location = New System.Drawing.Point(10, 7)
        Me.lblBlanc.Name = "lblBlanc"
        Me.lblBlanc.Size = New System.Drawing.Size(98, 30)
        Me.lblBlanc.TabIndex = 0
        Me.lblBlanc.Text = "Joueur 1"
        '
        'lblNoir
        '
        Me.lblNoir.AutoSize = True
        Me.lblNoir.Font = New System.Drawing.Font("Segoe UI", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNoir.ForeColor = System.Drawing.Color.Maroon
        Me.lblNoir.Location = New System.Drawing.Point(10, 56)
        Me.lblNoir.Name = "lblNoir"
        Me.lblNoir.Size = New System.Drawing.Size(98, 30)
        Me.lblNoir.TabIndex = 1
        Me.lblNoir.Text = "Joueur 2"
        '
        'txtBlanc
        '
        Me.txtBlanc.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtBlanc.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBlanc.Location = New System.Drawing.Point(236, 11)
        Me.txtBlanc.Name = "txtBlanc"
        Me.txtBlanc.Size = New System.Drawing.Size(233, 26)
        Me.txtBlanc.TabIndex = 3
        '
        'txtNoir
        '
        Me.txtNoir.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtNoir.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNoir.Location = New System.Drawing.Point(236, 60)
        Me.txtNoir.Name = "txtNoir"
        Me.txtNoir.Size = New System.Drawing.Size(233, 26)
        Me.txtNoir.TabIndex = 6
        '
        'txtEmailBlanc
        '
        Me.txtEmailBlanc.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtEmailBlanc.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEmailBlanc.Location = New System.Drawing.Point(492, 14)
        Me.txtEmailBlanc.Name = "txtEmailBlanc"
        Langue.DefinirTexteIndicatif(Me.txtEmailBlanc, "e-mail (facultatif)")
        Me.txtEmailBlanc.Size = New System.Drawing.Size(260, 20)
        Me.txtEmailBlanc.TabIndex = 4
        '
        'txtEmailNoir
        '
        Me.txtEmailNoir.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtEmailNoir.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEmailNoir.Location = New System.Drawing.Point(492, 63)
        Me.txtEmailNoir.Name = "txtEmailNoir"
        Langue.DefinirTexteIndicatif(Me.txtEmailNoir, "e-mail (facultatif)")
        Me.txtEmailNoir.Size = New System.Drawing.Size(260, 20)
        Me.txtEmailNoir.TabIndex = 7
        '
        'lblLg
        '
        Me.lblLg.AutoSize = True
        Me.lblLg.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLg.ForeColor = System.Drawing.Color.Maroon
        Me.lblLg.Location = New System.Drawing.Point(10, 105)
        Me.lblLg.Name = "lblLg"
        Me.lblLg.Size = New System.Drawing.Size(129, 17)
        Me.lblLg.TabIndex = 4
        Me.lblLg.Text = "Longueur du Match"
        '
        'cmbCouleurBlanc
        '
        Me.cmbCouleurBlanc.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbCouleurBlanc.ForeColor = System.Drawing.Color.Maroon
        Me.cmbCouleurBlanc.Items.AddRange(New Object() {"Blanc", "Ivoire", "Bleu", "Noir", "Rouge", "Vert", "Marron", "Gris"})
        Me.cmbCouleurBlanc.Location = New System.Drawing.Point(118, 9)
        Me.cmbCouleurBlanc.Name = "cmbCouleurBlanc"
        Me.cmbCouleurBlanc.Size = New System.Drawing.Size(105, 29)
        Me.cmbCouleurBlanc.TabIndex = 2
        '
        'cmbCouleurNoir
        '
        Me.cmbCouleurNoir.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbCouleurNoir.ForeColor = System.Drawing.Color.Maroon
        Me.cmbCouleurNoir.Items.AddRange(New Object() {"Noir", "Bleu", "Rouge", "Vert", "Marron", "Gris", "Blanc", "Ivoire"})
        Me.cmbCouleurNoir.Location = New System.Drawing.Point(118, 58)
        Me.cmbCouleurNoir.Name = "cmbCouleurNoir"
        Me.cmbCouleurNoir.Size = New System.Drawing.Size(105, 29)
        Me.cmbCouleurNoir.TabIndex = 5
        '
        'numLg
        '
        Me.numLg.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numLg.ForeColor = System.Drawing.Color.Maroon
        Me.numLg.Increment = New Decimal(New Integer() {2, 0, 0, 0})
        Me.numLg.Location = New System.Drawing.Point(181, 101)
        Me.numLg.Maximum = New Decimal(New Integer() {64, 0, 0, 0})
        Me.numLg.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numLg.Name = "numLg"
        Me.numLg.Size = New System.Drawing.Size(44, 25)
        Me.numLg.TabIndex = 8
        Me.numLg.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.numLg.Value = New Decimal(New Integer() {7, 0, 0, 0})
        '
        'lblVideauMax
        '
        Me.lblVideauMax.AutoSize = True
        Me.lblVideauMax.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVideauMax.ForeColor = System.Drawing.Color.Maroon
        Me.lblVideauMax.Location = New System.Drawing.Point(10, 137)
        Me.lblVideauMax.Name = "lblVideauMax"
        Me.lblVideauMax.Size = New System.Drawing.Size(142, 17)
        Me.lblVideauMax.TabIndex = 27
        Me.lblVideauMax.Text = "Valeur max du videau"
        '
        'cmbVideauMax
        '
        Me.cmbVideauMax.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVideauMax.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbVideauMax.ForeColor = System.Drawing.Color.Maroon
        Me.cmbVideauMax.Items.AddRange(New Object() {"Sans videau", "2", "4", "8", "16", "32", "64", "128", "256", "512", "1024"})
        Me.cmbVideauMax.Location = New System.Drawing.Point(181, 133)
        Me.cmbVideauMax.Name = "cmbVideauMax"
        Me.cmbVideauMax.Size = New System.Drawing.Size(110, 25)
        Me.cmbVideauMax.TabIndex = 9
        '
        'lblTranscripteur
        '
        Me.lblTranscripteur.AutoSize = True
        Me.lblTranscripteur.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTranscripteur.ForeColor = System.Drawing.Color.Maroon
        Me.lblTranscripteur.Location = New System.Drawing.Point(10, 245)
        Me.lblTranscripteur.Name = "lblTranscripteur"
        Me.lblTranscripteur.Size = New System.Drawing.Size(89, 17)
        Me.lblTranscripteur.TabIndex = 6
        Me.lblTranscripteur.Text = "Transcripteur"
        '
        'lblTournoi
        '
        Me.lblTournoi.AutoSize = True
        Me.lblTournoi.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTournoi.ForeColor = System.Drawing.Color.Maroon
        Me.lblTournoi.Location = New System.Drawing.Point(10, 281)
        Me.lblTournoi.Name = "lblTournoi"
        Me.lblTournoi.Size = New System.Drawing.Size(151, 17)
        Me.lblTournoi.TabIndex = 7
        Me.lblTournoi.Text = "Tournoi/Commentaires"
        '
        'lblDate
        '
        Me.lblDate.AutoSize = True
        Me.lblDate.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDate.ForeColor = System.Drawing.Color.Maroon
        Me.lblDate.Location = New System.Drawing.Point(10, 414)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(37, 17)
        Me.lblDate.TabIndex = 8
        Me.lblDate.Text = "Date"
        '
        'lblDir
        '
        Me.lblDir.AutoSize = True
        Me.lblDir.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDir.ForeColor = System.Drawing.Color.Maroon
        Me.lblDir.Location = New System.Drawing.Point(10, 342)
        Me.lblDir.Name = "lblDir"
        Me.lblDir.Size = New System.Drawing.Size(166, 17)
        Me.lblDir.TabIndex = 9
        Me.lblDir.Text = "Répertoire de Sauvegarde"
        '
        'btnDir
        '
        Me.btnDir.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDir.ForeColor = System.Drawing.Color.Maroon
        Me.btnDir.Location = New System.Drawing.Point(712, 335)
        Me.btnDir.Name = "btnDir"
        Me.btnDir.Size = New System.Drawing.Size(40, 27)
        Me.btnDir.TabIndex = 16
        Me.btnDir.Text = "..."
        Me.btnDir.UseVisualStyleBackColor = True
        '
        'txtTrans
        '
        Me.txtTrans.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtTrans.Location = New System.Drawing.Point(181, 245)
        Me.txtTrans.Name = "txtTrans"
        Me.txtTrans.Size = New System.Drawing.Size(181, 16)
        Me.txtTrans.TabIndex = 12
        Me.txtTrans.Text = "Femto V1"
        '
        'txtTournoi
        '
        Me.txtTournoi.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtTournoi.Location = New System.Drawing.Point(181, 281)
        Me.txtTournoi.Multiline = True
        Me.txtTournoi.Name = "txtTournoi"
        Me.txtTournoi.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtTournoi.Size = New System.Drawing.Size(571, 48)
        Me.txtTournoi.TabIndex = 14
        '
        'txtDate
        '
        Me.txtDate.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDate.Location = New System.Drawing.Point(181, 416)
        Me.txtDate.Name = "txtDate"
        Me.txtDate.Size = New System.Drawing.Size(97, 16)
        Me.txtDate.TabIndex = 17
        '
        'txtDir
        '
        Me.txtDir.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDir.Location = New System.Drawing.Point(181, 342)
        Me.txtDir.Name = "txtDir"
        Me.txtDir.Size = New System.Drawing.Size(511, 16)
        Me.txtDir.TabIndex = 15
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(10, 445)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 20
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnRaz
        '
        Me.btnRaz.Location = New System.Drawing.Point(93, 445)
        Me.btnRaz.Name = "btnRaz"
        Me.btnRaz.Size = New System.Drawing.Size(75, 23)
        Me.btnRaz.TabIndex = 21
        Me.btnRaz.Text = "Effacer"
        Me.btnRaz.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(176, 445)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 22
        Me.btnCancel.Text = "Abandon"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'txtPendule
        '
        Me.txtPendule.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPendule.Location = New System.Drawing.Point(181, 173)
        Me.txtPendule.Name = "txtPendule"
        Me.txtPendule.Size = New System.Drawing.Size(28, 16)
        Me.txtPendule.TabIndex = 10
        Me.txtPendule.Text = "14"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Maroon
        Me.Label1.Location = New System.Drawing.Point(10, 173)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 17)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "Pendule (Min)"
        '
        'txtDelai
        '
        Me.txtDelai.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDelai.Location = New System.Drawing.Point(181, 209)
        Me.txtDelai.Name = "txtDelai"
        Me.txtDelai.Size = New System.Drawing.Size(28, 16)
        Me.txtDelai.TabIndex = 11
        Me.txtDelai.Text = "12"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Maroon
        Me.Label2.Location = New System.Drawing.Point(10, 209)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(74, 17)
        Me.Label2.TabIndex = 20
        Me.Label2.Text = "Délai (Sec)"
        '
        'lblXG
        '
        Me.lblXG.AutoSize = True
        Me.lblXG.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblXG.ForeColor = System.Drawing.Color.Maroon
        Me.lblXG.Location = New System.Drawing.Point(10, 382)
        Me.lblXG.Name = "lblXG"
        Me.lblXG.Size = New System.Drawing.Size(152, 17)
        Me.lblXG.TabIndex = 22
        Me.lblXG.Text = "eXtreme Gammon (XG)"
        '
        'txtXG
        '
        Me.txtXG.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtXG.Location = New System.Drawing.Point(181, 382)
        Me.txtXG.Name = "txtXG"
        Me.txtXG.Size = New System.Drawing.Size(511, 16)
        Me.txtXG.TabIndex = 18
        '
        'btnXG
        '
        Me.btnXG.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnXG.ForeColor = System.Drawing.Color.Maroon
        Me.btnXG.Location = New System.Drawing.Point(712, 375)
        Me.btnXG.Name = "btnXG"
        Me.btnXG.Size = New System.Drawing.Size(40, 27)
        Me.btnXG.TabIndex = 19
        Me.btnXG.Text = "..."
        Me.btnXG.UseVisualStyleBackColor = True
        '
        'lblMode
        '
        Me.lblMode.AutoSize = True
        Me.lblMode.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMode.ForeColor = System.Drawing.Color.Maroon
        Me.lblMode.Location = New System.Drawing.Point(383, 244)
        Me.lblMode.Name = "lblMode"
        Me.lblMode.Size = New System.Drawing.Size(145, 17)
        Me.lblMode.TabIndex = 28
        Me.lblMode.Text = "Mode de transcription"
        '
        'cmbMode
        '
        Me.cmbMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMode.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbMode.ForeColor = System.Drawing.Color.Maroon
        Me.cmbMode.Items.AddRange(New Object() {"Automatique (caméra)", "Manuel", "Manuel + diagnostic caméra"})
        Me.cmbMode.Location = New System.Drawing.Point(548, 240)
        Me.cmbMode.Name = "cmbMode"
        Me.cmbMode.Size = New System.Drawing.Size(204, 25)
        Me.cmbMode.TabIndex = 13
        '
        'lblTypeMatch
        '
        Me.lblTypeMatch.AutoSize = True
        Me.lblTypeMatch.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTypeMatch.ForeColor = System.Drawing.Color.Maroon
        Me.lblTypeMatch.Location = New System.Drawing.Point(383, 177)
        Me.lblTypeMatch.Name = "lblTypeMatch"
        Me.lblTypeMatch.Size = New System.Drawing.Size(98, 17)
        Me.lblTypeMatch.TabIndex = 29
        Me.lblTypeMatch.Text = "Type de match"
        '
        'cmbTypeMatch
        '
        Me.cmbTypeMatch.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTypeMatch.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbTypeMatch.ForeColor = System.Drawing.Color.Maroon
        Me.cmbTypeMatch.Items.AddRange(New Object() {"Championnat de France", "Tournoi Officiel (HSBT, Fédéral)", "Tournoi International", "Tournoi de Club", "Pôle France", "Entraînement", "Match Amical", "Test Femto"})
        Me.cmbTypeMatch.Location = New System.Drawing.Point(492, 173)
        Me.cmbTypeMatch.Name = "cmbTypeMatch"
        Me.cmbTypeMatch.Size = New System.Drawing.Size(260, 25)
        Me.cmbTypeMatch.TabIndex = 9
        '
        'lblSignalementCoupsIllegaux
        '
        Me.lblSignalementCoupsIllegaux.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSignalementCoupsIllegaux.ForeColor = System.Drawing.Color.Maroon
        Me.lblSignalementCoupsIllegaux.Location = New System.Drawing.Point(383, 203)
        Me.lblSignalementCoupsIllegaux.Name = "lblSignalementCoupsIllegaux"
        Me.lblSignalementCoupsIllegaux.Size = New System.Drawing.Size(369, 34)
        Me.lblSignalementCoupsIllegaux.TabIndex = 30
        '
        'chkSansPendule
        '
        Me.chkSansPendule.AutoSize = True
        Me.chkSansPendule.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSansPendule.ForeColor = System.Drawing.Color.Maroon
        Me.chkSansPendule.Location = New System.Drawing.Point(232, 171)
        Me.chkSansPendule.Name = "chkSansPendule"
        Me.chkSansPendule.Size = New System.Drawing.Size(110, 21)
        Me.chkSansPendule.TabIndex = 10
        Me.chkSansPendule.Text = "Sans pendule"
        Me.chkSansPendule.UseVisualStyleBackColor = True
        '
        'frmNewMatch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(762, 477)
        Me.Controls.Add(Me.chkSansPendule)
        Me.Controls.Add(Me.lblSignalementCoupsIllegaux)
        Me.Controls.Add(Me.cmbTypeMatch)
        Me.Controls.Add(Me.lblTypeMatch)
        Me.Controls.Add(Me.cmbMode)
        Me.Controls.Add(Me.txtEmailNoir)
        Me.Controls.Add(Me.txtEmailBlanc)
        Me.Controls.Add(Me.lblMode)
        Me.Controls.Add(Me.btnXG)
        Me.Controls.Add(Me.txtXG)
        Me.Controls.Add(Me.lblXG)
        Me.Controls.Add(Me.txtDelai)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtPendule)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnRaz)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtDir)
        Me.Controls.Add(Me.txtDate)
        Me.Controls.Add(Me.txtTournoi)
        Me.Controls.Add(Me.txtTrans)
        Me.Controls.Add(Me.btnDir)
        Me.Controls.Add(Me.lblDir)
        Me.Controls.Add(Me.lblDate)
        Me.Controls.Add(Me.lblTournoi)
        Me.Controls.Add(Me.lblTranscripteur)
        Me.Controls.Add(Me.cmbVideauMax)
        Me.Controls.Add(Me.lblVideauMax)
        Me.Controls.Add(Me.numLg)
        Me.Controls.Add(Me.lblLg)
        Me.Controls.Add(Me.cmbCouleurNoir)
        Me.Controls.Add(Me.cmbCouleurBlanc)
        Me.Controls.Add(Me.txtNoir)
        Me.Controls.Add(Me.txtBlanc)
        Me.Controls.Add(Me.lblNoir)
        Me.Controls.Add(Me.lblBlanc)
        Me.Name = "frmNewMatch"
        Me.Text = "Femto  Initialisation Match"
        CType(Me.numLg, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblBlanc As Label
    Friend WithEvents lblNoir As Label
    Friend WithEvents txtBlanc As TextBox
    Friend WithEvents txtNoir As TextBox
    Friend WithEvents txtEmailBlanc As TextBox
    Friend WithEvents txtEmailNoir As TextBox
    Friend WithEvents cmbCouleurBlanc As ComboBox
    Friend WithEvents cmbCouleurNoir As ComboBox
    Friend WithEvents lblLg As Label
    Friend WithEvents numLg As NumericUpDown
    Friend WithEvents lblVideauMax As Label
    Friend WithEvents cmbVideauMax As ComboBox
    Friend WithEvents lblTranscripteur As Label
    Friend WithEvents lblTournoi As Label
    Friend WithEvents lblDate As Label
    Friend WithEvents lblDir As Label
    Friend WithEvents btnDir As Button
    Friend WithEvents txtTrans As TextBox
    Friend WithEvents txtTournoi As TextBox
    Friend WithEvents txtDate As TextBox
    Friend WithEvents txtDir As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnRaz As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents txtPendule As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents txtDelai As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents lblXG As Label
    Friend WithEvents txtXG As TextBox
    Friend WithEvents btnXG As Button
    Friend WithEvents lblMode As Label
    Friend WithEvents cmbMode As ComboBox
    Friend WithEvents lblTypeMatch As Label
    Friend WithEvents cmbTypeMatch As ComboBox
    Friend WithEvents lblSignalementCoupsIllegaux As Label
    Friend WithEvents chkSansPendule As CheckBox
End Class
