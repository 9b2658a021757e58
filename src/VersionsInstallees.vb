Imports Microsoft.Win32
Imports System.IO

''' <summary>
''' Détecte, via la base de registre, si le programme est installé dans le
''' dossier courant, et lit les versions enregistrées lors de l'installation
''' (version de base et version d'aide).
''' </summary>
Public Class VersionsInstallees
    Private Const CleDesinstallation As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\{C8BD1605-67DA-4538-B6A1-6F7441A68057}_is1"
    Private Const CleFemto As String = "Software\Ixvetia\Femto"

    ''' <summary>
    ''' État de l'installation du programme Femto.
    ''' </summary>
    Public Enum EtatInstallation
        Installee
        AncienneInstallation
        HorsInstallation
    End Enum

    ''' <summary>Version du programme lue depuis son assembly.</summary>
    Public Property VersionProgramme As String = ""
    ''' <summary>Numéro majeur : celui du programme, remplacé par celui de la clé Femto si elle est valide.</summary>
    Public Property Majeure As Integer
    ''' <summary>Version base enregistrée lors de la dernière installation.</summary>
    Public Property VersionBase As String = ""
    ''' <summary>Version d'aide installée lors de la dernière installation.</summary>
    Public Property VersionAide As String = ""
    ''' <summary>Indique que la version d'aide est celle d'origine (x.0.0.0).</summary>
    Public Property AideOrigine As Boolean
    ''' <summary>État de l'installation par rapport à la version actuelle du programme.</summary>
    Public Property Etat As EtatInstallation = EtatInstallation.HorsInstallation

    ''' <summary>
    ''' Instances only come from Lire.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Lire() As VersionsInstallees
        Dim resultat As New VersionsInstallees()
        ' Majeure starts as the program's own major and is replaced only by a valid Femto key.
        resultat.VersionProgramme = LireVersionProgramme(resultat.Majeure)

        Try
            ' The 64-bit registry view is read whatever the bitness of the process.
            Using racine = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                ' L'installation du programme doit être celle du dossier courant.
                Dim dossierInstalle As String = ""
                Using desinstallation = racine.OpenSubKey(CleDesinstallation)
                    If desinstallation IsNot Nothing Then
                        dossierInstalle = TryCast(desinstallation.GetValue("Inno Setup: App Path"), String)
                    End If
                End Using
                ' Running from any other folder leaves Etat as HorsInstallation, empty versions
                ' and AideOrigine False.
                If Not MemeDossier(dossierInstalle, Application.StartupPath) Then
                    Return resultat
                End If

                Using cleProgramme = racine.OpenSubKey(CleFemto)
                    Dim majeureTexte As String = ""
                    If cleProgramme IsNot Nothing Then
                        majeureTexte = If(TryCast(cleProgramme.GetValue("Majeure"), String), "").Trim()
                        resultat.VersionBase = If(TryCast(cleProgramme.GetValue("VersionBase"), String), "").Trim()
                        resultat.VersionAide = If(TryCast(cleProgramme.GetValue("AideVersion"), String), "").Trim()
                    End If
                    Dim majeureLue As Integer
                    ' Both a numeric Majeure and a non-empty VersionBase are required. A missing
                    ' Femto key also ends up as AncienneInstallation.
                    If Integer.TryParse(majeureTexte, majeureLue) AndAlso Not resultat.VersionBase = "" Then
                        resultat.Majeure = majeureLue
                        resultat.Etat = EtatInstallation.Installee
                    Else
                        ' Une clé sans version de base signale une ancienne installation.
                        resultat.Etat = EtatInstallation.AncienneInstallation
                        resultat.VersionBase = ""
                        resultat.VersionAide = ""
                        Return resultat
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Any registry error, such as denied access, is treated as running outside an
            ' installation.
            resultat.Etat = EtatInstallation.HorsInstallation
            resultat.VersionBase = ""
            resultat.VersionAide = ""
            Return resultat
        End Try

        Dim aide As Version = Nothing
        If Not Version.TryParse(resultat.VersionAide, aide) OrElse aide.Major <> resultat.Majeure Then
            resultat.VersionAide = resultat.Majeure & ".0.0.0"
            Version.TryParse(resultat.VersionAide, aide)
        End If
        resultat.AideOrigine = aide IsNot Nothing _
                               AndAlso aide.Minor = 0 AndAlso aide.Build = 0 AndAlso aide.Revision = 0

        Return resultat
    End Function

    ''' <summary>
    ''' Lit la version de programme depuis son assembly. Sa première partie sert
    ''' de version majeure de référence, à l'image de la clé Femto écrite par
    ''' l'installeur.
    ''' </summary>
    Private Shared Function LireVersionProgramme(ByRef majeure As Integer) As String
        Try
            Dim versionFichier = FileVersionInfo.GetVersionInfo(GetType(VersionsInstallees).Assembly.Location)
            majeure = versionFichier.FileMajorPart
            Return String.Format("{0}.{1}.{2}.{3}",
                                 versionFichier.FileMajorPart,
                                 versionFichier.FileMinorPart,
                                 versionFichier.FileBuildPart,
                                 versionFichier.FilePrivatePart)
        Catch ex As Exception
            ' If reading the file version throws, the assembly version is used instead.
            Dim versionAssembly = My.Application.Info.Version
            majeure = versionAssembly.Major
            Return versionAssembly.ToString()
        End Try
    End Function

    Private Shared Function MemeDossier(dossier1 As String, dossier2 As String) As Boolean
        If String.IsNullOrWhiteSpace(dossier1) OrElse String.IsNullOrWhiteSpace(dossier2) Then Return False
        Try
            ' Trailing separators are trimmed so "C:\App\" matches "C:\App". The comparison
            ' ignores case, as Windows paths do.
            Dim d1 = Path.GetFullPath(dossier1).TrimEnd(Path.DirectorySeparatorChar)
            Dim d2 = Path.GetFullPath(dossier2).TrimEnd(Path.DirectorySeparatorChar)
            Return String.Equals(d1, d2, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
