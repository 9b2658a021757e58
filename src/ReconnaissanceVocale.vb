Imports System.IO
Imports System.Text.Json
Imports NAudio.Wave
Imports Vosk

''' <summary>
''' Turns microphone audio into digit events. Construction loads the model and opens nothing;
''' Demarrer and Arreter can alternate on the same instance until Dispose.
''' </summary>
Public Class ReconnaissanceVocale
    Implements IDisposable

    ' ===== Configuration audio : valeurs imposées par Vosk =====
    ' Vosk attend exactement 16 kHz, 1 canal, 16 bits
    Const FREQUENCE As Integer = 16000
    Const CANAUX As Integer = 1
    Const BITS As Integer = 16

    ' Grammaire : restreint le moteur aux chiffres de un à six, au mot "double"
    ' et au mot "[unk]" qui capture tout autre son (et ne produit donc jamais d'erreur gênante).
    Const GrammaireDes As String =
        "[""un"", ""une"", ""deux"", ""trois"", ""quatre"", ""cinq"", ""six"", ""double"", ""[unk]""]"


    ' ============================================================
    ' ÉTAT INTERNE
    ' ============================================================

    ' WaveInEvent est le microphone. Il fonctionne ainsi :
    ' on lui donne une fonction à appeler à chaque fois qu'un bloc
    ' de son est prêt (toutes les ~100 ms), ça évite de bloquer la fenêtre.
    Private _micro As WaveInEvent

    ' Le modèle charge ~50 Mo de données, il ne faut le créer qu'une fois.
    Private _modele As Model

    ' Le reconnaisseur traite le son bloc par bloc et renvoie des phrases.
    Private _moteur As VoskRecognizer

    ' Indiquer si le micro est en train de tourner.
    Private _enEcoute As Boolean = False

    ' Suivi du volume maximal entendu par le micro. Réinitialisé toutes
    ' les secondes ; si le niveau reste à 0 pendant la partie test du
    ' micro, c'est le signe d'un micro muet côté système.
    Private _creteNiveau As Integer = 0
    Private _derniereTraceNiveau As DateTime = DateTime.MinValue

    Private _disposed As Boolean = False

    ' Verrou (ou mutex) : meme si en groupe le parrallelisme n'existe pas encore,
    ' je lui met, car si plusieurse personne on commiter en meme temps le code il sera deja pret
    Private ReadOnly _verrou As New Object

    ' ============================================================
    ' ÉVÉNEMENTS PUBLICS
    ' ============================================================

    ' Un chiffre a été prononcé et reconnu (par exemple "1", "2", "3").
    Public Event ChiffreReconnu(chiffre As String)

    ' Vosk est encore en train de réfléchir pendant que vous parlez encore,
    ' il envoie un résultat "provisoire" avant la fin de la phrase.
    Public Event ReconnaissanceProvisoire(chiffres As String)

    ' Quelque chose s'est mal passé (micro absent, modèle introuvable...).
    Public Event Erreur(message As String)


    ' ============================================================
    ' PROPRIÉTÉS PUBLIQUES
    ' ============================================================

    ' Lecture seule : le reste du jeu ne peut pas forcer l'état interne.
    Public ReadOnly Property EnEcoute As Boolean
        Get
            Return _enEcoute
        End Get
    End Property


    ' ============================================================
    ' CONSTRUCTEUR : Déso à la grosse mémoire le constructeur fait l'essensiel :
    ' chergement du model — une seule fois
    ' ============================================================
    Public Sub New(Optional cheminModele As String = Nothing, Optional numeroMicro As Integer = 0)

        ' Si aucun chemin n'est fourni, construire le chemin relatif au dossier de l'EXE.
        If String.IsNullOrWhiteSpace(cheminModele) Then
            cheminModele = Path.Combine(AppContext.BaseDirectory, "model")
        End If

        ' — Vérifier que le dossier du modèle existe
        If Not Directory.Exists(cheminModele) Then
            ' Failures here are thrown rather than raised through Erreur because nobody can have
            ' subscribed before the constructor returns.
            Throw New DirectoryNotFoundException($"Modèle Vosk introuvable : {cheminModele}")
        End If


        ' — Recensement des micros dispos
        If WaveInEvent.DeviceCount = 0 Then
            Throw New InvalidOperationException("Aucun microphone trouvé sur cet ordinateur.")
        End If

        ' ── Masquer les logs internes de la librerie Vosk.
        Vosk.Vosk.SetLogLevel(-1)

        ' ── Charger le modèle 
        ' Il faut patienter environ 2 à 4 secondes.
        ' On le crée ICI, dans le constructeur, pour éviter de le recharger
        _modele = New Model(cheminModele)

        ' ── Créer le moteur de reconnaissance restreint aux chiffres ────────────
        ' Le deuxième paramètre (16000) est la fréquence d'échantillonnage
        ' du son que l'on va envoyer : elle doit correspondre au micro.
        _moteur = New VoskRecognizer(_modele, 16000.0F, GrammaireDes)
        '............ veillez à enlever les accents (é, ô, ...) pour Vosk :
        '............ il travaille sur du texte pur, sans accent.

        ' ── Configurer le microphone ────────────────────────────────────────────
        _micro = New WaveInEvent() With {
            .DeviceNumber = numeroMicro,
            .WaveFormat = New WaveFormat(FREQUENCE, BITS, CANAUX),
            .BufferMilliseconds = 100                               'Buffer pour avoir 100 ms d'enregistement ce qui ni trop long ni trop court
        }

        ' On s'abonne aux événements internes de NAudio.
        AddHandler _micro.DataAvailable, AddressOf Micro_DataAvailable
        ' Handlers are attached once. Demarrer and Arreter reuse the same WaveInEvent, so they
        ' never subscribe twice.
        AddHandler _micro.RecordingStopped, AddressOf Micro_RecordingStopped

    End Sub

    ' ============================================================
    ' MÉTHODES PUBLIQUES
    ' ============================================================
    ' Démarrer
    ' ============================================================
    Public Sub Demarrer()
        ' Only Demarrer refuses a disposed instance. Arreter is a no-op there because _micro is
        ' Nothing.
        If _disposed Then Throw New ObjectDisposedException(NameOf(ReconnaissanceVocale))

        ' A second call while listening is ignored.
        If _enEcoute Then Return

        Try
            ' — Ne retenir que les chiffres reconnus depuis cet instant.
            SyncLock _verrou
                ' Clears audio kept from an earlier session so words from before the stop are not
                ' reported now.
                _moteur?.Reset()
            End SyncLock

            ' Remettre à zéro le suivi du niveau micro
            _creteNiveau = 0
            _derniereTraceNiveau = DateTime.Now

            _micro.StartRecording()
            ' This is set only after StartRecording succeeds, so after a failure the flag stays
            ' False and Demarrer can be called again.
            _enEcoute = True

        Catch ex As Exception
            RaiseEvent Erreur("Impossible de démarrer le microphone : " & ex.Message)
        End Try
    End Sub

    ' ============================================================
    ' Arrêter  : arrêter d'ecouter le micro
    ' ============================================================
    Public Sub Arreter()
        ' Safe to call when already stopped. Dispose relies on this.
        If _micro Is Nothing OrElse Not _enEcoute Then Return

        Try
            ' The flag is cleared before stopping so callbacks still in flight return early and
            ' raise no events.
            _enEcoute = False
            _micro.StopRecording()
        Catch ex As Exception
            RaiseEvent Erreur("Erreur lors de l'arrêt du microphone : " & ex.Message)
        End Try
    End Sub


    ' ============================================================
    ' MÉTHODES PRIVÉES — Traitement du son
    ' ============================================================

    ' ============================================================
    ' Micro_DataAvailable
    ' ............
    '   AcceptWaveform(buffer, count) → True  si Vosk a détecté la fin d'un mot
    '                                 → False si Vosk est encore en train de réfléchir
    ' ============================================================
    Private Sub Micro_DataAvailable(sender As Object, e As WaveInEventArgs)
        Try
            ' S'il y a eu un arrêt en cours de route
            If Not _enEcoute Then Return

            Dim chiffres As String = ""
            Dim motReconnu As Boolean = False
            Dim texteBrut As String = ""

            ' ── Suivre l'amplitude maximale captée par le micro ────────────────────
            '  Sert uniquement à savoir si un micro muet bloque la reconnaissance
            For i As Integer = 0 To e.BytesRecorded - 2 Step 2
                ' The sample is widened to Integer before Math.Abs because Math.Abs(-32768) on
                ' Int16 overflows. As Integer it gives 32768.
                Dim niveau As Integer = Math.Abs(CInt(BitConverter.ToInt16(e.Buffer, i)))
                If niveau > _creteNiveau Then _creteNiveau = niveau
            Next
            ' The peak covers a window of about one second, starting from the Demarrer call.
            Dim ecart = DateTime.Now - _derniereTraceNiveau
            If ecart.TotalMilliseconds >= 1000 Then
                _creteNiveau = 0
                _derniereTraceNiveau = DateTime.Now
            End If


            '  Tout ce qui suit concerne le moteur Vosk ; on s'assure qu'il
            ' n'est ni en cours de destruction (Dispose) ni en train d'être utilisé ailleurs.

            SyncLock _verrou

                ' -- Vérifie que le moteur existe encore
                If _disposed OrElse _moteur Is Nothing Then Return

                ' -- Exactement ce qu'il fait donner quelques octets et il te retourne si le mot a été reconnu ou pas
                ' -- e.buffer avec tous les octests , e.BytesRecorded c'est le nombre d'octets reçus.
                If _moteur.AcceptWaveform(e.Buffer, e.BytesRecorded) Then
                    ' Mot reconnu --> on lit le texte du json final
                    texteBrut = LireTexte(_moteur.Result(), "text")
                    ' Result() closes the utterance. Final JSON carries "text", while
                    ' PartialResult() carries "partial".
                    chiffres = ConvertirChiffres(texteBrut)
                    motReconnu = True
                Else
                    ' Sinon Vosk retourne un json avec le résultat partiel
                    chiffres = ConvertirChiffres(LireTexte(_moteur.PartialResult(), "partial"))
                End If

            End SyncLock

            ' ── Envoyer l'événement approprié ──
            ' Si mot reconnu --> Emission de l'envent approprié

            If motReconnu Then

                ' Pour le cas des chiffres
                ' On boucle car plusieurs caractères peuvent être reconnus
                For Each c As Char In chiffres
                    ' One event per digit in spoken order, so a doubled digit produces two events.
                    RaiseEvent ChiffreReconnu(c.ToString())
                Next


            ElseIf Not chiffres = "" Then

                ' Cas partiel
                RaiseEvent ReconnaissanceProvisoire(chiffres)

            End If

            ' Si rien détecter ni un partiel ni un mot, on fait rien c'est la continuté de l'énnoncé qui est en cours de route

        Catch ex As Exception
            ' Exceptions are reported through Erreur and not thrown, so one bad buffer does not
            ' end the capture.
            RaiseEvent Erreur("Erreur de reconnaissance : " & ex.Message)
        End Try
    End Sub

    ' ============================================================
    ' Micro_RecordingStopped — l'enregistrement du microphone s'est arrêté.
    ' ============================================================
    Private Sub Micro_RecordingStopped(sender As Object, e As StoppedEventArgs)
        ' A normal stop carries no exception. Errors arriving after Dispose are not reported.
        ' A stop caused by an error ends the listening, so Demarrer can restart the capture.
        If e.Exception IsNot Nothing Then _enEcoute = False
        If e.Exception IsNot Nothing AndAlso Not _disposed Then
            RaiseEvent Erreur(e.Exception.Message)
        End If
    End Sub

    ' ============================================================
    ' LireTexte
    ' ============================================================
    Private Shared Function LireTexte(json As String, propriete As String) As String
        ' Empty input, or JSON without the property, yields "" and not an error.
        If String.IsNullOrWhiteSpace(json) Then Return ""

        Using doc = JsonDocument.Parse(json)
            Dim elem As JsonElement
            If doc.RootElement.TryGetProperty(propriete, elem) Then
                ' A JSON null becomes "".
                Return If(elem.GetString(), "")
            End If
        End Using
        Return ""
    End Function

    ' ============================================================
    ' ConvertirChiffres
    ' ============================================================
    Private Shared Function ConvertirChiffres(texte As String) As String
        Dim resultat As String = ""

        ' On sépare le texte en mots individuels.
        ' ToLowerInvariant() évite les problèmes de casse ou de minuscule/majuscule
        Dim separateurs As Char() = {" "c, "-"c, "'"c, ","c, "."c, ";"c, ":"c, ControlChars.Tab}
        ' Lowercasing lets "Un" match. Removing empty entries makes runs of separators harmless,
        ' and "quatre-cinq" splits into two words.
        Dim mots() As String = texte.ToLowerInvariant().Split(separateurs, StringSplitOptions.RemoveEmptyEntries)

        Dim double_ As Boolean = False
        For Each mot As String In mots
            ' Convertir le mot si c'est un chiffre.
            ' En mode Français (le jeu le traite mais plus tard).
            Dim chiffre As String = ""

            Select Case mot
                Case "1", "un", "une" : chiffre = "1"
                Case "2", "deux" : chiffre = "2"
                Case "3", "trois" : chiffre = "3"
                Case "4", "quatre" : chiffre = "4"
                Case "5", "cinq" : chiffre = "5"
                Case "6", "six" : chiffre = "6"
                ' The flag survives words that match nothing, such as "[unk]", so "double [unk]
                ' cinq" still gives "55".
                Case "double" : double_ = True : Continue For

            End Select

            If chiffre <> "" Then
                resultat &= chiffre
                ' Only the next recognised digit is repeated. "double trois quatre" gives "334". A
                ' trailing "double" adds nothing, and the flag resets on each call.
                If double_ Then resultat &= chiffre : double_ = False
            End If

        Next

        ' Returns "" when no digit was heard. Callers treat that as nothing to report.
        Return resultat
    End Function

    ' ============================================================
    ' Dispose : libérer les ressources.
    ' il faut liberer tout en IDisposable
    ' ============================================================
    Public Sub Dispose() Implements IDisposable.Dispose

        ' Later calls to Dispose do nothing.
        If _disposed Then Return

        ' — Arrêter le microphone si ça n'est pas encore fait
        Arreter()
        ' disposed, donc plus personne ne "toucherai" aux deux ressource
        _disposed = True

        If _micro IsNot Nothing Then
            ' Démontage du micro :
            ' se désabonner des événements avant de détruire l'objet.
            RemoveHandler _micro.DataAvailable, AddressOf Micro_DataAvailable
            ' Handlers are removed before disposing so no late callback reaches this object.
            RemoveHandler _micro.RecordingStopped, AddressOf Micro_RecordingStopped

            _micro.Dispose()
            _micro = Nothing
        End If

        ' ── Libérer le moteur et le modèle Vosk ──────────────────────────────
        ' ça libérerai, malgré c'est qu'on est dans verrou, je dois faire gaffe à ce que je remette les varibles booléen du verrou, utile pour utiliser cette fonction 
        SyncLock _verrou
            ' The lock makes this wait for any AcceptWaveform call in progress. The recognizer is
            ' freed before the model it was built from.
            If _moteur IsNot Nothing Then
                _moteur.Dispose()
                _moteur = Nothing
            End If

            If _modele IsNot Nothing Then
                _modele.Dispose()
                _modele = Nothing
            End If
        End SyncLock

    End Sub

End Class
