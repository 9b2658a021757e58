' Finds the doubling cube on the rectified board image, tracks the place where it normally sits,
' and decides whether its disappearance from that place counts as a double being offered.
' LocaliserVideauSurPlateau builds a mask of cube-coloured pixels in two board areas and filters
' the resulting blobs by size, digits, shape, nearby dice and checker positions, keeping the
' largest blob that survives. MettreAJourReferenceVideauPhotoNormale updates the reference place
' from each normal photo. PresentationVideauDetectee combines that reference, the latest band
' result and the board result with the rule checks in RaisonPresentationImpossible. A grey crop of
' the cube zone is kept as a reference and compared with the latest photo's crop, after
' compensating for brightness.
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' A blob that fills less than this fraction of its upright bounding box is checked further, as
    ''' either a tilted cube or a round checker. An upright square fills about 1.0, while a disc
    ''' fills about π/4 ≈ 0.785.
    ''' </summary>
    Private Const RemplissageMinVideauPlateau As Double = 0.86
    ''' <summary>
    ''' Highest circularity (4π·area/perimeter² of the convex hull) still accepted for a tilted
    ''' cube. A square scores π/4 ≈ 0.785 and a disc scores 1.0, so a checker scores above this
    ''' value.
    ''' </summary>
    Private Const CirculariteMaxVideauTourne As Double = 0.92
    ''' <summary>
    ''' Grey crop of the cube zone used as the comparison base by PixelsChangesZoneVideau. It is
    ''' owned by this form and replaced only through DefinirZoneVideauReference, which disposes the
    ''' previous Mat.
    ''' </summary>
    Private _zoneVideauReference As Mat
    ''' <summary>
    ''' Grey-level gap passed to FractionChiffresRelatifsTache when the learned-cube path is used.
    ''' </summary>
    Private Const EcartGrisChiffresRelatifsPlateauAppris As Integer = 35
    Private _zoneVideauPhoto As Mat                  ' Zone du videau de la dernière photo en date
    ''' <summary>
    ''' Used both as the cube colour tolerance and as the grey level below which cube digits count
    ''' as dark.
    ''' </summary>
    ' Private Const ToleranceCouleurVideauBande As Double = 90
    Private _surfaceVideauBandeDernierePhoto As Integer  ' Surface (px) du videau quand il est sur la bande
    ''' <summary>
    ''' Board-search result for the latest photo, read by PresentationVideauDetectee and
    ''' VideauSurPlateauSansReference.
    ''' </summary>
    Private _videauSurfacePhoto As VideauBande
    ''' <summary>
    ''' Upper blob area in pixels used when no reference cube surface has been recorded.
    ''' </summary>
    Private Const SurfaceMaxEnveloppeVideau As Double = 15000
    Private ReadOnly _couleursVideauAppris As List(Of Color)      ' Couleur(s) du videau APPRISE(S) du plateau
    Private ReadOnly _fondsPlateauVideauAppris As List(Of Color)  ' Couleur(s) de FOND APPRISE(S) du plateau

    ''' <summary>
    ''' Searches the warped board image for a blob shaped and coloured like the cube. The result
    ''' says whether and where one was found, and Detail lists the verdict on every blob of
    ''' acceptable size. attendues gives the expected checker count per point, used to reject blobs
    ''' sitting on checkers, and desLus gives the dice read in the same photo.
    ''' </summary>
    Private Function LocaliserVideauSurPlateau(warpFileName As String, attendues As Integer(,), Optional desLus As List(Of DiceDetectionResult) = Nothing) As VideauBande
        Dim resultat As New VideauBande()
        resultat.Trouve = False
        resultat.Place = "absent"
        resultat.Detail = ""
        ' Without calibration or a warp file the search cannot run, and the reason is returned in
        ' Detail.
        If _warpCalibration Is Nothing OrElse String.IsNullOrEmpty(warpFileName) OrElse Not WarpDisponible(warpFileName) Then
            resultat.Detail = "warp absent"
            Return resultat
        End If

        Dim videauAppris As Boolean = False
        ' On the calibrated-colour path, the cube colour must have been calibrated, otherwise no
        ' pixel can be classified.
        If Not _warpCalibration.IsCalibratedCube AndAlso Not videauAppris Then
            resultat.Detail = "couleur du videau non calibrée"
            Return resultat
        End If

        Dim couleurs As New List(Of Color)
        Dim tolerance As Double
        If videauAppris Then
            couleurs.AddRange(_couleursVideauAppris)
            tolerance = 50
        Else
            Dim cube As Color = _warpCalibration.CubeColor
            couleurs.Add(cube)
            tolerance = ToleranceCouleurVideauBande
            Dim distancesFond As New List(Of Double)
            If _warpCalibration.IsCalibratedBordure Then
                distancesFond.Add(DistanceCouleur(cube.R, cube.G, cube.B, _warpCalibration.BordureColor))
            End If
            If _warpCalibration.IsCalibratedFond Then
                distancesFond.Add(DistanceCouleur(cube.R, cube.G, cube.B, _warpCalibration.FondColor))
            End If
            If distancesFond.Count > 0 Then
                ' The tolerance is clamped between 20 and the distance from the cube colour to the
                ' nearest calibrated border or background colour, so that board pixels are not
                ' accepted as cube. Example: with border at distance 40, background at 70 and a
                ' base tolerance above 40, the tolerance becomes max(20, min(base, 40)) = 40.
                tolerance = Math.Max(20.0, Math.Min(tolerance, distancesFond.Min()))
            End If
        End If

        Dim surfaceMin As Double
        Dim surfaceMax As Double
        If videauAppris AndAlso _surfaceVideauReference > 0 Then
            surfaceMin = Math.Max(600.0, 0.5 * _surfaceVideauReference)
            surfaceMax = 1.8 * _surfaceVideauReference
        Else
            ' Without a reference surface the range is 2500 to SurfaceMaxEnveloppeVideau px. With
            ' a reference of 8000 px it is max(2500, 4000) = 4000 to 1.6 × 8000 = 12800 px.
            surfaceMin = If(_surfaceVideauReference > 0, Math.Max(2500.0, 0.5 * _surfaceVideauReference), 2500.0)
            surfaceMax = If(_surfaceVideauReference > 0, 1.6 * _surfaceVideauReference, SurfaceMaxEnveloppeVideau)
        End If

        Dim hauteurSlot As Integer = CInt(_warpCalibration.SlotHeight)
        Dim taches As New List(Of String)
        Dim plusGrandeSurface As Double = 0
        Dim detailDes As String = ""
        Dim desCouleurVideau As Boolean = False
        ' Stops at the first cube colour that the calibrated dice colours match. Until then,
        ' detailDes keeps the first colour's detail text for the report.
        For Each couleur As Color In couleurs
            Dim detail As String = ""
            If DesDeLaCouleurDuVideau(couleur, tolerance, detail) Then
                desCouleurVideau = True
            End If
            If detailDes = "" OrElse desCouleurVideau Then
                detailDes = detail
            End If
            If desCouleurVideau Then
                Exit For
            End If
        Next

        Using warp As Mat = LireWarp(warpFileName)
            If warp.Empty() Then
                Return resultat
            End If
            Dim cadreImage As New Rect(0, 0, warp.Width, warp.Height)
            ' Frame zones 0 and 1, and then zones 2 and 3, are merged into the bounding rectangle
            ' of each pair and clipped to the image. The blob search runs once per merged area.
            Dim paires As Integer()() = {New Integer() {0, 1}, New Integer() {2, 3}}
            For Each paire As Integer() In paires
                Dim zoneA As RectangleF = _warpCalibration.CadreZone(paire(0))
                Dim zoneB As RectangleF = _warpCalibration.CadreZone(paire(1))
                ' The pair is skipped if either zone has no width or height.
                If Not (zoneA.Width <= 0 OrElse zoneA.Height <= 0 OrElse zoneB.Width <= 0 OrElse zoneB.Height <= 0) Then
                    Dim gauche As Integer = CInt(Math.Floor(Math.Min(zoneA.Left, zoneB.Left)))
                    Dim haut As Integer = CInt(Math.Floor(Math.Min(zoneA.Top, zoneB.Top)))
                    Dim droite As Integer = CInt(Math.Ceiling(Math.Max(zoneA.Right, zoneB.Right)))
                    Dim bas As Integer = CInt(Math.Ceiling(Math.Max(zoneA.Bottom, zoneB.Bottom)))
                    Dim zone As Rect = New Rect(gauche, haut, droite - gauche, bas - haut).Intersect(cadreImage)
                    If zone.Width > 0 AndAlso zone.Height > 0 Then
                        Using couleurZone As New Mat(warp, zone)
                            Using grisZone As New Mat()
                                Using masque As New Mat(zone.Height, zone.Width, MatType.CV_8UC1, Scalar.All(0))
                                    Cv2.CvtColor(couleurZone, grisZone, ColorConversionCodes.BGR2GRAY)
                                    Dim fond As Color
                                    If _warpCalibration.IsCalibratedFond Then
                                        fond = _warpCalibration.FondColor
                                    Else
                                        Dim moyenne As Scalar = Cv2.Mean(couleurZone)
                                        ' With no calibrated background, the mean colour of the
                                        ' area stands in for it. OpenCV stores pixels as BGR, so
                                        ' Val2 is red and Val0 is blue.
                                        fond = Color.FromArgb(CInt(moyenne.Val2), CInt(moyenne.Val1), CInt(moyenne.Val0))
                                    End If
                                    Dim fondsAppris As Color() = If(videauAppris, _fondsPlateauVideauAppris.ToArray(), Array.Empty(Of Color)())

                                    ' A pixel is marked as cube when its nearest cube colour is
                                    ' within tolerance and strictly closer than the background
                                    ' colour. When learned backgrounds exist, it must also be
                                    ' closer than the nearest of those.
                                    For y As Integer = 0 To zone.Height - 1
                                        For x As Integer = 0 To zone.Width - 1
                                            Dim pixel As Vec3b = couleurZone.At(Of Vec3b)(y, x)
                                            Dim distanceMin As Double = Double.MaxValue
                                            For Each couleurVideau As Color In couleurs
                                                Dim distance As Double = DistanceCouleur(pixel.Item2, pixel.Item1, pixel.Item0, couleurVideau)
                                                If distance < distanceMin Then
                                                    distanceMin = distance
                                                End If
                                            Next
                                            If distanceMin <= tolerance AndAlso distanceMin < DistanceCouleur(pixel.Item2, pixel.Item1, pixel.Item0, fond) Then
                                                If fondsAppris.Length = 0 OrElse distanceMin < DistanceCouleurProche(pixel.Item2, pixel.Item1, pixel.Item0, fondsAppris) Then
                                                    masque.Set(Of Byte)(y, x, CByte(255))
                                                End If
                                            End If
                                        Next
                                    Next

                                    Using noyauOuverture As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New OpenCvSharp.Size(5, 5))
                                        Using noyauFermeture As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New OpenCvSharp.Size(9, 9))
                                            ' Opening with a 5×5 ellipse removes isolated specks.
                                            ' Closing with a 9×9 ellipse then bridges gaps such as
                                            ' the dark digits, so each cube becomes one solid
                                            ' blob.
                                            Cv2.MorphologyEx(masque, masque, MorphTypes.Open, noyauOuverture)
                                            Cv2.MorphologyEx(masque, masque, MorphTypes.Close, noyauFermeture)
                                        End Using
                                    End Using

                                    Dim contours As OpenCvSharp.Point()() = Nothing
                                    Dim hierarchie As HierarchyIndex() = Nothing
                                    ' Only outer contours are retrieved, so holes left by digits
                                    ' do not produce contours of their own.
                                    Cv2.FindContours(masque, contours, hierarchie, RetrievalModes.External, ContourApproximationModes.ApproxSimple)
                                    For Each contour As OpenCvSharp.Point() In contours
                                        Dim surface As Double = Cv2.ContourArea(contour)
                                        ' Both area bounds are inclusive.
                                        If Not (surface < surfaceMin) AndAlso Not (surface > surfaceMax) Then
                                            Dim cadre As Rect = Cv2.BoundingRect(contour)
                                            ' The blob centre is moved from area coordinates to
                                            ' warp coordinates by adding the area's offset.
                                            Dim tacheX As Double = (zone.X + cadre.X) + cadre.Width / 2
                                            Dim tacheY As Double = (zone.Y + cadre.Y) + cadre.Height / 2
                                            Dim fractionChiffres As Double = 0
                                            ' The digit fraction is the share of the blob's convex
                                            ' hull that is darker than ToleranceCouleurVideauBande
                                            ' in the grey image. Example: 450 dark pixels in a
                                            ' 3000 px hull gives 0.15.
                                            Using enveloppe As New Mat(zone.Height, zone.Width, MatType.CV_8UC1, Scalar.All(0))
                                                Dim coque As OpenCvSharp.Point() = Cv2.ConvexHull(contour)
                                                Cv2.FillPoly(enveloppe, New OpenCvSharp.Point()() {coque}, Scalar.All(255))
                                                Dim surfaceEnveloppe As Integer = Cv2.CountNonZero(enveloppe)
                                                If surfaceEnveloppe > 0 Then
                                                    Using sombres As New Mat()
                                                        Using chiffres As New Mat()
                                                            Cv2.Threshold(grisZone, sombres, ToleranceCouleurVideauBande, 255, ThresholdTypes.BinaryInv)
                                                            Cv2.BitwiseAnd(sombres, enveloppe, chiffres)
                                                            fractionChiffres = Cv2.CountNonZero(chiffres) / surfaceEnveloppe
                                                        End Using
                                                    End Using
                                                End If
                                            End Using
                                            If videauAppris Then
                                                fractionChiffres = Math.Max(fractionChiffres, FractionChiffresRelatifsTache(grisZone, contour, EcartGrisChiffresRelatifsPlateauAppris).Item1)
                                            End If
                                            Dim description As String = String.Format("tache {0:F0} px ({1:F0};{2:F0}) {3}x{4}, chiffres {5:P0}", surface, tacheX, tacheY, cadre.Width, cadre.Height, fractionChiffres)
                                            ' A cube-coloured blob with under 5 % dark marking
                                            ' inside it is rejected, because a cube face carries
                                            ' digits.
                                            If fractionChiffres < 0.05 Then
                                                taches.Add(description & " -> sans chiffres")
                                            Else
                                                Dim rapport As Double = cadre.Width / Math.Max(1, cadre.Height)
                                                ' The upright bounding box must have a width/height
                                                ' ratio between 0.6 and 1.8. For example, 60×40
                                                ' gives 1.5 and is kept, while 80×40 gives 2.0 and
                                                ' is rejected.
                                                If rapport < 0.6 OrElse rapport > 1.8 Then
                                                    taches.Add(description & String.Format(" -> forme allongée (rapport {0:F2})", rapport))
                                                Else
                                                    Dim remplissage As Double = If(cadre.Width * cadre.Height > 0, surface / (cadre.Width * cadre.Height), 0.0)
                                                    ' A square tilted 45° fills only half of its upright
                                                    ' box, so a low fill ratio alone cannot separate a
                                                    ' tilted cube from a checker. The rotated-rectangle
                                                    ' fill (0.8 or more) and the hull circularity (at
                                                    ' most CirculariteMaxVideauTourne) decide between
                                                    ' them.
                                                    If remplissage < RemplissageMinVideauPlateau Then
                                                        Dim rectangleTourne As RotatedRect = Cv2.MinAreaRect(contour)
                                                        Dim surfaceTournee As Double = CDbl(rectangleTourne.Size.Width) * CDbl(rectangleTourne.Size.Height)
                                                        Dim remplissageTourne As Double = If(surfaceTournee > 0, surface / surfaceTournee, 0.0)
                                                        Dim coqueTache As OpenCvSharp.Point() = Cv2.ConvexHull(contour)
                                                        Dim perimetre As Double = Cv2.ArcLength(coqueTache, True)
                                                        Dim circularite As Double = If(perimetre > 0, 4 * Math.PI * Cv2.ContourArea(coqueTache) / (perimetre * perimetre), 1.0)
                                                        If remplissageTourne >= 0.8 AndAlso circularite <= CirculariteMaxVideauTourne Then
                                                            ' A tilted cube continues to the remaining checks
                                                            ' with the angle noted in its description.
                                                            description = description & String.Format(" (de biais : remplissage {0:P0} du cadre droit, {1:P0} du rectangle tourné ", remplissage, remplissageTourne) & String.Format("({0:F0}°), circularité {1:F2})", rectangleTourne.Angle, circularite)
                                                        Else
                                                            taches.Add(description & String.Format(" -> ronde (remplissage {0:P0} < {1:P0}, ", remplissage, RemplissageMinVideauPlateau) & String.Format("rectangle tourné {0:P0}, circularité {1:F2}, une dame)", remplissageTourne, circularite))
                                                            Continue For
                                                        End If
                                                    End If
                                                    ' A blob whose centre is within half a slot height
                                                    ' of a read die is treated as that die only when the
                                                    ' dice colour matches the cube. Otherwise the blob
                                                    ' is only annotated and still goes through the
                                                    ' checker test.
                                                    If desLus IsNot Nothing AndAlso desLus.Any(Function(de) DeLuSurTache(de, tacheX, tacheY, hauteurSlot)) Then
                                                        If desCouleurVideau Then
                                                            taches.Add(description & " -> dé lu à cet endroit" & If(detailDes <> "", String.Format(" ({0})", detailDes), ""))
                                                            Continue For
                                                        End If
                                                        description &= String.Format(" (dé lu à cet endroit, mais les dés ne sont pas de la couleur du videau : {0})", detailDes)
                                                    End If
                                                    If attendues IsNot Nothing AndAlso hauteurSlot > 0 Then
                                                        Dim centre As New Point2d(tacheX, tacheY)
                                                        ' A blob within 0.4 slot height of a slot centre is
                                                        ' rejected when that slot lies on points 1 to 24 and
                                                        ' its level index is below the expected checker
                                                        ' count there. Example: with slot height 50 (a 20 px
                                                        ' radius) and 5 checkers expected on the point,
                                                        ' levels 0 to 4 are rejected.
                                                        If DistanceAuCentreDeSlotLePlusProche(centre, hauteurSlot) <= 0.4 * hauteurSlot Then
                                                            Dim slot As (Integer, Integer) = SlotLePlusProche(centre, hauteurSlot)
                                                            If slot.Item1 >= 1 AndAlso slot.Item1 <= 24 AndAlso slot.Item2 < attendues(slot.Item1, 1) + attendues(slot.Item1, 2) Then
                                                                taches.Add(description & String.Format(" -> sur une dame de la partie (zone {0}, étage {1})", slot.Item1, slot.Item2))
                                                                Continue For
                                                            End If
                                                        End If
                                                    End If
                                                    taches.Add(description & " -> videau")
                                                    ' Across both areas, the accepted blob with the
                                                    ' largest area becomes the result, and later smaller
                                                    ' candidates are only listed in Detail.
                                                    If surface > plusGrandeSurface Then
                                                        plusGrandeSurface = surface
                                                        resultat.Trouve = True
                                                        resultat.Place = "plateau"
                                                        resultat.X = tacheX
                                                        resultat.Y = tacheY
                                                        resultat.Surface = CInt(surface)
                                                        resultat.FractionChiffres = fractionChiffres
                                                        resultat.Largeur = cadre.Width
                                                        resultat.Hauteur = cadre.Height
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End Using
                            End Using
                        End Using
                    End If
                End If
            Next
        End Using

        ' The blob verdicts are followed by the tolerance and area range used, so that a miss can
        ' be diagnosed from Detail alone.
        resultat.Detail = If(taches.Count = 0, "aucune tache de la taille du videau", String.Join(" ; ", taches)) & String.Format(" [{0}tolérance couleur {1:F0}, surface {2:F0} à {3:F0} px]", If(videauAppris, "videau appris, ", ""), tolerance, surfaceMin, surfaceMax)
        If videauAppris Then
            NoterVideauApprisFichier(warpFileName, If(resultat.Trouve, String.Format("plateau : videau appris trouvé ({0:F0};{1:F0}) — ", resultat.X, resultat.Y), "plateau : videau appris NON trouvé — ") & resultat.Detail)
        End If
        Return resultat
    End Function

    ''' <summary>
    ''' Vrai quand la tache du videau centrée en (x ; y) est à l'endroit d'un dé lu : son centre
    ''' tombe à moins d'une demi-hauteur de slot du centre du dé.
    ''' </summary>
    Private Shared Function DeLuSurTache(de As DiceDetectionResult, x As Double, y As Double, hauteurSlot As Double) As Boolean
        If de Is Nothing Then Return False
        Return Math.Sqrt((de.Center.X - x) ^ 2 + (de.Center.Y - y) ^ 2) < 0.5 * hauteurSlot
    End Function

    ''' <summary>
    ''' Tells whether either calibrated dice colour lies within tolerance of the given cube colour,
    ''' and reports the distances through detail. It returns True when there is no calibration or no
    ''' dice colour has been calibrated, so the caller then treats a read die at the blob as the
    ''' blob itself.
    ''' </summary>
    Private Function DesDeLaCouleurDuVideau(cube As Color, tolerance As Double, ByRef detail As String) As Boolean
        detail = ""
        If _warpCalibration Is Nothing Then
            Return True
        End If
        Dim distances As New List(Of String)
        Dim desCalibres As Boolean = False
        Dim procheDuVideau As Boolean = False
        Dim des As (Boolean, Color, String)() = {(_warpCalibration.IsCalibratedDice1, _warpCalibration.Dice1Color, "dé 1"), (_warpCalibration.IsCalibratedDice2, _warpCalibration.Dice2Color, "dé 2")}
        For Each de As (Boolean, Color, String) In des
            If de.Item1 Then
                desCalibres = True
                Dim distance As Double = DistanceCouleur(de.Item2.R, de.Item2.G, de.Item2.B, cube)
                distances.Add(String.Format("{0} à {1:F0}", de.Item3, distance))
                If distance <= tolerance Then
                    procheDuVideau = True
                End If
            End If
        Next
        If Not desCalibres Then
            detail = "aucune couleur de dé calibrée"
            Return True
        End If
        detail = String.Format("couleur des dés / videau : {0} (tolérance {1:F0})", String.Join(", ", distances), tolerance)
        Return procheDuVideau
    End Function

    ''' <summary>
    ''' True only when the band has been measured, a reference place other than "absent" is known,
    ''' and the latest band photo no longer finds the cube there.
    ''' </summary>
    Private Function VideauPresenteSelonBande() As Boolean
        Dim bande As VideauBande = _videauBandePhoto
        Dim reference As String = _placeVideauReference
        If bande.Place Is Nothing Then
            Return False
        ElseIf String.IsNullOrEmpty(reference) OrElse reference = "absent" Then
            Return False
        Else
            Return Not bande.Trouve
        End If
    End Function

    ''' <summary>
    ''' Decides whether the current photo shows the cube being offered, optionally on behalf of a
    ''' given doubler. Every return path sets _presentationEcarteeParDeplacement, and the doubler is
    ''' stored there only when the offer is set aside because EcartDamesPhotoPlateau returns 5 or
    ''' more.
    ''' </summary>
    Private Function PresentationVideauDetectee(Optional doubleur As BackgammonTypes.PlayerColor = BackgammonTypes.PlayerColor.Aucun) As Boolean
        If doubleur = BackgammonTypes.PlayerColor.White OrElse doubleur = BackgammonTypes.PlayerColor.Black Then
            ' A doubler who may not double (Crawford, opponent's cube, dead cube) never produces
            ' an offer.
            If RaisonPresentationImpossible(doubleur) <> "" Then
                _presentationEcarteeParDeplacement = BackgammonTypes.PlayerColor.Aucun
                Return False
            End If
        End If
        _presentationEcarteeParDeplacement = BackgammonTypes.PlayerColor.Aucun
        ' When the cube was not seen leaving its usual place, an offer is still reported if the
        ' cube shows up on the board while no reference place is known.
        If Not VideauPresenteSelonBande() Then
            If VideauSurPlateauSansReference() Then
                Return True
            Else
                Return False
            End If
        End If
        Dim surfacePhoto As VideauBande = _videauSurfacePhoto
        ' A board blob is disregarded when VideauEncoreASaPlace reports the cube still at its
        ' place.
        If surfacePhoto.Trouve AndAlso VideauEncoreASaPlace() <> "" Then
            surfacePhoto.Trouve = False
        End If
        If surfacePhoto.Trouve Then
            Return True
        ElseIf PresentationVideauEcartee(doubleur) Then
            Return False
        ElseIf _videauBandePhoto.Mesuree AndAlso Not _videauBandePhoto.Trouve AndAlso _videauBandePhoto.NombreTaches = 0 Then
            Return True
        ElseIf EcartDamesPhotoPlateau() >= 5 Then
            _presentationEcarteeParDeplacement = doubleur
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns an empty string when the doubler may double, or else the reason in words. A colour
    ''' other than White or Black always yields an empty string.
    ''' </summary>
    Private Function RaisonPresentationImpossible(doubleur As BackgammonTypes.PlayerColor) As String
        If doubleur <> BackgammonTypes.PlayerColor.White AndAlso doubleur <> BackgammonTypes.PlayerColor.Black Then
            Return ""
        End If
        If _isCrawfordGame Then
            Return "partie Crawford"
        End If
        ' A Nothing owner counts as "center". The comparison is made in lower case against "white"
        ' or "black".
        Dim proprietaire As String = If(boardPanel.CubeOwner, "center").ToLower()
        If proprietaire <> "" AndAlso proprietaire <> "center" Then
            If proprietaire <> If(doubleur = BackgammonTypes.PlayerColor.White, "white", "black") Then
                Return "videau à l'adversaire"
            End If
        End If
        If _matchLength > 0 AndAlso _match IsNot Nothing Then
            Dim score As Integer = If(doubleur = BackgammonTypes.PlayerColor.White, _match.Score1, _match.Score2)
            Dim valeurVideau As Integer = Math.Max(1, _match.CubeValue)
            ' Dead cube: doubling cannot matter once the doubler's score plus the cube value
            ' reaches the match length. Example: a score of 3 with the cube at 2 in a 5-point
            ' match gives 3 + 2 ≥ 5.
            If score + valeurVideau >= _matchLength Then
                Return String.Format("videau mort : {0} point(s) + videau {1} >= match en {2}", score, valeurVideau, _matchLength)
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Looks up the translation key "videau.place." plus the place, falling back to the raw place
    ''' text. An empty or Nothing place shows "?".
    ''' </summary>
    Private Shared Function PlaceVideauAffichee(place As String) As String
        If String.IsNullOrEmpty(place) Then
            Return "?"
        End If
        Return Traduction.Tr("videau.place." & place, place)
    End Function

    ''' <summary>
    ''' True only when no reference place is known (empty or "absent"), the band was measured
    ''' without finding the cube, the board search found it, and VideauEncoreASaPlace reports
    ''' nothing.
    ''' </summary>
    Private Function VideauSurPlateauSansReference() As Boolean
        Dim reference As String = _placeVideauReference
        If Not String.IsNullOrEmpty(reference) AndAlso reference <> "absent" Then
            Return False
        ElseIf _videauBandePhoto.Place Is Nothing OrElse _videauBandePhoto.Trouve Then
            Return False
        ElseIf Not _videauSurfacePhoto.Trouve Then
            Return False
        ElseIf VideauEncoreASaPlace() <> "" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Updates the reference place after a normal photo. A photo without a band measurement changes
    ''' nothing, and a cube found on the band resets the miss counter and records its place and
    ''' surface.
    ''' </summary>
    Private Sub MettreAJourReferenceVideauPhotoNormale()
        If _videauBandePhoto.Place Is Nothing Then
            Return
        End If
        If _videauBandePhoto.Trouve Then
            _photosNormalesVideauAbsent = 0
            _placeVideauReference = _videauBandePhoto.Place
            _surfaceVideauBandeDernierePhoto = _videauBandePhoto.Surface
            Return
        End If
        ' If VideauPetitALaPlace recognises a small cube at the reference place from the band
        ' detail, the reference is kept and the miss counter is reset.
        If Not String.IsNullOrEmpty(_placeVideauReference) AndAlso _placeVideauReference <> "absent" AndAlso VideauPetitALaPlace(_videauBandePhoto.Detail) <> "" Then
            _photosNormalesVideauAbsent = 0
            Return
        End If
        ' A known reference survives one photo without the cube and becomes "absent" on the second
        ' consecutive miss. Example: the first miss sets the counter to 1 and returns, and the
        ' second raises it to 2 and falls through.
        If Not String.IsNullOrEmpty(_placeVideauReference) AndAlso _placeVideauReference <> "absent" Then
            _photosNormalesVideauAbsent += 1
            If _photosNormalesVideauAbsent < 2 Then
                Return
            End If
        End If
        _photosNormalesVideauAbsent = 0
        _placeVideauReference = "absent"
    End Sub

    ''' <summary>
    ''' Counts the pixels in the cube zone that look like the calibrated cube colour and returns
    ''' their count and mean X and Y. It returns Nothing when the cube colour is uncalibrated, lies
    ''' within 80 of the border colour, or no usable warp exists, and (0, 0, 0) when no pixel
    ''' qualifies.
    ''' </summary>
    Private Function MesurerCouleurVideau(warpFileName As String) As (Integer, Double, Double)?
        If _warpCalibration Is Nothing OrElse Not _warpCalibration.IsCalibratedCube Then
            Return Nothing
        End If
        Dim cube As Color = _warpCalibration.CubeColor
        If _warpCalibration.IsCalibratedBordure AndAlso DistanceCouleur(cube.R, cube.G, cube.B, _warpCalibration.BordureColor) < 80 Then
            Return Nothing
        End If
        If String.IsNullOrEmpty(warpFileName) OrElse Not WarpDisponible(warpFileName) Then
            Return Nothing
        End If
        Using warp As Mat = LireWarp(warpFileName)
            If warp.Empty() Then
                Return Nothing
            End If
            Dim zone As Rect = GetZoneVideauRect(warp)
            zone = zone.Intersect(New Rect(0, 0, warp.Width, warp.Height))
            Dim nombre As Integer = 0
            Dim sommeX As Double = 0
            Dim sommeY As Double = 0
            For y As Integer = zone.Top To zone.Bottom - 1
                For x As Integer = zone.Left To zone.Right - 1
                    Dim pixel As Vec3b = warp.At(Of Vec3b)(y, x)
                    Dim distance As Double = DistanceCouleur(pixel.Item2, pixel.Item1, pixel.Item0, cube)
                    ' A pixel counts when it is within 60 of the cube colour and no closer to the
                    ' background colour (if calibrated) or to Player1Color. A tie goes to the
                    ' cube.
                    If Not (distance > 60) Then
                        If Not _warpCalibration.IsCalibratedFond OrElse Not (DistanceCouleur(pixel.Item2, pixel.Item1, pixel.Item0, _warpCalibration.FondColor) < distance) Then
                            If Not (DistanceCouleur(pixel.Item2, pixel.Item1, pixel.Item0, _warpCalibration.Checker.Player1Color) < distance) Then
                                nombre += 1
                                sommeX += x
                                sommeY += y
                            End If
                        End If
                    End If
                Next
            Next
            If nombre = 0 Then
                Return (0, 0.0, 0.0)
            End If
            Return (nombre, sommeX / nombre, sommeY / nombre)
        End Using
    End Function

    ''' <summary>
    ''' Returns a new grey Mat of the cube zone clipped to the image, which the caller must dispose.
    ''' It returns Nothing for an empty source or a zone outside the image.
    ''' </summary>
    Private Function ExtraireZoneVideauGris(srcMat As Mat) As Mat
        If srcMat Is Nothing OrElse srcMat.Empty() Then
            Return Nothing
        End If
        Dim zone As Rect = GetZoneVideauRect(srcMat)
        zone = zone.Intersect(New Rect(0, 0, srcMat.Width, srcMat.Height))
        If zone.Width <= 0 OrElse zone.Height <= 0 Then
            Return Nothing
        End If
        Dim gris As New Mat()
        Using zoneCouleur As New Mat(srcMat, zone)
            Cv2.CvtColor(zoneCouleur, gris, ColorConversionCodes.BGR2GRAY)
        End Using
        Return gris
    End Function

    ''' <summary>
    ''' The warp is disposed after extraction. The returned grey Mat is a separate buffer written by
    ''' CvtColor, so it stays valid.
    ''' </summary>
    Private Function ExtraireZoneVideauGrisFichier(warpFileName As String) As Mat
        If String.IsNullOrEmpty(warpFileName) OrElse Not WarpDisponible(warpFileName) Then
            Return Nothing
        End If
        Using warp As Mat = LireWarp(warpFileName)
            Return ExtraireZoneVideauGris(warp)
        End Using
    End Function

    ''' <summary>
    ''' Stores a clone, so the caller keeps ownership of its argument. The old Mat is disposed only
    ''' after the new one is in place, and Nothing leaves the reference unchanged.
    ''' </summary>
    Private Sub DefinirZoneVideauReference(nouvelle As Mat)
        If nouvelle IsNot Nothing Then
            Dim ancienne As Mat = _zoneVideauReference
            _zoneVideauReference = nouvelle.Clone()
            If ancienne IsNot Nothing Then
                ancienne.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts the pixels of the cube zone that changed by more than 40 grey levels since the
    ''' reference, or returns -1 when either crop is missing or their sizes differ.
    ''' </summary>
    Private Function PixelsChangesZoneVideau() As Integer
        Dim reference As Mat = _zoneVideauReference
        Dim photo As Mat = _zoneVideauPhoto
        If reference Is Nothing OrElse photo Is Nothing OrElse reference.Empty() OrElse photo.Empty() Then
            Return -1
        ElseIf reference.Width <> photo.Width OrElse reference.Height <> photo.Height Then
            Return -1
        End If
        ' The reference is shifted by the difference in mean brightness before comparing, so a
        ' uniform lighting change is not counted. Example: with means of 100 and 120, a reference
        ' pixel at 90 becomes 110, and a photo pixel at 160 differs by 50, so it counts. ConvertTo
        ' saturates the shifted values to 0–255.
        Dim decalage As Double = Cv2.Mean(photo).Val0 - Cv2.Mean(reference).Val0
        Using referenceAjustee As New Mat()
            Using difference As New Mat()
                Using changes As New Mat()
                    reference.ConvertTo(referenceAjustee, MatType.CV_8UC1, 1, decalage)
                    Cv2.Absdiff(photo, referenceAjustee, difference)
                    Cv2.Threshold(difference, changes, 40, 255, ThresholdTypes.Binary)
                    Return Cv2.CountNonZero(changes)
                End Using
            End Using
        End Using
    End Function

    Private Sub EtalonnagePlateau_Click(sender As Object, e As EventArgs) Handles EtalonagePlateauToolStripMenuItem.Click
        OuvrirEtalonnage()
        ' The check that follows calibration is armed only after the modal window has closed and
        ' the profile has been reloaded.
        ArmerVerificationApresEtalonnage()
    End Sub

    Private Sub OuvrirEtalonnage()
        Using fenetre As New frmWarpCalibrationV2()
            fenetre.ShowDialog()
        End Using
        RechargerProfilApresEtalonnage()
    End Sub

    ''' <summary>
    ''' Only a successful load of the current profile reconfigures capture and refreshes the board
    ''' display and clock highlight. On failure the previous model stays in use.
    ''' </summary>
    Private Sub RechargerProfilApresEtalonnage()
        Dim chemin As String = CalibrationProfileStore.GetCurrentProfilePath()
        If _warpCalibration.LoadModel(chemin) Then
            ModuleCapture.ConfigurerDepuisProfil(_warpCalibration)
            boardPanel.Invalidate()
            UpdateClockHighlight()
        End If
    End Sub
End Class
