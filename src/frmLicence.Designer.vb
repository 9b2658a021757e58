Partial Class frmLicence
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLicence))
        SuspendLayout()
        ' 
        ' frmLicence
        ' 
        ClientSize = New Size(284, 261)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmLicence"
        ResumeLayout(False)
    End Sub

End Class
