' Reconciles the game state with the checker detector's readings from a photo, and checks which
' colour's move the photo supports. The detector reports at most 5 checkers per point, so the code
' caps expected counts at 5 and treats fuller points as not comparable. Per-point differences
' between the reading and the state are applied to the state only when they net to zero for a side
' and land on no point held by the other side. Further helpers pick the colour of the opening
' move, score dice read but absent from the roll, and classify a before/after pair of states as a
' single move, a move with a hit, or a one-checker relocation. Results are reported as text lines
' added to the caller's lists. Side 1 is light and side 2 is dark, and 3 minus a side gives the
' other side.
Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    ' Private Const DilatationDifferenceReferenceLogo As Integer = 19

    Private Const VK_CONTROL As Integer = 17

#End Region

#Region "Resynchronisation finale de l'état applicatif"

    ' Après application d'un coup, garde les dames que le détecteur a réellement vues
    ' de chaque côté et complète le reste à partir de l'état de départ, pour que l'état
    ' de la partie totalise 15 dames par camp.
    Private Shared Function EtatDepuisDetectionPrudente(etatDepart As EtatJeu, detecteClair() As Integer, detecteFonce() As Integer, _
                                                        Optional couleurJoueur As Integer = 0, Optional ajustements As List(Of String) = Nothing) As EtatJeu
        Const totalDamesParCouleur As Integer = 15 ' Fait métier : chaque joueur joue avec 15 dames.
        ' La barre et les sorties ne sont pas lues par le détecteur : elles sont reprises de l'état de départ.
        Dim etat As New EtatJeu With {.BarreClair = etatDepart.BarreClair, .BarreFoncee = etatDepart.BarreFoncee, .SortiesClair = etatDepart.SortiesClair, .SortiesFoncee = etatDepart.SortiesFoncee}
        Dim seuilLu As Integer = 4 ' Le détecteur plafonne à 5 dames par flèche : une flèche lue avec au moins 4 dames, qui en portait plus de 5 au départ, garde sa valeur de départ.
        ' Each point takes the detector's count, except when the reading is 4 or 5 and the start
        ' held more than 5. For example, start 7 with reading 5 keeps 7, but start 7 with reading
        ' 2 gives 2.
        For zone = 1 To 24
            etat.Clair(zone) = detecteClair(zone)
            If detecteClair(zone) >= seuilLu AndAlso etatDepart.Clair(zone) > 5 Then etat.Clair(zone) = etatDepart.Clair(zone)
            etat.Fonce(zone) = detecteFonce(zone)
            If detecteFonce(zone) >= seuilLu AndAlso etatDepart.Fonce(zone) > 5 Then etat.Fonce(zone) = etatDepart.Fonce(zone)
        Next
        ' Invariant de métier : un camp ne peut pas avoir plus de 15 dames. Un surnombre
        ' est d'abord retiré de la barre de ce camp, sans la rendre négative.
        For camp = 1 To 2
            ' Total counts every checker of the side as EtatJeu computes it. With a total of 16
            ' and 1 checker on the bar, that bar checker is removed. With a total of 16 and an
            ' empty bar, the excess is left to the trimming pass further down.
            Dim surnombre As Integer = etat.Total(camp) - totalDamesParCouleur
            If surnombre > 0 AndAlso etat.Barre(camp) > 0 Then
                etat.AjouterBarre(camp, -Math.Min(surnombre, etat.Barre(camp)))
            End If
        Next

        ' Pour chaque camp, on comble les manques ou on retire les surplus de la photo
        ' à partir de l'état du jeu, pour ramener le total vers 15 dames.
        For camp = 1 To 2
            Dim dames() As Integer = etat.Dames(camp)
            Dim duJeu() As Integer = etatDepart.Dames(camp)
            Dim libelleCamp As String = If(camp = 1, "claire", "foncée")
            Dim deficit As Integer = totalDamesParCouleur - etat.Total(camp)
            Dim pointsSansLesPlusLus As New HashSet(Of Integer)

            ' Le camp qui ne jouait pas a pu être touché : une dame seule dans l'état du jeu,
            ' absente de la photo, sur une flèche où le joueur au trait a des dames, est mise
            ' à la barre, et cette flèche n'est pas comblée ensuite.
            If couleurJoueur = 1 OrElse couleurJoueur = 2 Then
                ' Hits are looked for only on the side not on move, and only when the mover is
                ' known (1 or 2). With the default couleurJoueur of 0, this step is skipped for
                ' both sides.
                If camp <> couleurJoueur Then
                    Dim damesJoueur() As Integer = etat.Dames(couleurJoueur)
                    For zone = 1 To 24
                        ' The mover's counts come from the rebuilt state, so the hitting checker
                        ' must have been seen on the photo at that point.
                        If duJeu(zone) = 1 AndAlso dames(zone) = 0 AndAlso damesJoueur(zone) >= 1 Then
                            etat.AjouterBarre(camp, 1)
                            ' Recording the point stops the deficit loop below from putting the
                            ' hit checker back on the board.
                            pointsSansLesPlusLus.Add(zone)
                            If ajustements IsNot Nothing Then ajustements.Add($"Resynchronisation : dame {libelleCamp} de la zone {zone} prise, mise à la barre.")
                        End If
                    Next
                End If
            End If

            ' Recomputed here so that checkers just sent to the bar count toward the 15 before any
            ' gap is filled.
            deficit = totalDamesParCouleur - etat.Total(camp)
            If deficit > 0 Then
                ' Example: the start has 3 on point 6 against 1 read, and 5 on point 13 against 4
                ' read, with a deficit of 2. Point 6 (gap 2) comes first and takes both checkers,
                ' so point 13 stays at 4.
                Dim barrePos = Enumerable.Range(1, 24).Where(Function(z) duJeu(z) > dames(z) AndAlso Not pointsSansLesPlusLus.Contains(z)).OrderByDescending(Function(z) duJeu(z) - dames(z)).ToList ' On remet les dames sur les flèches où l'état du jeu en comptait plus que la photo, en commençant par les plus grands écarts.
                For Each zone In barrePos
                    ' Once the deficit is covered, later points keep their photo counts even where
                    ' the start had more.
                    If deficit = 0 Then Exit For
                    ' A point never gets back more than the start held there, so if the gaps add
                    ' up to less than the deficit, the side stays short.
                    Dim ajout As Integer = Math.Min(deficit, duJeu(zone) - dames(zone))
                    dames(zone) += ajout
                    deficit -= ajout
                    If ajustements IsNot Nothing Then ajustements.Add($"Resynchronisation : {ajout} dame(s) {libelleCamp}(s) conservée(s) sur la zone {zone} (non vue(s) sur la photo, total ramené vers 15).")
                Next
            ElseIf deficit < 0 Then
                Dim surPlus As Integer = -deficit
                ' Only changes the wording of the log line: an excess on the mover is a surplus
                ' checker, while the other side cannot gain checkers on the mover's turn.
                Dim touteSource As Boolean = camp = couleurJoueur
                ' Example: a surplus of 1, with point 4 at start 0 and read 1, and point 8 at
                ' start 2 and read 3. Point 4 sorts first because its start count is lower, so the
                ' extra checker is taken from there.
                Dim barreNeg = Enumerable.Range(1, 24).Where(Function(z) dames(z) > duJeu(z)).OrderBy(Function(z) duJeu(z)).ThenBy(Function(z) dames(z)).ToList ' On retire les dames des flèches où la photo en compte plus que l'état du jeu, en privilégiant d'abord les flèches vides dans l'état du jeu.
                For Each zone In barreNeg
                    If surPlus = 0 Then Exit For
                    ' A point is never cut below its start count, so a surplus larger than the
                    ' excess over the start leaves the side above 15.
                    Dim ajout As Integer = Math.Min(surPlus, dames(zone) - duJeu(zone))
                    dames(zone) -= ajout
                    surPlus -= ajout
                    If ajustements IsNot Nothing Then ajustements.Add($"Resynchronisation : {ajout} dame(s) {libelleCamp}(s) retirée(s) de la zone {zone} " &
                        $"({If(touteSource, "dame en trop", "le camp qui ne jouait pas ne peut pas en gagner")}, total ramené vers 15).")
                Next
            End If

            ' filet de sécurité pour capter une régression de calcul.
            If etat.Total(camp) <> totalDamesParCouleur AndAlso ajustements IsNot Nothing Then
                ajustements.Add($"ANOMALIE : {etat.Total(camp)} dames {libelleCamp}s après resynchronisation, {totalDamesParCouleur} attendues.")
            End If
        Next

        ' The state is returned whether or not both sides reach 15; a shortfall shows only as an
        ' ANOMALIE line in ajustements, and only when that list was supplied.
        Return etat
    End Function

#End Region

    ''' <summary>
    ''' Recale les dames de l'adversaire sur la photo pour que le coup du joueur
    ''' au trait s'explique sans écart.
    ''' </summary>
    Private Function TenterRecalageAdversaire(etatPartie As EtatJeu, detecteClair() As Integer, detecteFonce() As Integer, inconnus() As Integer, masqueInconnus() As Integer, couleurJoueur As Integer, lignes As List(Of String), ByRef etatRecale As EtatJeu, ByRef description As String) As Boolean
        ' The ByRef outputs are cleared first, so every False return leaves etatRecale as Nothing
        ' and description empty.
        etatRecale = Nothing
        description = ""
        If etatPartie Is Nothing OrElse (couleurJoueur <> 1 AndAlso couleurJoueur <> 2) Then Return False

        Dim adversaire As Integer = 3 - couleurJoueur
        ' Cloned so that overwriting the opponent's side does not alter the detection arrays,
        ' which are used again unchanged further down.
        Dim clairVu() As Integer = CType(detecteClair.Clone(), Integer())
        Dim fonceVu() As Integer = CType(detecteFonce.Clone(), Integer())
        Dim damesAdversaire() As Integer = etatPartie.Dames(adversaire)
        ' The opponent's readings are replaced by its game-state counts, capped at 5 like the
        ' detector. This simulates a photo where the opponent matches the state exactly and only
        ' the player's side is as read.
        For zone = 1 To 24
            Dim lu As Integer = Math.Min(5, damesAdversaire(zone))
            If adversaire = 1 Then
                clairVu(zone) = lu
            Else
                fonceVu(zone) = lu
            End If
        Next
        ' The player's move must fit this simulated photo with no visible gap at all; otherwise
        ' the mismatch is not blamed on the opponent.
        If EcartVisible(etatPartie, clairVu, fonceVu, couleurJoueur, Nothing, inconnus, masqueInconnus, False) <> 0 Then Return False

        ' The actual differences are taken against the real detection, not the simulated one.
        Dim ecarts(,) As Integer = CalculerEcartsPlateauLive(etatPartie, detecteClair, detecteFonce, inconnus)
        Dim points As New List(Of Integer)
        Dim bilan As Integer = 0
        For zone = 1 To 24
            Dim ecart As Integer = ecarts(adversaire, zone)
            ' Points that are not comparable (MinValue) and points that match are left out of the
            ' recalibration.
            If ecart <> Integer.MinValue AndAlso ecart <> 0 Then
                points.Add(zone)
                bilan += ecart
            End If
        Next
        Dim libelle As String = If(adversaire = 1, "claires", "foncées")
        If points.Count = 0 Then Return False

        Dim liste As String = String.Join(", ", points.Select(Function(z) $"{NumeroPourAffichageJoueur(z, couleurJoueur)} ({ecarts(adversaire, z):+0;-0})"))
        ' A nonzero sum would change the opponent's checker count. For example, +1 on one point
        ' and -1 on another sums to 0 and is accepted, while a lone +1 is refused.
        If bilan <> 0 Then
            lignes.Add($"Recalage de l'adversaire non appliqué : écarts des {libelle} ({liste}) — " & $"ils lui feraient {If(bilan > 0, "gagner", "perdre")} {Math.Abs(bilan)} dame(s).")
            Return False
        End If

        Dim damesJoueur() As Integer = etatPartie.Dames(couleurJoueur)
        ' Adding opponent checkers to a point where the player has checkers would put both colours
        ' on one point.
        If points.Any(Function(z) damesJoueur(z) > 0) Then
            lignes.Add($"Recalage de l'adversaire non appliqué : écarts des {libelle} ({liste}) — une flèche porterait les deux couleurs.")
            Return False
        End If

        ' The differences are applied to a clone, so etatPartie stays unchanged if the check that
        ' follows rejects the result.
        Dim recale As EtatJeu = etatPartie.Cloner()
        Dim damesRecalees() As Integer = recale.Dames(adversaire)
        For Each zone In points
            damesRecalees(zone) += ecarts(adversaire, zone)
        Next
        Dim restants As Integer = EcartVisible(recale, detecteClair, detecteFonce, couleurJoueur, Nothing, inconnus, masqueInconnus, False)
        ' Up to 2 remaining gaps against the real photo are tolerated after recalibration.
        If restants > 2 Then
            lignes.Add($"Recalage de l'adversaire non appliqué : encore {restants} écart(s) après recalage des {libelle} ({liste}).")
            Return False
        End If

        etatRecale = recale
        description = $"dames {libelle} : {liste}"
        lignes.Add($"RECALAGE : dames {libelle} de l'adversaire alignées sur la photo — {liste} " & "(coup du joueur au trait sans écart ; dernière ligne de l'adversaire à corriger).")
        Return True
    End Function

    ' Écart lu - attendu par camp et par flèche ; Integer.MinValue quand la flèche n'est pas comparable.
    Private Shared Function CalculerEcartsPlateauLive(etat As EtatJeu, detecteClair() As Integer, detecteFonce() As Integer, inconnus() As Integer) As Integer(,)
        ' Dimensions 2 and 24 give indices 0..2 and 0..24, so camp and zone index the array
        ' directly, and row 0 and column 0 stay 0.
        Dim ecarts(2, 24) As Integer
        For camp = 1 To 2
            Dim dames() As Integer = etat.Dames(camp)
            For zone = 1 To 24
                Dim attendu As Integer = dames(zone)
                Dim lu As Integer = If(camp = 1, detecteClair(zone), detecteFonce(zone))
                ' Because a reading of 5 can hide more checkers, a point is comparable only if 5
                ' or fewer are expected, the reading is below 5 unless exactly 5 are expected, and
                ' the point has no unknown slot. For example, 3 expected and 5 read gives
                ' MinValue, and 5 expected and 5 read gives 0.
                Dim comparable As Boolean = attendu <= 5 AndAlso (lu < 5 OrElse attendu = 5) AndAlso (inconnus Is Nothing OrElse inconnus(zone) = 0)
                ecarts(camp, zone) = If(comparable, lu - attendu, Integer.MinValue)
            Next
        Next
        Return ecarts
    End Function

    ''' <summary>
    ''' Applies only the differences that appear identically in precedents, the differences from the
    ''' previous photo in the same (camp, zone) layout. Each side is treated on its own, and with no
    ''' previous differences nothing is done.
    ''' </summary>
    Private Function RecalerSurPlateauLive(etat As EtatJeu, ecarts(,) As Integer, precedents(,) As Integer, couleurJoueur As Integer, lignes As List(Of String)) As String
        If precedents Is Nothing Then Return ""

        Dim recalages As New List(Of String)
        For camp = 1 To 2
            Dim libelle As String = If(camp = 1, "claires", "foncées")
            Dim points As New List(Of Integer)
            Dim bilan As Integer = 0
            For zone = 1 To 24
                Dim ecart As Integer = ecarts(camp, zone)
                ' For example, +1 now and +1 previously is kept, while +2 now against +1
                ' previously is ignored as not persistent.
                If ecart <> Integer.MinValue AndAlso ecart <> 0 AndAlso precedents(camp, zone) = ecart Then
                    points.Add(zone)
                    bilan += ecart
                End If
            Next
            If points.Count <> 0 Then
                Dim liste As String = String.Join(", ", points.Select(Function(z) $"{NumeroPourAffichageJoueur(z, couleurJoueur)} ({ecarts(camp, z):+0;-0})"))
                ' A nonzero sum would create or remove checkers, so the whole side is skipped, not
                ' just part of it.
                If bilan <> 0 Then
                    lignes.Add($"Recalage sur le plateau live : écart persistant des {libelle} ({liste}) non appliqué — " & $"il ferait {If(bilan > 0, "gagner", "perdre")} {Math.Abs(bilan)} dame(s) (dame non vue ou fantôme probable).")
                Else
                    Dim damesAutre() As Integer = etat.Dames(3 - camp)
                    ' The refusal applies to the whole side if any one of its points holds
                    ' checkers of the other colour.
                    If points.Any(Function(z) damesAutre(z) > 0) Then
                        lignes.Add($"Recalage sur le plateau live : écart persistant des {libelle} ({liste}) non appliqué — " & "une flèche porterait les deux couleurs.")
                    Else
                        Dim dames() As Integer = etat.Dames(camp)
                        For Each zone In points
                            dames(zone) += ecarts(camp, zone)
                            ' The applied difference is zeroed in the caller's ecarts array, so
                            ' later code sees those points as resolved.
                            ecarts(camp, zone) = 0
                        Next
                        lignes.Add($"RECALAGE : plateau graphique aligné sur le plateau live — dames {libelle} : {liste} " & "(écart identique sur deux photos de suite ; notation inchangée).")
                        recalages.Add($"dames {libelle} : {liste}")
                    End If
                End If
            End If
        Next
        ' Yields an empty string when no side was recalibrated, and joins the sides with " ; "
        ' when both were.
        Return String.Join(" ; ", recalages)
    End Function

    Private Function DamesAttenduesCameraDepuisEtat(reference As Dictionary(Of Integer, (Integer, Integer))) As Integer(,)
        If reference Is Nothing Then Return Nothing

        ' Laid out as (zone, camp), the reverse of the (camp, zone) order used for the
        ' differences.
        Dim attendues(24, 2) As Integer
        For zone = 1 To 24
            Dim compte As (Integer, Integer) = (0, 0)
            ' A camera zone missing from the reference leaves compte at (0, 0), because
            ' TryGetValue returns the default value when the key is not found.
            reference.TryGetValue(ZoneJeuCamera(zone), compte)
            attendues(zone, 1) = Math.Min(5, compte.Item1)
            attendues(zone, 2) = Math.Min(5, compte.Item2)
        Next
        Return attendues
    End Function

    Private Function DamesMaximumCameraDepuisEtat(reference As Dictionary(Of Integer, (Integer, Integer)), barre As (Integer, Integer), sorties As (Integer, Integer), couleurJoueur As Integer) As Integer(,)
        If reference Is Nothing OrElse (couleurJoueur <> 1 AndAlso couleurJoueur <> 2) Then Return Nothing

        ' The maximum is built from the state rebuilt from the reference and the given bar and
        ' borne-off counts, and is indexed by camera zone through ZoneJeuCamera.
        Dim etat As EtatJeu = EtatJeuDepuisReference(reference, barre, sorties)
        Dim maximum(24, 2) As Integer
        For zone = 1 To 24
            Dim zoneJeu As Integer = ZoneJeuCamera(zone)
            For camp = 1 To 2
                Dim dames() As Integer = etat.Dames(camp)
                Dim possible As Integer = dames(zoneJeu)
                ' A point where the opponent holds 2 or more cannot receive the player's checkers,
                ' so its ceiling is the player's current count there.
                If camp = couleurJoueur AndAlso etat.Dames(3 - camp)(zoneJeu) >= 2 Then
                    maximum(zone, camp) = Math.Min(5, possible)
                Else
                    If camp = couleurJoueur Then
                        ' Dames du joueur qui peuvent encore arriver sur cette flèche : barre et flèches en amont.
                        Dim enAmont As Integer = etat.Barre(camp)
                        For source = 1 To 24
                            ' Upstream means higher-numbered points for light and lower-numbered
                            ' points for dark; only these can move onto zoneJeu.
                            If (camp = 1 AndAlso source > zoneJeu) OrElse (camp = 2 AndAlso source < zoneJeu) Then
                                enAmont += dames(source)
                            End If
                        Next
                        ' At most four more checkers are allowed, the number of moves in a double.
                        ' For example, light with 2 on point 6 and 7 upstream gives 2 + 4 = 6,
                        ' which is capped to 5. The opponent's ceiling is simply its current count
                        ' capped at 5.
                        possible += Math.Min(4, enAmont)
                    End If
                    maximum(zone, camp) = Math.Min(5, possible)
                End If
            Next
        Next
        Return maximum
    End Function

    ''' <summary>
    ''' Logs what the photo cannot confirm: bar and borne-off counts, points holding more than the 5
    ''' the detector can show, and any side whose total is not 15.
    ''' </summary>
    Private Sub DecrireEtatNonVisible(etat As EtatJeu, couleurJoueur As Integer, lignes As List(Of String))
        lignes.Add($"Barre : {etat.BarreClair} claire(s) / {etat.BarreFoncee} foncée(s) — " & $"Sorties : {etat.SortiesClair} claire(s) / {etat.SortiesFoncee} foncée(s)")
        Dim grandesFleches As New List(Of String)
        For zone = 1 To 24
            If etat.Clair(zone) > 5 Then
                grandesFleches.Add($"point {NumeroPourAffichageJoueur(zone, couleurJoueur)} : {etat.Clair(zone)} claires")
            End If
            If etat.Fonce(zone) > 5 Then
                grandesFleches.Add($"point {NumeroPourAffichageJoueur(zone, couleurJoueur)} : {etat.Fonce(zone)} foncées")
            End If
        Next
        lignes.Add("Flèches à plus de 5 dames : " & If(grandesFleches.Count = 0, "aucune", String.Join(" ; ", grandesFleches)))
        For camp = 1 To 2
            Dim total As Integer = etat.Total(camp)
            If total <> 15 Then
                lignes.Add($"ANOMALIE : {total} dames {If(camp = 1, "claires", "foncées")} au total dans l'état de la partie, 15 attendues.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scores how far dice read from the photo but absent from the roll are from the remaining dice
    ''' of the roll: 0 for a match, 1 if the read value is listed as doubtful, 2 if it is one pip
    ''' off, and 3 otherwise.
    ''' </summary>
    Private Shared Function PenaliteDesLusAbsents(desLusAbsents As List(Of Integer), desDuJetRestants As List(Of Integer), Optional desDouteux As List(Of Integer) = Nothing) As Integer
        If desLusAbsents.Count = 0 Then Return 0

        Dim cout = Function(lu As Integer, jet As Integer) If(lu = jet, 0, If(desDouteux IsNot Nothing AndAlso desDouteux.Contains(lu), 1, If(Math.Abs(lu - jet) = 1, 2, 3)))
        If desLusAbsents.Count = 1 Then
            ' With one absent die, the cheapest remaining die wins, and the cost is 3 when no die
            ' remains.
            Return desDuJetRestants.Select(Function(jet) cout(desLusAbsents(0), jet)).DefaultIfEmpty(3).Min()
        ElseIf desDuJetRestants.Count < 2 Then
            ' Two absent dice with fewer than two remaining dice get the maximum cost of two
            ' mismatches, 2 × 3.
            Return 6
        Else
            Dim coutPaire = Function(lu As Integer, jet As Integer) cout(lu, jet)
            ' Only the first two entries of each list are paired, both ways. For example, read
            ' [3,5] against remaining [4,5] gives 2+0 = 2 straight and 3+2 = 5 crossed, so the
            ' result is 2.
            Return Math.Min(coutPaire(desLusAbsents(0), desDuJetRestants(0)) + coutPaire(desLusAbsents(1), desDuJetRestants(1)),
                            coutPaire(desLusAbsents(0), desDuJetRestants(1)) + coutPaire(desLusAbsents(1), desDuJetRestants(0)))
        End If
    End Function

    ''' <summary>
    ''' Decides whether the photo shows this colour's checkers back on the starting position rather
    ''' than where the opening move left them in reference.
    ''' </summary>
    Private Shared Function DamesOuvertureRevenuesAuDepart(zones As List(Of CheckerDetector.ZoneDetectionResult), reference As Dictionary(Of Integer, (Integer, Integer)), couleur As Integer, lignes As List(Of String)) As Boolean
        If zones Is Nothing OrElse reference Is Nothing Then Return False

        ' Position de départ de la couleur.
        Dim depart As New Dictionary(Of Integer, Integer)
        ' The standard backgammon starting position: 2+5+3+5 = 15 checkers, with dark mirroring
        ' light across the board.
        If couleur = 1 Then
            depart(24) = 2
            depart(13) = 5
            depart(8) = 3
            depart(6) = 5
        Else
            depart(1) = 2
            depart(12) = 5
            depart(17) = 3
            depart(19) = 5
        End If

        Dim ecartDepart As Integer = 0
        Dim ecartApres As Integer = 0
        For zone = 1 To 24
            Dim resultat As CheckerDetector.ZoneDetectionResult = zones.FirstOrDefault(Function(z) z.NumeroZone = zone)
            ' A zone with no detector result counts as 0 checkers of this colour.
            Dim lues As Integer = If(resultat IsNot Nothing, resultat.Slots.Where(Function(s) s.Etat = couleur).Count(), 0)
            Dim auDepart As Integer = Math.Min(5, If(depart.ContainsKey(zone), depart(zone), 0))
            Dim compte As (Integer, Integer) = (0, 0)
            reference.TryGetValue(zone, compte)
            Dim apresOuverture As Integer = Math.Min(5, If(couleur = 1, compte.Item1, compte.Item2))
            ' Only zones where the start and the post-opening position differ are scored, so the
            ' totals reflect the points the opening move touched.
            If auDepart <> apresOuverture Then
                ecartDepart += Math.Abs(lues - auDepart)
                ecartApres += Math.Abs(lues - apresOuverture)
            End If
        Next

        ' For example, an opening from 13 to 10 gives the start 13:5, 10:0 and the reference 13:4,
        ' 10:1. A photo reading 13:5 and 10:0 scores 0 against 2, so the checkers count as
        ' returned. A tie keeps the opening.
        Dim revenues As Boolean = ecartDepart <= 1 AndAlso ecartDepart < ecartApres
        If revenues Then
            lignes?.Add($"CORRECTION DE L'OUVERTURE : dames {If(couleur = 1, "claires", "foncées")} revenues au départ " & $"({ecartDepart} écart(s) avec le départ, {ecartApres} avec la position après l'ouverture).")
        Else
            lignes?.Add($"Ouverture non annulée : dames {If(couleur = 1, "claires", "foncées")} à {ecartDepart} écart(s) du départ " & $"et {ecartApres} de la position après l'ouverture" & " (flèches du coup d'ouverture seulement).")
        End If
        Return revenues
    End Function

    ''' <summary>
    ''' Any value other than 1 or 2 is returned unchanged, with nothing logged.
    ''' </summary>
    Private Function DeterminerCouleurPremierCoup(zones As List(Of CheckerDetector.ZoneDetectionResult), referenceDepart As Dictionary(Of Integer, (Integer, Integer)), couleurPendule As Integer, desConnus As List(Of Integer), lignes As List(Of String)) As Integer
        If couleurPendule <> 1 AndAlso couleurPendule <> 2 Then Return couleurPendule

        Dim resultats As New Dictionary(Of Integer, ResultatEtatApplicatif)
        For Each couleur In New Integer() {couleurPendule, 3 - couleurPendule}
            ' Each colour is analysed from the opening reference with an empty bar and no
            ' borne-off checkers, and each analysis writes its log to a throwaway list.
            resultats(couleur) = AnalyserTourParEtatApplicatif(zones, referenceDepart, (0, 0), (0, 0), couleur, desConnus, New List(Of String), False, True, False, False, Nothing, Nothing, Nothing, 0, Nothing)
        Next
        Dim decrire = Function(couleurDecrite As Integer) $"dames {If(couleurDecrite = 1, "claires", "foncées")} — {resultats(couleurDecrite).Statut}, {resultats(couleurDecrite).EcartVisible} écart(s)"
        Dim pendule As ResultatEtatApplicatif = resultats(couleurPendule)
        Dim autre As ResultatEtatApplicatif = resultats(3 - couleurPendule)
        ' The other colour wins only if it yields at least one move with 2 or fewer visible gaps,
        ' and the clock's colour either fails or leaves more gaps. Ties keep the clock's colour.
        Dim autreExplique As Boolean = autre.Statut <> "Echec" AndAlso autre.Coups IsNot Nothing AndAlso autre.Coups.Count > 0 AndAlso autre.EcartVisible <= 2 AndAlso (pendule.Statut = "Echec" OrElse autre.EcartVisible < pendule.EcartVisible)

        lignes.Add("=== Couleur du coup d'ouverture (vérifiée sur la photo) ===")
        lignes.Add("Pendule pressée : " & decrire(couleurPendule))
        lignes.Add("Autre couleur   : " & decrire(3 - couleurPendule))
        Dim couleurJouee As Integer = If(autreExplique, 3 - couleurPendule, couleurPendule)
        If autreExplique Then
            lignes.Add($"ANOMALIE : ce sont les dames {If(couleurJouee = 1, "claires", "foncées")} qui ont joué, " & "pas celles de la pendule pressée — couleur corrigée d'après la photo.")
        Else
            lignes.Add("Couleur de la pendule confirmée (ou photo non concluante).")
        End If
        lignes.Add("")
        Return couleurJouee
    End Function

    ''' <summary>
    ''' Used to check whether the opponent's colour fits the photo better than the expected player
    ''' does.
    ''' </summary>
    Private Function AutreCouleurExpliqueMieux(zones As List(Of CheckerDetector.ZoneDetectionResult), referenceEtat As Dictionary(Of Integer, (Integer, Integer)), barreReference As (Integer, Integer), sortiesReference As (Integer, Integer), couleurJoueur As Integer, desConnus As List(Of Integer), ecartJoueurAttendu As Integer, lignes As List(Of String)) As Boolean
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then Return False

        Dim lignesAutre As New List(Of String)
        Dim autre As ResultatEtatApplicatif = AnalyserTourParEtatApplicatif(zones, referenceEtat, barreReference, sortiesReference, 3 - couleurJoueur, desConnus, lignesAutre, False, True, False, False, Nothing, Nothing, Nothing, 0, Nothing)
        ' The other colour must produce moves with strictly fewer visible gaps than
        ' ecartJoueurAttendu; its own analysis log in lignesAutre is not passed on, and a line is
        ' added only when this holds.
        Dim expliqueMieux As Boolean = autre.Statut <> "Echec" AndAlso autre.Coups IsNot Nothing AndAlso autre.Coups.Count > 0 AndAlso autre.EcartVisible < ecartJoueurAttendu
        If expliqueMieux Then
            lignes.Add($"Vérification : un jeu des dames {If(couleurJoueur = 1, "foncées", "claires")} explique la photo " &
                       $"avec {autre.EcartVisible} écart(s) (contre {ecartJoueurAttendu} pour le joueur attendu) : " &
                       String.Join(" ; ", autre.Coups.Select(Function(coup) coup.ToString())))
        End If
        Return expliqueMieux
    End Function

    ' Vrai si une seule dame du joueur a changé de flèche, sans autre changement.
    Private Shared Function UneDameDeplaceeEntre(avant As EtatJeu, apres As EtatJeu, couleurJoueur As Integer) As Boolean
        If avant Is Nothing OrElse apres Is Nothing Then Return False
        ' Any change to either side's bar or borne-off counts rules out a plain point-to-point
        ' move.
        If avant.BarreClair <> apres.BarreClair OrElse avant.BarreFoncee <> apres.BarreFoncee OrElse avant.SortiesClair <> apres.SortiesClair OrElse avant.SortiesFoncee <> apres.SortiesFoncee Then Return False

        Dim adversaireAvant() As Integer = avant.Dames(3 - couleurJoueur)
        Dim adversaireApres() As Integer = apres.Dames(3 - couleurJoueur)
        Dim joueurAvant() As Integer = avant.Dames(couleurJoueur)
        Dim joueurApres() As Integer = apres.Dames(couleurJoueur)
        Dim arrivees As Integer = 0
        Dim departs As Integer = 0
        For zone = 1 To 24
            If adversaireAvant(zone) <> adversaireApres(zone) Then Return False
            Dim difference As Integer = joueurApres(zone) - joueurAvant(zone)
            If difference = 1 Then
                arrivees += 1
            ElseIf difference = -1 Then
                departs += 1
            ElseIf difference <> 0 Then
                Return False
            End If
        Next
        ' For example, point 13 going from 5 to 4 and point 10 from 0 to 1 gives exactly one
        ' arrival and one departure, so the result is true.
        Return arrivees = 1 AndAlso departs = 1
    End Function

    ' Vrai si une seule dame du joueur a changé de flèche et qu'une dame adverse seule
    ' est passée entre une flèche et la barre.
    Private Shared Function UneDameDeplaceeAvecPriseEntre(avant As EtatJeu, apres As EtatJeu, couleurJoueur As Integer) As Boolean
        If avant Is Nothing OrElse apres Is Nothing Then Return False

        Dim adversaire As Integer = 3 - couleurJoueur
        ' Only the opponent's bar may change, so this covers a hit from the player and its
        ' reversal.
        If avant.Barre(couleurJoueur) <> apres.Barre(couleurJoueur) OrElse avant.Sorties(couleurJoueur) <> apres.Sorties(couleurJoueur) OrElse avant.Sorties(adversaire) <> apres.Sorties(adversaire) Then Return False

        Dim variationBarre As Integer = apres.Barre(adversaire) - avant.Barre(adversaire)
        ' A change of +1 is a hit (a checker sent to the bar) and -1 is its undoing.
        If Math.Abs(variationBarre) <> 1 Then Return False

        Dim adversaireAvant() As Integer = avant.Dames(adversaire)
        Dim adversaireApres() As Integer = apres.Dames(adversaire)
        Dim joueurAvant() As Integer = avant.Dames(couleurJoueur)
        Dim joueurApres() As Integer = apres.Dames(couleurJoueur)
        Dim arrivees As Integer = 0
        Dim departs As Integer = 0
        Dim pointsTouches As Integer = 0
        For zone = 1 To 24
            Dim differenceAdversaire As Integer = adversaireApres(zone) - adversaireAvant(zone)
            If differenceAdversaire <> 0 Then
                ' Each changed opponent point must move opposite to the bar: it loses one when the
                ' bar gains one, and gains one when the bar loses one.
                If differenceAdversaire <> -variationBarre Then Return False
                ' The point must hold a single opponent checker before or after, since only a lone
                ' checker can be hit.
                If Math.Max(adversaireAvant(zone), adversaireApres(zone)) <> 1 Then Return False
                pointsTouches += 1
            End If
            Dim differenceJoueur As Integer = joueurApres(zone) - joueurAvant(zone)
            If differenceJoueur = 1 Then
                arrivees += 1
            ElseIf differenceJoueur = -1 Then
                departs += 1
            ElseIf differenceJoueur <> 0 Then
                Return False
            End If
        Next
        ' Exactly one opponent point may change. For example, the bar going from 0 to 1, point 7
        ' from 1 to 0, and one player checker moving gives true.
        Return pointsTouches = 1 AndAlso arrivees = 1 AndAlso departs = 1
    End Function

    ' Vrai si une seule dame du joueur a changé de place (flèches, barre ou sorties),
    ' le camp adverse restant inchangé.
    Private Shared Function UneDameRelogeeEntre(avant As EtatJeu, apres As EtatJeu, couleurJoueur As Integer) As Boolean
        If avant Is Nothing OrElse apres Is Nothing Then Return False

        Dim adversaire As Integer = 3 - couleurJoueur
        If avant.Barre(adversaire) <> apres.Barre(adversaire) OrElse avant.Sorties(adversaire) <> apres.Sorties(adversaire) Then Return False

        Dim adversaireAvant() As Integer = avant.Dames(adversaire)
        Dim adversaireApres() As Integer = apres.Dames(adversaire)
        Dim joueurAvant() As Integer = avant.Dames(couleurJoueur)
        Dim joueurApres() As Integer = apres.Dames(couleurJoueur)
        ' The player's bar and borne-off changes are scored together with the 24 points, so
        ' entering from the bar or bearing off counts as a one-checker move.
        Dim variations As New List(Of Integer) From {apres.Barre(couleurJoueur) - avant.Barre(couleurJoueur), apres.Sorties(couleurJoueur) - avant.Sorties(couleurJoueur)}
        For zone = 1 To 24
            If adversaireAvant(zone) <> adversaireApres(zone) Then Return False
            variations.Add(joueurApres(zone) - joueurAvant(zone))
        Next
        ' Any place that gains or loses two or more checkers rules out a single relocation.
        If variations.Any(Function(d) d < -1 OrElse d > 1) Then Return False
        ' Example: the bar going from 1 to 0 and point 20 from 0 to 1 gives exactly one -1 and one
        ' +1, so the result is true.
        Return variations.Where(Function(d) d = 1).Count() = 1 AndAlso variations.Where(Function(d) d = -1).Count() = 1
    End Function
End Class
