' Extends the match window with menu wiring, start-of-match board checking, and upkeep of the
' match archive folders. At form setup, menu items are inserted next to the board-calibration
' item, and a license entry is found or created. A separate group of items is moved from the
' calibration menu into the menu held by AideToolStripMenuItem. At start-up, old archives beside
' the executable are copied under My Documents, match folders are kept or sent to the recycle bin
' by photo count, recorded moves and age, and loose photos are deleted. Most file work swallows
' exceptions so that start-up and menus never fail on disk errors.
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Used both to name the created control-start item and to exclude it when items are moved out
    ''' of the calibration menu, so the two must stay in step.
    ''' </summary>
    Private Const NomMenuControleDepart As String = "mnuControleDepart"

    ''' <summary>
    ''' Matches the per-move photo files; used to delete loose photos in the Warp folder and to
    ''' count the photos of an archived match.
    ''' </summary>
    Private Const MotifPhotoCoupArchive As String = "warp_*.png"

    ''' <summary>
    ''' Nom du dossier, sous <c>Documents\Femto</c>, qui accueille les archives des matchs
    ''' transcrits.
    ''' </summary>
    Friend Const NomDossierArchiveMatchs As String = "Matchs"

    ''' <summary>
    ''' A photo log line containing this text marks a move that was recorded, which makes the
    ''' archive worth keeping.
    ''' </summary>
    Private Const MarqueCoupInscritJournal As String = "(inscrit)"

    ''' <summary>
    ''' Only XGID files at the top level of a match folder are scanned for move lines.
    ''' </summary>
    Private Const MotifFichierXgidArchive As String = "*.xgid"

    ''' <summary>
    ''' Name of the per-match photo log read when deciding whether an archive contains moves.
    ''' </summary>
    Private Const NomJournalArchive As String = "Photos.txt"

    ''' <summary>
    ''' Opens calibration only when the profile is not in manual transcription mode and at least one
    ''' element still needs calibrating; any exception is ignored so start-up continues.
    ''' </summary>
    Private Sub ProposerEtalonnageAuDemarrage()
        Try
            If frmNewMatch.LireModeDuProfil() = frmNewMatch.ModeTranscription.Manuel Then
                Return
            End If
            ' An empty list means everything is calibrated and nothing is shown; otherwise the
            ' names are joined with ", " into the status text.
            Dim elementsNonEtalonnes As List(Of String) = WarpCalibration.ElementsNonEtalonnesDuProfil()
            If elementsNonEtalonnes.Count = 0 Then
                Return
            End If
            RefreshStatus(Traduction.Tr("frmMatch.etat.EtalonnageNecessaireDemarrage", "Étalonnage du plateau nécessaire avant un match avec la caméra (à étalonner : {0}).", String.Join(", ", elementsNonEtalonnes)))
            OuvrirEtalonnage()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same start-position check as the control-start menu, but silently. It only runs
    ''' with a board and an initialized match in automatic or diagnostic mode, before the round
    ''' begins and while no photo is being analysed.
    ''' </summary>
    Private Sub ArmerVerificationApresEtalonnage()
        If boardPanel IsNot Nothing AndAlso _matchInitialized Then
            If _modeAutomatique OrElse _modeDiagnosticParallele Then
                If Not MancheDejaCommencee() AndAlso Not _visionOperationInProgress Then
                    ' Order matters: clear the old warning, allow revalidation by click, and
                    ' request a repaint before raising the revalidation handler directly.
                    boardPanel.WarningMessage = Nothing
                    boardPanel.RevalidationSurClic = True
                    boardPanel.Invalidate()
                    BoardPanel_RevalidationRequested(boardPanel, EventArgs.Empty)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A new help dialog is created each time and disposed when it closes.
    ''' </summary>
    Private Sub Aide_Click(sender As Object, e As EventArgs) Handles AideÀUtilisationToolStripMenuItem.Click
        Using fenetreAide As New frmAide()
            fenetreAide.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Looks for an existing leaf item reading "Licence" in any menu bar of the form and hooks it.
    ''' If none is found, it creates one just before the About item.
    ''' </summary>
    Private Sub AjouterMenuLicence()
        Dim elementLicence As ToolStripMenuItem = Nothing
        ' The first match ends both loops, so only one item is hooked even if several menu bars
        ' carry one.
        For Each barreMenu As MenuStrip In TrouverMenus(Me)
            For Each element As ToolStripItem In barreMenu.Items
                elementLicence = ChercherElementLicence(element)
                If elementLicence IsNot Nothing Then
                    Exit For
                End If
            Next
            If elementLicence IsNot Nothing Then
                Exit For
            End If
        Next
        If elementLicence IsNot Nothing Then
            ' Removing before adding keeps exactly one subscription if this method runs more than
            ' once on the same item.
            RemoveHandler elementLicence.Click, AddressOf Licence_Click
            AddHandler elementLicence.Click, AddressOf Licence_Click
            Return
        End If
        Dim menuParent As ToolStripMenuItem = TryCast(AProposDeTranscriptionToolStripMenuItem.OwnerItem, ToolStripMenuItem)
        If menuParent IsNot Nothing Then
            Dim menuLicence As New ToolStripMenuItem("Licence…")
            AddHandler menuLicence.Click, AddressOf Licence_Click
            ' Math.Max turns a missing About item (IndexOf -1) into position 0 instead of an
            ' out-of-range insert.
            menuParent.DropDownItems.Insert(Math.Max(0, menuParent.DropDownItems.IndexOf(AProposDeTranscriptionToolStripMenuItem)), menuLicence)
        End If
    End Sub

    ''' <summary>
    ''' Places the Configuration item directly after the calibration item. It uses the owning
    ''' drop-down when there is one, or the owning tool strip when calibration sits at the top
    ''' level.
    ''' </summary>
    Private Sub AjouterMenuConfiguration()
        Dim menuConfiguration As New ToolStripMenuItem(Traduction.Tr("frmMatch.mnuConfiguration", "Configuration…")) With {.Name = "mnuConfiguration"}
        AddHandler menuConfiguration.Click, AddressOf Configuration_Click
        Dim menuParent As ToolStripMenuItem = TryCast(EtalonagePlateauToolStripMenuItem.OwnerItem, ToolStripMenuItem)
        If menuParent IsNot Nothing Then
            menuParent.DropDownItems.Insert(menuParent.DropDownItems.IndexOf(EtalonagePlateauToolStripMenuItem) + 1, menuConfiguration)
            Return
        End If
        Dim barreOutils As ToolStrip = EtalonagePlateauToolStripMenuItem.Owner
        If barreOutils IsNot Nothing Then
            barreOutils.Items.Insert(barreOutils.Items.IndexOf(EtalonagePlateauToolStripMenuItem) + 1, menuConfiguration)
        End If
    End Sub

    ''' <summary>
    ''' Adds the control-start item directly after the calibration item, only when calibration lives
    ''' in a drop-down. If this runs after the Configuration insert, it ends up between calibration
    ''' and Configuration.
    ''' </summary>
    Private Sub AjouterMenuControleDepart()
        Dim menuParent As ToolStripMenuItem = TryCast(EtalonagePlateauToolStripMenuItem.OwnerItem, ToolStripMenuItem)
        If menuParent IsNot Nothing Then
            Dim menuControle As New ToolStripMenuItem(Traduction.Tr("frmMatch.mnuControleDepart", "Contrôle de départ")) With {.Name = NomMenuControleDepart}
            AddHandler menuControle.Click, AddressOf ControleDepart_Click
            menuParent.DropDownItems.Insert(menuParent.DropDownItems.IndexOf(EtalonagePlateauToolStripMenuItem) + 1, menuControle)
        End If
    End Sub

    ''' <summary>La manche est engagée : premier lancer fait (un départ XGID n'en a pas) ou tour déjà joué.</summary>
    Private Function MancheDejaCommencee() As Boolean
        Return Not (_firstRollPending OrElse _departXgid IsNot Nothing) OrElse _turnNumber > 0
    End Function

    ''' <summary>
    ''' Checks are tried in order and only the first failing reason is shown; when none fails, the
    ''' board is armed and revalidated immediately, as in ArmerVerificationApresEtalonnage.
    ''' </summary>
    Private Sub ControleDepart_Click(sender As Object, e As EventArgs)
        Dim message As String = Nothing
        If Not _matchInitialized OrElse boardPanel Is Nothing Then
            message = Traduction.Tr("frmMatch.msg.ControleDepartSansMatch", "Aucun match en cours : créez d'abord un match.")
        ElseIf Not _modeAutomatique AndAlso Not _modeDiagnosticParallele Then
            message = Traduction.Tr("frmMatch.msg.ControleDepartModeManuel", "Le contrôle de départ ne se fait qu'en mode automatique.")
        ElseIf MancheDejaCommencee() Then
            message = Traduction.Tr("frmMatch.msg.ControleDepartMancheCommencee", "La manche a commencé : le contrôle de départ ne se fait qu'avant le premier coup.")
        ElseIf _visionOperationInProgress Then
            message = Traduction.Tr("frmMatch.msg.ControleDepartPhotoEnCours", "Une photo est en cours d'analyse : réessayez dans un instant.")
        End If
        If message IsNot Nothing Then
            MessageBox.Show(Me, message, Traduction.Tr("frmMatch.mnuControleDepart", "Contrôle de départ"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        boardPanel.WarningMessage = Nothing
        boardPanel.RevalidationSurClic = True
        boardPanel.Invalidate()
        BoardPanel_RevalidationRequested(boardPanel, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Moves every non-separator item except calibration, the logo-background item and the
    ''' control-start item into the drop-down of AideToolStripMenuItem. It does nothing if the two
    ''' menus are the same or missing.
    ''' </summary>
    Private Sub DeplacerMenusEtalonnageVersOutils()
        Dim menuEtalonnage As ToolStripMenuItem = TryCast(EtalonagePlateauToolStripMenuItem.OwnerItem, ToolStripMenuItem)
        Dim menuOutils As ToolStripMenuItem = AideToolStripMenuItem
        If menuEtalonnage IsNot Nothing AndAlso menuOutils IsNot Nothing AndAlso menuEtalonnage IsNot menuOutils Then
            ' Items are gathered first and moved afterwards, because removing from DropDownItems
            ' while enumerating it would break the loop.
            Dim elementsADeplacer As New List(Of ToolStripItem)()
            Dim separateurs As New List(Of ToolStripItem)()
            For Each element As ToolStripItem In menuEtalonnage.DropDownItems
                If TypeOf element Is ToolStripSeparator Then
                    separateurs.Add(element)
                ElseIf element IsNot EtalonagePlateauToolStripMenuItem AndAlso Not String.Equals(element.Name, "FondAvecLogoToolStripMenuItem", StringComparison.Ordinal) AndAlso Not String.Equals(element.Name, NomMenuControleDepart, StringComparison.Ordinal) Then
                    elementsADeplacer.Add(element)
                End If
            Next
            ' Separators are removed from the source only when something is actually moved, so a
            ' calibration menu left alone keeps its layout.
            If elementsADeplacer.Count <> 0 Then
                For Each separateur As ToolStripItem In separateurs
                    menuEtalonnage.DropDownItems.Remove(separateur)
                Next
                ' A dividing separator is added only when the target already has items and does
                ' not already end with a separator, avoiding a leading or doubled separator.
                If menuOutils.DropDownItems.Count > 0 AndAlso Not TypeOf menuOutils.DropDownItems(menuOutils.DropDownItems.Count - 1) Is ToolStripSeparator Then
                    menuOutils.DropDownItems.Add(New ToolStripSeparator() With {.Name = "sepMenusEtalonnageOutils"})
                End If
                For Each element As ToolStripItem In elementsADeplacer
                    menuEtalonnage.DropDownItems.Remove(element)
                    menuOutils.DropDownItems.Add(element)
                Next
            End If
        End If
    End Sub

    Private Sub Configuration_Click(sender As Object, e As EventArgs)
        frmConfiguration.Ouvrir(Me)
    End Sub

    ''' <summary>
    ''' Depth-first walk of the whole control tree; a menu bar is listed before any menu bars nested
    ''' in its own children.
    ''' </summary>
    Private Shared Function TrouverMenus(parent As Control) As List(Of MenuStrip)
        Dim menus As New List(Of MenuStrip)()
        For Each controle As Control In parent.Controls
            Dim barreMenu As MenuStrip = TryCast(controle, MenuStrip)
            If barreMenu IsNot Nothing Then
                menus.Add(barreMenu)
            End If
            menus.AddRange(TrouverMenus(controle))
        Next
        Return menus
    End Function

    ''' <summary>
    ''' Returns the first leaf menu item, depth-first, whose text reads "Licence" once ampersands,
    ''' ellipsis characters and three-dot runs are stripped and case is ignored. For example,
    ''' "&amp;Licence..." matches.
    ''' </summary>
    Private Shared Function ChercherElementLicence(item As ToolStripItem) As ToolStripMenuItem
        Dim elementMenu As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
        If elementMenu Is Nothing Then
            Return Nothing
        End If
        Dim texte As String = elementMenu.Text.Replace("&", "").Replace("…", "").Replace("...", "").Trim()
        If elementMenu.DropDownItems.Count = 0 AndAlso String.Equals(texte, "Licence", StringComparison.OrdinalIgnoreCase) Then
            Return elementMenu
        End If
        For Each sousElement As ToolStripItem In elementMenu.DropDownItems
            Dim trouve As ToolStripMenuItem = ChercherElementLicence(sousElement)
            If trouve IsNot Nothing Then
                Return trouve
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The wait cursor is restored in Finally before the dialog opens, even when the license check
    ''' throws; any failure, including in the dialog, is reported with the exception message.
    ''' </summary>
    Private Sub Licence_Click(sender As Object, e As EventArgs)
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim resultat As Licence.ResultatLicence
            Try
                resultat = Licence.Controler()
            Finally
                Me.Cursor = Cursors.Default
            End Try
            Using fenetreLicence As New frmLicence(resultat)
                fenetreLicence.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, Traduction.Tr("frmMatch.msg.FenetreLicenceImpossible", "Impossible d'ouvrir la fenêtre Licence : {0}", ex.Message), Traduction.Tr("frmMatch.titre.LicenceFemto", "Licence Femto"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AProposDeTranscriptionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AProposDeTranscriptionToolStripMenuItem.Click
        ' Shows the default instance non-modally, so repeated clicks reuse the same form rather
        ' than creating new ones.
        My.Forms.frmAPropos.Show()
    End Sub

    ''' <summary>
    ''' Archive root: the Matchs folder under a subfolder of the user's Documents.
    ''' </summary>
    Friend Shared Function DossierRacineArchivesMatchs() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Femto", NomDossierArchiveMatchs)
    End Function

    ''' <summary>
    ''' Location of archives kept beside the executable, read only to copy them to the new root.
    ''' </summary>
    Private Shared Function AncienDossierArchivesMatchs() As String
        Return Path.Combine(AppContext.BaseDirectory, "Warp", NomDossierArchiveMatchs)
    End Function

    ''' <summary>
    ''' Copies each old match folder whose name is not yet present in the new root; existing targets
    ''' are never merged or overwritten, and the old folders are left in place. A failed folder is
    ''' skipped so the others still copy.
    ''' </summary>
    Private Shared Sub CopierAnciennesArchivesMatchs()
        Try
            Dim ancienDossier As String = AncienDossierArchivesMatchs()
            If Not Directory.Exists(ancienDossier) Then
                Return
            End If
            Dim nouveauDossier As String = DossierRacineArchivesMatchs()
            Directory.CreateDirectory(nouveauDossier)
            Dim nombreCopies As Integer = 0
            For Each dossier As DirectoryInfo In New DirectoryInfo(ancienDossier).GetDirectories()
                Dim cible As String = Path.Combine(nouveauDossier, dossier.Name)
                If Not Directory.Exists(cible) Then
                    Try
                        CopierDossier(dossier.FullName, cible)
                        nombreCopies += 1
                    Catch exCopie As Exception
                    End Try
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Recursive copy with overwrite disabled, so an existing file at the target makes File.Copy
    ''' throw and stops this folder's copy.
    ''' </summary>
    Private Shared Sub CopierDossier(source As String, cible As String)
        Directory.CreateDirectory(cible)
        For Each fichier As String In Directory.GetFiles(source)
            File.Copy(fichier, Path.Combine(cible, Path.GetFileName(fichier)), False)
        Next
        For Each sousDossier As String In Directory.GetDirectories(source)
            CopierDossier(sousDossier, Path.Combine(cible, Path.GetFileName(sousDossier)))
        Next
    End Sub

    ''' <summary>
    ''' Keeps a timestamped copy of the calibration profile in the match archive's Profil folder
    ''' whenever its bytes differ from the newest copy. It is skipped under the test bench or when
    ''' archiving is not allowed.
    ''' </summary>
    Private Sub ArchiverProfilSiModifie()
        If Not _bancEssaiActif AndAlso ArchiveMatchAutorisee() Then
            Try
                Dim cheminProfil As String = CalibrationProfileStore.GetCurrentProfilePath()
                If String.IsNullOrEmpty(cheminProfil) OrElse Not File.Exists(cheminProfil) Then
                    Return
                End If
                Dim dossierProfil As String = Path.Combine(DossierArchiveMatch(), "Profil")
                Directory.CreateDirectory(dossierProfil)
                Dim nomSansExtension As String = Path.GetFileNameWithoutExtension(cheminProfil)
                Dim extension As String = Path.GetExtension(cheminProfil)
                ' The newest copy is the last name in ordinal order among name_*.ext; with no
                ' copies, the unsuffixed name is compared instead, and a missing file there leads
                ' to a new copy.
                Dim copies As String() = Directory.GetFiles(dossierProfil, nomSansExtension & "_*" & extension)
                Dim derniereCopie As String = copies.OrderBy(Function(f As String) Path.GetFileName(f), StringComparer.Ordinal).LastOrDefault()
                If derniereCopie Is Nothing Then
                    derniereCopie = Path.Combine(dossierProfil, Path.GetFileName(cheminProfil))
                End If
                Dim contenu As Byte() = File.ReadAllBytes(cheminProfil)
                If File.Exists(derniereCopie) AndAlso contenu.SequenceEqual(File.ReadAllBytes(derniereCopie)) Then
                    Return
                End If
                File.WriteAllBytes(Path.Combine(dossierProfil, nomSansExtension & "_" & DateTime.Now.ToString(FormatDateCopieProfil) & extension), contenu)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds a move line such as "62: 13/7 8/2*", with the higher die first, "bar" for source 25,
    ''' "off" for destination 0 and "*" after a hit. Only statuses in StatutsCoupEnregistre give
    ''' text; others give "".
    ''' </summary>
    Private Function NotationMoteurPhoto(resultat As ResultatEtatApplicatif, couleurJoueur As Integer) As String
        If resultat Is Nothing OrElse Not StatutsCoupEnregistre.Contains(resultat.Statut) Then
            Return ""
        End If
        Dim desJoues As List(Of Integer) = If(resultat.DesJoues, New List(Of Integer)())
        ' With two or more dice only the first two are used, so [4,4,4,4] gives "44"; a single die
        ' is written as is and an empty list gives "".
        Dim notationDes As String = If(desJoues.Count >= 2, String.Format("{0}{1}", Math.Max(desJoues(0), desJoues(1)), Math.Min(desJoues(0), desJoues(1))), String.Join(Of Integer)("", desJoues))
        If resultat.Coups Is Nothing OrElse resultat.Coups.Count = 0 Then
            ' A recorded result with no moves yields for example "31: Cannot Move".
            Return notationDes & ": Cannot Move"
        End If
        Dim deplacements As New List(Of String)()
        For Each coup As CoupApplicatif In resultat.Coups
            Dim origine As String = If(coup.Source = 25, "bar", NumeroPourAffichageJoueur(coup.Source, couleurJoueur).ToString())
            Dim arrivee As String = If(coup.Destination = 0, "off", NumeroPourAffichageJoueur(coup.Destination, couleurJoueur).ToString())
            deplacements.Add(String.Format("{0}/{1}{2}", origine, arrivee, If(coup.Prise, "*", "")))
        Next
        Return notationDes & ": " & String.Join(" ", deplacements)
    End Function

    ''' <summary>
    ''' Counts the stored XGID lines that begin, after leading spaces, with DebutLigneAvantCoup;
    ''' null lines are skipped and a missing list counts as 0.
    ''' </summary>
    Private Function NombreCoupsXgidInscrits() As Integer
        If _lignesXgidCoups Is Nothing Then
            Return 0
        End If
        Return _lignesXgidCoups.Where(Function(l As String) l IsNot Nothing AndAlso l.TrimStart().StartsWith(DebutLigneAvantCoup)).Count()
    End Function

    ''' <summary>
    ''' At start: old archives beside the executable are copied to the archive root, the match folders
    ''' are sorted, then the previous sessions' photos (warp_*.png at the top of the Warp folder; an
    ''' archived match keeps its copies) are deleted. The subfolders (Dice, Decor, Verification,
    ''' Matchs) stay. A file that cannot be deleted is left.
    ''' </summary>
    Private Shared Sub NettoyerDossierWarpAuDemarrage()
        ' Copying runs before sorting so that archives brought over from the old location are
        ' sorted in the same pass.
        CopierAnciennesArchivesMatchs()
        NettoyerArchivesMatchs(DossierRacineArchivesMatchs())
        Try
            Dim dossierWarp As String = Path.Combine(AppContext.BaseDirectory, "Warp")
            If Not Directory.Exists(dossierWarp) Then Return
            For Each fichier As String In Directory.GetFiles(dossierWarp, MotifPhotoCoupArchive)
                Try
                    File.Delete(fichier)
                Catch
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Decides each match folder's fate in a fixed order. A short match last written before this
    ''' process started is sent to the recycle bin even if it holds moves. Otherwise, folders with
    ''' recorded moves and folders written within the past day are kept, and the rest are recycled.
    ''' </summary>
    Private Shared Sub NettoyerArchivesMatchs(dossierMatchs As String)
        Try
            If Not Directory.Exists(dossierMatchs) Then
                Return
            End If
            ' Process start time separates earlier sessions from the current one; if it cannot be
            ' read, the current time is used, so every older folder counts as a previous session.
            Dim limiteRecente As DateTime = DateTime.Now.AddDays(-1)
            Dim debutSession As DateTime = DateTime.Now
            Try
                debutSession = Process.GetCurrentProcess().StartTime
            Catch
            End Try
            Dim nombreConserves As Integer = 0
            Dim nombreCourtsSupprimes As Integer = 0
            Dim nombreRecents As Integer = 0
            Dim nombreSupprimes As Integer = 0
            Dim nombreErreurs As Integer = 0
            Dim tailleConservee As Long = 0
            For Each dossier As DirectoryInfo In New DirectoryInfo(dossierMatchs).GetDirectories()
                Dim taille As Long = 0
                Try
                    Dim fichiers As FileInfo() = dossier.GetFiles("*", SearchOption.AllDirectories)
                    taille = fichiers.Sum(Function(f As FileInfo) f.Length)
                    ' An empty folder falls back to its own write time. Example: 5 photos last
                    ' written yesterday before start-up are recycled; 30 photos with no moves
                    ' written three days ago are recycled; the same written two hours ago are
                    ' kept.
                    Dim derniereModification As DateTime = If(fichiers.Length <> 0, fichiers.Max(Function(f As FileInfo) f.LastWriteTime), dossier.LastWriteTime)
                    If EstMatchCourt(dossier) AndAlso derniereModification < debutSession Then
                        NombrePhotosCoupArchive(dossier)
                        FileIO.FileSystem.DeleteDirectory(dossier.FullName, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.DoNothing)
                        nombreCourtsSupprimes += 1
                        Continue For
                    End If
                    If ArchiveContientDesCoups(dossier) Then
                        nombreConserves += 1
                        tailleConservee += taille
                        Continue For
                    End If
                    If derniereModification >= limiteRecente Then
                        nombreRecents += 1
                        tailleConservee += taille
                        Continue For
                    End If
                    FileIO.FileSystem.DeleteDirectory(dossier.FullName, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.DoNothing)
                    nombreSupprimes += 1
                Catch exDossier As Exception
                    nombreErreurs += 1
                    tailleConservee += taille
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Looks for recorded moves in three places: the photo log, top-level XGID files, and top-level
    ''' match files matched by LigneCoupMat. Any read error returns True, so an unreadable archive
    ''' is kept.
    ''' </summary>
    Private Shared Function ArchiveContientDesCoups(d As DirectoryInfo) As Boolean
        Try
            Dim cheminJournal As String = Path.Combine(d.FullName, NomJournalArchive)
            If File.Exists(cheminJournal) Then
                If File.ReadLines(cheminJournal).Any(Function(l As String) l.Contains(MarqueCoupInscritJournal)) Then
                    Return True
                End If
            End If
            For Each fichierXgid As FileInfo In d.GetFiles(MotifFichierXgidArchive, SearchOption.TopDirectoryOnly)
                If File.ReadLines(fichierXgid.FullName).Any(Function(l As String) l.TrimStart().StartsWith(DebutLigneAvantCoup, StringComparison.OrdinalIgnoreCase)) Then
                    Return True
                End If
            Next
            For Each fichierMat As FileInfo In d.GetFiles(MotifFichierMatArchive, SearchOption.TopDirectoryOnly)
                If File.ReadLines(fichierMat.FullName).Any(Function(l As String) LigneCoupMat.IsMatch(l)) Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Counts only top-level photos; -1 reports that the folder could not be read.
    ''' </summary>
    Private Shared Function NombrePhotosCoupArchive(d As DirectoryInfo) As Integer
        Try
            Return d.GetFiles(MotifPhotoCoupArchive, SearchOption.TopDirectoryOnly).Length
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Fewer than 20 photos makes a match short; a count of -1 from a read error is never short,
    ''' which protects unreadable folders from early deletion.
    ''' </summary>
    Private Shared Function EstMatchCourt(d As DirectoryInfo) As Boolean
        Dim nombrePhotos As Integer = NombrePhotosCoupArchive(d)
        Return nombrePhotos >= 0 AndAlso nombrePhotos < 20
    End Function
End Class
