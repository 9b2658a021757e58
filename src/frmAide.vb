''' <summary>
''' Shows the local HTML help file in the webAide WebView2 control when the form loads, or closes at
''' once with a warning if the file is missing. WebView2 gets an environment whose user data folder
''' sits under the user's local application data, and only then is it pointed at the file. If
''' startup fails, the file opens in the system's default handler and the form still closes.
''' </summary>
Public Class frmAide

    Private Const ActiverDossierWebView2Utilisateur As Boolean = True
    Private Const ActiverAideDansNavigateurSiEchec As Boolean = True

    Private Sub OuvrirAideDansNavigateur(fichierAide As String)

        Try
            ' UseShellExecute lets the OS open the .html path with its associated program rather
            ' than trying to run it as an executable.
            Dim psi As New ProcessStartInfo(fichierAide) With {
                .UseShellExecute = True
            }
            Process.Start(psi)
        Catch ex As Exception
            ' The message gives the full path so the user can open it by hand.
            MessageBox.Show(Me,
                            $"Impossible d'afficher l'aide.{vbCrLf}{vbCrLf}Ouvrez ce fichier vous-même :{vbCrLf}{fichierAide}",
                            "Aide de Femto",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        End Try

    End Sub

    Private Async Sub frmAide_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim fichierAide As String = IO.Path.Combine(Application.StartupPath, "Aide", "femtoindex.html")

        If Not IO.File.Exists(fichierAide) Then
            MessageBox.Show(Me,
                            $"L'aide de Femto est introuvable :{vbCrLf}{fichierAide}{vbCrLf}{vbCrLf}Réinstallez la mise à jour de l'aide ou Femto.",
                            "Aide de Femto",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            ' Close is posted through BeginInvoke so it runs after Load has returned.
            BeginInvoke(Sub() Close())
            Exit Sub
        End If

        Try

            Dim dossierWebView2Utilisateur As String = Nothing
            If ActiverDossierWebView2Utilisateur Then
                dossierWebView2Utilisateur = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                                             "Femto",
                                                             "WebView2")
                ' CreateDirectory does nothing if the folder already exists.
                IO.Directory.CreateDirectory(dossierWebView2Utilisateur)
            End If

            ' A Nothing browser folder selects the installed runtime, and a Nothing data folder
            ' falls back to the default.
            Dim environnement As Microsoft.Web.WebView2.Core.CoreWebView2Environment =
                Await Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync(
                    Nothing, dossierWebView2Utilisateur, Nothing)

            ' Initialization must finish before Source is set, or setting Source would start
            ' WebView2 with a default environment.
            Await webAide.EnsureCoreWebView2Async(environnement)

            webAide.Source = New Uri(fichierAide)

        Catch ex As Exception

            ' Any failure to start WebView2 lands here, and the form closes either way.
            ' Under Mono the control paints through user32's BeginPaint, which is absent: hide it.
            If Environment.OSVersion.Platform = PlatformID.Unix Then webAide.Visible = False
            If ActiverAideDansNavigateurSiEchec Then
                OuvrirAideDansNavigateur(fichierAide)
            End If

            BeginInvoke(Sub() Close())

        End Try

    End Sub

End Class
