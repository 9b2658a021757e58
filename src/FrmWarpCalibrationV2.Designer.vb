Partial Class frmWarpCalibrationV2
    Inherits System.Windows.Forms.Form

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        TableLayoutPanel1 = New TableLayoutPanel()
        Panel1 = New Panel()
        StatusStrip1 = New StatusStrip()
        TableLayoutPanel2 = New TableLayoutPanel()
        pnlColor = New Panel()
        Panel2 = New Panel()
        Panel3 = New Panel()
        Button2 = New Button()
        Button1 = New Button()
        btnRectangle = New Button()
        Panel4 = New Panel()
        nudRotation = New NumericUpDown()
        lblRotation = New Label()
        btnDice2 = New Button()
        btnCube = New Button()
        btnFlecheClaire = New Button()
        btnFlecheSombre = New Button()
        btnFond = New Button()
        btnBordure = New Button()
        btnDice1 = New Button()
        btnChecker2 = New Button()
        btnChecker1 = New Button()
        btnLoadModel = New Button()
        btnSaveModel = New Button()
        btnQuitter = New Button()
        Label1 = New Label()
        txtAdresse = New TextBox()
        btnPhoto = New Button()
        btnRechercheCamera = New Button()
        btnVerifierCadres = New Button()
        TableLayoutPanel3 = New TableLayoutPanel()
        picWarp = New PictureBox()
        picSource = New PictureBox()
        TableLayoutPanel1.SuspendLayout()
        Panel1.SuspendLayout()
        TableLayoutPanel2.SuspendLayout()
        Panel3.SuspendLayout()
        Panel4.SuspendLayout()
        CType(nudRotation, ComponentModel.ISupportInitialize).BeginInit()
        TableLayoutPanel3.SuspendLayout()
        CType(picWarp, ComponentModel.ISupportInitialize).BeginInit()
        CType(picSource, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.ColumnCount = 2
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 94.09722F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 5.9027777F))
        TableLayoutPanel1.Controls.Add(Panel1, 0, 2)
        TableLayoutPanel1.Controls.Add(TableLayoutPanel2, 1, 0)
        TableLayoutPanel1.Controls.Add(Panel4, 0, 0)
        TableLayoutPanel1.Controls.Add(TableLayoutPanel3, 0, 1)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 3
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 90F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 95.13678F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 4.863222F))
        TableLayoutPanel1.Size = New Size(1440, 810)
        TableLayoutPanel1.TabIndex = 8
        ' 
        ' Panel1
        ' 
        Panel1.Controls.Add(StatusStrip1)
        Panel1.Dock = DockStyle.Fill
        Panel1.Location = New Point(3, 777)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(1349, 30)
        Panel1.TabIndex = 4
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.Location = New Point(0, 8)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Size = New Size(1349, 22)
        StatusStrip1.TabIndex = 0
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' TableLayoutPanel2
        ' 
        TableLayoutPanel2.ColumnCount = 1
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel2.Controls.Add(pnlColor, 0, 0)
        TableLayoutPanel2.Controls.Add(Panel2, 0, 2)
        TableLayoutPanel2.Controls.Add(Panel3, 0, 3)
        TableLayoutPanel2.Dock = DockStyle.Fill
        TableLayoutPanel2.Location = New Point(1358, 3)
        TableLayoutPanel2.Name = "TableLayoutPanel2"
        TableLayoutPanel2.RowCount = 4
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Absolute, 60F))
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Absolute, 116F))
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Absolute, 8F))
        TableLayoutPanel2.Size = New Size(79, 84)
        TableLayoutPanel2.TabIndex = 7
        ' 
        ' pnlColor
        ' 
        pnlColor.Location = New Point(3, 3)
        pnlColor.Name = "pnlColor"
        pnlColor.Size = New Size(36, 54)
        pnlColor.TabIndex = 7
        ' 
        ' Panel2
        ' 
        Panel2.Dock = DockStyle.Fill
        Panel2.Location = New Point(3, 93)
        Panel2.Name = "Panel2"
        Panel2.Size = New Size(73, 110)
        Panel2.TabIndex = 8
        ' 
        ' Panel3
        ' 
        Panel3.Controls.Add(Button2)
        Panel3.Controls.Add(Button1)
        Panel3.Controls.Add(btnRectangle)
        Panel3.Location = New Point(3, 209)
        Panel3.Name = "Panel3"
        Panel3.Size = New Size(36, 2)
        Panel3.TabIndex = 9
        ' 
        ' Button2
        ' 
        Button2.AutoSize = True
        Button2.Location = New Point(3, 65)
        Button2.Name = "Button2"
        Button2.Size = New Size(88, 25)
        Button2.TabIndex = 2
        Button2.Text = "Rectangle"
        Button2.UseVisualStyleBackColor = True
        ' 
        ' Button1
        ' 
        Button1.AutoSize = True
        Button1.Location = New Point(3, 34)
        Button1.Name = "Button1"
        Button1.Size = New Size(88, 25)
        Button1.TabIndex = 1
        Button1.Text = "Rectangle"
        Button1.UseVisualStyleBackColor = True
        ' 
        ' btnRectangle
        ' 
        btnRectangle.AutoSize = True
        btnRectangle.Location = New Point(3, 3)
        btnRectangle.Name = "btnRectangle"
        btnRectangle.Size = New Size(88, 25)
        btnRectangle.TabIndex = 0
        btnRectangle.Text = "Rectangle"
        btnRectangle.UseVisualStyleBackColor = True
        ' 
        ' Panel4
        ' 
        Panel4.Controls.Add(nudRotation)
        Panel4.Controls.Add(lblRotation)
        Panel4.Controls.Add(btnDice2)
        Panel4.Controls.Add(btnCube)
        Panel4.Controls.Add(btnFlecheClaire)
        Panel4.Controls.Add(btnFlecheSombre)
        Panel4.Controls.Add(btnFond)
        Panel4.Controls.Add(btnBordure)
        Panel4.Controls.Add(btnDice1)
        Panel4.Controls.Add(btnChecker2)
        Panel4.Controls.Add(btnChecker1)
        Panel4.Controls.Add(btnLoadModel)
        Panel4.Controls.Add(btnSaveModel)
        Panel4.Controls.Add(btnQuitter)
        Panel4.Controls.Add(Label1)
        Panel4.Controls.Add(txtAdresse)
        Panel4.Controls.Add(btnPhoto)
        Panel4.Controls.Add(btnRechercheCamera)
        Panel4.Controls.Add(btnVerifierCadres)
        Panel4.Dock = DockStyle.Fill
        Panel4.Location = New Point(3, 3)
        Panel4.Name = "Panel4"
        Panel4.Size = New Size(1349, 84)
        Panel4.TabIndex = 8
        ' 
        ' nudRotation
        ' 
        nudRotation.Location = New Point(700, 1)
        nudRotation.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        nudRotation.Minimum = New Decimal(New Integer() {1, 0, 0, Integer.MinValue})
        nudRotation.Name = "nudRotation"
        nudRotation.Size = New Size(70, 23)
        nudRotation.TabIndex = 23
        nudRotation.TextAlign = HorizontalAlignment.Right
        ' 
        ' lblRotation
        ' 
        lblRotation.AutoSize = True
        lblRotation.Location = New Point(520, 5)
        lblRotation.Name = "lblRotation"
        lblRotation.Size = New Size(109, 15)
        lblRotation.TabIndex = 22
        lblRotation.Text = "Rotation photo (°) :"
        ' 
        ' btnDice2
        ' 
        btnDice2.Location = New Point(1155, 16)
        btnDice2.Name = "btnDice2"
        btnDice2.Size = New Size(65, 23)
        btnDice2.TabIndex = 17
        btnDice2.Text = "Dé 2"
        btnDice2.UseVisualStyleBackColor = True
        ' 
        ' btnCube
        ' 
        btnCube.Location = New Point(1221, 16)
        btnCube.Name = "btnCube"
        btnCube.Size = New Size(65, 23)
        btnCube.TabIndex = 13
        btnCube.Text = "Videau"
        btnCube.UseVisualStyleBackColor = True
        ' 
        ' btnFlecheClaire
        ' 
        btnFlecheClaire.Location = New Point(883, 57)
        btnFlecheClaire.Name = "btnFlecheClaire"
        btnFlecheClaire.Size = New Size(85, 23)
        btnFlecheClaire.TabIndex = 18
        btnFlecheClaire.Text = "Flèche claire"
        btnFlecheClaire.UseVisualStyleBackColor = True
        ' 
        ' btnFlecheSombre
        ' 
        btnFlecheSombre.Location = New Point(974, 57)
        btnFlecheSombre.Name = "btnFlecheSombre"
        btnFlecheSombre.Size = New Size(109, 23)
        btnFlecheSombre.TabIndex = 19
        btnFlecheSombre.Text = "Flèche sombre"
        btnFlecheSombre.UseVisualStyleBackColor = True
        ' 
        ' btnFond
        ' 
        btnFond.Location = New Point(1089, 57)
        btnFond.Name = "btnFond"
        btnFond.Size = New Size(65, 23)
        btnFond.TabIndex = 20
        btnFond.Text = "Fond"
        btnFond.UseVisualStyleBackColor = True
        ' 
        ' btnBordure
        ' 
        btnBordure.Location = New Point(1153, 57)
        btnBordure.Name = "btnBordure"
        btnBordure.Size = New Size(65, 23)
        btnBordure.TabIndex = 21
        btnBordure.Text = "Bordure"
        btnBordure.UseVisualStyleBackColor = True
        ' 
        ' btnDice1
        ' 
        btnDice1.Location = New Point(1089, 16)
        btnDice1.Name = "btnDice1"
        btnDice1.Size = New Size(65, 23)
        btnDice1.TabIndex = 12
        btnDice1.Text = "Dé 1"
        btnDice1.UseVisualStyleBackColor = True
        ' 
        ' btnChecker2
        ' 
        btnChecker2.Location = New Point(974, 3)
        btnChecker2.Name = "btnChecker2"
        btnChecker2.Size = New Size(75, 36)
        btnChecker2.TabIndex = 11
        btnChecker2.Text = "Joueur 2"
        btnChecker2.UseVisualStyleBackColor = True
        ' 
        ' btnChecker1
        ' 
        btnChecker1.Location = New Point(883, 3)
        btnChecker1.Name = "btnChecker1"
        btnChecker1.Size = New Size(85, 36)
        btnChecker1.TabIndex = 10
        btnChecker1.Text = "Joueur 1"
        btnChecker1.UseVisualStyleBackColor = True
        ' 
        ' btnLoadModel
        ' 
        btnLoadModel.Location = New Point(264, 26)
        btnLoadModel.Name = "btnLoadModel"
        btnLoadModel.Size = New Size(127, 23)
        btnLoadModel.TabIndex = 9
        btnLoadModel.Text = "Chargement Modèle"
        btnLoadModel.UseVisualStyleBackColor = True
        ' 
        ' btnSaveModel
        ' 
        btnSaveModel.Location = New Point(111, 26)
        btnSaveModel.Name = "btnSaveModel"
        btnSaveModel.Size = New Size(121, 23)
        btnSaveModel.TabIndex = 8
        btnSaveModel.Text = "Sauvegarde Modèle"
        btnSaveModel.UseVisualStyleBackColor = True
        ' 
        ' btnQuitter
        ' 
        btnQuitter.Location = New Point(423, 26)
        btnQuitter.Name = "btnQuitter"
        btnQuitter.Size = New Size(75, 23)
        btnQuitter.TabIndex = 6
        btnQuitter.Text = "Quitter"
        btnQuitter.UseVisualStyleBackColor = True
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(9, 3)
        Label1.Name = "Label1"
        Label1.Size = New Size(96, 15)
        Label1.TabIndex = 2
        Label1.Text = "Adresse caméra :"
        ' 
        ' txtAdresse
        ' 
        txtAdresse.Location = New Point(111, 0)
        txtAdresse.Name = "txtAdresse"
        txtAdresse.Size = New Size(221, 23)
        txtAdresse.TabIndex = 3
        txtAdresse.Text = "192.168.1.150:8080"
        ' 
        ' btnPhoto
        ' 
        btnPhoto.Location = New Point(4, 26)
        btnPhoto.Name = "btnPhoto"
        btnPhoto.Size = New Size(75, 23)
        btnPhoto.TabIndex = 0
        btnPhoto.Text = "Photo"
        btnPhoto.UseVisualStyleBackColor = True
        ' 
        ' btnRechercheCamera
        ' 
        btnRechercheCamera.Location = New Point(338, 0)
        btnRechercheCamera.Name = "btnRechercheCamera"
        btnRechercheCamera.Size = New Size(90, 23)
        btnRechercheCamera.TabIndex = 26
        btnRechercheCamera.Text = "Rechercher"
        btnRechercheCamera.UseVisualStyleBackColor = True
        ' 
        ' btnVerifierCadres
        ' 
        btnVerifierCadres.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnVerifierCadres.BackColor = Color.FromArgb(CByte(46), CByte(139), CByte(87))
        btnVerifierCadres.FlatAppearance.BorderColor = Color.FromArgb(CByte(255), CByte(214), CByte(102))
        btnVerifierCadres.FlatAppearance.BorderSize = 2
        btnVerifierCadres.FlatStyle = FlatStyle.Flat
        btnVerifierCadres.Font = New Font("Segoe UI", 10F, FontStyle.Bold)
        btnVerifierCadres.ForeColor = Color.White
        btnVerifierCadres.Location = New Point(1254, 3)
        btnVerifierCadres.Name = "btnVerifierCadres"
        btnVerifierCadres.Size = New Size(110, 48)
        btnVerifierCadres.TabIndex = 27
        btnVerifierCadres.Text = "Vérification"
        btnVerifierCadres.UseVisualStyleBackColor = False
        ' 
        ' TableLayoutPanel3
        ' 
        TableLayoutPanel3.ColumnCount = 2
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel3.Controls.Add(picWarp, 1, 0)
        TableLayoutPanel3.Controls.Add(picSource, 0, 0)
        TableLayoutPanel3.Dock = DockStyle.Fill
        TableLayoutPanel3.Location = New Point(3, 93)
        TableLayoutPanel3.Name = "TableLayoutPanel3"
        TableLayoutPanel3.RowCount = 1
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel3.Size = New Size(1349, 678)
        TableLayoutPanel3.TabIndex = 9
        ' 
        ' picWarp
        ' 
        picWarp.BackColor = Color.Black
        picWarp.BorderStyle = BorderStyle.FixedSingle
        picWarp.Dock = DockStyle.Fill
        picWarp.Location = New Point(677, 3)
        picWarp.Name = "picWarp"
        picWarp.Size = New Size(669, 672)
        picWarp.SizeMode = PictureBoxSizeMode.Zoom
        picWarp.TabIndex = 7
        picWarp.TabStop = False
        ' 
        ' picSource
        ' 
        picSource.BackColor = Color.Black
        picSource.BorderStyle = BorderStyle.FixedSingle
        picSource.Dock = DockStyle.Fill
        picSource.Location = New Point(3, 3)
        picSource.Name = "picSource"
        picSource.Size = New Size(668, 672)
        picSource.SizeMode = PictureBoxSizeMode.Zoom
        picSource.TabIndex = 6
        picSource.TabStop = False
        ' 
        ' frmWarpCalibrationV2
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        Font = New Font("Segoe UI", 9F)
        ClientSize = New Size(1440, 810)
        Controls.Add(TableLayoutPanel1)
        Name = "frmWarpCalibrationV2"
        Text = "Calibration"
        WindowState = FormWindowState.Maximized
        TableLayoutPanel1.ResumeLayout(False)
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        TableLayoutPanel2.ResumeLayout(False)
        Panel3.ResumeLayout(False)
        Panel3.PerformLayout()
        Panel4.ResumeLayout(False)
        Panel4.PerformLayout()
        CType(nudRotation, ComponentModel.ISupportInitialize).EndInit()
        TableLayoutPanel3.ResumeLayout(False)
        CType(picWarp, ComponentModel.ISupportInitialize).EndInit()
        CType(picSource, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
End Class
