' Reconstructs what a player did on the previous turn by comparing the board state before the move
' with the checker counts the photo detects on each point. DameJoueeALEnvers enumerates every
' legal way to play the read dice and scores each resulting position by how far it disagrees with
' the detections (ExcedentsVus plus DamesNonVuesBasDePile). ReconstruireCoups instead pairs
' departure and arrival points into moves through TrouverAppariement and the dice-partition
' search. The fields _etatPrecedent, _barrePrecedente and _sortiesPrecedentes are shared state
' that EtatJeuDepuisReference turns into an EtatJeu for the bear-off and visible-total checks.
' Other helpers count arrivals the photo cannot confirm, detect a player stuck on the bar, and
' record an automatic Cannot Move before handing the clock to the other player.
Imports Femto.BackgammonTypes


Partial Public Class frmMatch
    Inherits Form

    ' Private Const DilatationDifferenceReferenceLogo As Integer = 19
    Private Const WH_KEYBOARD_LL As Integer = 13
    Private Const PasAngleModeleVideau As Integer = 15

    Private _moveManager As MoveManager

    Private _match As MatchState

    ''' <summary>
    ''' Previous turn's board keyed by point 1 to 24, each value holding (Clair, Fonce) checker
    ''' counts; EtatJeuDepuisReference reads points missing from the dictionary as empty.
    ''' </summary>
    Private _etatPrecedent As Dictionary(Of Integer, (Integer, Integer))
    ''' <summary>
    ''' Bar and borne-off counts of the previous turn, combined with _etatPrecedent to rebuild the
    ''' full reference position.
    ''' </summary>
    Private _barrePrecedente As (Clair As Integer, Fonce As Integer)
    Private _sortiesPrecedentes As (Clair As Integer, Fonce As Integer)

    ''' <summary>
    ''' Moves and dice string of the turn being entered; PasserTourJoueurBloque overwrites both
    ''' before calling SaveTurn.
    ''' </summary>
    Private _currentTurnMoves As List(Of String)
    Private _currentTurnDice As String
    ''' <summary>
    ''' Remaining turn time, reset to _delayInitial whenever the clock passes to the next player.
    ''' </summary>
    Private _delayRestant As Integer
    Private _delayInitial As Integer
    Private _joueurActif As PlayerColor

#Region "Détection du coup joué sur le tour précédent"

    ''' <summary>
    ''' Tries every legal way to play the read dice from etatDepart and returns the played path, the
    ''' projection of the position after the first die, and a blur score, keeping the lowest score.
    ''' Only the first two dice in 1..6 count; fewer than two, an invalid colour, a missing state or
    ''' any exception all give ("", "", Integer.MaxValue).
    ''' </summary>
    Private Function DameJoueeALEnvers(etatDepart As EtatJeu, couleurJoueur As Integer, desLus As List(Of Integer),
        detecteClair As Integer(), detecteFonce As Integer(), inconnus As Integer(), masqueInconnus As Integer()) As (De1 As String, De2 As String, Flou As Integer)
        Dim meilleur As (De1 As String, De2 As String, Flou As Integer) = ("", "", Integer.MaxValue)
        Try
            If etatDepart Is Nothing OrElse couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then Return meilleur
            Dim des As List(Of Integer) = desLus.Where(Function(v) v >= 1 AndAlso v <= 6).Take(2).ToList()
            If des.Count < 2 Then Return meilleur
            Dim lancer As List(Of Integer)
            ' Doubles are played four times, so a read 3-3 becomes the list 3, 3, 3, 3.
            If des(0) <> des(1) Then
                lancer = New List(Of Integer)(des)
            Else
                lancer = New List(Of Integer)
                lancer.Add(des(0))
                lancer.Add(des(0))
                lancer.Add(des(0))
                lancer.Add(des(0))
            End If

            ' Colour 1 steps by +1 and colour 2 by -1; adverse maps 1 to 2 and 2 to 1.
            Dim sens = If(couleurJoueur = 1, 1, -1)
            Dim adverse = 3 - couleurJoueur
            ' Paths already scored, so the same move string reached through another die order is
            ' scored only once.
            Dim vus As New HashSet(Of String)
            ' Declared before it is assigned so that the lambda can call itself recursively.
            Dim chemin As Func(Of EtatJeu, List(Of Integer), List(Of (EtatJeu, String))) = Nothing

            ' simule les coups elementaires que le joueur peut faire avec un lancer de des
            chemin = Function(etat As EtatJeu, desRestants As List(Of Integer)) As List(Of (EtatJeu, String))
                         Dim r As New List(Of (EtatJeu, String))
                         If desRestants.Count = 0 Then
                             r.Add((etat, ""))
                             Return r
                         End If
                         Dim dePremier As Integer = desRestants(0)
                         Dim suivants = New List(Of Integer)(desRestants)
                         suivants.RemoveAt(0)
                         ' Each die is tried with the flag False and then True. A branch that
                         ' PeutBougerDe refuses is dropped, so a die that cannot be played yields
                         ' no path at all rather than a shorter one.
                         For Each Clair As Boolean In {False, True}
                             If Not etat.PeutBougerDe(Clair, dePremier, couleurJoueur, adverse, sens) Then Continue For
                             Dim d1 = etat.Cloner()
                             ' Moving on the clone leaves etat intact for the other flag value and
                             ' for sibling branches.
                             Dim coup As String = d1.BougerDe(Clair, dePremier, couleurJoueur, sens)
                             For Each ch In chemin(d1, suivants)
                                 r.Add((ch.Item1, (coup & " " & ch.Item2).Trim()))
                             Next
                         Next
                         Return r
                     End Function

            ' construit les différents coups possibles et sorties avec le lancer de des
            Dim exploreCoups As Func(Of EtatJeu, Integer, List(Of (EtatJeu, String, String))) =
                Function(etat As EtatJeu, valeurDe As Integer) As List(Of (EtatJeu, String, String))
                    Dim liste As New List(Of (EtatJeu, String, String))
                    For Each ch In chemin(etat, New List(Of Integer) From {valeurDe})
                        ' ajoute juste coup et sortie si présence de flèches et de sorties
                        Dim masqueSorties = If(masqueInconnus IsNot Nothing, masqueInconnus, inconnus)
                        liste.Add((ch.Item1.Cloner(), ch.Item2,
                            ch.Item1.Fleches(couleurJoueur, detecteClair, detecteFonce, inconnus, masqueInconnus) &
                            If(20 > ChargeDameBarreEtSortie(ch.Item1, If(couleurJoueur = 1, detecteClair, detecteFonce), masqueSorties),
                               ":" & ch.Item1.StringSorties(couleurJoueur, detecteClair, detecteFonce, inconnus, masqueSorties), "")))
                    Next
                    Return liste
                End Function

            Dim actionCoup As Action(Of EtatJeu, String, String) =
                Sub(etatResultat As EtatJeu, cheminJoue As String, coupProjet As String)
                    ' HashSet.Add returns False for a known path, which ends the call before any
                    ' scoring.
                    If Not vus.Add(cheminJoue) Then Return
                    Dim flou = ExcedentsVus(etatResultat, detecteClair, detecteFonce) +
                        DamesNonVuesBasDePile(etatResultat, detecteClair, detecteFonce)
                    ' The comparison is strictly lower, so among equal scores the first path
                    ' explored is kept.
                    If flou < meilleur.Flou Then meilleur = (cheminJoue, coupProjet, flou)
                End Sub

            ' For each distinct die value, both orders are explored: that die first and then the
            ' rest, and the rest first and then that die. With 5-3 this covers 5 then 3 and 3 then
            ' 5 twice over, and vus absorbs the repeats; with 4-4 the only value is 4 and reste
            ' holds three 4s.
            For Each de1 In lancer.Distinct()
                Dim reste As New List(Of Integer)(lancer)
                reste.Remove(de1)
                For Each coup In exploreCoups(etatDepart, de1)
                    For Each suite In chemin(coup.Item1, reste)
                        ' The projection string comes from the position right after de1, not from
                        ' the final position.
                        actionCoup(suite.Item1, (coup.Item2 & " " & suite.Item2).Trim(), coup.Item3)
                    Next
                Next
                For Each debut In chemin(etatDepart, reste)
                    For Each coup In exploreCoups(debut.Item1, de1)
                        actionCoup(coup.Item1, (debut.Item2 & " " & coup.Item2).Trim(), coup.Item3)
                    Next
                Next
            Next
        Catch ex As Exception
            ' Technical protection around the reading feature: in case of a regression
            ' or unexpected state, we preserve the application and return a harmless result.
            Return ("", "", Integer.MaxValue)
        End Try
        Return meilleur
    End Function

    ''' <summary>
    ''' For non-White players, points 1..24 are mirrored as 25 minus the point, so point 3 shows as
    ''' 22. Out-of-range zones pass through unchanged.
    ''' </summary>
    Private Function NumeroPourAffichageJoueur(numeroZone As Integer, couleurJoueur As Integer) As Integer
        If numeroZone < 1 OrElse numeroZone > 24 OrElse JoueurDepuisCouleurInterne(couleurJoueur) = Femto.BackgammonTypes.PlayerColor.White Then
            Return numeroZone
        End If
        Return 25 - numeroZone
    End Function

    ''' <summary>
    ''' Builds "from/to (distance N)" with display numbers and adds the die split when the distance
    ''' needs more than one die. For example, a distance of 11 gets "[dés combinés : 6+5]".
    ''' </summary>
    Private Function FormaterCoup(coup As (De1 As Integer, De2 As Integer, Distance As Integer), couleurJoueur As Integer) As String
        Dim composantes = DecomposerDistanceAffichage(coup.Distance)
        Dim labelDes = If(composantes IsNot Nothing AndAlso composantes.Count > 1,
            $" [dés combinés : {String.Join("+", composantes)}]", "")
        Return $"{NumeroPourAffichageJoueur(coup.De1, couleurJoueur)}/{NumeroPourAffichageJoueur(coup.De2, couleurJoueur)} (distance {coup.Distance}{labelDes})"
    End Function

    ''' <summary>
    ''' Cherche la partition des dés lus qui explique les distances de déplacement départ.
    ''' </summary>
    Private Function ReconstruireCoups(departs As List(Of (Point As Integer, Nb As Integer)),
                                       arrivees As List(Of (Point As Integer, Nb As Integer)),
                                       couleur As Integer, desConnus As List(Of Integer)) _
        As (Coups As List(Of (De1 As Integer, De2 As Integer, Distance As Integer)), NomStep As String, Detail As String)
        Dim coups As New List(Of (De1 As Integer, De2 As Integer, Distance As Integer))
        ' Groups are expanded into one entry per checker, so a group of two checkers at point 8
        ' gives 8, 8.
        Dim jetonsDeparts As New List(Of Integer)
        For Each g In departs
            For i = 1 To g.Nb : jetonsDeparts.Add(g.Point) : Next
        Next
        Dim jetonsArrivees As New List(Of Integer)
        For Each g In arrivees
            For i = 1 To g.Nb : jetonsArrivees.Add(g.Point) : Next
        Next
        If jetonsDeparts.Count = 0 AndAlso jetonsArrivees.Count = 0 Then
            Return (coups, "AucunCoup", "Aucun déplacement détecté pour cette couleur.")
        End If
        If jetonsDeparts.Count <> jetonsArrivees.Count Then
            Return (coups, "Echec",
                $"Incohérence : {jetonsDeparts.Count} départ(s) contre {jetonsArrivees.Count} arrivée(s) — pas d'appariement possible.")
        End If
        ' More than four moving checkers cannot come from one roll, even with doubles.
        If jetonsDeparts.Count > 4 Then
            Return (coups, "Echec",
                $"{jetonsDeparts.Count} départs détectés, plus de 4 impossible sur un seul coup — pas d'appariement.")
        End If
        ' Zero and negative entries stand for unread dice and are dropped.
        Dim desAttendus = desConnus.Where(Function(v) v > 0).ToList()
        If desAttendus.Count > 0 Then
            Dim avecDes = TrouverAppariement(jetonsDeparts, jetonsArrivees, couleur, desAttendus)
            If avecDes IsNot Nothing Then
                ' Both dice read and matched gives Conforme; a single read die that still fits
                ' gives ReconstruitAvecDes.
                Dim stepAvecDes = If(desAttendus.Count = 2, "Conforme", "ReconstruitAvecDes")
                Return (avecDes, stepAvecDes, "")
            End If
        End If
        ' Retries while ignoring the dice. When dice were read but did not fit, the label stays
        ' ReconstruitAvecDes.
        Dim sansDe = TrouverAppariement(jetonsDeparts, jetonsArrivees, couleur, New List(Of Integer))
        If sansDe IsNot Nothing Then
            Dim stepSansDe = If(desAttendus.Count = 0, "ReconstruitSansDes", "ReconstruitAvecDes")
            Return (sansDe, stepSansDe, "")
        End If
        Return (coups, "Echec", "Aucun appariement départs/arrivées cohérent trouvé (distances invalides).")
    End Function

    ''' <summary>
    ''' Essaie toutes les permutations possibles pour trouver un appariement cohérent entre départs et arrivées.
    ''' </summary>
    Private Function TrouverAppariement(
        jetonsDeparts As List(Of Integer), jetonsArrivees As List(Of Integer),
        couleur As Integer, desAttendus As List(Of Integer)) _
        As List(Of (De1 As Integer, De2 As Integer, Distance As Integer))

        ' Pairs departure i with arrival i for each ordering Permuter yields. It returns the first
        ' ordering whose distances all lie in 1..24 and fit the dice, or Nothing when no ordering
        ' does.
        For Each permutation In Permuter(jetonsArrivees)
            Dim coups As New List(Of (De1 As Integer, De2 As Integer, Distance As Integer))
            Dim distances As New List(Of Integer)
            Dim appariementValide = True
            For i = 0 To jetonsDeparts.Count - 1
                Dim pointDepart = jetonsDeparts(i)
                Dim pointArrivee = permutation(i)
                ' Colour 1 travels toward lower points, so 13 to 8 is distance 5; colour 2 travels
                ' upward, so 8 to 13 is distance 5.
                Dim distance = If(couleur = 1, pointDepart - pointArrivee, pointArrivee - pointDepart)
                If distance < 1 OrElse distance > 24 Then
                    appariementValide = False
                    Exit For
                End If
                coups.Add((pointDepart, pointArrivee, distance))
                distances.Add(distance)
            Next
            If Not appariementValide Then Continue For
            If desAttendus.Count > 0 Then
                If DistancesExplicablesParPartition(distances, desAttendus) Then Return coups
            ElseIf Not distances.Any(Function(d) DecomposerDistanceAffichage(d) Is Nothing) Then
                Return coups
            End If
        Next
        Return Nothing
    End Function

    Private Function DistancesExplicablesParPartition(distances As List(Of Integer), desConnus As List(Of Integer)) As Boolean
        ' With no die, only an empty distance list fits. With one die, that die only has to appear
        ' among the distances.
        If desConnus.Count = 0 Then Return distances.Count = 0
        If distances.Count = 0 Then Return False
        If desConnus.Count = 1 Then Return distances.Contains(desConnus(0))

        Dim desEtendus = desConnus
        If desConnus.Count = 2 AndAlso desConnus(0) = desConnus(1) Then
            desEtendus = Enumerable.ToList(Enumerable.Repeat(desConnus(0), 4))
        End If
        ' Every die must land in some group, so more distances than dice can never be explained.
        If distances.Count > desEtendus.Count Then Return False

        Dim distancesTriees As List(Of Integer) = distances.OrderBy(Function(d) d).ToList()
        Dim affectations(desEtendus.Count - 1) As Integer
        ' There is one group per distance. Dice 6 and 3 explain the single distance 9, or the two
        ' distances 6 and 3, but not a lone 6, because the 3 would be left over.
        Return EssayerPartitionDes(desEtendus, 0, distances.Count, affectations, distancesTriees)
    End Function

    ''' <summary>
    ''' Tries every assignment of dice to groups, which is nbGroupes to the power of the dice count:
    ''' at most 4^4 = 256 for doubles over four distances. A full assignment succeeds when its
    ''' sorted group sums equal the sorted distances.
    ''' </summary>
    Private Function EssayerPartitionDes(desConnus As List(Of Integer), index As Integer, nbGroupes As Integer,
        affectations As Integer(), distancesTriees As List(Of Integer)) As Boolean
        If index = desConnus.Count Then
            Dim sommes(nbGroupes - 1) As Integer
            For i = 0 To desConnus.Count - 1
                sommes(affectations(i)) += desConnus(i)
            Next
            ' An empty group would leave a distance that no die explains.
            If sommes.Any(Function(s) s = 0) Then Return False
            Return sommes.OrderBy(Function(s) s).ToList().SequenceEqual(distancesTriees)
        End If
        For k = 0 To nbGroupes - 1
            affectations(index) = k
            If EssayerPartitionDes(desConnus, index + 1, nbGroupes, affectations, distancesTriees) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Décomposition et affichage de distance pour donner du sens à un déplacement de dame à distance supérieure à 6
    ''' </summary>
    Private Function DecomposerDistanceAffichage(distance As Integer, Optional profondeurMax As Integer = 4) As List(Of Integer)
        ' Splits greedily from 6 downward into at most profondeurMax parts. 11 gives 6+5 and 24
        ' gives 6+6+6+6, while 25 finds no split within four parts and returns Nothing.
        If distance <= 0 Then Return Nothing
        If distance <= 6 Then Return New List(Of Integer) From {distance}
        If profondeurMax <= 1 Then Return Nothing
        For premiere = 6 To 1 Step -1
            Dim reste = DecomposerDistanceAffichage(distance - premiere, profondeurMax - 1)
            If reste IsNot Nothing Then
                Dim liste As New List(Of Integer) From {premiere}
                liste.AddRange(reste)
                Return liste
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Clamps negative counts to zero. A Nothing dictionary leaves every point at the EtatJeu
    ''' default and keeps only the bar and borne-off counts.
    ''' </summary>
    Private Shared Function EtatJeuDepuisReference(reference As Dictionary(Of Integer, (Integer, Integer)),
        barre As (Clair As Integer, Fonce As Integer), sorties As (Clair As Integer, Fonce As Integer)) As EtatJeu
        Dim etat As New EtatJeu With {
            .BarreClair = Math.Max(0, barre.Clair),
            .BarreFoncee = Math.Max(0, barre.Fonce),
            .SortiesClair = Math.Max(0, sorties.Clair),
            .SortiesFoncee = Math.Max(0, sorties.Fonce)
            }
        If reference IsNot Nothing Then
            For p = 1 To 24
                Dim dames As (Integer, Integer) = (0, 0)
                If reference.TryGetValue(p, dames) Then
                    etat.Clair(p) = Math.Max(0, dames.Item1)
                    etat.Fonce(p) = Math.Max(0, dames.Item2)
                End If
            Next
        End If
        Return etat
    End Function

    ''' <summary>
    ''' Works from the previous position and gives False when the colour has a checker on the bar or
    ''' any checker outside its half (1..12 for colour 1, 13..24 for colour 2).
    ''' </summary>
    Private Function JoueurPeutSortirCeTour(couleurJoueur As Integer, Optional desLus As List(Of Integer) = Nothing) As Boolean
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 OrElse _etatPrecedent Is Nothing Then Return False
        Dim cherche = EtatJeuDepuisReference(_etatPrecedent, _barrePrecedente, _sortiesPrecedentes)
        If cherche.Barre(couleurJoueur) > 0 Then Return False
        Dim dames = cherche.Dames(couleurJoueur)
        Dim distances As New List(Of Integer)
        For p = 1 To 24
            If dames(p) <= 0 Then Continue For
            If couleurJoueur = 1 AndAlso p > 12 Then Return False
            If couleurJoueur = 2 AndAlso p < 13 Then Return False
            ' d is the pips still needed to reach points 1..6 or 19..24: point 9 gives 3 for
            ' colour 1 and point 15 gives 4 for colour 2. Checkers already there give 0 or less
            ' and are skipped.
            Dim d = If(couleurJoueur = 1, p - 6, 19 - p)
            For k = 1 To dames(p)
                If d > 0 Then distances.Add(d)
            Next
        Next
        If distances.Count = 0 Then Return True
        Dim desDisponibles = If(desLus, New List(Of Integer))
        Dim desLusComplets = desDisponibles.Where(Function(d) d >= 1 AndAlso d <= 6).ToList()
        Dim resultat As Boolean
        ' With two different dice, True requires exactly one outside checker, and its distance
        ' must be no more than the larger die.
        If desLusComplets.Count = 2 AndAlso desLusComplets(0) <> desLusComplets(1) Then
            resultat = distances.Count = 1 AndAlso distances(0) <= Math.Max(desLusComplets(0), desLusComplets(1))
        Else
            ' Otherwise each checker needs ceil(d/die) moves, and the total must stay at 3 or
            ' below; dice that are not a read double assume 6. Two checkers on point 8 with 2-2
            ' need 1+1 = 2 moves, so the result is True.
            Dim plusGrandDe = If(desLusComplets.Count = 2, desLusComplets(0), 6)
            resultat = distances.Sum(Function(d) CInt(Math.Ceiling(d / plusGrandDe))) <= 3
        End If
        Return resultat
    End Function

    ''' <summary>
    ''' Upper bound of checkers per colour. Each stack counts up to 5, overflow beyond 5 joins the
    ''' bar count, and the total is capped by 15 minus the borne-off checkers.
    ''' </summary>
    Private Function CalculerTotauxVisiblesMaximum(couleurJoueur As Integer) As (Clair As Integer, Fonce As Integer)
        If _etatPrecedent Is Nothing Then
            Return (15, 15)
        End If

        Dim cherche = EtatJeuDepuisReference(_etatPrecedent, _barrePrecedente, _sortiesPrecedentes)
        ' Indexed by colour 1 and 2; entry 0 stays zero.
        Dim maximums(2) As Integer
        For couleur = 1 To 2
            Dim dames = cherche.Dames(couleur)
            Dim surPile = 0
            Dim surBarre = cherche.Barre(couleur)
            For point = 1 To 24
                surPile += Math.Min(5, dames(point))
                surBarre += Math.Max(0, dames(point) - 5)
            Next
            Dim capaciteSorties = Math.Max(0, 15 - cherche.Sorties(couleur))
            ' With no valid player, all overflow counts; the player keeps at most 4 overflow or
            ' bar checkers; the opponent gets only its stacks. Colour 1 with 7 on one point and 1
            ' on the bar gets stack 5 and overflow 2+1 = 3, so 8 for the player.
            If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then
                maximums(couleur) = Math.Min(capaciteSorties, surPile + surBarre)
            ElseIf couleur = couleurJoueur Then
                maximums(couleur) = Math.Min(capaciteSorties, surPile + Math.Min(4, surBarre))
            Else
                maximums(couleur) = Math.Min(capaciteSorties, surPile)
            End If
        Next
        Return (maximums(1), maximums(2))
    End Function

    ''' <summary>
    ''' True when nothing is on the bar and the highest Clair point lies below the lowest Fonce
    ''' point. An empty board (0 &lt; 25) also counts.
    ''' </summary>
    Private Shared Function SansContact(etat As EtatJeu) As Boolean
        If etat.BarreClair > 0 OrElse etat.BarreFoncee > 0 Then Return False
        Dim dernierClair = 0
        Dim premierFonce = 25
        For p = 1 To 24
            If etat.Clair(p) > 0 Then dernierClair = p
            If etat.Fonce(p) > 0 AndAlso premierFonce = 25 Then premierFonce = p
        Next
        Return dernierClair < premierFonce
    End Function

    Private Shared Function EstDansMaison(point As Integer, couleur As Integer) As Boolean
        Return If(couleur = 1, point >= 1 AndAlso point <= 6, point >= 19 AndAlso point <= 24)
    End Function

    ''' <summary>
    ''' Blocked only when the colour has checkers on the bar and CoupsPossibles yields no move for
    ''' any die value from 1 to 6.
    ''' </summary>
    Private Shared Function JoueurBloqueJanFerme(etat As EtatJeu, couleur As Integer) As Boolean
        If etat Is Nothing OrElse couleur <> 1 AndAlso couleur <> 2 OrElse etat.Barre(couleur) <= 0 Then Return False
        For de = 1 To 6
            If CoupsPossibles(etat, couleur, de).Count > 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Lorsqu'un joueur est bloqué par un jan fermé (tous ses points d'entrée dans la maison adverse
    ''' sont occupés par 2 dames adverses ou plus), il ne peut tout simplement pas bouger.
    ''' Cette méthode enregistre pour lui un tour "Cannot Move" avec deux dés tirés au hasard,
    ''' rend la main à l'adversaire, relance la pendule de tour et annonce la passe.
    ''' </summary>
    Private Sub PasserTourJoueurBloque(couleurBloquee As Integer, couleurSuivante As Integer, nbBarre As Integer,
        lignes As List(Of String))
        Dim joueurBloque = JoueurDepuisCouleurInterne(couleurBloquee)
        Dim joueurSuivant = JoueurDepuisCouleurInterne(couleurSuivante)

        ' 1) Enregistrer "Cannot Move" comme un tour du joueur bloqué. Les dés n'étant pas
        '   connus, on tire 2 dés au hasard, le plus grand en premier.
        Dim alea = New Random()
        Dim de1 = alea.Next(1, 7)
        Dim de2 = alea.Next(1, 7)
        ' Set before SaveTurn and EndTurn so that both run with the blocked player current.
        _moveManager.SetCurrentPlayer(joueurBloque)
        ' The larger die comes first: 2 and 5 give "52".
        _currentTurnDice = $"{Math.Max(de1, de2)}{Math.Min(de1, de2)}"
        _currentTurnMoves.Clear()
        _currentTurnMoves.Add("Cannot Move")
        MarquerJetTireAuHasard()
        SaveTurn()
        _moveManager.EndTurn()

        ' 2) Lancer la pendule de tour pour le joueur qui rejoue (comme lors d'un changement de tour de saisie).
        _joueurActif = joueurSuivant
        boardPanel.ActivePlayer = joueurSuivant
        boardPanel.CurrentTurn = joueurSuivant
        _delayRestant = _delayInitial
        AfficherDelai()
        UpdateClockHighlight()
        RefreshMatchUI()
        RefreshBoardUI()

        Dim message = $"{NomJoueurCouleur(joueurBloque)} a {nbBarre} dame(s) à la barre " &
            $"face à un jan fermé : il passe son tour (Cannot Move). {NomJoueurCouleur(joueurSuivant)} rejoue."
        ' The line goes to the caller's log only when one was passed.
        If lignes IsNot Nothing Then lignes.Add("PASSE AUTOMATIQUE : " & message)
        RefreshStatus(message)
    End Sub

#End Region

    ''' <summary>
    ''' Nom d'affichage propre au joueur quand il est connu, sinon nom neutre Clair/Fonce.
    ''' </summary>
    Private Function NomJoueurAffiche(joueur As PlayerColor) As String
        ' White takes Player1 and any other colour takes Player2. Without a match, or with a blank
        ' name, the checker colour name is used.
        Dim nom = If(_match Is Nothing, "", If(joueur = PlayerColor.White, _match.Player1, _match.Player2))
        Return If(String.IsNullOrWhiteSpace(nom), NomCouleurDames(joueur), nom)
    End Function

    Private Shared Function ArriveesInvisibles(avant As EtatJeu, apres As EtatJeu, couleur As Integer,
        detecteClair As Integer(), detecteFonce As Integer(), inconnus As Integer(), points As List(Of Integer),
        Optional arriveesVuesParDecor As HashSet(Of Integer) = Nothing) As Integer
        ' Counts points where the colour had no checker before and has some after, while the photo
        ' sees none of that colour and no unknown checker there, and the point is not in
        ' arriveesVuesParDecor. Each such point is appended to points when a list is given.
        If avant Is Nothing OrElse apres Is Nothing OrElse couleur <> 1 AndAlso couleur <> 2 Then Return 0
        Dim dames1 = avant.Dames(couleur)
        Dim dames2 = apres.Dames(couleur)
        Dim detecteJoueur = If(couleur = 1, detecteClair, detecteFonce)
        Dim nb = 0
        For p = 1 To 24
            If dames1(p) = 0 AndAlso dames2(p) <> 0 AndAlso detecteJoueur(p) <= 0 AndAlso
            (inconnus Is Nothing OrElse inconnus(p) <= 0) AndAlso
            (arriveesVuesParDecor Is Nothing OrElse Not arriveesVuesParDecor.Contains(p)) Then
                nb += 1
                If points IsNot Nothing Then points.Add(p)
            End If
        Next
        Return nb
    End Function

    Private Shared Function ArriveesNonConfirmees(avant As EtatJeu, apres As EtatJeu, couleur As Integer,
        detecteClair As Integer(), detecteFonce As Integer(), slotsPhotoAvant As Dictionary(Of String, MesureSlotPhotoAvant),
        arriveesVues As HashSet(Of Integer), slotsMasques As HashSet(Of String), points As List(Of Integer)) As Integer
        If avant Is Nothing OrElse apres Is Nothing OrElse couleur <> 1 AndAlso couleur <> 2 Then Return 0
        Dim dames1 = avant.Dames(couleur)
        Dim dames2 = apres.Dames(couleur)
        Dim detecteJoueur = If(couleur = 1, detecteClair, detecteFonce)
        Dim nb = 0
        For p = 1 To 24
            ' Only points where the colour gained checkers are examined.
            If dames2(p) <= dames1(p) Then Continue For
            ' A gain that leaves more than 5 checkers on the point is always counted as
            ' unconfirmed.
            If dames2(p) > 5 Then
                nb += 1
                If points IsNot Nothing Then points.Add(p)
            ElseIf detecteJoueur(p) < dames2(p) Then
                ' Zero-based slot of the new top checker: a stack that grows to 3 checks slot 2.
                Dim slot = dames2(p) - 1
                ' Only a masked top slot counts. An arrival on a previously empty point that is in
                ' arriveesVues, or a slot whose before-photo measure changed, is skipped instead.
                If slotsMasques IsNot Nothing AndAlso slotsMasques.Contains(CheckerDetector.CleSlot(p, slot)) Then
                    If avant.Clair(p) + avant.Fonce(p) = 0 AndAlso arriveesVues IsNot Nothing AndAlso arriveesVues.Contains(p) Then Continue For
                    Dim slotAvant As MesureSlotPhotoAvant = Nothing
                    If slotsPhotoAvant IsNot Nothing AndAlso slotsPhotoAvant.TryGetValue(CheckerDetector.CleSlot(p, slot), slotAvant) AndAlso slotAvant.Change Then Continue For
                    nb += 1
                    If points IsNot Nothing Then points.Add(p)
                End If
            End If
        Next
        Return nb
    End Function

    ''' <summary>
    ''' Checkers the photo sees beyond what the state holds, with each stack capped at 5. For
    ''' example, 3 detected where the state has 1 adds 2.
    ''' </summary>
    Private Shared Function ExcedentsVus(etat As EtatJeu, detecteClair As Integer(), detecteFonce As Integer()) As Integer
        If etat Is Nothing Then Return 0
        Dim nb = 0
        For p = 1 To 24
            nb += Math.Max(0, detecteClair(p) - Math.Min(5, etat.Clair(p)))
            nb += Math.Max(0, detecteFonce(p) - Math.Min(5, etat.Fonce(p)))
        Next
        Return nb
    End Function

    Private Function NoterCoupCachePossible(lignes As List(Of String), jeu As JeuCandidat, ecartVide As Integer,
        couleurJoueur As Integer) As Boolean
        ' Logs why a blocking with a possibly misread die is not kept; the function always returns
        ' True.
        lignes.Add($"Blocage par un dé mal lu NON retenu : {jeu.De1}-{jeu.De2} " &
            String.Join(" ", jeu.Coups.Select(Function(c) FormaterCoupApplicatif(c, couleurJoueur))) &
            $" explique la photo aussi bien ({jeu.Ecart} écart(s) contre {ecartVide} pour « rien n'a bougé ») — " &
            $"un coup peut être caché (dé posé sur les dames) : pas de Cannot Move inventé.")
        Return True
    End Function

    ''' <summary>
    ''' Charge, en pips, des dames que la photo voit sur les flèches au-delà des piles de l'état
    ''' (5 dames au plus par pile) : autant de dames que l'état met à la barre ou dans les sorties,
    ''' à 25 pips chacune comme une dame à la barre. Les flèches marquées dans le masque (dames vues
    ''' sans couleur) ne comptent pas.
    ''' </summary>
    Private Shared Function ChargeDameBarreEtSortie(etat As EtatJeu, detecte As Integer(), masque As Integer()) As Integer
        If etat Is Nothing OrElse detecte Is Nothing Then Return 0
        Dim enTrop = 0
        For p = 1 To 24
            If masque IsNot Nothing AndAlso masque(p) <> 0 Then Continue For
            ' Uses the larger of the two colours' counts. For example, 4 detected where the state
            ' holds 2 gives 2 excess checkers, so 50 pips.
            enTrop += Math.Max(0, detecte(p) - Math.Min(5, Math.Max(etat.Clair(p), etat.Fonce(p))))
        Next
        Return 25 * enTrop
    End Function

    ''' <summary>
    ''' Compte les dames des deux premières places de chaque pile qui n'ont pas été vues.
    ''' </summary>
    Private Shared Function DamesNonVuesBasDePile(etat As EtatJeu, detecteClair As Integer(), detecteFonce As Integer()) As Integer
        If etat Is Nothing Then Return 0
        Dim nb = 0
        For p = 1 To 24
            ' Only the bottom two places count: 3 in the state with 1 detected adds 1, while 1 in
            ' the state with 2 detected adds 0.
            nb += Math.Max(0, Math.Min(2, etat.Clair(p)) - detecteClair(p))
            nb += Math.Max(0, Math.Min(2, etat.Fonce(p)) - detecteFonce(p))
        Next
        Return nb
    End Function

End Class
