Imports Femto

' The Configuration and New match windows that frmMatch opens, and the update check at start.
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
    Public Sub UnNomDeJoueurVideEstRefuse()
        Dim boites As New List(Of String)
        Using f As New frmNewMatch, minuterie As New Timer With {.Interval = 200}
            f.Show()
            f.Controls("txtBlanc").Text = ""
            ' The refusal is a message box: note its title and close it.
            AddHandler minuterie.Tick, Sub()
                                           For Each boite In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                               boites.Add(boite.Text)
                                               boite.Close()
                                           Next
                                       End Sub
            minuterie.Start()
            f.btnOK_Click(Nothing, EventArgs.Empty)
            Assert.Equal({"Champ obligatoire"}, boites)
            Assert.Same(f.Controls("txtBlanc"), f.ActiveControl)
            Assert.Equal(DialogResult.None, f.DialogResult)
        End Using
    End Sub

    <Fact>
    Public Sub SansCleDInstallationLaMiseAJourNeProposeRien()
        ' Run outside an installer's setup (no Majeure key), the start goes on with no offer.
        Assert.False(MiseAJour.ProposerMiseAJourAuDemarrage(Nothing))
    End Sub

End Class
