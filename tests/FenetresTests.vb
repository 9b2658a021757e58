Imports Femto

' The Configuration, New match and About windows that frmMatch opens, and the update check at start.
Public Class FenetresTests

    ''' <summary>
    ''' Saves English through the flag buttons, then checks both the stored configuration and a new
    ''' window's label; the Finally restores French, which the other tests' messages expect.
    ''' </summary>
    <Fact>
    Public Sub LaConfigurationEnregistreeAppliqueLaLangueChoisie()
        Try
            Using f As New frmConfiguration
                f.Show()
                ' The single FlowLayoutPanel holds one RadioButton per language, each carrying a
                ' LangueDisponible in its Tag; Single throws if a second panel appears.
                Dim drapeaux = f.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of RadioButton)()
                Dim anglais = drapeaux.First(Function(b) CType(b.Tag, LangueDisponible).Code = "en")
                anglais.Checked = True
                ' The check after the Using reads the choice back with ConfigurationFemto.Charger,
                ' not from the open window.
                CType(f.Controls("btnOK"), Button).PerformClick()
            End Using
            Assert.Equal("en", ConfigurationFemto.Charger().Langue)
            Using f As New frmConfiguration
                f.Show()
                Assert.Equal("Language:", f.Controls("lblLangue").Text)
            End Using
        Finally
            ' Resets the current configuration, the saved file and the applied language, even when
            ' an assertion above has failed.
            ConfigurationFemto.Actuelle.Langue = "fr"
            ConfigurationFemto.Actuelle.Enregistrer()
            Langue.Appliquer("fr")
        End Try
    End Sub

    <Fact>
    Public Sub UnNomDeJoueurVideEstRefuse()
        ' Messages raised by OK land in r.Textes, where the test checks them.
        Using f As New frmNewMatch, r As New Repondeur()
            f.Show()
            f.Controls("txtBlanc").Text = ""
            ' Expects exactly one warning, focus moved back to the empty White name box, and
            ' DialogResult left at None so the window stays open.
            f.btnOK_Click(Nothing, EventArgs.Empty)
            Assert.Equal({"Veuillez saisir le nom du joueur Blanc."}, r.Textes)
            Assert.Same(f.Controls("txtBlanc"), f.ActiveControl)
            Assert.Equal(DialogResult.None, f.DialogResult)
        End Using
    End Sub

    <Fact>
    Public Sub LeNouveauMatchValideDonneSonFichierEtGardeLesChoixDansLeProfil()
        ' The choices are kept in the calibration profile, which OK updates but never creates.
        PhotosPlateau.ProfilPourPhoto().SaveModel(CalibrationProfileStore.GetCurrentProfilePath())
        ' The folder name is fixed, and the non-recursive Delete in Finally succeeds only if the
        ' folder is empty.
        Dim dossier = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "femto-nouveau-match")).FullName
        Try
            Using f As New frmNewMatch
                f.Show()
                f.Controls("txtBlanc").Text = "Alice"
                f.Controls("txtNoir").Text = "Bruno"
                f.Controls("cmbCouleurBlanc").Text = "Ivoire"
                f.Controls("cmbCouleurNoir").Text = "Rouge"
                f.Controls("txtDir").Text = dossier
                ' The mode combo's index is the ModeTranscription value, which the second window
                ' reads back by casting SelectedIndex.
                CType(f.Controls("cmbMode"), ComboBox).SelectedIndex = frmNewMatch.ModeTranscription.Manuel
                CType(f.Controls("cmbTypeMatch"), ComboBox).SelectedIndex = 0
                ' Read before OK because the file name uses the date with its slashes turned into
                ' hyphens.
                Dim jour = f.Controls("txtDate").Text.Replace("/", "-")
                CType(f.Controls("btnOK"), Button).PerformClick()
                Assert.Equal(DialogResult.OK, f.DialogResult)
                ' Expected name: the two players joined by " vs ", then " - ", the date and .mat,
                ' inside the chosen folder.
                Assert.Equal(Path.Combine(dossier, "Alice vs Bruno - " & jour & ".mat"), f.SaveFileName)
            End Using
            ' A fresh window shows the choices remembered at OK.
            Using f As New frmNewMatch
                f.Show()
                Assert.Equal({"Alice", "Bruno", "Ivoire", "Rouge", dossier}, {"txtBlanc", "txtNoir", "cmbCouleurBlanc", "cmbCouleurNoir", "txtDir"}.Select(Function(nom) f.Controls(nom).Text))
                Assert.Equal(frmNewMatch.ModeTranscription.Manuel, CType(CType(f.Controls("cmbMode"), ComboBox).SelectedIndex, frmNewMatch.ModeTranscription))
            End Using
        Finally
            Directory.Delete(dossier)
        End Try
    End Sub

    <Fact>
    Public Sub LAProposCopieSesVersions()
        Using f As New frmAPropos
            f.Show()
            CType(Champ(f, "btnCopierVersions"), Button).PerformClick()
            ' Expected clipboard start: "Femto", then the three labels' texts, one per line.
            Dim lignes = {"Femto"}.Concat({"lblVersion", "lblInstallation", "lblComposants"}.Select(Function(nom) CType(Champ(f, nom), Label).Text))
            ' StartsWith allows more text after these lines.
            Assert.StartsWith(String.Join(Environment.NewLine, lignes) & Environment.NewLine, Clipboard.GetText())
            Assert.StartsWith("OpenCvSharp 4.", CType(Champ(f, "lblComposants"), Label).Text)
        End Using
    End Sub

    <Fact>
    Public Sub SansCleDInstallationLaMiseAJourNeProposeRien()
        ' Run outside an installer's setup (no Majeure key), the start goes on with no offer.
        Assert.False(MiseAJour.ProposerMiseAJourAuDemarrage(Nothing))
    End Sub

    <Fact>
    Public Sub LesBoutonsDuNouveauMatchMontrentLeurTexte()
        Using f As New frmNewMatch
            f.Show()
            For Each nom In {"btnOK", "btnRaz", "btnCancel"}
                ' The button name is the failure message, so a blank button is identified.
                Assert.True(PixelsDuTexte(f.Controls(nom)) > 0, nom)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub LAideNommeLeMenuOuLeProgrammeMetChaqueEntree()
        Dim f = Demarrer()
        Try
            ' Builds "Top &gt; Item" for every second-level menu item, writing > as the HTML
            ' entity to match the page's raw text.
            Dim menus = From haut In f.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)() From element In haut.DropDownItems.OfType(Of ToolStripMenuItem)() Select haut.Text & " &gt; " & element.Text
            Dim page = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Aide", "femtoindex.html"))
            ' Each captured entry is a one-word menu name, " &gt; " and the item text up to " :".
            ' Both sides are sorted, so page order is free, but the entries and their counts must
            ' match.
            Dim lignes = From l In Text.RegularExpressions.Regex.Matches(page, "<li>(\w+ &gt; [^:<]+?) :").Cast(Of Text.RegularExpressions.Match)() Select l.Groups(1).Value
            Assert.Equal(menus.OrderBy(Function(m) m), lignes.OrderBy(Function(m) m))
        Finally
            f.Close()
        End Try
    End Sub

End Class
