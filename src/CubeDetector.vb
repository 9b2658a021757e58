Imports OpenCvSharp

''' <summary>
''' Holds one detection in full-image coordinates. Confidence can only be compared between results
''' of the same method: DetectCube stores a size score, while DetectCubeByHoughCircles stores a
''' blend of size and vertical position.
''' </summary>
Public Class CubeDetectionResult
    Public Property Found As Boolean
    Public Property BoundingBox As Rect
    Public Property Center As Point
    Public Property Confidence As Double
    Public Property PixelCount As Integer
End Class

Public Class CubeDetector

    ''' <summary>
    ''' Détecte le videau en cherchant un cercle (HoughCircles) dans l'image
    ''' corrigée, éventuellement limitée à une zone de recherche. Les cercles qui
    ''' chevauchent fortement une zone occupée par une dame sont ignorés.
    ''' </summary>
    ''' <param name="picWarp">Image corrigée (après la correction de perspective)</param>
    ''' <param name="profil">Profil de calibration</param>
    ''' <param name="roi">Zone de recherche (image entière si absente)</param>
    ''' <param name="zonesOccupeesParDames">Cercles des dames détectées (coordonnées de l'image entière)</param>
    ''' <returns>Résultat de la détection du cube</returns>
    Public Shared Function DetectCubeByHoughCircles(picWarp As Mat, profil As WarpCalibration, Optional roi As Rect? = Nothing, Optional zonesOccupeesParDames As IEnumerable(Of CircleSegment) = Nothing) As CubeDetectionResult
        Dim result As New CubeDetectionResult With {.Found = False}

        ' Hough works on the ROI sub-image, so each circle centre is shifted by this offset into
        ' full-image coordinates. That is the space the checker circles are given in.
        Dim offsetX As Integer = If(roi.HasValue, roi.Value.X, 0)
        Dim offsetY As Integer = If(roi.HasValue, roi.Value.Y, 0)
        Dim zonesDames As List(Of CircleSegment) = If(zonesOccupeesParDames Is Nothing, New List(Of CircleSegment)(), zonesOccupeesParDames.ToList())

        ' This is the mean of the calibrated width and height, so it is the expected side length
        ' of the cube in pixels, not a radius. For 40 x 44 it is 42.
        Dim avgRadiusEstimate As Double = (profil.CubeAverageWidth + profil.CubeAverageHeight) / 2.0
        ' With a side of 42, minRadius is 10 and maxRadius is 27. CInt rounds half to even, so 42
        ' * 0.25 = 10.5 becomes 10, not 11.
        Dim minRadius As Integer = Math.Max(5, CInt(avgRadiusEstimate * 0.25))
        Dim maxRadius As Integer = CInt(avgRadiusEstimate * 0.65)

        ' New Mat over a rectangle is a view that shares picWarp's pixels. A Using block accepts
        ' Nothing, so without a ROI nothing is disposed and the caller's picWarp stays alive.
        Using roiMat As Mat = If(roi.HasValue, New Mat(picWarp, roi.Value), Nothing)
            Dim searchMat As Mat = If(roiMat, picWarp)
            Using grayMat As New Mat()
                Cv2.CvtColor(searchMat, grayMat, ColorConversionCodes.BGR2GRAY)

                ' Égalisation locale du contraste pour faire ressortir les arêtes du cube
                Using clahe As CLAHE = Cv2.CreateCLAHE(3.0, New Size(8, 8))
                    clahe.Apply(grayMat, grayMat)
                End Using

                ' On applique un flou pour lisser les arêtes aliasées
                Cv2.GaussianBlur(grayMat, grayMat, New Size(5, 5), 2)

                ' minDist equals the expected side, so two candidates closer than one cube width
                ' collapse into one.
                Dim circles As CircleSegment() = Cv2.HoughCircles(
                    grayMat,
                    HoughModes.Gradient,
                    1,
                    avgRadiusEstimate,
                    100, ' param1 Canny
                    20,  ' param2 Accumulateur
                    minRadius,
                    maxRadius
                )

                ' The more sensitive pass runs only when the standard one finds nothing, so it
                ' never adds candidates to an existing result.
                If circles Is Nothing OrElse circles.Length = 0 Then
                    ' Seuils plus sensibles si rien n'a été trouvé
                    circles = Cv2.HoughCircles(
                        grayMat,
                        HoughModes.Gradient,
                        1,
                        avgRadiusEstimate,
                        60,
                        15,
                        minRadius,
                        maxRadius
                    )
                End If

                If circles IsNot Nothing Then
                    ' Half the height of the searched area (the ROI or the whole image), used as
                    ' the reference for the vertical-position score.
                    Dim halfRows As Double = grayMat.Rows / 2.0

                    For Each c In circles
                        ' The circle's diameter is compared with the expected side. With radius 15
                        ' and side 42 the ratio is 30 / 42 = 0.71.
                        Dim radiusRatio As Double = (c.Radius * 2.0) / avgRadiusEstimate
                        ' The Hough radius bounds already keep the ratio near 0.5 to 1.3. This is
                        ' the same window the debug overlay and the diagnostics use to label
                        ' circles as acceptable.
                        If radiusRatio < 0.35 OrElse radiusRatio > 1.3 Then Continue For

                        Dim centerX As Integer = CInt(c.Center.X) + offsetX
                        Dim centerY As Integer = CInt(c.Center.Y) + offsetY

                        ' Rejeter un cercle qui chevauche fortement une dame
                        Dim overlapsDame As Boolean = False
                        For Each dame In zonesDames
                            Dim dx As Double = centerX - dame.Center.X
                            Dim dy As Double = centerY - dame.Center.Y
                            ' Centres closer than 70% of the summed radii count as overlapping. A
                            ' radius 15 circle next to a radius 20 checker is dropped when the
                            ' centres are under 24.5 px apart.
                            If Math.Sqrt(dx * dx + dy * dy) < (c.Radius + dame.Radius) * 0.7 Then
                                overlapsDame = True
                                Exit For
                            End If
                        Next
                        If overlapsDame Then Continue For

                        ' --- Score de confiance ---
                        Dim sizeScore As Double = 1.0 - Math.Abs(1.0 - Math.Min(radiusRatio, 1.0 / radiusRatio))
                        ' This is measured in searched-area coordinates, like halfRows. It rewards
                        ' circles near the vertical middle of the ROI, not of the whole image.
                        Dim verticalDist As Double = Math.Abs(c.Center.Y - halfRows)
                        Dim vertScore As Double = Math.Max(0, 1.0 - (verticalDist / halfRows))

                        ' sizeScore reduces to min(ratio, 1/ratio), so ratios 0.8 and 1.25 both
                        ' score 0.8. Position weighs more than size: ratio 0.8 with the centre a
                        ' quarter of the height from the middle gives 0.8 * 0.35 + 0.5 * 0.65 =
                        ' 0.605.
                        Dim finalScore As Double = (sizeScore * 0.35) + (vertScore * 0.65)

                        If (Not result.Found) OrElse finalScore > result.Confidence Then
                            Dim cx As Integer = CInt(c.Center.X) + offsetX
                            Dim cy As Integer = CInt(c.Center.Y) + offsetY
                            Dim rad As Integer = CInt(c.Radius)

                            ' A square of side 2r around the centre, not clipped. A circle near
                            ' the border gives negative or out-of-image coordinates.
                            Dim cubeRect As New Rect(cx - rad, cy - rad, rad * 2, rad * 2)

                            ' PixelCount is the disc area, not a measured count: radius 15 gives
                            ' CInt(π * 225) = 707.
                            result = New CubeDetectionResult With {
                                .Found = True,
                                .BoundingBox = cubeRect,
                                .Center = New Point(cx, cy),
                                .Confidence = finalScore,
                                .PixelCount = CInt(Math.PI * rad * rad)
                            }
                        End If
                    Next
                End If
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Explique le comportement de la détection par Hough Circles sur l'image
    ''' fournie, et sauvegarde une image recopiée avec les cercles détectés.
    ''' </summary>
    Public Shared Sub SaveCubeShapeDebugOverlay(picWarp As Mat, profil As WarpCalibration, outputPath As String, Optional roi As Rect? = Nothing, Optional zonesOccupeesParDames As IEnumerable(Of CircleSegment) = Nothing)
        Using overlay As Mat = picWarp.Clone()
            ' -- Détection par Hough Circles --
            SaveCubeHoughCirclesDebugOverlay(overlay, profil, roi, zonesOccupeesParDames)

            If roi.HasValue Then
                Cv2.Rectangle(overlay, roi.Value, Scalar.Yellow, 2)
            End If

            ' The file format follows the extension of outputPath.
            Cv2.ImWrite(outputPath, overlay)
        End Using
    End Sub

    ''' <summary>
    ''' Dessine sur <paramref name="overlay"/> les cercles trouvés par
    ''' HoughCircles avec la même configuration et le même prétraitement que
    ''' DetectCubeByHoughCircles : en blanc les cercles rejetés par la taille,
    ''' en violet ceux qui chevauchent fortement une zone de dame, en bleu les
    ''' cercles de taille acceptable.
    ''' </summary>
    Private Shared Sub SaveCubeHoughCirclesDebugOverlay(overlay As Mat, profil As WarpCalibration, Optional roi As Rect? = Nothing, Optional zonesOccupeesParDames As IEnumerable(Of CircleSegment) = Nothing)
        ' Sizes, thresholds and preprocessing must match DetectCubeByHoughCircles, or the overlay
        ' no longer explains what detection did.
        Dim offsetX As Integer = If(roi.HasValue, roi.Value.X, 0)
        Dim offsetY As Integer = If(roi.HasValue, roi.Value.Y, 0)
        Dim avgRadiusEstimate As Double = (profil.CubeAverageWidth + profil.CubeAverageHeight) / 2.0
        Dim minRadius As Integer = Math.Max(5, CInt(avgRadiusEstimate * 0.25))
        Dim maxRadius As Integer = CInt(avgRadiusEstimate * 0.65)
        Dim zonesDames As List(Of CircleSegment) = If(zonesOccupeesParDames Is Nothing, New List(Of CircleSegment)(), zonesOccupeesParDames.ToList())

        ' roiMat views overlay itself. All circles are found before anything is drawn, so the
        ' drawn circles and labels do not feed back into the search.
        Using roiMat As Mat = If(roi.HasValue, New Mat(overlay, roi.Value), Nothing)
            Dim searchMat As Mat = If(roiMat, overlay)
            Using grayMat As New Mat()
                Cv2.CvtColor(searchMat, grayMat, ColorConversionCodes.BGR2GRAY)
                Using clahe As CLAHE = Cv2.CreateCLAHE(3.0, New Size(8, 8))
                    clahe.Apply(grayMat, grayMat)
                End Using
                Cv2.GaussianBlur(grayMat, grayMat, New Size(5, 5), 2)

                Dim circles = Cv2.HoughCircles(grayMat, HoughModes.Gradient, 1, avgRadiusEstimate, 100, 20, minRadius, maxRadius)
                If circles Is Nothing OrElse circles.Length = 0 Then
                    circles = Cv2.HoughCircles(grayMat, HoughModes.Gradient, 1, avgRadiusEstimate, 60, 15, minRadius, maxRadius)
                End If
                If circles IsNot Nothing Then
                    For Each c In circles
                        Dim radiusRatio As Double = c.Radius * 2.0 / avgRadiusEstimate
                        Dim quiteClose As Boolean = radiusRatio >= 0.35 AndAlso radiusRatio <= 1.3
                        Dim cx As Integer = CInt(c.Center.X) + offsetX
                        Dim cy As Integer = CInt(c.Center.Y) + offsetY
                        Dim radiusNew As Integer = CInt(c.Radius)

                        Dim overlapsDame As Boolean = False
                        ' The checker test only runs for circles of acceptable size, so purple
                        ' always means acceptable size plus overlap.
                        If quiteClose Then
                            For Each dame In zonesDames
                                Dim dx As Double = cx - dame.Center.X
                                Dim dy As Double = cy - dame.Center.Y
                                If Math.Sqrt(dx * dx + dy * dy) < (radiusNew + dame.Radius) * 0.7 Then
                                    overlapsDame = True
                                    Exit For
                                End If
                            Next
                        End If

                        ' Purple takes precedence over blue. White marks circles outside the 0.35
                        ' to 1.3 ratio window.
                        Dim color As Scalar = If(overlapsDame, Scalar.Purple, If(quiteClose, Scalar.Blue, Scalar.White))
                        Cv2.Circle(overlay, New Point(cx, cy), radiusNew, color, 2)
                        ' The label's y is clamped at 0 so text for circles touching the top edge
                        ' stays in the image.
                        Cv2.PutText(overlay, $"r={radiusNew}" & If(overlapsDame, " (dame)", ""),
                                    New Point(cx - radiusNew, Math.Max(0, cy - radiusNew - 5)), HersheyFonts.HersheySimplex, 0.4,
                                    color, 1)
                    Next
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Génère un diagnostic textuel expliquant POURQUOI la détection du cube
    ''' par Hough Circles a échoué sur l'image fournie.
    ''' </summary>
    Public Shared Function DiagnoseCubeByShape(picWarp As Mat, profil As WarpCalibration, Optional roi As Rect? = Nothing) As String
        Dim sb As New System.Text.StringBuilder()

        sb.AppendLine($"Aire attendue : {profil.CubeMinArea} - {profil.CubeMaxArea}")
        sb.AppendLine($"Taille attendue : {profil.CubeAverageWidth} x {profil.CubeAverageHeight}")
        If roi.HasValue Then
            sb.AppendLine($"Zone de recherche (ROI) : X=[{roi.Value.X};{roi.Value.Right}], Y=[{roi.Value.Y};{roi.Value.Bottom}]")
        Else
            sb.AppendLine("Zone de recherche : image entière (pas de ROI)")
        End If

        sb.AppendLine()

        ' Checker areas are not passed to this path. A circle reported as ACCEPTABLE may still be
        ' dropped by DetectCubeByHoughCircles for overlapping a checker.
        DiagnoseCubeHoughCircles(picWarp, profil, sb, roi)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Diagnostique le chemin Hough Circles : si la détection HoughCircles
    ''' utilisée par DetectCubeByHoughCircles ne trouve rien dans <paramref name="roi"/>
    ''' (ou sur l'image entière sans ROI), explique la raison la plus probable.
    ''' </summary>
    ''' <returns>True si un cercle de taille plausible est trouvé, False sinon</returns>
    Private Shared Function DiagnoseCubeHoughCircles(picWarp As Mat, profil As WarpCalibration, sb As System.Text.StringBuilder, Optional roi As Rect? = Nothing) As Boolean
        Dim avgRadiusEstimate As Double = (profil.CubeAverageWidth + profil.CubeAverageHeight) / 2.0
        Dim minRadius As Integer = Math.Max(5, CInt(avgRadiusEstimate * 0.25))
        Dim maxRadius As Integer = CInt(avgRadiusEstimate * 0.65)

        sb.AppendLine($"Diamètre calibré (moyenne largeur/hauteur) : {avgRadiusEstimate:F0} -> rayon cherché [{minRadius};{maxRadius}]")

        Dim foundReasonable As Boolean = False

        Using roiMat As Mat = If(roi.HasValue, New Mat(picWarp, roi.Value), Nothing)
            Dim searchMat As Mat = If(roiMat, picWarp)
            Using grayMat As New Mat()
                Cv2.CvtColor(searchMat, grayMat, ColorConversionCodes.BGR2GRAY)
                Using clahe As CLAHE = Cv2.CreateCLAHE(3.0, New Size(8, 8))
                    clahe.Apply(grayMat, grayMat)
                End Using
                Cv2.GaussianBlur(grayMat, grayMat, New Size(5, 5), 2)

                Dim circles = Cv2.HoughCircles(grayMat, HoughModes.Gradient, 1, avgRadiusEstimate, 100, 20, minRadius, maxRadius)
                Dim count As Integer = If(circles Is Nothing, 0, circles.Length)
                sb.AppendLine($"Seuils standards (param1=100, param2=20) : {count} cercle(s) trouvé(s)")
                If circles IsNot Nothing Then
                    For Each c In circles
                        Dim radiusRatio As Double = (c.Radius * 2.0) / avgRadiusEstimate
                        Dim isAcceptable As Boolean = radiusRatio >= 0.35 AndAlso radiusRatio <= 1.3
                        If isAcceptable Then foundReasonable = True
                        sb.AppendLine($"   centre=({c.Center.X:F0},{c.Center.Y:F0}), rayon={c.Radius:F0}, " &
                                      $"ratio taille={radiusRatio:F2} " & If(isAcceptable, "-> ACCEPTABLE", "-> hors tolérance"))
                    Next
                End If

                ' This mirrors detection: the sensitive thresholds are only tried when the
                ' standard pass returns no circle.
                If count = 0 Then
                    Dim circles2 = Cv2.HoughCircles(grayMat, HoughModes.Gradient, 1, avgRadiusEstimate, 60, 15, minRadius, maxRadius)
                    Dim count2 As Integer = If(circles2 Is Nothing, 0, circles2.Length)
                    sb.AppendLine($"Seuils sensibles (param1=60, param2=15) : {count2} cercle(s) trouvé(s)")
                    If circles2 IsNot Nothing Then
                        For Each c In circles2
                            Dim radiusRatio As Double = (c.Radius * 2.0) / avgRadiusEstimate
                            Dim isAcceptable As Boolean = radiusRatio >= 0.35 AndAlso radiusRatio <= 1.3
                            If isAcceptable Then foundReasonable = True
                            sb.AppendLine($"   centre=({c.Center.X:F0},{c.Center.Y:F0}), rayon={c.Radius:F0}, " &
                                          $"ratio taille={radiusRatio:F2} " & If(isAcceptable, "-> ACCEPTABLE", "-> hors tolérance"))
                        Next
                    End If
                End If

                If Not foundReasonable Then
                    sb.AppendLine("=> Aucun cercle de taille cohérente avec le diamètre calibré n'a été trouvé.")
                End If
            End Using
        End Using

        Return foundReasonable
    End Function

    ''' <summary>
    ''' Détecte la présence du videau dans l'image corrigée (picWarp)
    ''' Utilise la profil spécifique du cube pour la détection couleur
    ''' </summary>
    ''' <param name="picWarp">Image corrigée (après la correction de perspective)</param>
    ''' <param name="profil">Profil de calibration (doit contenir les données du cube)</param>
    ''' <returns>Résultat de la détection du cube</returns>
    Public Shared Function DetectCube(picWarp As Mat, profil As WarpCalibration) As CubeDetectionResult
        If profil Is Nothing Then
            Throw New ArgumentNullException(NameOf(profil))
        End If

        ' Both the flag and the HSV triple are required. Indexes 0, 1 and 2 are read as H, S and V
        ' on the OpenCV scale.
        If Not profil.IsCalibratedCube OrElse profil.CubeHSVData Is Nothing Then
            Throw New InvalidOperationException("Le videau n'est pas calibré dans ce profil.")
        End If

        ' Récupère les valeurs HSV calibrées du cube
        Dim targetH As Double = profil.CubeHSVData(0)
        Dim targetS As Double = profil.CubeHSVData(1)
        Dim targetV As Double = profil.CubeHSVData(2)

        ' Utilise les tolérances du checker
        Dim hueTolerance As Double = profil.Checker.HueTolerance
        Dim saturationTolerance As Double = profil.Checker.SaturationTolerance
        Dim valueTolerance As Double = profil.Checker.ValueTolerance

        ' Cube neutre/blanc : masque uniquement basé la Saturation
        ' (on élargit la Hue pour ne pas la contraindre)
        If targetS < 30 Then
            ' Low saturation makes hue unreliable, so a tolerance of 179 opens hue to its whole
            ' range. With H 20 the lower bound becomes -159, and BuildHueSafeMask keeps [20;179]
            ' plus [0;199], which is every hue. S and V alone then decide.
            hueTolerance = 179
        End If

        Using picHSV As New Mat()
            ' Conversion en espace colorimétrique HSV
            Cv2.CvtColor(picWarp, picHSV, ColorConversionCodes.BGR2HSV)

            Using mask As New Mat()
                ' Création du masque HSV (hue-safe pour les couleurs enroulement 0/179)
                BuildHueSafeMask(picHSV, targetH, targetS, targetV, hueTolerance, saturationTolerance, valueTolerance, mask)

                ' Nettoyage du masque (morphologie)
                Using morphKernel As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New Size(3, 3))
                    ' Closing with a 3 x 3 ellipse fills one-pixel gaps and notches, so the cube face
                    ' forms one blob.
                    Cv2.MorphologyEx(mask, mask, MorphTypes.Close, morphKernel)
                End Using

                ' Recherche des contours
                Dim contours As Point()() = Nothing
                Dim hierarchy As HierarchyIndex() = Nothing
                ' External retrieval keeps only outer contours, so pips or marks inside the face
                ' do not create separate blobs.
                Cv2.FindContours(mask, contours, hierarchy, RetrievalModes.External, ContourApproximationModes.ApproxSimple)

                ' Filtrage des contours valides pour trouver le cube
                Dim bestMatch As New CubeDetectionResult With {.Found = False}

                For Each contour As Point() In contours
                    ' Calcul des propriétés du contour
                    Dim area As Double = Cv2.ContourArea(contour)
                    Dim boundingRect As Rect = Cv2.BoundingRect(contour)

                    ' VÉRIFICATION DES CRITÈRES (par rapport aux données calibrées)
                    ' 1. Vérification de l'aire
                    If area < profil.CubeMinArea OrElse area > profil.CubeMaxArea Then
                        ' The area limits are compared with the polygon area of the outline, not
                        ' with a pixel count.
                        Continue For
                    End If

                    ' 2. Vérification des dimensions (ratio par rapport aux dimensions moyennes)
                    Dim widthRatio As Double = CDbl(boundingRect.Width) / CDbl(profil.CubeAverageWidth)
                    Dim heightRatio As Double = CDbl(boundingRect.Height) / CDbl(profil.CubeAverageHeight)

                    ' Les dimensions doivent être cohérentes avec les dimensions calibrées
                    ' Tolérance de ±40% pour la largeur et la hauteur
                    If widthRatio < 0.6 OrElse widthRatio > 1.4 OrElse
                       heightRatio < 0.6 OrElse heightRatio > 1.4 Then
                        Continue For
                    End If

                    ' 3. Vérification du ratio aire/boîte englobante
                    Dim boxArea As Double = CDbl(boundingRect.Width) * boundingRect.Height
                    ' Fill ratio of the outline within its box: an area of 1100 inside a 40 x 44
                    ' box (1760) gives 0.625 and is rejected. An empty box maps to 0.
                    Dim areaRatio As Double = If(boxArea > 0, area / boxArea, 0)

                    If areaRatio < 0.65 Then
                        Continue For
                    End If

                    ' 4. Score de confiance basé sur la proximité des dimensions calibrées
                    Dim sizeScore As Double = 1.0 - (Math.Abs(1.0 - widthRatio) + Math.Abs(1.0 - heightRatio)) / 2.0

                    ' Within the ±40% window the score ranges from 0.6 to 1. Ratios 1.1 and 0.9
                    ' give 1 - (0.1 + 0.1) / 2 = 0.9. On equal scores the first blob found is
                    ' kept.
                    If Not bestMatch.Found OrElse sizeScore > bestMatch.Confidence Then
                        bestMatch = New CubeDetectionResult With {
                            .Found = True,
                            .BoundingBox = boundingRect,
                            .Center = New Point(boundingRect.X + boundingRect.Width \ 2, boundingRect.Y + boundingRect.Height \ 2),
                            .Confidence = sizeScore,
                            .PixelCount = CInt(area)
                        }
                    End If
                Next

                Return bestMatch
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Construit un masque HSV tolérant au recoupement de Hue (valeurs 0/179).
    ''' Gère le cas où la borne basse de Hue est négative ou la borne haute > 179,
    ''' en combinant deux Cv2.InRange puis un BitwiseOr.
    ''' </summary>
    Private Shared Sub BuildHueSafeMask(hsvMat As Mat, targetH As Double, targetS As Double, targetV As Double,
                                         hueTol As Double, satTol As Double, valTol As Double, ByRef outMask As Mat)
        ' Hue is not clamped here. The branches below fold values outside 0 to 179 onto the other
        ' end, using 179 as the wrap point.
        Dim lowerH As Double = targetH - hueTol
        Dim upperH As Double = targetH + hueTol
        Dim lowerS As Double = Math.Max(0, targetS - satTol)
        Dim upperS As Double = Math.Min(255, targetS + satTol)
        Dim lowerV As Double = Math.Max(0, targetV - valTol)
        Dim upperV As Double = Math.Min(255, targetV + valTol)

        ' If both bounds lie outside 0 to 179, only this branch runs. Its second range then runs
        ' past 179 and already covers the upper side.
        If lowerH < 0 Then
            ' Plage Hue à cheval sur 0/179 côté bas
            Using maskA As New Mat(), maskB As New Mat()
                ' Example: H 5 with tolerance 10 gives lowerH -5, so hues 174 to 179 and 0 to 15
                ' are kept.
                Cv2.InRange(hsvMat, New Scalar(179 + lowerH, lowerS, lowerV), New Scalar(179, upperS, upperV), maskA)
                Cv2.InRange(hsvMat, New Scalar(0, lowerS, lowerV), New Scalar(upperH, upperS, upperV), maskB)
                Cv2.BitwiseOr(maskA, maskB, outMask)
            End Using
        ElseIf upperH > 179 Then
            ' Plage Hue à cheval sur 0/179 côté haut
            Using maskA As New Mat(), maskB As New Mat()
                ' Example: H 175 with tolerance 10 gives hues 165 to 179 and 0 to 6.
                Cv2.InRange(hsvMat, New Scalar(lowerH, lowerS, lowerV), New Scalar(179, upperS, upperV), maskA)
                Cv2.InRange(hsvMat, New Scalar(0, lowerS, lowerV), New Scalar(upperH - 179, upperS, upperV), maskB)
                Cv2.BitwiseOr(maskA, maskB, outMask)
            End Using
        Else
            ' Plage Hue classique (pas de recoupement)
            Cv2.InRange(hsvMat, New Scalar(lowerH, lowerS, lowerV), New Scalar(upperH, upperS, upperV), outMask)
        End If
    End Sub

    ''' <summary>
    ''' Génère un diagnostic textuel expliquant POURQUOI la détection du cube
    ''' a échoué sur l'image fournie (par exemple à partir d'un screenshot sauvegardé).
    ''' </summary>
    Public Shared Function DiagnoseCube(picWarp As Mat, profil As WarpCalibration) As String
        ' This reports instead of throwing. The filters that follow match DetectCube's area and
        ' size checks, so each rejection reason points to one of them.
        If Not profil.IsCalibratedCube OrElse profil.CubeHSVData Is Nothing Then
            Return "Le videau n'est pas calibré dans ce profil."
        End If

        Dim targetH As Double = profil.CubeHSVData(0)
        Dim targetS As Double = profil.CubeHSVData(1)
        Dim targetV As Double = profil.CubeHSVData(2)

        Dim hueTolerance As Double = profil.Checker.HueTolerance
        Dim saturationTolerance As Double = profil.Checker.SaturationTolerance
        Dim valueTolerance As Double = profil.Checker.ValueTolerance

        ' This is the same low-saturation widening as DetectCube, so the printed tolerances are
        ' the ones actually used.
        If targetS < 30 Then
            hueTolerance = 179
        End If

        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine($"Cible HSV (échelle OpenCV) : H={targetH:F1}, S={targetS:F1}, V={targetV:F1}")
        sb.AppendLine($"Tolérances : H±{hueTolerance:F1}, S±{saturationTolerance:F1}, V±{valueTolerance:F1}")
        sb.AppendLine($"Aire attendue : {profil.CubeMinArea} - {profil.CubeMaxArea}")
        sb.AppendLine($"Taille attendue : {profil.CubeAverageWidth} x {profil.CubeAverageHeight}")
        sb.AppendLine()

        Using picHSV As New Mat()
            Cv2.CvtColor(picWarp, picHSV, ColorConversionCodes.BGR2HSV)

            Using mask As New Mat()
                BuildHueSafeMask(picHSV, targetH, targetS, targetV, hueTolerance, saturationTolerance, valueTolerance, mask)

                ' Counted before the Close step, so this shows the raw colour match.
                Dim pixelsCouleur As Integer = Cv2.CountNonZero(mask)
                sb.AppendLine($"Pixels correspondant à la couleur (avant nettoyage) : {pixelsCouleur}")

                If pixelsCouleur = 0 Then
                    sb.AppendLine("=> AUCUN pixel ne correspond à la couleur/tolérance. Le problème vient de la couleur ou de l'échelle HSV (vérifie H/2, éclairage différent au moment du test).")
                    Return sb.ToString()
                End If

                Dim morphKernel As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New Size(3, 3))
                Cv2.MorphologyEx(mask, mask, MorphTypes.Close, morphKernel)

                Dim contours As Point()() = Nothing
                Dim hierarchy As HierarchyIndex() = Nothing
                Cv2.FindContours(mask, contours, hierarchy, RetrievalModes.External, ContourApproximationModes.ApproxSimple)

                sb.AppendLine($"Nombre de blobs après nettoyage (Close seul) : {contours.Length}")
                sb.AppendLine()

                If contours.Length = 0 Then
                    sb.AppendLine("=> Le nettoyage morphologique a supprimé tous les blobs (trop petits/bruités). Essaie de réduire le noyau ou d'enlever Open/Close.")
                    Return sb.ToString()
                End If

                ' Blob numbers start at 1 and follow the order FindContours returns.
                Dim index As Integer = 0
                For Each c As Point() In contours
                    index += 1
                    Dim area As Double = Cv2.ContourArea(c)
                    Dim rect As Rect = Cv2.BoundingRect(c)

                    Dim wRatio As Double = CDbl(rect.Width) / CDbl(profil.CubeAverageWidth)
                    Dim hRatio As Double = CDbl(rect.Height) / CDbl(profil.CubeAverageHeight)

                    sb.AppendLine($"Blob {index}: aire={area:F0}, taille={rect.Width}x{rect.Height}, position=({rect.X},{rect.Y}), wRatio={wRatio:F2}, hRatio={hRatio:F2}")

                    ' The fill-ratio test of DetectCube is not repeated here, so a blob listed as
                    ' ACCEPTÉ can still be rejected there.
                    If area < profil.CubeMinArea OrElse area > profil.CubeMaxArea Then
                        sb.AppendLine($"   -> rejeté : aire hors intervalle [{profil.CubeMinArea};{profil.CubeMaxArea}]")
                    ElseIf wRatio < 0.6 OrElse wRatio > 1.4 OrElse hRatio < 0.6 OrElse hRatio > 1.4 Then
                        sb.AppendLine("   -> rejeté : dimensions trop éloignées de la taille calibrée")
                    Else
                        sb.AppendLine("   -> ACCEPTÉ")
                    End If
                Next

                Return sb.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Sauvegarde une image debug montrant seulement les zones détectées comme du cube.
    ''' </summary>
    Public Shared Sub SaveDebugMask(picWarp As Mat, profil As WarpCalibration, outputPath As String)
        ' The first three values are the calibrated H, S and V target, and the next three are the
        ' checker tolerances. They are passed to BuildHueSafeMask in that order.
        Dim targetH As Double = profil.CubeHSVData(0)
        Dim targetS As Double = profil.CubeHSVData(1)
        Dim targetV As Double = profil.CubeHSVData(2)

        Dim hueTolerance As Double = profil.Checker.HueTolerance
        Dim saturationTolerance As Double = profil.Checker.SaturationTolerance
        Dim valueTolerance As Double = profil.Checker.ValueTolerance

        ' Same low-saturation hue widening as DetectCube.
        If targetS < 30 Then
            hueTolerance = 179
        End If

        Using picHSV As New Mat()
            Cv2.CvtColor(picWarp, picHSV, ColorConversionCodes.BGR2HSV)

            Using mask As New Mat()
                BuildHueSafeMask(picHSV, targetH, targetS, targetV, hueTolerance, saturationTolerance, valueTolerance, mask)

                Using debugImg As Mat = picWarp.Clone()
                    ' Channels are in BGR order, so (0, 0, 255) paints matched pixels red.
                    ' Unmatched pixels keep their original colour.
                    debugImg.SetTo(New Scalar(0, 0, 255), mask) ' rouge = zones prises en compte comme cube
                    Cv2.ImWrite(outputPath, debugImg)
                End Using
            End Using
        End Using
    End Sub
End Class
