Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class frmLicence
    Inherits Form

    Private ReadOnly lblExplication As Label
    Private ReadOnly lblCodeTitre As Label
    Private ReadOnly txtCodeMachine As TextBox
    Private ReadOnly btnCopierCode As Button
    Private ReadOnly lblCleTitre As Label
    Private ReadOnly txtCle As TextBox
    Private ReadOnly btnVerifier As Button
    Private ReadOnly lblEtat As Label
    Private ReadOnly btnEmail As Button
    Private ReadOnly btnFermer As Button
    Private ReadOnly lblTarif As Label
    Private ReadOnly lnkDemandeCle As LinkLabel

    Private Const AdresseDemandeCle As String = "contact@editeur.example"

    ' Affichage temporaire des boutons de demande et de transfert de clé, en
    ' attendant un moyen d'acquisition en ligne (formulaire / paiement).
    Private Const BoutonTransfertToujoursVisible As Boolean = True

    ''' <summary>Vrai tant que la licence du PC est valide.</summary>
    Public Property LicenceActive As Boolean

    ''' <summary>
    ''' Construit entièrement par code un petit gestionnaire de licence.
    ''' </summary>
    Public Sub New(Optional resultat As Licence.ResultatLicence = Nothing)

        lblExplication = New Label()
        lblCodeTitre = New Label()
        txtCodeMachine = New TextBox()
        btnCopierCode = New Button()
        lblCleTitre = New Label()
        txtCle = New TextBox()
        btnVerifier = New Button()
        lblEtat = New Label()
        btnEmail = New Button()
        btnFermer = New Button()
        lblTarif = New Label()
        lnkDemandeCle = New LinkLabel()

        Text = Traduction.Tr("frmLicence", "Licence Femto")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        Font = New System.Drawing.Font("Segoe UI", 10)
        ClientSize = New System.Drawing.Size(560, 490)
        Try
            ' If the icon cannot be read, the form keeps its current icon.
            Icon = System.Drawing.Icon.ExtractAssociatedIcon(System.Windows.Forms.Application.ExecutablePath)
        Catch
        End Try

        ' Explication
        lblExplication.SetBounds(20, 15, 520, 60)
        lblExplication.Text = Traduction.Tr("frmLicence.Explication", "Pour utiliser Femto, saisissez ou collez votre clé de licence ({0}, majuscules et minuscules respectées) puis cliquez sur « Activer / Vérifier », PC connecté à Internet. La licence est valable sur un seul PC : celui sur lequel elle est activée en premier.", "XXXXX-XXXXX-XXXXX-XXXXX-XXXXX")

        ' Code du PC
        lblCodeTitre.SetBounds(20, 85, 200, 22)
        lblCodeTitre.Text = Traduction.Tr("frmLicence.CodeTitre", "Code de ce PC :")
        txtCodeMachine.SetBounds(20, 110, 200, 30)
        txtCodeMachine.ReadOnly = True
        txtCodeMachine.Font = New System.Drawing.Font("Consolas", 14, System.Drawing.FontStyle.Bold)
        txtCodeMachine.Text = Licence.CodeMachine
        btnCopierCode.SetBounds(230, 109, 110, 32)
        btnCopierCode.Text = Traduction.Tr("frmLicence.Copier", "Copier")
        AddHandler btnCopierCode.Click, Sub() Clipboard.SetText(txtCodeMachine.Text)

        ' Clé de licence
        lblCleTitre.SetBounds(20, 155, 200, 22)
        lblCleTitre.Text = Traduction.Tr("frmLicence.CleTitre", "Clé de licence :")
        txtCle.SetBounds(20, 180, 370, 30)
        txtCle.Font = New System.Drawing.Font("Consolas", 14, System.Drawing.FontStyle.Bold)
        ' Normal keeps the case as typed.
        txtCle.CharacterCasing = CharacterCasing.Normal  ' les minuscules sont significatives
        ' 40 leaves room for the 25 characters, four dashes and stray spaces.
        txtCle.MaxLength = 40
        txtCle.Text = Licence.CleEnregistree()
        btnVerifier.SetBounds(400, 179, 140, 32)
        btnVerifier.Text = Traduction.Tr("frmLicence.Verifier", "Activer / Vérifier")
        AddHandler btnVerifier.Click, AddressOf Verifier_Click

        ' État
        lblEtat.SetBounds(20, 225, 520, 110)
        lblEtat.BorderStyle = BorderStyle.FixedSingle
        lblEtat.Padding = New Padding(6)

        ' Tarif puis demande de clé, sous le cadre d'information.
        lblTarif.SetBounds(20, 348, 520, 24)
        lblTarif.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        lblTarif.ForeColor = Color.Maroon
        lblTarif.Text = Traduction.Tr("frmLicence.Tarif", "Tarif : 70€ pour une licence à vie pour un poste, mises à jour incluses.")

        lnkDemandeCle.SetBounds(20, 374, 520, 64)
        lnkDemandeCle.Text = Traduction.Tr("frmLicence.DemandeCle", "Pour obtenir une clé, envoyez un mail à l'adresse suivante :{0}{1}{0}en indiquant le code de ce PC, votre nom/prénom ainsi que votre e-mail.", vbCrLf, AdresseDemandeCle)
        ' Le lien vers la messagerie doit viser l'adresse seule, et non toute la
        ' phrase : on repère précisément la plage de caractères de l'adresse.
        Dim posAdresse As Integer = lnkDemandeCle.Text.IndexOf(AdresseDemandeCle, StringComparison.Ordinal)
        ' The search is ordinal. If a translation drops the address, the whole sentence becomes
        ' the link, so a click still opens the mail.
        If posAdresse >= 0 Then
            lnkDemandeCle.LinkArea = New LinkArea(posAdresse, AdresseDemandeCle.Length)
        Else
            lnkDemandeCle.LinkArea = New LinkArea(0, lnkDemandeCle.Text.Length)
        End If
        AddHandler lnkDemandeCle.LinkClicked, AddressOf DemandeCle_LinkClicked

        ' Demande de transfert de la licence sur le PC courant (ouvre la
        ' messagerie avec un modèle pré-rempli).
        btnEmail.SetBounds(20, 442, 250, 34)
        btnEmail.Text = Traduction.Tr("frmLicence.Transfert", "Demander le transfert")
        btnEmail.Visible = True
        AddHandler btnEmail.Click, AddressOf Email_Click

        ' Fermer
        btnFermer.SetBounds(430, 442, 110, 34)
        btnFermer.Text = Traduction.Tr("frmLicence.Fermer", "Fermer")
        btnFermer.DialogResult = DialogResult.Cancel
        CancelButton = btnFermer
        ' Enter runs the verification.
        AcceptButton = btnVerifier

        Controls.AddRange(New Control() {lblExplication, lblCodeTitre, txtCodeMachine, btnCopierCode, lblCleTitre, txtCle, btnVerifier, lblEtat, lblTarif, lnkDemandeCle, btnEmail, btnFermer})

        ' Un texte multiligne tronqué est agrandi pour ne rien perdre, et les
        ' contrôles placés en dessous sont décalés d'autant.
        AgrandirSiNecessaire(lblExplication)
        AgrandirSiNecessaire(lblTarif)
        AgrandirSiNecessaire(lnkDemandeCle)

        ' Without a result the state box stays empty until the first check.
        If resultat IsNot Nothing Then AfficherResultat(resultat)
    End Sub

    ''' <summary>
    ''' Agrandit le contrôle si son texte dépasse sa hauteur : les contrôles
    ''' placés au-dessous sont décalés de l'excédent, et le formulaire grandit
    ''' d'autant.
    ''' </summary>
    Private Sub AgrandirSiNecessaire(texte As Control)
        ' honteux is the wrapped text height at the control's width, plus vertical padding and a
        ' 4-pixel margin, minus the current height. For example, 80 measured, padding 0 and height
        ' 60 give 80 + 0 + 4 - 60 = 24. Zero or less means the text already fits.
        Dim honteux As Integer = TextRenderer.MeasureText(texte.Text, texte.Font, New Size(texte.Width, Int32.MaxValue), TextFormatFlags.WordBreak Or TextFormatFlags.TextBoxControl).Height + texte.Padding.Vertical + 4 - texte.Height
        If honteux <= 0 Then Exit Sub
        ' The bottom is taken before the control grows, so only controls that started at or below
        ' the old bottom move down.
        Dim basTexte As Integer = texte.Bottom
        ' This loop walks Controls, so it only works after the AddRange call in the constructor.
        For Each c As Control In Controls
            If c IsNot texte AndAlso c.Top >= basTexte Then c.Top += honteux
        Next
        texte.Height += honteux
        ClientSize = New System.Drawing.Size(ClientSize.Width, ClientSize.Height + honteux)
    End Sub

    Private Sub AfficherResultat(r As Licence.ResultatLicence)
        ' LicenceActive follows only the latest result.
        LicenceActive = r.Autorise
        lblEtat.Text = r.Message
        lblEtat.ForeColor = If(r.Autorise, Drawing.Color.DarkGreen,
                            If(r.Etat = Licence.EtatLicence.EnAttenteActivation, Drawing.Color.DarkGoldenrod, Drawing.Color.DarkRed))
        btnEmail.Visible = True
        btnFermer.Text = If(r.Autorise, Traduction.Tr("frmLicence.Continuer", "Continuer"), Traduction.Tr("frmLicence.Fermer", "Fermer"))
        ' Only an authorized result turns the close button into "Continuer" returning OK. Every
        ' other path, including Escape, returns Cancel to the caller.
        btnFermer.DialogResult = If(r.Autorise, DialogResult.OK, DialogResult.Cancel)
    End Sub

    Private Sub Verifier_Click(sender As Object, e As EventArgs)
        ' La clé manifestement saisie de travers est refusée tout de suite, sans
        ' aboutir au message englobant côté Licence.Controler.
        Dim erreurSaisie As String = ErreurSaisieTraduite(txtCle.Text)
        ' Typing errors return before any saving or online check. LicenceActive and the close
        ' button keep their previous state.
        If erreurSaisie <> "" Then
            lblEtat.ForeColor = Drawing.Color.DarkRed
            lblEtat.Text = erreurSaisie
            Exit Sub
        End If

        ' La clé saisie est normalisée ici, à la vérification, et non à la frappe.
        Dim cle As String = LicenceAlgo.NormaliserCle(txtCle.Text)
        txtCle.Text = cle
        ' The check runs on the UI thread. Disabling the button blocks a second click, and Refresh
        ' paints the waiting text before the form freezes.
        btnVerifier.Enabled = False
        lblEtat.ForeColor = Drawing.SystemColors.ControlText
        lblEtat.Text = Traduction.Tr("frmLicence.ControleEnCours", "Contrôle en cours…")
        lblEtat.Refresh()
        Cursor = Cursors.WaitCursor
        Try
            ' Controler receives no key, so the key is recorded first.
            Licence.EnregistrerCle(cle)
            AfficherResultat(Licence.Controler)
        Catch ex As Exception
            lblEtat.ForeColor = Drawing.Color.DarkRed
            lblEtat.Text = Traduction.Tr("frmLicence.ControleImpossible", "Contrôle impossible : {0}", ex.Message)
        Finally
            Cursor = Cursors.Default
            btnVerifier.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Traduction d'une erreur de saisie reconnue par l'algorithme : le
    ''' message de cette fiche est reconstruit ici, dans la langue de
    ''' l'interface — à maintenir aligné sur LicenceAlgo.ErreurSaisieCle.
    ''' </summary>
    Private Shared Function ErreurSaisieTraduite(saisie As String) As String
        ' LicenceAlgo alone decides whether the entry is wrong; only the wording is rebuilt here.
        ' An error that matches none of the checks below falls through to the generic "one
        ' character is wrong" message.
        If LicenceAlgo.ErreurSaisieCle(saisie) = "" Then Return ""

        ' Clé nettoyée : seuls les lettres et chiffres gardés, sans tirets ni
        ' espaces.
        Dim clé As New System.Text.StringBuilder
        ' A Nothing entry is treated as empty, and dashes and spaces are dropped before counting.
        For Each c As Char In (If(saisie, ""))
            If Char.IsLetterOrDigit(c) Then clé.Append(c)
        Next
        Dim s As String = clé.ToString

        If s = "" Then Return Traduction.Tr("frmLicence.errAucuneCle", "Aucune clé saisie.")

        ' 25 is five groups of five. For example, "ABCDE-FGHJK" counts as 10.
        If s.Length <> 25 Then
            Return Traduction.Tr("frmLicence.errLongueur",
                "Clé mal saisie : {0} caractères attendus ({1}), {2} saisi(s).",
                25.ToString, "XXXXX-XXXXX-XXXXX-XXXXX-XXXXX", s.Length.ToString)
        End If

        ' Bonne longueur mais un caractère absent de l'alphabet des clés :
        ' compliqué à voir à l'écran, donc signalé précisément.
        For Each c As Char In s
            ' The comparison is case-sensitive, and only the first character outside the key
            ' alphabet is reported.
            If "ABCDEFGHJKLMNPQRSTUVWXYZabdefghjmnqrty23456789".IndexOf(c) < 0 Then
                Return Traduction.Tr("frmLicence.errCaractere",
                    "Clé mal saisie : le caractère « {0} » n'est jamais utilisé dans les clés (pas de 0, 1, I, O, ni de minuscule c, i, k, l, o, p, s, u, v, w, x, z).",
                    c.ToString)
            End If
        Next

        ' Longueur et alphabet corrects : un caractère est faux.
        Return Traduction.Tr("frmLicence.errControle",
            "Clé mal saisie : un caractère est faux. Vérifiez chaque caractère, en respectant les majuscules et les minuscules.")
    End Function

    ''' <summary>
    ''' Ouvre un nouveau message dans le client de messagerie par défaut, via
    ''' une URI mailto:.
    ''' </summary>
    Private Sub OuvrirMessagerie(objet As String, corps As String, messageSecours As String)
        ' Subject and body are percent-encoded, so spaces, accents and line breaks such as CRLF as
        ' %0D%0A survive in the URI.
        Dim mailto As String = "mailto:" & AdresseDemandeCle & "?subject=" & Uri.EscapeDataString(objet) & "&body=" & Uri.EscapeDataString(corps)
        Try
            ' UseShellExecute must be True on .NET 8 for a mailto URI to reach the associated mail
            ' client.
            Process.Start(New ProcessStartInfo(mailto) With {.UseShellExecute = True})
        Catch ex As Exception
            ' Repli, au cas où aucun client de messagerie n'est associé au schéma
            ' mailto : l'adresse est copiée pour un envoi manuel.
            Try : Clipboard.SetText(AdresseDemandeCle) : Catch : End Try
            MessageBox.Show(Me, messageSecours, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub DemandeCle_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        ' Modèle de message pré-rempli avec le code de ce PC (lu directement dans
        ' le champ de la fiche).
        Dim corps As String = Traduction.Tr("frmLicence.mailDemandeCorps",
            "Bonjour Paul,{0}{0}Je souhaite acheter une licence Femto (70€, licence à vie pour un poste, mises à jour incluses).{0}Code de mon PC : {1}{0}Nom / prénom : {0}E-mail : {0}",
            vbCrLf, txtCodeMachine.Text)
        OuvrirMessagerie(Traduction.Tr("frmLicence.mailDemandeObjet", "Demande de licence Femto"),
            corps,
            Traduction.Tr("frmLicence.msgPasDeMessagerie",
                "Aucune messagerie n'a pu être ouverte. L'adresse {0} a été copiée : envoyez-y le code de ce PC ({1}), votre nom/prénom ainsi que votre e-mail.",
                AdresseDemandeCle, txtCodeMachine.Text))
    End Sub

    Private Sub Email_Click(sender As Object, e As EventArgs)
        ' Modèle de message pré-rempli avec la clé saisie (normalisée) et le code
        ' de ce PC (lu directement dans le champ de la fiche).
        Dim cle As String = LicenceAlgo.NormaliserCle(txtCle.Text)
        Dim corps As String = Traduction.Tr("frmLicence.mailTransfertCorps",
            "Bonjour Paul,{0}{0}Merci de transférer ma licence Femto sur mon nouveau PC.{0}Clé : {1}{0}Code du nouveau PC : {2}{0}Nom / prénom : {0}E-mail : {0}",
            vbCrLf, cle, txtCodeMachine.Text)
        OuvrirMessagerie(Traduction.Tr("frmLicence.mailTransfertObjet", "Transfert de licence Femto"),
            corps,
            Traduction.Tr("frmLicence.msgPasDeMessagerieTransfert",
                "Aucune messagerie n'a pu être ouverte. L'adresse {0} a été copiée : envoyez-y votre clé ({1}), le code de ce PC ({2}), votre nom/prénom ainsi que votre e-mail.",
                AdresseDemandeCle, cle, txtCodeMachine.Text))
    End Sub

End Class
