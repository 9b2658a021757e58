' Reads the two dice of a move from a warped board image and corrects the chosen pair when a
' reading looks unreliable. LireDesCoupAvecFallback drives the flow: it loads the saved warp or
' warps the photo, detects and reads candidates, then runs a fixed sequence of rereads and
' corrections on the selections list. The correction routines edit that list in place, swapping
' entries for better candidates taken from the full evaluation list. RemplacerUnDouteuxParDeLu
' handles doubtful « 1 » readings, and RemplacerDeSurCaseOccupee handles dice whose reading falls
' on an occupied or possible arrival slot; both rank replacements by MaxResponse and share slot
' geometry helpers that stack slot rectangles inside each zone's bounding box. Shared state
' includes _analysesUnsDouteux, _desDouteuxDerniereCapture, _alternativesDesDerniereCapture and
' the refused-replacement list, so the call order in LireDesCoupAvecFallback matters.
Option Strict On

Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows.Forms
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' Filled anew by each RemplacerUnDouteuxParDeLu call. Each entry holds the doubtful reading
    ''' centre, the rejected replacement's reading centre and the replacement's pip count, for each
    ''' « 1 » kept because its weaker replacement failed RemplacantNetEnPleineSurface. The tuple
    ''' shape matches the first parameter of AppliquerUnSurDameVue.
    ''' </summary>
    Private _remplacantsRefusesDerniereCapture As List(Of (CentreDouteux As Point2d, CentreRemplacant As Point2d, ValeurLue As Integer))

    ''' <summary>
    ''' Applies earlier-refused replacements for doubtful « 1 » readings that turn out to lie on a
    ''' checker seen on the move photo. Each applied value is appended to desConnusMoteur,
    ''' unsDouteuxMoteur is decremented, and a French line is logged per decision into lignes; the
    ''' result is the number applied. Example: desConnusMoteur {4}, unsDouteuxMoteur 1 and one
    ''' matching refusal with ValeurLue 5 whose replacement is off any checker give {4, 5}, 0 and a
    ''' result of 1.
    ''' </summary>
    Private Function AppliquerUnSurDameVue(
            remplacantsRefusesDeLaLecture As List(Of (CentreDouteux As Point2d, CentreRemplacant As Point2d, ValeurLue As Integer)),
            centresUnsDouteuxDeLaLecture As List(Of Point2d),
            zonesCamera As List(Of CheckerDetector.ZoneDetectionResult),
            ByRef desConnusMoteur As List(Of Integer),
            ByRef unsDouteuxMoteur As Integer,
            lignes As List(Of String)) As Integer

        Dim nombreApplique As Integer = 0

        ' Null inputs become empty lists so the loops below need no further checks; an empty
        ' refusal list simply yields 0.
        If remplacantsRefusesDeLaLecture Is Nothing Then
            remplacantsRefusesDeLaLecture = New List(Of (CentreDouteux As Point2d, CentreRemplacant As Point2d, ValeurLue As Integer))()
        End If
        If centresUnsDouteuxDeLaLecture Is Nothing Then
            centresUnsDouteuxDeLaLecture = New List(Of Point2d)()
        End If

        If remplacantsRefusesDeLaLecture.Count > 0 Then

            For Each refuse In remplacantsRefusesDeLaLecture

                ' Recounted on every pass because each application lengthens desConnusMoteur; only
                ' values 1 to 6 count as known dice.
                Dim nbDesConnus As Integer = If(desConnusMoteur IsNot Nothing,
                                        desConnusMoteur.Where(Function(v) v >= 1 AndAlso v <= 6).Count(), 0)

                ' Stops once the engine has no doubtful « 1 » left or already knows two valid
                ' dice, so refusals are applied only while the pair is incomplete.
                If unsDouteuxMoteur <= 0 Then Exit For
                If nbDesConnus >= 2 Then Exit For

                Dim centreDouteux As Point2d = refuse.CentreDouteux

                ' Only refusals whose doubtful centre has exactly the same X and Y as one of this
                ' reading's doubtful « 1 » centres are considered.
                If centresUnsDouteuxDeLaLecture.Any(
                       Function(dejaApplique) dejaApplique.X = centreDouteux.X AndAlso dejaApplique.Y = centreDouteux.Y) Then

                    ' An empty string from DameVueSurPhotoSous is treated as no checker under the
                    ' point, and the refusal is then left unused.
                    Dim vueSurPhoto As String = DameVueSurPhotoSous(centreDouteux, zonesCamera)
                    If vueSurPhoto = "" Then Continue For

                    ' If the replacement also sits on a seen checker, swapping gains nothing, so
                    ' the refusal is only logged.
                    Dim vueSurPhotoDuRemplacant As String = DameVueSurPhotoSous(refuse.CentreRemplacant, zonesCamera)
                    If vueSurPhotoDuRemplacant <> "" Then

                        lignes.Add($"« 1 » douteux ({centreDouteux.X:F0};{centreDouteux.Y:F0}) sur une dame vue ({vueSurPhoto}), mais le remplaçant " &
                            $"({refuse.CentreRemplacant.X:F0};{refuse.CentreRemplacant.Y:F0}) aussi ({vueSurPhotoDuRemplacant}) : rien ne change.")
                        Continue For

                    End If

                    ' Builds a new list from the old values (or from none) plus ValeurLue and
                    ' assigns it to the ByRef argument, so the caller's variable receives the
                    ' extended list.
                    desConnusMoteur = New List(Of Integer)(If(desConnusMoteur, New List(Of Integer)())) From {refuse.ValeurLue}
                    unsDouteuxMoteur -= 1
                    nombreApplique += 1

                    Dim ligne As String =
                            $"« 1 » douteux ({centreDouteux.X:F0};{centreDouteux.Y:F0}) sur une dame vue sur la photo du coup ({vueSurPhoto}) — un dé n'est " &
                            $"jamais posé sur une dame, c'est un reflet : remplacé par le dé lu {refuse.ValeurLue} " &
                            $"({refuse.CentreRemplacant.X:F0};{refuse.CentreRemplacant.Y:F0}), refusé plus tôt pour sa netteté."

                    lignes.Add(ligne)

                End If

            Next

        End If

        AppliquerUnSurDameVue = nombreApplique

    End Function

    ''' <summary>
    ''' Decides whether a replacement weaker than the doubtful die may still be accepted. It must be
    ''' valid and reliable, read 3 to 6 pips, have MinPeakRatio at least 0.85 and MaxResponse at
    ''' least 0.75 times the doubtful's, and sit more than 0.4 slot heights from the nearest slot
    ''' centre. detail receives the failing test or the full passing summary for logs; early returns
    ''' on missing data or an unreliable reading leave it empty.
    ''' </summary>
    Private Function RemplacantNetEnPleineSurface(remplacant As DiceCandidateEvaluation, douteux As DiceCandidateEvaluation, ByRef detail As String) As Boolean
        detail = ""

        If remplacant Is Nothing OrElse douteux Is Nothing Then Return False
        Dim analyseRemplacant As DicePipAnalysis = remplacant.Analysis
        Dim analyseDouteux As DicePipAnalysis = douteux.Analysis
        If analyseRemplacant Is Nothing OrElse analyseDouteux Is Nothing OrElse _warpCalibration Is Nothing Then Return False

        If Not analyseRemplacant.IsValid OrElse Not analyseRemplacant.IsReliable Then Return False
        If analyseRemplacant.PipCount < 3 OrElse analyseRemplacant.PipCount > 6 Then
            detail = $"lu {analyseRemplacant.PipCount} (< {3} points)"
            Return False
        End If
        If analyseRemplacant.MinPeakRatio < 0.85 Then
            detail = $"ratio pic faible {analyseRemplacant.MinPeakRatio:F2} < {0.85:F2}"
            Return False
        End If
        If analyseRemplacant.MaxResponse < 0.75 * analyseDouteux.MaxResponse Then
            detail = $"réponse {analyseRemplacant.MaxResponse:F2} < {0.75:F2} x {analyseDouteux.MaxResponse:F2}"
            Return False
        End If

        ' CInt rounds SlotHeight to the nearest integer, and a zero or negative result refuses.
        ' Example: a slot height of 50 gives a 20 px threshold, so a replacement 18 px from a slot
        ' centre is refused as not in full surface.
        Dim hauteurSlotPx As Integer = CInt(_warpCalibration.SlotHeight)
        If hauteurSlotPx <= 0 Then Return False
        Dim seuilDistance As Double = 0.4 * hauteurSlotPx
        Dim distance As Double = DistanceAuCentreDeSlotLePlusProche(CentreLecture(remplacant), hauteurSlotPx)

        If distance <= seuilDistance Then
            detail = $"à {distance:F0} px du centre de slot le plus proche (<= {seuilDistance:F0}) : pas en pleine surface"
            Return False
        End If

        detail = $"lu {analyseRemplacant.PipCount}, fiable, ratio pic faible {analyseRemplacant.MinPeakRatio:F2} >= {0.85:F2}, " &
             $"réponse {analyseRemplacant.MaxResponse:F2} >= {0.75:F2} x {analyseDouteux.MaxResponse:F2}, " &
             $"pleine surface ({distance:F0} px du centre de slot le plus proche > {seuilDistance:F0})"

        Return True

    End Function

    ''' <summary>
    ''' Finds the expected checker slot that a square of half-side demiCote centred on point
    ''' overlaps most. It returns zone 0, level 0 and overlap 0 when nothing overlaps or data is
    ''' missing. For each zone, the bounding box of its four corners gives the horizontal band;
    ''' slots stack from the top for zones above 12 and from the bottom for zones 1 to 12. The
    ''' overlap measure is the smaller of the horizontal and vertical overlaps, and only a strictly
    ''' larger one replaces the best, so ties keep the first found.
    ''' </summary>
    Private Function CaseOccupeeSousDe(point As Point2d, demiCote As Double) As (NumeroZone As Integer, Etage As Integer, Recouvrement As Double)
        Dim meilleurNumeroZone As Integer = 0
        Dim meilleurEtage As Integer = 0
        Dim meilleurRecouvrement As Double = 0.0R

        If _damesAttenduesPourDes Is Nothing OrElse demiCote <= 0.0R OrElse _warpCalibration Is Nothing Then
            Return (meilleurNumeroZone, meilleurEtage, meilleurRecouvrement)
        End If

        For numeroZone As Integer = 1 To 24

            ' Uses the larger expected count of the two camps, capped at 5 stacked slots; zones
            ' with no expected checker are skipped.
            Dim damesZoneTest As Integer = Math.Min(5, Math.Max(_damesAttenduesPourDes(numeroZone, 1), _damesAttenduesPourDes(numeroZone, 2)))
            If damesZoneTest <= 0 Then Continue For

            Dim zonePhoto As WarpRectangle = GetDetectionZone(numeroZone)

            Dim xMinZone As Double = Math.Min(Math.Min(zonePhoto.P1.X, zonePhoto.P2.X), Math.Min(zonePhoto.P3.X, zonePhoto.P4.X))
            Dim xMaxZone As Double = Math.Max(Math.Max(zonePhoto.P1.X, zonePhoto.P2.X), Math.Max(zonePhoto.P3.X, zonePhoto.P4.X))
            Dim yMinZone As Double = Math.Min(Math.Min(zonePhoto.P1.Y, zonePhoto.P2.Y), Math.Min(zonePhoto.P3.Y, zonePhoto.P4.Y))
            Dim yMaxZone As Double = Math.Max(Math.Max(zonePhoto.P1.Y, zonePhoto.P2.Y), Math.Max(zonePhoto.P3.Y, zonePhoto.P4.Y))

            ' Horizontal overlap between [X - demiCote, X + demiCote] and the zone box; a
            ' non-positive value means the square misses the zone.
            Dim largeurSousCarre As Double = Math.Min(point.X + demiCote, xMaxZone) - Math.Max(point.X - demiCote, xMinZone)
            If largeurSousCarre <= 0.0R Then Continue For

            Dim hauteurSlotZone As Double = _warpCalibration.HauteurSlotZone(numeroZone)
            If hauteurSlotZone <= 0.0R Then Continue For

            ' Example for a zone numbered 12 or less with yMax 400 and slot height 40: level 0
            ' spans 360 to 400 and level 1 spans 320 to 360. A point at Y 355 with demiCote 10
            ' covers 345 to 365, overlapping level 0 by 5 and level 1 by 15. With a horizontal
            ' overlap of 20 the measure is min(20, 15) = 15, and level 1 wins.
            For etageX As Integer = 0 To damesZoneTest - 1

                Dim yHautEtage As Double
                If numeroZone > 12 Then
                    yHautEtage = yMinZone + etageX * hauteurSlotZone
                Else
                    yHautEtage = yMaxZone - (etageX + 1) * hauteurSlotZone
                End If

                Dim hauteurSousCarre As Double =
                    Math.Min(point.Y + demiCote, yHautEtage + hauteurSlotZone) -
                    Math.Max(point.Y - demiCote, yHautEtage)

                If hauteurSousCarre <= 0.0R Then Continue For

                Dim recouvrement As Double = Math.Min(largeurSousCarre, hauteurSousCarre)

                If recouvrement > meilleurRecouvrement Then
                    meilleurNumeroZone = numeroZone
                    meilleurEtage = etageX
                    meilleurRecouvrement = recouvrement
                End If

            Next

        Next

        Return (meilleurNumeroZone, meilleurEtage, meilleurRecouvrement)

    End Function

    ''' <summary>
    ''' Remplace un dé lu « 1 » douteux par un autre dé lu de manière fiable par OpenCV.
    ''' </summary>
    ''' <param name="selections">
    ''' Les deux dés choisis pour la capture. Les dés présents dans cette liste peuvent être remplacés.
    ''' </param>
    ''' <param name="evaluations">
    ''' Les évaluations de tous les candidats accordés à la capture, y compris les dés non choisis.
    ''' </param>
    Private Sub RemplacerUnDouteuxParDeLu(selections As List(Of DiceCandidateEvaluation), evaluations As List(Of DiceCandidateEvaluation))

        ' Reset before any early return so the list describes only this capture.
        _remplacantsRefusesDerniereCapture = New List(Of (CentreDouteux As Point2d, CentreRemplacant As Point2d, ValeurLue As Integer))()

        ' Needs exactly two selections and at least one doubtful « 1 » analysis; otherwise nothing
        ' can be replaced.
        If selections Is Nothing OrElse selections.Count <> 2 _
                        OrElse evaluations Is Nothing _
                        OrElse _analysesUnsDouteux Is Nothing OrElse _analysesUnsDouteux.Count = 0 _
                        OrElse _warpCalibration Is Nothing Then
            Return
        End If

        Dim largeursEtalonnees As Double() = {
            _warpCalibration.Dice1AverageWidth,
            _warpCalibration.Dice1AverageHeight,
            _warpCalibration.Dice2AverageWidth,
            _warpCalibration.Dice2AverageHeight
        }

        ' A non-positive calibrated die size would make every distance test below meaningless, so
        ' the method stops.
        Dim taille As Double = TailleDeEtalonnee()
        If taille <= 0 Then
            Return
        End If

        Dim hauteurSlot As Integer = CInt(_warpCalibration.SlotHeight)

        ' For i = 1 the other die is selections(0), which may already be the replacement chosen
        ' for i = 0.
        For i As Integer = 0 To 1

            Dim selectionCourante As DiceCandidateEvaluation = selections(i)
            ' Only selections read as 1 whose analysis is still in _analysesUnsDouteux can be
            ' replaced.
            If selectionCourante Is Nothing _
                    OrElse selectionCourante.Analysis Is Nothing _
                    OrElse selectionCourante.Analysis.PipCount <> 1 _
                    OrElse Not _analysesUnsDouteux.Contains(selectionCourante.Analysis) Then

                Continue For

            End If
            Dim autreDe As DiceCandidateEvaluation = selections(1 - i)
            If autreDe Is Nothing OrElse autreDe.Candidate Is Nothing Then Continue For

            Dim centreAutreDe As OpenCvSharp.Point = autreDe.Candidate.Center

            Dim remplacant As DiceCandidateEvaluation = Nothing

            ' Scans every evaluated candidate except the two selected ones, keeping the one with
            ' the highest MaxResponse that passes all the filters below.
            For Each alternative As DiceCandidateEvaluation In evaluations

                If alternative Is Nothing OrElse alternative.Candidate Is Nothing OrElse alternative.Analysis Is Nothing Then Continue For
                If alternative Is selectionCourante OrElse alternative Is autreDe Then Continue For

                Dim analyseAlternative As DicePipAnalysis = alternative.Analysis
                ' A replacement must itself be a valid, reliable reading of 2 to 6 pips, so
                ' another « 1 » is never accepted here.
                If Not analyseAlternative.IsValid _
                        OrElse Not analyseAlternative.IsReliable _
                        OrElse analyseAlternative.PipCount < 2 _
                        OrElse analyseAlternative.PipCount > 6 Then

                    Continue For

                End If

                Dim centreAlternative As OpenCvSharp.Point = alternative.Candidate.Center
                Dim distanceAutreDe As Double = Math.Sqrt(
                                        Math.Pow(centreAlternative.X - centreAutreDe.X, 2) +
                                        Math.Pow(centreAlternative.Y - centreAutreDe.Y, 2))

                ' Rejects alternatives closer than 0.75 calibrated die sizes to the other die. The
                ' test is made first between candidate centres, then below from the alternative's
                ' reading centre to the other die's reading or candidate centre, so the same
                ' physical die is not picked twice.
                If distanceAutreDe < 0.75 * taille Then Continue For

                Dim centreLectureAlternative As Point2d = CentreLecture(alternative)
                Dim centreLectureAutreDe As Point2d = CentreLecture(autreDe)
                Dim distanceAutreDeALaLecture As Double = Math.Min(
                                         Math.Sqrt(Math.Pow(centreLectureAlternative.X - centreLectureAutreDe.X, 2) +
                                                   Math.Pow(centreLectureAlternative.Y - centreLectureAutreDe.Y, 2)),
                                         Math.Sqrt(Math.Pow(centreLectureAlternative.X - centreAutreDe.X, 2) +
                                                   Math.Pow(centreLectureAlternative.Y - centreAutreDe.Y, 2)))

                If distanceAutreDeALaLecture < 0.75 * taille Then Continue For
                ' Further filters: bright pips are required, and the candidate must not be in an
                ' unchanged zone, on a checker, or over an occupied slot. The slot test uses a
                ' square of half-side a quarter slot height and runs only when the slot height is
                ' positive.
                If Not analyseAlternative.BrightPips Then Continue For

                If CandidatEnZoneInchangee(alternative) Then Continue For
                If CandidatDeSurDame(alternative.Candidate) Then Continue For

                If hauteurSlot > 0 Then
                    Dim caseOccupeeSousAlt As (NumeroZone As Integer, Etage As Integer, Recouvrement As Double) =
                        CaseOccupeeSousDe(New OpenCvSharp.Point2d(centreAlternative.X, centreAlternative.Y), 0.25 * hauteurSlot)
                    If caseOccupeeSousAlt.NumeroZone > 0 Then Continue For
                End If

                ' Only a strictly higher MaxResponse displaces the current choice, so ties keep
                ' the earlier candidate.
                If remplacant Is Nothing OrElse analyseAlternative.MaxResponse > remplacant.Analysis.MaxResponse Then
                    remplacant = alternative
                End If

            Next

            If remplacant Is Nothing Then Continue For

            ' The doubtful die's own slot test uses a half-side of 0.5 px, which in effect asks
            ' whether its reading centre lies inside an occupied slot.
            Dim caseOccupeeSousDouteux As (NumeroZone As Integer, Etage As Integer, Recouvrement As Double) = CaseOccupeeSousDe(CentreLecture(selectionCourante), 0.5)

            ' Let ratio be the replacement's MaxResponse over the doubtful's. A ratio of at least
            ' 0.9 replaces directly. Below 0.9, the swap is direct when the doubtful sits on an
            ' occupied slot, and otherwise happens only if RemplacantNetEnPleineSurface accepts
            ' it. Example: responses 1.0 and 0.8 with the doubtful off any slot go through that
            ' test, and a failure records the pair and keeps the « 1 ».
            If caseOccupeeSousDouteux.NumeroZone <= 0 OrElse
                    Not (remplacant.Analysis.MaxResponse < 0.9 * selectionCourante.Analysis.MaxResponse) Then

                If remplacant.Analysis.MaxResponse < 0.9 * selectionCourante.Analysis.MaxResponse Then
                    Dim detailRemplacant As String = ""
                    If Not RemplacantNetEnPleineSurface(remplacant, selectionCourante, detailRemplacant) Then

                        _remplacantsRefusesDerniereCapture.Add((CentreLecture(selectionCourante), CentreLecture(remplacant), remplacant.Analysis.PipCount))

                        Continue For

                    End If
                End If

            End If

            ' Removing the analysis from the doubtful set marks the « 1 » as resolved; selections
            ' is modified in place, so the caller sees the replacement.
            _analysesUnsDouteux.Remove(selectionCourante.Analysis)
            selections(i) = remplacant

        Next

    End Sub

    ''' <summary>
    ''' Donne le centre, sur la photo, de la case de la zone <paramref name="numeroZone"/> à l'étage <paramref name="etage"/>,
    ''' ou <c>Nothing</c>.
    ''' </summary>
    Private Function CentreDeCaseZone(numeroZone As Integer, etage As Integer) As Point2d?
        ' Zones run from 1 to 24 and levels from 0; anything else, missing calibration or a
        ' non-positive slot height gives Nothing.
        If _warpCalibration Is Nothing OrElse numeroZone < 1 OrElse numeroZone > 24 OrElse etage < 0 Then
            Return Nothing
        End If

        Dim zonePhoto As WarpRectangle = GetDetectionZone(numeroZone)

        Dim hauteurSlotZone As Double = _warpCalibration.HauteurSlotZone(numeroZone)
        If hauteurSlotZone <= 0.0R Then
            Return Nothing
        End If

        Dim xMinZone As Double = Math.Min(Math.Min(zonePhoto.P1.X, zonePhoto.P2.X), Math.Min(zonePhoto.P3.X, zonePhoto.P4.X))
        Dim xMaxZone As Double = Math.Max(Math.Max(zonePhoto.P1.X, zonePhoto.P2.X), Math.Max(zonePhoto.P3.X, zonePhoto.P4.X))
        Dim yMinZone As Double = Math.Min(Math.Min(zonePhoto.P1.Y, zonePhoto.P2.Y), Math.Min(zonePhoto.P3.Y, zonePhoto.P4.Y))
        Dim yMaxZone As Double = Math.Max(Math.Max(zonePhoto.P1.Y, zonePhoto.P2.Y), Math.Max(zonePhoto.P3.Y, zonePhoto.P4.Y))

        ' Example for zone 20 with yMin 100 and slot height 40: level 0 is centred at Y 120 and
        ' level 2 at Y 200. For zone 5 with yMax 400, level 0 is at Y 380. X is the middle of the
        ' zone's bounding box.
        Dim y As Double
        If numeroZone > 12 Then
            y = yMinZone + (etage + 0.5R) * hauteurSlotZone
        Else
            y = yMaxZone - (etage + 0.5R) * hauteurSlotZone
        End If

        Return New Point2d((xMinZone + xMaxZone) / 2.0R, y)
    End Function

    ''' <summary>
    ''' Distance minimale entre <paramref name="point"/> et le centre d'un slot possible.
    ''' Une case compte autant de slots (au plus 5) que le plus grand des nombres de dames attendues
    ''' des deux camps et de dames maximum du camp au trait.
    ''' Sans ces données, renvoie la distance au centre de slot le plus proche.
    ''' S'il n'y a pas de slot possible, renvoie <see cref="Double.MaxValue"/>.
    ''' </summary>
    Private Function DistanceAuCentreDeSlotPossibleLePlusProche(point As Point2d, slotHeight As Integer) As Double
        ' Falls back to the plain nearest-slot distance when expected counts, maximum counts,
        ' calibration or a camp number of 1 or 2 is missing.
        If _damesAttenduesPourDes Is Nothing OrElse _damesMaximumPourDes Is Nothing OrElse
               _warpCalibration Is Nothing OrElse (_campAuTraitPourDes <> 1 AndAlso _campAuTraitPourDes <> 2) Then

            Return DistanceAuCentreDeSlotLePlusProche(point, slotHeight)
        End If

        Dim campAuTrait As Integer = _campAuTraitPourDes
        ' With camps numbered 1 and 2, 3 - campAuTrait gives the other camp.
        Dim campAdverse As Integer = 3 - campAuTrait
        Dim distanceMinimale As Double = Double.MaxValue

        For numeroZone As Integer = 1 To 24

            ' A slot counts as possible if either camp is expected to have a checker there or the
            ' moving camp may reach that height. For example, expected counts of 0 and 2 with a
            ' maximum of 3 give 3 slots, levels 0 to 2.
            Dim damesZone As Integer = Math.Max(_damesAttenduesPourDes(numeroZone, campAdverse),
                                                Math.Max(_damesAttenduesPourDes(numeroZone, campAuTrait),
                                                _damesMaximumPourDes(numeroZone, campAuTrait)))

            damesZone = Math.Min(5, damesZone)
            If damesZone <= 0 Then Continue For

            Dim zonePhoto As WarpRectangle = GetDetectionZone(numeroZone)

            Dim xMinZone As Double = Math.Min(Math.Min(zonePhoto.P1.X, zonePhoto.P2.X), Math.Min(zonePhoto.P3.X, zonePhoto.P4.X))
            Dim xMaxZone As Double = Math.Max(Math.Max(zonePhoto.P1.X, zonePhoto.P2.X), Math.Max(zonePhoto.P3.X, zonePhoto.P4.X))
            Dim yMinZone As Double = Math.Min(Math.Min(zonePhoto.P1.Y, zonePhoto.P2.Y), Math.Min(zonePhoto.P3.Y, zonePhoto.P4.Y))
            Dim yMaxZone As Double = Math.Max(Math.Max(zonePhoto.P1.Y, zonePhoto.P2.Y), Math.Max(zonePhoto.P3.Y, zonePhoto.P4.Y))

            Dim xCentreZone As Double = (xMinZone + xMaxZone) / 2.0R
            Dim hauteurSlotZone As Double = _warpCalibration.HauteurSlotZone(numeroZone)

            For etageX As Integer = 0 To damesZone - 1

                Dim yCentreSlot As Double
                If numeroZone > 12 Then
                    yCentreSlot = yMinZone + (etageX + 0.5R) * hauteurSlotZone
                Else
                    yCentreSlot = yMaxZone - (etageX + 0.5R) * hauteurSlotZone
                End If

                Dim dx As Double = point.X - xCentreZone
                Dim dy As Double = point.Y - yCentreSlot

                ' Distance is measured to the zone's horizontal middle and each slot's vertical
                ' centre; Double.MaxValue survives only if no zone has a slot.
                distanceMinimale = Math.Min(distanceMinimale, Math.Sqrt(dx * dx + dy * dy))

            Next

        Next

        Return distanceMinimale
    End Function

    ''' <summary>
    ''' Retourne la case d'arrivée possible sous <paramref name="point"/> : le slot qui prolongerait une pile
    ''' de 1 à 4 dames du camp au trait, sans dame adverse, sur une case qui peut encore recevoir une dame.
    ''' Avec <paramref name="testCentreSurDame"/>, le point doit en outre être proche du centre de ce slot.
    ''' </summary>
    Private Function CaseArriveePossibleSousDe(point As Point2d, demiCote As Double,
                                          Optional testCentreSurDame As Boolean = True) As (NumeroZone As Integer, Etage As Integer, Recouvrement As Double)
        Dim meilleurNumeroZone As Integer = 0
        Dim meilleurEtage As Integer = 0
        Dim meilleurRecouvrement As Double = 0.0R

        ' Returns zone 0 when data, calibration or a valid camp number is missing.
        If _damesAttenduesPourDes Is Nothing OrElse demiCote <= 0.0R OrElse
               _warpCalibration Is Nothing OrElse (_campAuTraitPourDes <> 1 AndAlso _campAuTraitPourDes <> 2) Then
            Return (meilleurNumeroZone, meilleurEtage, meilleurRecouvrement)
        End If

        Dim campAuTrait As Integer = _campAuTraitPourDes
        Dim campAdverse As Integer = 3 - campAuTrait

        For numeroZone As Integer = 1 To 24

            ' Only zones holding 1 to 4 checkers of the moving camp and none of the opponent
            ' qualify. When maximum counts are known, the zone must also be able to hold one more.
            Dim damesAppelantCoup5 As Integer = _damesAttenduesPourDes(numeroZone, campAuTrait)
            If damesAppelantCoup5 < 1 OrElse damesAppelantCoup5 >= 5 Then Continue For
            If _damesAttenduesPourDes(numeroZone, campAdverse) > 0 Then Continue For
            If _damesMaximumPourDes IsNot Nothing AndAlso _damesMaximumPourDes(numeroZone, campAuTrait) <= damesAppelantCoup5 Then Continue For

            Dim zonePhoto As WarpRectangle = GetDetectionZone(numeroZone)

            Dim xMinZone As Double = Math.Min(Math.Min(zonePhoto.P1.X, zonePhoto.P2.X), Math.Min(zonePhoto.P3.X, zonePhoto.P4.X))
            Dim xMaxZone As Double = Math.Max(Math.Max(zonePhoto.P1.X, zonePhoto.P2.X), Math.Max(zonePhoto.P3.X, zonePhoto.P4.X))
            Dim yMinZone As Double = Math.Min(Math.Min(zonePhoto.P1.Y, zonePhoto.P2.Y), Math.Min(zonePhoto.P3.Y, zonePhoto.P4.Y))
            Dim yMaxZone As Double = Math.Max(Math.Max(zonePhoto.P1.Y, zonePhoto.P2.Y), Math.Max(zonePhoto.P3.Y, zonePhoto.P4.Y))

            Dim largeurSousCarre As Double = Math.Min(point.X + demiCote, xMaxZone) - Math.Max(point.X - demiCote, xMinZone)
            If largeurSousCarre <= 0.0R Then Continue For

            Dim hauteurSlotZone As Double = _warpCalibration.HauteurSlotZone(numeroZone)
            If hauteurSlotZone <= 0.0R Then Continue For

            ' The arrival slot is the next one on the stack: with 2 checkers present it is level
            ' 2, the third slot.
            Dim etageArrivee As Integer = damesAppelantCoup5

            Dim yHautEtage As Double
            If numeroZone > 12 Then
                yHautEtage = yMinZone + etageArrivee * hauteurSlotZone
            Else
                yHautEtage = yMaxZone - (etageArrivee + 1) * hauteurSlotZone
            End If

            Dim hauteurSousCarre As Double =
                Math.Min(point.Y + demiCote, yHautEtage + hauteurSlotZone) -
                Math.Max(point.Y - demiCote, yHautEtage)

            If hauteurSousCarre <= 0.0R Then Continue For

            Dim recouvrement As Double = Math.Min(largeurSousCarre, hauteurSousCarre)

            ' With the centre test, the point must also be within 0.4 slot heights of the arrival
            ' slot centre. Example: zone 20 with yMin 100, slot height 40 and 2 checkers gives the
            ' band 180 to 220, centred at 200. A point at (zone middle, 205) is 5 px away, under
            ' the 16 px limit.
            If testCentreSurDame Then
                Dim xCentreZone As Double = (xMinZone + xMaxZone) / 2.0R
                Dim yCentreSlot As Double = yHautEtage + hauteurSlotZone / 2.0R
                If Math.Sqrt(Math.Pow(point.X - xCentreZone, 2) + Math.Pow(point.Y - yCentreSlot, 2)) > 0.4 * hauteurSlotZone Then
                    Continue For
                End If
            End If

            If recouvrement > meilleurRecouvrement Then
                meilleurNumeroZone = numeroZone
                meilleurEtage = etageArrivee
                meilleurRecouvrement = recouvrement
            End If

        Next

        Return (meilleurNumeroZone, meilleurEtage, meilleurRecouvrement)

    End Function

    ''' <summary>
    ''' Remplace un dé fiable dont la lecture tombe sur une case occupée avant le coup, ou sur une case d'arrivée
    ''' possible, par un autre dé lu de manière fiable, en pleine surface et hors de ces cases.
    ''' Sans remplaçant, le dé est déclaré non fiable s'il est en zone inchangée, s'il est lu « 1 » près du centre
    ''' de la case, ou si un candidat non lu plus grand se trouve ailleurs.
    ''' </summary>
    ''' <param name="selections">
    ''' Les deux dés choisis pour la capture. Les dés présents dans cette liste peuvent être remplacés.
    ''' </param>
    ''' <param name="evaluations">
    ''' Les évaluations de tous les candidats accordés à la capture, y compris les dés non choisis.
    ''' </param>
    Private Sub RemplacerDeSurCaseOccupee(selections As List(Of DiceCandidateEvaluation), evaluations As List(Of DiceCandidateEvaluation))

        ' Requires exactly two selections, evaluations and calibration; the slot height and die
        ' size must also be positive.
        If selections Is Nothing OrElse selections.Count <> 2 OrElse
               evaluations Is Nothing OrElse _warpCalibration Is Nothing Then
            Return
        End If

        Dim largeursEtalonnees As Double() = {
            _warpCalibration.Dice1AverageWidth,
            _warpCalibration.Dice1AverageHeight,
            _warpCalibration.Dice2AverageWidth,
            _warpCalibration.Dice2AverageHeight
        }

        Dim taille As Double = TailleDeEtalonnee()
        Dim hauteurSlot As Integer = CInt(_warpCalibration.SlotHeight)

        If taille <= 0 OrElse hauteurSlot <= 0 Then Return

        ' The slot tests use a square of half-side a quarter slot height, and the full-surface
        ' test a 0.4 slot height limit; a 40 px slot gives 10 px and 16 px.
        Dim demiCote As Double = 0.25 * hauteurSlot
        Dim distanceSlotMax As Double = 0.4 * hauteurSlot

        For i As Integer = 0 To 1

            Dim douteux As DiceCandidateEvaluation = selections(i)
            ' Only valid readings are examined. Dice still in the doubtful « 1 » set are left to
            ' the doubtful-« 1 » handling.
            If douteux Is Nothing OrElse douteux.Analysis Is Nothing OrElse Not douteux.Analysis.IsValid Then Continue For
            If _analysesUnsDouteux IsNot Nothing AndAlso _analysesUnsDouteux.Contains(douteux.Analysis) Then Continue For

            Dim centreDouteux As Point2d = CentreLecture(douteux)

            ' Tests the reading centre first and the candidate centre as a fallback, first against
            ' occupied slots, then against possible arrival slots with the centre test.
            ' caseArriveeSousDouteux records that the match came from the arrival test.
            Dim caseOccupeeSous As (NumeroZone As Integer, Etage As Integer, Recouvrement As Double) =
                CaseOccupeeSousDe(centreDouteux, demiCote)
            If caseOccupeeSous.NumeroZone = 0 AndAlso douteux.Candidate IsNot Nothing Then
                caseOccupeeSous = CaseOccupeeSousDe(
                    New Point2d(CDbl(douteux.Candidate.Center.X), CDbl(douteux.Candidate.Center.Y)), demiCote)
            End If

            Dim caseArriveeSousDouteux As Boolean = False
            If caseOccupeeSous.NumeroZone = 0 Then
                caseOccupeeSous = CaseArriveePossibleSousDe(centreDouteux, demiCote, True)
                If caseOccupeeSous.NumeroZone = 0 AndAlso douteux.Candidate IsNot Nothing Then
                    caseOccupeeSous = CaseArriveePossibleSousDe(
                        New Point2d(CDbl(douteux.Candidate.Center.X), CDbl(douteux.Candidate.Center.Y)), demiCote, True)
                End If
                caseArriveeSousDouteux = caseOccupeeSous.NumeroZone > 0
            End If

            If caseOccupeeSous.NumeroZone = 0 Then Continue For

            Dim autreDe As DiceCandidateEvaluation = selections(1 - i)
            Dim centreAutreDe As Point2d? = If(autreDe Is Nothing, CType(Nothing, Point2d?), CentreLecture(autreDe))

            Dim remplacant As DiceCandidateEvaluation = Nothing
            Dim refusDesRemplacants As New List(Of String)()

            ' Each rejected alternative gets the first failing reason in the order below, recorded
            ' with its rank in refusDesRemplacants; survivors compete on MaxResponse.
            For Each alternative As DiceCandidateEvaluation In evaluations

                If alternative Is Nothing OrElse alternative.Candidate Is Nothing OrElse alternative.Analysis Is Nothing Then Continue For
                If alternative Is douteux OrElse alternative Is autreDe Then Continue For

                Dim analyseAlternative As DicePipAnalysis = alternative.Analysis
                If Not analyseAlternative.IsValid OrElse analyseAlternative.PipCount < 1 OrElse analyseAlternative.PipCount > 6 Then Continue For

                Dim centreAlternative As Point2d = CentreLecture(alternative)

                Dim deRemplacantRefuse As String = ""

                ' Here an alternative may be any valid 1 to 6 reading. It must still be at least
                ' 0.75 die sizes from the other die and one full die size from both the doubtful's
                ' reading and candidate centres, and its arrival test accepts any overlap, without
                ' the centre test.
                If Not analyseAlternative.IsReliable Then
                    deRemplacantRefuse = "non fiable"
                ElseIf Not analyseAlternative.BrightPips Then
                    deRemplacantRefuse = "points sombres"
                ElseIf analyseAlternative.MaxResponse < 0.75 * douteux.Analysis.MaxResponse Then
                    deRemplacantRefuse = $"réponse {analyseAlternative.MaxResponse:F2} < {0.75:F2} x {douteux.Analysis.MaxResponse:F2}"
                ElseIf centreAutreDe.HasValue AndAlso Math.Sqrt(
                                             Math.Pow(centreAlternative.X - centreAutreDe.Value.X, 2) +
                                             Math.Pow(centreAlternative.Y - centreAutreDe.Value.Y, 2)) < 0.75 * taille Then
                    deRemplacantRefuse = "trop près de l'autre dé"
                ElseIf Math.Sqrt(Math.Pow(centreAlternative.X - centreDouteux.X, 2) +
                                         Math.Pow(centreAlternative.Y - centreDouteux.Y, 2)) < 1 * taille OrElse
                           (douteux.Candidate IsNot Nothing AndAlso
                            Math.Sqrt(Math.Pow(centreAlternative.X - douteux.Candidate.Center.X, 2) +
                                      Math.Pow(centreAlternative.Y - douteux.Candidate.Center.Y, 2)) < 1 * taille) Then
                    deRemplacantRefuse = "même dé que le dé retiré"
                ElseIf CandidatEnZoneInchangee(alternative) Then
                    deRemplacantRefuse = "zone inchangée depuis la photo d'avant le coup"
                ElseIf CaseOccupeeSousDe(centreAlternative, demiCote).NumeroZone > 0 Then
                    deRemplacantRefuse = "sur une case occupée avant le coup"
                ElseIf CaseArriveePossibleSousDe(centreAlternative, demiCote, False).NumeroZone > 0 Then
                    deRemplacantRefuse = "carré sur une case d'arrivée possible (prolongement d'une pile)"
                ElseIf DistanceAuCentreDeSlotPossibleLePlusProche(centreAlternative, hauteurSlot) <= distanceSlotMax Then
                    deRemplacantRefuse = "pas en pleine surface"
                End If

                If deRemplacantRefuse <> "" Then
                    refusDesRemplacants.Add($"#{alternative.GeographicRank} lu {analyseAlternative.PipCount} ({centreAlternative.X:F0};{centreAlternative.Y:F0}, réponse {analyseAlternative.MaxResponse:F2}) : {deRemplacantRefuse}")
                    Continue For
                End If

                If remplacant Is Nothing OrElse analyseAlternative.MaxResponse > remplacant.Analysis.MaxResponse Then
                    remplacant = alternative
                End If

            Next

            If remplacant Is Nothing Then

                ' Without a replacement, the die is marked unreliable in three cases: it lies in
                ' an unchanged zone (ignored for arrival-slot matches), it reads 1 near the slot
                ' centre, or a larger unread candidate exists elsewhere.
                Dim zoneInchangee As Boolean = Not caseArriveeSousDouteux AndAlso CandidatEnZoneInchangee(douteux)
                Dim plusGrandNonLu As DiceCandidateEvaluation = Nothing

                If Not caseArriveeSousDouteux AndAlso Not zoneInchangee AndAlso douteux.Candidate IsNot Nothing Then

                    ' A larger unread candidate has a bigger area and no valid positive reading,
                    ' is not in an unchanged zone or over an occupied slot, and is at least one
                    ' die size from both dice; the largest one is kept.
                    For Each candidat As DiceCandidateEvaluation In evaluations

                        If candidat Is Nothing OrElse candidat.Candidate Is Nothing Then Continue For
                        If candidat Is douteux OrElse candidat Is autreDe Then Continue For
                        If candidat.Candidate.Area <= douteux.Candidate.Area Then Continue For
                        If candidat.Analysis IsNot Nothing AndAlso candidat.Analysis.IsValid AndAlso candidat.Analysis.PipCount > 0 Then Continue For
                        If CandidatEnZoneInchangee(candidat) Then Continue For

                        Dim centreCandidat As New Point2d(CDbl(candidat.Candidate.Center.X), CDbl(candidat.Candidate.Center.Y))

                        If CaseOccupeeSousDe(centreCandidat, demiCote).NumeroZone > 0 Then Continue For
                        If Math.Sqrt(Math.Pow(centreCandidat.X - centreDouteux.X, 2) +
                                     Math.Pow(centreCandidat.Y - centreDouteux.Y, 2)) < taille Then Continue For
                        If centreAutreDe.HasValue AndAlso
                                Math.Sqrt(Math.Pow(centreCandidat.X - centreAutreDe.Value.X, 2) +
                                          Math.Pow(centreCandidat.Y - centreAutreDe.Value.Y, 2)) < taille Then Continue For

                        If plusGrandNonLu Is Nothing OrElse candidat.Candidate.Area > plusGrandNonLu.Candidate.Area Then
                            plusGrandNonLu = candidat
                        End If

                    Next

                End If

                ' Starts true for any « 1 » and is cleared when the reading centre is more than
                ' half the zone's slot height from the matched slot centre; if that centre cannot
                ' be computed, it stays true.
                Dim luUnAuCentre As Boolean = douteux.Analysis.PipCount = 1

                If luUnAuCentre AndAlso Not zoneInchangee Then
                    Dim centreCase As Point2d? = CentreDeCaseZone(caseOccupeeSous.NumeroZone, caseOccupeeSous.Etage)
                    If centreCase.HasValue Then
                        Dim rayonCase As Double = 0.5 * _warpCalibration.HauteurSlotZone(caseOccupeeSous.NumeroZone)
                        If Math.Sqrt(Math.Pow(centreDouteux.X - centreCase.Value.X, 2) +
                                     Math.Pow(centreDouteux.Y - centreCase.Value.Y, 2)) > rayonCase Then
                            luUnAuCentre = False
                        End If
                    End If
                End If

                If zoneInchangee OrElse luUnAuCentre OrElse plusGrandNonLu IsNot Nothing Then

                    ' IsReliable is set on the shared analysis object, so later reliability
                    ' filters, such as the one in LireDesEtVignettes, drop this die.
                    douteux.Analysis.IsReliable = False
                    Dim valeurRetiree As Integer = douteux.Analysis.PipCount

                    ' Purges the value from the doubtful values and from every alternative pair
                    ' containing it, unless the other die reads the same value, so a value still
                    ' shown by a die is kept.
                    If Not If(autreDe Is Nothing OrElse autreDe.Analysis Is Nothing, False, autreDe.Analysis.PipCount = valeurRetiree) Then
                        If _desDouteuxDerniereCapture IsNot Nothing Then
                            _desDouteuxDerniereCapture.RemoveAll(Function(v) v = valeurRetiree)
                        End If
                        If _alternativesDesDerniereCapture IsNot Nothing Then
                            _alternativesDesDerniereCapture.RemoveAll(Function(alt) alt.De1 = valeurRetiree OrElse alt.De2 = valeurRetiree)
                        End If
                    End If

                End If

                ' The die stays selected in this case; only its reliability and the shared lists
                ' change.
                Continue For

            End If

            Dim centreRemplacant As Point2d = CentreLecture(remplacant)

            ' The same purge as above runs for the removed die's value before the swap.
            Dim valeurLueVoulue As Integer = douteux.Analysis.PipCount

            If Not If(autreDe Is Nothing OrElse autreDe.Analysis Is Nothing, False, autreDe.Analysis.PipCount = valeurLueVoulue) Then
                If _desDouteuxDerniereCapture IsNot Nothing Then
                    _desDouteuxDerniereCapture.RemoveAll(Function(v) v = valeurLueVoulue)
                End If
                If _alternativesDesDerniereCapture IsNot Nothing Then
                    _alternativesDesDerniereCapture.RemoveAll(Function(alt) alt.De1 = valeurLueVoulue OrElse alt.De2 = valeurLueVoulue)
                End If
            End If

            selections(i) = remplacant

        Next

    End Sub

    ''' <summary>
    ''' Ajoute à <c>_alternativesDesDerniereCapture</c>, pour chaque dé fiable dont la valeur lue figure parmi les
    ''' dés douteux de la capture, l'alternative formée de cette valeur et de la valeur que l'analyse de la paire
    ''' donne à sa place.
    ''' </summary>
    ''' <param name="selections">Les deux dés appelés par la reconstruction du coup.</param>
    ''' <param name="pairAnalysis">L'analyse de la paire de dés compte tenu des valeurs lues.</param>
    Private Sub AjouterAlternativesDeLaPaire(selections As IReadOnlyList(Of DiceCandidateEvaluation), pairAnalysis As DicePairAnalysis)

        ' Works only for two selections and a valid, reliable pair analysis with both dice
        ' present.
        If selections Is Nothing OrElse selections.Count <> 2 OrElse pairAnalysis Is Nothing OrElse
               Not pairAnalysis.IsValid OrElse Not pairAnalysis.IsReliable OrElse
               pairAnalysis.FirstDie Is Nothing OrElse pairAnalysis.SecondDie Is Nothing Then
            Return
        End If

        Dim desDouteuxDerniereCapture As List(Of Integer) = _desDouteuxDerniereCapture
        If desDouteuxDerniereCapture Is Nothing OrElse desDouteuxDerniereCapture.Count = 0 Then Return

        ' Index i of this array is paired with selections(i).
        Dim valeursTriees As Integer() = {pairAnalysis.FirstDie.PipCount, pairAnalysis.SecondDie.PipCount}

        For i As Integer = 0 To 1

            Dim dSelecteur As DiceCandidateEvaluation = selections(i)
            If dSelecteur Is Nothing OrElse dSelecteur.Analysis Is Nothing Then Continue For
            If Not dSelecteur.Analysis.IsValid OrElse Not dSelecteur.Analysis.IsReliable Then Continue For

            ' Example: selection 0 reads 3, the pair analysis gives 5 at index 0 and the doubtful
            ' values contain 3, so (3, 5) is added once. Equal values, values outside 1 to 6, or a
            ' read value absent from the doubtful list add nothing.
            Dim valeur2ndeExistante As Integer = dSelecteur.Analysis.PipCount
            Dim valeur1ereInverse As Integer = valeursTriees(i)
            If valeur2ndeExistante < 1 OrElse valeur2ndeExistante > 6 OrElse valeur1ereInverse < 1 OrElse valeur1ereInverse > 6 Then Continue For
            If valeur1ereInverse = valeur2ndeExistante Then Continue For
            If Not desDouteuxDerniereCapture.Contains(valeur2ndeExistante) Then Continue For
            If _alternativesDesDerniereCapture.Contains((valeur2ndeExistante, valeur1ereInverse)) Then Continue For

            _alternativesDesDerniereCapture.Add((valeur2ndeExistante, valeur1ereInverse))
        Next

    End Sub

    ''' <summary>
    ''' Returns an invalid, unreliable result unless there are exactly two selections. Otherwise it
    ''' delegates to _dicePairPipAnalyzer with both analyses, both candidate centres and the
    ''' calibrated slot height.
    ''' </summary>
    Private Function AnalyserPaireDes(selections As IReadOnlyList(Of DiceCandidateEvaluation)) As DicePairAnalysis
        If selections Is Nothing OrElse selections.Count <> 2 Then
            Return New DicePairAnalysis() With {.IsValid = False, .IsReliable = False}
        End If

        Dim pairAnalysis As DicePairAnalysis =
            _dicePairPipAnalyzer.Analyze(selections(0).Analysis, selections(0).Candidate.Center,
                                         selections(1).Analysis, selections(1).Candidate.Center,
                                         _warpCalibration.SlotHeight)
        Return pairAnalysis
    End Function

    Private Sub JournaliserReconnaissanceDes(diceOutputDirectory As String,
                                             baseFileName As String,
                                             selections As IReadOnlyList(Of DiceCandidateEvaluation),
                                             pairAnalysis As DicePairAnalysis)

    End Sub

    ''' <summary>
    ''' Calls ControlerDesAvantLecture on the selections, then adds to pipValues the pip count of
    ''' each selection that has a candidate and a valid, reliable analysis; returns 0 in every path.
    ''' </summary>
    Private Function LireDesEtVignettes(src As Mat,
                                        selections As IReadOnlyList(Of DiceCandidateEvaluation),
                                        diceOutputDirectory As String,
                                        baseFileName As String,
                                        pipValues As ICollection(Of Integer)) As Integer

        If src Is Nothing OrElse src.Empty() OrElse selections Is Nothing OrElse selections.Count = 0 Then
            Return 0
        End If

        ControlerDesAvantLecture(selections)

        For iDice As Integer = 0 To selections.Count - 1

            Dim pipAnalysis As DicePipAnalysis = selections(iDice).Analysis

            If pipAnalysis Is Nothing OrElse selections(iDice).Candidate Is Nothing OrElse
                    Not pipAnalysis.IsValid OrElse Not pipAnalysis.IsReliable Then
                Continue For
            End If

            pipValues.Add(pipAnalysis.PipCount)

        Next

        Return 0

    End Function

    ''' <summary>
    ''' Lit les dés du coup sur le warp existant ou, à défaut, sur la photo redressée avec le
    ''' profil : candidats détectés et lus un à un, choix de la paire, relectures, « 1 » douteux,
    ''' puis valeurs lues. Remplit valeurs (lectures fiables), detections (dés retenus) et mesures
    ''' (valeur et centre de chaque dé lu) ; reussi dit si une image a été lue, erreurFinale compte
    ''' les dés non lus. Renvoie les candidats retenus (« #rang:valeur »).
    ''' </summary>
    Private Function LireDesCoupAvecFallback(ByRef reussi As Boolean, profil As WarpCalibration, photo As String, warpExistant As String,
                                             dossierModeles As String, valeurs As List(Of Integer), detections As List(Of DiceDetectionResult),
                                             mesures As List(Of (Valeur As Integer, X As Double, Y As Double)), ByRef erreurFinale As Integer) As String
        ' Until an image is read, the outputs mean failure with two unread dice.
        reussi = False
        erreurFinale = 2
        Dim src As Mat
        ' The existing warp takes precedence over the photo; when neither is available, an empty
        ' string is returned with reussi False.
        If Not String.IsNullOrEmpty(warpExistant) AndAlso WarpDisponible(warpExistant) Then
            src = LireWarp(warpExistant)
        ElseIf Not String.IsNullOrEmpty(photo) AndAlso ModuleCapture.PhotoDisponible(photo) Then
            ' Repli : la photo est redressée ici comme pour le warp enregistré.
            src = profil.WarpImageFromFile(photo)
        Else
            Return ""
        End If

        ' Using disposes the image on every exit, including the early return for an empty image.
        Using src
            If src.Empty() Then Return ""
            reussi = True
            ' The slot height comes from _warpCalibration, not from profil.
            Dim slotHeight As Double = _warpCalibration.SlotHeight

            ' Candidats (au plus 40, comme au contrôle de départ), puis lecture de chacun ; ceux
            ' écartés comme dames servent à la récupération.
            Dim ecartes As New List(Of DiceDetectionResult)
            Dim localises As List(Of DiceDetectionResult)
            ' DetecterDes receives a clone as its trace image, disposed right after detection, so
            ' src stays unchanged for evaluation.
            Using trace As Mat = src.Clone()
                localises = DetecterDes(src, trace, 40, ecartes)
            End Using
            Dim evaluations As List(Of DiceCandidateEvaluation) = EvaluerCandidatsDes(src, localises)

            ' Paire retenue, relectures des dés collés ou partageant un point, faces vues de biais.
            Dim selections As List(Of DiceCandidateEvaluation) = SelectionnerCentresPourPaire(evaluations, slotHeight, src)
            DeclarerDesDeuxFacesIllisibles(selections, evaluations)
            RelireDesCollesSepares(selections, src)
            RelireDePointCommun(selections, src)
            CompleterTroisPointCentralManque(selections, src)
            ReluOuConfirmerSixReguliers(selections)
            CorrigerSixAvecFaceDeCote(selections)
            AjouterAlternativeUnPourDeuxFaceDeCote(selections)

            ' « 1 » douteux : mis en doute (après le déclassement des « 1 » peu ronds, qui remplace
            ' les suspects), remplacés par un dé lu, puis les dés écartés comme dames récupérés.
            MettreEnDouteLesUns(selections)
            RemplacerUnDouteuxParDeLu(selections, evaluations)
            RemplacerDeSurCaseOccupee(selections, evaluations)
            RecupererDesEcartesCommeDame(selections, ecartes, src, slotHeight)
            CompterUnsDouteux(selections)
            MemoriserCentresUnsDouteux(selections)
            ' The pair analysis runs after all replacements so it sees the final selections.
            ' AjouterAlternativesDeLaPaire then relies on the doubtful values left by the earlier
            ' steps.
            Dim paire As DicePairAnalysis = AnalyserPaireDes(selections)
            AjouterAlternativesDeLaPaire(selections, paire)

            ' The base name follows the image source preferred above: the warp path if given,
            ' otherwise the photo.
            Dim nomBase As String = IO.Path.GetFileNameWithoutExtension(If(String.IsNullOrEmpty(warpExistant), photo, warpExistant))
            LireDesEtVignettes(src, selections, dossierModeles, nomBase, valeurs)
            JournaliserReconnaissanceDes(dossierModeles, nomBase, selections, paire)

            For Each selection As DiceCandidateEvaluation In selections
                If selection Is Nothing OrElse selection.Candidate Is Nothing OrElse selection.Analysis Is Nothing Then Continue For
                detections.Add(selection.Candidate)
                ' Same filter as LireDesEtVignettes, so mesures follows valeurs.
                If selection.Analysis.IsValid AndAlso selection.Analysis.IsReliable Then
                    Dim centre As Point2d = CentreLecture(selection)
                    mesures.Add((selection.Analysis.PipCount, centre.X, centre.Y))
                End If
            Next
            ' valeurs.Count includes any values the caller had already put in the list. For
            ' example, one reliable die read into an empty list gives 1, and two or more values
            ' give 0.
            erreurFinale = Math.Max(0, 2 - valeurs.Count)
            ' Lists every selection that has an analysis, reliable or not, as « #rank:value »,
            ' separated by « ; ».
            Return String.Join(" ; ", selections.Where(Function(s) s IsNot Nothing AndAlso s.Analysis IsNot Nothing).
                                   Select(Function(s) String.Format("#{0}:{1}", s.GeographicRank, s.Analysis.PipCount)))
        End Using
    End Function

End Class
