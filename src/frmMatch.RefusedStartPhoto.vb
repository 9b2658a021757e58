Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>Noms des cadres en rouge (<see cref="ControleCadres.NomsCadres"/>) lors du dernier
    ''' contrôle des cadres de départ. Permet de distinguer une anomalie <b>persistante</b> sur les
    ''' mêmes cadres d'une première alerte.</summary>
    Private _cadresRougesDepartPrecedent As HashSet(Of String)

    ''' <summary>Fraction de la hauteur d'un slot (<see cref="Warp.SlotHeight"/>) en deçà de laquelle le
    ''' rayon d'un cercle détecté sur la barre est écarté comme trop petit pour être une dame.</summary>
    Private Const FractionRayonMinimalBarre As Double = 0.36

    ''' <summary>Fenêtre non modale affichant les plans des cadres hors des hauteurs attendues.</summary>
    Private _fenetreDepartRefuse As Form
    Private _imageDepartRefuse As PictureBox

    Private _matchInitialized As Boolean
    Private _moveHistory As Stack(Of MoveHistory)
    Private _inspecting As Boolean
    Private _visionOperationInProgress As Boolean
    Private _pointsErreurDepart As Dictionary(Of Integer, Integer)

    Private Function DessinerDepartRefuse(warpFileName As String) As Bitmap
        ' Returns Nothing when there is no file name, the warp file is unavailable, or there is no
        ' calibration.
        If String.IsNullOrEmpty(warpFileName) OrElse Not WarpDisponible(warpFileName) OrElse _warpCalibration Is Nothing Then Return Nothing
        Using warp = LireWarp(warpFileName)
            If warp Is Nothing OrElse warp.Empty Then Return Nothing
            ' Cadres hors de leurs bornes normales : contour rouge épais.
            Dim rouge = New Scalar(0, 0, 255)
            Dim blanc = New Scalar(255, 255, 255)
            ' Each anomaly carries the frame number, its measured slot height, and the height
            ' measured elsewhere.
            For Each anomalie In ControleCadres.CadresHauteurSlotAnormale(_warpCalibration)
                Dim numero As Integer = anomalie.Item1
                Dim cadre = _warpCalibration.CadreZone(numero)
                Cv2.Rectangle(warp, New Rect(CInt(cadre.X), CInt(cadre.Y), CInt(cadre.Width), CInt(cadre.Height)), rouge, 8)
                Dim libelle As String = $"cadre {ControleCadres.NomsCadres(numero)} : slots {anomalie.Item2:F0} px ({anomalie.Item3:F0} ailleurs)"
                ' Auréole blanche puis trait rouge, coin gauche bas (haut pour les cadres du haut).
                Dim origine = New Point(CInt(cadre.X) + 10,
                                        If(numero = 0 OrElse numero = 2,
                                           CInt(cadre.Bottom) - 14, CInt(cadre.Top) + 34))
                ' White at thickness 6 is drawn first, then red at thickness 2 on the same origin,
                ' giving red text with a white halo; the order matters.
                Cv2.PutText(warp, libelle, origine, HersheyFonts.HersheySimplex, 0.8, blanc, 6)
                Cv2.PutText(warp, libelle, origine, HersheyFonts.HersheySimplex, 0.8, rouge, 2)
            Next
            ' Points d'erreur de position de départ (Departs.xgid de l'arrière-plan) : cadre, puis numéro.
            For Each erreur In _pointsErreurDepart
                Dim numero As Integer = ZoneCameraDuPointErreurDepart(erreur.Key)
                Dim zone = CheckerDetector.GetDetectionZone(_warpCalibration, numero)
                If zone Is Nothing Then Continue For
                ' Axis-aligned bounding box of the zone's four corners, so a skewed zone is framed
                ' whole.
                Dim xGauche = CInt(Math.Min(Math.Min(zone.P1.X, zone.P2.X), Math.Min(zone.P3.X, zone.P4.X)))
                Dim xDroite = CInt(Math.Max(Math.Max(zone.P1.X, zone.P2.X), Math.Max(zone.P3.X, zone.P4.X)))
                Dim yHaut = CInt(Math.Min(Math.Min(zone.P1.Y, zone.P2.Y), Math.Min(zone.P3.Y, zone.P4.Y)))
                Dim yBas = CInt(Math.Max(Math.Max(zone.P1.Y, zone.P2.Y), Math.Max(zone.P3.Y, zone.P4.Y)))
                ' Erreur corrigée : rouge ; virtuelle (par analogie) : orange.
                Dim couleur = If(erreur.Value And 1, New Scalar(0, 0, 255), New Scalar(0, 140, 255))
                ' Only the low bit of the value picks the colour. Width and height are kept at
                ' least 1 px so that a degenerate zone still gives a drawable Rect.
                Cv2.Rectangle(warp, New Rect(xGauche, yHaut, Math.Max(1, xDroite - xGauche), Math.Max(1, yBas - yHaut)), couleur, 5)
                ' The label sits 6 px in from the left edge, at the zone's mid-height (integer
                ' division).
                Dim origine = New Point(xGauche + 6, (yHaut + yBas) \ 2)
                Const libellePoint = "Departs.xgid"
                Cv2.PutText(warp, libellePoint & " " & erreur.Key.ToString(), origine, HersheyFonts.HersheySimplex, 0.75, blanc, 6)
                Cv2.PutText(warp, libellePoint & " " & erreur.Key.ToString(), origine, HersheyFonts.HersheySimplex, 0.75, couleur, 2)
            Next
            Dim encode As Byte() = Nothing
            Cv2.ImEncode(".png", warp, encode)
            ' A failed encoding gives no image rather than an empty bitmap.
            If encode Is Nothing OrElse encode.Length = 0 Then Return Nothing
            Using flux As New MemoryStream(encode)
                Using vue As New Bitmap(flux)
                    ' The copy detaches the bitmap from the memory stream, which GDI+ needs kept
                    ' open for as long as a bitmap read from it lives. The copy outlives both
                    ' Using blocks.
                    Return New Bitmap(vue)
                End Using
            End Using
        End Using
    End Function


    ''' <summary>Montre la photo de départ refusée (<see cref="DessinerDepartRefuse"/> : flèches en
    ''' erreur et cadres hors des hauteurs attendues) dans la fenêtre non modale, créée au premier
    ''' refus ; la ferme si la photo ne peut être dessinée.</summary>
    Private Sub AfficherPhotoDepartRefuse(warpFileName As String)
        Dim vue As Bitmap = DessinerDepartRefuse(warpFileName)
        If vue Is Nothing Then
            FermerPhotoDepartRefuse()
            Return
        End If
        If _fenetreDepartRefuse Is Nothing OrElse _fenetreDepartRefuse.IsDisposed Then
            _imageDepartRefuse = New PictureBox() With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.Black}
            _fenetreDepartRefuse = New Form() With {.Owner = Me, .ShowInTaskbar = False, .FormBorderStyle = FormBorderStyle.SizableToolWindow, .StartPosition = FormStartPosition.Manual, .Size = New Drawing.Size(700, 450)}
            _fenetreDepartRefuse.Controls.Add(_imageDepartRefuse)
            Dim zone = Screen.FromControl(Me).WorkingArea
            _fenetreDepartRefuse.Location = New Drawing.Point(Math.Max(zone.Left, zone.Right - 710), zone.Top + 20)
        End If
        ' The old image is disposed only once the new one is shown.
        Dim ancienne As Image = _imageDepartRefuse.Image
        _imageDepartRefuse.Image = vue
        ancienne?.Dispose()
        _fenetreDepartRefuse.Text = Traduction.Tr("frmMatch.depart.TitrePhotoRefusee", "Position de départ refusée — photo de la caméra")
        If Not _fenetreDepartRefuse.Visible Then _fenetreDepartRefuse.Show()
    End Sub

    ''' <summary>Ferme (et libère) la fenêtre des plans des cadres hors des hauteurs attendues du
    ''' départ. Sans effet si elle n'est pas ouverte.</summary>
    Private Sub FermerPhotoDepartRefuse()
        If _fenetreDepartRefuse Is Nothing Then Return
        Try
            ' The image is detached before being disposed, so the PictureBox never paints a
            ' disposed image.
            Dim ancienneImage As Image = If(_imageDepartRefuse Is Nothing, Nothing, _imageDepartRefuse.Image)
            If Not _imageDepartRefuse Is Nothing Then _imageDepartRefuse.Image = Nothing
            If Not ancienneImage Is Nothing Then ancienneImage.Dispose()
            ' Skipping an already disposed window avoids closing a form the user has closed.
            If Not _fenetreDepartRefuse.IsDisposed Then _fenetreDepartRefuse.Close()
        Catch
            ' La fermeture est purement cosmétique.
        End Try
        ' The fields are cleared even if closing threw, so a later call returns at once.
        _fenetreDepartRefuse = Nothing
        _imageDepartRefuse = Nothing
    End Sub

    ''' <summary>Description en clair des flèches dont le numéro figure dans <paramref name="points"/>,
    ''' regroupées par cadre du plateau (dans l'ordre des numéros de cadre), avec la place de chaque
    ''' cadre sur l'image.</summary>
    Private Function DescriptionPhotoFlechesDepart(points As IEnumerable(Of Integer)) As String
        ' No points gives an empty description.
        If points Is Nothing Then Return ""
        Dim parCadre = New SortedDictionary(Of Integer, List(Of Integer))
        ' Points are read in descending order, so numbers are listed descending within each frame,
        ' while the SortedDictionary orders frames ascending. For example, points 3 and 5 in one
        ' frame give "flèche(s) 5, 3". A point with no frame (negative) is dropped, and a
        ' duplicate point is listed twice.
        For Each point In points.OrderByDescending(Function(p) p)
            Dim cadre As Integer = ControleCadres.CadreDeZone(ZoneCameraDuPointErreurDepart(point))
            If cadre < 0 Then Continue For
            If Not parCadre.ContainsKey(cadre) Then parCadre(cadre) = New List(Of Integer)
            parCadre(cadre).Add(point)
        Next
        Dim segments As New List(Of String)
        For Each entree In parCadre
            segments.Add($"flèche(s) {String.Join(", ", entree.Value)} : cadre {ControleCadres.NomsCadres(entree.Key)}, " & ControleCadres.PlacesCadresImage(entree.Key))
        Next
        Return String.Join(" ; ", segments)
    End Function

    ''' <summary>Texte des cadres dont la hauteur mesurée des slots sort des plages de hauteur
    ''' attendues (<see cref="ControleCadres.ControlerHauteursSlots"/>), une ligne par cadre. Vide s'il
    ''' n'y a aucun écart ou s'il n'y a rien à mesurer.</summary>
    Private Function AlerteHauteursSlotsDepart() As String
        If _warpCalibration Is Nothing Then Return ""
        Try
            ' Any exception from the check yields an empty string, so there is no alert rather
            ' than a failure while the match opens.
            Dim pbl = ControleCadres.ControlerHauteursSlots(_warpCalibration)
            Return String.Join(vbCrLf, pbl)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Présente, une fois la position de départ reconnue valide, le résultat du contrôle des
    ''' cadres : l'alerte des hauteurs de slots lorsqu'aucun cadre n'est déjà en rouge, un état « à
    ''' confirmer » au premier contrôle rouge, et une alerte de jeu lorsque des cadres restent rouges
    ''' d'un contrôle à l'autre (<see cref="_cadresRougesDepartPrecedent"/>).</summary>
    Private Sub AfficherControleCadresDepart()
        Dim controle = _controleCadresDepart
        Dim alerte = AlerteHauteursSlotsDepart()
        ' The slot-height alert is shown only when no frame is red (level 2 or more), so it never
        ' doubles the red-frame alert below.
        If alerte <> "" AndAlso (controle Is Nothing OrElse Not controle.Cadres.Any(Function(c) c.Niveau >= 2)) Then
            AfficherAlerteJeu(alerte, 15000, True)
        End If
        If controle Is Nothing Then Return
        Dim rouges As HashSet(Of String) = (From mesure In controle.Cadres
                                                Where mesure.Niveau >= 2
                                                Select ControleCadres.NomsCadres(mesure.Cadre)).ToHashSet()
        ' Persistence means at least one red frame in common with the previous check, not the same
        ' set. For example, {A, B} followed by {B, C} counts as persistent.
        Dim memePrecedent As Boolean = rouges.Overlaps(_cadresRougesDepartPrecedent)
        ' The previous set is replaced on every call, even by an empty one. A clean check
        ' therefore resets persistence, and the next red check is again treated as a first alert.
        _cadresRougesDepartPrecedent = rouges
        If rouges.Count > 0 AndAlso Not memePrecedent Then
            ' Premier contrôle rouge de ces cadres : simple état, à confirmer au prochain départ.
            RefreshStatus("Position de départ conforme — " & ControleCadres.Synthese(controle) & " (à confirmer au prochain départ : une dame posée de travers suffit à le provoquer).")
        ElseIf rouges.Count > 0 Then
            ' Erreur persistante sur les MÊMES cadres (au moins un commun avec le contrôle précédent).
            AfficherAlerteJeu(ControleCadres.Synthese(controle) & vbCrLf & vbCrLf & "Les dames ne tombent pas au centre de leurs slots : la caméra a peut-être bougé. Vérifiez les cadres dans l'étalonnage (bouton « Vérifier les cadres »).", 15000, True)
        ElseIf controle.NiveauGlobal = 1 Then
            RefreshStatus("Position de départ conforme — " & ControleCadres.Synthese(controle))
        End If
    End Sub

    ''' <summary>Position de départ attendue (dames claires, dames foncées) pour la zone calibrée numéro
    ''' <paramref name="numeroZone"/>. Si <paramref name="depart"/> porte une position
    ''' (<see cref="DepartXgid.Position"/>), c'est elle qui fait foi, 5 dames au plus par zone (zone
    ''' comptée à rebours sauf si <c>_orientationRetournee</c> est levé) ; sinon, la position de départ
    ''' usuelle, dans sa version retournée lorsque <c>_orientationRetournee</c> est levé.</summary>
    Private Function AttenduDepartZone(depart As DepartXgid, numeroZone As Integer) As (clair As Integer, fonce As Integer)
        If Not depart Is Nothing AndAlso Not depart.Position Is Nothing Then
            ' XGID points are counted from the other end unless the board is flipped. For example,
            ' zone 1 reads XGID point 24 normally and point 1 when flipped.
            Dim face = If(_orientationRetournee, numeroZone, 25 - numeroZone)
            Dim zoneXgid = DamesXgid(depart.Position, face)
            ' Counts are capped at 5, the most the camera can tell apart, matching MemeVue.
            Return (Math.Min(zoneXgid.Item1, 5), Math.Min(zoneXgid.Item2, 5))
        End If
        Dim attenduZone As (Integer, Integer)
        If Not (If(_orientationRetournee, PositionDepartAttendueRetournee, PositionDepartAttendue)).TryGetValue(numeroZone, attenduZone) Then
            ' A zone absent from the table expects no checkers.
            Return (0, 0)
        End If
        ' Item1 = 1 puts the Item2 count on the light side, and any other value puts it on the
        ' dark side. For example, (1, 2) gives (2, 0) and (2, 5) gives (0, 5).
        Return If(attenduZone.Item1 = 1, (attenduZone.Item2, 0), (0, attenduZone.Item2))
    End Function

    ''' <summary>Composition (dames claires, dames foncées) de la barre, lue sur les cercles détectés par
    ''' <see cref="CheckerDetector.DetecterDamesBarre"/>. Chaque cercle est classé dans sa couleur par
    ''' <see cref="CheckerDetector.DetectColorCircle"/>, puis écarté s'il a moins de 600 pixels de sa
    ''' couleur, s'il s'écarte de l'axe de la barre de plus d'un quart de slot, s'il est trop petit, ou
    ''' si sa teinte, rapportée au disque de rayon <c>0,7 r</c>, n'est pas assez nette.</summary>
    Private Function DamesVuesSurBarre(analysisSrc As Mat) As (lights As Integer, darks As Integer)
        Dim resultats = CheckerDetector.DetecterDamesBarre(_warpCalibration, analysisSrc, analysisSrc)
        Dim light As Integer = 0
        Dim dark As Integer = 0
        ' Floored at 1 px so that the off-axis and minimum-radius thresholds stay positive when
        ' SlotHeight is 0.
        Dim slotHeightBarre As Double = Math.Max(1.0, _warpCalibration.SlotHeight)
        ' The bar axis is the midpoint between the inner edges of the two half-boards.
        Dim axeBarre As Double = (_warpCalibration.LeftTopRight.X + _warpCalibration.RightTopLeft.X) / 2
        For Each resultat In resultats.Cercles
            Dim lights0 As Integer = 0
            Dim darks0 As Integer = 0
            Dim className = CheckerDetector.DetectColorCircle(_warpCalibration, analysisSrc, resultat.Cercle, lights0, darks0)
            ' Pixel count of the circle's own colour; 0 for any class other than 1 or 2.
            Dim nb = If(className = 2, darks0, If(className = 1, lights0, 0))
            ' Les fractions de teinte sont rapportées au disque réduit de rayon 0,7 r.
            Dim rayonReduit As Double = resultat.Cercle.Radius * 0.7
            ' The area floor of 1 avoids dividing by zero for a zero radius. For example, r = 40
            ' gives a reduced radius of 28 and an area of about 2463 px, so a light checker needs
            ' about 1478 light pixels to reach 60%.
            Dim petitAire As Double = Math.Max(1, Math.PI * rayonReduit * rayonReduit)
            Dim fracteinte As Double = lights0 / petitAire
            Dim fracteinteBleue As Double = darks0 / petitAire
            Dim ecartAxeBarre As Double = Math.Abs(resultat.Cercle.Center.X - axeBarre)
            Dim raison As String = ""
            If className <> 1 AndAlso className <> 2 Then
                raison = "sans couleur de dame"
            ElseIf nb < 600 Then
                raison = "trop peu de pixels de la couleur"
            ElseIf ecartAxeBarre > 0.25 * slotHeightBarre Then
                raison = $"hors de l'axe de la barre ({ecartAxeBarre:F0} px)"
            ElseIf resultat.Cercle.Radius < FractionRayonMinimalBarre * slotHeightBarre Then
                raison = "trop petit pour une dame"
            ElseIf className = 1 AndAlso fracteinte < 0.6 Then
                raison = $"pas assez clair ({fracteinte:P0}, charnière ?)"
            ElseIf className = 2 AndAlso fracteinteBleue < 0.5 Then
                raison = $"pas assez bleu ({fracteinteBleue:P0})"
            ElseIf className = 2 AndAlso fracteinte < 0.05 Then
                ' Critère additionnel aussi sur la teinte principale de la couleur opposée.
                raison = $"bleu uni sans marbrure ({fracteinte:P0}, cuir de la barre)"
            End If
            ' The reason only decides whether the circle is counted; the text itself is not
            ' returned.
            If raison = "" Then
                If className = 1 Then
                    light += 1
                Else
                    dark += 1
                End If
            End If
        Next
        Return (light, dark)
    End Function


    ''' <summary>Menu contextuel de correction d'un coup de la liste des coups, et la ligne qu'il
    ''' vise.</summary>
    Private _menuCorrectionCoup As ContextMenuStrip
    Private _ligneMenuCorrection As ListViewItem
    ' Colonne visée par le menu de correction : True = colonne des Blancs, False = colonne des Noirs.
    Private _blancMenuCorrection As Boolean
    ' Articles du menu de correction, histoire de les montrer ou non selon le coup visé.
    Private _articleCorrigerCoup, _articleIssueManche, _articleRecalage As ToolStripMenuItem

    ''' <summary>Instantané de clôture de la dernière manche terminée (manche, type de victoire, fin par
    ''' sortie de la dernière dame), consulté lors de la correction d'un coup de cette manche.</summary>
    Private _instantaneFinManche As InstantaneFinManche

    ''' <summary>Dernier coup mémorisé par joueur (index 1 : claires, 2 : foncées) : sa ligne dans la
    ''' liste des coups (<c>Ligne</c>), son numéro, son <c>Texte</c>, son <c>Analyse</c> et sa colonne
    ''' (<c>Blanc</c>).</summary>
    Private ReadOnly _coupsMemorises As CoupMemorise()

    ''' <summary>Surface maximale, en pixels, d'un trou du plateau sur la photo du plateau vide pour le
    ''' recaler sans photo de référence.</summary>
    Private Const SurfaceMaxVideauPlateauSansReference As Integer = 15000

    ''' <summary>Crée le menu contextuel de correction d'un coup de la liste des coups et le branche sur
    ''' le clic droit de cette liste. Sans effet si la liste n'existe pas.</summary>
    Private Sub AjouterCorrectionCoup()
        ' Without a list no menu is built and the menu fields stay Nothing.
        If lvMoves Is Nothing Then Return
        _menuCorrectionCoup = New ContextMenuStrip()
        Dim article As New ToolStripMenuItem(Traduction.Tr("correctionCoup.menu", "Corriger ce coup…"))
        AddHandler article.Click, AddressOf CorrigerCeCoup_Click
        _menuCorrectionCoup.Items.Add(article)
        _articleCorrigerCoup = article
        _articleIssueManche = New ToolStripMenuItem(Traduction.Tr("issueManche.menu", "Modifier l'issue de la manche…"))
        ' These handlers read the target row when clicked; the right-click handler sets it before
        ' showing the menu.
        AddHandler _articleIssueManche.Click, Sub(s, a) ModifierIssueManche(_ligneMenuCorrection)
        _menuCorrectionCoup.Items.Add(_articleIssueManche)
        _articleRecalage = New ToolStripMenuItem(Traduction.Tr("retraitement.menuRecalage", "Recaler maintenant (saisir les coups « ???? »)…"))
        AddHandler _articleRecalage.Click, Sub(s, a) LancerRecalageEnCoursDeMatch()
        _menuCorrectionCoup.Items.Add(_articleRecalage)
        AjouterArticleAnnulationCoup()
        ' The handler is added on every call, so this method must run only once per list.
        AddHandler lvMoves.MouseClick, AddressOf LvMoves_ClicDroitCorrection
        CreerBoutonsCorrectionCoup()
    End Sub

    ''' <summary>Clic droit sur une cellule de coup (colonnes Blancs et Noirs) de la liste des coups :
    ''' ouvre le menu de correction avec les articles qui conviennent à la cellule.</summary>
    Private Sub LvMoves_ClicDroitCorrection(sender As Object, e As MouseEventArgs)
        ' Right-clicks are ignored while a correction is already running.
        If e.Button <> MouseButtons.Right OrElse CorrectionCoupEnCours Then Return
        ' A pending undo must be settled before any other correction is offered.
        If AnnulationCoupEnAttente Then
            SignalerAnnulationCoupEnAttente()
            Return
        End If
        Dim info As ListViewHitTestInfo = lvMoves.HitTest(e.Location)
        If info.Item Is Nothing OrElse info.SubItem Is Nothing Then Return
        ' Column 2 is the White column and column 3 the Black column; the others carry no move.
        Dim colonne As Integer = info.Item.SubItems.IndexOf(info.SubItem)
        If colonne <> 2 AndAlso colonne <> 3 Then Return
        If String.IsNullOrWhiteSpace(info.SubItem.Text) Then Return
        ' The target is stored before showing the menu, because the item handlers read it.
        _ligneMenuCorrection = info.Item
        _blancMenuCorrection = (colonne = 2)
        ' A cell starting with "Wins", after leading spaces, is a game-outcome row, compared
        ' ordinally.
        Dim ligneIssue As Boolean = info.SubItem.Text.TrimStart().StartsWith("Wins", StringComparison.Ordinal)
        If ligneIssue AndAlso _articleIssueManche Is Nothing Then Return
        Dim recalable As Boolean = Not ligneIssue AndAlso CelluleRecalable(info.Item, colonne = 2)
        ' Correct and realign are mutually exclusive, and an outcome row offers neither.
        Dim corrigeable As Boolean = Not ligneIssue AndAlso Not recalable
        _articleCorrigerCoup.Visible = corrigeable
        AfficherArticleAnnulationCoup(corrigeable OrElse recalable)
        If _articleIssueManche IsNot Nothing Then _articleIssueManche.Visible = ligneIssue
        If _articleRecalage IsNot Nothing Then _articleRecalage.Visible = recalable
        _menuCorrectionCoup.Show(lvMoves, e.Location)
    End Sub

    ''' <summary>Vrai si la cellule porte un coup du différé encore à retraiter : « Recaler
    ''' maintenant » le propose alors à la place de la correction.</summary>
    Private Function CelluleRecalable(ligne As ListViewItem, blanc As Boolean) As Boolean
        If _differe Is Nothing OrElse ligne Is Nothing Then Return False
        Dim coup As CoupDiffere = _differe.CoupParCellule(ligne.Index, blanc)
        Return coup IsNot Nothing AndAlso coup.Etat = EtatDiffere.ARetraiter
    End Function

    ''' <summary>« Recaler maintenant » : les coups « ???? » du différé sont retraités tout de suite,
    ''' pendule arrêtée ; TerminerRetraitement passe la main à TerminerRecalageEnCoursDeMatch.</summary>
    Private Sub LancerRecalageEnCoursDeMatch()
        If RetraitementEnCours OrElse RecalagePlateauEnCours Then Return
        _penduleAvantRecalage = tmrClock.Enabled
        tmrClock.Stop()
        _recalageEnCoursDeMatch = True
        ' The follow-up refreshes the deferred display once the processing has ended.
        If Not LancerRetraitementFinDeMatch(AddressOf RafraichirAffichageDiffere) Then
            _recalageEnCoursDeMatch = False
            If _penduleAvantRecalage Then tmrClock.Start()
            _penduleAvantRecalage = False
        End If
    End Sub

    ''' <summary>Coup mémorisé (avec son analyse) affiché dans la cellule de <paramref name="ligne"/> et
    ''' de la colonne <paramref name="blanc"/> : d'abord par la ligne qui lui est attachée, sinon par le
    ''' numéro de coup et la manche de la ligne, qui lui est alors rattachée. <c>Nothing</c> si aucun.</summary>
    Private Function CoupMemoriseDeLaCellule(ligne As ListViewItem, blanc As Boolean) As CoupMemorise
        ' Two passes: first the row attached to the stored move, compared by reference; then a
        ' match by move number and game, for rows recreated since.
        Dim sources = SourcesCoupsMemorises()
        For Each source In sources
            For joueur As Integer = 1 To 2
                Dim coup As CoupMemorise = source.Item1(joueur)
                ' Only a move that still has its analysis can be returned.
                If coup IsNot Nothing AndAlso coup.Analyse IsNot Nothing AndAlso coup.Ligne Is ligne AndAlso coup.Blanc = blanc Then
                    Return coup
                End If
            Next
        Next
        If ligne IsNot Nothing AndAlso ligne.SubItems.Count > 1 Then
            For Each source In sources
                For joueur As Integer = 1 To 2
                    Dim coup As CoupMemorise = source.Item1(joueur)
                    If coup IsNot Nothing AndAlso coup.Analyse IsNot Nothing AndAlso coup.Blanc = blanc Then
                        ' The row text is the move number and the second column is the game number
                        ' (Item2 of the source).
                        If ligne.Text = coup.Numero.ToString() AndAlso ligne.SubItems(1).Text = source.Item2.ToString() Then
                            ' The row is re-attached so the next lookup succeeds in the first
                            ' pass.
                            coup.Ligne = ligne
                            Return coup
                        End If
                    End If
                Next
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>Décrit la cellule refusée à la correction et l'état des coups mémorisés de chaque
    ''' joueur.</summary>
    Private Sub TracerRefusCorrection(ligne As ListViewItem, blanc As Boolean)
        If ligne IsNot Nothing Then
            Dim cellule As String = String.Format("ligne {0} (index {1}), colonne {2}", ligne.Text, ligne.Index, If(blanc, "Blanc", "Noir"))
        End If
        Dim etats As New List(Of String)
        For joueur As Integer = 1 To 2
            Dim coup As CoupMemorise = _coupsMemorises(joueur)
            If coup Is Nothing Then
                etats.Add(String.Format("{0} : aucun coup mémorisé", If(joueur = 1, "claires", "foncées")))
            Else
                Dim etatLigne As String = If(coup.Ligne Is Nothing, "aucune ligne",
                                             If(coup.Ligne.ListView Is Nothing, "ligne retirée de la liste",
                                                String.Format("index {0}", coup.Ligne.Index)))
                etats.Add(String.Format("{0} : n° {1}, {2}, ", If(joueur = 1, "claires", "foncées"), coup.Numero, If(coup.Blanc, "Blanc", "Noir")) &
                          String.Format("« {0} », {1}{2}", coup.Texte, etatLigne, If(coup.Analyse Is Nothing, ", sans analyse", "")))
            End If
        Next
    End Sub

    ''' <summary>Rang d'un coup dans la manche : deux rangs par numéro, les Blancs avant les Noirs.</summary>
    Private Shared Function RangCoup(coup As CoupMemorise) As Integer
        ' For example, move 7 gives rank 14 for White and 15 for Black, so both players' moves
        ' sort into one sequence.
        Return coup.Numero * 2 + If(coup.Blanc, 0, 1)
    End Function

    ''' <summary>Article « Corriger ce coup… » : vérifie que le coup visé peut être corrigé, puis lance
    ''' sa correction à la souris.</summary>
    Private Sub CorrigerCeCoup_Click(sender As Object, e As EventArgs)
        ' The guards run before any lookup, so a refusal here changes nothing.
        If Not _matchInitialized OrElse CorrectionCoupEnCours Then Return
        If _visionOperationInProgress Then
            RefreshStatus(Traduction.Tr("correctionCoup.etat.AnalysePhotoCoursReessayezCorrection", "Analyse de photo en cours — réessayez la correction dans un instant."))
            Return
        End If
        If boardPanel.DoublingCubeProposed Then
            RefreshStatus(Traduction.Tr("correctionCoup.etat.RepondezAbordPropositionVideauCours", "Répondez d'abord à la proposition de videau en cours."))
            Return
        End If
        If CorrectionPositionEnCours Then
            RefreshStatus(Traduction.Tr("correctionCoup.etat.TerminezAbordCorrectionPosition", "Terminez d'abord la correction de la position."))
            Return
        End If
        Dim coup As CoupMemorise = CoupMemoriseDeLaCellule(_ligneMenuCorrection, _blancMenuCorrection)
        If coup Is Nothing Then
            TracerRefusCorrection(_ligneMenuCorrection, _blancMenuCorrection)
            MessageBox.Show(Me, Traduction.Tr("correctionCoup.msgSeulDernier", "Seul le dernier coup de chaque joueur, joué dans cette manche, peut être corrigé (les lignes « Cannot Move » et de videau ne le peuvent pas)."), Traduction.Tr("correctionCoup.titre", "Corriger un coup"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' A move of a finished game can be corrected only if its end is still modifiable and came
        ' from bearing off the last checker.
        Dim mancheTerminee As Boolean = CoupDeLaMancheTerminee(coup)
        If mancheTerminee Then
            Dim motif As String = ""
            If Not FinDeMancheModifiable(motif) Then
                MessageBox.Show(Me, motif, Traduction.Tr("correctionCoup.titre", "Corriger un coup"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' Read only once FinDeMancheModifiable has accepted the end of the game.
            If Not _instantaneFinManche.FinParSortie Then
                MessageBox.Show(Me, Traduction.Tr("correctionCoup.msgFinSansSortie", "La manche {0} s'est terminée autrement que par la sortie de la dernière dame ({1}) : ses coups ne se corrigent plus ici. Pour changer le vainqueur ou les points, clic droit sur la ligne « Wins » > « Modifier l'issue de la manche… ».", _instantaneFinManche.Manche, _instantaneFinManche.TypeVictoire), Traduction.Tr("correctionCoup.titre", "Corriger un coup"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        End If
        ' Inspection is left before the checks below, so they see the live position; this happens
        ' even if the correction is then refused.
        If _inspecting Then
            RestoreLivePosition()
        End If
        Dim refus As String = Nothing
        If _moveHistory IsNot Nothing AndAlso _moveHistory.Count > 0 Then
            refus = Traduction.Tr("correctionCoup.refusDesJoues", "Des dés ont déjà été joués ce tour : validez ou annulez-les, puis corrigez le coup.")
        ElseIf Not mancheTerminee Then
            If Not String.IsNullOrEmpty(boardPanel.WarningMessage) OrElse boardPanel.RevalidationSurClic Then
                refus = Traduction.Tr("correctionCoup.refusVerification", "Une vérification de position est en attente : traitez-la d'abord.")
            End If
        End If
        If refus IsNot Nothing Then
            MessageBox.Show(Me, refus, Traduction.Tr("correctionCoup.titre", "Corriger un coup"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        CommencerCorrectionCoupSouris(coup, mancheTerminee)
    End Sub

    ''' <summary>Vrai si les deux états montrent la même chose à la caméra : mêmes barres et, sur chaque
    ''' case, le même nombre de dames de chaque couleur (5 au plus, au-delà elles ne se distinguent
    ''' plus).</summary>
    Private Shared Function MemeVue(etat1 As EtatJeu, etat2 As EtatJeu) As Boolean
        If etat1.BarreClair <> etat2.BarreClair OrElse etat1.BarreFoncee <> etat2.BarreFoncee Then Return False
        For caseJeu As Integer = 1 To 24
            ' For example, 7 and 5 checkers on the same point compare equal, while bar counts must
            ' match exactly.
            If Math.Min(5, etat1.Clair(caseJeu)) <> Math.Min(5, etat2.Clair(caseJeu)) Then Return False
            If Math.Min(5, etat1.Fonce(caseJeu)) <> Math.Min(5, etat2.Fonce(caseJeu)) Then Return False
        Next
        Return True
    End Function

End Class
