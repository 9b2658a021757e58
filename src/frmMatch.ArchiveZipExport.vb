' Lets the user choose archived matches, zips each chosen match folder onto the Desktop on a
' background task, reports the results, then offers to send the zipped folders to the Recycle Bin.
' Only folders that produced a zip are offered for deletion, and after that step
' `_decisionsArchiveDiffusion` is emptied under `_verrouArchive`. The second method takes a dice
' capture through `CaptureAndCreateWarpAsync`. Around that call it saves three pieces of pre-move
' capture state and puts them back afterwards, whatever the outcome.
Imports System.IO
Imports System.IO.Compression

Partial Public Class frmMatch
    Inherits Form

    ' Envoi de matchs archivés à l'auteur : un fichier zip par match sur le Bureau,
    ' puis proposition de mettre les matchs zippés à la Corbeille.
    Private Async Sub MenuEnvoiMatchs_Click(sender As Object, e As EventArgs)
        Dim titre As String = Tr("frmMatch.titre.EnvoiMatchs", "Envoyer des matchs à l'auteur")
        Try
            ' The match still in play is excluded so its folder is not zipped or recycled. When no
            ' match is running or it has ended, no folder is excluded by name.
            Dim nomCourant As String = If(_matchInitialized AndAlso Not _matchTermine, NomArchiveMatchCourant(), "")
            Dim dossiers As List(Of DirectoryInfo) = MatchsArchivesAvecCoups().Where(Function(d) d.Name <> nomCourant).ToList()
            If dossiers.Count = 0 Then
                MessageBox.Show(Me, Tr("frmMatch.msg.EnvoiMatchsAucun", "Aucun match archivé à envoyer."), titre, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Dim selection As New List(Of DirectoryInfo)()
            ' The `Using` block disposes the dialog and every control added to it, so the checked
            ' indices must be read before it ends.
            Using frm As New Form With {.Text = titre, .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False, .ClientSize = New Size(LargeurTexteChoixRetraitement, 360)}
                Dim lblExplication As New Label With {.Left = 12, .Top = 12, .Width = 536, .Height = 48, .Text = Tr("frmMatch.msg.EnvoiMatchsExplication", "Cochez les matchs à envoyer. Femto crée un fichier zip par match sur le Bureau, à envoyer par WeTransfer ou par un dossier partagé Google Drive.")}
                Dim liste As New CheckedListBox With {.Left = 12, .Top = 64, .Width = 536, .Height = 240, .CheckOnClick = True}
                For Each dossier As DirectoryInfo In dossiers
                    Dim tailleMo As Double = 0
                    Try
                        ' The byte total divided by 1048576 gives MiB, so files totalling
                        ' 5,242,880 bytes display as "5 Mo". A read failure keeps the entry at 0
                        ' instead of dropping it.
                        tailleMo = dossier.GetFiles("*", SearchOption.AllDirectories).Sum(Function(f) f.Length) / 1048576.0
                    Catch
                    End Try
                    ' Items are added in the same order as `dossiers`, so a checked index maps
                    ' straight back to `dossiers(idx)` below.
                    liste.Items.Add(String.Format("{0} — {1:dd/MM/yyyy HH:mm} — {2:F0} Mo", dossier.Name, dossier.LastWriteTime, tailleMo), False)
                Next

                Dim btnToutCocher As New Button With {.Text = Tr("frmMatch.bouton.ToutCocher", "Tout cocher"), .Left = 12, .Top = 316, .Width = 110}
                Dim btnToutDecocher As New Button With {.Text = Tr("frmMatch.bouton.ToutDecocher", "Tout décocher"), .Left = 128, .Top = 316, .Width = 110}
                ' The button starts disabled and is enabled only by the `ItemCheck` handler.
                Dim btnCreer As New Button With {.Text = Tr("frmMatch.bouton.CreerZip", "Créer les fichiers zip"), .Left = 300, .Top = 316, .Width = TailleFaisceau, .DialogResult = DialogResult.OK, .Enabled = False}
                Dim btnAnnuler As New Button With {.Text = Tr("frmMatch.bouton.Annuler", "Annuler"), .Left = 458, .Top = 316, .Width = 90, .DialogResult = DialogResult.Cancel}

                Dim cocherTout As Action(Of Boolean) = Sub(coche As Boolean)
                                                           For idx As Integer = 0 To liste.Items.Count - 1
                                                               liste.SetItemChecked(idx, coche)
                                                           Next
                                                       End Sub
                ' `SetItemChecked` raises `ItemCheck` for each item, so the create button follows
                ' these bulk changes too.
                AddHandler btnToutCocher.Click, Sub(s As Object, ev As EventArgs) cocherTout(True)
                AddHandler btnToutDecocher.Click, Sub(s As Object, ev As EventArgs) cocherTout(False)
                ' ItemCheck survient avant le changement d'état : on compte l'élément en cours de bascule.
                AddHandler liste.ItemCheck, Sub(s As Object, ev As ItemCheckEventArgs)
                                                ' With 2 items checked and one being unchecked: 2,
                                                ' minus 1 for its current state, plus 0 for its new
                                                ' state, gives 1, so the button stays enabled.
                                                Dim nbCoches As Integer = liste.CheckedItems.Count
                                                If ev.CurrentValue = CheckState.Checked Then nbCoches -= 1
                                                If ev.NewValue = CheckState.Checked Then nbCoches += 1
                                                btnCreer.Enabled = nbCoches > 0
                                            End Sub

                frm.Controls.AddRange(New Control() {lblExplication, liste, btnToutCocher, btnToutDecocher, btnCreer, btnAnnuler})
                frm.AcceptButton = btnCreer
                frm.CancelButton = btnAnnuler
                ' Cancel, Escape or closing the window leaves without creating anything.
                If frm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                For Each idx As Integer In liste.CheckedIndices.Cast(Of Integer)()
                    selection.Add(dossiers(idx))
                Next
            End Using
            If selection.Count = 0 Then Exit Sub

            Dim bureau As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
            Dim zips As New List(Of String)()
            Dim erreurs As New List(Of String)()
            UseWaitCursor = True
            RefreshStatus(Tr("frmMatch.etat.EnvoiMatchsEnCours", "Préparation des fichiers zip ({0} match(s))…", selection.Count))
            ' `Task.Run` keeps the UI responsive. `zips` and `erreurs` are filled sequentially by
            ' this loop alone and read only after the `Await`.
            Await Task.Run(Sub()
                               For Each dossier As DirectoryInfo In selection
                                   Dim cheminZip As String = Path.Combine(bureau, dossier.Name & ".zip")
                                   Try
                                       ' `CreateFromDirectory` throws if the zip already exists on
                                       ' the Desktop, so exporting the same match again lands in
                                       ' `erreurs`.
                                       ZipFile.CreateFromDirectory(dossier.FullName, cheminZip)
                                       zips.Add(cheminZip)
                                   Catch ex As Exception
                                       erreurs.Add(dossier.Name & " : " & ex.Message)
                                   End Try
                               Next
                           End Sub)
            UseWaitCursor = False
            RefreshStatus("")

            ' The total is measured on the zips actually created, not on the source folders.
            Dim totalMo As Double = zips.Sum(Function(z) New FileInfo(z).Length) / 1048576.0
            Dim message As String = Tr("frmMatch.msg.EnvoiMatchsPrets", "{0} fichier(s) prêt(s) sur le Bureau ({1:F0} Mo) :", zips.Count, totalMo) & vbCrLf &
                String.Join(vbCrLf, zips.Select(Function(z) "   " & Path.GetFileName(z))) & vbCrLf & vbCrLf &
                Tr("frmMatch.msg.EnvoiMatchsConsigne", "Envoyez-les par WeTransfer ou par un dossier partagé Google Drive à {0}. Merci !", "envoi.matchs@auteur.example")
            If erreurs.Count > 0 Then
                message = message & vbCrLf & vbCrLf & Tr("frmMatch.msg.EnvoiMatchsErreurs", "Non créés :") & vbCrLf & String.Join(vbCrLf, erreurs)
            End If
            ' A warning icon signals that at least one zip failed, and those failures are listed
            ' after the successes.
            MessageBox.Show(Me, message, titre, MessageBoxButtons.OK, If(erreurs.Count > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))

            If zips.Count > 0 Then
                Try
                    ' Opens Explorer with the first zip selected. Any failure is ignored, since
                    ' the zips already exist.
                    Process.Start("explorer.exe", "/select,""" & zips(0) & """")
                Catch ex As Exception
                End Try
            End If

            ' Seuls les matchs effectivement zippés sont proposés à la Corbeille.
            Dim aJeter As List(Of DirectoryInfo) = selection.Where(Function(d) zips.Contains(Path.Combine(bureau, d.Name & ".zip"))).ToList()
            ' The path is rebuilt exactly as when zipping so the string comparison with `zips`
            ' matches.
            If aJeter.Count = 0 Then Exit Sub
            Dim question As String = Tr("frmMatch.msg.EnvoiMatchsCorbeille", "Mettre à la Corbeille les {0} match(s) zippé(s) ? Femto pourra alors archiver de nouveau {1} matchs. Les fichiers zip du Bureau ne sont pas touchés.", aJeter.Count, 5)
            ' The default button is No, so pressing Enter does not recycle anything.
            If MessageBox.Show(Me, question, titre, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub

            For Each dossier As DirectoryInfo In aJeter
                Try
                    ' Each folder goes to the Recycle Bin independently. A failure is swallowed so
                    ' the remaining folders are still processed.
                    FileIO.FileSystem.DeleteDirectory(dossier.FullName, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.DoNothing)
                Catch ex As Exception
                End Try
            Next
            ' This runs whenever the user confirmed, even if some deletions failed.
            SyncLock _verrouArchive
                _decisionsArchiveDiffusion.Clear()
            End SyncLock
        Catch ex As Exception
            ' The wait cursor is reset in case the failure happened after it was set; the status
            ' text is left as is.
            UseWaitCursor = False
            MessageBox.Show(Me, Tr("frmMatch.msg.EnvoiMatchsEchec", "Préparation de l'envoi impossible : {0}", ex.Message), titre, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Photographie les dés pour une annulation : l'état de la capture avant coup
    ' est sauvegardé puis restitué, quelle que soit l'issue de la capture.
    Private Async Function PhotographierDesPourAnnulation(couleurJoueur As Integer) As Task(Of List(Of Integer))
        ' Snapshot of the state that the capture below can overwrite.
        Dim nomAuDebutCapture As String
        SyncLock _verrouPhotoAvantCoup
            nomAuDebutCapture = _photoAvantCoupNomAuDebutCapture
        End SyncLock
        Dim coupsXgid As Integer = _coupsXgidAvantCapture
        Dim notationMoteur As String = _notationMoteurPhoto
        Try
            ' The `True` argument and the player colour are passed through, with no further
            ' option.
            Dim resultat As CaptureResult = Await CaptureAndCreateWarpAsync(True, couleurJoueur, Nothing)
            ' `Nothing` tells the caller that no usable photo was taken.
            If resultat Is Nothing OrElse String.IsNullOrEmpty(resultat.WarpFileName) Then
                Return Nothing
            End If
            ' Returns a new list, empty when the capture gave no pip values.
            Return New List(Of Integer)(If(resultat.PipValues, New List(Of Integer)()))
        Finally
            ' Restored on success, on early return and on exception alike, with the name written
            ' back under the same lock it was read with.
            SyncLock _verrouPhotoAvantCoup
                _photoAvantCoupNomAuDebutCapture = nomAuDebutCapture
            End SyncLock
            _coupsXgidAvantCapture = coupsXgid
            _notationMoteurPhoto = notationMoteur
        End Try
    End Function

End Class
