Imports Femto

' Job 1: the program's start, as My.Application runs it.
Public Class DemarrageTests

    <Fact>
    Public Sub LeDemarrageConstruitSesMenusEtPresenteLaLicence()
        ' Demarrer fills this ByRef with the type names of the modal windows the start opened and
        ' cancelled.
        Dim annulees As List(Of String) = Nothing
        Dim f = Demarrer(annulees)
        ' Without a key the licence window shows at start; once it is closed the main window stays.
        Assert.Contains("frmLicence", annulees)
        Try
            Assert.True(f.Visible)
            Dim elements As New List(Of ToolStripMenuItem)
            ' Declared before its lambda is assigned, so the lambda can call itself through the
            ' variable and gather the items of every submenu level.
            Dim parcourir As Action(Of ToolStripItemCollection) =
                Sub(liste)
                    For Each element In liste.OfType(Of ToolStripMenuItem)()
                        elements.Add(element)
                        parcourir(element.DropDownItems)
                    Next
                End Sub
            parcourir(f.MainMenuStrip.Items)
            ' Single throws when no item or several items carry the text, so each lookup also
            ' proves the label is unique.
            Dim menu = Function(texte As String) elements.Single(Function(e) e.Text = texte)
            ' The click runs inside Repondeur.Annulees, which cancels the window it opens and
            ' returns only that window's type name.
            Assert.Equal({"frmLicence"}, Repondeur.Annulees(Sub() menu("Licence").PerformClick()))
            Assert.Equal({"frmConfiguration"}, Repondeur.Annulees(Sub() menu("Configuration…").PerformClick()))
            Assert.NotNull(menu("Corriger la position…"))
            Assert.NotNull(menu("Contrôle de départ"))
            Dim menuCoup = CType(Champ(f, "_menuCorrectionCoup"), ContextMenuStrip)
            Assert.Contains("Corriger ce coup…", menuCoup.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
        Finally
            f.Close()
        End Try
    End Sub

End Class
