Imports System.Text.Json
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Femto.ModuleMain
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports OpenCvSharp.Flann
Imports System.Text.Json.Serialization
Imports System.Threading.Thread


Partial Public Class frmMatch
    Inherits Form

    ''' <summary>Distance minimale (en fraction de la taille de dé étalonnée) entre le centre de la fenêtre de recherche et le centre lu en 1 point pour déclencher une lecture élargie défensive.</summary>
    Private Const SeuilExcentrageUnPoint As Double = 0.28
    ''' <summary>Facteur d'élargissement de la fenêtre de recherche utilisé pour la lecture défensive élargie en 1 point.</summary>
    Private Const FacteurFenetreLargeUnPoint As Double = 1.1
    Private ReadOnly _dicePipAnalyzer As DicePipAnalyzer

    ''' <summary>
    ''' Évalue chaque dé localisé et en lit la valeur, avec relectures depuis des centres décalés
    ''' </summary>
    Private Function EvaluerCandidatsDes(
        src As Mat,
        localisations As IReadOnlyList(Of DiceDetectionResult)
    ) As List(Of DiceCandidateEvaluation)

        Dim Résultats As New List(Of DiceCandidateEvaluation)()

        ' Missing or empty input gives an empty list rather than an error.
        If src Is Nothing OrElse src.Empty() OrElse localisations Is Nothing OrElse localisations.Count = 0 Then
            Return Résultats
        End If

        Dim dimensions As New List(Of Double) From {
            _warpCalibration.Dice1AverageWidth, _warpCalibration.Dice1AverageHeight, _warpCalibration.Dice2AverageWidth, _warpCalibration.Dice2AverageHeight
        }
        Dim Sαétalonnée As Double = TailleDeEtalonnee()
        ' Without calibration, 0.6 × SlotHeight is used as the die size for the surface check.
        Dim tailleRéférence As Double = If(Sαétalonnée > 0, Sαétalonnée, 0.6 * _warpCalibration.SlotHeight)
        ' A nullable value is used so that the analyzer receives Nothing when no calibrated size
        ' exists.
        Dim diameterMm As Double? = If(Sαétalonnée > 0, New Double?(Sαétalonnée), Nothing)

        For i As Integer = 0 To localisations.Count - 1
            Dim localisation As DiceDetectionResult = localisations(i)

            Try
                Dim Analyse As DicePipAnalysis = _dicePipAnalyzer.Analyze(
                        src,
                        localisation.Bounds,
                        localisation.Center,
                        _warpCalibration.SlotHeight,
                        ,
                        localisation.Center,
                        diameterMm
                    )

                ' The first-reading values are taken before any re-read can replace Analyse, so
                ' the result always reports the first reading's peak and position, even when a
                ' later reading is kept.
                Dim picPremiereLecture As Double = PicPointFortEcarte(Analyse)
                Dim positionPremiereLecture As Point2f? = PositionPointFortEcarte(Analyse)

                ''' Quand la lecture est valide, l'analyseur a pu recentrer le dé sur le candidat retenu.
                ''' On relance alors l'analyse depuis ce nouveau centre et on garde la meilleure des deux
                ''' lectures en cas d'incohérence.
                If Analyse.IsValid Then
                    Dim nouveauPoint As New Point(
                        CInt(Analyse.Center.X),
                        CInt(Analyse.Center.Y)
                        )
                    ' Re-running only when the rounded centre moved avoids repeating an identical
                    ' analysis.
                    If Not nouveauPoint.X = localisation.Center.X OrElse Not nouveauPoint.Y = localisation.Center.Y Then
                        '' Relance depuis le nouveauPoint et prise de la meilleure des deux
                        '' quand il y a incohérence
                        Dim nouvelleAnalyse As DicePipAnalysis = _dicePipAnalyzer.Analyze(src, localisation.Bounds, nouveauPoint, _warpCalibration.SlotHeight,, localisation.Center, diameterMm)

                        ' Together with the validity check below, the re-read replaces the first
                        ' one only if it is valid and it finds more pips, the first reading left
                        ' out no strong point, or the re-read keeps that point.
                        If Not nouvelleAnalyse.IsValid OrElse nouvelleAnalyse.PipCount > Analyse.PipCount OrElse
                                Not positionPremiereLecture.HasValue OrElse
                                PointRetenuParLecture(nouvelleAnalyse, positionPremiereLecture.Value) Then

                            If nouvelleAnalyse.IsValid Then
                                Analyse = GarderMarqueUnReluCommeDeux(
                                nouvelleAnalyse, Analyse)
                            End If

                        End If
                    End If
                End If

                ''' Si la première lecture n'est pas fiable alors que plusieurs candidats crédibles existent,
                ''' on relance depuis leur centroïde.
                If Not Analyse.IsReliable AndAlso Analyse.CredibleCandidateCount >= 2 Then
                    'Relance depuis le centroïde des candidats crédibles
                    '(au lieu du seul pic le plus fort)
                    Dim autreCentre As New Point(
                        CInt(Analyse.CredibleCandidateCentroid.X),
                        CInt(Analyse.CredibleCandidateCentroid.Y)
                            )

                    ' The re-read is skipped when the rounded centroid equals the detected centre,
                    ' since it would repeat the same search.
                    If Not autreCentre.X = localisation.Center.X OrElse Not autreCentre.Y = localisation.Center.Y Then
                        ' Here the centroid is both the search centre and the reference centre,
                        ' unlike the first re-read, which keeps the detected centre as reference.
                        Dim decentre As DicePipAnalysis = _dicePipAnalyzer.Analyze(src, localisation.Bounds, autreCentre, _warpCalibration.SlotHeight,, autreCentre, diameterMm)
                        If decentre.IsValid AndAlso decentre.IsReliable Then Analyse = GarderMarqueUnReluCommeDeux(
                        decentre,
                        Analyse
                        )
                    End If
                End If

                ''' Si un candidat presque aussi fort que le plus fort n'a pas été retenu comme point,
                ''' on relance depuis le centroïde de tous les candidats.
                If Analyse.CandidatePoints IsNot Nothing AndAlso
                     Analyse.CandidatePeakValues IsNot Nothing AndAlso
                     Analyse.CandidatePoints.Count >= 2 AndAlso
                     Analyse.CandidatePoints.Count = Analyse.CandidatePeakValues.Count Then

                    Dim maxPeak As Double = Analyse.CandidatePeakValues.Max()

                    ' Recherche de candidats suffisamment forts qui ne sont pas déjà retenus comme points forts
                    Dim hasStrongOutside As Boolean = False
                    Dim maxOutsideRatio As Double = 0.0

                    ' This guard prevents dividing by a zero maximum when computing the ratios
                    ' below.
                    If maxPeak > 0 Then
                        For v As Integer = 0 To Analyse.CandidatePoints.Count - 1
                            Dim cdg As Point2f = Analyse.CandidatePoints(v)
                            ' For example, peaks of 0.9 and 1.0 give 0.9 ≥ 0.85, so the weaker
                            ' candidate counts as strong.
                            Dim peakRatio As Double = Analyse.CandidatePeakValues(v) / maxPeak

                            ' A candidate within 2 px of a retained point counts as already read.
                            Dim ptFort As Boolean = (Analyse.Points IsNot Nothing AndAlso Analyse.Points.Any(Function(x) x.DistanceTo(cdg) < 2.0))
                            If peakRatio >= 0.85 AndAlso Not ptFort Then
                                hasStrongOutside = True
                                maxOutsideRatio = Math.Max(maxOutsideRatio, peakRatio)
                            End If
                        Next
                    End If

                    ' The centroid here uses all candidates, not only the credible ones.
                    If hasStrongOutside Then
                        ' Si un candidat fort se trouve EN DEHORS des points forts retenus, on relance !
                        Dim conservatorCentroid As New Point(
                            CInt(Analyse.CandidatePoints.Average(Function(pt) pt.X)),
                            CInt(Analyse.CandidatePoints.Average(Function(pt) pt.Y))
                        )

                        Dim conservatorAnalysis As DicePipAnalysis = _dicePipAnalyzer.Analyze(
                            src,
                            localisation.Bounds,
                            conservatorCentroid,
                            _warpCalibration.SlotHeight,
                            ,
                            conservatorCentroid,
                            diameterMm
                        )

                        ' Si relance valide, et nb de points forts supérieur à l'analyse initiale, alors...
                        If conservatorAnalysis.IsValid AndAlso
                           conservatorAnalysis.IsReliable AndAlso
                           conservatorAnalysis.PipCount > Analyse.PipCount Then

                            ' On garde l'analyse conservatrice !
                            Analyse = GarderMarqueUnReluCommeDeux(
                                conservatorAnalysis,
                                Analyse
                            )
                        End If
                    End If
                End If

                ''' Défensive : 1 point validé, mais centre lu éloigné du centre de la fenêtre de recherche.
                ''' On relance avec une fenêtre élargie et on garde la lecture élargie si elle trouve plus d'un point.
                If Analyse.IsValid AndAlso Analyse.PipCount = 1 Then

                    ' This uses the same fallback as tailleRéférence: 0.6 × SlotHeight when no
                    ' calibrated size exists.
                    Dim dimensionLocale As Double = If(diameterMm.HasValue, diameterMm.Value, _warpCalibration.SlotHeight * 0.6)
                    Dim dx As Double = Analyse.Center.X - localisation.Center.X
                    Dim dy As Double = Analyse.Center.Y - localisation.Center.Y


                    '' excentrage du centre lu par rapport au centre de la fenêtre
                    Dim eccentrage As Double = Math.Sqrt(dx * dx + dy * dy)

                    ' Example: with a size of 40, the threshold is 0.28 × 40 = 11.2 px, and the
                    ' widened half-window is CInt(40 × 1.1) = 44.
                    If dimensionLocale > 0 AndAlso eccentrage > SeuilExcentrageUnPoint * dimensionLocale Then

                        '' on agrandit la fenêtre de recherche, on relance
                        Dim halfLarge As Integer = CInt(dimensionLocale * FacteurFenetreLargeUnPoint)
                        Dim analyseLarge As DicePipAnalysis = _dicePipAnalyzer.Analyze(src, localisation.Bounds, localisation.Center, _warpCalibration.SlotHeight, , localisation.Center, diameterMm, halfLarge)
                        ' A wider window that still reads a single pip is discarded, so a one
                        ' stays as first read.
                        If analyseLarge.IsValid AndAlso analyseLarge.IsReliable AndAlso analyseLarge.PipCount > 1 Then
                            Analyse = GarderMarqueUnReluCommeDeux(analyseLarge, Analyse)
                        End If
                    End If
                End If

                ''' Défensive : il y a plus de candidats (3 à 6) que de points forts validés.
                ''' On relance depuis le centroïde des candidats, s'il diffère du centre lu.
                If Analyse IsNot Nothing AndAlso
                   Analyse.IsValid AndAlso
                   Analyse.CandidatePoints IsNot Nothing AndAlso
                   Analyse.CandidatePoints.Count > Analyse.PipCount AndAlso
                   Analyse.CandidatePoints.Count >= 3 AndAlso
                   Analyse.CandidatePoints.Count <= 6 Then
                    Dim conservatorCentroid As New Point(
                                CInt(Analyse.CandidatePoints.Average(Function(pt) pt.X)),
                                CInt(Analyse.CandidatePoints.Average(Function(pt) pt.Y))
                            )
                    Dim centreLu As New Point(
                                CInt(Analyse.Center.X),
                                CInt(Analyse.Center.Y)
                            )

                    ' There is nothing to gain when the centroid rounds to the centre already
                    ' read.
                    If Not conservatorCentroid.X = centreLu.X OrElse Not conservatorCentroid.Y = centreLu.Y Then
                        ''' On lance une seconde analyse depuis ce centroïde
                        Dim conservatorAnalysis As DicePipAnalysis = _dicePipAnalyzer.Analyze(src, localisation.Bounds, conservatorCentroid, _warpCalibration.SlotHeight,, conservatorCentroid, diameterMm)
                        ''' La relance n'est retenue que si le nombre de candidats confirme le nombre de points
                        ''' (ou 7 candidats pour 6 points, ou 6 points confirmés par deux polarités)
                        Dim confirmeParKmeans As Boolean
                        If conservatorAnalysis IsNot Nothing AndAlso conservatorAnalysis.CandidatePoints IsNot Nothing Then
                            'Le nombre de candidats = PipCount
                            confirmeParKmeans = If(conservatorAnalysis.CandidatePoints.Count = conservatorAnalysis.PipCount, True, False)
                            ' Seven candidates for six pips also counts as confirmed. Otherwise a
                            ' six can still be confirmed by two polarities, and any other mismatch
                            ' is rejected.
                            If confirmeParKmeans = False AndAlso conservatorAnalysis.PipCount = 6 AndAlso conservatorAnalysis.CandidatePoints.Count = 7 Then
                                confirmeParKmeans = True
                            ElseIf confirmeParKmeans = False Then
                                'confirmation d'un 6 par deux polarités
                                confirmeParKmeans = If(conservatorAnalysis.PipCount = 6, conservatorAnalysis.ConfirmeParDeuxPolarites, False)
                            End If
                        Else
                            confirmeParKmeans = False
                        End If

                        ' The new count must rise and stay at most 6, the highest valid die face.
                        If conservatorAnalysis IsNot Nothing AndAlso conservatorAnalysis.IsValid AndAlso conservatorAnalysis.IsReliable AndAlso confirmeParKmeans AndAlso conservatorAnalysis.PipCount > Analyse.PipCount AndAlso conservatorAnalysis.PipCount <= 6 Then
                            ' A stricter peak balance is required here: every kept pip must reach
                            ' 0.75 of the strongest. An exact six-of-six reading only needs 0.7.
                            If (conservatorAnalysis.MinPeakRatio >= 0.75 OrElse (conservatorAnalysis.PipCount = 6 AndAlso conservatorAnalysis.CandidatePoints.Count = 6 AndAlso conservatorAnalysis.MinPeakRatio >= 0.7)) Then
                                Analyse = GarderMarqueUnReluCommeDeux(conservatorAnalysis, Analyse)
                            End If
                        End If
                    End If
                End If

                ' A non-empty string from the surface check means the centre lies outside the
                ' playing surface. The die is then marked invalid and unreliable but is still
                ' added to the results.
                If Analyse IsNot Nothing AndAlso Analyse.IsValid AndAlso
                       Not CentreDeHorsSurfaceDeJeu(Analyse.Center.X, Analyse.Center.Y,
                                               tailleRéférence) = "" Then
                    Analyse.IsValid = False
                    Analyse.IsReliable = False
                End If
                ' A die whose analysis throws is left out of the results entirely. The rank still
                ' comes from its position in localisations, so ranks can skip a number but always
                ' match the detection order.
                Résultats.Add(New DiceCandidateEvaluation With {
                                      .Candidate = localisation,
                                      .GeographicRank = i + 1,
                              .Analysis = Analyse,
                              .PicPointFortEcartePremiereLecture = picPremiereLecture,
                              .PointFortEcartePremiereLecture = positionPremiereLecture
                })

            Catch ex As Exception
            End Try
        Next

        Return Résultats

    End Function

End Class
