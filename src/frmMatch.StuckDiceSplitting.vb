Imports Femto.CheckerDetector
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' Analyseur de deux dés collés : partage les pips entre les deux dés.
    ''' </summary>
    Private ReadOnly _dicePairPipAnalyzer As DicePairPipAnalyzer

    ''' <summary>
    ''' Vrai si la fusion de deux dés collés appauvrit la lecture : les deux lectures
    ''' d'origine sont valides et fiables, leurs centres sont au moins à la distance
    ''' plancher, aucun pip n'est commun aux deux (moins de 3 px), et la fusion compte
    ''' moins de pips qu'elles.
    ''' </summary>
    Private Shared Function EstFusionAppauvrissante(fusion As DicePairAnalysis,
            lecture1 As DiceCandidateEvaluation, lecture2 As DiceCandidateEvaluation,
            distanceCentres As Double, plancherPhysique As Double) As Boolean

        ' Any missing input makes the fusion count as not impoverishing.
        If fusion Is Nothing OrElse fusion.FirstDie Is Nothing OrElse fusion.SecondDie Is Nothing _
                OrElse lecture1 Is Nothing OrElse lecture1.Analysis Is Nothing _
                OrElse lecture2 Is Nothing OrElse lecture2.Analysis Is Nothing Then
            Return False
        End If
        Dim base1 = lecture1.Analysis
        Dim base2 = lecture2.Analysis
        If Not base1.IsValid OrElse Not base1.IsReliable OrElse Not base2.IsValid OrElse Not base2.IsReliable Then
            Return False
        End If
        If distanceCentres < plancherPhysique Then Return False

        If base1.Points Is Nothing OrElse base2.Points Is Nothing Then Return False
        For Each p1 In base1.Points
            For Each p2 In base2.Points
                Dim ddx As Double = p1.X - p2.X
                Dim ddy As Double = p1.Y - p2.Y
                ' 9.0 is 3 px squared. If any pip of one reading lies within 3 px of a pip of the
                ' other, the readings share a pip, so the fusion is never judged impoverishing.
                If ddx * ddx + ddy * ddy < 9.0 Then Return False
            Next
        Next

        Dim pipsApresFusion = fusion.FirstDie.PipCount + fusion.SecondDie.PipCount
        Dim pipsAvantFusion = base1.PipCount + base2.PipCount
        ' The comparison is strict, so a fusion with as many pips as the originals is not
        ' impoverishing.
        Return pipsApresFusion < pipsAvantFusion
    End Function

    ''' <summary>
    ''' Tentative de fusion de deux dés collés : analyse la zone centrée sur leur
    ''' milieu avec le DicePipAnalyzer, puis partage les pips entre les deux dés
    ''' avec le DicePairPipAnalyzer.
    ''' </summary>
    Private Function TenterFusionDeuxDesCollees(src As Mat,
                                                slotHeight As Double,
                                                dieSizePx As Double?,
                                                centreGeo1 As Point,
                                                centreGeo2 As Point) As DicePairAnalysis

        If src Is Nothing OrElse src.Empty() OrElse slotHeight <= 0 Then
            Return Nothing
        End If

        ' Zone de re-détection centrée sur le point milieu
        Dim centreMid = New Point(CInt((centreGeo1.X + centreGeo2.X) / 2), CInt((centreGeo1.Y + centreGeo2.Y) / 2))
        Dim dx As Double = centreGeo2.X - centreGeo1.X
        Dim dy As Double = centreGeo2.Y - centreGeo1.Y
        Dim dist = Math.Sqrt(dx * dx + dy * dy)
        ' Without a calibrated die size, the diameter defaults to 60 % of the slot height.
        Dim dieDiameter = If(dieSizePx.HasValue AndAlso dieSizePx.Value > 0, dieSizePx.Value, slotHeight * 0.6)
        ' Despite its name, radius is used as the side of the square area. For example, centres 40
        ' px apart with a 30 px die give ceil(40 + 45) = 85, an 85 x 85 area starting 42 px before
        ' the midpoint.
        Dim radius = CInt(Math.Ceiling(dist + dieDiameter * 1.5))
        Dim halfSize = radius \ 2
        Dim roi = New Rect(centreMid.X - halfSize, centreMid.Y - halfSize, radius, radius)

        ' 1) Analyse de la zone commune
        Dim analyse = _dicePipAnalyzer.Analyze(src, roi, centreMid, slotHeight, Nothing, centreMid, dieSizePx, radius)

        ' At least two candidate points are needed to share pips between two dice.
        If analyse Is Nothing OrElse analyse.CandidatePoints Is Nothing OrElse analyse.CandidatePoints.Count < 2 Then
            Return Nothing
        End If

        ' 2) Séparation des pips entre les deux dés
        Return _dicePairPipAnalyzer.Analyze(analyse, centreGeo1, analyse, centreGeo2, slotHeight)
    End Function

    ''' <summary>
    ''' Construit une DiceCandidateEvaluation à partir des résultats de fusion,
    ''' rattachée au candidat le plus proche du dé fusionné.
    ''' </summary>
    Private Function ConstruireEvaluationDepuisFusion(die As DicePipAnalysis,
                                                      option1 As DiceCandidateEvaluation,
                                                      option2 As DiceCandidateEvaluation) As DiceCandidateEvaluation

        Dim dx As Double = die.Center.X - option1.Candidate.Center.X
        Dim dy As Double = die.Center.Y - option1.Candidate.Center.Y
        Dim dist1 = Math.Sqrt(dx * dx + dy * dy)

        Dim ex As Double = die.Center.X - option2.Candidate.Center.X
        Dim ey As Double = die.Center.Y - option2.Candidate.Center.Y
        Dim dist2 = Math.Sqrt(ex * ex + ey * ey)

        ' On equal distances, the first option is chosen.
        Dim optionProche = If(dist1 <= dist2, option1, option2)

        Dim newEval As New DiceCandidateEvaluation()
        newEval.Candidate = optionProche.Candidate
        newEval.GeographicRank = optionProche.GeographicRank
        newEval.Analysis = die

        Return newEval
    End Function

    ''' <summary>
    ''' Relit chacun des deux dés collés en excluant le centre du dé voisin.
    ''' </summary>
    Private Sub RelireDesCollesSepares(selections As List(Of DiceCandidateEvaluation), src As Mat)
        ' Exactly two selected dice are required.
        If selections Is Nothing OrElse selections.Count <> 2 OrElse src Is Nothing OrElse src.Empty() OrElse _warpCalibration Is Nothing Then
            Return
        End If

        If selections.Any(Function(x) x Is Nothing OrElse x.Candidate Is Nothing OrElse x.Analysis Is Nothing) Then Return

        ' Si les centres sont éloignés d'au moins 1,6 fois la taille de dé étalonnée, on sort
        Dim sizes = {_warpCalibration.Dice1AverageWidth, _warpCalibration.Dice1AverageHeight, _warpCalibration.Dice2AverageWidth, _warpCalibration.Dice2AverageHeight}
        Dim avgSize = TailleDeEtalonnee()
        If avgSize <= 0 Then Return

        Dim c0 = selections(0).Candidate.Center
        Dim c1 = selections(1).Candidate.Center
        Dim distanceCentres = Math.Sqrt(Math.Pow(c0.X - c1.X, 2) + Math.Pow(c0.Y - c1.Y, 2))

        ' For example, a calibrated size of 50 px means centres 80 px or more apart are not
        ' treated as stuck together.
        If distanceCentres >= 1.6 * avgSize Then Return

        ' Si l'un des dés a été retenu par la règle des faces opposées, on sort
        If selections.Any(Function(x) _retenusParFacesOpposees.Contains(x)) Then Return

        ' Centre de référence pour construire la liste de blanc : l'autre dé si valide
        Dim whiteCenterRef = Function(x As DiceCandidateEvaluation) If(x.Analysis.IsValid, New Point(CInt(x.Analysis.Center.X), CInt(x.Analysis.Center.Y)), x.Candidate.Center)
        ' The indexes are crossed on purpose: entry 0 comes from die 1 and entry 1 from die 0, so
        ' each die excludes its neighbour's centre.
        Dim refPointsBlancs = {whiteCenterRef(selections(1)), whiteCenterRef(selections(0))}

        ' Relecture de chaque candidat en excluant le centre de l'autre
        For i = 0 To 1
            Dim eval = selections(i)
            Dim baseA = eval.Analysis

            ' On ne relit que si la plus forte des deux lectures atteint le seuil
            If Math.Max(PicPointFortEcarte(baseA), eval.PicPointFortEcartePremiereLecture) < 0.85 Then Continue For
            Dim candPrincipal = eval.Candidate.Center
            Dim blanc = refPointsBlancs(i)

            ' Garde-fou : un dé ne peut pas se compter lui-même
            If blanc.X = candPrincipal.X AndAlso blanc.Y = candPrincipal.Y Then Continue For

            ' Rééxecution d'analyse en cochant le point blanc
            Dim newAnalysis As DicePipAnalysis = Nothing
            Try
                newAnalysis = _dicePipAnalyzer.Analyze(src, eval.Candidate.Bounds,
                                candPrincipal,
                                _warpCalibration.SlotHeight,
                                New List(Of Point)(New Point() {candPrincipal, blanc}),
                                candPrincipal,
                                avgSize,
                                Nothing)
            Catch ex As Exception
                ' If the analyser throws, this die keeps its original reading.
                Continue For
            End Try

            ' La relecture doit être valide, fiable, entre 1 et 6 pips, différente de la
            ' lecture d'origine, avec un contraste acceptable (même seuil que la lecture principale)
            Dim isBetter As Boolean = newAnalysis IsNot Nothing AndAlso newAnalysis.IsValid AndAlso newAnalysis.IsReliable AndAlso
                newAnalysis.PipCount >= 1 AndAlso newAnalysis.PipCount <= 6 AndAlso
                newAnalysis.PipCount <> baseA.PipCount AndAlso
                PicPointFortEcarte(newAnalysis) < 0.85
            ' The reread is also rejected if its weakest peak ratio falls below 0.8.
            If isBetter AndAlso newAnalysis.MinPeakRatio < 0.8 Then isBetter = False

            If isBetter Then
                Dim nbAvant = baseA.PipCount
                eval.Analysis = newAnalysis
                ' The stored first-reading value belonged to the replaced analysis. Setting it to
                ' 0 keeps it from pushing a later reread.
                eval.PicPointFortEcartePremiereLecture = 0
                ' The old value is dropped from the doubtful lists only if the other die does not
                ' show it too. List.Remove deletes a single occurrence. When i = 1, this compares
                ' against die 0 as it may have been reread at i = 0.
                If (selections(1 - i).Analysis IsNot Nothing AndAlso selections(1 - i).Analysis.PipCount = nbAvant) = False Then
                    _desDouteuxDerniereCapture.Remove(nbAvant)
                    _alternativesDesDerniereCapture.RemoveAll(Function(a) a.De1 = nbAvant)
                End If
            End If

        Next i

    End Sub

    ''' <summary>
    ''' When both dice readings contain the same pip (closer than 12 % of the calibrated die size),
    ''' this rereads the die whose candidate centre is farther from that pip, excluding the other
    ''' centre. The new reading is kept only if it has fewer pips and no longer holds the common
    ''' pip.
    ''' </summary>
    Private Sub RelireDePointCommun(selections As List(Of DiceCandidateEvaluation), src As Mat)
        If selections Is Nothing OrElse selections.Count <> 2 OrElse src Is Nothing OrElse src.Empty() OrElse _warpCalibration Is Nothing Then
            Return
        End If

        If selections.Any(Function(x) x Is Nothing OrElse x.Candidate Is Nothing OrElse x.Analysis Is Nothing) Then Return
        If selections.Any(Function(x) Not x.Analysis.IsValid OrElse x.Analysis.Points Is Nothing OrElse x.Analysis.Points.Count = 0) Then Return

        ' Diamètre moyen canonique pour filtrage géométrique
        Dim sizes = {_warpCalibration.Dice1AverageWidth, _warpCalibration.Dice1AverageHeight, _warpCalibration.Dice2AverageWidth, _warpCalibration.Dice2AverageHeight}
        Dim avgSize = TailleDeEtalonnee()
        If avgSize <= 0 Then Return

        ' For example, a calibrated size of 50 px gives a 6 px match distance.
        Dim maxDimensionDistanceAcceptable = 0.12 * avgSize
        Dim foundCommon = False
        Dim commonCenter As Point2f

        ' Recherche du point commun (distance inter-lectures faible)
        For Each p1 In selections(0).Analysis.Points
            For Each p2 In selections(1).Analysis.Points
                Dim dist = Math.Sqrt(Math.Pow(p1.X - p2.X, 2) + Math.Pow(p1.Y - p2.Y, 2))
                If dist < maxDimensionDistanceAcceptable Then
                    commonCenter = New Point2f((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2)
                    foundCommon = True
                    Exit For
                End If
            Next
            If foundCommon Then Exit For
        Next

        If Not foundCommon Then Return

        ' Identifie le candidat le plus éloigné du point commun → cible de la relecture
        Dim candCenter = Function(x As DiceCandidateEvaluation) x.Candidate.Center
        Dim distances = {Math.Sqrt(Math.Pow(candCenter(selections(0)).X - commonCenter.X, 2) + Math.Pow(candCenter(selections(0)).Y - commonCenter.Y, 2)),
                         Math.Sqrt(Math.Pow(candCenter(selections(1)).X - commonCenter.X, 2) + Math.Pow(candCenter(selections(1)).Y - commonCenter.Y, 2))}

        ' On a tie, die 1 is reread.
        Dim detectedIndex = If(distances(0) <= distances(1), 1, 0)
        Dim detectedEval = selections(detectedIndex)
        Dim baseAnalysis = detectedEval.Analysis

        Dim cx = detectedEval.Candidate.Center
        Dim otherCenter = candCenter(selections(1 - detectedIndex))
        ' Relecture retenue seulement si elle compte moins de pips et ne contient
        ' plus le point commun
        Dim newAnalysis As DicePipAnalysis = Nothing
        Try
            newAnalysis = _dicePipAnalyzer.Analyze(src, detectedEval.Candidate.Bounds,
                            cx,
                            _warpCalibration.SlotHeight,
                            New List(Of Point)(New Point() {cx, otherCenter}),
                            cx,
                            avgSize,
                            Nothing)
        Catch ex As Exception
            ' An exception leaves both readings unchanged.
            Return
        End Try

        Dim pointCommunConserve = newAnalysis IsNot Nothing AndAlso newAnalysis.Points IsNot Nothing AndAlso
                                newAnalysis.Points.Any(Function(pt) Math.Sqrt(Math.Pow(pt.X - commonCenter.X, 2) + Math.Pow(pt.Y - commonCenter.Y, 2)) < maxDimensionDistanceAcceptable)
        ' Strictly fewer pips are required. An equal count keeps the original reading.
        If newAnalysis IsNot Nothing AndAlso newAnalysis.IsValid AndAlso newAnalysis.IsReliable AndAlso
            newAnalysis.PipCount >= 1 AndAlso newAnalysis.PipCount < baseAnalysis.PipCount AndAlso
            Not pointCommunConserve Then
            Dim nbAvant = baseAnalysis.PipCount
            detectedEval.Analysis = newAnalysis
            detectedEval.PicPointFortEcartePremiereLecture = 0
            If (selections(1 - detectedIndex).Analysis IsNot Nothing AndAlso selections(1 - detectedIndex).Analysis.PipCount = nbAvant) = False Then
                _desDouteuxDerniereCapture.Remove(nbAvant)
                _alternativesDesDerniereCapture.RemoveAll(Function(a) a.De1 = nbAvant)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mémorise les centres des dés retenus lus à 1 point et marqués douteux.
    ''' </summary>
    Private Sub MemoriserCentresUnsDouteux(selections As List(Of DiceCandidateEvaluation))
        ' The stored list is always replaced. It is empty when the inputs are missing.
        Dim centres As New List(Of Point2d)
        If selections IsNot Nothing AndAlso _analysesUnsDouteux IsNot Nothing Then
            For Each eval In selections
                If eval Is Nothing OrElse eval.Analysis Is Nothing OrElse eval.Analysis.PipCount <> 1 Then Continue For
                ' A "1" is doubtful if its analysis object is in the set or its evaluation is in
                ' the list of ones put in doubt.
                Dim estDouteux = _analysesUnsDouteux.Contains(eval.Analysis) _
                    OrElse (_unsMisEnDoute IsNot Nothing AndAlso _unsMisEnDoute.Contains(eval))
                If estDouteux Then
                    centres.Add(New Point2d(eval.Analysis.Center.X, eval.Analysis.Center.Y))
                End If
            Next
        End If
        _centresUnsDouteuxDerniereCapture = centres
        Dim l As Integer = centres.Count
    End Sub

    ''' <summary>
    ''' Passe 4 : pour chaque « 1 » douteux, cherche sous son centre une dame vue sur
    ''' la photo du coup, une case masquée par un dé lu, une case occupée avant le coup,
    ''' ou un dé lu voisin. À défaut, le « 1 » est levé et compté comme dé lu, dans la
    ''' limite de deux dés lus au total. Les diagnostics sont ajoutés à lignes.
    ''' Retourne le nombre de « 1 » levés.
    ''' </summary>
    Private Function CompterUnsSansDameSousLui(centres As List(Of Point2d),
                                               unsDouteux As Integer,
                                               desConnus As List(Of Integer),
                                               zonesCamera As List(Of CheckerDetector.ZoneDetectionResult),
                                               slotsMasques As HashSet(Of String),
                                               damesAvantCoup As Integer(,),
                                               lignes As List(Of String)) As Integer

        ' The number of centres must equal the doubtful count exactly. Otherwise nothing is
        ' raised.
        If unsDouteux <= 0 OrElse centres Is Nothing OrElse centres.Count <> unsDouteux Then
            Return 0
        End If

        ' This counts every known die from 1 to 6, not only ones. At most two dice count in total,
        ' so with two already read, nothing can be raised.
        Dim unsLus = If(desConnus IsNot Nothing, desConnus.Where(Function(v) v >= 1 AndAlso v <= 6).Count, 0)
        If unsLus >= 2 OrElse zonesCamera Is Nothing OrElse _warpCalibration Is Nothing Then
            Return 0
        End If

        Dim slotHeight = _warpCalibration.SlotHeight
        If slotHeight <= 0 Then Return 0

        ' Tolérance spatiale de la correspondance centre douteux / case candidate
        ' (un quart de la hauteur de case).
        Dim tol = 0.25 * slotHeight

        ' Diagnostic des dés-dames LUS recto (étages lus cohérents) par zone caméra.
        Dim imagesLues As New Dictionary(Of Integer, HashSet(Of Integer))()
        For Each zoneResult In zonesCamera
            ' Zone numbers outside 1 to 24 are skipped.
            If zoneResult Is Nothing OrElse zoneResult.NumeroZone < 1 OrElse zoneResult.NumeroZone > 24 Then Continue For
            Dim imagesDeLaZone As New HashSet(Of Integer)()
            For k = 0 To zoneResult.Slots.Count - 1
                Dim etat = zoneResult.Slots(k).Etat
                If etat <> 1 AndAlso etat <> 2 AndAlso etat <> 3 Then Continue For
                Dim vuPar As String = ""
                ' Level k counts as read only when every level below it is occupied and none holds
                ' the opposite colour. The text in vuPar only marks the rejection.
                For i = 0 To k - 1
                    Dim etatI = zoneResult.Slots(i).Etat
                    If etatI <> 1 AndAlso etatI <> 2 AndAlso etatI <> 3 Then
                        vuPar = $"étage {i} vide dessous"
                        Exit For
                    ElseIf (etat = 1 AndAlso etatI = 2) OrElse (etat = 2 AndAlso etatI = 1) Then
                        vuPar = $"posée sur une dame {If(etatI = 1, "claire", "foncée")} (étage {i})"
                        Exit For
                    End If
                Next
                If vuPar = "" Then imagesDeLaZone.Add(k)
            Next
            imagesLues(zoneResult.NumeroZone) = imagesDeLaZone
        Next

        Dim gainTotal As Integer = 0
        For Each centre In centres
            ' With one die already read, at most one "1" is raised. With none, at most two are.
            If gainTotal >= 2 - unsLus Then Exit For
            Dim aux As String = ""
            ' Diagnostic sous chaque case de la photo du coup recouvrant le centre du « 1 ».
            For zone As Integer = 1 To 24
                Dim frame = GetDetectionZone(zone)
                Dim xMin = Math.Min(Math.Min(frame.P1.X, frame.P2.X), Math.Min(frame.P3.X, frame.P4.X))
                Dim xMax = Math.Max(Math.Max(frame.P1.X, frame.P2.X), Math.Max(frame.P3.X, frame.P4.X))
                Dim yMin = Math.Min(Math.Min(frame.P1.Y, frame.P2.Y), Math.Min(frame.P3.Y, frame.P4.Y))
                Dim yMax = Math.Max(Math.Max(frame.P1.Y, frame.P2.Y), Math.Max(frame.P3.Y, frame.P4.Y))
                ' The zone is tested horizontally with the tolerance. The vertical test is done
                ' per level below.
                If Math.Min(centre.X + tol, xMax) - Math.Max(centre.X - tol, xMin) <= 0 Then Continue For
                Dim hauteurSlot = _warpCalibration.HauteurSlotZone(zone)
                If hauteurSlot <= 0 Then Continue For
                ' This takes the larger of columns 1 and 2 for the zone, capped at 5. So the array
                ' must accept indexes up to 24 and column 2.
                Dim dameAvant = If(damesAvantCoup IsNot Nothing, Math.Min(5, Math.Max(damesAvantCoup(zone, 1), damesAvantCoup(zone, 2))), 0)
                Dim imagesDeLaZone As HashSet(Of Integer) = Nothing
                imagesLues.TryGetValue(zone, imagesDeLaZone)
                For k = 0 To 4
                    ' Zones above 12 stack downward from the top edge, and the others stack upward
                    ' from the bottom. For example, yMax 500, hauteurSlot 40 and k = 0 give a
                    ' level spanning 460 to 500.
                    Dim imageY = If(zone > 12, yMin + k * hauteurSlot, yMax - (k + 1) * hauteurSlot)
                    If Math.Min(centre.Y + tol, imageY + hauteurSlot) - Math.Max(centre.Y - tol, imageY) <= 0 Then Continue For
                    ' The causes are tested in priority order: seen on the photo, masked by a die,
                    ' then occupied before the move. Only the first found is reported.
                    If imagesDeLaZone IsNot Nothing AndAlso imagesDeLaZone.Contains(k) Then
                        aux = $"dame vue sur la photo du coup (zone caméra {zone} étage {k})"
                    ElseIf slotsMasques IsNot Nothing AndAlso slotsMasques.Contains(CleSlot(zone, k)) Then
                        aux = $"case masquée par un dé lu, non examinée (zone caméra {zone} étage {k})"
                    ElseIf k < dameAvant Then
                        aux = $"case occupée avant le coup (zone caméra {zone} étage {k})"
                    End If
                    If aux <> "" Then Exit For
                Next
                ' The first zone giving a reason ends the search for this centre.
                If aux <> "" Then Exit For
            Next

            ' Lecture multi-positions la plus proche du « 1 » : si elle est à moins d'un
            ' diamètre de dé (et à plus d'1 px), le « 1 » est un point de sa face.
            If aux = "" AndAlso _lecturesMultiPointsDerniereCapture IsNot Nothing Then
                Dim diamDeCapture = TailleDeEtalonnee()
                ' Without a calibrated die size, the diameter defaults to 60 % of the slot height.
                If diamDeCapture <= 0 Then diamDeCapture = 0.6 * slotHeight
                Dim distMax As Double = 1.0 * diamDeCapture
                ' Only the nearest reading is examined, because every branch leaves the loop. If
                ' it lies under 1 px away, it is taken for the "1" itself and farther readings are
                ' not tried.
                For Each r In _lecturesMultiPointsDerniereCapture.OrderBy(
                                Function(x) Math.Sqrt((x.X - centre.X) ^ 2 + (x.Y - centre.Y) ^ 2))
                    Dim dist = Math.Sqrt((r.X - centre.X) ^ 2 + (r.Y - centre.Y) ^ 2)
                    If Not (dist >= 1.0 AndAlso dist < distMax) Then Exit For
                    aux = $"dé lu {r.Value} (#{r.NbPositionsReussies}, ({r.X:F0};{r.Y:F0})) à {dist:F0} px " &
                        $"(< {distMax:F0}) : point de sa face, pas un autre dé"
                    Exit For
                Next
            End If

            If aux <> "" Then
                lignes.Add($"« 1 » douteux ({centre.X:F0};{centre.Y:F0}) gardé douteux : {aux}.")
            Else
                gainTotal += 1
                lignes.Add($"« 1 » douteux ({centre.X:F0};{centre.Y:F0}) LEVÉ : aucune dame sous le dé (photo du coup ni avant le coup) — compté comme dé lu.")
            End If
        Next
        Return gainTotal
    End Function

    ''' <summary>
    ''' Retourne la zone et l'étage de la case où une dame est vue sur la photo du coup
    ''' sous le centre du « 1 », ou "" si aucune dame n'y est lue.
    ''' </summary>
    Private Function DameVueSurPhotoSous(centre As Point2d,
                                         zonesCamera As List(Of CheckerDetector.ZoneDetectionResult)) As String
        If zonesCamera Is Nothing OrElse _warpCalibration Is Nothing Then Return ""
        For Each zoneResult In zonesCamera
            If zoneResult Is Nothing OrElse zoneResult.NumeroZone < 1 OrElse zoneResult.NumeroZone > 24 Then Continue For
            Dim frame = GetDetectionZone(zoneResult.NumeroZone)
            Dim xMin = Math.Min(Math.Min(frame.P1.X, frame.P2.X), Math.Min(frame.P3.X, frame.P4.X))
            Dim xMax = Math.Max(Math.Max(frame.P1.X, frame.P2.X), Math.Max(frame.P3.X, frame.P4.X))
            Dim yMin = Math.Min(Math.Min(frame.P1.Y, frame.P2.Y), Math.Min(frame.P3.Y, frame.P4.Y))
            Dim yMax = Math.Max(Math.Max(frame.P1.Y, frame.P2.Y), Math.Max(frame.P3.Y, frame.P4.Y))
            ' Unlike the tolerance test used when counting ones, the centre must lie strictly
            ' within the zone's horizontal span here.
            If centre.X < xMin OrElse centre.X > xMax Then Continue For
            Dim hauteurSlot = _warpCalibration.HauteurSlotZone(zoneResult.NumeroZone)
            If hauteurSlot <= 0 Then Continue For
            ' At most five levels are examined, and fewer if the zone has fewer slots.
            For k = 0 To Math.Min(5, zoneResult.Slots.Count) - 1
                Dim etat = zoneResult.Slots(k).Etat
                If etat <> 1 AndAlso etat <> 2 AndAlso etat <> 3 Then Continue For
                ' Empilement strict : aucune case vide ni dame de couleur opposée sous k
                Dim vuPar As Boolean = False
                For i = 0 To k - 1
                    Dim etatI = zoneResult.Slots(i).Etat
                    ' AndAlso binds tighter than OrElse, so this reads as "level i is empty" or
                    ' "level i holds the opposite colour (1 against 2)". State 3 is compatible
                    ' with either colour.
                    If etatI <> 1 AndAlso etatI <> 2 AndAlso etatI <> 3 OrElse
                       (etat = 1 AndAlso etatI = 2) OrElse (etat = 2 AndAlso etatI = 1) Then
                        vuPar = True
                        Exit For
                    End If
                Next
                If vuPar Then Continue For
                Dim imageY As Double = If(zoneResult.NumeroZone > 12,
                    yMin + k * hauteurSlot,
                    yMax - (k + 1) * hauteurSlot)
                ' Bounds are inclusive. The first zone and level that match are returned.
                If centre.Y >= imageY AndAlso centre.Y <= imageY + hauteurSlot Then Return $"zone caméra {zoneResult.NumeroZone} étage {k}"
            Next
        Next
        Return ""
    End Function

End Class
