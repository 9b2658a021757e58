' Stand-ins of the servers Femto calls over HTTP, for tries and tests on 127.0.0.1 only (run
' them inside `unshare -n`, see NOTES.md):
' - The phone camera (src/ModuleCapture.vb). IP Webcam's paths: /shot.jpg (the photo),
'   /status.json[?show_avail=1] (curvals.video_size: the photo's size, avail.video_size: the
'   same), /settings/overlay?set=off and /settings/video_size?set=WxH (answered "Ok"; the
'   photos keep their size); DroidCam's MJPEG stream /video[/force/WxH] (JPEG photos only, five
'   a second). Both are answered on any port given; Femto itself takes port 4747 for DroidCam.
'   Every photo is the newest of the folder (last written; at equal times, last by name), as a
'   camera shows the board as it stands: to show another position, write its photo into the
'   folder, or touch one already there (touch 02.jpg).
' - The .mat sending script (src/frmMatch.MatEmailSending.vb): each POSTed form is stored in the
'   folder as <time>_<nommat>.txt (its fields but mat64) beside the .mat itself, decoded from
'   mat64; the answer is always ERREUR;licence, as the licence site answers a machine it does not
'   know.
' Start: mono Serveurs.exe --camera 8080 <photos folder> [--camera 4747 <folder>] [--envoi-mat 8090 <messages folder>]
' It answers until stopped. Demarrer (same options) starts it inside a test's own process.
Imports System.Net
Imports System.Text
Imports System.Threading

Public Module Serveurs

    Private ReadOnly _cameras As New Dictionary(Of Integer, String)
    Private ReadOnly _envois As New Dictionary(Of Integer, String)

    Public Sub Main(args As String())
        If Demarrer(args) Is Nothing Then
            Console.WriteLine("Serveurs --camera <port> <dossier des photos> [--camera ...] [--envoi-mat <port> <dossier des messages>]")
            Return
        End If
        Console.WriteLine("Serveurs à l'écoute sur 127.0.0.1 : " & String.Join(", ", _cameras.Keys.Concat(_envois.Keys)))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Function Demarrer(args As String()) As HttpListener
        Dim ecoute As New HttpListener()
        For i As Integer = 0 To args.Length - 3 Step 3
            Dim port As Integer = CInt(args(i + 1))
            If args(i) = "--camera" Then
                _cameras(port) = args(i + 2)
            ElseIf args(i) = "--envoi-mat" Then
                _envois(port) = args(i + 2)
            Else
                Return Nothing
            End If
            ecoute.Prefixes.Add($"http://127.0.0.1:{port}/")
        Next
        If ecoute.Prefixes.Count = 0 Then Return Nothing
        ecoute.Start()
        Task.Run(Sub()
                     While ecoute.IsListening
                         Dim ctx As HttpListenerContext = ecoute.GetContext()
                         Task.Run(Sub() Repondre(ctx))
                     End While
                 End Sub)
        Return ecoute
    End Function

    Private Sub Repondre(ctx As HttpListenerContext)
        Try
            Dim port As Integer = ctx.Request.Url.Port
            If _envois.ContainsKey(port) Then
                RecevoirEnvoiMat(ctx, _envois(port))
            Else
                RepondreCamera(ctx, _cameras(port))
            End If
        Catch ex As Exception
            ' The client went away (end of a DroidCam stream) or the folder is unreadable.
        Finally
            Try
                ctx.Response.Close()
            Catch
            End Try
        End Try
    End Sub

    Private Sub Envoyer(ctx As HttpListenerContext, statut As Integer, type As String, octets As Byte())
        ctx.Response.StatusCode = statut
        ctx.Response.ContentType = type
        ctx.Response.ContentLength64 = octets.Length
        ctx.Response.OutputStream.Write(octets, 0, octets.Length)
    End Sub

    Private Function PhotoActuelle(dossier As String) As FileInfo
        Return New DirectoryInfo(dossier).GetFiles().
            Where(Function(f) {".jpg", ".jpeg", ".png"}.Contains(f.Extension.ToLowerInvariant())).
            OrderBy(Function(f) f.LastWriteTimeUtc).ThenBy(Function(f) f.Name, StringComparer.Ordinal).LastOrDefault()
    End Function

    Private Sub RepondreCamera(ctx As HttpListenerContext, dossier As String)
        Dim chemin As String = ctx.Request.Url.AbsolutePath
        Dim photo As FileInfo = PhotoActuelle(dossier)
        If chemin.StartsWith("/settings/") Then
            Envoyer(ctx, 200, "text/plain", Encoding.ASCII.GetBytes("Ok"))
        ElseIf photo Is Nothing Then
            Envoyer(ctx, 404, "text/plain", Encoding.UTF8.GetBytes("aucune photo dans " & dossier))
        ElseIf chemin = "/shot.jpg" Then
            Envoyer(ctx, 200, If(photo.Extension.ToLowerInvariant() = ".png", "image/png", "image/jpeg"), File.ReadAllBytes(photo.FullName))
        ElseIf chemin = "/status.json" Then
            Dim taille As String
            Using image As Image = Image.FromFile(photo.FullName)
                taille = $"{image.Width}x{image.Height}"
            End Using
            Envoyer(ctx, 200, "application/json", Encoding.ASCII.GetBytes(
                $"{{""curvals"":{{""video_size"":""{taille}"",""overlay"":""off""}},""avail"":{{""video_size"":[""{taille}""]}}}}"))
        ElseIf chemin = "/video" OrElse chemin.StartsWith("/video/") Then
            ctx.Response.ContentType = "multipart/x-mixed-replace; boundary=femto"
            ctx.Response.SendChunked = True
            Dim sortie As Stream = ctx.Response.OutputStream
            Do
                Dim octets As Byte() = File.ReadAllBytes(PhotoActuelle(dossier).FullName)
                Dim entete As Byte() = Encoding.ASCII.GetBytes($"--femto{vbCrLf}Content-Type: image/jpeg{vbCrLf}Content-Length: {octets.Length}{vbCrLf}{vbCrLf}")
                sortie.Write(entete, 0, entete.Length)
                sortie.Write(octets, 0, octets.Length)
                sortie.Write({13, 10}, 0, 2)
                sortie.Flush()
                Thread.Sleep(200)
            Loop
        Else
            Envoyer(ctx, 404, "text/plain", Encoding.ASCII.GetBytes("Not found"))
        End If
    End Sub

    Private Sub RecevoirEnvoiMat(ctx As HttpListenerContext, dossier As String)
        Dim corps As String
        Using lecteur As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            corps = lecteur.ReadToEnd()
        End Using
        Dim champs As New Dictionary(Of String, String)
        For Each paire As String In corps.Split("&"c)
            Dim egal As Integer = paire.IndexOf("="c)
            If egal > 0 Then champs(Decoder(paire.Substring(0, egal))) = Decoder(paire.Substring(egal + 1))
        Next
        Directory.CreateDirectory(dossier)
        Dim nom As String = $"{Date.Now:yyyyMMdd_HHmmss_fff}_{Path.GetFileName(If(champs.ContainsKey("nommat"), champs("nommat"), "match.mat"))}"
        File.WriteAllLines(Path.Combine(dossier, nom & ".txt"), champs.Where(Function(c) c.Key <> "mat64").Select(Function(c) c.Key & ": " & c.Value))
        If champs.ContainsKey("mat64") Then File.WriteAllBytes(Path.Combine(dossier, nom), Convert.FromBase64String(champs("mat64")))
        Envoyer(ctx, 200, "text/plain", Encoding.ASCII.GetBytes("ERREUR;licence"))
    End Sub

    Private Function Decoder(texte As String) As String
        Return Uri.UnescapeDataString(texte.Replace("+", " "))
    End Function

End Module
