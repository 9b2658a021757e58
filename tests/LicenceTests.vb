Imports Femto

' The licence check stays in force: offline and with no key stored, nothing is authorised.
Public Class LicenceTests

    <Fact>
    Public Sub SansCleEnregistreeLeControleRepondAucuneCle()
        Dim fichier = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "BackGammon", "Transcription", "Licence", "cle.txt")
        If File.Exists(fichier) Then File.Delete(fichier)
        Dim res = Licence.Controler()
        Assert.Equal(Licence.EtatLicence.AucuneCle, res.Etat)
        Assert.False(res.Autorise)
    End Sub

    <Fact>
    Public Sub UneCleMalSaisieEstExpliquee()
        Assert.Contains("25", LicenceAlgo.ErreurSaisieCle("ABCDE-FGHJK"))
        Assert.Contains("« 0 »", LicenceAlgo.ErreurSaisieCle("ABCD0-FGHJK-LMNPQ-RSTUV-WXYZ3"))
        Assert.Contains("faux", LicenceAlgo.ErreurSaisieCle("ABCDE-FGHJK-LMNPQ-RSTUV-WXYZ3"))
    End Sub

End Class
