<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfiguration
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
        Me.lblLangue = New System.Windows.Forms.Label()
        Me.cboLangue = New System.Windows.Forms.ComboBox()
        Me.lblEmail = New System.Windows.Forms.Label()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.chkCopieMat = New System.Windows.Forms.CheckBox()
        Me.lblRemarque = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnAnnuler = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblLangue
        '
        Me.lblLangue.AutoSize = True
        Me.lblLangue.Location = New System.Drawing.Point(15, 21)
        Me.lblLangue.Name = "lblLangue"
        Me.lblLangue.Size = New System.Drawing.Size(51, 15)
        Me.lblLangue.TabIndex = 0
        Me.lblLangue.Text = "Langue :"
        '
        'cboLangue
        '
        Me.cboLangue.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLangue.FormattingEnabled = True
        Me.cboLangue.Location = New System.Drawing.Point(150, 18)
        Me.cboLangue.Name = "cboLangue"
        Me.cboLangue.Size = New System.Drawing.Size(300, 23)
        Me.cboLangue.TabIndex = 1
        '
        'lblEmail
        '
        Me.lblEmail.AutoSize = True
        Me.lblEmail.Location = New System.Drawing.Point(15, 60)
        Me.lblEmail.Name = "lblEmail"
        Me.lblEmail.Size = New System.Drawing.Size(80, 15)
        Me.lblEmail.TabIndex = 2
        Me.lblEmail.Text = "Votre e-mail :"
        '
        'txtEmail
        '
        Me.txtEmail.Location = New System.Drawing.Point(150, 57)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(300, 23)
        Me.txtEmail.TabIndex = 3
        '
        'chkCopieMat
        '
        Me.chkCopieMat.AutoSize = True
        Me.chkCopieMat.Location = New System.Drawing.Point(150, 92)
        Me.chkCopieMat.Name = "chkCopieMat"
        Me.chkCopieMat.Size = New System.Drawing.Size(279, 19)
        Me.chkCopieMat.TabIndex = 4
        Me.chkCopieMat.Text = "Recevoir une copie du fichier .mat de chaque match"
        Me.chkCopieMat.UseVisualStyleBackColor = True
        '
        'lblRemarque
        '
        Me.lblRemarque.ForeColor = System.Drawing.SystemColors.GrayText
        Me.lblRemarque.Location = New System.Drawing.Point(15, 130)
        Me.lblRemarque.Name = "lblRemarque"
        Me.lblRemarque.Size = New System.Drawing.Size(435, 46)
        Me.lblRemarque.TabIndex = 5
        Me.lblRemarque.Text = "La fenêtre principale est entièrement traduite au prochain démarrage de Femto."
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(264, 178)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(90, 28)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnAnnuler
        '
        Me.btnAnnuler.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnAnnuler.Location = New System.Drawing.Point(360, 178)
        Me.btnAnnuler.Name = "btnAnnuler"
        Me.btnAnnuler.Size = New System.Drawing.Size(90, 28)
        Me.btnAnnuler.TabIndex = 7
        Me.btnAnnuler.Text = "Annuler"
        Me.btnAnnuler.UseVisualStyleBackColor = True
        '
        'frmConfiguration
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnAnnuler
        Me.ClientSize = New System.Drawing.Size(468, 222)
        Me.Controls.Add(Me.btnAnnuler)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblRemarque)
        Me.Controls.Add(Me.chkCopieMat)
        Me.Controls.Add(Me.txtEmail)
        Me.Controls.Add(Me.lblEmail)
        Me.Controls.Add(Me.cboLangue)
        Me.Controls.Add(Me.lblLangue)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfiguration"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Configuration"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblLangue As Label
    Friend WithEvents cboLangue As ComboBox
    Friend WithEvents lblEmail As Label
    Friend WithEvents txtEmail As TextBox
    Friend WithEvents chkCopieMat As CheckBox
    Friend WithEvents lblRemarque As Label
    Friend WithEvents btnOK As Button
    Friend WithEvents btnAnnuler As Button
End Class
