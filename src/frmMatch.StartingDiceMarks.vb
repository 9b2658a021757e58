Imports OpenCvSharp


Partial Public Class frmMatch
    Inherits Form

    ' =====================================================================
    '  Candidats avant le coup, notés à la détection des dés
    '  ------------------------------------------------------------------
    '  Pour chaque candidat, on note sa position, son score et le marquage
    '  de sa zone. Ces notes servent ensuite à situer les candidats d'après
    '  le coup.
    ' =====================================================================
    Private ReadOnly _candidatsAvantCoup As List(Of (X As Integer, Y As Integer, Score As Double, ZoneInchangee As Boolean))
    Private ReadOnly _verrouCandidatsAvantCoup As Object

    Private Sub OublierCandidatsAvantCoup()
        SyncLock _verrouCandidatsAvantCoup
            _candidatsAvantCoup.Clear()
        End SyncLock
    End Sub

    Private Function CandidatEnZoneInchangee(e As DiceCandidateEvaluation) As Boolean
        If e Is Nothing OrElse e.Candidate Is Nothing Then Return False
        Dim x As Integer = e.Candidate.Center.X
        Dim y As Integer = e.Candidate.Center.Y
        SyncLock _verrouCandidatsAvantCoup
            For Each c In _candidatsAvantCoup
                ' With duplicate positions, the first noted entry decides.
                If c.X = x AndAlso c.Y = y Then Return Not c.ZoneInchangee
            Next
        End SyncLock
        ' Position absente des candidats notés : la zone reste présumée
        ' marquée.
        Return False
    End Function

    ''' <summary>
    ''' Note un candidat avant le coup : sa position, son score et le
    ''' marquage de sa zone (fraction d'au moins 0.1 à cette position).
    ''' </summary>
    Private Sub NoterCandidatAvantCoup(
            fractions As Mat, position As OpenCvSharp.Point, score As Double)
        If fractions Is Nothing OrElse fractions.Empty Then Return
        ' Positions outside the fractions image are not noted at all.
        If position.X < 0 OrElse position.Y < 0 OrElse
            position.X >= fractions.Cols OrElse position.Y >= fractions.Rows Then Return
        ' A zone counts as marked when its fraction at this pixel is at least 0.1.
        Dim farineux As Boolean = fractions.At(Of Single)(position.Y, position.X) >= 0.1
        ' Hors zone marquée, le score est divisé par 0.1 pour rester
        ' comparable aux scores des zones marquées.
        Dim scoreND As Double = If(farineux, score, score / 0.1)
        SyncLock _verrouCandidatsAvantCoup
            _candidatsAvantCoup.Add((position.X, position.Y, scoreND, farineux))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Établit le rang BRUT de chaque candidat sélectionné : sa position
    ''' dans la liste des candidats notés avant le coup, triée par score
    ''' décroissant (1 = meilleur score), sans comparaison avec les scores
    ''' d'après le coup.
    ''' </summary>
    Private Sub TracerRangSansComparaison(selections As List(Of DiceCandidateEvaluation))
        If selections Is Nothing OrElse selections.Count = 0 Then Return

        Dim avant As List(Of (X As Integer, Y As Integer, Score As Double, ZoneInchangee As Boolean))
        SyncLock _verrouCandidatsAvantCoup
            ' The list is sorted into a copy under the lock, so the ranking never reads a list
            ' that is changing.
            avant = _candidatsAvantCoup _
                .OrderByDescending(Function(c) c.Score).ToList()
        End SyncLock
        If avant.Count = 0 Then Return

        Dim messages As New List(Of String)
        Dim rangs As New List(Of Integer)
        Dim meilleurScore As Double = Double.MaxValue

        For Each e In selections
            If e Is Nothing OrElse e.Candidate Is Nothing Then Continue For
            Dim cx As Integer = e.Candidate.Center.X
            Dim cy As Integer = e.Candidate.Center.Y

            ' Rang brut du pixel du candidat dans la liste de tous les
            ' candidats notés avant le coup.
            Dim ir As Integer = avant.FindIndex(Function(c) c.X = cx AndAlso c.Y = cy) + 1
            If ir <= 0 Then
                messages.Add($"#{e.GeographicRank} ({cx};{cy}) hors liste")
                Continue For
            End If

            Dim porteur As (X As Integer, Y As Integer, Score As Double, ZoneInchangee As Boolean) = avant(ir - 1)
            rangs.Add(ir)
            ' This keeps the lowest score among the selected candidates found in the list.
            meilleurScore = Math.Min(meilleurScore, porteur.Score)
            messages.Add($"#{e.GeographicRank} ({cx};{cy}) rang brut {ir}{If(porteur.ZoneInchangee, "", " [zone inchangée]")}")
        Next

        If rangs.Count = 0 Then Return
        Dim nDepasses As Integer = avant.Where(Function(c) c.Score > meilleurScore).ToList().Count

    End Sub

    ' --- Position de départ attendue --------------------------------------
    ' Par zone (1 à 24) : dames et total des dames de la position de
    ' départ attendue. Le total sert à situer les slots occupés au départ.

    ''' <summary>
    ''' Requalification a posteriori d'un cercle que la détection avait
    ''' rejeté comme fond, alors qu'il marque l'arrivée d'une dame du joueur
    ''' au premier slot libre de sa pile. Le cercle n'est retenu que s'il
    ''' est de la couleur du joueur, peu chargé de fond, bien centré dans
    ''' le slot, et si le slot a nettement changé de couleur.
    ''' </summary>
    Private Function DameRejeteeFondRendue(
            zone As CheckerDetector.ZoneDetectionResult, k As Integer,
            r As Rect,
            connu As Integer, detecte As Integer,
            couleurJoueur As Integer,
            connuAuDessus As Integer, detecteAuDessus As Integer,
            nClair As Integer, nFonce As Integer,
            ecartCouleur As Double,
            positionSure As Boolean,
            ByRef texte As String) As Boolean
        If Not positionSure Then Return False
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then Return False
        ' Both the slot and the one above must be empty in both the known and the detected state.
        If connu <> 0 OrElse detecte <> 0 OrElse
                connuAuDessus <> 0 OrElse detecteAuDessus <> 0 Then Return False
        If k < 0 OrElse k >= zone.Slots.Count Then Return False
        Dim s As CheckerDetector.SlotDetectionResult = zone.Slots(k)
        If s.CercleRejeteFond.Radius <= 0 Then Return False
        ' The first free slot's index equals the number of the player's checkers in the zone. With
        ' nClair = 3, only slot 3 qualifies for the light player.
        Dim indexPremierLibre As Integer = If(couleurJoueur = 1, nClair, nFonce)
        Dim autreNombre As Integer = If(couleurJoueur = 1, nFonce, nClair)
        ' Le slot doit être le premier libre de la pile du joueur, sans
        ' dame adverse dans la zone.
        If autreNombre <> 0 OrElse k <> indexPremierLibre Then Return False
        ' The slot just below must already hold the player's colour, so the pile is contiguous.
        If k > 0 AndAlso zone.Slots(k - 1).Etat <> couleurJoueur Then Return False
        ' Garanties de la détection de la dame rendue.
        Dim nonConforme As String = ""
        If ecartCouleur < 40.0 Then
            nonConforme =
                $"écart couleur {ecartCouleur:F0} < {40.0:F0}"
        End If
        Dim p1 As Integer = s.PixelsP1Rejete
        Dim p2 As Integer = s.PixelsP2Rejete
        ' A tie in pixel counts gives 0, which never matches a player colour.
        Dim couleurRejetee As Integer = If(p2 > p1, 2, If(p1 > p2, 1, 0))
        If nonConforme = "" AndAlso couleurRejetee <> couleurJoueur Then
            nonConforme = $"cercle rejeté pas de la couleur du joueur (P1={p1} P2={p2})"
        End If
        If nonConforme = "" Then
            ' A negative background fraction is rejected just like one above 40%.
            If s.FractionFondRejet < 0 OrElse
                    s.FractionFondRejet > 0.4 Then
                nonConforme =
                    $"{Math.Max(0.0, s.FractionFondRejet):P0} de fond dans le disque (maximum {0.4:P0})"
            End If
        End If
        ' The circle is measured from the centre of the slot rectangle r. With r.Height = 100, it
        ' may be off by at most 35 px.
        Dim dist As Double = Math.Sqrt((s.CercleRejeteFond.Center.X - r.Width / 2) ^ 2 + (s.CercleRejeteFond.Center.Y - r.Height / 2) ^ 2)
        If nonConforme = "" AndAlso dist > 0.35 * r.Height Then
            nonConforme =
                $"cercle décentré de {dist:F0} px (maximum {0.35 * r.Height:F0})"
        End If
        If nonConforme <> "" Then Return False
        ' The slot is rewritten only after every check has passed. On rejection, the slot and
        ' texte are left untouched.
        s.Etat = couleurJoueur
        s.Cercle = s.CercleRejeteFond
        s.PixelsP1 = p1
        s.PixelsP2 = p2
        s.CercleCouleurInconnue = False
        texte = texte &
            $" -> DAME RENDUE ({If(couleurJoueur = 1, "claire", "foncée")}) : cercle rejeté comme fond " &
            $"({s.FractionFondRejet:P0} de fond, P1={p1} P2={p2}) au premier slot libre de la pile du joueur, " &
            $"slot nettement changé (écart couleur ≥ {40.0:F0}) : arrivée"
        Return True
    End Function

    ''' <summary>
    ''' Relève les dés posés au départ de la partie. Les candidats qui
    ''' empiètent sur une dame, débordent sur la case d'une dame de la
    ''' position attendue, ou tombent dans une zone du logo sans référence
    ''' valable sont ignorés. Renvoie les points des dés retenus, séparés
    ''' par des virgules, ou une chaîne vide.
    ''' </summary>
    Private Function DesPosesAuDepart(analysisSrc As Mat,
            zones As List(Of CheckerDetector.ZoneDetectionResult),
            Optional xgidDepart As DepartXgid = Nothing) As String
        If analysisSrc Is Nothing OrElse analysisSrc.Empty() Then Return ""
        ' Marks are cleared before the height check but after the empty-image check, so an empty
        ' image leaves the previous marks in place.
        EffacerMarquesDesDepart()
        Try
            Dim hauteurSlot As Double = _warpCalibration.SlotHeight
            If hauteurSlot <= 0 Then Return ""

            ' Nombre de dames attendues par zone
            Dim occupes(24) As Integer
            For zone As Integer = 1 To 24
                If xgidDepart IsNot Nothing Then
                    ' With a starting XGID position, both colours in the camera zone mapped by
                    ' ZoneJeuCamera are counted.
                    Dim dames As (Integer, Integer) = DamesXgid(xgidDepart.Position, ZoneJeuCamera(zone))
                    occupes(zone) = dames.Item1 + dames.Item2
                Else
                    Dim attendu As (Dames As Integer, Total As Integer)
                    occupes(zone) = If(PositionDepartAttendue.TryGetValue(zone, attendu), attendu.Total, 0)
                End If
            Next

            ' Centres et rayons des dames : détectées, puis attendues
            Dim centres As New List(Of Point2d)
            Dim rayons As New List(Of Double)
            If zones IsNot Nothing Then
                For Each z In zones
                    If z.NumeroZone >= 1 AndAlso z.NumeroZone <= 24 Then
                        For v As Integer = 0 To z.Slots.Count - 1
                            Dim sl As CheckerDetector.SlotDetectionResult = z.Slots(v)
                            If sl.Etat = 1 OrElse sl.Etat = 2 OrElse sl.Etat = 3 Then
                                ' Only the first five slots of a zone are considered, and only up
                                ' to the expected count. With 2 expected checkers, slots 0 and 1
                                ' count, and a checker seen in slot 2 is not treated as an
                                ' obstacle.
                                If v < Math.Min(occupes(z.NumeroZone), 5) Then
                                    If sl.Cercle.Radius > 0 Then
                                        centres.Add(CentreCercleSlotGlobal(z.NumeroZone, v, sl))
                                        rayons.Add(sl.Cercle.Radius)
                                    Else
                                        Dim rs As Rect = ReferenceDecor.RectangleSlot(_warpCalibration, z.NumeroZone, v)
                                        If rs.Width <= 0 OrElse rs.Height <= 0 Then
                                            centres.Add(CentreCercleSlotGlobal(z.NumeroZone, v, sl))
                                            ' When no circle is found, the checker radius is
                                            ' estimated as 0.42 of the slot height, for example 42
                                            ' px for a 100 px slot.
                                            rayons.Add(0.42 * _warpCalibration.HauteurSlotZone(z.NumeroZone))
                                        Else
                                            centres.Add(New Point2d(rs.X + rs.Width / 2, rs.Y + rs.Height / 2))
                                            rayons.Add(0.42 * rs.Height)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End If

            ' Expected checker slots are added even when already detected above. Duplicates are
            ' harmless because only the nearest centre is used.
            For zone As Integer = 1 To 24
                For slot As Integer = 0 To Math.Min(occupes(zone), 5) - 1
                    Dim rs As Rect = ReferenceDecor.RectangleSlot(_warpCalibration, zone, slot)
                    If rs.Width > 0 AndAlso rs.Height > 0 Then
                        centres.Add(New Point2d(rs.X + rs.Width / 2, rs.Y + rs.Height / 2))
                        rayons.Add(0.42 * rs.Height)
                    End If
                Next
            Next

            ' Cases des dames de la position attendue
            Dim cases As New List(Of (Zone As Integer, Slot As Integer, Cadre As Rect))
            For zone As Integer = 1 To 24
                For slot As Integer = 0 To Math.Min(occupes(zone), 5) - 1
                    Dim rs As Rect = ReferenceDecor.RectangleSlot(_warpCalibration, zone, slot)
                    If rs.Width > 0 AndAlso rs.Height > 0 Then
                        cases.Add((zone, slot, rs))
                    End If
                Next
            Next

            ' With a slot height of 100 px, the half-die is 30 px and the tolerance 5 px. A
            ' candidate is then rejected when it lies closer than radius + 25 px to a checker
            ' centre, which is 67 px for a 42 px radius.
            Dim demiDe As Double = 0.3 * hauteurSlot
            Dim tolerance As Double = 0.05 * hauteurSlot
            Dim detections As List(Of DiceDetectionResult) = Nothing
            ' The occupancy table is exposed only while DetecterDes runs below, and the Finally
            ' clears it even if detection throws, so no later call sees a stale copy.
            _slotsOccupesDepartPourDes = CType(occupes.Clone(), Integer())
            Try
                Using copie As Mat = analysisSrc.Clone()
                    ' DetecterDes receives analysisSrc and a separate copy; the copy is disposed
                    ' as soon as the call returns.
                    detections = DetecterDes(analysisSrc, copie, 40, Nothing, False)
                End Using
            Finally
                _slotsOccupesDepartPourDes = Nothing
            End Try
            If detections Is Nothing OrElse detections.Count = 0 Then Return ""

            Dim evaluations As List(Of DiceCandidateEvaluation) = EvaluerCandidatsDes(analysisSrc, detections)
            Dim logoSansReference As Boolean = _warpCalibration IsNot Nothing AndAlso
                _warpCalibration.ZonesLogoUtilisees() AndAlso
                Not _warpCalibration.ReferenceLogoValide(CheminProfilReferenceLogo())
            Dim points As New List(Of String)
            Dim retenus As New List(Of Point2d)

            For Each evaluation In evaluations
                If evaluation Is Nothing OrElse evaluation.Analysis Is Nothing Then Continue For
                Dim analyse As DicePipAnalysis = evaluation.Analysis
                ' Only valid, reliable analyses with 2 to 6 pips are kept; a count of 1 is dropped
                ' here.
                If Not (analyse.IsValid AndAlso analyse.IsReliable AndAlso
                        analyse.PipCount >= 2 AndAlso analyse.PipCount <= 6) Then Continue For
                Dim cx As Double = analyse.Center.X
                Dim cy As Double = analyse.Center.Y

                ' Distance au centre de dame le plus proche
                Dim distanceDame As Double = Double.MaxValue
                For Each c In centres
                    distanceDame = Math.Min(distanceDame, Math.Sqrt((c.X - cx) ^ 2 + (c.Y - cy) ^ 2))
                Next

                Dim ignore As Boolean = False
                Dim motif As String = ""

                ' Empiètement sur une dame
                Dim marge As Double = Double.MaxValue
                Dim distanceProche As Double = 0
                Dim rayonProche As Double = 0
                For idx As Integer = 0 To centres.Count - 1
                    Dim centre As Point2d = centres(idx)
                    Dim dist As Double = Math.Sqrt((centre.X - cx) ^ 2 + (centre.Y - cy) ^ 2)
                    Dim ecart As Double = dist - rayons(idx)
                    If ecart < marge Then
                        marge = ecart
                        distanceProche = dist
                        rayonProche = rayons(idx)
                    End If
                Next
                ' The margin is distance minus radius, so this is dist < radius + demiDe -
                ' tolerance.
                If marge < demiDe - tolerance Then
                    ignore = True
                    motif = $"empiète sur une dame : à {distanceProche:F0} px de son centre, minimum {rayonProche + demiDe - tolerance:F0} " &
                        $"(rayon de la dame {rayonProche:F0} + demi-dé {demiDe:F0} - tolérance {tolerance:F0}), reflet sur la dame."
                End If

                ' Débordement sur la case d'une dame attendue
                If Not ignore AndAlso cases.Count > 0 Then
                    Dim demiCote As Double = demiDe - tolerance
                    Dim debord As Double = 0
                    ' The default tuple is all zeros. It is only read when debord > 0, and that
                    ' guarantees a case was assigned.
                    Dim caseTouchee As (Zone As Integer, Slot As Integer, Cadre As Rect) = Nothing
                    For Each cs In cases
                        Dim rc As Rect = cs.Cadre
                        ' The die is modelled as a square of half-side demiCote around its centre.
                        ' The overlap with each case rectangle is measured on each axis.
                        Dim chevauchementX As Double = Math.Min(cx + demiCote, rc.X + rc.Width) - Math.Max(cx - demiCote, rc.X)
                        Dim chevauchementY As Double = Math.Min(cy + demiCote, rc.Y + rc.Height) - Math.Max(cy - demiCote, rc.Y)
                        If chevauchementX <= 0 OrElse chevauchementY <= 0 Then Continue For
                        ' The overlap depth is the smaller of the two axis overlaps. The case with
                        ' the deepest overlap is reported, and any positive overlap rejects the
                        ' candidate.
                        Dim recouvrement As Double = Math.Min(chevauchementX, chevauchementY)
                        If recouvrement > debord Then
                            debord = recouvrement
                            caseTouchee = cs
                        End If
                    Next
                    If debord > 0 Then
                        ignore = True
                        motif = $"déborde de {debord:F0} px sur la case de la zone {caseTouchee.Zone} slot {caseTouchee.Slot} " &
                            $"(x {caseTouchee.Cadre.X} à {caseTouchee.Cadre.X + caseTouchee.Cadre.Width}, " &
                            $"y {caseTouchee.Cadre.Y} à {caseTouchee.Cadre.Y + caseTouchee.Cadre.Height} ; " &
                            $"demi-côté du dé {demiCote:F0} px), place d'une dame de la position attendue : reflet sur la dame."
                    End If
                End If

                ' Zone du logo sans référence valable
                If Not ignore AndAlso logoSansReference Then
                    For logo As Integer = 0 To 1
                        ' Logo zones are indexed 0 and 1. This test runs only when logo zones are
                        ' used and their reference is not valid.
                        If _warpCalibration.ZoneLogo(logo).Contains(CSng(cx), CSng(cy)) Then
                            ignore = True
                            motif = $"dans la zone du logo {logo}, sans référence du logo valable : décor probable " &
                                "(la référence sera prise sur ce départ s'il est conforme)."
                            Exit For
                        End If
                    Next
                End If

                If ignore Then
                    NoterMarqueDeDepart(cx, cy, analyse.PipCount, False, distanceDame)
                Else
                    ' Un seul dé retenu par emplacement
                    Dim dejaVu As Boolean = False
                    For Each p In retenus
                        ' Two dice closer than half a slot height, for example 50 px with a 100 px
                        ' slot, count as one. The first in evaluation order is kept, and later
                        ' ones are dropped without any mark.
                        If Math.Sqrt((p.X - cx) ^ 2 + (p.Y - cy) ^ 2) < 0.5 * hauteurSlot Then
                            dejaVu = True
                            Exit For
                        End If
                    Next
                    If Not dejaVu Then
                        retenus.Add(New Point2d(cx, cy))
                        ' -1 stands for "no checker centre known". The drawing shows it as 0 px.
                        NoterMarqueDeDepart(cx, cy, analyse.PipCount, True, If(distanceDame = Double.MaxValue, -1.0, distanceDame))
                        Dim marque As BoardPanel.MarqueDeDepart? = PositionDeSurPlateau(cx, cy, analyse.PipCount)
                        If marque.HasValue Then
                            SyncLock _verrouMarquesDesDepart
                                _marquesDesDepartPlateau.Add(marque.Value)
                            End SyncLock
                        End If
                        points.Add(analyse.PipCount.ToString())
                    End If
                End If
            Next
            ' The pip counts are joined in evaluation order, for example "2, 5". An empty string
            ' means no die was kept.
            Return String.Join(", ", points)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Centre du cercle d'un slot dans l'image entière, à partir de sa
    ''' position dans la zone de détection.
    ''' </summary>
    Private Function CentreCercleSlotGlobal(numeroZone As Integer, slotIndex As Integer,
            sl As CheckerDetector.SlotDetectionResult) As Point2d
        Dim rectZone As WarpRectangle = GetDetectionZone(numeroZone)
        Dim gauche As Double = Math.Min(Math.Min(rectZone.P1.X, rectZone.P2.X), Math.Min(rectZone.P3.X, rectZone.P4.X))
        Dim haut As Double = Math.Min(Math.Min(rectZone.P1.Y, rectZone.P2.Y), Math.Min(rectZone.P3.Y, rectZone.P4.Y))
        Dim bas As Double = Math.Max(Math.Max(rectZone.P1.Y, rectZone.P2.Y), Math.Max(rectZone.P3.Y, rectZone.P4.Y))
        Dim hauteurSlot As Double = _warpCalibration.HauteurSlotZone(numeroZone)
        ' Zones above 12 stack slots from the top of the zone, and zones 1 to 12 from the bottom.
        ' With top 100, bottom 500 and slot height 80, slot 0 of a lower zone sits at offset 400 -
        ' 80 = 320.
        Dim decalage As Double = If(numeroZone > 12, slotIndex * hauteurSlot, bas - haut - (slotIndex + 1) * hauteurSlot)
        ' The circle centre is relative to its slot, so the zone's left edge and the slot offset
        ' are added.
        Return New Point2d(gauche + sl.Cercle.Center.X, haut + decalage + sl.Cercle.Center.Y)
    End Function

    ' ------------------------------------------------------------------
    '  Marqueurs des dés du départ
    ' ------------------------------------------------------------------
    '  Chaque dé retenu par DesPosesAuDepart() est marqué d'un cercle cyan
    '  épais avec son nombre de points ; chaque candidat ignoré d'un cercle
    '  jaune avec sa distance à la dame la plus proche.
    ' ------------------------------------------------------------------
    Private ReadOnly _marquesDesDepart As List(Of (X As Double, Y As Double, Points As Integer, Refuse As Boolean, Distance As Double))
    Private ReadOnly _verrouMarquesDesDepart As Object

    ' Les dés retenus, traduits dans le référentiel du plateau.
    Private ReadOnly _marquesDesDepartPlateau As List(Of BoardPanel.MarqueDeDepart)

    ''' <summary>
    ''' Efface les marques de dés du départ, sur l'image comme sur le
    ''' plateau.
    ''' </summary>
    Private Sub EffacerMarquesDesDepart()
        SyncLock _verrouMarquesDesDepart
            _marquesDesDepart.Clear()
            _marquesDesDepartPlateau.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Note une marque de dé du départ. Avec refuse à True, le dé est
    ''' retenu et dessiné en cyan épais ; à False, le candidat est ignoré et
    ''' dessiné en jaune avec la distance de son centre à la dame la plus
    ''' proche.
    ''' <param name="distance">Distance au centre de dame le plus proche, ou -1.</param>
    ''' </summary>
    Private Sub NoterMarqueDeDepart(
            x As Double, y As Double, points As Integer,
            refuse As Boolean, distance As Double)
        SyncLock _verrouMarquesDesDepart
            _marquesDesDepart.Add((x, y, points, refuse, distance))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rendu des marques du départ de la partie
    ''' </summary>
    Private Sub DessinerDesDepart(img As Mat)
        If img Is Nothing OrElse img.Empty Then Return
        Dim marques As List(Of (X As Double, Y As Double, Points As Integer, Refuse As Boolean, Distance As Double))
        SyncLock _verrouMarquesDesDepart
            ' The marks are copied under the lock so that drawing does not hold it.
            marques = _marquesDesDepart.ToList()
        End SyncLock
        If marques.Count = 0 Then Return
        Try
            ' Contour noir sous chaque marque, pour la visibilité sur le bois
            Dim noir As New Scalar(0, 0, 0)
            For Each m In marques
                Dim c As New OpenCvSharp.Point(CInt(m.Item1), CInt(m.Item2))
                ' Item4 true means a kept die, drawn in cyan with a 3 px stroke; false means an
                ' ignored candidate, drawn in yellow with a 2 px stroke.
                Dim encre As Scalar = If(m.Item4,
                    New Scalar(255, 255, 0),   ' cyan pour les dés retenus
                    New Scalar(0, 255, 255))   ' jaune pour les candidats ignorés
                Dim epaisseurTrait As Integer = If(m.Item4, 3, 2)
                Dim texte As String = If(m.Item4,
                    $"DE {m.Item3}",
                    $"{m.Item3} ign. ({If(m.Item5 < 0, 0, m.Item5):F0} px)")
                ' The black ring is two pixels thicker, so it frames the coloured ring on both
                ' sides.
                Cv2.Circle(img, c, 30, noir, epaisseurTrait + 2)
                Cv2.Circle(img, c, 30, encre, epaisseurTrait)
                Cv2.Circle(img, c, 3, encre, -1)
                ' Le nombre de points à la droite du cercle, avec la
                ' distance à la dame la plus proche pour les candidats
                ' ignorés
                Dim taille As Double = 0.6
                Dim epaisseur As Integer
                Dim [dim] As OpenCvSharp.Size = Cv2.GetTextSize(texte, HersheyFonts.HersheySimplex, taille, 2, epaisseur)
                Dim xt As Integer = c.X + 30 + 4
                ' Text that would pass the right edge is moved to the left of the circle. It is
                ' then kept at least 2 px from the left edge.
                If xt + [dim].Width > img.Width - 2 Then
                    xt = c.X - 30 - 4 - [dim].Width
                End If
                xt = Math.Max(2, xt)
                ' The baseline is vertically centred on the mark and clamped so the text stays
                ' inside the image.
                Dim yt As Integer = Math.Min(img.Height - 4, Math.Max([dim].Height + 2, c.Y + [dim].Height \ 2))
                Dim org As New OpenCvSharp.Point(xt, yt)
                Cv2.PutText(img, texte, org,
                            HersheyFonts.HersheySimplex, taille, noir, 4)
                Cv2.PutText(img, texte, org,
                            HersheyFonts.HersheySimplex, taille, encre, 2)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Marques du départ traduites pour le BoardPanel : seuls les dés
    ''' retenus y figurent. Renvoie Nothing s'il n'y en a aucune.
    ''' </summary>
    Private Function MarquesDesDepartPlateau() As List(Of BoardPanel.MarqueDeDepart)
        SyncLock _verrouMarquesDesDepart
            ' This returns Nothing rather than an empty list. Otherwise it returns a copy, so
            ' callers never hold the shared list.
            If _marquesDesDepartPlateau.Count = 0 Then Return Nothing
            Return _marquesDesDepartPlateau.ToList()
        End SyncLock
    End Function

End Class
