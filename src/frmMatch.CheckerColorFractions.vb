Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

#Region "Déclarations"

    ' Écart minimal de chromaticité entre la teinte sombre de flèche et la
    ' couleur de dame du joueur 2 (cf. FonceeSousDeDeTeinteFleche).
    Private Const MargeTeinteDameSousDe As Double = 0.035
    ''' <summary>
    ''' A light disc with at least 2 % of pixels darker than ToleranceCouleurVideauBande is taken
    ''' for a die or an empty arrow, not a checker.
    ''' </summary>
    Private Const FractionTacheSombreMaxClaire As Double = 0.02

    ' Cache des disques de dames de la photo prétraitée, rempli par
    ' SlotsAvecDameVueSurPhoto puis consulté par CandidatDeEstUneDame. SEULS
    ' les disques retenus comme dames (tous filtres passés) y sont consignés,
    ' de sorte qu'un cercle qui ne serait PAS une dame ne peut servir à
    ' "accepter" une grosse dame candidate qui le chevaucherait.
    Private _disquesDamesVuesPhoto As List(Of (cx As Double, cy As Double, rayon As Double, point As Integer, etage As Integer))

    ''' <summary>
    ''' Luminance threshold (0 to 255) below which FractionTacheSombreDisque counts a pixel as dark.
    ''' </summary>
    ' Private Const ToleranceCouleurVideauBande As Double = 90
    ' Private Const MargeBordVideauCoupe As Double = 12

#End Region

#Region "Couleur moyenne"

    Private Function FractionJ1HorsFondDisque(img As Mat, cercle As CircleSegment) As Double

        ' Without a calibrated background colour the J1 share cannot be separated from the board,
        ' so -1 is returned and callers skip the test.
        If Not _warpCalibration.IsCalibratedFond Then Return -1

        Dim colJ1 As Color = _warpCalibration.Checker.Player1Color
        Dim colJ2 As Color = _warpCalibration.Checker.Player2Color
        Dim colFond As Color = _warpCalibration.FondColor
        Dim rayonMoyen As Double = cercle.Radius * 0.7  ' 70% du rayon pour éviter le bord extrême
        Dim rayonMoyen2 As Double = rayonMoyen * rayonMoyen

        Dim total As Integer = 0
        Dim compteJ1 As Integer = 0

        For y As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.Y - rayonMoyen))) To Math.Min(img.Height - 1, CInt(Math.Ceiling(cercle.Center.Y + rayonMoyen)))
            For x As Integer = Math.Max(0, CInt(Math.Floor(cercle.Center.X - rayonMoyen))) To Math.Min(img.Width - 1, CInt(Math.Ceiling(cercle.Center.X + rayonMoyen)))
                Dim dx As Double = x - cercle.Center.X
                Dim dy As Double = y - cercle.Center.Y
                If dx * dx + dy * dy <= rayonMoyen2 Then
                    total += 1

                    Dim pixelColor As Vec3b = img.At(Of Vec3b)(y, x)
                    Dim b As Integer = pixelColor.Item0
                    Dim g As Integer = pixelColor.Item1
                    Dim r As Integer = pixelColor.Item2

                    Dim distJ1 As Double = Math.Sqrt((r - colJ1.R) ^ 2 + (g - colJ1.G) ^ 2 + (b - colJ1.B) ^ 2)
                    Dim distJ2 As Double = Math.Sqrt((r - colJ2.R) ^ 2 + (g - colJ2.G) ^ 2 + (b - colJ2.B) ^ 2)
                    Dim distFond As Double = Math.Sqrt((r - colFond.R) ^ 2 + (g - colFond.G) ^ 2 + (b - colFond.B) ^ 2)

                    ' Compte pixels très proches de la couleur J1 ET plus proches que J2 ET que la couleur de fond
                    If distJ1 <= 75 AndAlso distJ1 < distJ2 AndAlso distJ1 <= distFond Then
                        compteJ1 += 1
                    End If
                End If
            Next
        Next

        ' -1 when the inner disc falls entirely outside the image.
        If total = 0 Then Return -1
        Return compteJ1 / total

    End Function

    ''' <summary>
    ''' Distance euclidienne entre le triplet de couleurs (<paramref name="r"/>,
    ''' <paramref name="g"/>, <paramref name="b"/>) et la couleur
    ''' <paramref name="c"/>.
    ''' </summary>
    Private Shared Function DistanceCouleur(r As Integer, g As Integer, b As Integer, c As Color) As Double

        Return Math.Sqrt((r - c.R) ^ 2 + (g - c.G) ^ 2 + (b - c.B) ^ 2)

    End Function

    ''' <summary>
    ''' Fraction des pixels du disque (<paramref name="centre"/>,
    ''' <paramref name="rayon"/>) de <paramref name="img"/> (BGR) proches de la
    ''' couleur de dé calibrée : la couleur de l'un des dés calibrés, à
    ''' condition d'être clairement distincte des couleurs de camp.
    ''' Sans couleur de dé calibrée et distincte des couleurs de camp, aucune
    ''' couleur de dé n'est identifiable : 0 est rendu dans ce cas.
    ''' </summary>
    ''' <param name="img">Photo prétraitée, couleurs BGR.</param>
    ''' <param name="centre">Centre du disque sur la photo prétraitée.</param>
    ''' <param name="rayon">Rayon du disque, en pixels de la photo prétraitée.</param>
    ''' <returns>Fraction comprise entre 0 et 1.</returns>
    Private Function FractionCouleurDeCalibreeDisque(img As Mat, centre As Point, rayon As Double) As Double

        If _warpCalibration Is Nothing OrElse img Is Nothing OrElse img.Empty() OrElse rayon <= 0 Then Return 0

        Dim colJ1 As Color = _warpCalibration.Checker.Player1Color
        Dim colJ2 As Color = _warpCalibration.Checker.Player2Color

        ' Couleurs de dé calibrées et suffisamment distinctes des couleurs de
        ' camp : faute de quoi aucune couleur de dé n'est identifiable et 0
        ' est rendu.
        Dim couleursDe As New List(Of Color)
        For Each case1 In {(_warpCalibration.IsCalibratedDice1, _warpCalibration.Dice1Color), (_warpCalibration.IsCalibratedDice2, _warpCalibration.Dice2Color)}
            If case1.Item1 Then
                Dim colDe As Color = case1.Item2
                ' A die colour within 60 of either camp colour would count checkers as dice, so it
                ' is left out.
                If DistanceCouleur(colDe.R, colDe.G, colDe.B, colJ1) >= 60 AndAlso
                   DistanceCouleur(colDe.R, colDe.G, colDe.B, colJ2) >= 60 Then
                    couleursDe.Add(colDe)
                End If
            End If
        Next
        ' With no usable die colour, 0 is returned and no disc is ever rejected as a die.
        If couleursDe.Count = 0 Then Return 0

        Dim rayon2 As Double = rayon * rayon

        Dim total As Integer = 0
        Dim compteDe As Integer = 0

        For y As Integer = Math.Max(0, CInt(Math.Floor(centre.Y - rayon))) To Math.Min(img.Height - 1, CInt(Math.Ceiling(centre.Y + rayon)))
            For x As Integer = Math.Max(0, CInt(Math.Floor(centre.X - rayon))) To Math.Min(img.Width - 1, CInt(Math.Ceiling(centre.X + rayon)))
                Dim dx As Double = x - centre.X
                Dim dy As Double = y - centre.Y
                If dx * dx + dy * dy <= rayon2 Then
                    total += 1

                    Dim pixelColor As Vec3b = img.At(Of Vec3b)(y, x)
                    Dim b As Integer = pixelColor.Item0
                    Dim g As Integer = pixelColor.Item1
                    Dim r As Integer = pixelColor.Item2

                    ' Compte pixels proches de l'une des couleurs de dé
                    ' calibrées ET plus proches d'elle que de la couleur du
                    ' camp le plus proche
                    Dim distCamp As Double = Math.Min(DistanceCouleur(r, g, b, colJ1), DistanceCouleur(r, g, b, colJ2))
                    For Each colDe In couleursDe
                        Dim distDe As Double = DistanceCouleur(r, g, b, colDe)
                        If distDe <= 80 AndAlso distDe < distCamp Then
                            compteDe += 1
                            ' A pixel counts once even when it is close to both die colours.
                            Exit For
                        End If
                    Next
                End If
            Next
        Next

        If total = 0 Then Return 0
        Return compteDe / total

    End Function

    ''' <summary>
    ''' Compare la teinte du disque de <paramref name="cercle"/> sur la
    ''' vignette <paramref name="vignette"/> (BGR, système de coordonnées de
    ''' la vignette) à la teinte de la flèche sombre
    ''' (<c>WarpCalibration.FlecheSombreColor</c>) et à la couleur de dame du
    ''' joueur 2 (<c>WarpCalibration.Checker.Player2Color</c>). Vrai si le
    ''' disque ressemble davantage à une flèche de couleur sombre qu'à une
    ''' dame du joueur 2.
    ''' </summary>
    Private Function FonceeSousDeDeTeinteFleche(vignette As Mat, cercle As CircleSegment) As Boolean

        If _warpCalibration Is Nothing OrElse Not _warpCalibration.IsCalibratedFlecheSombre OrElse
           Not _warpCalibration.Checker.IsCalibratedPlayer2 OrElse cercle.Radius <= 0 Then Return False

        ' Chromaticity ignores brightness. For example, (60, 30, 30) and (120, 60, 60) both give
        ' (0.5, 0.25, 0.25). Pure black maps to a neutral (1/3, 1/3, 1/3).
        Dim Normaliser = Function(rr As Double, vv As Double, bb As Double) As (Double, Double, Double)
                             Dim s As Double = rr + vv + bb
                             If s <= 0 Then Return (1 / 3, 1 / 3, 1 / 3)
                             Return (rr / s, vv / s, bb / s)
                         End Function
        Dim DistChroma = Function(c1 As (Double, Double, Double), c2 As (Double, Double, Double)) As Double
                             Return Math.Sqrt((c1.Item1 - c2.Item1) ^ 2 + (c1.Item2 - c2.Item2) ^ 2 + (c1.Item3 - c2.Item3) ^ 2)
                         End Function

        Dim colJ2 As Color = _warpCalibration.Checker.Player2Color
        Dim colSombre As Color = _warpCalibration.FlecheSombreColor
        Dim chromaJ2 As (Double, Double, Double) = Normaliser(colJ2.R, colJ2.G, colJ2.B)
        Dim chromaSombre As (Double, Double, Double) = Normaliser(colSombre.R, colSombre.G, colSombre.B)

        ' Si les couleurs de dame du joueur 2 et de flèche sombre sont quasi
        ' confondues, la comparaison n'est pas fiable.
        If DistChroma(chromaJ2, chromaSombre) < 0.1 Then Return False

        ' Teinte moyenne (normalisée) autour du centre du disque (70% du
        ' rayon), pour s'affranchir des bords du disque.
        Dim rayonMedian As Double = cercle.Radius * 0.7
        Dim sommeR As Double = 0, sommeV As Double = 0, sommeB As Double = 0
        Dim nb As Integer = 0
        For j As Integer = Math.Max(0, CInt(cercle.Center.Y - rayonMedian)) To Math.Min(vignette.Height - 1, CInt(cercle.Center.Y + rayonMedian))
            For i As Integer = Math.Max(0, CInt(cercle.Center.X - rayonMedian)) To Math.Min(vignette.Width - 1, CInt(cercle.Center.X + rayonMedian))
                Dim dx As Double = i - cercle.Center.X, dy As Double = j - cercle.Center.Y
                If dx * dx + dy * dy <= rayonMedian * rayonMedian Then
                    Dim pixelColor As Vec3b = vignette.At(Of Vec3b)(j, i)
                    sommeB += pixelColor.Item0 : sommeV += pixelColor.Item1 : sommeR += pixelColor.Item2 : nb += 1
                End If
            Next
        Next
        ' With no sampled pixel there is no hue to compare, so the disc is not rejected.
        If nb = 0 Then Return False
        Dim chromaDisque As (Double, Double, Double) = Normaliser(sommeR / nb, sommeV / nb, sommeB / nb)

        ' Le disque doit être plus proche de la teinte sombre que de la
        ' couleur de dame du joueur 2, d'au moins MargeTeinteDameSousDe.
        Dim distDisque_Sombre As Double = DistChroma(chromaDisque, chromaSombre)
        Dim distDisque_Dame As Double = DistChroma(chromaDisque, chromaJ2)
        ' For example, distances 0.12 to the player 2 colour and 0.08 to the dark arrow differ by
        ' 0.04, which is at least 0.035, so this returns true.
        Return (distDisque_Dame - distDisque_Sombre) >= MargeTeinteDameSousDe

    End Function

    ''' <summary>
    ''' Fraction des pixels du disque (<paramref name="centreX"/>,
    ''' <paramref name="centreY"/>, <paramref name="rayon"/> en pixels de la
    ''' photo prétraitée, BGR) dont la luminosité est inférieure à
    ''' <c>ToleranceCouleurVideauBande</c>. <c>-1</c> est rendu si l'image
    ''' n'est pas exploitable ou si le disque est hors de l'image.
    ''' </summary>
    Private Shared Function FractionTacheSombreDisque(src As Mat, centreX As Double, centreY As Double,
                                                      rayon As Double) As Double

        ' Only 8-bit BGR images are read. A radius of 1 px or less returns -1 rather than a
        ' meaningless fraction.
        If src Is Nothing OrElse src.Empty() OrElse src.Type() <> MatType.CV_8UC3 OrElse rayon <= 1 Then Return -1

        Dim x0 As Integer = Math.Max(0, CInt(Math.Floor(centreX - rayon)))
        Dim x1 As Integer = Math.Min(src.Width - 1, CInt(Math.Ceiling(centreX + rayon)))
        Dim y0 As Integer = Math.Max(0, CInt(Math.Floor(centreY - rayon)))
        Dim y1 As Integer = Math.Min(src.Height - 1, CInt(Math.Ceiling(centreY + rayon)))

        Dim rayon2 As Double = rayon * rayon

        Dim total As Integer = 0
        Dim compteSombre As Integer = 0

        For y As Integer = y0 To y1
            For x As Integer = x0 To x1
                Dim dx As Double = x - centreX
                Dim dy As Double = y - centreY
                If dx * dx + dy * dy <= rayon2 Then
                    Dim px As Vec3b = src.At(Of Vec3b)(y, x)
                    ' Luminosité perçue (BT.601)
                    Dim lum As Double = 0.114 * px.Item0 + 0.587 * px.Item1 + 0.299 * px.Item2
                    total += 1
                    If lum < frmMatch.ToleranceCouleurVideauBande Then compteSombre += 1
                End If
            Next
        Next

        If total = 0 Then Return -1
        Return compteSombre / total

    End Function

    ''' <summary>
    ''' Repère, sur la photo prétraitée <paramref name="analysisSrc"/>, les
    ''' emplacements de chaque flèche où une dame est vue, étage par étage.
    ''' Les slots de <paramref name="dejaExclus"/> sont tenus pour occupés.
    ''' Un disque est écarté s'il porte la couleur des dés, s'il est clair
    ''' avec une tache sombre, s'il n'a pas la couleur de la pile, s'il pose
    ''' une dame du camp qui n'est pas au trait sur une place vide, ou s'il
    ''' est décalé de l'axe de la pile. Les disques retenus sont consignés
    ''' dans <c>_disquesDamesVuesPhoto</c>.
    ''' </summary>
    Private Function SlotsAvecDameVueSurPhoto(analysisSrc As Mat, dejaExclus As List(Of OccupiedSlotRegion)) As List(Of OccupiedSlotRegion)

        Dim detectes As New List(Of OccupiedSlotRegion)
        ' Cache des disques de dames vus sur la photo prétraitée (rempli ici,
        ' consulté par CandidatDeEstUneDame). Seuls les disques retenus comme
        ' dames y sont ajoutés.
        _disquesDamesVuesPhoto = New List(Of (Double, Double, Double, Integer, Integer))

        ' The cache is reset before any early return, so CandidatDeEstUneDame never matches discs
        ' left over from a previous photo.
        If analysisSrc Is Nothing OrElse analysisSrc.Empty() OrElse _warpCalibration Is Nothing Then
            Return detectes
        End If

        Dim slotH As Integer = CInt(_warpCalibration.SlotHeight)
        If slotH <= 0 Then Return detectes

        Dim damesAttendues As Integer(,) = _damesAttenduesPourDes
        Dim damesMax As Integer(,) = _damesMaximumPourDes
        Dim campAuTrait As Integer = _campAuTraitPourDes
        Dim limitesImage As New Rect(0, 0, analysisSrc.Width, analysisSrc.Height)
        ' For example, slotH 50 gives a 65 px square thumbnail.
        Dim tailleVignette As Integer = CInt(slotH * 1.3)
        Dim ecartMaxCentre As Double = 0.4 * slotH
        Dim sessionJuge As SessionJugeMatch = Nothing
        Dim sessionOuverte As Boolean = False

        Dim journalRetenus As New List(Of String)
        Dim journalRejetes As New List(Of String)

        ' Pour chaque camp, vrai si ses dames attendues portent elles-mêmes la
        ' couleur calibrée des dés.
        Dim disquePresentAttenue As Boolean() = New Boolean(2) {}
        If damesAttendues IsNot Nothing Then
            Dim maxFractionDeCouleurs As Double() = New Double(2) {}
            Dim nbDisquesTrouves As Integer() = New Integer(2) {}
            Dim slotLePlusForme() As String = New String(2) {}
            For numPoint As Integer = 1 To 24
                Dim idxCamp As Integer = If(damesAttendues(numPoint, 1) > 0, 1, If(damesAttendues(numPoint, 2) > 0, 2, 0))
                If idxCamp = 0 Then Continue For
                ' At most 5 floors are sampled per point, matching the cap used for the main
                ' search.
                Dim nbDisquesAAnalyser As Integer = Math.Min(5, damesAttendues(numPoint, idxCamp))
                Dim slotH_Zone As Double = _warpCalibration.HauteurSlotZone(numPoint)
                If slotH_Zone <= 0 Then Continue For

                Dim zone As WarpRectangle = GetDetectionZone(numPoint)
                Dim xMin As Double = Math.Min(Math.Min(zone.P1.X, zone.P2.X), Math.Min(zone.P3.X, zone.P4.X))
                Dim xMax As Double = Math.Max(Math.Max(zone.P1.X, zone.P2.X), Math.Max(zone.P3.X, zone.P4.X))
                Dim yMin As Double = Math.Min(Math.Min(zone.P1.Y, zone.P2.Y), Math.Min(zone.P3.Y, zone.P4.Y))
                Dim yMax As Double = Math.Max(Math.Max(zone.P1.Y, zone.P2.Y), Math.Max(zone.P3.Y, zone.P4.Y))

                For etage As Integer = 0 To nbDisquesAAnalyser - 1
                    ' Points 13 to 24 stack downward from yMin and points 1 to 12 stack upward
                    ' from yMax. For example, with slotH_Zone 40, floor 2 of point 15 is centred
                    ' at yMin + 100.
                    Dim yCentre As Double = If(numPoint > 12, yMin + (etage + 0.5) * slotH_Zone, yMax - (etage + 0.5) * slotH_Zone)
                    Dim centreSlot As Point = New Point(CInt((xMin + xMax) / 2), CInt(yCentre))
                    If limitesImage.Contains(centreSlot) Then
                        Dim fractionDeCouleurs As Double = FractionCouleurDeCalibreeDisque(analysisSrc, centreSlot, slotH * 0.35)
                        ' The Is Nothing test records the first sample even when its fraction is
                        ' 0.
                        If fractionDeCouleurs > maxFractionDeCouleurs(idxCamp) OrElse slotLePlusForme(idxCamp) Is Nothing Then
                            maxFractionDeCouleurs(idxCamp) = fractionDeCouleurs
                            slotLePlusForme(idxCamp) = $"zone {numPoint} étage {etage}"
                        End If
                        nbDisquesTrouves(idxCamp) += 1
                    End If
                Next
            Next

            For idxCamp As Integer = 1 To 2
                ' A camp counts as die-coloured only if at least one of its sample centres fell
                ' inside the image and one sample reached the same 0.2 threshold used to reject
                ' dice.
                disquePresentAttenue(idxCamp) = nbDisquesTrouves(idxCamp) > 0 AndAlso
                                                maxFractionDeCouleurs(idxCamp) >= 0.2
            Next
        End If

        ' Résultats de détection conservés d'un étage à l'autre.
        Dim cercle As CircleSegment = Nothing
        Dim campDetecte As Integer = 0
        Dim indiceDetection As Integer = 0
        Dim pixelsJ1 As Integer = 0
        Dim pixelsJ2 As Integer = 0
        Dim scoreDecor1 As Double = 0
        Dim scoreDecor2 As Double = 0

        ' Recherche photographique de disques étage par étage, pour chaque zone.
        For numPoint As Integer = 1 To 24
            ' Nombre d'étages de dames à examiner.
            Dim nbDisquesAAnalyser As Integer = 5
            If damesAttendues IsNot Nothing Then
                ' Examine as many floors as the larger expected count, widened to the mover's
                ' maximum, capped at 5. For example, expected 2 and maximum 4 give 4 floors.
                nbDisquesAAnalyser = Math.Max(damesAttendues(numPoint, 1), damesAttendues(numPoint, 2))
                If damesMax IsNot Nothing AndAlso campAuTrait >= 1 AndAlso campAuTrait <= 2 Then
                    nbDisquesAAnalyser = Math.Max(nbDisquesAAnalyser, damesMax(numPoint, campAuTrait))
                End If
                nbDisquesAAnalyser = Math.Min(5, nbDisquesAAnalyser)
            End If
            If nbDisquesAAnalyser <= 0 Then Continue For

            Dim zone As WarpRectangle = GetDetectionZone(numPoint)
            Dim xMin As Double = Math.Min(Math.Min(zone.P1.X, zone.P2.X), Math.Min(zone.P3.X, zone.P4.X))
            Dim xMax As Double = Math.Max(Math.Max(zone.P1.X, zone.P2.X), Math.Max(zone.P3.X, zone.P4.X))
            Dim yMin As Double = Math.Min(Math.Min(zone.P1.Y, zone.P2.Y), Math.Min(zone.P3.Y, zone.P4.Y))
            Dim yMax As Double = Math.Max(Math.Max(zone.P1.Y, zone.P2.Y), Math.Max(zone.P3.Y, zone.P4.Y))

            Dim slotHZone As Double = _warpCalibration.HauteurSlotZone(numPoint)
            If slotHZone <= 0 Then Continue For

            Dim cx As Double = (xMin + xMax) / 2
            ' Couleur de la pile (0 : inconnue, 1 : claire, 2 : foncée)
            Dim campPile As Integer = 0
            ' Nombre de dames sur la flèche avant le coup (-1 : inconnu)
            Dim nbDamesAvantCoup As Integer = -1
            ' Abscisse de la dame de l'étage du dessous (-1 : inconnue)
            Dim cxDameDessous As Double = -1
            If damesAttendues IsNot Nothing Then
                nbDamesAvantCoup = Math.Max(damesAttendues(numPoint, 1), damesAttendues(numPoint, 2))
            End If

            For etage As Integer = 0 To nbDisquesAAnalyser - 1
                Dim estExclu As Boolean = dejaExclus IsNot Nothing AndAlso
                    dejaExclus.Any(Function(zoneExclue) zoneExclue.PointNumber = numPoint AndAlso zoneExclue.SlotNumber = etage)
                Dim yCentre As Double = If(numPoint > 12, yMin + (etage + 0.5) * slotHZone, yMax - (etage + 0.5) * slotHZone)
                Dim present As Boolean = estExclu
                Dim campDisque As Integer = 0
                Dim fractionCouleurDe As Double = -1
                Dim placeOccupeeAvant As Boolean = False
                Dim fractionSombre As Double = -1
                Dim cxDisque As Double = -1
                Dim cyDisque As Double = -1
                Dim rayonDisque As Double = -1
                Dim fractionCouleurCamp As Double = -1

                If Not estExclu Then
                    Dim roi As Rect = New Rect(CInt(cx) - tailleVignette \ 2, CInt(yCentre) - tailleVignette \ 2, tailleVignette, tailleVignette)
                    roi = roi.Intersect(limitesImage)
                    ' With slotH of 30 or less the square is at most 39 px and this exits on every
                    ' floor, so nothing is detected. For example, slotH 30 gives CInt(39) = 39,
                    ' while slotH 31 gives 40.
                    If roi.Width < 40 OrElse roi.Height < 40 Then Exit For

                    Try
                        Using vignette As New Mat(analysisSrc, roi)
                            Dim xCentreVignette As Double = cx - roi.X
                            Dim yCentreVignette As Double = yCentre - roi.Y
                            If CheckerDetector.DetectCircle(_warpCalibration, vignette, cercle, campDetecte, indiceDetection, pixelsJ1, pixelsJ2, MargeBordVideauCoupe, True, xCentreVignette, yCentreVignette, -1) Then
                                If campDetecte = 1 OrElse campDetecte = 2 Then
                                    If cercle.Radius > 0 Then
                                        Dim dxCentre As Double = cercle.Center.X - xCentreVignette
                                        Dim dyCentre As Double = cercle.Center.Y - yCentreVignette
                                        ' The disc counts only if its centre lies within 0.4 *
                                        ' slotH of the expected slot centre, for example 20 px for
                                        ' slotH 50.
                                        present = Math.Sqrt(dxCentre * dxCentre + dyCentre * dyCentre) <= ecartMaxCentre
                                        campDisque = campDetecte
                                        cxDisque = CDbl(roi.X) + cercle.Center.X
                                        cyDisque = CDbl(roi.Y) + cercle.Center.Y
                                        rayonDisque = cercle.Radius
                                        ' Area of the inner 70 % disc, used only to report the
                                        ' camp colour share in the log.
                                        Dim aireDisque As Double = Math.PI * (0.7 * cercle.Radius) ^ 2
                                        If aireDisque > 0 Then
                                            fractionCouleurCamp = If(campDetecte = 1, pixelsJ1, pixelsJ2) / aireDisque
                                        End If
                                    End If
                                End If
                            End If

                            If present Then
                                ' The judge session is opened at most once per call, on the first
                                ' present disc. If opening fails it stays Nothing and is not
                                ' retried, because sessionOuverte is already set.
                                If Not sessionOuverte Then
                                    sessionOuverte = True
                                    Try
                                        sessionJuge = TryCast(OuvrirSessionJugeDecor(_warpCalibration, analysisSrc), SessionJugeMatch)
                                    Catch exSession As Exception
                                        sessionJuge = Nothing
                                    End Try
                                End If
                                If EtageDecorIntact(sessionJuge, analysisSrc, numPoint, etage, CDbl(roi.X) + cercle.Center.X, CDbl(roi.Y) + cercle.Center.Y, cercle.Radius, campDisque, scoreDecor1, scoreDecor2) Then
                                    present = False
                                End If
                            End If

                            If present Then
                                Dim centreDisque As Point = New Point(CInt(CDbl(roi.X) + cercle.Center.X), CInt(CDbl(roi.Y) + cercle.Center.Y))
                                fractionCouleurDe = FractionCouleurDeCalibreeDisque(analysisSrc, centreDisque, slotH * 0.35)
                                placeOccupeeAvant = nbDamesAvantCoup >= 0 AndAlso etage < nbDamesAvantCoup
                                ' Floors occupied before the move are exempt from the die-colour
                                ' test, since a die cannot stand where a checker already stood.
                                If fractionCouleurDe >= 0.2 AndAlso Not placeOccupeeAvant Then
                                    ' Read as (campDisque is neither 1 nor 2) OrElse (its camp's
                                    ' checkers do not carry the die colour). When a camp's own
                                    ' checkers look die-coloured, a die-coloured disc of that camp
                                    ' is kept.
                                    If campDisque <> 1 AndAlso campDisque <> 2 OrElse Not disquePresentAttenue(campDisque) Then
                                        journalRejetes.Add($"zone {numPoint} étage {etage} ({fractionCouleurDe:P0} de pixels de la couleur calibrée " &
                                                           $"des dés >= {0.2:P0} : c'est un dé, pas une dame)")
                                        present = False
                                    End If
                                End If
                            End If

                            If present AndAlso campDisque = 1 Then
                                ' Sampling at 0.9 of the radius keeps the disc's outer rim out of
                                ' the dark-pixel count.
                                fractionSombre = FractionTacheSombreDisque(analysisSrc, CDbl(roi.X) + cercle.Center.X, CDbl(roi.Y) + cercle.Center.Y, 0.9 * cercle.Radius)
                                If fractionSombre >= FractionTacheSombreMaxClaire Then
                                    journalRejetes.Add($"zone {numPoint} étage {etage} (claire avec {fractionSombre:P1} de pixels sombres " &
                                                       $">= {FractionTacheSombreMaxClaire:P0} : dé ou flèche vide, pas une dame)")
                                    present = False
                                End If
                            End If
                        End Using
                    Catch ex As Exception
                        ' Any failure while analysing a floor counts as no checker, which also
                        ' ends this point at the next test.
                        present = False
                    End Try
                End If

                ' No disc is measured on an excluded floor, so the pile colour comes from the
                ' expected counts instead. Player 1 wins if both counts are positive.
                If estExclu AndAlso damesAttendues IsNot Nothing Then
                    campPile = If(damesAttendues(numPoint, 1) > 0, 1, If(damesAttendues(numPoint, 2) > 0, 2, 0))
                    ' A single opposing checker on the point can be hit by the player to move, so
                    ' the colour of the pile above an excluded floor is left unknown (0) rather
                    ' than taken from the expected counts.
                    If campAuTrait >= 1 AndAlso campAuTrait <= 2 AndAlso campPile = 3 - campAuTrait AndAlso damesAttendues(numPoint, campPile) = 1 Then
                        campPile = 0
                    End If
                End If

                If present AndAlso Not estExclu Then
                    ' A point holds one colour only. Once campPile is set by a lower floor, a disc
                    ' of the other colour ends the stack.
                    If campPile <> 0 AndAlso campDisque <> campPile Then
                        journalRejetes.Add($"zone {numPoint} étage {etage} ({If(campDisque = 1, "claire", "foncée")} sur une pile " &
                                           $"{If(campPile = 1, "claire", "foncée")} : une flèche ne porte qu'une couleur)")
                        present = False
                    ElseIf nbDamesAvantCoup >= 0 AndAlso etage >= nbDamesAvantCoup AndAlso campAuTrait >= 1 AndAlso campAuTrait <= 2 AndAlso campDisque <> campAuTrait Then
                        journalRejetes.Add($"zone {numPoint} étage {etage} ({If(campDisque = 1, "claire", "foncée")} sur une place vide avant le " &
                                           "coup : seul le joueur au trait pose des dames)")
                        present = False
                    End If
                End If

                If present AndAlso Not estExclu AndAlso cxDameDessous >= 0 AndAlso cxDisque >= 0 Then
                    Dim ecart As Double = Math.Abs(cxDisque - cxDameDessous)
                    ' For example, with slotHZone 40 a disc more than 12 px sideways from the
                    ' checker below is rejected.
                    If ecart > 0.3 * slotHZone Then
                        journalRejetes.Add($"zone {numPoint} étage {etage} (disque ({cxDisque:F0};{cyDisque:F0}) décalé de " &
                                           $"{ecart:F0} px de la dame du dessous (> {0.3 * slotHZone:F0}) : " &
                                           "hors de l'axe de la pile, pas une dame)")
                        present = False
                    End If
                End If

                ' Stacks are contiguous: the first floor without a checker ends this point, and
                ' the floors above it are never examined.
                If Not present Then Exit For

                ' An excluded floor gives no abscissa, so the axis check is skipped on the floor
                ' just above it.
                cxDameDessous = If(estExclu, -1, cxDisque)
                If Not estExclu Then
                    campPile = campDisque
                End If
                ' Excluded floors are not returned here, because the caller already holds them in
                ' dejaExclus.
                If Not estExclu Then
                    Dim largeurSlot As Integer = CInt(Math.Min(slotHZone, xMax - xMin))
                    ' Top edge of the slot: for points 13 to 24 it is yMin + etage * h, and for
                    ' points 1 to 12 it is yMax - (etage + 1) * h.
                    Dim hautSlot As Integer = CInt(If(numPoint > 12, yMin + etage * slotHZone, yMax - (etage + 1) * slotHZone))
                    Dim boundsSlot As Rect = New Rect(CInt(cx) - largeurSlot \ 2, hautSlot, largeurSlot, CInt(slotHZone))
                    boundsSlot = boundsSlot.Intersect(limitesImage)
                    If boundsSlot.Width > 0 AndAlso boundsSlot.Height > 0 Then
                        detectes.Add(New OccupiedSlotRegion With {.PointNumber = numPoint, .SlotNumber = etage, .Bounds = boundsSlot})
                        ' Only discs with a measured radius are cached, so CandidatDeEstUneDame
                        ' compares against real circles only.
                        If rayonDisque > 0 AndAlso cxDisque >= 0 Then
                            _disquesDamesVuesPhoto.Add((cxDisque, cyDisque, rayonDisque, numPoint, etage))
                        End If
                        journalRetenus.Add($"zone {numPoint} étage {etage} ({If(campDisque = 1, "claire", "foncée")}" &
                                           If(rayonDisque > 0, $", disque ({cxDisque:F0};{cyDisque:F0}) r{rayonDisque:F0}, {fractionCouleurCamp:P0} de sa couleur", "") &
                                           If(fractionCouleurDe >= 0, $", couleur des dés {fractionCouleurDe:P0}" & If(placeOccupeeAvant, " (place occupée avant le coup)", ""), "") &
                                           If(fractionSombre >= 0, $", sombre {fractionSombre:P1}", "") &
                                           ")")
                    End If
                End If
            Next
        Next

        Return detectes

    End Function

    ''' <summary>
    ''' Vrai si le candidat dé centré sur <paramref name="centre"/> est en
    ''' réalité une dame : un disque de camp est détecté près du centre et
    ''' aucun des filtres de couleur ou de position ne l'écarte.
    ''' </summary>
    Private Function CandidatDeEstUneDame(analysisSrc As Mat, centre As Point, slotHeight As Integer, Optional candidatsRetenus As List(Of DiceDetectionResult) = Nothing) As Boolean

        Dim cercle As CircleSegment = Nothing
        Dim campDetecte As Integer = 0
        Dim indiceDetection As Integer = 0
        Dim pixelsJ1 As Integer = 0
        Dim pixelsJ2 As Integer = 0

        If _warpCalibration Is Nothing OrElse slotHeight <= 0 Then Return False

        Dim tailleVignette As Integer = CInt(slotHeight * 1.3)
        Dim roi As Rect = New Rect(centre.X - tailleVignette \ 2, centre.Y - tailleVignette \ 2, tailleVignette, tailleVignette)
        roi = roi.Intersect(New Rect(0, 0, analysisSrc.Width, analysisSrc.Height))
        If roi.Width < 40 OrElse roi.Height < 40 Then
            Return False
        ElseIf FractionCouleurDeCalibreeDisque(analysisSrc, centre, slotHeight * 0.35) >= 0.2 Then
            Return False
        End If

        Try
            Using vignette As New Mat(analysisSrc, roi)
                Dim xCentreVignette As Double = centre.X - roi.X
                Dim yCentreVignette As Double = centre.Y - roi.Y
                If Not CheckerDetector.DetectCircle(_warpCalibration, vignette, cercle, campDetecte, indiceDetection, pixelsJ1, pixelsJ2, MargeBordVideauCoupe, True, xCentreVignette, yCentreVignette, -1) Then
                    Return False
                End If

                Dim dxCentre As Double = cercle.Center.X - xCentreVignette
                Dim dyCentre As Double = cercle.Center.Y - yCentreVignette
                ' This tolerance of 0.35 is tighter than the 0.4 used for slot distance below.
                If Math.Sqrt(dxCentre * dxCentre + dyCentre * dyCentre) > 0.35 * slotHeight Then
                    Return False
                End If

                Dim centreDisque As New Point2d(roi.X + cercle.Center.X, roi.Y + cercle.Center.Y)
                Dim distanceSlot As Double = DistanceAuCentreDeSlotLePlusProche(centreDisque, slotHeight)
                ' A disc far from every slot centre is still a checker when it lies between the
                ' two bar edges, or within 0.75 radius of a checker already accepted on the photo.
                If distanceSlot > 0.4 * slotHeight Then
                    Dim xBarreGauche As Double = (CDbl(_warpCalibration.LeftTopRight.X) + _warpCalibration.LeftBottomRight.X) / 2
                    Dim xBarreDroite As Double = (CDbl(_warpCalibration.RightTopLeft.X) + _warpCalibration.RightBottomLeft.X) / 2
                    If campDetecte = 1 OrElse campDetecte = 2 Then
                        ' Requiring xBarreDroite > xBarreGauche skips this test when the
                        ' calibration gives crossed edges.
                        If xBarreDroite > xBarreGauche AndAlso centreDisque.X > xBarreGauche AndAlso centreDisque.X < xBarreDroite Then
                            Return True
                        End If
                    End If
                    If campDetecte = 1 OrElse campDetecte = 2 Then
                        If _disquesDamesVuesPhoto IsNot Nothing Then
                            For Each disque In _disquesDamesVuesPhoto
                                If Math.Sqrt((centreDisque.X - disque.cx) ^ 2 + (centreDisque.Y - disque.cy) ^ 2) < 0.75 * disque.rayon Then
                                    Return True
                                End If
                            Next
                        End If
                    End If
                End If

                ' Far from any slot and not on the bar nor on an accepted checker: the candidate
                ' is recorded as a die standing on a checker and is not a checker itself.
                If distanceSlot > 0.4 * slotHeight Then
                    NoterCandidatDeSurDame(centre)
                    Return False
                End If

                If campDetecte = 1 Then
                    Dim fractionJ1 As Double = FractionJ1HorsFondDisque(vignette, cercle)
                    ' A light disc with under 35 % player 1 pixels is rejected. The -1 value (no
                    ' background calibration) does not reject it.
                    If fractionJ1 >= 0 AndAlso fractionJ1 < 0.35 Then
                        Return False
                    End If
                End If

                If campDetecte = 2 AndAlso FonceeSousDeDeTeinteFleche(vignette, cercle) Then
                    Return False
                End If

                If DameImpossiblePourCampImmobile(campDetecte, centreDisque, centre, slotHeight, candidatsRetenus) Then
                    Return False
                End If

                If DameImpossiblePourCampAuTrait(campDetecte, centreDisque, centre, slotHeight, candidatsRetenus) Then
                    Return False
                End If

                If DameFlottanteSousDe(analysisSrc, centreDisque, slotHeight) Then
                    Return False
                End If

                If DameSurDameAutreCouleur(analysisSrc, centreDisque, campDetecte, slotHeight) Then
                    Return False
                End If

                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

End Class
