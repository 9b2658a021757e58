' Keeps three user settings (language, email address and a copy flag) in a JSON file in the shared
' data directory. Actuelle lazily builds one shared instance through Charger under a lock. Charger
' falls back to the default for each key that is missing, of the wrong type or unreadable.
' Enregistrer writes the three keys into the existing JSON object, so any other keys in the file
' are kept, then swaps in the new file through a temporary copy.
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

''' <summary>
''' Configuration persistante de Femto, enregistrée dans le répertoire de données commun.
''' Clés : "Langue", "EmailUtilisateur", "CopieMatUtilisateur".
''' La langue par défaut est le français.
''' </summary>
Public NotInheritable Class ConfigurationFemto

    Public Const NomFichier As String = "Femto.config.json"
    Private Const LangueParDefaut As String = "fr"

    Private Shared ReadOnly _verrou As New Object
    Private Shared _actuelle As ConfigurationFemto = Nothing

    Public Property Langue As String = LangueParDefaut
    Public Property EmailUtilisateur As String = ""
    Public Property CopieMatUtilisateur As Boolean = False

    Public Shared ReadOnly Property Dossier As String
        Get
            Return CalibrationProfileStore.GetDataDirectory()
        End Get
    End Property

    Public Shared ReadOnly Property Chemin As String
        Get
            Return Path.Combine(Dossier, NomFichier)
        End Get
    End Property

    Public Shared ReadOnly Property Actuelle As ConfigurationFemto
        Get
            SyncLock _verrou
                ' After the first load the cached object is returned, so later edits to the file
                ' are not seen here; Charger alone builds a fresh, separate instance.
                If _actuelle Is Nothing Then
                    _actuelle = Charger()
                End If
                Return _actuelle
            End SyncLock
        End Get
    End Property

    Public Shared Function Charger() As ConfigurationFemto
        Dim configuration As New ConfigurationFemto
        Try
            If File.Exists(Chemin) Then
                ' A root that is an array or scalar gives Nothing and keeps every default;
                ' malformed JSON throws and is caught below.
                Dim racine = TryCast(JsonNode.Parse(File.ReadAllText(Chemin, Encoding.UTF8)), JsonObject)
                If racine IsNot Nothing Then
                    ' Keys are read one by one, so a bad value for one key resets only that key.
                    configuration.Langue = LireTexte(racine, "Langue", configuration.Langue)
                    configuration.EmailUtilisateur = LireTexte(racine, "EmailUtilisateur", configuration.EmailUtilisateur)
                    configuration.CopieMatUtilisateur = LireBooleen(racine, "CopieMatUtilisateur", configuration.CopieMatUtilisateur)
                End If
            End If
        Catch ex As Exception
            ' Fichier absent ou illisible : on conserve les valeurs par défaut.
        End Try
        ' A stored "Langue" of "   " is trimmed to "" by LireTexte and so becomes "fr" again.
        If String.IsNullOrWhiteSpace(configuration.Langue) Then configuration.Langue = LangueParDefaut
        Return configuration
    End Function

    Public Sub Enregistrer()
        Directory.CreateDirectory(Dossier)
        Dim racine As JsonObject = Nothing
        Try
            If File.Exists(Chemin) Then racine = TryCast(JsonNode.Parse(File.ReadAllText(Chemin, Encoding.UTF8)), JsonObject)
        Catch ex As Exception
            ' On repart d'un fichier vide.
        End Try
        If racine Is Nothing Then racine = New JsonObject

        ' If covers only Nothing; an empty Langue is written as an empty string.
        racine("Langue") = JsonValue.Create(If(Langue, LangueParDefaut))
        racine("EmailUtilisateur") = JsonValue.Create(If(EmailUtilisateur, ""))
        racine("CopieMatUtilisateur") = JsonValue.Create(CopieMatUtilisateur)

        Dim options As New JsonSerializerOptions With {
            .WriteIndented = True,
            .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping
        }
        ' The full text is written to a side file first, so the target is only replaced once
        ' writing has finished.
        Dim tmp = Chemin & ".tmp"
        File.WriteAllText(tmp, racine.ToJsonString(options), New UTF8Encoding(False))
        ' File.Replace needs an existing target, hence Move for the first save; Nothing asks for
        ' no backup file.
        If File.Exists(Chemin) Then File.Replace(tmp, Chemin, Nothing) Else File.Move(tmp, Chemin)
    End Sub

    Public Shared Function EmailValide(adresse As String) As Boolean
        If String.IsNullOrWhiteSpace(adresse) Then Return False
        Return Regex.IsMatch(adresse.Trim(), "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

    Private Shared Function LireTexte(noeud As JsonObject, nom As String, defaut As String) As String
        Dim valeur = TryCast(noeud(nom), JsonValue)
        Dim texte As String = Nothing
        ' A number or boolean stored under a text key fails the conversion and returns the
        ' default.
        If valeur IsNot Nothing AndAlso valeur.TryGetValue(texte) AndAlso texte IsNot Nothing Then
            Return texte.Trim()
        End If
        Return defaut
    End Function

    Private Shared Function LireBooleen(noeud As JsonObject, nom As String, defaut As Boolean) As Boolean
        Dim valeur = TryCast(noeud(nom), JsonValue)
        Dim booleen As Boolean
        If valeur IsNot Nothing AndAlso valeur.TryGetValue(booleen) Then Return booleen
        Return defaut
    End Function

End Class
