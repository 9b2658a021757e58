''' <summary>
''' Une langue proposée au choix de l'utilisateur. <see cref="Avancement"/> vaut
''' entre 0 et 1 et vaut 1 par défaut (langue de référence) ; en dessous de 99,5 %
''' le libellé affiche le pourcentage.
''' </summary>
Public NotInheritable Class LangueDisponible

    Public Property Code() As String = ""
    Public Property Nom() As String = ""
    Public Property Avancement() As Double = 1.0R

    Public Overrides Function ToString() As String
        ' Floor truncates, so 0.994 shows "(99 %)", while any value from 0.995 up shows the bare
        ' name.
        If Avancement < 0.995R Then
            ' Pourcentage tronqué
            Return String.Format("{0} ({1} %)", Nom, CInt(Math.Floor(Avancement * 100R)))
        End If
        Return Nom
    End Function

End Class

''' <summary>
''' Internationalisation de l'interface : les textes traduits sont lus dans un
''' fichier UTF-8 tabulé, <c>Langues/Textes.txt</c> (à défaut <c>Textes.txt</c>)
''' dans le dossier du programme — jamais en ressources compilées.
''' <para>
''' Première ligne : en colonne 0 l'intitulé des clés, puis une colonne par langue
''' intitulée « code Nom » (par ex. « fr Français »). Lignes suivantes : la clé
''' (<c>&lt;fenêtre&gt;.&lt;contrôle&gt;</c>) puis le texte dans chaque langue ; les
''' lignes dont la clé est vide ou commence par <c>#</c> sont ignorées. Un <c>\n</c>
''' littéral compte comme une fin de ligne ; une cellule vide laisse la clé non traduite.
''' </para>
''' <para>
''' <b>Aide</b> : sous-répertoire <c>Aide/&lt;code langue&gt;/</c> (secours <c>fr</c>).
''' </para>
''' </summary>
Public NotInheritable Class Langue

    Public Const LangueParDefaut As String = "fr"

    Public Const NomDossierLangues As String = "Langues"

    Public Const NomFichierTextes As String = "Textes.txt"

    Public Const NomDossierAide As String = "Aide"

    Private Shared ReadOnly _verrou As New Object()

    Private Shared _textes As Dictionary(Of String, Dictionary(Of String, String)) =
        New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Private Shared _langues As List(Of LangueDisponible) = New List(Of LangueDisponible)()

    ''' <summary>
    ''' Stays "fr" until Appliquer runs, either directly or through the configuration on the first
    ''' Texte call.
    ''' </summary>
    Private Shared _code As String = LangueParDefaut

    Private Shared _charge As Boolean = False

    Private Shared ReadOnly _clesManquantes As New HashSet(Of String)(StringComparer.Ordinal)

    Private Shared _etatFichierTextes As String = ""

    Private Shared _langueChoisie As Boolean = False

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Code() As String
        Get
            Return _code
        End Get
    End Property

    Public Shared ReadOnly Property CheminFichierTextes() As String
        Get
            ' Préférer le répertoire Langues de l'exécutable, puis la racine ;
            ' sinon, le premier chemin par défaut.
            Dim candidats As String() = {
                IO.Path.Combine(AppContext.BaseDirectory, NomDossierLangues, NomFichierTextes),
                IO.Path.Combine(AppContext.BaseDirectory, NomFichierTextes)
            }
            For Each candidat In candidats
                If IO.File.Exists(candidat) Then
                    Return candidat
                End If
            Next candidat
            ' When neither file exists, the Langues path is returned, so the "not found" message
            ' names that location.
            Return candidats(0)
        End Get
    End Property

    ''' <summary>
    ''' Résultat du dernier chargement de <c>Textes.txt</c> : chaîne vide si tout s'est
    ''' bien passé, sinon un message décrivant le problème (introuvable, illisible).
    ''' </summary>
    Public Shared ReadOnly Property EtatFichierTextes() As String
        Get
            ChargerSiBesoin()
            Return _etatFichierTextes
        End Get
    End Property

    ''' <summary>Choisit la langue utilisée par l'interface (code de langue).</summary>
    Public Shared Sub Appliquer(codeLangue As String)
        ' Set first so that a later Texte call never overrides this explicit choice with the
        ' configured language.
        _langueChoisie = True
        ChargerSiBesoin()
        ' A null or blank code gives "fr". The code is not checked against the file; an unknown
        ' code simply falls back to French in Texte.
        Dim codeChoisi As String = If(String.IsNullOrWhiteSpace(codeLangue), LangueParDefaut, codeLangue.Trim().ToLowerInvariant())
        _code = codeChoisi
        Try
            ' An unknown culture name throws CultureNotFoundException. _code is already set, so
            ' translation still uses the chosen code.
            Dim culture = Globalization.CultureInfo.GetCultureInfo(codeChoisi)
            Threading.Thread.CurrentThread.CurrentUICulture = culture
            Globalization.CultureInfo.DefaultThreadCurrentUICulture = culture
        Catch ex As Globalization.CultureNotFoundException
            ' La culture correspondante peut ne pas être disponible : on garde le code choisi.
        End Try
    End Sub

    ''' <summary>
    ''' Langues disponibles dans <c>Textes.txt</c> — dans l'ordre des colonnes — avec
    ''' la part de textes traduits dans chacune (le texte français sert d'aune :
    ''' <see cref="LangueDisponible.Avancement"/>). Si un code autre que la langue de
    ''' référence ne traduit rien, il est absent de la liste.
    ''' </summary>
    Public Shared Function LanguesDisponibles() As List(Of LangueDisponible)
        ChargerSiBesoin()
        Dim liste As New List(Of LangueDisponible)()
        SyncLock _verrou
            Dim references As Dictionary(Of String, String) = Nothing
            _textes.TryGetValue(LangueParDefaut, references)
            Dim nbReferences As Integer = If(references Is Nothing, 0, references.Count)
            Dim refPresente As Boolean = False
            For Each disponible In _langues
                Dim textes As Dictionary(Of String, String) = Nothing
                Dim nbTextes As Integer = If(_textes.TryGetValue(disponible.Code, textes), textes.Count, 0)
                Dim estRef As Boolean = String.Equals(disponible.Code, LangueParDefaut, StringComparison.OrdinalIgnoreCase)
                ' A language column with no text is dropped, but the reference language is kept
                ' even when empty.
                If nbTextes = 0 AndAlso Not estRef Then
                    Continue For
                End If
                Dim avancement As Double = 1.0R
                If Not estRef AndAlso nbReferences > 0 Then
                    ' Part des clés françaises qui ont une traduction dans cette langue
                    ' (on ne compte que ce qui correspond à une clé française, pas les
                    ' textes orphelins de la colonne).
                    Dim count As Integer = 0
                    For Each cle In references.Keys
                        If textes.ContainsKey(cle) Then count += 1
                    Next
                    ' For example, 150 of 200 French keys translated gives 0.75, shown as "English
                    ' (75 %)". Keys absent from French never count, so the value stays at most 1.
                    avancement = count / nbReferences
                End If
                liste.Add(New LangueDisponible() With {
                    .Code = disponible.Code,
                    .Nom = disponible.Nom,
                    .Avancement = avancement
                })
                If estRef Then refPresente = True
            Next
            If Not refPresente Then
                ' French is always listed, first and at 100 %, even when the file has no "fr"
                ' column.
                liste.Insert(0, New LangueDisponible() With {.Code = LangueParDefaut, .Nom = "Français"})
            End If
        End SyncLock
        Return liste
    End Function

    ''' <summary>
    ''' Cherche <paramref name="cle"/> dans la langue en cours, puis en français. Si ni
    ''' l'une ni l'autre ne connaît la clé, on retourne <paramref name="texteFrancais"/> et
    ''' on retient la clé dans la liste des clés manquantes.
    ''' Si des <paramref name="args"/> sont fournis, le texte est interprété comme une
    ''' chaîne de format .NET (<c>String.Format</c>).
    ''' </summary>
    Public Shared Function Tr(cle As String, texteFrancais As String, ParamArray args() As Object) As String
        Dim resultat As String = Texte(cle)
        If resultat Is Nothing Then
            ' The key is recorded as missing only when neither the current language nor French has
            ' it. Empty keys are never recorded.
            resultat = If(texteFrancais, "")
            NoterCleManquante(cle)
        End If
        If args Is Nothing OrElse args.Length = 0 Then
            ' Without arguments, braces are returned literally and never interpreted as format
            ' items.
            Return resultat
        End If
        Try
            ' Formatting uses CurrentCulture, not the UI culture that Appliquer sets.
            Return String.Format(Globalization.CultureInfo.CurrentCulture, resultat, args)
        Catch ex As FormatException
            ' Texte traduit au format périmé : on retombe sur le format français.
            Try
                ' For example, a translation referring to {2} when only two arguments are given
                ' throws. The French format is then tried, and if it also fails the French text is
                ' returned unformatted.
                Return String.Format(Globalization.CultureInfo.CurrentCulture, If(texteFrancais, ""), args)
            Catch
                Return If(texteFrancais, "")
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Texte associé à <paramref name="cle"/> : d'abord dans la langue en cours, puis
    ''' en français. <c>Nothing</c> si aucune de ces langues ne connaît la clé — le
    ''' code appelant choisit alors ses libellés propres (voir <see cref="Tr"/>).
    ''' </summary>
    Public Shared Function Texte(cle As String) As String
        If String.IsNullOrEmpty(cle) Then
            Return Nothing
        End If
        AppliquerConfigurationSiBesoin()
        ChargerSiBesoin()
        SyncLock _verrou
            Dim textes As Dictionary(Of String, String) = Nothing
            Dim valeur As String = Nothing
            ' Keys are compared case-sensitively, while language codes are not.
            If _textes.TryGetValue(_code, textes) AndAlso textes.TryGetValue(cle, valeur) Then
                Return valeur
            End If
            If Not String.Equals(_code, LangueParDefaut, StringComparison.OrdinalIgnoreCase) AndAlso
               _textes.TryGetValue(LangueParDefaut, textes) AndAlso textes.TryGetValue(cle, valeur) Then
                Return valeur
            End If
        End SyncLock
        Return Nothing
    End Function

    Private Shared Sub AppliquerConfigurationSiBesoin()
        If _langueChoisie Then Return
        ' Set before the call so that a failing configuration read is not retried on every lookup.
        _langueChoisie = True
        Try
            ' Any exception here is ignored and the current code, "fr" by default, remains.
            Appliquer(ConfigurationFemto.Actuelle.Langue)
        Catch
            ' Pas grave ; on gardera la langue par défaut.
        End Try
    End Sub

    Private Shared Sub NoterCleManquante(cle As String)
        If String.IsNullOrEmpty(cle) Then Return
        SyncLock _verrou
            _clesManquantes.Add(cle)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Traduit l'en-tête, les entrées de menu et le texte des contrôles d'une fenêtre
    ''' (clé = nom de la fenêtre, à défaut son type, puis le nom du contrôle).
    ''' </summary>
    Public Shared Sub TraduireFenetre(fenetre As Form)
        If fenetre Is Nothing Then Return
        Dim prefixe As String = If(String.IsNullOrEmpty(fenetre.Name), fenetre.GetType().Name, fenetre.Name)
        Dim valeur As String = Texte(prefixe)
        If valeur IsNot Nothing Then fenetre.Text = valeur
        TraduireControles(fenetre, prefixe)
    End Sub

    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As String) As IntPtr
    End Function

    ''' <summary>Texte indicatif d'une zone de saisie vide (EM_SETCUEBANNER) ; sans user32 (Mono), la zone n'en montre pas.</summary>
    Public Shared Sub DefinirTexteIndicatif(tb As TextBox, texte As String)
        Try
            SendMessage(tb.Handle, &H1501, IntPtr.Zero, texte)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
    End Sub

    ''' <summary>
    ''' Traduit les entrées d'un ToolStrip d'après leur nom préfixé par
    ''' <paramref name="prefixe"/>.
    ''' </summary>
    Public Shared Sub TraduireMenu(menu As ToolStrip, prefixe As String)
        If menu Is Nothing Then Return
        TraduireElements(menu.Items, prefixe)
    End Sub

    Private Shared Sub TraduireControles(parent As Control, prefixe As String)
        For Each ctl As Control In parent.Controls
            If Not String.IsNullOrEmpty(ctl.Name) Then
                ' Nested controls all use the form's prefix, never their parent's name, so a key
                ' is "Form.control" at any depth.
                Dim valeur As String = Texte(prefixe & "." & ctl.Name)
                If valeur IsNot Nothing Then ctl.Text = valeur
            End If
            Dim tb As TextBox = TryCast(ctl, TextBox)
            If tb IsNot Nothing AndAlso Not String.IsNullOrEmpty(tb.Name) Then
                Dim placeholder As String = Texte(prefixe & "." & tb.Name & ".PlaceholderText")
                If placeholder IsNot Nothing Then DefinirTexteIndicatif(tb, placeholder)
            End If
            Dim melles As ToolStrip = TryCast(ctl, ToolStrip)
            ' Menu items hosted on the form share the same prefix: "Form.itemName".
            If melles IsNot Nothing Then TraduireElements(melles.Items, prefixe)
            ' Les en-têtes de ListView : clé = ListView.Nom.EnTeteColonne.
            Dim lv As ListView = TryCast(ctl, ListView)
            If lv IsNot Nothing AndAlso Not String.IsNullOrEmpty(lv.Name) Then
                For i As Integer = 0 To lv.Columns.Count - 1
                    Dim col As ColumnHeader = lv.Columns(i)
                    ' Unnamed columns are keyed by position, e.g. "FormMain.lstMoves.colonne2".
                    Dim colonneCle As String = If(String.IsNullOrEmpty(col.Name), "colonne" & i.ToString(Globalization.CultureInfo.InvariantCulture), col.Name)
                    Dim v As String = Texte(prefixe & "." & lv.Name & "." & colonneCle)
                    If v IsNot Nothing Then col.Text = v
                Next
            End If
            If ctl.HasChildren Then TraduireControles(ctl, prefixe)
        Next
    End Sub

    Private Shared Sub TraduireElements(elements As ToolStripItemCollection, prefixe As String)
        For Each element As ToolStripItem In elements
            If Not String.IsNullOrEmpty(element.Name) Then
                Dim valeur As String = Texte(prefixe & "." & element.Name)
                If valeur IsNot Nothing Then element.Text = valeur
            End If
            Dim parente As ToolStripDropDownItem = TryCast(element, ToolStripDropDownItem)
            If parente IsNot Nothing AndAlso parente.HasDropDownItems Then
                TraduireElements(parente.DropDownItems, prefixe)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Chemin d'un fichier d'aide, d'après la langue active (sous-répertoire
    ''' Aide/&lt;code langue&gt;, le français à défaut).
    ''' </summary>
    Public Shared Function CheminAide(nomFichier As String) As String
        Dim racine As String = IO.Path.Combine(AppContext.BaseDirectory, NomDossierAide)
        ' First the current language, then French. If neither folder has the file, the path at the
        ' Aide root is returned without checking that it exists.
        For Each codeLangue In {_code, LangueParDefaut}
            Dim candidat As String = IO.Path.Combine(racine, codeLangue, nomFichier)
            If IO.File.Exists(candidat) Then Return candidat
        Next
        Return IO.Path.Combine(racine, nomFichier)
    End Function

    Private Shared Sub ChargerSiBesoin()
        ' The file is read at most once, even after a failed load. Only Recharger reads it again.
        If _charge Then Return
        Recharger()
    End Sub

    ''' <summary>Relit le fichier de traduction (utile principalement aux tests).</summary>
    Public Shared Sub Recharger()
        ' On remplit de nouvelles structures, puis on les publie d'un bloc sous le
        ' verrou : aucun lecteur ne voit de chargement à moitié fait.
        Dim textes = New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim langues = New List(Of LangueDisponible)
        Dim etat As String = ""
        Dim chemin As String = CheminFichierTextes
        Try
            If IO.File.Exists(chemin) Then
                Dim lignes = LireTableau(chemin)
                ' Première ligne d'en-tête : colonne 0 pour les clés, puis une colonne
                ' par langue intitulée « code Nom ».
                Dim colonnesLangues As New List(Of (Indice As Integer, Code As String))()
                If lignes.Count > 0 Then
                    Dim entete = lignes(0)
                    For i As Integer = 1 To entete.Count - 1
                        ' Accepts a 2–3 letter code with an optional name: "en English" gives code
                        ' "en" and name "English", a bare "de" is also named "de", and "pt-BR"
                        ' does not match, so that column is ignored.
                        Dim tete = System.Text.RegularExpressions.Regex.Match(entete(i).Trim(), "^([A-Za-z]{2,3})(?:\s+(.+))?$")
                        If Not tete.Success Then Continue For
                        Dim codeLangue As String = tete.Groups(1).Value.ToLowerInvariant()
                        ' When a code repeats, the first column wins and the later ones are
                        ' ignored.
                        If textes.ContainsKey(codeLangue) Then Continue For
                        colonnesLangues.Add((i, codeLangue))
                        textes(codeLangue) = New Dictionary(Of String, String)(StringComparer.Ordinal)
                        langues.Add(New LangueDisponible() With {
                            .Code = codeLangue,
                            .Nom = If(tete.Groups(2).Success, tete.Groups(2).Value.Trim(), codeLangue)
                        })
                    Next
                End If
                Dim nbLignes As Integer = 0
                For l As Integer = 1 To lignes.Count - 1
                    Dim ligne = lignes(l)
                    If ligne.Count = 0 Then Continue For
                    Dim cle As String = ligne(0).Trim()
                    If cle.Length = 0 OrElse cle.StartsWith("#", StringComparison.Ordinal) Then Continue For
                    nbLignes += 1
                    For Each colonne In colonnesLangues
                        ' A short row leaves the missing cells untranslated.
                        If colonne.Indice >= ligne.Count Then Continue For
                        Dim valeur = NormaliserTexte(ligne(colonne.Indice))
                        ' Empty cells are not stored, so the lookup falls back to French. A
                        ' repeated key takes the value of its last row.
                        If valeur.Length > 0 Then textes(colonne.Code)(cle) = valeur
                    Next
                Next
                If langues.Count = 0 Then
                    etat = String.Format("aucune colonne de langue dans {0} (première ligne : « fr Français », « en English »…)", chemin)
                End If
            Else
                etat = String.Format("fichier introuvable : {0}", chemin)
            End If
        Catch ex As Exception
            etat = String.Format("fichier illisible : {0} ({1})", chemin, ex.Message)
            ' Any read or parse error publishes empty tables rather than a partial load.
            textes.Clear()
            langues.Clear()
        End Try
        SyncLock _verrou
            _textes = textes
            _langues = langues
            _etatFichierTextes = etat
            ' The missing keys referred to the previous tables, so they are reset.
            _clesManquantes.Clear()
            ' Set even after a failure, so a missing file is not searched for again on every
            ' lookup.
            _charge = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Un seul format pour les textes de l'interface : fins de ligne Windows, sans
    ''' espaces, tabulations ni sauts de ligne en bordure. Un <c>\n</c> littéral dans
    ''' le fichier vaut saut de ligne.
    ''' </summary>
    Private Shared Function NormaliserTexte(brut As String) As String
        If String.IsNullOrEmpty(brut) Then Return ""
        Return brut.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).
            Replace("\n", vbLf).Trim(" "c, ControlChars.Tab, ControlChars.Lf).Replace(vbLf, vbCrLf)
    End Function

    ''' <summary>
    ''' Lit un fichier tabulé de langues (format TSV) : tabulations comme séparateurs,
    ''' un <c>"</c> ouvre un champ où les retours à la ligne sont littéraux et <c>""</c>
    ''' vaut un guillemet. Encodage UTF-8 (BOM reconnue si présente).
    ''' </summary>
    Private Shared Function LireTableau(chemin As String) As List(Of List(Of String))
        Dim brut As String
        ' No encoding is sniffed: without a BOM the file is read as UTF-8, and a BOM, if present,
        ' is consumed rather than kept in the first key.
        Using lecteur As New IO.StreamReader(chemin, New Text.UTF8Encoding(False), True)
            brut = lecteur.ReadToEnd()
        End Using
        Dim lignes As New List(Of List(Of String))()
        Dim ligneCourante As New List(Of String)()
        Dim champ As New Text.StringBuilder()
        Dim enGuillemets As Boolean = False
        For i As Integer = 0 To brut.Length - 1
            Dim c As Char = brut(i)
            If enGuillemets Then
                If c = """"c Then
                    If i + 1 < brut.Length AndAlso brut(i + 1) = """"c Then
                        champ.Append(""""c)
                        i += 1
                    Else
                        ' After the closing quote, any further characters up to the tab are
                        ' appended literally.
                        enGuillemets = False
                    End If
                Else
                    champ.Append(c)
                End If
            ElseIf c = """"c AndAlso champ.Length = 0 Then
                enGuillemets = True
            ElseIf c = ControlChars.Tab Then
                ligneCourante.Add(champ.ToString())
                champ.Clear()
            ElseIf c = ControlChars.Lf Then
                ligneCourante.Add(champ.ToString())
                champ.Clear()
                lignes.Add(ligneCourante)
                ligneCourante = New List(Of String)()
            ElseIf c <> ControlChars.Cr Then
                champ.Append(c)
            End If
        Next
        ' Keeps a last line that has no final newline, while a trailing newline adds no empty row.
        If champ.Length > 0 OrElse ligneCourante.Count > 0 Then
            ligneCourante.Add(champ.ToString())
            lignes.Add(ligneCourante)
        End If
        Return lignes
    End Function

End Class
