<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAPropos
    Inherits System.Windows.Forms.Form

    'Form écrase la méthode Dispose pour nettoyer la liste des composants.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAPropos))
        Me.lblTitre = New System.Windows.Forms.Label()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblCopyright = New System.Windows.Forms.Label()
        Me.lblComposants = New System.Windows.Forms.Label()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lnkOpenCvSharp = New System.Windows.Forms.LinkLabel()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.txtFemto = New System.Windows.Forms.RichTextBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblInstallation = New System.Windows.Forms.Label()
        Me.btnCopierVersions = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTitre
        '
        Me.lblTitre.AutoSize = True
        Me.lblTitre.Font = New System.Drawing.Font("Mistral", 32.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitre.ForeColor = System.Drawing.Color.Maroon
        Me.lblTitre.Location = New System.Drawing.Point(20, 6)
        Me.lblTitre.Name = "lblTitre"
        Me.lblTitre.Size = New System.Drawing.Size(124, 52)
        Me.lblTitre.TabIndex = 0
        Me.lblTitre.Text = "FEMTO"
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Location = New System.Drawing.Point(24, 197)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(45, 15)
        Me.lblVersion.TabIndex = 2
        Me.lblVersion.Text = "Version"
        '
        'lblCopyright
        '
        Me.lblCopyright.AutoSize = True
        Me.lblCopyright.Location = New System.Drawing.Point(24, 219)
        Me.lblCopyright.Name = "lblCopyright"
        Me.lblCopyright.Size = New System.Drawing.Size(60, 15)
        Me.lblCopyright.TabIndex = 3
        Me.lblCopyright.Text = "Copyright"
        '
        'lblComposants
        '
        Me.lblComposants.AutoSize = True
        Me.lblComposants.Location = New System.Drawing.Point(24, 241)
        Me.lblComposants.Name = "lblComposants"
        Me.lblComposants.Size = New System.Drawing.Size(74, 15)
        Me.lblComposants.TabIndex = 4
        Me.lblComposants.Text = "Composants"
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(24, 272)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(339, 45)
        Me.lblDescription.TabIndex = 5
        Me.lblDescription.Text = "Transcription de parties de backgammon à partir de photos : reconnaissance des dé" & _
    "s et des dames."
        '
        'lnkOpenCvSharp
        '
        Me.lnkOpenCvSharp.AutoSize = True
        Me.lnkOpenCvSharp.Location = New System.Drawing.Point(24, 319)
        Me.lnkOpenCvSharp.Name = "lnkOpenCvSharp"
        Me.lnkOpenCvSharp.Size = New System.Drawing.Size(140, 15)
        Me.lnkOpenCvSharp.TabIndex = 6
        Me.lnkOpenCvSharp.TabStop = True
        Me.lnkOpenCvSharp.Text = "OpenCvSharp sur GitHub"
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(551, 299)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(85, 28)
        Me.btnOK.TabIndex = 7
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'txtFemto
        '
        Me.txtFemto.Location = New System.Drawing.Point(73, 58)
        Me.txtFemto.Name = "txtFemto"
        Me.txtFemto.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.txtFemto.Size = New System.Drawing.Size(299, 121)
        Me.txtFemto.TabIndex = 12
        Me.txtFemto.Text = "Feuille" & Global.Microsoft.VisualBasic.ChrW(10) & "d’Enregistrement d'un" & Global.Microsoft.VisualBasic.ChrW(10) & "     Mat par" & Global.Microsoft.VisualBasic.ChrW(10) & "        Traitement" & Global.Microsoft.VisualBasic.ChrW(10) & "          O" & _
    "ptique" & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(472, 58)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(164, 164)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 13
        Me.PictureBox1.TabStop = False
        '
        'lblInstallation
        '
        Me.lblInstallation.Location = New System.Drawing.Point(400, 232)
        Me.lblInstallation.Name = "lblInstallation"
        Me.lblInstallation.Size = New System.Drawing.Size(236, 48)
        Me.lblInstallation.TabIndex = 14
        Me.lblInstallation.Text = "Installation"
        '
        'btnCopierVersions
        '
        Me.btnCopierVersions.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCopierVersions.Location = New System.Drawing.Point(400, 299)
        Me.btnCopierVersions.Name = "btnCopierVersions"
        Me.btnCopierVersions.Size = New System.Drawing.Size(140, 28)
        Me.btnCopierVersions.TabIndex = 8
        Me.btnCopierVersions.Text = "Copier les versions"
        Me.btnCopierVersions.UseVisualStyleBackColor = True
        '
        'frmAPropos
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnOK
        Me.ClientSize = New System.Drawing.Size(650, 344)
        Me.Controls.Add(Me.btnCopierVersions)
        Me.Controls.Add(Me.lblInstallation)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.txtFemto)
        Me.Controls.Add(Me.lblTitre)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.lblCopyright)
        Me.Controls.Add(Me.lblComposants)
        Me.Controls.Add(Me.lnkOpenCvSharp)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblDescription)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAPropos"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "À Propos de Femto"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTitre As Label
    Friend WithEvents lblSousTitre As Label
    Friend WithEvents lblVersion As Label
    Friend WithEvents lblCopyright As Label
    Friend WithEvents lblComposants As Label
    Friend WithEvents lblDescription As Label
    Friend WithEvents lnkOpenCvSharp As LinkLabel
    Friend WithEvents btnOK As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents txtFemto As RichTextBox
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents lblInstallation As Label
    Friend WithEvents btnCopierVersions As Button
End Class
