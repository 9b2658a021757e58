' Picks the two dice of a capture out of scored candidate regions, and records which values are
' doubtful and which alternative readings were seen. SelectionnerCentresPourPaire filters and
' orders the candidates and drops weak ones that a reliable neighbour shadows. It then keeps
' far-enough centres, splitting two touching dice when it can, rereads each kept die against close
' neighbours, and finally demotes and flags readings. It resets and fills the per-capture lists
' _alternativesDesDerniereCapture, _desDouteuxDerniereCapture, _retenusParFacesOpposees and
' _lecturesMultiPointsDerniereCapture, so callers should read them only after it returns. The
' helpers measure strong candidate peaks left out of a reading and how far a lone pip sits from
' the die body.
Imports System.Drawing.Imaging
Imports System.Runtime.Intrinsics.X86
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports WinForms = System.Windows.Forms

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>Lectures multi-points de la dernière capture.</summary>
    Private _lecturesMultiPointsDerniereCapture As List(Of (X As Double, Y As Double, Value As Integer, NbPositionsReussies As Integer))

    ''' <summary>
    ''' Returns the kept dice in the order they were kept, or an empty list when no evaluation is
    ''' given. Each item is either an input evaluation or a new one built from a split or a
    ''' rereading.
    ''' </summary>
    Private Function SelectionnerCentresPourPaire(evaluations As IReadOnlyList(Of DiceCandidateEvaluation), slotHeight As Double, src As Mat) As List(Of DiceCandidateEvaluation)
        ' Both capture lists are replaced before the empty-input check, so even an empty call
        ' clears the previous capture's results.
        _alternativesDesDerniereCapture = New List(Of (Fort As Integer, Alt As Integer))()
        _desDouteuxDerniereCapture = New List(Of Integer)()
        If evaluations Is Nothing OrElse evaluations.Count = 0 Then
            Return New List(Of DiceCandidateEvaluation)()
        End If

        ' Two centres closer than this may belong to the same die. For example, if
        ' TailleDePourRecherche gives 60 px, the limit is 60 × 0.5 / 0.6 = 50 px.
        Dim distanceMin As Double = TailleDePourRecherche(slotHeight) * 0.5 / 0.6
        ' Only valid analyses survive. They are ranked reliable first, then by weakest-peak ratio,
        ' then by strongest response.
        Dim candidats As List(Of DiceCandidateEvaluation) = evaluations _
            .Where(Function(ev) ev.Analysis IsNot Nothing AndAlso ev.Analysis.IsValid) _
            .OrderByDescending(Function(ev) If(ev.Analysis.IsReliable, 1.0, 0.0)) _
            .ThenByDescending(Function(ev) ev.Analysis.MinPeakRatio) _
            .ThenByDescending(Function(ev) ev.Analysis.MaxResponse) _
            .ToList()

        If candidats.Count > 1 Then
            Dim deuxMeilleurs As List(Of DiceCandidateEvaluation) = candidats.Take(2).ToList()
            ' OrderBy is stable, so candidates with an equal GeographicRank keep the quality order
            ' above. From here on, candidates are visited by GeographicRank.
            Dim parRang As List(Of DiceCandidateEvaluation) = candidats.OrderBy(Function(ev) ev.GeographicRank).ToList()
            If Not deuxMeilleurs.SequenceEqual(parRang.Take(2)) Then
                candidats.Where(Function(ev) ev.Analysis.IsReliable).Take(5).Select(Function(ev) String.Format("#{0}:{1}", ev.GeographicRank, ev.Analysis.PipCount))
            End If
            candidats = parRang
        End If

        Dim coteAttendu = CoteAttenduPourDes()
        ' An expected side of zero skips the size filter.
        If coteAttendu <> 0 AndAlso candidats.Count > 0 Then
            ' A candidate fits when its larger bounds side is within half the expected side. With
            ' 40 px expected, sides from 20 to 60 px fit.
            Dim nbALaCote As Integer = candidats.Where(Function(ev) Math.Abs(Math.Max(ev.Candidate.Bounds.Width, ev.Candidate.Bounds.Height) - coteAttendu) <= coteAttendu * 0.5).Count()
            Dim nbHorsCote As Integer = candidats.Count - nbALaCote
            ' The filter runs only when both groups are present, so the size test alone can never
            ' empty the list.
            If nbALaCote > 0 AndAlso nbHorsCote > 0 Then
                candidats = candidats.Where(Function(ev) Math.Abs(Math.Max(ev.Candidate.Bounds.Width, ev.Candidate.Bounds.Height) - coteAttendu) <= coteAttendu * 0.5).ToList()
            End If
        End If

        Dim dimensionsEtalon As New List(Of Double)()
        dimensionsEtalon.Add(_warpCalibration.Dice1AverageWidth)
        dimensionsEtalon.Add(_warpCalibration.Dice1AverageHeight)
        dimensionsEtalon.Add(_warpCalibration.Dice2AverageWidth)
        dimensionsEtalon.Add(_warpCalibration.Dice2AverageHeight)
        Dim tailleEtalonnee As Double = TailleDeEtalonnee()
        ' This is Nothing without a calibrated size. The half size then falls back to 0.6 slot
        ' heights, so a 100 px slot gives 30 px.
        Dim tailleDe As Double? = If(tailleEtalonnee > 0, tailleEtalonnee, CType(Nothing, Double?))
        Dim demiTailleDe As Double = 0.5 * If(tailleDe, slotHeight * 0.6)

        ' Built from every input evaluation, not only the filtered candidates, and only for
        ' readings above one pip. The last field is the number of candidate points, or 0 when none
        ' were recorded.
        _lecturesMultiPointsDerniereCapture = evaluations _
            .Where(Function(ev) ev.Analysis IsNot Nothing AndAlso ev.Analysis.IsValid AndAlso ev.Analysis.PipCount > 1) _
            .Select(Function(ev) (CDbl(ev.Analysis.Center.X), CDbl(ev.Analysis.Center.Y), ev.Analysis.PipCount, If(ev.Analysis.CandidatePoints Is Nothing, 0, ev.Analysis.CandidatePoints.Count))) _
            .ToList()

        If candidats.Count > 0 Then
            Dim rayonVoisinage As Double = demiTailleDe
            Dim messages As New List(Of String)()
            ' The loop walks a copy, so removing from candidats inside it is allowed. An
            ' unreliable candidate is dropped when any other reliable evaluation from the full
            ' input lies closer than half a die, even one the size filter removed. The best-ratio
            ' neighbour is the one described.
            For Each o As DiceCandidateEvaluation In candidats.Where(Function(ev) Not ev.Analysis.IsReliable).ToList()
                Dim q As DiceCandidateEvaluation = evaluations _
                    .Where(Function(ev) ev IsNot o AndAlso ev.Analysis IsNot Nothing AndAlso ev.Analysis.IsValid AndAlso ev.Analysis.IsReliable AndAlso Math.Sqrt(Math.Pow(ev.Analysis.Center.X - o.Analysis.Center.X, 2) + Math.Pow(ev.Analysis.Center.Y - o.Analysis.Center.Y, 2)) < rayonVoisinage) _
                    .OrderByDescending(Function(ev) ev.Analysis.MinPeakRatio) _
                    .FirstOrDefault()
                If q IsNot Nothing Then
                    candidats.Remove(o)
                    Dim r As Double = Math.Sqrt(Math.Pow(q.Analysis.Center.X - o.Analysis.Center.X, 2) + Math.Pow(q.Analysis.Center.Y - o.Analysis.Center.Y, 2))
                    messages.Add(String.Format("#{0} ({1:F0};{2:F0}) à {3:F0} px du ", o.GeographicRank, o.Analysis.Center.X, o.Analysis.Center.Y, r) &
                                 String.Format("#{0} lu {1} (ratio {2:F2}, ", q.GeographicRank, q.Analysis.PipCount, q.Analysis.MinPeakRatio) &
                                 String.Format("points {0})", If(q.Analysis.BrightPips, "clairs", "sombres")))
                End If
            Next
        End If

        Dim retenus As New List(Of DiceCandidateEvaluation)()
        _retenusParFacesOpposees = New List(Of DiceCandidateEvaluation)()
        Dim ecartFaces As Double
        ' Greedy pass: each candidate is compared only with the first kept die closer than
        ' distanceMin. With no such die it is kept, and the pass stops once two are kept.
        For Each t As DiceCandidateEvaluation In candidats
            Dim ecarte As Boolean = False
            Dim fusionne As Boolean = False
            For Each y As DiceCandidateEvaluation In retenus
                Dim dx As Double = t.Analysis.Center.X - y.Analysis.Center.X
                Dim dy As Double = t.Analysis.Center.Y - y.Analysis.Center.Y
                Dim distance As Double = Math.Sqrt(dx * dx + dy * dy)
                If distance < distanceMin Then
                    ecarte = True
                    ' Tries to split the two close centres into two touching dice.
                    Dim paire As DicePairAnalysis = TenterFusionDeuxDesCollees(src, slotHeight, tailleDe, y.Candidate.Center, t.Candidate.Center)
                    ' When EstFusionAppauvrissante accepts the split, the split is dropped and t
                    ' is kept beside y as a separate die.
                    If paire IsNot Nothing AndAlso paire.IsValid AndAlso paire.IsReliable AndAlso EstFusionAppauvrissante(paire, y, t, distance, demiTailleDe) Then
                        ecarte = False
                        Exit For
                    End If
                    If paire IsNot Nothing AndAlso paire.IsValid AndAlso paire.IsReliable AndAlso paire.FirstDie IsNot Nothing AndAlso paire.SecondDie IsNot Nothing Then
                        Dim ex As Double = paire.FirstDie.Center.X - paire.SecondDie.Center.X
                        Dim ey As Double = paire.FirstDie.Center.Y - paire.SecondDie.Center.Y
                        ' A split whose two dice are themselves closer than distanceMin is
                        ' rejected, just as if it had failed.
                        If Math.Sqrt(ex * ex + ey * ey) < distanceMin Then
                            paire = Nothing
                        End If
                    End If
                    ' A successful split replaces y with the two dice it found, and t itself is
                    ' not added.
                    If paire IsNot Nothing AndAlso paire.IsValid AndAlso paire.IsReliable Then
                        retenus.Remove(y)
                        retenus.Add(ConstruireEvaluationDepuisFusion(paire.FirstDie, y, t))
                        retenus.Add(ConstruireEvaluationDepuisFusion(paire.SecondDie, y, t))
                        fusionne = True
                        Exit For
                    End If
                    ' When FacesOpposeesDeuxDes accepts the two close readings, both are kept and
                    ' t is remembered in _retenusParFacesOpposees.
                    If FacesOpposeesDeuxDes(t.Analysis, y.Analysis, ecartFaces) Then
                        _retenusParFacesOpposees.Add(t)
                        ecarte = False
                        Exit For
                    End If
                    Dim tropProches As Boolean = distance < demiTailleDe
                    ' Otherwise t is kept only when it is at least half a die away, reads a
                    ' different count, and both readings are reliable. In every other case it is
                    ' discarded.
                    If Not (tropProches OrElse t.Analysis.PipCount = y.Analysis.PipCount OrElse Not t.Analysis.IsReliable OrElse Not y.Analysis.IsReliable) Then
                        ecarte = False
                    End If
                    Exit For
                End If
            Next
            ' The pass stops at two kept dice, so y was the only kept die when the split happened.
            ' Removing it and adding the two split dice leaves exactly two, which ends the pass.
            If fusionne Then
                If retenus.Count < 2 Then
                    Continue For
                End If
                Exit For
            End If
            If Not ecarte Then
                retenus.Add(t)
                If retenus.Count = 2 Then
                    Exit For
                End If
            End If
        Next

        ' This second pass fills any gap, adding the first candidates that are not yet kept and
        ' not within half a die of a kept die, until two are kept. distanceMin does not apply
        ' here.
        If retenus.Count < 2 Then
            For Each cp As DiceCandidateEvaluation In candidats
                If Not retenus.Contains(cp) Then
                    If retenus.FirstOrDefault(Function(ev) Math.Sqrt(Math.Pow(ev.Analysis.Center.X - cp.Analysis.Center.X, 2) + Math.Pow(ev.Analysis.Center.Y - cp.Analysis.Center.Y, 2)) < demiTailleDe) Is Nothing Then
                        retenus.Add(cp)
                        If retenus.Count = 2 Then
                            Exit For
                        End If
                    End If
                End If
            Next
        End If

        ' The rereading window is the calibrated die size, or else 0.6 slot heights, then scaled
        ' by FacteurFenetreLargeUnPoint.
        Dim tailleFenetre As Double = If(tailleDe, slotHeight * 0.6)
        For i As Integer = 0 To retenus.Count - 1
            Dim de As DiceCandidateEvaluation = retenus(i)
            Dim relecture As DicePipAnalysis = Nothing
            Dim voisinRelu As DiceCandidateEvaluation = Nothing
            Dim autresComptes As New List(Of Integer)()
            ' Only candidates that are not kept, read a different count and lie closer than half a
            ' die are considered, since they may be parts of the same die read separately.
            For Each voisin As DiceCandidateEvaluation In candidats
                If Not retenus.Contains(voisin) AndAlso voisin.Analysis.PipCount <> de.Analysis.PipCount Then
                    Dim vx As Double = voisin.Analysis.Center.X - de.Analysis.Center.X
                    Dim vy As Double = voisin.Analysis.Center.Y - de.Analysis.Center.Y
                    If Not (Math.Sqrt(vx * vx + vy * vy) >= demiTailleDe) Then
                        Dim milieu As New Point(CInt((voisin.Analysis.Center.X + de.Analysis.Center.X) / 2.0), CInt((voisin.Analysis.Center.Y + de.Analysis.Center.Y) / 2.0))
                        Dim fenetre As Integer = CInt(tailleFenetre * FacteurFenetreLargeUnPoint)
                        ' Rereads the die centred on the midpoint between the two centres, using
                        ' the wider window, within the kept die's bounds.
                        Dim nouvelle As DicePipAnalysis = _dicePipAnalyzer.Analyze(src, de.Candidate.Bounds, milieu, slotHeight, Nothing, milieu, tailleDe, fenetre)
                        Dim maxPoints As Integer = Math.Max(de.Analysis.PipCount, voisin.Analysis.PipCount)
                        ' Example: the die reads 2, the neighbour reads 4, and the midpoint reread
                        ' gives a reliable 5. Since 5 ≥ 4, 5 > 2 and 5 ≤ 6, the 5 is taken unless
                        ' an earlier neighbour already gave a higher count.
                        Dim meilleure As Boolean = nouvelle IsNot Nothing AndAlso nouvelle.IsValid AndAlso nouvelle.IsReliable AndAlso nouvelle.PipCount >= maxPoints AndAlso nouvelle.PipCount > de.Analysis.PipCount AndAlso nouvelle.PipCount <= 6 AndAlso (relecture Is Nothing OrElse nouvelle.PipCount > relecture.PipCount)
                        ' A neighbour claiming more pips with a peak ratio below 0.8 is ignored
                        ' entirely when the kept die reads strongly (0.85 or more) and the reread
                        ' is not strong either.
                        Dim voisinFaible As Boolean = de.Analysis.IsReliable AndAlso de.Analysis.MinPeakRatio >= 0.85 AndAlso voisin.Analysis.PipCount > de.Analysis.PipCount AndAlso voisin.Analysis.MinPeakRatio < 0.8 AndAlso (nouvelle Is Nothing OrElse Not nouvelle.IsValid OrElse nouvelle.MinPeakRatio < 0.8)
                        If Not voisinFaible Then
                            If meilleure Then
                                relecture = nouvelle
                                voisinRelu = voisin
                            ElseIf voisin.Analysis.IsReliable AndAlso voisin.Analysis.PipCount >= 1 AndAlso voisin.Analysis.PipCount <= 6 AndAlso Not autresComptes.Contains(voisin.Analysis.PipCount) Then
                                autresComptes.Add(voisin.Analysis.PipCount)
                            End If
                        End If
                    End If
                End If
            Next
            ' Without a reread, the pair (die count, neighbour count) becomes an alternative only
            ' in two cases. One is a weak die reading: under 3 pips, unreliable, or with neither a
            ' 0.85 ratio nor as many candidate points as pips. The other is a neighbour that sees
            ' at least as many pips.
            If relecture Is Nothing AndAlso de.Analysis.PipCount >= 1 AndAlso de.Analysis.PipCount <= 6 Then
                For Each autreCompte As Integer In autresComptes
                    Dim pointsCoherents As Boolean = de.Analysis.CandidatePoints IsNot Nothing AndAlso de.Analysis.CandidatePoints.Count = de.Analysis.PipCount
                    If de.Analysis.PipCount < 3 OrElse Not de.Analysis.IsReliable OrElse (Not (de.Analysis.MinPeakRatio >= 0.85) AndAlso Not pointsCoherents) OrElse autreCompte >= de.Analysis.PipCount Then
                        _alternativesDesDerniereCapture.Add((de.Analysis.PipCount, autreCompte))
                    End If
                Next
            End If
            If relecture IsNot Nothing Then
                ' After a reread, the die's first reading and the neighbour's reading become
                ' alternatives to the new count when they differ from it and are not yet listed.
                Dim lectures As New List(Of DicePipAnalysis) From {de.Analysis}
                If voisinRelu IsNot Nothing Then
                    lectures.Add(voisinRelu.Analysis)
                End If
                For Each lecture As DicePipAnalysis In lectures
                    If lecture IsNot Nothing AndAlso lecture.IsReliable AndAlso lecture.PipCount >= 1 AndAlso lecture.PipCount <= 6 AndAlso lecture.PipCount <> relecture.PipCount AndAlso Not _alternativesDesDerniereCapture.Contains((relecture.PipCount, lecture.PipCount)) Then
                        ' The pair is skipped only when the reread is confirmed: the neighbour
                        ' reliably read the same count, the reread is reliable with at least 3
                        ' pips and a 0.85 ratio, and the old reading is lower. For example, an old
                        ' 2, a neighbour 5 and a reread 5 at ratio 0.9 add nothing.
                        If voisinRelu Is Nothing OrElse voisinRelu.Analysis Is Nothing OrElse Not voisinRelu.Analysis.IsReliable OrElse voisinRelu.Analysis.PipCount <> relecture.PipCount OrElse Not relecture.IsReliable OrElse relecture.PipCount < 3 OrElse Not (relecture.MinPeakRatio >= 0.85) OrElse lecture.PipCount >= relecture.PipCount Then
                            _alternativesDesDerniereCapture.Add((relecture.PipCount, lecture.PipCount))
                        End If
                    End If
                Next
            End If
            If relecture IsNot Nothing Then
                ' The reread gets a new evaluation object that keeps the die's candidate and rank,
                ' so the input evaluation itself is not replaced in the list.
                retenus(i) = New DiceCandidateEvaluation With {
                    .Candidate = de.Candidate,
                    .GeographicRank = de.GeographicRank,
                    .Analysis = relecture
                }
            End If
        Next

        RetenirFaceOpposeeCommeSecondDe(retenus, candidats)

        ' With two dice, a reading whose strongest response is below FractionReponseMinimaleDe
        ' times the stronger die's response loses its reliability.
        If retenus.Count = 2 Then
            Dim reponseMax As Double = retenus.Max(Function(ev) ev.Analysis.MaxResponse)
            For Each evaluation As DiceCandidateEvaluation In retenus
                If evaluation.Analysis.IsReliable AndAlso evaluation.Analysis.MaxResponse < FractionReponseMinimaleDe * reponseMax Then
                    evaluation.Analysis.IsReliable = False
                End If
            Next
        End If

        DeclasserUnPointPeuRond(retenus)

        If retenus.Count = 2 Then
            ' Each die is tested as the dark one in turn. A reliable dark-pip reading beside a
            ' bright-pip reading is made unreliable, and if the counts differ, its count is taken
            ' off the doubtful list.
            For k As Integer = 0 To 1
                Dim pointsSombre As Integer
                Dim sombre As DiceCandidateEvaluation = retenus(k)
                Dim clair As DiceCandidateEvaluation = retenus(1 - k)
                If sombre IsNot Nothing AndAlso sombre.Analysis IsNot Nothing AndAlso clair IsNot Nothing AndAlso clair.Analysis IsNot Nothing AndAlso sombre.Analysis.IsValid AndAlso sombre.Analysis.IsReliable AndAlso Not sombre.Analysis.BrightPips AndAlso clair.Analysis.IsValid AndAlso clair.Analysis.BrightPips Then
                    sombre.Analysis.IsReliable = False
                    pointsSombre = sombre.Analysis.PipCount
                    If _desDouteuxDerniereCapture IsNot Nothing AndAlso clair.Analysis.PipCount <> pointsSombre Then
                        _desDouteuxDerniereCapture.RemoveAll(Function(v) v = pointsSombre)
                    End If
                End If
            Next
        End If

        ' May add 1 to the doubtful values when a lone pip sits away from the die body.
        MesurerCentrageUnSurCorpsDuDe(retenus, src)

        For Each evaluation As DiceCandidateEvaluation In retenus
            If evaluation.Analysis IsNot Nothing AndAlso evaluation.Analysis.IsValid AndAlso evaluation.Analysis.IsReliable AndAlso evaluation.Analysis.PipCount >= 1 AndAlso evaluation.Analysis.PipCount <= 6 Then
                ' A value is doubtful when a candidate peak at 85% or more of the highest peak was
                ' left out of the reading.
                Dim picEcarte As Double = PicPointFortEcarte(evaluation.Analysis)
                ' When the current reading shows no such peak but the first reading did, the first
                ' reading's ratio is used. The exception is when that strong point is now one of
                ' the pips of a reading of 4 or more.
                If picEcarte < 0.85 AndAlso evaluation.PicPointFortEcartePremiereLecture >= 0.85 Then
                    Dim pointPremiereLecture As Point2f? = evaluation.PointFortEcartePremiereLecture
                    If Not pointPremiereLecture.HasValue OrElse evaluation.Analysis.PipCount < 4 OrElse evaluation.Analysis.Points Is Nothing OrElse Not evaluation.Analysis.Points.Any(Function(p) p.X = pointPremiereLecture.Value.X AndAlso p.Y = pointPremiereLecture.Value.Y) Then
                        picEcarte = evaluation.PicPointFortEcartePremiereLecture
                    End If
                End If
                If picEcarte >= 0.85 Then
                    ' There is no duplicate check here, so the same count can be added more than
                    ' once.
                    _desDouteuxDerniereCapture.Add(evaluation.Analysis.PipCount)
                End If
            End If
        Next

        For Each evaluation As DiceCandidateEvaluation In retenus
            ' Reliable readings of 2 to 6 whose weakest peak ratio is below 0.8 are also doubtful.
            ' The test is written as Not (>= 0.8), so a NaN ratio also counts as weak.
            If evaluation.Analysis IsNot Nothing AndAlso evaluation.Analysis.IsValid AndAlso evaluation.Analysis.IsReliable AndAlso evaluation.Analysis.PipCount >= 2 AndAlso evaluation.Analysis.PipCount <= 6 AndAlso Not (evaluation.Analysis.MinPeakRatio >= 0.8) AndAlso Not _desDouteuxDerniereCapture.Contains(evaluation.Analysis.PipCount) Then
                _desDouteuxDerniereCapture.Add(evaluation.Analysis.PipCount)
            End If
        Next

        If retenus.Count <> 0 Then
            String.Join(" ; ", retenus.Select(Function(ev) String.Format("#{0}:{1}", ev.GeographicRank, ev.Analysis.PipCount)))
        End If

        Return retenus
    End Function

    ''' <summary>
    ''' True when the point exactly equals one of the reading's pips. A null analysis or a null pip
    ''' list gives False.
    ''' </summary>
    Private Shared Function PointRetenuParLecture(analysis As DicePipAnalysis, point As Point2f) As Boolean
        If analysis Is Nothing OrElse analysis.Points Is Nothing Then
            Return False
        End If
        Return analysis.Points.Any(Function(p) p.X = point.X AndAlso p.Y = point.Y)
    End Function

    ''' <summary>
    ''' Returns the position of the strongest candidate peak at 85% or more of the highest peak that
    ''' the reading did not keep as a pip. Returns Nothing when data is missing or mismatched, when
    ''' there are fewer than two points, when the highest peak is not positive, or when no peak
    ''' qualifies. Equal ratios keep the earlier point.
    ''' </summary>
    Private Shared Function PositionPointFortEcarte(analysis As DicePipAnalysis) As Point2f?
        If analysis Is Nothing OrElse analysis.CandidatePoints Is Nothing OrElse analysis.CandidatePeakValues Is Nothing OrElse analysis.CandidatePoints.Count < 2 OrElse analysis.CandidatePoints.Count <> analysis.CandidatePeakValues.Count Then
            Return Nothing
        End If
        Dim picMax As Double = analysis.CandidatePeakValues.Max()
        If picMax <= 0 Then
            Return Nothing
        End If
        Dim meilleurRatio As Double = 0
        Dim meilleurPoint As Point2f? = Nothing
        For i As Integer = 0 To analysis.CandidatePoints.Count - 1
            Dim candidat As Point2f = analysis.CandidatePoints(i)
            Dim ratio As Double = analysis.CandidatePeakValues(i) / picMax
            If ratio < 0.85 Then
                Continue For
            End If
            If Not (analysis.Points IsNot Nothing AndAlso analysis.Points.Any(Function(p) p.X = candidat.X AndAlso p.Y = candidat.Y)) AndAlso ratio > meilleurRatio Then
                meilleurRatio = ratio
                meilleurPoint = candidat
            End If
        Next
        Return meilleurPoint
    End Function

    ''' <summary>
    ''' Runs the same search as PositionPointFortEcarte but returns the ratio, or 0 when nothing
    ''' qualifies. For example, peaks 100, 90 and 50 with the first and third kept as pips give 0.9.
    ''' </summary>
    Private Shared Function PicPointFortEcarte(analysis As DicePipAnalysis) As Double
        If analysis Is Nothing OrElse analysis.CandidatePoints Is Nothing OrElse analysis.CandidatePeakValues Is Nothing OrElse analysis.CandidatePoints.Count < 2 OrElse analysis.CandidatePoints.Count <> analysis.CandidatePeakValues.Count Then
            Return 0
        End If
        Dim picMax As Double = analysis.CandidatePeakValues.Max()
        If picMax <= 0 Then
            Return 0
        End If
        Dim meilleurRatio As Double = 0
        For i As Integer = 0 To analysis.CandidatePoints.Count - 1
            Dim candidat As Point2f = analysis.CandidatePoints(i)
            Dim ratio As Double = analysis.CandidatePeakValues(i) / picMax
            If ratio < 0.85 Then
                Continue For
            End If
            If Not (analysis.Points IsNot Nothing AndAlso analysis.Points.Any(Function(p) p.X = candidat.X AndAlso p.Y = candidat.Y)) Then
                meilleurRatio = Math.Max(meilleurRatio, ratio)
            End If
        Next
        Return meilleurRatio
    End Function

    ''' <summary>
    ''' Mesure, pour chaque dé retenu lu « 1 », l'écart entre son point et le centre du corps du
    ''' dé : barycentre des pixels de la couleur étalonnée des dés dans le cadre du candidat, à
    ''' défaut le centre du candidat. Un « 1 » décentré de plus de SeuilExcentrageUnPoint taille
    ''' de dé est une lecture douteuse : la valeur 1 rejoint les dés douteux de la capture.
    ''' </summary>
    Private Sub MesurerCentrageUnSurCorpsDuDe(retenus As List(Of DiceCandidateEvaluation), src As Mat)
        If retenus Is Nothing OrElse src Is Nothing OrElse src.Empty() OrElse _warpCalibration Is Nothing Then Return
        ' Without a calibrated size, the die is taken as 0.6 slot heights, as in EvaluerCandidatsDes.
        Dim taille As Double = TailleDeEtalonnee()
        If taille <= 0 Then taille = 0.6 * _warpCalibration.SlotHeight
        If taille <= 0 Then Return
        ' Only calibrated die colours are used. With none, the body centre stays at the candidate
        ' centre.
        Dim couleursDes As New List(Of Color)
        If _warpCalibration.IsCalibratedDice1 Then couleursDes.Add(_warpCalibration.Dice1Color)
        If _warpCalibration.IsCalibratedDice2 Then couleursDes.Add(_warpCalibration.Dice2Color)
        For Each de As DiceCandidateEvaluation In retenus
            If de Is Nothing OrElse de.Candidate Is Nothing OrElse de.Analysis Is Nothing OrElse Not de.Analysis.IsValid OrElse de.Analysis.PipCount <> 1 Then Continue For
            Dim corps As New Point2d(de.Candidate.Center.X, de.Candidate.Center.Y)
            ' Clamped to the image so every pixel read below stays in range.
            Dim cadre As Rect = de.Candidate.Bounds.Intersect(New Rect(0, 0, src.Width, src.Height))
            Dim nombre As Integer = 0, sommeX As Double = 0, sommeY As Double = 0
            If couleursDes.Count > 0 Then
                For y As Integer = cadre.Top To cadre.Bottom - 1
                    For x As Integer = cadre.Left To cadre.Right - 1
                        ' Vec3b pixels are B, G, R, so Item2, Item1, Item0 are passed as R, G, B.
                        Dim pixel As Vec3b = src.At(Of Vec3b)(y, x)
                        ' A pixel belongs to the die body when its colour distance to any
                        ' calibrated die colour is 60 or less.
                        If couleursDes.Any(Function(c) DistanceCouleur(pixel.Item2, pixel.Item1, pixel.Item0, c) <= 60) Then
                            nombre += 1
                            sommeX += x
                            sommeY += y
                        End If
                    Next
                Next
            End If
            If nombre > 0 Then corps = New Point2d(sommeX / nombre, sommeY / nombre)
            ' The lone pip is the first kept point, or the analysis centre when no points were
            ' kept.
            Dim point As Point2f = If(de.Analysis.Points IsNot Nothing AndAlso de.Analysis.Points.Count > 0, de.Analysis.Points(0), de.Analysis.Center)
            Dim ecart As Double = Math.Sqrt((point.X - corps.X) ^ 2 + (point.Y - corps.Y) ^ 2)
            ' The value 1 is added at most once, however many kept dice read an off-centre 1.
            If ecart > SeuilExcentrageUnPoint * taille AndAlso Not _desDouteuxDerniereCapture.Contains(1) Then
                _desDouteuxDerniereCapture.Add(1)
            End If
        Next
    End Sub

End Class
