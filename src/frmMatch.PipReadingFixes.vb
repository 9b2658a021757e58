Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ' Emplacements suspects (prise de vue caméra) relevés sur la dernière capture.

    ' Nombre de « 1 » mis en doute retrouvés sur la dernière capture (au plus 2).

    ' Les « 1 » mis en doute sur la dernière capture.

    ' Analyses de dé des « 1 » mis en doute sur la dernière capture.

    ' Analyses de dé des « 1 » validés par leur position seule sur la dernière capture.
    Private _analysesUnsValidesParPosition As HashSet(Of DicePipAnalysis)

    ' Part de la clarté des points au-delà de laquelle des coins moins clairs que les
    ' points passent plutôt pour le fond que pour des points.
    Private Const FractionEcartCoinPointQuatre As Double = 0.06

    ' Valeurs alternatives (2, 1) proposées pour la dernière capture quand, une face du
    ' dé étant vue de biais, les coins de cette face pourraient aussi être des points.
    Private _alternativesFaceDeCoteDerniereCapture As List(Of (Face1 As Integer, Face2 As Integer))

    ' Dés notés sur une place de dame, avec l'heure de la note (retenus 30 secondes).
    Private ReadOnly _candidatsDeSurDame As Dictionary(Of (X As Integer, Y As Integer), Date)
    ''' <summary>
    ''' Noting and lookup both hold this lock around every access to _candidatsDeSurDame.
    ''' </summary>
    Private ReadOnly _verrouCandidatsDeSurDame As Object

    ' Calibration du warp (taille des dés et des places).

    ' Dernier indice des 16 angles échantillonnés sur l'anneau autour d'un point.

    ' Valeurs alternatives des dés proposées pour la dernière capture.


    ' Complète un « 2 » vu de biais : soit en « 4 » quand un carré de points se dessine
    ' d'un côté des deux points, soit en « 3 » quand le point central est bien présent.
    Private Sub CompleterTroisPointCentralManque(selections As IReadOnlyList(Of DiceCandidateEvaluation), src As Mat)

        If selections Is Nothing OrElse src Is Nothing OrElse src.Empty() Then Exit Sub

        ' La taille d'un dé retenue du warp.
        Dim taille As Double = New Double() {_warpCalibration.Dice1AverageWidth, _warpCalibration.Dice1AverageHeight, _warpCalibration.Dice2AverageWidth, _warpCalibration.Dice2AverageHeight}.Max()
        ' The largest measured dice side is used. Without it, 60% of the slot height is the
        ' fallback, and with neither nothing is done.
        If taille <= 0 Then taille = _warpCalibration.SlotHeight * 0.6
        If taille <= 0 Then Exit Sub

        ' The radius is 5% of the dice size, with a minimum of 2. A 60 px die gives 3, which is a
        ' 7×7 window.
        Dim rayon As Integer = Math.Max(2, CInt(0.05 * taille))

        For Each d As DiceCandidateEvaluation In selections
            If d Is Nothing OrElse d.Analysis Is Nothing Then Continue For
            Dim a = d.Analysis
            ' Only a valid, reliable, bright 2 with exactly two points is reworked.
            If Not a.IsValid OrElse Not a.IsReliable OrElse
                    Not a.BrightPips OrElse a.PipCount <> 2 OrElse a.Points Is Nothing OrElse a.Points.Count <> 2 Then
                Continue For
            End If

            ' An exception on one die is swallowed and the loop goes on with the next.
            Try

                ' Les deux points détectés, le point central entre eux et les deux coins
                ' situés de part et d'autre du point central.
                Dim p1 As Point2f = a.Points(0)
                Dim p2 As Point2f = a.Points(1)
                Dim mur As New Point2f((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2)
                Dim ex As Single = (p2.X - p1.X) / 2
                Dim ey As Single = (p2.Y - p1.Y) / 2
                ' Turning the half vector by 90° about the midpoint gives two points across it at
                ' half the pip spacing, taken as bare face. For p1 = (0, 0) and p2 = (10, 0), mur
                ' is (5, 0) and the corners are (5, 5) and (5, -5).
                Dim coinMur1 As New Point2f(mur.X - ey, mur.Y + ex)
                Dim coinMur2 As New Point2f(mur.X + ey, mur.Y - ex)

                ' Clarté maximale locale à chacun des emplacements.
                Dim clarte1 As Double = ClarteMaxLocale(src, p1, rayon)
                Dim clarte2 As Double = ClarteMaxLocale(src, p2, rayon)
                Dim clarteMur As Double = ClarteMaxLocale(src, mur, rayon)
                Dim clarteEntourage As Double = (ClarteMaxLocale(src, coinMur1, rayon) + ClarteMaxLocale(src, coinMur2, rayon)) / 2
                If Double.IsNaN(clarte1) OrElse Double.IsNaN(clarte2) OrElse Double.IsNaN(clarteMur) OrElse Double.IsNaN(clarteEntourage) Then Continue For

                Dim cPetit As Double = Math.Min(clarte1, clarte2)
                ' This is the contrast of the weaker pip over the bare face. The 30-level
                ' thresholds below are on this 0–255 scale.
                Dim ecart As Double = cPetit - clarteEntourage

                ' Un 3e point central : nettement au-dessus de l'entourage et presque aussi clair
                ' que le moins clair des deux points.
                Dim troisiemeCentral As Boolean = ecart >= 30 AndAlso clarteMur >= 0.8 * cPetit AndAlso clarteMur - clarteEntourage >= 0.5 * ecart
                Dim carreTrouve As Boolean = False
                Dim coinRetenu1 As New Point2f(0, 0)
                Dim coinRetenu2 As New Point2f(0, 0)
                Dim detail As String = ""

                If Not troisiemeCentral Then

                    ' On cherche, de chaque côté des deux points, un carré dont les deux autres
                    ' coins seraient eux aussi des points (un « 4 »).
                    Dim vx As Single = p2.X - p1.X
                    Dim vy As Single = p2.Y - p1.Y
                    For Each signe As Single In New Single() {1.0F, -1.0F}
                        ' (ox, oy) is the pip vector turned by 90° with the same length, so coin1
                        ' and coin2 close a square on the side chosen by signe. For p1 = (0, 0),
                        ' p2 = (10, 0) and signe 1, the corners are (0, 10) and (10, 10) and the
                        ' centre is (5, 5).
                        Dim ox As Single = -vy * signe
                        Dim oy As Single = vx * signe
                        Dim coin1 As New Point2f(p1.X + ox, p1.Y + oy)
                        Dim coin2 As New Point2f(p2.X + ox, p2.Y + oy)
                        Dim centreCarre As New Point2f(mur.X + ox / 2, mur.Y + oy / 2)
                        Dim clarteCoin1 As Double = ClarteMaxLocale(src, coin1, rayon)
                        Dim clarteCoin2 As Double = ClarteMaxLocale(src, coin2, rayon)
                        Dim clarteCentre As Double = ClarteMaxLocale(src, centreCarre, rayon)
                        If Double.IsNaN(clarteCoin1) OrElse Double.IsNaN(clarteCoin2) OrElse Double.IsNaN(clarteCentre) Then Continue For

                        Dim ecartCentre As Double = cPetit - clarteCentre
                        ' The square is complete when its centre is at least 30 levels darker than
                        ' the weaker pip and both corners climb back 85% of that gap. With cPetit
                        ' 200 and centre 100, each corner needs 185 or more.
                        Dim complet As Boolean = ecartCentre >= 30 AndAlso Math.Min(clarteCoin1, clarteCoin2) >= clarteCentre + 0.85 * ecartCentre
                        ' Des coins nettement moins clairs que les points sont plutôt le fond.
                        Dim coinsSombres As Boolean = complet AndAlso cPetit - Math.Min(clarteCoin1, clarteCoin2) > FractionEcartCoinPointQuatre * cPetit
                        ' This test is stricter than the one above. With the 0.06 fraction and
                        ' cPetit 200, a corner below 188 is refused even though it passed 185.
                        If coinsSombres Then
                            complet = False
                        End If

                        ' Un coin dont l'entourage est plus clair que celui des points est hors de la face du dé.
                        Dim horsFace As Boolean = False
                        Dim detailEntourage As String = ""
                        If complet Then
                            ' The radius is half the pip spacing, so the ring passes between a pip
                            ' and its neighbours. Pips 20 px apart give a 10 px ring.
                            Dim rayonAnneau As Double = 0.5 * Math.Sqrt(CDbl(vx) * vx + CDbl(vy) * vy)
                            Dim entourage1 As Double = MedianeAnneauGris(src, p1, rayonAnneau)
                            Dim entourage2 As Double = MedianeAnneauGris(src, p2, rayonAnneau)
                            Dim entourageCoin1 As Double = MedianeAnneauGris(src, coin1, rayonAnneau)
                            Dim entourageCoin2 As Double = MedianeAnneauGris(src, coin2, rayonAnneau)
                            ' If any ring has too few samples inside the image, the off-face test
                            ' is skipped and complet stands.
                            If Not Double.IsNaN(entourage1) AndAlso Not Double.IsNaN(entourage2) AndAlso Not Double.IsNaN(entourageCoin1) AndAlso Not Double.IsNaN(entourageCoin2) Then
                                Dim entouragePoints As Double = Math.Max(entourage1, entourage2)
                                ' The threshold lies halfway between the brighter pip surroundings
                                ' and the weaker pip, and never falls below the surroundings. With
                                ' surroundings 80 and cPetit 200, a corner ring median above 140
                                ' puts that corner off the face.
                                Dim seuil As Double = entouragePoints + 0.5 * Math.Max(0, cPetit - entouragePoints)
                                detailEntourage = String.Format(", entourage coins {0:F0}/{1:F0}, points {2:F0}/{3:F0}", entourageCoin1, entourageCoin2, entourage1, entourage2)
                                If Math.Max(entourageCoin1, entourageCoin2) > seuil Then
                                    horsFace = True
                                    complet = False
                                    detailEntourage &= String.Format(" (> {0:F0})", seuil)
                                End If
                            End If
                        End If

                        detail = detail & String.Format(" ; carré côté {0} : coins {1:F0}/{2:F0}, centre {3:F0}", If(signe > 0, "1", "2"), clarteCoin1, clarteCoin2, clarteCentre) & detailEntourage &
                            If(complet, " -> complet",
                               If(coinsSombres, String.Format(" -> coins moins clairs que les points (écart {0:F0} > {1:F0}, {2:P0} des points ; fond probable) : refusé", cPetit - Math.Min(clarteCoin1, clarteCoin2), FractionEcartCoinPointQuatre * cPetit, FractionEcartCoinPointQuatre),
                                  If(horsFace, " -> coin hors de la face du dé (entourage plus clair que celui des points) : refusé", "")))

                        ' Only the first complete side is kept, and side 1 is tried first. The
                        ' corners are swapped so the four points run in order round the square:
                        ' p1, p2, coin2, coin1.
                        If complet AndAlso Not carreTrouve Then
                            carreTrouve = True
                            coinRetenu1 = coin2
                            coinRetenu2 = coin1
                        End If
                    Next
                End If

                If carreTrouve Then
                    ' Points and PipCount are changed in place on the shared analysis, and
                    ' Continue For skips the (2, 1) check for this die.
                    d.Analysis.Points = New List(Of Point2f) From {p1, p2, coinRetenu1, coinRetenu2}
                    d.Analysis.PipCount = 4
                    Continue For
                End If

                ' Point central nettement absent : l'alternative (2, 1) ne tient plus quand ce
                ' « 2 » est le seul de la capture.
                If Not troisiemeCentral AndAlso ecart >= 30 AndAlso clarteMur - clarteEntourage <= 0.2 * ecart AndAlso a.MinPeakRatio >= 0.95 AndAlso Not PointEcarteFort(a, 0.65) Then
                    ' PipCount is changed in place earlier in this loop, so a die already turned
                    ' into a 3 or 4 no longer counts as a 2 here. The (2, 1) alternative is
                    ' dropped only when exactly one valid 2 remains, and removal only affects an
                    ' entry added before this call.
                    If selections.Where(Function(autre) autre IsNot Nothing AndAlso autre.Analysis IsNot Nothing AndAlso autre.Analysis.IsValid AndAlso autre.Analysis.PipCount = 2).Count() = 1 AndAlso _alternativesDesDerniereCapture.Contains((2, 1)) Then
                        _alternativesDesDerniereCapture.Remove((2, 1))
                    End If
                End If

                ' With neither a square nor a centre pip found, the die stays a 2.
                If Not troisiemeCentral Then Continue For

                ' Le 3e point central entre les deux autres : un « 3 ».
                d.Analysis.Points = New List(Of Point2f) From {p1, mur, p2}
                d.Analysis.PipCount = 3

            Catch ex As Exception
            End Try

        Next

    End Sub


    ' Médiane des niveaux de gris sur un anneau de 16 échantillons autour d'un point.
    Private Shared Function MedianeAnneauGris(src As Mat, p As Point2f, rayonAnneau As Double) As Double

        If src Is Nothing OrElse src.Empty() OrElse rayonAnneau < 1 Then Return Double.NaN

        ' On travaille dans un rectangle au plus serré autour de l'anneau.
        Dim rayonBloc As Integer = CInt(Math.Ceiling(rayonAnneau)) + 1
        ' One pixel beyond the radius allows for rounding of the sample coordinates.
        Dim rect As New Rect(CInt(p.X) - rayonBloc, CInt(p.Y) - rayonBloc, 2 * rayonBloc + 1, 2 * rayonBloc + 1)
        rect = rect.Intersect(New Rect(0, 0, src.Cols, src.Rows))
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Return Double.NaN

        Dim valeurs As New List(Of Double)
        Using roi As New Mat(src, rect), gris As New Mat()
            If roi.Channels() = 1 Then
                roi.CopyTo(gris)
            Else
                Cv2.CvtColor(roi, gris, ColorConversionCodes.BGR2GRAY)
            End If

            ' n runs from 0 to 15, giving 16 samples 22.5° apart. The constant is the last index,
            ' not the count.
            For n As Integer = 0 To PasAngleModeleVideau
                Dim angle As Double = 2 * Math.PI * n / 16
                Dim x As Integer = CInt(p.X + rayonAnneau * Math.Cos(angle)) - rect.X
                Dim y As Integer = CInt(p.Y + rayonAnneau * Math.Sin(angle)) - rect.Y
                ' Samples that fall outside the image are dropped, and the 12-sample minimum then
                ' catches a ring with too few.
                If x < 0 OrElse y < 0 OrElse x >= gris.Cols OrElse y >= gris.Rows Then Continue For
                valeurs.Add(gris.At(Of Byte)(y, x))
            Next
        End Using

        ' Trop peu d'échantillons dans l'image : pas de médiane fiable.
        If valeurs.Count < 12 Then Return Double.NaN

        valeurs.Sort()
        Dim n2 As Integer = valeurs.Count
        ' For an even count the two middle values are averaged, so 14 samples give the mean of the
        ' 7th and 8th.
        Return If(n2 Mod 2 = 1, valeurs(n2 \ 2), (valeurs(n2 \ 2 - 1) + valeurs(n2 \ 2)) / 2)

    End Function


    ' Luminosité (0 à 255) la plus forte d'un voisinage carré de côté 2*rayon+1
    ' centré sur un point.
    Private Shared Function ClarteMaxLocale(src As Mat, p As Point2f, rayon As Integer) As Double

        ' A window partly outside the image is clipped. One wholly outside gives NaN, which
        ' callers test for.
        Dim rect As New Rect(CInt(p.X) - rayon, CInt(p.Y) - rayon, 2 * rayon + 1, 2 * rayon + 1)
        rect = rect.Intersect(New Rect(0, 0, src.Cols, src.Rows))
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Return Double.NaN

        Using roi As New Mat(src, rect), gris As New Mat()
            If roi.Channels() = 1 Then
                roi.CopyTo(gris)
            Else
                Cv2.CvtColor(roi, gris, ColorConversionCodes.BGR2GRAY)
            End If
            Dim pMin As Double
            Dim pMax As Double
            Cv2.MinMaxLoc(gris, pMin, pMax)
            Return pMax
        End Using

    End Function


    ' Lorsqu'une face du dé est vue de biais, ses coins peuvent répondre presque aussi fort
    ' que les points : on propose alors (2, 1) parmi les valeurs alternatives, sans
    ' supplanter la valeur retenue.
    Private Sub AjouterAlternativeUnPourDeuxFaceDeCote(selections As IReadOnlyList(Of DiceCandidateEvaluation))

        ' The list is recreated on every call, even with no selections, so no entry outlives its
        ' capture.
        _alternativesFaceDeCoteDerniereCapture = New List(Of (Face1 As Integer, Face2 As Integer))

        If selections Is Nothing Then Exit Sub

        For Each d As DiceCandidateEvaluation In selections
            If d Is Nothing OrElse d.Analysis Is Nothing OrElse Not d.Analysis.IsValid OrElse d.Analysis.PipCount <> 2 Then Continue For
            Dim a = d.Analysis
            If a.Points Is Nothing OrElse a.Points.Count <> 2 OrElse a.CandidatePoints Is Nothing OrElse
                    a.CandidatePeakValues Is Nothing OrElse a.MaxResponse <= 0 OrElse a.MinPeakRatio > 0.95 Then Continue For

            ' Réponse relative la plus forte parmi les candidats non retenus comme points.
            Dim fortMax As Double = 0
            For i As Integer = 0 To Math.Min(a.CandidatePoints.Count, a.CandidatePeakValues.Count) - 1
                Dim cx = a.CandidatePoints(i)
                If a.Points.Any(Function(x) x = cx) Then Continue For
                ' Candidates equal to a retained point are skipped. A leftover peak of 70 against
                ' a maximum of 100 gives 0.7, which is enough to propose (2, 1).
                fortMax = Math.Max(fortMax, a.CandidatePeakValues(i) / a.MaxResponse)
            Next

            ' Le candidat le plus fort doit tenir au moins 65 % de la réponse maximale.
            If Not fortMax < 0.65 Then
                If Not _alternativesFaceDeCoteDerniereCapture.Contains((2, 1)) Then _alternativesFaceDeCoteDerniereCapture.Add((2, 1))
                ' The alternative is added to both lists without duplicates, but only the
                ' face-side list is reset here.
                If Not _alternativesDesDerniereCapture.Contains((2, 1)) Then _alternativesDesDerniereCapture.Add((2, 1))
            End If
        Next

    End Sub


    ' Met en doute les « 1 » de la capture, sauf ceux que leur position seule valide :
    ' ils ne sont plus tenus pour fiables et leurs emplacements s'ajoutent aux suspects.
    Private Sub MettreEnDouteLesUns(selections As List(Of DiceCandidateEvaluation))

        Dim unsMisEnDoute As New List(Of DiceCandidateEvaluation)
        Dim analysesUnsDouteux As New HashSet(Of DicePipAnalysis)

        _analysesUnsValidesParPosition = New HashSet(Of DicePipAnalysis)

        If selections IsNot Nothing Then

            ' Suspects already recorded are kept, and the doubted 1s are appended to them.
            Dim suspects As New List(Of Point)(_desSuspectsDerniereCapture)

            For Each d As DiceCandidateEvaluation In selections
                If d Is Nothing OrElse d.Analysis Is Nothing OrElse Not d.Analysis.IsValid OrElse d.Analysis.PipCount <> 1 Then Continue For

                Dim centre As Point2d = CentreLecture(d)
                Dim raison As String = ""
                ' A weakly marked pip is always doubted, and the position test is then not
                ' evaluated.
                Dim pointPeuMarque As Boolean = d.Analysis.MinPeakRatio < 0.95
                If Not pointPeuMarque AndAlso RefletDeDameImpossible(centre, raison) Then
                    _analysesUnsValidesParPosition.Add(d.Analysis)
                    Continue For
                End If

                d.Analysis.IsReliable = False

                unsMisEnDoute.Add(d)
                analysesUnsDouteux.Add(d.Analysis)
                ' Both the candidate centre and the reading centre are added, since they can
                ' differ.
                If d.Candidate IsNot Nothing Then suspects.Add(d.Candidate.Center)
                suspects.Add(New Point(CInt(centre.X), CInt(centre.Y)))
            Next

            _desSuspectsDerniereCapture = suspects

        End If

        _unsMisEnDoute = unsMisEnDoute
        _analysesUnsDouteux = analysesUnsDouteux
        ' This count is reset here, so CompterUnsDouteux must run afterwards to fill it.
        _unsDouteuxDerniereCapture = 0

    End Sub


    ' Compte (au plus 2) les « 1 » mis en doute retrouvés parmi les candidats de la capture.
    Private Sub CompterUnsDouteux(selections As List(Of DiceCandidateEvaluation))

        Dim misEnDoute = _unsMisEnDoute

        If selections Is Nothing OrElse misEnDoute Is Nothing Then
            _unsDouteuxDerniereCapture = 0
            Exit Sub
        End If

        Dim unsMisEnDouteTrouves As Integer = selections.Where(Function(s) s IsNot Nothing AndAlso misEnDoute.Contains(s)).Count()

        ' The count is capped at 2, one per die.
        _unsDouteuxDerniereCapture = Math.Min(2, unsMisEnDouteTrouves)

    End Sub


    ' Mention ajoutée à la vue détaillée d'une analyse de « 1 » mis en doute.
    Private Function MentionUnMisEnDoute(a As DicePipAnalysis) As String
        Dim analyses As HashSet(Of DicePipAnalysis) = _analysesUnsDouteux
        If a Is Nothing OrElse analyses Is Nothing OrElse Not analyses.Contains(a) Then Return ""
        Return ", « 1 » mis en doute (près d'une place de dame)"
    End Function


    ' Nombre de « 1 » douteux que les valeurs lues ne couvrent pas parmi les deux dés.
    Private Shared Function UnsDouteuxNonCouverts(unsDouteux As Integer, desLus As List(Of Integer), de1 As Integer, de2 As Integer) As Integer
        If unsDouteux <= 0 Then Return 0
        Dim a = New List(Of Integer) From {de1, de2}
        If desLus IsNot Nothing Then
            For Each l As Integer In desLus
                a.Remove(l)
            Next
        End If
        ' Each read value removes one matching die, once. The 1s left unread can cover the doubted
        ' 1s. Dice 1 and 5 with only 5 read leave one 1, which covers one doubted 1, so 0 is
        ' returned. With both 1 and 5 read, 1 is returned.
        Dim masques As Integer = Math.Min(unsDouteux, a.Where(Function(v) v = 1).Count())
        Return unsDouteux - masques
    End Function


    ' Circularité du candidat qui coïncide avec le point retenu d'un « 1 ».
    Private Shared Function CirculariteUnPoint(a As DicePipAnalysis) As Double
        If a Is Nothing OrElse Not a.IsValid OrElse a.PipCount <> 1 Then Return Double.NaN
        If a.Points Is Nothing OrElse a.CandidatePoints Is Nothing OrElse a.CandidateCircularityValues Is Nothing Then Return Double.NaN

        Dim point As Point2f
        Dim trouve As Boolean = False
        ' Only the first retained point is used.
        For Each p As Point2f In a.Points
            point = p
            trouve = True
            Exit For
        Next
        If Not trouve Then Return Double.NaN

        For i As Integer = 0 To Math.Min(a.CandidatePoints.Count, a.CandidateCircularityValues.Count) - 1
            Dim candidat As Point2f = a.CandidatePoints(i)
            ' The first candidate within half a pixel on both axes wins.
            If Math.Abs(candidat.X - point.X) < 0.5F AndAlso Math.Abs(candidat.Y - point.Y) < 0.5F Then Return a.CandidateCircularityValues(i)
        Next
        Return Double.NaN
    End Function


    ' Plus forte circularité parmi les candidats qui coïncident avec les points retenus.
    Private Shared Function CirculariteMaxPointsRetenus(a As DicePipAnalysis) As Double
        If a Is Nothing OrElse a.Points Is Nothing OrElse a.CandidatePoints Is Nothing OrElse a.CandidateCircularityValues Is Nothing Then Return Double.NaN
        Dim n As Integer = Math.Min(a.CandidatePoints.Count, a.CandidateCircularityValues.Count)
        Dim resultat As Double = Double.NaN
        For Each p As Point2f In a.Points
            For i As Integer = 0 To n - 1
                ' Le candidat qui coïncide (à un demi-pixel près) avec le point retenu.
                Dim candidat As Point2f = a.CandidatePoints(i)
                If Math.Abs(candidat.X - p.X) >= 0.5F OrElse Math.Abs(candidat.Y - p.Y) >= 0.5F Then Continue For
                Dim circu As Double = a.CandidateCircularityValues(i)
                ' For each point only the first matching candidate counts, and a NaN or a value
                ' not above the current best leaves the best unchanged. The result is NaN when no
                ' point matches.
                If Double.IsNaN(circu) OrElse (Not Double.IsNaN(resultat) AndAlso Not circu > resultat) Then Exit For
                resultat = circu
                Exit For
            Next
        Next
        Return resultat
    End Function


    Private Shared Function EstUnPointPeuRond(a As DicePipAnalysis) As Boolean
        Dim circu = CirculariteUnPoint(a)
        ' NaN, which occurs when no candidate matches the retained point, counts as round.
        Return Not Double.IsNaN(circu) AndAlso circu < 0.4
    End Function

    ' Déclasse un « 1 » peu rond, hors place de dame, dont la réponse n'atteint pas 80 %
    ' de la plus forte des autres dés : il n'est plus fiable et devient suspect.
    Private Sub DeclasserUnPointPeuRond(selections As List(Of DiceCandidateEvaluation))
        ' The suspect field is replaced, not extended, so suspects recorded before this call are
        ' discarded. MettreEnDouteLesUns copies and extends it instead, so the order of the two
        ' calls decides which suspects remain.
        Dim suspects As New List(Of Point)
        If selections IsNot Nothing Then
            For Each d As DiceCandidateEvaluation In selections
                If d Is Nothing OrElse d.Analysis Is Nothing OrElse Not EstUnPointPeuRond(d.Analysis) Then Continue For
                Dim raison As String = ""
                If RefletDeDameImpossible(CentreLecture(d), raison) Then Continue For

                ' DefaultIfEmpty(0) keeps Max from throwing when this is the only die.
                Dim reponseMaxAutres As Double = selections.Where(Function(s) s IsNot Nothing AndAlso s IsNot d AndAlso s.Analysis IsNot Nothing).Select(Function(s) s.Analysis.MaxResponse).DefaultIfEmpty(0.0).Max()
                ' With no other die, or none with a positive response, the 1 is always downgraded.
                ' If the other dice peak at 100, this one needs 80 or more to stay reliable.
                If Not reponseMaxAutres > 0 OrElse Not d.Analysis.MaxResponse >= 0.8 * reponseMaxAutres Then
                    d.Analysis.IsReliable = False
                    If d.Candidate IsNot Nothing Then suspects.Add(d.Candidate.Center)
                    suspects.Add(New Point(CInt(d.Analysis.Center.X), CInt(d.Analysis.Center.Y)))
                End If
            Next
        End If
        _desSuspectsDerniereCapture = suspects
    End Sub

    Private Shared Function MentionUnPointPeuRond(a As DicePipAnalysis) As String
        If Not EstUnPointPeuRond(a) Then Return ""
        Return String.Format(", « 1 » peu rond : circularité {0:F2} < {1:F2}, déclassé", CirculariteUnPoint(a), 0.4)
    End Function


    ' Détection de repli : cherche deux dés de plus que de suspects et ne garde que les
    ' deux premiers qui ne se trouvent près d'aucun suspect.
    Private Function DetecterDesPourMasqueRepli(srcMat As Mat, suspects As List(Of Point)) As List(Of DiceDetectionResult)

        Dim nsuspects As Integer = If(suspects IsNot Nothing, suspects.Count, 0)

        Dim iles As List(Of DiceDetectionResult)
        ' Each pass gets its own copy, so srcMat itself is never passed on.
        Using srcClair = srcMat.Clone(), srcSombre = srcMat.Clone()
            ' Two more dice than suspects are requested, so two can still remain after each
            ' suspect discards one. Three suspects request five.
            iles = DetecterDes(srcClair, srcSombre, 2 + nsuspects, Nothing, True)
        End Using
        If nsuspects = 0 OrElse iles Is Nothing Then Return iles

        ' A tolerance of zero or less excludes no candidate. Otherwise any candidate within half a
        ' slot height of a suspect is dropped.
        Dim nTolerance As Double = 0.5 * _warpCalibration.SlotHeight

        Dim iMasquees As New List(Of DiceDetectionResult)
        For Each candidat As DiceDetectionResult In iles

            ' Un dé près d'un suspect n'est pas retenu.
            If suspects.Any(Function(suspect) nTolerance > 0 AndAlso suspect.DistanceTo(candidat.Center) <= nTolerance) Then Continue For

            iMasquees.Add(candidat)
            ' At most two are returned, and there may be fewer or none.
            If iMasquees.Count = 2 Then Exit For
        Next

        Return iMasquees

    End Function

    ' Note un dé posé sur une place de dame ; les notes de plus de 30 secondes sont effacées.
    Private Sub NoterCandidatDeSurDame(centre As Point)
        Dim maintenant As Date = Now
        SyncLock _verrouCandidatsDeSurDame

            ' ToList takes a snapshot of the keys, so entries can be removed inside the loop.
            For Each k In _candidatsDeSurDame.Keys.ToList
                If (maintenant - _candidatsDeSurDame(k)).TotalSeconds > 30 Then
                    _candidatsDeSurDame.Remove(k)
                End If
            Next
            ' Noting the same centre again refreshes its time.
            _candidatsDeSurDame((centre.X, centre.Y)) = maintenant

        End SyncLock

    End Sub

    ' Le dé a-t-il été noté sur une place de dame il y a 30 secondes au plus ?
    Private Function CandidatDeSurDame(candidat As DiceDetectionResult) As Boolean

        If candidat Is Nothing Then Return False

        Dim t As Date
        SyncLock _verrouCandidatsDeSurDame
            ' Returning inside SyncLock still releases the lock.
            If Not _candidatsDeSurDame.TryGetValue((candidat.Center.X, candidat.Center.Y), t) Then Return False
        End SyncLock

        ' Age is checked again on reading, because old notes are purged only when a new one is
        ' noted. The centre must match to the pixel.
        Return (Now - t).TotalSeconds <= 30

    End Function

    ' Centre, en coordonnées caméra, de l'étage d'une zone : les zones au-delà de 12 se
    ' remplissent depuis le haut, les autres depuis le bas.
    Private Function CentreSlotCamera(numeroZone As Integer, etage As Integer) As Point2d
        Dim pSlot01 = GetDetectionZone(numeroZone)
        ' The bounding box of the four zone corners is used, so a tilted zone takes its extreme
        ' coordinates.
        Dim xg = Math.Min(Math.Min(pSlot01.P1.X, pSlot01.P2.X), Math.Min(pSlot01.P3.X, pSlot01.P4.X))
        Dim xd = Math.Max(Math.Max(pSlot01.P1.X, pSlot01.P2.X), Math.Max(pSlot01.P3.X, pSlot01.P4.X))
        Dim yh = Math.Min(Math.Min(pSlot01.P1.Y, pSlot01.P2.Y), Math.Min(pSlot01.P3.Y, pSlot01.P4.Y))
        Dim yb = Math.Max(Math.Max(pSlot01.P1.Y, pSlot01.P2.Y), Math.Max(pSlot01.P3.Y, pSlot01.P4.Y))

        Dim h = _warpCalibration.HauteurSlotZone(numeroZone)
        ' Each floor sits half a slot height further from the zone edge. With h 20, floor 0 is 10
        ' px in and floor 2 is 50 px in, counted from the top above zone 12 and from the bottom
        ' otherwise.
        Dim y As Double = If(numeroZone > 12,
                             yh + (etage + 0.5) * h,
                             yb - (etage + 0.5) * h)
        Return New Point2d((xg + xd) / 2, y)
    End Function

End Class
