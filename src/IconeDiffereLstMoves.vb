Imports System.Drawing.Drawing2D

''' <summary>
''' Renderer des cellules « blanc » / « noir » du <c>lstMoves</c> : montre l'état
''' du coup différé — <b>ambre</b> à valider ou <b>vert</b> confirmé. On affiche
''' une petite icône « cible » à gauche du libellé pour rendre visible la
''' distinction à valider / joué.
''' </summary>
Public NotInheritable Class IconeDiffereLstMoves

    Private Const TailleIcone As Integer = 10
    Private Const MargeTexte As Integer = 15

    Private ReadOnly _liste As ListView
    Private ReadOnly _obtenirGestionnaire As Func(Of GestionnaireDiffere)
    Private ReadOnly _colonneBlanc As Integer
    Private ReadOnly _colonneNoir As Integer

    Public Sub New(liste As ListView,
                   obtenirGestionnaire As Func(Of GestionnaireDiffere),
                   Optional ByVal colonneBlanc As Integer = 2,
                   Optional ByVal colonneNoir As Integer = 3)

        _liste = liste
        _obtenirGestionnaire = obtenirGestionnaire
        _colonneBlanc = colonneBlanc
        _colonneNoir = colonneNoir
        ' OwnerDraw makes the list raise the three draw events below for every header, row and
        ' cell, so each handler must either paint or set DrawDefault.
        _liste.OwnerDraw = True
        AddHandler _liste.DrawColumnHeader, AddressOf DessinerEntete
        AddHandler _liste.DrawItem, AddressOf DessinerLigne
        AddHandler _liste.DrawSubItem, AddressOf DessinerCellule

    End Sub

    ''' <summary>Force un redessin (utile après un changement d'état de coup).</summary>
    Public Sub Rafraichir()
        _liste.Invalidate()
    End Sub

    Private Sub DessinerEntete(sender As Object, e As DrawListViewColumnHeaderEventArgs)
        e.DrawDefault = True
    End Sub

    Private Sub DessinerLigne(sender As Object, e As DrawListViewItemEventArgs)
        ' on ne redéfinit que les sous-items quand la vue est en détail
        If _liste.View <> View.Details Then
            ' In Details view the row itself is left unpainted, because DrawSubItem paints every
            ' column, column 0 included.
            e.DrawDefault = True
        End If
    End Sub

    Private Sub DessinerCellule(sender As Object, e As DrawListViewSubItemEventArgs)

        ' Seules les colonnes « blanc » et « noir » sont dessinées par nos soins.
        Dim estColonneLibelle As Boolean
        ' True for the white column and False for the black one, because CoupParCellule takes the
        ' column as a Boolean.
        If e.ColumnIndex = _colonneBlanc Then
            estColonneLibelle = True
        ElseIf e.ColumnIndex = _colonneNoir Then
            estColonneLibelle = False
        Else
            e.DrawDefault = True
            Return
        End If

        ' The manager is fetched again on every paint, so it may change or be Nothing. A missing
        ' manager or a cell without a deferred move gets standard rendering.
        Dim gest = If(_obtenirGestionnaire Is Nothing, Nothing, _obtenirGestionnaire.Invoke())
        Dim coup = If(gest Is Nothing, Nothing, gest.CoupParCellule(e.ItemIndex, estColonneLibelle))
        If coup Is Nothing Then
            e.DrawDefault = True
            Return
        End If

        ' Couleur de fond (sélection / fond normal) : on doit la dessiner nous-mêmes
        ' puisque OwnerDraw bloque le rendu standard.
        Dim estSelectionne = e.Item.Selected AndAlso _liste.FullRowSelect
        ' The highlight is drawn only with FullRowSelect. Otherwise a selected row keeps the
        ' cell's own colours.
        Dim couleurFond = If(estSelectionne, SystemColors.Highlight, e.SubItem.BackColor)
        Dim couleurTexte = If(estSelectionne, SystemColors.HighlightText, e.SubItem.ForeColor)

        Using brosseFond As New SolidBrush(couleurFond)
            e.Graphics.FillRectangle(brosseFond, e.Bounds)
        End Using

        ' Icône à gauche : un disque de la couleur d'état avec un centre blanc.
        Dim rIcone As New Rectangle(e.Bounds.Left + 3,
                                    e.Bounds.Top + (e.Bounds.Height - TailleIcone) \ 2,
                                    TailleIcone, TailleIcone)
        ' The icon is vertically centred: a cell 20 px high puts its top 5 px below the cell's
        ' top.
        DessinerIcone(e.Graphics, rIcone, coup.Etat)

        ' Texte poussé après l'icône
        Dim rTexte As New Rectangle(e.Bounds.Left + MargeTexte,
                                    e.Bounds.Top,
                                    Math.Max(0, e.Bounds.Width - MargeTexte),
                                    e.Bounds.Height)
        Dim police = If(e.SubItem.Font, _liste.Font)
        ' NoPrefix shows "&" literally instead of as a mnemonic, and EndEllipsis cuts text that
        ' overflows.
        TextRenderer.DrawText(e.Graphics,
                              e.SubItem.Text,
                              police,
                              rTexte,
                              couleurTexte,
                              TextFormatFlags.Left Or
                              TextFormatFlags.VerticalCenter Or
                              TextFormatFlags.NoPrefix Or
                              TextFormatFlags.EndEllipsis)

    End Sub

    Private Shared Sub DessinerIcone(g As Graphics, r As Rectangle, etat As EtatDiffere)
        ' Anti-aliasing pour adoucir le rendu à 10×10 px
        Dim modePrec = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' Every state other than ARetraiter is drawn green.
        Dim couleur = If(etat = EtatDiffere.ARetraiter, Color.DarkOrange, Color.SeaGreen)
        Using br As New SolidBrush(couleur)
            g.FillEllipse(br, r)
        End Using
        ' Centre blanc : donne à l'icône sa forme de cible
        Dim rContour As New Rectangle(r.Left + 3, r.Top + 3, r.Width - 6, r.Height - 6)
        Using br As New SolidBrush(Color.White)
            g.FillEllipse(br, rContour)
        End Using

        g.SmoothingMode = modePrec

    End Sub

End Class
