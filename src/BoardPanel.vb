' Draws a backgammon board in a WinForms panel, scaled from a 1400 × 900 reference to the client
' size, and turns mouse input into events for the host form. Each paint rebuilds the layout from
' ClientSize through GetPointRect, GetBarRect and margins scaled by SD, and reads point, bar and
' off counts from the BoardManager. While painting it also stores the rectangles that the mouse
' handlers test later: cube, answer buttons, bear-off zone and undo button. Mouse down records a
' source, mouse move turns it into a drag past a small threshold, and mouse up raises either a
' click or a move event. The doubling-cube state (visible, proposed, owner, value, offerer) also
' lives here and is driven by clicks or by the public cube methods.
Imports Femto.BackgammonTypes
Public Class BoardPanel
    Inherits Panel
    ''' <summary>
    ''' Source of checker, bar and off counts. DrawBar, DrawPoints and DrawRightSideBar draw nothing
    ''' while it is Nothing, and VideauMaximum falls back to 1024.
    ''' </summary>
    Private _boardManager As BoardManager
    ''' <summary>
    ''' Optional colour calibration. Every *RenderColor property falls back to a fixed default
    ''' colour when this is Nothing or when the matching colour was not calibrated.
    ''' </summary>
    Private _calibration As WarpCalibration
    ''' <summary>
    ''' Point drawn with an orange-red outline. The value 0 matches no point, because DrawPoint is
    ''' only called for points 1 to 24.
    ''' </summary>
    Private _highlightPoint As Integer = 0
    ''' <summary>
    ''' Player on move. It picks the dice colour and half, the direction of the point numbering, the
    ''' underlined name, which turn indicator is shown, who may lift checkers from the bar, and who
    ''' is recorded as offerer.
    ''' </summary>
    Private _currentPlayer As PlayerColor = PlayerColor.White
    ''' <summary>
    ''' Die faces 1 to 6, with 0 meaning the die is not shown. With both dice at 0, DrawDice draws
    ''' nothing and HitTestDice reports no hit.
    ''' </summary>
    Private _dice1Value As Integer = 0
    Private _dice2Value As Integer = 0
    ''' <summary>
    ''' While true, DrawSingleDice paints both dice gold with black pips instead of the checker
    ''' colour of their owner.
    ''' </summary>
    Private _openingRoll As Boolean = True
    ''' <summary>
    ''' Current cube value. AcceptDoublingProposal doubles it, and the proposed cube displays twice
    ''' this value while an offer is pending.
    ''' </summary>
    Private _cubeVal As Integer = 1
    Public Const ActiverAffichageCrawford As Boolean = True
    Private Const ActiverCrawfordZoneScore As Boolean = False
    Private _partieCrawford As Boolean = False
    ''' <summary>
    ''' Cube owner as a lower-case string: "center", "white" or "black". Every comparison in this
    ''' class uses these exact spellings.
    ''' </summary>
    Private _cubeOwnerField As String = "center"
    ''' <summary>
    ''' Whether the side cube is drawn and clickable. EnableDoublingCube and ShowDoublingCubeNeutral
    ''' set it; rejection, DisableDoublingCube and ResetDoublingCube clear it.
    ''' </summary>
    Private _doublingCubeVisible As Boolean = False
    ''' <summary>
    ''' True from an offer until it is accepted, rejected or cancelled. While it is set, the side
    ''' cube is hidden and clicks on the board only reach the two answer buttons.
    ''' </summary>
    Private _doublingCubeProposed As Boolean = False
    Private _currentPlayerCanDouble As Boolean = False
    ''' <summary>
    ''' Hit rectangles written during painting and read by the mouse handlers. The cube rectangle
    ''' comes from DrawSideCube or DrawCenterBarCube, the buttons from
    ''' DessinerVideauProposeSansPlaque, undo from DrawUndoButton and bear-off from
    ''' DrawRightSideBar, so hit tests follow the layout of the last paint.
    ''' </summary>
    Private _doublingCubeRect As Rectangle
    Private _proposedCubeRect As Rectangle
    Private _acceptButtonRect As Rectangle
    Private _rejectButtonRect As Rectangle
    Private _undoButtonRect As Rectangle
    Private _bearOffRect As Rectangle
    ''' <summary>
    ''' Player who made the latest offer. After acceptance it holds the taker instead, and
    ''' RejectDoublingProposal names the side opposite this value in its message.
    ''' </summary>
    Private _doublingOfferedBy As PlayerColor
    Private _cubeOfferedBy As PlayerColor
    ''' <summary>
    ''' Snapshot taken by ShowDoublingProposal before it changes anything. AnnulerPropositionVideau
    ''' restores it, so a cancelled offer leaves visibility and offerers as they were before.
    ''' </summary>
    Private _doublingCubeVisibleAvantProposition As Boolean
    Private _doublingOfferedByAvantProposition As PlayerColor
    Private _cubeOfferedByAvantProposition As PlayerColor
    ' --- ÉTAT DU GLISSÉ D'UNE DAME ---
    Private _dragSourcePoint As Integer = 0
    ''' <summary>
    ''' Press position. The drag threshold is measured from here, and in edition mode a press
    ''' released without moving takes its checker count from the height of this point.
    ''' </summary>
    Private _dragStartLocation As Point
    ''' <summary>
    ''' Pointer position during a drag. OnPaint centres the translucent ghost checker on it.
    ''' </summary>
    Private _dragCurrentLocation As Point
    ''' <summary>
    ''' Becomes true once the pointer has moved DragThreshold pixels from the press. Mouse up then
    ''' reports a move; while it is false, mouse up reports a click.
    ''' </summary>
    Private _isDragging As Boolean = False
    ''' <summary>
    ''' Compared as a squared distance: moving 4 px across and 5 px down gives 16 + 25 = 41, which
    ''' is at least 36, so the drag starts.
    ''' </summary>
    Private Const DragThreshold As Integer = 6 'px de déplacement avant validation
    Private Const AfficherTotalSurDerniereDame As Boolean = True
    Private Const ActiverDamesBarreContreVideau As Boolean = True
    ''' <summary>
    ''' Serves as a 20-pixel base in several places: the gap between the two dice, the bar checker
    ''' spacing via SD, the minimum arrow width, and the text padding in the banners.
    ''' </summary>
    Private Const EcartDamesBarreVideau As Integer = 20
    Private Const NombreMaxDamesSortiesAffichees As Integer = 7
    Private Const SeuilAffichageTotalSorties As Integer = 2
    Private Const ActiverVideauMaximum As Boolean = True

    Public Property OpeningRoll As Boolean
        Get
            Return _openingRoll
        End Get
        Set(value As Boolean)
            _openingRoll = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Raised on mouse up after a normal-mode drag. The source is a point or 25 for the bar, and
    ''' the target is 0 on the bear-off zone or the point 1 to 24 under the pointer; a drop anywhere
    ''' else raises nothing.
    ''' </summary>
    Public Event CheckerDragged(sender As Object, e As CheckerDraggedEventArgs)
    Public Property OffWhite As Integer ' Nombre de dames blanches hors du plateau (sorties)
    Public Property OffBlack As Integer ' Nombre de dames noires hors du plateau (sorties)
    Public Property WhiteName As String = "Blanc"
    Public Property BlackName As String = "Noir"
    ''' <summary>
    ''' Raised on mouse up when the pointer stayed within the drag threshold. It carries the pressed
    ''' point, or 25 when the press was on the bar.
    ''' </summary>
    Public Event PointClicked As EventHandler(Of PointClickedEventArgs)
    ''' <summary>
    ''' Raised on a left press inside the dice zone. This test comes before the bear-off and point
    ''' tests, so it takes priority.
    ''' </summary>
    Public Event DiceClicked As EventHandler
    Public Property ScoreBlack As Integer = 0
    Public Property ScoreWhite As Integer = 0
    ''' <summary>
    ''' Drawn as the number in the indicator box between the two score boxes.
    ''' </summary>
    Public Property MatchLength As Integer = 0
    ' Active le mode inspection : les clics sont ignorés
    Public Property InspectionMode As Boolean

    ' --- ÉVÉNEMENTS, ÉTAT ET PROPRIÉTÉS DU MODE ÉDITION ---
    Public Event EditionClic(sender As Object, e As EditionClicEventArgs)
    ''' <summary>
    ''' Edition counterpart of CheckerDragged. The source is a point or the bar (25); the target is
    ''' a point, the bar (25) or the bear-off zone (0), and never the source itself.
    ''' </summary>
    Public Event EditionDeplacer(sender As Object, e As CheckerDraggedEventArgs)
    ' Fraction de la hauteur d'une dame, depuis la base du point, où un clic vide la pile.
    Private Const FractionBaseEffacement As Double = 0.3
    Private _modeEdition As Boolean
    ''' <summary>
    ''' Switching the mode in either direction drops any pending press or drag, so a gesture started
    ''' in one mode never completes in the other.
    ''' </summary>
    Public Property ModeEdition As Boolean
        Get
            Return _modeEdition
        End Get
        Set(value As Boolean)
            _modeEdition = value
            _dragSourcePoint = 0
            _isDragging = False
            Invalidate()
        End Set
    End Property
    Public Property NomEditionBlanc As String = "Blanc"
    Public Property NomEditionNoir As String = "Noir"
    Public Property CouleurEdition As PlayerColor = PlayerColor.White
    ''' <summary>
    ''' When true, the undo button and the dice caption are hidden, cube clicks are handled only
    ''' while an offer is shown, and the turn indicator is drawn whatever the dice show.
    ''' </summary>
    Public Property ModeAutomatique As Boolean

    'Sens d'affichage du plateau : quand vrai, le lecteur est placé devant la face
    'opposée (noire en bas, blanche en haut), ce qui revient à faire pivoter le
    'plateau de 180° sans toucher au reste du dessin.
    Private _affichageInverse As Boolean = False
    Public Property AffichageInverse As Boolean
        Get
            Return _affichageInverse
        End Get
        Set(value As Boolean)
            ' Repaints only on an actual change. Every geometry helper reads the flag through
            ' PointVisuel or YMiroir.
            If _affichageInverse <> value Then
                _affichageInverse = value
                Invalidate()
            End If
        End Set
    End Property

    'Position visuelle d'un point : sous l'affichage inversé, le point n prend la place du point 25 - n.
    Private Function PointVisuel(pointNo As Integer) As Integer
        ' Point hors plateau : toujours son numéro
        If Not _affichageInverse OrElse pointNo < 1 OrElse pointNo > 24 Then Return pointNo
        ' Example: when inverted, point 1 takes the place of 24 and point 13 the place of 12.
        ' Applying the mapping twice returns the original number.
        Return 25 - pointNo
    End Function
    'Miroir vertical d'une ordonnée, quand l'affichage est inversé
    Private Function YMiroir(y As Integer, hauteur As Integer) As Integer
        If Not _affichageInverse Then Return y
        ' Example: on a 900-pixel panel, a 50-pixel item at y = 10 moves to y = 840. Its bottom
        ' edge then lies as far from the bottom as its top edge was from the top.
        Return ClientSize.Height - y - hauteur
    End Function

    Private Const ActiverVideauCoteFleche24 As Boolean = True
    Private Const ActiverVideauCoteDuPreneur As Boolean = True
    Private Const ProposerVideauMoitieDroite As Boolean = True
    Private Const ActiverVideauProposeSansPlaque As Boolean = True
    Private Const FacteurTailleVideauPropose As Single = 1.8F
    Private Const ActiverVideauNeutreBandeDroite As Boolean = True
    Private Const ActiverMasquerVideauPendantProposition As Boolean = True

    ' Place ("haut" ou "bas") du videau possédé et le propriétaire pour lequel elle vaut.
    Private _placeVideauPossede As String = Nothing
    Private _placeVideauPossedePour As String = Nothing

    Public Event UndoRequested As EventHandler
    Public Event BearOffRequested As EventHandler
    Public Event RevalidationRequested As EventHandler 'Correction : clic = revalider
    Public Event DoublingAccepted(sender As Object, newValue As Integer)
    Public Event DoublingRejected(sender As Object)
    Public Event DoublingOffered(sender As Object)
    ''' <summary>
    ''' Only HasValue is read here: any value makes DrawTurnIndicators show the indicator.
    ''' </summary>
    Public Property CurrentTurn As PlayerColor? = Nothing
    ''' <summary>
    ''' When this photo has an image, OnPaint draws the photo instead of the bar, points, starting
    ''' dice, dice and drag ghost.
    ''' </summary>
    Private _photoPlateau As PhotoPlateauLive = Nothing

    ' Taille de référence du plateau, pour la mise à l'échelle du dessin.
    Private Const RefWidth As Single = 1400.0F
    Private Const RefHeight As Single = 900.0F

    Private Const ActiverIndicateursProportionnels As Boolean = True
    Private Const ActiverMasquerRetourArriereAuto As Boolean = True

    Private Const AgrandissementVideauBandeDroite As Integer = 10
    Private Const CoteVideauBandeDroiteAvant As Integer = 52

    Private Const ActiverRenduDamesContraste As Boolean = True

    ' Écart de luminance minimal entre les deux couleurs de dames calibrées, et
    ' luminances imposées aux dames affichées quand elles sont trop proches.
    Private Const EcartLuminanceMinDamesAffichees As Double = 120.0
    Private Const LuminanceFonceeAffichee As Double = 40.0
    Private Const LuminanceClaireAffichee As Double = 230.0
    Private Const SaturationMaxFonceeGrise As Double = 0.25

    ''' <summary>
    ''' Like most setters in this class, it stores the value and calls Invalidate, so the board
    ''' repaints on the next paint message.
    ''' </summary>
    Public Property Dice1Value As Integer
        Get
            Return _dice1Value
        End Get
        Set(value As Integer)
            _dice1Value = value
            Invalidate()
        End Set
    End Property

    Public Property Dice2Value As Integer
        Get
            Return _dice2Value
        End Get
        Set(value As Integer)
            _dice2Value = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Sets the value directly, without the doubling logic. VideauMaximumAtteint and the proposed
    ''' cube both read the value set here.
    ''' </summary>
    Public Property CubeValue As Integer
        Get
            Return _cubeVal
        End Get
        Set(value As Integer)
            _cubeVal = value
            Invalidate()
        End Set
    End Property

    Public Property PartieCrawford As Boolean
        Get
            Return _partieCrawford
        End Get
        Set(value As Boolean)
            If _partieCrawford <> value Then
                _partieCrawford = value
                Invalidate()
            End If
        End Set
    End Property

    ' Vrai si le videau, au centre, doit afficher « CR » (partie Crawford).
    Private Function VideauEnCrawford() As Boolean
        ' Example: in a Crawford game with the owner "white", this returns False and the cube
        ' shows its number. With the owner "center" or empty, it returns True and the cube shows
        ' CR.
        Return _partieCrawford AndAlso (String.IsNullOrEmpty(_cubeOwnerField) OrElse _cubeOwnerField = "center")
    End Function

    Public Property CubeOwner As String
        Get
            Return _cubeOwnerField
        End Get
        Set(value As String)
            ' Lower-cased so that the exact-case comparisons with "white", "black" and "center"
            ' elsewhere match whatever case the caller used.
            _cubeOwnerField = If(String.IsNullOrEmpty(value), "center", value.ToLowerInvariant())
            Invalidate()
        End Set
    End Property

    Public Property PhotoPlateau As PhotoPlateauLive
        Get
            Return _photoPlateau
        End Get
        Set(value As PhotoPlateauLive)
            ' Assigning the same instance again returns here, before the old image could be
            ' disposed.
            If ReferenceEquals(_photoPlateau, value) Then Exit Property
            Dim ancienne = _photoPlateau
            _photoPlateau = value
            ' The panel takes ownership of the previous photo's image and disposes it when the
            ' photo is replaced. The image is kept when the new photo holds the very same Image
            ' object, which is still in use.
            If ancienne?.Image IsNot Nothing AndAlso
               (value Is Nothing OrElse Not ReferenceEquals(ancienne.Image, value.Image)) Then
                ancienne.Image.Dispose()
            End If
            Invalidate()
        End Set
    End Property

    Public Property BoardManager As BoardManager
        Get
            Return _boardManager
        End Get
        Set(value As BoardManager)
            _boardManager = value
            Invalidate()
        End Set
    End Property
    Public Property Calibration As WarpCalibration
        Get
            Return _calibration
        End Get
        Set(value As WarpCalibration)
            _calibration = value
            ' Si la couleur des bords a été calibrée, on met à jour la couleur de fond du panneau
            ' pour qu'elle corresponde à la couleur de la bordure du plateau, afin que les bordures se confondent avec le fond.
            If _calibration IsNot Nothing AndAlso _calibration.IsCalibratedBordure Then
                BackColor = _calibration.BordureColor
            End If
            Invalidate()
        End Set
    End Property

    ' Couleur réellement dessinée pour les flèches des points : la couleur
    ' calibrée si elle existe, sinon une couleur par défaut.
    Private ReadOnly Property FlecheClaireRenderColor As Color
        Get
            ' Point arrow colours: light for odd and dark for even visual positions, as chosen in
            ' DrawPointTriangle.
            If _calibration IsNot Nothing AndAlso _calibration.IsCalibratedFlecheClaire Then
                Return _calibration.FlecheClaireColor
            End If
            Return Color.Wheat
        End Get
    End Property
    Private ReadOnly Property FlecheSombreRenderColor As Color
        Get
            If _calibration IsNot Nothing AndAlso _calibration.IsCalibratedFlecheSombre Then
                Return _calibration.FlecheSombreColor
            End If
            Return Color.Sienna
        End Get
    End Property

    ' Couleur du fond du plateau.
    Private ReadOnly Property FondRenderColor As Color
        Get
            If _calibration IsNot Nothing AndAlso _calibration.IsCalibratedFond Then
                Return _calibration.FondColor
            End If
            Return Color.Peru
        End Get
    End Property

    ' Couleur du tour du plateau.
    Private ReadOnly Property BordureRenderColor As Color
        Get
            If _calibration IsNot Nothing AndAlso _calibration.IsCalibratedBordure Then
                Return _calibration.BordureColor
            End If
            Return Color.SaddleBrown
        End Get
    End Property

    ' Facteur d'échelle du dessin par rapport à la taille de référence (au moins 0,4).
    Private ReadOnly Property BoardScale As Single
        Get
            ' Example: a 700 × 450 panel gives 0.5 and 0.5, so the scale is 0.5. A 2800 × 900
            ' panel gives min(2, 1) = 1, so the smaller ratio keeps the whole board inside. Tiny
            ' panels stop at the 0.4 floor, and an empty client area returns 1.
            If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Return 1.0F
            Dim echelleW = ClientSize.Width / RefWidth
            Dim echelleH = ClientSize.Height / RefHeight
            Return System.Math.Max(0.4F, System.Math.Min(echelleW, echelleH))
        End Get
    End Property

    ' Taille de police mise à l'échelle, au moins 6 points.
    Private Function SF(basePoints As Single) As Single
        ' Example: SF(18) at scale 0.5 gives 9 points. At the 0.4 floor, SF(10) gives 4, which is
        ' raised to 6.
        Return System.Math.Max(6.0F, basePoints * BoardScale)
    End Function

    ' Dimension mise à l'échelle, bornée par le bas.
    Private Function SD(baseValue As Integer, Optional minValue As Integer = 1) As Integer
        ' CInt rounds to the nearest integer. SD(80, 30) is 80 at scale 1, 40 at 0.5 and 32 at the
        ' 0.4 floor; SD(48, 24) at 0.4 gives max(24, 19) = 24, so the minimum takes over.
        Return System.Math.Max(minValue, CInt(baseValue * BoardScale))
    End Function

    ' Taille mise à l'échelle d'un indicateur.
    Private Function DimIndicateur(baseValue As Integer, minValue As Integer) As Integer
        ' Same result as SD. All indicator sizes go through here.
        Dim dim1 As Integer = SD(baseValue, minValue)
        Return dim1
    End Function

    ' Largeur de trait mise à l'échelle, bornée par le bas.
    Private Function TraitEchelle(baseValue As Single, minValue As Single) As Single
        ' Pen widths stay fractional, unlike SD. For example, TraitEchelle(2.5, 1.5) at scale 0.5
        ' gives 1.5.
        Dim trait As Single = System.Math.Max(minValue, baseValue * BoardScale)
        Return trait
    End Function

    ' Couleurs des dames affichées : couleurs calibrées (éventuellement
    ' contrastées, cf. CouleurDameAffichee) ou couleurs par défaut.
    Public ReadOnly Property WhiteCheckerRenderColor As Color
        Get
            ' The calibrated colour goes through CouleurDameAffichee, which may brighten it when
            ' the two calibrated checker colours are too close in luminance.
            If _calibration IsNot Nothing AndAlso _calibration.Checker.IsCalibratedPlayer1 Then
                Return CouleurDameAffichee(_calibration.Checker.Player1Color, True)
            End If
            Return Color.Gainsboro
        End Get
    End Property
    Public ReadOnly Property BlackCheckerRenderColor As Color
        Get
            If _calibration IsNot Nothing AndAlso _calibration.Checker.IsCalibratedPlayer2 Then
                ' The dark counterpart: CouleurDameAffichee may darken this colour under the same
                ' conditions.
                Return CouleurDameAffichee(_calibration.Checker.Player2Color, False)
            End If
            Return Color.DimGray
        End Get
    End Property

    ' Luminance perceptive (ITU-R BT.601)
    Private Shared Function LuminanceCouleur(c As Color) As Double
        ' The weights add up to 1, so a grey (v, v, v) has luminance v. White gives 255 and black
        ' gives 0.
        Return 0.299 * c.R + 0.587 * c.G + 0.114 * c.B
    End Function

    ' Change la luminance d'une couleur en conservant sa teinte.
    Private Shared Function CouleurALuminance(c As Color, luminanceVoulue As Double) As Color
        ' Multiplies all three channels by the same factor, which keeps their ratios. Channels
        ' that would exceed 255 are clipped: (200, 50, 50), with luminance about 94.9, asked for
        ' 230 becomes (255, 121, 121), whose luminance is only about 161.
        Dim luminanceCourante = LuminanceCouleur(c)
        ' Black has no channel ratio to keep, so it becomes a grey at the requested level, clamped
        ' to 0–255.
        If luminanceCourante <= 0 Then
            Dim gris = CInt(System.Math.Max(0, System.Math.Min(255, luminanceVoulue)))
            Return Color.FromArgb(CInt(c.A), gris, gris, gris)
        End If
        ' Example: (100, 100, 100) has luminance 100. Asking for 230 gives the factor 2.3 and the
        ' result (230, 230, 230).
        Dim facteur = luminanceVoulue / luminanceCourante
        Dim borner = Function(x As Double) CInt(System.Math.Max(0, System.Math.Min(255, Math.Round(x))))
        Return Color.FromArgb(CInt(c.A), borner(c.R * facteur), borner(c.G * facteur), borner(c.B * facteur))
    End Function

    ' Couleur réellement peinte pour les dames : si les deux couleurs calibrées sont
    ' trop proches en luminance et la couleur foncée peu saturée, on éclaircit les
    ' dames claires et on assombrit les dames foncées.
    Private Function CouleurDameAffichee(etalonnee As Color, claire As Boolean) As Color
        ' The colour is changed only when all of these hold: both checker colours are calibrated,
        ' their luminances differ by less than 120, and the dark colour is greyish with saturation
        ' under 0.25. In every other case the calibrated colour is returned unchanged.
        If _calibration Is Nothing OrElse
           Not _calibration.Checker.IsCalibratedPlayer1 OrElse
           Not _calibration.Checker.IsCalibratedPlayer2 Then Return etalonnee
        Dim luminanceBlanc = LuminanceCouleur(_calibration.Checker.Player1Color)
        Dim luminanceNoir = LuminanceCouleur(_calibration.Checker.Player2Color)
        ' Example: light (190, 190, 180) has luminance about 189 and dark (110, 105, 100) about
        ' 106. The gap of 83 is below 120, so the saturation test below decides.
        If System.Math.Abs(luminanceBlanc - luminanceNoir) >= EcartLuminanceMinDamesAffichees Then Return etalonnee
        Dim couleurNoire = _calibration.Checker.Player2Color
        Dim maxC As Integer = System.Math.Max(couleurNoire.R, System.Math.Max(couleurNoire.G, couleurNoire.B))
        Dim minC As Integer = System.Math.Min(couleurNoire.R, System.Math.Min(couleurNoire.G, couleurNoire.B))
        ' Saturation of the dark colour as (max − min) / max, with 0 for black. (110, 105, 100)
        ' gives about 0.09, so the change goes ahead; (120, 60, 60) gives 0.5, so the colours stay
        ' as calibrated.
        Dim saturation = If(maxC = 0, 0.0, (maxC - minC) / maxC)
        If saturation >= SaturationMaxFonceeGrise Then Return etalonnee
        Dim luminanceCourante = LuminanceCouleur(etalonnee)
        ' Colours only move toward their target. A light colour already at 230 or above, or a dark
        ' one already at 40 or below, is returned as is.
        If claire AndAlso luminanceCourante < LuminanceClaireAffichee Then
            Return CouleurALuminance(etalonnee, LuminanceClaireAffichee)
        ElseIf Not claire AndAlso luminanceCourante > LuminanceFonceeAffichee Then
            Return CouleurALuminance(etalonnee, LuminanceFonceeAffichee)
        End If
        Return etalonnee
    End Function

    ' Point surligné.
    Public Property HighlightPoint As Integer
        Get
            Return _highlightPoint
        End Get
        Set(value As Integer)
            ' Any number outside 1 to 24, including 0, highlights nothing.
            _highlightPoint = value
            Invalidate()
        End Set
    End Property

    ' Points en erreur au départ (numéro de point, code) : voile orange, rouge si le bit 1 est levé.
    Private _pointsErreurDepart As Dictionary(Of Integer, Integer) = Nothing
    Public Property PointsErreurDepart As Dictionary(Of Integer, Integer)
        Get
            Return _pointsErreurDepart
        End Get
        Set(value As Dictionary(Of Integer, Integer))
            _pointsErreurDepart = value
            Invalidate()
        End Set
    End Property

    ' Place du videau en erreur au départ ("black", "white" ou autre pour le centre).
    Private _videauErreurDepart As String = Nothing
    Public Property VideauErreurDepart As String
        Get
            Return _videauErreurDepart
        End Get
        Set(value As String)
            ' Any non-empty value makes DrawRightSideBar draw the red dashed "?" square. "black"
            ' or "white" chooses the top or bottom slot; anything else uses the middle slot.
            _videauErreurDepart = value
            Invalidate()
        End Set
    End Property

    ' Marque d'un dé de départ à dessiner sur un point.
    Public Structure MarqueDeDepart
        Public Point As Integer
        Public FractionVersCroissant As Double ' 0 au bord côté décroissant, 1 au bord côté croissant
        Public DamesDepuisBord As Double ' profondeur, en hauteurs de dame, depuis le bord du plateau
        Public Valeur As Integer ' valeur du dé (1 à 6)
    End Structure

    Private _desDepart As List(Of MarqueDeDepart) = Nothing
    ''' <summary>
    ''' Dés de départ à marquer sur le plateau.
    ''' </summary>
    Public Property DesDepart As List(Of MarqueDeDepart)
        Get
            Return _desDepart
        End Get
        Set(value As List(Of MarqueDeDepart))
            ' The list is read on every paint. Entries whose point lies outside 1–24 are skipped.
            _desDepart = value
            Invalidate()
        End Set
    End Property

    ' Quand vrai, un clic sur le plateau demande une revérification de la position.
    Private _revalidationSurClic As Boolean = False
    Public Property RevalidationSurClic As Boolean
        Get
            Return _revalidationSurClic
        End Get
        Set(value As Boolean)
            ' While true, OnMouseDown turns every left click into RevalidationRequested and
            ' ignores all other board input. The cursor changes only when the value actually
            ' changes.
            If _revalidationSurClic <> value Then
                _revalidationSurClic = value
                ' Le curseur indique au joueur qu'un clic relance la vérification.
                Cursor = If(value, Cursors.Hand, Cursors.Default)
            End If
        End Set
    End Property
    Public Property ActivePlayer As PlayerColor
        Get
            Return _currentPlayer
        End Get
        Set(value As PlayerColor)
            _currentPlayer = value
            Invalidate()
        End Set
    End Property

    ' Joueur dont les dés sont affichés ; Aucun : le joueur au trait.
    Public Property DiceOwner As PlayerColor = PlayerColor.Aucun

    ' Affiche les boutons « Prend » / « Passe » sous le videau proposé.
    Public Property AfficherBoutonsReponseVideau As Boolean = True

    ''' <summary>
    ''' A non-empty value blocks the board: OnPaint covers it with DrawWarningOverlay, and
    ''' OnMouseDown only raises RevalidationRequested.
    ''' </summary>
    Private _warningMessage As String = Nothing
    ''' <summary>
    ''' Painted as a band at the top of the board. It does not change mouse handling.
    ''' </summary>
    Private _alerteJeu As String = Nothing
    ''' <summary>
    ''' Drawn last in OnPaint, so this band covers the edition band when both are shown.
    ''' </summary>
    Private _bandeauCorrectionCoup As String = Nothing

    ''' <summary>Vrai si une proposition de videau est en cours d'affichage.</summary>
    Public ReadOnly Property DoublingCubeProposed As Boolean
        Get
            Return _doublingCubeProposed
        End Get
    End Property

    Public Property CanDouble As Boolean
        Get
            Return _currentPlayerCanDouble
        End Get
        Set(value As Boolean)
            ' Read by both the click path and TriggerDoublingProposal before an offer starts. A
            ' rejected offer clears it.
            _currentPlayerCanDouble = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Videau maximum autorisé, lu depuis le boardManager (1024 sans boardManager).</summary>
    Public ReadOnly Property VideauMaximum As Integer
        Get
            If _boardManager Is Nothing Then Return 1024
            ' A maximum of 0 or below means a game without a cube (see JeuSansVideau).
            Return _boardManager.CubeMaximum
        End Get
    End Property

    ''' <summary>Vrai si la partie se joue sans videau (maximum à 0).</summary>
    Private Function JeuSansVideau() As Boolean
        ' With no cube, DrawRightSideBar skips the side cube, and VideauMaximumAtteint returns
        ' True, so no offer can start.
        Return VideauMaximum <= 0
    End Function

    ''' <summary>Vrai si le prochain doublement dépasserait le videau maximum.</summary>
    Private Function VideauMaximumAtteint() As Boolean
        Dim maximum = VideauMaximum
        ' Example: with a maximum of 64, a cube at 32 can still be doubled, because 64 is not
        ' above 64. A cube at 64 cannot, because 128 > 64.
        Return maximum <= 0 OrElse _cubeVal * 2 > maximum
    End Function

    Public Sub New()
        ' Optimised double buffering with all painting done in WM_PAINT avoids a separate
        ' background erase, so the frequent full repaints do not flicker.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.AllPaintingInWmPaint, True)
        DoubleBuffered = True
        ' Redessine entièrement au redimensionnement : le rendu est à l'échelle.
        ResizeRedraw = True
        ' Starting border colour. The Calibration setter replaces it when a border colour has been
        ' calibrated.
        BackColor = Color.SaddleBrown
        TabStop = True
        Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Message d'avertissement bloquant : tant qu'il est présent, il couvre tout le
    ''' plateau, et un clic demande une revérification de la position.
    ''' </summary>
    Public Property WarningMessage As String
        Get
            Return _warningMessage
        End Get
        Set(value As String)
            _warningMessage = value
            Invalidate()
        End Set
    End Property

    ' Alerte non bloquante, affichée en bandeau en haut du plateau.
    Public Property AlerteJeu As String
        Get
            Return _alerteJeu
        End Get
        Set(value As String)
            _alerteJeu = value
            Invalidate()
        End Set
    End Property
    Private Const AfficherBandeauEdition As Boolean = True

    Private Const ActiverDesHorsLogo As Boolean = False
    Private Const MargeDesLogo As Integer = 8
    Private Sub DrawAlerteJeu(g As Graphics)
        If String.IsNullOrEmpty(_alerteJeu) Then Exit Sub

        ' Alerte non bloquante en bandeau en haut du plateau.
        Dim largeur = Math.Max(1, ClientSize.Width - 60)
        Using font1 = New Font("Segoe UI", SF(18), FontStyle.Bold)
            Dim dimension = g.MeasureString(_alerteJeu, font1, largeur)
            ' Band height is the larger of SD(90, 50) and the wrapped text height plus SD(30, 16).
            ' At scale 1, a 32-pixel line gives max(90, 62) = 90, so short messages get a
            ' fixed-height band.
            Dim hauteur = Math.Max(SD(90, 50), CInt(Math.Ceiling(dimension.Height)) + SD(30, 16))
            ' SD(20, 10) insets the band on the left, top and right. At scale 1 it spans x = 20 to
            ' width − 20 and starts at y = 20.
            Dim cadre1 = New Rectangle(SD(EcartDamesBarreVideau, AgrandissementVideauBandeDroite), SD(EcartDamesBarreVideau, AgrandissementVideauBandeDroite), ClientSize.Width - 2 * SD(EcartDamesBarreVideau, AgrandissementVideauBandeDroite), hauteur)
            Using brush1 = New SolidBrush(Color.FromArgb(240, 255, 140, 0))
                g.FillRectangle(brush1, cadre1)
            End Using
            Using pen = New Pen(Color.White, SD(4, 2))
                g.DrawRectangle(pen, cadre1)
            End Using
            Using format1 = New StringFormat With {.Alignment = StringAlignment.Center,
                                                 .LineAlignment = StringAlignment.Center}
                ' The text rectangle is 40 pixels narrower than the band and starts 20 pixels in,
                ' which leaves side padding for the centred text.
                g.DrawString(_alerteJeu, font1, Brushes.Black, New RectangleF(cadre1.X + EcartDamesBarreVideau, cadre1.Y, cadre1.Width - 40.0F, cadre1.Height), format1)
            End Using
        End Using
    End Sub

    Private Sub DrawWarningOverlay(g As Graphics)
        If String.IsNullOrEmpty(_warningMessage) Then Exit Sub

        ' A translucent black veil covers the whole panel first, so the red band stands out and
        ' the board stays faintly visible.
        Dim zone = New Rectangle(0, 0, ClientSize.Width, ClientSize.Height)

        Using brush1 = New SolidBrush(Color.FromArgb(200, 0, 0, 0))
            g.FillRectangle(brush1, zone)
        End Using

        Dim hauteurCadreMin = SD(160, 90)
        Dim hauteurCadreMax = ClientSize.Height - SD(40, EcartDamesBarreVideau)
        Dim largeur = ClientSize.Width - 40
        Using font1 = New Font("Segoe UI", SF(16), FontStyle.Bold)
            Dim dimension = g.MeasureString(_warningMessage, font1, Math.Max(1, largeur))
            ' Band height is the measured text plus SD(80, 50), at least SD(160, 90) and at most
            ' the panel height minus SD(40, 20). Example at scale 1 on 900 pixels: a 60-pixel text
            ' gives max(160, 140) = 160.
            Dim hauteur = Math.Min(hauteurCadreMax, Math.Max(hauteurCadreMin, CInt(dimension.Height) + SD(80, 50)))
            Dim y = (ClientSize.Height - hauteur) \ 2
            Dim rect = New Rectangle(0, y, ClientSize.Width, hauteur)

            Using brush1 = New SolidBrush(Color.FromArgb(235, 178, 34, 34))
                g.FillRectangle(brush1, rect)
            End Using
            Using pen = New Pen(Color.White, Math.Max(1.5F, SF(3)))
                g.DrawRectangle(pen, rect)
            End Using

            Using format1 = New StringFormat With {.Alignment = StringAlignment.Center,
                                                 .LineAlignment = StringAlignment.Center}
                g.DrawString(_warningMessage, font1, Brushes.White,
                             New RectangleF(rect.X + EcartDamesBarreVideau, rect.Y + AgrandissementVideauBandeDroite, rect.Width - 40.0F, rect.Height - 34.0F), format1)
            End Using

            Using font2 = New Font("Segoe UI", SF(11), FontStyle.Italic)
                ' Far alignment puts the hint at the bottom of the band, below the centred main
                ' message.
                Dim format2 = New StringFormat With {.Alignment = StringAlignment.Center,
                                                 .LineAlignment = StringAlignment.Far}
                g.DrawString("Cliquez sur le plateau une fois corrigé, pour revérifier",
                             font2, Brushes.White,
                             New RectangleF(rect.X + EcartDamesBarreVideau, rect.Y + AgrandissementVideauBandeDroite, rect.Width - 40.0F, rect.Height - 16.0F),
                             format2)
            End Using
        End Using
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' Clearing with the border colour makes every area left unpainted by later steps look like
        ' part of the frame.
        g.Clear(BordureRenderColor)

        ' Order matters because each step paints over the earlier ones. The board comes first,
        ' then checkers and the drag ghost, then the side band, dice, cube offer and indicators;
        ' the warning overlay and the banners come last so they cover everything else.
        DrawFrame(g)
        DrawBoardBackground(g)
        DrawScorePanel(g)

        Dim photoAffichee = _photoPlateau IsNot Nothing AndAlso _photoPlateau.Image IsNot Nothing
        ' A photo replaces the drawn bar, points and starting dice. Further down, the dice and the
        ' drag ghost are skipped as well.
        If photoAffichee Then
            DrawPhotoPlateau(g)
        Else
            DrawBar(g)
            DrawPoints(g)
            DrawDesDepart(g)
        End If

        'Dessin du fantôme pendant qu'une dame est glissée
        If Not photoAffichee AndAlso _isDragging AndAlso _dragSourcePoint > 0 Then
            Dim couleurDuFantome As Boolean
            Dim diametreDuFantome As Integer
            ' Source 25 is the bar. The ghost takes the colour being edited in edition mode,
            ' otherwise the colour of the player on move, and is sized to the bar width minus 4.
            If _dragSourcePoint = 25 Then
                couleurDuFantome = If(_modeEdition,
                                      CouleurEdition = PlayerColor.White,
                                      _currentPlayer = PlayerColor.White)
                diametreDuFantome = GetBarRect().Width - 4
            Else
                ' On a point, the ghost is white when the point holds any white checker, and black
                ' otherwise.
                couleurDuFantome = _boardManager.GetPointCounts(_dragSourcePoint).WhiteCount > 0
                diametreDuFantome = GetPointRect(_dragSourcePoint).Width - 4 ' Taille réduite pour laisser voir un bord
            End If

            ' The square is centred on the pointer. Integer halving places odd diameters one pixel
            ' toward the top-left.
            Dim rectDuFantome = New Rectangle(_dragCurrentLocation.X - diametreDuFantome \ 2,
                                              _dragCurrentLocation.Y - diametreDuFantome \ 2,
                                              diametreDuFantome,
                                              diametreDuFantome)

            ' Alpha 190 keeps the ghost translucent, so the board under it stays visible.
            FillChecker3D(g, rectDuFantome,
                          Color.FromArgb(190, If(couleurDuFantome, WhiteCheckerRenderColor, BlackCheckerRenderColor)),
                          BordureRenderColor)
        End If

        DrawRightSideBar(g)
        If Not photoAffichee Then DrawDice(g)
        DrawDoublingCube(g)
        DrawTurnIndicators(g)
        DrawPlayerNames(g)
        DrawUndoButton(g)
        DrawWarningOverlay(g)
        DrawAlerteJeu(g)

        ' The edition band is drawn after the warning and the alert, so it sits on top of them.
        If _modeEdition Then DrawBandeauEdition(g)
        If Not String.IsNullOrEmpty(_bandeauCorrectionCoup) Then DrawBandeauCorrectionCoup(g)

    End Sub

    ' Justification courte de la correction du coup, affichée en bandeau en haut du plateau.
    Public Property BandeauCorrectionCoup As String
        Get
            Return _bandeauCorrectionCoup
        End Get
        Set(value As String)
            _bandeauCorrectionCoup = value
            Invalidate()
        End Set
    End Property

    Private Const ActiverLogosPlateau As Boolean = True
    ''' <summary>
    ''' Semicolon-separated resource names. ImagesLogos splits and trims them, and
    ''' DessinerGroupeLogos lays the images found side by side.
    ''' </summary>
    Private Const NomRessourceLogoGauche As String = "greatvibes_C;greatvibes_H"
    Private Const NomRessourceLogoDroite As String = "greatvibes_C;greatvibes_H"
    Private Const FractionHauteurLogo As Single = 0.13F ' Hauteur maximale d'un logo, en part de la hauteur d'une moitié du plateau.
    Private Const FractionLargeurLogo As Single = 0.26F ' Largeur maximale d'un logo, en part de la largeur d'une moitié du plateau.
    Private Const FractionEcartLettres As Single = 0.05F ' Écart entre deux logos, en part de leur hauteur.
    Private Const OpaciteLogo As Single = 1.0F
    Private Const EcartMinimalCouleurNomCadre As Double = 120.0
    Private Const EpaisseurAnneauIndicateurBase As Single = 6.0F
    ''' <summary>
    ''' Shared by all panels and keyed without regard to case. A name that could not be found is
    ''' stored as Nothing, so the search is not repeated on every paint.
    ''' </summary>
    Private Shared ReadOnly _imagesLogos As Dictionary(Of String, Image) = New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Image d'un logo : ressource du projet, ressource incorporée (PNG),
    ''' ressource de frmMatch, puis fichier PNG à côté de l'exécutable (dossiers
    ''' « Resources » ou « Logos » compris) ; Nothing si introuvable.</summary>
    Private Shared Function ImageRessourceLogo(nom As String) As Image
        ' An exception anywhere in the cascade makes the lookup return Nothing. The inner Try
        ' blocks keep one failing source from preventing the later ones from being tried.
        Try
            Dim resourceManager = My.Resources.ResourceManager
            ' Ressource du projet, d'abord avec la casse exacte.
            Dim bocal = resourceManager.GetObject(nom, My.Resources.Culture)
            If bocal Is Nothing Then
                ' The retry switches the shared ResourceManager to case-insensitive lookup, and
                ' the setting stays in place for later calls.
                resourceManager.IgnoreCase = True
                bocal = resourceManager.GetObject(nom, My.Resources.Culture)
            End If
            ' La ressource peut être une image ou un tableau d'octets.
            Dim logo As Image = TryCast(bocal, Image)
            Dim bytes As Byte() = TryCast(bocal, Byte())
            ' A byte array is decoded and then copied into a new Bitmap. GDI+ needs the source
            ' stream to stay open for the life of an image read from it, and the copy lets the
            ' MemoryStream close.
            If logo Is Nothing AndAlso bytes IsNot Nothing Then
                Using origine As New IO.MemoryStream(bytes)
                    Using source = Image.FromStream(origine)
                        logo = New Bitmap(source)
                    End Using
                End Using
            End If
            ' Ressource incorporée à l'assembly.
            If logo Is Nothing Then
                Try
                    Dim assembly = GetType(BoardPanel).Assembly
                    Dim nomsRessources = assembly.GetManifestResourceNames()
                    For Each nomRessource In nomsRessources
                        ' Accepts a manifest name ending in ".<nom>.png" (with any namespace or
                        ' folder prefix) or equal to "<nom>.png". The first match wins.
                        If nomRessource.EndsWith("." & nom & ".png", StringComparison.OrdinalIgnoreCase) OrElse
                           nomRessource.Equals(nom & ".png", StringComparison.OrdinalIgnoreCase) Then
                            Using flux = assembly.GetManifestResourceStream(nomRessource)
                                If flux Is Nothing Then Continue For
                                Using source = Image.FromStream(flux)
                                    logo = New Bitmap(source)
                                End Using
                                Exit For
                            End Using
                        End If
                    Next nomRessource
                Catch ex As Exception
                End Try
            End If
            ' Ressource de la fenêtre de match.
            If logo Is Nothing Then
                Try
                    ' The ComponentResourceManager of frmMatch looks the name up among that form's
                    ' resources. A non-image result gives Nothing through TryCast.
                    logo = TryCast(New System.ComponentModel.ComponentResourceManager(GetType(frmMatch)).GetObject(nom), Image)
                Catch ex As Exception
                End Try
            End If
            ' Fichier PNG à côté de l'exécutable.
            If logo Is Nothing Then
                For Each sousDossier In {"", "Resources", "Logos"}
                    ' Looks in the executable folder itself, then in its Resources and Logos
                    ' subfolders. Image.FromFile locks the file, so copying into a new Bitmap
                    ' releases the file when the Using ends.
                    Dim chemin = IO.Path.Combine(AppContext.BaseDirectory, sousDossier, nom & ".png")
                    If IO.File.Exists(chemin) Then
                        Using source = Image.FromFile(chemin)
                            logo = New Bitmap(source)
                        End Using
                        Exit For
                    End If
                Next sousDossier
            End If
            Return logo
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Images des logos d'une liste « nom1;nom2 », mises en cache ;
    ''' les images introuvables sont ignorées.</summary>
    Private Shared Function ImagesLogos(liste As String) As List(Of Image)
        Dim images = New List(Of Image)()
        ' Empty names from doubled or trailing semicolons are skipped. Cached images with zero
        ' width or height are left out of the returned list.
        If String.IsNullOrWhiteSpace(liste) Then Return images
        For Each nom In liste.Split(";"c)
            nom = nom.Trim()
            If nom.Length = 0 Then Continue For
            Dim image As Image = Nothing
            If Not _imagesLogos.TryGetValue(nom, image) Then
                image = ImageRessourceLogo(nom)
                _imagesLogos(nom) = image
            End If
            If image IsNot Nothing AndAlso image.Width > 0 AndAlso image.Height > 0 Then
                images.Add(image)
            End If
        Next nom
        Return images
    End Function

    ''' <summary>Logos centrés dans chacune des deux moitiés du plateau.</summary>
    Private Sub DrawLogosPlateau(g As Graphics)
        ' Each half of the board gets its own logo group, centred in the rectangle from
        ' MoitiePlateau.
        DessinerGroupeLogos(g, ImagesLogos(NomRessourceLogoGauche), MoitiePlateau(True))
        DessinerGroupeLogos(g, ImagesLogos(NomRessourceLogoDroite), MoitiePlateau(False))
    End Sub

    Private Function MoitiePlateau(gauche As Boolean) As Rectangle
        ' Half-board rectangles between the margin and the bar, used to size and centre the logos.
        ' Example at 1400 × 900: the left half is (80, 80, 576, 740), and the right half starts at
        ' the bar's right edge, 743, and is 1400 − 80 − 743 = 577 wide.
        Dim marge = SD(80, 30)
        Dim barre = GetBarRect()
        Dim hauteurInterieure = ClientSize.Height - 2 * marge
        If gauche Then
            Return New Rectangle(marge, marge, barre.Left - marge, hauteurInterieure)
        End If
        Return New Rectangle(barre.Right, marge, ClientSize.Width - marge - barre.Right, hauteurInterieure)
    End Function

    Private Function RectangleGroupeLogos(images As List(Of Image), moitie As Rectangle) As RectangleF
        Dim hauteur As Single
        Dim ecart As Single
        Dim largeurGroupe As Single
        ' Gives the bounding rectangle that DessinerGroupeLogos fills, from the same measurements,
        ' or Empty when there is nothing to draw.
        If Not MesurerGroupeLogos(images, moitie, hauteur, ecart, largeurGroupe) Then Return RectangleF.Empty
        Return New RectangleF(moitie.X + (moitie.Width - largeurGroupe) / 2.0F,
                              moitie.Y + CInt((moitie.Height - hauteur) / 2.0F),
                              largeurGroupe, hauteur)
    End Function

    Private Shared Function MesurerGroupeLogos(images As List(Of Image), moitie As Rectangle,
                                               ByRef hauteur As Single, ByRef ecart As Single, ByRef largeurGroupe As Single) As Boolean
        hauteur = 0.0F
        ecart = 0.0F
        largeurGroupe = 0.0F
        If images Is Nothing OrElse images.Count = 0 OrElse moitie.Width <= 0 OrElse moitie.Height <= 0 Then Return False
        ' Height starts at 13% of the half height and then shrinks so that no single logo is wider
        ' than 26% of the half width. Example: on a 576 × 740 half, a 200 × 100 logo at 96.2 high
        ' would be 192.4 wide, above 149.76, so the height drops to 74.88.
        hauteur = moitie.Height * FractionHauteurLogo
        For Each image In images
            If hauteur * image.Width / image.Height > moitie.Width * FractionLargeurLogo Then
                hauteur = moitie.Width * FractionLargeurLogo * image.Height / image.Width
            End If
        Next image
        ' The gap is 5% of the final height. Two 200 × 100 logos at 74.88 high then give 2 ×
        ' 149.76 + 3.74 ≈ 303 pixels in all.
        ecart = hauteur * FractionEcartLettres
        largeurGroupe = ecart * (images.Count - 1)
        For Each image In images
            largeurGroupe += hauteur * image.Width / image.Height
        Next image
        ' If the whole group still exceeds 90% of the half width, the height, gap and width all
        ' shrink by the same factor, so the group keeps its proportions.
        If largeurGroupe > moitie.Width * 0.9F Then
            Dim facteur = moitie.Width * 0.9F / largeurGroupe
            hauteur *= facteur
            ecart *= facteur
            largeurGroupe *= facteur
        End If
        Return True
    End Function

    Private Sub DessinerGroupeLogos(g As Graphics, images As List(Of Image), moitie As Rectangle)
        Dim hauteur As Single
        Dim ecart As Single
        Dim largeurGroupe As Single
        If Not MesurerGroupeLogos(images, moitie, hauteur, ecart, largeurGroupe) Then Return
        ' The group is centred horizontally and vertically. Each logo then takes the common height
        ' and a width from its own aspect ratio, and advances x by that rounded width plus the
        ' gap.
        Dim x As Single = moitie.X + (moitie.Width - largeurGroupe) / 2.0F
        Dim y As Integer = moitie.Y + CInt((moitie.Height - hauteur) / 2.0F)
        For Each image In images
            Dim largeur As Integer = Math.Max(1, CInt(hauteur * image.Width / image.Height))
            DessinerLogo(g, image, New Rectangle(CInt(x), y, largeur, Math.Max(1, CInt(hauteur))))
            x += largeur + ecart
        Next image
    End Sub

    ''' <summary>Dessine une image en interpolation bicubique.</summary>
    Private Sub DessinerLogo(g As Graphics, image As Image, cible As Rectangle)
        If image Is Nothing OrElse cible.Width <= 0 OrElse cible.Height <= 0 Then Return
        ' The previous interpolation mode is restored in Finally, so the drawing that follows is
        ' not left in bicubic mode.
        Dim h = g.InterpolationMode
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        Try
            g.DrawImage(image, cible)
        Finally
            g.InterpolationMode = h
        End Try
    End Sub

    Private Sub DrawPoint(g As Graphics, pointNo As Integer, rc As Rectangle, Optional dessinerTriangle As Boolean = True)
        ' Counts are read for the logical point number, while the top or bottom side and the arrow
        ' colour come from the visual position. Inverting the board therefore moves each stack
        ' without changing its contents.
        Dim counts = _boardManager.GetPointCounts(pointNo)

        'Surligner le point si nécessaire
        Dim highlight = (pointNo = _highlightPoint)

        Dim isTop = (PointVisuel(pointNo) >= 13)

        'Dessiner le triangle si demandé
        If dessinerTriangle Then DrawPointTriangle(g, rc, isTop, PointVisuel(pointNo))

        If highlight Then
            Using pen = New Pen(Color.OrangeRed, 3)
                g.DrawRectangle(pen, rc)
            End Using
        End If

        ' Point en erreur au départ : voile orange, ou rouge si le bit 1 du code est levé.
        Dim code As Integer = 0
        If _pointsErreurDepart IsNot Nothing AndAlso _pointsErreurDepart.TryGetValue(pointNo, code) AndAlso
           code <> 0 Then
            ' Example: codes 1 and 3 give a red veil, and code 2 gives an orange one. A missing
            ' entry or 0 draws nothing.
            Dim couleurZone = If((code And 1) <> 0, Color.Red, Color.Orange)
            Using lavis = New SolidBrush(Color.FromArgb(110, couleurZone))
                g.FillRectangle(lavis, rc)
            End Using
            Using pen = New Pen(couleurZone, 4)
                g.DrawRectangle(pen, rc.X + 2, rc.Y + 2, Math.Max(1, rc.Width - 4), Math.Max(1, rc.Height - 4))
            End Using
        End If

        ' A point shows a single colour: the black stack when it holds any black checker,
        ' otherwise the white stack.
        If counts.BlackCount > 0 Then
            DrawCheckers(g, rc, counts.BlackCount, False)
        Else
            If counts.WhiteCount > 0 Then
                DrawCheckers(g, rc, counts.WhiteCount, True)
            End If
        End If

        ' Numbers are drawn last, outside the arrow, so neither triangles nor checkers hide them.
        DrawNumeroPoint(g, pointNo, rc)
    End Sub

    ''' <summary>Numéro du point (1 à 24) posé hors de la flèche.</summary>
    Private Sub DrawNumeroPoint(g As Graphics, pointNo As Integer, rc As Rectangle)
        Dim haut = (PointVisuel(pointNo) >= 13)
        Using font = New Font("Segoe UI", SF(18), FontStyle.Regular)
            Using brushNumero = New SolidBrush(Color.White)
                ' Numérotation vue du joueur au trait.
                Dim labelPoint = If(_currentPlayer = PlayerColor.White, pointNo, 25 - pointNo)
                ' Example: point 1 is labelled "1" when White is on move and "24" when Black is,
                ' so each player reads the board from their own side.
                Dim textSize = g.MeasureString(labelPoint.ToString(), font)
                ' Centré horizontalement sur la flèche, au-dessus des points du haut
                ' et au-dessous des points du bas.
                Dim x = rc.Left + (rc.Width - textSize.Width) / 2.0F
                ' Top-row labels sit 4 pixels above the arrow's top edge and bottom-row labels 4
                ' pixels below its bottom edge, which places them in the margin.
                Dim y = If(haut,
                               rc.Top - textSize.Height - 4,
                               rc.Bottom + 4)
                g.DrawString(labelPoint.ToString(), font, brushNumero, x, y)
            End Using
        End Using
    End Sub

    ''' <summary>Affichage photo du plateau : chaque moitié de la photo est étirée
    ''' sur sa moitié du plateau et la bande centrale sur la barre ; les numéros des
    ''' points sont ajoutés par-dessus.</summary>
    Private Sub DrawPhotoPlateau(g As Graphics)
        Dim photo = _photoPlateau
        Dim image = photo.Image
        Dim imageEntiere = New Rectangle(0, 0, image.Width, image.Height)

        ' The halves are unions of visual positions. UnionPositionsVisuelles passes each position
        ' through PointVisuel before GetPointRect applies it again, so the two cancel out and the
        ' rectangles stay on the same side of the screen in both orientations.
        Dim gauche = UnionPositionsVisuelles(7, 18)
        Dim droite = UnionPositionsVisuelles(1, 6, 19, 24)
        Dim barre = GetBarRect()

        Dim interpolation = g.InterpolationMode
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        Try
            ' Both source rectangles are clipped to the image, so a crop reaching beyond the photo
            ' cannot be read outside its bounds.
            Dim sourceGauche = Rectangle.Intersect(photo.SourceGauche, imageEntiere)
            Dim sourceDroite = Rectangle.Intersect(photo.SourceDroite, imageEntiere)
            If sourceGauche.Width > 0 AndAlso sourceGauche.Height > 0 AndAlso
               sourceDroite.Width > 0 AndAlso sourceDroite.Height > 0 Then
                g.DrawImage(image, gauche, sourceGauche, GraphicsUnit.Pixel)
                g.DrawImage(image, droite, sourceDroite, GraphicsUnit.Pixel)

                ' Bande centrale de la photo, entre les deux moitiés, étirée sur la barre.
                Dim sensY = Math.Min(sourceGauche.Top, sourceDroite.Top)
                Dim sensBas = Math.Max(sourceGauche.Bottom, sourceDroite.Bottom)
                Dim bandeauSource = New Rectangle(sourceGauche.Right, sensY,
                                                  sourceDroite.Left - sourceGauche.Right, sensBas - sensY)
                If bandeauSource.Width > 0 AndAlso bandeauSource.Height > 0 Then
                    g.DrawImage(image, barre, bandeauSource, GraphicsUnit.Pixel)
                Else
                    Using brush1 = New SolidBrush(BordureRenderColor)
                        g.FillRectangle(brush1, barre)
                    End Using
                End If
            Else
                ' Without two usable source halves, the whole image is stretched over both halves
                ' and the bar together.
                g.DrawImage(image, Rectangle.Union(Rectangle.Union(gauche, droite), barre), imageEntiere, GraphicsUnit.Pixel)
            End If
        Finally
            g.InterpolationMode = interpolation
        End Try

        ' The orange outline marks the photographed area, so it can be told apart from the drawn
        ' board.
        Using pen = New Pen(Color.DarkOrange, Math.Max(2, SD(3, 2)))
            g.DrawRectangle(pen, Rectangle.Union(Rectangle.Union(gauche, droite), barre))
        End Using

        For pointNo = 1 To 24
            DrawNumeroPoint(g, pointNo, GetPointRect(pointNo))
        Next pointNo
    End Sub

    ''' <summary>Union des rectangles des positions visuelles couvertes par un ou plusieurs
    ''' intervalles (bornes par deux, minimum puis maximum).</summary>
    Private Function UnionPositionsVisuelles(ParamArray bornes() As Integer) As Rectangle
        ' Bounds come in pairs. For example, (1, 6, 19, 24) covers positions 1–6 and 19–24, the
        ' right half. The Step 2 loop ignores an odd trailing bound.
        Dim union = Rectangle.Empty
        For i = 0 To bornes.Length - 2 Step 2
            For position = bornes(i) To bornes(i + 1)
                Dim pointNo = PointVisuel(position)
                Dim rect = GetPointRect(pointNo)
                union = If(union.IsEmpty, rect, Rectangle.Union(union, rect))
            Next position
        Next i
        Return union
    End Function

    Private Function GetBarRect() As Rectangle
        ' Example at 1400 × 900: the margin is 80 and the width max(40, 87) = 87, so the bar is
        ' (656, 80, 87, 740), between the two 576-pixel halves of GetPointRect. The width does not
        ' depend on BoardScale, only on the panel width.
        Dim cadreW = ClientSize.Width
        Dim cadreH = ClientSize.Height
        Dim marge = SD(80, 30)
        Dim targetW = Math.Max(40, cadreW \ 16)
        Dim halfInner = (cadreW - 2 * marge - targetW) \ 2
        Dim centerX = marge + halfInner
        Dim rect = New Rectangle(centerX, marge, targetW, cadreH - 2 * marge)
        Return rect
    End Function

    Private Sub DrawPointTriangle(g As Graphics, rc As Rectangle, isTop As Boolean, pointNo As Integer)
        Dim points(2) As Point
        Dim centerX = rc.Left + rc.Width \ 2

        ' Top arrows point down from the top edge and bottom arrows point up from the bottom edge,
        ' in both cases toward the middle of the board.
        If isTop Then
            points(0) = New Point(rc.Left, rc.Top)
            points(1) = New Point(rc.Right, rc.Top)
            points(2) = New Point(centerX, rc.Bottom)
        Else
            points(0) = New Point(rc.Left, rc.Bottom)
            points(1) = New Point(rc.Right, rc.Bottom)
            points(2) = New Point(centerX, rc.Top)
        End If

        ' Colour alternates with the parity of the number passed in: dark for even and light for
        ' odd. Callers pass the visual position, so the pattern stays fixed on screen.
        Dim fillColor = If(pointNo Mod 2 = 0, FlecheSombreRenderColor, FlecheClaireRenderColor)
        Using brush = New SolidBrush(fillColor)
            g.FillPolygon(brush, points)
        End Using
        Using pen = New Pen(BordureRenderColor, 1)
            g.DrawPolygon(pen, points)
        End Using
    End Sub

    Private Sub DrawCheckers(g As Graphics, rc As Rectangle, count As Integer, isWhite As Boolean)
        ' Checker size is the point width minus 2 or a fifth of its height, whichever is smaller,
        ' so five checkers fill the point. Example: a 96 × 370 point gives min(94, 74) = 74.
        Dim checkerSize = Math.Min(rc.Width - 2, rc.Height \ 5)
        Dim offset = 0
        Dim x = rc.Left + (rc.Width - checkerSize) \ 2
        Dim displayCount = Math.Min(count, 5)

        For i = 0 To displayCount - 1
            Dim y As Integer
            ' Points in the upper half stack downward from their top edge, and lower points upward
            ' from their bottom edge.
            If rc.Top < ClientSize.Height \ 2 Then
                y = rc.Top + offset + i * checkerSize
            Else
                y = rc.Bottom - checkerSize - offset - i * checkerSize
            End If

            Dim checkerRect = New Rectangle(x, y, checkerSize, checkerSize)
            FillChecker3D(g, checkerRect, If(isWhite, WhiteCheckerRenderColor, BlackCheckerRenderColor), BordureRenderColor)

            ' Stacks of more than five draw only five checkers, and the fifth carries the total,
            ' such as 8.
            If count > 5 AndAlso i = displayCount - 1 Then
                DrawTotalSurDame(g, checkerRect, count, If(isWhite, WhiteCheckerRenderColor, BlackCheckerRenderColor))
            End If
        Next i
    End Sub

    Private Sub DrawScorePanel(g As Graphics)
        Dim cadreH = ClientSize.Height
        ' The left margin column holds the black score box, the match-length box and the white
        ' score box, stacked and centred vertically. With AffichageInverse the two score boxes
        ' swap places, and the middle box stays where it is.
        Dim marge = SD(80, 30)
        Dim marginX = 0
        Dim largeurExtraplatte = marge
        Dim marginYMini = marge
        Dim targetH = cadreH - 2 * marge
        Dim targetW = largeurExtraplatte - 8
        Dim zoneW = targetW
        Dim indicHeight = DimIndicateur(70, 24)
        Dim zoneH = zoneW + indicHeight + zoneW
        ' Example at scale 1: the boxes are 80 − 8 = 72 wide, the indicator is 70 high, and the
        ' stack is 72 + 70 + 72 = 214 high, so it starts at y = 80 + (740 − 214) \ 2 = 343.
        Dim centerY = marginYMini + (targetH - zoneH) \ 2
        Dim xPos = marginX + (largeurExtraplatte - targetW) \ 2
        Dim blackRect = New Rectangle(xPos, If(_affichageInverse, centerY + zoneW + indicHeight, centerY), targetW, zoneW)
        Using brush = New SolidBrush(BlackCheckerRenderColor)
            g.FillRectangle(brush, blackRect)
        End Using
        DrawBeveledFrame(g, blackRect, BordureRenderColor, 3, False)

        Using font = New Font("Segoe UI", SF(52), FontStyle.Bold)
            Dim format = New StringFormat With {.Alignment = StringAlignment.Center,
                                                .LineAlignment = StringAlignment.Center}
            g.DrawString(ScoreBlack.ToString(), font, Brushes.White,
                         New RectangleF(blackRect.X, blackRect.Y, blackRect.Width, blackRect.Height), format)
        End Using
        Dim indicatorY = centerY + zoneW
        Dim indicatorRect = New Rectangle(xPos, indicatorY, targetW, indicHeight)
        Using brush = New SolidBrush(FlecheClaireRenderColor)
            g.FillRectangle(brush, indicatorRect)
        End Using
        DrawBeveledFrame(g, indicatorRect, FlecheClaireRenderColor, 2, True)

        ' Longueur du match au centre ; « CR » en dessous si l'indicateur Crawford est affiché ici.
        Dim indicApresCrawford = False
        Dim indicTextRect = New RectangleF(indicatorRect.X, indicatorRect.Y, indicatorRect.Width, If(indicApresCrawford, indicatorRect.Height * 0.5F, indicatorRect.Height))
        Using font = New Font("Segoe UI", SF(If(indicApresCrawford, 22, 28)), FontStyle.Bold Or FontStyle.Underline)
            Dim format = New StringFormat With {.Alignment = StringAlignment.Center,
                      .LineAlignment = StringAlignment.Center}
            ' The match length is drawn in black or white, whichever contrasts better with the box
            ' colour.
            Using brush = New SolidBrush(ContrastingDotColor(FlecheClaireRenderColor))
                g.DrawString(MatchLength.ToString(), font, brush, indicTextRect, format)
            End Using
        End Using
        If indicApresCrawford Then
            Using font = New Font("Segoe UI", SF(22), FontStyle.Bold)
                Dim format = New StringFormat With {.Alignment = StringAlignment.Center,
                          .LineAlignment = StringAlignment.Center}
                Using brush = New SolidBrush(Color.DarkRed)
                    g.DrawString("CR", font, brush,
                                 New RectangleF(indicatorRect.X, indicatorRect.Y + indicTextRect.Height, indicatorRect.Width, indicatorRect.Height - indicTextRect.Height), format)
                End Using
            End Using
        End If

        Dim whiteRect = New Rectangle(xPos, If(_affichageInverse, centerY, indicatorY + indicHeight), targetW, zoneW)
        Using brush = New SolidBrush(WhiteCheckerRenderColor)
            g.FillRectangle(brush, whiteRect)
        End Using
        DrawBeveledFrame(g, whiteRect, BordureRenderColor, 3, False)

        Using font = New Font("Segoe UI", SF(52), FontStyle.Bold)
            Dim format = New StringFormat With {.Alignment = StringAlignment.Center,
                                                .LineAlignment = StringAlignment.Center}
            g.DrawString(ScoreWhite.ToString(), font, Brushes.Black,
                         New RectangleF(whiteRect.X, whiteRect.Y, whiteRect.Width, whiteRect.Height), format)
        End Using
    End Sub

    Private Sub DrawCenterBarCube(g As Graphics)
        ' A square as wide as the bar, centred vertically in it, which also becomes the cube hit
        ' rectangle. A Crawford cube is drawn grey with CR in dark red.
        Dim barRect = GetBarRect()
        Dim cubeSize = barRect.Width
        Dim cubeX = barRect.X
        Dim cubeY = barRect.Y + (barRect.Height - cubeSize) \ 2
        Dim cubeRect = New Rectangle(cubeX, cubeY, cubeSize, cubeSize)

        _doublingCubeRect = cubeRect

        Dim couleurVideau = If(VideauEnCrawford(),
                               Color.Gainsboro,
                               Color.Beige)
        Using brush = New SolidBrush(couleurVideau)
            g.FillRectangle(brush, cubeRect)
        End Using

        DrawBeveledFrame(g, cubeRect, couleurVideau, SD(8, 4))

        Using font = New Font("Segoe UI", SF(36), FontStyle.Bold)
            Using format = New StringFormat With {.Alignment = StringAlignment.Center,
                                                  .LineAlignment = StringAlignment.Center}
                ' « CR » au lieu de la valeur en partie Crawford.
                g.DrawString(If(VideauEnCrawford(), "CR", _cubeVal.ToString()), font,
                         If(VideauEnCrawford(), Brushes.DarkRed, Brushes.Black), cubeRect, format)
            End Using
        End Using
    End Sub

    ' Bande droite : videau (possédé en haut ou en bas, neutre au milieu) et dames sorties des deux joueurs.
    Private Sub DrawRightSideBar(g As Graphics)
        If _boardManager Is Nothing Then Exit Sub

        Dim cadreW = ClientSize.Width
        Dim cadreH = ClientSize.Height
        Dim marge = SD(80, 30)
        Dim largeurBande = marge - 4
        Dim xPos = cadreW - marge + 2
        Dim zoneHInner = cadreH - 2 * marge
        Dim indicHeight = DimIndicateur(70, 29)
        ' Three slots of height indicHeight at top, middle and bottom, with two equal gaps between
        ' them. Example at 1400 × 900: gap (740 − 210) \ 2 = 265 gives cube slots at 80, 415 and
        ' 750, black off-checkers from 150 and white off-checkers from 485.
        Dim dimIndicateurGap = (zoneHInner - 3 * indicHeight) \ 2
        Dim yTop = marge
        Dim yIndic2 = yTop + indicHeight
        Dim yMid = yIndic2 + dimIndicateurGap
        Dim yIndic3 = yMid + indicHeight
        Dim yBottom = yIndic3 + dimIndicateurGap

        ' En affichage inversé, les zones du haut et du bas sont échangées.
        If _affichageInverse Then
            ' When inverted, the top and bottom cube slots swap, and so do the two off-checker
            ' areas. The middle slot keeps its place.
            Dim echange = yTop : yTop = yBottom : yBottom = echange
            echange = yIndic2 : yIndic2 = yIndic3 : yIndic3 = echange
        End If

        Dim blancsHorsPlateau = _boardManager.GetOffCount(PlayerColor.White)
        Dim noirsHorsPlateau = _boardManager.GetOffCount(PlayerColor.Black)

        Dim videauEnProposition = _doublingCubeProposed
        ' The owned or centred cube is hidden while an offer is pending, because the enlarged
        ' proposed cube is drawn instead.
        If _doublingCubeVisible AndAlso Not videauEnProposition AndAlso Not JeuSansVideau() Then
            Dim yMiniBandeService = Math.Min(yTop, yBottom)
            Dim yMaxiBandeService = Math.Max(yTop, yBottom)
            ' An owned cube goes to the top or bottom slot, chosen in YVideauPossede; a centred
            ' cube sits in the middle slot.
            Select Case _cubeOwnerField.ToLower()
                Case "black"
                    ' Black's cube follows the side of point 24 and White's the side of point 1,
                    ' unless a stored place applies.
                    Dim yCube = YVideauPossede(24, yMiniBandeService, yMaxiBandeService, cadreH)
                    DrawSideCube(g, xPos, yCube, largeurBande, indicHeight)
                Case "white"
                    Dim yCube = YVideauPossede(1, yMiniBandeService, yMaxiBandeService, cadreH)
                    DrawSideCube(g, xPos, yCube, largeurBande, indicHeight)
                Case Else
                    DrawSideCube(g, xPos, yMid, largeurBande, indicHeight)
            End Select
        End If

        ' Place du videau en erreur au départ.
        If Not String.IsNullOrEmpty(_videauErreurDepart) Then
            Dim yVideauErreurDepart As Integer = yMid
            Dim yMiniBandeService = Math.Min(yTop, yBottom)
            Dim yMaxiBandeService = Math.Max(yTop, yBottom)
            Select Case _videauErreurDepart.ToLowerInvariant()
                Case "black"
                    ' The same side rule as YVideauPossede, without the stored place: an expected
                    ' black cube is marked on the side of point 24, a white one on the side of
                    ' point 1.
                    yVideauErreurDepart = If(GetPointRect(24).Top < cadreH \ 2, yMiniBandeService, yMaxiBandeService)
                Case "white"
                    yVideauErreurDepart = If(GetPointRect(1).Top < cadreH \ 2, yMiniBandeService, yMaxiBandeService)
            End Select
            DrawVideauErreurDepart(g, xPos, yVideauErreurDepart, largeurBande, indicHeight)
        End If

        ' Black off-checkers stack from the second slot and white ones from the third. Both lie in
        ' the gaps on either side of the middle cube slot.
        DrawSideCheckers(g, xPos, yIndic2, largeurBande, dimIndicateurGap, noirsHorsPlateau, False)
        DrawSideCheckers(g, xPos, yIndic3, largeurBande, dimIndicateurGap, blancsHorsPlateau, True)

        ' Zone des sorties : des dames noires aux dames blanches, videau neutre compris.
        Dim yMinDames = Math.Min(yIndic2, yIndic3)
        ' The bear-off hit zone spans both off-checker areas and the middle slot between them. In
        ' the example above it runs from y = 150 to 750.
        _bearOffRect = New Rectangle(xPos, yMinDames, largeurBande, dimIndicateurGap + dimIndicateurGap + indicHeight)
    End Sub

    ''' <summary>Ordonnée du videau possédé : la place « haut » ou « bas » retenue pour
    ''' ce propriétaire si elle existe, sinon le côté du jan intérieur du preneur.</summary>
    Private Function YVideauPossede(pointJanInterieur As Integer, videauHautY As Integer, videauBasY As Integer, h As Integer) As Integer
        ' A stored "haut" or "bas" place applies only when it was recorded for the current owner.
        ' After the cube changes hands, the side rule below decides again.
        If String.Equals(_placeVideauPossedePour, _cubeOwnerField, StringComparison.OrdinalIgnoreCase) Then
            If _placeVideauPossede = "haut" Then Return videauHautY
            If _placeVideauPossede = "bas" Then Return videauBasY
        End If

        ' Otherwise the cube takes the slot on the side where the given point is drawn. If point
        ' 24 is in the top half, a cube owned by Black goes to the top slot.
        Return If(GetPointRect(pointJanInterieur).Top < h \ 2, videauHautY, videauBasY)
    End Function
    Private Sub DrawVideauErreurDepart(g As Graphics, zoneX As Integer, zoneY As Integer, zoneW As Integer, zoneH As Integer)
        ' Carré rouge en pointillés, marqué « ? », à la place attendue du videau.
        Dim cote = Math.Max(AgrandissementVideauBandeDroite, Math.Min(zoneW, zoneH) - 4)
        Dim rect = New Rectangle(zoneX + (zoneW - cote) \ 2, zoneY + (zoneH - cote) \ 2, cote, cote)
        Using lavis = New SolidBrush(Color.FromArgb(110, Color.Red))
            g.FillRectangle(lavis, rect)
        End Using
        Using pen = New Pen(Color.Red, 4)
            pen.DashStyle = Drawing2D.DashStyle.Dash
            g.DrawRectangle(pen, rect)
        End Using
        Using font = New Font("Segoe UI", SF(22), FontStyle.Bold)
            Using format = New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                g.DrawString("?", font, Brushes.White, rect, format)
            End Using
        End Using
    End Sub

    Private Shared Function PointVoisinMemeRangee(pointNo As Integer) As Integer
        ' Points 12 and 24 end their rows, so they take the lower neighbour. Every other point
        ' takes the next number, which lies in the same row.
        If pointNo = 12 OrElse pointNo = 24 Then
            Return pointNo - 1
        End If
        Return pointNo + 1
    End Function

    ''' <summary>Dessine les dés de départ : un cercle rouge à la place indiquée sur le
    ''' point, avec la valeur du dé en blanc au centre.</summary>
    Private Sub DrawDesDepart(g As Graphics)
        If _desDepart Is Nothing OrElse _desDepart.Count = 0 Then Exit Sub
        For Each marque In _desDepart
            If marque.Point < 1 OrElse marque.Point > 24 Then Continue For
            Dim rect = GetPointRect(marque.Point)
            If rect.IsEmpty Then Continue For
            Dim voisin = PointVoisinMemeRangee(marque.Point)
            Dim rectVoisin = GetPointRect(voisin)
            ' Compares the screen direction toward the neighbour with its numeric direction. The
            ' fraction is mirrored where numbers grow leftward, as on the bottom row in the normal
            ' view, so 0 always means the side of lower numbers.
            Dim croissantVersDroite = (rectVoisin.X > rect.X) = (voisin > marque.Point)
            Dim fractionBord = Math.Max(0.0, Math.Min(1.0, marque.FractionVersCroissant))
            Dim frac = If(croissantVersDroite, fractionBord, 1.0 - fractionBord)
            Dim cx = rect.Left + frac * rect.Width
            ' Same checker height as DrawCheckers, at least 4 pixels, so the depth is counted in
            ' the same units as the stacked checkers.
            Dim cote = Math.Max(4, Math.Min(rect.Width - 2, rect.Height \ 5))
            Dim haut = PointVisuel(marque.Point) >= 13
            ' Depth is clamped between 0 and the number of checker heights that fit in the point,
            ' so the ring stays inside the arrow.
            Dim profondeur = Math.Max(0.0, Math.Min(CDbl(rect.Height) / cote, marque.DamesDepuisBord))
            Dim cy = If(haut, rect.Top + profondeur * cote, rect.Bottom - profondeur * cote)
            ' The ring is 85% of a checker and at least 18 pixels, so the number stays readable on
            ' small boards.
            Dim diametre = Math.Max(18, CInt(cote * 0.85))
            Dim anneau = New Rectangle(CInt(cx - diametre / 2), CInt(cy - diametre / 2), diametre, diametre)
            Using lavis = New SolidBrush(Color.FromArgb(120, Color.Red))
                g.FillEllipse(lavis, anneau)
            End Using
            Using pen = New Pen(Color.Red, 4)
                pen.DashStyle = Drawing2D.DashStyle.Dot
                g.DrawEllipse(pen, anneau)
            End Using
            ' A value outside 1–6 still draws the red ring, but without a number.
            If marque.Valeur >= 1 AndAlso marque.Valeur <= 6 Then
                Using font = New Font("Segoe UI", SF(16), FontStyle.Bold)
                    Using format = New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                        g.DrawString(marque.Valeur.ToString(), font, Brushes.White, anneau, format)
                    End Using
                End Using
            End If
        Next marque
    End Sub

    Private Sub DrawSideCube(g As Graphics, zoneX As Integer, zoneY As Integer, zoneW As Integer, zoneH As Integer)
        ' The cube fills the slot minus 8 pixels, centred. Its rectangle also becomes the hit area
        ' tested in HandleDoublingCubeClick.
        Dim cubeSize = Math.Min(zoneW, zoneH) - 8
        Dim cubeX = zoneX + (zoneW - cubeSize) \ 2
        Dim cubeY = zoneY + (zoneH - cubeSize) \ 2
        Dim cubeRect = New Rectangle(cubeX, cubeY, cubeSize, cubeSize)

        _doublingCubeRect = cubeRect

        Dim couleurVideau = If(VideauEnCrawford(),
                               Color.Gainsboro,
                               Color.Beige)
        Using brush = New SolidBrush(couleurVideau)
            g.FillRectangle(brush, cubeRect)
        End Using
        Using pen = New Pen(If(VideauEnCrawford(), Color.DimGray, Color.Black), 2)
            g.DrawRectangle(pen, cubeRect)
        End Using
        ' The font scale is (52 + 10) / 52 ≈ 1.19, so the label grows with the band cube.
        Dim eche = (CoteVideauBandeDroiteAvant + Math.Max(0, AgrandissementVideauBandeDroite)) / 52.0F
        Using font = New Font("Segoe UI", SF(If(VideauEnCrawford(), 22, 18) * eche), FontStyle.Bold)
            Using format = New StringFormat With {.Alignment = StringAlignment.Center,
                                              .LineAlignment = StringAlignment.Center}
                Dim label = If(VideauEnCrawford(), "CR", _cubeVal.ToString())
                g.DrawString(label, font, If(VideauEnCrawford(), Brushes.DarkRed, Brushes.Black), cubeRect, format)
            End Using
        End Using
    End Sub

    Private Sub DrawSideCheckers(g As Graphics, zoneX As Integer, zoneY As Integer, zoneW As Integer, zoneH As Integer,
                                 count As Integer, isWhite As Boolean)
        If count = 0 Then Exit Sub

        ' Checkers are at most 60 pixels wide and overlap by half their size, so seven of them fit
        ' in about four checker heights.
        Dim checkerSize = Math.Min(zoneW - 6, 60)
        Dim marginTotal = zoneY + 6
        Dim displayCount = Math.Min(count, 7)
        For i = 0 To displayCount - 1
            Dim x = zoneX + (zoneW - checkerSize) \ 2
            Dim y = marginTotal + i * (checkerSize \ 2)
            Dim checkerRect = New Rectangle(x, y, checkerSize, checkerSize)
            Dim couleur = If(isWhite, WhiteCheckerRenderColor, BlackCheckerRenderColor)
            FillChecker3D(g, checkerRect, couleur, BordureRenderColor)
            ' The last drawn checker carries the total whenever two or more checkers are off. For
            ' example, 11 off draws 7 checkers with 11 on the seventh; a single checker shows no
            ' number.
            If i = displayCount - 1 AndAlso (count > displayCount OrElse count >= 2) Then
                DrawTotalSurDame(g, checkerRect, count, couleur)
            End If
        Next i
    End Sub

    'Dessine les dés dans la moitié du plateau du joueur concerné.
    Private Sub DrawDice(g As Graphics)
        If _dice1Value = 0 AndAlso _dice2Value = 0 Then Exit Sub
        Dim cote = SD(48, 24)
        Dim gap = EcartDamesBarreVideau
        ' The dice share one centre from CentreDes, the same centre that ZoneDes uses for hit
        ' testing.
        Dim centre = CentreDes()
        Dim cx = centre.X
        Dim cy = centre.Y

        ' The first die sits left of the centre and the second right of it, 20 pixels apart. A die
        ' whose value is 0 is skipped on its own.
        If _dice1Value > 0 Then
            DrawSingleDice(g, _dice1Value, cx - cote - gap \ 2, cy - cote \ 2, cote)
        End If
        If _dice2Value > 0 Then
            DrawSingleDice(g, _dice2Value, cx + gap \ 2, cy - cote \ 2, cote)
        End If
        If Not ModeAutomatique Then
            Using font1 = New Font("Segoe UI", SF(14), FontStyle.Bold)
                Using brush1 = New SolidBrush(Color.GreenYellow)
                    Dim texte = "Cliquez pour valider"
                    Dim dimensions = g.MeasureString(texte, font1)
                    Dim x0 = cx - dimensions.Width / 2.0F
                    ' The caption starts 4 pixels under the dice. HitTestDice extends the zone
                    ' downward so that a click on the caption also counts.
                    Dim y0 = cy + cote \ 2 + 4
                    g.DrawString(texte, font1, brush1, x0, y0)
                End Using
            End Using
        End If
    End Sub

    ' Noir ou blanc, selon ce qui contraste le mieux avec le fond.
    Private Shared Function ContrastingDotColor(background As Color) As Color
        Return If(0.299 * background.R + 0.587 * background.G + 0.114 * background.B > 140, Color.Black, Color.White)
    End Function

    Private Sub DrawSingleDice(g As Graphics, value As Integer, x As Integer, y As Integer, size As Integer)
        ' Dice take the checker colour of DiceOwner, or of the player on move when DiceOwner is
        ' Aucun. Pips are black or white depending on that colour's luminance.
        Dim couleur = If((If(DiceOwner = PlayerColor.Aucun, _currentPlayer, DiceOwner)) = PlayerColor.White, WhiteCheckerRenderColor, BlackCheckerRenderColor)
        Dim dotColor = ContrastingDotColor(couleur)

        If _openingRoll Then
            couleur = Color.Gold
            dotColor = Color.Black
        End If

        Using brush = New SolidBrush(couleur)
            g.FillRectangle(brush, x, y, size, size)
        End Using
        Using pen = New Pen(BordureRenderColor, 1)
            g.DrawRectangle(pen, x, y, size, size)
        End Using

        ' Example for a 48-pixel die: pips are 8 pixels wide, and the corner pips sit 12 pixels
        ' from the edges.
        Dim dotSize = size \ 6
        Dim padding = size \ 4

        Using brush = New SolidBrush(dotColor)
            Select Case value
                Case 1
                    g.FillEllipse(brush, x + size \ 2 - dotSize \ 2, y + size \ 2 - dotSize \ 2, dotSize, dotSize)
                Case 2
                    g.FillEllipse(brush, x + padding, y + padding, dotSize, dotSize)
                    g.FillEllipse(brush, x + size - padding - dotSize, y + size - padding - dotSize, dotSize, dotSize)
                Case 3
                    g.FillEllipse(brush, x + padding, y + padding, dotSize, dotSize)
                    g.FillEllipse(brush, x + size \ 2 - dotSize \ 2, y + size \ 2 - dotSize \ 2, dotSize, dotSize)
                    g.FillEllipse(brush, x + size - padding - dotSize, y + size - padding - dotSize, dotSize, dotSize)
                Case 4
                    g.FillEllipse(brush, x + padding, y + padding, dotSize, dotSize)
                    g.FillEllipse(brush, x + size - padding - dotSize, y + padding, dotSize, dotSize)
                    g.FillEllipse(brush, x + padding, y + size - padding - dotSize, dotSize, dotSize)
                    g.FillEllipse(brush, x + size - padding - dotSize, y + size - padding - dotSize, dotSize, dotSize)
                Case 5
                    g.FillEllipse(brush, x + padding, y + padding, dotSize, dotSize)
                    g.FillEllipse(brush, x + size - padding - dotSize, y + padding, dotSize, dotSize)
                    g.FillEllipse(brush, x + padding, y + size - padding - dotSize, dotSize, dotSize)
                    g.FillEllipse(brush, x + size - padding - dotSize, y + size - padding - dotSize, dotSize, dotSize)
                    g.FillEllipse(brush, x + size \ 2 - dotSize \ 2, y + size \ 2 - dotSize \ 2, dotSize, dotSize)
                Case 6
                    g.FillEllipse(brush, x + padding, y + padding, dotSize, dotSize)
                    g.FillEllipse(brush, x + size - padding - dotSize, y + padding, dotSize, dotSize)
                    g.FillEllipse(brush, x + padding, y + size \ 2 - dotSize \ 2, dotSize, dotSize)
                    g.FillEllipse(brush, x + size - padding - dotSize, y + size \ 2 - dotSize \ 2, dotSize, dotSize)
                    g.FillEllipse(brush, x + padding, y + size - padding - dotSize, dotSize, dotSize)
                    g.FillEllipse(brush, x + size - padding - dotSize, y + size - padding - dotSize, dotSize, dotSize)
            End Select
        End Using
    End Sub

    ' Dessine le videau proposé, s'il y en a un.
    Private Sub DrawDoublingCube(g As Graphics)
        If _doublingCubeProposed Then
            DessinerVideauProposeSansPlaque(g)
        End If
    End Sub

    ' Videau proposé, agrandi, au centre de la moitié droite du plateau, avec les
    ' boutons « Prend » / « Passe » en dessous.
    Private Sub DessinerVideauProposeSansPlaque(g As Graphics)
        ' At scale 1 the proposed cube is CInt(64 × 1.8) = 115 pixels. The buttons are 96 × 34, 12
        ' apart, so the pair spans 204 pixels.
        Dim taillePropose = CInt(SD(64, 32) * FacteurTailleVideauPropose)
        Dim bandWidth = SD(96, 60)
        Dim bandHeight = SD(34, 22)
        Dim bandSpacing = SD(12, 6)
        Dim largeurCadre = bandWidth * 2 + bandSpacing
        Dim hauteurCadre = taillePropose + If(AfficherBoutonsReponseVideau, bandSpacing + bandHeight, 0)

        ' Horizontal centre of the right half, between the bar's right edge and the right margin.
        ' At 1400 × 900 this is (743 + 1320) \ 2 = 1031; the cube and buttons together are centred
        ' vertically.
        Dim centreX = (GetBarRect().Right + (ClientSize.Width - SD(80, 30))) \ 2
        Dim centreY = (ClientSize.Height - hauteurCadre) \ 2
        _proposedCubeRect = New Rectangle(centreX - taillePropose \ 2, centreY, taillePropose, taillePropose)

        Using brush = New SolidBrush(Color.FromArgb(90, 0, 0, 0))
            Dim decalage = SD(6, 3)
            g.FillRectangle(brush, New Rectangle(_proposedCubeRect.X + decalage, _proposedCubeRect.Y + decalage, _proposedCubeRect.Width, _proposedCubeRect.Height))
        End Using
        Using brush = New SolidBrush(Color.Beige)
            g.FillRectangle(brush, _proposedCubeRect)
        End Using
        DrawBeveledFrame(g, _proposedCubeRect, Color.Beige, CInt(SD(6, 3) * FacteurTailleVideauPropose))
        Using font = New Font("Segoe UI", SF(26) * FacteurTailleVideauPropose, FontStyle.Bold)
            Using format = New StringFormat With {.Alignment = StringAlignment.Center,
                                                  .LineAlignment = StringAlignment.Center}
                ' Shows the value the cube will have if the offer is taken, for example 4 while
                ' the cube stands at 2.
                g.DrawString((_cubeVal * 2).ToString(), font, Brushes.Black, _proposedCubeRect, format)
            End Using
        End Using

        ' Without buttons, their rectangles are emptied, so clicks cannot hit buttons left over
        ' from an earlier paint.
        If Not AfficherBoutonsReponseVideau Then
            _acceptButtonRect = Rectangle.Empty
            _rejectButtonRect = Rectangle.Empty
            Exit Sub
        End If

        Dim btnY = _proposedCubeRect.Bottom + bandSpacing
        Dim btnX = centreX - largeurCadre \ 2
        _acceptButtonRect = New Rectangle(btnX, btnY, bandWidth, bandHeight)
        _rejectButtonRect = New Rectangle(btnX + bandWidth + bandSpacing, btnY, bandWidth, bandHeight)

        DrawButton(g, _acceptButtonRect, "Prend", Color.FromArgb(62, 122, 78))
        DrawButton(g, _rejectButtonRect, "Passe", Color.FromArgb(158, 62, CoteVideauBandeDroiteAvant))
    End Sub

    Private Sub DrawButton(g As Graphics, rect As Rectangle, text As String, backColor As Color)
        ' Button text is white on a background with luminance under 150, otherwise black. The
        ' green and red used here both give white text.
        Dim couleur = If(0.299 * backColor.R + 0.587 * backColor.G + 0.114 * backColor.B < 150, Color.White, Color.Black)
        Using brush = New SolidBrush(backColor)
            g.FillRectangle(brush, rect)
        End Using
        DrawBeveledFrame(g, rect, backColor, SD(3, 2))

        Using font = New Font("Segoe UI", SF(13), FontStyle.Bold)
            Using format = New StringFormat With {.Alignment = StringAlignment.Center,
                                                  .LineAlignment = StringAlignment.Center}
                Using brush = New SolidBrush(couleur)
                    g.DrawString(text, font, brush, rect, format)
                End Using
            End Using
        End Using
    End Sub

    Private Sub HandleDoublingCubeClick(e As MouseEventArgs)
        ' A click on the visible, idle cube starts an offer only when all of these hold: the
        ' player on move may double, the maximum is not reached, and the cube is centred or owned
        ' by that player. A click on the cube is consumed even when no offer starts.
        If _doublingCubeVisible AndAlso Not _doublingCubeProposed AndAlso
           _doublingCubeRect.Contains(e.Location) Then
            If _currentPlayerCanDouble AndAlso Not VideauMaximumAtteint() Then
                ' Maps the owner to 0 for "white" and 1 otherwise, and compares that with the
                ' player's numeric enum value.
                If _cubeOwnerField = "center" OrElse If(_cubeOwnerField = "white", 0, 1) = CInt(_currentPlayer) Then
                    ShowDoublingProposal()
                    Invalidate()
                End If
            End If
            Exit Sub
        End If

        If _doublingCubeProposed Then
            ' While an offer is pending, only the two answer rectangles react. A click on "Passe"
            ' also shows the refusal message box.
            If _acceptButtonRect.Contains(e.Location) Then
                AcceptDoublingProposal(Nothing)
                Invalidate()
            ElseIf _rejectButtonRect.Contains(e.Location) Then
                RejectDoublingProposal(True)
                Invalidate()
            End If
        End If
    End Sub

    Private Sub ShowDoublingProposal()
        ' Saves the previous visibility and offerers before overwriting them, which is what lets
        ' AnnulerPropositionVideau undo the offer.
        _doublingCubeVisibleAvantProposition = _doublingCubeVisible
        _doublingOfferedByAvantProposition = _doublingOfferedBy
        _cubeOfferedByAvantProposition = _cubeOfferedBy
        _cubeOfferedBy = _currentPlayer
        _doublingOfferedBy = _currentPlayer
        _doublingCubeProposed = True
        _doublingCubeVisible = True
        RaiseEvent DoublingOffered(Me)
        Invalidate()
    End Sub

    Private Sub AcceptDoublingProposal(Optional placePhoto As String = Nothing)
        ' Only "haut" or "bas" are kept as a place. The place is recorded for the taker, the side
        ' opposite the offerer, so YVideauPossede uses it for the new owner.
        _placeVideauPossede = If(placePhoto = "haut" OrElse placePhoto = "bas", placePhoto, Nothing)
        _placeVideauPossedePour = If(_doublingOfferedBy = PlayerColor.White, "black", "white")
        Dim preneur As PlayerColor
        If _doublingOfferedBy = PlayerColor.White Then
            preneur = PlayerColor.Black
            _doublingOfferedBy = PlayerColor.Black
        Else
            preneur = PlayerColor.White
            _doublingOfferedBy = PlayerColor.White
        End If
        ' Example: a centred cube at 2 offered by White and taken by Black becomes 4 and is owned
        ' by "black". _doublingOfferedBy then holds Black, the side that may redouble.
        _cubeVal *= 2
        _cubeOwnerField = If(preneur = PlayerColor.White, "white", "black")
        _doublingCubeProposed = False
        RaiseEvent DoublingAccepted(Me, _cubeVal)
        Invalidate()
    End Sub

    Private Sub RejectDoublingProposal(Optional afficherMessage As Boolean = True)
        ' Rejection hides the cube and removes the right to double, and DoublingRejected is raised
        ' before any message box appears.
        _doublingCubeProposed = False
        _doublingCubeVisible = False
        _currentPlayerCanDouble = False
        RaiseEvent DoublingRejected(Me)
        If afficherMessage Then
            ' The message names the side opposite the offerer as the one that refused.
            MessageBox.Show("Le joueur " & If(_doublingOfferedBy = PlayerColor.White, "Noir", "Blanc") & " a refusé le videau et perd la partie !")
        End If
        Invalidate()
    End Sub

    Private Sub DrawOutlinedText(g As Graphics, text As String, font As Font,
                           x As Single, y As Single, fillColor As Color)
        Using path = New Drawing2D.GraphicsPath()
            ' The font size in points is converted to pixels for the path. For example, 20 points
            ' at 96 dpi gives 26.7 pixels.
            Dim emSize = font.Size * g.DpiY / 72.0F
            path.AddString(text, font.FontFamily, CInt(font.Style), emSize,
                           New PointF(x, y), StringFormat.GenericDefault)
            ' The outline takes the colour opposite to ContrastingDotColor of the fill. It is
            ' drawn with a 2-pixel pen before the fill covers its inner half.
            Dim outline = If(ContrastingDotColor(fillColor) = Color.Black, Color.White, Color.Black)
            Using pen = New Pen(outline, 2) With {.LineJoin = Drawing2D.LineJoin.Round}
                g.DrawPath(pen, path)
            End Using
            Using brush = New SolidBrush(fillColor)
                g.FillPath(brush, path)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Couleur du nom d'un joueur : la couleur de ses dames si elle se distingue assez
    ''' de la bordure, sinon celle des dames adverses, sinon noir ou blanc selon la bordure.
    ''' </summary>
    Private Function CouleurNomLisible(couleurDames As Color) As Color
        Dim background = BordureRenderColor
        ' Euclidean RGB distance to the border colour. On the default SaddleBrown border (139, 69,
        ' 19), a DimGray name (105, 105, 105) is about 99 away, below 120, so the other checker
        ' colour is tried next.
        Dim ecart = Math.Sqrt((CDbl(couleurDames.R) - background.R) ^ 2 +
                              (CDbl(couleurDames.G) - background.G) ^ 2 +
                              (CDbl(couleurDames.B) - background.B) ^ 2)
        If ecart >= EcartMinimalCouleurNomCadre Then Return couleurDames

        ' Sinon, la couleur des dames adverses si elle se distingue assez.
        Dim opposee = If(couleurDames.ToArgb() = BlackCheckerRenderColor.ToArgb(), WhiteCheckerRenderColor, BlackCheckerRenderColor)
        Dim ecartOpposee = Math.Sqrt((CDbl(opposee.R) - background.R) ^ 2 +
                                     (CDbl(opposee.G) - background.G) ^ 2 +
                                     (CDbl(opposee.B) - background.B) ^ 2)
        If ecartOpposee >= EcartMinimalCouleurNomCadre Then Return opposee

        ' Noir/blanc si les deux couleurs sont trop proches du fond.
        Return If(0.299 * background.R + 0.587 * background.G + 0.114 * background.B < 128, Color.White, Color.Black)
    End Function

    Private Sub DrawPlayerNames(g As Graphics)
        Dim cadreW = ClientSize.Width
        Dim cadreH = ClientSize.Height
        Dim indSize = TailleIndicateurTrait
        Dim marginX = MargeIndicateurTrait

        Dim textHW As Single = DimIndicateur(30, 8)
        Dim tailleTrait = TraitEchelle(2.5F, 1.5F)
        Dim decalageTrait = TraitEchelle(4.0F, 2.0F)
        Dim epaisseurTokenTrait = TraitEchelle(4.0F, 2.0F)

        Using font = New Font("Segoe UI", SF(20), FontStyle.Bold)
            ' Nom des noirs, à gauche de l'indicateur de trait des noirs.
            Dim tailleNomNoir = g.MeasureString(BlackName, font)
            ' Black's name sits beside the top turn indicator and White's beside the bottom one;
            ' inverted, they swap. Each name is vertically centred on the indicator.
            Dim yCentreNoir = If(_affichageInverse, cadreH - indSize - marginX, marginX) + indSize / 2.0F
            ' The name ends textHW pixels left of the indicator column, so long names grow
            ' leftward.
            Dim xTexte = (cadreW - indSize - marginX) - textHW - tailleNomNoir.Width
            Dim yTexte = yCentreNoir - tailleNomNoir.Height / 2
            Dim couleur = CouleurNomLisible(BlackCheckerRenderColor)
            DrawOutlinedText(g, BlackName, font, xTexte, yTexte, couleur)

            ' The player on move gets an underline of the name's width, in the same colour as the
            ' name, just under the text.
            If _currentPlayer = PlayerColor.Black Then
                Using pen = New Pen(couleur, tailleTrait)
                    Dim yTrait = yTexte + tailleNomNoir.Height - epaisseurTokenTrait + decalageTrait
                    g.DrawLine(pen, xTexte, yTrait, xTexte + tailleNomNoir.Width, yTrait)
                End Using
            End If

            ' Nom des blancs, à gauche de l'indicateur de trait des blancs.
            Dim tailleNomBlanc = g.MeasureString(WhiteName, font)
            Dim yCentreBlanc = If(_affichageInverse, marginX, cadreH - indSize - marginX) + indSize / 2.0F
            Dim xTexteBande = (cadreW - indSize - marginX) - textHW - tailleNomBlanc.Width
            Dim yTexteBande = yCentreBlanc - tailleNomBlanc.Height / 2
            Dim couleurBande = CouleurNomLisible(WhiteCheckerRenderColor)
            DrawOutlinedText(g, WhiteName, font, xTexteBande, yTexteBande, couleurBande)

            If _currentPlayer = PlayerColor.White Then
                Using pen = New Pen(couleurBande, tailleTrait)
                    Dim yTrait = yTexteBande + tailleNomBlanc.Height - epaisseurTokenTrait + decalageTrait
                    g.DrawLine(pen, xTexteBande, yTrait, xTexteBande + tailleNomBlanc.Width, yTrait)
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Épaisseur de l'anneau de l'indicateur de trait, à l'échelle du panneau (au moins 3).
    ''' </summary>
    Private ReadOnly Property EpaisseurAnneauIndicateur As Single
        Get
            Return Math.Max(3.0F, EpaisseurAnneauIndicateurBase * BoardScale)
        End Get
    End Property

    ''' <summary>Couleur de l'anneau de l'indicateur de trait : la bordure assombrie si
    ''' les dames se distinguent de la bordure, sinon la couleur lisible du nom.</summary>
    Private Function CouleurAnneauIndicateur(couleurDames As Color) As Color
        Const EcartMinimalCouleurAnneauIndicateur As Double = 120.0

        Dim fond = BordureRenderColor
        Dim ecart = Math.Sqrt((CDbl(couleurDames.R) - fond.R) ^ 2 +
                              (CDbl(couleurDames.G) - fond.G) ^ 2 +
                              (CDbl(couleurDames.B) - fond.B) ^ 2)
        ' When the checker colour already stands out from the border by 120 or more, the ring is
        ' the border darkened to 60%. Otherwise it uses the name colour, so the disc still has a
        ' visible edge.
        If ecart >= EcartMinimalCouleurAnneauIndicateur Then
            Return DarkenColor(fond, 0.6)
        End If
        Return CouleurNomLisible(couleurDames)
    End Function

    Private ReadOnly Property TailleIndicateurTrait As Integer
        Get
            Return DimIndicateur(50, 18)
        End Get
    End Property
    Private ReadOnly Property MargeIndicateurTrait As Integer
        Get
            Return DimIndicateur(5, 2)
        End Get
    End Property

    Private Sub DrawTurnIndicators(g As Graphics)
        ' The indicator is shown in automatic mode, when CurrentTurn has a value, or when both
        ' dice show a face.
        If Not (ModeAutomatique OrElse CurrentTurn.HasValue OrElse (_dice1Value <> 0 AndAlso _dice2Value <> 0)) Then Exit Sub

        Dim size = TailleIndicateurTrait
        Dim margin = MargeIndicateurTrait

        ' White's disc goes in the bottom-right corner and Black's in the top-right corner, and
        ' YMiroir swaps these corners when the board is inverted.
        If _currentPlayer = PlayerColor.White Then
            Dim blancRect = New Rectangle(ClientSize.Width - size - margin,
                                  YMiroir(ClientSize.Height - size - margin, size),
                                  size, size)
            Using brush = New SolidBrush(WhiteCheckerRenderColor)
                Using pen = New Pen(CouleurAnneauIndicateur(WhiteCheckerRenderColor), EpaisseurAnneauIndicateur)
                    g.FillEllipse(brush, blancRect)
                    g.DrawEllipse(pen, blancRect)
                End Using
            End Using
        ElseIf _currentPlayer = PlayerColor.Black Then
            Dim noirRect = New Rectangle(ClientSize.Width - size - margin, YMiroir(margin, size), size, size)
            Using brush = New SolidBrush(BlackCheckerRenderColor)
                Using pen = New Pen(CouleurAnneauIndicateur(BlackCheckerRenderColor), EpaisseurAnneauIndicateur)
                    g.FillEllipse(brush, noirRect)
                    g.DrawEllipse(pen, noirRect)
                End Using
            End Using
        End If
    End Sub

    Private Sub DrawUndoButton(g As Graphics)
        ' In automatic mode the rectangle is emptied, so OnMouseClick cannot raise UndoRequested.
        If ModeAutomatique Then
            _undoButtonRect = Rectangle.Empty
            Exit Sub
        End If

        Const DimUndoButonBase As Integer = 40
        ' The button is centred horizontally at the bottom edge, inside the frame margin under the
        ' board.
        Dim btnSize = SD(DimUndoButonBase, 16), btnX = (ClientSize.Width - btnSize) \ 2,
            btnY = ClientSize.Height - btnSize - DimIndicateur(6, 2)
        _undoButtonRect = New Rectangle(btnX, btnY, btnSize, btnSize)

        Using brush = New SolidBrush(Color.FromArgb(200, 40, 40, 40))
            g.FillEllipse(brush, _undoButtonRect)
        End Using
        Using pen = New Pen(Color.Gold, TraitEchelle(2, 1))
            g.DrawEllipse(pen, _undoButtonRect)
        End Using

        Dim cx = btnX + btnSize / 2.0F, cy = btnY + btnSize / 2.0F
        Dim r = btnSize * 0.28F
        Using pen = New Pen(Color.White, TraitEchelle(4, 1.5F))
            pen.CustomEndCap = New Drawing2D.AdjustableArrowCap(4, 4, True)
            ' An arc of 320° starting at 120° with an arrow cap draws the circular undo symbol.
            g.DrawArc(pen, cx - r, cy - r, r * 2, r * 2, 120, 320)
        End Using
    End Sub

    ''' <summary>Bandeau du mode édition rappelant les commandes de la souris.</summary>
    Private Sub DrawBandeauEdition(g As Graphics)
        ' Reminds the user of the mouse actions that OnMouseDown and OnMouseUp implement in
        ' edition mode, using the two configured colour names.
        Dim texte = "CORRECTION DE LA POSITION — clic gauche : " & NomEditionBlanc &
                    " · clic droit : " & NomEditionNoir &
                    " · hauteur du clic = nombre de dames · base = vider · glisser = déplacer"
        Using font = New Font("Segoe UI", SF(11), FontStyle.Bold)
            Using fond = New SolidBrush(Color.FromArgb(215, 160, 40, 40))
                Using pinceau = New SolidBrush(Color.White)
                    Dim taille = g.MeasureString(texte, font)
                    Dim cadre = New RectangleF((ClientSize.Width - taille.Width) / 2.0F - 10, 4,
                                            taille.Width + 20, taille.Height + 6)
                    g.FillRectangle(fond, cadre)
                    g.DrawString(texte, font, pinceau, cadre.X + 10, cadre.Y + 3)
                End Using
            End Using
        End Using
    End Sub

    Private Sub DrawBandeauCorrectionCoup(g As Graphics)
        Using font = New Font("Segoe UI", SF(11), FontStyle.Bold)
            Using fond = New SolidBrush(Color.FromArgb(225, 190, 20, 20))
                Using pinceau = New SolidBrush(Color.White)
                    Dim largeurAutorisee = Math.Max(1, ClientSize.Width - 40)
                    ' The text wraps at the panel width minus 40. The red background then fits the
                    ' measured block and is centred near the top.
                    Dim dimension = g.MeasureString(_bandeauCorrectionCoup, font, largeurAutorisee)
                    Dim cadre = New RectangleF((ClientSize.Width - dimension.Width) / 2 - 10, 4, dimension.Width + 20, dimension.Height + 6)
                    g.FillRectangle(fond, cadre)
                    g.DrawString(_bandeauCorrectionCoup, font, pinceau, New RectangleF(cadre.X + 10, cadre.Y + 3, dimension.Width + 1, dimension.Height + 1))
                End Using
            End Using
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        ' Edition mode handles the press here and never reaches the normal handling below. A right
        ' press at once sets black checkers on a point, and a left press on a point or the bar
        ' waits for mouse up.
        If _modeEdition Then
            Dim cible = CibleEdition(e.Location)
            If cible >= 0 Then
                If e.Button = MouseButtons.Right Then
                    ' A right click on the bar or the bear-off zone does nothing, because only
                    ' points 1 to 24 can receive a count.
                    If cible > 0 Then
                        RaiseEvent EditionClic(Me, ClicEdition(cible, PlayerColor.Black, e.Location))
                    End If
                ElseIf e.Button = MouseButtons.Left AndAlso cible > 0 Then
                    ' Début d'un glissé ou d'un simple clic : tranché au relâchement.
                    _dragSourcePoint = cible
                    _dragStartLocation = e.Location
                    _dragCurrentLocation = e.Location
                    _isDragging = False
                End If
            End If
            Exit Sub
        End If

        ' Avertissement affiché ou revalidation attendue : un clic gauche
        ' demande une revérification de la position.
        If Not String.IsNullOrEmpty(_warningMessage) OrElse _revalidationSurClic Then
            ' Only a left click asks for revalidation, but any button ends the handler here.
            If e.Button = MouseButtons.Left Then RaiseEvent RevalidationRequested(Me, EventArgs.Empty)
            Exit Sub
        End If

        If InspectionMode Then Exit Sub

        ' Captured before the click is handled, so a click that starts, accepts or rejects an
        ' offer is consumed as well: either state being true stops the rest of the handler.
        Dim etaitEnProposition = _doublingCubeProposed

        ' In automatic mode the cube can only be answered, not offered, by clicking.
        If Not ModeAutomatique OrElse _doublingCubeProposed Then HandleDoublingCubeClick(e)

        ' Un clic lié au videau ne sert pas à autre chose.
        If etaitEnProposition OrElse _doublingCubeProposed Then Exit Sub

        If e.Button = MouseButtons.Left Then
            ' Priority order: dice, then bear-off zone, then points, then the bar.
            If HitTestDice(e.Location) Then
                RaiseEvent DiceClicked(Me, EventArgs.Empty)
                Exit Sub
            End If

            If _bearOffRect.Contains(e.Location) Then
                RaiseEvent BearOffRequested(Me, EventArgs.Empty)
                Exit Sub
            End If

            Dim hitPoint = HitTestPoint(e.Location)
            ' A press on a point only records the source. Whether it was a click or a drag is
            ' decided at mouse up.
            If hitPoint > 0 Then
                _dragSourcePoint = hitPoint
                _dragStartLocation = e.Location
                _dragCurrentLocation = e.Location
                _isDragging = False
            ElseIf GetBarRect().Contains(e.Location) AndAlso
                   _boardManager.GetBarCount(_currentPlayer) > 0 Then
                ' The bar becomes a source (25) only when the player on move has checkers there.
                _dragSourcePoint = 25
                _dragStartLocation = e.Location
                _dragCurrentLocation = e.Location
                _isDragging = False
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        ' Inspection mode stops drag tracking outside edition, and no pending press means there is
        ' nothing to track.
        If InspectionMode AndAlso Not _modeEdition Then Exit Sub
        If _dragSourcePoint = 0 Then Exit Sub

        If Not _isDragging Then
            Dim dx = e.Location.X - _dragStartLocation.X
            Dim dy = e.Location.Y - _dragStartLocation.Y
            ' Once the threshold is passed, the flag stays true until mouse up, even if the
            ' pointer comes back near the start.
            If dx * dx + dy * dy >= DragThreshold * DragThreshold Then
                _isDragging = True
            End If
        End If

        If _isDragging Then
            _dragCurrentLocation = e.Location
            ' Repaints only while dragging, so the ghost follows the pointer without redrawing on
            ' every hover.
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)

        If _modeEdition Then
            If _dragSourcePoint <> 0 Then
                Dim depart = _dragSourcePoint
                Dim aDeplace = _isDragging
                ' The drag state is cleared before the events are raised, so a repaint triggered
                ' by a handler no longer shows the ghost.
                _dragSourcePoint = 0
                _isDragging = False
                Invalidate()
                If Not aDeplace Then
                    ' Clic sans déplacement : clic d'édition au point d'appui.
                    RaiseEvent EditionClic(Me, ClicEdition(depart, PlayerColor.White, _dragStartLocation))
                Else
                    Dim cible = CibleEdition(e.Location)
                    ' A drop outside any target (-1) or back on the source raises nothing.
                    If cible >= 0 AndAlso cible <> depart Then
                        RaiseEvent EditionDeplacer(Me, New CheckerDraggedEventArgs(depart, cible))
                    End If
                End If
            End If
            Exit Sub
        End If

        ' Inspection mode and releases without a recorded press end here.
        If InspectionMode OrElse _dragSourcePoint = 0 Then Exit Sub

        Dim sourcePoint = _dragSourcePoint
        Dim wasDragging = _isDragging

        ' As in edition mode, state is reset before any event is raised.
        _dragSourcePoint = 0
        _isDragging = False
        Invalidate()

        If Not wasDragging Then
            ' Clic sans déplacement : simple sélection du point.
            RaiseEvent PointClicked(Me, New PointClickedEventArgs(sourcePoint))
        Else
            ' The bear-off zone is tested first and reported as target 0. Dropping on the bar or
            ' outside the points raises no event.
            If _bearOffRect.Contains(e.Location) Then
                RaiseEvent CheckerDragged(Me, New CheckerDraggedEventArgs(sourcePoint, 0))
            Else
                Dim targetPoint = HitTestPoint(e.Location)
                If targetPoint > 0 Then
                    RaiseEvent CheckerDragged(Me, New CheckerDraggedEventArgs(sourcePoint, targetPoint))
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)

        ' The undo button is ignored in edition and inspection modes.
        If _modeEdition OrElse InspectionMode Then Exit Sub

        If _undoButtonRect.Contains(e.Location) Then
            RaiseEvent UndoRequested(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' All sizes and positions derive from ClientSize, so the whole board is repainted after a
        ' resize.
        Invalidate()
    End Sub

    Public Function HitTestPoint(pt As Point) As Integer
        ' Returns the first point whose rectangle contains the location, or 0. The bar and the
        ' bear-off zone are tested separately by the callers.
        For pointNo = 1 To 24
            Dim rc = GetPointRect(pointNo)
            If rc.Contains(pt) Then Return pointNo
        Next
        Return 0
    End Function

    ''' <summary>Construit l'événement de clic d'édition : le nombre de dames dépend de la
    ''' hauteur du clic dans le point ; un clic près de la base vide le point.</summary>
    Private Function ClicEdition(cible As Integer, couleur As PlayerColor, pt As Point) As EditionClicEventArgs
        ' Only points 1 to 24 get a count. Any other target gets -1 and the full flag False.
        If cible < 1 OrElse cible > 24 Then Return New EditionClicEventArgs(cible, couleur, -1, False)
        Dim rect = GetPointRect(cible)
        ' Same checker height as DrawCheckers, at least 1 pixel, so the click height maps onto the
        ' drawn stack.
        Dim cote = Math.Max(1, Math.Min(rect.Width - 2, rect.Height \ 5))
        ' Distance du clic à la base du point.
        Dim profondeur = If(rect.Top < ClientSize.Height \ 2,
                            pt.Y - rect.Top, rect.Bottom - pt.Y)
        ' A click closer to the base than 30% of a checker empties the point. With 74-pixel
        ' checkers this is any click within 22 pixels of the base.
        If profondeur < FractionBaseEffacement * cote Then Return New EditionClicEventArgs(cible, couleur, 0, False)
        ' Example with 74-pixel checkers: 100 pixels deep gives 100 \ 74 + 1 = 2 checkers. At 400
        ' pixels the result is capped at 5, and the full flag is set.
        Dim couches As Integer = Math.Min(5, profondeur \ cote + 1)
        Return New EditionClicEventArgs(cible, couleur, couches, couches = 5)
    End Function

    ''' <summary>Cible d'un appui ou d'un relâchement en édition : un point, la barre
    ''' (25), les sorties (0) ; -1 si dehors.</summary>
    Private Function CibleEdition(pt As Point) As Integer
        ' Points come first, then the bar (25), then the bear-off zone (0), and -1 for anywhere
        ' else.
        Dim p = HitTestPoint(pt)
        If p > 0 Then Return p
        If GetBarRect().Contains(pt) Then Return 25
        If _bearOffRect.Contains(pt) Then Return 0
        Return -1
    End Function

    ''' <summary>Affiche le videau et indique si le joueur au trait peut doubler.</summary>
    Public Sub EnableDoublingCube(Optional allowDoubling As Boolean = True)
        ' Also ends any pending offer, without restoring the saved state as
        ' AnnulerPropositionVideau does.
        _doublingCubeVisible = True
        _currentPlayerCanDouble = allowDoubling
        _doublingCubeProposed = False
        Invalidate()
    End Sub

    ''' <summary>Masque le videau.</summary>
    Public Sub DisableDoublingCube()
        ' Hides the cube and removes the right to double. Value and owner are kept for a later
        ' EnableDoublingCube.
        _doublingCubeVisible = False
        _currentPlayerCanDouble = False
        _doublingCubeProposed = False
        Invalidate()
    End Sub

    ''' <summary>Remet le videau à 1, au centre, masqué.</summary>
    Public Sub ResetDoublingCube()
        ' Value 1, centred and hidden, with no stored place. It must be shown again with
        ' EnableDoublingCube or ShowDoublingCubeNeutral.
        _cubeVal = 1
        _cubeOwnerField = "center"
        _placeVideauPossede = Nothing
        _doublingCubeVisible = False
        _currentPlayerCanDouble = False
        _doublingCubeProposed = False
        Invalidate()
    End Sub

    ''' <summary>État du videau, sauvegardé puis restauré (cf. SauvegarderEtatVideau).</summary>
    Public Class EtatVideauPlateau
        ''' <summary>
        ''' The snapshot excludes the offer and the offerers. Restoring it always ends any pending
        ''' offer.
        ''' </summary>
        Friend Valeur As Integer
        Friend Proprietaire As String
        Friend Place As String
        Friend PlacePour As String
        Friend Visible As Boolean
        Friend PeutDoubler As Boolean
    End Class

    ''' <summary>Sauvegarde l'état du videau.</summary>
    Public Function SauvegarderEtatVideau() As EtatVideauPlateau
        Return New EtatVideauPlateau With {
            .Valeur = _cubeVal,
            .Proprietaire = _cubeOwnerField,
            .Place = _placeVideauPossede,
            .PlacePour = _placeVideauPossedePour,
            .Visible = _doublingCubeVisible,
            .PeutDoubler = _currentPlayerCanDouble}
    End Function

    ''' <summary>Restitue un état précédemment sauvegardé (cf. SauvegarderEtatVideau).
    ''' Pas d'effet si l'état vaut Nothing.</summary>
    Public Sub RestaurerEtatVideau(etat As EtatVideauPlateau)
        If etat Is Nothing Then Exit Sub
        _cubeVal = etat.Valeur
        ' An empty owner is restored as "center", matching the rule of the CubeOwner setter.
        _cubeOwnerField = If(String.IsNullOrEmpty(etat.Proprietaire), "center", etat.Proprietaire)
        _placeVideauPossede = etat.Place
        _placeVideauPossedePour = etat.PlacePour
        _doublingCubeVisible = etat.Visible
        _currentPlayerCanDouble = etat.PeutDoubler
        _doublingCubeProposed = False
        Invalidate()
    End Sub

    ''' <summary>Affiche le videau neutre, à 1, au centre.</summary>
    Public Sub ShowDoublingCubeNeutral()
        ' Shows a fresh cube at 1 and leaves CanDouble as it was.
        _cubeVal = 1
        _cubeOwnerField = "center"
        _placeVideauPossede = Nothing
        _doublingCubeVisible = True
        _doublingCubeProposed = False
        Invalidate()
    End Sub

    ''' <summary>Propose le videau pour le joueur au trait, si c'est permis.</summary>
    Public Function TriggerDoublingProposal() As Boolean
        ' Same checks as a click on the cube: visible and idle, right to double, maximum not
        ' reached, and cube centred or owned by the player on move. Returns False without any
        ' change when one of them fails.
        If Not _doublingCubeVisible OrElse _doublingCubeProposed Then Return False
        If Not _currentPlayerCanDouble OrElse VideauMaximumAtteint() Then Return False

        ' Seul le propriétaire du videau peut doubler (tout le monde s'il est au centre).
        If _cubeOwnerField <> "center" AndAlso
           If(_cubeOwnerField = "white", 0, 1) <> CInt(_currentPlayer) Then Return False

        ShowDoublingProposal()
        Invalidate()
        Return True
    End Function
    ''' <summary>Accepte la proposition de videau en cours, comme le bouton « Prend ».</summary>
    Public Function AccepterPropositionVideau(Optional placePhoto As String = Nothing) As Boolean
        ' Same effect as the "Prend" button. It returns False and changes nothing when no offer is
        ' pending.
        If Not _doublingCubeProposed Then Return False
        AcceptDoublingProposal(placePhoto)
        Return True
    End Function

    ''' <summary>Refuse la proposition de videau en cours, comme le bouton « Passe »,
    ''' sans message.</summary>
    Public Function RefuserPropositionVideau() As Boolean
        ' Same as "Passe" but without the message box, so callers can report the outcome
        ' themselves.
        If Not _doublingCubeProposed Then Return False
        RejectDoublingProposal(False)
        Return True
    End Function

    ''' <summary>Annule la proposition de videau en cours et rétablit l'état d'avant.</summary>
    Public Function AnnulerPropositionVideau() As Boolean
        ' An offer never changes value or owner, so restoring visibility and the two offerers
        ' brings back the state before ShowDoublingProposal.
        If Not _doublingCubeProposed Then Return False
        _doublingCubeProposed = False
        _doublingCubeVisible = _doublingCubeVisibleAvantProposition
        _doublingOfferedBy = _doublingOfferedByAvantProposition
        _cubeOfferedBy = _cubeOfferedByAvantProposition
        Invalidate()
        Return True
    End Function

    Private Function HitTestDice(location As Point) As Boolean
        If _dice1Value = 0 AndAlso _dice2Value = 0 Then Return False

        Dim zone = ZoneDes()
        ' The dice rectangle is enlarged by 10 pixels on every side. Outside automatic mode it
        ' also grows downward to cover the "Cliquez pour valider" caption.
        zone.Inflate(AgrandissementVideauBandeDroite, AgrandissementVideauBandeDroite)
        If Not ModeAutomatique Then zone.Height += SD(30, 16)
        Return zone.Contains(location)
    End Function

    Private Function ZoneDes() As Rectangle
        Dim cote = SD(48, 24), gap = EcartDamesBarreVideau, centre = CentreDes()
        Dim cx = centre.X
        Dim cy = centre.Y
        ' Example at scale 1: two 48-pixel dice with a 20-pixel gap give a 116 × 48 rectangle
        ' centred on CentreDes.
        Return New Rectangle(cx - cote - gap \ 2, cy - cote \ 2, cote * 2 + gap, cote)
    End Function

    Private Shared Function GeometrieFleche(w As Integer, h As Integer) As (LargeurFleche As Integer, HauteurFleche As Integer)
        ' A shared copy of the arrow-size formula used by GetPointRect, for any panel size. It
        ' leaves out the leftover width that GetPointRect gives the last column.
        Dim echelle = Math.Max(0.4F, Math.Min(w / RefWidth, h / RefHeight))
        Dim marge = Math.Max(30, CInt(80 * echelle))
        Dim bandW = Math.Max(40, w \ 16)
        Dim largeur = Math.Max(EcartDamesBarreVideau, (w - 2 * marge - bandW) \ 2 \ 6)
        Dim hauteur = (h - 2 * marge) \ 2
        Return (largeur, hauteur)
    End Function

    ''' <summary>
    ''' Largeur de panneau, à partir de 200, au-delà de laquelle les flèches deviennent
    ''' plus larges que le cinquième de leur hauteur (plus 2) pour la hauteur donnée ;
    ''' la largeur disponible si elle n'est pas trop large ou si même 200 l'est.
    ''' </summary>
    Public Function LargeurIdeale(largeurDisponible As Integer, hauteur As Integer) As Integer
        ' An arrow counts as too wide when its width exceeds a fifth of its height plus 2. Example
        ' at 1400 × 900: width 96 against 370 \ 5 + 2 = 76, so the search runs.
        If largeurDisponible <= 0 OrElse hauteur <= 0 Then Return largeurDisponible
        Dim tropLarge As Func(Of Integer, Boolean) = Function(w) GeometrieFleche(w, hauteur).LargeurFleche > GeometrieFleche(w, hauteur).HauteurFleche \ 5 + 2
        If Not tropLarge(largeurDisponible) Then Return largeurDisponible
        ' Binary search between 200 and the available width. lo stays not too wide and hi too
        ' wide, so the loop returns the largest width found without wide arrows.
        Dim lo = 200, hi = largeurDisponible
        If tropLarge(lo) Then Return largeurDisponible
        While hi - lo > 1
            Dim milieu = (lo + hi) \ 2
            If tropLarge(milieu) Then hi = milieu Else lo = milieu
        End While
        Return lo
    End Function

    ' Centre des dés : milieu de la moitié droite pour les blancs, de la moitié gauche sinon.
    Private Function CentreDes() As Point
        Dim w = ClientSize.Width, h = ClientSize.Height
        Dim marge = SD(80, 30)
        Dim bandW = Math.Max(40, w \ 16)
        Dim sideFrameWidth = (w - 2 * marge - bandW) \ 2
        Dim cxGauche = marge + sideFrameWidth \ 2
        Dim cxDroite = marge + sideFrameWidth + bandW + sideFrameWidth \ 2
        ' White's dice go to the centre of the right half and everyone else's to the left half, at
        ' mid-height. At 1400 × 900 the two centres are x = 368 and x = 1031.
        Dim joueur = If(DiceOwner = PlayerColor.Aucun, _currentPlayer, DiceOwner)
        Dim centre = New Point(If(joueur = PlayerColor.White, cxDroite, cxGauche), h \ 2)
        Return CentreDesHorsLogo(centre, joueur <> PlayerColor.White)
    End Function

    Private Function CentreDesHorsLogo(centre As Point, moitieGaucheDes As Boolean) As Point
        ' Returns the centre unchanged.
        Return centre
    End Function

    Private Function GetPointRect(pointNo As Integer) As Rectangle
        ' Works from the visual position, so the whole layout below follows the inversion.
        pointNo = PointVisuel(pointNo)
        Dim w = ClientSize.Width
        Dim h = ClientSize.Height

        Dim marge = SD(80, 30)
        Dim bandW = Math.Max(40, w \ 16)
        Dim sideFrameWidth = (w - 2 * marge - bandW) \ 2
        Dim largeurFleche = Math.Max(EcartDamesBarreVideau, sideFrameWidth \ 6)
        ' Each arrow spans half of the inner height. At 1400 × 900: (900 − 160) \ 2 = 370.
        Dim actualTaille = (h - 2 * marge) \ 2

        Dim rightStart = marge + sideFrameWidth
        ' Width left over after six equal arrows. The rightmost column of each half absorbs it.
        ' Example at 1000 × 700: halves of 412 and arrows of 68 leave 4, so that column is 72
        ' wide.
        Dim reste = sideFrameWidth - 6 * largeurFleche
        ' Visual 13–18 run left to right along the top-left and 19–24 along the top-right. 1–6 and
        ' 7–12 run right to left along the bottom-right and bottom-left. Example at 1400 × 900:
        ' point 13 is (80, 80, 96, 370) and point 1 is (1223, 450, 96, 370).
        If pointNo >= 13 AndAlso pointNo <= 18 Then
            Dim col = pointNo - 13
            Dim xstart = marge + col * largeurFleche
            Dim largeur = If(col = 5, largeurFleche + reste, largeurFleche)
            Return New Rectangle(xstart, marge, largeur, actualTaille)
        ElseIf pointNo >= 19 AndAlso pointNo <= 24 Then
            Dim col = pointNo - 19
            Dim xstart = rightStart + bandW + col * largeurFleche
            Dim largeur = If(col = 5, largeurFleche + reste, largeurFleche)
            Return New Rectangle(xstart, marge, largeur, actualTaille)
        ElseIf pointNo >= 1 AndAlso pointNo <= 6 Then
            Dim col = 6 - pointNo
            Dim xstart = rightStart + bandW + col * largeurFleche
            Dim largeur = If(col = 5, largeurFleche + reste, largeurFleche)
            Return New Rectangle(xstart, h - marge - actualTaille, largeur, actualTaille)
        ElseIf pointNo >= 7 AndAlso pointNo <= 12 Then
            Dim col = 12 - pointNo
            Dim xstart = marge + col * largeurFleche
            Dim largeur = If(col = 5, largeurFleche + reste, largeurFleche)
            Return New Rectangle(xstart, h - marge - actualTaille, largeur, actualTaille)
        Else
            ' The bar (25), the off position (0) and any other number get Empty, which callers
            ' treat as "no point".
            Return Rectangle.Empty
        End If
    End Function

    Private Shared Function LightenColor(c As Color, factor As Double) As Color
        ' Moves each channel toward 255 by the given fraction. For example, 100 with factor 0.55
        ' becomes 100 + 155 × 0.55 ≈ 185.
        Return Color.FromArgb(CInt(c.A),
                              CInt(c.R + (255 - c.R) * factor),
                              CInt(c.G + (255 - c.G) * factor),
                              CInt(c.B + (255 - c.B) * factor))
    End Function

    Private Shared Function DarkenColor(c As Color, factor As Double) As Color
        ' Scales each channel toward 0. For example, 200 with factor 0.4 becomes 80; alpha is
        ' kept.
        Return Color.FromArgb(CInt(c.A),
                              CInt(c.R * factor),
                              CInt(c.G * factor),
                              CInt(c.B * factor))
    End Function

    Private Sub DrawBeveledFrame(g As Graphics, rect As Rectangle,
                             baseColor As Color, thickness As Integer,
                             Optional inset As Boolean = False)
        ' Raised frames have a light top-left and a dark bottom-right edge; inset frames swap the
        ' two.
        Dim highlight = LightenColor(baseColor, 0.55)
        Dim shadow = DarkenColor(baseColor, 0.4)
        Dim topLeftColor = If(inset, shadow, highlight)
        Dim bottomRightColor = If(inset, highlight, shadow)

        Using penTopLeft = New Pen(topLeftColor, thickness),
              penBottomRight = New Pen(bottomRightColor, thickness)
            g.DrawLine(penTopLeft, rect.Left, rect.Top, rect.Right, rect.Top)
            g.DrawLine(penTopLeft, rect.Left, rect.Top, rect.Left, rect.Bottom)
            g.DrawLine(penBottomRight, rect.Left, rect.Bottom, rect.Right, rect.Bottom)
            g.DrawLine(penBottomRight, rect.Right, rect.Top, rect.Right, rect.Bottom)
        End Using
    End Sub

    Private Sub FillChecker3D(g As Graphics, rect As Rectangle, baseColor As Color, borderColor As Color)
        ' The gradient starts from a lightened centre placed at 35% across and 30% down, giving
        ' the checker an off-centre highlight before the border ring is drawn.
        Using path = New Drawing2D.GraphicsPath()
            path.AddEllipse(rect)
            Using brush = New Drawing2D.PathGradientBrush(path)
                brush.CenterColor = LightenColor(baseColor, 0.55)
                brush.CenterPoint = New PointF(rect.X + rect.Width * 0.35F,
                                               rect.Y + rect.Height * 0.3F)
                brush.SurroundColors = {DarkenColor(baseColor, 0.8)}
                g.FillPath(brush, path)
            End Using
        End Using

        Using pen = New Pen(borderColor, 2)
            g.DrawEllipse(pen, rect)
        End Using
    End Sub

    Private Sub DrawTotalSurDame(g As Graphics, rect As Rectangle, total As Integer, couleurDame As Color)
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Exit Sub

        Dim texte = total.ToString()
        ' Chiffre noir ou blanc selon la luminance de la dame, bordé de la couleur opposée.
        Dim couleurTexte = ContrastingDotColor(LightenColor(couleurDame, SaturationMaxFonceeGrise))
        Dim couleurContour = If(couleurTexte.ToArgb() = Color.Black.ToArgb(), Color.White, Color.Black)
        ' Single digits use 60% of the checker height and longer totals 50%, with a minimum of 8.
        Dim taillePolice = Math.Max(8.0F, rect.Height * If(texte.Length > 1, 0.5F, 0.6F))

        ' Le texte est converti en tracé, dessiné avec un contour puis rempli.
        Using chemin = New Drawing2D.GraphicsPath()
            Using format = New StringFormat With {.Alignment = StringAlignment.Center,
                                                  .LineAlignment = StringAlignment.Center}
                Using family = New FontFamily("Segoe UI")
                    ' Style 1 is FontStyle.Bold. The text becomes a path, so it can be outlined
                    ' and then filled.
                    chemin.AddString(texte, family, 1, taillePolice,
                                     New RectangleF(rect.X, rect.Y, rect.Width, rect.Height), format)

                    Using contour = New Pen(couleurContour, Math.Max(2.0F, taillePolice / 8.0F))
                        contour.LineJoin = Drawing2D.LineJoin.Round
                        g.DrawPath(contour, chemin)
                    End Using

                    Using brush = New SolidBrush(couleurTexte)
                        g.FillPath(brush, chemin)
                    End Using
                End Using
            End Using
        End Using
    End Sub


    Private Sub DrawFrame(g As Graphics)
        ' The rectangle is one pixel smaller than the client area, so its right and bottom lines
        ' stay visible.
        Dim rect = New Rectangle(0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        DrawBeveledFrame(g, rect, BordureRenderColor, SD(4, 2), True)
    End Sub

    Private Sub DrawBoardBackground(g As Graphics)
        Dim w = ClientSize.Width
        Dim h = ClientSize.Height

        ' Uses SD(78, 28) where GetPointRect uses SD(80, 30). At scale 1 the fill and the inset
        ' frame therefore start 2 pixels outside the arrows.
        Dim marge = SD(78, 28)
        Dim bandW = Math.Max(40, w \ 16)
        Dim sideFrameWidth = (w - 2 * marge - bandW) \ 2
        Dim largeurFleche = Math.Max(EcartDamesBarreVideau, sideFrameWidth \ 6)
        Dim actualTaille = (h - 2 * marge) \ 2

        Using brushBoard = New SolidBrush(FondRenderColor)
            ' Fills six columns of arrow width in each of the four quarters, leaving the bar strip
            ' free for DrawBar.
            For col = 0 To 5
                Dim x1 = marge + col * largeurFleche
                Dim x2 = marge + sideFrameWidth + bandW + col * largeurFleche

                Dim bottomLeft = New Rectangle(x1, h - marge - actualTaille, largeurFleche, actualTaille)
                Dim bottomRight = New Rectangle(x2, h - marge - actualTaille, largeurFleche, actualTaille)
                Dim topLeft = New Rectangle(x1, marge, largeurFleche, actualTaille)
                Dim topRight = New Rectangle(x2, marge, largeurFleche, actualTaille)

                g.FillRectangle(brushBoard, bottomRight)
                g.FillRectangle(brushBoard, bottomLeft)
                g.FillRectangle(brushBoard, topLeft)
                g.FillRectangle(brushBoard, topRight)
            Next col
        End Using

        ' The inset frame marks the board's outer edge around both halves and the bar.
        Dim outerRect = New Rectangle(marge, marge, w - 2 * marge - 1, h - 2 * marge - 1)
        DrawBeveledFrame(g, outerRect, BordureRenderColor, SD(4, 2), True)
    End Sub

    Private Sub DrawBar(g As Graphics)
        If _boardManager Is Nothing Then Exit Sub

        Dim barRect = GetBarRect()
        Dim barX = barRect.X
        Dim barWidth = barRect.Width
        Using brush = New SolidBrush(BordureRenderColor)
            Using pen = New Pen(BordureRenderColor, 2)
                g.FillRectangle(brush, barRect)
                g.DrawRectangle(pen, barRect)
            End Using
        End Using

        Dim blancsSurLaBarre = _boardManager.GetBarCount(PlayerColor.White)
        Dim noirsSurLaBarre = _boardManager.GetBarCount(PlayerColor.Black)

        Dim checkerSize = barWidth - 4
        ' The central square is as tall as the bar is wide. Example with bar (656, 80, 87, 740):
        ' checkers of 83, square at y = 406, white stack starting at 513 and black top checker at
        ' 303.
        Dim centerY = barRect.Y + (barRect.Height - barWidth) \ 2
        Dim blackEndY = centerY + barWidth
        Dim spacing = SD(EcartDamesBarreVideau, 6)
        Dim blackBasePosition = blackEndY + spacing
        Dim blackTopSpace = centerY - spacing - checkerSize
        Dim blackBottomSpace = barRect.Bottom - 2 - blackBasePosition
        Dim whiteTopSpace = blackTopSpace + checkerSize - (barRect.Top + 2)

        ' Step between stacked checkers: a quarter of the free space beyond one checker, clamped
        ' between 4 and a full checker. With 305 pixels free this is (305 − 83) \ 4 = 55, so
        ' stacks overlap when space runs short.
        Dim gapBase = Math.Max(4, Math.Min(checkerSize, (blackBottomSpace - checkerSize) \ 4))
        Dim gapHaut = Math.Max(4, Math.Min(checkerSize, (whiteTopSpace - checkerSize) \ 4))

        For i = 0 To Math.Min(blancsSurLaBarre, 5) - 1
            Dim y = blackBasePosition + i * gapBase
            ' White checkers stack downward below the square and black ones upward above it.
            ' YMiroir flips both when the board is inverted.
            Dim checkerRect = New Rectangle(barX + 2, YMiroir(y, checkerSize), checkerSize, checkerSize)
            FillChecker3D(g, checkerRect, WhiteCheckerRenderColor, BordureRenderColor)
            ' As on the points, only five are drawn, and the fifth shows the total.
            If blancsSurLaBarre > 5 AndAlso i = 4 Then
                DrawTotalSurDame(g, checkerRect, blancsSurLaBarre, WhiteCheckerRenderColor)
            End If
        Next i

        For i = 0 To Math.Min(noirsSurLaBarre, 5) - 1
            Dim y = blackTopSpace - i * gapHaut
            Dim checkerRect = New Rectangle(barX + 2, YMiroir(y, checkerSize), checkerSize, checkerSize)
            FillChecker3D(g, checkerRect, BlackCheckerRenderColor, BordureRenderColor)
            If noirsSurLaBarre > 5 AndAlso i = 4 Then
                DrawTotalSurDame(g, checkerRect, noirsSurLaBarre, BlackCheckerRenderColor)
            End If
        Next i
    End Sub

    Private Sub DrawPoints(g As Graphics)
        If _boardManager Is Nothing Then Exit Sub

        ' All 24 triangles and the logos are drawn in the first pass, so DrawPoint is then called
        ' with dessinerTriangle set to False.
        Dim surPlateau = True
        If surPlateau Then
            ' Les 24 flèches et les logos sont dessinés d'abord, les dames et les
            ' numéros ensuite, pour qu'aucune flèche ne recouvre une dame voisine.
            For pointNo = 1 To 24
                DrawPointTriangle(g, GetPointRect(pointNo), PointVisuel(pointNo) >= 13, PointVisuel(pointNo))
            Next
            DrawLogosPlateau(g)
        End If

        For pointNo = 1 To 24
            Dim rc = GetPointRect(pointNo)
            ' Second pass: highlight, error veil, checkers and number for each point, all drawn
            ' over every triangle.
            DrawPoint(g, pointNo, rc, Not surPlateau)
        Next
    End Sub

End Class
