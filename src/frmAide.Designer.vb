<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmAide
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        webAide = New Microsoft.Web.WebView2.WinForms.WebView2()
        CType(webAide, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' webAide
        ' 
        webAide.AllowExternalDrop = True
        webAide.CreationProperties = Nothing
        webAide.DefaultBackgroundColor = Color.White
        webAide.Dock = DockStyle.Fill
        webAide.Location = New Point(0, 0)
        webAide.Name = "webAide"
        webAide.Size = New Size(800, 822)
        webAide.TabIndex = 0
        webAide.ZoomFactor = 1D
        ' 
        ' frmAide
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 822)
        Controls.Add(webAide)
        Name = "frmAide"
        Text = "frmAide"
        WindowState = FormWindowState.Maximized
        CType(webAide, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents webAide As Microsoft.Web.WebView2.WinForms.WebView2
End Class
