Imports Femto

' The licence check stays in force: offline and with no key stored, nothing is authorised.
Public Class LicenceTests

    Private Shared ReadOnly FichierCle As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "BackGammon", "Transcription", "Licence", "cle.txt")

    <Fact>
    Public Sub SansCleEnregistreeLeControleRepondAucuneCle()
        If File.Exists(FichierCle) Then File.Delete(FichierCle)
        Dim res = Licence.Controler()
        Assert.Equal(Licence.EtatLicence.AucuneCle, res.Etat)
        Assert.False(res.Autorise)
    End Sub

    <Fact>
    Public Sub UneCleBienFormeeEstRefuseeHorsLigne()
        ' The licence site cannot be reached here: the well-formed key is not authorised.
        Licence.EnregistrerCle("ABCDE-FGHJK-LMNPQ-RSTUV-WXYZ2")
        Try
            Dim res = Licence.Controler()
            Assert.Equal(Licence.EtatLicence.ControleImpossible, res.Etat)
            Assert.False(res.Autorise)
        Finally
            File.Delete(FichierCle)
        End Try
    End Sub

    <Fact>
    Public Sub UneCleMalSaisieEstExpliquee()
        Assert.Contains("25", LicenceAlgo.ErreurSaisieCle("ABCDE-FGHJK"))
        Assert.Contains("« 0 »", LicenceAlgo.ErreurSaisieCle("ABCD0-FGHJK-LMNPQ-RSTUV-WXYZ3"))
        Assert.Contains("faux", LicenceAlgo.ErreurSaisieCle("ABCDE-FGHJK-LMNPQ-RSTUV-WXYZ3"))
    End Sub

    <Fact>
    Public Sub LaFenetreDeLicenceExpliqueUneCleMalSaisie()
        ' Opened as Aide > Licence… opens it; a key with one wrong character, then « Activer / Vérifier ».
        Dim avant = Licence.CleEnregistree()
        Using fenetre As New frmLicence(Licence.Controler())
            fenetre.Show()
            CType(Champ(fenetre, "txtCle"), TextBox).Text = "ABCDE-FGHJK-LMNPQ-RSTUV-WXYZ3"
            CType(Champ(fenetre, "btnVerifier"), Button).PerformClick()
            Assert.Equal(LicenceAlgo.ErreurSaisieCle("ABCDE-FGHJK-LMNPQ-RSTUV-WXYZ3"), CType(Champ(fenetre, "lblEtat"), Label).Text)
        End Using
        Assert.Equal(avant, Licence.CleEnregistree())
    End Sub

End Class
