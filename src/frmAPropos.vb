Imports OpenCvSharp

Public Class frmAPropos

    Private Const URL_OPENCVSHARP As String = "https://github.com/shimat/opencvsharp"

    Private Sub frmAPropos_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Dim nom As String = My.Application.Info.ProductName
        ' An empty or whitespace product name falls back to a fixed name, so the title never ends
        ' right after the prefix.
        If String.IsNullOrWhiteSpace(nom) Then nom = "Femto"
        Me.Text = "À propos de " & nom

        MettreEnValeurCaractere(txtFemto, 0, Color.Maroon)

        AfficherVersions()
        '
        ' Le copyright vient des informations de l'application ; s'il est
        ' absent, on s'appuie sur l'annee en cours.
        '
        Dim copyright As String = My.Application.Info.Copyright
        If String.IsNullOrWhiteSpace(copyright) Then
            copyright = String.Format("© {0}", Date.Today.Year)
        End If
        lblCopyright.Text = copyright
        lblComposants.Text = LireVersionsComposants()

        btnCopierVersions.Text = Traduction.Tr("frmAPropos.bouton.CopierVersions", "Copier les versions")
    End Sub

    Private Sub AfficherVersions()
        Dim versions As VersionsInstallees = VersionsInstallees.Lire()
        lblVersion.Text = Traduction.Tr("frmAPropos.version.Programme", "Version {0} — Femto V{1}", versions.VersionProgramme, versions.Majeure)

        ' Any state other than the two named ones, including an unexpected value, shows the
        ' out-of-installation message.
        Select Case versions.Etat
            Case VersionsInstallees.EtatInstallation.Installee
                Dim aide As String = versions.VersionAide
                ' When the help is the originally shipped one, its version is wrapped in the
                ' translated "original" wording before it goes on the second line.
                If versions.AideOrigine Then
                    aide = Traduction.Tr("frmAPropos.version.AideOrigine", "d'origine ({0})", versions.VersionAide)
                End If
                lblInstallation.Text =
                    Traduction.Tr("frmAPropos.version.Base", "Installé avec Femto_Setup_{0}", versions.VersionBase) & Environment.NewLine &
                    Traduction.Tr("frmAPropos.version.Aide", "Aide {0}", aide)

            Case VersionsInstallees.EtatInstallation.AncienneInstallation
                lblInstallation.Text = Traduction.Tr("frmAPropos.version.SansBase", "Installation ancienne : réinstaller l'installateur complet")

            Case Else
                lblInstallation.Text = Traduction.Tr("frmAPropos.version.HorsInstallation", "Exécution hors installation")
        End Select
    End Sub

    Private Sub MettreEnValeurCaractere(ByVal rtb As RichTextBox, ByVal position As Integer, ByVal couleur As Color)
        '
        ' Met en valeur les initiales F, E, M, T, O du texte du designer.
        '
        If position < 0 OrElse position >= rtb.TextLength Then Exit Sub

        Dim indexK() As Integer = {0, 10, 35, 51, 72}
        For Each i In indexK
            Dim longueur As Integer = 1

            ' Each listed offset gets one character recolored and set to bold 12-point in the
            ' box's own font family.
            rtb.Select(i, longueur)
            rtb.SelectionColor = couleur
            rtb.SelectionFont = New Font(rtb.Font.FontFamily, 12, FontStyle.Bold)

            rtb.Select(i, longueur)
        Next
    End Sub

    Private Function LireVersionsComposants() As String
        '
        ' On interroge OpenCvSharp pour ne pas maintenir un numéro codé en
        ' dur dans le formulaire.
        '
        Try
            Dim v As Version = GetType(OpenCvSharp.Cv2).Assembly.GetName().Version
            Dim openCV As String = OpenCvSharp.Cv2.GetVersionString()

            Return String.Format("OpenCvSharp {0}.{1}.{2} — OpenCV {3}", v.Major, v.Minor, v.Build, openCV)

        Catch ex As Exception
            ' Any failure while reading either version yields this fixed text, so the dialog still
            ' opens.
            Return "OpenCvSharp (version indisponible)"
        End Try
    End Function

    Private Sub btnCopierVersions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCopierVersions.Click
        ' The lines are taken from the labels as Load left them, so the copied text matches what
        ' is displayed.
        Dim lignes As New List(Of String) From {
            "Femto",
            lblVersion.Text,
            lblInstallation.Text,
            lblComposants.Text,
            "Windows " & Environment.OSVersion.Version.ToString() & If(Environment.Is64BitOperatingSystem, " (64 bits)", "")
        }

        Try
            Clipboard.SetText(String.Join(Environment.NewLine, lignes))
            ' The caption changes only after the clipboard write succeeds, and this serves as the
            ' confirmation.
            btnCopierVersions.Text = Traduction.Tr("frmAPropos.bouton.VersionsCopiees", "Versions copiées")

        Catch ex As Exception
            MessageBox.Show("Impossible de copier : " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub lnkOpenCvSharp_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnkOpenCvSharp.LinkClicked
        Try
            ' With shell execution the address goes to the system's default handler instead of
            ' being run as a program. LinkVisited is set only if the start succeeds.
            Process.Start(New ProcessStartInfo(URL_OPENCVSHARP) With {.UseShellExecute = True})
            lnkOpenCvSharp.LinkVisited = True

        Catch ex As Exception
            MessageBox.Show("Impossible d'ouvrir le lien : " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
