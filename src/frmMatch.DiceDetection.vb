' Finds dice candidates on the straightened board image and holds helpers that decide whether a
' candidate lies where no checker can be. DetecterDes masks the two board halves and removes
' occupied slots. It then ORs Canny edges from three colour channels and sums them over square
' windows, optionally penalising areas unchanged since the pre-move photo. Finally it keeps taking
' the highest remaining score, blacking out a disc around each pick. The slot helpers map an image
' point to the nearest (zone, slot) centre using GetDetectionZone and _warpCalibration.
' FixerContexteDesCampImmobile fills the shared fields that both DameImpossible functions read,
' and while those fields are empty both return False.
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

Partial Public Class frmMatch
    Inherits Form

    ' Private _barrePrecedente As (noir As Integer, blanc As Integer)
    ' Private _sortiesPrecedentes As (noir As Integer, blanc As Integer)


    ''' <summary>
    ''' Détecte les candidats dés sur la vue analysis. Les régions des slots occupés
    ''' sont effacées avant l'extraction de contours ; les zones inchangées depuis
    ''' la photo avant coup sont ensuite pénalisées.
    ''' </summary>
    Private Function DetecterDes(analysisSrc As Mat, debugSrc As Mat,
                                 Optional nombreMaximumCandidats As Integer = 2,
                                 Optional ecartesCommeDame As List(Of DiceDetectionResult) = Nothing,
                                 Optional utiliserPhotoAvantCoup As Boolean = True) As List(Of DiceDetectionResult)

        ' Result list; every early exit below returns it empty.
        Dim candidats As New List(Of DiceDetectionResult)

        ' OublierCandidatsAvantCoup runs before any input check whenever a rejection list is
        ' given, so it happens even for an empty image; NoterCandidatAvantCoup further down is
        ' guarded by the same condition.
        If ecartesCommeDame IsNot Nothing Then
            OublierCandidatsAvantCoup()
        End If

        If analysisSrc Is Nothing OrElse analysisSrc.Empty() Then Return candidats
        If nombreMaximumCandidats <= 0 Then Return candidats

        ' --- Taille de slot ---
        Dim slotHeight As Integer = CInt(_warpCalibration.SlotHeight)
        ' A truncated slot height of zero or less means there is no usable calibration, and every
        ' kernel size below depends on it.
        If slotHeight <= 0 Then Return candidats

        ' --- Taille des noyaux (proportionnels au slot) ---
        Dim tailleDePour = TailleDePourRecherche(slotHeight)
        ' Window size is at least 31 pixels and is forced odd on the next line so kernels have a
        ' centre pixel. Example: tailleDePour 60 gives kOuverture 61, kFlou max(61, 70) = 70 then
        ' 71, and taillePix max(30, 46) = 46.
        Dim kOuverture As Integer = Math.Max(31, CInt(tailleDePour))

        If kOuverture Mod 2 = 0 Then kOuverture += 1
        Dim kFlou As Integer = Math.Max(kOuverture, CInt(tailleDePour * 0.7 / 0.6))
        If kFlou Mod 2 = 0 Then kFlou += 1
        ' taillePix is the radius of the disc blanked around each pick, which keeps later picks
        ' apart.
        Dim taillePix As Integer = Math.Max(kOuverture \ 2, CInt(tailleDePour * 0.46 / 0.6))

        ' --- Contours des deux moitiés du plateau ---
        Dim occupiedSlotMaskPoints(3) As OpenCvSharp.Point
        ' Corners go in the order top-left, top-right, bottom-right, bottom-left, so
        ' FillConvexPoly and the outline loop trace a closed convex quadrilateral.
        occupiedSlotMaskPoints(0) = New OpenCvSharp.Point(CInt(_warpCalibration.LeftTopLeft.X), CInt(_warpCalibration.LeftTopLeft.Y))
        occupiedSlotMaskPoints(1) = New OpenCvSharp.Point(CInt(_warpCalibration.LeftTopRight.X), CInt(_warpCalibration.LeftTopRight.Y))
        occupiedSlotMaskPoints(2) = New OpenCvSharp.Point(CInt(_warpCalibration.LeftBottomRight.X), CInt(_warpCalibration.LeftBottomRight.Y))
        occupiedSlotMaskPoints(3) = New OpenCvSharp.Point(CInt(_warpCalibration.LeftBottomLeft.X), CInt(_warpCalibration.LeftBottomLeft.Y))

        Dim occupiedSlotMaskPoints2(3) As OpenCvSharp.Point
        occupiedSlotMaskPoints2(0) = New OpenCvSharp.Point(CInt(_warpCalibration.RightTopLeft.X), CInt(_warpCalibration.RightTopLeft.Y))
        occupiedSlotMaskPoints2(1) = New OpenCvSharp.Point(CInt(_warpCalibration.RightTopRight.X), CInt(_warpCalibration.RightTopRight.Y))
        occupiedSlotMaskPoints2(2) = New OpenCvSharp.Point(CInt(_warpCalibration.RightBottomRight.X), CInt(_warpCalibration.RightBottomRight.Y))
        occupiedSlotMaskPoints2(3) = New OpenCvSharp.Point(CInt(_warpCalibration.RightBottomLeft.X), CInt(_warpCalibration.RightBottomLeft.Y))

        ' Each pair of CadreZone indices gives one horizontal span: the first pair for the left
        ' quadrilateral, the second for the right.
        Dim couples = New Integer()() {
            New Integer() {0, 1}, New Integer() {2, 3}}

        Dim bMidLines As List(Of (Int32, Int32)) = New List(Of (Int32, Int32))
        For Each couple In couples
            Dim b1 = _warpCalibration.CadreZone(couple(0))
            Dim b2 = _warpCalibration.CadreZone(couple(1))
            ' Exit For stops at the first empty or too-narrow pair, leaving fewer than two spans,
            ' so the widening below is applied to both halves or to neither.
            If b1.Width <= 0 OrElse b2.Width <= 0 Then Exit For

            Dim left = CInt(Math.Min(b1.Left, b2.Left))
            Dim right = CInt(Math.Max(b1.Right, b2.Right))
            If right - left < 2 * kFlou Then Exit For

            bMidLines.Add((left, right))
        Next

        ' currentMasks holds references to the two point arrays, so this loop edits them in place.
        ' Only x is replaced by the span; each corner keeps its calibrated y.
        If bMidLines.Count = 2 Then
            Dim currentMasks = New OpenCvSharp.Point()() {occupiedSlotMaskPoints, occupiedSlotMaskPoints2}
            For i = 0 To 1
                currentMasks(i)(0) = New OpenCvSharp.Point(bMidLines(i).Item1, currentMasks(i)(0).Y)
                currentMasks(i)(1) = New OpenCvSharp.Point(bMidLines(i).Item2, currentMasks(i)(1).Y)
                currentMasks(i)(2) = New OpenCvSharp.Point(bMidLines(i).Item2, currentMasks(i)(2).Y)
                currentMasks(i)(3) = New OpenCvSharp.Point(bMidLines(i).Item1, currentMasks(i)(3).Y)
            Next
        End If

        For i = 0 To 3
            ' Draws the possibly widened half outlines on the debug image (255,255,0 is cyan in
            ' BGR order).
            Cv2.Line(debugSrc, occupiedSlotMaskPoints(i), occupiedSlotMaskPoints((i + 1) Mod 4), New Scalar(255, 255, 0), 2)
            Cv2.Line(debugSrc, occupiedSlotMaskPoints2(i), occupiedSlotMaskPoints2((i + 1) Mod 4), New Scalar(255, 255, 0), 2)
        Next

        ' Declared outside the Using block so it survives until after the block and is disposed at
        ' the end.
        Dim photoAvantCoup As Mat = Nothing

        ' Every working Mat is disposed when the block exits, including on exceptions.
        Using occupiedSlotMask As New Mat(analysisSrc.Size(), MatType.CV_8UC1, Scalar.Black),
                    occupiedSlotMaskInverse As New Mat,
                    occupiedSlotMaskErosion As New Mat,
                    cadresFondsAEffacer As New Mat(analysisSrc.Size(), MatType.CV_8UC1, Scalar.Black),
                    canniedAccumulatorScaled As New Mat,
                    cadresFondsAEffacerBlured As New Mat,
                    candidateLocs As New Mat

            Cv2.FillConvexPoly(occupiedSlotMask, occupiedSlotMaskPoints, Scalar.White)
            Cv2.FillConvexPoly(occupiedSlotMask, occupiedSlotMaskPoints2, Scalar.White)

            ' Despite its name this is a plain copy of the halves mask; blacking out occupied
            ' slots below turns it into "board minus occupied slots", used to drop checker edges.
            occupiedSlotMask.CopyTo(occupiedSlotMaskInverse)

            ' --- Érosion du masque des deux moitiés ---
            Dim kOuvertureRecto As Integer = Math.Max(3, CInt(0.3 * kFlou) Or 1)
            Using kerOuvertureRecto = Cv2.GetStructuringElement(MorphShapes.Rect, New Size(kOuvertureRecto, kOuvertureRecto))
                ' Eroding shrinks the search area so maxima caused by the frame borders of each
                ' half are excluded.
                Cv2.Erode(occupiedSlotMask, occupiedSlotMaskErosion, kerOuvertureRecto, iterations:=1)
            End Using

            ' --- Effacement des slots occupés ---
            Dim regionsOccupees = ConstruireRegionsSlotsOccupes(analysisSrc.Width, analysisSrc.Height)
            ' Regions where a checker is seen on the photo are added to those built from the
            ' expected position; the second call receives the regions already found.
            regionsOccupees.AddRange(SlotsAvecDameVueSurPhoto(analysisSrc, regionsOccupees))
            For Each region As OccupiedSlotRegion In regionsOccupees
                ' Each region is cleared from both masks and outlined in orange on the debug
                ' image.
                Cv2.Rectangle(occupiedSlotMaskInverse, region.Bounds, Scalar.Black, -1)
                Cv2.Rectangle(occupiedSlotMaskErosion, region.Bounds, Scalar.Black, -1)
                Cv2.Rectangle(debugSrc, region.Bounds, New Scalar(0, 165, 255), 2)
            Next

            ' The margin is 3 pixels; a 7×7 ellipse dilation grows every region before it is
            ' removed from the search mask, so maxima just outside a region border are excluded
            ' too.
            Dim margeDilatation As Integer = CInt(Math.Ceiling(3.0))
            Using masqueRegions As New Mat(analysisSrc.Size(), MatType.CV_8UC1, Scalar.Black),
                        masqueRegionsDilate As New Mat
                For Each region As OccupiedSlotRegion In regionsOccupees
                    Cv2.Rectangle(masqueRegions, region.Bounds, Scalar.White, -1)
                Next
                Using kerDilatation = Cv2.GetStructuringElement(MorphShapes.Ellipse, New Size(margeDilatation * 2 + 1, margeDilatation * 2 + 1))
                    Cv2.Dilate(masqueRegions, masqueRegionsDilate, kerDilatation, iterations:=1)
                End Using
                occupiedSlotMaskErosion.SetTo(Scalar.Black, masqueRegionsDilate)
            End Using

            ' --- Détection des bords sur chaque canal ---
            For c2 = 0 To 2
                ' Each of the first three channels is blurred (3×3, sigma 0.8) and passed to Canny
                ' with thresholds 35 and 100; ORing them means an edge in any channel counts.
                Using workSrcChannel = analysisSrc.ExtractChannel(c2),
                            liveBlurredChannel As New Mat,
                            liveCanniedChannel As New Mat
                    Cv2.GaussianBlur(workSrcChannel, liveBlurredChannel, New Size(3, 3), 0.8)
                    Cv2.Canny(liveBlurredChannel, liveCanniedChannel, 35, 100, 3, False)
                    Cv2.BitwiseOr(cadresFondsAEffacer, liveCanniedChannel, cadresFondsAEffacer)
                End Using
            Next

            ' The edge map is restricted to the board foreground; when no mask is returned this
            ' step is skipped and every edge is kept.
            Using premierPlan = MasquePremierPlanFondPlateau(analysisSrc, occupiedSlotMask)
                If premierPlan IsNot Nothing Then
                    Cv2.BitwiseAnd(cadresFondsAEffacer, premierPlan, cadresFondsAEffacer)
                End If
            End Using

            ' --- Suppression des dames ---
            Cv2.BitwiseAnd(cadresFondsAEffacer, occupiedSlotMaskInverse, cadresFondsAEffacer)

            ' --- Scoring : masque 0-255 → float32 [0,1] ---
            cadresFondsAEffacer.ConvertTo(canniedAccumulatorScaled, MatType.CV_32FC1, 1.0 / 255.0)

            ' --- Somme locale (BoxFilter non normalisé) des bords dans kOuverture×kOuverture ---
            Cv2.BoxFilter(canniedAccumulatorScaled, cadresFondsAEffacerBlured, MatType.CV_32FC1,
                  New Size(kOuverture, kOuverture), normalize:=False)

            ' --- Pénalité temporelle ---
            If utiliserPhotoAvantCoup Then
                ' The BoxFilter above is unnormalised, so each score counts edge pixels in a
                ' kOuverture square (at most 961 for 31×31). This penalty runs on those sums
                ' before the eroded mask is applied, and its returned Mat is kept for
                ' NoterCandidatAvantCoup.
                photoAvantCoup = PenaliserZonesInchangees(analysisSrc,
                    cadresFondsAEffacerBlured, kOuverture)
            End If
            ' Supprimer le score hors du masque érodé
            Using detectionMaskInverse As New Mat
                ' Scores outside the eroded, region-free mask are zeroed in the score map itself,
                ' not only through the MinMaxLoc mask.
                Cv2.BitwiseNot(occupiedSlotMaskErosion, detectionMaskInverse)
                cadresFondsAEffacerBlured.SetTo(Scalar.Black, detectionMaskInverse)
            End Using

            ' candidateLocs is the working copy in which picked areas are blacked out one by one.
            cadresFondsAEffacerBlured.CopyTo(candidateLocs)

            ' --- Extraction des N meilleurs candidats ---
            Dim masquesCandidats As New List(Of (Mat, Integer))
            ' Masks created in this method are disposed at the end; the eroded mask used in the
            ' else branch is not added because the Using block owns it.
            Dim masquesADisposer As New List(Of Mat)

            ' The side split is only tried when a rejection list is given; 0 means no expected
            ' side and a single search over the whole mask.
            Dim coteAttendu As Integer = If(ecartesCommeDame IsNot Nothing, CoteAttenduPourDes(), 0)
            Dim xSeparation As Integer = -1

            If coteAttendu <> 0 AndAlso _warpCalibration IsNot Nothing Then

                ' The left half's inner edge is the mean of its top-right and bottom-right x, and
                ' the right half's edge is the mean of its left corners. Example: 400 and 404 give
                ' 402, 440 and 444 give 442, and the separation is 422.
                Dim ecartementHorizontalIn As Double = _warpCalibration.LeftTopRight.X
                Dim rightMostDame = (ecartementHorizontalIn + _warpCalibration.LeftBottomRight.X) / 2
                ecartementHorizontalIn = _warpCalibration.RightTopLeft.X
                Dim leftMostDame = (ecartementHorizontalIn + _warpCalibration.RightBottomLeft.X) / 2

                ' s'il y a bien une gouttière
                If leftMostDame > rightMostDame Then
                    xSeparation = CInt((rightMostDame + leftMostDame) / 2)
                End If
            End If

            ' The split is used only when the separation falls strictly inside the image;
            ' otherwise one mask is searched.
            If xSeparation > 0 AndAlso xSeparation < analysisSrc.Width Then

                Dim zoneGauche As New Rect(0, 0, xSeparation, analysisSrc.Height)
                Dim zoneDroite As New Rect(xSeparation, 0, analysisSrc.Width - xSeparation, analysisSrc.Height)

                ' maskG receives the expected side (left when coteAttendu < 0, else right) and
                ' maskD the other. Both are copied through ROI views so they keep full image size
                ' and MinMaxLoc positions stay in image coordinates.
                Dim maskG As New Mat(analysisSrc.Size(), MatType.CV_8UC1, Scalar.Black)
                Dim maskD As New Mat(analysisSrc.Size(), MatType.CV_8UC1, Scalar.Black)
                masquesADisposer.Add(maskG)
                masquesADisposer.Add(maskD)

                ' --- Répartition du masque par côté ---
                Using cadreFond = New Mat(occupiedSlotMaskErosion, If(coteAttendu < 0, zoneGauche, zoneDroite)),
                      loFond = New Mat(occupiedSlotMaskErosion, If(coteAttendu < 0, zoneDroite, zoneGauche)),
                      aCameraFond = New Mat(maskG, If(coteAttendu < 0, zoneGauche, zoneDroite)),
                      aEffacerFond = New Mat(maskD, If(coteAttendu < 0, zoneDroite, zoneGauche))

                    cadreFond.CopyTo(aCameraFond)
                    loFond.CopyTo(aEffacerFond)
                End Using

                ' The expected side is searched first with the caller's limit, then up to 4 more
                ' on the other side; since both add to candidats, the total can exceed
                ' nombreMaximumCandidats.
                masquesCandidats.Add((maskG, nombreMaximumCandidats))
                masquesCandidats.Add((maskD, 4))
            Else
                masquesCandidats.Add((occupiedSlotMaskErosion, nombreMaximumCandidats))
            End If

            ' Counts picks rejected as checkers over all masks; from the 40th on, the checker test
            ' is skipped and each further maximum is accepted.
            Dim nombreTrous = 0

            For Each masqueCandidat In masquesCandidats

                ' On cherche au plus masqueCandidat.Item2 candidats dans ce masque.
                For candidateNumber = candidats.Count + 1 To candidats.Count + masqueCandidat.Item2

                    ' The loop bounds above are evaluated once on entry, so adding candidates
                    ' inside does not change the iteration count.
                    Dim valeurMin As Double
                    Dim valeurMax As Double
                    Dim positionMin As OpenCvSharp.Point
                    Dim positionMax As OpenCvSharp.Point
                    ' The search is limited to the current mask; black discs from earlier picks
                    ' make each call return a new location.
                    Cv2.MinMaxLoc(candidateLocs, valeurMin, valeurMax, positionMin, positionMax, masqueCandidat.Item1)
                    ' A non-positive maximum means no edge score remains in this mask, so
                    ' searching it ends.
                    If valeurMax <= 0 Then Exit For

                    ' The checker test receives the candidates already accepted so it can compare
                    ' against them.
                    If nombreTrous < 40 AndAlso
                        CandidatDeEstUneDame(analysisSrc, positionMax, slotHeight, candidats) Then

                        nombreTrous += 1

                        If ecartesCommeDame IsNot Nothing Then

                            ' Faux positif à éliminer
                            Dim r = kFlou \ 2
                            ' Box of side kFlou centred on the maximum, then clipped to the image.
                            ' Example: kFlou 71 gives r 35, so at x = 10 the rect starts at −25
                            ' and is clipped to x 0 with width 46.
                            Dim br = New Rect(positionMax.X - r, positionMax.Y - r,
                                              kFlou, kFlou)
                            br = br.Intersect(New Rect(0, 0, analysisSrc.Width, analysisSrc.Height))
                            ecartesCommeDame.Add(New DiceDetectionResult() With {
                                  .Bounds = br,
                                  .Center = positionMax,
                                  .Area = valeurMax,
                                  .Width = br.Width,
                                  .Height = br.Height
                              })

                        End If

                        Cv2.Circle(debugSrc, positionMax, CInt(slotHeight * 0.45), Scalar.Cyan, 3)
                        ' Without this disc the same maximum would be found and rejected again
                        ' until the 40-rejection limit forced its acceptance.
                        Cv2.Circle(candidateLocs, positionMax, taillePix, Scalar.Black, -1)
                        ' Visual Basic allows changing the loop counter; the decrement keeps a
                        ' rejected pick from using up one of the mask's slots.
                        candidateNumber -= 1 ' ne compte pas

                    Else

                        Dim r = kFlou \ 2
                        Dim br = New Rect(positionMax.X - r, positionMax.Y - r,
                                          kFlou, kFlou)
                        br = br.Intersect(New Rect(0, 0, analysisSrc.Width, analysisSrc.Height))

                        ' Area holds the edge-sum score at the maximum, not a surface area.
                        Dim res As New DiceDetectionResult() With {
                              .Bounds = br,
                              .Center = positionMax,
                              .Area = valeurMax,
                              .Width = br.Width,
                              .Height = br.Height
                          }
                        candidats.Add(res)
                        If ecartesCommeDame IsNot Nothing Then
                            ' Recorded against the pre-move photo only in the same mode where
                            ' OublierCandidatsAvantCoup cleared earlier records.
                            NoterCandidatAvantCoup(photoAvantCoup, positionMax, valeurMax)
                        End If

                        Cv2.Rectangle(debugSrc, br, Scalar.Magenta, 3)
                        Cv2.Circle(debugSrc, positionMax, 4, Scalar.Magenta, -1)
                        ' Blanking the accepted area keeps the next iteration from finding the
                        ' same die again.
                        Cv2.Circle(candidateLocs, positionMax, taillePix, Scalar.Black, -1)

                    End If
                Next
            Next

            ' Only the per-side masks created in this method are released here.
            For Each masque In masquesADisposer
                masque.Dispose()
            Next

        End Using

        ' Nothing when utiliserPhotoAvantCoup is False, hence the null-conditional call.
        photoAvantCoup?.Dispose()
        Return candidats

    End Function


#Region "Faux positifs"

    ' --- Calibration de la vue redressée du plateau.

    Private Function DistanceAuCentreDeSlotLePlusProche(point As Point2d, slotHeight As Integer) As Double
        ' Checks 24 zones × 5 slots = 120 slot centres and returns the smallest Euclidean distance
        ' from the point.
        Dim distanceMinimum As Double = Double.MaxValue

        For zone = 1 To 24
            ' Each zone is reduced to the bounding box of its four corners; the slot centre x is
            ' the box middle.
            Dim zoneRectangle = GetDetectionZone(zone)
            Dim leftTopX = Math.Min(Math.Min(zoneRectangle.P1.X, zoneRectangle.P2.X),
                                    Math.Min(zoneRectangle.P3.X, zoneRectangle.P4.X))
            Dim rightTopX = Math.Max(Math.Max(zoneRectangle.P1.X, zoneRectangle.P2.X),
                                     Math.Max(zoneRectangle.P3.X, zoneRectangle.P4.X))
            Dim leftTopY = Math.Min(Math.Min(zoneRectangle.P1.Y, zoneRectangle.P2.Y),
                                    Math.Min(zoneRectangle.P3.Y, zoneRectangle.P4.Y))
            Dim leftBottomY = Math.Max(Math.Max(zoneRectangle.P1.Y, zoneRectangle.P2.Y),
                                       Math.Max(zoneRectangle.P3.Y, zoneRectangle.P4.Y))
            Dim slotCentreX As Double = (leftTopX + rightTopX) / 2
            Dim slotHeightValue As Double = _warpCalibration.HauteurSlotZone(zone)

            For slot = 0 To 4
                ' Zones above 12 stack slots downward from the box top, the others upward from its
                ' bottom. Example: bottom 800 and slot height 50 put slot 0 at 775 and slot 2 at
                ' 725.
                Dim slotCentreY As Double = If(zone > 12,
                    leftTopY + (slot + 0.5) * slotHeightValue,
                    leftBottomY - (slot + 0.5) * slotHeightValue)
                Dim dx = point.X - slotCentreX
                Dim dy = point.Y - slotCentreY
                distanceMinimum = Math.Min(distanceMinimum, Math.Sqrt(dx * dx + dy * dy))
            Next
        Next

        Return distanceMinimum
    End Function


    Private Function PlaceOccupeeSousCandidat(point As Point2d, slotHeight As Integer) As (Integer, Integer, Double)

        Dim photoPlateau As Integer(,) = _damesAttenduesPourDes

        Return (0, 0, 0.0)

    End Function

    ''' <summary>
    ''' Uses the same slot-centre geometry and returns the (zone, slot) of the nearest centre;
    ''' strict &lt; keeps the first found on ties.
    ''' </summary>
    Private Function SlotLePlusProche(point As Point2d, slotHeight As Integer) As (x As Integer, y As Integer)
        Dim meilleurSlot As (Integer, Integer) = (0, 0)

        Dim distanceMin As Double = Double.MaxValue

        For zone = 1 To 24
            Dim cadre = Me.GetDetectionZone(zone)

            ' DEBUT ABAISSEMENT CONNAISSANCE ZONE SLOT
            Dim leftTopX = Math.Min(Math.Min(cadre.P1.X, cadre.P2.X),
                            Math.Min(cadre.P3.X, cadre.P4.X))
            Dim rightTopX = Math.Max(Math.Max(cadre.P1.X, cadre.P2.X),
                    Math.Max(cadre.P3.X, cadre.P4.X))
            Dim leftTopY = Math.Min(Math.Min(cadre.P1.Y, cadre.P2.Y),
                        Math.Min(cadre.P3.Y, cadre.P4.Y))
            Dim leftBottomY = Math.Max(Math.Max(cadre.P1.Y, cadre.P2.Y),
                        Math.Max(cadre.P3.Y, cadre.P4.Y))

            ' DEBUT RECUPERER SLOT A PARTIR DE SLOT ZONE
            Dim slotCentreX As Double = (leftTopX + rightTopX) / 2
            Dim slotHeightValue As Double = _warpCalibration.HauteurSlotZone(zone)

            ' DEBUT COMPARAISON SLOT
            For slot = 0 To 4
                Dim slotCentreY As Double = If(zone > 12,
                    leftTopY + (slot + 0.5) * slotHeightValue,
                    leftBottomY - (slot + 0.5) * slotHeightValue)
                Dim dx = point.X - slotCentreX
                Dim dy = point.Y - slotCentreY
                Dim d = Math.Sqrt(dx * dx + dy * dy)
                If d < distanceMin Then
                    distanceMin = d
                    meilleurSlot = (zone, slot)
                End If
            Next
        Next

        Return meilleurSlot
    End Function


    ''' <summary>
    ''' Fige les compteurs attendus et maximums utiles pour la détection de dés.
    ''' </summary>
    Private Sub FixerContexteDesCampImmobile(couleurJoueurAuTrait As Integer)

        ' Colour is kept only if it is 1 or 2, else stored as 0.
        _couleurAuTraitPourSlotsDes =
            If(couleurJoueurAuTrait = 1 OrElse couleurJoueurAuTrait = 2,
               couleurJoueurAuTrait, 0)

        ' All four fields are reset before the guards, so when guidance is not permitted or there
        ' is no previous state, both DameImpossible functions find Nothing and return False.
        _damesAttenduesPourDes = Nothing
        _campImmobilePourDes = 0
        _damesMaximumPourDes = Nothing
        _campAuTraitPourDes = 0

        If Not GuidageParPartiePermis() Then Return

        If couleurJoueurAuTrait = 1 OrElse couleurJoueurAuTrait = 2 Then

            If _etatPrecedent IsNot Nothing Then

                Try
                    _damesMaximumPourDes = DamesMaximumCameraDepuisEtat(_etatPrecedent,
                                                                        _barrePrecedente,
                                                                        _sortiesPrecedentes,
                                                                        couleurJoueurAuTrait)
                    If _damesMaximumPourDes IsNot Nothing Then _campAuTraitPourDes = couleurJoueurAuTrait
                Catch ex As Exception
                    ' On failure no maximum table is kept and the side-to-move stays 0, which
                    ' disables DameImpossiblePourCampAuTrait.
                    _damesMaximumPourDes = Nothing
                End Try

                _damesAttenduesPourDes = DamesAttenduesCameraDepuisEtat(_etatPrecedent)

                ' The other colour is the immobile side: 3 − 1 = 2 and 3 − 2 = 1.
                If _damesAttenduesPourDes IsNot Nothing Then _campImmobilePourDes = 3 - couleurJoueurAuTrait

            End If
        End If

    End Sub

    Private Function DameImpossiblePourCampImmobile(joueur As Integer,
       centreDame As Point2d,
       centreCandidat As OpenCvSharp.Point,
       slotHeight As Integer,
       candidatsRetenus As List(Of DiceDetectionResult)) As Boolean

        Dim damesAttendues As Integer(,) = _damesAttenduesPourDes
        Dim camp As Integer = _campImmobilePourDes

        ' Applies only to the immobile side's checker and only when the expected table was set.
        If damesAttendues Is Nothing OrElse camp = 0 OrElse joueur <> camp Then Return False

        If candidatsRetenus IsNot Nothing Then
            For Each retenu In candidatsRetenus
                Dim dx As Double = retenu.Center.X - centreCandidat.X
                Dim dy As Double = retenu.Center.Y - centreCandidat.Y
                ' A candidate within half a slot height of an accepted die is never declared
                ' impossible.
                If Math.Sqrt(dx * dx + dy * dy) < 0.5 * slotHeight Then Return False
            Next
        End If

        Dim slotProche = SlotLePlusProche(centreDame, slotHeight)
        If slotProche.Item1 < 1 OrElse slotProche.Item1 > 24 Then Return False

        ' Table indexed by zone and colour. If 3 checkers are expected in the nearest zone, slots
        ' 0–2 are possible and a checker nearest slot 3 or 4 returns True.
        Dim limite As Integer = damesAttendues(slotProche.Item1, camp)
        If slotProche.Item2 < limite Then Return False

        Return True
    End Function

    Private Function DameImpossiblePourCampAuTrait(joueur As Integer,
       centreDame As Point2d,
       centreCandidat As OpenCvSharp.Point,
       slotHeight As Integer,
       candidatsRetenus As List(Of DiceDetectionResult)) As Boolean

        Dim damesMaximum As Integer(,) = _damesMaximumPourDes
        Dim camp As Integer = _campAuTraitPourDes

        ' Same test as for the immobile side, but against the maximum table for the side to move.
        If damesMaximum Is Nothing OrElse camp = 0 OrElse joueur <> camp Then Return False

        If candidatsRetenus IsNot Nothing Then
            For Each retenu In candidatsRetenus
                Dim dx As Double = retenu.Center.X - centreCandidat.X
                Dim dy As Double = retenu.Center.Y - centreCandidat.Y
                If Math.Sqrt(dx * dx + dy * dy) < 0.5 * slotHeight Then Return False
            Next
        End If

        Dim slotProche = SlotLePlusProche(centreDame, slotHeight)
        If slotProche.Item1 < 1 OrElse slotProche.Item1 > 24 Then Return False

        ' A slot index below the maximum count for that zone and colour means a checker may stand
        ' there.
        Dim limite As Integer = damesMaximum(slotProche.Item1, camp)
        If slotProche.Item2 < limite Then Return False

        Return True
    End Function

#End Region


End Class
