Imports System.Net.Http
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>Analyses des dés désignés comme dés à deux faces.</summary>
    Private _analysesDeuxFaces As HashSet(Of DicePipAnalysis)

    ''' <summary>
    ''' Marge appliquée autour du coupe video choisi.
    ''' </summary>
    Private Const MargeBordVideauCoupe As Double = 12.0


    ''' <summary>
    ''' Indique si une dame qui aurait dû être manquante au slot considéré ne l'est pas, parce qu'un de ses pions est recouvert par un dé sans être lui-même recouvert par une autre dame.
    ''' </summary>
    Private Function DameFlottanteSousDe(analysisSrc As Mat, centreDame As Point2d, slotHeight As Integer) As Boolean
        If _warpCalibration Is Nothing OrElse slotHeight <= 0 Then Return False

        Dim slot = SlotLePlusProche(centreDame, slotHeight)
        If slot.Item1 < 1 OrElse slot.Item1 > 24 OrElse slot.Item2 <= 0 Then Return False

        ' Nombre de dames déjà attendues sur ce slot.
        Dim nbAttendues As Integer = 0
        Dim detectionParBoard As Boolean = False
        ' The expected counts from _damesAttenduesPourDes take precedence over the board manager.
        ' The slot index runs from 1 to 24, so the array must reach index 24.
        If _damesAttenduesPourDes IsNot Nothing Then
            nbAttendues = _damesAttenduesPourDes(slot.Item1, 1) + _damesAttenduesPourDes(slot.Item1, 2)
            detectionParBoard = True
        ElseIf _boardManager IsNot Nothing Then
            Dim pile = _boardManager.GetPointCounts(ZoneJeuCamera(slot.Item1))
            nbAttendues = pile.WhiteCount + pile.BlackCount
            detectionParBoard = True
        End If

        ' If the expected checkers already cover every detected level, no checker is missing.
        If nbAttendues >= slot.Item2 Then Return False

        ' Si le slot porte au moins 4 dames de plus que prévu, on conclut sans passer par la détection par cercles.
        If detectionParBoard AndAlso slot.Item2 >= nbAttendues + 4 Then Return True

        ' For example, slotHeight 50 gives a 65 px square.
        Dim tailleCase = CInt(slotHeight * 1.3)
        Dim margeCheminement = 0.4 * slotHeight

        Dim sessionJuge As SessionJugeMatch = Nothing
        Dim sessionChargee As Boolean = False
        ' Only the levels above the expected checkers are examined.
        For etage = nbAttendues To slot.Item2 - 1
            Dim centreSlot = CentreSlotCamera(slot.Item1, etage)
            Dim roi As New Rect(CInt(centreSlot.X) - tailleCase \ 2,
                                CInt(centreSlot.Y) - tailleCase \ 2,
                                tailleCase, tailleCase)
            roi = roi.Intersect(New Rect(0, 0, analysisSrc.Width, analysisSrc.Height))
            ' A clipped square under 40 px ends the whole check with False, not just this level.
            ' Since the square is CInt(1.3 × slotHeight), any slotHeight below 31 always gives
            ' False: 30 gives 39 px, while 31 gives 40 px.
            If roi.Width < 40 OrElse roi.Height < 40 Then Return False

            Dim circonferenceDedans As Boolean = False
            Using zoneSlot As New Mat(analysisSrc, roi)
                Dim centreDansZone As New Point2d(centreSlot.X - roi.X, centreSlot.Y - roi.Y)
                Dim circleSlot As CircleSegment
                Dim contourSlot As Integer, foncesSlot As Integer
                Dim brillantsSlot As Integer, controverseeSlot As Integer
                ' A circle can be accepted even when detection fails, as long as foncesSlot is
                ' positive. It still needs a positive radius and a centre within 0.4 × slotHeight
                ' of the level centre, which is 20 px for 50.
                If CheckerDetector.DetectCircle(_warpCalibration, zoneSlot, circleSlot, contourSlot,
                                                       foncesSlot, brillantsSlot, controverseeSlot,
                                                       MargeBordVideauCoupe,
                                                       True, centreDansZone.X, centreDansZone.Y, -1) OrElse
                   foncesSlot > 0 Then
                    If circleSlot.Radius > 0F Then
                        Dim df = circleSlot.Center.X - centreDansZone.X
                        Dim dg = circleSlot.Center.Y - centreDansZone.Y
                        circonferenceDedans = Math.Sqrt(df * df + dg * dg) <= margeCheminement
                    End If
                End If

                ' The first unexpected level without a centred circle ends the check with True.
                If Not circonferenceDedans Then
                    Return True
                End If
                ' The décor session is opened at most once per call, and only after a centred
                ' circle is found. If opening fails it stays Nothing, EtageDecorIntact then
                ' returns False, and the circle is kept as a checker.
                If Not sessionChargee Then
                    sessionChargee = True
                    Try
                        sessionJuge = TryCast(OuvrirSessionJugeDecor(_warpCalibration, analysisSrc), SessionJugeMatch)
                    Catch
                        sessionJuge = Nothing
                    End Try
                End If

                ' Un cercle posé sur un étage dont le décor paraît intact n'est pas retenu comme dame.
                Dim x As Double, y As Double
                ' The circle centre is shifted back to full-image coordinates by the roi offset.
                ' contourSlot is passed as the player colour, and x and y only receive the
                ' fraction and threshold.
                If EtageDecorIntact(sessionJuge, analysisSrc, slot.Item1, etage,
                                    CDbl(roi.X) + circleSlot.Center.X, CDbl(roi.Y) + circleSlot.Center.Y, circleSlot.Radius,
                                    contourSlot, x, y) Then
                    circonferenceDedans = False
                End If
            End Using
            If Not circonferenceDedans Then Return True
        Next
        ' Returns False when every unexpected level holds a centred circle whose décor does not
        ' look intact.
        Return False
    End Function

    ''' <summary>
    ''' Indique si le slot porte une dame sur laquelle il y a déjà un pion de la couleur opposée au joueur considéré.
    ''' </summary>
    Private Function DameSurDameAutreCouleur(analysisSrc As Mat, centreDame As Point2d, joueur As Integer, slotHeight As Integer) As Boolean
        If _warpCalibration Is Nothing OrElse slotHeight <= 0 Then Return False
        If joueur <> 1 AndAlso joueur <> 2 Then Return False

        Dim slot = SlotLePlusProche(centreDame, slotHeight)
        If slot.Item1 < 1 OrElse slot.Item1 > 24 OrElse slot.Item2 <= 0 Then Return False

        ' Étage le plus haut du slot.
        Dim centreSlot = CentreSlotCamera(slot.Item1, slot.Item2 - 1)
        Dim tailleCase = CInt(slotHeight * 1.3)
        Dim roi As New Rect(CInt(centreSlot.X) - tailleCase \ 2,
                            CInt(centreSlot.Y) - tailleCase \ 2,
                            tailleCase, tailleCase)
        roi = roi.Intersect(New Rect(0, 0, analysisSrc.Width, analysisSrc.Height))
        If roi.Width < 40 OrElse roi.Height < 40 Then Return False

        Using zoneSlot As New Mat(analysisSrc, roi)
            Dim centreDansZone As New Point2d(centreSlot.X - roi.X, centreSlot.Y - roi.Y)
            Dim circleSlot As CircleSegment = Nothing
            Dim contourSlot As Integer = 0, foncesSlot As Integer = 0
            Dim brillantsSlot As Integer = 0, controverseeSlot As Integer = 0
            ' Unlike DameFlottanteSousDe, a successful detection is required here; dark pixels
            ' alone are not enough.
            If Not CheckerDetector.DetectCircle(_warpCalibration, zoneSlot, circleSlot,
                                                   contourSlot,
                                                   foncesSlot, brillantsSlot, controverseeSlot,
                                                   MargeBordVideauCoupe,
                                                   True, centreDansZone.X, centreDansZone.Y, -1) Then
                Return False
            End If

            ' Pion non déterminable, on ne se prononce pas.
            If contourSlot <> 1 AndAlso contourSlot <> 2 Then Return False
            ' Dame de la couleur du joueur : dame mise, pas sur dame adverse.
            If contourSlot = joueur Then Return False

            ' Le pion détecté est-il au centre du slot ?
            Dim dx = circleSlot.Center.X - centreDansZone.X
            Dim dy = circleSlot.Center.Y - centreDansZone.Y
            ' The circle centre must lie within 0.4 × slotHeight of the level centre, so 20 px for
            ' a slotHeight of 50.
            If Math.Sqrt(dx * dx + dy * dy) > 0.4 * slotHeight Then Return False

            Return True
        End Using
    End Function

    ''' <summary>
    ''' Trace les points où les autres unités sont encore visibles autour d'un dé candidat.
    ''' </summary>
    Private Sub TracerPointsAutourDuUn(un As DiceCandidateEvaluation,
                                      evaluations As List(Of DiceCandidateEvaluation),
                                      tailleDe As Double)
        Dim analyseUn = un.Analysis
        If analyseUn Is Nothing OrElse tailleDe <= 0 Then Return
        Dim centreUn = If(analyseUn.Points IsNot Nothing AndAlso analyseUn.Points.Count > 0,
                          analyseUn.Points(0),
                          analyseUn.Center)
        ' A fallback of 1 avoids dividing by zero when peaks are normalised.
        Dim pic As Double = If(analyseUn.MaxResponse > 0, analyseUn.MaxResponse, 1)
        Dim margeCandidatsLointains As Double = 1.0 * tailleDe

        ' Groupe des points les plus brillants autour du dé déjà vu comme un.
        ' Un champ supplémentaire, le rang géographique, porte sur le dé concerné.
        Dim candidatsProches As New List(Of (x As Single, y As Single, reponse As Double, clair As Boolean, rangDe As Integer))

        ' Regroupe en une liste toutes les analyses des dés qu'on considère être des uns.
        Dim selectionsReconnues As New List(Of DiceCandidateEvaluation) From {un}
        If evaluations IsNot Nothing Then
            ' All single-pip evaluations are gathered whatever their validity, so un can appear
            ' twice. Its duplicate points merge below.
            selectionsReconnues.AddRange(evaluations.Where(Function(x) x IsNot Nothing AndAlso x.Analysis IsNot Nothing AndAlso x.Analysis.PipCount = 1))
        End If
        Dim nombreDesProches As Integer = 0

        ' Par rapport au centre principal, cherche la plus forte response à moins de 1 tailleDe et indique pour chaque candidat s'il est clair ou sombre.
        For Each un1 In selectionsReconnues
            Dim analysis1 = un1.Analysis
            If analysis1 Is Nothing OrElse analysis1.CandidatePoints Is Nothing OrElse analysis1.CandidatePeakValues Is Nothing Then Continue For
            Dim centre1 = CentreLecture(un1)
            Dim distanceCentres = Math.Sqrt((centre1.X - centreUn.X) ^ 2 + (centre1.Y - centreUn.Y) ^ 2)
            ' A die whose reading centre lies more than one die size away is skipped with all its
            ' points.
            If distanceCentres > margeCandidatsLointains Then Continue For
            nombreDesProches += 1
            ' Only indexes present in both lists are read, so lists of unequal length do not
            ' throw.
            For i = 0 To Math.Min(analysis1.CandidatePoints.Count, analysis1.CandidatePeakValues.Count) - 1
                Dim pointCandidat = analysis1.CandidatePoints(i)
                If Math.Sqrt((pointCandidat.X - centreUn.X) ^ 2 + (pointCandidat.Y - centreUn.Y) ^ 2) > margeCandidatsLointains Then Continue For
                Dim reponse = analysis1.CandidatePeakValues(i)
                Dim clair = analysis1.BrightPips
                ' Points are matched by exact coordinates. Each point keeps its strongest
                ' response, and takes its clarity and die rank from that same die.
                Dim dejaVu = candidatsProches.FindIndex(Function(candidat) candidat.x = pointCandidat.X AndAlso candidat.y = pointCandidat.Y)
                If dejaVu >= 0 Then
                    If reponse > candidatsProches(dejaVu).reponse Then
                        candidatsProches(dejaVu) = (pointCandidat.X, pointCandidat.Y, reponse, clair, un1.GeographicRank)
                    End If
                Else
                    candidatsProches.Add((pointCandidat.X, pointCandidat.Y, reponse, clair, un1.GeographicRank))
                End If
            Next i
        Next un1

        ' Trace les candidats par distance croissante, les clairs d'abord.
        Dim lignes As New List(Of String)
        Dim nombreClairsFaibles As Integer = 0
        ' Points are sorted by ascending distance. At equal distance, clear points come first
        ' because True sorts after False.
        For Each candidat In candidatsProches.OrderBy(Function(x) Math.Sqrt((x.x - centreUn.X) ^ 2 + (x.y - centreUn.Y) ^ 2)).ThenByDescending(Function(x) x.clair)
            Dim distance = Math.Sqrt((candidat.x - centreUn.X) ^ 2 + (candidat.y - centreUn.Y) ^ 2)
            Dim estCeluiDuUn = distance < 3 ' 3 pixels de tolérance
            Dim angle As Double = Math.Atan2(candidat.y - centreUn.Y, candidat.x - centreUn.X) * 180 / Math.PI
            If Not estCeluiDuUn AndAlso candidat.clair Then nombreClairsFaibles += 1
            ' Distance is printed as a share of the die size. For example, 24 px with a die size
            ' of 40 prints 60 %.
            lignes.Add($"{If(estCeluiDuUn, "LE 1 ", "")}({candidat.x:F0};{candidat.y:F0}) {distance / tailleDe:P0} {angle:F0}° pic {candidat.reponse / pic:F2} {If(candidat.clair, "clair", "sombre")} #{candidat.rangDe}")
        Next candidat
    End Sub

    ''' <summary>
    ''' Tente de relire comme un deux chaque dé fiable vu comme un : un dé est réévalué au milieu du un et de chaque
    ''' candidat assez brillant. Si aucune relecture ne donne un deux fiable, le un est déclaré peu fiable.
    ''' </summary>
    Private Sub FusionnerDeuxUnsEnDeux(selections As List(Of DiceCandidateEvaluation),
                                       evaluations As List(Of DiceCandidateEvaluation),
                                       src As Mat,
                                       slotHeight As Double)
        If selections Is Nothing OrElse evaluations Is Nothing OrElse src Is Nothing OrElse src.Empty() Then Exit Sub

        ' Taille de référence d'un dé : la plus grande dimension moyenne calibrée, à défaut une fraction de la hauteur de slot.
        Dim taillesCalibrees As Double() = {_warpCalibration.Dice1AverageWidth, _warpCalibration.Dice1AverageHeight,
                                             _warpCalibration.Dice2AverageWidth, _warpCalibration.Dice2AverageHeight}
        Dim tailleDe As Double = taillesCalibrees.Max()
        If tailleDe <= 0 Then
            tailleDe = slotHeight * 0.6
        End If
        If tailleDe <= 0 Then Exit Sub

        Dim estUnFiable As Func(Of DiceCandidateEvaluation, Boolean) =
            Function(x) x IsNot Nothing AndAlso x.Analysis IsNot Nothing AndAlso x.Candidate IsNot Nothing AndAlso
                        x.Analysis.IsValid AndAlso x.Analysis.IsReliable AndAlso x.Analysis.PipCount = 1
        Dim centreDe As Func(Of DiceCandidateEvaluation, Point2f) =
            Function(x) If(x.Analysis.Points IsNot Nothing AndAlso x.Analysis.Points.Count > 0,
                           x.Analysis.Points(0),
                           New Point2f(CSng(x.Analysis.Center.X), CSng(x.Analysis.Center.Y)))

        ' Every valid one is traced, reliable or not. Exceptions are swallowed so that tracing
        ' never stops the merge.
        For Each selection In selections
            If selection IsNot Nothing AndAlso selection.Analysis IsNot Nothing AndAlso selection.Analysis.IsValid AndAlso selection.Analysis.PipCount = 1 Then
                Try
                    TracerPointsAutourDuUn(selection, evaluations, tailleDe)
                Catch ex As Exception
                End Try
            End If
        Next

        ' An index loop is needed because selections(i) is replaced in place, and setting an item
        ' through the List indexer during For Each makes the enumerator throw.
        For i = 0 To selections.Count - 1
            Dim un = selections(i)
            If estUnFiable(un) Then
                Dim centreUn = centreDe(un)

                ' Cherche tous les candidats assez brillants autour du un, puis cherche à considérer chacun d'eux
                ' comme l'autre point d'un deux.
                Dim evaluationsUn = selections.Where(Function(x) x IsNot Nothing AndAlso x.Analysis IsNot Nothing AndAlso x.Analysis.PipCount = 1).ToList()
                ' Candidates are evaluations whose peak reaches 90 % of the one's peak, strongest
                ' first. For example, a peak of 200 admits candidates at 180 or more.
                Dim candidatsDeux = evaluations.Where(Function(x) x.Analysis.MaxResponse >= 0.9 * un.Analysis.MaxResponse).OrderByDescending(Function(e) e.Analysis.MaxResponse).ToList()
                Dim incertain As Boolean = False
                Dim premierEchec As DiceCandidateEvaluation = Nothing
                For Each autre In candidatsDeux
                    Dim centreAutre = centreDe(autre)
                    ' CInt rounds halves to even. For example, centres (10;20) and (31;40) give
                    ' the midpoint (20;30).
                    Dim milieu As New OpenCvSharp.Point(CInt((centreUn.X + centreAutre.X) / 2.0), CInt((centreUn.Y + centreAutre.Y) / 2.0))
                    ' A midpoint inside the bounds of another selected one is skipped, because
                    ' that pip already belongs to a die of its own.
                    If Not evaluationsUn.Any(Function(s) s IsNot un AndAlso s.Candidate IsNot Nothing AndAlso s.Candidate.Bounds.Contains(milieu)) Then
                        ' The rereading square uses the larger side of the one's bounds, falling
                        ' back to the die size.
                        Dim cote As Integer = Math.Max(un.Candidate.Bounds.Width, un.Candidate.Bounds.Height)
                        If cote <= 0 Then
                            cote = CInt(tailleDe)
                        End If
                        Dim zoneDeux As New Rect(milieu.X - cote \ 2, milieu.Y - cote \ 2, cote, cote)
                        zoneDeux = zoneDeux.Intersect(New Rect(0, 0, src.Width, src.Height))
                        If zoneDeux.Width > 0 AndAlso zoneDeux.Height > 0 Then
                            Dim detection As New DiceDetectionResult With {
                                .Bounds = zoneDeux,
                                .Center = milieu,
                                .Area = Math.Max(un.Candidate.Area, autre.Candidate.Area),
                                .Width = zoneDeux.Width,
                                .Height = zoneDeux.Height
                            }
                            Dim resultats = EvaluerCandidatsDes(src, New List(Of DiceDetectionResult) From {detection})
                            If resultats Is Nothing OrElse resultats.Count = 0 Then
                                ' Each failed rereading is recorded, and only the first failing
                                ' candidate is kept.
                                incertain = True
                                If premierEchec Is Nothing Then
                                    premierEchec = autre
                                End If
                            Else
                                Dim deux = resultats(0)
                                If deux.Analysis Is Nothing OrElse Not deux.Analysis.IsValid OrElse Not deux.Analysis.IsReliable OrElse deux.Analysis.PipCount <> 2 Then
                                    incertain = True
                                    If premierEchec Is Nothing Then
                                        premierEchec = autre
                                    End If
                                Else
                                    ' The two inherits the one's geographic rank so the dice keep
                                    ' their order. The first reliable two ends the search for this
                                    ' one.
                                    deux.GeographicRank = un.GeographicRank
                                    selections(i) = deux
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next

                ' The one is marked unreliable only when at least one rereading failed and none
                ' replaced it. If no candidate qualified, or every midpoint fell inside another
                ' one, it keeps its reliability.
                If incertain AndAlso selections(i) Is un AndAlso un.Analysis IsNot Nothing AndAlso premierEchec IsNot Nothing Then
                    un.Analysis.IsReliable = False
                End If
            End If
        Next i

    End Sub


    Private Sub PrefererDeMultiPointsAUnUn(selections As List(Of DiceCandidateEvaluation),
                                       evaluations As List(Of DiceCandidateEvaluation),
                                       slotHeight As Double)
        If selections Is Nothing OrElse evaluations Is Nothing Then Exit Sub

        ' Ones are taken weakest peak first. Because of Exit Sub, at most one one is replaced per
        ' call.
        For Each un In selections.Where(Function(s) s IsNot Nothing AndAlso s.Analysis IsNot Nothing AndAlso s.Analysis.IsValid AndAlso s.Analysis.PipCount = 1) _
                                                          .OrderBy(Function(s) s.Analysis.MaxResponse) _
                                                          .ToList()
            Dim tailleDe As Double = 0.50 * slotHeight
            Dim points As List(Of DiceCandidateEvaluation) = (selections.Where(
                                           Function(s)
                                               Return s Is Nothing OrElse
                                               s.Analysis Is Nothing OrElse
                                               Not s.Analysis.IsValid OrElse
                                               Not s.Analysis.IsReliable OrElse
                                               Not s.Analysis.PipCount = 2
                                           End Function).ToList())

            ' Candidats à plusieurs points, pas encore sélectionnés, dont le pic atteint 90 % de celui
            ' du un, classés par pic décroissant.
            Dim candidats As List(Of DiceCandidateEvaluation) = evaluations.Where(
                                Function(M) M.Analysis.PipCount > 1 AndAlso Not selections.Contains(M) AndAlso M.Analysis.MaxResponse >= 0.9 * un.Analysis.MaxResponse) _
                                .OrderByDescending(Function(e) e.Analysis.MaxResponse) _
                                .ToList()

            ' Remplacement : le premier candidat classé remplace le un et l'on s'arrête là.
            ' Si aucun candidat n'est retenu, on ne modifie rien.
            Dim choisi As DiceCandidateEvaluation = candidats.Where(
                         Function(M) M.Analysis.MaxResponse >= 0.9 * un.Analysis.MaxResponse _
                                     ) _
                         .OrderByDescending(Function(e) e.Analysis.MaxResponse) _
                         .FirstOrDefault()
            ' The weakest one that has any candidate is replaced by the strongest unselected
            ' multi-pip evaluation reaching 90 % of its peak.
            If choisi IsNot Nothing Then
                Dim index As Integer = selections.IndexOf(un)
                selections(index) = choisi
                Exit Sub
            End If

        Next
    End Sub

    ''' <summary>
    ''' Détermine si l'étage du décor semble intact avec la fraction passée en paramètre ou si un objet semble le recouvrir.
    ''' </summary>
    ''' <param name="session">Session de décor</param>
    ''' <param name="warp">Image analysée</param>
    ''' <param name="zone">Zone jeu du tableau</param>
    ''' <param name="etage">Étage du tableau</param>
    ''' <param name="centreX">Centre objet, coordonnée X</param>
    ''' <param name="centreY">Centre objet, coordonnée Y</param>
    ''' <param name="rayon">Rayon objet</param>
    ''' <param name="joueur">Joueur détecté</param>
    ''' <param name="fraction">Fraction intacte</param>
    ''' <param name="seuil">Seuil d'intégrité</param>
    Private Function EtageDecorIntact(session As SessionJugeMatch, warp As Mat, zone As Integer, etage As Integer,
                               centreX As Double, centreY As Double, rayon As Double,
                               joueur As Integer, ByRef fraction As Double, ByRef seuil As Double) As Boolean

        ' Both outputs are NaN on every early exit, so a caller can tell that no measurement was
        ' taken.
        fraction = Double.NaN
        seuil = Double.NaN
        If session Is Nothing OrElse session.Reference Is Nothing OrElse warp Is Nothing OrElse rayon <= 0 Then Return False

        Dim rectSlot = ReferenceDecor.RectangleSlot(session.Calibration, zone, etage)
        If rectSlot.Width <= 0 OrElse rectSlot.Height <= 0 Then Return False

        ' Le seuil se lit dans le tableau Seuils de la session de décor, selon la couleur du pion et l'état de la case.
        Dim couleur As Integer = If(joueur = 1 OrElse joueur = 2, joueur, 3) ' 1 = Blanc, 2 = Noir et 3 = autre.
        Dim etatCase As Integer = QualificationDecor.DecorSlot(session.Calibration, zone, etage, rectSlot)
        seuil = session.Seuils(couleur, etatCase)
        ' Un seuil absent ou sous 0,05 est ramené à 0,05.
        If Double.IsNaN(seuil) OrElse seuil < 0.05 Then seuil = 0.05

        ' La fraction dépend du gain de la session de décor.
        fraction = ReferenceDecor.FractionCercleLocale(warp, session.Reference, session.Gain, centreX, centreY, rayon)
        If Double.IsNaN(fraction) Then Return False

        ' Returns True when the measured fraction stays below the threshold. For example, 0.03
        ' against the 0.05 floor gives True, while a fraction equal to the threshold gives False.
        Return fraction < seuil
    End Function

    ''' <summary>
    ''' Réinitialise l'ensemble des analyses désignées comme dés à deux faces.
    ''' </summary>
    Private Sub DeclarerDesDeuxFacesIllisibles(selections As List(Of DiceCandidateEvaluation),
                             evaluations As List(Of DiceCandidateEvaluation))
        ' Replaces the set with a new empty one, so EstDeDeuxFaces returns False for every
        ' selection until analyses are added.
        _analysesDeuxFaces = New HashSet(Of DicePipAnalysis)
    End Sub

    ''' <summary>
    ''' Indique si la sélection est l'analyse d'un dé désigné de deux faces.
    ''' </summary>
    Private Function EstDeDeuxFaces(selection As DiceCandidateEvaluation) As Boolean
        ' The field is read once, so the null check and Contains work on the same set even if the
        ' field is reassigned in between.
        Dim analyses = _analysesDeuxFaces
        Return selection IsNot Nothing AndAlso
               selection.Analysis IsNot Nothing AndAlso
               analyses IsNot Nothing AndAlso
               analyses.Contains(selection.Analysis)
    End Function

    ''' <summary>
    ''' Indique si le dé douteux est remplacé par une sélection récupérable en pleine surface.
    ''' </summary>
    Private Function RemplacantNetEnPleineSurfaceTrace(recuperable As DiceCandidateEvaluation,
                                                       douteux As DiceCandidateEvaluation) As Boolean
        Dim rapportChoix = ""
        If Not RemplacantNetEnPleineSurface(recuperable, douteux, rapportChoix) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Garde le marquage d'analyse agglomérée déjà faite.
    ''' </summary>
    Private Shared Function GarderMarqueUnReluCommeDeux(nouvelle As DicePipAnalysis,
                                                       ancienne As DicePipAnalysis) As DicePipAnalysis
        ' The mark is only carried over, never cleared. An unmarked old analysis leaves the new
        ' one's mark unchanged.
        If nouvelle IsNot Nothing AndAlso ancienne IsNot Nothing AndAlso ancienne.RelueUnCommeDeux Then
            nouvelle.RelueUnCommeDeux = True
        End If
        Return nouvelle
    End Function


End Class
