Imports System.IO.Compression
Imports Femto

' The main window's end of a match and .mat editor (job 10), keyboard (job 7), match archives
' (job 20), matches sent to the author (job 21) and the .mat sent to the players (job 22), each
' from a match set up right after the licence check (FenetreMatch.NouveauMatch).
Public Class FinMatchTests
    Implements IDisposable

    ' The sending-script stand-in's port, this class's own.
    Private Const PortEnvoi As String = "8230"
    Private Shared ReadOnly Dossier As String = Path.Combine(Path.GetTempPath(), "femto-fin")

    Private Shared Function Fichier(nom As String) As String
        Directory.CreateDirectory(Dossier)
        Return Path.Combine(Dossier, nom)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Dossier) Then Directory.Delete(Dossier, True)
    End Sub

    Private Shared Function Bouton(fenetre As Control, texte As String) As Button
        For Each enfant As Control In fenetre.Controls
            If TypeOf enfant Is Button AndAlso enfant.Text = texte Then Return CType(enfant, Button)
            Dim trouve = Bouton(enfant, texte)
            If trouve IsNot Nothing Then Return trouve
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub LaFinDuMatchRemplitLesStatistiquesEtEcritLeResultatDansLeMat()
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Fichier("fin.mat"))
            Using r As New Repondeur(Function(fenetre, texte) DialogResult.OK)
                ' White opens with 53 (8/3 6/3) and validates; Black resigns.
                JouerOuverture53(f)
                Appeler(f, "BoardPanel_DiceClicked", Nothing, EventArgs.Empty)
                Appeler(f, "btnAbandon_Click", Nothing, EventArgs.Empty)
                Assert.True(Attendre(Function() Champ(f, "_editeurMat") IsNot Nothing), String.Join(" | ", r.Textes))
            End Using
            Dim mat = File.ReadAllText(CStr(Champ(f, "_saveFileName")))
            ' Resigning with checkers in the winner's home board gives a backgammon.
            Assert.Contains("Wins 3 point and the match", mat)
            Dim grille As DataGridView = Champ(f, "_grilleStatistiques")
            Dim ligne = Function(libelle As String) grille.Rows.Cast(Of DataGridViewRow)().Single(Function(l) CStr(l.Cells(0).Value) = libelle)
            Assert.Equal({1, 0}, {CInt(ligne("Coups joués").Cells(1).Value), CInt(ligne("Coups joués").Cells(2).Value)})
            Assert.Equal({1, 0}, {CInt(ligne("Démarrages").Cells(1).Value), CInt(ligne("Démarrages").Cells(2).Value)})
            Assert.Equal(8, CInt(ligne("Pips tirés").Cells(1).Value))
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LEditeurEnregistreSonTexteEtLOuvreDansLeProgrammeDAnalyse()
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Fichier("editeur.mat"))
            Dim mat = CStr(Champ(f, "_saveFileName"))
            Appeler(f, "WriteGameFile")
            ' The analysis program stand-in (stubs/AnalyseMat) is built beside the tests.
            Dim analyse = Path.Combine(Path.GetDirectoryName(GetType(FinMatchTests).Assembly.Location), "AnalyseMat.exe")
            Dim ouvertures = Path.Combine(Path.GetDirectoryName(analyse), "Ouvertures.txt")
            File.Delete(ouvertures)
            CType(Champ(f, "_warpCalibration"), WarpCalibration).CheminExecutableXG = analyse
            Appeler(f, "AfficherFenetreEditeurMat", Path.GetFullPath(mat))
            Dim editeur As TextBox = Champ(f, "_editeurMat")
            editeur.Text = editeur.Text.Replace("Essai", "Open d'essai")
            Bouton(CType(Champ(f, "_fenetreEditeurMat"), Form), "Enregistrer").PerformClick()
            Assert.Equal(editeur.Text, File.ReadAllText(mat))
            Using r As New Repondeur()
                Bouton(CType(Champ(f, "_fenetreEditeurMat"), Form), "Enregistrer et ouvrir dans XG").PerformClick()
                Assert.True(Attendre(Function() File.Exists(ouvertures)), String.Join(" | ", r.Textes))
            End Using
            Assert.Equal(Path.GetFullPath(mat), File.ReadAllText(ouvertures).Trim())
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub UneToucheDeZoneAppuieSurLaPendule()
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Fichier("clavier.mat"), diagnostic:=True)
            ' The Esc key (left zone, scan code 1).
            Touche(f, &H1B, 1)
            ' Before the opening roll is validated, the clock answers with this message.
            Assert.True(Attendre(Function() Statut(f) = "Validez d'abord le premier jet"), Statut(f))
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LesChiffresTapesSontLesDesDuHautEnModeManuel()
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Fichier("chiffres.mat"))
            ' 5 on the top row (scan code 6), 3 on the keypad (scan code 81): the opening roll.
            Touche(f, &H35, 6)
            Touche(f, &H63, 81)
            Assert.True(Attendre(Function() Statut(f) = "Dés : 5 et 3 — recliquez un dé pour corriger"), Statut(f))
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LeUnDuPaveRepondPrendAuVideauPropose()
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Fichier("videau.mat"))
            ' White opens with 53 (8/3 6/3); then, in automatic mode in a match to 3, the photo
            ' shows Bruno offering the cube, and Alice takes it with keypad 1 (scan code 79).
            JouerOuverture53(f)
            Appeler(f, "BoardPanel_DiceClicked", Nothing, EventArgs.Empty)
            Fixer(f, "_modeAutomatique", True)
            Fixer(f, "_matchLength", 3)
            Appeler(f, "TraiterPresentationVideau", BackgammonTypes.PlayerColor.Black)
            Touche(f, &H61, 79)
            Assert.True(Attendre(Function() CType(Champ(f, "_match"), BackgammonTypes.MatchState).CubeValue = 2), Statut(f))
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LeDossierDArchiveDuMatchTientSesFichiers()
        ' An archive left beside the executable (here the test runner) by an older version is
        ' copied at start.
        Dim ancienne = Path.Combine(AppContext.BaseDirectory, "Warp", "Matchs", "Ancien")
        Directory.CreateDirectory(ancienne)
        File.WriteAllText(Path.Combine(ancienne, "Ancien.mat"), "1 point match")
        Dim f = Demarrer()
        Try
            Assert.True(File.Exists(Path.Combine(CStr(Appeler(Nothing, "DossierRacineArchivesMatchs")), "Ancien", "Ancien.mat")))
            NouveauMatch(f, Fichier("archive.mat"))
            Appeler(f, "WriteGameFile")
            Dim dossier = Path.Combine(CStr(Appeler(Nothing, "DossierRacineArchivesMatchs")), Path.GetFileNameWithoutExtension(CStr(Champ(f, "_saveFileName"))))
            Assert.True(File.Exists(Path.Combine(dossier, Path.GetFileName(CStr(Champ(f, "_saveFileName"))))))
            Assert.True(File.Exists(Path.ChangeExtension(Path.Combine(dossier, Path.GetFileName(CStr(Champ(f, "_saveFileName")))), ".xgid")))
            Assert.True(File.Exists(Path.Combine(dossier, "Profil", "ProfilActuel.json")))
        Finally
            f.Close()
            Directory.Delete(Path.GetDirectoryName(ancienne), True)
        End Try
    End Sub

    <Fact>
    Public Sub UnMatchArchiveEstZippeSurLeBureau()
        ' An archive of an earlier match: its photo log with a recorded move, and 20 photos.
        Dim dossier = Path.Combine(CStr(Appeler(Nothing, "DossierRacineArchivesMatchs")), "Match_zip")
        Directory.CreateDirectory(dossier)
        File.WriteAllText(Path.Combine(dossier, "Photos.txt"), "warp_01.png ; statut=Conforme ; coup 1 (inscrit)")
        For i = 1 To 20
            File.WriteAllBytes(Path.Combine(dossier, $"warp_{i:00}.png"), {0})
        Next
        Dim bureau = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        Directory.CreateDirectory(bureau)
        Dim zip = Path.Combine(bureau, "Match_zip.zip")
        File.Delete(zip)
        Dim f = Demarrer()
        Try
            ' The list dialog: every match checked, then « Créer les fichiers zip »; the trash
            ' question is answered No.
            Using r As New Repondeur(Function(fenetre, texte)
                                         Dim liste = fenetre.Controls.OfType(Of CheckedListBox)().FirstOrDefault()
                                         If liste Is Nothing Then Return If(texte.StartsWith("Mettre à la Corbeille"), DialogResult.No, DialogResult.OK)
                                         For i = 0 To liste.Items.Count - 1
                                             liste.SetItemChecked(i, True)
                                         Next
                                         Return DialogResult.OK
                                     End Function)
                CType(Champ(f, "_menuEnvoiMatchs"), ToolStripMenuItem).PerformClick()
                Assert.True(Attendre(Function() r.Textes.Any(Function(t) t.StartsWith("Mettre à la Corbeille"))), String.Join(" | ", r.Textes))
            End Using
            Using archive = ZipFile.OpenRead(zip)
                Assert.Equal(21, archive.Entries.Count)
            End Using
            Assert.True(Directory.Exists(dossier))
        Finally
            f.Close()
            Directory.Delete(dossier, True)
            File.Delete(zip)
        End Try
    End Sub

    <Fact>
    Public Sub LEnvoiDuMatEstRefuseSansAdresseSansLicencePuisParLeSite()
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Fichier("envoi.mat"))
            Appeler(f, "WriteGameFile")
            Appeler(f, "AfficherFenetreEditeurMat", Path.GetFullPath(CStr(Champ(f, "_saveFileName"))))
            Using r As New Repondeur(Function(fenetre, texte) DialogResult.OK)
                Dim envoi = Bouton(CType(Champ(f, "_fenetreEditeurMat"), Form), "Enregistrer et envoyer aux joueurs")
                envoi.PerformClick()
                Assert.True(Attendre(Function() r.Textes.Count = 1))
                Assert.StartsWith("Aucune adresse e-mail", r.Textes(0))
                ' The match sheet now names a player's address: no licence is stored on this PC.
                Appeler(f, "MemoriserEmailsJoueurs", "alice@exemple.fr", "")
                envoi.PerformClick()
                Assert.True(Attendre(Function() r.Textes.Count = 2))
                Assert.StartsWith("L'envoi passe par le site de licence", r.Textes(1))
                ' A well-formed key (still refused by the licence check) and the profile's script
                ' address on the stand-in: the post is made and its licence refusal shown.
                Dim messages = Directory.CreateDirectory(Fichier("messages")).FullName
                Dim script = Serveurs.Demarrer({"--envoi-mat", PortEnvoi, messages})
                Licence.EnregistrerCle("ABCDE-FGHJK-LMNPQ-RSTUV-WXYZ2")
                CType(Champ(f, "_warpCalibration"), WarpCalibration).AdresseScriptEnvoiMat = "http://127.0.0.1:" & PortEnvoi & "/"
                Try
                    envoi.PerformClick()
                    Assert.True(Attendre(Function() r.Textes.Count = 3))
                    Assert.Contains("la licence de ce PC n'est pas reconnue", r.Textes(2))
                    Assert.Contains("alice@exemple.fr", File.ReadAllText(Directory.GetFiles(messages, "*.txt").Single()))
                Finally
                    script.Stop()
                    Licence.EnregistrerCle("")
                End Try
            End Using
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LeJetTireALAbandonNEstPasUnCoupJoue()
        Dim f = Demarrer()
        Try
            NouveauMatch(f, Fichier("abandon.mat"))
            Using r As New Repondeur(Function(fenetre, texte) DialogResult.OK)
                ' White opens with 53, Black plays 64; White resigns: the program draws White's roll.
                JouerOuverture53(f)
                Appeler(f, "BoardPanel_DiceClicked", Nothing, EventArgs.Empty)
                CliquerDeDuHaut(f, 6)
                CliquerDeDuHaut(f, 4)
                Glisser(f, 1, 7)
                Glisser(f, 12, 16)
                CliquerDesDuPlateau(f)
                Appeler(f, "btnAbandon_Click", Nothing, EventArgs.Empty)
                Assert.True(Attendre(Function() Champ(f, "_editeurMat") IsNot Nothing), String.Join(" | ", r.Textes))
            End Using
            Dim lignes = CType(Champ(f, "_grilleStatistiques"), DataGridView).Rows.Cast(Of DataGridViewRow)()
            Assert.Equal(1, CInt(lignes.Single(Function(l) CStr(l.Cells(0).Value) = "Coups joués").Cells(1).Value))
            Assert.Equal(8, CInt(lignes.Single(Function(l) CStr(l.Cells(0).Value) = "Pips tirés").Cells(1).Value))
        Finally
            f.Close()
        End Try
    End Sub

End Class
