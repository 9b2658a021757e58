' Reads how many pips one die shows in an image and where they sit. Analyze runs AnalyzeCore,
' which reads the die once in the dominant polarity and may read it again as bright pips. Each
' reading (AnalyzeCorePolarite) builds a difference-of-Gaussians map, masks pixels that belong to
' other dice, extracts circular peaks and picks the best die-shaped subset through
' TrySelectBestPipSubset and IsPipPatternCoherent. Analyze may then reread a lone 1 as a 2 or a 4
' as a 5. Thread-static fields pass the chosen polarity, the edge flag and a ratio override
' between these steps, so one call's order of work matters. ExtractDeskewedZoomed cuts out the
' die, rotated upright, and enlarges it.
Imports OpenCvSharp

Public Class DicePipAnalyzer

    ''' <summary>
    ''' Writes a debug line only when ActiverTraceLectureVide is set. AnalyzeCorePolarite calls it
    ''' on the paths where it returns an empty result after checking the window size, so the trace
    ''' gives the reason for that result.
    ''' </summary>
    Private Shared Sub TracerLectureVide(centre As OpenCvSharp.Point, raison As String)
        If Not ActiverTraceLectureVide Then Return
        Debug.WriteLine($"Pip analysis ({centre.X},{centre.Y}) : lecture fiable à vide — {raison}")
    End Sub

    ''' <summary>
    ''' The analysis window side is the estimated die side times this factor. For a 60 px die,
    ''' round(60 × 0.75) = 45 px. ExtractDeskewedZoomed uses the same factor for its crop, so both
    ''' cover the same area.
    ''' </summary>
    Private Const FacteurEchelleDe As Double = 0.75
    Private Const ActiverQuatrePointsDunSix As Boolean = False
    Private Const ToleranceQuatreDansSix As Double = 0.1
    Private Const ActiverQuatreRelireCommeCinq As Boolean = True
    ''' <summary>
    ''' This value is used in four roles. It is the center-to-body threshold of
    ''' RelireQuatreCommeCinq. It gives the fallback die side as slotHeight × 0.6. It converts the
    ''' die side back to rayonTypique (side / 0.6). It sets the peak floor at 0.6 of the maximum
    ''' response. Changing it shifts all four at once.
    ''' </summary>
    Private Const SeuilClarteCentreCinq As Double = 0.6
    Private Const ContrasteMinCinq As Double = 0.15
    Private Const RapportMaxCotesCarreCinq As Double = 1.5
    Private Const RapportMinDiagonaleCarreCinq As Double = 1.1
    Private Const RapportMaxDiagonaleCarreCinq As Double = 1.8
    ''' <summary>
    ''' Also serves as the minimum Hessian circularity in IsCircularPeak and as the lower distance
    ''' bound of the 1-as-2 diagnostic.
    ''' </summary>
    Private Const FractionEcartMilieuxDiagonalesCinq As Double = 0.2
    Private Const ActiverUnRelireCommeDeux As Boolean = True
    Private Const ActiverTraceLectureVide As Boolean = True
    Private Const FacteurFenetreRechercheDeux As Double = 1.3
    ''' <summary>
    ''' Besides the minimum 1-to-2 spacing, this fraction of rayonTypique caps how far a pattern
    ''' centroid may sit from the window center, both in AnalyzeCorePolarite and in
    ''' IsPipSubsetValid.
    ''' </summary>
    Private Const FractionEcartMinUnDeux As Double = 0.3
    Private Const FractionEcartMaxUnDeux As Double = 0.55
    Private Const SeuilRatioUnDeux As Double = 0.88
    Private Const ToleranceUnDeux As Double = 0.1
    Private Const ActiverPointsClairsRelusSiSombres As Boolean = True
    Private Const NombreMinPointsClairsRelus As Integer = 3
    Private Const ActiverPointsClairsRelusMemeCompte As Boolean = True
    ''' <summary>
    ''' Set by AnalyzeCorePolarite once it has chosen a polarity, and read by AnalyzeCore right
    ''' after the first reading to decide whether to try bright pips. Being ThreadStatic, analyses
    ''' running on different threads do not see each other's values.
    ''' </summary>
    <ThreadStatic> Private Shared _dernierePolariteSombre As Boolean
    ''' <summary>
    ''' Maximum of the bright difference-of-Gaussians response from the latest reading, in grey
    ''' units of 0 to 1. AnalyzeCore skips the bright retry below 0.12.
    ''' </summary>
    <ThreadStatic> Private Shared _dernierMaximumClair As Double
    ''' <summary>
    ''' Weakest-to-strongest peak ratio that any multi-point subset must reach in
    ''' EstSousEnsemblePlausible.
    ''' </summary>
    Private Const SeuilRatioInterneMinimum As Double = 0.72
    ''' <summary>
    ''' A subset whose centroid sits farther from the geographic center than this fraction of
    ''' slotHeight is rejected.
    ''' </summary>
    Private Const SeuilCentrageMaximum As Double = 0.22
    ''' <summary>
    ''' Radius, as a fraction of the die side, of the zone around the center. Weak peaks outside it
    ''' are dropped, and the reliability count uses the same zone.
    ''' </summary>
    Private Const SeuilDistancePointMaximum As Double = 0.28
    Private Const ActiverFiltrePointEloigneFaible As Boolean = True
    ''' <summary>
    ''' A candidate outside the central zone must reach this fraction of the strongest peak, or it
    ''' is dropped as a far weak peak.
    ''' </summary>
    Private Const SeuilPicPointEloigne As Double = 0.82
    Private Const NombreMaximumPointsFiltreEloigneFaible As Integer = 3
    Private Const ActiverRatioInterneMotifDeux As Boolean = True
    Private Const SeuilRatioInterneMotifDeux As Double = 0.85
    ''' <summary>
    ''' Set only while JournaliserEffetRatioMotifDeux reruns the subset selection. It makes
    ''' EstSousEnsemblePlausible skip the stricter two-pip ratio, and it is reset in a Finally
    ''' block.
    ''' </summary>
    <ThreadStatic> Private Shared _ignorerRatioMotifDeux As Boolean
    Private Const ActiverDeuxDiagonalAuBord As Boolean = True
    ''' <summary>
    ''' A die whose analysis center lies within this fraction of the die side from any image border
    ''' is flagged as cut by the edge.
    ''' </summary>
    Private Const FractionBordDeTronque As Double = 0.75
    Private Const SeuilRatioMinDeuxAuBord As Double = 0.78
    Private Const FractionEcartMinDeux As Double = 0.25
    Private Const FractionEcartMaxDeux As Double = 0.42
    Private Const RapportMinDiagonaleDeux As Double = 0.5
    Private Const ActiverDeuxCompactPresDuCentre As Boolean = True
    Private Const SeuilRatioMinDeuxCompact As Double = 0.8
    Private Const FractionDistanceMaxDeuxCompact As Double = 0.4
    Private Const ActiverDeuxCompactPenche As Boolean = True
    Private Const FractionEcartMaxDeuxPenche As Double = 0.5
    Private Const FractionDistanceMinDeuxPenche As Double = 0.15
    ''' <summary>
    ''' Reset and possibly set at the start of each AnalyzeCorePolarite. During subset selection,
    ''' DeuxEnDiagonaleAuBord reads it. The rereads save it before their extra readings and restore
    ''' it afterwards, so the value left behind comes from the reading that preceded them.
    ''' </summary>
    <ThreadStatic> Private Shared _deAuBordDuWarp As Boolean
    Private Const ActiverPointFortObligatoire As Boolean = True
    Private Const SeuilPicMaxRetenuMinimum As Double = 0.8
    ''' <summary>
    ''' Anchor threshold: the nearest peak must be under 0.45 of the second-nearest peak's distance
    ''' to the center. The same value is the minimum covariance ratio in IsCornerPattern.
    ''' </summary>
    Private Const SeuilRatioAncrage As Double = 0.45
    Private Const NombreMaximumPointsBrutsPourAncrage As Integer = 5
    Private Const ActiverTroisPointsAlignes As Boolean = True
    ''' <summary>
    ''' The middle point of three must lie within this fraction of the end-to-end length from the
    ''' ends' midpoint.
    ''' </summary>
    Private Const EcartMaxMilieuTrois As Double = 0.15
    Private Const ActiverSixAvecPointCentralEstUnCinq As Boolean = False
    Private Const SeuilPicPointCentralSix As Double = 0.8
    Private Const ActiverSixDeuxRangeesParalleles As Boolean = False
    Private Const EcartMaxAngleRangeesSix As Double = 20

    ''' <summary>
    ''' Entry point for one die. Both rereads are skipped when analysisSideOverride is given.
    ''' RelireUnCommeDeux itself passes an override to AnalyzeCore, and these rereads call
    ''' AnalyzeCore rather than Analyze, so they never chain into each other.
    ''' </summary>
    Public Function Analyze(src As Mat,
                            localizationBounds As Rect,
                            localizationCenter As Point,
                            slotHeight As Double,
                            Optional localizationCenters As IReadOnlyList(Of Point) = Nothing,
                            Optional geographicCenter As Point? = Nothing,
                            Optional dieSizePx As Double? = Nothing,
                            Optional analysisSideOverride As Integer? = Nothing) As DicePipAnalysis
        ' All pip detection happens in AnalyzeCore. The checks below only post-correct counts of 1
        ' and 4 when the point list agrees with PipCount.
        Dim resultat As DicePipAnalysis =
            AnalyzeCore(src, localizationBounds, localizationCenter, slotHeight, localizationCenters, geographicCenter, dieSizePx, analysisSideOverride)

        ' Un 1 isolé peut être un 2 dont le second point a été écarté par la
        ' sélection du motif : il est relu par un chemin dédié.
        If Not analysisSideOverride.HasValue AndAlso
           resultat IsNot Nothing AndAlso resultat.IsValid AndAlso
           resultat.PipCount = 1 AndAlso resultat.Points IsNot Nothing AndAlso resultat.Points.Count = 1 Then
            ' A null return means the 2 could not be confirmed, so the original 1 is kept.
            Dim relu As DicePipAnalysis = RelireUnCommeDeux(resultat, src, localizationBounds, localizationCenter, slotHeight, localizationCenters, dieSizePx)
            If relu IsNot Nothing Then
                Return relu
            End If
        End If

        ' Un 4 valide peut être un 5 dont le point central est tombé sous le
        ' seuil : il est relu en 5 lorsque le centre du carré est convaincant.
        If Not analysisSideOverride.HasValue AndAlso
           resultat IsNot Nothing AndAlso resultat.IsValid AndAlso
           resultat.PipCount = 4 AndAlso resultat.Points IsNot Nothing AndAlso resultat.Points.Count = 4 Then
            ' Runs only when the 1-as-2 reread did not already return. A result is never reread
            ' both ways.
            Dim relu As DicePipAnalysis = RelireQuatreCommeCinq(resultat, src)
            If relu IsNot Nothing Then
                Return relu
            End If
        End If

        ' Any other count, an invalid reading or a failed reread returns the core reading
        ' unchanged.
        Return resultat
    End Function

    ''' <summary>
    ''' Checks only geometry and grey levels. It does not rerun peak detection, so the fifth point
    ''' is the square's centroid and not a detected peak. On success it returns a copy of the 4
    ''' result with five points and Center moved to that centroid.
    ''' </summary>
    Private Function RelireQuatreCommeCinq(quatre As DicePipAnalysis, src As Mat) As DicePipAnalysis
        ' Les quatre points doivent former un carré régulier (quatre côtés
        ' comparables, deux diagonales de même milieu). Le centre du carré est
        ' alors échantillonné sur l'image lissée : il doit être nettement plus
        ' proche du niveau des points que du corps du dé (milieux des côtés).
        If src Is Nothing OrElse src.Empty() Then Return Nothing

        Dim quatreLocal = quatre.Points
        ' There are six pairwise distances, one for each pair (i, j) with i < j, each stored with
        ' its two indices.
        Dim appariements As New List(Of Tuple(Of Double, Integer, Integer))
        For i = 0 To 3
            For j = i + 1 To 3
                appariements.Add(Tuple.Create(DistancePoints(quatreLocal(i), quatreLocal(j)), i, j))
            Next j
        Next i

        ' In a true square the four shortest distances are the sides and the two longest are the
        ' diagonals, about 1.41 × side.
        appariements = appariements.OrderBy(Function(t) t.Item1).ToList()
        Dim paires = appariements.Take(4).ToList()
        Dim repos = appariements.Skip(4).ToList()
        Dim arretePaires = paires.Min(Function(t) t.Item1)
        Dim cotePaires = paires.Max(Function(t) t.Item1)
        Dim cotePaireMoyen = paires.Average(Function(t) t.Item1)

        ' A zero shortest side means two points coincide, and the ratios below would divide by
        ' zero.
        If arretePaires <= 0 Then Return Nothing

        ' Les deux diagonales doivent avoir une longueur cohérente avec le côté
        ' et se couper en leur milieu.
        Dim milieu0 As New Point2f((quatreLocal(repos(0).Item2).X + quatreLocal(repos(0).Item3).X) / 2.0F,
                                   (quatreLocal(repos(0).Item2).Y + quatreLocal(repos(0).Item3).Y) / 2.0F)
        ' Both diagonals of a square share a midpoint. Comparing the two midpoints rejects kites
        ' and trapezoids that pass the length tests.
        Dim milieu1 As New Point2f((quatreLocal(repos(1).Item2).X + quatreLocal(repos(1).Item3).X) / 2.0F,
                                   (quatreLocal(repos(1).Item2).Y + quatreLocal(repos(1).Item3).Y) / 2.0F)
        ' Worked example with sides 20–24 px (mean 22) and diagonals 31 px. Side ratio 24 / 20 =
        ' 1.2 ≤ 1.5 passes. Diagonal ratio 31 / 22 ≈ 1.41 lies within 1.1–1.8 and passes.
        ' Midpoints 3 px apart against 0.2 × 22 = 4.4 also pass.
        If cotePaires / arretePaires > RapportMaxCotesCarreCinq OrElse
           Not repos.All(Function(t) t.Item1 / cotePaireMoyen >= RapportMinDiagonaleCarreCinq AndAlso
                                     t.Item1 / cotePaireMoyen <= RapportMaxDiagonaleCarreCinq) OrElse
           DistancePoints(milieu0, milieu1) > FractionEcartMilieuxDiagonalesCinq * cotePaireMoyen Then
            Return Nothing
        End If

        ' The centroid of the four pips is where a fifth, central pip would sit.
        Dim centreCarre As New Point2f(CSng(quatreLocal.Average(Function(q) q.X)),
                                       CSng(quatreLocal.Average(Function(q) q.Y)))
        ' Despite its name, demiCote is the full mean side, rounded up. The patch is the pips'
        ' bounding box grown by one side on each edge and clipped to the image.
        Dim demiCote = CInt(Math.Ceiling(cotePaireMoyen))
        Dim xMin = Math.Max(0, CInt(Math.Floor(quatreLocal.Min(Function(q) q.X))) - demiCote)
        Dim yMin = Math.Max(0, CInt(Math.Floor(quatreLocal.Min(Function(q) q.Y))) - demiCote)
        Dim xMax = Math.Min(src.Width - 1, CInt(Math.Ceiling(quatreLocal.Max(Function(q) q.X))) + demiCote)
        Dim yMax = Math.Min(src.Height - 1, CInt(Math.Ceiling(quatreLocal.Max(Function(q) q.Y))) + demiCote)
        ' A clipped patch narrower than four pixels cannot be sampled usefully.
        If xMax - xMin < 3 OrElse yMax - yMin < 3 Then Return Nothing
        Dim roi As New Rect(xMin, yMin, xMax - xMin + 1, yMax - yMin + 1)
        ' For a 22 px side, sigma is max(0.8, 2.2) = 2.2. Blurring averages each sample over a
        ' pip-sized neighbourhood instead of one pixel.
        Dim localSigma = Math.Max(0.8, 0.1 * cotePaireMoyen)

        Dim clair As Double
        Dim corps As Double
        Dim centre As Double
        ' The patch is a view into src. Only gris, enFlottant and reponse own new buffers, and
        ' reponse is released in Finally because it is created outside the Using list.
        Using patch = New Mat(src, roi), gris = New Mat(), enFlottant = New Mat()
            Dim reponse As Mat = New Mat()
            Try
                If patch.Channels() = 1 Then
                    patch.CopyTo(gris)
                Else
                    Cv2.CvtColor(patch, gris, ColorConversionCodes.BGR2GRAY)
                End If
                gris.ConvertTo(enFlottant, MatType.CV_32FC1, 1.0 / 255.0)
                Cv2.GaussianBlur(enFlottant, reponse, New Size(0, 0), localSigma)
                ' Converts absolute image coordinates to patch coordinates and clamps them to the
                ' patch. Points near a clipped border are then read at the nearest valid pixel
                ' rather than throwing.
                Dim Echantillon As Func(Of Double, Double, Double) =
                    Function(x, y) reponse.At(Of Single)(Math.Max(0, Math.Min(reponse.Height - 1, CInt(y) - yMin)),
                                                         Math.Max(0, Math.Min(reponse.Width - 1, CInt(x) - xMin)))
                clair = quatreLocal.Average(Function(pt) Echantillon(pt.X, pt.Y))
                centre = Echantillon(centreCarre.X, centreCarre.Y)
                ' Side midpoints fall on die body between two pips, so their mean serves as the
                ' body grey level.
                corps = paires.Average(Function(t) Echantillon((CDbl(quatreLocal(t.Item2).X) + quatreLocal(t.Item3).X) / 2.0,
                                                               (CDbl(quatreLocal(t.Item2).Y) + quatreLocal(t.Item3).Y) / 2.0))
            Finally
                If reponse IsNot Nothing Then reponse.Dispose()
            End Try
        End Using

        ' Contrast is positive for bright pips and negative for dark ones. It is kept signed for
        ' the ratio test below.
        Dim contraste = clair - corps
        ' journal flips the sign for dark pips, so one threshold of 0.15 (about 38 grey levels)
        ' applies to both polarities.
        Dim journal = If(quatre.BrightPips, contraste, -contraste)
        Dim trace As String = $"Quatre relu comme cinq ({centreCarre.X:F0},{centreCarre.Y:F0}) : carré de côté {cotePaireMoyen:F1} px, " &
            $"gris points {clair * 255:F0}, centre {centre * 255:F0}, corps (milieu des côtés) {corps * 255:F0}"
        Debug.WriteLine(trace)

        ' Les points doivent contraster avec le corps du dé, et le centre du
        ' carré doit se rapprocher nettement du niveau des points.
        If journal < ContrasteMinCinq Then Return Nothing
        ' The ratio measures how far the center lies from body level toward pip level, and the
        ' signs cancel for either polarity. Example for dark pips: clair 0.2, corps 0.7 and centre
        ' 0.35 give (0.35 − 0.7) / (0.2 − 0.7) = 0.7 ≥ 0.6, so the reading is accepted.
        If (centre - corps) / contraste < SeuilClarteCentreCinq Then Return Nothing

        ' The original four points come first and the inferred center is appended last. Candidate
        ' lists are copied so the 5 result does not share lists with the 4 result.
        Dim pointsResultatCinq As New List(Of Point2f)(quatre.Points)
        pointsResultatCinq.Add(centreCarre)
        Dim resultatCinq = New DicePipAnalysis With {
            .IsValid = quatre.IsValid,
            .IsReliable = quatre.IsReliable,
            .Center = centreCarre,
            .AngleDeg = quatre.AngleDeg,
            .CameraAlignedVectors = quatre.CameraAlignedVectors,
            .PipCount = 5,
            .DetectedPeakCount = quatre.DetectedPeakCount,
            .BrightPips = quatre.BrightPips,
            .MaxResponse = quatre.MaxResponse,
            .MinPeakRatio = quatre.MinPeakRatio,
            .MaxResponseLocation = quatre.MaxResponseLocation,
            .MaxRetainedPeakRatio = quatre.MaxRetainedPeakRatio,
            .MaxCandidatePeakRatio = quatre.MaxCandidatePeakRatio,
            .CredibleCandidateCentroid = quatre.CredibleCandidateCentroid,
            .CredibleCandidateCount = quatre.CredibleCandidateCount,
            .CandidatePoints = If(quatre.CandidatePoints Is Nothing,
                                  New List(Of Point2f)(),
                                  New List(Of Point2f)(quatre.CandidatePoints)),
            .CandidatePeakValues = If(quatre.CandidatePeakValues Is Nothing,
                                      New List(Of Double)(),
                                      New List(Of Double)(quatre.CandidatePeakValues)),
            .CandidateCircularityValues = If(quatre.CandidateCircularityValues Is Nothing,
                                             New List(Of Double)(),
                                             New List(Of Double)(quatre.CandidateCircularityValues)),
            .Points = pointsResultatCinq,
            .RelueUnCommeDeux = False
        }
        Return resultatCinq
    End Function

    Private Function RelireQuatreCommeSix(quatre As DicePipAnalysis,
                                          src As Mat,
                                          localizationBounds As Rect,
                                          localizationCenter As Point,
                                          slotHeight As Double,
                                          localizationCenters As IReadOnlyList(Of Point),
                                          geographicCenter As Point?,
                                          dieSizePx As Double?) As DicePipAnalysis
        ' Un 4 peut être un 6 dont une rangée de deux points a été perdue : les
        ' deux axes du carré sont reconstruits à partir des plus proches
        ' voisins, puis le dé est relu avec la fenêtre décalée d'un demi-pas
        ' le long de chaque axe. Un six n'est retenu que s'il contient les
        ' quatre points d'origine et exactement deux nouveaux points, chacun
        ' copie d'un point d'origine décalé d'un pas entier.
        Dim quatrePoints As List(Of Point2f) = quatre.Points
        Dim moyenneX As Double = quatrePoints.Average(Function(q) q.X)
        Dim moyenneY As Double = quatrePoints.Average(Function(q) q.Y)

        ' For each pip, keeps the vectors to its two nearest neighbours, only toward higher
        ' indices so that each side is stored once. In a square these are the sides, never the
        ' diagonals.
        Dim vecteurs As New List(Of Point2f)()
        For indexPoint = 0 To 3
            Dim voisins = Enumerable.Range(0, 4).
                Where(Function(j) j <> indexPoint).
                OrderBy(Function(j) DistancePoints(quatrePoints(indexPoint), quatrePoints(j))).
                Take(2).ToList()
            For Each voisin In voisins
                If voisin > indexPoint Then
                    vecteurs.Add(New Point2f(quatrePoints(voisin).X - quatrePoints(indexPoint).X,
                                             quatrePoints(voisin).Y - quatrePoints(indexPoint).Y))
                End If
            Next
        Next
        If vecteurs.Count < 2 Then Return Nothing

        ' Répartit les vecteurs entre l'axe du premier vecteur et l'axe perpendiculaire.
        Dim reference As Point2f = vecteurs(0)
        ' |cos| ≥ 0.7 means within about 45.6° of the reference direction. Vectors on the first
        ' axis are flipped to point the same way, so their average does not cancel out.
        Dim axeUn As New List(Of Point2f)()
        Dim axeDeux As New List(Of Point2f)()
        For Each vecteur In vecteurs
            Dim normes As Double = Math.Sqrt(CDbl(vecteur.X) * vecteur.X + CDbl(vecteur.Y) * vecteur.Y) *
                                   Math.Sqrt(CDbl(reference.X) * reference.X + CDbl(reference.Y) * reference.Y)
            If normes <= 0 Then Continue For
            Dim cosinus As Double = (CDbl(vecteur.X) * reference.X + CDbl(vecteur.Y) * reference.Y) / normes
            ' Sides parallel to the reference go to axis one. The roughly perpendicular sides go
            ' to axis two and are sign-aligned later against their own first vector.
            If Math.Abs(cosinus) >= 0.7 Then
                axeUn.Add(If(cosinus >= 0, vecteur, New Point2f(-vecteur.X, -vecteur.Y)))
            Else
                axeDeux.Add(vecteur)
            End If
        Next
        ' Both axes are needed, since the missing row may lie along either one.
        If axeUn.Count = 0 OrElse axeDeux.Count = 0 Then Return Nothing

        Dim referenceDeux As Point2f = axeDeux(0)
        ' The averaged vectors give one pip-to-pip step along each side of the square.
        Dim vecteurUn As New Point2f(CSng(axeUn.Average(Function(p) p.X)), CSng(axeUn.Average(Function(p) p.Y)))
        Dim vecteurDeux As New Point2f(
            CSng(axeDeux.Average(Function(p) If(CDbl(p.X) * referenceDeux.X + CDbl(p.Y) * referenceDeux.Y >= 0, CDbl(p.X), -CDbl(p.X)))),
            CSng(axeDeux.Average(Function(p) If(CDbl(p.X) * referenceDeux.X + CDbl(p.Y) * referenceDeux.Y >= 0, CDbl(p.Y), -CDbl(p.Y)))))

        ' Without a positive dieSizePx, the die side falls back to slotHeight × 0.6, as in every
        ' other method here.
        Dim coteDe As Double = If(dieSizePx.HasValue AndAlso dieSizePx.Value > 0,
                                  dieSizePx.Value,
                                  slotHeight * SeuilClarteCentreCinq)
        ' For a 60 px die the match tolerance is max(3, 6) = 6 px.
        Dim tolerancePoint = Math.Max(3.0, 0.1 * coteDe)

        ' The geographic center stays fixed while the window moves, so plausibility is still
        ' judged against the die's own center.
        Dim centreGeographiqueComplete As Point = If(geographicCenter, localizationCenter)
        Dim deBordGlobal = _deAuBordDuWarp
        Dim meilleurSix As DicePipAnalysis = Nothing
        ' Shifting the window half a step along ±axis one and ±axis two centers it on a six whose
        ' missing row lies on that side.
        For Each decalage In {New Point2f(vecteurUn.X / 2.0F, vecteurUn.Y / 2.0F),
                              New Point2f(-vecteurUn.X / 2.0F, -vecteurUn.Y / 2.0F),
                              New Point2f(vecteurDeux.X / 2.0F, vecteurDeux.Y / 2.0F),
                              New Point2f(-vecteurDeux.X / 2.0F, -vecteurDeux.Y / 2.0F)}
            ' The new window is centered on the four pips' centroid plus the half-step shift.
            Dim centreComplete = New Point(CInt(moyenneX + decalage.X), CInt(moyenneY + decalage.Y))
            Dim centresComplete As IReadOnlyList(Of Point) = Nothing
            If localizationCenters IsNot Nothing Then
                ' The current die's entry in the center list is replaced by the shifted center, so
                ' the ownership mask is built around the window actually read.
                centresComplete = localizationCenters.Select(Function(c) If(c.X = localizationCenter.X AndAlso c.Y = localizationCenter.Y, centreComplete, c)).ToList()
            End If
            Dim analyseComplete As DicePipAnalysis = AnalyzeCore(
                src, localizationBounds, centreComplete, slotHeight,
                centresComplete, centreGeographiqueComplete, dieSizePx)
            If analyseComplete Is Nothing OrElse Not analyseComplete.IsValid OrElse
               analyseComplete.PipCount <> 6 OrElse analyseComplete.Points Is Nothing Then
                Continue For
            End If

            ' Every original pip must reappear within tolerance in the six.
            Dim quatreRetrouves As Boolean = quatrePoints.All(
                Function(p) analyseComplete.Points.Any(Function(q) DistancePoints(p, q) <= tolerancePoint))
            Dim decalageX As Double = 2.0 * decalage.X
            Dim decalageY As Double = 2.0 * decalage.Y
            ' Points of the six not matched to an original pip are the candidates for the
            ' recovered row.
            Dim nouveauxPoints As List(Of Point2f) = analyseComplete.Points.
                Where(Function(q) Not quatrePoints.Any(Function(p) DistancePoints(p, q) <= tolerancePoint)).
                ToList()
            ' Each new point must equal an original pip moved by a full step (twice the half
            ' shift). This ties the new row to the side the window moved toward.
            Dim rangeeCompletee As Boolean = nouveauxPoints.Count = 2 AndAlso nouveauxPoints.All(
                Function(q) quatrePoints.Any(Function(p) DistancePoints(New Point2f(CSng(p.X + decalageX), CSng(p.Y + decalageY)), q) <= tolerancePoint))

            If analyseComplete.IsReliable AndAlso quatreRetrouves AndAlso rangeeCompletee Then
                ' Among shifts that pass, the reading with the strongest maximum response wins.
                ' Ties keep the first shift tried.
                If meilleurSix Is Nothing OrElse analyseComplete.MaxResponse > meilleurSix.MaxResponse Then
                    meilleurSix = analyseComplete
                    Dim montrerCentreComplete = centreComplete
                End If
            End If
        Next
        ' Each AnalyzeCore call resets the edge flag, so the flag from before the rereads is put
        ' back.
        _deAuBordDuWarp = deBordGlobal
        Return meilleurSix
    End Function

    ' Un 1 isolé est relu comme 2 lorsqu'un second pic de force comparable
    ' se trouve à une distance de deux points d'un 2 dans une fenêtre élargie ;
    ' le dé est alors relu centré entre les deux points.
    Private Function RelireUnCommeDeux(un As DicePipAnalysis,
                                       src As Mat,
                                       localizationBounds As Rect,
                                       localizationCenter As Point,
                                       slotHeight As Double,
                                       localizationCenters As IReadOnlyList(Of Point),
                                       dieSizePx As Double?) As DicePipAnalysis
        ' The die side again falls back to slotHeight × 0.6. A zero or negative size makes the
        ' distance ratios meaningless, hence the early return.
        Dim coteDe As Double = If(dieSizePx.HasValue AndAlso dieSizePx.Value > 0,
                                  dieSizePx.Value, slotHeight * SeuilClarteCentreCinq)
        If coteDe <= 0 Then Return Nothing

        ' The same max(3, 10 %) tolerance is used to match the lone pip among candidates and to
        ' verify both pips in the final reading.
        Dim tolPtUnique = Math.Max(3.0, 0.1 * coteDe)
        Dim premier As Point2f = un.Points(0)
        Dim premierEntier As New Point(CInt(Math.Round(premier.X)), CInt(Math.Round(premier.Y)))

        ' Every exit, including the early returns, passes through Finally, which restores the edge
        ' flag captured here.
        Dim deBordGlobal = _deAuBordDuWarp
        Try
            ' Relecture centrée sur le point trouvé avec une fenêtre élargie,
            ' pour recueillir les pics candidats voisins.
            Dim majeterCoteDe As Integer = CInt(coteDe * FacteurFenetreRechercheDeux)
            ' Centered on the pip, with a window 1.3 × the die side (60 px → 78, made odd to 79).
            ' The override also stops AnalyzeCore from trying the second polarity. Only the
            ' candidate lists are used, so this reading need not be valid.
            Dim reanalyse = AnalyzeCore(
                src, localizationBounds, premierEntier, slotHeight,
                CentresAvecRemplacement(localizationCenters, localizationCenter, premierEntier),
                premierEntier, dieSizePx, majeterCoteDe)
            ' At least two candidates are needed to find a partner, and the point and peak lists
            ' must line up index by index.
            If reanalyse Is Nothing OrElse reanalyse.CandidatePoints Is Nothing OrElse
               reanalyse.CandidatePeakValues Is Nothing OrElse
               reanalyse.CandidatePoints.Count < 2 OrElse
               reanalyse.CandidatePoints.Count <> reanalyse.CandidatePeakValues.Count Then
                Return Nothing
            End If

            ' Retrouve parmi les candidats le pic le plus proche du point d'origine.
            Dim indexPremier = -1
            Dim distanceMin = Double.MaxValue
            ' Takes the closest candidate within tolerance, so a neighbouring peak cannot be
            ' mistaken for the original pip.
            For i = 0 To reanalyse.CandidatePoints.Count - 1
                Dim dist = DistancePoints(premier, reanalyse.CandidatePoints(i))
                If dist <= tolPtUnique AndAlso dist < distanceMin Then
                    distanceMin = dist
                    indexPremier = i
                End If
            Next
            If indexPremier < 0 Then Return Nothing
            Dim risersPremier = reanalyse.CandidatePeakValues(indexPremier)
            ' A zero peak would make the ratio below divide by zero.
            If risersPremier <= 0 Then Return Nothing

            ' Candidats au second point : écart de deux points d'un 2 et pic comparable.
            Dim secondIndexes As New List(Of Integer)()
            ' For a 60 px die, a partner must lie 18 to 33 px away (0.3–0.55 of the side), and the
            ' weaker of the two peaks must reach 0.88 of the stronger.
            For i = 0 To reanalyse.CandidatePoints.Count - 1
                If i = indexPremier Then Continue For
                Dim distNorm = DistancePoints(premier, reanalyse.CandidatePoints(i)) / coteDe
                Dim risersI = reanalyse.CandidatePeakValues(i)
                ' The ratio is symmetric, so a partner stronger than the original pip is judged
                ' the same as a weaker one.
                Dim ratioRelatif = Math.Min(risersI, risersPremier) / Math.Max(risersI, risersPremier)
                If distNorm >= FractionEcartMinUnDeux AndAlso
                   distNorm <= FractionEcartMaxUnDeux AndAlso
                   ratioRelatif >= SeuilRatioUnDeux Then
                    secondIndexes.Add(i)
                End If
            Next i
            ' Exactly one partner is required. None means the 1 stands, and several would make the
            ' reread ambiguous.
            If secondIndexes.Count = 0 Then
                ' Aucun second point : relevé des pics voisins pour le diagnostic.
                Dim diagnostic As New List(Of String)()
                For i = 0 To reanalyse.CandidatePoints.Count - 1
                    If i = indexPremier Then Continue For
                    Dim distNorm = DistancePoints(premier, reanalyse.CandidatePoints(i)) / coteDe
                    ' The diagnostic lists neighbours from 0.2 to 0.7 of the die side, a wider
                    ' band than the acceptance test, to show near misses.
                    If distNorm < FractionEcartMilieuxDiagonalesCinq OrElse distNorm > 0.7 Then Continue For
                    Dim risersI = reanalyse.CandidatePeakValues(i)
                    diagnostic.Add($"({reanalyse.CandidatePoints(i).X:F0},{reanalyse.CandidatePoints(i).Y:F0}) " &
                                   $"écart {distNorm:P0}, " &
                                   $"pic {(Math.Min(risersI, risersPremier) / Math.Max(risersI, risersPremier)):F2}")
                Next i
                Debug.WriteLine($"Un relu comme deux ({premierEntier.X},{premierEntier.Y}) : aucun second point valide ; " &
                                $"pics voisins : {String.Join(" ; ", diagnostic)}")
                Return Nothing
            ElseIf secondIndexes.Count > 1 Then
                ' Plusieurs seconds points possibles : lecture ambiguë, abandonnée.
                Debug.WriteLine($"Un relu comme deux ({premierEntier.X},{premierEntier.Y}) : {secondIndexes.Count} seconds points valides (ambigu).")
                Return Nothing
            End If

            Dim deuximePremier As Point2f = reanalyse.CandidatePoints(secondIndexes(0))
            Dim risersSecond = reanalyse.CandidatePeakValues(secondIndexes(0))
            ' The final reading is centered on the midpoint of the pair, where a 2's center lies.
            Dim milieu As New Point(CInt(Math.Round((CDbl(premier.X) + deuximePremier.X) / 2.0)),
                                    CInt(Math.Round((CDbl(premier.Y) + deuximePremier.Y) / 2.0)))
            ' Without an override this goes through the normal polarity logic and window size. The
            ' midpoint also serves as the geographic center, so plausibility is measured from it.
            Dim lectureDeux = AnalyzeCore(
                src, localizationBounds, milieu, slotHeight,
                CentresAvecRemplacement(localizationCenters, localizationCenter, milieu),
                milieu, dieSizePx)
            ' La relecture doit retrouver les deux points à leur place.
            Dim pointsRetrouves As Boolean =
                lectureDeux IsNot Nothing AndAlso lectureDeux.Points IsNot Nothing AndAlso
                lectureDeux.Points.Any(Function(q) DistancePoints(premier, q) <= tolPtUnique) AndAlso
                lectureDeux.Points.Any(Function(q) DistancePoints(deuximePremier, q) <= tolPtUnique)
            ' Built and written before the checks, so the trace shows rejected attempts as well as
            ' accepted ones.
            Dim journal As String = $"Un relu comme deux ({premierEntier.X},{premierEntier.Y}) : second point en " &
                $"({deuximePremier.X:F0},{deuximePremier.Y:F0}), écart {DistancePoints(premier, deuximePremier) / coteDe:P0} " &
                $"de la taille du dé, pic {Math.Min(risersPremier, risersSecond) / Math.Max(risersPremier, risersSecond):F2} du premier ; " &
                $"relu en ({milieu.X},{milieu.Y})"
            Debug.WriteLine(journal)
            ' The reread must be a valid, reliable 2 whose points lie on the original pip and on
            ' its partner. Otherwise the 1 is kept.
            If lectureDeux Is Nothing OrElse Not lectureDeux.IsValid OrElse Not lectureDeux.IsReliable OrElse
               lectureDeux.PipCount <> 2 OrElse
               Not pointsRetrouves Then
                Return Nothing
            End If
            lectureDeux.RelueUnCommeDeux = True
            Return lectureDeux
        Finally
            ' Restores the edge flag to its value from before the rereads, whichever path left the
            ' Try.
            _deAuBordDuWarp = deBordGlobal
        End Try
    End Function

    ''' <summary>
    ''' Swaps every center equal to ancien for nouveau and returns Nothing when there is no list. A
    ''' recentred window is then not masked by the die's own former center.
    ''' </summary>
    Private Shared Function CentresAvecRemplacement(centres As IReadOnlyList(Of Point),
                                                    ancien As Point,
                                                    nouveau As Point) As IReadOnlyList(Of Point)
        If centres Is Nothing Then Return Nothing
        Return centres.Select(Function(c) If(c.X = ancien.X AndAlso c.Y = ancien.Y, nouveau, c)).ToList()
    End Function

    ''' <summary>
    ''' Plain Euclidean distance, computed in Double so that float coordinates keep their precision.
    ''' </summary>
    Private Shared Function DistancePoints(a As Point2f, b As Point2f) As Double
        Dim dx = CDbl(b.X) - CDbl(a.X)
        Dim dy = CDbl(b.Y) - CDbl(a.Y)
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' Wraps one or two polarity readings. The second reading, forced to bright pips, replaces the
    ''' first only when both agree on the count. A bright reading of 3 or more that disagrees makes
    ''' the first reading win outright.
    ''' </summary>
    Private Function AnalyzeCore(src As Mat,
                                 localizationBounds As Rect,
                                 localizationCenter As Point,
                                 slotHeight As Double,
                                 Optional localizationCenters As IReadOnlyList(Of Point) = Nothing,
                                 Optional geographicCenter As Point? = Nothing,
                                 Optional dieSizePx As Double? = Nothing,
                                 Optional analysisSideOverride As Integer? = Nothing) As DicePipAnalysis
        ' Première lecture dans la polarité dominante. Si elle retient des
        ' points sombres alors qu'une réponse claire notable existe, une
        ' seconde lecture en points clairs est tentée ; elle ne remplace la
        ' première que si elle lit le même nombre de points.
        _dernierePolariteSombre = False
        ' Resetting these flags first matters because AnalyzeCorePolarite may return before it
        ' sets them (empty image or too small a window). In that case they stay False and 0, and
        ' no second reading is tried.
        _dernierMaximumClair = 0.0
        ' Polarity 0 lets AnalyzeCorePolarite pick bright or dark by the larger response.
        Dim premierEssai As DicePipAnalysis =
            AnalyzeCorePolarite(src, localizationBounds, localizationCenter, slotHeight,
                                localizationCenters, geographicCenter, dieSizePx, analysisSideOverride, 0)
        ' A second reading is tried only when the first chose dark pips, a bright response of at
        ' least 0.12 exists, and no window size is forced.
        If analysisSideOverride.HasValue OrElse
           Not _dernierePolariteSombre OrElse
           _dernierMaximumClair < 0.12 Then
            Return premierEssai
        End If

        ' Kept so it can be put back whenever the first reading is returned, since the second
        ' reading overwrites the edge flag.
        Dim deBordGlobal = _deAuBordDuWarp
        ' Polarity 1 forces bright pips whatever the relative response strengths.
        Dim lectureDeuxPolarites As DicePipAnalysis =
            AnalyzeCorePolarite(src, localizationBounds, localizationCenter, slotHeight,
                                localizationCenters, geographicCenter, dieSizePx, analysisSideOverride, 1)
        If premierEssai IsNot Nothing AndAlso premierEssai.IsValid Then
            Dim traceSombre As String = $"{premierEssai.PipCount} point(s) sombres, fiable={If(premierEssai.IsReliable, "oui", "non")}"
            Debug.WriteLine(traceSombre)
        End If
        ' La lecture claire est confirmée lorsque la lecture sombre est fiable
        ' et compte le même nombre de points.
        Dim deuxPolaritesConfirme As Boolean =
            premierEssai IsNot Nothing AndAlso premierEssai.IsValid AndAlso premierEssai.IsReliable AndAlso
            lectureDeuxPolarites IsNot Nothing AndAlso lectureDeuxPolarites.PipCount = premierEssai.PipCount
        ' Example: dark reads a reliable 4 while bright reads a reliable 5. The counts differ, so
        ' the dark 4 is returned.
        If lectureDeuxPolarites IsNot Nothing AndAlso lectureDeuxPolarites.IsValid AndAlso
           lectureDeuxPolarites.IsReliable AndAlso lectureDeuxPolarites.PipCount >= 3 AndAlso Not deuxPolaritesConfirme Then
            _deAuBordDuWarp = deBordGlobal
            Return premierEssai
        End If
        ' Reached only when the bright reading is confirmed, so it is returned flagged as agreed
        ' by both polarities.
        If lectureDeuxPolarites IsNot Nothing AndAlso lectureDeuxPolarites.IsValid AndAlso
           lectureDeuxPolarites.IsReliable AndAlso lectureDeuxPolarites.PipCount >= 3 Then
            ' At this point the flag is always True, since the previous branch took every
            ' unconfirmed case.
            lectureDeuxPolarites.ConfirmeParDeuxPolarites = deuxPolaritesConfirme
            Return lectureDeuxPolarites
        End If
        ' A bright reading that is invalid, unreliable or under three pips is dropped, and the
        ' first reading is returned with its edge flag.
        _deAuBordDuWarp = deBordGlobal
        If lectureDeuxPolarites IsNot Nothing Then
            Dim clairsValides As Boolean = lectureDeuxPolarites.IsValid
            Debug.WriteLine($"{lectureDeuxPolarites.PipCount} point(s) clairs trouvés ({If(clairsValides, "valides", "non valides")}) mais rejetés.")
        End If
        Return premierEssai
    End Function

    ''' <summary>
    ''' One complete reading in a given polarity (0 automatic, 1 bright, -1 dark). Filters for a
    ''' response map, extracts up to sixteen circular peaks, selects a die pattern and grades its
    ''' reliability. Every empty outcome returns aucunResultatTrouve, filled with candidate data
    ''' once peaks exist, because RelireUnCommeDeux uses those lists even from invalid readings.
    ''' </summary>
    Private Function AnalyzeCorePolarite(src As Mat,
                                         localizationBounds As Rect,
                                         localizationCenter As Point,
                                         slotHeight As Double,
                                         localizationCenters As IReadOnlyList(Of Point),
                                         geographicCenter As Point?,
                                         dieSizePx As Double?,
                                         analysisSideOverride As Integer?,
                                         polariteImposee As Integer) As DicePipAnalysis
        ' The geographic center, when given, drives the edge test, the far-weak filter and
        ' reliability. The localization center places the window and the ownership mask.
        Dim centreAnalyse = If(geographicCenter, localizationCenter)

        ' Indique si le dé touche le bord de l'image redressée (warp).
        _deAuBordDuWarp = False

        ' Invalid default result, centered on the localization center. It is returned by every
        ' rejection path and enriched with candidate diagnostics below.
        Dim aucunResultatTrouve As New DicePipAnalysis With {
            .IsValid = False,
            .IsReliable = False,
            .Center = New Point2f(CSng(localizationCenter.X), CSng(localizationCenter.Y)),
            .AngleDeg = 0.0,
            .PipCount = 0,
            .DetectedPeakCount = 0
        }

        If src Is Nothing OrElse src.Empty() OrElse slotHeight <= 0 Then Return aucunResultatTrouve

        ' Example: slotHeight 100 and no dieSizePx give a 60 px die side.
        Dim coteDe As Double = If(dieSizePx.HasValue AndAlso dieSizePx.Value > 0,
                                  dieSizePx.Value, slotHeight * SeuilClarteCentreCinq)

        ' Un dé dont le centre est à moins de trois quarts de côté du bord est
        ' considéré comme tronqué par le bord du warp.
        Const FacteurBord As Double = FractionBordDeTronque
        ' For a 60 px die the margin is 45 px. A center 40 px from the left edge therefore sets
        ' the edge flag, and the two-pip exception in DeuxEnDiagonaleAuBord becomes available.
        If centreAnalyse.X < FacteurBord * coteDe OrElse centreAnalyse.Y < FacteurBord * coteDe OrElse
           centreAnalyse.X > (src.Width - 1) - FacteurBord * coteDe OrElse
           centreAnalyse.Y > (src.Height - 1) - FacteurBord * coteDe Then
            _deAuBordDuWarp = True
        End If

        Dim cote As Integer
        ' A positive override replaces the computed side. RelireUnCommeDeux uses this to widen the
        ' window.
        If analysisSideOverride.HasValue AndAlso analysisSideOverride.Value > 0 Then
            cote = analysisSideOverride.Value
        Else
            cote = CInt(Math.Round(coteDe * FacteurEchelleDe))
        End If
        ' An odd side makes the window symmetric around the center pixel: 44 becomes 45, with
        ' demiCote 22 on each side.
        If cote Mod 2 = 0 Then cote += 1
        Dim demiCote = cote \ 2

        ' Fenêtre d'analyse centrée sur le centre de localisation.
        Dim roi = New Rect(localizationCenter.X - demiCote, localizationCenter.Y - demiCote, cote, cote)
        ' Clipping to the image can shift the window off-center, which is why centreLocal is
        ' computed from the clipped rectangle below.
        roi = roi.Intersect(New Rect(0, 0, src.Width, src.Height))
        ' Below 31 px, the blur scale and the 8 % border band leave too little room to find pips.
        If roi.Width < 31 OrElse roi.Height < 31 Then
            TracerLectureVide(localizationCenter, $"fenêtre {roi.Width}x{roi.Height} < 31 px (bord du warp).")
            Return aucunResultatTrouve
        End If

        ' Les échelles sont rapportées à un rayon typique de 92 px.
        Dim rayonTypique = coteDe / SeuilClarteCentreCinq

        ' roiValide is a view into src, and the other Mats are scratch buffers released when the
        ' block ends.
        Using roiValide = New Mat(src, roi), gris = New Mat(), grisFlottant = New Mat(), reponseVol = New Mat(), reponsePlume = New Mat(), reponseClaire = New Mat(), reponseSombre = New Mat()

            ' The conversion here assumes a three-channel BGR source.
            Cv2.CvtColor(roiValide, gris, ColorConversionCodes.BGR2GRAY)
            gris.ConvertTo(grisFlottant, MatType.CV_32FC1, 1.0 / 255.0)
            ' With no dieSizePx, rayonTypique equals slotHeight. For slotHeight 100, sigmaCorps ≈
            ' 1.09, the narrow blur is max(0.8, 1.30) = 1.30 and the wide blur is max(2.6, 4.35) =
            ' 4.35.
            Dim sigmaCorps = rayonTypique / 92.0
            Dim sigmaVolatil As Double = Math.Max(0.8, 1.2 * sigmaCorps)
            Dim sigmaPlume As Double = Math.Max(2.6, 4.0 * sigmaCorps)
            Cv2.GaussianBlur(grisFlottant, reponseVol, New Size(0, 0), sigmaVolatil)
            Cv2.GaussianBlur(grisFlottant, reponsePlume, New Size(0, 0), sigmaPlume)

            ' Différence de gaussiennes : positive pour un point clair, négative pour un point sombre.
            Cv2.Subtract(reponseVol, reponsePlume, reponseClaire)
            ' The two maps are negatives of each other, and Subtract saturates nothing below zero
            ' for float images. Each map therefore holds positive peaks for its own polarity.
            Cv2.Subtract(reponsePlume, reponseVol, reponseSombre)

            ' Efface les zones plus proches d'un autre dé.
            MaskResponsesOwnedByOtherDice(reponseClaire, reponseSombre, roi, localizationCenter, localizationCenters)

            ' Choix de la polarité par la réponse maximale, sauf polarité imposée.
            Dim reponseClaireMaximum = GetMaximum(reponseClaire)
            Dim reponseSombreMaximum = GetMaximum(reponseSombre)
            ' Automatic choice: bright wins ties. A forced polarity ignores the comparison.
            Dim siPointsClairs = reponseClaireMaximum >= reponseSombreMaximum
            If polariteImposee > 0 Then
                siPointsClairs = True
            ElseIf polariteImposee < 0 Then
                siPointsClairs = False
            End If
            ' Published before any later return, so AnalyzeCore learns the polarity even when this
            ' reading finds nothing.
            _dernierePolariteSombre = Not siPointsClairs
            _dernierMaximumClair = reponseClaireMaximum
            Dim reponseMaximum = If(siPointsClairs, reponseClaireMaximum, reponseSombreMaximum)
            ' 0.12 is in grey units of 0 to 1, so the pip must differ from its surroundings by
            ' roughly 30 grey levels after blurring.
            If reponseMaximum < 0.12 Then
                TracerLectureVide(localizationCenter, $"réponse maximale {reponseMaximum:F3} < 0,12 (points clairs {reponseClaireMaximum:F3}, sombres {reponseSombreMaximum:F3}) — aucun point contrasté dans la fenêtre {roi.Width}x{roi.Height}.")
                Return aucunResultatTrouve
            End If
            Dim reponse = If(siPointsClairs, reponseClaire, reponseSombre)

            Dim sommet As Double, minReponse As Double
            Dim lieuSommet As [Point], lieuMinReponse As [Point]
            ' The global maximum is taken before border clearing and is reported as
            ' MaxResponseLocation in image coordinates.
            Cv2.MinMaxLoc(reponse, minReponse, sommet, lieuMinReponse, lieuSommet)
            Dim lieuSommetGlobal As New Point2f(CSng(lieuSommet.X + roi.X), CSng(lieuSommet.Y + roi.Y))

            ' Les pics sont cherchés sur une copie dont le bord est effacé.
            Using carteRecherche = reponse.Clone()
                ClearBorder(carteRecherche)

                ' The peak floor is 60 % of the strongest response, but never below 0.06. A peak
                ' of 0.3 sets the floor at 0.18.
                Dim seuilPatineMinimum As Double = Math.Max(0.06, reponseMaximum * SeuilClarteCentreCinq)
                ' For rayonTypique 100: disk radius max(4, 6) = 6 px (Math.Round rounds 6.5 to
                ' even), Hessian step max(1, 2) = 2 px, and peaks farther than 38 px from the
                ' window center are dropped.
                Dim rayonCirculaire As Integer = Math.Max(4, CInt(Math.Round(rayonTypique * 0.065)))
                Dim echantillonAxial As Integer = Math.Max(1, CInt(Math.Round(rayonTypique * 0.022)))
                ' The localization center in window coordinates. It differs from the window middle
                ' when the window was clipped.
                Dim centreLocal As New [Point](localizationCenter.X - roi.X, localizationCenter.Y - roi.Y)
                Dim distanceMaximumHorsCentre As Double = rayonTypique * 0.38

                Dim positionsPeak As New List(Of Point2f)()
                Dim valeurfPeaksListees As New List(Of Double)()
                Dim circularitesPeaks As New List(Of Double)()

                ' Extraction d'au plus seize pics : chaque pic retenu est effacé
                ' par un disque avant de chercher le suivant.
                For indix = 0 To 15
                    Dim valeurMin As Double
                    Dim valeurMax As Double
                    Dim lieuMin As [Point]
                    Dim lieuMax As [Point]
                    ' Each pass takes the strongest remaining pixel of the search map.
                    Cv2.MinMaxLoc(carteRecherche, valeurMin, valeurMax, lieuMin, lieuMax)

                    ' Peaks come out in falling strength, so the first one below the floor ends
                    ' the search.
                    If valeurMax < seuilPatineMinimum Then
                        Exit For
                    End If
                    ' The disk is erased before the circularity test, so a rejected peak does not
                    ' reappear on the next pass. This caps the candidates at sixteen, the most
                    ' TrySelectBestPipSubset accepts.
                    Cv2.Circle(carteRecherche, lieuMax, rayonCirculaire, Scalar.Black, -1)

                    ' Seuls les pics de forme circulaire sont retenus.
                    Dim circularitéValeur As Double = 0.0
                    ' The Hessian is read on the unmodified response, since the search map already
                    ' has a hole at this spot.
                    If Not IsCircularPeak(reponse, lieuMax, echantillonAxial, circularitéValeur) Then Continue For

                    Dim decalageX As Double = lieuMax.X - centreLocal.X
                    Dim decalageY As Double = lieuMax.Y - centreLocal.Y
                    ' Candidates are stored in image coordinates, and their peak values and
                    ' circularities are kept at the same index.
                    If Math.Sqrt(decalageX * decalageX + decalageY * decalageY) > distanceMaximumHorsCentre Then Continue For

                    positionsPeak.Add(New Point2f(CSng(lieuMax.X + roi.X), CSng(lieuMax.Y + roi.Y)))
                    valeurfPeaksListees.Add(valeurMax)
                    circularitesPeaks.Add(circularitéValeur)
                Next

                Dim positionsPeak2 As List(Of Point2f) = Nothing
                Dim valeurfPeaksListees2 As List(Of Double) = Nothing

                ' Filled before selection, so that even a failed reading carries its raw
                ' candidates, peak ratios and credible centroid.
                aucunResultatTrouve.DetectedPeakCount = positionsPeak.Count
                aucunResultatTrouve.CandidatePoints = New List(Of Point2f)(positionsPeak)
                aucunResultatTrouve.CandidatePeakValues = New List(Of Double)(valeurfPeaksListees)
                aucunResultatTrouve.CandidateCircularityValues = New List(Of Double)(circularitesPeaks)
                Dim evalPtNbr As Integer = 0
                ' Centroid of the candidates after dropping far weak peaks (beyond 0.28 × die side
                ' and under 0.82 of the strongest). The number kept is returned through evalPtNbr.
                Dim centreroidPeaks As Point2f = CalculerCentroideCredible(positionsPeak, valeurfPeaksListees, centreAnalyse, coteDe, evalPtNbr)
                ' Compares the strongest extracted peak with the full-map maximum. A low ratio
                ' means the global maximum lay in the cleared border or was not circular.
                Dim ratioMaxPeak2 As Double = If(valeurfPeaksListees.Count > 0, valeurfPeaksListees.Max() / reponseMaximum, 0)
                aucunResultatTrouve.MaxResponseLocation = lieuSommetGlobal
                aucunResultatTrouve.MaxCandidatePeakRatio = ratioMaxPeak2
                aucunResultatTrouve.CredibleCandidateCentroid = centreroidPeaks
                aucunResultatTrouve.CredibleCandidateCount = evalPtNbr

                ' Sélection du meilleur sous-ensemble de pics formant un motif de dé.
                Dim motifRetenu = TrySelectBestPipSubset(positionsPeak, valeurfPeaksListees, localizationCenter, centreAnalyse, rayonTypique, positionsPeak2, valeurfPeaksListees2)
                ' Reruns selection without the stricter two-pip ratio to trace how that ratio
                ' changed the outcome. It does not alter the selection made above.
                JournaliserEffetRatioMotifDeux(positionsPeak, valeurfPeaksListees, localizationCenter, centreAnalyse, rayonTypique, motifRetenu, positionsPeak2)

                ' When selection succeeds it always sets positionsPeak2 and valeurfPeaksListees2,
                ' so the code below can use them without null checks.
                If Not motifRetenu Then
                    TracerLectureVide(localizationCenter, $"aucun motif de points retenu ({positionsPeak.Count} point(s) brut(s), {evalPtNbr} crédible(s), réponse maximale {reponseMaximum:F3}, polarité {If(siPointsClairs, "clairs", "sombres")}).")
                    Return aucunResultatTrouve
                End If
                If _deAuBordDuWarp AndAlso positionsPeak2 IsNot Nothing AndAlso positionsPeak2.Count = 2 AndAlso
                   valeurfPeaksListees2 IsNot Nothing AndAlso valeurfPeaksListees2.Count = 2 AndAlso valeurfPeaksListees2.Max() > 0 Then
                    Dim demijDouDeBord = valeurfPeaksListees2.Min() / valeurfPeaksListees2.Max()
                End If

                ' Centre du motif retenu.
                Dim centreX As Double = 0, centreY As Double = 0
                For Each pointPic As Point2f In positionsPeak2
                    centreX += pointPic.X : centreY += pointPic.Y
                Next
                ' The center of the die is the plain mean of the selected pips.
                Dim centre = New Point2f(CSng(centreX / positionsPeak2.Count), CSng(centreY / positionsPeak2.Count))
                Dim centreDx As Double = centre.X - localizationCenter.X
                Dim centreDy As Double = centre.Y - localizationCenter.Y
                Dim distanceCentre = Math.Sqrt(centreDx * centreDx + centreDy * centreDy)

                ' Le motif doit rester proche du centre de la fenêtre.
                If distanceCentre > rayonTypique * FractionEcartMinUnDeux Then
                    TracerLectureVide(localizationCenter, $"motif de {positionsPeak2.Count} point(s) centré à {distanceCentre:F1} px du centre de la fenêtre (> {rayonTypique * FractionEcartMinUnDeux:F1} px).")
                    Return aucunResultatTrouve
                End If

                ' Repeats the shape check on the chosen subset with the same scale as selection.
                If Not IsPipPatternCoherent(positionsPeak2, rayonTypique) Then
                    TracerLectureVide(localizationCenter, $"motif de {positionsPeak2.Count} point(s) incohérent (ni un dé de 1 à 6 points).")
                    Return aucunResultatTrouve
                End If

                Dim orientationDeg = ComputeOrientation(positionsPeak2)

                ' Fiabilité : le motif doit couvrir au moins deux tiers des pics proches du centre.
                Dim risersMinimum As Double = valeurfPeaksListees2.Min()
                ' Counts the candidates within 0.28 × die side of the analysis center, the pips
                ' that the chosen pattern ought to include.
                Dim nombrePtsCorpsCentre As Integer = 0
                For Each pointPic As Point2f In positionsPeak
                    Dim dx As Double = pointPic.X - centreAnalyse.X
                    Dim dy As Double = pointPic.Y - centreAnalyse.Y
                    If Math.Sqrt(dx * dx + dy * dy) <= coteDe * SeuilDistancePointMaximum Then nombrePtsCorpsCentre += 1
                Next
                ' The pattern must cover at least two thirds of those central peaks. Example:
                ' three central peaks and a pattern of 2 gives 6 ≥ 6, reliable. Four central peaks
                ' and a pattern of 2 gives 6 < 8, unreliable.
                Dim apparaitCentre As Boolean = positionsPeak2.Count * 3 >= nombrePtsCorpsCentre * 2
                ' Un motif de plusieurs points dont le plus fort reste sous 80 %
                ' du pic le plus fort de la fenêtre n'est pas fiable.
                Dim risersMax = If(valeurfPeaksListees.Count > 0, valeurfPeaksListees.Max(), 0)
                ' A single-pip pattern is exempt from this check.
                If apparaitCentre AndAlso positionsPeak2.Count >= 2 AndAlso risersMax > 0 AndAlso valeurfPeaksListees2.Max() / risersMax < 0.8 Then
                    apparaitCentre = False
                End If

                ' Peak ratios are relative to the full-map maximum. Camera-aligned vectors exist
                ' only from two pips up, since one pip carries no orientation.
                Return New DicePipAnalysis With {
                    .IsValid = True,
                    .IsReliable = apparaitCentre,
                    .Center = centre,
                    .AngleDeg = orientationDeg,
                    .CameraAlignedVectors = If(positionsPeak2.Count >= 2, VecteursAlignesCamera(orientationDeg), Nothing),
                    .PipCount = positionsPeak2.Count,
                    .DetectedPeakCount = positionsPeak.Count,
                    .BrightPips = siPointsClairs,
                    .MaxResponse = reponseMaximum,
                    .MinPeakRatio = risersMinimum / reponseMaximum,
                    .MaxResponseLocation = lieuSommetGlobal,
                    .MaxRetainedPeakRatio = valeurfPeaksListees2.Max() / reponseMaximum,
                    .MaxCandidatePeakRatio = ratioMaxPeak2,
                    .CredibleCandidateCentroid = centreroidPeaks,
                    .CredibleCandidateCount = evalPtNbr,
                    .CandidatePoints = New List(Of Point2f)(positionsPeak),
                    .CandidatePeakValues = New List(Of Double)(valeurfPeaksListees),
                    .CandidateCircularityValues = New List(Of Double)(circularitesPeaks),
                    .Points = positionsPeak2
                }
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The slotHeight received here is rayonTypique, so slotHeight × 0.6 gives back the die side.
    ''' For a 60 px die, the pips must be at least 15 px apart and each within 24 px of the
    ''' geographic center.
    ''' </summary>
    Private Shared Function DeuxCompactPresDuCentre(subsetPoints As IReadOnlyList(Of Point2f),
                                                    ratioInterne As Double,
                                                    geographicCenter As Point,
                                                    slotHeight As Double) As Boolean
        ' Un 2 compact et centré reste accepté malgré un ratio interne modeste.
        If subsetPoints Is Nothing OrElse subsetPoints.Count <> 2 Then Return False
        ' This exception still requires the weaker pip to reach 0.8 of the stronger, against 0.85
        ' for an ordinary 2.
        If ratioInterne < SeuilRatioMinDeuxCompact Then Return False

        Dim rayonTypique As Double = slotHeight * SeuilClarteCentreCinq
        If rayonTypique <= 0 Then Return False

        Dim deltaX As Double = subsetPoints(0).X - subsetPoints(1).X
        Dim deltaY As Double = subsetPoints(0).Y - subsetPoints(1).Y
        Dim ecart = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        ' Rejects two peaks so close that they are more likely one split pip.
        If ecart < FractionEcartMinDeux * rayonTypique Then Return False

        ' Chaque point doit rester proche du centre géographique.
        Dim centreCompactPointMinimum = Double.MaxValue
        For Each pointPic In subsetPoints
            Dim dxp As Double = pointPic.X - geographicCenter.X
            Dim dyp As Double = pointPic.Y - geographicCenter.Y
            Dim cDE = Math.Sqrt(dxp * dxp + dyp * dyp)
            ' A single point outside the radius rejects the pair at once.
            If cDE > FractionDistanceMaxDeuxCompact * rayonTypique Then Return False
            centreCompactPointMinimum = Math.Min(centreCompactPointMinimum, cDE)
        Next pointPic

        ' Un 2 plus écarté (penché) n'est admis que si l'écart reste limité et
        ' qu'aucun de ses points n'est collé au centre.
        If ecart > FractionEcartMaxDeux * rayonTypique Then
            ' For a 60 px die, pairs 25.2 to 30 px apart pass only if neither pip is within 9 px
            ' of the center. A tilted 2 has both pips off-center.
            If ecart > FractionEcartMaxDeuxPenche * rayonTypique OrElse centreCompactPointMinimum < FractionDistanceMinDeuxPenche * rayonTypique Then Return False
        End If

        ' The trace reports whether the selection was running without the two-pip ratio (the rerun
        ' of JournaliserEffetRatioMotifDeux).
        Dim sansRatio As Boolean = _ignorerRatioMotifDeux
        Debug.WriteLine($"Deux compact près du centre accepté (écart {ecart:F1} px, ratio interne ignoré={sansRatio}).")
        Return True
    End Function

    ''' <summary>
    ''' Uses the thread-static edge flag set by the current AnalyzeCorePolarite, so it applies only
    ''' during that reading's subset selection.
    ''' </summary>
    Private Shared Function DeuxEnDiagonaleAuBord(subsetPoints As IReadOnlyList(Of Point2f),
                                                  ratioInterne As Double,
                                                  slotHeight As Double) As Boolean
        ' Un 2 d'un dé tronqué par le bord du warp est accepté s'il est
        ' nettement diagonal et d'écart plausible.
        If Not _deAuBordDuWarp Then Return False
        If subsetPoints Is Nothing OrElse subsetPoints.Count <> 2 Then Return False
        ' A slightly lower bar (0.78) than the ordinary 2 ratio, since a die cut by the edge may
        ' show an uneven pair.
        If ratioInterne < SeuilRatioMinDeuxAuBord Then Return False

        Dim rayonTypique As Double = slotHeight * SeuilClarteCentreCinq
        If rayonTypique <= 0 Then Return False

        Dim deltaX As Double = Math.Abs(subsetPoints(0).X - subsetPoints(1).X)
        Dim deltaY As Double = Math.Abs(subsetPoints(0).Y - subsetPoints(1).Y)
        Dim ecart = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        ' For a 60 px die, the spacing must be 15 to 25.2 px.
        If ecart < FractionEcartMinDeux * rayonTypique OrElse ecart > FractionEcartMaxDeux * rayonTypique Then Return False

        ' Diagonale : les deux composantes de l'écart doivent être comparables.
        Dim plusGrandRive = Math.Max(deltaX, deltaY)
        If plusGrandRive <= 0 Then Return False
        ' Requires the smaller axis gap to be at least half the larger one, that is a pair
        ' direction between about 26.6° and 63.4° from horizontal.
        Return Math.Min(deltaX, deltaY) / plusGrandRive >= RapportMinDiagonaleDeux
    End Function

    ''' <summary>
    ''' The second filter after IsPipSubsetValid. It checks centring on the geographic center and
    ''' peak balance, with two-pip exceptions. The slotHeight received is rayonTypique, so
    ''' slotHeight × 0.22 is 22 px when rayonTypique is 100.
    ''' </summary>
    Private Shared Function EstSousEnsemblePlausible(subsetPoints As IReadOnlyList(Of Point2f),
                                                     subsetPeakValues As IReadOnlyList(Of Double),
                                                     geographicCenter As Point,
                                                     geographicDistance As Double,
                                                     slotHeight As Double) As Boolean
        ' Le sous-ensemble doit être centré sur le centre géographique.
        If geographicDistance > slotHeight * SeuilCentrageMaximum Then Return False

        If subsetPeakValues.Count > 1 Then
            ' Les pics du sous-ensemble doivent être de force comparable.
            Dim ratioInterneMinimum = subsetPeakValues.Min() / subsetPeakValues.Max()
            ' Example: peaks 0.20 and 0.30 give 0.67 < 0.72, so the subset is rejected whatever
            ' its size.
            If ratioInterneMinimum < SeuilRatioInterneMinimum Then Return False

            ' Un 2 exige un ratio interne plus strict, sauf 2 diagonal au bord
            ' ou 2 compact près du centre.
            If Not _ignorerRatioMotifDeux AndAlso subsetPeakValues.Count = 2 AndAlso
               ratioInterneMinimum < SeuilRatioInterneMotifDeux AndAlso
               Not DeuxEnDiagonaleAuBord(subsetPoints, ratioInterneMinimum, slotHeight) AndAlso
               Not DeuxCompactPresDuCentre(subsetPoints, ratioInterneMinimum, geographicCenter, slotHeight) Then Return False
        End If

        ' Pour 2 ou 3 points, un point éloigné du centre doit être presque
        ' aussi fort que le plus fort du sous-ensemble.
        If subsetPoints.Count > 1 AndAlso subsetPoints.Count <= 3 Then
            ' With rayonTypique 100 this distance is 100 × 0.6 × 0.28 = 16.8 px, the same far-weak
            ' radius used in TrySelectBestPipSubset.
            Dim distanceDepasseeCanon As Double = slotHeight * SeuilClarteCentreCinq * SeuilDistancePointMaximum
            Dim canonGlobal = subsetPeakValues.Max()
            For index = 0 To subsetPoints.Count - 1
                Dim DxP As Double = subsetPoints(index).X - geographicCenter.X
                Dim DyP As Double = subsetPoints(index).Y - geographicCenter.Y
                ' A point beyond the radius whose peak is under 0.82 of the subset's strongest
                ' rejects the whole subset.
                If Math.Sqrt(DxP * DxP + DyP * DyP) > distanceDepasseeCanon AndAlso subsetPeakValues(index) / canonGlobal < SeuilPicPointEloigne Then Return False
            Next index
        End If

        Return True
    End Function

    Private Shared Sub JournaliserEffetRatioMotifDeux(candidatePoints As IReadOnlyList(Of Point2f),
                                                      candidatePeakValues As IReadOnlyList(Of Double),
                                                      localizationCenter As Point,
                                                      geographicReference As Point,
                                                      slotHeightEquivalent As Double,
                                                      selectionReussie As Boolean,
                                                      pointsRetenus As List(Of Point2f))
        ' Refait la sélection sans le ratio interne du 2 pour mesurer son effet.
        Dim sousEnsembleAuRatio As List(Of Point2f) = Nothing
        Dim picsAuRatio As List(Of Double) = Nothing
        Dim selectionAvecRatio As Boolean
        ' The flag is reset in Finally, so an exception during the rerun cannot leave later
        ' selections on this thread without the two-pip ratio.
        Try
            _ignorerRatioMotifDeux = True
            selectionAvecRatio = TrySelectBestPipSubset(candidatePoints, candidatePeakValues, localizationCenter, geographicReference, slotHeightEquivalent, sousEnsembleAuRatio, picsAuRatio)
        Finally
            _ignorerRatioMotifDeux = False
        End Try

        ' A failed selection counts as zero points on either side. When the counts match, the
        ' ratio made no difference and nothing is composed.
        Dim comptagesChoix As Integer = If(selectionReussie AndAlso pointsRetenus IsNot Nothing, pointsRetenus.Count, 0)
        Dim comptagesPermis As Integer = If(selectionAvecRatio AndAlso sousEnsembleAuRatio IsNot Nothing, sousEnsembleAuRatio.Count, 0)
        If comptagesChoix = comptagesPermis Then Return

        Dim information As String = ""
        ' The detail is built only when the rerun kept a pair, that is when the two-pip ratio
        ' alone excluded it.
        If comptagesPermis = 2 AndAlso picsAuRatio IsNot Nothing Then
            information = " (ratio interne du 2 écarté = " & $"{picsAuRatio.Min() / picsAuRatio.Max():F2})"
            If sousEnsembleAuRatio IsNot Nothing AndAlso sousEnsembleAuRatio.Count = 2 Then
                ' Détail de chaque point : décalage au centre géographique et pic relatif.
                Dim peakMax = picsAuRatio.Max()
                Dim elements As New List(Of String)()
                For index = 0 To 1
                    Dim centroidDx As Double = sousEnsembleAuRatio(index).X - geographicReference.X
                    Dim centroidDy As Double = sousEnsembleAuRatio(index).Y - geographicReference.Y
                    elements.Add($"p{index + 1}(dx={centroidDx:F0},dy={centroidDy:F0}, " &
                                 $"dist={Math.Sqrt(centroidDx * centroidDx + centroidDy * centroidDy):F1}px, " &
                                 $"pic={picsAuRatio(index) / peakMax:F2})")
                Next index
                ' Écart entre les deux points.
                Dim relaisDeuxDx As Double = sousEnsembleAuRatio(0).X - sousEnsembleAuRatio(1).X
                Dim relaisDeuxDy As Double = sousEnsembleAuRatio(0).Y - sousEnsembleAuRatio(1).Y
                information &= $" [{String.Join(" ; ", elements)} ; écart entre points=" & $"{Math.Sqrt(relaisDeuxDx * relaisDeuxDx + relaisDeuxDy * relaisDeuxDy):F1}px]"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the geographic center with count 0 when there are no candidates or the lists do not
    ''' match. Callers can always use the point and read count to judge it.
    ''' </summary>
    Private Shared Function CalculerCentroideCredible(candidatePoints As IReadOnlyList(Of Point2f),
                                                      candidatePeakValues As IReadOnlyList(Of Double),
                                                      geographicCenter As Point,
                                                      echelleDe As Double,
                                                      ByRef count As Integer) As Point2f
        ' Centroïde des pics candidats, sans les pics faibles éloignés du centre.
        count = 0
        If candidatePoints Is Nothing OrElse candidatePeakValues Is Nothing OrElse
           candidatePoints.Count = 0 OrElse candidatePoints.Count <> candidatePeakValues.Count Then
            Return New Point2f(CSng(geographicCenter.X), CSng(geographicCenter.Y))
        End If

        Dim canonGlobal = candidatePeakValues.Max()
        ' For a 60 px die the radius is 16.8 px. A peak is dropped only if it lies beyond that
        ' radius and is also under 0.82 of the strongest, so strong far peaks still count.
        Dim seuilDistanceMaxGeomas = echelleDe * SeuilDistancePointMaximum
        Dim sommeX As Double = 0.0
        Dim sommeY As Double = 0.0
        For index = 0 To candidatePoints.Count - 1
            Dim Dx As Double = candidatePoints(index).X - geographicCenter.X
            Dim Dy As Double = candidatePoints(index).Y - geographicCenter.Y
            Dim geoDist = Math.Sqrt(Dx * Dx + Dy * Dy)
            ' The canonGlobal > 0 condition keeps the division from running on an all-zero peak
            ' list. In that case every point is kept.
            If Not (canonGlobal > 0 AndAlso geoDist > seuilDistanceMaxGeomas AndAlso candidatePeakValues(index) / canonGlobal < SeuilPicPointEloigne) Then
                sommeX += candidatePoints(index).X : sommeY += candidatePoints(index).Y : count += 1
            End If
        Next
        ' Only reachable when every candidate was dropped as far and weak.
        If count = 0 Then Return New Point2f(CSng(geographicCenter.X), CSng(geographicCenter.Y))
        Return New Point2f(CSng(sommeX / count), CSng(sommeY / count))

    End Function

    ''' <summary>
    ''' Exhaustive search over candidate subsets of one to six points. Each subset must pass
    ''' IsPipSubsetValid (shape and spread around the localization center) and
    ''' EstSousEnsemblePlausible (centring and balance around the geographic center). The highest
    ''' score wins. The slotHeight received is rayonTypique.
    ''' </summary>
    Private Shared Function TrySelectBestPipSubset(candidatePoints As IReadOnlyList(Of Point2f),
                                                   candidatePeakValues As IReadOnlyList(Of Double),
                                                   localizationCenter As Point,
                                                   geographicCenter As Point,
                                                   slotHeight As Double,
                                                   ByRef selectedPoints As List(Of Point2f),
                                                   ByRef selectedPeakValues As List(Of Double)) As Boolean
        selectedPoints = Nothing
        selectedPeakValues = Nothing
        ' Sixteen candidates is the ceiling the peak loop can produce, and it keeps the mask count
        ' at 65 536.
        If candidatePoints Is Nothing OrElse candidatePeakValues Is Nothing OrElse
           candidatePoints.Count = 0 OrElse candidatePoints.Count <> candidatePeakValues.Count OrElse
           candidatePoints.Count > 16 Then Return False

        ' Each bit of a mask selects one candidate, so masks 1 to 2^n − 1 cover every non-empty
        ' subset.
        Dim sousEnsembleTotal = 1 << candidatePoints.Count
        ' No die face has more than six pips, so larger subsets are never built.
        Dim elementMaxComptique = Math.Min(6, candidatePoints.Count)
        ' Distances of each candidate to the geographic center, reused by the filter and by the
        ' anchor test.
        Dim derivéVid = New List(Of Double)(candidatePoints.Count)
        For Each pointPic In candidatePoints
            Dim ecartGeoX As Double = pointPic.X - geographicCenter.X
            Dim ecartGeoY As Double = pointPic.Y - geographicCenter.Y
            derivéVid.Add(Math.Sqrt(ecartGeoX * ecartGeoX + ecartGeoY * ecartGeoY))
        Next

        ' Candidats restants une fois écartés les pics faibles éloignés du centre.
        Dim candidatesglobaux = New List(Of Point2f)()
        Dim valeursMaxglobaux = New List(Of Double)()
        Dim maximumGlobal = candidatePeakValues.Max()
        ' Same far-weak radius and peak rule as CalculerCentroideCredible, both expressed as a die
        ' side × 0.28.
        Dim aDistanceMaxGeom = slotHeight * SeuilClarteCentreCinq * SeuilDistancePointMaximum
        For index = 0 To candidatePoints.Count - 1
            ' The filtered list is used only to decide whether anchoring applies. The enumeration
            ' below still runs over all raw candidates.
            If Not (derivéVid(index) > aDistanceMaxGeom AndAlso candidatePeakValues(index) / maximumGlobal < SeuilPicPointEloigne) Then
                candidatesglobaux.Add(candidatePoints(index))
                valeursMaxglobaux.Add(candidatePeakValues(index))
            End If
        Next index

        ' L'ensemble filtré forme-t-il déjà un motif plausible ?
        Dim unCandidatRetient = False
        Dim distanceCentreGlobale As Double
        ' If the filtered candidates already form a plausible die, no single peak is forced into
        ' the answer.
        If candidatesglobaux.Count >= 2 AndAlso IsPipSubsetValid(candidatesglobaux, localizationCenter, slotHeight, distanceCentreGlobale) Then
            Dim centreZoneX As Double = candidatesglobaux.Average(Function(point) point.X)
            Dim centreZoneY As Double = candidatesglobaux.Average(Function(point) point.Y)
            Dim MoyenneVecteurDx = centreZoneX - geographicCenter.X
            Dim MoyenneVecteurDy = centreZoneY - geographicCenter.Y
            Dim distanceZone As Double = Math.Sqrt(MoyenneVecteurDx * MoyenneVecteurDx + MoyenneVecteurDy * MoyenneVecteurDy)
            ' unCandidatRetient only disables the anchor below. It does not select this set.
            If EstSousEnsemblePlausible(candidatesglobaux, valeursMaxglobaux, geographicCenter, distanceZone, slotHeight) Then unCandidatRetient = True
        End If

        ' Sinon, un pic nettement plus proche du centre que tous les autres
        ' sert d'ancrage : il est alors un point central (1, 3 ou 5).
        Dim porteurAncrage = -1
        ' The anchor is considered only with 2 to 5 raw candidates. With more, one close peak is
        ' less telling.
        If Not unCandidatRetient AndAlso candidatePoints.Count >= 2 AndAlso candidatePoints.Count <= NombreMaximumPointsBrutsPourAncrage Then
            Dim indicesPlusProche = Enumerable.Range(0, candidatePoints.Count).OrderBy(Function(index) derivéVid(index)).ToList()
            ' Example: the nearest peak 4 px from the center and the next 15 px gives 4 / 15 =
            ' 0.27 < 0.45, so the nearest becomes the anchor.
            Dim distanceK_extant = derivéVid(indicesPlusProche(0))
            Dim distanceK_plus_extant = derivéVid(indicesPlusProche(1))
            If distanceK_plus_extant > 0 AndAlso distanceK_extant / distanceK_plus_extant < SeuilRatioAncrage Then porteurAncrage = indicesPlusProche(0)
        End If

        ' Stays at negative infinity until a subset passes. When none does, the method returns
        ' False with both outputs Nothing.
        Dim meilleurScore = Double.NegativeInfinity
        Dim meilleursPics As List(Of Point2f) = Nothing
        Dim meilleursPicsValeurs As List(Of Double) = Nothing
        ' Parcours de tous les sous-ensembles, du plus grand au plus petit ;
        ' avec un ancrage, seuls les motifs à point central le contenant.
        For unTaille As Integer = elementMaxComptique To 1 Step -1
            ' With an anchor, only sizes with a central pip (1, 3, 5) are tried, and only masks
            ' that contain the anchor.
            If porteurAncrage >= 0 AndAlso unTaille <> 1 AndAlso unTaille <> 3 AndAlso unTaille <> 5 Then Continue For
            ' Every mask is scanned for each size and filtered by bit count. That is up to 6 × 65
            ' 536 passes with sixteen candidates.
            For masque As Integer = 1 To sousEnsembleTotal - 1
                Dim bitsActifs As Integer = 0
                For index = 0 To candidatePoints.Count - 1
                    If (masque And (1 << index)) <> 0 Then bitsActifs += 1
                Next
                If bitsActifs <> unTaille OrElse (porteurAncrage >= 0 AndAlso (masque And (1 << porteurAncrage)) = 0) Then Continue For
                Dim candidatesEtProchains = New List(Of Point2f)(unTaille)
                Dim valeursEtProchains = New List(Of Double)(unTaille)
                For index = 0 To candidatePoints.Count - 1
                    If (masque And (1 << index)) <> 0 Then
                        candidatesEtProchains.Add(candidatePoints(index))
                        valeursEtProchains.Add(candidatePeakValues(index))
                    End If
                Next
                Dim probabilitéScore = Double.NegativeInfinity
                ' probabilitéScore receives the centroid distance to the localization center, used
                ' as the score penalty.
                If Not IsPipSubsetValid(candidatesEtProchains, localizationCenter, slotHeight, probabilitéScore) Then Continue For
                Dim centreZone As Double = candidatesEtProchains.Average(Function(point) point.X)
                Dim centreZone2 As Double = candidatesEtProchains.Average(Function(point) point.Y)
                Dim dx As Double = centreZone - geographicCenter.X
                Dim dy As Double = centreZone2 - geographicCenter.Y
                Dim distanceZone As Double = Math.Sqrt(dx * dx + dy * dy)
                ' Plausibility is judged from the subset centroid's distance to the geographic
                ' center, while the penalty uses the distance to the localization center.
                If Not EstSousEnsemblePlausible(candidatesEtProchains, valeursEtProchains, geographicCenter, distanceZone, slotHeight) Then Continue For

                ' Score : somme des pics, légèrement pénalisée par l'écart au centre.
                Dim probabilitéTrieParValeur = valeursEtProchains.Sum() - 0.05 * probabilitéScore / slotHeight
                ' Example with rayonTypique 100: peaks 0.3 + 0.3 with the centroid 10 px off score
                ' 0.6 − 0.005 = 0.595, which beats a single 0.35 peak. The strict comparison keeps
                ' the first subset found among equal scores: larger sizes first, then lower masks.
                If probabilitéTrieParValeur <= meilleurScore Then Continue For
                meilleurScore = probabilitéTrieParValeur
                meilleursPics = candidatesEtProchains
                meilleursPicsValeurs = valeursEtProchains
            Next
        Next

        If meilleursPics Is Nothing OrElse meilleursPicsValeurs Is Nothing Then Return False
        selectedPoints = meilleursPics
        selectedPeakValues = meilleursPicsValeurs
        Return True
    End Function

    ''' <summary>
    ''' Requires 1 to 6 points, a centroid within 0.3 × slotHeight of the localization center and a
    ''' largest pairwise distance of at most 0.38 × slotHeight, then delegates the shape check.
    ''' centerDistance stays at MaxValue when the count test fails.
    ''' </summary>
    Private Shared Function IsPipSubsetValid(points As IReadOnlyList(Of Point2f),
                                             localizationCenter As Point,
                                             slotHeight As Double,
                                             ByRef centerDistance As Double) As Boolean
        centerDistance = Double.MaxValue
        If points Is Nothing OrElse points.Count < 1 OrElse points.Count > 6 Then Return False

        Dim centroidX As Double = points.Average(Function(point) point.X)
        Dim centroidY As Double = points.Average(Function(point) point.Y)
        Dim dx = centroidX - localizationCenter.X
        Dim dy = centroidY - localizationCenter.Y
        centerDistance = Math.Sqrt(dx * dx + dy * dy)
        ' With slotHeight (rayonTypique) 100, the centroid must lie within 30 px.
        If centerDistance > slotHeight * FractionEcartMinUnDeux Then Return False

        Dim distanceMaxentrepoints = 0.0
        For pointUn = 0 To points.Count - 2
            For pointDeux = pointUn + 1 To points.Count - 1
                Dim ddx As Double = points(pointDeux).X - points(pointUn).X
                Dim ddy As Double = points(pointDeux).Y - points(pointUn).Y
                distanceMaxentrepoints = Math.Max(distanceMaxentrepoints, Math.Sqrt(ddx * ddx + ddy * ddy))
            Next
        Next
        ' With slotHeight 100, no two pips may be more than 38 px apart, which matches the peak
        ' search radius.
        If distanceMaxentrepoints > slotHeight * 0.38 Then Return False

        Return IsPipPatternCoherent(points, slotHeight)
    End Function

    ''' <summary>
    ''' Zeroes both response maps wherever a pixel lies closer to another die's center, so each die
    ''' only sees its own share of the image (a nearest-center partition).
    ''' </summary>
    Private Shared Sub MaskResponsesOwnedByOtherDice(brightResponse As Mat,
                                                     darkResponse As Mat,
                                                     roi As Rect,
                                                     localizationCenter As Point,
                                                     localizationCenters As IReadOnlyList(Of Point))
        ' With fewer than two centers no other die can claim a pixel.
        If localizationCenters Is Nothing OrElse localizationCenters.Count < 2 Then Return

        ' The mask has the response size, the clipped window, and roi translates its pixels into
        ' image coordinates.
        Using masque = New Mat(brightResponse.Size(), MatType.CV_8UC1, Scalar.Black)
            For yRelatif = 0 To masque.Height - 1
                Dim absY = roi.Y + yRelatif
                For xRelatif = 0 To masque.Width - 1
                    Dim absX = roi.X + xRelatif
                    ' Squared distances in Long are compared directly. This avoids a square root
                    ' and cannot overflow at image sizes.
                    Dim deltaXSelf = CLng(absX) - CLng(localizationCenter.X)
                    Dim deltaYSelf = CLng(absY) - CLng(localizationCenter.Y)
                    Dim distanceSelf = deltaXSelf * deltaXSelf + deltaYSelf * deltaYSelf

                    Dim proprieteAutre As Boolean = False
                    For Each otherCenter In localizationCenters
                        ' The die's own center is skipped by exact coordinates, which is why
                        ' callers replace it in the list when they move the window.
                        If otherCenter.X = localizationCenter.X AndAlso otherCenter.Y = localizationCenter.Y Then Continue For
                        Dim deltaX = CLng(absX) - CLng(otherCenter.X)
                        Dim deltaY = CLng(absY) - CLng(otherCenter.Y)
                        Dim distanceOther = deltaX * deltaX + deltaY * deltaY
                        ' Ties are broken by position. Example: own center (10,5), other center
                        ' (4,5), pixel (7,5) at equal distance. The other center has the smaller
                        ' X, so it owns the pixel and the pixel is masked.
                        If distanceOther < distanceSelf OrElse
                           (distanceOther = distanceSelf AndAlso IsPreferredOwner(otherCenter, localizationCenter)) Then
                            proprieteAutre = True
                            Exit For
                        End If
                    Next

                    If proprieteAutre Then masque.Set(Of Byte)(yRelatif, xRelatif, CByte(255))
                Next
            Next

            ' Both maps are masked, so the polarity choice and the peaks ignore the other dice.
            brightResponse.SetTo(Scalar.Black, masque)
            darkResponse.SetTo(Scalar.Black, masque)
        End Using
    End Sub

    ''' <summary>
    ''' Orders centers by X, then Y. The smaller one wins an equidistant pixel, so exactly one of
    ''' two tied dice owns it.
    ''' </summary>
    Private Shared Function IsPreferredOwner(firstCenter As Point, secondCenter As Point) As Boolean
        Return firstCenter.X < secondCenter.X OrElse
               (firstCenter.X = secondCenter.X AndAlso firstCenter.Y < secondCenter.Y)
    End Function

    ''' <summary>
    ''' Returns a new Mat, upright and enlarged, that the caller must dispose.
    ''' </summary>
    Public Function ExtractDeskewedZoomed(src As Mat,
                                          analysis As DicePipAnalysis,
                                          localizationBounds As Rect,
                                          localizationCenter As Point,
                                          slotHeight As Double,
                                          Optional zoomFactor As Double = 4.0,
                                          Optional dieSizePx As Double? = Nothing) As Mat
        Dim angle As Single
        Dim centre As Point2f
        Dim taille As Single

        ' A valid analysis gives the pip centroid, the pattern angle, and the analysis window side
        ' (die side × 0.75).
        If analysis IsNot Nothing AndAlso analysis.IsValid Then
            centre = analysis.Center
            angle = CSng(analysis.AngleDeg)
            taille = CSng(If(dieSizePx.HasValue AndAlso dieSizePx.Value > 0,
                             dieSizePx.Value, slotHeight * SeuilClarteCentreCinq) * FacteurEchelleDe)
        Else
            ' Otherwise the localization box is cropped unrotated, sized by its longer side.
            centre = New Point2f(CSng(localizationCenter.X), CSng(localizationCenter.Y))
            angle = 0.0F
            taille = CSng(Math.Max(localizationBounds.Width, localizationBounds.Height))
        End If

        ' A square crop, so ExtractAndDeskew never swaps the sides.
        Dim rect = New RotatedRect(centre, New Size2f(taille, taille), angle)

        Using zoomé = ExtractAndDeskew(src, rect)
            Dim enfin = New Mat()
            ' With the default factor of 4 and a 45 px crop (51 px with padding), the result is
            ' 204 px square.
            Cv2.Resize(zoomé, enfin, New Size(0, 0), zoomFactor, zoomFactor, InterpolationFlags.Cubic)
            Return enfin
        End Using
    End Function

    ''' <summary>
    ''' Only the maximum is used. The minimum and both locations are discarded.
    ''' </summary>
    Private Shared Function GetMaximum(response As Mat) As Double
        Dim minEssai As Double, maximumEssai As Double
        Dim minLieu As [Point], locMax As [Point]
        Cv2.MinMaxLoc(response, minEssai, maximumEssai, minLieu, locMax)
        Return maximumEssai
    End Function

    ' Efface une bande de 8 % sur chaque bord de la carte de réponse.
    Private Shared Sub ClearBorder(response As Mat)
        ' For a 45 px window the band is max(3, round(3.6)) = 4 px. Peaks touching the border
        ' would fail the Hessian sampling, or belong to a neighbouring die.
        Dim risque = Math.Max(3, CInt(Math.Round(Math.Min(response.Width, response.Height) * 0.08)))
        Cv2.Rectangle(response, New Rect(0, 0, response.Width, risque), Scalar.Black, -1) ' top
        Cv2.Rectangle(response, New Rect(0, response.Height - risque, response.Width, risque), Scalar.Black, -1) ' bottom
        Cv2.Rectangle(response, New Rect(0, 0, risque, response.Height), Scalar.Black, -1) ' left
        Cv2.Rectangle(response, New Rect(response.Width - risque, 0, risque, response.Height), Scalar.Black, -1) ' right
    End Sub

    ' Un pic est circulaire si la hessienne locale est négative et que ses
    ' deux valeurs propres sont comparables.
    Private Shared Function IsCircularPeak(response As Mat, location As [Point], sampleStep As Integer, ByRef circularityValue As Double) As Boolean
        ' Stays 0 when the peak is too close to the border to sample or is not a maximum.
        circularityValue = 0.0

        ' Pas d'échantillonnage possible trop près du bord.
        If location.X - sampleStep < 0 OrElse location.Y - sampleStep < 0 OrElse
           location.X + sampleStep >= response.Width OrElse location.Y + sampleStep >= response.Height Then
            Return False
        End If

        ' The response maps are CV_32FC1, hence reading Single.
        Dim valeurfCentre As Double = response.At(Of Single)(location.Y, location.X)

        ' Dérivées secondes par différences finies.
        Dim dxx = response.At(Of Single)(location.Y, location.X - sampleStep) - 2 * valeurfCentre + response.At(Of Single)(location.Y, location.X + sampleStep)
        Dim dyy = response.At(Of Single)(location.Y - sampleStep, location.X) - 2 * valeurfCentre + response.At(Of Single)(location.Y + sampleStep, location.X)
        ' The cross derivative comes from the four diagonal neighbours at distance step, divided
        ' by 4 for the central-difference scale.
        Dim dxy = (response.At(Of Single)(location.Y + sampleStep, location.X + sampleStep) - response.At(Of Single)(location.Y + sampleStep, location.X - sampleStep) - response.At(Of Single)(location.Y - sampleStep, location.X + sampleStep) + response.At(Of Single)(location.Y - sampleStep, location.X - sampleStep)) / 4.0

        ' Valeurs propres de la hessienne.
        Dim traceVALUE = dxx + dyy
        ' Square root of the discriminant of the 2×2 Hessian. The eigenvalues are (trace ± this) /
        ' 2.
        Dim traceCarré As Double = Math.Sqrt((dxx - dyy) * (dxx - dyy) + 4 * dxy * dxy)
        Dim valeur1 = Math.Abs((traceVALUE + traceCarré) / 2.0)
        Dim valeur2 = Math.Abs((traceVALUE - traceCarré) / 2.0)
        Dim valGrand As Double = Math.Max(valeur1, valeur2)

        ' Un maximum local exige une trace négative.
        If traceVALUE >= 0 OrElse valGrand < 0.000001 Then Return False

        Dim valPetit As Double = Math.Min(valeur1, valeur2)
        ' Ratio of the smaller to the larger absolute eigenvalue, 1 for a round peak. Example: dxx
        ' −0.04, dyy −0.01, dxy 0 gives 0.01 / 0.04 = 0.25 ≥ 0.2, so the peak is accepted as
        ' circular.
        circularityValue = valPetit / valGrand
        Return circularityValue >= FractionEcartMilieuxDiagonalesCinq
    End Function

    ' Cinq dans un six : un pic fort proche du centre du six et les quatre
    ' points du six les plus proches de ce pic forment-ils un 5 ?
    Private Shared Function CinqDansUnSix(six As List(Of Point2f),
                                          candidats As List(Of Point2f),
                                          pics As List(Of Double),
                                          slotHeight As Double,
                                          ByRef cinq As List(Of Point2f),
                                          ByRef picsCinq As List(Of Double)) As Boolean
        ' Both outputs stay Nothing on any failure, and the candidate and peak lists must line up
        ' index by index.
        cinq = Nothing
        picsCinq = Nothing
        If six Is Nothing OrElse six.Count <> 6 OrElse candidats Is Nothing OrElse pics Is Nothing OrElse
           candidats.Count <> pics.Count OrElse pics.Count = 0 Then Return False

        ' A non-positive maximum would make the 80 % peak test meaningless.
        Dim maximumGlobal = pics.Max()
        If maximumGlobal <= 0 Then Return False

        Dim centreX As Double = six.Average(Function(point) point.X)
        Dim centreY As Double = six.Average(Function(point) point.Y)
        ' The six's point nearest its own centroid. A true center pip must lie closer than this.
        Dim distanceMinSix As Double = six.Min(Function(pointSix) Math.Sqrt(Math.Pow(pointSix.X - centreX, 2) + Math.Pow(pointSix.Y - centreY, 2)))

        ' Candidat hors du six, fort (au moins 80 % du maximum) et plus proche
        ' du centre que tous les points du six.
        Dim centreLocal As Integer = -1
        Dim ecartCentreLocalMinimum As Double = Double.MaxValue
        For indexCand = 0 To candidats.Count - 1
            Dim pointCand = candidats(indexCand)
            ' A candidate matching a six point within half a pixel on both axes counts as part of
            ' the six and is skipped.
            If six.Any(Function(pointSix) Math.Abs(pointSix.X - pointCand.X) < 0.5F AndAlso Math.Abs(pointSix.Y - pointCand.Y) < 0.5F) OrElse
               pics(indexCand) / maximumGlobal < SeuilPicPointCentralSix Then Continue For
            Dim ecartLocal = Math.Sqrt(Math.Pow(pointCand.X - centreX, 2) + Math.Pow(pointCand.Y - centreY, 2))
            ' Keeps the strong candidate nearest the centroid, provided it beats every six point.
            If ecartLocal < distanceMinSix AndAlso ecartLocal < ecartCentreLocalMinimum Then
                ecartCentreLocalMinimum = ecartLocal
                centreLocal = indexCand
            End If
        Next indexCand
        If centreLocal < 0 Then Return False

        Dim centreLocalCandid = candidats(centreLocal)
        ' The four six points nearest the central candidate are taken as the corners of the 5.
        Dim quatreProchesDuCentre As List(Of Point2f) = six.OrderBy(Function(pointSix) Math.Sqrt(Math.Pow(CDbl(pointSix.X - centreLocalCandid.X), 2) + Math.Pow(CDbl(pointSix.Y - centreLocalCandid.Y), 2))).Take(4).ToList()

        Dim cinqCandidatsAjoute = New List(Of Point2f)(quatreProchesDuCentre)
        cinqCandidatsAjoute.Add(centreLocalCandid)
        If Not IsPipPatternCoherent(cinqCandidatsAjoute, slotHeight) Then Return False

        ' Peak values are recovered by position from the candidate list. A corner not found there
        ' fails the whole test.
        Dim valeursDuCinq = New List(Of Double)()
        For Each pointCinq In cinqCandidatsAjoute
            Dim indexCinq = -1
            For idx = 0 To candidats.Count - 1
                If Math.Abs(candidats(idx).X - pointCinq.X) < 0.5F AndAlso Math.Abs(candidats(idx).Y - pointCinq.Y) < 0.5F Then indexCinq = idx : Exit For
            Next
            If indexCinq < 0 Then Return False
            valeursDuCinq.Add(pics(indexCinq))
        Next
        cinq = cinqCandidatsAjoute
        picsCinq = valeursDuCinq
        Return True
    End Function

    ' Six en deux rangées parallèles : une partition en deux rangées de trois
    ' points alignés dont les directions diffèrent d'au plus 20°.
    Private Shared Function SixEnDeuxRangeesParalleles(points As IReadOnlyList(Of Point2f)) As Boolean
        ' Requires exactly six points. Point 0 is fixed in row one and two of the other five
        ' complete it, so the ten pairs cover every split into two triples.
        If points Is Nothing OrElse points.Count <> 6 Then Return False

        Dim angleUn As Double, angleDeux As Double
        For indexUn = 1 To 4
            For indexDeux = indexUn + 1 To 5
                Dim rangeeUn = New List(Of Point2f)() From {points(0), points(indexUn), points(indexDeux)}
                Dim rangeeDeux = New List(Of Point2f)()
                For index = 1 To 5
                    If index <> indexUn AndAlso index <> indexDeux Then rangeeDeux.Add(points(index))
                Next
                If Not RangeeAlignee(rangeeUn, angleUn) OrElse Not RangeeAlignee(rangeeDeux, angleDeux) Then Continue For
                ' Row angles lie in [0, 180), so their difference is folded to at most 90°.
                ' Example: rows at 5° and 170° differ by 165°, folded to 15 ≤ 20, so they count as
                ' parallel.
                Dim ecartAngulaire = Math.Abs(angleUn - angleDeux) Mod 180.0
                ecartAngulaire = Math.Min(ecartAngulaire, 180.0 - ecartAngulaire)
                If ecartAngulaire <= EcartMaxAngleRangeesSix Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Three points form a row when the third lies near the midpoint of the farthest pair. angle is
    ''' then that pair's direction in [0, 180) degrees, and 0 when the row is rejected.
    ''' </summary>
    Private Shared Function RangeeAlignee(rangee As List(Of Point2f), ByRef angle As Double) As Boolean
        angle = 0.0

        ' Paire de points la plus éloignée : les extrémités de la rangée.
        Dim bestA = 0, bestB = 1, maxDist = -1.0
        For i = 0 To 1
            For j = i + 1 To 2
                Dim di As Double = rangee(j).X - rangee(i).X
                Dim dj As Double = rangee(j).Y - rangee(i).Y
                Dim d = Math.Sqrt(di * di + dj * dj)
                If d > maxDist Then maxDist = d : bestA = i : bestB = j
            Next j
        Next i
        If maxDist <= 0 Then Return False

        ' Le troisième point doit se trouver près du milieu des extrémités.
        Dim extremeIdx = 3 - bestA - bestB
        Dim centreX = (rangee(bestA).X + rangee(bestB).X) / 2.0
        Dim centreY = (rangee(bestA).Y + rangee(bestB).Y) / 2.0
        Dim ddx = rangee(extremeIdx).X - centreX
        Dim ddy = rangee(extremeIdx).Y - centreY
        ' With ends 40 px apart, the third point must lie within 6 px of their midpoint.
        If Math.Sqrt(ddx * ddx + ddy * ddy) > EcartMaxMilieuTrois * maxDist Then Return False

        ' Atan2 gives (−180, 180], and adding 180 to negatives makes opposite directions equal.
        angle = Math.Atan2(rangee(bestB).Y - rangee(bestA).Y, rangee(bestB).X - rangee(bestA).X) * 180.0 / Math.PI
        If angle < 0 Then angle += 180.0
        Return True
    End Function

    ''' <summary>
    ''' Shape test for each pip count, with scales relative to slotHeight (rayonTypique from the
    ''' callers here). Counts outside 1–6 return False.
    ''' </summary>
    Private Shared Function IsPipPatternCoherent(points As IReadOnlyList(Of Point2f), slotHeight As Double) As Boolean
        Dim count = points.Count

        ' A single pip has no geometry to check.
        If count = 1 Then Return True
        If count = 2 Then
            ' Deux points à un écart plausible.
            Dim ecartX As Double = points(1).X - points(0).X
            Dim ecartY As Double = points(1).Y - points(0).Y
            Dim ecart = Math.Sqrt(ecartX * ecartX + ecartY * ecartY)
            ' With slotHeight 100, two pips must be 10 to 38 px apart.
            Return ecart >= slotHeight * 0.1 AndAlso ecart <= slotHeight * 0.38
        End If

        If count = 3 Then
            ' Trois points alignés et régulièrement espacés.
            If CovarianceRatio(points) > 0.15 Then Return False
            ' The farthest pair gives the ends, and the remaining index 3 − a − b is the middle
            ' point.
            Dim indexA = 0, indexB = 1, extremeDist = -1.0
            For indexUn = 0 To 1
                For indexDeux = indexUn + 1 To 2
                    Dim longX As Double = points(indexDeux).X - points(indexUn).X
                    Dim longY As Double = points(indexDeux).Y - points(indexUn).Y
                    Dim longueur = Math.Sqrt(longX * longX + longY * longY)
                    If longueur > extremeDist Then extremeDist = longueur : indexA = indexUn : indexB = indexDeux
                Next
            Next
            Dim apexIdx = 3 - indexA - indexB
            Dim milieuX = (points(indexA).X + points(indexB).X) / 2.0
            Dim milieuY = (points(indexA).Y + points(indexB).Y) / 2.0
            Dim ecartX = points(apexIdx).X - milieuX
            Dim ecartY = points(apexIdx).Y - milieuY
            If extremeDist <= 0 OrElse Math.Sqrt(ecartX * ecartX + ecartY * ecartY) > EcartMaxMilieuTrois * extremeDist Then Return False

            ' Projects the points on their principal axis and sorts them, so the two gaps are
            ' measured along the row.
            Dim angleAxe As Double = PrincipalAxisAngle(points) * Math.PI / 180.0
            Dim cosAxe = Math.Cos(angleAxe)
            Dim sinAxe = Math.Sin(angleAxe)
            Dim projections As New List(Of Double)()
            For Each pointTrois In points
                projections.Add(pointTrois.X * cosAxe + pointTrois.Y * sinAxe)
            Next
            projections.Sort()
            Dim intervalleUn = projections(1) - projections(0)
            Dim intervalleDeux = projections(2) - projections(1)
            ' A zero gap means two points project onto one spot.
            If Math.Min(intervalleUn, intervalleDeux) <= 0 Then Return False
            ' Gaps of 10 and 17 px give 1.7 ≤ 1.8 and pass. Gaps of 8 and 16 px give 2.0 and fail.
            Return Math.Max(intervalleUn, intervalleDeux) / Math.Min(intervalleUn, intervalleDeux) <= RapportMaxDiagonaleCarreCinq
        End If

        ' A 4 must be a compact, roughly square set of corners.
        If count = 4 Then
            Return IsCornerPattern(points)
        End If

        If count = 5 Then
            ' Un point central et quatre coins.
            Dim centreX As Double = points.Average(Function(point) point.X)
            Dim centreY As Double = points.Average(Function(point) point.Y)
            ' The point nearest the centroid is taken as the center pip.
            Dim indexCentral = 0, ecartCentral = Double.MaxValue
            For index = 0 To points.Count - 1
                Dim ecartX = points(index).X - centreX
                Dim ecartY = points(index).Y - centreY
                Dim ecart = Math.Sqrt(ecartX * ecartX + ecartY * ecartY)
                If ecart < ecartCentral Then ecartCentral = ecart : indexCentral = index
            Next
            Dim externes = New List(Of Point2f)()
            For index = 0 To points.Count - 1
                If index <> indexCentral Then externes.Add(points(index))
            Next
            ' Despite its name, this is the mean distance of the four outer points from the
            ' centroid.
            Dim minExterne = externes.Average(Function(point) Math.Sqrt((point.X - centreX) * (point.X - centreX) + (point.Y - centreY) * (point.Y - centreY)))
            ' The center pip must lie within 0.4 of that mean distance, and the remaining four
            ' must form a corner pattern.
            Return minExterne > 0 AndAlso ecartCentral <= minExterne * FractionDistanceMaxDeuxCompact AndAlso IsCornerPattern(externes)
        End If

        If count = 6 Then
            ' Points tous à distance comparable du centre, nuage allongé.
            Dim covariance = CovarianceRatio(points)
            Dim centreX As Double = points.Average(Function(point) point.X)
            Dim centreY As Double = points.Average(Function(point) point.Y)
            Dim minDist = Double.MaxValue, maxDif = 0.0
            For Each point In points
                Dim dx = point.X - centreX
                Dim dy = point.Y - centreY
                Dim dist = Math.Sqrt(dx * dx + dy * dy)
                minDist = Math.Min(minDist, dist) : maxDif = Math.Max(maxDif, dist)
            Next
            ' No point may be nearer the centroid than 0.35 of the farthest. Example: 5 px against
            ' 20 px gives 0.25 and fails.
            If maxDif <= 0 OrElse minDist / maxDif < 0.35 Then Return False
            ' Example: a 2×3 grid with equal spacing a has scatter sums 6a² across and 4a² along,
            ' a ratio of about 0.67, within 0.18–1.
            Return covariance >= 0.18 AndAlso covariance <= 1.0
        End If

        Return False
    End Function

    ''' <summary>
    ''' Four points whose distances from the centroid vary by at most 1.6× and whose spread is not
    ''' flat (covariance ratio ≥ 0.45). A square gives 1.0 for both.
    ''' </summary>
    Private Shared Function IsCornerPattern(points As IReadOnlyList(Of Point2f)) As Boolean
        If points.Count <> 4 Then Return False
        Dim centreX As Double = points.Average(Function(point) point.X)
        Dim centreY As Double = points.Average(Function(point) point.Y)
        Dim minDist = Double.MaxValue, maxDif = 0.0
        For Each point In points
            Dim dx = point.X - centreX
            Dim dy = point.Y - centreY
            Dim dist = Math.Sqrt(dx * dx + dy * dy)
            minDist = Math.Min(minDist, dist) : maxDif = Math.Max(maxDif, dist)
        Next
        ' A zero distance means a point sits exactly on the centroid, which a corner set cannot
        ' have.
        If minDist <= 0 OrElse maxDif / minDist > 1.6 Then Return False
        Return CovarianceRatio(points) >= SeuilRatioAncrage
    End Function

    ''' <summary>
    ''' Ratio of the smaller to the larger eigenvalue of the points' scatter matrix: 0 for collinear
    ''' points, 1 for an even spread such as a square's corners.
    ''' </summary>
    Private Shared Function CovarianceRatio(points As IReadOnlyList(Of Point2f)) As Double
        Dim centroidX As Double = points.Average(Function(point) point.X)
        Dim centroidY As Double = points.Average(Function(point) point.Y)
        Dim details = 0.0, detailNonDiag = 0.0, detailDiagonal = 0.0
        For Each point In points
            Dim longX = point.X - centroidX, longY = point.Y - centroidY
            details += longX * longX
            detailNonDiag += longY * longY
            detailDiagonal += longX * longY
        Next
        Dim trace = details + detailNonDiag
        Dim differenceDiag As Double = Math.Sqrt((details - detailNonDiag) * (details - detailNonDiag) + 4 * detailDiagonal * detailDiagonal)
        Dim valGrand = (trace + differenceDiag) / 2.0
        Dim valPetit As Double = Math.Max(0.0, (trace - differenceDiag) / 2.0)
        ' All points identical give a zero scatter, reported as 0.
        If valGrand <= 0 Then Return 0.0
        Return valPetit / valGrand
    End Function

    ''' <summary>
    ''' Angle of the die in (−45, 45] degrees, where 0 means sides aligned with the image axes.
    ''' </summary>
    Private Shared Function ComputeOrientation(points As IReadOnlyList(Of Point2f)) As Double
        Select Case points.Count
            Case 1
                Return 0.0
            Case 2, 3
                ' Pips of a 2 or 3 run along a diagonal of the face, so 45° is removed. Points
                ' (0,0) and (10,10) have axis 45°, which gives 0.
                Return NormalizeAngle90(PrincipalAxisAngle(points) - 45.0)
            Case 4, 5
                Return SquarePatternAngle(points)
            Case 6
                Return NormalizeAngle90(PrincipalAxisAngle(points))
            Case Else
                Return 0.0
        End Select
    End Function

    ''' <summary>
    ''' Vecteurs unitaires des deux axes du dé, le long de l'orientation puis à angle droit.
    ''' </summary>
    Private Shared Function VecteursAlignesCamera(orientationDeg As Double) As Point2f()
        ' Angle in radians, giving unit vectors along the die's first side and its perpendicular.
        Dim a As Double = orientationDeg * Math.PI / 180.0
        Return {New Point2f(CSng(Math.Cos(a)), CSng(Math.Sin(a))), New Point2f(CSng(-Math.Sin(a)), CSng(Math.Cos(a)))}
    End Function

    Private Shared Function PrincipalAxisAngle(points As IReadOnlyList(Of Point2f)) As Double
        ' Angle de l'axe principal du nuage de points, en degrés.
        Dim averageX As Double = points.Average(Function(point) point.X)
        Dim averageY As Double = points.Average(Function(point) point.Y)
        Dim covarianceXX = 0.0, covarianceYY = 0.0, covarianceXY = 0.0
        For Each point In points
            Dim ecartX = point.X - averageX, ecartY = point.Y - averageY
            covarianceXX += ecartX * ecartX : covarianceYY += ecartY * ecartY : covarianceXY += ecartX * ecartY
        Next
        ' Half the angle of the covariance vector, in (−90, 90]. Example: points on the line y = x
        ' have equal Sxx, Syy and Sxy, so atan2(2S, 0) = 90° and the result is 45°.
        Return 0.5 * Math.Atan2(2 * covarianceXY, covarianceXX - covarianceYY) * 180.0 / Math.PI
    End Function

    ''' <summary>
    ''' Averages the side directions of a 4, or of a 5 without its center, and folds them to a 90°
    ''' period.
    ''' </summary>
    Private Shared Function SquarePatternAngle(points As IReadOnlyList(Of Point2f)) As Double
        Dim pointsCarre As New List(Of Point2f)(points)
        ' Pour un 5, le point central est retiré.
        If pointsCarre.Count = 5 Then
            Dim centreX As Double = pointsCarre.Average(Function(point) point.X)
            Dim centreY As Double = pointsCarre.Average(Function(point) point.Y)
            Dim indexCentral = 0, distanceCentralMin = Double.MaxValue
            For index = 0 To pointsCarre.Count - 1
                Dim ecartX = pointsCarre(index).X - centreX
                Dim ecartY = pointsCarre(index).Y - centreY
                Dim minDist = ecartX * ecartX + ecartY * ecartY
                If minDist < distanceCentralMin Then distanceCentralMin = minDist : indexCentral = index
            Next
            pointsCarre.RemoveAt(indexCentral)
        End If

        ' Mesure de toutes les paires de coins.
        Dim pairesMesure As New List(Of PairMeasure)()
        For indexUn = 0 To pointsCarre.Count - 2
            For indexDeux = indexUn + 1 To pointsCarre.Count - 1
                Dim ecartX As Double = pointsCarre(indexDeux).X - pointsCarre(indexUn).X
                Dim ecartY As Double = pointsCarre(indexDeux).Y - pointsCarre(indexUn).Y
                pairesMesure.Add(New PairMeasure() With {.Distance = Math.Sqrt(ecartX * ecartX + ecartY * ecartY), .AngleRad = Math.Atan2(ecartY, ecartX)})
            Next
        Next
        If pairesMesure.Count = 0 Then Return 0.0

        pairesMesure.Sort(Function(first As PairMeasure, second As PairMeasure) first.Distance.CompareTo(second.Distance))

        ' Only pairs up to 1.35 × the shortest count as sides. A square's diagonals, about 1.41 ×
        ' side, are excluded.
        Dim minimalDistance = pairesMesure(0).Distance * 1.35

        ' Moyenne circulaire modulo 90° des directions des côtés (angles
        ' multipliés par quatre), les diagonales étant exclues.
        Dim sommeCos As Double = 0.0, sommeSin As Double = 0.0
        For Each paire In pairesMesure
            If paire.Distance > minimalDistance Then Continue For
            ' Multiplying by 4 makes opposite directions and perpendicular sides coincide. Sides
            ' at 30° and 120° both map to 120° (480° ≡ 120°), and the mean divided by 4 gives 30°.
            Dim angleMod4 = 4.0 * paire.AngleRad
            sommeCos += Math.Cos(angleMod4) : sommeSin += Math.Sin(angleMod4)
        Next
        Dim angleMoyen = Math.Atan2(sommeSin, sommeCos)
        ' The circular mean is divided back by 4 and folded into the ±45° range.
        Return NormalizeAngle90(angleMoyen * 180.0 / Math.PI / 4.0)
    End Function

    ''' <summary>
    ''' Folds any angle into [−45, 45). Example: 60 → (105 mod 90) = 15 → −30. For −50, VB Mod keeps
    ''' the sign (−5), so 90 is added before subtracting 45, which gives 40.
    ''' </summary>
    Private Shared Function NormalizeAngle90(angleDeg As Double) As Double
        Dim normalized = (angleDeg + 45.0) Mod 90.0
        If normalized < 0 Then normalized += 90.0
        Return normalized - 45.0
    End Function

    ''' <summary>
    ''' Returns a new Mat that the caller owns. The rectangle's center is kept, and its angle gains
    ''' 90° when the sides must be swapped to make the width the longer one.
    ''' </summary>
    Private Shared Function ExtractAndDeskew(src As Mat, rect As RotatedRect) As Mat
        Dim angle = rect.Angle
        Dim size = rect.Size
        ' Oriente le rectangle avec la largeur comme plus grand côté.
        If size.Width < size.Height Then
            angle += 90.0F
            Dim tmp = size.Width
            size.Width = size.Height
            size.Height = tmp
        End If
        ' Rotation de l'image autour du centre, puis extraction du dé.
        Using rotationMatrix = Cv2.GetRotationMatrix2D(rect.Center, angle, 1.0)
            Using pivot = New Mat()
                ' The whole image is rotated about the die center. Pixels coming from outside the
                ' image are filled with the constant border, black by default.
                Cv2.WarpAffine(src, pivot, rotationMatrix, New Size(src.Width, src.Height), InterpolationFlags.Cubic, BorderTypes.Constant)
                ' Three pixels of margin on each side keep the pips at the edge from being cut.
                Dim outSize = New Size(CInt(Math.Round(size.Width + 6.0F)), CInt(Math.Round(size.Height + 6.0F)))
                Dim valeur = New Mat()
                Cv2.GetRectSubPix(pivot, outSize, rect.Center, valeur)
                Return valeur
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Distance and direction in radians of one pair of corners, sorted by distance in
    ''' SquarePatternAngle.
    ''' </summary>
    Private Structure PairMeasure
        Public Distance As Double
        Public AngleRad As Double
    End Structure

End Class
