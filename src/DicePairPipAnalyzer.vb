' Splits the candidate pip points of two seed die analyses into two dice by exhaustive search.
' Analyze merges both seeds' points into one list and keeps the 14 strongest. It then tries every
' choice of up to two points to drop, and every split of the rest into two groups of one to six
' points. EvaluatePartition scores each split on four things: how well each group's sorted
' pairwise distances match a canonical die face, how near the group centers sit to the seed
' centers, how much response is dropped, and how uneven responses are within a group. The
' lowest-scoring split becomes two DicePipAnalysis results, and the gap to the runner-up score
' decides reliability.
Option Strict On
Option Explicit On

Imports OpenCvSharp

Public NotInheritable Class DicePairPipAnalyzer
    ''' <summary>
    ''' One merged candidate point, holding the strongest response seen near that spot and the
    ''' BrightPips flag of the seed that supplied it.
    ''' </summary>
    Private Class Observation
        Public Property Position As Point2f
        Public Property Response As Double
        Public Property Bright As Boolean
    End Class

    ''' <summary>
    ''' Bit i of each mask selects observation i of the list after the top-14 cut; lower Score is
    ''' better.
    ''' </summary>
    Private Class Partition
        Public Property FirstMask As Integer
        Public Property SecondMask As Integer
        Public Property UnusedMask As Integer
        Public Property FirstPatternError As Double
        Public Property SecondPatternError As Double
        Public Property Score As Double
    End Class

    Public Function Analyze(firstSeed As DicePipAnalysis, firstSeedCenter As Point, secondSeed As DicePipAnalysis, secondSeedCenter As Point, slotHeight As Double) As DicePairAnalysis
        ' Every early exit returns this object; CandidatePointCount is filled in later so that
        ' failures after merging still report how many points were considered.
        Dim failedAnalysis As New DicePairAnalysis() With {
            .IsValid = False,
            .IsReliable = False,
            .FirstDie = Nothing,
            .SecondDie = Nothing,
            .Score = Double.PositiveInfinity,
            .Margin = 0,
            .CandidatePointCount = 0,
            .SeedCenters = New List(Of Point) From {firstSeedCenter, secondSeedCenter}
        }
        If firstSeed Is Nothing OrElse secondSeed Is Nothing OrElse slotHeight <= 0 Then Return failedAnalysis

        Dim observations As New List(Of Observation)()
        ' The merge radius scales with slot height but has a floor of 1.5; for example, a
        ' slotHeight of 100 gives 2.5.
        Dim mergeDistance As Double = Math.Max(1.5, slotHeight * 0.025)
        AddObservations(firstSeed, observations, mergeDistance)
        AddObservations(secondSeed, observations, mergeDistance)
        ' The strongest points are kept first, and capping at 14 bounds the search to 2^14 outer
        ' masks, each with its own submask walk.
        observations = observations.OrderByDescending(Function(item) item.Response).Take(14).ToList()

        failedAnalysis.CandidatePointCount = observations.Count
        ' Two dice need at least one point each.
        If observations.Count < 2 Then Return failedAnalysis

        Dim bestPartition As Partition = Nothing
        Dim secondBestScore = Double.PositiveInfinity
        ' For example, 5 observations give allMask 31, which is binary 11111.
        Dim allMask = (1 << observations.Count) - 1
        ' Here mask holds the discarded points, and usedCount counts them.
        For mask = 0 To allMask
            Dim usedCount = CountBits(mask)
            If usedCount > 2 Then Continue For

            Dim remainingMask = allMask Xor mask
            Dim unusedCount = observations.Count - usedCount
            ' The points left for the two dice must number 2 to 12, because each die takes 1 to 6.
            If unusedCount < 2 OrElse unusedCount > 12 Then Continue For

            ' This isolates the lowest set bit through two's complement; for example, 1100 gives
            ' 0100. Requiring every first group to contain that bit visits each unordered split
            ' once instead of also visiting its mirror.
            Dim firstBit = remainingMask And -remainingMask
            Dim submask = remainingMask
            ' This walks every nonempty submask of remainingMask in descending order and ends at
            ' zero. The full mask leaves secondMask empty, and the count check below rejects it.
            Do While submask <> 0
                If (submask And firstBit) <> 0 Then
                    Dim secondMask = remainingMask Xor submask
                    Dim firstCount = CountBits(submask)
                    Dim secondCount = CountBits(secondMask)
                    If firstCount > 0 AndAlso firstCount <= 6 AndAlso secondCount > 0 AndAlso secondCount <= 6 Then
                        Dim candidatePartition = EvaluatePartition(observations, submask, secondMask, mask, firstSeedCenter, secondSeedCenter, slotHeight)
                        If candidatePartition IsNot Nothing Then
                            ' The best and second-best scores are tracked together; a displaced
                            ' best becomes a candidate for second place.
                            If bestPartition Is Nothing OrElse candidatePartition.Score < bestPartition.Score Then
                                If bestPartition IsNot Nothing Then secondBestScore = Math.Min(secondBestScore, bestPartition.Score)
                                bestPartition = candidatePartition
                            ElseIf candidatePartition.Score < secondBestScore Then
                                secondBestScore = candidatePartition.Score
                            End If
                        End If
                    End If
                End If
                submask = (submask - 1) And remainingMask
            Loop
        Next

        If bestPartition Is Nothing Then Return failedAnalysis

        Dim firstObservations = GetObservations(observations, bestPartition.FirstMask)
        Dim secondObservations = GetObservations(observations, bestPartition.SecondMask)
        Dim firstDie = BuildAnalysis(firstObservations)
        Dim secondDie = BuildAnalysis(secondObservations)
        ' Ordering the dice by center X and then Y makes the output order independent of which
        ' seed was passed first.
        If CompareCenters(firstDie.Center, secondDie.Center) > 0 Then
            Dim temp = firstDie
            firstDie = secondDie
            secondDie = temp
        End If

        ' With only one acceptable split there is no runner-up, so the margin is set to 1.0.
        Dim margin = If(Double.IsPositiveInfinity(secondBestScore), 1.0, Math.Max(0, secondBestScore - bestPartition.Score))
        ' Reliability needs both a low absolute score and a clear lead over the next split.
        Dim reliable = bestPartition.Score <= 0.55 AndAlso margin >= 0.02
        firstDie.IsReliable = reliable
        secondDie.IsReliable = reliable

        Return New DicePairAnalysis() With {
            .IsValid = True,
            .IsReliable = reliable,
            .FirstDie = firstDie,
            .SecondDie = secondDie,
            .Score = bestPartition.Score,
            .Margin = margin,
            .CandidatePointCount = observations.Count,
            .UnusedPoints = GetObservations(observations, bestPartition.UnusedMask).Select(Function(item) item.Position).ToList(),
            .SeedCenters = New List(Of Point) From {firstSeedCenter, secondSeedCenter}
        }
    End Function

    ''' <summary>
    ''' Each point merges into the first existing observation within mergeDistance, from either seed
    ''' or from its own, and the stronger response decides which position and flag survive. When a
    ''' per-point peak value is missing, the seed's MaxResponse stands in as that point's response.
    ''' </summary>
    Private Shared Sub AddObservations(analysis As DicePipAnalysis, observations As List(Of Observation), mergeDistance As Double)
        If analysis Is Nothing OrElse analysis.CandidatePoints Is Nothing Then Return
        For candidateIndex = 0 To analysis.CandidatePoints.Count - 1
            Dim point = analysis.CandidatePoints(candidateIndex)
            Dim response = analysis.MaxResponse
            If analysis.CandidatePeakValues IsNot Nothing AndAlso candidateIndex < analysis.CandidatePeakValues.Count Then
                response = analysis.CandidatePeakValues(candidateIndex)
            End If

            Dim existingObservation = observations.FirstOrDefault(Function(item) Distance(item.Position, point) <= mergeDistance)
            If existingObservation Is Nothing Then
                observations.Add(New Observation() With {.Position = point, .Response = response, .Bright = analysis.BrightPips})
            ElseIf response > existingObservation.Response Then
                existingObservation.Position = point
                existingObservation.Response = response
                existingObservation.Bright = analysis.BrightPips
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing if either group fails the pattern check, if the two centers lie closer than
    ''' 0.3 slotHeight, or if either center lies farther than 0.5 slotHeight from the seed it is
    ''' paired with.
    ''' </summary>
    Private Shared Function EvaluatePartition(observations As IReadOnlyList(Of Observation), firstMask As Integer, secondMask As Integer, unusedMask As Integer, firstSeedCenter As Point, secondSeedCenter As Point, slotHeight As Double) As Partition
        Dim firstObservations = GetObservations(observations, firstMask)
        Dim secondObservations = GetObservations(observations, secondMask)
        Dim firstPatternError = GetPatternError(firstObservations, slotHeight)
        Dim secondPatternError = GetPatternError(secondObservations, slotHeight)
        If Double.IsPositiveInfinity(firstPatternError) OrElse Double.IsPositiveInfinity(secondPatternError) Then Return Nothing

        Dim firstCenter = GetCenter(firstObservations)
        Dim secondCenter = GetCenter(secondObservations)
        Dim interiorDistance = Distance(firstCenter, secondCenter)
        If interiorDistance < slotHeight * 0.3 Then Return Nothing

        Dim firstForwardDistance = Distance(firstCenter, firstSeedCenter)
        Dim secondForwardDistance = Distance(secondCenter, secondSeedCenter)
        Dim firstCrossDistance = Distance(firstCenter, secondSeedCenter)
        Dim secondCrossDistance = Distance(secondCenter, firstSeedCenter)
        Dim maxAssignedDistance As Double
        Dim totalAssignedDistance As Double
        ' Each group is paired with a seed, choosing the straight or crossed pairing with the
        ' smaller total distance, so the group order does not have to follow the seed order.
        If firstForwardDistance + secondForwardDistance <= firstCrossDistance + secondCrossDistance Then
            maxAssignedDistance = Math.Max(firstForwardDistance, secondForwardDistance)
            totalAssignedDistance = firstForwardDistance + secondForwardDistance
        Else
            maxAssignedDistance = Math.Max(firstCrossDistance, secondCrossDistance)
            totalAssignedDistance = firstCrossDistance + secondCrossDistance
        End If
        If maxAssignedDistance > slotHeight * 0.5 Then Return Nothing

        ' The denominator sums every observation, dropped ones included, so the ratio is the
        ' dropped share of the total response.
        Dim usedResponseSum = observations.Sum(Function(item) item.Response)
        Dim unusedResponseSum = GetObservations(observations, unusedMask).Sum(Function(item) item.Response)
        Dim unusedResponseRatio = If(usedResponseSum > 0, unusedResponseSum / usedResponseSum, 0.0)
        Dim responsePenalty = GetResponsePenalty(firstObservations) + GetResponsePenalty(secondObservations)
        ' For example, pattern errors of 0.05 and 0.1, an assigned distance of 20 at slotHeight
        ' 100 (giving 0.018), an unused ratio of 0.1 (giving 0.03) and a penalty of 0.5 (giving
        ' 0.04) add up to a score of 0.238.
        Dim score = firstPatternError + secondPatternError +
            (0.18 * totalAssignedDistance / (2 * slotHeight)) +
            (0.3 * unusedResponseRatio) +
            (0.08 * responsePenalty)
        Return New Partition() With {
            .FirstMask = firstMask,
            .SecondMask = secondMask,
            .UnusedMask = unusedMask,
            .FirstPatternError = firstPatternError,
            .SecondPatternError = secondPatternError,
            .Score = score
        }
    End Function

    ''' <summary>
    ''' A single pip always scores 0. Larger groups are scored by the RMS difference between their
    ''' sorted pairwise distances and those of a canonical face, both scaled to their own maximum. A
    ''' group is rejected when its span lies outside the allowed band or its error exceeds 0.2.
    ''' </summary>
    Private Shared Function GetPatternError(observations As IReadOnlyList(Of Observation), slotHeight As Double) As Double
        If observations Is Nothing OrElse observations.Count < 1 OrElse observations.Count > 6 Then Return Double.PositiveInfinity
        If observations.Count = 1 Then Return 0.0

        Dim normalizedCandidate = GetDistanceSignature(observations.Select(Function(item) item.Position).ToList())
        If normalizedCandidate.Count = 0 Then Return Double.PositiveInfinity

        ' The largest pairwise distance is the span of the group.
        Dim maxDistance = normalizedCandidate.Max()
        Dim minimumInteriorDistance = If(observations.Count = 2, 0.1 * slotHeight, 0.18 * slotHeight)
        If maxDistance < minimumInteriorDistance OrElse maxDistance > slotHeight * 0.45 Then Return Double.PositiveInfinity

        ' For 2 to 6 pips both lists hold n(n-1)/2 values, so this check only guards the indexing
        ' below.
        Dim normalizedTarget = GetCanonicalDistanceSignature(observations.Count)
        If normalizedTarget.Count <> normalizedCandidate.Count Then Return Double.PositiveInfinity

        ' Scaling each list by its own maximum compares shape only, while the span limits above
        ' enforce size.
        NormalizeSignature(normalizedCandidate)
        NormalizeSignature(normalizedTarget)
        Dim sum = 0.0
        For valueIndex = 0 To normalizedCandidate.Count - 1
            Dim distanceDelta = normalizedCandidate(valueIndex) - normalizedTarget(valueIndex)
            sum += distanceDelta * distanceDelta
        Next
        Dim [error] = Math.Sqrt(sum / normalizedCandidate.Count)
        ' Two pips always normalize to the signature [1] and so have an RMS error of 0, which
        ' leaves this span term to rank them. For example, a span of 36 at slotHeight 100 adds
        ' 0.08*6/30, which is 0.016.
        If observations.Count = 2 Then
            Dim idealTwoPipSpan = slotHeight * 0.3
            [error] += 0.08 * Math.Abs(maxDistance - idealTwoPipSpan) / idealTwoPipSpan
        End If
        If [error] > 0.2 Then Return Double.PositiveInfinity

        Return [error]
    End Function

    ''' <summary>
    ''' Canonical faces sit on a grid from -1 to 1: two and three pips lie along a diagonal, and six
    ''' pips form two columns. Any other count returns an empty list.
    ''' </summary>
    Private Shared Function GetCanonicalDistanceSignature(pipCount As Integer) As List(Of Double)
        Dim points As Double(,) = Nothing
        Select Case pipCount
            Case 2
                points = New Double(,) {{-1, -1}, {1, 1}}
            Case 3
                points = New Double(,) {{-1, -1}, {0, 0}, {1, 1}}
            Case 4
                points = New Double(,) {{-1, -1}, {1, -1}, {-1, 1}, {1, 1}}
            Case 5
                points = New Double(,) {{-1, -1}, {1, -1}, {0, 0}, {-1, 1}, {1, 1}}
            Case 6
                points = New Double(,) {{-1, -1}, {-1, 0}, {-1, 1}, {1, -1}, {1, 0}, {1, 1}}
            Case Else
                Return New List(Of Double)()
        End Select

        Dim signature As New List(Of Double)()
        For firstIndex = 0 To points.GetLength(0) - 2
            For secondIndex = firstIndex + 1 To points.GetLength(0) - 1
                Dim deltaX = points(secondIndex, 0) - points(firstIndex, 0)
                Dim deltaY = points(secondIndex, 1) - points(firstIndex, 1)
                signature.Add(Math.Sqrt(deltaX * deltaX + deltaY * deltaY))
            Next
        Next
        signature.Sort()
        Return signature
    End Function

    ''' <summary>
    ''' n points give n(n-1)/2 distances, sorted ascending so that comparing by index pairs like
    ''' with like.
    ''' </summary>
    Private Shared Function GetDistanceSignature(points As IReadOnlyList(Of Point2f)) As List(Of Double)
        Dim signature As New List(Of Double)()
        For firstIndex = 0 To points.Count - 2
            For secondIndex = firstIndex + 1 To points.Count - 1
                signature.Add(Distance(points(firstIndex), points(secondIndex)))
            Next
        Next
        signature.Sort()
        Return signature
    End Function

    ''' <summary>
    ''' Values are scaled in place so the largest becomes 1; an empty list or a non-positive maximum
    ''' leaves the values unchanged.
    ''' </summary>
    Private Shared Sub NormalizeSignature(values As IList(Of Double))
        If values Is Nothing OrElse values.Count = 0 Then Return
        Dim maxValue = values.Max()
        If maxValue <= 0 Then Return

        For valueIndex = 0 To values.Count - 1
            values(valueIndex) /= maxValue
        Next
    End Sub

    ''' <summary>
    ''' The penalty is 0 when all responses are equal and rises toward 1 as the weakest pip fades;
    ''' for example, responses of 8 and 2 give 0.75.
    ''' </summary>
    Private Shared Function GetResponsePenalty(observations As IReadOnlyList(Of Observation)) As Double
        If observations Is Nothing OrElse observations.Count < 2 Then Return 0.0

        Dim maxResponse = observations.Max(Function(item) item.Response)
        Dim minResponse = observations.Min(Function(item) item.Response)
        If maxResponse <= 0 Then Return 1.0
        Return 1.0 - (minResponse / maxResponse)
    End Function

    ''' <summary>
    ''' IsReliable is set by Analyze afterward. BrightPips follows a majority vote in which ties go
    ''' to bright.
    ''' </summary>
    Private Shared Function BuildAnalysis(observations As IReadOnlyList(Of Observation)) As DicePipAnalysis
        Dim points = observations.Select(Function(item) item.Position).ToList()
        Dim responses = observations.Select(Function(item) item.Response).ToList()
        Dim maxResponse = responses.Max()
        Dim brightCount = observations.Where(Function(item) item.Bright).Count()
        Return New DicePipAnalysis() With {
            .IsValid = True,
            .IsReliable = False,
            .Center = GetCenter(observations),
            .AngleDeg = ComputeOrientation(points),
            .PipCount = points.Count,
            .DetectedPeakCount = points.Count,
            .BrightPips = brightCount * 2 >= observations.Count,
            .MaxResponse = maxResponse,
            .MinPeakRatio = responses.Min() / maxResponse,
            .CandidatePoints = New List(Of Point2f)(points),
            .CandidatePeakValues = New List(Of Double)(responses),
            .Points = New List(Of Point2f)(points)
        }
    End Function

    ''' <summary>
    ''' Returns an edge angle in degrees within (-45, 45], because a square face looks the same
    ''' after every 90-degree turn. Two, three and six pips use the principal axis of the second
    ''' moments; two and three lie on a diagonal, so 45 is subtracted. For example, points (0,0) and
    ''' (10,10) give atan2(100, 0), halved to 45, then reduced to 0.
    ''' </summary>
    Private Shared Function ComputeOrientation(points As IReadOnlyList(Of Point2f)) As Double
        If points Is Nothing OrElse points.Count < 2 Then Return 0.0

        Dim meanX = points.Average(Function(point) CDbl(point.X))
        Dim meanY = points.Average(Function(point) CDbl(point.Y))
        Dim covarianceXX = 0.0
        Dim covarianceYY = 0.0
        Dim covarianceXY = 0.0
        Dim fourthMomentCos = 0.0
        Dim fourthMomentSin = 0.0
        For Each point In points
            Dim deltaX = point.X - meanX
            Dim deltaY = point.Y - meanY
            covarianceXX += deltaX * deltaX
            covarianceYY += deltaY * deltaY
            covarianceXY += deltaX * deltaY
            fourthMomentCos += deltaX * deltaX * deltaX * deltaX - 6 * deltaX * deltaX * deltaY * deltaY + deltaY * deltaY * deltaY * deltaY
            fourthMomentSin += 4 * deltaX * deltaX * deltaX * deltaY - 4 * deltaX * deltaY * deltaY * deltaY
        Next

        Dim angle = 0.5 * Math.Atan2(2 * covarianceXY, covarianceXX - covarianceYY) * 180 / Math.PI
        ' Four and five pips have equal second moments in every direction, so their edge angle
        ' comes from the fourth-order moments, where the corners sit at 180 degrees.
        If points.Count = 4 OrElse points.Count = 5 Then angle = (Math.Atan2(fourthMomentSin, fourthMomentCos) - Math.PI) / 4 * 180 / Math.PI
        If points.Count = 2 OrElse points.Count = 3 Then angle -= 45.0
        ' These loops fold the angle into one 90-degree period.
        Do While angle <= -45.0
            angle += 90.0
        Loop
        Do While angle > 45.0
            angle -= 90.0
        Loop
        Return angle
    End Function

    Private Shared Function GetCenter(observations As IReadOnlyList(Of Observation)) As Point2f
        ' Callers always pass groups of one to six observations.
        Return New Point2f(CSng(observations.Average(Function(item) CDbl(item.Position.X))), CSng(observations.Average(Function(item) CDbl(item.Position.Y))))
    End Function

    ''' <summary>
    ''' Observations are picked by bit index in list order; bits at or beyond Count are ignored.
    ''' </summary>
    Private Shared Function GetObservations(observations As IReadOnlyList(Of Observation), mask As Integer) As List(Of Observation)
        Dim result As New List(Of Observation)()
        For observationIndex = 0 To observations.Count - 1
            If (mask And (1 << observationIndex)) <> 0 Then result.Add(observations(observationIndex))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Each pass clears the lowest set bit, so the loop runs once for each set bit.
    ''' </summary>
    Private Shared Function CountBits(value As Integer) As Integer
        Dim count = 0
        Dim unsigned = CUInt(value)
        Do While unsigned <> 0UI
            unsigned = unsigned And (unsigned - 1UI)
            count += 1
        Loop
        Return count
    End Function

    ''' <summary>
    ''' Orders centers by X with Y as the tie-breaker, returning the sign convention of CompareTo.
    ''' </summary>
    Private Shared Function CompareCenters(firstCenter As Point2f, secondCenter As Point2f) As Integer
        Dim result = firstCenter.X.CompareTo(secondCenter.X)
        If result <> 0 Then Return result
        Return firstCenter.Y.CompareTo(secondCenter.Y)
    End Function

    Private Shared Function Distance(firstPoint As Point2f, secondPoint As Point2f) As Double
        Dim deltaX As Double = secondPoint.X - firstPoint.X
        Dim deltaY As Double = secondPoint.Y - firstPoint.Y
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
    End Function

    ''' <summary>
    ''' This overload measures against the integer seed centers.
    ''' </summary>
    Private Shared Function Distance(firstPoint As Point2f, secondPoint As Point) As Double
        Dim deltaX As Double = secondPoint.X - firstPoint.X
        Dim deltaY As Double = secondPoint.Y - firstPoint.Y
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
    End Function

End Class
