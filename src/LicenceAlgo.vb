Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Algorithmes partagés de gestion des licences : création et vérification des clés, des
''' codes machine, des preuves d'activation et du fichier de configuration signé. Code pur,
''' sans interface utilisateur ni accès à la configuration.
''' </summary>
Public Module LicenceAlgo

    ' ------------------------------------------------------------------------------------
    ' Formats
    ' ------------------------------------------------------------------------------------

    ''' <summary>Alphabet des clés : pas de 0, 1, I, O, ni de minuscules ambiguës (c, i, k, l, o, p, s, u, v, w, x, z).</summary>
    Public Const AlphabetCle As String = "ABCDEFGHJKLMNPQRSTUVWXYZabdefghjmnqrty23456789"

    ''' <summary>Alphabet des codes machine (8 caractères lus à l'écran) : les 24 majuscules + 8 chiffres.</summary>
    Public Const AlphabetMachine As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"

    Public Const GroupesCle As Integer = 5
    Public Const CaracteresParGroupe As Integer = 5
    Public Const LongueurCle As Integer = 25
    Public Const FormatCle As String = "XXXXX-XXXXX-XXXXX-XXXXX-XXXXX"
    Public Const EnteteFichier As String = "FEMTO-LICENCES 2"
    Public Const EntetePreuve As String = "FEMTO-ACTIVATION 1"
    Public Const PrefixeSignature As String = "signature="
    Public Const PrefixePublie As String = "publie="

#Region "Clés"

    ''' <summary>Crée une clé au format XXXXX-XXXXX-XXXXX-XXXXX-XXXXX. Ses 24 premiers
    ''' caractères sont tirés à l'aléa ; le 25e caractère (contrôle) en dérive. Un tirage
    ''' dont les 25 caractères n'ont pas au moins une majuscule, une minuscule et un chiffre
    ''' est recommencé.</summary>
    Public Function NouvelleCle() As String
        While True
            Dim brut As New StringBuilder()
            ' Generates 24 random characters. The 25th is the control character computed from
            ' them.
            Dim octets(3) As Byte
            For i As Integer = 1 To LongueurCle - 1
                RandomNumberGenerator.Create().GetBytes(octets)
                brut.Append(AlphabetCle(CInt(BitConverter.ToUInt32(octets, 0) Mod CUInt(AlphabetCle.Length))))
            Next
            brut.Append(CaractereControle(brut.ToString()))
            Dim textBrut As String = brut.ToString()
            ' The test runs on all 25 characters, so the control character can supply the missing
            ' kind.
            If ContientLesTroisSortes(textBrut) Then
                Return Formater(textBrut)
            End If
        End While
        Return ""
    End Function

    ''' <summary>Oui si texte compte au moins une majuscule, une minuscule et un chiffre.</summary>
    Private Function ContientLesTroisSortes(texte As String) As Boolean
        Dim majuscule As Boolean = False
        Dim minuscule As Boolean = False
        Dim chiffre As Boolean = False
        For Each c As Char In texte
            If Char.IsUpper(c) Then majuscule = True
            If Char.IsLower(c) Then minuscule = True
            If Char.IsDigit(c) Then chiffre = True
        Next
        Return majuscule AndAlso minuscule AndAlso chiffre
    End Function

    ''' <summary>Caractère de contrôle d'un segment (24 premiers caractères de la clé).
    ''' Il élimine déjà beaucoup de frappes incorrectes.</summary>
    Private Function CaractereControle(debut As String) As Char
        ' Changing this prefix makes every existing key fail the check.
        Dim empreinte As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("FEMTO-CONTROLE-2|" & debut))
        ' A byte from 0 to 255 taken modulo 46 gives an index from 0 to 45. For example, 200 mod
        ' 46 = 16, which is 'S'.
        Return AlphabetCle(empreinte(0) Mod AlphabetCle.Length)
    End Function

    ''' <summary>Ne garde que les lettres et les chiffres de la saisie.</summary>
    Private Function CaracteresSaisis(saisie As String) As String
        Dim brut As New StringBuilder()
        If saisie Is Nothing Then Return ""
        For Each c As Char In saisie
            If Char.IsLetterOrDigit(c) Then brut.Append(c)
        Next
        Return brut.ToString()
    End Function

    ''' <summary>Réécrit une saisie au format XXXXX-XXXXX-XXXXX-XXXXX-XXXXX. Renvoie une
    ''' chaîne vide si la saisie n'est pas exploitable ; utiliser ErreurSaisieCle pour savoir
    ''' pourquoi.</summary>
    Public Function NormaliserCle(saisie As String) As String
        If ErreurSaisieCle(saisie) <> "" Then Return ""
        Return Formater(CaracteresSaisis(saisie))
    End Function

    ''' <summary>Explique pourquoi une saisie n'est pas une clé, ou renvoie une chaîne vide si
    ''' elle semble correcte. Permet d'indiquer le caractère fautif à la frappe.</summary>
    Public Function ErreurSaisieCle(saisie As String) As String
        Dim brut As String = CaracteresSaisis(saisie)
        If brut = "" Then Return "Aucune clé saisie."
        ' The length is checked before the alphabet and control checks, because the control check
        ' needs exactly 25 characters.
        If brut.Length <> LongueurCle Then Return $"Clé mal saisie : {LongueurCle} caractères attendus ({FormatCle}), {brut.Length} saisi(s)."
        For Each c As Char In brut
            If AlphabetCle.IndexOf(c) < 0 Then
                Return $"Clé mal saisie : le caractère « {c} » n'est jamais utilisé dans les clés " & "(pas de 0, 1, I, O, ni de minuscule c, i, k, l, o, p, s, u, v, w, x, z)."
            End If
        Next
        ' Only the first 24 characters feed the check, matching NouvelleCle. The comparison is
        ' case-sensitive, like the key alphabet.
        If CaractereControle(brut.Substring(0, 24)) <> brut(24) Then
            Return "Clé mal saisie : un caractère est faux. Vérifiez chaque caractère, en respectant les majuscules et les minuscules."
        End If
        Return ""
    End Function

    ''' <summary>Met en format XXXXX-XXXXX-XXXXX-XXXXX-XXXXX un segment brut et valide.</summary>
    Private Function Formater(brut As String) As String
        Dim resultat As New StringBuilder()
        For g As Integer = 0 To GroupesCle - 1
            If g > 0 Then resultat.Append("-"c)
            ' The input must hold at least 25 characters, otherwise Append throws.
            resultat.Append(brut, g * CaracteresParGroupe, CaracteresParGroupe)
        Next
        Return resultat.ToString()
    End Function

#End Region

#Region "Codes machine"

    ''' <summary>Calcule le code machine (8 caractères, ex. ABCD-EFGH) depuis un identifiant
    ''' de machine stable. Déterministe : la même machine donne toujours le même code. Les 8
    ''' caractères sont choisis dans l'alphabet majuscule/chiffre sans caractère ambigu.</summary>
    Public Function CodeMachineDepuisIdentifiant(identifiant As String) As String
        ' The identifier is trimmed and upper-cased, so case or surrounding spaces never change
        ' the code. Changing the "FEMTO-MACHINE|" prefix changes every machine code.
        Dim empreinte As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("FEMTO-MACHINE|" & (If(identifiant, "")).Trim().ToUpperInvariant()))
        Dim valeur As ULong = 0
        ' Five hash bytes give 40 bits, exactly 8 characters of 5 bits each.
        For i As Integer = 0 To 4
            valeur = (valeur << 8) Or empreinte(i)
        Next
        Dim brut As New StringBuilder()
        ' The 40 bits are cut into 8 groups of 5, highest first: i=7 takes bits 35–39 and i=0
        ' takes bits 0–4. Each 0–31 value indexes the 32-character machine alphabet, so no bits
        ' are lost.
        For i As Integer = 7 To 0 Step -1
            brut.Append(AlphabetMachine(CInt((valeur >> (5 * i)) And &H1FUL)))
        Next
        Return brut.ToString(0, 4) & "-" & brut.ToString(4, 4)
    End Function

    ''' <summary>Réécrit une saisie sous la forme ABCD-EFGH (8 caractères de
    ''' l'alphabet machine), chaîne vide si la saisie n'est pas exploitable.</summary>
    Public Function NormaliserCodeMachine(saisie As String) As String
        If String.IsNullOrWhiteSpace(saisie) Then Return ""
        Dim brut As New StringBuilder()
        ' Input is upper-cased first, so lowercase machine codes are accepted, unlike keys, where
        ' case matters.
        For Each c As Char In saisie.ToUpperInvariant()
            If Char.IsLetterOrDigit(c) Then brut.Append(c)
        Next
        Dim seg As String = brut.ToString()
        If seg.Length <> 8 Then Return ""
        For Each c As Char In seg
            If AlphabetMachine.IndexOf(c) < 0 Then Return ""
        Next
        Return seg.Substring(0, 4) & "-" & seg.Substring(4, 4)
    End Function

#End Region

#Region "Empreintes"

    ''' <summary>Empreinte d'une clé (hexadécimal minuscule).</summary>
    Public Function EmpreinteCle(cle As String) As String
        ' The exact string is hashed, so a formatted key and the same key without dashes give
        ' different prints.
        Return Hex("FEMTO-CLE|" & cle)
    End Function

    ''' <summary>Empreinte lisible d'une activation (hexadécimal minuscule).</summary>
    Public Function EmpreinteActivation(cle As String, codeMachine As String) As String
        Return Hex("FEMTO-ACT|" & cle & "|" & codeMachine)
    End Function

    Private Function Hex(texte As String) As String
        Return BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(texte))).Replace("-", "").ToLowerInvariant()
    End Function

#End Region

#Region "Signature et vérification"

    Private Function Signer(corps As String, clePriveeXml As String) As String
        Using rsa As RSA = RSA.Create()
            rsa.FromXmlString(clePriveeXml)
            Dim signature As Byte() = rsa.SignData(Encoding.UTF8.GetBytes(corps), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            ' The result is the body, then "signature=", the base64 signature and a final LF.
            ' CorpsVerifie splits on this exact layout.
            Return corps & PrefixeSignature & Convert.ToBase64String(signature) & vbLf
        End Using
    End Function

    ''' <summary>Le corps signé si la signature est valide, sinon Nothing. Une licence modifiée
    ''' après signature est refusée.</summary>
    Private Function CorpsVerifie(texte As String, clePubliqueXml As String) As String
        If String.IsNullOrEmpty(texte) OrElse String.IsNullOrEmpty(clePubliqueXml) Then Return Nothing
        ' The signature covers the LF-only text without a byte-order mark, so a file saved with
        ' CRLF line endings or a BOM still verifies after these two normalisations.
        Dim uni As String = texte.Replace(vbCrLf, vbLf).TrimStart(ChrW(&HFEFF))
        ' The last occurrence is used, so the signature line must come after every body line. Text
        ' following the signature is part of the base64 and makes decoding or verification fail.
        Dim index As Integer = uni.LastIndexOf(vbLf & PrefixeSignature, StringComparison.Ordinal)
        If index < 0 Then Return Nothing
        ' The body keeps the newline that precedes "signature=", exactly as Signer received it; a
        ' body that does not end with LF can therefore never verify.
        Dim corps As String = uni.Substring(0, index + 1)
        Dim signature As Byte()
        Try
            signature = Convert.FromBase64String(uni.Substring(index + 1 + PrefixeSignature.Length).Trim())
        Catch
            Return Nothing
        End Try
        Using rsa As RSA = RSA.Create()
            Try
                rsa.FromXmlString(clePubliqueXml)
            Catch
                Return Nothing
            End Try
            If Not rsa.VerifyData(Encoding.UTF8.GetBytes(corps), signature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then Return Nothing
        End Using
        Return corps
    End Function

    Private Function LireDate(texte As String) As DateTime
        Dim d As DateTime
        If DateTime.TryParse(texte, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, d) Then Return d
        ' Returns DateTime.MinValue when the text does not parse.
        Return Nothing
    End Function

#End Region

#Region "Fichier des licences"

    ''' <summary>Le contenu d'un fichier des licences, vérifié et lu.</summary>
    Public Class FichierLicences
        Public Property Publie As DateTime = Nothing
        Public Property Cles As New HashSet(Of String)
        Public Property Revoquees As New HashSet(Of String)
        Public Property Imposees As New Dictionary(Of String, String)
        Public Property Generations As New Dictionary(Of String, Integer)

        ''' <summary>Génération associée à une empreinte de clé (0 si absente).</summary>
        Public Function GenerationDe(empreinteCle As String) As Integer
            Dim g As Integer
            ' Keys without a G line are treated as generation 0.
            If Not Generations.TryGetValue(empreinteCle, g) Then Return 0
            Return g
        End Function
    End Class

    ''' <summary>Le contenu complet du fichier des licences, prêt à publier, signé avec la clé
    ''' privée. lignes contient les lignes K, R, A et G à publier.</summary>
    Public Function ConstruireFichier(lignes As IEnumerable(Of String), publie As DateTime, clePriveeXml As String) As String
        Dim sb As New StringBuilder()
        sb.Append(EnteteFichier).Append(vbLf)
        ' The UTC format with "Z" is read back by LireDate as universal time.
        sb.Append(PrefixePublie).Append(publie.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)).Append(vbLf)
        For Each ligne As String In lignes
            ' A line containing LF would be read back as several lines.
            sb.Append(ligne).Append(vbLf)
        Next
        Return Signer(sb.ToString(), clePriveeXml)
    End Function

    ''' <summary>Lit le fichier des licences : signature vérifiée, format contrôlé. Nothing si
    ''' la signature ou l'en-tête n'est pas conforme.</summary>
    Public Function LireFichier(texte As String, clePubliqueXml As String) As FichierLicences
        Dim corps As String = CorpsVerifie(texte, clePubliqueXml)
        If corps Is Nothing Then Return Nothing
        ' Blank lines are dropped. The header must be the first non-empty line.
        Dim lignes As String() = corps.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        If lignes.Length = 0 OrElse lignes(0) <> EnteteFichier Then Return Nothing
        Dim fichier As New FichierLicences()
        ' The header and any line without a ';' split into one field and are ignored. Duplicate K
        ' or R lines collapse in the sets, and for A and G the last line wins.
        For Each ligne As String In lignes
            If ligne.StartsWith(PrefixePublie, StringComparison.Ordinal) Then
                ' If there are several "publie=" lines, the last wins. An unreadable date gives
                ' DateTime.MinValue.
                fichier.Publie = LireDate(ligne.Substring(PrefixePublie.Length))
                Continue For
            End If
            Dim champs As String() = ligne.Trim().Split(";"c)
            If champs.Length < 2 Then Continue For
            Select Case champs(0)
                Case "K" : fichier.Cles.Add(champs(1))
                Case "R" : fichier.Revoquees.Add(champs(1))
                Case "A"
                    If champs.Length >= 3 Then fichier.Imposees(champs(1)) = champs(2)
                Case "G"
                    Dim generation As Integer
                    If champs.Length >= 3 AndAlso Integer.TryParse(champs(2), NumberStyles.Integer, CultureInfo.InvariantCulture, generation) Then fichier.Generations(champs(1)) = generation
            End Select
        Next
        Return fichier
    End Function

#End Region

#Region "Preuve d'activation"

    ''' <summary>Le corps d'une preuve d'activation, avant signature.</summary>
    Public Function CorpsPreuve(activation As String, generation As Integer, dateIso As String) As String
        ' The body ends with LF, as CorpsVerifie requires.
        Return EntetePreuve & vbLf & "activation=" & activation & vbLf & "generation=" & generation.ToString(CultureInfo.InvariantCulture) & vbLf & "date=" & dateIso & vbLf
    End Function

    ''' <summary>La preuve d'activation associée à une machine, au format texte signé.</summary>
    Public Function ConstruirePreuve(activation As String, generation As Integer, dateUtc As DateTime, clePriveeXml As String) As String
        Return Signer(CorpsPreuve(activation, generation, dateUtc.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)), clePriveeXml)
    End Function

    ''' <summary>Une preuve d'activation lue, vérifiée et décodée.</summary>
    Public Class PreuveActivation
        Public Property Activation As String = ""
        Public Property Generation As Integer
        Public Property DateActivation As DateTime = Nothing
    End Class

    ''' <summary>Lit une preuve d'activation : signature vérifiée, format contrôlé. Nothing si
    ''' elle n'est pas conforme, est invalide ou ne porte pas d'activation.</summary>
    Public Function LirePreuve(texte As String, clePubliqueXml As String) As PreuveActivation
        Dim corps As String = CorpsVerifie(texte, clePubliqueXml)
        If corps Is Nothing Then Return Nothing
        Dim lignes As String() = corps.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        If lignes.Length = 0 OrElse lignes(0) <> EntetePreuve Then Return Nothing
        Dim preuve As New PreuveActivation()
        For Each ligne As String In lignes
            Dim egal As Integer = ligne.IndexOf("="c)
            ' Skips the header line, which has no '=', and lines that start with '='.
            If egal <= 0 Then Continue For
            Dim valeur As String = ligne.Substring(egal + 1).Trim()
            Select Case ligne.Substring(0, egal)
                Case "activation" : preuve.Activation = valeur
                ' An unreadable generation leaves 0.
                Case "generation" : Integer.TryParse(valeur, NumberStyles.Integer, CultureInfo.InvariantCulture, preuve.Generation)
                Case "date" : preuve.DateActivation = LireDate(valeur)
            End Select
        Next
        ' A missing date is accepted and leaves DateActivation at DateTime.MinValue. Only a
        ' missing activation rejects the proof.
        If preuve.Activation = "" Then Return Nothing
        Return preuve
    End Function

#End Region

End Module
