' Checks at startup whether newer program or help packages are published, and if the user agrees,
' downloads, verifies and runs their installers. The installed major version and help version are
' read from the machine registry, the program version comes from the running assembly, and the
' published versions come from a small key=value text file fetched over HTTPS. Packages of the
' installed major version are downloaded one after another in a modal progress dialog, and each is
' checked against its published SHA-256 hash. Installers then run in list order: help first,
' waiting for it to finish, then the program, which ends the current process.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Mise à jour de Femto. Au démarrage, Femto compare sa version avec celle publiée dans un petit
''' fichier texte (<see cref="UrlFichierVersion"/>). Si une mise à jour est disponible, il la
''' propose, la télécharge (avec une barre de progression), vérifie son empreinte SHA-256, puis
''' lance l'installateur en mise à jour silencieuse.
''' </summary>
Public Module MiseAJour

    ''' <summary>Activation globale de la mise à jour au démarrage de Femto.</summary>
    Public Const ActiverMiseAJourAuDemarrage As Boolean = True

    ''' <summary>Fermeture immédiate de Femto lors du lancement de l'installateur.</summary>
    Public Const ActiverFermetureImmediate As Boolean = True

    ''' <summary>Fichier de version publié.</summary>
    Public Const UrlFichierVersion As String = "https://ixvetia.fr/publications/femto_version.txt"

    Private Const DelaiConsultationSecondes As Integer = 4
    Private Const DelaiTelechargementMinutes As Integer = 10
    Private Const ArgumentsInstalleur As String = "/SP- /SILENT"
    Private Const CleRegistreFemto As String = "Software\Ixvetia\Femto"

    ''' <summary>
    ''' Vérifie la mise à jour, la propose et, si elle est acceptée, la télécharge puis l'installe.
    ''' La future version du programme doit être une mise à jour directe de la version majeure
    ''' actuellement installée. Une nouvelle version majeure est annoncée avec son installation
    ''' complète. Renvoie <c>True</c> lorsque le programme doit être fermé.
    ''' </summary>
    Public Function ProposerMiseAJourAuDemarrage(proprietaire As IWin32Window) As Boolean
        ' A Win32Exception, which Process.Start raises when an installer cannot be started, ends
        ' the check quietly; any other exception is shown to the user before returning False.
        Try
            ' A missing or non-numeric registry value gives 0, so without an install record no
            ' network request is made at all.
            Dim majeure As Integer = LireMajeureInstallee()
            If majeure <= 0 Then Return False

            Dim paquets As Dictionary(Of String, Paquet) = LireFichierVersion()
            If paquets Is Nothing Then Return False

            Dim versionProgramme As Version = MiseAJour.VersionProgramme()
            Dim versionAide As Version = LireAideInstallee(majeure)
            ' LireFichierVersion always fills both keys, so these lookups cannot fail; a package
            ' whose fields were absent simply reports Complet as False.
            Dim paquetProgramme As Paquet = paquets("programme")
            Dim paquetAide As Paquet = paquets("aide")

            ' A higher major version is never installed in place: the user is only pointed to the
            ' site, and the help package is not considered in that case.
            If paquetProgramme.Complet AndAlso paquetProgramme.Version.Major > majeure Then
                ProposerSite(proprietaire, paquetProgramme.Version)
                Return False
            End If

            Dim aInstaller As New List(Of Paquet)
            ' The help is added before the program on purpose, because the install loop below ends
            ' the process as soon as the program installer starts. Example: installed major 3,
            ' registry help 3.1, published aide_version=3.2 gives an offer; a published 4.0 help
            ' is ignored.
            If paquetAide.Complet AndAlso paquetAide.Version.Major = majeure AndAlso paquetAide.Version > versionAide Then
                aInstaller.Add(paquetAide)
            End If
            If paquetProgramme.Complet AndAlso paquetProgramme.Version.Major = majeure AndAlso paquetProgramme.Version > versionProgramme Then
                aInstaller.Add(paquetProgramme)
            End If
            If aInstaller.Count = 0 Then Return False

            Dim message As String = Tr("MiseAJour.Disponible", "Une mise à jour de Femto est disponible :") & vbCrLf
            For Each element As Paquet In aInstaller
                If element Is paquetProgramme Then
                    message &= vbCrLf & "• " & Tr("MiseAJour.LigneProgramme", "programme {0} (installé : {1})", element.Version.ToString(), versionProgramme.ToString())
                Else
                    message &= vbCrLf & "• " & Tr("MiseAJour.LigneAide", "aide {0} (installée : {1})", element.Version.ToString(), versionAide.ToString())
                End If
                If element.Notes <> "" Then message &= vbCrLf & "   " & element.Notes
            Next
            ' The longer question warning about closing is used only when the program itself is
            ' part of the update.
            message &= vbCrLf & vbCrLf &
                       If(aInstaller.Contains(paquetProgramme), Tr("MiseAJour.QuestionSuite", "Voulez-vous la télécharger et l'installer maintenant ? Femto se fermera pendant l'installation et se relancera ensuite."), Tr("MiseAJour.QuestionAide", "Voulez-vous la télécharger et l'installer maintenant ?"))
            If MessageBox.Show(proprietaire, message, Tr("MiseAJour.Titre", "Mise à jour de Femto"), MessageBoxButtons.YesNo, MessageBoxIcon.Information) <> DialogResult.Yes Then Return False

            ' The returned paths are in the same order as aInstaller, so index i pairs each
            ' package with its downloaded file.
            Dim fichiers As List(Of String) = TelechargerAvecProgression(proprietaire, aInstaller)
            If fichiers Is Nothing Then Return False

            For i As Integer = 0 To aInstaller.Count - 1
                Dim courant As Paquet = aInstaller(i)
                ' Each installer is started through the shell with the silent arguments in
                ' ArgumentsInstalleur.
                Dim processus As Process = Process.Start(New ProcessStartInfo(fichiers(i)) With {.UseShellExecute = True, .Arguments = ArgumentsInstalleur})
                If courant Is paquetProgramme Then
                    ' Once the program installer is running, the process exits at once; Return
                    ' True is reached only if Process.Start returned Nothing.
                    If processus IsNot Nothing Then Environment.Exit(0)
                    Return True
                End If
                ' The help installer must finish before the next installer starts.
                processus?.WaitForExit()
            Next
            Return False

        Catch ex As System.ComponentModel.Win32Exception
            Return False
        Catch ex As Exception
            AfficherEchec(proprietaire, ex.Message)
            Return False
        End Try
    End Function

    Private Function VersionProgramme() As Version
        Return If(System.Reflection.Assembly.GetExecutingAssembly().GetName().Version, New Version(0, 0, 0, 0))
    End Function

    ''' <summary>
    ''' Lit une valeur de la clé système installée (HKLM), écrite par l'installateur.
    ''' Retourne une chaîne vide si la clé ou la valeur est absente.
    ''' </summary>
    Private Function LireValeurRegistre(nom As String) As String
        Try
            ' Opening the 64-bit view explicitly reads the same key whatever the bitness of the
            ' process; any registry error gives an empty string.
            Using racine As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                Using cle As RegistryKey = racine.OpenSubKey(CleRegistreFemto)
                    ' A missing key or value makes the null-conditional chain yield Nothing, which
                    ' becomes an empty string before trimming.
                    Return If(cle?.GetValue(nom)?.ToString(), "").Trim()
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    Private Function LireMajeureInstallee() As Integer
        Dim majeure As Integer
        Return If(Integer.TryParse(LireValeurRegistre("Majeure"), majeure), majeure, 0)
    End Function

    Private Function LireAideInstallee(majeure As Integer) As Version
        Dim versionLue As Version = Nothing
        If Version.TryParse(LireValeurRegistre("AideVersion"), versionLue) AndAlso versionLue.Major = majeure Then Return versionLue
        Return New Version(majeure, 0, 0, 0)
    End Function

    ''' <summary>
    ''' Paquets téléchargeables présents dans le fichier de version. Les versions ciblées sont
    ''' publiées avec la clé <c>version</c> pour le programme et <c>aide_version</c> pour l'aide.
    ''' Retourne <c>Nothing</c> en cas d'indisponibilité (délai dépassé, hors ligne, erreur réseau).
    ''' </summary>
    Private Function LireFichierVersion() As Dictionary(Of String, Paquet)
        Try
            Dim texte As String
            Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(DelaiConsultationSecondes)}
                ' The ticks query string makes each request unique, so caches do not serve an old
                ' file. Running the request on the thread pool lets the calling thread block on
                ' Wait without the continuation needing that thread.
                Dim tache As Task(Of String) = Task.Run(Function() client.GetStringAsync(UrlFichierVersion & "?t=" & DateTime.UtcNow.Ticks.ToString()))
                ' The wait allows one second more than the client timeout, so the client's own
                ' timeout normally fires first. Either way an unreachable server yields Nothing
                ' and startup goes on.
                If Not tache.Wait(TimeSpan.FromSeconds(DelaiConsultationSecondes + 1)) Then Return Nothing
                texte = tache.Result
            End Using

            Dim programme As New Paquet() With {.Nom = "programme"}
            Dim aide As New Paquet() With {.Nom = "aide"}
            ' The CRLF separator is listed before LF so Windows line endings are split as a single
            ' break.
            For Each brut As String In texte.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
                Dim ligne As String = brut.Trim()
                If ligne = "" OrElse ligne.StartsWith("#") Then Continue For
                Dim idx As Integer = ligne.IndexOf("="c)
                ' Lines without '=' or with an empty key are skipped; only the first '='
                ' separates, so a value may itself contain '='.
                If idx <= 0 Then Continue For
                ' Keys are case-insensitive, and an "aide_" prefix routes the key to the help
                ' package. Example: "AIDE_SHA256 = AB CD" sets the help hash to "abcd". Unknown
                ' keys are ignored, and a repeated key overwrites the earlier value.
                Dim cle As String = ligne.Substring(0, idx).Trim().ToLowerInvariant()
                Dim valeur As String = ligne.Substring(idx + 1).Trim()
                Dim cible As Paquet = programme
                If cle.StartsWith("aide_") Then
                    cible = aide
                    cle = cle.Substring(5)
                End If
                Select Case cle
                    Case "version"
                        Dim versionLue As Version = Nothing
                        ' An unparsable version leaves the previous value in place, which may
                        ' still be Nothing and so make the package incomplete.
                        If Version.TryParse(valeur, versionLue) Then cible.Version = versionLue
                    Case "url" : cible.Url = valeur
                    ' The hash is normalised to lowercase hex without spaces, the same form
                    ' EmpreinteSha256 produces, so the later comparison can be exact.
                    Case "sha256" : cible.Sha256 = valeur.Replace(" ", "").ToLowerInvariant()
                    Case "notes" : cible.Notes = valeur
                End Select
            Next

            Return New Dictionary(Of String, Paquet) From {{"programme", programme}, {"aide", aide}}
        Catch
            Return Nothing
        End Try
    End Function

    Private Function UrlAcceptee(url As String) As Boolean
        Dim adresse As Uri = Nothing
        Dim sourceUri As Uri = Nothing
        If Not Uri.TryCreate(url, UriKind.Absolute, adresse) OrElse Not Uri.TryCreate(UrlFichierVersion, UriKind.Absolute, sourceUri) Then Return False
        Return adresse.Scheme = Uri.UriSchemeHttps AndAlso String.Equals(adresse.Host, sourceUri.Host, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub ProposerSite(proprietaire As IWin32Window, version As Version)
        ' GetLeftPart(Authority) keeps only the scheme, host and port of the version file address.
        Dim site As String = New Uri(UrlFichierVersion).GetLeftPart(UriPartial.Authority)
        Dim message As String = Tr("MiseAJour.NouvelleMajeure", "Femto V{0} est disponible. Cette nouvelle version s'installe avec l'installateur complet, à télécharger sur le site {1}.{2}Ouvrir le site maintenant ?", version.Major.ToString(), site, vbCrLf & vbCrLf)
        If MessageBox.Show(proprietaire, message, Tr("MiseAJour.Titre", "Mise à jour de Femto"), MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
            Try
                ' A failure to open the browser is ignored, since the update is optional.
                Process.Start(New ProcessStartInfo(site) With {.UseShellExecute = True})
            Catch
            End Try
        End If
    End Sub

    Private Sub AfficherEchec(proprietaire As IWin32Window, cause As String)
        MessageBox.Show(proprietaire, Tr("MiseAJour.Echec", "La mise à jour n'a pas pu être installée : {0}{1}Femto continue avec la version actuelle.", cause, vbCrLf & vbCrLf), Tr("MiseAJour.Titre", "Mise à jour de Femto"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' Télécharge chaque paquet avec une modale inamovible. Retourne les chemins locaux quand tout
    ''' est téléchargé et vérifié, <c>Nothing</c> en cas d'erreur. Annulation mise en œuvre par un
    ''' <see cref="CancellationTokenSource"/> câblé sur le clic du bouton <c>Annuler</c>.
    ''' </summary>
    Private Function TelechargerAvecProgression(proprietaire As IWin32Window, paquets As List(Of Paquet)) As List(Of String)
        Dim resultat As Boolean = False
        Dim erreur As String = Nothing
        Dim dossier As String = Path.Combine(Path.GetTempPath(), "Femto", "MiseAJour")
        Directory.CreateDirectory(dossier)
        Dim fichiers As New List(Of String)
        For Each element As Paquet In paquets
            ' LocalPath leaves out any query string. When the URL path ends without a file name, a
            ' name is built from the package name and version.
            Dim nomFichier As String = Path.GetFileName(New Uri(element.Url).LocalPath)
            If String.IsNullOrWhiteSpace(nomFichier) Then nomFichier = String.Format("Femto_{0}_{1}.exe", element.Nom, element.Version)
            fichiers.Add(Path.Combine(dossier, nomFichier))
        Next

        Using source As New CancellationTokenSource()
            Dim barre As ProgressBar
            Dim etiquette As Label
            Dim modale As Form
            Using lf As New Form()
                lf.Text = Tr("MiseAJour.Titre", "Mise à jour de Femto")
                lf.FormBorderStyle = FormBorderStyle.FixedDialog
                lf.StartPosition = FormStartPosition.CenterScreen
                lf.ClientSize = New Size(420, 110)
                lf.MaximizeBox = False
                lf.MinimizeBox = False
                lf.ShowInTaskbar = False
                ' Without a control box the dialog has no close button, so only the Finally block
                ' below closes it.
                lf.ControlBox = False
                modale = lf

                Using lb As New Label() With {.Left = 12, .Top = 12, .Width = 396, .Height = 20}
                    etiquette = lb
                    Using pb As New ProgressBar() With {.Left = 12, .Top = 38, .Width = 396, .Height = 20, .Minimum = 0, .Maximum = 100}
                        barre = pb
                        Using bouton As New Button() With {.Left = 318, .Top = 70, .Width = 90, .Height = 28, .Text = Tr("MiseAJour.Annuler", "Annuler")}
                            modale.Controls.AddRange(New Control() {etiquette, barre, bouton})
                            ' Cancel only signals the token; the running download observes it and
                            ' ends with OperationCanceledException.
                            AddHandler bouton.Click, Sub() source.Cancel()

                            ' Work starts once the dialog is shown. Because ShowDialog runs a
                            ' message loop on this thread, the awaits resume here, so the label
                            ' and bar are set directly.
                            AddHandler modale.Shown, Async Sub()
                                ' Progress captures the current synchronization context, so
                                ' reports reach the bar on the dialog's thread and are clamped to
                                ' the bar's 0–100 range.
                                Dim avancement As New Progress(Of Integer)(Sub(v) barre.Value = Math.Max(0, Math.Min(100, v)))
                                Try
                                    For i As Integer = 0 To paquets.Count - 1
                                        Dim courant As Paquet = paquets(i)
                                        etiquette.Text = If(courant.Nom = "aide", Tr("MiseAJour.TelechargementAide", "Téléchargement de l'aide {0}...", courant.Version.ToString()), Tr("MiseAJour.Telechargement", "Téléchargement de la version {0}...", courant.Version.ToString()))
                                        barre.Value = 0
                                        Await TelechargerAsync(courant.Url, fichiers(i), avancement, source.Token)
                                        etiquette.Text = Tr("MiseAJour.Verification", "Vérification du fichier...")
                                        Dim destination As String = fichiers(i)
                                        ' Hashing runs on the thread pool so the dialog stays
                                        ' responsive; the path is copied to a local first so the
                                        ' lambda does not capture the loop index.
                                        Dim empreinte As String = Await Task.Run(Function() EmpreinteSha256(destination))
                                        If empreinte <> courant.Sha256 Then Throw New InvalidDataException(Tr("MiseAJour.EmpreinteFausse", "le fichier téléchargé est altéré (empreinte SHA-256 différente)."))
                                    Next
                                    resultat = True
                                Catch ex As OperationCanceledException When source.IsCancellationRequested
                                Catch ex As Exception
                                    ' The inner exception's message is preferred because it
                                    ' usually gives the underlying network or I/O cause.
                                    erreur = If(ex.InnerException, ex).Message
                                Finally
                                    ' Closing in Finally ends ShowDialog whatever the outcome,
                                    ' letting resultat and erreur be read after it returns.
                                    modale.Close()
                                End Try
                            End Sub

                            modale.ShowDialog(proprietaire)
                        End Using
                    End Using
                End Using
            End Using
        End Using

        ' On failure or cancellation every planned file is removed, including partial downloads;
        ' deletion errors are ignored.
        If resultat Then Return fichiers
        For Each f As String In fichiers
            Try
                If File.Exists(f) Then File.Delete(f)
            Catch
            End Try
        Next
        If erreur IsNot Nothing Then AfficherEchec(proprietaire, erreur)
        Return Nothing
    End Function

    Private Function EmpreinteSha256(chemin As String) As String
        Using flux As FileStream = File.OpenRead(chemin)
            Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                ' The digest becomes 64 lowercase hex characters without dashes, the length
                ' Complet requires of the published hash.
                Return BitConverter.ToString(sha.ComputeHash(flux)).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    ''' <summary>Un paquet programme ou aide installable par son propre installateur hors ligne.</summary>
    Private Class Paquet
        Public Property Nom As String = ""
        Public Property Version As Version
        Public Property Url As String = ""
        Public Property Sha256 As String = ""
        Public Property Notes As String = ""
        Public ReadOnly Property Complet As Boolean
            Get
                ' A package is installable only with a parsed version, an accepted URL and a
                ' 64-character hash; the hash characters themselves are not checked here.
                Return Version IsNot Nothing AndAlso UrlAcceptee(Url) AndAlso Sha256.Length = 64
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Télécharge un fichier par HTTP avec suivi de progression (en pourcentage) et
    ''' annulation coopérative via <paramref name="jeton"/>.
    ''' </summary>
    Private Async Function TelechargerAsync(url As String, chemin As String, progression As IProgress(Of Integer), jeton As CancellationToken) As Task
        Using client As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(DelaiTelechargementMinutes)}
            ' ResponseHeadersRead returns before the body is buffered, so the content can be
            ' streamed to disk with progress.
            Using reponse As HttpResponseMessage = Await client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, jeton)
                ' A non-success status throws, and its message becomes the error shown to the
                ' user.
                reponse.EnsureSuccessStatusCode()
                ' Without a Content-Length header the total stays −1, and only the final 100 is
                ' reported.
                Dim total As Long = If(reponse.Content.Headers.ContentLength, -1L)
                Using flux As Stream = Await reponse.Content.ReadAsStreamAsync()
                    Using fichier As New FileStream(chemin, FileMode.Create, FileAccess.Write, FileShare.None)
                        Dim tampon(81919) As Byte
                        Dim lu As Long = 0
                        Dim octets As Integer
                        While True
                            octets = Await flux.ReadAsync(tampon, 0, tampon.Length, jeton)
                            If octets = 0 Then Exit While
                            Await fichier.WriteAsync(tampon, 0, octets, jeton)
                            lu += octets
                            ' Long arithmetic avoids overflow on large files. Example: 40,960
                            ' bytes read of 81,920 reports 50.
                            If total > 0 Then progression.Report(CInt(lu * 100 \ total))
                        End While
                    End Using
                End Using
            End Using
        End Using
        ' 100 is reported after a complete copy, so the bar fills even when no length was known.
        progression.Report(100)
    End Function

End Module
