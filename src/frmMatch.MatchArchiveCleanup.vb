' Archives match output files from the current workspace and then clears the source folders.
' CopierAnciennesArchivesMatchs scans known top-level folders for files starting with "Femto_"
' that belong to the current tournament and archive. It zips each such file into
' archivesMatchs/tournament/position/archive, then calls NettoyerArchivesMatchs for that folder if
' none of its zips failed. After all folders are done, it packs each first-level folder of
' archivesMatchs into its own zip and reports a one-line status. Two smaller helpers save an
' OpenCV image in the background and refresh the status text after a render.
Imports System.IO
Imports System.IO.Compression
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' Reads the tournament, position and archive names from the shared _matchsCasLibres and the
    ''' workspace path from CheminDossierFemtoCourant, so both have to describe the current match
    ''' before it runs.
    ''' </summary>
    Private Shared Sub CopierAnciennesArchivesMatchs()

        Dim racinesSource As IEnumerable(Of String) = {"frames", "labo", "chrono", "libres", "erreurs", "diagnostics", "zones"}

        Dim dossierArchives As String = Path.Combine(CheminDossierFemtoCourant, "archivesMatchs")

        ' nbParties counts distinct archive names found in each source folder, summed over
        ' folders, and is later compared with the number of tournament zips.
        Dim nbParties As Integer = 0
        Dim nbFichiers As Integer = 0

        For Each racineS In racinesSource

            Dim dossierSource As String = Path.Combine(CheminDossierFemtoCourant, racineS)

            If Not Directory.Exists(dossierSource) Then Continue For

            'Récupération du nom du dossier cible 
            Dim listeDossiersCibles As New List(Of String)
            ' Reset for each source folder; one failed zip in this folder is enough to keep
            ' NettoyerArchivesMatchs from running on it.
            Dim echecZip As Boolean = False

            For Each fichier As String In Directory.EnumerateFiles(dossierSource)
                Dim prefixe = $"Femto_"
                If Not Path.GetFileName(fichier).StartsWith(prefixe) Then Continue For
                If Not Path.GetFileName(fichier).Contains(_matchsCasLibres.NomTournoi) Then Continue For

                ' CAT_POS_MCH_M#  (toutes les parties de la même manche)
                Dim nomCetteArchive As String = ""
                ' The second underscore-separated field of the name is taken as the archive name:
                ' "Femto_ABC_M1.png" gives parts(1) = "ABC".
                Dim parts As String() = Path.GetFileNameWithoutExtension(Path.GetFileName(fichier)).Split("_"c)
                If parts.Length > 1 Then
                    nomCetteArchive = parts(1)
                End If
                If nomCetteArchive <> _matchsCasLibres.NomArchive Then Continue For

                ' Every name that gets here equals NomArchive, so this list holds at most one
                ' entry per source folder.
                If Not listeDossiersCibles.Contains(nomCetteArchive) Then
                    listeDossiersCibles.Add(nomCetteArchive)
                    nbParties += 1
                End If
            Next

            For Each dossier In listeDossiersCibles
                ' The target nests tournament, position and archive name under archivesMatchs; the
                ' folder is created only when a first file actually needs zipping.
                Dim dossierCible As String = Path.Combine(dossierArchives, _matchsCasLibres.NomTournoi, _matchsCasLibres.NomPosition, dossier)

                Dim dirSource As New DirectoryInfo(dossierSource)
                Dim dirCible As New DirectoryInfo(dossierCible)

                ' --- Copier les fichiers à la racine de dossierSource (pattern Prefixe_(.*) en ZIP) ---
                Dim prefixePatternSource As String = $"*{_matchsCasLibres.NomTournoi}*"
                Dim prefixePattern As String = $"*{dossier}*"

                ' Re-scans the whole folder instead of reusing the first loop's files, so any file
                ' whose name contains both the tournament and archive names, case-insensitively
                ' and without the Femto_ prefix check, is zipped.
                For Each fichier In dirSource.GetFiles()
                    ' 1) Filtre par motif libre (doit contenir prefixePattern)
                    If Not String.IsNullOrEmpty(prefixePatternSource) AndAlso
   fichier.Name.IndexOf(prefixePatternSource.Trim("*"c), StringComparison.OrdinalIgnoreCase) < 0 Then
                        Continue For
                    End If
                    If Not String.IsNullOrEmpty(prefixePattern) AndAlso
   fichier.Name.IndexOf(prefixePattern.Trim("*"c), StringComparison.OrdinalIgnoreCase) < 0 Then
                        Continue For
                    End If

                    ' 2) On ZIPpe le fichier LUI-MÊME (pas le dossier)
                    '    → zip à la racine du dossier cible, nommé comme le fichier + ".zip"
                    Dim relNameNoExt As String = Path.GetFileNameWithoutExtension(fichier.Name)

                    ' 1) si le nom commence déjà par le tournoi -> on ne redouble pas
                    Dim nomZip As String
                    ' Three naming cases: if the folder name equals the archive name, or the file
                    ' name already starts with it, the zip is the file name without extension plus
                    ' ".zip"; otherwise the name is built from folder, archive and relative part.
                    If String.Equals(racineS, dossier, StringComparison.OrdinalIgnoreCase) Then
                        nomZip = relNameNoExt & ".zip"
                    ElseIf relNameNoExt.StartsWith(dossier, StringComparison.OrdinalIgnoreCase) Then
                        nomZip = relNameNoExt & ".zip"
                    Else
                        Dim relRacine As String =
    BackgammonTypes.ObtenirRelativeApresRacine(fichier.FullName, racineS, dossier)

                        ' For folder "frames" and archive "ABC" this gives "frames_ABC_" followed
                        ' by the relative part, with every path separator turned into "_", so the
                        ' zip always lands flat in the target folder.
                        nomZip = $"{racineS}_{dossier}_{relRacine}"
                        nomZip = nomZip.Replace(IO.Path.DirectorySeparatorChar, "_"c).
                       Replace(IO.Path.AltDirectorySeparatorChar, "_"c)
                        nomZip = If(relNameNoExt.EndsWith(".txt", StringComparison.OrdinalIgnoreCase),
                        $"{nomZip}.txt.zip", $"{nomZip}.zip")
                    End If

                    Dim zipPath As String = Path.Combine(dirCible.FullName, nomZip)


                    Try
                        If dirCible.Exists Then
                            Dim cibleFile = New FileInfo(zipPath)
                            ' Incremental: a zip at least as recent as its source means the file
                            ' is unchanged, so it is skipped and not counted in nbFichiers.
                            If cibleFile.Exists AndAlso fichier.LastWriteTimeUtc <= cibleFile.LastWriteTimeUtc Then
                                Continue For
                            End If
                        Else
                            dirCible.Create()
                        End If

                        ' ZipFile.Open in Create mode refuses an existing file, so an older zip is
                        ' removed first.
                        If File.Exists(zipPath) Then File.Delete(zipPath)
                        Using zip = IO.Compression.ZipFile.Open(zipPath, ZipArchiveMode.Create)
                            ' Each zip holds one entry named after the original file, extension
                            ' included.
                            zip.CreateEntryFromFile(fichier.FullName,
                                    Path.GetFileName(fichier.Name),
                                    CompressionLevel.Fastest)
                        End Using

                        nbFichiers += 1

                    Catch
                        ' On journalisera la synthèse côté archive pour éviter le bruit ici
                        echecZip = True
                    End Try
                Next

            Next

            ' Cleanup runs only after this root's files have been zipped, and only when no zip
            ' failed, so a file is copied before it can be deleted.
            If Not echecZip Then NettoyerArchivesMatchs(racineS)
        Next

        ' ===== Zipper chaque dossier de 1er niveau dans le même workspace d’archives =====
        Try
            Dim workspace As String = dossierArchives
            If Not Directory.Exists(workspace) Then Return

            ' Only directories are listed, so the Femto_*.zip files written into this same folder
            ' are never packed again; the SousDossierArchives folder is left out.
            Dim dossiersUN As List(Of DirectoryInfo) =
                    New DirectoryInfo(workspace).GetDirectories().
                        Where(Function(d) Not String.Equals(d.Name, SousDossierArchives, StringComparison.OrdinalIgnoreCase)).
                        ToList()

            Dim nomZipsCrees As New List(Of String)
            Dim errZips As New List(Of String)

            For Each dirTournoi In dossiersUN
                ' Named "Femto_" plus the tournament folder name and placed beside the folders;
                ' the earlier zip is deleted because CreateFromDirectory will not overwrite.
                Dim nomZip As String = Path.Combine(dossierArchives, "Femto_" & dirTournoi.Name & ".zip")
                Try
                    If File.Exists(nomZip) Then File.Delete(nomZip)
                    ' includeBaseDirectory True makes the tournament folder the single top entry
                    ' inside the zip.
                    ZipFile.CreateFromDirectory(dirTournoi.FullName, nomZip, CompressionLevel.Fastest, True)
                    nomZipsCrees.Add(nomZip)

                Catch ex As Exception
                    errZips.Add($"{dirTournoi.Name} : {ex.Message}")
                End Try
            Next

            ' No status line when nothing was packed, including when every zip failed.
            If nomZipsCrees.Count = 0 Then Return

            ' Une seule ligne synthèse
            If nomZipsCrees.Count <> nbParties Then
                ' The counts differ when tournaments and matched archives are not one to one: one
                ' archive name found in three source folders gives nbParties 3 against one
                ' tournament zip, shown as 1/3.
                StatusMessage($"{Traduction.Tr("145", "{1}/{2} archive(s) créées dans", $"{nomZipsCrees.Count}, {nbParties} archive(s) créées dans")} " &
                  $"{dossierArchives.Replace(AppContext.BaseDirectory, "")}")
            Else
                StatusMessage($"{Traduction.Tr("150", "{1} archive(s) créées dans", $"{nomZipsCrees.Count} archive(s) créées dans")} " &
                  $"{dossierArchives.Replace(AppContext.BaseDirectory, "")}")
            End If

        Catch
            ' Erreurs silencieuses côté UI (on laisse les logs au niveau 1er)
        End Try


    End Sub

    ''' <summary>
    ''' Deletes every file in the given top folder and all its subfolders whose last write time is
    ''' before the call, except files under SousDossierArchives and any file named
    ''' NomFichierChronometrage; it is not limited to the files just zipped.
    ''' </summary>
    Private Shared Sub NettoyerArchivesMatchs(racineDossierTop As String)
        Dim racine As String = Path.Combine(CheminDossierFemtoCourant, racineDossierTop)
        If Not Directory.Exists(racine) Then Return

        ' seuil : tout fichier antérieur à maintenant est supprimé
        Dim seuil As DateTime = DateTime.Now.AddDays(0)

        Dim nbFichiersSupprimes As Integer = 0
        Dim nbFichiersGardes As Integer = 0
        Dim nbErreurs As Integer = 0
        Dim totalOctetsSupprimes As Long = 0

        Try
            For Each file In Directory.EnumerateFiles(racine, "*", SearchOption.AllDirectories)
                ' The per-file Try lets one locked or vanished file count as an error without
                ' stopping the walk.
                Try
                    ' 1) Exclure tout ce qui est sous 'archives'
                    If file.StartsWith(Path.Combine(racine, SousDossierArchives).TrimEnd(Path.DirectorySeparatorChar) &
                                       Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If

                    ' 2) Exclure chronometrage.txt
                    If String.Equals(Path.GetFileName(file), NomFichierChronometrage, StringComparison.OrdinalIgnoreCase) Then
                        nbFichiersGardes += 1
                        Continue For
                    End If

                    ' 3) Supprimer tous les fichiers plus vieux que le seuil
                    '    On regarde LastWriteTime (contenu).
                    Dim finfo As New FileInfo(file)
                    ' With the threshold equal to the call time, practically every existing file
                    ' qualifies; only a file written after the threshold was taken survives.
                    If finfo.LastWriteTime < seuil Then
                        Dim taille As Long = finfo.Length
                        finfo.Delete()
                        nbFichiersSupprimes += 1
                        totalOctetsSupprimes += taille
                    Else
                        nbFichiersGardes += 1
                    End If
                Catch
                    nbErreurs += 1
                End Try
            Next
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns at once while the write runs on the thread pool. The Mat is disposed there whatever
    ''' happens, so the caller hands over ownership and must not use or dispose img afterward. Write
    ''' errors are swallowed, so the caller cannot learn the outcome.
    ''' </summary>
    Friend Shared Sub SaveImageSafe(path As String, img As Mat)
        Task.Run(Sub()
                     Try
                         Cv2.ImWrite(path, img)
                     Catch ex As Exception
                     Finally
                         img.Dispose()
                     End Try
                 End Sub)
    End Sub

    Private Sub RefreshStatusOnceAfterRender(text As String)
        ' The status refresh is handed to Paint2D.Images2D.RefreshWithNoBackground as a callback
        ' instead of being called directly.
        Paint2D.Images2D.RefreshWithNoBackground(Me, Sub() Me.RefreshStatus(text))
    End Sub

End Class
