Option Strict On
Option Explicit On
Option Infer Off
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Windows.Forms

''' <summary>
''' Collects the settings for a new match. The caller reads the public properties only after
''' DialogResult.OK. Several choices are kept in the calibration profile file, which this form only
''' updates and never creates.
''' </summary>
Public Class frmNewMatch
    '-------------------------------------------------------------------
    '==>                       Type de match                      <=='
    '-------------------------------------------------------------------
    ' L'ordre des éléments est volontairement fixé : cmbTypeMatch affiche
    ' ses libellés dans l'ordre de cette énumération (cf. TraduireListes),
    ' et le type choisi est lu d'après l'index sélectionné.
    Public Enum TypeMatch
        ''' <summary>
        ''' Combo indexes are cast straight to this enum, so member order must match
        ''' TypesMatchFrancais, ClesTypesMatch and the combo items. The profile stores the member
        ''' name, so renaming a member makes a saved choice fall back to PartieAmicale.
        ''' </summary>
        ChampionnatDeFrance   ' index 0
        TournoiOfficiel       ' index 1 : HSBT ou tournoi fédéral
        TournoiInternational  ' index 2
        TournoiDeClub         ' index 3
        PoleFrance            ' index 4
        Entrainement          ' index 5
        PartieAmicale         ' index 6
        Essai                 ' index 7 (tests et autres transcriptions)
    End Enum

    ' Mode de transcription : l'index de cmbMode suit l'ordre de cette énumération.
    Public Enum ModeTranscription
        ''' <summary>
        ''' The profile stores the member name (Mode.ToString()), so renaming a member makes a saved
        ''' mode fall back to Automatique.
        ''' </summary>
        Automatique           ' index 0 : caméra
        Manuel                ' index 1
        ManuelDiagnostic      ' index 2 : manuel + diagnostic caméra
    End Enum

    Private Const TypeMatchParDefaut As TypeMatch = TypeMatch.PartieAmicale

    ' Si True, le type de match choisi détermine si la case « Sans pendule »
    ' peut être cochée (cf. SansPenduleAutorise).
    Private Const ActiverTypeMatchAChoisir As Boolean = True
    ' Si True, une case à cocher « Sans pendule » (sans temps imparti) est
    ' proposée pour les types de match qui le permettent (cf. SansPendulePermis).
    Private Const ActiverCaseSansPendule As Boolean = True
    ' Clé du choix du type de match dans le profil.
    Private Const CleTypeMatchProfil As String = "TypeMatch"

    'Variables Lues
    Private _PlayerWhiteName As String
    Private _PlayerBlackName As String
    Private _WhitePlaysClair As Boolean = True
    Private _CouleurBlanc As String
    Private _CouleurNoir As String
    Private _VideauMaximum As Integer
    Private _Pendule As Integer
    Private _Delai As Integer
    Private _MatchLength As Integer
    Private _Transcriptor As String
    Private _TournamentName As String
    Private _SaveDirectory As String
    Private _SaveFileName As String
    Private _CheminExecutableXG As String

    'Nouveaux indicateurs
    Private _Mode As ModeTranscription = ModeTranscription.Automatique
    Private _TypeDeMatch As TypeMatch = TypeMatch.PartieAmicale
    ' Adresses e-mail des joueurs Blanc et Noir (facultatives).
    Private _EmailBlanc As String = ""
    Private _EmailNoir As String = ""

#Region "Propriétés"
    Public Property PlayerWhiteName As String
        Get
            Return _PlayerWhiteName
        End Get
        Set(value As String)
            _PlayerWhiteName = value
        End Set
    End Property

    Public Property PlayerBlackName As String
        Get
            Return _PlayerBlackName
        End Get
        Set(value As String)
            _PlayerBlackName = value
        End Set
    End Property

    Public Property WhitePlaysClair As Boolean
        Get
            Return _WhitePlaysClair
        End Get
        Set(value As Boolean)
            _WhitePlaysClair = value
        End Set
    End Property

    Public Property CouleurBlanc As String
        Get
            Return _CouleurBlanc
        End Get
        Set(value As String)
            _CouleurBlanc = value
        End Set
    End Property

    Public Property CouleurNoir As String
        Get
            Return _CouleurNoir
        End Get
        Set(value As String)
            _CouleurNoir = value
        End Set
    End Property

    Public Property VideauMaximum As Integer
        Get
            Return _VideauMaximum
        End Get
        Set(value As Integer)
            _VideauMaximum = value
        End Set
    End Property

    Public Property Pendule As Integer
        Get
            Return _Pendule
        End Get
        Set(value As Integer)
            _Pendule = value
        End Set
    End Property

    Public Property Delai As Integer
        Get
            Return _Delai
        End Get
        Set(value As Integer)
            _Delai = value
        End Set
    End Property

    Public Property MatchLength As Integer
        Get
            Return _MatchLength
        End Get
        Set(value As Integer)
            _MatchLength = value
        End Set
    End Property

    Public Property Transcriptor As String
        Get
            Return _Transcriptor
        End Get
        Set(value As String)
            _Transcriptor = value
        End Set
    End Property

    Public Property TournamentName As String
        Get
            Return _TournamentName
        End Get
        Set(value As String)
            _TournamentName = value
        End Set
    End Property

    Public Property SaveDirectory As String
        Get
            Return _SaveDirectory
        End Get
        Set(value As String)
            _SaveDirectory = value
        End Set
    End Property

    Public Property SaveFileName As String
        Get
            Return _SaveFileName
        End Get
        Set(value As String)
            _SaveFileName = value
        End Set
    End Property

    Public Property CheminExecutableXG As String
        Get
            Return _CheminExecutableXG
        End Get
        Set(value As String)
            _CheminExecutableXG = value
        End Set
    End Property

    Public Property Mode As ModeTranscription
        Get
            Return _Mode
        End Get
        Set(value As ModeTranscription)
            _Mode = value
        End Set
    End Property

    Public Property TypeDeMatch As TypeMatch
        Get
            Return _TypeDeMatch
        End Get
        Set(value As TypeMatch)
            _TypeDeMatch = value
        End Set
    End Property

    ''' <summary>Adresses e-mail saisies des joueurs (facultatives).</summary>
    Public Property EmailBlanc As String
        Get
            Return _EmailBlanc
        End Get
        Set(value As String)
            _EmailBlanc = value
        End Set
    End Property

    Public Property EmailNoir As String
        Get
            Return _EmailNoir
        End Get
        Set(value As String)
            _EmailNoir = value
        End Set
    End Property

#End Region

    Private Const ActiverEtalonnageAvantMatchCamera As Boolean = True
    ' Vrai si l'utilisateur a ouvert l'étalonnage du plateau pendant le dialogue.
    Public Property EtalonnageOuvert As Boolean = False

    ' Si True, les noms saisis (Joueur 1, Joueur 2) sont enregistrés dans le
    ' profil dès que l'utilisateur clique sur OK, et reproposés comme valeurs
    ' par défaut au prochain dialogue.
    Private Const ActiverNomsJoueursMemorises As Boolean = True
    Private Const CleNomBlancProfil As String = "NomJoueurBlanc"
    Private Const CleNomNoirProfil As String = "NomJoueurNoir"

    Private Const LongueurMatchParDefaut As Integer = 7

    ' Si True, le répertoire de sauvegarde choisi à la fenêtre Nouveau Match
    ' est mémorisé dans le profil et reproposé au prochain dialogue.
    Private Const ActiverRepertoireMemorise As Boolean = True
    Private Const CleRepertoireProfil As String = "RepertoireSauvegarde"

    Private Const TranscripteurParDefaut As String = "Femto V1"
    Private Const MinutesPenduleParPoint As Integer = 2
    Private Const DelaiParDefaut As Integer = 12

    ''' <summary>
    ''' True while the clock field only holds the suggested value. It is set back to True when the
    ''' user empties the field.
    ''' </summary>
    Private _penduleAuto As Boolean = True
    ''' <summary>
    ''' Set while code writes txtPendule, so txtPendule_TextChanged does not treat that write as a
    ''' user edit.
    ''' </summary>
    Private _remplissagePendule As Boolean = False

    ' Index spécifique de l'option "Sans vidéau" dans cmbVideauMax.
    Private Const IndexSansVideau As Integer = 0

    ' Adresses e-mail mémorisées par joueur dans le profil (clé = nom du
    ' joueur) : une fois saisie, l'adresse de chaque joueur est proposée
    ' automatiquement la prochaine fois qu'il revient.
    Private Const CleEmailsProfil As String = "EmailsJoueurs"
    ''' <summary>
    ''' Stays Nothing until Load reads it. RemplirEmailConnu returns early while it is Nothing.
    ''' </summary>
    Private _emailsConnus As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' True while the e-mail field shows an address filled from the address book rather than one
    ''' the user typed.
    ''' </summary>
    Private _emailBlancAuto As Boolean = False
    Private _emailNoirAuto As Boolean = False
    ''' <summary>
    ''' Set while code writes an e-mail field, so the TextChanged handlers keep the auto flag.
    ''' </summary>
    Private _remplissageEmail As Boolean = False

#Region "Préférences des listes déroulantes"

    ' Mode de transcription par défaut et mémorisé ; l'index du ComboBox suit
    ' l'ordre de l'Enum ModeTranscription.
    Private Const CleModeProfil As String = "ModeTranscription"
    ''' <summary>
    ''' Must equal one of the cmbVideauMax item strings exactly, because it is assigned through
    ''' SelectedItem.
    ''' </summary>
    Private Const VideauMaximumParDefaut As String = "1024"
    Private Const TexteSansVideau As String = "Sans videau"

    ' Libellés français des types de match (ComboBox cmbTypeMatch),
    ' clés de traduction (frmNewMatch.Type*), puis noms français des
    ' couleurs (ordres des ComboBox de couleur).
    Private Shared ReadOnly TypesMatchFrancais() As String =
        {"Championnat de France", "Tournoi Officiel (HSBT, Fédéral)",
         "Tournoi International", "Tournoi de Club", "Pôle France",
         "Entraînement", "Match Amical", "Test Femto"}
    ''' <summary>
    ''' Parallel to TypesMatchFrancais. TraduireListes reads both with the same index, so the two
    ''' arrays need the same length and order.
    ''' </summary>
    Private Shared ReadOnly ClesTypesMatch() As String =
        {"frmNewMatch.TypeChampionnatFrance", "frmNewMatch.TypeTournoiOfficiel",
         "frmNewMatch.TypeTournoiInternational", "frmNewMatch.TypeTournoiClub",
         "frmNewMatch.TypePoleFrance", "frmNewMatch.TypeEntrainement",
         "frmNewMatch.TypePartieAmicale", "frmNewMatch.TypeEssai"}
    ''' <summary>
    ''' Both colour arrays hold the same eight names in different orders. NomCouleurAffiche only
    ''' scans CouleursBlanc and relies on that shared set.
    ''' </summary>
    Private Shared ReadOnly CouleursBlanc() As String =
        {"Blanc", "Ivoire", "Bleu", "Noir", "Rouge", "Vert", "Marron", "Gris"}
    Private Shared ReadOnly CouleursNoir() As String =
        {"Noir", "Bleu", "Rouge", "Vert", "Marron", "Gris", "Blanc", "Ivoire"}

    ''' <summary>Nom traduit affiché pour une couleur française.</summary>
    Private Shared Function NomCouleur(ByVal couleurFrancaise As String) As String
        ' Falls back to the French name when the key has no translation.
        Return Traduction.Tr("couleur." & couleurFrancaise, couleurFrancaise)
    End Function

    ''' <summary>Nom affiché d'une couleur mémorisée, qu'elle ait été
    ''' enregistrée sous son nom français ou sous son nom traduit.</summary>
    Private Shared Function NomCouleurAffiche(ByVal memorise As String) As String
        ' Empty or blank means no colour is saved, which leaves the combo empty and makes OK ask
        ' for one.
        If String.IsNullOrWhiteSpace(memorise) Then Return ""
        For Each c As String In CouleursBlanc
            If String.Equals(memorise.Trim(), c, StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(memorise.Trim(), NomCouleur(c), StringComparison.OrdinalIgnoreCase) Then
                Return NomCouleur(c)
            End If
        Next
        ' A name that is neither French nor the active translation is shown as stored, trimmed.
        Return memorise.Trim()
    End Function

    ''' <summary>Peuple les listes déroulantes localisées (couleurs, mode,
    ''' type de match) dans la langue active.</summary>
    Private Sub TraduireListes()
        ' The colour combos are rebuilt rather than edited in place, so any earlier selection is
        ' lost. Load sets the text afterwards.
        cmbCouleurBlanc.Items.Clear()
        For Each c As String In CouleursBlanc
            cmbCouleurBlanc.Items.Add(NomCouleur(c))
        Next
        cmbCouleurNoir.Items.Clear()
        For Each c As String In CouleursNoir
            cmbCouleurNoir.Items.Add(NomCouleur(c))
        Next

        ' Only the first item is translated. The numeric items stay as they are, so SelectedItem =
        ' "1024" still matches.
        If cmbVideauMax.Items.Count > 0 Then
            cmbVideauMax.Items(IndexSansVideau) = Traduction.Tr("frmNewMatch.SansVideau", TexteSansVideau)
        End If

        Dim modes() As String = {
            Traduction.Tr("frmNewMatch.ModeAutomatique", "Automatique (caméra)"),
            Traduction.Tr("frmNewMatch.ModeManuel", "Manuel"),
            Traduction.Tr("frmNewMatch.ModeManuelDiagnostic", "Manuel + diagnostic caméra")}
        ' Items are replaced in place so indexes keep matching ModeTranscription. Math.Min avoids
        ' going past either list.
        For i As Integer = 0 To Math.Min(modes.Length, cmbMode.Items.Count) - 1
            cmbMode.Items(i) = modes(i)
        Next

        ' Clear resets SelectedIndex to -1, so no match type is selected after this call.
        cmbTypeMatch.Items.Clear()
        For i As Integer = 0 To TypesMatchFrancais.Length - 1
            cmbTypeMatch.Items.Add(Traduction.Tr(ClesTypesMatch(i), TypesMatchFrancais(i)))
        Next
    End Sub

#End Region

    ' Dernier type de match mémorisé dans le profil ; Match amical à défaut.
    Public Shared Function LireTypeMatchDuProfil() As TypeMatch
        Dim memorise As String = LireTexteDuProfil(CleTypeMatchProfil)
        Dim type As TypeMatch
        ' TryParse also accepts numeric text such as "3". IsDefined rejects numbers outside the
        ' enum, such as "42". Empty text fails TryParse.
        If [Enum].TryParse(memorise, type) AndAlso [Enum].IsDefined(GetType(TypeMatch), type) Then
            Return type
        End If
        Return TypeMatch.PartieAmicale
    End Function

    ' Impact du type de match sur le signalement des coups illégaux détectés
    ' par Femto. En championnat de France, tournoi officiel ou international,
    ' Femto n'intervient pas : l'arbitrage est l'affaire des joueurs. Pour les
    ' autres types, Femto signale la tentative illégale et les joueurs décident.
    Public Shared Function SignaleCoupsIllegaux(ByVal type As TypeMatch) As Boolean
        ' Only the three official types turn reporting off. Any other value, including an
        ' undefined one, turns it on.
        Select Case type
            Case TypeMatch.ChampionnatDeFrance, TypeMatch.TournoiOfficiel, TypeMatch.TournoiInternational
                Return False
            Case Else
                Return True
        End Select
    End Function

    ' Nom français d'un type de match (libellé du ComboBox).
    Public Shared Function NomTypeMatchFrancais(ByVal type As TypeMatch) As String
        Dim i As Integer = CInt(type)
        ' An undefined enum value gives "" instead of an index error.
        If i < 0 OrElse i >= TypesMatchFrancais.Length Then Return ""
        Return TypesMatchFrancais(i)
    End Function

    ' --- Tour de pendule : permis par le type de match ---------------------

    ' La case à cocher "Sans pendule" est permise pour le tournoi de club,
    ' l'entraînement, la partie amicale et les essais.
    Public Shared Function SansPendulePermis(ByVal type As TypeMatch) As Boolean
        ' Any type not listed, including an undefined value, gives False.
        Select Case type
            Case TypeMatch.TournoiDeClub, TypeMatch.Entrainement, _
                 TypeMatch.PartieAmicale, TypeMatch.Essai
                Return True
        End Select
        Return False
    End Function

    ' Vrai si la case « Sans pendule » peut être cochée pour le type de match choisi.
    Private ReadOnly Property SansPenduleAutorise() As Boolean
        Get
            ' With no type selected (index -1) the box is never allowed.
            Return ActiverTypeMatchAChoisir AndAlso ActiverCaseSansPendule _
                AndAlso cmbTypeMatch.SelectedIndex >= 0 _
                AndAlso SansPendulePermis(CType(cmbTypeMatch.SelectedIndex, TypeMatch))
        End Get
    End Property

    ' Vrai si "Sans pendule" est coché ET autorisé par le type de match.
    ' Dans ce cas, pas de saisie du temps de pendule ni du délai.
    Private ReadOnly Property SansPenduleCoche() As Boolean
        Get
            ' Checking both conditions ignores a stale Checked state after the match type changes.
            Return SansPenduleAutorise AndAlso chkSansPendule.Checked
        End Get
    End Property

    ' À l'ouverture de la fenêtre : case "Sans pendule" visible et décochée.
    Private Sub InitialiserCaseSansPendule()
        chkSansPendule.Visible = ActiverCaseSansPendule
        chkSansPendule.Checked = False
        ' Also sets whether the box and the clock and delay fields are enabled for the current
        ' type.
        AppliquerCaseSansPendule()
    End Sub

    ' Décoche la case si le type de match ne la permet pas, puis active la
    ' case et les champs de pendule et de délai selon le cas.
    Private Sub AppliquerCaseSansPendule()
        ' Setting Checked raises CheckedChanged, which calls this Sub again. The inner call finds
        ' the box unchecked and does not recurse further.
        If Not SansPenduleAutorise AndAlso chkSansPendule.Checked Then
            chkSansPendule.Checked = False
        End If
        chkSansPendule.Enabled = SansPenduleAutorise
        ' When no clock is used, the clock and delay fields are locked and OK stores 0 for both.
        txtPendule.Enabled = Not SansPenduleCoche
        txtDelai.Enabled = Not SansPenduleCoche
    End Sub

    Private Sub chkSansPendule_CheckedChanged(sender As Object, e As EventArgs) Handles chkSansPendule.CheckedChanged
        AppliquerCaseSansPendule()
    End Sub

    ' Répertoire de sauvegarde proposé : celui mémorisé dans le profil.
    Private Shared Function RepertoirePropose() As String
        Dim repertoire As String = LireTexteDuProfil(CleRepertoireProfil)
        ' Returns "" when nothing is saved, so OK then asks for a folder.
        Return repertoire
    End Function

    ' Le temps de pendule suggéré est 2 minutes par point de match, mais cette
    ' valeur n'est que proposée : si l'utilisateur saisit/modifie le champ, elle
    ' ne sera plus recalculée automatiquement tant que le champ reste non vide.
    Private Sub ProposerPendule()
        ' Example: a 7-point match suggests 7 × 2 = 14 minutes, the designer's initial text.
        If _penduleAuto Then
            _remplissagePendule = True
            Try
                ' The try/finally clears the guard even if the conversion throws, so later user
                ' edits are still detected.
                txtPendule.Text = (Convert.ToInt32(numLg.Value) * MinutesPenduleParPoint).ToString()
            Finally
                _remplissagePendule = False
            End Try
        End If
    End Sub

    Private Sub numLg_ValueChanged(sender As Object, e As EventArgs) Handles numLg.ValueChanged
        ProposerPendule()
    End Sub

    Private Sub txtPendule_TextChanged(sender As Object, e As EventArgs) Handles txtPendule.TextChanged
        If Not _remplissagePendule Then
            ' Any non-empty text typed by the user stops the suggestion. Emptying the field brings
            ' it back on the next length change.
            _penduleAuto = (txtPendule.Text.Trim() = "")
        End If
    End Sub

    Private Sub frmNewMatch_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Translation comes first because TraduireListes rebuilds the combos that the lines below
        ' select in.
        Langue.TraduireFenetre(Me)
        TraduireListes()
        InitialiserCaseSansPendule()
        ' Mono draws no text line that does not fit whole in its button (Windows clips it), and
        ' scales this form down to its own default font: there these buttons grow to their text.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            For Each b As Button In {btnOK, btnRaz, btnCancel}
                b.AutoSize = True
            Next
        End If
        'Icone identique à Femto
        Me.Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        'Init valeur par defaut des champs
        txtTrans.Text = TranscripteurParDefaut
        ' Same pattern that OK parses with TryParseExact.
        txtDate.Text = Date.Today.ToString("dd/MM/yyyy")
        ' Noms des joueurs : proposés avec la dernière valeur mémorisée dans
        ' le profil (saisie lors d'un dialogue précédent). Ils restent
        ' modifiables et seront enregistrés au clic sur OK (ActiverNomsJoueursMemorises).
        txtBlanc.Text = LireTexteDuProfil(CleNomBlancProfil)
        txtNoir.Text = LireTexteDuProfil(CleNomNoirProfil)
        txtTournoi.Text = ""
        ' Répertoire de sauvegarde : celui mémorisé dans le profil.
        txtDir.Text = RepertoirePropose()
        ' Arrow steps of 2 keep the parity of this value: from 7, the arrows give 5 or 9.
        numLg.Value = LongueurMatchParDefaut
        ' Forces a fresh suggestion even if the user had edited the clock before.
        _penduleAuto = True
        ProposerPendule()
        txtDelai.Text = DelaiParDefaut.ToString()

        ' Chemin d'XG : proposé avec le dernier exécutable mémorisé dans le
        ' profil (validé puis enregistré au clic sur OK).
        txtXG.Text = LireCheminXGDuProfil()

        ' Couleurs mémorisées dans le profil, affichées dans la langue active.
        ' Videau : 1024 par défaut.
        cmbCouleurBlanc.Text = NomCouleurAffiche(LireTexteDuProfil("NomCouleurClaire"))
        ' The colour combos are editable, so a saved name not in the list is still shown as text.
        cmbCouleurNoir.Text = NomCouleurAffiche(LireTexteDuProfil("NomCouleurFoncee"))
        cmbVideauMax.SelectedItem = VideauMaximumParDefaut
        ' The enum value is used as the combo index. LireModeDuProfil only returns defined values.
        cmbMode.SelectedIndex = CInt(LireModeDuProfil())
        ' Aucun type de match proposé par défaut : on le choisit à chaque
        ' nouveau match.
        cmbTypeMatch.SelectedIndex = -1
        AfficherSignalementCoupsIllegaux()

        ' Adresses e-mail mémorisées par joueur : proposées automatiquement à
        ' l'apparition de chaque nom déjà connu (cf. RemplirEmailConnu).
        _emailsConnus = LireEmailsDuProfil()
        RemplirEmailConnu(txtBlanc, txtEmailBlanc, _emailBlancAuto)
        RemplirEmailConnu(txtNoir, txtEmailNoir, _emailNoirAuto)
    End Sub

    Private Sub cmbTypeMatch_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTypeMatch.SelectedIndexChanged
        AfficherSignalementCoupsIllegaux()
        ' Décocher Sans Pendule si le nouveau type de match ne le permet pas.
        AppliquerCaseSansPendule()
    End Sub

    ' Informe l'utilisateur si Femto signale ou non les coups illégaux pour le
    ' type de match choisi. Le message est vide tant qu'aucun type de match
    ' n'est choisi.
    Private Sub AfficherSignalementCoupsIllegaux()
        If cmbTypeMatch.SelectedIndex < 0 Then
            lblSignalementCoupsIllegaux.Text = ""
        Else
            lblSignalementCoupsIllegaux.Text = If(SignaleCoupsIllegaux(CType(cmbTypeMatch.SelectedIndex, TypeMatch)),
                Traduction.Tr("frmNewMatch.CoupsIllegauxSignales", "Coups illégaux signalés par Femto (les joueurs décident)."),
                Traduction.Tr("frmNewMatch.CoupsIllegauxNonSignales", "Aucune intervention de Femto : l'arbitrage est l'affaire des joueurs."))
        End If
    End Sub

#Region "Adresses e-mail des joueurs"

    ' Carnet d'adresses e-mail mémorisées par joueur, stocké dans le profil
    ' (clé = nom du joueur, valeur = adresse). Une fois saisie une adresse pour
    ' un joueur, elle est proposée automatiquement la prochaine fois qu'il
    ' revient (RemplirEmailConnu), tout en restant modifiable.
    Private Shared Function LireEmailsDuProfil() As Dictionary(Of String, String)
        ' Name lookup ignores case, so "Alice" and "alice" share one entry.
        Dim emails As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim chemin As String = CalibrationProfileStore.GetCurrentProfilePath()
            ' With no profile file there is no address book. Saving will not create one either.
            If Not File.Exists(chemin) Then Return emails
            Dim node As JsonNode = JsonNode.Parse(File.ReadAllText(chemin))
            Dim section As JsonObject = TryCast(If(node Is Nothing, Nothing, node(CleEmailsProfil)), JsonObject)
            If section Is Nothing Then Return emails
            For Each kvp As KeyValuePair(Of String, JsonNode) In section
                If kvp.Value Is Nothing Then Continue For
                ' A value that is not a JSON string throws here. The catch then returns only the
                ' entries read so far.
                Dim valeur As String = kvp.Value.GetValue(Of String)()
                ' Blank addresses are skipped, so they never come back as suggestions.
                If Not String.IsNullOrWhiteSpace(valeur) Then emails(kvp.Key) = valeur.Trim()
            Next
        Catch ex As Exception
        End Try
        Return emails
    End Function

    Private Shared Sub EnregistrerEmailsDansProfil(ByVal emails As Dictionary(Of String, String))
        Try
            Dim chemin As String = CalibrationProfileStore.GetCurrentProfilePath()
            ' The profile is only updated, never created.
            If Not File.Exists(chemin) Then Return
            Dim racine As JsonObject = TryCast(JsonNode.Parse(File.ReadAllText(chemin)), JsonObject)
            If racine Is Nothing Then Return
            ' The whole section is rebuilt from the dictionary, so entries removed from it
            ' disappear from the file. Names are written sorted, ignoring case.
            Dim section As New JsonObject()
            For Each kvp As KeyValuePair(Of String, String) In emails.OrderBy(Function(x) x.Key, StringComparer.OrdinalIgnoreCase)
                section(kvp.Key) = kvp.Value
            Next
            racine(CleEmailsProfil) = section
            ' Profile read or write errors are ignored. The match still starts, and the addresses
            ' are just not kept.
            File.WriteAllText(chemin, racine.ToJsonString(New JsonSerializerOptions() With {.WriteIndented = True}))
        Catch ex As Exception
        End Try
    End Sub

    ' Propose l'adresse mémorisée du joueur dont le nom vient d'apparaître
    ' (Blanc/Noir), pour peu qu'il soit déjà connu. Si le champ e-mail a déjà
    ' été rempli automatiquement, il suit l'adresse du joueur tant qu'il
    ' n'est pas corrigé manuellement. Le nom demeure modifiable.
    Private Sub RemplirEmailConnu(ByVal txtNom As TextBox, ByVal txtEmail As TextBox, ByRef auto As Boolean)
        If _emailsConnus Is Nothing Then Return
        Dim email As String = Nothing
        ' The name is trimmed before lookup, so stray spaces still find the entry.
        Dim connu As Boolean = _emailsConnus.TryGetValue(txtNom.Text.Trim(), email)
        ' A manually typed address is only replaced when the field is empty. An auto-filled one
        ' follows every change of the name, and is cleared when the name is unknown.
        If auto OrElse txtEmail.Text.Trim() = "" Then
            _remplissageEmail = True
            Try
                txtEmail.Text = If(connu, email, "")
            Finally
                _remplissageEmail = False
            End Try
            ' The field counts as auto-filled only when an address was found. Clearing it for an
            ' unknown name leaves the flag False.
            auto = connu
        End If
    End Sub

    Private Sub txtBlanc_TextChanged(sender As Object, e As EventArgs) Handles txtBlanc.TextChanged
        RemplirEmailConnu(txtBlanc, txtEmailBlanc, _emailBlancAuto)
    End Sub

    Private Sub txtNoir_TextChanged(sender As Object, e As EventArgs) Handles txtNoir.TextChanged
        RemplirEmailConnu(txtNoir, txtEmailNoir, _emailNoirAuto)
    End Sub

    ' Corriger l'adresse à la main désactive la complétion automatique pour ce
    ' joueur : c'est cette saisie manuelle qui sera mémorisée au clic sur OK.
    Private Sub txtEmailBlanc_TextChanged(sender As Object, e As EventArgs) Handles txtEmailBlanc.TextChanged
        ' Any user edit, including clearing the field, stops the field from following the name.
        If Not _remplissageEmail Then _emailBlancAuto = False
    End Sub

    Private Sub txtEmailNoir_TextChanged(sender As Object, e As EventArgs) Handles txtEmailNoir.TextChanged
        If Not _remplissageEmail Then _emailNoirAuto = False
    End Sub

    ' Validation prudente d'une adresse e-mail saisie (facultative) : accepte
    ' une adresse fortement présumée valide, une seule ("user@example.etc"),
    ' pas plusieurs – pas de virgule, de séparateur ni d'espace. La syntaxe est
    ' vérifiée par MailAddress ; une adresse vide est autorisée (champ optionnel).
    Private Shared Function AdresseEmailValide(ByVal adresse As String) As Boolean
        ' Callers pass trimmed text, so blank input arrives here as "".
        If adresse = "" Then Return True
        ' Rejects lists and display-name forms before MailAddress, which would accept some of
        ' them.
        If adresse.IndexOfAny({" "c, ","c, ";"c, "<"c, ">"c}) >= 0 Then Return False
        Try
            Dim mail As New System.Net.Mail.MailAddress(adresse)
            ' The parsed address must equal the input unchanged. The host must contain a dot,
            ' which rejects forms like "user@localhost".
            Return mail.Address = adresse AndAlso mail.Host.Contains("."c)
        Catch
            Return False
        End Try
    End Function

#End Region

    Public Shared Function LireModeDuProfil() As ModeTranscription
        Dim memorise As String = LireTexteDuProfil(CleModeProfil)
        Dim modeLu As ModeTranscription
        ' TryParse also accepts numbers. IsDefined keeps only 0 to 2, which are valid cmbMode
        ' indexes.
        If [Enum].TryParse(memorise, modeLu) AndAlso [Enum].IsDefined(GetType(ModeTranscription), modeLu) Then
            Return modeLu
        End If
        Return ModeTranscription.Automatique
    End Function

    ' Lit une valeur texte du profil JSON d'étalonnage (clé racine) ;
    ' chaîne vide si la clé est absente (profil absent, clé inconnue).
    Private Shared Function LireTexteDuProfil(ByVal cle As String) As String
        ' Each call reads and parses the whole profile file again.
        Try
            Dim cheminFichier As String = CalibrationProfileStore.GetCurrentProfilePath()

            If Not File.Exists(cheminFichier) Then
                Return ""
            End If

            Dim json As String = File.ReadAllText(cheminFichier)
            Dim node As JsonNode = JsonNode.Parse(json)
            Dim valeur As JsonNode = If(node Is Nothing, Nothing, node(cle))
            ' Missing key, missing file, invalid JSON or a non-string value all give "".
            Return If(valeur Is Nothing, "", valeur.GetValue(Of String)())
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' Enregistre des valeurs texte dans le profil JSON d'étalonnage (clé
    ' racine) sans le regénérer entier (on complète). N'écrit que si une
    ' valeur a réellement changé.
    Private Shared Sub EnregistrerTextesDansProfil(ByVal valeurs As Dictionary(Of String, String))
        Try
            Dim cheminFichier As String = CalibrationProfileStore.GetCurrentProfilePath()
            ' The profile is only updated, never created. Without it, nothing is kept.
            If Not File.Exists(cheminFichier) Then Return

            Dim racine As JsonObject = TryCast(JsonNode.Parse(File.ReadAllText(cheminFichier)), JsonObject)
            If racine Is Nothing Then Return

            Dim aChange As Boolean = False

            For Each kvp As KeyValuePair(Of String, String) In valeurs
                Dim courant As JsonNode = racine(kvp.Key)
                ' A non-string value for a key throws here, and the catch then skips writing every
                ' key.
                If courant Is Nothing OrElse courant.GetValue(Of String)() <> kvp.Value Then
                    racine(kvp.Key) = kvp.Value
                    aChange = True
                End If
            Next

            ' Avoids rewriting the file, and changing its time stamp, when nothing changed.
            If Not aChange Then Return
            ' Other keys of the profile are kept, but the file is rewritten indented.
            File.WriteAllText(cheminFichier, racine.ToJsonString(New JsonSerializerOptions() With {.WriteIndented = True}))
        Catch ex As Exception
        End Try
    End Sub

    ' Sélection de l'exécutable d'eXtreme Gammon (XG).
    Private Sub btnXG_Click(sender As Object, e As EventArgs) Handles btnXG.Click
        Using dlg As New OpenFileDialog()
            dlg.Title = Traduction.Tr("frmNewMatch.dlgXGTitre", "Choisir l'exécutable d'eXtreme Gammon")
            dlg.Filter = Traduction.Tr("frmNewMatch.dlgXGFiltre", "Programme (*.exe)|*.exe")
            Dim actuel As String = txtXG.Text.Trim()
            ' Reopens on the current executable only if it still exists.
            If actuel.Length > 0 AndAlso File.Exists(actuel) Then
                dlg.InitialDirectory = Path.GetDirectoryName(actuel)
                dlg.FileName = Path.GetFileName(actuel)
            Else
                dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
            End If
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                txtXG.Text = dlg.FileName
            End If
        End Using
    End Sub

    ' Chemin d'XG mémorisé à la validation d'un Nouveau Match.
    ' Dernier chemin d'XG mémorisé dans le profil, "" s'il est absent.
    Private Shared Function LireCheminXGDuProfil() As String
        Try
            Dim cheminFichier As String = CalibrationProfileStore.GetCurrentProfilePath()

            If Not File.Exists(cheminFichier) Then
                Return ""
            End If

            Dim json As String = File.ReadAllText(cheminFichier)
            Dim node As JsonNode = JsonNode.Parse(json)
            Dim valeur As JsonNode = If(node Is Nothing, Nothing, node("CheminExecutableXG"))
            ' Same rules as LireTexteDuProfil: "" on a missing file, missing key or any error.
            Return If(valeur Is Nothing, "", valeur.GetValue(Of String)())
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' Enregistre le chemin d'XG dans le profil d'étalonnage (clé racine
    ' CheminExecutableXG) sans regénérer le fichier : seule cette clé est
    ' modifiée, le reste du profil est conservé. N'écrit que si la valeur
    ' a réellement changé.
    Private Shared Sub EnregistrerCheminXGDansProfil(ByVal chemin As String)
        Try
            Dim cheminFichier As String = CalibrationProfileStore.GetCurrentProfilePath()
            If Not File.Exists(cheminFichier) Then Return

            Dim racine As JsonObject = TryCast(JsonNode.Parse(File.ReadAllText(cheminFichier)), JsonObject)
            If racine Is Nothing Then Return

            Dim courant As JsonNode = racine("CheminExecutableXG")
            ' An empty path is still written when the saved path differs, so clearing the field
            ' also clears the profile.
            If courant IsNot Nothing AndAlso courant.GetValue(Of String)() = chemin Then Return

            racine("CheminExecutableXG") = chemin
            File.WriteAllText(cheminFichier, racine.ToJsonString(New JsonSerializerOptions() With {.WriteIndented = True}))
        Catch ex As Exception
            ' Unlike the other profile writes, a failure here is reported. OK still goes on to
            ' close the dialog.
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgXGNonEnregistre", "Le chemin d'eXtreme Gammon n'a pas pu être enregistré dans le profil : {0}", ex.Message), Traduction.Tr("frmNewMatch.titreXG", "Chemin d'XG"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Sélection du répertoire de sauvegarde.
    Private Sub btnDir_Click(sender As Object, e As EventArgs) Handles btnDir.Click
        Using dlg As New FolderBrowserDialog()
            dlg.Description = Traduction.Tr("frmNewMatch.dlgDirTitre", "Choisir le répertoire de sauvegarde")
            ' The folder is used only if it exists. Otherwise the dialog starts in My Documents.
            dlg.SelectedPath = If(Directory.Exists(txtDir.Text), txtDir.Text,
                Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))

            If dlg.ShowDialog() = DialogResult.OK Then
                txtDir.Text = dlg.SelectedPath
            End If
        End Using
    End Sub


    Private Sub btnRaz_Click(sender As Object, e As EventArgs) Handles btnRaz.Click
        ' Clearing the names raises TextChanged, which may refill the e-mails. The explicit clears
        ' and flag resets below run afterwards and win.
        txtBlanc.Clear()
        txtNoir.Clear()
        txtEmailBlanc.Clear()
        txtEmailNoir.Clear()
        _emailBlancAuto = False
        _emailNoirAuto = False
        cmbCouleurBlanc.Text = ""
        cmbCouleurNoir.Text = ""
        cmbVideauMax.SelectedItem = VideauMaximumParDefaut
        ' Resets to Automatique, not to the mode saved in the profile.
        cmbMode.SelectedIndex = 0
        cmbTypeMatch.SelectedIndex = -1
        InitialiserCaseSansPendule()
        txtTrans.Text = TranscripteurParDefaut
        txtTournoi.Clear()
        txtDate.Text = Date.Today.ToString("dd/MM/yyyy")
        numLg.Value = LongueurMatchParDefaut
        ' Resets the suggestion state so the clock follows the default length again.
        _penduleAuto = True
        ProposerPendule()
        txtDelai.Text = DelaiParDefaut.ToString()
        ' Folder, colours and names come back from the profile on the next Load, not here.
        txtDir.Text = RepertoirePropose()
    End Sub

    ' Valide le formulaire, renseigne les propriétés publiques lues par
    ' l'appelant, puis ferme le dialogue avec DialogResult.OK.
    Public Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Champs texte obligatoires.
        If String.IsNullOrWhiteSpace(txtBlanc.Text) Then
            ' Checks run in field order. Each failure focuses the field and returns with the
            ' dialog open.
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgNomBlanc", "Veuillez saisir le nom du joueur Blanc."), Traduction.Tr("frmNewMatch.titreChampObligatoire", "Champ obligatoire"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtBlanc.Focus() : Return
        End If
        If String.IsNullOrWhiteSpace(txtNoir.Text) Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgNomNoir", "Veuillez saisir le nom du joueur Noir."), Traduction.Tr("frmNewMatch.titreChampObligatoire", "Champ obligatoire"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNoir.Focus() : Return
        End If
        ' Adresse(s) e-mail saisie(s) (facultatives) : une seule adresse valide
        ' par champ (pas de virgule, d'espace ni de séparateur).
        For Each txt As TextBox In New TextBox() {txtEmailBlanc, txtEmailNoir}
            If Not AdresseEmailValide(txt.Text.Trim()) Then
                MessageBox.Show(Traduction.Tr("frmNewMatch.msgEmailInvalide", "Adresse e-mail invalide : {0}{1}Saisissez une seule adresse (ex. nom@exemple.fr), ou laissez le champ vide.", txt.Text.Trim(), vbCrLf), Traduction.Tr("frmNewMatch.titreEmail", "Adresse e-mail"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txt.Focus() : Return
            End If
        Next
        ' Couleurs des dames des deux joueurs (ComboBox distincts).
        If String.IsNullOrWhiteSpace(cmbCouleurBlanc.Text) Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgCouleurBlanc", "Veuillez indiquer la couleur des dames du joueur Blanc."), Traduction.Tr("frmNewMatch.titreChampObligatoire", "Champ obligatoire"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cmbCouleurBlanc.Focus() : Return
        End If
        If String.IsNullOrWhiteSpace(cmbCouleurNoir.Text) Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgCouleurNoir", "Veuillez indiquer la couleur des dames du joueur Noir."), Traduction.Tr("frmNewMatch.titreChampObligatoire", "Champ obligatoire"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cmbCouleurNoir.Focus() : Return
        End If
        ' Les deux joueurs doivent jouer avec des dames de couleurs différentes.
        If String.Equals(cmbCouleurBlanc.Text.Trim(), cmbCouleurNoir.Text.Trim(), StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgCouleursIdentiques", "Les deux joueurs doivent avoir des dames de couleurs différentes."), Traduction.Tr("frmNewMatch.titreCouleurs", "Couleurs des dames"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cmbCouleurNoir.Focus() : Return
        End If
        ' Combos : valeur max du videau (doit obligatoirement avoir une valeur) et mode de lecture.
        If cmbVideauMax.SelectedIndex < 0 Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgVideauMax", "Veuillez choisir la valeur maximale du videau (ou « {0} »).", Traduction.Tr("frmNewMatch.SansVideau", TexteSansVideau)), Traduction.Tr("frmNewMatch.titreChampObligatoire", "Champ obligatoire"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cmbVideauMax.Focus() : Return
        End If
        ' Sans videau : VideauMaximum vaut 0.
        Dim textVideau As String = cmbVideauMax.Text
        ' Stays 0 for "Sans videau". TryParse also leaves it 0 when it fails.
        Dim vVideauMaximum As Integer = 0

        If cmbVideauMax.SelectedIndex <> IndexSansVideau AndAlso Not Integer.TryParse(textVideau, vVideauMaximum) Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgVideauInvalide", "Valeur maximale du videau invalide : {0}", textVideau), Traduction.Tr("frmNewMatch.titreVideau", "Videau"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cmbVideauMax.Focus() : Return
        End If
        If cmbMode.SelectedIndex < 0 Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgMode", "Veuillez choisir le mode de transcription."), Traduction.Tr("frmNewMatch.titreChampObligatoire", "Champ obligatoire"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cmbMode.Focus() : Return
        End If
        ' Le type de match doit obligatoirement être choisi.
        If cmbTypeMatch.SelectedIndex < 0 Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgTypeMatch", "Veuillez choisir le type de match."), Traduction.Tr("frmNewMatch.titreChampObligatoire", "Champ obligatoire"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cmbTypeMatch.Focus() : Return
        End If
        ' May open the calibration window. It runs after the field checks so that window only
        ' appears once the other fields are valid.
        If Not EtalonnageSuffisant() Then
            cmbMode.Focus() : Return
        End If
        ' Le sans pendule est valable ? Si oui alors éviter le controle du temps pendule et délai
        Dim bSansPendule As Boolean = SansPenduleCoche
        ' Valeur nulle si controle de pendule est inactif
        Dim vPendule As Integer = 0

        If Not bSansPendule Then
            ' Zero or negative minutes are refused only when a clock is in use.
            If Not Integer.TryParse(txtPendule.Text.Trim(), vPendule) OrElse vPendule <= 0 Then
                MessageBox.Show(Traduction.Tr("frmNewMatch.msgPendule", "Veuillez saisir le temps de pendule (nombre entier de minutes, supérieur à 0)."), Traduction.Tr("frmNewMatch.titreChampObligatoire", "Champ obligatoire"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtPendule.Focus() : Return
            End If
        End If
        ' Valeur nulle si controle de délai est inactif
        Dim vDelai As Integer = 0
        If Not bSansPendule Then
            If Not Integer.TryParse(txtDelai.Text.Trim(), vDelai) OrElse vDelai <= 0 Then
                MessageBox.Show(Traduction.Tr("frmNewMatch.msgDelai", "Veuillez saisir le délai (nombre entier de secondes, supérieur à 0)."), Traduction.Tr("frmNewMatch.titreChampObligatoire", "Champ obligatoire"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtDelai.Focus() : Return
            End If
        End If
        If String.IsNullOrWhiteSpace(txtTrans.Text) Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgTranscripteur", "Veuillez saisir le nom du transcripteur."), Traduction.Tr("frmNewMatch.titreChampObligatoire", "Champ obligatoire"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtTrans.Focus() : Return
        End If
        If String.IsNullOrWhiteSpace(txtDir.Text) Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgRepertoire", "Veuillez choisir le répertoire de sauvegarde."), Traduction.Tr("frmNewMatch.titreChampObligatoire", "Champ obligatoire"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtDir.Focus() : Return
        End If
        ' Le répertoire indiqué doit exister.
        If Not Directory.Exists(txtDir.Text.Trim()) Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgRepertoireAbsent", "Le répertoire de sauvegarde n'existe pas :{0}{1}", vbCrLf, txtDir.Text.Trim()), Traduction.Tr("frmNewMatch.titreRepertoire", "Répertoire de sauvegarde"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtDir.Focus() : Return
        End If
        ' Date du match (dd/MM/yyyy) : pilote le nom du fichier de sauvegarde.
        Dim matchDate As DateTime
        ' Exact format with invariant culture. For example "5/3/2024" fails because day and month
        ' need two digits.
        If Not DateTime.TryParseExact(txtDate.Text.Trim(), "dd/MM/yyyy",
                                      CultureInfo.InvariantCulture,
                                      DateTimeStyles.None, matchDate) Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgDateInvalide", "Format de date invalide. Utilisez JJ/MM/AAAA."), Traduction.Tr("frmNewMatch.titreDate", "Date invalide"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtDate.Focus() : Return
        End If

        PlayerWhiteName = txtBlanc.Text.Trim()
        PlayerBlackName = txtNoir.Text.Trim()
        ' Always True. The board colour is no longer chosen per player.
        WhitePlaysClair = True            ' fixé, plus de choix joueur/couleur du plateau
        CouleurBlanc = cmbCouleurBlanc.Text.Trim()
        CouleurNoir = cmbCouleurNoir.Text.Trim()
        EmailBlanc = txtEmailBlanc.Text.Trim()
        EmailNoir = txtEmailNoir.Text.Trim()
        ' numLg limits the value to 1 to 64, so the conversion cannot overflow.
        MatchLength = Convert.ToInt32(numLg.Value)
        Transcriptor = txtTrans.Text.Trim()
        TournamentName = txtTournoi.Text.Trim()
        SaveDirectory = txtDir.Text.Trim()
        Pendule = vPendule               ' vaut 0 si elle est inactive
        Delai = vDelai                   ' vaut 0 si le délai est inactif
        VideauMaximum = vVideauMaximum   ' 0 si "Sans videau"
        ' Both combos were checked to be ≥ 0 above, so the casts give defined members.
        Mode = CType(cmbMode.SelectedIndex, ModeTranscription)
        TypeDeMatch = CType(cmbTypeMatch.SelectedIndex, TypeMatch)

        ' Exécutable d'XG : facultatif, mais doit exister s'il est renseigné.
        CheminExecutableXG = txtXG.Text.Trim()
        ' The properties above are already set when this check fails, but DialogResult stays unset
        ' and the dialog stays open.
        If CheminExecutableXG.Length > 0 AndAlso Not File.Exists(CheminExecutableXG) Then
            MessageBox.Show(Traduction.Tr("frmNewMatch.msgXGAbsent", "Le programme eXtreme Gammon indiqué n'existe pas :{0}{1}", vbCrLf, CheminExecutableXG), Traduction.Tr("frmNewMatch.titreXG", "Chemin d'XG"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtXG.Focus() : Return
        End If

        ' Written before the other keys. Each Enregistrer* call reads and rewrites the profile
        ' file separately.
        EnregistrerCheminXGDansProfil(CheminExecutableXG)

        ' Couleurs des dames et choix qui pilotent le chargement d'un match
        ' (mode, type de match) : mémorisés dans le profil pour les prochains
        ' matchs. Le répertoire de sauvegarde choisi est lui aussi mémorisé.
        Dim memorisation As New Dictionary(Of String, String) From {
            {"NomCouleurClaire", CouleurBlanc},
            {"NomCouleurFoncee", CouleurNoir},
            {CleModeProfil, Mode.ToString()},
            {CleTypeMatchProfil, TypeDeMatch.ToString()}
        }
        ' Saved name, colour and folder choices become the next Load's defaults.
        If ActiverRepertoireMemorise Then
            memorisation(CleRepertoireProfil) = SaveDirectory
        End If
        ' Noms des joueurs : mémorisés comme derniers saisis (pré-remplissage
        ' du prochain dialogue).
        If ActiverNomsJoueursMemorises Then
            memorisation(CleNomBlancProfil) = PlayerWhiteName
            memorisation(CleNomNoirProfil) = PlayerBlackName
        End If
        EnregistrerTextesDansProfil(memorisation)

        ' Mémorisation des adresses e-mail par joueur : une adresse saisie est
        ' enregistrée dans le carnet (proposée automatiquement la prochaine
        ' fois) ; un e-mail vidé retire l'entrée du carnet.
        If _emailsConnus Is Nothing Then _emailsConnus = LireEmailsDuProfil()
        For Each ligne As (Nom As String, Email As String) In New (String, String)() {
                (PlayerWhiteName, EmailBlanc), (PlayerBlackName, EmailNoir)}
            ' An empty address removes the player's entry. The keys ignore case, so "Bob" removes
            ' "bob".
            If ligne.Email = "" Then
                _emailsConnus.Remove(ligne.Nom)
            Else
                _emailsConnus(ligne.Nom) = ligne.Email
            End If
        Next
        EnregistrerEmailsDansProfil(_emailsConnus)

        ' The date uses dashes because slashes are not allowed in file names. A name such as "A/B"
        ' becomes "A_B" through the loop below.
        Dim MyBaseName As String = PlayerWhiteName & " vs " & PlayerBlackName & " - " & matchDate.ToString("dd-MM-yyyy")
        For Each c As Char In Path.GetInvalidFileNameChars
            MyBaseName = MyBaseName.Replace(c, "_"c)
        Next
        ' Only the path is built here. Whether a file with that name already exists is not
        ' checked.
        SaveFileName = Path.Combine(SaveDirectory, MyBaseName & ".mat")
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ' True si la fenêtre d'étalonnage n'est pas à ouvrir pour le mode
    ' choisi : le mode manuel ne passe pas par la caméra (aucun étalonnage
    ' requis), ou tous les éléments sont déjà étalonnés.
    Private Function EtalonnageSuffisant() As Boolean
        ' Only Manuel skips calibration. ManuelDiagnostic still uses the camera and needs it.
        If cmbMode.SelectedIndex = ModeTranscription.Manuel Then Return True

        Dim manquants As List(Of String) = WarpCalibration.ElementsNonEtalonnesDuProfil()
        If manquants.Count = 0 Then Return True

        ' Answering No keeps the dialog open so the user can switch to Manuel.
        If MessageBox.Show(Traduction.Tr("frmNewMatch.msgEtalonnageIncomplet", "Le mode « {0} » utilise la caméra, mais l'étalonnage du plateau n'est pas terminé.{1}À étalonner : {2}.{1}{1}Ouvrir l'étalonnage du plateau maintenant ?{1}(Non : revenir à cette fenêtre, par exemple pour choisir le mode Manuel, qui n'a pas besoin d'étalonnage.)", cmbMode.Text, vbCrLf, String.Join(", ", manquants)), Traduction.Tr("frmNewMatch.titreEtalonnage", "Étalonnage du plateau"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            Return False
        End If

        ' Set once the window opens, even if calibration stays incomplete.
        EtalonnageOuvert = True
        Using fenetreEtalonnage As New frmWarpCalibrationV2()
            fenetreEtalonnage.ShowDialog(Me)
        End Using

        ' Checked again because the user may close the window without saving the profile.
        manquants = WarpCalibration.ElementsNonEtalonnesDuProfil()
        If manquants.Count = 0 Then Return True

        MessageBox.Show(Traduction.Tr("frmNewMatch.msgEtalonnageToujoursIncomplet", "L'étalonnage n'est toujours pas complet. À étalonner : {0}.{1}{1}Pensez à enregistrer le profil avant de fermer la fenêtre d'étalonnage, ou choisissez le mode Manuel.", String.Join(", ", manquants), vbCrLf), Traduction.Tr("frmNewMatch.titreEtalonnage", "Étalonnage du plateau"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return False
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
