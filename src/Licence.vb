Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports Microsoft.Win32

''' <summary>
''' Contrôle la licence de Femto. Le contrôle se fait en ligne. Sans accès au site,
''' Femto reste utilisable pendant un délai de grâce de 15 jours. Une clé ne s'active
''' que sur un seul PC, et la licence peut être transférée vers un nouveau PC.
''' </summary>
Public Module Licence

    ''' <summary>Nombre de jours pendant lesquels Femto reste utilisable sans pouvoir joindre le site.</summary>
    Public Const JoursSansInternet As Integer = 15

    ''' <summary>Commence à prévenir l'utilisateur quand il reste moins de ce nombre de jours.</summary>
    Public Const JoursAvantAvertissement As Integer = 3

    ''' <summary>Délai total (secondes) alloué à la vérification en ligne du fichier de licences.</summary>
    Private Const DelaiTelechargementSecondes As Integer = 6

    ''' <summary>Délai du site pour valider une demande d'activation.</summary>
    Private Const DelaiActivationSecondes As Integer = 10

    ''' <summary>Contrôle complet maximum toutes les HeuresEntreControles heures.</summary>
    Private Const HeuresEntreControles As Integer = 6

    ''' <summary>Active le contrôle de licence pendant la mise au point.</summary>
    Public Const ControlerLicenceEnDebug As Boolean = False

    ''' <summary>Instantanés du dernier contrôle, utilisés pendant la limite des HeuresEntreControles heures.</summary>
    Private _dernierResultat As ResultatLicence
    Private _dateDernierResultat As Date = Date.MinValue
    ''' <summary>
    ''' The client timeout is five seconds longer than the download budget, so the per-request
    ''' cancellation tokens fire first. That also holds for activation, where 10 s is less than 11
    ''' s.
    ''' </summary>
    Private ReadOnly _http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(DelaiTelechargementSecondes + 5)}

    ''' <summary>Empreinte anonyme de la machine (calculée une seule fois).</summary>
    Private _codeMachine As String

    Private Function Dossier() As String
        Dim d = IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "BackGammon", "Transcription", "Licence")
        ' CreateDirectory does nothing if the folder exists, so every caller can assume the folder
        ' is present.
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Clé de licence mémorisée sur ce PC (normalisée), ou "" si aucune.</summary>
    Public Function CleEnregistree() As String
        Try
            Dim f = IO.Path.Combine(Dossier(), "cle.txt")
            If Not File.Exists(f) Then Return ""
            ' Read errors return "", which ControlerSansMemoire reports as AucuneCle.
            Return LicenceAlgo.NormaliserCle(File.ReadAllText(f))
        Catch
            Return ""
        End Try
    End Function

    Public Sub EnregistrerCle(cle As String)
        ' The key is written as given and normalised only when read back. Write errors propagate
        ' to the caller.
        File.WriteAllText(IO.Path.Combine(Dossier(), "cle.txt"), cle)
    End Sub

    ' -------------------------------------------------------------------------
    '  Mémorisation du dernier contrôle RÉUSSI sur ce PC, avec son horodatage.
    '
    '  On enregistre le MOMENT du contrôle (ticks, UTC). Le fichier porte un
    '  sceau lié à ce PC : il ne peut pas être reporté d'un PC à l'autre pour
    '  prolonger la licence.
    ' -------------------------------------------------------------------------

    Private Function Sceau(ticks As Long) As String
        ' The seal key contains this PC's machine code, so a controle.dat copied from another PC
        ' fails the comparison in DernierControle and is ignored.
        Using h As New Security.Cryptography.HMACSHA256(
            Text.Encoding.UTF8.GetBytes("FEMTO-CONTROLE|" & CodeMachine()))
            ' Ticks are formatted with the invariant culture, both here and when writing the file,
            ' so the sealed text is byte-identical on write and on check.
            Return BitConverter.ToString(h.ComputeHash(Text.Encoding.UTF8.GetBytes(ticks.ToString(Globalization.CultureInfo.InvariantCulture)))).Replace("-", "")
        End Using
    End Function

    Private Sub EnregistrerControle(dateUtc As Date)
        Dim ticks As Long = dateUtc.Ticks
        File.WriteAllText(IO.Path.Combine(Dossier(), "controle.dat"),
                          ticks.ToString(Globalization.CultureInfo.InvariantCulture) & ";" & Sceau(ticks))
    End Sub

    Private Function DernierControle() As Date?
        Try
            Dim f = IO.Path.Combine(Dossier(), "controle.dat")
            If Not File.Exists(f) Then Return Nothing
            ' The expected shape is "ticks;seal". Any other shape, or unparsable ticks, returns
            ' Nothing.
            Dim parts = File.ReadAllText(f).Trim().Split(";"c)
            Dim ticks As Long
            If parts.Length <> 2 OrElse Not Long.TryParse(parts(0), Globalization.NumberStyles.Integer,
                Globalization.CultureInfo.InvariantCulture, ticks) Then Return Nothing
            ' This is an exact string comparison against the hex output of Sceau. Any edit to the
            ' ticks or the seal makes the file count as never checked.
            If parts(1) <> Sceau(ticks) Then Return Nothing        ' fichier non signé pour ce PC → ignoré
            ' Kind is Utc so the subtraction from Date.UtcNow in ControlerSansMemoire compares
            ' like with like.
            Return New Date(ticks, DateTimeKind.Utc)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Code de cette machine (anonyme), affichable à l'utilisateur.</summary>
    Public Function CodeMachine() As String
        ' The code is cached for the process lifetime. Sceau and every activation fingerprint
        ' depend on it, so a different value invalidates controle.dat and activation.dat.
        If _codeMachine IsNot Nothing Then Return _codeMachine
        Dim id = ""
        Try
            ' The 64-bit view is forced so that a 32-bit and a 64-bit process read the same
            ' MachineGuid and produce the same code.
            Using hklm = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                Using cle = hklm.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
                    id = TryCast(cle?.GetValue("MachineGuid"), String)
                End Using
            End Using
        Catch
            id = ""
        End Try
        ' The machine name is used when the registry value is missing or unreadable. Renaming the
        ' PC then changes the machine code.
        If String.IsNullOrWhiteSpace(id) Then id = Environment.MachineName
        _codeMachine = LicenceAlgo.CodeMachineDepuisIdentifiant(id)
        Return _codeMachine
    End Function

    ''' <summary>Résultat du contrôle réellement appliqué à la licence du PC.</summary>
    Public Enum EtatLicence
        Active
        EnAttenteActivation
        AutrePc
        Revoquee
        Inconnue
        AucuneCle
        ControleImpossible
        NonConfiguree
    End Enum

    ''' <summary>Résultat du contrôle de la licence du PC, en clair.</summary>
    Public Class ResultatLicence
        Public Property Etat As EtatLicence
        Public Property Cle As String = ""
        Public Property CodeMachine As String = ""
        Public Property EnLigne As Boolean
        ''' <summary>
        ''' -1 means no offline count was computed. This is the case for every online result.
        ''' </summary>
        Public Property JoursRestants As Integer = -1
        Public Property Message As String = ""

        ''' <summary>Femto peut-il être utilisé sur ce PC ?</summary>
        Public ReadOnly Property Autorise As Boolean
            Get
                ' Only Active authorises. EnAttenteActivation, ControleImpossible and the others
                ' all deny.
                Return Etat = EtatLicence.Active
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Point d'entrée : contrôle la licence de ce PC. La réponse finale vient du
    ''' site quand elle est atteignable ; une copie locale de la dernière réussite
    ''' sert de filet de sécurité hors-ligne (15 jours).
    ''' </summary>
    Public Function Controler() As ResultatLicence
        ' Every result is remembered with its time, including refusals. AutoriserNouveauMatch
        ' reuses only authorised ones.
        Dim res = ControlerSansMemoire()
        _dernierResultat = res
        _dateDernierResultat = Date.UtcNow
        Return res
    End Function

    Private Function ControlerSansMemoire() As ResultatLicence
        ' The key and machine code are read once here and used for every later step of this check.
        Dim r As New ResultatLicence With {.Cle = CleEnregistree(), .CodeMachine = CodeMachine()}

        If String.IsNullOrEmpty("<RSAKeyValue><Modulus>xUvJ5nRiEr6bJ95WYXeYa4LHKPuIaLeTL/I2HXByBaVtty4n1linfeYJJrTlHNd9BRsg4lUZeZ1wgEA+7uupPb+LSK86xRtiJg+qBljSS+TIVKpv6ZMziIoqv+375KC9KlvRKDpQKWeckvYWGfkJ6HVQhEYfOFdTHUnpRkAL/xvJ82gxDwZS7e6vO/irYn8/bdbItsiyMCjFb8Z+eCUaO2tt9FBdOeDTsaCrDOeXVhpS1yRoqw9rmPmIXq2qGH798+brNjuZkXqac/5aCMoLwaqgVTPziMsWfMhp7CbTLFDBQo7TgI19azgXS46UNRqV0DwMds4iwF9p2/s9aqpaR9AuWTGCe/GpZtPiTpID3quvWwMJLoq9PqQselXjlho3ajk8NumgUfEOLxBpW6pXKc6uGPzmcS7M19t+/C0S0qe7jCwcXpKAsUw6+bwsQRs82RIeZ7GiPJM3cBU3HQec7QFaiTXhVkenIubpKT64fVykib0GAN0zDB1JlI65uWPp</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>") OrElse String.IsNullOrEmpty("licences.example/femto/licences.dat") Then
            r.Etat = EtatLicence.NonConfiguree
            r.Message = Traduction.Tr("Licence.NonConfiguree", "La licence n'est pas configurée dans cette version de Femto (LicenceConfig.vb).")
            Return r
        End If
        ' Without a stored key, nothing is downloaded.
        If r.Cle = "" Then
            r.Etat = EtatLicence.AucuneCle
            r.Message = Traduction.Tr("Licence.AucuneCle", "Aucune clé de licence n'est enregistrée sur ce PC.")
            Return r
        End If

        ' --- 1. Récupérer le fichier de licences : seule source possible est le site. ---
        Dim brut = Telecharger()
        ' Downloaded content counts only if LireFichier accepts it with the list-signing key.
        ' Otherwise fichier stays Nothing and the offline path below runs.
        Dim fichier = If(brut.Item1 IsNot Nothing, LicenceAlgo.LireFichier(brut.Item1, "<RSAKeyValue><Modulus>xUvJ5nRiEr6bJ95WYXeYa4LHKPuIaLeTL/I2HXByBaVtty4n1linfeYJJrTlHNd9BRsg4lUZeZ1wgEA+7uupPb+LSK86xRtiJg+qBljSS+TIVKpv6ZMziIoqv+375KC9KlvRKDpQKWeckvYWGfkJ6HVQhEYfOFdTHUnpRkAL/xvJ82gxDwZS7e6vO/irYn8/bdbItsiyMCjFb8Z+eCUaO2tt9FBdOeDTsaCrDOeXVhpS1yRoqw9rmPmIXq2qGH798+brNjuZkXqac/5aCMoLwaqgVTPziMsWfMhp7CbTLFDBQo7TgI19azgXS46UNRqV0DwMds4iwF9p2/s9aqpaR9AuWTGCe/GpZtPiTpID3quvWwMJLoq9PqQselXjlho3ajk8NumgUfEOLxBpW6pXKc6uGPzmcS7M19t+/C0S0qe7jCwcXpKAsUw6+bwsQRs82RIeZ7GiPJM3cBU3HQec7QFaiTXhVkenIubpKT64fVykib0GAN0zDB1JlI65uWPp</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"), Nothing)
        If fichier IsNot Nothing Then
            ' Succès : on applique ET on note la date/heure du contrôle. Le fichier est
            ' enregistré pour servir hors ligne. Le site répond : on est en ligne.
            Try
                ' The list is stored only after it has been verified. licences.dat is written
                ' before controle.dat. If writing fails, the result is still online and the
                ' previous offline window is kept.
                File.WriteAllText(IO.Path.Combine(Dossier(), "licences.dat"), brut.Item1)
                ' Item2 is the server's date when it sent one, so the stored check time does not
                ' depend on the PC clock.
                EnregistrerControle(brut.Item2)
            Catch ex As Exception
            End Try
            r.EnLigne = True
        End If

        ' --- 2. Le site ne répond pas : on tient compte d'un dernier contrôle récent. ---
        If fichier Is Nothing Then
            Dim dernier = DernierControle()
            Dim fDernier = IO.Path.Combine(Dossier(), "licences.dat")
            If dernier IsNot Nothing AndAlso File.Exists(fDernier) Then
                ' The elapsed time is fractional days. Example: last check 12.3 days ago gives
                ' depuis = 12.3 and JoursRestants = Ceiling(15 − 12.3) = 3.
                Dim depuis = (Date.UtcNow - dernier.Value).TotalDays
                ' Tolérance d'un jour si l'horloge locale retarde sur celle du serveur.
                If depuis >= -1 AndAlso depuis <= JoursSansInternet Then
                    ' The stored list is verified again on every offline use. If it is rejected,
                    ' fichier stays Nothing and the result is ControleImpossible.
                    fichier = LicenceAlgo.LireFichier(File.ReadAllText(fDernier), "<RSAKeyValue><Modulus>xUvJ5nRiEr6bJ95WYXeYa4LHKPuIaLeTL/I2HXByBaVtty4n1linfeYJJrTlHNd9BRsg4lUZeZ1wgEA+7uupPb+LSK86xRtiJg+qBljSS+TIVKpv6ZMziIoqv+375KC9KlvRKDpQKWeckvYWGfkJ6HVQhEYfOFdTHUnpRkAL/xvJ82gxDwZS7e6vO/irYn8/bdbItsiyMCjFb8Z+eCUaO2tt9FBdOeDTsaCrDOeXVhpS1yRoqw9rmPmIXq2qGH798+brNjuZkXqac/5aCMoLwaqgVTPziMsWfMhp7CbTLFDBQo7TgI19azgXS46UNRqV0DwMds4iwF9p2/s9aqpaR9AuWTGCe/GpZtPiTpID3quvWwMJLoq9PqQselXjlho3ajk8NumgUfEOLxBpW6pXKc6uGPzmcS7M19t+/C0S0qe7jCwcXpKAsUw6+bwsQRs82RIeZ7GiPJM3cBU3HQec7QFaiTXhVkenIubpKT64fVykib0GAN0zDB1JlI65uWPp</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>")
                    ' At exactly 15 days the result is 0 days, yet the licence is still accepted.
                    ' A clock up to a day behind gives up to 16.
                    r.JoursRestants = Math.Max(0, CInt(Math.Ceiling(JoursSansInternet - depuis)))
                End If
            End If
        End If
        If fichier Is Nothing Then
            r.Etat = EtatLicence.ControleImpossible
            r.Message = Traduction.Tr("Licence.SiteMuet",
                "Le site {0} ne répond pas et la licence n'a pas été contrôlée depuis plus de {1} jours (ou jamais sur ce PC). Connectez ce PC à Internet puis réessayez.",
                NomSite(), JoursSansInternet.ToString(Globalization.CultureInfo.CurrentCulture))
            Return r
        End If

        ' --- 3. Examiner la clé d'après le fichier de licences. ---
        Dim ea = LicenceAlgo.EmpreinteCle(r.Cle)
        Dim ma = LicenceAlgo.EmpreinteActivation(r.Cle, r.CodeMachine)

        ' Revocation is tested before membership, so a key present in both lists is reported as
        ' revoked.
        If fichier.Revoquees.Contains(ea) Then
            r.Etat = EtatLicence.Revoquee
            r.Message = Traduction.Tr("Licence.Revoquee", "Cette clé de licence a été révoquée.")
            Return r
        End If
        If Not fichier.Cles.Contains(ea) Then
            r.Etat = EtatLicence.Inconnue
            r.Message = Traduction.Tr("Licence.Inconnue", "Cette clé de licence n'est pas reconnue. Vérifiez sa saisie.")
            Return r
        End If

        ' Licence imposée au PC par le site (transfert de licence réalisé par l'administrateur) :
        ' elle est valable telle quelle, sans preuve chiffrée.
        Dim maImposee As String = Nothing
        ' An imposed entry takes precedence over any stored proof. If it names another machine,
        ' this PC is marked AutrePc even when it holds a valid proof.
        If fichier.Imposees.TryGetValue(ea, maImposee) Then
            If maImposee = ma Then
                r.Etat = EtatLicence.Active
                r.Message = MessageLicenceActive(r)
            Else
                MarquerAutrePc(r)
            End If
            Return r
        End If

        ' --- 4. Une preuve d'activation pour ce PC est-elle déjà mémorisée ? ---
        Dim generation = fichier.GenerationDe(ea)
        If PreuveValable(LirePreuveLocale(), ma, generation) Then
            r.Etat = EtatLicence.Active
            r.Message = MessageLicenceActive(r)
            Return r
        End If

        ' An offline PC without a matching proof cannot be activated, even inside the 15-day
        ' window.
        If Not r.EnLigne Then
            r.Etat = EtatLicence.ControleImpossible
            r.Message = Traduction.Tr("Licence.PasEncoreActivee",
                "La licence n'est pas encore activée sur ce PC : connectez-le à Internet puis cliquez sur « Activer / Vérifier ».")
            Return r
        End If

        ' --- 5. Première activation en ligne : demander au site une preuve sur ce PC. ---
        Dim reponse = DemanderActivation(r.Cle, r.CodeMachine)
        If reponse Is Nothing Then
            r.Etat = EtatLicence.EnAttenteActivation
            r.Message = If(String.IsNullOrEmpty("contact@licences.example"),
                Traduction.Tr("Licence.ServiceMuet", "Clé reconnue, mais le service d'activation ne répond pas pour le moment. Réessayez dans quelques minutes."),
                Traduction.Tr("Licence.ServiceMuetContact", "Clé reconnue, mais le service d'activation ne répond pas pour le moment. Réessayez dans quelques minutes ou écrivez à {0}.", "contact@licences.example"))
            Return r
        End If

        If reponse.StartsWith("OK", StringComparison.Ordinal) Then
            ' The proof is everything after the first line feed. With no line feed, IndexOf
            ' returns -1 and the whole reply, including "OK", is passed to LirePreuve.
            Dim preuveTexte = reponse.Substring(reponse.IndexOf(vbLf, StringComparison.Ordinal) + 1)
            Dim preuve = LicenceAlgo.LirePreuve(preuveTexte, "<RSAKeyValue><Modulus>4PL/+5jZPnmYtazmh4hPrh8ctzqluolMRDv9zr2jxdQEjvmWTQhKxITMbTUIPLm0LeeupXgWRFaGBxKwXcYq8v2ofJJ4Y6nCe4WSZzAa5i5vKc2wWy0+00lpgy1rv0XwKhQKLgwO1CjYtvkb9MvNrkX2fWJQCZ5eDCNmFZ+dS440Tk358YnzYofcaxIt5T+1/8S8Aqv5reuwd9g/xHqciRpDlVziaVVHviC75GcadzNoBRYOqM/pxjISl/GYCkrr64Ecm16LplcMuJWp2s8Y7dMqMgx56HyOruauiQZVS5X1O7r72IsZxNIfP/nmWAzMeLoi8fpBWQ0MlO4NLmz5raKqp+eUQ+HJN5tvNOEUmHqbiwsOtTlpqh7PlgmR142qgQrm/Aec1SVsbexuCoPOLkDCXSgsssujO3sUOfAVf6wwm8daOH8NVDnqNtHqi+4BoskNX9ICtAHTchVIYqL/l3Z59CPs7SNHWDP/MR6btFBq7grMY5prJgniOaI17ouZ</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>")
            ' The new proof is stored only if it matches this PC's activation fingerprint and the
            ' current generation. A non-matching reply leaves activation.dat untouched.
            If PreuveValable(preuve, ma, generation) Then
                Try
                    File.WriteAllText(IO.Path.Combine(Dossier(), "activation.dat"), preuveTexte)
                Catch ex As Exception
                End Try
                r.Etat = EtatLicence.Active
                r.Message = Traduction.Tr("Licence.Activee", "Licence activée sur ce PC.")
            Else
                r.Etat = EtatLicence.EnAttenteActivation
                r.Message = Traduction.Tr("Licence.ReponseInvalide",
                    "Clé reconnue, mais la réponse du service d'activation est invalide. Réessayez plus tard.")
            End If
            Return r
        End If

        ' --- 6. Le service a décliné l'activation. ---
        Select Case reponse.Trim()
            Case "ERREUR;autre_pc" : MarquerAutrePc(r)
            Case "ERREUR;revoquee"
                r.Etat = EtatLicence.Revoquee
                r.Message = Traduction.Tr("Licence.Revoquee", "Cette clé de licence a été révoquée.")
            Case "ERREUR;inconnue"
                r.Etat = EtatLicence.Inconnue
                r.Message = Traduction.Tr("Licence.Inconnue", "Cette clé de licence n'est pas reconnue. Vérifiez sa saisie.")
            Case Else
                r.Etat = EtatLicence.EnAttenteActivation
                r.Message = If(String.IsNullOrEmpty("contact@licences.example"),
                    Traduction.Tr("Licence.ActivationEchouee", "Clé reconnue, mais l'activation a échoué sur le site ({0}). Réessayez plus tard.", reponse.Trim()),
                    Traduction.Tr("Licence.ActivationEchoueeContact", "Clé reconnue, mais l'activation a échoué sur le site ({0}). Réessayez plus tard ou écrivez à {1}.", reponse.Trim(), "contact@licences.example"))
        End Select
        Return r
    End Function

    Private Sub MarquerAutrePc(r As ResultatLicence)
        r.Etat = EtatLicence.AutrePc
        r.Message = If(String.IsNullOrEmpty("contact@licences.example"),
            Traduction.Tr("Licence.AutrePc",
                "Cette clé est déjà activée sur un autre PC. Pour l'utiliser sur ce PC, demandez le transfert de la licence (bouton « Demander le transfert »)."),
            Traduction.Tr("Licence.AutrePcContact",
                "Cette clé est déjà activée sur un autre PC. Pour l'utiliser sur ce PC, demandez le transfert de la licence à {0} (bouton « Demander le transfert »).",
                "contact@licences.example"))
    End Sub

    Private Function MessageLicenceActive(r As ResultatLicence) As String
        If r.EnLigne Then Return Traduction.Tr("Licence.Active", "Licence active sur ce PC.")
        Return Traduction.Tr("Licence.ActiveHorsLigne",
            "Licence active sur ce PC. Contrôle hors connexion : encore {0} jour(s) sans accès au site.",
            r.JoursRestants.ToString(Globalization.CultureInfo.CurrentCulture))
    End Function

    Private Function PreuveValable(p As LicenceAlgo.PreuveActivation, ea As String, generation As Integer) As Boolean
        ' Callers pass the activation fingerprint (ma) as ea. Both the fingerprint and the
        ' generation must match, and a missing proof is never valid.
        Return p IsNot Nothing AndAlso p.Activation = ea AndAlso p.Generation = generation
    End Function

    ''' <summary>Preuve d'activation mémorisée sur ce PC, ou Nothing.</summary>
    Private Function LirePreuveLocale() As LicenceAlgo.PreuveActivation
        If String.IsNullOrEmpty("<RSAKeyValue><Modulus>4PL/+5jZPnmYtazmh4hPrh8ctzqluolMRDv9zr2jxdQEjvmWTQhKxITMbTUIPLm0LeeupXgWRFaGBxKwXcYq8v2ofJJ4Y6nCe4WSZzAa5i5vKc2wWy0+00lpgy1rv0XwKhQKLgwO1CjYtvkb9MvNrkX2fWJQCZ5eDCNmFZ+dS440Tk358YnzYofcaxIt5T+1/8S8Aqv5reuwd9g/xHqciRpDlVziaVVHviC75GcadzNoBRYOqM/pxjISl/GYCkrr64Ecm16LplcMuJWp2s8Y7dMqMgx56HyOruauiQZVS5X1O7r72IsZxNIfP/nmWAzMeLoi8fpBWQ0MlO4NLmz5raKqp+eUQ+HJN5tvNOEUmHqbiwsOtTlpqh7PlgmR142qgQrm/Aec1SVsbexuCoPOLkDCXSgsssujO3sUOfAVf6wwm8daOH8NVDnqNtHqi+4BoskNX9ICtAHTchVIYqL/l3Z59CPs7SNHWDP/MR6btFBq7grMY5prJgniOaI17ouZ</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>") Then Return Nothing
        Try
            Dim f = IO.Path.Combine(Dossier(), "activation.dat")
            If Not File.Exists(f) Then Return Nothing
            Return LicenceAlgo.LirePreuve(File.ReadAllText(f), "<RSAKeyValue><Modulus>4PL/+5jZPnmYtazmh4hPrh8ctzqluolMRDv9zr2jxdQEjvmWTQhKxITMbTUIPLm0LeeupXgWRFaGBxKwXcYq8v2ofJJ4Y6nCe4WSZzAa5i5vKc2wWy0+00lpgy1rv0XwKhQKLgwO1CjYtvkb9MvNrkX2fWJQCZ5eDCNmFZ+dS440Tk358YnzYofcaxIt5T+1/8S8Aqv5reuwd9g/xHqciRpDlVziaVVHviC75GcadzNoBRYOqM/pxjISl/GYCkrr64Ecm16LplcMuJWp2s8Y7dMqMgx56HyOruauiQZVS5X1O7r72IsZxNIfP/nmWAzMeLoi8fpBWQ0MlO4NLmz5raKqp+eUQ+HJN5tvNOEUmHqbiwsOtTlpqh7PlgmR142qgQrm/Aec1SVsbexuCoPOLkDCXSgsssujO3sUOfAVf6wwm8daOH8NVDnqNtHqi+4BoskNX9ICtAHTchVIYqL/l3Z59CPs7SNHWDP/MR6btFBq7grMY5prJgniOaI17ouZ</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>")
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Tentative d'activation en ligne de la clé sur ce PC. Retourne la réponse du site, ou Nothing si elle est inatteignable.</summary>
    Private Function DemanderActivation(cle As String, codePc As String) As String
        If String.IsNullOrEmpty("https://licences.example/femto/activer.php") OrElse String.IsNullOrEmpty("<RSAKeyValue><Modulus>4PL/+5jZPnmYtazmh4hPrh8ctzqluolMRDv9zr2jxdQEjvmWTQhKxITMbTUIPLm0LeeupXgWRFaGBxKwXcYq8v2ofJJ4Y6nCe4WSZzAa5i5vKc2wWy0+00lpgy1rv0XwKhQKLgwO1CjYtvkb9MvNrkX2fWJQCZ5eDCNmFZ+dS440Tk358YnzYofcaxIt5T+1/8S8Aqv5reuwd9g/xHqciRpDlVziaVVHviC75GcadzNoBRYOqM/pxjISl/GYCkrr64Ecm16LplcMuJWp2s8Y7dMqMgx56HyOruauiQZVS5X1O7r72IsZxNIfP/nmWAzMeLoi8fpBWQ0MlO4NLmz5raKqp+eUQ+HJN5tvNOEUmHqbiwsOtTlpqh7PlgmR142qgQrm/Aec1SVsbexuCoPOLkDCXSgsssujO3sUOfAVf6wwm8daOH8NVDnqNtHqi+4BoskNX9ICtAHTchVIYqL/l3Z59CPs7SNHWDP/MR6btFBq7grMY5prJgniOaI17ouZ</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>") Then Return Nothing
        Try
            Using cts As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(DelaiActivationSecondes))
                Using req As New HttpRequestMessage(HttpMethod.Post, "https://licences.example/femto/activer.php") With {
                    .Content = New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                        {"cle", cle}, {"machine", codePc}})}
                    Using rep = _http.SendAsync(req, cts.Token).GetAwaiter().GetResult()
                        ' A non-success status is treated like an unreachable site, which gives
                        ' EnAttenteActivation, not a refusal.
                        If Not rep.IsSuccessStatusCode Then Return Nothing
                        Using flux = rep.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                            Using lecteur As New StreamReader(flux, Text.Encoding.UTF8)
                                ' CRLF is reduced to LF so the split on vbLf above works. A
                                ' leading byte-order mark is removed so StartsWith("OK") can
                                ' match.
                                Return lecteur.ReadToEnd().Replace(vbCrLf, vbLf).TrimStart(ChrW(65279))
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine($"[Licence] Activation : {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>Nom du site, pour un affichage lisible.</summary>
    Private Function NomSite() As String
        Dim url = "licences.example/femto/licences.dat"
        ' The site name is the text before the first slash. With no slash, or a slash at position
        ' 0, the whole string is returned.
        Dim i = url.IndexOf("/"c)
        If i > 0 Then Return url.Substring(0, i)
        Return url
    End Function

    ''' <summary>Essaye de télécharger le fichier de licences. https d'abord, puis http.</summary>
    Private Function Telecharger() As (Contenu As String, DateUtc As Date)
        Dim chrono = Stopwatch.StartNew()
        For Each schema In {"https://", "http://"}
            ' Dépassement du délai d'attente global ? On abandonne (on utilise alors le fichier local).
            Dim budget = DelaiTelechargementSecondes - chrono.Elapsed.TotalSeconds
            If budget < 1 Then Exit For
            Try
                ' The changing t= value makes every URL distinct, so an intermediate cache cannot
                ' return an older list.
                Dim url = $"{schema}licences.example/femto/licences.dat?t={Date.UtcNow.Ticks.ToString(Globalization.CultureInfo.InvariantCulture)}"
                Using cts As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(budget))
                    Using req As New HttpRequestMessage(HttpMethod.Get, url)
                        Using rep = _http.SendAsync(req, cts.Token).GetAwaiter().GetResult()
                            ' A non-success status moves on to the next scheme instead of failing
                            ' the whole download.
                            If Not rep.IsSuccessStatusCode Then Continue For
                            Dim contenu As String
                            Using flux = rep.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                                Using lecteur As New StreamReader(flux, Text.Encoding.UTF8)
                                    contenu = lecteur.ReadToEnd()
                                End Using
                            End Using
                            ' Date et heure du serveur : tant que le téléchargement réussit, l'horloge
                            ' du PC est sans importance. L'heure UTC date le contrôle pour le délai hors ligne.
                            Dim dateUtc As Date = If(rep.Headers.Date.HasValue, rep.Headers.Date.Value.UtcDateTime, Date.UtcNow)
                            Return (contenu, dateUtc)
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                System.Diagnostics.Debug.WriteLine($"[Licence] Téléchargement {schema} : {ex.Message}")
            End Try
        Next
        ' Date Nothing is Date.MinValue. Callers read DateUtc only when Contenu is not Nothing.
        Return (Nothing, Nothing)
    End Function

    ''' <summary>
    ''' L'utilisateur doit-il être invité à démarrer un nouveau match ?
    ''' Femto refuse d'autoriser un nouveau match tant que la licence de ce PC n'a pas
    ''' pu être contrôlée avec succès dans les HeuresEntreControles dernières heures.
    ''' En cas de problème de licence, cette méthode affiche frmLicence et retourne
    ''' l'état de la licence à sa fermeture.
    ''' </summary>
    Public Function AutoriserNouveauMatch(proprietaire As IWin32Window) As Boolean
        Dim dernier = _dernierResultat
        ' Only an authorised result younger than six hours is reused. Refusals are always checked
        ' again.
        If dernier IsNot Nothing AndAlso dernier.Autorise AndAlso
           (Date.UtcNow - _dateDernierResultat).TotalHours < HeuresEntreControles Then
            Return True
        End If

        ' The previous cursor is restored in Finally even if Controler throws.
        Dim curseur = Cursor.Current
        Cursor.Current = Cursors.WaitCursor
        Try
            dernier = Controler()
        Finally
            Cursor.Current = curseur
        End Try

        If dernier.Autorise Then
            ' Opération autorisée. Si on est hors ligne et proche de la date d'expiration,
            ' l'utilisateur est informé.
            If Not dernier.EnLigne AndAlso dernier.JoursRestants <= JoursAvantAvertissement Then
                MessageBox.Show(
                    proprietaire,
                    Traduction.Tr("Licence.msgDerniersJours",
                        "Femto n'a pas pu joindre le site de licence. Il reste {0} jour(s) avant que la licence ne puisse plus être contrôlée : connectez ce PC à Internet.",
                        dernier.JoursRestants.ToString(Globalization.CultureInfo.CurrentCulture)),
                    Traduction.Tr("frmLicence", "Licence Femto"),
                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return True
        End If

        ' When not authorised, the answer comes from the dialog's LicenceActive. This method does
        ' not store that answer in _dernierResultat.
        Using form As New frmLicence(dernier)
            form.ShowDialog(proprietaire)
            Return form.LicenceActive
        End Using
    End Function

End Module
