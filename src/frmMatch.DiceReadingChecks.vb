Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    Friend WithEvents AideÀUtilisationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AProposDeTranscriptionToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LicenceToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Label2 As Label
    Friend WithEvents PbAbandon As PictureBox
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator

    ' Une rangée des 6 couramment lue « 6 » est considérée régulière si son
    ' erreur de régularité (mesurée en fractions de l'un des dés lus) est
    ' inférieure à FractionErreurRangeesSixRegulier ; un faux 6 se déforme bien
    ' davantage (comme un 4 ou un 5 lus en « 6 », ou un 6 sans un de ses points).
    Private Const FractionErreurRangeesSixRegulier As Double = 0.075
    ' Écart maximal entre les points d'une rangée d'un 6 régulier,
    ' en fraction de la taille du dé.
    Private Const FractionEcartRangeeSixMax As Double = 0.23

#Region "API"

#End Region

    ' Nombre de dames attendues par zone et par camp
    Private _damesAttenduesPourDes(,) As Integer
    Private _campImmobilePourDes As Integer
    Private _damesMaximumPourDes(,) As Integer
    Private _campAuTraitPourDes As Integer

    ' Private _barrePrecedente As (Integer, Integer)
    ' Private _sortiesPrecedentes As (Integer, Integer)

    ' Alternatives et valeurs de dés douteuses de la dernière capture

#Region "Traitements des dés lus (KPC)"
    ' Renvoie la moitié du plateau où se trouve l'abscisse donnée :
    '  -1 pour la moitié gauche, 1 pour la moitié droite, 0 si impossible à déterminer,
    ' en prenant pour frontière la ligne moyenne des bords internes du plateau
    ' redressé par le panneau de calibration
    Private Function MoitiePlateau(x As Double) As Integer
        If _warpCalibration Is Nothing Then Return 0

        ' The line between the two inner edges is averaged over top and bottom. Example: left
        ' edges at X 400 and 404 give 402, right edges at 440 and 444 give 442, so the median is
        ' 422.
        Dim xFrontiereGauche As Double = (CDbl(_warpCalibration.LeftTopRight.X) + CDbl(_warpCalibration.LeftBottomRight.X)) / 2
        Dim xFrontiereDroite As Double = (CDbl(_warpCalibration.RightTopLeft.X) + CDbl(_warpCalibration.RightBottomLeft.X)) / 2
        ' Plateau mal calibré : bords gauche et droit incohérents,
        ' impossible d'en déduire une moitié de plateau
        If xFrontiereDroite <= xFrontiereGauche Then Return 0

        ' Moyenne des deux lignes moyennes (gauche et droite), pour ne pas
        ' dépendre de l'angle du plateau vu par la caméra
        Dim xFrontiereMediane As Double = (xFrontiereGauche + xFrontiereDroite) / 2

        ' A point exactly on the median counts as the right half.
        Return If(x < xFrontiereMediane, -1, 1)
    End Function

    ' Indique si l'état précédent du plateau est inconnu ou s'il s'agit
    ' de la position de départ (barre et sorties vides).
    Private Function EstPositionDeDepartPourDes() As Boolean
        If _etatPrecedent Is Nothing OrElse _etatPrecedent.Count = 0 Then
            ' Premier échange : rien n'a encore été vidé
            Return True
        End If

        ' Une barre et des sorties non nulles indiquent un état avancé de la partie
        If _barrePrecedente.Item1 <> 0 OrElse _barrePrecedente.Item2 <> 0 OrElse
           _sortiesPrecedentes.Item1 <> 0 OrElse _sortiesPrecedentes.Item2 <> 0 Then
            Return False
        End If

        ' Position initiale : 2 dames en 24, 5 en 13, 3 en 8 et 5 en 6 pour un camp,
        ' et symétriquement (zone 25 - n) pour l'autre camp
        Dim damesAttendues As New Dictionary(Of Integer, Integer) From {
            {24, 2}, {13, 5}, {8, 3}, {6, 5}
        }
        For zone As Integer = 1 To 24
            Dim compte As (Integer, Integer) = (0, 0)
            ' TryGetValue leaves (0,0) for a zone missing from the previous state, so it must hold
            ' no checker to match.
            _etatPrecedent.TryGetValue(zone, compte)
            Dim damesBlanches As Integer = 0
            damesAttendues.TryGetValue(zone, damesBlanches)
            Dim damesNoires As Integer = 0
            ' The other side is read from zone 25 - zone. Zone 1 expects 2 of its checkers (from
            ' 24), and zone 19 expects 5 (from 6).
            damesAttendues.TryGetValue(25 - zone, damesNoires)
            If compte.Item1 <> damesBlanches OrElse compte.Item2 <> damesNoires Then Return False
        Next

        Return True
    End Function

    ' Marque la lecture du dé comme non fiable pour qu'elle ne soit pas transmise,
    ' et la retire des lectures douteuses de la dernière capture, sauf si l'autre
    ' dé a été lu avec la même valeur.
    Private Sub NePasTransmettreDe(selection As DiceCandidateEvaluation, autre As DiceCandidateEvaluation)
        Dim candidatDouteux As DiceCandidateEvaluation = selection
        If candidatDouteux Is Nothing OrElse candidatDouteux.Analysis Is Nothing Then Return

        candidatDouteux.Analysis.IsReliable = False

        Dim pips As Integer = candidatDouteux.Analysis.PipCount
        ' When the other die reads the same value, the doubtful value and its alternatives stay,
        ' because that die still carries them.
        If Not (autre IsNot Nothing AndAlso autre.Analysis IsNot Nothing AndAlso autre.Analysis.IsValid _
                AndAlso autre.Analysis.PipCount = pips) Then

            ' La lecture ne sera pas transmise : elle ne doit plus figurer
            ' parmi les valeurs douteuses de la dernière capture
            If _desDouteuxDerniereCapture IsNot Nothing Then
                _desDouteuxDerniereCapture.RemoveAll(Function(v) v = pips)
            End If
            If _alternativesDesDerniereCapture IsNot Nothing Then
                ' Any alternative containing the value on either side is removed.
                _alternativesDesDerniereCapture.RemoveAll(Function(alt) alt.Item1 = pips Or alt.Item2 = pips)
            End If
        End If

        If _unsMisEnDoute IsNot Nothing AndAlso _unsMisEnDoute.Contains(candidatDouteux) Then
            ' Filtering by reference drops every occurrence of the die. The counter below is
            ' lowered once and never below zero.
            _unsMisEnDoute = _unsMisEnDoute.Where(Function(c) c IsNot candidatDouteux).ToList()
            If _unsDouteuxDerniereCapture > 0 Then
                _unsDouteuxDerniereCapture -= 1
            End If
        End If
    End Sub

    ' Écarte, avant leur transmission à KPC, les lectures de dés invraisemblables :
    ' - dés partageant une zone du plateau inchangée ;
    ' - dés hors de la moitié du camp au trait ;
    ' - hors position de départ, deux dés placés chacun dans une moitié du plateau.
    Private Sub ControlerDesAvantLecture(selections As IReadOnlyList(Of DiceCandidateEvaluation))
        If selections Is Nothing OrElse selections.Count = 0 Then Return

        Dim autrePourSorties As Func(Of DiceCandidateEvaluation, DiceCandidateEvaluation) =
            Function(candidat As DiceCandidateEvaluation)
                ' Dé partageant une même zone du plateau (il ne peut y en avoir qu'un)
                ' - avéré, ou bien dé douteux non relu depuis sa capture
                Return selections.FirstOrDefault(
                    Function(s) s IsNot candidat AndAlso s IsNot Nothing AndAlso
                                s.Analysis IsNot Nothing AndAlso s.Analysis.IsValid AndAlso
                                CandidatEnZoneInchangee(s) AndAlso
                                (s.Analysis.IsReliable OrElse
                                 (_unsMisEnDoute IsNot Nothing AndAlso _unsMisEnDoute.Contains(s))))
            End Function

        ' The three passes run in this order on purpose. NePasTransmettreDe sets IsReliable to
        ' False and removes the die from _unsMisEnDoute, so a die discarded here no longer passes
        ' the filters of the later passes.
        For Each candidat In selections
            If candidat Is Nothing OrElse candidat.Analysis Is Nothing OrElse Not candidat.Analysis.IsValid OrElse
               Not CandidatEnZoneInchangee(candidat) Then Continue For

            Dim candidatJoueur As Boolean = candidat.Analysis.IsReliable
            Dim candidatAvecDoute As Boolean = _unsMisEnDoute IsNot Nothing AndAlso _unsMisEnDoute.Contains(candidat)
            If Not candidatJoueur AndAlso Not candidatAvecDoute Then Continue For

            ' Position apparente du dé
            CentreLecture(candidat)

            NePasTransmettreDe(candidat, autrePourSorties.Invoke(candidat))
        Next

        ' Un dé hors de la moitié du camp au trait n'est pas transmis
        Dim campAuTrait As Integer = CoteAttenduPourDes()
        If campAuTrait <> 0 Then

            ' Dés lus valides, avérés ou mis en doute
            Dim selectionnesLesMieuxNes As List(Of DiceCandidateEvaluation) =
                selections.Where(Function(s) s IsNot Nothing AndAlso s.Analysis IsNot Nothing AndAlso s.Analysis.IsValid AndAlso
                                             (s.Analysis.IsReliable OrElse
                                              (_unsMisEnDoute IsNot Nothing AndAlso _unsMisEnDoute.Contains(s)))).ToList()
            Dim mieuxNe As DiceCandidateEvaluation = selectionnesLesMieuxNes.
                                                     FirstOrDefault(Function(s) s.Analysis.CameraAlignedVectors IsNot Nothing)

            For Each candidat In selectionnesLesMieuxNes
                Dim p As Point2d = CentreLecture(candidat)
                Dim moitie As Integer = MoitiePlateau(p.X)
                If moitie = 0 OrElse moitie = campAuTrait OrElse mieuxNe Is Nothing Then Continue For

                NePasTransmettreDe(candidat, mieuxNe)
            Next
        End If

        ' Hors position de départ, les deux dés ne sont jamais l'un dans la moitié
        ' droite et l'autre dans la moitié gauche : s'il en reste deux ainsi placés,
        ' l'un des deux est écarté
        If Not EstPositionDeDepartPourDes() Then
            Dim selectionnesLesMieuxNes As List(Of DiceCandidateEvaluation) =
                selections.Where(Function(s) s IsNot Nothing AndAlso s.Analysis IsNot Nothing AndAlso s.Analysis.IsValid AndAlso
                                             (s.Analysis.IsReliable OrElse
                                              (_unsMisEnDoute IsNot Nothing AndAlso _unsMisEnDoute.Contains(s)))).ToList()
            ' This only applies with exactly two dice. With one or three, nothing is discarded
            ' here.
            If selectionnesLesMieuxNes.Count = 2 Then
                Dim p0 As Point2d = CentreLecture(selectionnesLesMieuxNes(0))
                Dim p1 As Point2d = CentreLecture(selectionnesLesMieuxNes(1))

                Dim moitiePlateau0 As Integer = MoitiePlateau(p0.X)
                Dim moitiePlateau1 As Integer = MoitiePlateau(p1.X)
                ' Exit Sub is only acceptable because this is the last pass. Moving this block
                ' above another pass would skip that pass.
                If moitiePlateau0 = 0 OrElse moitiePlateau1 = 0 OrElse moitiePlateau0 = moitiePlateau1 Then Exit Sub

                Dim transcriptionDeLouverture As Func(Of DiceCandidateEvaluation, String) =
                    Function(s As DiceCandidateEvaluation) As String
                        Dim signes As List(Of String) = New List(Of String)

                        ' Raisons de soupçonner la lecture du dé
                        If CandidatDeSurDame(s.Candidate) Then
                            signes.Add("dame validée sous lui (gardé car décentrée)")
                        End If

                        If s.Analysis.PipCount = 1 Then
                            signes.Add("lu « 1 »")
                        End If

                        Return String.Join(" ; ", signes)
                    End Function
                Dim raison0 As String = transcriptionDeLouverture.Invoke(selectionnesLesMieuxNes(0))
                Dim raison1 As String = transcriptionDeLouverture.Invoke(selectionnesLesMieuxNes(1))
                ' Signs are counted by splitting on ";". A new sign whose text contains ";" would
                ' be counted more than once.
                Dim nombreDeRaisons0 As Integer = If(raison0 = "", 0, raison0.Split(";"c).Length)
                Dim nombreDeRaisons1 As Integer = If(raison1 = "", 0, raison1.Split(";"c).Length)

                Dim miseEnPrison As DiceCandidateEvaluation = Nothing
                ' On a tie in signs and in MaxResponse, miseEnPrison stays Nothing and both dice
                ' are kept.
                If nombreDeRaisons0 > nombreDeRaisons1 Then
                    miseEnPrison = selectionnesLesMieuxNes(0)
                ElseIf nombreDeRaisons1 > nombreDeRaisons0 Then
                    miseEnPrison = selectionnesLesMieuxNes(1)
                ElseIf selectionnesLesMieuxNes(0).Analysis.MaxResponse <> selectionnesLesMieuxNes(1).Analysis.MaxResponse Then
                    ' À égalité d'indices, le dé dont la réponse est la plus faible est écarté.
                    ' Ex. 14:53:08.580, cas d'un 5 engagé entre l'index et le pouce derrière un 6
                    ' parallèle à la planche.
                    Dim moulindif As Integer = If(selectionnesLesMieuxNes(0).Analysis.MaxResponse < selectionnesLesMieuxNes(1).Analysis.MaxResponse, 0, 1)
                    miseEnPrison = selectionnesLesMieuxNes(moulindif)

                    Dim transcriptionIndifferente As String = $"indices à égalité, réponse {selectionnesLesMieuxNes(moulindif).Analysis.MaxResponse:F2} contre " &
                                                              $"{selectionnesLesMieuxNes(1 - moulindif).Analysis.MaxResponse:F2} pour l'autre dé"
                End If

                If miseEnPrison IsNot Nothing Then
                    Dim biffToutNet As DiceCandidateEvaluation = If(miseEnPrison Is selectionnesLesMieuxNes(0), selectionnesLesMieuxNes(1), selectionnesLesMieuxNes(0))

                    CentreLecture(miseEnPrison)
                    NePasTransmettreDe(miseEnPrison, biffToutNet)
                End If
            End If
        End If
    End Sub

    ' Indique si une tache lue au centre donné ne peut pas être le reflet d'une dame :
    ' trop loin de tout slot, ou à une place où aucune dame n'est possible.
    Private Function RefletDeDameImpossible(centre As Point2d, ByRef raison As String) As Boolean
        raison = ""
        If _warpCalibration Is Nothing Then Return False

        Dim hauteurSlot As Integer = CInt(_warpCalibration.SlotHeight)
        If hauteurSlot <= 0 Then Return False

        ' Example: a slot height of 50 px gives at most 20 px from the nearest slot centre.
        Dim distanceMax As Double = 0.4 * hauteurSlot
        Dim distance As Double = DistanceAuCentreDeSlotLePlusProche(centre, hauteurSlot)
        If distance > distanceMax Then
            raison = $"pleine surface : {distance:F0} px du centre de slot le plus proche (> {distanceMax:F0})"
            Return True
        End If

        Dim damesAttendues(,) As Integer = _damesAttenduesPourDes
        Dim damesMaximum(,) As Integer = _damesMaximumPourDes
        Dim campImmobile As Integer = _campImmobilePourDes
        Dim campAuTrait As Integer = _campAuTraitPourDes
        ' The level test needs both sides known and distinct. Otherwise only the distance test
        ' applies.
        If damesAttendues IsNot Nothing AndAlso damesMaximum IsNot Nothing AndAlso campImmobile <> 0 AndAlso
           campAuTrait <> 0 AndAlso campImmobile <> campAuTrait Then
            Dim slot As (Integer, Integer) = SlotLePlusProche(centre, hauteurSlot)
            ' A place is impossible only when its level is at or above both the expected count of
            ' the side not moving and the maximum count of the side on move. Example: expected 3,
            ' maximum 4, level 4 is impossible and level 3 is possible.
            If slot.Item1 >= 1 AndAlso slot.Item1 <= 24 AndAlso
               slot.Item2 >= damesAttendues(slot.Item1, campImmobile) AndAlso
               slot.Item2 >= damesMaximum(slot.Item1, campAuTrait) Then
                raison = $"zone {slot.Item1} étage {slot.Item2} : aucune dame possible à cette place (partie d'avant le coup)"
                Return True
            End If
        End If

        Return False
    End Function

    ' Centre du dé lu : celui de l'analyse si elle existe, sinon celui du candidat
    Private Shared Function CentreLecture(selection As DiceCandidateEvaluation) As Point2d
        ' Without an analysis, the candidate's centre is read, so selection and its Candidate must
        ' not be Nothing.
        If selection.Analysis IsNot Nothing Then
            Return New Point2d(CDbl(selection.Analysis.Center.X), CDbl(selection.Analysis.Center.Y))
        Else
            Return New Point2d(CDbl(selection.Candidate.Center.X), CDbl(selection.Candidate.Center.Y))
        End If
    End Function

    ' Relit en 6 les 4 ou 5 dont les six points candidats forment deux rangées régulières,
    ' puis, si tous les 6 lus sont réguliers, retire le 6 des lectures douteuses
    Private Sub ReluOuConfirmerSixReguliers(selections As IReadOnlyList(Of DiceCandidateEvaluation))
        If selections Is Nothing Then Return

        ' The largest of the four average dimensions is used, so a die seen narrower on one axis
        ' does not tighten the limits.
        Dim tailleDe As Double = (New Double() {_warpCalibration.Dice1AverageWidth, _warpCalibration.Dice1AverageHeight,
                                                _warpCalibration.Dice2AverageWidth, _warpCalibration.Dice2AverageHeight}).Max()
        If tailleDe <= 0 Then
            ' Example: a slot height of 50 px gives a die size of 30 px.
            tailleDe = _warpCalibration.SlotHeight * 0.6
        End If
        If tailleDe <= 0 Then Return

        Dim sixReguliers As Integer = 0
        Dim sixIrreguliers As Integer = 0
        For Each selection In selections
            If selection Is Nothing OrElse selection.Analysis Is Nothing Then Continue For
            Dim analyse As DicePipAnalysis = selection.Analysis
            If Not analyse.IsValid Then Continue For

            ' An exception on one die only drops that die from the tally. The other dice are still
            ' counted.
            Try
                If analyse.PipCount = 4 OrElse analyse.PipCount = 5 Then
                    If analyse.CandidatePoints IsNot Nothing AndAlso analyse.CandidatePoints.Count = 6 Then
                        Dim erreurCandidats As Double = Double.NaN
                        Dim ecartCandidats As Double = MesureRangeesSix(analyse.CandidatePoints, erreurCandidats)
                        ' With a die size of 30 px, the regularity error must be at most 2.25 px
                        ' and the mean gap between neighbouring pips at most 6.9 px.
                        If Not Double.IsNaN(ecartCandidats) AndAlso
                           erreurCandidats <= FractionErreurRangeesSixRegulier * tailleDe AndAlso
                           ecartCandidats <= FractionEcartRangeeSixMax * tailleDe Then
                            Dim valeurLue As Integer = analyse.PipCount
                            ' Rereading happens before the tally, so a 4 or 5 reread as 6 is
                            ' counted as a regular 6 just below.
                            analyse.Points = New List(Of Point2f)(analyse.CandidatePoints)
                            analyse.PipCount = 6
                        End If
                    End If
                End If

                If analyse.PipCount <> 6 OrElse analyse.Points Is Nothing OrElse analyse.Points.Count <> 6 Then Continue For

                Dim erreur As Double = Double.NaN
                Dim ecart As Double = MesureRangeesSix(analyse.Points, erreur)
                If Not Double.IsNaN(ecart) AndAlso
                   erreur <= FractionErreurRangeesSixRegulier * tailleDe AndAlso
                   ecart <= FractionEcartRangeeSixMax * tailleDe Then
                    sixReguliers += 1
                Else
                    sixIrreguliers += 1
                End If
            Catch ex As Exception
            End Try
        Next

        ' The 6 is cleared from the doubtful readings only when at least one regular 6 was found
        ' and no irregular 6 was found.
        If sixReguliers <> 0 AndAlso sixIrreguliers <= 0 Then
            Dim sixRetires As Boolean = _desDouteuxDerniereCapture IsNot Nothing AndAlso
                                        _desDouteuxDerniereCapture.RemoveAll(Function(v) v = 6) > 0
            ' Only alternatives whose first value is 6 and whose second is below 6 are removed.
            Dim alternativesRetirees As Integer = If(_alternativesDesDerniereCapture IsNot Nothing,
                                                     _alternativesDesDerniereCapture.RemoveAll(Function(alt) alt.Item1 = 6 AndAlso alt.Item2 < 6), 0)
        End If
    End Sub

    Private Sub CorrigerSixAvecFaceDeCote(selections As IReadOnlyList(Of DiceCandidateEvaluation))
    End Sub

    Private Shared Function EcartRangeesSix(points As IReadOnlyList(Of Point2f)) As Double
        Dim erreur As Double = Double.NaN
        ' Only the mean gap is returned. The regularity error is dropped.
        Return MesureRangeesSix(points, erreur)
    End Function

    ' Cherche la meilleure répartition des six points en deux rangées parallèles de trois ;
    ' renvoie l'écart moyen entre points voisins d'une rangée et, dans erreurMin,
    ' l'erreur de régularité de cette répartition
    Private Shared Function MesureRangeesSix(points As IReadOnlyList(Of Point2f), ByRef erreurMin As Double) As Double
        erreurMin = Double.NaN
        If points Is Nothing OrElse points.Count <> 6 Then Return Double.NaN

        Dim meilleureErreur As Double = Double.MaxValue
        Dim ecart As Double = Double.NaN
        ' The 20 three-point subsets of six are each tried as one row with the rest as the other,
        ' so every split is scored twice, once from each side. With six orders per row, that gives
        ' 720 pairs of row orders.
        For Each rangee As List(Of Point2f) In CombinaisonsPointsDe(points, 3)
            Dim autreRangee As List(Of Point2f) = points.Where(Function(p) Not rangee.Contains(p)).ToList()
            If autreRangee.Count <> 3 Then Continue For

            For Each ordre As List(Of Point2f) In PermutationsPointsDe(rangee)
                ' Row error is how far the middle point lies from the midpoint of the two ends. It
                ' is zero for three evenly spaced collinear points.
                Dim erreurRangee As Double = DistancePointsDe(ordre(1), MilieuPointsDe(ordre(0), ordre(2)))
                For Each ordreAutre As List(Of Point2f) In PermutationsPointsDe(autreRangee)
                    Dim erreurAutre As Double = DistancePointsDe(ordreAutre(1), MilieuPointsDe(ordreAutre(0), ordreAutre(2)))
                    ' This is the length of (o0 - o2) - (a0 - a2). It is zero only when both rows
                    ' have the same end-to-end vector in the same direction. Rows
                    ' (0,0),(1,0),(2,0) and (0,1),(1,1),(2,1) score 0 in total with a gap of 1.
                    Dim erreurParallele As Double = Math.Sqrt(Math.Pow(CDbl(ordre(0).X - ordreAutre(0).X - (ordre(2).X - ordreAutre(2).X)), 2) +
                                                              Math.Pow(CDbl(ordre(0).Y - ordreAutre(0).Y - (ordre(2).Y - ordreAutre(2).Y)), 2))
                    Dim erreurTotale As Double = erreurRangee + erreurAutre + erreurParallele
                    If erreurTotale < meilleureErreur Then
                        meilleureErreur = erreurTotale
                        ecart = (DistancePointsDe(ordre(0), ordre(1)) + DistancePointsDe(ordre(1), ordre(2)) +
                                 DistancePointsDe(ordreAutre(0), ordreAutre(1)) + DistancePointsDe(ordreAutre(1), ordreAutre(2))) / 4
                    End If
                Next
            Next
        Next

        If meilleureErreur < Double.MaxValue Then
            erreurMin = meilleureErreur
        End If
        Return ecart
    End Function

    ' Erreur de forme des quatre points par rapport à un carré ; renvoie dans cote
    ' la longueur moyenne du côté du meilleur ordre trouvé
    Private Shared Function ErreurCarre(quatre As IReadOnlyList(Of Point2f), ByRef cote As Double) As Double
        Dim meilleureErreur As Double = Double.MaxValue
        cote = 0
        ' The first point stays fixed and the other three are permuted, so each of the 6 orders is
        ' tried as a closed outline. A unit square scores 0: sides of 1, both diagonals √2.
        For Each ordre As List(Of Point2f) In PermutationsPointsDe(quatre.Skip(1).ToList())
            Dim sommets As New List(Of Point2f) From {quatre(0)}
            sommets.AddRange(ordre)
            Dim cotes As Double() = Enumerable.Range(0, 4).Select(Function(i) DistancePointsDe(sommets(i), sommets((i + 1) Mod 4))).ToArray()
            Dim coteMoyen As Double = cotes.Average()
            ' This test also rejects a NaN mean. If every order is rejected, the result stays
            ' Double.MaxValue and cote stays 0.
            If Not (coteMoyen <= 0) Then
                Dim diagonale1 As Double = DistancePointsDe(sommets(0), sommets(2))
                Dim diagonale2 As Double = DistancePointsDe(sommets(1), sommets(3))
                Dim erreur As Double = (cotes.Max() - cotes.Min()) / coteMoyen +
                                       Math.Abs(diagonale1 - diagonale2) / coteMoyen +
                                       Math.Abs((diagonale1 + diagonale2) / 2 / coteMoyen - Math.Sqrt(2))
                If erreur < meilleureErreur Then
                    meilleureErreur = erreur
                    cote = coteMoyen
                End If
            End If
        Next
        Return meilleureErreur
    End Function

    Private Shared Function DistancePointsDe(p As Point2f, q As Point2f) As Double
        Return Math.Sqrt(Math.Pow(CDbl(p.X - q.X), 2) + Math.Pow(CDbl(p.Y - q.Y), 2))
    End Function

    Private Shared Function MilieuPointsDe(p As Point2f, q As Point2f) As Point2f
        Return New Point2f((p.X + q.X) / 2.0F, (p.Y + q.Y) / 2.0F)
    End Function

    ' Indique si un point candidat écarté de la lecture a une réponse
    ' relative au moins égale au seuil
    Private Shared Function PointEcarteFort(analyse As DicePipAnalysis, seuil As Double) As Boolean
        ' A MaxResponse of zero or below returns False, which also avoids a division by zero.
        If analyse Is Nothing OrElse analyse.CandidatePoints Is Nothing OrElse analyse.CandidatePeakValues Is Nothing OrElse
           analyse.MaxResponse <= 0 Then Return False

        ' The loop stops at the shorter of the two lists, so a peak value is always paired with
        ' the point at the same index.
        For i As Integer = 0 To Math.Min(analyse.CandidatePoints.Count, analyse.CandidatePeakValues.Count) - 1
            Dim pointCandidat As Point2f = analyse.CandidatePoints(i)
            ' Candidate points are compared exactly with the kept points, so a kept point shifted
            ' by any amount counts as set aside.
            If analyse.Points Is Nothing OrElse Not analyse.Points.Any(Function(p) p = pointCandidat) Then
                ' Example: a peak of 0.4 against a MaxResponse of 0.8 gives 0.5. This passes a
                ' threshold of 0.5.
                If analyse.CandidatePeakValues(i) / analyse.MaxResponse >= seuil Then Return True
            End If
        Next

        Return False
    End Function
#End Region

End Class
