''' <summary>
''' Résout les chemins du profil de calibration.
''' </summary>
Public NotInheritable Class CalibrationProfileStore

    ''' <summary>
    ''' Dossier réel des données utilisateur.
    '''
    ''' Drapeau d'activation : passé à False, Femto ne copie plus les
    ''' données de l'ancien dossier « Transcription ».
    ''' </summary>
    Private Const ActiverDossierFemto As Boolean = True

    Private Const NomDossierRacine As String = "BackGammon"
    Private Const NomDossierAncien As String = "Transcription"
    Private Const NomDossierNouveau As String = "Femto"

    Private Const ActiverProfilNeufSansFichierLivre As Boolean = True
    Private Shared ReadOnly SyncRoot As New Object
    Private Shared ReadOnly SyncMigration As New Object
    Private Shared _nomDossierRetenu As String = Nothing

    ''' <summary>
    ''' Choisit (une seule fois par session) le nom du dossier de données :
    ''' Femto s'il est déjà là, sinon l'ancien s'il existe encore, sinon
    ''' Femto (toute nouvelle installation). Si Femto est neuf mais que
    ''' l'ancien dossier existe, ses données y sont d'abord copiées pour
    ''' ne perdre aucun réglage utilisateur.
    ''' </summary>
    Private Shared Function NomDossierDonnees(localApplicationData As String) As String
        ' One lock for the whole choice so that concurrent first callers cannot both start a copy.
        ' The result is cached for the rest of the process.
        SyncLock SyncMigration
            If _nomDossierRetenu IsNot Nothing Then Return _nomDossierRetenu

            Dim racine As String = IO.Path.Combine(localApplicationData, NomDossierRacine)
            Dim dossierAncien As String = IO.Path.Combine(racine, NomDossierAncien)
            Dim dossierNouveau As String = IO.Path.Combine(racine, NomDossierNouveau)

            ' Coupe-circuit : en mode désactivé, Femto ne migre rien.
            _nomDossierRetenu = NomDossierNouveau
            ' The copy runs only when Femto is missing and the old folder exists. An existing
            ' Femto folder is never refreshed from the old one.
            If ActiverDossierFemto AndAlso
               Not IO.Directory.Exists(dossierNouveau) AndAlso
               IO.Directory.Exists(dossierAncien) Then
                Try
                    CopierDossier(dossierAncien, dossierNouveau)
                Catch ex As Exception
                    ' Copie partielle : on l'efface et on reste sur l'ancien
                    Try
                        ' Removing the partial copy leaves Femto absent, so the next session tries
                        ' the copy again. Errors during cleanup are ignored.
                        If IO.Directory.Exists(dossierNouveau) Then IO.Directory.Delete(dossierNouveau, True)
                    Catch
                    End Try
                    ' This session falls back to reading the old folder directly.
                    _nomDossierRetenu = NomDossierAncien
                End Try
            End If

            Return _nomDossierRetenu
        End SyncLock
    End Function

    Private Shared Sub CopierDossier(source As String, cible As String)
        IO.Directory.CreateDirectory(cible)
        For Each fichier As String In IO.Directory.GetFiles(source)
            ' Overwrite is False, so an existing target file throws and the whole copy counts as
            ' failed.
            IO.File.Copy(fichier, IO.Path.Combine(cible, IO.Path.GetFileName(fichier)), False)
        Next
        For Each sousDossier As String In IO.Directory.GetDirectories(source)
            CopierDossier(sousDossier, IO.Path.Combine(cible, IO.Path.GetFileName(sousDossier)))
        Next
    End Sub

    Private Sub New()
    End Sub

    Public Shared Function GetDataDirectory() As String
        Dim local As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If String.IsNullOrWhiteSpace(local) Then
            Throw New InvalidOperationException("Le dossier LocalAppData de Windows est introuvable.")
        End If

        ' For example, <LocalAppData>\BackGammon\Femto, or \Transcription after a failed copy.
        Return IO.Path.Combine(local, NomDossierRacine, NomDossierDonnees(local))
    End Function

    Public Shared Function GetProfileDirectory() As String
        Dim local As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If String.IsNullOrWhiteSpace(local) Then
            Throw New InvalidOperationException("Le dossier LocalAppData de Windows est introuvable.")
        End If

        Return IO.Path.Combine(local, NomDossierRacine, NomDossierDonnees(local), "Modeles")
    End Function

    ''' <summary>
    ''' Renvoie TOUJOURS ProfilActuel.json dans GetProfileDirectory().
    ''' </summary>
    Public Shared Function GetCurrentProfilePath() As String
        ' Serializes the exists-then-create check so two callers cannot both write a default
        ' profile. NomDossierDonnees never takes this lock, so the two locks cannot deadlock.
        SyncLock SyncRoot
            Dim dossier As String = GetProfileDirectory()
            Dim stable As String = IO.Path.Combine(dossier, "ProfilActuel.json")

            IO.Directory.CreateDirectory(dossier)

            ' An existing profile is never overwritten.
            If Not IO.File.Exists(stable) Then
                MigrateFirstAvailableProfile(stable)
            End If

            Return stable
        End SyncLock
    End Function

    ''' <summary>
    ''' Pose un profil par défaut directement SUR ProfilActuel.json.
    ''' 1. ProfilActuel.json absent → on en écrit un (il devient l'actuel)
    ''' </summary>
    Private Shared Sub MigrateFirstAvailableProfile(stableProfile As String)
        ' If the save fails, the returned path may not exist, and the next call tries again.
        Try
            Dim novo As New WarpCalibration
            novo.SaveModel(stableProfile)
        Catch ex As Exception
            ' échec silencieux.
        End Try
    End Sub

End Class
