Imports Femto

' The Configuration window that frmMatch opens, and the update check at start.
Public Class FenetresTests

    <Fact>
    Public Sub LaConfigurationEnregistreeAppliqueLaLangueChoisie()
        Try
            Using f As New frmConfiguration
                f.Show()
                Dim drapeaux = f.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of RadioButton)()
                Dim anglais = drapeaux.First(Function(b) CType(b.Tag, LangueDisponible).Code = "en")
                anglais.Checked = True
                CType(f.Controls("btnOK"), Button).PerformClick()
            End Using
            Assert.Equal("en", ConfigurationFemto.Charger().Langue)
            Using f As New frmConfiguration
                f.Show()
                Assert.Equal("Language:", f.Controls("lblLangue").Text)
            End Using
        Finally
            ConfigurationFemto.Actuelle.Langue = "fr"
            ConfigurationFemto.Actuelle.Enregistrer()
            Langue.Appliquer("fr")
        End Try
    End Sub

    <Fact>
    Public Sub SansCleDInstallationLaMiseAJourNeProposeRien()
        ' Run outside an installer's setup (no Majeure key), the start goes on with no offer.
        Assert.False(MiseAJour.ProposerMiseAJourAuDemarrage(Nothing))
    End Sub

End Class
