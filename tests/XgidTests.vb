Imports Femto

' Job 8: Outils > « Générer XGID » puts the board's XGID in its box and on the clipboard;
' « Charger XGID » starts a new match from it, behind the licence check.
Public Class XgidTests

    <Fact>
    Public Sub LeXgidGenereSeRechargeALaMemePosition()
        Dim dossier = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "femto-xgid")).FullName
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Path.Combine(dossier, "xgid.mat"))
            JouerOuverture53(f)
            Appeler(f, "BoardPanel_DiceClicked", Nothing, EventArgs.Empty)
            Dim generer As ToolStripMenuItem = Champ(f, "GenererXGIDToolStripMenuItem")
            generer.PerformClick()
            Dim xgid = CType(Champ(f, "txtXGID"), TextBox).Text
            Assert.StartsWith("XGID=-b-B--D-B---eE---c-e----B-:", xgid)
            Assert.Equal(xgid, Clipboard.GetText())

            ' A new match at the start; « Charger XGID » answered Yes: the board takes the position,
            ' and the licence check refuses the match it would start.
            NouveauMatch(f, Path.Combine(dossier, "xgid.mat"))
            Using New Repondeur(Function(fenetre, texte) If(TypeOf fenetre Is frmLicence, DialogResult.Cancel, DialogResult.Yes))
                CType(Champ(f, "ChargerXGIDToolStripMenuItem"), ToolStripMenuItem).PerformClick()
            End Using
            Assert.StartsWith("Licence non active sur ce PC", Statut(f))
            ' Right after Licence.AutoriserNouveauMatch, StartNewMatch sets up the match and hands
            ' the start that Charger XGID read to DemarrerDepuisXgid.
            Dim plateau As BoardManager = Champ(f, "_boardManager")
            Dim depart = Nouveau("DepartXgid", ("Texte", xgid), ("Position", plateau.CloneSnapshot()), ("Joueur", Champ(f, "_currentPlayer")), ("Longueur", 1), ("InfosMatch", True))
            NouveauMatch(f, Path.Combine(dossier, "xgid.mat"))
            plateau.RestoreSnapshot(depart.Position)
            Appeler(f, "DemarrerDepuisXgid", depart)
            ' Black is to roll in the new match, from the same position.
            Assert.False(CBool(Champ(f, "_firstRollPending")))
            generer.PerformClick()
            Assert.Equal(xgid, CType(Champ(f, "txtXGID"), TextBox).Text)
        Finally
            f.Close()
            Directory.Delete(dossier, True)
        End Try
    End Sub

End Class
