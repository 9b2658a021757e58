' Locates the videau on the capture band of a straightened (warp) image. It builds a pixel mask
' inside the videau zone, cleans it with morphology and scores each outer contour by area, shape
' and the fraction of dark digit pixels inside its convex hull. LocaliserVideauBande drives the
' search: a pass at the calibrated colour first, then, only if that pass measured the image
' without success, a pass for a pale videau of another colour, then the learned videau. The colour
' tests read the shared _warpCalibration and _surfaceVideauReference. VideauEncoreASaPlace later
' reads the Detail text kept in _videauBandePhoto.
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.IO.Compression
Imports System.Net.Mail
Imports Femto.ImportPDN
Imports OpenCvSharp
Imports OpenCvSharp.Dnn
Imports OpenCvSharp.Extensions
Imports Femto.PuissanceQuatre.ModuleVision
Imports Point = OpenCvSharp.Point
Imports Rect = OpenCvSharp.Rect
Imports Size = OpenCvSharp.Size

Partial Public Class frmMatch
    Inherits Form

    ''' <summary> Délai sans détection de bougé après un coup en banc (en secondes). </summary>
    Private Const DelaiDeBougeApresCoupBancSecondes As Double = 300

    ''' <summary>
    ''' Surface en pixels au-dessus de laquelle une tache claire sur la bande (de capture) peut être
    ''' considérée comme un videau d'une autre couleur.
    ''' </summary>
    Private Const SurfaceMinimaleVideauAutreCouleur As Double = 1200

    ''' <summary>
    ''' Fraction minimale de l'enveloppe convexe de la tache couverte de chiffres pour reconnaître le
    ''' videau d'une autre couleur.
    ''' </summary>
    Private Const FractionChiffresMinimaleVideauAutreCouleur As Double = 0.025

    ''' <summary>
    ''' Fraction minimale de chiffres qui suffit pour reconnaître un PETIT videau aux chiffres fins.
    ''' </summary>
    Private Const FractionChiffresMinPetitVideau As Double = 0.01

    ''' <summary>
    ''' Écart de gris minimal sous le gris médian de la tache pour compter un pixel comme chiffre du
    ''' videau.
    ''' </summary>
    Private Const EcartGrisChiffresRelatifs As Integer = 70

    Private Const WM_KEYDOWN As Integer = &H100

    ''' <summary>
    ''' Tolérance en distance couleur RGB de la couleur dominante du videau sur la bande de capture.
    ''' </summary>
    ' Private Const ToleranceCouleurVideauBande As Double = 90

    ''' <summary>
    ''' Écart max du centre de la tache au milieu de l'image pour se considérer au centre, en
    ''' fraction de la hauteur de l'image.
    ''' </summary>
    Private Const ToleranceCentreVideau As Double = 0.09

    ''' <summary>
    ''' Mesure la fraction de pixels de chiffres (plus foncés que le gris médian de la tache, moins
    ''' l'écart de gris) dans l'enveloppe convexe d'une tache.
    ''' </summary>
    ''' <returns>La fraction de chiffres et le gris médian de la tache.</returns>
    Private Function FractionChiffresRelatifsTache(gris As Mat, contour As Point(), Optional ecartGris As Integer = -1) As (Fraction As Double, GrisSeuil As Integer)

        ' Fewer than three points cannot enclose an area, so missing or degenerate input reports a
        ' zero fraction and a zero median.
        If gris Is Nothing OrElse gris.Empty() OrElse contour Is Nothing OrElse contour.Length < 3 Then Return (0, 0)

        ' Both masks are the size of the whole gray image, so contour coordinates index them
        ' directly. The exact blob gives the median, and the hull gives the digit count.
        Using masqueTache = New Mat(gris.Rows, gris.Cols, MatType.CV_8UC1, Scalar.All(0))
            Using masqueEnglobant = New Mat(gris.Rows, gris.Cols, MatType.CV_8UC1, Scalar.All(0))
                Cv2.FillPoly(masqueTache, {contour}, Scalar.All(255))
                ' La fraction de chiffres se mesure sur l'enveloppe convexe, qui englobe les creux du contour.
                Cv2.FillPoly(masqueEnglobant, {Cv2.ConvexHull(contour)}, Scalar.All(255))

                Dim cadre As OpenCvSharp.Rect
                Dim gris_tache As Integer()
                Dim effectifGrisTache As Integer, grisParDessous As Integer, grisMedian As Integer

                cadre = Cv2.BoundingRect(contour)
                ' Clipping the box to the image keeps every At call below inside the matrix.
                cadre = cadre.Intersect(New Rect(0, 0, gris.Cols, gris.Rows))

                ' Histogram of the blob's gray levels, one bin per byte value 0 to 255.
                ReDim gris_tache(255)
                effectifGrisTache = 0

                Dim i As Integer, j As Integer
                ' Only pixels inside the filled contour feed the histogram, so the median reflects
                ' the face itself and not the hull's hollows.
                For i = cadre.Top To cadre.Bottom - 1
                    For j = cadre.Left To cadre.Right - 1
                        If masqueTache.At(Of Byte)(i, j) <> 0 Then
                            gris_tache(gris.At(Of Byte)(i, j)) += 1
                            effectifGrisTache += 1
                        End If
                    Next
                Next

                ' A contour lying wholly outside the image fills no pixel.
                If effectifGrisTache = 0 Then Return (0, 0)

                ' Gris médian de la tache.
                grisParDessous = 0
                grisMedian = 0

                ' The median is the first level whose cumulative count reaches half the pixels,
                ' rounded up: levels 10,10,200,200,200 give a target of 3, a count of 2 at level
                ' 10 and 5 at 200, so the median is 200.
                For gris01 As Integer = 0 To 255
                    grisParDessous += gris_tache(gris01)
                    If grisParDessous >= (effectifGrisTache + 1) \ 2 Then
                        grisMedian = gris01
                        Exit For
                    End If
                Next

                ' A non-positive ecartGris falls back to the default gap of 70: a median of 200
                ' then makes every pixel darker than 130 a digit.
                Dim seuilGris As Integer = grisMedian - If(ecartGris > 0, ecartGris, EcartGrisChiffresRelatifs)
                ' A face darker than the gap has no room for darker digits, so the fraction is 0
                ' but the median is still reported.
                If seuilGris <= 0 Then Return (0, grisMedian)

                Dim effectifEnglobant As Integer, effectifChiffres As Integer

                ' The hull of a point set has the same bounding box as the points, so the clipped
                ' box still covers every hull pixel.
                For i = cadre.Top To cadre.Bottom - 1
                    For j = cadre.Left To cadre.Right - 1
                        If masqueEnglobant.At(Of Byte)(i, j) <> 0 Then
                            effectifEnglobant += 1
                            If gris.At(Of Byte)(i, j) < seuilGris Then effectifChiffres += 1
                        End If
                    Next
                Next

                ' The second item is the median itself, not the threshold; callers subtract the
                ' gap to show the threshold.
                Return (If(effectifEnglobant > 0, CDbl(effectifChiffres) / effectifEnglobant, 0), grisMedian)
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Localise le videau sur la bande de capture : d'abord à sa couleur, puis en videau d'une autre
    ''' couleur, puis avec le videau appris.
    ''' </summary>
    Private Function LocaliserVideauBande(warpFileName As String, Optional fichierControle As String = Nothing) As VideauBande

        ' First pass: calibrated cube colour, or light neutral pixels when the cube colour is not
        ' calibrated.
        Dim videauBandePhoto As VideauBande = LocaliserVideauBandeSelon(warpFileName, fichierControle, False)

        ' On cherche un videau d'une autre couleur.
        If Not videauBandePhoto.Trouve AndAlso videauBandePhoto.Mesuree AndAlso _warpCalibration IsNot Nothing AndAlso _warpCalibration.IsCalibratedCube Then
            Dim videauAutre As VideauBande = LocaliserVideauBandeSelon(warpFileName, Nothing, True)
            If videauAutre.Trouve Then Return videauAutre
        End If

        ' On cherche avec le videau appris.
        If Not videauBandePhoto.Trouve AndAlso videauBandePhoto.Mesuree AndAlso VideauApprisDisponible() Then

            Dim videauAppris As VideauBande = LocaliserVideauBandeAppris(warpFileName)

            ' The learned search's outcome and detail are recorded whether or not it succeeds.
            NoterVideauApprisFichier(warpFileName, If(videauAppris.Trouve, $"partie : videau appris trouvé, place {videauAppris.Place} — ", "partie : videau appris NON trouvé — ") & videauAppris.Detail)

            If videauAppris.Trouve Then Return videauAppris

        End If

        ' When every pass fails, the first pass's result is returned, so its Detail describes the
        ' calibrated-colour blobs only.
        Return videauBandePhoto

    End Function

    ''' <summary>
    ''' Standard HSV conversion from 0–255 channels: hue in degrees, saturation as chroma over the
    ''' largest channel. Orange (255,128,0) gives hue 60 × 128/255 ≈ 30 and saturation 1.
    ''' </summary>
    Private Shared Function TeinteEtSaturation(r As Integer, g As Integer, b As Integer) As (Teinte As Double, Saturation As Double)

        Dim cmax As Integer = Math.Max(r, Math.Max(g, b))
        Dim cmin As Integer = Math.Min(r, Math.Min(g, b))

        ' Pure black has no defined hue or saturation.
        If cmax = 0 Then Return (0, 0)

        Dim chroma As Double = cmax - cmin
        Dim saturation As Double = chroma / cmax
        ' Grays have zero chroma; their hue is reported as 0 to avoid dividing by zero.
        If chroma = 0 Then Return (0, saturation)

        Dim teinte As Double

        If cmax = r Then
            teinte = 60 * ((g - b) / chroma Mod 6)
        ElseIf cmax = g Then
            teinte = 60 * ((b - r) / chroma + CDbl(2))
        Else
            teinte = 60 * ((r - g) / chroma + CDbl(4))
        End If

        ' VB Mod keeps the dividend's sign, so the red branch can go negative: magenta (255,0,255)
        ' gives 60 × −1 = −60, shifted to 300.
        If teinte < 0 Then teinte += 360

        Return (teinte, saturation)

    End Function

    ''' <summary>
    ''' Shortest distance around the hue circle: 350 and 10 give 340, folded to 20.
    ''' </summary>
    Private Shared Function EcartTeinte(a As Double, b As Double) As Double

        Dim d As Double = Math.Abs(a - b) Mod 360
        Return If(d > 180, 360 - d, d)

    End Function

    ''' <summary>
    ''' Localise le videau dans la zone du videau de l'image redressée, à la couleur calibrée du
    ''' videau ou, si <paramref name="autreCouleur"/>, en videau clair d'une autre couleur.
    ''' </summary>
    ''' <param name="warpFileName"></param>
    ''' <param name="fichierControle"></param>
    ''' <returns>Localisation du videau sur la bande, avec le détail des taches examinées.</returns>
    Private Function LocaliserVideauBandeSelon(warpFileName As String, fichierControle As String, autreCouleur As Boolean) As VideauBande

        ' Defaults returned whenever the image cannot be analysed; Mesuree stays False in those
        ' cases.
        Dim videauBandePhoto As New VideauBande With {
            .Trouve = False,
            .Place = "absent", .Detail = ""}

        If _warpCalibration Is Nothing OrElse String.IsNullOrEmpty(warpFileName) OrElse Not WarpDisponible(warpFileName) Then
            videauBandePhoto.Detail = "warp absent"
            Return videauBandePhoto
        End If

        Using image As Mat = LireWarp(warpFileName)

            If image.Empty() Then Return videauBandePhoto

            ' The zone from GetZoneVideauRect is clipped to the image; an empty overlap returns
            ' without setting Mesuree.
            Dim zone As Rect = GetZoneVideauRect(image)
            zone = zone.Intersect(New Rect(0, 0, image.Width, image.Height))
            If zone.Width <= 0 OrElse zone.Height <= 0 Then Return videauBandePhoto

            ' The ROI shares image data, so all mask and contour coordinates below are relative to
            ' the zone's corner.
            Using imageZone = New Mat(image, zone)

                Using imageGris As New Mat, masque As New Mat(zone.Height, zone.Width, MatType.CV_8UC1, Scalar.All(0))

                    Cv2.CvtColor(imageZone, imageGris, ColorConversionCodes.BGR2GRAY)

                    Dim couleurCalibree As Boolean = _warpCalibration.IsCalibratedCube
                    Dim couleurCube As Color = _warpCalibration.CubeColor

                    ' Couleur de la bordure : calibrée, ou moyenne de la zone.
                    Dim couleurBordure As Color
                    If _warpCalibration.IsCalibratedBordure Then

                        couleurBordure = _warpCalibration.BordureColor

                    Else

                        ' Cv2.Mean on a BGR image yields blue in Val0 and red in Val2, hence the
                        ' reversed order into FromArgb.
                        Dim moy As Scalar = Cv2.Mean(imageZone)

                        couleurBordure = Color.FromArgb(CInt(moy.Val2), CInt(moy.Val1), CInt(moy.Val0))

                    End If

                    Dim tolerance As Double = ToleranceCouleurVideauBande

                    ' Couleur calibrée : la tolérance ne dépasse pas l'écart entre la couleur du videau et
                    ' celle de la bordure (ou du fond).
                    If couleurCalibree Then

                        Dim ecartsCouleurs = New List(Of Double)
                        If _warpCalibration.IsCalibratedBordure Then ecartsCouleurs.Add(DistanceCouleur(couleurCube.R, couleurCube.G, couleurCube.B, _warpCalibration.BordureColor))
                        If _warpCalibration.IsCalibratedFond AndAlso Not _warpCalibration.IsCalibratedBordure Then ecartsCouleurs.Add(DistanceCouleur(couleurCube.R, couleurCube.G, couleurCube.B, _warpCalibration.FondColor))

                        ' Tolerance is capped by the cube's distance to the border, or to the
                        ' background when the border is uncalibrated, but never below 20: a
                        ' distance of 50 caps it at 50, a distance of 12 still leaves 20.
                        If ecartsCouleurs.Count > 0 Then tolerance = Math.Max(20, Math.Min(tolerance, ecartsCouleurs.Min()))

                    End If

                    Dim couleurFondActive As Boolean = couleurCalibree AndAlso _warpCalibration.IsCalibratedFond

                    ' In the calibrated pass the background comparison is dropped when the cube
                    ' and background colours lie within 80 of each other.
                    If couleurFondActive AndAlso Not autreCouleur AndAlso DistanceCouleur(couleurCube.R, couleurCube.G, couleurCube.B, _warpCalibration.FondColor) < 80 Then couleurFondActive = False

                    Dim couleurFond As Color = If(couleurFondActive, _warpCalibration.FondColor, Color.Black)

                    ' Teinte et saturation cibles du videau calibré.
                    Dim hsvCible As (Teinte As Double, Saturation As Double) = TeinteEtSaturation(couleurCube.R, couleurCube.G, couleurCube.B)
                    ' The hue test applies only in the calibrated pass and only for a cube
                    ' saturated at 0.35 or more, where hue is a stable cue.
                    Dim testerTeinte As Boolean = couleurCalibree AndAlso Not autreCouleur AndAlso hsvCible.Saturation >= 0.35

                    For i As Integer = 0 To zone.Height - 1

                        For j As Integer = 0 To zone.Width - 1

                            ' Vec3b holds blue, green, red, so channels are passed as pixel(2),
                            ' pixel(1), pixel(0) to get R, G, B.
                            Dim pixel As Vec3b = imageZone.At(Of Vec3b)(i, j)

                            Dim distanceCouleurVideauBande As Boolean

                            If autreCouleur Then

                                Dim maxc As Integer = Math.Max(pixel(0), Math.Max(pixel(1), pixel(2)))
                                Dim minc As Integer = Math.Min(pixel(0), Math.Min(pixel(1), pixel(2)))
                                Dim saturation As Double = CDbl(maxc - minc) / If(maxc = 0, 1, maxc)

                                ' Another-colour pass: a pixel must be bright (gray above 130),
                                ' weakly saturated (below 0.35) and at least 80 away from the
                                ' border colour.
                                distanceCouleurVideauBande = imageGris.At(Of Byte)(i, j) > 130 AndAlso saturation < 0.35 AndAlso DistanceCouleur(pixel(2), pixel(1), pixel(0), couleurBordure) >= 80

                            ElseIf couleurCalibree Then

                                Dim distance As Double = DistanceCouleur(pixel(2), pixel(1), pixel(0), couleurCube)

                                ' A calibrated pixel must be within tolerance of the cube colour
                                ' and nearer to it than to the border and, when active, to the
                                ' background.
                                distanceCouleurVideauBande = distance <= tolerance AndAlso
                                                            distance < DistanceCouleur(pixel(2), pixel(1), pixel(0), couleurBordure) AndAlso (Not couleurFondActive OrElse distance < DistanceCouleur(pixel(2), pixel(1), pixel(0), couleurFond))

                                ' Teinte cible en plus de la distance, pour un videau bien saturé.
                                If distanceCouleurVideauBande AndAlso testerTeinte Then

                                    Dim hsvPixel = TeinteEtSaturation(CInt(pixel(2)), CInt(pixel(1)), CInt(pixel(0)))

                                    ' The pixel must keep at least half the target saturation and
                                    ' lie within 30 degrees of the target hue.
                                    distanceCouleurVideauBande = hsvPixel.Saturation >= 0.5 * hsvCible.Saturation AndAlso EcartTeinte(hsvPixel.Teinte, hsvCible.Teinte) <= 30

                                End If

                            Else

                                Dim maximum As Integer = Math.Max(pixel(0), Math.Max(pixel(1), pixel(2)))
                                Dim minimum As Integer = Math.Min(pixel(0), Math.Min(pixel(1), pixel(2)))
                                Dim ecart As Integer = maximum - minimum

                                ' Without calibration, light near-neutral pixels are kept: gray
                                ' above 110 and channels spread by less than 40.
                                distanceCouleurVideauBande = (imageGris.At(Of Byte)(i, j) > 110 AndAlso ecart < 40)

                            End If

                            If distanceCouleurVideauBande Then

                                masque.Set(Of Byte)(i, j, 255)

                            End If

                        Next j

                    Next i

                    Using ouverture As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New Size(5, 5)),
                            fermeture As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New Size(9, 9))

                        ' Opening first removes specks smaller than the 5×5 ellipse; closing then
                        ' bridges gaps up to the 9×9 ellipse, such as those left by dark digits,
                        ' so a face stays one blob.
                        Cv2.MorphologyEx(masque, masque, MorphTypes.Open, ouverture)
                        Cv2.MorphologyEx(masque, masque, MorphTypes.Close, fermeture)

                    End Using

                    Dim contours As Point()()
                    Dim hierarchie() As HierarchyIndex

                    ' External retrieval returns outer outlines only, so holes left inside a face
                    ' never become contours of their own.
                    Cv2.FindContours(masque, contours, hierarchie, RetrievalModes.External, ContourApproximationModes.ApproxSimple)

                    ' Minimum area is 2500, or half the reference area when smaller: a reference
                    ' of 3000 gives 1500, one of 8000 keeps 2500.
                    Dim surfaceMinimale As Double = If(_surfaceVideauReference > 0, Math.Min(2500, 0.5 * _surfaceVideauReference), 2500)

                    If autreCouleur Then surfaceMinimale = Math.Min(surfaceMinimale, SurfaceMinimaleVideauAutreCouleur)

                    Dim ecarts As New List(Of String)
                    Dim meilleureSurfaceTrouvee As Double = 0
                    Dim meilleureTache As Point() = Nothing
                    Dim tachesBrillantes As New List(Of Point())

                    For Each tache As Point() In contours

                        Dim surface As Double = Cv2.ContourArea(tache)

                        ' Blobs under 300 px are dropped entirely: not listed in Detail and not
                        ' offered to regrouping.
                        If surface < 300 Then Continue For

                        tachesBrillantes.Add(tache)

                        Dim rectTache As OpenCvSharp.Rect = Cv2.BoundingRect(tache)

                        ' Fraction des pixels sombres (chiffres) dans l'enveloppe convexe de la tache.
                        Dim fractionChiffres As Double = 0
                        Using masqueTache As New Mat(zone.Height, zone.Width, MatType.CV_8UC1, Scalar.All(0))
                            Dim contourConvexe As Point() = Cv2.ConvexHull(tache)
                            Cv2.FillPoly(masqueTache, {contourConvexe}, Scalar.All(255))
                            Dim surfaceConvexe As Integer = Cv2.CountNonZero(masqueTache)
                            If surfaceConvexe > 0 Then
                                Using pixelsSombres As New Mat(), sombresSurConvexe As New Mat()
                                    ' BinaryInv marks gray levels at or below
                                    ' ToleranceCouleurVideauBande as 255, so the AND with the hull
                                    ' mask counts dark digit pixels within the blob's hull.
                                    Cv2.Threshold(imageGris, pixelsSombres, ToleranceCouleurVideauBande, 255, ThresholdTypes.BinaryInv)
                                    Cv2.BitwiseAnd(pixelsSombres, masqueTache, sombresSurConvexe)
                                    fractionChiffres = CDbl(Cv2.CountNonZero(sombresSurConvexe)) / surfaceConvexe
                                End Using
                            End If
                        End Using

                        Dim formePlausible As Boolean = FormeVideauPlausible(rectTache)
                        Dim fractionMinimale As Double = If(autreCouleur, FractionChiffresMinimaleVideauAutreCouleur, 0.05)
                        ' A blob is kept when it is large enough, has enough digits (0.05
                        ' normally, 0.025 for another colour) and a plausible shape.
                        Dim tacheRetenue As Boolean = surface >= surfaceMinimale AndAlso fractionChiffres >= fractionMinimale AndAlso formePlausible

                        Dim petitVideau As Boolean = False
                        Dim fractionChiffresVideau As Double = fractionChiffres
                        Dim causeGrise As String = ""

                        ' Videau d'une autre couleur aux chiffres fins : chiffres mesurés par rapport au gris de la tache.
                        If autreCouleur AndAlso Not tacheRetenue Then

                            ' Only blobs almost without digits by the absolute measure are
                            ' re-measured against their own median gray; the larger of the two
                            ' fractions is kept.
                            If formePlausible AndAlso surface >= surfaceMinimale AndAlso fractionChiffres < FractionChiffresMinPetitVideau Then

                                Dim fractionChiffresGris As (Fraction As Double, GrisSeuil As Integer) = FractionChiffresRelatifsTache(imageGris, tache)

                                fractionChiffresVideau = Math.Max(fractionChiffres, fractionChiffresGris.Fraction)
                                causeGrise = String.Format(", chiffres {0:P1} par rapport à la face (gris médian {1}, seuil {2})", fractionChiffresGris.Fraction, fractionChiffresGris.GrisSeuil, fractionChiffresGris.GrisSeuil - EcartGrisChiffresRelatifs)

                            End If

                        End If

                        ' Petit videau : taille d'un videau dans son logement, pas celle d'une dame.
                        If autreCouleur AndAlso Not tacheRetenue Then

                            ' A small videau must fit its slot: with SlotHeight 100, width and
                            ' height lie within 30–80 px and area at most half of π × 50², about
                            ' 3927 px.
                            If formePlausible AndAlso surface >= surfaceMinimale AndAlso fractionChiffresVideau >= FractionChiffresMinPetitVideau AndAlso _warpCalibration.SlotHeight > 0 Then

                                Dim hauteurLogement As Double = _warpCalibration.SlotHeight
                                Dim surfaceLogement As Double = Math.PI * Math.Pow(hauteurLogement / 2, 2)
                                Dim tailleMinimale As Double = 0.3 * hauteurLogement
                                Dim tailleMaximale As Double = 0.8 * hauteurLogement

                                petitVideau = rectTache.Width >= tailleMinimale AndAlso rectTache.Width <= tailleMaximale AndAlso rectTache.Height >= tailleMinimale AndAlso rectTache.Height <= tailleMaximale AndAlso surface <= 0.5 * surfaceLogement
                                tacheRetenue = petitVideau

                            End If

                        End If

                        ' Centres are shifted by the zone offset back into full-image coordinates,
                        ' which Place below relies on.
                        Dim centreX As Double = zone.X + rectTache.X + rectTache.Width / 2
                        Dim centreY As Double = zone.Y + rectTache.Y + rectTache.Height / 2

                        ' Each blob's line ends with the first reason that applies: small videau,
                        ' kept (no suffix), too small, no digits, otherwise the shape was refused.
                        ecarts.Add($"tache {surface:F0} px ({centreX:F0};{centreY:F0}) {rectTache.Width}x{rectTache.Height}, chiffres {fractionChiffres:P0}{causeGrise}" &
                                   If(petitVideau, " -> petit videau aux chiffres fins (taille d'un videau, pas d'une dame)",
                                   If(tacheRetenue, "",
                                   If(surface < surfaceMinimale, " -> trop petite",
                                   If(fractionChiffres < fractionMinimale, " -> sans chiffres (dames sorties ?)", " -> forme allongée (hors mallette ?)")))))

                        ' Among kept blobs the largest wins; FractionChiffres stores the absolute
                        ' fraction even when the relative measure qualified the blob.
                        If tacheRetenue AndAlso surface > meilleureSurfaceTrouvee Then

                            meilleureSurfaceTrouvee = surface
                            meilleureTache = tache

                            videauBandePhoto.Trouve = True
                            videauBandePhoto.X = centreX
                            videauBandePhoto.Y = centreY
                            videauBandePhoto.Surface = CInt(surface)
                            videauBandePhoto.FractionChiffres = fractionChiffres
                            videauBandePhoto.Largeur = rectTache.Width
                            videauBandePhoto.Hauteur = rectTache.Height

                        End If

                    Next

                    ' Aucune tache seule : on essaie de regrouper les taches du videau fendu.
                    If Not videauBandePhoto.Trouve AndAlso tachesBrillantes.Count >= 1 Then

                        ' Regrouping receives every blob of 300 px or more, so a face split into
                        ' pieces by digits or glare can still be assembled.
                        Dim regroupement As (Trouve As Boolean, CentreX As Double, CentreY As Double, Surface As Double, FractionChiffres As Double, Tache As Point(), Ecart As String) = RegrouperTachesVideau(tachesBrillantes, imageGris, zone, surfaceMinimale)

                        If Not String.IsNullOrEmpty(regroupement.Ecart) Then

                            ecarts.Add(regroupement.Ecart)

                        End If

                        If regroupement.Trouve Then

                            meilleureTache = regroupement.Tache

                            videauBandePhoto.Trouve = True
                            videauBandePhoto.X = regroupement.CentreX
                            videauBandePhoto.Y = regroupement.CentreY
                            videauBandePhoto.Surface = CInt(regroupement.Surface)
                            videauBandePhoto.FractionChiffres = regroupement.FractionChiffres
                            ' Size comes from the grouped contour's bounding box, or keeps the
                            ' default when regrouping gives no contour.
                            videauBandePhoto.Largeur = If(regroupement.Tache IsNot Nothing AndAlso regroupement.Tache.Length > 0, Cv2.BoundingRect(regroupement.Tache).Width, videauBandePhoto.Largeur)
                            videauBandePhoto.Hauteur = If(regroupement.Tache IsNot Nothing AndAlso regroupement.Tache.Length > 0, Cv2.BoundingRect(regroupement.Tache).Height, videauBandePhoto.Hauteur)

                        End If

                    End If

                    If videauBandePhoto.Trouve Then

                        Dim hauteur As Double = image.Height

                        ' Place uses the full image height: with 600 px, a Y within 54 of 300 is
                        ' centre, under 200 haut, over 400 bas, otherwise intermédiaire.
                        If Math.Abs(videauBandePhoto.Y - hauteur / 2) <= ToleranceCentreVideau * hauteur Then

                            videauBandePhoto.Place = "centre"

                        ElseIf videauBandePhoto.Y < hauteur / 3 Then

                            videauBandePhoto.Place = "haut"

                        ElseIf videauBandePhoto.Y > 2 * hauteur / 3 Then

                            videauBandePhoto.Place = "bas"

                        Else

                            videauBandePhoto.Place = "intermédiaire"

                        End If

                    End If

                    ' The trailing tag shows which pass produced the text and, for the calibrated
                    ' pass, the tolerance finally used.
                    videauBandePhoto.Detail = If(ecarts.Count = 0,
                                       "aucune tache de la couleur du videau",
                                       String.Join(" ; ", ecarts)) &
                                       If(autreCouleur, " [videau d'une autre couleur]", If(couleurCalibree, $" [tolérance couleur {tolerance:F0}]", ""))

                    ' Set only after a full analysis, even when nothing was found;
                    ' LocaliserVideauBande runs its fallbacks only on this flag.
                    videauBandePhoto.Mesuree = True

                    videauBandePhoto.NombreTaches = tachesBrillantes.Count

                End Using ' masque
            End Using ' imageZone
        End Using ' image chargée

        Return videauBandePhoto

    End Function

    ''' <summary>
    ''' Returns the first reason, checked in order, to believe the videau is still in place, or an
    ''' empty string; it reads _videauBandePhoto, which must hold the latest band result.
    ''' </summary>
    Private Function VideauEncoreASaPlace() As String

        Dim petitALaPlace As String = VideauPetitALaPlaceAuCoup(_videauBandePhoto.Detail)

        If petitALaPlace <> "" Then

            Return $"videau vu petit à sa place ({petitALaPlace})"

        End If

        Dim cacheSousPile As String = VideauCacheSousPileSorties()

        If cacheSousPile <> "" Then

            Return $"videau caché par les dames sorties ({cacheSousPile})"

        End If

        ' The fragmented-area check reuses the same 2500 px figure as the default minimum blob
        ' area.
        Dim surfaceFragmentee As Integer = SurfaceVideauFragmente(_videauBandePhoto.Detail)

        If surfaceFragmentee >= 2500 Then

            Return $"videau vu en morceaux dans la bande ({surfaceFragmentee} px)"

        End If

        Return ""

    End Function

End Class
