' Reads a perspective-corrected board image as checker stacks. Each of 24 zones is cut into up to
' five slots, and one Hough circle per slot is classified by its pixels near the two calibrated
' checker colours. Each slot gets a state: 0 empty, 1 or 2 a colour, 3 a circle of undecided
' colour. DetectCirclesInZone applies per-zone colour and geometry rules. AnalyserPlateau then
' runs whole-board passes in a fixed order; all rewrite the same SlotDetectionResult objects in
' place, and most recount colours against per-player caps of at most 15. A decor-judge session is
' cached in shared, locked fields keyed by an image fingerprint.
Imports OpenCvSharp

''' <summary>
''' Every member is Shared. Apart from constants, the only shared mutable state is the JugeDecor
''' property and its cached session and key, so every caller in the process uses the same judge
''' session.
''' </summary>
Public Class CheckerDetector

    ' --- Mécanisme de détection ---
    Const ActiverSlotRogneAuCadre As Boolean = True
    ''' <summary>
    ''' SlotExploitable treats a slot as unusable when its clipped height is below 60% of the
    ''' nominal slot height. With a 58-pixel slot, at least 34.8 rows must remain inside the zone.
    ''' </summary>
    Const FractionMinimaleSlotVisible As Double = 0.6
    Const ActiverRejetDecorIntact As Boolean = True
    ''' <summary>
    ''' Optional judge supplied from outside. While it is Nothing, ObtenirSessionJugeDecor returns
    ''' Nothing and CercleSurDecorIntact answers False, so no circle is removed on decor grounds.
    ''' </summary>
    Public Shared Property JugeDecor As JugeDecorIntact = Nothing
    ''' <summary>
    ''' One lock guards both the cached session and its fingerprint, so the pair is always read and
    ''' replaced together.
    ''' </summary>
    Private Shared ReadOnly _verrouJugeDecor As New Object()
    ''' <summary>
    ''' Session opened for the most recent analysis image. It is reused as long as the fingerprint
    ''' in _cleSessionJugeDecor matches, and it may be Nothing when opening failed for that image.
    ''' </summary>
    Private Shared _sessionJugeDecor As SessionJugeDecor = Nothing
    ''' <summary>
    ''' Fingerprint, built by CleImageJuge, of the image that the cached session belongs to.
    ''' </summary>
    Private Shared _cleSessionJugeDecor As String = ""
    Const ActiverDedoublonnageEntreFleches As Boolean = True
    ''' <summary>
    ''' Two circles in neighbouring zones whose image centres are closer than half a slot height are
    ''' treated as one checker seen twice. With SlotHeight 60 the limit is 30 pixels.
    ''' </summary>
    Const FractionDistanceDoublon As Double = 0.5
    Const ActiverRejetCouleurOpposee As Boolean = True
    ''' <summary>
    ''' Minimum pixel count of a colour before an uncertain or disputed slot may take that colour,
    ''' used by PixelsSuffisants and the recolouring rules. DetectColorCircle also uses it as the
    ''' minority count from which a player-one majority may still read as player two.
    ''' </summary>
    Const MinimumPixelsCouleurIncertain As Integer = 100
    Const ActiverCouleurObligatoireSecondePasse As Boolean = True

    ' --- Continuité d'empilement ---
    Const ActiverContinuiteLimiteeParPartie As Boolean = True

    ' --- Comblement des trous entre cercles confirmés ---
    Const ActiverComblementTrousAvantSecondePasse As Boolean = True
    Const ActiverSecondePasseMeilleursCandidats As Boolean = True

    ' --- Rejet des disques bleus uniformes en seconde passe ---
    Const ActiverRejetBleuUniformeSecondePasse As Boolean = True
    ''' <summary>
    ''' In the second pass, a player-two candidate is refused when player-one pixels are under 5% of
    ''' its coloured pixels. For example, 30 P1 and 900 P2 gives 30 &lt; 0.05 × 930 = 46.5, so the
    ''' slot is restored.
    ''' </summary>
    Const FractionMarbrureMinimaleJ2 As Double = 0.05
    Const ActiverSecondePasseGuideeParPartie As Boolean = True

    ' --- Départage d'un sommet de pile incertain par continuité ---
    Const ActiverSommetIncertainAvantSecondePasse As Boolean = True

    ' --- Rejet du cercle collé au bord d'un slot ---
    Const ActiverRejetCercleColleAuBord As Boolean = True
    ''' <summary>
    ''' When edge rejection is on, a slot-0 circle is dropped if its centre lies closer to the zone
    ''' end than 30% of the slot height. With a 60-pixel slot, that means closer than 18 pixels.
    ''' </summary>
    Const FractionDistanceBordMinimaleSlot0 As Double = 0.3

    ' --- Rejet du cercle hors plateau ---
    Const ActiverRejetCercleHorsPlateau As Boolean = True
    ''' <summary>
    ''' Used instead of the rule above when edge rejection is off: the centre must lie at least 0.6
    ''' radius from the zone end. A radius of 40 needs 24 pixels.
    ''' </summary>
    Const FractionRayonBordHorsPlateau As Double = 0.6

    ' --- Rejet du cercle décentré dans le slot ---
    Const ActiverRejetCercleDecentre As Boolean = True
    ''' <summary>
    ''' Vertical tolerance for slots 1 to 4: 40% of a slot height from the nominal slot middle.
    ''' DetectCircle uses it to choose among Hough candidates, and DetectCirclesInZone uses it again
    ''' to drop the chosen circle.
    ''' </summary>
    Const FractionDecentrageMaxSlot As Double = 0.4
    Const ActiverRejetCercleDecentreLateral As Boolean = True
    ''' <summary>
    ''' A circle whose centre is more than 30% of the slot width from the slot's middle is
    ''' discarded, in every slot including slot 0. In a 100-pixel-wide slot, that is beyond 30
    ''' pixels either side.
    ''' </summary>
    Const FractionDecentrageLateralMax As Double = 0.3

    ' --- Départage de cercles concurrents ---
    Const ActiverCercleLePlusProcheDuMilieu As Boolean = True

    ' --- Rejet des dames flottantes ---
    Const ActiverRejetDameFlottante As Boolean = True
    ''' <summary>
    ''' Number of plain empty slots, at the base or after a seen circle, above which everything in
    ''' the zone is considered floating and cleared.
    ''' </summary>
    Const NombreSlotsVidesSousDameFlottante As Integer = 2
    Const ActiverRejetDamesSuperposees As Boolean = True
    ''' <summary>
    ''' Centres of circles in consecutive slots closer than 0.6 slot heights overlap too much for
    ''' both to be real checkers.
    ''' </summary>
    Const FractionEcartMinEntreDames As Double = 0.6
    ''' <summary>
    ''' Together with the next constant, this defines the band of centre distances, 0.75 to 1.25
    ''' slot heights, that counts as one circle resting on the one below. With a 60-pixel slot the
    ''' band is 45 to 75 pixels.
    ''' </summary>
    Const FractionEcartPoseMin As Double = 0.75
    Const FractionEcartPoseMax As Double = 1.25

    ' --- Cohérence de la flèche ---
    Const ActiverRejetBaseFlecheSansCouleur As Boolean = True
    ''' <summary>
    ''' A colourless circle with at least half of its inner disc in arrow colour is taken for the
    ''' painted arrow, unless its tint shows a checker.
    ''' </summary>
    Const FractionFlecheMinimaleBase As Double = 0.5
    ''' <summary>
    ''' RGB radius within which a pixel counts as arrow or background colour.
    ''' FractionJ1ProchesDuFond reuses it to decide which pixels are light-checker pixels.
    ''' </summary>
    Const ToleranceCouleurFleche As Double = 75
    ''' <summary>
    ''' An arrow calibration colour closer than 60 RGB units to either checker colour is left out of
    ''' FractionCouleurFlecheDisque, since its pixels would overlap checker pixels.
    ''' </summary>
    Const EcartMinimalCouleurFlecheDame As Double = 60
    Const ActiverRejetFlecheSansCouleurTousSlots As Boolean = True
    Const ActiverTeinteDameContreFleche As Boolean = True

    ' --- Disques unis ---
    Const ActiverRejetBaseFlecheUnie As Boolean = True
    ''' <summary>
    ''' A player-two disc whose grey standard deviation over 0.6 radius is under 10 counts as flat.
    ''' It must then pass DisqueDeCouleurFoncee, or it is set aside as an unknown-colour circle.
    ''' </summary>
    Const EcartTypeGrisMinimalDameJ2 As Double = 10
    Const ActiverRetablirDameUnieSousPile As Boolean = True
    Const ActiverDisqueUniNonObserve As Boolean = True
    Const ActiverFonceeUnieParCouleur As Boolean = True
    ''' <summary>
    ''' RGB margin: the disc's mean colour must be at least 15 units nearer the player-two colour
    ''' than the dark arrow colour for the RGB part of DisqueDeCouleurFoncee to pass.
    ''' </summary>
    Const MargeFonceeContreFlecheSombre As Double = 15
    Const ActiverTeinteFonceeUnie As Boolean = True
    ''' <summary>
    ''' Chromaticity margin that confirms a flat disc as player two only when the RGB margin also
    ''' holds.
    ''' </summary>
    Const MargeTeinteFonceeContreFlecheSombre As Double = 0.03
    ''' <summary>
    ''' A mean r+g+b under 90 is too dark for chromaticity to mean anything. TeinteDisqueDeDame then
    ''' refuses, and DisqueDeCouleurFoncee falls back to the RGB test alone.
    ''' </summary>
    Const SommeMinimaleTeinte As Double = 90
    ''' <summary>
    ''' Larger chromaticity margin that is enough on its own, in DisqueDeCouleurFoncee and in
    ''' TeinteDisqueDeDame, to call a disc a checker rather than arrow.
    ''' </summary>
    Const MargeTeinteSeuleFonceeUnie As Double = 0.035
    Const ActiverCouleurLocaleParFleche As Boolean = True
    ''' <summary>
    ''' At least one confident player-two disc is needed in a zone before its local mean colour is
    ''' used to recolour other slots.
    ''' </summary>
    Const MinFonceesSuresCouleurLocale As Integer = 1
    ''' <summary>
    ''' Together with the next constant: a light or uncertain disc becomes player two when its mean
    ''' colour is within 45 RGB units of the local player-two mean and at least 25 units nearer that
    ''' mean than the player-one colour.
    ''' </summary>
    Const EcartMaxCouleurLocale As Double = 45
    Const MargeCouleurLocale As Double = 25
    Const ActiverClaireEnSandwichFoncees As Boolean = True
    Const ActiverClaireSurPileDeFoncees As Boolean = True
    ''' <summary>
    ''' Switch for the flat-disc check in slots 1 to 4. Slot 0 is governed by
    ''' ActiverRejetBaseFlecheUnie instead.
    ''' </summary>
    Const ActiverRejetFlecheUnieTousSlots As Boolean = True

    ' --- Continuité d'empilement et vides ---
    Const ActiverPileClairesDepuisLeHaut As Boolean = True
    Const ActiverColonneClairesSansAppui As Boolean = True
    ''' <summary>
    ''' A column of at least three resting light-looking circles from slot 0 is enough to force all
    ''' its members to player one.
    ''' </summary>
    Const NombreMinimalCerclesColonneClaires As Integer = 3
    ''' <summary>
    ''' An uncertain circle can join a light column only while its player-two pixels stay within 2%
    ''' of the inner disc area. Radius 40 gives π·28² ≈ 2463 pixels, so about 49 P2 pixels at most.
    ''' </summary>
    Const FractionBleuMaxColonneClaires As Double = 0.02
    Const ActiverRejetDameAuDessusDuTrou As Boolean = True
    Const ActiverRejetClaireDecrochee As Boolean = True
    ''' <summary>
    ''' A top light checker counts as detached when it is beyond the resting band and shifted
    ''' sideways by more than a third of a slot height, which is 20 pixels for a 60-pixel slot.
    ''' </summary>
    Const FractionDecalageMaxClaireDecrochee As Double = 0.33
    Const ActiverClaireSurDisqueUniFlottante As Boolean = True
    Const ActiverRejetFonceeSurFond As Boolean = True
    Const ActiverRejetClaireSurPileFoncee As Boolean = True
    ''' <summary>
    ''' A player-two circle with more than 15% of its inner disc in background colour is rejected
    ''' and kept aside in the slot result.
    ''' </summary>
    Const FractionFondMaxDameJ2 As Double = 0.15
    Const ActiverFonceeTouchantLeFondDouteuse As Boolean = True
    ''' <summary>
    ''' With the next constant, this marks a player-two disc as doubtful: more than 3.5%
    ''' background-coloured, or grey deviation above 44. A doubtful disc can neither support nor set
    ''' the colour of other slots.
    ''' </summary>
    Const FractionFondMaxPreuveJ2 As Double = 0.035
    Const EcartTypeGrisMaxPreuveJ2 As Double = 44
    Const ActiverRejetFondUniJ1 As Boolean = True
    ''' <summary>
    ''' Player-one discs whose grey deviation is under 5 are flat enough to be checked against the
    ''' background colour.
    ''' </summary>
    Const EcartTypeGrisMinimalDameJ1 As Double = 5
    ''' <summary>
    ''' Such a flat light disc is rejected when at least half of its light pixels are nearer the
    ''' background colour than the player-one colour.
    ''' </summary>
    Const FractionFondMinimaleRejetJ1 As Double = 0.5
    Const ActiverBaseFlecheCachee As Boolean = True
    ''' <summary>
    ''' In slot 0, a flat, background-like light disc is kept when under 5% of it shows arrow
    ''' colour.
    ''' </summary>
    Const FractionFlecheMaxBaseCachee As Double = 0.05
    Const ActiverClairePoseeSurPile As Boolean = True
    Const ActiverClaireSurexposee As Boolean = True
    ''' <summary>
    ''' Maximum saturation for a pixel to count as an overexposed light pixel in
    ''' PixelsClaireSurexposee.
    ''' </summary>
    Const SaturationMaxClaireSurexposee As Double = 0.15
    ''' <summary>
    ''' A colourless circle resting on a light checker becomes player one when at least half of its
    ''' inner disc is overexposed light.
    ''' </summary>
    Const FractionMinimaleClaireSurexposee As Double = 0.5
    Const ActiverExclusionFondCouleurJ1 As Boolean = False
    ''' <summary>
    ''' Squared RGB tolerance: 75² = 5625. Per-pixel colour tests compare squared distances, which
    ''' avoids square roots.
    ''' </summary>
    Const ToleranceRvbCarre As Integer = 5625
    ''' <summary>
    ''' Either this flag or ActiverClaireSatureeContreFoncee makes DetectColorCircle accumulate
    ''' per-pixel saturation and channel sums.
    ''' </summary>
    Const ActiverSaturationContreFoncee As Boolean = True
    ''' <summary>
    ''' Upper bound on the low-saturation threshold used to affirm a light checker when player two
    ''' is the more saturated colour.
    ''' </summary>
    Const SeuilSaturationDameFoncee As Double = 0.25
    ''' <summary>
    ''' Both saturation tests need the two calibrated checker colours to differ in saturation by at
    ''' least 0.1.
    ''' </summary>
    Const EcartSaturationEtalonnageMin As Double = 0.1
    ''' <summary>
    ''' A low-saturation disc whose grey deviation exceeds 40 is not affirmed as light.
    ''' </summary>
    Const EcartTypeGrisMaxClaireOmbre As Double = 40
    ''' <summary>
    ''' Low-saturation affirmation is refused when player-two pixels cover half of the disc or more.
    ''' </summary>
    Const FractionP2MajoritaireFoncee As Double = 0.5
    Const ActiverClaireSatureeContreFoncee As Boolean = True
    ''' <summary>
    ''' Largest hue gap, in degrees, between the disc's mean colour and the player-one colour for
    ''' the high-saturation affirmation.
    ''' </summary>
    Const EcartTeinteMaxClaireSaturee As Double = 20
    Const ActiverIncertainPorteur As Boolean = True
    Const ActiverRecoloriageLimiteParPartie As Boolean = True
    Const ActiverCorrectionCouleurEnSandwich As Boolean = True
    Const ActiverCorrectionCouleurSommetDePile As Boolean = True

    ' --- Étalonnages et vérifications d'incertitude ---
    Const ActiverBleuMarbreLuBlanc As Boolean = True
    ''' <summary>
    ''' Ratio of minority to majority pixels from which a disc is taken to show the other colour.
    ''' For example, 200 against 1000 reaches 0.2.
    ''' </summary>
    Const FractionPixelsPileSommet As Double = 0.2
    Const ActiverFlecheMixteSelonPartie As Boolean = True
    Const ActiverPointFaitCampImmobile As Boolean = True

    ''' <summary>
    ''' Rounds the zone's calibrated slot height with CInt and never returns less than 1, so slot
    ''' bounds always have a positive nominal height.
    ''' </summary>
    Public Shared Function HauteurSlotEntiere(warpCalibration As WarpCalibration, numeroZone As Integer) As Integer
        Return Math.Max(1, CInt(warpCalibration.HauteurSlotZone(numeroZone)))
    End Function

    ''' <summary>
    ''' Returns the (top, bottom) rows of a slot inside its zone image. Zones above 12 stack
    ''' downward from row 0; the others stack upward from the bottom row. For example, zone 5 with
    ''' height 300 and slot height 58 gives slot 1 rows 184 to 242, while zone 15 gives rows 58 to
    ''' 116.
    ''' </summary>
    Public Shared Function BornesSlot(warpCalibration As WarpCalibration, numeroZone As Integer, slotIndex As Integer, hauteurZone As Integer) As (Integer, Integer)
        Dim hauteurSlot As Integer = HauteurSlotEntiere(warpCalibration, numeroZone)
        Dim haut As Integer
        Dim bas As Integer
        If numeroZone > 12 Then
            haut = slotIndex * hauteurSlot
            bas = haut + hauteurSlot
        Else
            bas = hauteurZone - slotIndex * hauteurSlot
            haut = bas - hauteurSlot
        End If
        ' Bounds are clamped to the zone, so a slot that does not fully fit comes back shorter.
        ' For example, zone height 270, slot height 58, lower zone, slot 4: bottom 38, top -20
        ' clamped to 0, leaving 38 rows.
        haut = Math.Max(0, haut)
        bas = Math.Min(hauteurZone, bas)
        Return (haut, bas)
    End Function

    ''' <summary>
    ''' Accepts a slot that lies inside the zone and keeps at least 60% of a nominal slot height. In
    ''' the clamped example, 38 rows pass against 0.6 × 58 = 34.8, while 30 rows would fail.
    ''' </summary>
    Public Shared Function SlotExploitable(warpCalibration As WarpCalibration, numeroZone As Integer, bornes As (Integer, Integer), hauteurZone As Integer) As Boolean
        If bornes.Item1 < 0 OrElse bornes.Item2 > hauteurZone Then Return False
        Return bornes.Item2 - bornes.Item1 >= FractionMinimaleSlotVisible * HauteurSlotEntiere(warpCalibration, numeroZone)
    End Function

    ''' <summary>
    ''' Finds circles in the vertical strip between the two inner calibration corners, over the full
    ''' image height. It applies CLAHE contrast equalisation and a blur, then runs Hough with a
    ''' minimum spacing of 0.8 slot height and radii of 0.35 to 0.65 slot height (at least 5). If
    ''' nothing is found, it retries with lower edge and vote thresholds (60 and 15 instead of 100
    ''' and 20). Each circle is classified by DetectColorCircle, and states 1 and 2 are tallied.
    ''' </summary>
    Public Shared Function DetecterDamesBarre(warpCalibration As WarpCalibration, src As Mat, analysisSrc As Mat) As BarDetectionResult
        Dim resultat As New BarDetectionResult()
        Dim xGauche As Integer = CInt(warpCalibration.LeftTopRight.X)
        Dim xDroite As Integer = CInt(warpCalibration.RightTopLeft.X)
        ' X is held at 0 or more and width at 1 or more, so inverted calibration points still give
        ' a one-pixel strip instead of a negative rectangle.
        Dim rectBarre As New Rect(Math.Max(0, xGauche), 0, Math.Max(1, xDroite - xGauche), src.Height)
        Dim hauteurSlot As Double = warpCalibration.SlotHeight
        Dim rayonMin As Integer = Math.Max(5, CInt(hauteurSlot * 0.35))
        Dim rayonMax As Integer = CInt(hauteurSlot * 0.65)
        ' The strip is a view into analysisSrc. Circle finding uses the analysis image, while
        ' colours are read from src below.
        Using imgBarre As New Mat(analysisSrc, rectBarre)
            Using gris As New Mat()
                Cv2.CvtColor(imgBarre, gris, ColorConversionCodes.BGR2GRAY)
                Using clahe As CLAHE = Cv2.CreateCLAHE(3.0, New OpenCvSharp.Size(8, 8))
                    clahe.Apply(gris, gris)
                End Using
                Cv2.GaussianBlur(gris, gris, New OpenCvSharp.Size(5, 5), 2.0, 0.0, BorderTypes.Default)
                ' Unlike DetectCircle's fixed 30 to 48 pixels, radii here scale with the
                ' calibrated slot height. A 60-pixel slot gives 21 to 39.
                Dim cercles As CircleSegment() = Cv2.HoughCircles(gris, HoughModes.Gradient, 1.0, hauteurSlot * 0.8, 100.0, 20.0, rayonMin, rayonMax)
                If cercles Is Nothing OrElse cercles.Length = 0 Then
                    cercles = Cv2.HoughCircles(gris, HoughModes.Gradient, 1.0, hauteurSlot * 0.8, 60.0, 15.0, rayonMin, rayonMax)
                End If
                If cercles IsNot Nothing Then
                    For Each c As CircleSegment In cercles
                        ' Hough centres are relative to the strip. Adding xGauche moves them back
                        ' to full-image x before colour classification and drawing.
                        Dim cercle As New CircleSegment(New Point2f(c.Center.X + xGauche, c.Center.Y), c.Radius)
                        Dim p1 As Integer = 0
                        Dim p2 As Integer = 0
                        Dim etat As Integer = DetectColorCircle(warpCalibration, src, cercle, p1, p2)
                        resultat.Cercles.Add(New CercleBarreResult With {.Cercle = cercle, .Etat = etat})
                        If etat = 1 Then
                            resultat.WhiteCount += 1
                        ElseIf etat = 2 Then
                            resultat.BlackCount += 1
                        End If
                    Next
                End If
            End Using
        End Using
        Return resultat
    End Function

    ''' <summary>
    ''' Outlines each circle found in the strip on src: lime for state 1, orange for state 2, grey
    ''' for anything else.
    ''' </summary>
    Public Shared Sub DessinerResultatsBarre(src As Mat, resultat As BarDetectionResult)
        For Each cercleBarre As CercleBarreResult In resultat.Cercles
            Dim couleur As Scalar
            Select Case cercleBarre.Etat
                Case 1
                    couleur = Scalar.Lime
                Case 2
                    couleur = Scalar.Orange
                Case Else
                    couleur = Scalar.Gray
            End Select
            Dim centre As New OpenCvSharp.Point(CInt(cercleBarre.Cercle.Center.X), CInt(cercleBarre.Cercle.Center.Y))
            Cv2.Circle(src, centre, CInt(cercleBarre.Cercle.Radius), couleur, 2, LineTypes.Link8)
        Next
    End Sub

    ''' <summary>
    ''' Returns a judge session for this analysis image, or Nothing when no judge is set or the
    ''' image is not a non-empty 3-channel Mat. The fingerprint is compared under the lock. On a
    ''' miss, the session is opened outside the lock and then stored with its key. A failing Ouvrir
    ''' is stored as Nothing for that fingerprint, so the judge is not asked again until the image
    ''' changes.
    ''' </summary>
    Private Shared Function ObtenirSessionJugeDecor(warpCalibration As WarpCalibration, analysisSrc As Mat) As SessionJugeDecor
        Dim juge As JugeDecorIntact = JugeDecor
        If juge Is Nothing OrElse analysisSrc Is Nothing OrElse analysisSrc.Empty() OrElse analysisSrc.Channels() <> 3 Then
            Return Nothing
        End If
        ' The fingerprint is computed before taking the lock, so pixel sampling never holds it.
        Dim cle As String = CleImageJuge(analysisSrc)
        SyncLock _verrouJugeDecor
            ' A matching fingerprint returns the cached session even when it is Nothing.
            If cle = _cleSessionJugeDecor Then
                Return _sessionJugeDecor
            End If
        End SyncLock
        Dim session As SessionJugeDecor = Nothing
        Try
            session = juge.Ouvrir(warpCalibration, analysisSrc)
        Catch ex As Exception
            session = Nothing
        End Try
        SyncLock _verrouJugeDecor
            _sessionJugeDecor = session
            _cleSessionJugeDecor = cle
        End SyncLock
        Return session
    End Function

    ''' <summary>
    ''' Builds an image fingerprint from the data pointer, the size and the BGR values at a 4×4 grid
    ''' of interior points. A 500×400 image samples rows 80, 160, 240 and 320 and columns 100, 200,
    ''' 300 and 400. Two frames in the same buffer with the same size get different keys only if one
    ''' of these 16 pixels differs.
    ''' </summary>
    Private Shared Function CleImageJuge(img As Mat) As String
        Dim sb As New System.Text.StringBuilder()
        sb.Append(img.Data.ToInt64()).Append("|"c).Append(img.Width).Append("x"c).Append(img.Height)
        For i As Integer = 1 To 4
            For j As Integer = 1 To 4
                ' Reading Vec3b relies on the 3-channel check made by ObtenirSessionJugeDecor
                ' before this call.
                Dim pixel As Vec3b = img.Get(Of Vec3b)(img.Rows * i \ 5, img.Cols * j \ 5)
                sb.Append("|"c).Append(pixel.Item0).Append(","c).Append(pixel.Item1).Append(","c).Append(pixel.Item2)
            Next
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Asks the judge whether a circle given in slot coordinates sits on intact board decor. The
    ''' centre is first converted to image coordinates with CentreGlobalSlot. fraction and seuil
    ''' stay NaN unless the session fills them. It answers False, which keeps the circle, when there
    ''' is no session, the radius is not positive, or the judge throws.
    ''' </summary>
    Private Shared Function CercleSurDecorIntact(session As SessionJugeDecor, warpCalibration As WarpCalibration, analysisSrc As Mat, numeroZone As Integer, numeroSlot As Integer, cercle As CircleSegment, couleur As Integer, ByRef fraction As Double, ByRef seuil As Double) As Boolean
        fraction = Double.NaN
        seuil = Double.NaN
        If session Is Nothing OrElse cercle.Radius <= 0 Then Return False
        Try
            Dim axeX As Double = 0
            Dim centre As Point2d = CentreGlobalSlot(warpCalibration, numeroZone, numeroSlot, cercle, axeX)
            Return session.DecorIntact(analysisSrc, numeroZone, numeroSlot, centre.X, centre.Y, cercle.Radius, couleur, fraction, seuil)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Analyses the whole board. Caps are clamped to 0 to 15. Zones 1 to 24 are detected with
    ''' slot-0 edge rejection on, and each following pass works on the states left by the previous
    ''' one. When given, damesAttendues and damesMaximum are indexed (zone, colour), with zone 1 to
    ''' 24 and colour 1 or 2. The returned list holds the zones in number order.
    ''' </summary>
    Public Shared Function AnalyserPlateau(warpCalibration As WarpCalibration, src As Mat, analysisSrc As Mat,
                                           Optional slotsOccupesParDes As HashSet(Of String) = Nothing,
                                           Optional totalMaxJ1 As Integer = 15,
                                           Optional totalMaxJ2 As Integer = 15,
                                           Optional secondePasseJ1 As Boolean = True,
                                           Optional secondePasseJ2 As Boolean = True,
                                           Optional damesAttendues(,) As Integer = Nothing,
                                           Optional joueurAuTrait As Integer = 0,
                                           Optional damesMaximum(,) As Integer = Nothing) As List(Of ZoneDetectionResult)
        ' A cap of 20 becomes 15, and a cap of -3 becomes 0.
        totalMaxJ1 = Math.Max(0, Math.Min(15, totalMaxJ1))
        totalMaxJ2 = Math.Max(0, Math.Min(15, totalMaxJ2))
        ' A missing set behaves as an empty one, so no slot is forced empty.
        Dim occupes As HashSet(Of String) = If(slotsOccupesParDes, New HashSet(Of String)())
        Dim zones As New List(Of ZoneDetectionResult)()
        For numero As Integer = 1 To 24
            Dim zone As ZoneDetectionResult = DetectCirclesInZone(warpCalibration, src, analysisSrc, GetDetectionZone(warpCalibration, numero), numero, occupes, True)
            zones.Add(zone)
        Next
        ' Duplicates across neighbouring zones are removed before any pass counts colours, so a
        ' checker seen twice does not push a player toward its cap.
        DedoublonnerDamesEntreFleches(warpCalibration, zones)
        EliminerIncertainsImpossiblesParZone(zones, totalMaxJ1, totalMaxJ2, damesAttendues, joueurAuTrait, damesMaximum)
        ' Gap filling sees colours already corrected by the game-based pass, and it anchors only
        ' on confirmed first-pass checkers.
        ComblerTrousEntreDamesConfirmees(zones, totalMaxJ1, totalMaxJ2)
        ' exigerCouleur is always True from here, so freshly found empty-slot circles need a
        ' majority of the searched colour.
        CompleterDamesParSecondePasse(warpCalibration, analysisSrc, zones, totalMaxJ1, totalMaxJ2, True, secondePasseJ1, secondePasseJ2, damesAttendues, joueurAuTrait)
        ResoudreIncertainsParComptage(zones, totalMaxJ1, totalMaxJ2, damesAttendues)
        ' Continuity runs last, on the final states, bounded by damesMaximum and the player caps.
        CorrigerContinuiteEmpilement(zones, totalMaxJ1, totalMaxJ2, damesMaximum)
        Return zones
    End Function

    ''' <summary>
    ''' Converts a circle centre from slot coordinates to image coordinates using the zone's
    ''' bounding box and the slot's top row. It also returns, through axeX, the x of the zone's
    ''' vertical middle line. For example, box x 100 to 200 and y 50 to 350, slot top 184 and circle
    ''' (48, 30) give (148, 264) with axeX 150.
    ''' </summary>
    Private Shared Function CentreGlobalSlot(warpCalibration As WarpCalibration, numeroZone As Integer, slotIndex As Integer, cercle As CircleSegment, ByRef axeX As Double) As Point2d
        Dim rect As WarpRectangle = GetDetectionZone(warpCalibration, numeroZone)
        Dim xMin As Integer = CInt(Math.Min(Math.Min(rect.P1.X, rect.P2.X), Math.Min(rect.P3.X, rect.P4.X)))
        Dim xMax As Integer = CInt(Math.Max(Math.Max(rect.P1.X, rect.P2.X), Math.Max(rect.P3.X, rect.P4.X)))
        Dim yMin As Integer = CInt(Math.Min(Math.Min(rect.P1.Y, rect.P2.Y), Math.Min(rect.P3.Y, rect.P4.Y)))
        Dim yMax As Integer = CInt(Math.Max(Math.Max(rect.P1.Y, rect.P2.Y), Math.Max(rect.P3.Y, rect.P4.Y)))
        Dim slotTop As Integer = BornesSlot(warpCalibration, numeroZone, slotIndex, yMax - yMin).Item1
        axeX = (xMin + xMax) / 2.0
        Return New Point2d(CDbl(xMin) + cercle.Center.X, CDbl(yMin + slotTop) + cercle.Center.Y)
    End Function

    ''' <summary>
    ''' Removes a checker detected in two neighbouring zones. For each coloured or uncertain circle
    ''' in zone n, slots i-1 to i+1 of zone n+1 are checked. When two image centres are closer than
    ''' distanceMin, the circle farther from its own zone's middle line is cleared.
    ''' </summary>
    Public Shared Sub DedoublonnerDamesEntreFleches(warpCalibration As WarpCalibration, zones As List(Of ZoneDetectionResult))
        Dim distanceMin As Double = FractionDistanceDoublon * warpCalibration.SlotHeight
        Dim axeA As Double = 0
        Dim axeB As Double = 0
        For Each zone As ZoneDetectionResult In zones
            Dim numero As Integer = zone.NumeroZone
            ' Pairs are compared only inside the same group of six zones: (n-1)\6 = n\6 holds for
            ' 5 (0 = 0) but not for 6 (0 vs 1). Pairs 6/7, 12/13 and 18/19 are therefore never
            ' compared, and 24 is only ever a neighbour.
            If numero >= 1 AndAlso numero <= 23 AndAlso (numero - 1) \ 6 = numero \ 6 Then
                Dim voisine As ZoneDetectionResult = zones.FirstOrDefault(Function(z) z.NumeroZone = numero + 1)
                If voisine IsNot Nothing Then
                    For i As Integer = 0 To zone.Slots.Count - 1
                        Dim slotA As SlotDetectionResult = zone.Slots(i)
                        If slotA.Etat >= 1 AndAlso slotA.Etat <= 3 AndAlso slotA.Cercle.Radius > 0 Then
                            For j As Integer = Math.Max(0, i - 1) To Math.Min(voisine.Slots.Count - 1, i + 1)
                                Dim slotB As SlotDetectionResult = voisine.Slots(j)
                                If slotB.Etat >= 1 AndAlso slotB.Etat <= 3 AndAlso slotB.Cercle.Radius > 0 Then
                                    Dim centreA As Point2d = CentreGlobalSlot(warpCalibration, numero, i, slotA.Cercle, axeA)
                                    Dim centreB As Point2d = CentreGlobalSlot(warpCalibration, numero + 1, j, slotB.Cercle, axeB)
                                    If Math.Sqrt((centreA.X - centreB.X) * (centreA.X - centreB.X) + (centreA.Y - centreB.Y) * (centreA.Y - centreB.Y)) < distanceMin Then
                                        ' Equal offsets keep A and clear B.
                                        Dim rejeterA As Boolean = Math.Abs(centreA.X - axeA) > Math.Abs(centreB.X - axeB)
                                        Dim rejete As SlotDetectionResult = If(rejeterA, slotA, slotB)
                                        rejete.Etat = 0
                                        ' The cleared slot loses its circle and every recovery
                                        ' flag, so later passes see a plain empty slot.
                                        rejete.Cercle = New CircleSegment()
                                        rejete.CercleCouleurInconnue = False
                                        rejete.RecupereeParContinuite = False
                                        rejete.RecupereeSecondePasse = False
                                        ' Once A is cleared there is nothing left to compare. When
                                        ' B is cleared instead, A may still match another
                                        ' neighbour slot.
                                        If rejeterA Then Exit For
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes every zone single-coloured. When both colours occur, the minority slots take the
    ''' majority colour and are marked as recovered by continuity, and a tie goes to colour 1. For
    ''' example, three slots of 1 and one slot of 2 become four slots of 1. Uncertain and empty
    ''' slots are untouched.
    ''' </summary>
    Public Shared Sub UniformiserCouleurParZone(zones As List(Of ZoneDetectionResult))
        For Each zone As ZoneDetectionResult In zones
            Dim nbJ1 As Integer = zone.Slots.Where(Function(s) s.Etat = 1).Count
            Dim nbJ2 As Integer = zone.Slots.Where(Function(s) s.Etat = 2).Count
            If nbJ1 = 0 OrElse nbJ2 = 0 Then Continue For
            Dim couleurDominante As Integer = If(nbJ1 >= nbJ2, 1, 2)
            Dim minoritaire As Integer = If(couleurDominante = 1, 2, 1)
            For i As Integer = 0 To zone.Slots.Count - 1
                Dim slot = zone.Slots(i)
                If slot.Etat = minoritaire Then
                    slot.Etat = couleurDominante
                    slot.RecupereeParContinuite = True
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' True when the slot holds at least MinimumPixelsCouleurIncertain pixels of the given colour.
    ''' Any joueur other than 1 reads the player-two count.
    ''' </summary>
    Private Shared Function PixelsSuffisants(slot As SlotDetectionResult, joueur As Integer) As Boolean
        Dim pixels As Integer = If(joueur = 1, slot.PixelsP1, slot.PixelsP2)
        Return pixels >= MinimumPixelsCouleurIncertain
    End Function

    ''' <summary>
    ''' Enforces colour continuity in each zone, scanning from the top slot down. A coloured slot
    ''' over the other colour clears its same-colour run upward. A coloured slot over an empty or
    ''' uncertain slot extends its colour downward, unless damesMaximum or the player's cap forbids
    ''' it, in which case the slot itself is cleared. Running totals n1 and n2 follow every change,
    ''' so caps hold across zones. For example, [0,0,2,0,0] becomes [2,2,2,0,0], because each fill
    ''' makes the slot below the next one checked.
    ''' </summary>
    Public Shared Sub CorrigerContinuiteEmpilement(zones As List(Of ZoneDetectionResult), Optional totalMaxJ1 As Integer = 15, Optional totalMaxJ2 As Integer = 15, Optional damesMaximum(,) As Integer = Nothing)
        Dim n1, n2 As Integer
        n1 = 0
        n2 = 0
        For Each z In zones
            For Each s In z.Slots
                If s.Etat = 1 Then
                    n1 += 1
                End If
                If s.Etat = 2 Then
                    n2 += 1
                End If
            Next
        Next
        For Each zone In zones
            For i = zone.Slots.Count - 1 To 1 Step -1
                Dim current = zone.Slots(i)
                If current.Etat = 1 OrElse current.Etat = 2 Then
                    Dim below = zone.Slots(i - 1)
                    If below.Etat <> current.Etat Then
                        If below.Etat = 1 OrElse below.Etat = 2 Then
                            Dim playerStack As Integer = current.Etat
                            ' Clears the unbroken run of this colour from slot i upward. For
                            ' example, [1,2,2,0,0] loses both 2s and keeps slot 0's 1.
                            For x = i To zone.Slots.Count - 1
                                If zone.Slots(x).Etat <> playerStack Then
                                    Exit For
                                End If
                                If playerStack = 1 Then
                                    n1 -= 1
                                Else
                                    n2 -= 1
                                End If
                                zone.Slots(x).Etat = 0
                                zone.Slots(x).RecupereeParContinuite = False
                            Next
                        Else
                            ' Filling is checked against the count before this fill. Each fill
                            ' raises the count seen by every later zone.
                            Dim playerCount As Integer = If(current.Etat = 1, n1, n2)
                            Dim playerMax As Integer = If(current.Etat = 1, totalMaxJ1, totalMaxJ2)
                            ' Slot i is stack height i+1. If the game allows fewer checkers of
                            ' this colour in the zone, the top circle is dropped instead of
                            ' propagated. For example, damesMaximum 2 with a circle in slot 3 over
                            ' an empty slot 2 clears slot 3.
                            If damesMaximum IsNot Nothing AndAlso zone.NumeroZone >= 1 AndAlso zone.NumeroZone <= 24 AndAlso (i + 1) > damesMaximum(zone.NumeroZone, current.Etat) Then
                                If current.Etat = 1 Then
                                    n1 -= 1
                                Else
                                    n2 -= 1
                                End If
                                current.Etat = 0
                                current.RecupereeParContinuite = False
                            ElseIf playerCount >= playerMax Then
                                If current.Etat = 1 Then
                                    n1 -= 1
                                Else
                                    n2 -= 1
                                End If
                                current.Etat = 0
                                current.RecupereeParContinuite = False
                            Else
                                ' The slot below takes this colour. If that slot was uncertain,
                                ' its state is overwritten as well.
                                below.Etat = current.Etat
                                below.RecupereeParContinuite = True
                                If current.Etat = 1 Then
                                    n1 += 1
                                Else
                                    n2 += 1
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Draws the final states on src in image coordinates, choosing the colour in this order: red
    ''' for uncertain, yellow for continuity recoveries, magenta for second-pass recoveries, lime
    ''' for colour 1, orange for colour 2.
    ''' </summary>
    Public Shared Sub DessinerResultatsResolus(warpCalibration As WarpCalibration, src As Mat, zones As List(Of ZoneDetectionResult))
        For Each zone In zones
            Dim numZone As Integer = zone.NumeroZone
            Dim detectionZone As WarpRectangle = GetDetectionZone(warpCalibration, numZone)
            Dim zoneXMin As Integer = CType(Math.Min(Math.Min(detectionZone.P1.X, detectionZone.P2.X), Math.Min(detectionZone.P3.X, detectionZone.P4.X)), Integer)
            Dim zoneXMax As Integer = CType(Math.Max(Math.Max(detectionZone.P1.X, detectionZone.P2.X), Math.Max(detectionZone.P3.X, detectionZone.P4.X)), Integer)
            Dim zoneYMin As Integer = CType(Math.Min(Math.Min(detectionZone.P1.Y, detectionZone.P2.Y), Math.Min(detectionZone.P3.Y, detectionZone.P4.Y)), Integer)
            Dim zoneHeight As Integer = CType(Math.Max(Math.Max(detectionZone.P1.Y, detectionZone.P2.Y), Math.Max(detectionZone.P3.Y, detectionZone.P4.Y)), Integer) - zoneYMin

            For i = 0 To zone.Slots.Count - 1
                Dim slot As SlotDetectionResult = zone.Slots(i)
                If slot.Etat = 1 OrElse slot.Etat = 2 OrElse slot.Etat = 3 Then
                    Dim bornes = BornesSlot(warpCalibration, numZone, i, zoneHeight)
                    Dim slotTop As Integer = bornes.Item1
                    Dim slotH As Integer = Math.Max(1, bornes.Item2 - bornes.Item1)
                    Dim c As CircleSegment = slot.Cercle
                    ' A continuity-recovered slot without its own circle gets a synthetic one in
                    ' the middle of its slot, with radius zone width / 2.5 (40 for a 100-pixel
                    ' zone). Other slots without a circle are not drawn.
                    If c.Radius <= 0 Then
                        If Not slot.RecupereeParContinuite Then
                            Continue For
                        End If
                        Dim r As Single = CType(zoneXMax - zoneXMin, Single) / 2.5F
                        c = New CircleSegment(New Point2f(CSng((zoneXMax - zoneXMin) / 2.0), CSng(slotH / 2.0)), r)
                    End If
                    Dim cx As Integer = zoneXMin + CType(c.Center.X, Integer)
                    Dim cy As Integer = zoneYMin + slotTop + CType(c.Center.Y, Integer)
                    Dim couleur As Scalar
                    If slot.Etat = 3 Then
                        couleur = Scalar.Red
                    ElseIf slot.RecupereeParContinuite Then
                        couleur = Scalar.Yellow
                    ElseIf slot.RecupereeSecondePasse Then
                        couleur = Scalar.Magenta
                    ElseIf slot.Etat = 1 Then
                        couleur = Scalar.Lime
                    Else
                        couleur = Scalar.Orange
                    End If
                    Cv2.Circle(src, New OpenCvSharp.Point(cx, cy), CType(c.Radius, Integer), couleur, 5, LineTypes.Link8)
                    Cv2.Circle(src, New OpenCvSharp.Point(cx, cy), 3, couleur, -1, LineTypes.Link8)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Settles uncertain slots from board-wide counts. If both players are at their caps, every
    ''' uncertain slot is cleared. If only one player is full, each uncertain slot becomes the other
    ''' player's colour when the counts and the game allow it, and is cleared otherwise. When
    ''' neither player is full, uncertain slots are left untouched.
    ''' </summary>
    Public Shared Sub ResoudreIncertainsParComptage(zones As List(Of ZoneDetectionResult),
                                                     Optional totalMaxJ1 As Integer = 15,
                                                     Optional totalMaxJ2 As Integer = 15,
                                                     Optional damesAttendues(,) As Integer = Nothing)
        Dim n1 As Integer = 0
        Dim n2 As Integer = 0
        Dim nInc As Integer = 0
        For Each z In zones
            For Each s In z.Slots
                If s.Etat = 1 Then
                    n1 += 1
                ElseIf s.Etat = 2 Then
                    n2 += 1
                ElseIf s.Etat = 3 Then
                    nInc += 1
                End If
            Next
        Next

        ' Both players are full, so no uncertain circle can be a checker.
        If n1 >= totalMaxJ1 AndAlso n2 >= totalMaxJ2 Then
            For Each zone In zones
                For i = 0 To zone.Slots.Count - 1
                    If zone.Slots(i).Etat = 3 Then
                        zone.Slots(i).Etat = 0
                        nInc -= 1
                    End If
                Next
            Next
        ElseIf n1 >= totalMaxJ1 AndAlso n2 < totalMaxJ2 Then
            For Each zone In zones
                For i = 0 To zone.Slots.Count - 1
                    Dim slot As SlotDetectionResult = zone.Slots(i)
                    If slot.Etat = 3 Then
                        ' In zone and slot order, an uncertain slot becomes player two while
                        ' player two is under its cap, its P2 pixels outnumber and reach the
                        ' minimum, and the game expects no other colour there. For example, with
                        ' n2 = 13 and three such slots, the first two become 2 and the third is
                        ' cleared.
                        If n2 < totalMaxJ2 AndAlso slot.PixelsP2 > slot.PixelsP1 AndAlso PixelsSuffisants(slot, 2) AndAlso Not SlotAttenduAutreCouleur(damesAttendues, zone.NumeroZone, i, 2) Then
                            zone.Slots(i).Etat = 2
                            n2 += 1
                            nInc -= 1
                        Else
                            zone.Slots(i).Etat = 0
                            nInc -= 1
                        End If
                    End If
                Next
            Next
        ElseIf n2 >= totalMaxJ2 AndAlso n1 < totalMaxJ1 Then
            For Each zone In zones
                For i = 0 To zone.Slots.Count - 1
                    Dim slot As SlotDetectionResult = zone.Slots(i)
                    If slot.Etat = 3 Then
                        ' Mirror case: player two is full, so uncertain slots may only become
                        ' player one, under the same pixel and game conditions.
                        If n1 < totalMaxJ1 AndAlso slot.PixelsP1 > slot.PixelsP2 AndAlso PixelsSuffisants(slot, 1) AndAlso Not SlotAttenduAutreCouleur(damesAttendues, zone.NumeroZone, i, 1) Then
                            zone.Slots(i).Etat = 1
                            n1 += 1
                            nInc -= 1
                        Else
                            zone.Slots(i).Etat = 0
                            nInc -= 1
                        End If
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills gaps between two confirmed checkers of the same colour in a zone. A confirmed checker
    ''' holds colour 1 or 2 and was not recovered by continuity or by the second pass. Empty or
    ''' uncertain slots between two such anchors take their colour while the player stays under its
    ''' cap. For example, [2,0,3,2] becomes [2,2,2,2] when n2 is at most 13 before filling.
    ''' </summary>
    Public Shared Sub ComblerTrousEntreDamesConfirmees(zones As List(Of ZoneDetectionResult), Optional totalMaxJ1 As Integer = 15, Optional totalMaxJ2 As Integer = 15)
        Dim n1 As Integer = 0
        Dim n2 As Integer = 0
        For Each z In zones
            For Each s In z.Slots
                If s.Etat = 1 Then
                    n1 += 1
                End If
                If s.Etat = 2 Then
                    n2 += 1
                End If
            Next
        Next
        For Each zone In zones.OrderBy(Function(z) z.NumeroZone)
            Dim derniereConfirmee As Integer = -1
            Dim couleurConfirmee As Integer = 0
            For i As Integer = 0 To zone.Slots.Count - 1
                Dim slot As SlotDetectionResult = zone.Slots(i)
                Dim confirmee As Boolean = (slot.Etat = 1 OrElse slot.Etat = 2) AndAlso Not slot.RecupereeParContinuite AndAlso Not slot.RecupereeSecondePasse
                If Not confirmee Then
                    ' A recovered slot of a different colour breaks the run, so no gap is filled
                    ' across it. A recovered slot of the same colour neither anchors nor breaks
                    ' the run.
                    If (slot.Etat = 1 OrElse slot.Etat = 2) AndAlso slot.Etat <> couleurConfirmee Then
                        derniereConfirmee = -1
                        couleurConfirmee = 0
                    End If
                    Continue For
                End If
                ' A confirmed slot of another colour fills nothing; it simply becomes the new
                ' anchor.
                If derniereConfirmee >= 0 AndAlso slot.Etat = couleurConfirmee AndAlso i - derniereConfirmee > 1 Then
                    For j As Integer = derniereConfirmee + 1 To i - 1
                        Dim trou As SlotDetectionResult = zone.Slots(j)
                        ' Gap slots that already hold a colour can only be same-colour recoveries,
                        ' since other colours reset the run. They are skipped and not counted
                        ' twice.
                        If trou.Etat = 1 OrElse trou.Etat = 2 Then Continue For
                        Dim playerCount As Integer = If(couleurConfirmee = 1, n1, n2)
                        Dim playerMax As Integer = If(couleurConfirmee = 1, totalMaxJ1, totalMaxJ2)
                        If playerCount >= playerMax Then Continue For
                        trou.Etat = couleurConfirmee
                        trou.RecupereeParContinuite = True
                        If couleurConfirmee = 1 Then n1 += 1 Else n2 += 1
                    Next
                End If
                derniereConfirmee = i
                couleurConfirmee = slot.Etat
            Next
        Next
    End Sub

    ''' <summary>
    ''' True when the colour is not the side to move and the slot index reaches that colour's
    ''' expected count in the zone, so the slot lies above the expected stack. For example, with
    ''' side to move 1 and colour 2 expected 3, slots 3 and 4 are beyond it. Without expectations,
    ''' or without a valid side to move, it is False.
    ''' </summary>
    Private Shared Function SlotAuDelaDuCampImmobile(damesAttendues(,) As Integer, joueurAuTrait As Integer, numeroZone As Integer, numeroSlot As Integer, joueur As Integer) As Boolean
        If damesAttendues Is Nothing Then Return False
        If joueurAuTrait <> 1 AndAlso joueurAuTrait <> 2 Then Return False
        If joueur = joueurAuTrait OrElse numeroZone < 1 OrElse numeroZone > 24 Then Return False
        Return numeroSlot >= damesAttendues(numeroZone, joueur)
    End Function

    ''' <summary>
    ''' True when the game expects none of this colour in the zone but at least numeroSlot+1 of the
    ''' other colour. For example, with 0 of colour 2 and 2 of colour 1 expected, colour 2 gives
    ''' True for slots 0 and 1 and False for slot 2.
    ''' </summary>
    Private Shared Function SlotAttenduAutreCouleur(damesAttendues(,) As Integer, numeroZone As Integer, numeroSlot As Integer, joueur As Integer) As Boolean
        If damesAttendues Is Nothing Then Return False
        If numeroZone < 1 OrElse numeroZone > 24 OrElse (joueur <> 1 AndAlso joueur <> 2) Then Return False
        Dim autre As Integer = 3 - joueur
        Return damesAttendues(numeroZone, joueur) = 0 AndAlso
            damesAttendues(numeroZone, autre) > numeroSlot
    End Function

    ''' <summary>
    ''' Extends single-coloured zones whose run starts at slot 0 by one slot. The slot just above
    ''' the run takes its colour when it holds an unknown-colour circle but no colour, nothing
    ''' coloured lies above it, and the player is under its cap. For example, [1,1,uncertain,0,0]
    ''' becomes [1,1,1,0,0], and so does a flat disc set aside in that slot.
    ''' </summary>
    Private Shared Sub ResoudreIncertainsSommetDePile(zones As List(Of ZoneDetectionResult), totalMaxJ1 As Integer, totalMaxJ2 As Integer)
        ' Indexes 1 and 2 hold the current colour totals, and index 0 is unused.
        Dim compteurs(2) As Integer
        For Each zone In zones
            For Each slot In zone.Slots
                If slot.Etat = 1 OrElse slot.Etat = 2 Then compteurs(slot.Etat) += 1
            Next
        Next
        For Each zone In zones
            Dim colors = zone.Slots.Where(Function(s) s.Etat = 1 OrElse s.Etat = 2).Select(Function(s) s.Etat).Distinct().ToList()
            If colors.Count <> 1 Then Continue For
            Dim fillColor As Integer = colors(0)
            Dim nFilled = 0
            While nFilled < zone.Slots.Count AndAlso zone.Slots(nFilled).Etat = fillColor
                nFilled += 1
            End While
            ' Nothing to extend when slot 0 is not of the zone's colour or the whole zone already
            ' is.
            If nFilled = 0 OrElse nFilled >= zone.Slots.Count Then Continue For
            Dim topSlot As SlotDetectionResult = zone.Slots(nFilled)
            Dim restEmpty As Boolean = zone.Slots.Skip(nFilled + 1).All(Function(s) s.Etat <> 1 AndAlso s.Etat <> 2)
            If Not (topSlot.CercleCouleurInconnue AndAlso topSlot.Etat <> 1 AndAlso topSlot.Etat <> 2) OrElse Not restEmpty Then Continue For
            Dim playerMax As Integer = If(fillColor = 1, totalMaxJ1, totalMaxJ2)
            If compteurs(fillColor) >= playerMax Then Continue For
            topSlot.Etat = fillColor
            topSlot.RecupereeParContinuite = True
            compteurs(fillColor) += 1
        Next
    End Sub

    ''' <summary>
    ''' Searches again for checkers the first pass missed. It first extends stacks over
    ''' unknown-colour tops. If qualifying uncertain slots would bring player two exactly to its
    ''' cap, they all become player two. Then, for player two and then player one, each zone without
    ''' the other colour is climbed from slot 0: uncertain slots and empty slots above this colour
    ''' are accepted or re-detected with a more sensitive Hough. The climb stops at the first
    ''' failure. Candidates that push a count over its cap are undone, lowest score first.
    ''' </summary>
    Public Shared Sub CompleterDamesParSecondePasse(warpCalibration As WarpCalibration, analysisSrc As Mat,
                                         zones As List(Of ZoneDetectionResult),
                                         Optional totalMaxJ1 As Integer = 15,
                                         Optional totalMaxJ2 As Integer = 15,
                                         Optional exigerCouleur As Boolean = True,
                                         Optional secondePasseJ1 As Boolean = True,
                                         Optional secondePasseJ2 As Boolean = True,
                                         Optional damesAttendues(,) As Integer = Nothing,
                                         Optional joueurAuTrait As Integer = 0)
        ResoudreIncertainsSommetDePile(zones, totalMaxJ1, totalMaxJ2)
        Dim n1 As Integer = 0
        Dim n2 As Integer = 0
        Dim juge As SessionJugeDecor = ObtenirSessionJugeDecor(warpCalibration, analysisSrc)
        For Each z In zones
            For Each s In z.Slots
                If s.Etat = 1 Then
                    n1 += 1
                ElseIf s.Etat = 2 Then
                    n2 += 1
                End If
            Next
        Next
        Dim nTrous As Integer = 0
        For Each z In zones
            For i = 0 To z.Slots.Count - 1
                Dim s As SlotDetectionResult = z.Slots(i)
                ' A slot qualifies when it is uncertain, its P2 pixels outnumber P1 and reach the
                ' minimum, and the game neither expects the other colour there nor places the slot
                ' above player two's expected stack.
                If s.Etat = 3 AndAlso s.PixelsP2 > 0 AndAlso s.PixelsP2 > s.PixelsP1 AndAlso PixelsSuffisants(s, 2) AndAlso Not SlotAttenduAutreCouleur(damesAttendues, z.NumeroZone, i, 2) AndAlso Not SlotAuDelaDuCampImmobile(damesAttendues, joueurAuTrait, z.NumeroZone, i, 2) Then
                    nTrous += 1
                End If
            Next
        Next
        ' Only an exact fit triggers: with n2 = 12, cap 15 and three qualifying slots, all three
        ' become player two unless the decor judge rejects a circle. With four qualifying slots
        ' nothing happens here.
        If n2 < totalMaxJ2 AndAlso n2 + nTrous = totalMaxJ2 Then
            For Each z In zones
                For i = 0 To z.Slots.Count - 1
                    Dim s As SlotDetectionResult = z.Slots(i)
                    If s.Etat = 3 AndAlso s.PixelsP2 > 0 AndAlso s.PixelsP2 > s.PixelsP1 AndAlso PixelsSuffisants(s, 2) AndAlso Not SlotAttenduAutreCouleur(damesAttendues, z.NumeroZone, i, 2) AndAlso Not SlotAuDelaDuCampImmobile(damesAttendues, joueurAuTrait, z.NumeroZone, i, 2) AndAlso Not CercleSurDecorIntact(juge, warpCalibration, analysisSrc, z.NumeroZone, i, s.Cercle, 2, Nothing, Nothing) Then
                        s.Etat = 2
                        s.RecupereeSecondePasse = True
                        n2 += 1
                    End If
                Next
            Next
        End If
        ' Player two is processed before player one. Either colour can be skipped through its
        ' secondePasse flag.
        For couleur As Integer = 2 To 1 Step -1
            If couleur = 1 AndAlso Not secondePasseJ1 Then Continue For
            If couleur = 2 AndAlso Not secondePasseJ2 Then Continue For
            Dim candidates As New List(Of RecuperationSecondePasse)
            ' The quota is read once per colour. Counts rising during the climb are handled by the
            ' rollback after it.
            Dim quotaAtteint As Boolean = If(couleur = 1, n1 >= totalMaxJ1, n2 >= totalMaxJ2)
            For Each zone In zones.OrderBy(Function(z) z.NumeroZone)
                If quotaAtteint Then Exit For
                Dim autre As Integer = If(couleur = 1, 2, 1)
                ' A zone holding the other colour is never extended, which keeps recovered zones
                ' single-coloured.
                Dim autreDansZone As Boolean = zone.Slots.Any(Function(s) s.Etat = autre)
                If autreDansZone Then Continue For
                Dim warpRect As WarpRectangle = GetDetectionZone(warpCalibration, zone.NumeroZone)
                Dim zoneXMinZ As Integer = CType(Math.Min(Math.Min(warpRect.P1.X, warpRect.P2.X), Math.Min(warpRect.P3.X, warpRect.P4.X)), Integer)
                Dim zoneXMaxZ As Integer = CType(Math.Max(Math.Max(warpRect.P1.X, warpRect.P2.X), Math.Max(warpRect.P3.X, warpRect.P4.X)), Integer)
                Dim zoneYMinZ As Integer = CType(Math.Min(Math.Min(warpRect.P1.Y, warpRect.P2.Y), Math.Min(warpRect.P3.Y, warpRect.P4.Y)), Integer)
                Dim zoneYMaxZ As Integer = CType(Math.Max(Math.Max(warpRect.P1.Y, warpRect.P2.Y), Math.Max(warpRect.P3.Y, warpRect.P4.Y)), Integer)
                Dim rectZone As New Rect(zoneXMinZ, zoneYMinZ, zoneXMaxZ - zoneXMinZ, zoneYMaxZ - zoneYMinZ)
                ' Zones whose box falls outside the analysis image are skipped rather than
                ' cropped.
                If rectZone.Width <= 0 OrElse rectZone.Height <= 0 OrElse
                        rectZone.X < 0 OrElse rectZone.Y < 0 OrElse
                        rectZone.Right > analysisSrc.Width OrElse rectZone.Bottom > analysisSrc.Height Then
                    Continue For
                End If
                Using imgZone As New Mat(analysisSrc, rectZone)
                    For i = 0 To zone.Slots.Count - 1
                        Dim slot As SlotDetectionResult = zone.Slots(i)
                        ' The slot's values are saved before anything changes, so a rejected
                        ' candidate can be restored exactly.
                        Dim ancienEtat As Integer = slot.Etat
                        Dim ancienCercle As CircleSegment = slot.Cercle
                        Dim ancienHough As Integer = slot.HoughCount
                        Dim ancienP1 As Integer = slot.PixelsP1
                        Dim ancienP2 As Integer = slot.PixelsP2
                        ' Slots of this colour are passed, and any slot that cannot be recovered
                        ' ends this zone. Every recovery therefore sits above slots that already
                        ' hold this colour or were recovered just before.
                        If slot.Etat = couleur Then Continue For
                        If slot.Etat = autre Then Exit For
                        If SlotAttenduAutreCouleur(damesAttendues, zone.NumeroZone, i, couleur) Then Exit For
                        If SlotAuDelaDuCampImmobile(damesAttendues, joueurAuTrait, zone.NumeroZone, i, couleur) Then Exit For
                        ' An uncertain circle is judged on its existing counts. For player two it
                        ' also needs more P2 than P1.
                        If slot.Etat = 3 Then
                            If couleur = 2 Then
                                If slot.PixelsP2 <= 0 Then Exit For
                                If slot.PixelsP2 <= slot.PixelsP1 Then Exit For
                            End If
                            If Not PixelsSuffisants(slot, couleur) Then Exit For
                        ElseIf slot.Etat = 0 Then
                            If i = 0 Then Exit For
                            If zone.Slots(i - 1).Etat <> couleur Then Exit For
                            Dim bornes = BornesSlot(warpCalibration, zone.NumeroZone, i, imgZone.Height)
                            If Not SlotExploitable(warpCalibration, zone.NumeroZone, bornes, imgZone.Height) Then Exit For
                            Dim slotTop As Integer = bornes.Item1
                            Dim slotH As Integer = bornes.Item2 - bornes.Item1
                            ' The search window reaches 8 rows beyond each side of the slot,
                            ' clipped to the zone.
                            Dim blocZone As Integer = Math.Max(0, slotTop - 8)
                            Dim blocBas As Integer = Math.Min(imgZone.Height, bornes.Item2 + 8)
                            Dim zoneBloc As New Rect(0, blocZone, imgZone.Width, blocBas - blocZone)
                            Dim cercleBloc As New CircleSegment()
                            Dim joueurBloc As Integer = 0
                            Dim hough As Integer = 0
                            Dim p1 As Integer = 0
                            Dim p2 As Integer = 0
                            Dim centreX As Double = imgZone.Width / 2.0
                            ' Expected centre in window coordinates: the slot middle minus the
                            ' window's top row.
                            Dim centreY As Double = slotTop + slotH / 2.0 - blocZone
                            Using bloc As New Mat(imgZone, zoneBloc)
                                ' The second-pass flag alone makes DetectCircle pick the candidate
                                ' nearest the expected centre, with CLAHE, a lighter blur and a
                                ' Hough vote threshold of 10.
                                DetectCircle(warpCalibration, bloc, cercleBloc, joueurBloc, hough, p1, p2, 10.0, True, centreX, centreY, -1)
                            End Using
                            If cercleBloc.Radius <= 0 Then Exit For
                            If joueurBloc = autre Then Exit For
                            Dim dxBloc As Double = cercleBloc.Center.X - centreX
                            Dim dyBloc As Double = cercleBloc.Center.Y - centreY
                            ' The chosen circle must lie within 35 pixels of the slot middle.
                            If Math.Sqrt(dxBloc * dxBloc + dyBloc * dyBloc) > 35.0 Then Exit For
                            ' Window y becomes slot y: y + blocZone - slotTop. For example,
                            ' blocZone 176, slotTop 184 and y 40 give 32.
                            cercleBloc = New CircleSegment(New Point2f(cercleBloc.Center.X, CSng(cercleBloc.Center.Y + blocZone - slotTop)), cercleBloc.Radius)
                            slot.Cercle = cercleBloc
                            slot.HoughCount = hough
                            slot.PixelsP1 = p1
                            slot.PixelsP2 = p2
                            If couleur = 2 Then
                                ' A new player-two circle without a P2 majority stays in the slot
                                ' as uncertain, with its new circle and counts, and ends the
                                ' climb.
                                If p2 <= 0 OrElse p2 <= p1 Then
                                    slot.Etat = 3
                                    Exit For
                                End If
                            End If
                            Dim majoriteCouleur As Integer = If(couleur = 1, p1, p2)
                            Dim majoriteAutre As Integer = If(couleur = 1, p2, p1)
                            ' Here exigerCouleur requires a majority of the searched colour and
                            ' the minimum pixel count before an empty slot is filled.
                            If exigerCouleur Then
                                If majoriteCouleur <= majoriteAutre Then
                                    Exit For
                                End If
                                If Not PixelsSuffisants(slot, couleur) Then Exit For
                            End If
                        End If
                        ' Applies to every player-two candidate, uncertain or newly found. A P1
                        ' share under 5% restores the saved slot and ends the zone.
                        If couleur = 2 AndAlso slot.PixelsP1 < FractionMarbrureMinimaleJ2 * (slot.PixelsP1 + slot.PixelsP2) Then
                            slot.Etat = ancienEtat
                            slot.Cercle = ancienCercle
                            slot.HoughCount = ancienHough
                            slot.PixelsP1 = ancienP1
                            slot.PixelsP2 = ancienP2
                            Exit For
                        End If
                        ' The decor judge has the last word. A rejected candidate is restored,
                        ' flagged RejeteDecorIntact, and ends the zone.
                        If CercleSurDecorIntact(juge, warpCalibration, analysisSrc, zone.NumeroZone, i, slot.Cercle, couleur, Nothing, Nothing) Then
                            slot.Etat = ancienEtat
                            slot.Cercle = ancienCercle
                            slot.HoughCount = ancienHough
                            slot.PixelsP1 = ancienP1
                            slot.PixelsP2 = ancienP2
                            slot.RejeteDecorIntact = True
                            Exit For
                        End If
                        slot.Etat = couleur
                        slot.RecupereeSecondePasse = True
                        ' Rollback score: P1 pixels for player one; for player two, the P1 share
                        ' in ten-thousandths, so 300 P1 of 1200 gives 2500. The 64-bit product
                        ' avoids overflow, and the divisor is at least 1.
                        Dim pixelsTot As Integer = Math.Max(1, slot.PixelsP1 + slot.PixelsP2)
                        candidates.Add(New RecuperationSecondePasse With {
                            .Zone = zone,
                            .NumeroSlot = i,
                            .PixelsCouleur = If(couleur = 1, slot.PixelsP1, CInt(10000L * slot.PixelsP1 \ pixelsTot)),
                            .EtatAvant = ancienEtat,
                            .CercleAvant = ancienCercle,
                            .HoughAvant = ancienHough,
                            .P1Avant = ancienP1,
                            .P2Avant = ancienP2
                        })
                        If couleur = 1 Then n1 += 1 Else n2 += 1
                    Next
                End Using
            Next
            Dim quota As Integer = If(couleur = 1, totalMaxJ1, totalMaxJ2)
            ' While over the cap, only candidates with no higher candidate in the same zone are
            ' eligible, so stacks shrink from their tops. Among them, the lowest score is restored
            ' and its count returned. For example, with n2 = 16 and cap 15, one of zone 3 slot 3
            ' and zone 8 slot 1 is undone, but never zone 3 slot 2 first.
            While (If(couleur = 1, n1, n2)) > quota AndAlso candidates.Count > 0
                Dim sommets As List(Of RecuperationSecondePasse) = candidates.Where(Function(r) Not candidates.Any(Function(o) o.Zone Is r.Zone AndAlso o.NumeroSlot > r.NumeroSlot)).ToList()
                Dim dernier As RecuperationSecondePasse = sommets.OrderBy(Function(r) r.PixelsCouleur).First()
                With dernier.Zone.Slots(dernier.NumeroSlot)
                    .Etat = dernier.EtatAvant
                    .Cercle = dernier.CercleAvant
                    .HoughCount = dernier.HoughAvant
                    .PixelsP1 = dernier.P1Avant
                    .PixelsP2 = dernier.P2Avant
                    .RecupereeSecondePasse = False
                End With
                candidates.Remove(dernier)
                If couleur = 1 Then n1 -= 1 Else n2 -= 1
            End While
        Next
    End Sub

    ''' <summary>
    ''' Key "zone:slot" matched against slotsOccupesParDes. For example, zone 7 slot 2 gives "7:2".
    ''' </summary>
    Public Shared Function CleSlot(numeroZone As Integer, numeroSlot As Integer) As String
        Return String.Format("{0}:{1}", numeroZone, numeroSlot)
    End Function

    ''' <summary>
    ''' Euclidean RGB distance. Callers pass channels as R, G, B after unpacking OpenCV's BGR Vec3b.
    ''' </summary>
    Private Shared Function DistanceRvb(r As Integer, g As Integer, b As Integer, c As Color) As Double
        Return Math.Sqrt(Math.Pow(r - c.R, 2) + Math.Pow(g - c.G, 2) + Math.Pow(b - c.B, 2))
    End Function

    ''' <summary>
    ''' Decides whether a disc's tint is nearer a checker than the arrow. The mean over 0.7 radius
    ''' is normalised to chromaticity (each channel over the sum), which removes brightness:
    ''' (120,60,30) becomes (0.571, 0.286, 0.143). The result is True when the nearest calibrated
    ''' arrow chromaticity is at least 0.035 farther than the nearest checker's. It returns False
    ''' with no calibration, no pixels, a sum under 90, or no calibrated arrow colour. texte
    ''' explains the decision.
    ''' </summary>
    Private Shared Function TeinteDisqueDeDame(warpCalibration As WarpCalibration, img As Mat, cercle As CircleSegment, ByRef texte As String) As Boolean
        texte = ""
        If warpCalibration Is Nothing Then Return False
        Dim moyenne = CouleurMoyenneDisque(img, cercle, 0.7)
        If moyenne.Item4 = 0 Then Return False
        If moyenne.Item1 + moyenne.Item2 + moyenne.Item3 < SommeMinimaleTeinte Then Return False
        Dim normaliser As Func(Of Double, Double, Double, (Double, Double, Double)) =
            Function(r As Double, v As Double, b As Double) As (Double, Double, Double)
                Dim somme As Double = r + v + b
                ' The neutral fallback only serves calibration colours whose channels sum to zero,
                ' since the disc itself was required to reach a sum of 90.
                If somme <= 0 Then Return (1 / 3, 1 / 3, 1 / 3)
                Return (r / somme, v / somme, b / somme)
            End Function
        Dim distance As Func(Of (Double, Double, Double), (Double, Double, Double), Double) =
            Function(a As (Double, Double, Double), c As (Double, Double, Double)) Math.Sqrt(Math.Pow(a.Item1 - c.Item1, 2) + Math.Pow(a.Item2 - c.Item2, 2) + Math.Pow(a.Item3 - c.Item3, 2))
        Dim teinte = normaliser(moyenne.Item1, moyenne.Item2, moyenne.Item3)
        Dim distanceDame As Double = Double.MaxValue
        Dim couleursDames As Color() = {warpCalibration.Checker.Player1Color, warpCalibration.Checker.Player2Color}
        For Each couleurDame As Color In couleursDames
            distanceDame = Math.Min(distanceDame, distance(teinte, normaliser(couleurDame.R, couleurDame.G, couleurDame.B)))
        Next
        Dim distanceFleche As Double = Double.MaxValue
        If warpCalibration.IsCalibratedFlecheClaire Then
            Dim claire As Color = warpCalibration.FlecheClaireColor
            distanceFleche = Math.Min(distanceFleche, distance(teinte, normaliser(claire.R, claire.G, claire.B)))
        End If
        If warpCalibration.IsCalibratedFlecheSombre Then
            Dim sombre As Color = warpCalibration.FlecheSombreColor
            distanceFleche = Math.Min(distanceFleche, distance(teinte, normaliser(sombre.R, sombre.G, sombre.B)))
        End If
        ' With no calibrated arrow colour there is nothing to compare against, so the disc is not
        ' vouched for.
        If distanceFleche = Double.MaxValue Then Return False
        texte = String.Format("teinte du disque ({0:F0};{1:F0};{2:F0}) à {3:F3} d'une dame étalonnée et à ", moyenne.Item1, moyenne.Item2, moyenne.Item3, distanceDame) &
                String.Format("{0:F3} de la flèche, marge exigée {1:F3}", distanceFleche, MargeTeinteSeuleFonceeUnie)
        Return distanceFleche - distanceDame >= MargeTeinteSeuleFonceeUnie
    End Function

    ''' <summary>
    ''' Share of inner-disc pixels (0.7 radius) that look like a usable arrow colour: within 75 RGB
    ''' units of it and nearer to it than to either checker colour. Returns -1 when no arrow colour
    ''' is usable, the image or circle is empty, or no pixel falls inside.
    ''' </summary>
    Private Shared Function FractionCouleurFlecheDisque(warpCalibration As WarpCalibration, img As Mat, cercle As CircleSegment) As Double
        If img Is Nothing OrElse img.Empty() OrElse cercle.Radius <= 0 Then Return -1
        Dim claire As Color = warpCalibration.Checker.Player1Color
        Dim foncee As Color = warpCalibration.Checker.Player2Color
        Dim couleursFleche As New List(Of Color)()
        Dim fleches As (Boolean, Color)() = {(warpCalibration.IsCalibratedFlecheClaire, warpCalibration.FlecheClaireColor), (warpCalibration.IsCalibratedFlecheSombre, warpCalibration.FlecheSombreColor)}
        For Each fleche As (Boolean, Color) In fleches
            If fleche.Item1 Then
                Dim c As Color = fleche.Item2
                If DistanceRvb(c.R, c.G, c.B, claire) >= EcartMinimalCouleurFlecheDame AndAlso DistanceRvb(c.R, c.G, c.B, foncee) >= EcartMinimalCouleurFlecheDame Then
                    couleursFleche.Add(c)
                End If
            End If
        Next
        ' Both arrow colours can be dropped, either as uncalibrated or as too close to a checker,
        ' and then the fraction cannot be measured.
        If couleursFleche.Count = 0 Then Return -1
        Dim rayon As Double = cercle.Radius * 0.7
        Dim rayonCarre As Double = rayon * rayon
        Dim total As Integer = 0
        Dim nbFleche As Integer = 0
        Dim yMin As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.Y - rayon)))
        Dim yMax As Integer = Math.Min(img.Height - 1, CInt(Math.Ceiling(cercle.Center.Y + rayon)))
        Dim xMin As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.X - rayon)))
        Dim xMax As Integer = Math.Min(img.Width - 1, CInt(Math.Ceiling(cercle.Center.X + rayon)))
        For y As Integer = yMin To yMax
            For x As Integer = xMin To xMax
                Dim ecartX As Double = x - cercle.Center.X
                Dim ecartY As Double = y - cercle.Center.Y
                If ecartX * ecartX + ecartY * ecartY > rayonCarre Then Continue For
                total += 1
                Dim pixel As Vec3b = img.At(Of Vec3b)(y, x)
                Dim bleu As Integer = pixel.Item0
                Dim vert As Integer = pixel.Item1
                Dim rouge As Integer = pixel.Item2
                Dim distanceDame As Double = Math.Min(DistanceRvb(rouge, vert, bleu, claire), DistanceRvb(rouge, vert, bleu, foncee))
                For Each couleurFleche As Color In couleursFleche
                    Dim distanceFleche As Double = DistanceRvb(rouge, vert, bleu, couleurFleche)
                    ' A pixel is counted once even if it matches both arrow colours.
                    If distanceFleche <= ToleranceCouleurFleche AndAlso distanceFleche < distanceDame Then
                        nbFleche += 1
                        Exit For
                    End If
                Next
            Next
        Next
        If total = 0 Then Return -1
        Return nbFleche / total
    End Function

    ''' <summary>
    ''' Share of inner-disc pixels that look like the calibrated background: within 75 RGB units of
    ''' it and nearer to it than to both checker colours. Returns -1 without a background
    ''' calibration or without pixels.
    ''' </summary>
    Private Shared Function FractionDisqueCouleurFond(warpCalibration As WarpCalibration, img As Mat, cercle As CircleSegment) As Double
        If warpCalibration Is Nothing OrElse Not warpCalibration.IsCalibratedFond OrElse img Is Nothing OrElse img.Empty() OrElse cercle.Radius <= 0 Then Return -1
        Dim claire As Color = warpCalibration.Checker.Player1Color
        Dim foncee As Color = warpCalibration.Checker.Player2Color
        Dim fond As Color = warpCalibration.FondColor
        Dim rayon As Double = cercle.Radius * 0.7
        Dim rayonCarre As Double = rayon * rayon
        Dim total As Integer = 0
        Dim nbFond As Integer = 0
        Dim yMin As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.Y - rayon)))
        Dim yMax As Integer = Math.Min(img.Height - 1, CInt(Math.Ceiling(cercle.Center.Y + rayon)))
        Dim xMin As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.X - rayon)))
        Dim xMax As Integer = Math.Min(img.Width - 1, CInt(Math.Ceiling(cercle.Center.X + rayon)))
        For y As Integer = yMin To yMax
            For x As Integer = xMin To xMax
                Dim ecartX As Double = x - cercle.Center.X
                Dim ecartY As Double = y - cercle.Center.Y
                If ecartX * ecartX + ecartY * ecartY > rayonCarre Then Continue For
                total += 1
                Dim pixel As Vec3b = img.At(Of Vec3b)(y, x)
                Dim bleu As Integer = pixel.Item0
                Dim vert As Integer = pixel.Item1
                Dim rouge As Integer = pixel.Item2
                Dim distanceFond As Double = DistanceRvb(rouge, vert, bleu, fond)
                If distanceFond <= ToleranceCouleurFleche AndAlso distanceFond < DistanceRvb(rouge, vert, bleu, claire) AndAlso distanceFond < DistanceRvb(rouge, vert, bleu, foncee) Then
                    nbFond += 1
                End If
            Next
        Next
        If total = 0 Then Return -1
        Return nbFond / total
    End Function

    ''' <summary>
    ''' Mean R, G, B over the pixels within facteur × radius of the centre, clipped to the image,
    ''' plus their count. A count of zero means nothing was measured, and callers test it before
    ''' using the means.
    ''' </summary>
    Private Shared Function CouleurMoyenneDisque(img As Mat, cercle As CircleSegment, Optional facteur As Double = 0.7) As (Double, Double, Double, Integer)
        If img Is Nothing OrElse img.Empty() OrElse cercle.Radius <= 0 Then Return (0.0, 0.0, 0.0, 0)
        Dim rayon As Double = cercle.Radius * facteur
        Dim rayonCarre As Double = rayon * rayon
        Dim nombre As Integer = 0
        Dim sommeR As Double = 0
        Dim sommeV As Double = 0
        Dim sommeB As Double = 0
        Dim yMin As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.Y - rayon)))
        Dim yMax As Integer = Math.Min(img.Height - 1, CInt(Math.Ceiling(cercle.Center.Y + rayon)))
        Dim xMin As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.X - rayon)))
        Dim xMax As Integer = Math.Min(img.Width - 1, CInt(Math.Ceiling(cercle.Center.X + rayon)))
        For y As Integer = yMin To yMax
            For x As Integer = xMin To xMax
                Dim ecartX As Double = x - cercle.Center.X
                Dim ecartY As Double = y - cercle.Center.Y
                If ecartX * ecartX + ecartY * ecartY > rayonCarre Then Continue For
                Dim pixel As Vec3b = img.At(Of Vec3b)(y, x)
                sommeB += pixel.Item0
                sommeV += pixel.Item1
                sommeR += pixel.Item2
                nombre += 1
            Next
        Next
        If nombre = 0 Then Return (0.0, 0.0, 0.0, 0)
        Return (sommeR / nombre, sommeV / nombre, sommeB / nombre, nombre)
    End Function

    ''' <summary>
    ''' Tells a flat disc of player-two colour from the dark arrow. The RGB test needs the arrow to
    ''' be at least 15 units farther than player two. If the disc sums under 90, or a reference sums
    ''' to zero, that test decides alone. Otherwise chromaticity is compared too: True when both the
    ''' RGB and 0.03 tint margins hold, or the tint margin alone reaches 0.035. For example, an RGB
    ''' margin of 10 with a tint margin of 0.04 still confirms. Without a dark-arrow calibration it
    ''' is False.
    ''' </summary>
    Private Shared Function DisqueDeCouleurFoncee(warpCalibration As WarpCalibration, img As Mat, cercle As CircleSegment, ByRef texte As String) As Boolean
        texte = ""
        If warpCalibration Is Nothing OrElse Not warpCalibration.IsCalibratedFlecheSombre Then Return False
        Dim moyenne = CouleurMoyenneDisque(img, cercle, 0.7)
        If moyenne.Item4 = 0 Then Return False
        Dim foncee As Color = warpCalibration.Checker.Player2Color
        Dim flecheSombre As Color = warpCalibration.FlecheSombreColor
        Dim distanceFoncee As Double = Math.Sqrt(Math.Pow(moyenne.Item1 - foncee.R, 2) + Math.Pow(moyenne.Item2 - foncee.G, 2) + Math.Pow(moyenne.Item3 - foncee.B, 2))
        Dim distanceFleche As Double = Math.Sqrt(Math.Pow(moyenne.Item1 - flecheSombre.R, 2) + Math.Pow(moyenne.Item2 - flecheSombre.G, 2) + Math.Pow(moyenne.Item3 - flecheSombre.B, 2))
        texte = String.Format("couleur du disque ({0:F0};{1:F0};{2:F0}) à {3:F0} de la foncée étalonnée ", moyenne.Item1, moyenne.Item2, moyenne.Item3, distanceFoncee) &
                String.Format("({0};{1};{2}) et à {3:F0} de la flèche sombre ({4};{5};{6}), ", foncee.R, foncee.G, foncee.B, distanceFleche, flecheSombre.R, flecheSombre.G, flecheSombre.B) &
                String.Format("marge exigée {0:F0}", MargeFonceeContreFlecheSombre)
        Dim departageRvb As Boolean = distanceFleche - distanceFoncee >= MargeFonceeContreFlecheSombre
        Dim sommeDisque As Double = moyenne.Item1 + moyenne.Item2 + moyenne.Item3
        Dim sommeFoncee As Double = CDbl(foncee.R) + foncee.G + foncee.B
        Dim sommeFleche As Double = CDbl(flecheSombre.R) + flecheSombre.G + flecheSombre.B
        ' Chromaticity of a very dark mean is too noisy to decide, and a zero reference cannot be
        ' normalised.
        If sommeDisque < SommeMinimaleTeinte OrElse sommeFoncee <= 0 OrElse sommeFleche <= 0 Then
            texte &= String.Format(" ; teinte non mesurée (disque trop sombre, r+v+b = {0:F0} < {1:F0})", sommeDisque, SommeMinimaleTeinte)
            Return departageRvb
        End If
        Dim rDisque As Double = moyenne.Item1 / sommeDisque
        Dim vDisque As Double = moyenne.Item2 / sommeDisque
        Dim bDisque As Double = moyenne.Item3 / sommeDisque
        Dim rFoncee As Double = foncee.R / sommeFoncee
        Dim vFoncee As Double = foncee.G / sommeFoncee
        Dim bFoncee As Double = foncee.B / sommeFoncee
        Dim rFleche As Double = flecheSombre.R / sommeFleche
        Dim vFleche As Double = flecheSombre.G / sommeFleche
        Dim bFleche As Double = flecheSombre.B / sommeFleche
        Dim distanceTeinteFoncee As Double = Math.Sqrt(Math.Pow(rDisque - rFoncee, 2) + Math.Pow(vDisque - vFoncee, 2) + Math.Pow(bDisque - bFoncee, 2))
        Dim distanceTeinteFleche As Double = Math.Sqrt(Math.Pow(rDisque - rFleche, 2) + Math.Pow(vDisque - vFleche, 2) + Math.Pow(bDisque - bFleche, 2))
        Dim departageTeinte As Boolean = distanceTeinteFleche - distanceTeinteFoncee >= MargeTeinteFonceeContreFlecheSombre
        Dim departageTeinteSeule As Boolean = distanceTeinteFleche - distanceTeinteFoncee >= MargeTeinteSeuleFonceeUnie
        Dim estFoncee As Boolean = (departageRvb AndAlso departageTeinte) OrElse departageTeinteSeule
        texte &= String.Format(" ; teinte à {0:F3} de la foncée et à {1:F3} de la flèche sombre, marge exigée ", distanceTeinteFoncee, distanceTeinteFleche) &
                 String.Format("{0:F3} avec la distance RGB, {1:F3} seule", MargeTeinteFonceeContreFlecheSombre, MargeTeinteSeuleFonceeUnie) &
                 If(Not estFoncee,
                    If(departageTeinte, "", " -> même teinte que la flèche, pas de départage"),
                    If(departageRvb, "", " -> départagé par la teinte seule"))
        Return estFoncee
    End Function

    ''' <summary>
    ''' Counts inner-disc pixels that look like an overexposed light checker: beyond 75 units of
    ''' both checker colours, at least as bright as player one in every channel, and with saturation
    ''' at most 0.15. total returns the inner-disc pixel count. It returns 0 when player one does
    ''' not have the larger channel sum, since the brightness test needs player one to be the bright
    ''' colour.
    ''' </summary>
    Private Shared Function PixelsClaireSurexposee(warpCalibration As WarpCalibration, img As Mat, cercle As CircleSegment, ByRef total As Integer) As Integer
        total = 0
        If warpCalibration Is Nothing OrElse img Is Nothing OrElse img.Empty() OrElse cercle.Radius <= 0 Then Return 0
        Dim claire As Color = warpCalibration.Checker.Player1Color
        Dim foncee As Color = warpCalibration.Checker.Player2Color
        Dim rClaire As Integer = claire.R
        Dim vClaire As Integer = claire.G
        Dim bClaire As Integer = claire.B
        Dim rFoncee As Integer = foncee.R
        Dim vFoncee As Integer = foncee.G
        Dim bFoncee As Integer = foncee.B
        If rClaire + vClaire + bClaire <= rFoncee + vFoncee + bFoncee Then Return 0
        Dim rayon As Double = cercle.Radius * 0.7
        Dim rayonCarre As Double = rayon * rayon
        Dim nbSurexposes As Integer = 0
        Dim yMin As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.Y - rayon)))
        Dim yMax As Integer = Math.Min(img.Height - 1, CInt(Math.Ceiling(cercle.Center.Y + rayon)))
        Dim xMin As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.X - rayon)))
        Dim xMax As Integer = Math.Min(img.Width - 1, CInt(Math.Ceiling(cercle.Center.X + rayon)))
        For y As Integer = yMin To yMax
            For x As Integer = xMin To xMax
                Dim ecartX As Double = x - cercle.Center.X
                Dim ecartY As Double = y - cercle.Center.Y
                If ecartX * ecartX + ecartY * ecartY > rayonCarre Then Continue For
                total += 1
                Dim pixel As Vec3b = img.At(Of Vec3b)(y, x)
                Dim bleu As Integer = pixel.Item0
                Dim vert As Integer = pixel.Item1
                Dim rouge As Integer = pixel.Item2
                Dim distanceClaire As Integer = (rouge - rClaire) * (rouge - rClaire) + (vert - vClaire) * (vert - vClaire) + (bleu - bClaire) * (bleu - bClaire)
                Dim distanceFoncee As Integer = (rouge - rFoncee) * (rouge - rFoncee) + (vert - vFoncee) * (vert - vFoncee) + (bleu - bFoncee) * (bleu - bFoncee)
                ' For example, with player one at (200,190,170), pixel (245,240,235) lies
                ' sqrt(8750) ≈ 93.5 away, is brighter in each channel, and has saturation 10/245 ≈
                ' 0.04, so it is counted if it is also far from player two.
                If distanceClaire > ToleranceRvbCarre AndAlso distanceFoncee > ToleranceRvbCarre AndAlso rouge >= rClaire AndAlso vert >= vClaire AndAlso bleu >= bClaire AndAlso SaturationRvb(rouge, vert, bleu) <= SaturationMaxClaireSurexposee Then
                    nbSurexposes += 1
                End If
            Next
        Next
        Return nbSurexposes
    End Function

    ''' <summary>
    ''' Among inner-disc pixels classed as player one (within 75 units and nearer player one than
    ''' player two), returns the share that lies even nearer the background colour. For example, 500
    ''' of 800 gives 0.625, above the 0.5 rejection threshold. Returns -1 without a background
    ''' calibration or without any light pixel.
    ''' </summary>
    Private Shared Function FractionJ1ProchesDuFond(warpCalibration As WarpCalibration, img As Mat, cercle As CircleSegment) As Double
        If warpCalibration Is Nothing OrElse Not warpCalibration.IsCalibratedFond OrElse img Is Nothing OrElse img.Empty() OrElse cercle.Radius <= 0 Then Return -1
        Dim claire As Color = warpCalibration.Checker.Player1Color
        Dim foncee As Color = warpCalibration.Checker.Player2Color
        Dim fond As Color = warpCalibration.FondColor
        Dim rayon As Double = cercle.Radius * 0.7
        Dim rayonCarre As Double = rayon * rayon
        Dim nbClaires As Integer = 0
        Dim nbProchesFond As Integer = 0
        Dim yMin As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.Y - rayon)))
        Dim yMax As Integer = Math.Min(img.Height - 1, CInt(Math.Ceiling(cercle.Center.Y + rayon)))
        Dim xMin As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.X - rayon)))
        Dim xMax As Integer = Math.Min(img.Width - 1, CInt(Math.Ceiling(cercle.Center.X + rayon)))
        For y As Integer = yMin To yMax
            For x As Integer = xMin To xMax
                Dim ecartX As Double = x - cercle.Center.X
                Dim ecartY As Double = y - cercle.Center.Y
                If ecartX * ecartX + ecartY * ecartY > rayonCarre Then Continue For
                Dim pixel As Vec3b = img.At(Of Vec3b)(y, x)
                Dim bleu As Integer = pixel.Item0
                Dim vert As Integer = pixel.Item1
                Dim rouge As Integer = pixel.Item2
                Dim distanceClaire As Double = Math.Sqrt(CDbl((rouge - claire.R) * (rouge - claire.R) + (vert - claire.G) * (vert - claire.G) + (bleu - claire.B) * (bleu - claire.B)))
                Dim distanceFoncee As Double = Math.Sqrt(CDbl((rouge - foncee.R) * (rouge - foncee.R) + (vert - foncee.G) * (vert - foncee.G) + (bleu - foncee.B) * (bleu - foncee.B)))
                If distanceClaire <= ToleranceCouleurFleche AndAlso distanceClaire < distanceFoncee Then
                    nbClaires += 1
                    If Math.Sqrt(CDbl((rouge - fond.R) * (rouge - fond.R) + (vert - fond.G) * (vert - fond.G) + (bleu - fond.B) * (bleu - fond.B))) < distanceClaire Then
                        nbProchesFond += 1
                    End If
                End If
            Next
        Next
        If nbClaires = 0 Then Return -1
        Return nbProchesFond / nbClaires
    End Function

    ''' <summary>
    ''' Grey-level standard deviation within facteur × radius, computed as sqrt(E[x²] − E[x]²) from
    ''' running sums and floored at 0 against rounding. Low values mark flat, untextured discs.
    ''' Returns -1 when nothing is measured.
    ''' </summary>
    Private Shared Function EcartTypeGrisDisque(img As Mat, cercle As CircleSegment, Optional facteur As Double = 0.6) As Double
        If img Is Nothing OrElse img.Empty() OrElse cercle.Radius <= 0 Then Return -1
        Dim rayon As Double = cercle.Radius * facteur
        Dim rayonCarre As Double = rayon * rayon
        Dim nombre As Integer = 0
        Dim somme As Double = 0
        Dim sommeCarres As Double = 0
        Using gris As New Mat()
            Cv2.CvtColor(img, gris, ColorConversionCodes.BGR2GRAY)
            Dim yMin As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.Y - rayon)))
            Dim yMax As Integer = Math.Min(gris.Height - 1, CInt(Math.Ceiling(cercle.Center.Y + rayon)))
            Dim xMin As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.X - rayon)))
            Dim xMax As Integer = Math.Min(gris.Width - 1, CInt(Math.Ceiling(cercle.Center.X + rayon)))
            For y As Integer = yMin To yMax
                For x As Integer = xMin To xMax
                    Dim ecartX As Double = x - cercle.Center.X
                    Dim ecartY As Double = y - cercle.Center.Y
                    If ecartX * ecartX + ecartY * ecartY > rayonCarre Then Continue For
                    Dim valeur As Double = gris.At(Of Byte)(y, x)
                    somme += valeur
                    sommeCarres += valeur * valeur
                    nombre += 1
                Next
            Next
        End Using
        If nombre = 0 Then Return -1
        Dim moyenne As Double = somme / nombre
        Return Math.Sqrt(Math.Max(0, sommeCarres / nombre - moyenne * moyenne))
    End Function

    ''' <summary>
    ''' Detects up to five slots of one zone, applying the per-slot rules. Each slot is appended in
    ''' order, so Slots(i) is slot i. It then runs zone-wide rules in order: restoring flat dark
    ''' discs, light columns, the decor judge, floating checkers, gaps, local colour, detached and
    ''' overlapping tops. Parallel arrays, especially etats, are kept in step with the slot objects.
    ''' Boxes and circles are drawn on src along the way.
    ''' </summary>
    Public Shared Function DetectCirclesInZone(warpCalibration As WarpCalibration, src As Mat, analysisSrc As Mat, zone As WarpRectangle, index As Integer, slotsOccupesParDes As HashSet(Of String), Optional rejeterCercleColleAuBord As Boolean = True) As ZoneDetectionResult
        Dim resultat As New ZoneDetectionResult With {.NumeroZone = index}
        Dim zoneXMin As Integer = CInt(Math.Min(Math.Min(zone.P1.X, zone.P2.X), Math.Min(zone.P3.X, zone.P4.X)))
        Dim zoneXMax As Integer = CInt(Math.Max(Math.Max(zone.P1.X, zone.P2.X), Math.Max(zone.P3.X, zone.P4.X)))
        Dim zoneYMin As Integer = CInt(Math.Min(Math.Min(zone.P1.Y, zone.P2.Y), Math.Min(zone.P3.Y, zone.P4.Y)))
        Dim zoneYMax As Integer = CInt(Math.Max(Math.Max(zone.P1.Y, zone.P2.Y), Math.Max(zone.P3.Y, zone.P4.Y)))
        Dim rectZone As New Rect(zoneXMin, zoneYMin, zoneXMax - zoneXMin, zoneYMax - zoneYMin)
        If rectZone.Width <= 0 OrElse rectZone.Height <= 0 Then Return resultat
        ' An empty or out-of-image box returns a zone with no slots. Later passes loop over
        ' Slots.Count, so they find nothing there.
        If rectZone.X < 0 OrElse rectZone.Y < 0 OrElse rectZone.Right > src.Width OrElse rectZone.Bottom > src.Height Then Return resultat
        ' Annotations go to src, while every measurement below reads analysisSrc through imgZone.
        Cv2.Rectangle(src, rectZone, Scalar.Lime, 2, LineTypes.Link8)
        Using imgZone As New Mat(analysisSrc, rectZone)
            Dim hauteurSlot As Integer = HauteurSlotEntiere(warpCalibration, index)
            Dim zoneHaute As Boolean = index > 12
            ' Per-slot arrays indexed 0 to 4 carry states and set-aside circles from the slot loop
            ' to the zone-wide rules. etats mirrors resultat.Slots(i).Etat and must be changed
            ' together with it.
            Dim etats(4) As Integer
            Dim houghCounts(4) As Integer
            Dim occupeParDes(4) As Boolean
            Dim slotTops(4) As Integer
            Dim uniRejeteSlot0 As Boolean = False
            Dim cercleUniSlot0 As New CircleSegment()
            Dim p1UniSlot0 As Integer = 0
            Dim p2UniSlot0 As Integer = 0
            Dim premierSlot As SlotDetectionResult = Nothing
            Dim disqueUniRejete(4) As Boolean
            Dim cerclesUnis(4) As CircleSegment
            Dim p1Unis(4) As Integer
            Dim p2Unis(4) As Integer
            ' -1 means not measured, and fonceeDouteuse treats such a slot as not doubtful.
            Dim fractionsFond(4) As Double
            Dim ecartsGris(4) As Double
            Dim cerclesRejetesFond(4) As CircleSegment
            Dim fractionsRejetFond(4) As Double
            Dim p1RejetesFond(4) As Integer
            Dim p2RejetesFond(4) As Integer
            Dim couleursMoyennes(4) As (Double, Double, Double, Integer)
            For s As Integer = 0 To 4
                fractionsFond(s) = -1
                ecartsGris(s) = -1
            Next
            ' These keep light discs rejected as background, so the light-column and resting rules
            ' can restore them with their original circle and counts.
            Dim rejeteFondJ1(4) As Boolean
            Dim cerclesFondJ1(4) As CircleSegment
            Dim p1FondJ1(4) As Integer
            Dim p2FondJ1(4) As Integer
            Dim colonneClaires(4) As Boolean
            Dim fractionDecor As Double = 0
            Dim seuilDecor As Double = 0

            For slotIndex As Integer = 0 To 4
                Dim bornes = BornesSlot(warpCalibration, index, slotIndex, imgZone.Height)
                Dim slotTop As Integer = bornes.Item1
                slotTops(slotIndex) = slotTop
                Dim slotH As Integer = bornes.Item2 - bornes.Item1
                ' An unusable slot is still appended as empty, so slot indexes stay aligned.
                If Not SlotExploitable(warpCalibration, index, bornes, imgZone.Height) Then
                    etats(slotIndex) = 0
                    resultat.Slots.Add(New SlotDetectionResult With {.Etat = 0, .HoughCount = 0, .Cercle = New CircleSegment()})
                    Continue For
                End If
                Dim rectSlot As New Rect(0, slotTop, imgZone.Width, slotH)
                Dim rectSlotGlobal As New Rect(rectZone.X, rectZone.Y + slotTop, rectZone.Width, slotH)
                Cv2.Rectangle(src, rectSlotGlobal, Scalar.Blue, 2, LineTypes.Link8)
                Using imgSlot As New Mat(imgZone, rectSlot)
                    Dim cercle As New CircleSegment()
                    Dim joueur As Integer = 0
                    Dim cle As String = CleSlot(index, slotIndex)
                    ' Listed slots are recorded empty and flagged. The floating and gap rules
                    ' below neither count them as empty nor treat them as checkers.
                    If slotsOccupesParDes IsNot Nothing AndAlso slotsOccupesParDes.Contains(cle) Then
                        etats(slotIndex) = 0
                        houghCounts(slotIndex) = 0
                        occupeParDes(slotIndex) = True
                        resultat.Slots.Add(New SlotDetectionResult With {.Etat = 0, .HoughCount = 0, .Cercle = New CircleSegment()})
                        Continue For
                    End If
                    Dim p1 As Integer = 0
                    Dim p2 As Integer = 0
                    Dim centreAttenduX As Double = -1
                    Dim centreAttenduY As Double = -1
                    Dim decentrageMax As Double = -1
                    ' Slots above 0 get the nominal slot middle as expected centre, in slot
                    ' coordinates. With a lower zone 270 high and slot height 58, slot 4 has
                    ' nominal top -20 but clamped top 0, so the expected y is 9. Slot 0 has no
                    ' expected centre, and DetectCircle keeps Hough's first circle there.
                    If slotIndex > 0 Then
                        Dim topAttendu As Integer = If(zoneHaute, slotIndex * hauteurSlot, imgZone.Height - (slotIndex + 1) * hauteurSlot)
                        centreAttenduX = imgZone.Width / 2.0
                        centreAttenduY = topAttendu + hauteurSlot / 2.0 - slotTop
                        decentrageMax = FractionDecentrageMaxSlot * hauteurSlot
                    End If
                    ' Returns whether a colour was assigned. The circle may be set even without
                    ' one, and the rules below then treat it as colourless.
                    Dim couleurTrouvee As Boolean = DetectCircle(warpCalibration, imgSlot, cercle, joueur, houghCounts(slotIndex), p1, p2, 12.0, False, centreAttenduX, centreAttenduY, decentrageMax)
                    Dim trouve As Boolean = cercle.Radius > 0

                    ' Cercle hors plateau au premier slot
                    If trouve AndAlso slotIndex = 0 AndAlso Not rejeterCercleColleAuBord Then
                        Dim distanceBord As Double = If(zoneHaute, cercle.Center.Y, slotH - cercle.Center.Y)
                        If distanceBord < FractionRayonBordHorsPlateau * cercle.Radius Then
                            cercle = New CircleSegment()
                            trouve = False
                            joueur = 0
                            p1 = 0
                            p2 = 0
                        End If
                    End If

                    ' Cercle collé au bord du premier slot
                    If rejeterCercleColleAuBord Then
                        If trouve AndAlso slotIndex = 0 Then
                            ' Distance to the zone end: from the top for zones above 12, from the
                            ' bottom otherwise.
                            Dim distanceBord As Double = If(zoneHaute, cercle.Center.Y, slotH - cercle.Center.Y)
                            If distanceBord < FractionDistanceBordMinimaleSlot0 * hauteurSlot Then
                                cercle = New CircleSegment()
                                trouve = False
                                joueur = 0
                                p1 = 0
                                p2 = 0
                            End If
                        End If
                    End If

                    ' Cercle décentré verticalement
                    If trouve AndAlso slotIndex > 0 Then
                        ' Same nominal centre as before DetectCircle. A chosen circle still more
                        ' than 40% of a slot height away vertically is dropped.
                        Dim centreY As Double = If(zoneHaute, slotIndex * hauteurSlot, imgZone.Height - (slotIndex + 1) * hauteurSlot) + hauteurSlot / 2.0 - slotTop
                        If Math.Abs(cercle.Center.Y - centreY) > FractionDecentrageMaxSlot * hauteurSlot Then
                            cercle = New CircleSegment()
                            trouve = False
                            joueur = 0
                            p1 = 0
                            p2 = 0
                        End If
                    End If

                    ' Cercle décentré latéralement
                    If trouve AndAlso imgSlot.Width > 0 Then
                        ' The same test applies in every slot, including slot 0.
                        If Math.Abs(cercle.Center.X - imgSlot.Width / 2.0) > FractionDecentrageLateralMax * imgSlot.Width Then
                            cercle = New CircleSegment()
                            trouve = False
                            joueur = 0
                            p1 = 0
                            p2 = 0
                        End If
                    End If

                    ' Disque uni
                    Dim ecartGris As Double = -1
                    ' Slot 0 and the upper slots each have their own switch for the flat-disc
                    ' check.
                    Dim verifierUni As Boolean = If(slotIndex = 0, ActiverRejetBaseFlecheUnie, ActiverRejetFlecheUnieTousSlots)
                    If trouve Then
                        If joueur = 1 OrElse joueur = 2 Then
                            ' Grey deviation is measured for every player-one circle and, when the
                            ' check applies, every player-two circle. Otherwise it stays -1.
                            If (verifierUni AndAlso joueur = 2) OrElse joueur = 1 Then
                                ecartGris = EcartTypeGrisDisque(imgSlot, cercle, 0.6)
                            End If
                            Dim fonceeUnie As Boolean = False
                            ' A flat player-two disc must prove its colour against the dark arrow.
                            ' If it cannot, it is set aside in cerclesUnis rather than discarded,
                            ' so a dark stack above can restore it later.
                            If verifierUni AndAlso joueur = 2 AndAlso ecartGris >= 0 AndAlso ecartGris < EcartTypeGrisMinimalDameJ2 Then
                                Dim texteFoncee As String = ""
                                fonceeUnie = DisqueDeCouleurFoncee(warpCalibration, imgSlot, cercle, texteFoncee)
                            End If
                            If verifierUni AndAlso joueur = 2 AndAlso Not fonceeUnie AndAlso ecartGris >= 0 AndAlso ecartGris < EcartTypeGrisMinimalDameJ2 Then
                                If slotIndex = 0 Then
                                    uniRejeteSlot0 = True
                                    cercleUniSlot0 = cercle
                                    p1UniSlot0 = p1
                                    p2UniSlot0 = p2
                                End If
                                disqueUniRejete(slotIndex) = True
                                cerclesUnis(slotIndex) = cercle
                                p1Unis(slotIndex) = p1
                                p2Unis(slotIndex) = p2
                                cercle = New CircleSegment()
                                trouve = False
                                joueur = 0
                                p1 = 0
                                p2 = 0
                            End If
                        End If
                    End If

                    ' Foncée sur la couleur du fond
                    If trouve AndAlso joueur = 2 Then
                        Dim fractionFond As Double = FractionDisqueCouleurFond(warpCalibration, imgSlot, cercle)
                        If fractionFond > FractionFondMaxDameJ2 Then
                            cerclesRejetesFond(slotIndex) = cercle
                            fractionsRejetFond(slotIndex) = fractionFond
                            p1RejetesFond(slotIndex) = p1
                            p2RejetesFond(slotIndex) = p2
                            cercle = New CircleSegment()
                            trouve = False
                            joueur = 0
                            p1 = 0
                            p2 = 0
                        ElseIf fractionFond >= 0 Then
                            fractionsFond(slotIndex) = fractionFond
                        End If
                    End If
                    If trouve AndAlso joueur = 2 AndAlso ecartGris >= 0 Then
                        ecartsGris(slotIndex) = ecartGris
                    End If

                    ' Claire unie proche du fond
                    If trouve AndAlso joueur = 1 AndAlso ecartGris >= 0 AndAlso ecartGris < EcartTypeGrisMinimalDameJ1 Then
                        Dim fractionFondJ1 As Double = FractionJ1ProchesDuFond(warpCalibration, imgSlot, cercle)
                        Dim poseeSurPile As Boolean = False
                        ' The count check guarantees that Slots(slotIndex-1) is the slot just
                        ' below this one.
                        If fractionFondJ1 >= FractionFondMinimaleRejetJ1 AndAlso slotIndex > 0 AndAlso hauteurSlot > 0 AndAlso etats(slotIndex - 1) = 1 AndAlso resultat.Slots.Count = slotIndex AndAlso resultat.Slots(slotIndex - 1).Cercle.Radius > 0 Then
                            Dim cercleDessous As CircleSegment = resultat.Slots(slotIndex - 1).Cercle
                            Dim ecartX As Double = cercle.Center.X - cercleDessous.Center.X
                            ' Both centres are brought to zone coordinates by adding each slot's
                            ' top row, since they are measured in different slot frames.
                            Dim ecartY As Double = slotTops(slotIndex) + cercle.Center.Y - (slotTops(slotIndex - 1) + cercleDessous.Center.Y)
                            Dim ecartPose As Double = Math.Sqrt(ecartX * ecartX + ecartY * ecartY)
                            poseeSurPile = ecartPose >= FractionEcartPoseMin * hauteurSlot AndAlso ecartPose <= FractionEcartPoseMax * hauteurSlot
                        End If
                        Dim baseFlecheCachee As Boolean = False
                        If slotIndex = 0 AndAlso fractionFondJ1 >= FractionFondMinimaleRejetJ1 AndAlso Not poseeSurPile Then
                            Dim fractionFleche As Double = FractionCouleurFlecheDisque(warpCalibration, imgSlot, cercle)
                            If fractionFleche >= 0 AndAlso fractionFleche < FractionFlecheMaxBaseCachee Then
                                baseFlecheCachee = True
                            End If
                        End If
                        If fractionFondJ1 >= FractionFondMinimaleRejetJ1 AndAlso Not poseeSurPile AndAlso Not baseFlecheCachee Then
                            rejeteFondJ1(slotIndex) = True
                            cerclesFondJ1(slotIndex) = cercle
                            p1FondJ1(slotIndex) = p1
                            p2FondJ1(slotIndex) = p2
                            cercle = New CircleSegment()
                            trouve = False
                            joueur = 0
                            p1 = 0
                            p2 = 0
                        End If
                    End If

                    ' Claire sur une pile de foncées
                    If trouve AndAlso joueur = 1 AndAlso slotIndex > 0 Then
                        Dim toutesFoncees As Boolean = True
                        For s As Integer = 0 To slotIndex - 1
                            If etats(s) <> 2 Then
                                toutesFoncees = False
                                Exit For
                            End If
                        Next
                        If toutesFoncees Then
                            If FractionJ1ProchesDuFond(warpCalibration, imgSlot, cercle) >= FractionFondMinimaleRejetJ1 Then
                                cercle = New CircleSegment()
                                trouve = False
                                joueur = 0
                                p1 = 0
                                p2 = 0
                            End If
                        End If
                    End If

                    ' Claire surexposée posée sur une claire
                    If trouve AndAlso joueur <> 1 AndAlso joueur <> 2 AndAlso slotIndex > 0 AndAlso hauteurSlot > 0 AndAlso etats(slotIndex - 1) = 1 AndAlso resultat.Slots.Count = slotIndex AndAlso resultat.Slots(slotIndex - 1).Cercle.Radius > 0 Then
                        Dim cercleDessous As CircleSegment = resultat.Slots(slotIndex - 1).Cercle
                        Dim ecartX As Double = cercle.Center.X - cercleDessous.Center.X
                        Dim ecartY As Double = slotTops(slotIndex) + cercle.Center.Y - (slotTops(slotIndex - 1) + cercleDessous.Center.Y)
                        Dim ecartPose As Double = Math.Sqrt(ecartX * ecartX + ecartY * ecartY)
                        If ecartPose >= FractionEcartPoseMin * hauteurSlot AndAlso ecartPose <= FractionEcartPoseMax * hauteurSlot Then
                            Dim totalDisque As Integer = 0
                            Dim pixelsSurexposes As Integer = PixelsClaireSurexposee(warpCalibration, imgSlot, cercle, totalDisque)
                            If If(totalDisque > 0, pixelsSurexposes / totalDisque, 0.0) >= FractionMinimaleClaireSurexposee Then
                                joueur = 1
                                p1 += pixelsSurexposes
                            End If
                        End If
                    End If

                    ' Disque sans couleur sur la flèche
                    If trouve AndAlso joueur <> 1 AndAlso joueur <> 2 Then
                        Dim fractionFleche As Double = FractionCouleurFlecheDisque(warpCalibration, imgSlot, cercle)
                        Dim teinteDame As Boolean = False
                        If fractionFleche >= FractionFlecheMinimaleBase Then
                            Dim texteTeinte As String = ""
                            teinteDame = TeinteDisqueDeDame(warpCalibration, imgSlot, cercle, texteTeinte)
                        End If
                        If fractionFleche >= FractionFlecheMinimaleBase AndAlso Not teinteDame Then
                            cercle = New CircleSegment()
                            trouve = False
                            joueur = 0
                            p1 = 0
                            p2 = 0
                        End If
                    End If

                    ' No circle gives 0, a colour gives that colour, and a remaining colourless
                    ' circle gives 3.
                    Dim etat As Integer
                    If Not trouve Then
                        etat = 0
                    ElseIf joueur = 1 OrElse joueur = 2 Then
                        etat = joueur
                    Else
                        etat = 3
                    End If
                    etats(slotIndex) = etat
                    If cercle.Radius > 0 Then
                        If etat = 1 OrElse etat = 2 OrElse etat = 3 Then
                            ' A mean colour is stored for every slot with a circle and a state,
                            ' for the local-colour rules below.
                            couleursMoyennes(slotIndex) = CouleurMoyenneDisque(imgSlot, cercle, 0.7)
                        End If
                    End If
                    Dim slotResultat As New SlotDetectionResult With {
                        .Etat = etat,
                        .HoughCount = houghCounts(slotIndex),
                        .Cercle = cercle,
                        .PixelsP1 = p1,
                        .PixelsP2 = p2,
                        .CercleCouleurInconnue = etat = 3 OrElse (disqueUniRejete(slotIndex) AndAlso etat = 0)
                    }
                    If etat = 0 AndAlso cerclesRejetesFond(slotIndex).Radius > 0 Then
                        slotResultat.CercleRejeteFond = cerclesRejetesFond(slotIndex)
                        slotResultat.FractionFondRejet = fractionsRejetFond(slotIndex)
                        slotResultat.PixelsP1Rejete = p1RejetesFond(slotIndex)
                        slotResultat.PixelsP2Rejete = p2RejetesFond(slotIndex)
                    End If
                    resultat.Slots.Add(slotResultat)
                    If slotIndex = 0 Then
                        premierSlot = slotResultat
                    End If
                    ' Drawing happens only when DetectCircle assigned a colour. Red means the
                    ' rules above changed that reading.
                    If couleurTrouvee Then
                        Dim cx As Integer = rectSlotGlobal.X + CInt(cercle.Center.X)
                        Dim cy As Integer = rectSlotGlobal.Y + CInt(cercle.Center.Y)
                        Dim rayon As Integer = CInt(cercle.Radius)
                        Dim couleurTrait As Scalar
                        Select Case etat
                            Case 1
                                couleurTrait = Scalar.Lime
                            Case 2
                                couleurTrait = Scalar.Orange
                            Case Else
                                couleurTrait = Scalar.Red
                        End Select
                        Cv2.Circle(src, New OpenCvSharp.Point(cx, cy), rayon, couleurTrait, 3, LineTypes.Link8)
                        Cv2.Circle(src, New OpenCvSharp.Point(cx, cy), 3, Scalar.Red, -1, LineTypes.Link8)
                    End If
                End Using
            Next

            ' A player-two disc is doubtful when more than 3.5% of it is background-coloured or
            ' its grey deviation exceeds 44. Unmeasured slots, at -1, pass as not doubtful.
            Dim fonceeDouteuse As Func(Of Integer, Boolean) = Function(idx As Integer) fractionsFond(idx) > FractionFondMaxPreuveJ2 OrElse ecartsGris(idx) > EcartTypeGrisMaxPreuveJ2

            ' Disques unis rétablis sous une pile de foncées
            If resultat.Slots.Count = 5 Then
                ' Going down from slot 3, a flat disc that was set aside becomes player two when
                ' the slot above holds a non-doubtful player two. Restored slots then support the
                ' one below, so [flat, flat, 2, 0, 0] becomes [2, 2, 2, 0, 0].
                For s As Integer = 3 To 0 Step -1
                    If disqueUniRejete(s) AndAlso etats(s) = 0 AndAlso etats(s + 1) = 2 AndAlso Not fonceeDouteuse(s + 1) Then
                        Dim slotUni As SlotDetectionResult = resultat.Slots(s)
                        etats(s) = 2
                        slotUni.Etat = 2
                        slotUni.Cercle = cerclesUnis(s)
                        slotUni.PixelsP1 = p1Unis(s)
                        slotUni.PixelsP2 = p2Unis(s)
                        slotUni.CercleCouleurInconnue = False
                    End If
                Next
                Dim nbFonceesSures As Integer = 0
                For s As Integer = 0 To 4
                    If etats(s) = 2 AndAlso Not fonceeDouteuse(s) Then
                        nbFonceesSures += 1
                    End If
                Next
                ' With no confident player two in the zone, every doubtful player two is emptied
                ' but keeps its unknown-colour flag.
                If nbFonceesSures = 0 Then
                    For s As Integer = 0 To 4
                        If etats(s) = 2 AndAlso fonceeDouteuse(s) Then
                            Dim slotDouteux As SlotDetectionResult = resultat.Slots(s)
                            etats(s) = 0
                            slotDouteux.Etat = 0
                            slotDouteux.CercleCouleurInconnue = True
                        End If
                    Next
                End If
            ElseIf uniRejeteSlot0 AndAlso etats(0) = 0 AndAlso etats(1) = 2 AndAlso premierSlot IsNot Nothing Then
                etats(0) = 2
                premierSlot.Etat = 2
                premierSlot.Cercle = cercleUniSlot0
                premierSlot.PixelsP1 = p1UniSlot0
                premierSlot.PixelsP2 = p2UniSlot0
                premierSlot.CercleCouleurInconnue = False
            End If

            ' Colonne de claires depuis le bas
            If resultat.Slots.Count = 5 AndAlso hauteurSlot > 0 Then
                Dim cercleColonne As Func(Of Integer, CircleSegment) = Function(idx As Integer) If(rejeteFondJ1(idx) AndAlso etats(idx) = 0, cerclesFondJ1(idx), resultat.Slots(idx).Cercle)
                Dim dansColonne As Func(Of Integer, Boolean) =
                    Function(idx As Integer) As Boolean
                        If occupeParDes(idx) Then Return False
                        If etats(idx) = 1 Then Return resultat.Slots(idx).Cercle.Radius > 0
                        If etats(idx) = 0 Then Return rejeteFondJ1(idx) AndAlso cerclesFondJ1(idx).Radius > 0
                        If etats(idx) = 3 Then
                            Dim slotIncertain As SlotDetectionResult = resultat.Slots(idx)
                            If slotIncertain.Cercle.Radius <= 0 Then Return False
                            Dim aireDisque As Double = Math.PI * Math.Pow(slotIncertain.Cercle.Radius * 0.7, 2)
                            Return slotIncertain.PixelsP2 <= FractionBleuMaxColonneClaires * aireDisque
                        End If
                        Return False
                    End Function
                Dim sommetColonne As Integer = -1
                For s As Integer = 0 To 4
                    If Not dansColonne(s) Then Exit For
                    If s > 0 Then
                        Dim cercleHaut As CircleSegment = cercleColonne(s)
                        Dim cercleBas As CircleSegment = cercleColonne(s - 1)
                        Dim ecartX As Double = cercleHaut.Center.X - cercleBas.Center.X
                        Dim ecartY As Double = slotTops(s) + cercleHaut.Center.Y - (slotTops(s - 1) + cercleBas.Center.Y)
                        Dim ecart As Double = Math.Sqrt(ecartX * ecartX + ecartY * ecartY)
                        If ecart < FractionEcartPoseMin * hauteurSlot OrElse ecart > FractionEcartPoseMax * hauteurSlot Then Exit For
                    End If
                    sommetColonne = s
                Next
                Dim colonneMixte As Boolean = False
                For s As Integer = 0 To sommetColonne
                    If etats(s) <> 1 Then
                        colonneMixte = True
                    End If
                Next
                If sommetColonne + 1 >= NombreMinimalCerclesColonneClaires Then
                    If colonneMixte Then
                        For s As Integer = 0 To sommetColonne
                            If etats(s) <> 1 Then
                                Dim slotColonne As SlotDetectionResult = resultat.Slots(s)
                                If etats(s) = 0 Then
                                    slotColonne.Cercle = cerclesFondJ1(s)
                                    slotColonne.PixelsP1 = p1FondJ1(s)
                                    slotColonne.PixelsP2 = p2FondJ1(s)
                                End If
                                etats(s) = 1
                                slotColonne.Etat = 1
                                slotColonne.CercleCouleurInconnue = False
                                colonneClaires(s) = True
                            End If
                        Next
                    End If
                End If
            End If

            ' Claire rejetée comme fond mais posée sous une claire
            If resultat.Slots.Count = 5 AndAlso hauteurSlot > 0 Then
                For s As Integer = 3 To 0 Step -1
                    If rejeteFondJ1(s) AndAlso etats(s) = 0 AndAlso etats(s + 1) = 1 Then
                        Dim cercleDessus As CircleSegment = resultat.Slots(s + 1).Cercle
                        Dim cercleRejete As CircleSegment = cerclesFondJ1(s)
                        If cercleDessus.Radius > 0 AndAlso cercleRejete.Radius > 0 Then
                            Dim ecartX As Double = cercleDessus.Center.X - cercleRejete.Center.X
                            Dim ecartY As Double = slotTops(s + 1) + cercleDessus.Center.Y - (slotTops(s) + cercleRejete.Center.Y)
                            Dim ecart As Double = Math.Sqrt(ecartX * ecartX + ecartY * ecartY)
                            If ecart >= FractionEcartPoseMin * hauteurSlot AndAlso ecart <= FractionEcartPoseMax * hauteurSlot Then
                                Dim slotRetabli As SlotDetectionResult = resultat.Slots(s)
                                etats(s) = 1
                                slotRetabli.Etat = 1
                                slotRetabli.Cercle = cercleRejete
                                slotRetabli.PixelsP1 = p1FondJ1(s)
                                slotRetabli.PixelsP2 = p2FondJ1(s)
                                slotRetabli.CercleCouleurInconnue = False
                            End If
                        End If
                    End If
                Next
            End If

            ' Juge du décor intact, du haut vers le bas
            If resultat.Slots.Count = 5 Then
                Dim session As SessionJugeDecor = ObtenirSessionJugeDecor(warpCalibration, analysisSrc)
                If session IsNot Nothing Then
                    Dim dameGardeeAuDessus As Boolean = False
                    For s As Integer = 4 To 0 Step -1
                        Dim slotJuge As SlotDetectionResult = resultat.Slots(s)
                        If Not (etats(s) = 0 AndAlso Not slotJuge.CercleCouleurInconnue) AndAlso slotJuge.Cercle.Radius > 0 Then
                            Dim couleurJuge As Integer = If(etats(s) = 1 OrElse etats(s) = 2, etats(s), 3)
                            Dim surDecor As Boolean = CercleSurDecorIntact(session, warpCalibration, analysisSrc, index, s, slotJuge.Cercle, couleurJuge, fractionDecor, seuilDecor)
                            If surDecor AndAlso colonneClaires(s) Then
                                surDecor = False
                            End If
                            If surDecor AndAlso dameGardeeAuDessus Then
                                surDecor = False
                            End If
                            If surDecor Then
                                etats(s) = 0
                                slotJuge.Etat = 0
                                slotJuge.Cercle = New CircleSegment()
                                slotJuge.CercleCouleurInconnue = False
                                slotJuge.PixelsP1 = 0
                                slotJuge.PixelsP2 = 0
                                slotJuge.RejeteDecorIntact = True
                            Else
                                dameGardeeAuDessus = True
                            End If
                        End If
                    Next
                End If
            End If

            ' Dame flottante au-dessus de slots vides
            If resultat.Slots.Count = 5 Then
                Dim nbVides As Integer = 0
                While nbVides < 5 AndAlso etats(nbVides) = 0 AndAlso Not occupeParDes(nbVides) AndAlso Not resultat.Slots(nbVides).CercleCouleurInconnue
                    nbVides += 1
                End While
                If nbVides >= NombreSlotsVidesSousDameFlottante AndAlso nbVides < 5 Then
                    For s As Integer = nbVides To 4
                        If etats(s) <> 0 OrElse resultat.Slots(s).CercleCouleurInconnue Then
                            Dim slotVide As SlotDetectionResult = resultat.Slots(s)
                            etats(s) = 0
                            slotVide.Etat = 0
                            slotVide.Cercle = New CircleSegment()
                            slotVide.CercleCouleurInconnue = False
                            slotVide.PixelsP1 = 0
                            slotVide.PixelsP2 = 0
                        End If
                    Next
                End If
            End If

            ' Trou dans la pile
            If resultat.Slots.Count = 5 Then
                Dim estVide As Func(Of Integer, Boolean) = Function(idx As Integer) etats(idx) = 0 AndAlso Not occupeParDes(idx) AndAlso Not resultat.Slots(idx).CercleCouleurInconnue
                Dim nbVidesConsecutifs As Integer = 0
                Dim dameVue As Boolean = False
                For s As Integer = 0 To 4
                    If estVide(s) Then
                        If dameVue Then
                            nbVidesConsecutifs += 1
                        End If
                    Else
                        If dameVue AndAlso nbVidesConsecutifs >= NombreSlotsVidesSousDameFlottante Then
                            For t As Integer = s To 4
                                If etats(t) <> 0 OrElse resultat.Slots(t).CercleCouleurInconnue Then
                                    Dim slotVide As SlotDetectionResult = resultat.Slots(t)
                                    etats(t) = 0
                                    slotVide.Etat = 0
                                    slotVide.Cercle = New CircleSegment()
                                    slotVide.CercleCouleurInconnue = False
                                    slotVide.PixelsP1 = 0
                                    slotVide.PixelsP2 = 0
                                End If
                            Next
                            Exit For
                        End If
                        dameVue = True
                        nbVidesConsecutifs = 0
                    End If
                Next
            End If

            ' Couleur locale des foncées de la flèche
            If resultat.Slots.Count = 5 AndAlso warpCalibration IsNot Nothing Then
                Dim nbReferences As Integer = 0
                Dim clairesOuIncertaines As Boolean = False
                For s As Integer = 0 To 4
                    If etats(s) = 2 AndAlso Not fonceeDouteuse(s) AndAlso couleursMoyennes(s).Item4 > 0 Then
                        nbReferences += 1
                    End If
                    If etats(s) = 1 OrElse etats(s) = 3 Then
                        clairesOuIncertaines = True
                    End If
                Next
                If nbReferences >= MinFonceesSuresCouleurLocale Then
                    If clairesOuIncertaines Then
                        Dim claire As Color = warpCalibration.Checker.Player1Color
                        Dim references As New List(Of Integer)()
                        For s As Integer = 0 To 4
                            If etats(s) = 2 AndAlso Not fonceeDouteuse(s) AndAlso couleursMoyennes(s).Item4 > 0 Then
                                references.Add(s)
                            End If
                        Next
                        Dim iterations As Integer = 0
                        Dim modifie As Boolean = True
                        While modifie AndAlso iterations < 5
                            modifie = False
                            iterations += 1
                            Dim moyenneR As Double = references.Average(Function(idx As Integer) couleursMoyennes(idx).Item1)
                            Dim moyenneV As Double = references.Average(Function(idx As Integer) couleursMoyennes(idx).Item2)
                            Dim moyenneB As Double = references.Average(Function(idx As Integer) couleursMoyennes(idx).Item3)
                            Dim aRecolorer As New List(Of Integer)()
                            For s As Integer = 0 To 4
                                If etats(s) = 1 OrElse etats(s) = 3 Then
                                    Dim couleurSlot = couleursMoyennes(s)
                                    If couleurSlot.Item4 <> 0 Then
                                        Dim distanceLocale As Double = Math.Sqrt(Math.Pow(couleurSlot.Item1 - moyenneR, 2) + Math.Pow(couleurSlot.Item2 - moyenneV, 2) + Math.Pow(couleurSlot.Item3 - moyenneB, 2))
                                        Dim distanceClaire As Double = Math.Sqrt(Math.Pow(couleurSlot.Item1 - claire.R, 2) + Math.Pow(couleurSlot.Item2 - claire.G, 2) + Math.Pow(couleurSlot.Item3 - claire.B, 2))
                                        If distanceLocale <= EcartMaxCouleurLocale AndAlso distanceLocale + MargeCouleurLocale <= distanceClaire Then
                                            aRecolorer.Add(s)
                                        End If
                                    End If
                                End If
                            Next
                            For Each s As Integer In aRecolorer
                                etats(s) = 2
                                resultat.Slots(s).Etat = 2
                                resultat.Slots(s).CercleCouleurInconnue = False
                                references.Add(s)
                                modifie = True
                            Next
                        End While
                    End If
                End If

                ' Claires au-dessus d'une pile de foncées sûres
                Dim nbFonceesBas As Integer = 0
                While nbFonceesBas < 5 AndAlso etats(nbFonceesBas) = 2 AndAlso Not fonceeDouteuse(nbFonceesBas) AndAlso couleursMoyennes(nbFonceesBas).Item4 > 0
                    nbFonceesBas += 1
                End While
                If nbFonceesBas >= 1 AndAlso nbFonceesBas < 5 Then
                    Dim claireReference As Color = warpCalibration.Checker.Player1Color
                    For s As Integer = nbFonceesBas To 4
                        If etats(s) <> 1 AndAlso etats(s) <> 3 Then Exit For
                        Dim couleurSlot = couleursMoyennes(s)
                        If couleurSlot.Item4 = 0 Then Exit For
                        Dim moyenneR As Double = 0
                        Dim moyenneV As Double = 0
                        Dim moyenneB As Double = 0
                        For t As Integer = 0 To s - 1
                            moyenneR += couleursMoyennes(t).Item1
                            moyenneV += couleursMoyennes(t).Item2
                            moyenneB += couleursMoyennes(t).Item3
                        Next
                        ' s is at least 1 here, so the mean never divides by zero.
                        moyenneR /= s
                        moyenneV /= s
                        moyenneB /= s
                        Dim distancePile As Double = Math.Sqrt(Math.Pow(couleurSlot.Item1 - moyenneR, 2) + Math.Pow(couleurSlot.Item2 - moyenneV, 2) + Math.Pow(couleurSlot.Item3 - moyenneB, 2))
                        Dim distanceClaire As Double = Math.Sqrt(Math.Pow(claireReference.R - moyenneR, 2) + Math.Pow(claireReference.G - moyenneV, 2) + Math.Pow(claireReference.B - moyenneB, 2))
                        If Not distancePile < distanceClaire Then Exit For
                        etats(s) = 2
                        resultat.Slots(s).Etat = 2
                        resultat.Slots(s).CercleCouleurInconnue = False
                    Next
                End If

                ' Claire entre deux foncées sûres
                For s As Integer = 1 To 3
                    If etats(s) = 1 OrElse etats(s) = 3 Then
                        If etats(s - 1) = 2 AndAlso etats(s + 1) = 2 AndAlso Not fonceeDouteuse(s - 1) AndAlso Not fonceeDouteuse(s + 1) Then
                            Dim slotSandwich As SlotDetectionResult = resultat.Slots(s)
                            etats(s) = 2
                            slotSandwich.Etat = 2
                            slotSandwich.CercleCouleurInconnue = False
                        End If
                    End If
                Next
            End If

            ' Claire au-dessus d'un trou laissé par des disques unis
            If resultat.Slots.Count = 5 Then
                Dim nbVidesBas As Integer = 0
                Dim nbUnisBas As Integer = 0
                While nbVidesBas < 5 AndAlso etats(nbVidesBas) = 0 AndAlso Not occupeParDes(nbVidesBas) AndAlso (Not resultat.Slots(nbVidesBas).CercleCouleurInconnue OrElse disqueUniRejete(nbVidesBas))
                    If resultat.Slots(nbVidesBas).CercleCouleurInconnue Then
                        nbUnisBas += 1
                    End If
                    nbVidesBas += 1
                End While
                If nbUnisBas > 0 AndAlso nbVidesBas >= NombreSlotsVidesSousDameFlottante AndAlso nbVidesBas < 5 AndAlso etats(nbVidesBas) = 1 Then
                    For s As Integer = nbVidesBas To 4
                        If etats(s) <> 0 OrElse resultat.Slots(s).CercleCouleurInconnue Then
                            Dim slotVide As SlotDetectionResult = resultat.Slots(s)
                            etats(s) = 0
                            slotVide.Etat = 0
                            slotVide.Cercle = New CircleSegment()
                            slotVide.CercleCouleurInconnue = False
                            slotVide.PixelsP1 = 0
                            slotVide.PixelsP2 = 0
                        End If
                    Next
                End If
            End If

            ' Claire décrochée au sommet
            If resultat.Slots.Count = 5 AndAlso hauteurSlot > 0 Then
                Dim sommet As Integer = -1
                For s As Integer = 4 To 0 Step -1
                    If etats(s) <> 0 OrElse resultat.Slots(s).CercleCouleurInconnue Then
                        sommet = s
                        Exit For
                    End If
                Next
                If sommet >= 1 AndAlso etats(sommet) = 1 AndAlso etats(sommet - 1) = 1 Then
                    Dim cercleHaut As CircleSegment = resultat.Slots(sommet).Cercle
                    Dim cercleBas As CircleSegment = resultat.Slots(sommet - 1).Cercle
                    If cercleHaut.Radius > 0 AndAlso cercleBas.Radius > 0 Then
                        Dim ecartX As Double = cercleHaut.Center.X - cercleBas.Center.X
                        Dim ecartY As Double = slotTops(sommet) + cercleHaut.Center.Y - (slotTops(sommet - 1) + cercleBas.Center.Y)
                        Dim ecart As Double = Math.Sqrt(ecartX * ecartX + ecartY * ecartY)
                        Dim ecartMax As Double = FractionEcartPoseMax * hauteurSlot
                        Dim decalageMax As Double = FractionDecalageMaxClaireDecrochee * hauteurSlot
                        If ecart > ecartMax AndAlso Math.Abs(ecartX) > decalageMax Then
                            Dim slotDecroche As SlotDetectionResult = resultat.Slots(sommet)
                            etats(sommet) = 0
                            slotDecroche.Etat = 0
                            slotDecroche.Cercle = New CircleSegment()
                            slotDecroche.CercleCouleurInconnue = False
                            slotDecroche.PixelsP1 = 0
                            slotDecroche.PixelsP2 = 0
                        End If
                    End If
                End If
            End If

            ' Dames superposées
            If resultat.Slots.Count = 5 AndAlso hauteurSlot > 0 Then
                Dim avecCercle As Func(Of Integer, Boolean) = Function(idx As Integer) (etats(idx) <> 0 OrElse resultat.Slots(idx).CercleCouleurInconnue) AndAlso resultat.Slots(idx).Cercle.Radius > 0
                Dim distanceCentres As Func(Of Integer, Integer, Double) =
                    Function(idxA As Integer, idxB As Integer) As Double
                        Dim cercleA As CircleSegment = resultat.Slots(idxA).Cercle
                        Dim cercleB As CircleSegment = resultat.Slots(idxB).Cercle
                        Dim distX As Double = cercleA.Center.X - cercleB.Center.X
                        Dim distY As Double = slotTops(idxA) + cercleA.Center.Y - (slotTops(idxB) + cercleB.Center.Y)
                        Return Math.Sqrt(distX * distX + distY * distY)
                    End Function
                For s As Integer = 1 To 4
                    If avecCercle(s) AndAlso avecCercle(s - 1) AndAlso distanceCentres(s, s - 1) < FractionEcartMinEntreDames * hauteurSlot Then
                        Dim basConfirme As Boolean = s - 1 = 0
                        ' For slot 1 the lower circle is in slot 0 and already confirmed, so index
                        ' -1 is never evaluated.
                        If Not basConfirme AndAlso avecCercle(s - 2) Then
                            Dim ecartDessous As Double = distanceCentres(s - 1, s - 2)
                            basConfirme = ecartDessous >= FractionEcartPoseMin * hauteurSlot AndAlso ecartDessous <= FractionEcartPoseMax * hauteurSlot
                        End If
                        For t As Integer = If(basConfirme, s, s - 1) To 4
                            If etats(t) <> 0 OrElse resultat.Slots(t).CercleCouleurInconnue Then
                                Dim slotVide As SlotDetectionResult = resultat.Slots(t)
                                etats(t) = 0
                                slotVide.Etat = 0
                                slotVide.Cercle = New CircleSegment()
                                slotVide.CercleCouleurInconnue = False
                                slotVide.PixelsP1 = 0
                                slotVide.PixelsP2 = 0
                            End If
                        Next
                        Exit For
                    End If
                Next
            End If

            ' Anomalies de la zone
            Dim couleurZone As Integer = 0
            Dim anomalie As Boolean = False
            For s As Integer = 0 To 4
                If etats(s) = 3 Then
                    anomalie = True
                ElseIf etats(s) = 1 OrElse etats(s) = 2 Then
                    If couleurZone = 0 Then
                        couleurZone = etats(s)
                    ElseIf etats(s) <> couleurZone Then
                        anomalie = True
                    End If
                End If
            Next
            If couleurZone <> 0 Then
                For s As Integer = 0 To 4
                    If etats(s) <> 0 AndAlso etats(s) <> couleurZone Then
                        anomalie = True
                        Exit For
                    End If
                Next
            End If
            Dim videVu As Boolean = False
            For s As Integer = 0 To 4
                If etats(s) = 0 Then
                    videVu = True
                ElseIf etats(s) = 1 OrElse etats(s) = 2 Then
                    If videVu Then
                        anomalie = True
                        Exit For
                    End If
                ElseIf etats(s) = 3 Then
                    anomalie = True
                End If
            Next
            resultat.Anomalie = anomalie
        End Using
        Return resultat
    End Function

    ''' <summary>
    ''' Finds one circle in a slot image and classifies it. The first pass uses a 5×5 blur with
    ''' sigma 1.2; the second uses CLAHE (clip 2) and a 3×3 blur with sigma 0.8. Hough uses dp 1,
    ''' minimum spacing 20, edge threshold 80, the given vote threshold, and radii 30 to 48 pixels.
    ''' It returns True only when a colour survives the 600-pixel check. The circle is still set
    ''' whenever Hough finds one.
    ''' </summary>
    Public Shared Function DetectCircle(warpCalibration As WarpCalibration, img As Mat, ByRef cercle As CircleSegment, ByRef joueur As Integer, ByRef nombreCerclesHough As Integer, ByRef p1 As Integer, ByRef p2 As Integer,
                                        Optional param2Hough As Double = 12,
                                        Optional secondePasse As Boolean = False,
                                        Optional centreAttenduX As Double = -1,
                                        Optional centreAttenduY As Double = -1,
                                        Optional decentrageMaxPremierePasse As Double = -1) As Boolean
        joueur = 0
        nombreCerclesHough = 0
        p1 = 0
        p2 = 0
        If img Is Nothing OrElse img.Empty() Then Return False
        Using gris As New Mat()
            Using traite As New Mat()
                Cv2.CvtColor(img, gris, ColorConversionCodes.BGR2GRAY)
                If secondePasse Then
                    Using clahe As CLAHE = Cv2.CreateCLAHE(2.0, New OpenCvSharp.Size(8, 8))
                        clahe.Apply(gris, traite)
                    End Using
                Else
                    ' Without CLAHE the grey image is copied, so both branches blur traite in
                    ' place.
                    gris.CopyTo(traite)
                End If
                If secondePasse Then
                    Cv2.GaussianBlur(traite, traite, New OpenCvSharp.Size(3, 3), 0.8, 0.0, BorderTypes.Default)
                Else
                    Cv2.GaussianBlur(traite, traite, New OpenCvSharp.Size(5, 5), 1.2, 0.0, BorderTypes.Default)
                End If
                Dim cercles As CircleSegment() = Cv2.HoughCircles(traite, HoughModes.Gradient, 1.0, 20.0, 80.0, param2Hough, 30, 48)
                If cercles Is Nothing OrElse cercles.Length = 0 Then Return False
                nombreCerclesHough = cercles.Length
                cercle = cercles(0)
                ' The candidate nearest the expected centre, measured in both coordinates,
                ' replaces Hough's first circle when this is the second pass, or when that first
                ' circle is off vertically by more than the allowed distance. Both cases need an
                ' expected centre.
                If (secondePasse OrElse (decentrageMaxPremierePasse > 0 AndAlso centreAttenduY >= 0 AndAlso Math.Abs(cercles(0).Center.Y - centreAttenduY) > decentrageMaxPremierePasse)) AndAlso centreAttenduX >= 0 AndAlso centreAttenduY >= 0 Then
                    Dim meilleureDistance As Double = Double.MaxValue
                    For Each candidat As CircleSegment In cercles
                        Dim ecartX As Double = candidat.Center.X - centreAttenduX
                        Dim ecartY As Double = candidat.Center.Y - centreAttenduY
                        Dim distance As Double = Math.Sqrt(ecartX * ecartX + ecartY * ecartY)
                        If distance < meilleureDistance Then
                            meilleureDistance = distance
                            cercle = candidat
                        End If
                    Next
                End If
                joueur = DetectColorCircle(warpCalibration, img, cercle, p1, p2)
                If joueur = 1 OrElse joueur = 2 Then
                    Dim pixelsJoueur As Integer = If(joueur = 1, p1, p2)
                    ' A radius-35 circle has an inner disc of about π·24.5² ≈ 1886 pixels, so
                    ' roughly a third of it must match the colour.
                    If pixelsJoueur < 600 Then
                        joueur = 0
                    End If
                End If
                Return joueur = 1 OrElse joueur = 2
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Hue in degrees, 0 to 360, from the usual max/min formula, or -1 for grey. For example,
    ''' (200,100,50) has range 150, and 60 × 50/150 gives 20°.
    ''' </summary>
    Private Shared Function TeinteRvb(r As Double, g As Double, b As Double) As Double
        Dim maximum As Double = Math.Max(r, Math.Max(g, b))
        Dim minimum As Double = Math.Min(r, Math.Min(g, b))
        Dim etendue As Double = maximum - minimum
        If etendue <= 0 Then Return -1
        Dim teinte As Double
        If maximum = r Then
            teinte = 60 * ((g - b) / etendue)
        ElseIf maximum = g Then
            teinte = 60 * ((b - r) / etendue) + 120
        Else
            teinte = 60 * ((r - g) / etendue) + 240
        End If
        If teinte < 0 Then
            teinte += 360
        End If
        Return teinte
    End Function

    ''' <summary>
    ''' Shortest angular gap between two hues. For example, 350° and 10° differ by 340, which is
    ''' above 180, so the gap is 20.
    ''' </summary>
    Private Shared Function EcartTeintes(h1 As Double, h2 As Double) As Double
        Dim ecart As Double = Math.Abs(h1 - h2) Mod 360
        If Not ecart > 180 Then Return ecart
        Return 360 - ecart
    End Function

    ''' <summary>
    ''' Saturation (max−min)/max, or 0 for black. For example, (200,100,50) gives 0.75.
    ''' </summary>
    Private Shared Function SaturationRvb(r As Integer, g As Integer, b As Integer) As Double
        Dim maximum As Integer = Math.Max(r, Math.Max(g, b))
        Dim minimum As Integer = Math.Min(r, Math.Min(g, b))
        If maximum = 0 Then Return 0
        Return (maximum - minimum) / maximum
    End Function

    ''' <summary>
    ''' Classifies a circle from the pixels within 0.7 radius. A pixel counts for a colour when it
    ''' lies within 75 RGB units of that colour and nearer to it than to the other. A colour wins
    ''' with at least 15% of the disc and more pixels than the other; otherwise the result is 0.
    ''' p1Result and p2Result return the counts. Two saturation tests can affirm a light checker,
    ''' which turns a player-two reading into player one and moves all counted pixels to p1.
    ''' </summary>
    Public Shared Function DetectColorCircle(warpCalibration As WarpCalibration, img As Mat, cercle As CircleSegment, ByRef p1Result As Integer, ByRef p2Result As Integer) As Integer
        p1Result = 0
        p2Result = 0
        Dim nbP1 As Integer = 0
        Dim nbP2 As Integer = 0
        Dim total As Integer = 0
        Dim centreX As Double = cercle.Center.X
        Dim centreY As Double = cercle.Center.Y
        Dim rayon As Double = cercle.Radius * 0.7
        Dim rayonCarre As Double = rayon * rayon
        Dim claire As Color = warpCalibration.Checker.Player1Color
        Dim foncee As Color = warpCalibration.Checker.Player2Color
        Dim rClaire As Integer = claire.R
        Dim vClaire As Integer = claire.G
        Dim bClaire As Integer = claire.B
        Dim rFoncee As Integer = foncee.R
        Dim vFoncee As Integer = foncee.G
        Dim bFoncee As Integer = foncee.B
        Dim exclureFond As Boolean = ActiverExclusionFondCouleurJ1
        Dim fond As Color = warpCalibration.FondColor
        Dim rFond As Integer = fond.R
        Dim vFond As Integer = fond.G
        Dim bFond As Integer = fond.B
        Dim pixelsFond As Integer = 0
        ' Saturation and channel sums cover every inner-disc pixel, matched or not.
        Dim mesurerSaturation As Boolean = ActiverSaturationContreFoncee OrElse ActiverClaireSatureeContreFoncee
        Dim sommeSaturation As Double = 0
        Dim sommeR As Double = 0
        Dim sommeV As Double = 0
        Dim sommeB As Double = 0
        Dim yMin As Integer = Math.Max(0, CInt(Math.Floor(centreY - rayon)))
        Dim yMax As Integer = Math.Min(img.Height - 1, CInt(Math.Ceiling(centreY + rayon)))
        Dim xMin As Integer = Math.Max(0, CInt(Math.Floor(centreX - rayon)))
        Dim xMax As Integer = Math.Min(img.Width - 1, CInt(Math.Ceiling(centreX + rayon)))
        For y As Integer = yMin To yMax
            For x As Integer = xMin To xMax
                Dim ecartX As Double = x - centreX
                Dim ecartY As Double = y - centreY
                If ecartX * ecartX + ecartY * ecartY > rayonCarre Then Continue For
                Dim pixel As Vec3b = img.At(Of Vec3b)(y, x)
                Dim bleu As Integer = pixel.Item0
                Dim vert As Integer = pixel.Item1
                Dim rouge As Integer = pixel.Item2
                ' Squared distances fit in Integer, at most 3 × 255² = 195075.
                Dim distanceClaire As Integer = (rouge - rClaire) * (rouge - rClaire) + (vert - vClaire) * (vert - vClaire) + (bleu - bClaire) * (bleu - bClaire)
                Dim distanceFoncee As Integer = (rouge - rFoncee) * (rouge - rFoncee) + (vert - vFoncee) * (vert - vFoncee) + (bleu - bFoncee) * (bleu - bFoncee)
                ' Equal distances, or pixels beyond both tolerances, count for neither colour.
                If distanceClaire <= ToleranceRvbCarre AndAlso distanceClaire < distanceFoncee Then
                    If exclureFond Then
                        If (rouge - rFond) * (rouge - rFond) + (vert - vFond) * (vert - vFond) + (bleu - bFond) * (bleu - bFond) < distanceClaire Then
                            pixelsFond += 1
                            nbP1 += 1
                        Else
                            nbP1 += 1
                        End If
                    Else
                        nbP1 += 1
                    End If
                ElseIf distanceFoncee <= ToleranceRvbCarre AndAlso distanceFoncee < distanceClaire Then
                    nbP2 += 1
                End If
                If mesurerSaturation Then
                    Dim maxCanal As Integer = Math.Max(rouge, Math.Max(vert, bleu))
                    If maxCanal > 0 Then
                        sommeSaturation += (maxCanal - Math.Min(rouge, Math.Min(vert, bleu))) / maxCanal
                    End If
                    sommeR += rouge
                    sommeV += vert
                    sommeB += bleu
                End If
                total += 1
            Next
        Next
        ' A disc with no pixel inside the image returns 0 with zero counts.
        If total = 0 Then Return 0
        Dim fractionP1 As Double = nbP1 / total
        Dim fractionP2 As Double = nbP2 / total
        p1Result = nbP1
        p2Result = nbP2
        Dim claireAffirmee As Boolean = False
        Dim saturationClaire As Double = SaturationRvb(rClaire, vClaire, bClaire)
        Dim saturationFoncee As Double = SaturationRvb(rFoncee, vFoncee, bFoncee)
        Dim saturationDisque As Double = sommeSaturation / total
        Dim seuilSaturation As Double = Math.Min(SeuilSaturationDameFoncee, (saturationClaire + saturationFoncee) / 2)
        ' First affirmation: player two is at least 0.1 more saturated, the disc's mean saturation
        ' is below min(0.25, midpoint), under half the disc is P2, and grey deviation is at most
        ' 40. For example, calibration saturations 0.1 and 0.5 give a threshold of 0.25, so a disc
        ' at 0.18 with 30% P2 and low texture is affirmed.
        If saturationFoncee - saturationClaire >= EcartSaturationEtalonnageMin AndAlso saturationDisque < seuilSaturation AndAlso fractionP2 < FractionP2MajoritaireFoncee Then
            claireAffirmee = True
            If EcartTypeGrisDisque(img, cercle, 0.6) > EcartTypeGrisMaxClaireOmbre Then
                claireAffirmee = False
            End If
        End If
        ' Mirror test: player one is the more saturated colour, the disc is above the midpoint,
        ' and its mean hue is within 20° of player one. A grey mean has hue -1, which makes the
        ' gap 999, so it fails.
        If Not claireAffirmee Then
            Dim saturationClaireSat As Double = SaturationRvb(rClaire, vClaire, bClaire)
            Dim saturationFonceeSat As Double = SaturationRvb(rFoncee, vFoncee, bFoncee)
            If saturationClaireSat - saturationFonceeSat >= EcartSaturationEtalonnageMin Then
                Dim saturationMoyenne As Double = sommeSaturation / total
                Dim seuilMilieu As Double = (saturationClaireSat + saturationFonceeSat) / 2
                Dim teinteDisque As Double = TeinteRvb(sommeR / total, sommeV / total, sommeB / total)
                Dim teinteClaire As Double = TeinteRvb(rClaire, vClaire, bClaire)
                Dim ecartTeinte As Double = If(teinteDisque >= 0 AndAlso teinteClaire >= 0, EcartTeintes(teinteDisque, teinteClaire), 999)
                If saturationMoyenne > seuilMilieu AndAlso ecartTeinte <= EcartTeinteMaxClaireSaturee Then
                    claireAffirmee = True
                End If
            End If
        End If
        ' A player-one majority still reads as player two when P2 reaches 100 pixels and 20% of
        ' P1, unless light is affirmed. For example, 1200 P1 with 300 P2 (above 240) gives 2,
        ' while 200 P2 gives 1.
        If fractionP1 >= 0.15 AndAlso fractionP1 > fractionP2 Then
            If nbP2 >= MinimumPixelsCouleurIncertain AndAlso nbP2 >= FractionPixelsPileSommet * nbP1 Then
                If claireAffirmee Then
                    p1Result = nbP1 + nbP2
                    p2Result = 0
                    Return 1
                End If
                Return 2
            End If
            Return 1
        ElseIf fractionP2 >= 0.15 AndAlso fractionP2 > fractionP1 Then
            If claireAffirmee Then
                p1Result = nbP1 + nbP2
                p2Result = 0
                Return 1
            End If
            Return 2
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Upper bound on checkers of a colour in a zone from the game state. damesMaximum wins when
    ''' given. Otherwise the expected count is used for the side not to move, and 5 for everything
    ''' else. An invalid zone or colour also gives 5.
    ''' </summary>
    Public Shared Function DamesPossiblesSelonPartie(numeroZone As Integer, couleur As Integer, damesAttendues(,) As Integer, joueurAuTrait As Integer, damesMaximum(,) As Integer) As Integer
        If numeroZone < 1 OrElse numeroZone > 24 OrElse (couleur <> 1 AndAlso couleur <> 2) Then Return 5
        If damesMaximum IsNot Nothing Then Return damesMaximum(numeroZone, couleur)
        If damesAttendues IsNot Nothing Then
            If joueurAuTrait = 1 OrElse joueurAuTrait = 2 Then
                If couleur <> joueurAuTrait Then
                    Return damesAttendues(numeroZone, couleur)
                End If
            End If
        End If
        Return 5
    End Function

    ''' <summary>
    ''' Guard checked before recolouring slot k. If the game allows fewer than k+1 checkers of that
    ''' colour in the zone, the slot is cleared instead and True tells the caller to skip the
    ''' recolour. Without any game array it returns False.
    ''' </summary>
    Private Shared Function RecoloriageHorsPartie(zone As ZoneDetectionResult, k As Integer, couleur As Integer, damesAttendues(,) As Integer, joueurAuTrait As Integer, damesMaximum(,) As Integer, regle As String) As Boolean
        If damesMaximum Is Nothing AndAlso damesAttendues Is Nothing Then Return False
        Dim possibles As Integer = DamesPossiblesSelonPartie(zone.NumeroZone, couleur, damesAttendues, joueurAuTrait, damesMaximum)
        If k + 1 <= possibles Then Return False
        Dim slot As SlotDetectionResult = zone.Slots(k)
        slot.Etat = 0
        slot.RecupereeParContinuite = False
        Return True
    End Function

    ''' <summary>
    ''' Colour of the nearest coloured slot above slotIndex, or 0 if there is none.
    ''' </summary>
    Private Shared Function CouleurDameAuDessus(zone As ZoneDetectionResult, slotIndex As Integer) As Integer
        For i As Integer = slotIndex + 1 To zone.Slots.Count - 1
            Dim etat As Integer = zone.Slots(i).Etat
            If etat = 1 OrElse etat = 2 Then Return etat
        Next
        Return 0
    End Function

    ''' <summary>
    ''' An uncertain slot below a coloured checker takes the nearest colour above it, when the game
    ''' allows i+1 checkers of that colour in the zone, or when no game data is given. For example,
    ''' [3,3,2,0,0] becomes [2,2,2,0,0]. With damesMaximum 1 for colour 2, slot 1 stays uncertain
    ''' and slot 0 becomes 2.
    ''' </summary>
    Public Shared Sub ResoudreIncertainsPorteurs(zones As List(Of ZoneDetectionResult), Optional damesAttendues(,) As Integer = Nothing, Optional joueurAuTrait As Integer = 0, Optional damesMaximum(,) As Integer = Nothing)
        For Each zone As ZoneDetectionResult In zones
            For i As Integer = zone.Slots.Count - 2 To 0 Step -1
                Dim slot As SlotDetectionResult = zone.Slots(i)
                If slot.Etat = 3 Then
                    Dim couleurDessus As Integer = CouleurDameAuDessus(zone, i)
                    If couleurDessus <> 0 Then
                        If (damesMaximum Is Nothing AndAlso damesAttendues Is Nothing) OrElse i + 1 <= DamesPossiblesSelonPartie(zone.NumeroZone, couleurDessus, damesAttendues, joueurAuTrait, damesMaximum) Then
                            slot.Etat = couleurDessus
                            slot.RecupereeParContinuite = True
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' A coloured slot between two slots of the other colour takes their colour, unless the game
    ''' caps that colour below its height, in which case it is cleared. For example, [1,2,1] becomes
    ''' [1,1,1]. The top-of-stack correction then runs on the result.
    ''' </summary>
    Public Shared Sub CorrigerCouleurEnSandwich(zones As List(Of ZoneDetectionResult), Optional damesAttendues(,) As Integer = Nothing, Optional joueurAuTrait As Integer = 0, Optional damesMaximum(,) As Integer = Nothing)
        For Each zone As ZoneDetectionResult In zones
            For i As Integer = 1 To zone.Slots.Count - 2
                Dim slot As SlotDetectionResult = zone.Slots(i)
                If slot.Etat = 1 OrElse slot.Etat = 2 Then
                    Dim couleurDessous As Integer = zone.Slots(i - 1).Etat
                    Dim couleurDessus As Integer = zone.Slots(i + 1).Etat
                    If couleurDessous = 1 OrElse couleurDessous = 2 Then
                        If couleurDessous = couleurDessus AndAlso couleurDessous <> slot.Etat AndAlso Not RecoloriageHorsPartie(zone, i, couleurDessous, damesAttendues, joueurAuTrait, damesMaximum, "le sandwich") Then
                            slot.Etat = couleurDessous
                            slot.RecupereeParContinuite = True
                        End If
                    End If
                End If
            Next
        Next
        CorrigerCouleurSommetDePile(zones, damesAttendues, joueurAuTrait, damesMaximum)
    End Sub

    ''' <summary>
    ''' A coloured slot over the other colour, and not continued above by its own colour, takes the
    ''' colour below in two cases. It needs at least 100 pixels of that colour. Then either the game
    ''' expects that colour but not the read one, or those pixels reach 20% of the read colour's.
    ''' For example, read 2 over a stack of 1, with P2 900 and P1 200 (above 180), becomes 1. The
    ''' game cap check still applies.
    ''' </summary>
    Public Shared Sub CorrigerCouleurSommetDePile(zones As List(Of ZoneDetectionResult), Optional damesAttendues(,) As Integer = Nothing, Optional joueurAuTrait As Integer = 0, Optional damesMaximum(,) As Integer = Nothing)
        For Each zone As ZoneDetectionResult In zones
            For i As Integer = 1 To zone.Slots.Count - 1
                Dim slot As SlotDetectionResult = zone.Slots(i)
                If slot.Etat = 1 OrElse slot.Etat = 2 Then
                    Dim couleurDessous As Integer = zone.Slots(i - 1).Etat
                    If couleurDessous = 1 OrElse couleurDessous = 2 Then
                        If couleurDessous <> slot.Etat Then
                            If i + 1 >= zone.Slots.Count OrElse zone.Slots(i + 1).Etat <> slot.Etat Then
                                Dim pixelsPile As Integer = If(couleurDessous = 1, slot.PixelsP1, slot.PixelsP2)
                                Dim pixelsLus As Integer = If(slot.Etat = 1, slot.PixelsP1, slot.PixelsP2)
                                If pixelsPile >= MinimumPixelsCouleurIncertain Then
                                    If (damesAttendues IsNot Nothing AndAlso zone.NumeroZone >= 1 AndAlso zone.NumeroZone <= 24 AndAlso damesAttendues(zone.NumeroZone, couleurDessous) > 0 AndAlso damesAttendues(zone.NumeroZone, slot.Etat) = 0) OrElse Not pixelsPile < FractionPixelsPileSommet * pixelsLus Then
                                        If Not RecoloriageHorsPartie(zone, i, couleurDessous, damesAttendues, joueurAuTrait, damesMaximum, "le sommet de pile") Then
                                            slot.Etat = couleurDessous
                                            slot.RecupereeParContinuite = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' For zones showing both colours, the game picks the wrong colour. It is the one the game does
    ''' not expect there; when the game expects neither, it is the colour of the side not to move.
    ''' When both are expected, nothing changes. Wrong slots take the right colour with at least 100
    ''' pixels of it, and otherwise become uncertain. Slots above the game's allowance are cleared
    ''' instead.
    ''' </summary>
    Public Shared Sub CorrigerFlecheMixteSelonPartie(zones As List(Of ZoneDetectionResult), damesAttendues(,) As Integer, joueurAuTrait As Integer, Optional damesMaximum(,) As Integer = Nothing)
        If damesAttendues Is Nothing Then Return
        For Each zone As ZoneDetectionResult In zones
            Dim numero As Integer = zone.NumeroZone
            If numero < 1 OrElse numero > 24 Then Continue For
            If Not zone.Slots.Any(Function(s) s.Etat = 1) Then Continue For
            If Not zone.Slots.Any(Function(s) s.Etat = 2) Then Continue For
            Dim couleurFausse As Integer = 0
            If damesAttendues(numero, 1) > 0 AndAlso damesAttendues(numero, 2) = 0 Then
                couleurFausse = 2
            ElseIf damesAttendues(numero, 2) > 0 AndAlso damesAttendues(numero, 1) = 0 Then
                couleurFausse = 1
            ElseIf damesAttendues(numero, 1) = 0 AndAlso damesAttendues(numero, 2) = 0 Then
                If joueurAuTrait = 1 OrElse joueurAuTrait = 2 Then
                    couleurFausse = 3 - joueurAuTrait
                End If
            End If
            If couleurFausse <> 0 Then
                Dim couleurJuste As Integer = 3 - couleurFausse
                For i As Integer = 0 To zone.Slots.Count - 1
                    Dim slot As SlotDetectionResult = zone.Slots(i)
                    If slot.Etat = couleurFausse AndAlso Not RecoloriageHorsPartie(zone, i, couleurJuste, damesAttendues, joueurAuTrait, damesMaximum, "la flèche mixte") Then
                        If If(couleurJuste = 1, slot.PixelsP1, slot.PixelsP2) >= MinimumPixelsCouleurIncertain Then
                            slot.Etat = couleurJuste
                            slot.RecupereeParContinuite = True
                        Else
                            slot.Etat = 3
                            slot.CercleCouleurInconnue = True
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' For the side not to move, a zone where the game expects two or more of its checkers is
    ''' rewritten outright: the first n slots take its colour and the rest are emptied. For example,
    ''' 3 expected gives [c,c,c,0,0]. Zones expecting one or none are left to detection.
    ''' </summary>
    Public Shared Sub TenirPointsFaitsDuCampImmobile(zones As List(Of ZoneDetectionResult), damesAttendues(,) As Integer, joueurAuTrait As Integer)
        If damesAttendues Is Nothing Then Return
        If joueurAuTrait <> 1 AndAlso joueurAuTrait <> 2 Then Return
        Dim campImmobile As Integer = 3 - joueurAuTrait
        For Each zone As ZoneDetectionResult In zones
            Dim numero As Integer = zone.NumeroZone
            If numero < 1 OrElse numero > 24 Then Continue For
            Dim nbDames As Integer = damesAttendues(numero, campImmobile)
            If nbDames >= 2 Then
                For i As Integer = 0 To zone.Slots.Count - 1
                    Dim slot As SlotDetectionResult = zone.Slots(i)
                    Dim etatAttendu As Integer = If(i < nbDames, campImmobile, 0)
                    If slot.Etat <> etatAttendu Then
                        slot.Etat = etatAttendu
                        slot.CercleCouleurInconnue = False
                        slot.RecupereeParContinuite = etatAttendu <> 0
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Short label for a state; anything other than 1, 2 or 3 reads as VIDE.
    ''' </summary>
    Private Shared Function EtatCourt(etat As Integer) As String
        Select Case etat
            Case 1
                Return "J1"
            Case 2
                Return "J2"
            Case 3
                Return "INC"
            Case Else
                Return "VIDE"
        End Select
    End Function

    ''' <summary>
    ''' Runs the game-based corrections in order: fixed points of the side not to move, mixed zones,
    ''' sandwich and top-of-stack colours, then uncertain slots carrying a checker. It then clears
    ''' uncertain slots in single-coloured zones whose colour is already at its cap. Zones with both
    ''' colours, or with no colour, keep their uncertain slots.
    ''' </summary>
    Public Shared Sub EliminerIncertainsImpossiblesParZone(zones As List(Of ZoneDetectionResult), Optional totalMaxJ1 As Integer = 15, Optional totalMaxJ2 As Integer = 15, Optional damesAttendues(,) As Integer = Nothing, Optional joueurAuTrait As Integer = 0, Optional damesMaximum(,) As Integer = Nothing)
        TenirPointsFaitsDuCampImmobile(zones, damesAttendues, joueurAuTrait)
        CorrigerFlecheMixteSelonPartie(zones, damesAttendues, joueurAuTrait, damesMaximum)
        CorrigerCouleurEnSandwich(zones, damesAttendues, joueurAuTrait, damesMaximum)
        ResoudreIncertainsPorteurs(zones, damesAttendues, joueurAuTrait, damesMaximum)
        Dim n1 As Integer = 0
        Dim n2 As Integer = 0
        For Each z In zones
            For Each s In z.Slots
                If s.Etat = 1 Then
                    n1 += 1
                ElseIf s.Etat = 2 Then
                    n2 += 1
                End If
            Next
        Next
        For Each zone As ZoneDetectionResult In zones
            Dim aJ1 As Boolean = False
            Dim aJ2 As Boolean = False
            For Each slot As SlotDetectionResult In zone.Slots
                If slot.Etat = 1 Then
                    aJ1 = True
                ElseIf slot.Etat = 2 Then
                    aJ2 = True
                End If
            Next
            If Not aJ1 OrElse Not aJ2 Then
                For i As Integer = 0 To zone.Slots.Count - 1
                    Dim slot As SlotDetectionResult = zone.Slots(i)
                    If slot.Etat = 3 Then
                        If aJ1 Then
                            If n1 >= totalMaxJ1 Then
                                slot.Etat = 0
                            End If
                        ElseIf aJ2 AndAlso n2 >= totalMaxJ2 Then
                            slot.Etat = 0
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps zone numbers to calibration rectangles, using every other index. Zones 1 to 6 take
    ''' right rectangles 11, 9 … 1; 7 to 12 take left 11 … 1; 13 to 18 take left 0 … 10; 19 to 24
    ''' take right 0 … 10. Any other number throws.
    ''' </summary>
    Public Shared Function GetDetectionZone(warpCalibration As WarpCalibration, numero As Integer) As WarpRectangle
        Select Case numero
            Case 1 To 6
                Return warpCalibration.RightRectangles(13 - numero * 2)
            Case 7 To 12
                Return warpCalibration.LeftRectangles(25 - numero * 2)
            Case 13 To 18
                Return warpCalibration.LeftRectangles((numero - 13) * 2)
            Case 19 To 24
                Return warpCalibration.RightRectangles((numero - 19) * 2)
            Case Else
                Throw New ArgumentOutOfRangeException("numero")
        End Select
    End Function

    ''' <summary>
    ''' Mutable per-slot result shared by every pass. Etat is 0 empty, 1 or 2 a colour, 3 uncertain.
    ''' Cercle is in slot coordinates with radius 0 when absent. The pixel counts come from
    ''' DetectColorCircle, and the flags record how a state was obtained. The last four fields keep
    ''' a player-two circle rejected as background.
    ''' </summary>
    Public Class SlotDetectionResult
        Public Property Etat As Integer
        Public Property HoughCount As Integer
        Public Property Cercle As CircleSegment
        Public Property PixelsP1 As Integer
        Public Property PixelsP2 As Integer
        Public Property RecupereeSecondePasse As Boolean
        Public Property RecupereeParContinuite As Boolean
        Public Property CercleCouleurInconnue As Boolean
        Public Property RejeteDecorIntact As Boolean
        Public Property CercleRejeteFond As CircleSegment
        ''' <summary>
        ''' Stays -1 until a background rejection records its fraction.
        ''' </summary>
        Public Property FractionFondRejet As Double = -1
        Public Property PixelsP1Rejete As Integer
        Public Property PixelsP2Rejete As Integer
    End Class

    ''' <summary>
    ''' One zone's slots, listed from slot 0 upward, plus the anomaly flag set by
    ''' DetectCirclesInZone.
    ''' </summary>
    Public Class ZoneDetectionResult
        Public Property NumeroZone As Integer
        Public Property Slots As New List(Of SlotDetectionResult)
        Public Property Anomalie As Boolean
        Public Property JoueurAttendu As Integer
    End Class

    ''' <summary>
    ''' One circle found in the strip by DetecterDamesBarre, with its DetectColorCircle state.
    ''' </summary>
    Public Class CercleBarreResult
        Public Property Cercle As CircleSegment
        Public Property Etat As Integer
    End Class

    ''' <summary>
    ''' Strip detection result: WhiteCount tallies state 1, BlackCount state 2, and Cercles lists
    ''' every circle, including state 0.
    ''' </summary>
    Public Class BarDetectionResult
        Public Property WhiteCount As Integer
        Public Property BlackCount As Integer
        Public Property Cercles As New List(Of CercleBarreResult)
    End Class

    ''' <summary>
    ''' Snapshot of a slot before a second-pass recovery, with its rollback score, so
    ''' CompleterDamesParSecondePasse can restore the slot exactly.
    ''' </summary>
    Private Class RecuperationSecondePasse
        Public Property Zone As ZoneDetectionResult
        Public Property NumeroSlot As Integer
        Public Property PixelsCouleur As Integer
        Public Property EtatAvant As Integer
        Public Property CercleAvant As CircleSegment
        Public Property HoughAvant As Integer
        Public Property P1Avant As Integer
        Public Property P2Avant As Integer
    End Class
End Class
