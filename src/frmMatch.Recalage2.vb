' Builds the modal dialog for restarting from the board position, where the user picks the dice
' just played, the cube value and owner, and the player on roll. The constructor lays out three
' group boxes and a button row using the shared Colonne, Ligne, Etiquette and NouveauGroupe
' factories. It then sets the starting selections while _chargement is True, clears the flag and
' calls Actualiser once. DesAffiches reads the two dice combos back as a normalised pair, with the
' higher die first or (0, 0) when either die is unset.
Option Strict On
Option Explicit On
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits Form

Partial Private Class FenetreRecalage
    Inherits Form

    ''' <summary>
    ''' Maximum width in pixels of wrapping labels and the rolls panel; kept below the 640-pixel
    ''' minimum group width so text fits inside each group box.
    ''' </summary>
    Private Const LargeurTexte As Integer = 620

    Private ReadOnly _cbDe1 As New ComboBox()
    Private ReadOnly _cbDe2 As New ComboBox()
    Private ReadOnly _btnEffacer As New Button()
    Private ReadOnly _cbVideau As New ComboBox()
    ''' <summary>
    ''' Standard cube values, extended in the constructor when the incoming value is not among them.
    ''' </summary>
    Private ReadOnly _valeursVideau As New List(Of Integer) From {1, 2, 4, 8, 16, 32, 64}
    Private ReadOnly _rbCentre As New RadioButton()
    Private ReadOnly _rbVideauBlanc As New RadioButton()
    Private ReadOnly _rbVideauNoir As New RadioButton()
    Private ReadOnly _rbTraitBlanc As New RadioButton()
    Private ReadOnly _rbTraitNoir As New RadioButton()
    Private ReadOnly _lblTraitApresCoup As Label

    ''' <summary>
    ''' Which die combo the next typed digit fills, 1 or 2; it alternates as digits are typed.
    ''' </summary>
    Private _prochainDe As Integer = 1
    ''' <summary>
    ''' Stays True until the constructor has set every initial selection, so changes made during
    ''' setup can be told apart from user changes.
    ''' </summary>
    Private _chargement As Boolean = True
    Private _desInitiaux As (De1 As Integer, De2 As Integer) = (0, 0)
    Private _premierChargement As Boolean = True

    Private _DesGardesMalgreAvis As Boolean = False
    Public Property DesGardesMalgreAvis() As Boolean
        Get
            Return _DesGardesMalgreAvis
        End Get
        Set(value As Boolean)
            _DesGardesMalgreAvis = value
        End Set
    End Property

    Public ReadOnly Property DesAffiches() As (De1 As Integer, De2 As Integer)
        Get
            ' Index 0 is the "?" item and -1 means no selection; Math.Max folds -1 into 0 so both
            ' count as an unset die.
            Dim a As Integer = Math.Max(0, _cbDe1.SelectedIndex)
            Dim b As Integer = Math.Max(0, _cbDe2.SelectedIndex)
            If a = 0 OrElse b = 0 Then
                Return (0, 0)
            Else
                ' Higher die comes first whatever the combo order, so combos 3 and 5 give (5, 3).
                Return (Math.Max(a, b), Math.Min(a, b))
            End If
        End Get
    End Property

    Public Property DeFort As Integer = 0
    Public Property DeFaible As Integer = 0

    Public Property VideauValeur As Integer = 1
    Public Property VideauProprietaire As String = "center"

    Public Property JoueurAuTrait As PlayerColor

    Public Sub New(f As frmMatch, etat As EtatJeu, auTrait As PlayerColor, videauValeur As Integer, videauProprietaire As String, texteVideauVu As String, desInitiaux As (De1 As Integer, De2 As Integer))
        _f = f
        _etat = etat
        _desInitiaux = desInitiaux

        JoueurAuTrait = auTrait

        Me.Text = f.TexteFenetre("recalagePlateau.fenetre.Titre", "Repartir de la position du plateau : dés, videau, joueur au trait")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.AutoSize = True
        Me.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.KeyPreview = True
        Me.Font = New Font(f.Font.FontFamily, 10)
        Me.Padding = New Padding(SlotsMinControleGlobalDecor)
        If f.Icon IsNot Nothing Then Me.Icon = f.Icon

        Dim racine As FlowLayoutPanel = Colonne()
        racine.Location = New Point(SlotsMinControleGlobalDecor, SlotsMinControleGlobalDecor)

        Dim contenuDes As FlowLayoutPanel = Nothing
        ' NouveauGroupe returns the inner column through the ByRef argument, so contenuDes is only
        ' usable after this call.
        Dim grDes As GroupBox = NouveauGroupe(f.TexteFenetre("recalagePlateau.fenetre.GroupeDes", "Dés du coup"), contenuDes)
        _lblCoup = Etiquette("")
        _lblCoup.Font = New Font(Me.Font, FontStyle.Bold)
        contenuDes.Controls.Add(_lblCoup)
        _lblJets = Etiquette("")
        contenuDes.Controls.Add(_lblJets)
        _pnlJets = New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .MaximumSize = New Size(LargeurTexte, 0),
            .Margin = New Padding(0)
        }
        contenuDes.Controls.Add(_pnlJets)
        Dim ldes As FlowLayoutPanel = Ligne()
        ldes.Controls.Add(Etiquette(f.TexteFenetre("recalagePlateau.fenetre.Des", "Dés joués :")))
        For Each cb As ComboBox In {_cbDe1, _cbDe2}
            cb.DropDownStyle = ComboBoxStyle.DropDownList
            cb.Width = 56
            ' Item index equals the die value, with "?" at index 0 for no value, which lets
            ' SelectedIndex be used directly as the die.
            cb.Items.AddRange(New Object() {"?", "1", "2", "3", "4", "5", "6"})
            ' Set before the handler is attached, so this initial reset does not raise
            ' Des_Changes.
            cb.SelectedIndex = 0
            AddHandler cb.SelectedIndexChanged, AddressOf Des_Changes
            ldes.Controls.Add(cb)
        Next
        _btnEffacer.Text = f.TexteFenetre("recalagePlateau.fenetre.Effacer", "Effacer")
        _btnEffacer.AutoSize = True
        ' ChoisirDes(0, 0) selects the "?" item in both combos.
        AddHandler _btnEffacer.Click, Sub(a, b) ChoisirDes(0, 0)
        ldes.Controls.Add(_btnEffacer)
        ldes.Controls.Add(Etiquette(f.TexteFenetre("recalagePlateau.fenetre.Clavier", "(clavier : deux chiffres de 1 à 6, Retour arrière efface)")))
        contenuDes.Controls.Add(ldes)
        _lblAvis = Etiquette("")
        contenuDes.Controls.Add(_lblAvis)
        racine.Controls.Add(grDes)

        Dim contenuVid As FlowLayoutPanel = Nothing
        Dim grVid As GroupBox = NouveauGroupe(f.TexteFenetre("recalagePlateau.fenetre.GroupeVideau", "Videau"), contenuVid)
        Dim lval As FlowLayoutPanel = Ligne()
        lval.Controls.Add(Etiquette(f.TexteFenetre("recalagePlateau.fenetre.Valeur", "Valeur :")))
        ' Adds an unusual positive value such as 3 or 128 and re-sorts, so it appears in order (3
        ' lands at index 2). Zero or negative values are not added.
        If videauValeur >= 1 AndAlso Not _valeursVideau.Contains(videauValeur) Then
            _valeursVideau.Add(videauValeur)
            _valeursVideau.Sort()
        End If
        _cbVideau.DropDownStyle = ComboBoxStyle.DropDownList
        _cbVideau.Width = EcartGrisChiffresRelatifs
        For Each v In _valeursVideau
            _cbVideau.Items.Add(v.ToString())
        Next
        lval.Controls.Add(_cbVideau)
        Dim lprop As FlowLayoutPanel = Ligne()
        _rbCentre.Text = f.TexteFenetre("recalagePlateau.fenetre.VideauCentre", "au centre")
        _rbVideauBlanc.Text = f.TexteFenetre("recalagePlateau.fenetre.VideauA", "à {0}", f.NomJoueurCouleur(PlayerColor.White))
        _rbVideauNoir.Text = f.TexteFenetre("recalagePlateau.fenetre.VideauA", "à {0}", f.NomJoueurCouleur(PlayerColor.Black))
        For Each r As RadioButton In {_rbCentre, _rbVideauBlanc, _rbVideauNoir}
            r.AutoSize = True
            r.Margin = New Padding(6, 4, 6, 3)
            lprop.Controls.Add(r)
        Next
        lval.Controls.Add(lprop)
        contenuVid.Controls.Add(lval)
        contenuVid.Controls.Add(Etiquette(texteVideauVu))
        racine.Controls.Add(grVid)

        Dim contenuTrait As FlowLayoutPanel = Nothing
        Dim grTrait As GroupBox = NouveauGroupe(f.TexteFenetre("recalagePlateau.fenetre.GroupeTrait", "Joueur au trait (qui doit lancer les dés)"), contenuTrait)
        Dim lt As FlowLayoutPanel = Ligne()
        _rbTraitBlanc.Text = f.NomJoueurCouleur(PlayerColor.White)
        _rbTraitNoir.Text = f.NomJoueurCouleur(PlayerColor.Black)
        For Each r As RadioButton In {_rbTraitBlanc, _rbTraitNoir}
            r.AutoSize = True
            r.Margin = New Padding(6, 4, 12, 3)
            AddHandler r.CheckedChanged, AddressOf Trait_Change
            lt.Controls.Add(r)
        Next
        contenuTrait.Controls.Add(lt)
        _lblTraitApresCoup = Etiquette("")
        _lblTraitApresCoup.ForeColor = Color.DarkBlue
        _lblTraitApresCoup.Visible = False
        contenuTrait.Controls.Add(_lblTraitApresCoup)
        racine.Controls.Add(grTrait)

        Dim lboutons As FlowLayoutPanel = Ligne()
        Dim btnValider = New Button With {.Text = f.TexteFenetre("recalagePlateau.fenetre.Valider", "Valider (Entrée)"), .AutoSize = True}
        Dim btnAnnuler = New Button With {.Text = f.TexteFenetre("recalagePlateau.fenetre.Revenir", "Revenir au plateau"), .AutoSize = True}
        btnAnnuler.DialogResult = DialogResult.Cancel
        AddHandler btnValider.Click, AddressOf Valider_Click
        lboutons.Controls.Add(btnValider)
        lboutons.Controls.Add(btnAnnuler)
        racine.Controls.Add(lboutons)

        Me.AcceptButton = btnValider
        Me.Controls.Add(racine)

        ' Falls back to index 0 (value 1) when the value is below 1 or absent; for 128 after the
        ' insert above, IndexOf gives 7.
        _cbVideau.SelectedIndex = Math.Max(0, _valeursVideau.IndexOf(Math.Max(1, videauValeur)))
        Select Case NormaliserProprietaireVideau(videauProprietaire)
            Case "white" : _rbVideauBlanc.Checked = True
            Case "black" : _rbVideauNoir.Checked = True
            Case Else : _rbCentre.Checked = True
        End Select
        ' Called explicitly because the change handler is attached only on the next line; the
        ' initial selection above therefore does not trigger it.
        AppliquerReglesVideau()
        AddHandler _cbVideau.SelectedIndexChanged, Sub(a, b) AppliquerReglesVideau()

        ' The trait radio handlers are already attached here, so Trait_Change runs during
        ' construction while _chargement is still True.
        If auTrait = PlayerColor.Black Then _rbTraitNoir.Checked = True Else _rbTraitBlanc.Checked = True

        ChargerCoup()
        Dim apresCoup As String = _f.TexteTraitApresCoupRetrouve(_info)
        _lblTraitApresCoup.Text = apresCoup
        ' The note about who is on roll after the move is shown only when
        ' TexteTraitApresCoupRetrouve returns non-empty text.
        _lblTraitApresCoup.Visible = (apresCoup <> "")

        ' Cleared only after all initial values are in place, then one Actualiser call refreshes
        ' the display from the finished state.
        _chargement = False
        Actualiser()
    End Sub

    Private Shared Function Colonne() As FlowLayoutPanel
        Return New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = New Padding(0)
        }
    End Function

    Private Shared Function Ligne() As FlowLayoutPanel
        Return New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = New Padding(0, 2, 0, 2)
        }
    End Function

    Private Shared Function Etiquette(texte As String) As Label
        Return New Label With {
            .Text = texte,
            .AutoSize = True,
            .MaximumSize = New Size(LargeurTexte, 0),
            .Margin = New Padding(3, 6, 3, 3)
        }
    End Function

    Private Shared Function NouveauGroupe(titre As String, ByRef contenu As FlowLayoutPanel) As GroupBox
        Dim gr As New GroupBox With {
            .Text = titre,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = New Padding(0, 0, 0, 8),
            .MinimumSize = New Size(640, 0)
        }
        ' A GroupBox does not arrange its children, so the column is placed by hand at (8, 22) to
        ' sit below the caption.
        contenu = Colonne()
        contenu.Location = New Point(8, 22)
        gr.Controls.Add(contenu)
        Return gr
    End Function

End Class

End Class
