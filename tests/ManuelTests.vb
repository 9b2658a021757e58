Imports Femto
Imports Femto.BackgammonTypes

' Job 4: manual transcription. Dice clicked on the top bar, checkers dragged on the board, the
' turn validated by a click on the board's dice: the moves are in the list and in the match files.
Public Class ManuelTests

    <Fact>
    Public Sub UnTourSaisiALaSourisEstInscritDansLaListeEtLeMat()
        Dim dossier = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dossier)
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Path.Combine(dossier, "Essai.mat"))
            ' Opening roll: White 3, Black 1, so White plays 31.
            CliquerDeDuHaut(f, 3)
            CliquerDeDuHaut(f, 1)
            Glisser(f, 8, 5)
            Glisser(f, 6, 5)
            CliquerDesDuPlateau(f)
            CliquerDeDuHaut(f, 6)
            CliquerDeDuHaut(f, 4)
            Glisser(f, 1, 7)
            Glisser(f, 12, 16)
            CliquerDesDuPlateau(f)

            Dim ligne = CType(Champ(f, "lvMoves"), ListView).Items(0)
            Assert.Equal("31: 8/5 6/5", ligne.SubItems(2).Text)
            Assert.Equal("64: 24/18 13/9", ligne.SubItems(3).Text)
            Dim fichierMat = CStr(Champ(f, "_saveFileName"))
            Assert.Matches("(?m)^  1\) 31: 8/5 6/5 {27}64: 24/18 13/9\r?$", File.ReadAllText(fichierMat))
            Dim xgid = File.ReadAllLines(Path.ChangeExtension(fichierMat, ".xgid"))
            Assert.Equal(2, xgid.Count(Function(l) l.StartsWith("    avant le coup : XGID=")))
        Finally
            f.Close()
            Directory.Delete(dossier, True)
        End Try
    End Sub

    <Fact>
    Public Sub LeRefusDuVideauNommeCeluiQuiRefuse()
        Dim dossier = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Path.Combine(dossier, "Essai.mat"))
            JouerOuverture53(f)
            CliquerDesDuPlateau(f)
            ' Black clicks the cube, White « Passe », both on the board.
            Dim plateau = Champ(f, "boardPanel")
            Using r As New Repondeur()
                For Each zone In {"_doublingCubeRect", "_rejectButtonRect"}
                    plateau.Refresh()
                    Dim cadre As Rectangle = Champ(plateau, zone)
                    Appeler(plateau, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, cadre.X + cadre.Width \ 2, cadre.Y + cadre.Height \ 2, 0))
                Next
                Assert.Contains("Le joueur Blanc a refusé le videau et perd la partie !", r.Textes)
            End Using
        Finally
            f.Close()
            Directory.Delete(dossier, True)
        End Try
    End Sub

    <Fact>
    Public Sub LaSortieAuClicSortLesDamesDesPointesPlusBassesQueLeDe()
        Dim dossier = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Path.Combine(dossier, "Essai.mat"))
            ' Opening 65 for White, whose last checkers stand on 4, 3 and 2; a click on the bear-off
            ' zone takes off the 4 with the 6 and the 3 with the 5.
            Appeler(f, "TaperDeManuel", 6)
            Appeler(f, "TaperDeManuel", 5)
            Dim bm = CType(Champ(f, "_boardManager"), BoardManager)
            bm.LoadFromXGID("XGID=-bAAA---------------------:0:0:1:00:0:0:0:0:10")
            Appeler(f, "BoardPanel_BearOffRequested", Nothing, EventArgs.Empty)
            Assert.Equal(14, bm.GetOffCount(PlayerColor.White))
        Finally
            f.Close()
            Directory.Delete(dossier, True)
        End Try
    End Sub

End Class
