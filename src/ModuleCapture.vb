' Captures one JPEG frame from a network phone camera over HTTP and keeps it in memory under a
' generated file name that the rest of the program opens like a file. CaptureWiFiAsync calls
' TelechargerPhotoAsync, which tries the active address and then the known addresses in turn.
' Addresses on PortDroidCam are read from an MJPEG stream, either through a background task that
' keeps the stream open or through a one-shot read; other addresses first get their overlay
' switched off and their resolution set, once per address, and then serve shot.jpg. When every
' address fails, RechercherCameraAsync scans the local /24 networks, and EnregistrerAdresseTrouvee
' moves the camera it finds to the head of the profile's address list and saves that list. The
' module keeps its state in shared fields, so ConfigurerDepuisProfil must run first to fill the
' address list; the background stream fields are read and written only under _verrouFlux.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.Json.Nodes
Imports System.Threading
Imports OpenCvSharp
Public Module ModuleCapture

    ''' <summary> URL de base de la webcam IP (ex: http://192.168.1.150:8080). </summary>
    Public IPWebcamURL As String = ""

    Private Const AdresseReplieDeveloppement As String = "http://192.168.1.150:8080"
    ''' <summary>
    ''' Also used as the overall timeout of _httpClient, so every request sent through it (snapshot,
    ''' overlay, resolution, one-shot stream) is cancelled after 6 s with a TaskCanceledException,
    ''' which TelechargerPhotoAsync records as "délai dépassé" before it tries the next address.
    ''' </summary>
    Private Const DelaiPhotoSecondes As Integer = 6
    ''' <summary>
    ''' Shared by all short requests. Its timeout caps even the calls that also pass their own 1500
    ''' ms token, so the shorter of the two limits always applies.
    ''' </summary>
    Private _httpClient As New HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(DelaiPhotoSecondes)
    }

    ' IP Webcam sert généralement le flux MJPEG sur 8080/tcp, mais son port
    ' est configurable (parfois 8081, 8888…). C'est l'adresse IP qui compte
    ' et c'est elle qui est donc mémorisée quel que soit le port.
    ''' <summary>
    ''' Quand cette option est activée (valeur actuelle), une adresse IP
    ''' incomplete (ex: 192.168.1 ou 192.168.1.) est refusee.
    ''' </summary>
    Public Const ActiverAdresseIncompleteRefusee As Boolean = True
    Public Const ActiverPlusieursAdressesCamera As Boolean = True
    ''' <summary>
    ''' Added by NormaliserAdresse when the typed text has no port, and always probed by
    ''' RechercherCameraAsync together with PortDroidCam.
    ''' </summary>
    Public Const PortCameraParDefaut As Integer = 8080
    ''' <summary>
    ''' TCP connect budget for each known address before the capture attempt, so a dead address
    ''' costs at most about 1 s.
    ''' </summary>
    Private Const DelaiConnexionAdresseMs As Integer = 1000
    ''' <summary>
    ''' Shorter connect budget used by the LAN scan, where hundreds of hosts are probed.
    ''' </summary>
    Private Const DelaiConnexionRechercheMs As Integer = 600
    ''' <summary>
    ''' Maximum number of simultaneous TCP probes during the scan, enforced by a SemaphoreSlim.
    ''' </summary>
    Private Const RechercheParallele As Integer = 64
    ''' <summary>
    ''' AdresseEnTete keeps at most this many addresses, so the saved list never grows past four
    ''' entries.
    ''' </summary>
    Private Const NombreMaxAdressesProfil As Integer = 4
    ' Permet d'utiliser aussi DroidCam (application PC qui diffuse
    ' le téléphone en MJPEG sur un port propre).
    Public Const ActiverCameraDroidCam As Boolean = True
    ''' <summary>
    ''' An address counts as a stream camera only by this port number (EstAdresseDroidCam). The host
    ''' plays no part in that test.
    ''' </summary>
    Public Const PortDroidCam As Integer = 4747
    Private Const CheminFluxDroidCam As String = "/video"
    ''' <summary>
    ''' With the current constants CheminPhotoDroidCam yields "/video/force/1024x768": the force
    ''' segment is added first, then the size.
    ''' </summary>
    Public Const ActiverTailleFluxDroidCam As Boolean = True
    Public Const TailleFluxDroidCam As String = "1024x768"
    Public Const ActiverConnexionForceeDroidCam As Boolean = True
    ' Apres la demande de taille de flux (DroidCam peut relancer la camera),
    ' les premieres images sont ignorees : la premiere est souvent noire.
    Private Const ImagesIgnoreesFluxDroidCam As Integer = 1
    ''' <summary>
    ''' When enabled, frames whose mean grey level is below SeuilImageNoireDroidCam are skipped, up
    ''' to ImagesNoiresMaxDroidCam frames, in both stream reading paths.
    ''' </summary>
    Public Const ActiverSautImagesNoiresDroidCam As Boolean = True
    ''' <summary>
    ''' Compared with the mean of an 8-bit grey image, so the range is 0 to 255. A frame with a mean
    ''' of 12 is skipped, one with a mean of 35 is kept.
    ''' </summary>
    Private Const SeuilImageNoireDroidCam As Double = 20.0
    Private Const ImagesNoiresMaxDroidCam As Integer = 60
    ''' <summary>
    ''' Summary of the last stream read (how many dark frames were skipped, luminance). It is
    ''' written by both reading paths and appended to the capture log line, and it is reset at the
    ''' start of each read.
    ''' </summary>
    Private _bilanImagesNoires As String = ""

    ''' <summary>
    ''' Selects the background-stream path (LireImageFluxPermanentAsync) over the one-shot stream
    ''' read for stream addresses.
    ''' </summary>
    Public Const ActiverFluxPermanentDroidCam As Boolean = True
    ''' <summary>
    ''' A running stream whose last frame is older than this is treated as silent. It is also the
    ''' grace period given to a freshly started stream that has not produced a frame yet.
    ''' </summary>
    Private Const DelaiFluxMuetMs As Integer = 2000
    ' Pas d'attente entre deux lectures de la derniere image du flux.
    Private Const PasAttenteImageFluxMs As Integer = 10
    ''' <summary>
    ''' Guards every _flux* field below, because the background loop writes them from another thread
    ''' while captures read them.
    ''' </summary>
    Private ReadOnly _verrouFlux As New Object()
    Private _fluxAdresse As String = ""
    ''' <summary>
    ''' Background task running BoucleFluxDroidCamAsync; Nothing or completed means no stream is
    ''' open.
    ''' </summary>
    Private _fluxTache As Task = Nothing
    ''' <summary>
    ''' Cancelling this source is the only way the open-ended stream request ends on demand.
    ''' </summary>
    Private _fluxAnnulation As CancellationTokenSource = Nothing
    ''' <summary>
    ''' Last complete JPEG taken from the stream. It is replaced as a whole array on each frame and
    ''' never changed in place, so readers can use it outside the lock.
    ''' </summary>
    Private _fluxDerniereImage As Byte() = Nothing
    ''' <summary>
    ''' Counts the frames received since the stream started. Zero means no frame yet; readers use it
    ''' to wait for a frame newer than their request.
    ''' </summary>
    Private _fluxNumeroImage As Long = 0
    ''' <summary>
    ''' Stopwatch timestamp of the last frame, or of the stream start while no frame has arrived
    ''' yet.
    ''' </summary>
    Private _fluxHeureImage As Long = 0
    ''' <summary>
    ''' Reason the background loop stopped (body closed or an exception message), reported when a
    ''' reader gives up.
    ''' </summary>
    Private _fluxErreur As String = ""
    ''' <summary>
    ''' Only the wait for the response headers is limited to this delay; reading the body has no
    ''' time limit.
    ''' </summary>
    Private Const DelaiConnexionFluxSecondes As Integer = 3
    ''' <summary>
    ''' The MJPEG body never ends, so this client has no overall timeout. Only waiting for the
    ''' headers is limited (3 s, in BoucleFluxDroidCamAsync), and the request ends through its
    ''' cancellation token.
    ''' </summary>
    Private ReadOnly _httpClientFlux As New HttpClient() With {
        .Timeout = System.Threading.Timeout.InfiniteTimeSpan
    }
    ''' <summary>
    ''' Upper bound of 20 MiB: the background loop drops a single image that grows past it, and the
    ''' one-shot read gives up once it has read that many bytes in total.
    ''' </summary>
    Private Const OctetsMaxFluxDroidCam As Integer = 20 * 1024 * 1024
    Public Const ActiverJournalCamera As Boolean = False
    ' Valeur actuelle : par defaut, c'est le flux video de DroidCam qui
    ' alimente la detection, l'autoscroll et la tarte ; le bouton Capture
    ' sert alors surtout a parametrer valeurs/position.
    Public Const UtiliserImageVideo As Boolean = True
    ''' <summary>
    ''' Timing and outcome lines for the current capture. CaptureWiFiAsync replaces the list at its
    ''' start, and the download, overlay, resolution and search steps append to it.
    ''' </summary>
    Private _journalCapture As New List(Of String)
    ''' <summary>
    ''' Only the three most recent captures stay in memory; older ones are dropped in arrival order.
    ''' </summary>
    Private Const NombrePhotosEnMemoire As Integer = 3
    Private ReadOnly _photosEnMemoire As New List(Of KeyValuePair(Of String, Byte()))
    Private ReadOnly _verrouPhotos As New Object()
    ''' <summary>
    ''' Normalized, duplicate-free known addresses in trial order, filled from the profile or after
    ''' a successful search.
    ''' </summary>
    Private _adresses As List(Of String) = New List(Of String)()
    Public Const ActiverRechercheCameraSansMessage As Boolean = True
    ''' <summary>
    ''' Text of the last failure, cleared at the start of each capture so an empty value means the
    ''' last capture succeeded.
    ''' </summary>
    Public DerniereErreurCapture As String = ""
    ' Camera Panasonic 369ph (ou toute camera a incrustations) : les
    ' caracteres incrustes dans l'image faussent la detection du tapis.
    ' Les couper AVANT chaque photo, via son interface web.
    Public Const ActiverCouperIncrustationCamera As Boolean = True
    ''' <summary>
    ''' Upper limit for the overlay-off request, so a camera without that setting delays the capture
    ''' by at most 1.5 s.
    ''' </summary>
    Private Const DelaiCouperIncrustationMs As Integer = 1500
    ''' <summary>
    ''' Address whose overlay has already been switched off. Any failure on an address clears it, so
    ''' a camera that comes back is configured again.
    ''' </summary>
    Private _incrustationCoupeePour As String = ""
    ' Certaine caméra (IP Webcam sur Android par exemple) plante pour une sélection de définition ultra-haute (4k etc).
    ' So, here we force it before the capture.
    Public Const ActiverDefinitionIpWebcam As Boolean = True
    ''' <summary>
    ''' Resolution requested from non-stream cameras; the request is only sent if the camera does
    ''' not already report it.
    ''' </summary>
    Public Const DefinitionIpWebcam As String = "1440x1080"
    ''' <summary>
    ''' Limit for each of the two resolution requests (reading the status, then setting the size).
    ''' </summary>
    Private Const DelaiDefinitionIpWebcamMs As Integer = 1500
    ''' <summary>
    ''' Pause after a successful resolution change so the next snapshot is not taken while the
    ''' camera is still switching.
    ''' </summary>
    Private Const DelaiApresChangementDefinitionMs As Integer = 2000
    ''' <summary>
    ''' Same once-per-address marker as _incrustationCoupeePour, cleared on the same failures.
    ''' </summary>
    Private _definitionRegleePour As String = ""
    ''' <summary>
    ''' Readable outcome of the last resolution step, set on every path of
    ''' ReglerDefinitionIpWebcamAsync except when the step is skipped.
    ''' </summary>
    Public ResultatReglageDefinition As String = ""
    ' Resume lisible de la definition actuelle du flux de la camera (ex:
    ' "2304x1536"), alimente par la capture. Affiche dans l'interface
    ' principale a cote de l'icone d'etat de la camera.
    Public DerniereDefinitionCamera As String = ""
    ''' <summary>
    ''' When enabled, a silent capture repeats the LAN search up to NombreTentativesRechercheAuto
    ''' times, pausing PauseEntreTentativesMs between tries. Captures that show message boxes search
    ''' only once.
    ''' </summary>
    Public Const ActiverRechercheEnPlusieursTentatives As Boolean = True
    Private Const NombreTentativesRechercheAuto As Integer = 3
    Private Const PauseEntreTentativesMs As Integer = 3000
    ''' <summary>
    ''' Profile given to ConfigurerDepuisProfil. EnregistrerAdresseTrouvee writes its address list
    ''' back into it; it stays Nothing until a profile is configured.
    ''' </summary>
    Private _profil As WarpCalibration = Nothing

    ''' <summary>
    ''' Raised after a found address has been stored, with the new " ; "-separated list, so views
    ''' can refresh.
    ''' </summary>
    Public Event AdressesCameraChangees(ByVal texteAdresses As String)

    ''' <summary>
    ''' Builds the request path for a stream camera from the constants: the stream path, then
    ''' "/force" and the size segment when enabled.
    ''' </summary>
    Private Function CheminPhotoDroidCam() As String
        Dim chemin As String = CheminFluxDroidCam
        If ActiverConnexionForceeDroidCam Then chemin &= "/force"
        If ActiverTailleFluxDroidCam Then chemin &= "/" & TailleFluxDroidCam
        Return chemin
    End Function

    ''' <summary> Synchronise la liste des adresses caméra avec le profil courant. </summary>
    Public Sub ConfigurerDepuisProfil(profil As WarpCalibration)
        ' A null profile is ignored entirely; _profil and the address list then keep their
        ' previous values.
        If profil Is Nothing Then Return
        _profil = profil
        ' An empty or unparsable address text clears both the list and the active address, so a
        ' later capture reports that no address is set.
        Dim adresses As List(Of String) = AnalyserAdresses(profil.CameraIpWebcamUrl)
        If adresses.Count = 0 Then
            _adresses = New List(Of String)()
            IPWebcamURL = ""
            Return
        End If
        _adresses = adresses
        ' The active address is kept if it is still in the new list, compared without case;
        ' otherwise the first listed address becomes active.
        Dim adresseCourante As String = NormaliserAdresse(IPWebcamURL)
        If Not _adresses.Any(Function(a) String.Equals(a, adresseCourante, StringComparison.OrdinalIgnoreCase)) Then
            IPWebcamURL = _adresses(0)
        End If
    End Sub

    ''' <summary> Découpe un texte saisi (séparé par ';', ',' ou espaces) en liste d'adresses normalisées. </summary>
    Public Function AnalyserAdresses(texte As String) As List(Of String)
        ' Result keeps the order of first appearance and drops entries that normalize to "" or
        ' repeat one already seen.
        Dim liste As New List(Of String)()
        If String.IsNullOrWhiteSpace(texte) Then Return liste

        For Each element In texte.Split(New Char() {";"c, ","c, " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim adresse As String = NormaliserAdresse(element)
            If adresse = "" Then Continue For
            If liste.Any(Function(a) String.Equals(a, adresse, StringComparison.OrdinalIgnoreCase)) Then Continue For
            liste.Add(adresse)
        Next

        Return liste
    End Function

    ''' <summary> Ajoute le schéma http:// s'il manque et retire le slash final. </summary>
    Public Function NormaliserAdresse(adresse As String) As String
        ' Returns "" for blank input and for anything rejected below; every caller treats "" as
        ' "no address".
        If String.IsNullOrWhiteSpace(adresse) Then Return ""
        Dim texte As String = adresse.Trim().TrimEnd("/"c)
        If Not texte.Contains("://") Then texte = "http://" & texte
        ' Une adresse IP incomplete (ex: 192.168.1 ou 192.168.1.) est refusee.
        If ActiverAdresseIncompleteRefusee AndAlso EstAdresseIncomplete(texte) Then Return ""
        ' On ne garde que l'adresse IP et le port de la caméra.
        Dim uri As Uri = Nothing
        ' Anything not parsable as an absolute URI with a host is rejected. Any path, query or
        ' user part is then dropped, because only scheme, host and port are rebuilt.
        If Not Uri.TryCreate(texte, UriKind.Absolute, uri) OrElse String.IsNullOrEmpty(uri.Host) Then Return ""
        ' Sans port explicite, le port par defaut (8080) est ajoute
        ' (ex: 192.168.1.150 -> 192.168.1.150:8080).
        Dim port As Integer = If(uri.IsDefaultPort AndAlso Not texte.Substring(texte.IndexOf("://") + 3).Contains(":"), PortCameraParDefaut, uri.Port)
        Return $"{uri.Scheme}://{uri.Host}:{port}"
    End Function

    ' Detecte une adresse IP saisie incompletement (192.168.1., 192.168.1
    ' ou un seul octet, ex: "1") : la partie hote est une adresse IP qui
    ' ne comporte pas quatre octets numeriques valides. Une adresse
    ' complete ou un nom de domaine (ex: 192.168.1.150:8080) est exclu.
    Private Function EstAdresseIncomplete(adresseAvecSchema As String) As Boolean
        ' Takes the text after the scheme and cuts it at the first ':' or '/', leaving only the
        ' host part.
        Dim texte As String = adresseAvecSchema.Substring(adresseAvecSchema.IndexOf("://") + 3)
        Dim separateur As Integer = texte.IndexOfAny(New Char() {":"c, "/"c})
        If separateur >= 0 Then texte = texte.Substring(0, separateur)
        ' An empty host or one ending in a dot is always incomplete, for example "192.168.1.".
        If texte = "" OrElse texte.EndsWith("."c) Then Return True
        ' Un nom de domaine (ex: hote ou http://camera) n'est jamais une
        ' adresse IP incomplete à refuser.
        If Not texte.All(Function(c) Char.IsDigit(c) OrElse c = "."c) Then Return False
        Dim octets() As String = texte.Split("."c)
        ' A digits-and-dots host must have exactly four parts: "192.168.1" has three and is
        ' refused.
        If octets.Length <> 4 Then Return True
        For Each octet In octets
            Dim valeur As Integer
            If octet = "" OrElse Not Integer.TryParse(octet, valeur) OrElse valeur > 255 Then Return True
        Next
        Return False
    End Function

    ''' <summary> Texte sur une ligne (" ; " comme séparateur, lisible, partagé entre profils). </summary>
    Public Function JoindreAdresses(liste As IEnumerable(Of String)) As String
        ' Reverse of AnalyserAdresses: the " ; " separator is split again when the text is parsed
        ' back.
        Return String.Join(" ; ", liste)
    End Function

    ''' <summary> Place l'adresse en tête et tronque la liste à NombreMaxAdressesProfil. </summary>
    Public Function AdresseEnTete(texteAdresses As String, adresse As String) As String
        ' Re-parses the stored text so that it goes through the same normalization and duplicate
        ' removal as everywhere else.
        Dim liste As List(Of String) = AnalyserAdresses(texteAdresses)
        Dim principale As String = NormaliserAdresse(adresse)
        ' Removes every copy of the new head first. For example, with list A;B;C;D and head C the
        ' result is C;A;B;D, and with head E it is E;A;B;C, because only four entries are kept.
        liste.RemoveAll(Function(a) String.Equals(a, principale, StringComparison.OrdinalIgnoreCase))
        liste.Insert(0, principale)
        Return JoindreAdresses(liste.Take(NombreMaxAdressesProfil))
    End Function

    ''' <summary> Choisit explicitement l'adresse caméra active. Seule une adresse normalisée est retenue. </summary>
    Public Sub ChoisirAdresse(adresse As String)
        ' An address that does not normalize is ignored, leaving the active address unchanged. The
        ' chosen address is not added to _adresses, but TelechargerPhotoAsync still tries it
        ' first.
        Dim choisie As String = NormaliserAdresse(adresse)
        If choisie = "" Then Return
        IPWebcamURL = choisie
    End Sub

    ''' <summary>
    ''' Replacing an existing name moves it to the end of the list; the oldest entries are then
    ''' removed until at most NombrePhotosEnMemoire are left.
    ''' </summary>
    Private Sub GarderPhoto(nomFichier As String, octets As Byte())
        SyncLock _verrouPhotos
            _photosEnMemoire.RemoveAll(Function(kv) String.Equals(kv.Key, nomFichier, StringComparison.OrdinalIgnoreCase))
            _photosEnMemoire.Add(New KeyValuePair(Of String, Byte())(nomFichier, octets))
            While _photosEnMemoire.Count > NombrePhotosEnMemoire
                _photosEnMemoire.RemoveAt(0)
            End While
        End SyncLock
    End Sub

    ''' <summary>
    ''' Serves the in-memory bytes when the name is still kept, otherwise opens the name as a file
    ''' path. A capture name that has been pushed out of memory is therefore looked up on disk.
    ''' </summary>
    Public Function OuvrirPhoto(nomFichier As String) As Bitmap
        Dim octets As Byte() = Nothing
        SyncLock _verrouPhotos
            For Each kv In _photosEnMemoire
                If String.Equals(kv.Key, nomFichier, StringComparison.OrdinalIgnoreCase) Then octets = kv.Value
            Next
        End SyncLock
        ' The byte array is only copied out under the lock; decoding happens outside it so other
        ' threads are not blocked.
        If octets Is Nothing Then Return New Bitmap(nomFichier)
        Return New Bitmap(New MemoryStream(octets, False))
    End Function

    ''' <summary>
    ''' True for names still held in memory or present on disk; null or empty names are always
    ''' false.
    ''' </summary>
    Public Function PhotoDisponible(nomFichier As String) As Boolean
        If String.IsNullOrEmpty(nomFichier) Then Return False
        SyncLock _verrouPhotos
            If _photosEnMemoire.Any(Function(kv) String.Equals(kv.Key, nomFichier, StringComparison.OrdinalIgnoreCase)) Then Return True
        End SyncLock
        Return File.Exists(nomFichier)
    End Function

    ''' <summary>
    ''' Redresse la dernière photo prise avec le profil, sans correction colorimétrique, et
    ''' l'enregistre dans <paramref name="fichier"/> (PNG). reussi dit si le warp a été écrit ;
    ''' un profil qui ne permet pas le redressement lève son exception.
    ''' </summary>
    Public Sub SauvegarderWarpClair(ByRef reussi As Boolean, profil As WarpCalibration, fichier As String)
        ' reussi starts false and becomes true only after ImWrite returns, so an exception from
        ' the warp leaves it false.
        reussi = False
        Dim photo As String = Nothing
        SyncLock _verrouPhotos
            ' Uses the most recently kept capture, which is the last entry in the list.
            If _photosEnMemoire.Count > 0 Then photo = _photosEnMemoire.Last().Key
        End SyncLock
        If photo Is Nothing OrElse profil Is Nothing OrElse String.IsNullOrEmpty(fichier) Then Return
        Using warp As Mat = profil.WarpImageFromFile(photo)
            ' Creates the target folder first, since ImWrite does not create missing directories.
            Directory.CreateDirectory(Path.GetDirectoryName(fichier))
            Cv2.ImWrite(fichier, warp)
        End Using
        reussi = True
    End Sub

    Private Sub EcrireJournalCamera(chronoTotal As Stopwatch, reussie As Boolean)
    End Sub

    ''' <summary> Relit les définitions proposées par la caméra et celle actuellement en service. </summary>
    Private Class EtatDefinitionIpWebcam
        ''' <summary>
        ''' Resolution currently reported by the camera.
        ''' </summary>
        Public Actuelle As String = ""
        ''' <summary>
        ''' Resolutions the camera offers, without duplicates, in the order found.
        ''' </summary>
        Public Proposees As New List(Of String)()
    End Class

    ''' <summary>
    ''' Walks the status JSON recursively, whatever its shape. A "video_size" array adds offered
    ''' sizes; a scalar "video_size" sets the current size. A value found under a "curvals" key
    ''' overrides an earlier one, while other values only fill an empty field: if
    ''' "video_size":"640x480" comes first and "curvals":{"video_size":"1440x1080"} later, Actuelle
    ''' ends as 1440x1080.
    ''' </summary>
    Private Sub LireDefinitionsIpWebcam(noeud As JsonNode, sousCurvals As Boolean, etat As EtatDefinitionIpWebcam)
        If noeud Is Nothing Then Return
        If TypeOf noeud Is JsonObject Then
            For Each paire In CType(noeud, JsonObject)
                If paire.Value Is Nothing Then Continue For
                If String.Equals(paire.Key, "video_size", StringComparison.OrdinalIgnoreCase) Then
                    If TypeOf paire.Value Is JsonArray Then
                        For Each element In CType(paire.Value, JsonArray)
                            ' Element text is trimmed of spaces and of the quotes that
                            ' JsonNode.ToString keeps around strings.
                            Dim valeur As String = If(element?.ToString(), "").Trim().Trim(""""c)
                            If valeur <> "" AndAlso Not etat.Proposees.Contains(valeur) Then etat.Proposees.Add(valeur)
                        Next
                    ElseIf TypeOf paire.Value Is JsonValue Then
                        Dim valeur As String = paire.Value.ToString().Trim().Trim(""""c)
                        If valeur <> "" AndAlso (etat.Actuelle = "" OrElse sousCurvals) Then etat.Actuelle = valeur
                    End If
                Else
                    ' Once a "curvals" key is passed, sousCurvals stays true for everything below
                    ' it.
                    LireDefinitionsIpWebcam(paire.Value, sousCurvals OrElse String.Equals(paire.Key, "curvals", StringComparison.OrdinalIgnoreCase), etat)
                End If
            Next
        ElseIf TypeOf noeud Is JsonArray Then
            For Each element In CType(noeud, JsonArray)
                LireDefinitionsIpWebcam(element, sousCurvals, etat)
            Next
        End If
    End Sub

    ''' <summary> Indique si l'adresse pointe vers une camera DroidCam (port dedie). </summary>
    Public Function EstAdresseDroidCam(adresse As String) As Boolean
        ' The address is normalized first, so input without a port gets 8080 and is never counted
        ' as a stream camera.
        Dim texte As String = NormaliserAdresse(adresse)
        If texte = "" Then Return False
        Return New Uri(texte).Port = PortDroidCam
    End Function

    ''' <summary>
    ''' A stream is live only if its task is still running, it belongs to this same address, it has
    ''' produced at least one frame, and that frame is less than DelaiFluxMuetMs old.
    ''' </summary>
    Private Function FluxDroidCamVivant(adresse As String) As Boolean
        SyncLock _verrouFlux
            If _fluxTache Is Nothing OrElse _fluxTache.IsCompleted Then Return False
            If Not String.Equals(_fluxAdresse, adresse, StringComparison.OrdinalIgnoreCase) Then Return False
            If _fluxNumeroImage = 0 Then Return False
            Return (Stopwatch.GetTimestamp() - _fluxHeureImage) * 1000.0 / Stopwatch.Frequency < DelaiFluxMuetMs
        End SyncLock
    End Function

    ''' <summary>
    ''' Cancels the background request and forgets the task without waiting for it. _fluxHeureImage
    ''' and _fluxErreur keep their values, so a later reader can still report the last error.
    ''' </summary>
    Public Sub ArreterFluxDroidCam()
        SyncLock _verrouFlux
            Try
                ' Cancel can throw if the source was already disposed; this sub must not throw, so
                ' the exception is ignored.
                _fluxAnnulation?.Cancel()
            Catch
            End Try
            _fluxAnnulation = Nothing
            _fluxTache = Nothing
            _fluxAdresse = ""
            _fluxDerniereImage = Nothing
            _fluxNumeroImage = 0
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns True only when it starts a new background stream. Returns False when a live stream
    ''' already exists, or when one for the same address was started less than DelaiFluxMuetMs ago
    ''' and is still waiting for its first frame (for example after 800 ms with no frame yet), so a
    ''' slow camera is not restarted in a loop.
    ''' </summary>
    Private Function DemarrerFluxSiBesoin(adresse As String) As Boolean
        If FluxDroidCamVivant(adresse) Then Return False
        SyncLock _verrouFlux
            ' While no frame has arrived, _fluxHeureImage holds the start time, so depuisMs
            ' measures the time since the stream was launched.
            Dim depuisMs As Double = (Stopwatch.GetTimestamp() - _fluxHeureImage) * 1000.0 / Stopwatch.Frequency
            If _fluxTache IsNot Nothing AndAlso Not _fluxTache.IsCompleted AndAlso _fluxNumeroImage = 0 AndAlso
                String.Equals(_fluxAdresse, adresse, StringComparison.OrdinalIgnoreCase) AndAlso depuisMs < DelaiFluxMuetMs Then
                Return False
            End If
        End SyncLock
        ' Any old stream, including one for a different address, is cancelled before the shared
        ' fields are reused.
        ArreterFluxDroidCam()
        SyncLock _verrouFlux
            _fluxAnnulation = New CancellationTokenSource()
            _fluxAdresse = adresse
            _fluxErreur = ""
            _fluxNumeroImage = 0
            ' The start time stands in for the last-frame time until the first frame arrives,
            ' which is what the grace check above relies on.
            _fluxHeureImage = Stopwatch.GetTimestamp()
            Dim jeton = _fluxAnnulation.Token
            ' The token is captured in a local so the task keeps its own token even after a later
            ' stop replaces _fluxAnnulation.
            _fluxTache = Task.Run(Function() BoucleFluxDroidCamAsync(adresse, jeton))
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Decodes the JPEG at reduced size as 8-bit grey, which is enough for an average, and returns
    ''' its mean (0 to 255). It returns -1 when decoding fails; callers treat -1 as "not dark".
    ''' </summary>
    Private Function LuminanceMoyenneJpeg(octets As Byte()) As Double
        Try
            Using image As Mat = Cv2.ImDecode(octets, ImreadModes.ReducedGrayscale8)
                If image Is Nothing OrElse image.Empty() Then Return -1
                Return Cv2.Mean(image).Val0
            End Using
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Reads the width and height from the first start-of-frame marker without decoding the image.
    ''' It returns "?" when the data does not start with the JPEG start marker FF D8, when no size
    ''' is found before the scan data, or when any read fails.
    ''' </summary>
    Public Function DefinitionJpeg(octets As Byte()) As String
        Try
            If octets Is Nothing OrElse octets.Length < 4 OrElse octets(0) <> &HFF OrElse octets(1) <> &HD8 Then Return "?"
            Dim i As Integer = 2
            ' The i + 9 bound keeps the four size bytes at i + 5 to i + 8 inside the array.
            While i + 9 < octets.Length
                If octets(i) <> &HFF Then
                    i += 1
                    Continue While
                End If
                Dim marqueur As Integer = octets(i + 1)
                ' A doubled FF is fill padding, so the scan moves forward one byte.
                If marqueur = &HFF Then
                    i += 1
                ElseIf marqueur >= &HC0 AndAlso marqueur <= &HCF AndAlso marqueur <> &HC4 AndAlso marqueur <> &HC8 AndAlso marqueur <> &HCC Then
                    ' After FF Cx come a 2-byte length, 1 precision byte, then height and width,
                    ' big-endian. For example, bytes 04 38 07 80 at i + 5 to i + 8 give height
                    ' 1080 and width 1920, so the result is "1920x1080".
                    Dim hauteur As Integer = (CInt(octets(i + 5)) << 8) Or octets(i + 6)
                    Dim largeur As Integer = (CInt(octets(i + 7)) << 8) Or octets(i + 8)
                    Return $"{largeur}x{hauteur}"
                ElseIf marqueur = &HD9 OrElse marqueur = &HDA Then
                    Exit While
                Else
                    ' Any other segment is skipped by its big-endian length, which counts the two
                    ' length bytes but not the marker itself, hence the 2 +.
                    Dim longueur As Integer = (CInt(octets(i + 2)) << 8) Or octets(i + 3)
                    i += 2 + longueur
                End If
            End While
        Catch
        End Try
        Return "?"
    End Function

    ''' <summary>
    ''' Called after a successful search. It puts the found address first in the profile's list (at
    ''' most four entries), makes it the active address, writes the list into the current profile
    ''' file, then raises AdressesCameraChangees.
    ''' </summary>
    Public Sub EnregistrerAdresseTrouvee(adresse As String)
        Dim adresseNormalisee As String = NormaliserAdresse(adresse)
        If adresseNormalisee = "" Then Return

        ' Uses the profile text when a profile is configured, otherwise the in-memory list, so the
        ' order of the other addresses is kept.
        Dim texteAdresses As String = AdresseEnTete(If(_profil IsNot Nothing, _profil.CameraIpWebcamUrl, JoindreAdresses(_adresses)), adresseNormalisee)
        If _profil IsNot Nothing Then _profil.CameraIpWebcamUrl = texteAdresses
        _adresses = AnalyserAdresses(texteAdresses)
        IPWebcamURL = adresseNormalisee

        ' En plus du formulaire Settings, l'adresse active (et l'ordre d'essai
        ' des adresses connues) doit survivre a la fermeture de l'application
        ' sans necessiter une sauvegarde complete : on met a jour directement
        ' le fichier de profil courant.
        Try
            Dim cheminProfil As String = CalibrationProfileStore.GetCurrentProfilePath()
            If File.Exists(cheminProfil) Then
                ' Only the CameraIpWebcamUrl property of the saved JSON is replaced; all other
                ' settings in the file are rewritten as read, with indentation.
                Dim racine As JsonNode = JsonNode.Parse(File.ReadAllText(cheminProfil))
                If racine IsNot Nothing Then
                    racine("CameraIpWebcamUrl") = texteAdresses
                    File.WriteAllText(cheminProfil, racine.ToJsonString(New System.Text.Json.JsonSerializerOptions() With {.WriteIndented = True}))
                End If
            End If
        Catch ex As Exception
            ' Ne jamais gener la capture a cause d'un echec de sauvegarde locale.
        End Try

        ' Raised even when the file could not be written, because the in-memory profile and list
        ' have already changed.
        RaiseEvent AdressesCameraChangees(texteAdresses)
    End Sub

    ''' <summary>
    ''' Returns the in-memory name of the new capture, to be opened with OuvrirPhoto, or Nothing on
    ''' failure, with DerniereErreurCapture set. Passing a notification makes the call silent:
    ''' progress and errors go to that callback instead of message boxes, and the search starts
    ''' without asking.
    ''' </summary>
    Public Async Function CaptureWiFiAsync(Optional notification As Action(Of String) = Nothing) As Task(Of String)
        Dim modeSilencieux As Boolean = notification IsNot Nothing
        DerniereErreurCapture = ""
        Try
            Dim dossierPhotos As String = Path.Combine(AppContext.BaseDirectory, "Photos")
            ' The name includes milliseconds, so two captures in the same second still get
            ' distinct keys in the photo memory.
            Dim enregistree As String = Path.Combine(dossierPhotos, $"BG_{DateTime.Now:yyyyMMdd_HHmmss_fff}.jpg")
            _journalCapture = New List(Of String)()
            Dim chronoTotal As Stopwatch = Stopwatch.StartNew()
            Dim adressesEssayees As New List(Of String)()
            ' adressesEssayees gets one "address : reason" line per failed address; these lines
            ' are shown in the prompt and in the error messages.
            Dim octets As Byte() = Await TelechargerPhotoAsync(adressesEssayees)
            If octets Is Nothing Then
                Dim choix As DialogResult = DialogResult.Yes
                If modeSilencieux Then
                    notification(Traduction.Tr("ModuleCapture.RechercheAutomatique", "Caméra injoignable ({0}) : recherche automatique de la caméra sur le réseau local en cours…", String.Join(", ", adressesEssayees)))
                    _journalCapture.Add("recherche automatique (sans message)")
                Else
                    Dim texteMessage As String = "La caméra ne répond pas :" & vbCrLf &
                        String.Join(vbCrLf, adressesEssayees.Select(Function(adresse) "  • " & adresse)) &
                        vbCrLf & vbCrLf &
                        "Rechercher la caméra sur le réseau local ?" & vbCrLf &
                        "(IP Webcam doit être lancée sur le téléphone, serveur démarré, ou DroidCam au premier plan.)"
                    Dim chrono As Stopwatch = Stopwatch.StartNew()
                    choix = MessageBox.Show(texteMessage, "Capture", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                    _journalCapture.Add($"message affiché {chrono.ElapsedMilliseconds} ms ({If(choix = DialogResult.Yes, "recherche demandée", "abandon")})")
                End If
                ' In interactive mode, answering No ends the capture with the list of failed
                ' addresses as the error.
                If choix <> DialogResult.Yes Then
                    DerniereErreurCapture = "La caméra ne répond pas : " & String.Join(" ; ", adressesEssayees)
                    EcrireJournalCamera(chronoTotal, False)
                    Return Nothing
                End If

                ' Une incrustation coupee par session : si la camera est oubliee
                ' entre deux photos, il faut recommencer pour la recherche auto.
                _incrustationCoupeePour = ""
                ' De meme pour forcer la définition de la caméra
                _definitionRegleePour = ""

                ' Recherche automatique : en mode silencieux, plusieurs
                ' tentatives espacees pour laisser a la camera le temps de
                ' revenir sur le reseau.
                Dim chronoRecherche As Stopwatch = Stopwatch.StartNew()
                Dim adresseTrouvee As String = Nothing
                ' More than one attempt only happens in silent mode, which is also why
                ' notification can be called without a null check inside the loop.
                Dim nombreTentatives As Integer = If(ActiverRechercheEnPlusieursTentatives AndAlso modeSilencieux,
                                                     NombreTentativesRechercheAuto, 1)
                Dim tentative As Integer = 1
                ' With three attempts the first search starts at once. Each later attempt waits 3
                ' s, tries the known addresses again, then searches again; any success ends the
                ' loop early.
                Do
                    If tentative > 1 Then
                        notification(Traduction.Tr("ModuleCapture.NouvelleTentative", "Caméra pas encore revenue sur le réseau : nouvel essai dans {0} s (tentative {1}/{2})…", PauseEntreTentativesMs \ 1000, tentative, nombreTentatives))
                        Await Task.Delay(PauseEntreTentativesMs)
                        adressesEssayees.Clear()
                        Dim octetsRetour As Byte() = Await TelechargerPhotoAsync(adressesEssayees)
                        If octetsRetour IsNot Nothing Then
                            ' Une adresse connue est revenue entre-temps.
                            _journalCapture.Add($"tentative {tentative}/{nombreTentatives} : adresse connue revenue après {chronoRecherche.ElapsedMilliseconds} ms")
                            octets = octetsRetour
                            Exit Do
                        End If
                    End If
                    adresseTrouvee = Await RechercherCameraAsync()
                    _journalCapture.Add($"recherche {tentative}/{nombreTentatives} : {chronoRecherche.ElapsedMilliseconds} ms -> {If(adresseTrouvee, "rien trouvé")}")
                    If adresseTrouvee IsNot Nothing Then Exit Do
                    tentative += 1
                Loop While tentative <= nombreTentatives
                ' octets is still Nothing here unless a known address came back during a retry, in
                ' which case the found-address path is skipped.
                If octets Is Nothing Then
                    If adresseTrouvee Is Nothing Then
                        DerniereErreurCapture = Traduction.Tr("ModuleCapture.Introuvable", "Caméra introuvable sur le réseau local : vérifiez que l'application IP Webcam est lancée (« Démarrer le serveur ») et que le téléphone est sur le même réseau Wi-Fi que le PC.")
                        If modeSilencieux Then
                            notification(DerniereErreurCapture)
                        Else
                            MessageBox.Show("Caméra introuvable sur le réseau local." & vbCrLf & vbCrLf & "Vérifiez que l'application IP Webcam est lancée (« Démarrer le serveur ») et que le téléphone est connecté au même réseau Wi-Fi que le PC.", "Capture", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                        EcrireJournalCamera(chronoTotal, False)
                        Return Nothing
                    End If
                    ' The found address is saved and made active before downloading, so
                    ' TelechargerPhotoAsync tries it first.
                    EnregistrerAdresseTrouvee(adresseTrouvee)
                    adressesEssayees.Clear()
                    octets = Await TelechargerPhotoAsync(adressesEssayees)
                    If octets Is Nothing Then
                        DerniereErreurCapture = Traduction.Tr("ModuleCapture.TrouveeSansPhoto", "Caméra trouvée à {0}, mais la photo n'a pas pu être reçue : {1}", adresseTrouvee, String.Join(" ; ", adressesEssayees))
                        If modeSilencieux Then
                            notification(DerniereErreurCapture)
                        Else
                            MessageBox.Show($"Caméra trouvée à {adresseTrouvee}, mais la photo n'a pas pu être reçue :" & vbCrLf & String.Join(vbCrLf, adressesEssayees.Select(Function(adresse) "  • " & adresse)), "Capture", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                        EcrireJournalCamera(chronoTotal, False)
                        Return Nothing
                    End If
                End If
                ' A Nothing notification after a silent recovery tells the receiver that the
                ' search messages are over.
                If modeSilencieux Then notification(Nothing)
            End If

            ' The capture is only kept in memory; the returned path is a key for OuvrirPhoto and
            ' PhotoDisponible, and nothing is written to disk at this point.
            GarderPhoto(enregistree, octets)
            EcrireJournalCamera(chronoTotal, True)
            Return enregistree
        Catch ex As TaskCanceledException
            DerniereErreurCapture = Traduction.Tr("ModuleCapture.DelaiDepasse", "Délai dépassé — vérifiez l'IP de la webcam.")
            If modeSilencieux Then
                notification(DerniereErreurCapture)
            Else
                MessageBox.Show("Délai dépassé — vérifiez l'IP de la webcam.", "Capture", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return Nothing
        Catch ex As Exception
            DerniereErreurCapture = Traduction.Tr("ModuleCapture.Erreur", "Erreur de capture : {0}", ex.Message)
            If modeSilencieux Then
                notification(DerniereErreurCapture)
            Else
                MessageBox.Show($"Erreur : {ex.Message}{vbCrLf}{ex.StackTrace}", "Capture", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries each candidate address in order and returns the first JPEG received, or Nothing with
    ''' one reason per address added to essais. On success that address becomes IPWebcamURL, so the
    ''' next capture tries it first.
    ''' </summary>
    Private Async Function TelechargerPhotoAsync(essais As List(Of String)) As Task(Of Byte())
        ' The active address comes first, followed by the known addresses not already present.
        ' Empty entries are removed afterwards, so an unset active address does not count as a
        ' candidate.
        Dim candidates As New List(Of String) From {NormaliserAdresse(IPWebcamURL)}
        For Each adresse In _adresses
            If Not candidates.Any(Function(a) String.Equals(a, adresse, StringComparison.OrdinalIgnoreCase)) Then candidates.Add(adresse)
        Next
        candidates.RemoveAll(Function(a) a = "")

        If candidates.Count = 0 Then
            _journalCapture.Add("aucune adresse de caméra réglée")
            essais.Add(Traduction.Tr("ModuleCapture.AucuneAdresse", "aucune adresse de caméra réglée"))
            Return Nothing
        End If

        For Each adresse In candidates
            Dim uri As New Uri(adresse)
            Dim chronoAdresse As Stopwatch = Stopwatch.StartNew()
            ' Si le flux permanent de cette caméra vit déjà, sa socket est ouverte.
            Dim connectee As Boolean = (EstAdresseDroidCam(adresse) AndAlso FluxDroidCamVivant(adresse)) OrElse Await PortOuvertAsync(uri.Host, uri.Port, DelaiConnexionAdresseMs)
            Dim delaiConnexionMs As Long = chronoAdresse.ElapsedMilliseconds
            If Not connectee Then
                ' A failed address loses its once-per-address markers, so its overlay and
                ' resolution are set again when it comes back.
                _incrustationCoupeePour = ""
                _definitionRegleePour = ""
                _journalCapture.Add($"{uri.Host}:{uri.Port} injoignable ({delaiConnexionMs} ms)")
                essais.Add($"{adresse} : injoignable")
                Continue For
            End If

            ' Overlay and resolution steps apply only to non-stream cameras, and the marker is set
            ' even when the step fails, so each is tried once per address until a failure clears
            ' it.
            If Not EstAdresseDroidCam(adresse) AndAlso Not String.Equals(_incrustationCoupeePour, adresse, StringComparison.OrdinalIgnoreCase) Then
                Await CouperIncrustationAsync(adresse)
                _incrustationCoupeePour = adresse
            End If
            ' Reglage de la definition IP Webcam, une fois par adresse.
            If Not EstAdresseDroidCam(adresse) AndAlso Not String.Equals(_definitionRegleePour, adresse, StringComparison.OrdinalIgnoreCase) Then
                Await ReglerDefinitionIpWebcamAsync(adresse)
                _definitionRegleePour = adresse
            End If

            ' Text used both as the request path for snapshot cameras and as a label in the log
            ' lines.
            Dim formeFlux As String = If(EstAdresseDroidCam(adresse), "flux DroidCam " & CheminPhotoDroidCam(), "shot.jpg")
            Dim chronoImage = Stopwatch.StartNew()
            Try
                Dim octets As Byte()
                If EstAdresseDroidCam(adresse) AndAlso ActiverFluxPermanentDroidCam Then
                    ' Le bouton Capture lit aussi le flux continu DroidCam.
                    octets = Await LireImageFluxPermanentAsync(adresse)
                ElseIf EstAdresseDroidCam(adresse) Then
                    octets = Await LireImageFluxDroidCamAsync(adresse)
                Else
                    ' Snapshot cameras serve one JPEG at /shot.jpg; the 6 s timeout of _httpClient
                    ' applies.
                    octets = Await _httpClient.GetByteArrayAsync($"{adresse}/{formeFlux}")
                End If
                Dim definition As String = DefinitionJpeg(octets)
                ' The size comes from the JPEG header. A stream reading's dark-frame summary is
                ' added only to the log text, not to DerniereDefinitionCamera.
                DerniereDefinitionCamera = definition
                If EstAdresseDroidCam(adresse) AndAlso _bilanImagesNoires <> "" Then definition &= ", " & _bilanImagesNoires
                _journalCapture.Add($"{uri.Host}:{uri.Port} connexion {delaiConnexionMs} ms, {formeFlux} {chronoImage.ElapsedMilliseconds} ms ({octets.Length \ 1024} Ko, {definition})")
                IPWebcamURL = adresse
                Return octets
            Catch ex As TaskCanceledException
                ' Image trop lente : on tente la caméra suivante.
                _incrustationCoupeePour = ""
                _definitionRegleePour = ""
                _journalCapture.Add($"{uri.Host}:{uri.Port} connexion {delaiConnexionMs} ms, {formeFlux} délai dépassé après {chronoImage.ElapsedMilliseconds} ms")
                essais.Add($"{adresse} : délai dépassé")
            Catch ex As HttpRequestException
                ' Erreur HTTP : on tente la caméra suivante.
                _incrustationCoupeePour = ""
                _definitionRegleePour = ""
                _journalCapture.Add($"{uri.Host}:{uri.Port} connexion {delaiConnexionMs} ms, {formeFlux} erreur après {chronoImage.ElapsedMilliseconds} ms : {ex.Message}")
                essais.Add($"{adresse} : {ex.Message}")
            Catch ex As InvalidDataException
                ' Rafale DroidCam incomplete : on tente la suivante.
                _journalCapture.Add($"{uri.Host}:{uri.Port} connexion {delaiConnexionMs} ms, {formeFlux} erreur après {chronoImage.ElapsedMilliseconds} ms : {ex.Message}")
                essais.Add($"{adresse} : {ex.Message}")
            End Try
        Next

        Return Nothing
    End Function

    ''' <summary> Coupe l'incrustation par une requête HTTP (pas via navigateur). </summary>
    Private Async Function CouperIncrustationAsync(adresse As String) As Task(Of Boolean)
        ' Sends the overlay-off request with a 1.5 s limit and returns True only for an HTTP
        ' success status. Any failure, including a timeout, returns False and is only logged; the
        ' caller records the address as done either way.
        Dim details As String = ""
        Dim chrono As Stopwatch = Stopwatch.StartNew()
        Try
            Using cts As New CancellationTokenSource(DelaiCouperIncrustationMs)
                Using reponse As HttpResponseMessage = Await _httpClient.GetAsync($"{adresse}/settings/overlay?set=off", cts.Token)
                    Try
                        details = (Await reponse.Content.ReadAsStringAsync()).Trim()
                    Catch
                        ' Le contenu n'est pas critique pour décider du succès.
                    End Try
                    If details.Length > 80 Then details = details.Substring(0, 80) & "…"

                    ' On ne déclare "incrustation coupée" que si la caméra le confirme.
                    Dim reussie As Boolean = reponse.IsSuccessStatusCode
                    _journalCapture.Add($"incrustation {If(reussie, "coupée", "refusée")} ({CInt(reponse.StatusCode)}, {chrono.ElapsedMilliseconds} ms)")
                    Return reussie
                End Using
            End Using
        Catch ex As Exception
            _journalCapture.Add($"incrustation non coupée ({chrono.ElapsedMilliseconds} ms)")

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fixe la définition du flux de la caméra IP.
    ''' Tout telephone ne prend en charge que certaines définitions.
    ''' (Conçu pour IP Webcam, mais l'idée devrait s'appliquer a n'importe quelle camera qui répond à la même API.)
    ''' La méthode est appelée lors de la capture, une fois par adresse.
    ''' </summary>
    Private Async Function ReglerDefinitionIpWebcamAsync(adresse As String) As Task
        ' Reads the camera's current and offered resolutions, then requests DefinitionIpWebcam
        ' only when it is not already in use and not known to be unsupported. Every failure is
        ' only logged, so the capture goes on with whatever resolution the camera has.
        Dim chrono As Stopwatch = Stopwatch.StartNew()
        ' Lecture de la définition actuelle et de la liste proposee par le telephone.
        Dim etat As New EtatDefinitionIpWebcam()
        Try
            Using cts As New CancellationTokenSource(DelaiDefinitionIpWebcamMs)
                Dim json As String = Await (Await _httpClient.GetAsync($"{adresse}/status.json?show_avail=1", cts.Token)).EnsureSuccessStatusCode().Content.ReadAsStringAsync()
                ' If reading or parsing fails, etat stays empty: the current size is then unknown
                ' and the offered list is empty.
                LireDefinitionsIpWebcam(JsonNode.Parse(json), False, etat)
            End Using
        Catch
            ' Un echec de lecture ne bloque pas la capture.
        End Try
        Dim definitionActuelle As String = etat.Actuelle
        Dim proposees As List(Of String) = etat.Proposees
        If String.Equals(definitionActuelle, DefinitionIpWebcam, StringComparison.OrdinalIgnoreCase) Then
            ResultatReglageDefinition = $"IP Webcam déjà en {DefinitionIpWebcam}"
            _journalCapture.Add($"définition déjà {DefinitionIpWebcam} ({chrono.ElapsedMilliseconds} ms)")
            Return
        End If
        ' Si la liste proposee ne contient pas la définition voulue,
        ' inutile de la demander.
        If proposees.Count > 0 AndAlso Not proposees.Any(Function(p) String.Equals(p, DefinitionIpWebcam, StringComparison.OrdinalIgnoreCase)) Then
            ResultatReglageDefinition = $"IP Webcam en {If(definitionActuelle = "", "?", definitionActuelle)} : {DefinitionIpWebcam} n'est pas proposée par ce téléphone " &
                $"(proposées : {String.Join(", ", proposees)})"
            _journalCapture.Add($"définition {DefinitionIpWebcam} NON proposée, reste {If(definitionActuelle = "", "?", definitionActuelle)} ({chrono.ElapsedMilliseconds} ms)")
            Return
        End If

        Dim motReponse As String = ""
        Try
            Using cts As New CancellationTokenSource(DelaiDefinitionIpWebcamMs)
                Using reponse As HttpResponseMessage = Await _httpClient.GetAsync($"{adresse}/settings/video_size?set={DefinitionIpWebcam}", cts.Token)
                    Try
                        motReponse = (Await reponse.Content.ReadAsStringAsync()).Trim()
                    Catch
                    End Try
                    If motReponse.Length > 80 Then motReponse = motReponse.Substring(0, 80) & "…"
                    If reponse.IsSuccessStatusCode Then
                        ResultatReglageDefinition = $"IP Webcam passée de {If(definitionActuelle = "", "?", definitionActuelle)} à {DefinitionIpWebcam} par Femto"
                        _journalCapture.Add($"définition {If(definitionActuelle = "", "?", definitionActuelle)} -> {DefinitionIpWebcam} ({CInt(reponse.StatusCode)}, {chrono.ElapsedMilliseconds} ms)")
                        ' Laisser a la camera le temps d'appliquer la nouvelle definition.
                        Await Task.Delay(DelaiApresChangementDefinitionMs)
                    Else
                        ResultatReglageDefinition = $"IP Webcam en {If(definitionActuelle = "", "?", definitionActuelle)} : réglage {DefinitionIpWebcam} refusé (HTTP {CInt(reponse.StatusCode)})"
                        _journalCapture.Add($"définition refusée ({CInt(reponse.StatusCode)}, {chrono.ElapsedMilliseconds} ms)")
                    End If
                End Using
            End Using
        Catch
            ResultatReglageDefinition = $"IP Webcam en {If(definitionActuelle = "", "?", definitionActuelle)} : réglage {DefinitionIpWebcam} sans réponse"
            _journalCapture.Add($"définition non réglée ({chrono.ElapsedMilliseconds} ms)")
        End Try
    End Function

    ''' <summary>
    ''' Tache de fond qui maintient ouvert un seul flux DroidCam et garde
    ''' au chaud la derniere image recue, au rythme de DroidCam.
    ''' </summary>
    Private Async Function BoucleFluxDroidCamAsync(adresse As String, jeton As CancellationToken) As Task
        ' Runs on a pool thread and stays in the stream until the body ends, an error occurs or
        ' the token is cancelled. Each complete JPEG is published under _verrouFlux with a frame
        ' number and a timestamp.
        Try
            ' Le telephone peut demander d'autoriser la capture (une fenetre s'affiche).
            Using message As New HttpRequestMessage(HttpMethod.Get, $"{adresse}{CheminPhotoDroidCam()}")
                ' Linked to the caller's token, so a stop cancels the header wait as well as the 3
                ' s limit.
                Dim delaiConnexion As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(jeton)
                delaiConnexion.CancelAfter(TimeSpan.FromSeconds(DelaiConnexionFluxSecondes))
                Using reponse As HttpResponseMessage = Await _httpClientFlux.SendAsync(message, HttpCompletionOption.ResponseHeadersRead, delaiConnexion.Token)
                    ' After the headers have arrived the timer is switched off, so reading the
                    ' endless body is ended only by the caller's token.
                    delaiConnexion.CancelAfter(Timeout.Infinite)
                    reponse.EnsureSuccessStatusCode()
                    Using corps As Stream = Await reponse.Content.ReadAsStreamAsync()
                        Dim tampon(65535) As Byte
                        Dim image As New MemoryStream()
                        Dim enCours As Boolean = False
                        ' dernierOctet is kept across reads, so a two-byte marker split between
                        ' two 64 KiB reads is still found.
                        Dim dernierOctet As Integer = -1
                        Do
                            Dim lus As Integer = Await corps.ReadAsync(tampon, 0, tampon.Length, jeton)
                            If lus <= 0 Then Exit Do
                            For i As Integer = 0 To lus - 1
                                Dim octet As Integer = tampon(i)
                                If Not enCours Then
                                    ' Between images, bytes are ignored until the JPEG start
                                    ' marker FF D8; the buffer then restarts with those two bytes.
                                    If dernierOctet = &HFF AndAlso octet = &HD8 Then
                                        enCours = True
                                        image.SetLength(0)
                                        image.WriteByte(&HFF)
                                        image.WriteByte(&HD8)
                                    End If
                                Else
                                    image.WriteByte(CByte(octet))
                                    If image.Length > OctetsMaxFluxDroidCam Then
                                        ' An oversized image is dropped and the loop goes back to
                                        ' searching for the next start marker.
                                        enCours = False
                                    ElseIf dernierOctet = &HFF AndAlso octet = &HD9 Then
                                        enCours = False
                                        ' A new array is published for each frame, so a reader's
                                        ' reference stays valid when the next frame arrives.
                                        Dim imageComplete As Byte() = image.ToArray()
                                        SyncLock _verrouFlux
                                            _fluxDerniereImage = imageComplete
                                            _fluxNumeroImage += 1
                                            _fluxHeureImage = Stopwatch.GetTimestamp()
                                        End SyncLock
                                        ' Resetting the previous byte means the next image must
                                        ' show a full FF D8 of its own.
                                        octet = -1
                                    End If
                                End If
                                dernierOctet = octet
                            Next
                        Loop
                        ' A body that ends normally also ends the task; readers then see it as
                        ' completed and report this text.
                        SyncLock _verrouFlux
                            _fluxErreur = "flux DroidCam fermé par la caméra"
                        End SyncLock
                    End Using
                End Using
            End Using
        Catch ex As OperationCanceledException
        Catch ex As Exception
            SyncLock _verrouFlux
                _fluxErreur = ex.Message
            End SyncLock
        End Try
    End Function

    ''' <summary> Lit la derniere image du flux permanent DroidCam, demarre le flux s'il est arrete. </summary>
    Private Async Function LireImageFluxPermanentAsync(adresse As String) As Task(Of Byte())
        ' flux2EtaitLance records whether this call started the stream; it decides below whether a
        ' dead stream may be restarted once or must be reported.
        Dim flux2EtaitLance As Boolean = DemarrerFluxSiBesoin(adresse)
        _bilanImagesNoires = ""
        Dim numeroDernier As Long
        SyncLock _verrouFlux
            numeroDernier = _fluxNumeroImage
        End SyncLock
        ' The floor skips the frame already held and the one that may be in transit. For example,
        ' if frame 41 is current when the call starts, frame 43 is the first one accepted.
        Dim flux2NumeroPlancher As Long = numeroDernier + 2
        Dim nbImagesNoiresSautees As Integer = 0
        Dim chrono As Stopwatch = Stopwatch.StartNew()
        ' Polls the shared frame every 10 ms for up to 6 s, the same budget as the snapshot
        ' timeout.
        Do While chrono.Elapsed.TotalSeconds < 6
            Dim numero As Long
            Dim octets As Byte()
            Dim tache As Task
            Dim erreur As String
            SyncLock _verrouFlux
                numero = _fluxNumeroImage
                octets = _fluxDerniereImage
                tache = _fluxTache
                erreur = _fluxErreur
            End SyncLock

            ' Une image plus recente que la derniere demande est bonne a prendre.
            If numero >= flux2NumeroPlancher AndAlso octets IsNot Nothing Then
                Dim flux2Luminance As Double = LuminanceMoyenneJpeg(octets)
                ' A dark frame is skipped by raising the floor to the next frame number; after
                ' ImagesNoiresMaxDroidCam skips, the next frame is returned even if it is dark.
                If ActiverSautImagesNoiresDroidCam AndAlso flux2Luminance >= 0 AndAlso flux2Luminance < SeuilImageNoireDroidCam AndAlso nbImagesNoiresSautees < ImagesNoiresMaxDroidCam Then
                    nbImagesNoiresSautees += 1
                    numeroDernier = numero
                    flux2NumeroPlancher = numero + 1
                    Continue Do
                End If
                _bilanImagesNoires = (If(flux2EtaitLance, "flux (re)lancé", "flux gardé ouvert") &
                    $", image n° {numero - numeroDernier} après la demande" &
                    If(nbImagesNoiresSautees > 0, $", {nbImagesNoiresSautees} image(s) noire(s) sautée(s)", "") &
                    If(flux2Luminance >= 0, $", luminance {flux2Luminance:F0}", ""))
                Return octets
            End If

            ' DroidCam n'arrete son flux que quand le dernier client le quitte : la
            ' caméra passe alors en veille silencieuse et il suffit de le
            ' redemander pour voir une image.
            If tache Is Nothing OrElse tache.IsCompleted Then
                If Not flux2EtaitLance Then
                    flux2EtaitLance = DemarrerFluxSiBesoin(adresse)
                    SyncLock _verrouFlux
                        numeroDernier = _fluxNumeroImage
                    End SyncLock
                    flux2NumeroPlancher = numeroDernier + 2
                Else
                    ArreterFluxDroidCam()
                    ' Le flux relance s'est arrete a son tour : la camera est injoignable.
                    Throw New HttpRequestException(If(erreur <> "", erreur, "flux DroidCam coupé"))
                End If
            End If
            Await Task.Delay(PasAttenteImageFluxMs)
        Loop
        ' On timeout the stream is closed, so the next capture starts a fresh one, and a
        ' TaskCanceledException reports "délai dépassé" for this address.
        ArreterFluxDroidCam()
        Throw New TaskCanceledException("flux DroidCam : aucune image dans le délai")
    End Function

    ''' <summary>
    ''' One-shot stream read: opens the stream, takes one usable frame and disposes the response. A
    ''' single 6 s token covers both the headers and the body.
    ''' </summary>
    Private Async Function LireImageFluxDroidCamAsync(adresse As String) As Task(Of Byte())
        Using jetonDelai As New CancellationTokenSource(TimeSpan.FromSeconds(6))
            Try
                ' On ne lit pas le flux jusqu'à la fin (qui resterait ouverte)
                ' mais jusqu'au JPEG complet.
                Using message As New HttpRequestMessage(HttpMethod.Get, $"{adresse}{CheminPhotoDroidCam()}")
                    Using reponse As HttpResponseMessage = Await _httpClient.SendAsync(message, HttpCompletionOption.ResponseHeadersRead, jetonDelai.Token)
                        reponse.EnsureSuccessStatusCode()
                        Using corps As Stream = Await reponse.Content.ReadAsStreamAsync()
                            Return Await ExtraireImageJpegAsync(corps, ImagesIgnoreesFluxDroidCam, jetonDelai.Token)
                        End Using
                    End Using
                End Using
            Catch exDelai As OperationCanceledException When TypeOf exDelai IsNot TaskCanceledException
                Throw New TaskCanceledException("flux DroidCam : délai dépassé", exDelai)
            End Try
        End Using
    End Function

    ''' <summary> Extrait de la rafale MJPEG l'image utile à la détection. </summary>
    Private Async Function ExtraireImageJpegAsync(flux As Stream, ignorees As Integer, jeton As CancellationToken) As Task(Of Byte())
        ' Returns the first frame after `ignorees` complete frames whose luminance is not dark.
        ' After ImagesNoiresMaxDroidCam dark frames it returns the last dark one with a "TOUTES
        ' NOIRES" summary. For example, with ignorees 1: frame 1 is dropped, frame 2 with a mean
        ' of 5 is skipped, frame 3 with a mean of 80 is returned and summarized as "1 image(s)
        ' noire(s) sautée(s), luminance 80".
        Dim tampon(65535) As Byte
        Dim image As New MemoryStream()
        Dim enCours As Boolean = False
        Dim dernierOctet As Integer = -1
        Dim nbImagesVues As Integer = 0
        Dim octetsLus As Long = 0
        Dim nbImagesNoiresSautees As Integer = 0
        Dim luminance As Double = -1
        _bilanImagesNoires = ""
        Do
            Dim lus As Integer = Await flux.ReadAsync(tampon, 0, tampon.Length, jeton)
            If lus <= 0 Then
                Exit Do
            End If
            octetsLus += lus
            ' The 20 MiB limit counts all bytes read, not one image, so a stream that never yields
            ' a usable frame ends here.
            If octetsLus > OctetsMaxFluxDroidCam Then Exit Do
            For i As Integer = 0 To lus - 1
                Dim octet As Integer = tampon(i)
                If Not enCours Then
                    ' Reperage du debut d'image JPEG.
                    If dernierOctet = &HFF AndAlso octet = &HD8 Then
                        enCours = True
                        image.SetLength(0)
                        image.WriteByte(&HFF)
                        image.WriteByte(&HD8)
                    End If
                Else
                    image.WriteByte(CByte(octet))
                    If dernierOctet = &HFF AndAlso octet = &HD9 Then
                        ' Fin de l'image JPEG : on sort tout de suite.
                        enCours = False
                        nbImagesVues += 1
                        If nbImagesVues > ignorees Then
                            Dim imageComplete As Byte() = image.ToArray()
                            luminance = LuminanceMoyenneJpeg(imageComplete)
                            If Not ActiverSautImagesNoiresDroidCam OrElse luminance < 0 OrElse luminance >= SeuilImageNoireDroidCam Then
                                _bilanImagesNoires = If(nbImagesNoiresSautees > 0, $"{nbImagesNoiresSautees} image(s) noire(s) sautée(s), ", "") & $"luminance {luminance:F0}"
                                Return imageComplete
                            End If
                            nbImagesNoiresSautees += 1
                            If nbImagesNoiresSautees >= ImagesNoiresMaxDroidCam Then
                                ' Caméra vraiment noire (fin de session, camera
                                ' déconnectée par exemple).
                                _bilanImagesNoires = $"TOUTES NOIRES ({nbImagesNoiresSautees} images, luminance {luminance:F0})"
                                Return imageComplete
                            End If
                        End If
                        octet = -1
                    End If
                End If
                dernierOctet = octet
            Next
        Loop
        ' Reached when the stream ends or the byte limit is hit before any frame could be
        ' returned; TelechargerPhotoAsync handles this exception by moving to the next address.
        Throw New InvalidDataException($"flux DroidCam sans image complète ({nbImagesVues} image(s) vue(s), {octetsLus \ 1024} Ko lus)")
    End Function

    Public Async Function RechercherCameraAsync(Optional progression As IProgress(Of String) = Nothing) As Task(Of String)
        ' Candidate ports are 8080, 4747 and the ports of the known addresses, without duplicates.
        Dim portsCamera As New List(Of Integer) From {PortCameraParDefaut}
        portsCamera.Add(PortDroidCam)
        For Each adresse In _adresses
            Dim port As Integer = New Uri(adresse).Port
            If Not portsCamera.Contains(port) Then portsCamera.Add(port)
        Next
        Dim reseaux As New List(Of String)()
        Dim hotesLocaux As New HashSet(Of String)()
        For Each interfaceReseau In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            If interfaceReseau.OperationalStatus <> Net.NetworkInformation.OperationalStatus.Up OrElse
                interfaceReseau.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Loopback OrElse
                interfaceReseau.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Tunnel Then Continue For
            For Each donneesIp In interfaceReseau.GetIPProperties().UnicastAddresses
                If donneesIp.Address.AddressFamily <> AddressFamily.InterNetwork Then Continue For
                Dim octets As Byte() = donneesIp.Address.GetAddressBytes()
                ' Link-local addresses (169.254.x.x) are skipped, since they belong to no
                ' configured network.
                If octets(0) = 169 AndAlso octets(1) = 254 Then Continue For
                hotesLocaux.Add(donneesIp.Address.ToString())
                ' The network is assumed to be a /24 built from the first three octets, whatever
                ' the interface's real mask is.
                Dim prefixe As String = $"{octets(0)}.{octets(1)}.{octets(2)}"
                If Not reseaux.Contains(prefixe) Then reseaux.Add(prefixe)
            Next
        Next
        If reseaux.Count = 0 Then
            progression?.Report("Recherche de la caméra : aucun réseau local actif sur ce PC.")
            Return Nothing
        End If

        progression?.Report($"Recherche de la caméra sur {String.Join(", ", reseaux.Select(Function(r) r & ".x"))} " &
            $"(port {String.Join("/", portsCamera)})…")

        Dim candidats As New List(Of (Hote As String, Port As Integer))()
        For Each prefixe In reseaux
            For i As Integer = 1 To 254
                Dim adresse As String = $"{prefixe}.{i}"
                ' The PC's own addresses are never probed. One network with two ports gives 253
                ' hosts × 2 = 506 probes.
                If Not hotesLocaux.Contains(adresse) Then
                    For Each port In portsCamera
                        candidats.Add((adresse, port))
                    Next
                End If
            Next
        Next
        Dim adressesOuvertes As New List(Of String)()
        Dim verrou As New Object()
        ' At most 64 probes run at once and each lasts up to 600 ms, so those 506 probes take
        ' about 8 rounds, roughly 5 s in the worst case.
        Using verificationLimitee As New SemaphoreSlim(RechercheParallele)
            Dim verificationsPortOuvert As New List(Of Task)()
            For Each candidat In candidats
                verificationsPortOuvert.Add(Task.Run(Async Function()
                                                         Await verificationLimitee.WaitAsync()
                                                         Try
                                                             If Await PortOuvertAsync(candidat.Hote, candidat.Port, DelaiConnexionRechercheMs) Then
                                                                 SyncLock verrou
                                                                     ' Several tasks add to this list at the same time,
                                                                     ' hence the local lock.
                                                                     adressesOuvertes.Add($"http://{candidat.Hote}:{candidat.Port}")
                                                                 End SyncLock
                                                             End If
                                                         Finally
                                                             verificationLimitee.Release()
                                                         End Try
                                                     End Function))
            Next
            Await Task.WhenAll(verificationsPortOuvert)
        End Using

        ' Les adresses déjà connues passent d'abord, puis les autres
        ' caméras joignables, dans l'ordre des adresses IP.
        Dim candidatsIpWebcam As List(Of String) = adressesOuvertes.OrderBy(Function(a) If(_adresses.Any(Function(b) String.Equals(b, a, StringComparison.OrdinalIgnoreCase)), 0, 1)).
            ThenBy(Function(a) $"{New Uri(a).Host.Split("."c).Select(Function(s) CInt(s).ToString("000")).Aggregate(Function(x, y) x & y)}").
            ToList()
        Using clientRecherche As New HttpClient()
            ' Candidates are checked one after another with a 3 s limit each, and the first valid
            ' camera wins.
            clientRecherche.Timeout = TimeSpan.FromSeconds(3)
            For Each adresse In candidatsIpWebcam
                Dim estCameraValide As Boolean
                If EstAdresseDroidCam(adresse) Then
                    estCameraValide = Await EstDroidCamAsync(clientRecherche, adresse)
                Else
                    estCameraValide = Await EstIpWebcamAsync(clientRecherche, adresse)
                End If
                If estCameraValide Then
                    progression?.Report($"Caméra trouvée : {adresse}")
                    Return adresse
                End If
            Next
        End Using

        progression?.Report("Recherche de la caméra : aucune caméra IP Webcam ou DroidCam trouvée.")
        Return Nothing
    End Function

    ''' <summary>
    ''' Requests the plain stream path, without the force or size segments, and reads the headers
    ''' only. The address counts as a stream camera when the response succeeds with a multipart or
    ''' image content type; disposing the response closes the stream.
    ''' </summary>
    Private Async Function EstDroidCamAsync(client As HttpClient, adresse As String) As Task(Of Boolean)
        Try
            Using message As New HttpRequestMessage(HttpMethod.Get, $"{adresse}{CheminFluxDroidCam}")
                Using reponse As HttpResponseMessage = Await client.SendAsync(message, HttpCompletionOption.ResponseHeadersRead)
                    If Not reponse.IsSuccessStatusCode Then Return False
                    Dim typeMedia As String = If(reponse.Content.Headers.ContentType?.MediaType, "")
                    Return typeMedia.StartsWith("multipart/", StringComparison.OrdinalIgnoreCase) OrElse
                           typeMedia.StartsWith("image/", StringComparison.OrdinalIgnoreCase)
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Races the TCP connect against a delay that is cancelled when the token fires. If the delay
    ''' task finishes first the host counts as closed, and disposing the client drops the pending
    ''' connect. Any connect error also returns False.
    ''' </summary>
    Private Async Function PortOuvertAsync(hote As String, port As Integer, delaiMs As Integer) As Task(Of Boolean)
        Try
            Using delai As New CancellationTokenSource(delaiMs)
                Using tcpClient As New TcpClient()
                    Dim connexion As Task = tcpClient.ConnectAsync(hote, port)
                    If Await Task.WhenAny(connexion, Task.Delay(Timeout.Infinite, delai.Token)) IsNot connexion Then Return False
                    Await connexion
                    Return tcpClient.Connected
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts the address if /status.json answers with a success status; otherwise the root page
    ''' is fetched and the address is accepted only if it contains the marker text searched for. Any
    ''' error returns False.
    ''' </summary>
    Private Async Function EstIpWebcamAsync(client As HttpClient, adresse As String) As Task(Of Boolean)
        Try
            Using reponse As HttpResponseMessage = Await client.GetAsync($"{adresse}/status.json")
                If reponse.IsSuccessStatusCode Then Return True
            End Using
        Catch
        End Try
        Try
            Dim page As String = Await client.GetStringAsync($"{adresse}/")
            Return page IsNot Nothing AndAlso page.IndexOf("IP Webcam", StringComparison.OrdinalIgnoreCase) >= 0
        Catch
            Return False
        End Try
    End Function
End Module
