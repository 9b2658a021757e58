' Reconstructs which legal backgammon plays lead from a known position to the position read on a
' photo. ChercherSuiteLegale does this with a breadth-first search over a fixed list of deferred
' moves and returns the single explaining sequence, or Nothing. DepartFaisceau and AvancerFaisceau
' instead keep a scored beam of candidate positions across calls. AvancerFaisceau writes the best
' nodes and their key into the cache fields, and a later DepartFaisceau reads them back to
' continue from that beam. The remaining helpers compare two states and format a step for the log
' lines that every routine appends to.
Partial Public Class frmMatch
    Inherits Form

#Region "Faisceau de départ"

    ''' <summary>
    ''' Maximum number of nodes AvancerFaisceau keeps after each advance: the lowest scores, with
    ''' ties broken by photo gap.
    ''' </summary>
    Private Const TailleFaisceau As Integer = 150
    ''' <summary>
    ''' Budget of legal plays tried in one AvancerFaisceau call. Once it is reached, even the top 20
    ''' start nodes try only the rolls matching the dice that were read.
    ''' </summary>
    Private Const MaxCandidatsFaisceau As Integer = 120000
    ''' <summary>
    ''' Cap on distinct positions at any one step of ChercherSuiteLegale; going past it abandons the
    ''' search.
    ''' </summary>
    Private Const MaxPositionsRattrapage As Integer = 30000

    ' Cache du dernier faisceau calculé (reprise sur refus) :

    ' Nombre de pions clairs lus dans la barre sur la photo.

    Private Function ChercherSuiteLegale(depart As EtatJeu, coupsDifferes As List(Of CoupDifferePourRattrapage), couleurJoueur As Integer, desLus As List(Of Integer), resultat As ResultatEtatApplicatif, lignes As List(Of String), libelle As String, Optional ecartMax As Integer = 0) As List(Of EtapeRattrapage)
        ' Replays every deferred move and then the player's own move, expanding all legal plays
        ' step by step. It scores each final position by its gap to the photo plus a dice penalty,
        ' and accepts a path only if it is clearly better than every alternative and reached
        ' unambiguously. The log always gets a blank separator line first.
        lignes.Add("")
        ' Without the detected light and dark layouts no final position can be scored. A colour
        ' other than 1 or 2 cannot move, so the search is skipped.
        If depart Is Nothing OrElse resultat.DetecteClair Is Nothing OrElse resultat.DetecteFonce Is Nothing OrElse coupsDifferes Is Nothing OrElse (couleurJoueur <> 1 AndAlso couleurJoueur <> 2) Then
            lignes.Add(String.Format("{0} : données insuffisantes, non tenté.", libelle))
            Return Nothing
        End If

        ' Only die faces 1 to 6 are kept. The first two become De1/De2, and 0 marks a die that was
        ' not read.
        Dim des As List(Of Integer) = If(desLus, New List(Of Integer)()).Where(Function(d) d >= 1 AndAlso d <= 6).ToList()
        Dim coupJoueur As New CoupDifferePourRattrapage With {.Couleur = couleurJoueur, .De1 = If(des.Count >= 1, des(0), 0), .De2 = If(des.Count >= 2, des(1), 0)}
        ' A copy is made so the caller's list is not changed, and the player's move always comes
        ' last.
        Dim coups As New List(Of CoupDifferePourRattrapage)(coupsDifferes)
        coups.Add(coupJoueur)
        ' The root has no Parent. The path rebuild at the end relies on this to stop before the
        ' root, which carries no move.
        Dim racine As New NoeudRattrapage With {.Etape = New EtapeRattrapage With {.Etat = depart}}
        Dim positions As New List(Of NoeudRattrapage) From {racine}
        Dim tousJets As List(Of (Integer, Integer)) = JetsPossibles()

        For etape As Integer = 0 To coups.Count - 1
            Dim coup As CoupDifferePourRattrapage = coups(etape)
            Dim deuxDes As Boolean = coup.De1 > 0 AndAlso coup.De2 > 0
            Dim unDe As Boolean = coup.De1 > 0 AndAlso coup.De2 = 0
            Dim jets As List(Of (Integer, Integer))
            ' The first move is tried with every roll even when dice were read, because
            ' PenaliteDes scores the mismatch instead of forbidding it.
            If etape = 0 Then
                jets = tousJets
            ElseIf deuxDes Then
                ' Rolls are stored as (high, low). Reading 2 and 5 gives the single roll (5, 2),
                ' which matches the form MemeJet and JetsPossibles compare against.
                jets = New List(Of (Integer, Integer)) From {(Math.Max(coup.De1, coup.De2), Math.Min(coup.De1, coup.De2))}
            ElseIf unDe Then
                ' With one known die the roll list still has several entries, so the search stops
                ' early once the frontier is already large. With no dice read the tighter 400
                ' limit below applies, because all rolls are tried.
                If positions.Count > 2000 Then
                    lignes.Add(String.Format("{0} : étape {1} avec un seul dé lu et {2} positions — abandonné.", libelle, etape + 1, positions.Count))
                    Return Nothing
                End If
                jets = tousJets.Where(Function(j) j.Item1 = coup.De1 OrElse j.Item2 = coup.De1).ToList()
            Else
                If positions.Count > 400 Then
                    lignes.Add(String.Format("{0} : étape {1} sans dés lus et {2} positions — abandonné.", libelle, etape + 1, positions.Count))
                    Return Nothing
                End If
                jets = tousJets
            End If

            ' Positions are merged by state key, so each distinct position keeps one best node per
            ' step.
            Dim suivantes As New Dictionary(Of String, NoeudRattrapage)()
            For Each noeud As NoeudRattrapage In positions
                For Each jet As (Integer, Integer) In jets
                    Dim penalite As Integer = PenaliteDes(jet.Item1, jet.Item2, coup)
                    For Each jeu As JeuCandidat In JeuxLegaux(noeud.Etape.Etat, coup.Couleur, jet.Item1, jet.Item2)
                        Dim fils As New NoeudRattrapage With {
                            .Parent = noeud,
                            .Ambigu = noeud.Ambigu,
                            .Penalite = noeud.Penalite + penalite,
                            .Etape = New EtapeRattrapage With {
                                .Couleur = coup.Couleur,
                                .De1 = jet.Item1,
                                .De2 = jet.Item2,
                                .Coups = New List(Of CoupApplicatif)(jeu.Coups),
                                .EtatAvant = noeud.Etape.Etat,
                                .Etat = jeu.Etat}}
                        Dim cle As String = jeu.Etat.Cle()
                        Dim existant As NoeudRattrapage = Nothing
                        If Not suivantes.TryGetValue(cle, existant) Then
                            suivantes(cle) = fils
                            ' The check runs only when a new key is inserted, so the count can go
                            ' one above the limit before the search gives up.
                            If suivantes.Count > MaxPositionsRattrapage Then
                                lignes.Add(String.Format("{0} : plus de {1} positions à l'étape {2} — abandonné.", libelle, MaxPositionsRattrapage, etape + 1))
                                Return Nothing
                            End If
                        ElseIf existant.Parent IsNot noeud OrElse Not MemeJet(existant.Etape.De1, existant.Etape.De2, jet.Item1, jet.Item2) Then
                            Dim marge As Integer = If(existant.Parent Is noeud, 1, 2)
                            If fils.Penalite + marge <= existant.Penalite Then
                                suivantes(cle) = fils
                            ElseIf existant.Penalite + marge > fils.Penalite Then
                                existant.Ambigu = True
                                If fils.Penalite < existant.Penalite Then
                                    fils.Ambigu = True
                                    suivantes(cle) = fils
                                End If
                            End If
                        End If
                    Next
                Next
            Next

            ' An empty frontier means no legal play exists for the step as constrained, so nothing
            ' can explain the photo.
            positions = suivantes.Values.ToList()
            If positions.Count = 0 Then
                lignes.Add(String.Format("{0} : aucune position à l'étape {1}.", libelle, etape + 1))
                Return Nothing
            End If
        Next

        Dim meilleur As NoeudRattrapage = Nothing
        Dim meilleurEcart As Integer = Integer.MaxValue
        Dim meilleurTotal As Integer = Integer.MaxValue
        Dim suivantTotal As Integer = Integer.MaxValue
        ' Total is photo gap plus accumulated penalty, with equal totals broken by the smaller
        ' gap. A displaced best moves into suivantTotal, so after the loop it holds the runner-up
        ' total. Example: totals 4, 2, 3 leave a best of 2 and a runner-up of 3.
        For Each candidat As NoeudRattrapage In positions
            Dim ecart As Integer = EcartVisible(candidat.Etape.Etat, resultat.DetecteClair, resultat.DetecteFonce, couleurJoueur, Nothing, resultat.Inconnus, resultat.MasqueInconnus, False)
            Dim total As Integer = ecart + candidat.Penalite
            If total < meilleurTotal OrElse (total = meilleurTotal AndAlso ecart < meilleurEcart) Then
                suivantTotal = meilleurTotal
                meilleurTotal = total
                meilleurEcart = ecart
                meilleur = candidat
            ElseIf total < suivantTotal Then
                suivantTotal = total
            End If
        Next

        Dim texteSuivant As String = If(suivantTotal = Integer.MaxValue, "aucune", suivantTotal.ToString())
        lignes.Add(String.Format("{0} : {1} coup(s), {2} position(s) finale(s), ", libelle, coups.Count, positions.Count) &
                   String.Format("meilleure : écart {0} + dés {1} = {2}, ", meilleurEcart, If(meilleur Is Nothing, 0, meilleur.Penalite), meilleurTotal) &
                   String.Format("suivante : {0}.", texteSuivant))

        ' Rejection happens in three cases. The first is when the best gap exceeds ecartMax; the
        ' default of 0 demands an exact match. The second is when the runner-up is within 1 of the
        ' best (best 2, runner-up 3 rejects; runner-up 4 passes). The third is when the winning
        ' node was marked ambiguous on its way down.
        If meilleur Is Nothing OrElse meilleurEcart > ecartMax Then
            lignes.Add(String.Format("{0} : aucune suite de coups légaux n'explique la photo — différé maintenu.", libelle))
            Return Nothing
        ElseIf suivantTotal <> Integer.MaxValue AndAlso suivantTotal < meilleurTotal + 2 Then
            lignes.Add(String.Format("{0} : plusieurs suites expliquent la photo — différé maintenu.", libelle))
            Return Nothing
        ElseIf meilleur.Ambigu Then
            lignes.Add(String.Format("{0} : position finale atteinte par plusieurs chemins — différé maintenu.", libelle))
            Return Nothing
        End If

        Dim suite As New List(Of EtapeRattrapage)()
        Dim courant As NoeudRattrapage = meilleur
        ' Walking parents from the leaf and inserting at the front yields the steps in play order.
        ' The root is excluded.
        Do While courant IsNot Nothing AndAlso courant.Parent IsNot Nothing
            suite.Insert(0, courant.Etape)
            courant = courant.Parent
        Loop

        For Each etapeSuite As EtapeRattrapage In suite
            ' An empty play list is logged as "Cannot Move"; otherwise each play's ToString is
            ' joined with spaces.
            Dim texteCoups As String = If(etapeSuite.Coups.Count = 0, "Cannot Move", String.Join(" ", etapeSuite.Coups.Select(Function(c) c.ToString())))
            lignes.Add(String.Format("{0} : {1} {2}-{3} : {4}", libelle, If(etapeSuite.Couleur = 1, "claires", "foncées"), etapeSuite.De1, etapeSuite.De2, texteCoups))
        Next
        Return suite
    End Function

    ''' <summary>
    ''' Chooses the nodes the beam restarts from. It first tries ctx.Faisceau, whose best node must
    ''' sit on the current start hypothesis. Next it tries the cached beam, whose stored key must
    ''' match. For a refused "no move seen" start it reuses the earlier beam. Failing all of these
    ''' it starts from the hypothesis alone. It may then add the anchor position read on the
    ''' previous photo.
    ''' </summary>
    Private Function DepartFaisceau(resultat As ResultatEtatApplicatif, lignes As List(Of String), ctx As ContexteDiffere, enDiffere As Boolean, Optional couleurJoueur As Integer = 0) As List(Of NoeudFaisceau)
        Dim departs As New List(Of NoeudFaisceau)()
        Dim cleDepart As String = If(resultat.EtatDepart Is Nothing, "", resultat.EtatDepart.Cle())
        Dim repris As List(Of NoeudFaisceau) = Nothing

        ' Index 0 is the best node, because AvancerFaisceau returns its nodes sorted by score.
        If enDiffere AndAlso ctx.Faisceau IsNot Nothing AndAlso ctx.Faisceau.Count > 0 AndAlso ctx.Faisceau(0).Etape.Etat.Cle() = cleDepart Then
            repris = ctx.Faisceau
        ElseIf enDiffere AndAlso _faisceauCalcule IsNot Nothing AndAlso _faisceauCalcule.Count > 0 AndAlso cleDepart <> "" AndAlso cleDepart = _cleFaisceauCalcule Then
            repris = _faisceauCalcule
        ElseIf enDiffere AndAlso cleDepart <> "" AndAlso cleDepart = _cleDepartFaisceauAucun Then
            If couleurJoueur = 1 OrElse couleurJoueur = 2 Then
                Dim precedent As List(Of NoeudFaisceau) = If(ctx.Faisceau IsNot Nothing AndAlso ctx.Faisceau.Count > 0, ctx.Faisceau, _faisceauCalcule)
                If precedent IsNot Nothing AndAlso precedent.Count > 0 AndAlso precedent(0).Etape.Couleur = 3 - couleurJoueur Then
                    repris = precedent
                    lignes.Add("SUIVI : FAISCEAU — faisceau du refus « aucun déplacement vu » repris (la position tenue n'avait pas avancé).")
                End If
            End If
        End If

        If repris IsNot Nothing Then
            departs.AddRange(repris)
        ElseIf resultat.EtatDepart IsNot Nothing Then
            If enDiffere Then
                lignes.Add("SUIVI : FAISCEAU — faisceau du coup précédent indisponible : départ de l'hypothèse seule.")
            End If
            ' When no beam is reused and there is no start state either, the list stays empty. The
            ' anchor step below then adds nothing either.
            departs.Add(New NoeudFaisceau With {.Etape = New EtapeRattrapage With {.Etat = resultat.EtatDepart}})
        End If

        ' The anchor joins at the current minimum score plus 4, so it is a fallback that needs a
        ' clearly better photo match to win. DepuisAncre keeps it out of the different-parent
        ' ambiguity test in AvancerFaisceau. Min is safe because the list is non-empty here.
        If enDiffere AndAlso ctx.Ancre IsNot Nothing AndAlso departs.Count > 0 Then
            Dim cleAncre As String = ctx.Ancre.Cle()
            If Not departs.Any(Function(nd) nd.Etape.Etat.Cle() = cleAncre) Then
                departs.Add(New NoeudFaisceau With {
                    .Etape = New EtapeRattrapage With {.Etat = ctx.Ancre},
                    .Score = departs.Min(Function(nd) nd.Score) + 4,
                    .DepuisAncre = True})
                lignes.Add("SUIVI : FAISCEAU — position lue sur la photo précédente ajoutée comme départ possible.")
            End If
        End If
        Return departs
    End Function

    ''' <summary>
    ''' Expands each start node by one move of the player, scoring children as parent score plus a
    ''' capped photo gap plus a doubled dice penalty. It merges children by position and keeps the
    ''' best TailleFaisceau of them. The result is also stored as the cache that DepartFaisceau
    ''' reuses, and the refusal key is cleared.
    ''' </summary>
    Private Function AvancerFaisceau(depart As List(Of NoeudFaisceau), couleurJoueur As Integer, desLus As List(Of Integer), resultat As ResultatEtatApplicatif, lignes As List(Of String)) As List(Of NoeudFaisceau)
        Dim des As List(Of Integer) = If(desLus, New List(Of Integer)()).Where(Function(d) d >= 1 AndAlso d <= 6).ToList()
        Dim coupLu As New CoupDifferePourRattrapage With {.Couleur = couleurJoueur, .De1 = If(des.Count >= 1, des(0), 0), .De2 = If(des.Count >= 2, des(1), 0)}
        Dim tousJets As List(Of (Integer, Integer)) = JetsPossibles()
        Dim jetsLus As List(Of (Integer, Integer)) = Nothing
        ' Both dice read gives one (high, low) roll. One die gives every roll containing it. None
        ' leaves the list Nothing.
        If coupLu.De2 > 0 Then
            jetsLus = New List(Of (Integer, Integer)) From {(Math.Max(coupLu.De1, coupLu.De2), Math.Min(coupLu.De1, coupLu.De2))}
        ElseIf coupLu.De1 > 0 Then
            jetsLus = tousJets.Where(Function(j) j.Item1 = coupLu.De1 OrElse j.Item2 = coupLu.De1).ToList()
        End If

        Dim photoLue As Boolean = resultat.DetecteClair IsNot Nothing AndAlso resultat.DetecteFonce IsNot Nothing
        Dim atteints As New Dictionary(Of String, NoeudFaisceau)()
        Dim ecarts As New Dictionary(Of String, Integer)()
        Dim essais As Integer = 0
        ' The lowest scores are processed first, so the full roll enumeration goes to the most
        ' likely starts.
        Dim tries As List(Of NoeudFaisceau) = depart.OrderBy(Function(nd) nd.Score).ToList()

        For rang As Integer = 0 To tries.Count - 1
            Dim noeud As NoeudFaisceau = tries(rang)
            Dim jets As List(Of (Integer, Integer))
            ' Only the 20 best starts, and only while under the play budget, get every roll. The
            ' others use the rolls matching what was read. When no dice were read those nodes are
            ' not expanded at all.
            If rang < 20 AndAlso essais < MaxCandidatsFaisceau Then
                jets = tousJets
            Else
                jets = jetsLus
            End If
            If jets IsNot Nothing Then
                For Each jet As (Integer, Integer) In jets
                    Dim penalite As Integer = PenaliteDes(jet.Item1, jet.Item2, coupLu) * 2
                    For Each jeu As JeuCandidat In JeuxLegaux(noeud.Etape.Etat, couleurJoueur, jet.Item1, jet.Item2)
                        essais += 1
                        Dim cle As String = jeu.Etat.Cle()
                        Dim ecart As Integer = 0
                        ' The gap is cached per resulting position, so a state reached by many
                        ' routes is compared with the photo only once.
                        If Not ecarts.TryGetValue(cle, ecart) Then
                            ' Without a read photo every gap is 0 and only the dice penalty ranks
                            ' the nodes. The gap is capped at 8 both before and after adding the
                            ' light-bar difference, so one bad reading cannot dominate a score.
                            ecart = If(photoLue, Math.Min(8, EcartVisible(jeu.Etat, resultat.DetecteClair, resultat.DetecteFonce, couleurJoueur, Nothing, resultat.Inconnus, resultat.MasqueInconnus, False)), 0)
                            If photoLue AndAlso _barreClairesLuePhoto >= 0 Then
                                ecart = Math.Min(8, ecart + Math.Abs(jeu.Etat.BarreClair - _barreClairesLuePhoto))
                            End If
                            ecarts(cle) = ecart
                        End If
                        Dim score As Integer = noeud.Score + ecart + penalite
                        Dim existant As NoeudFaisceau = Nothing
                        If atteints.TryGetValue(cle, existant) Then
                            ' The same parent with the same roll is only another play order for an
                            ' identical result, so it is ignored, as in ChercherSuiteLegale.
                            If Not (existant.Parent Is noeud AndAlso MemeJet(existant.Etape.De1, existant.Etape.De2, jet.Item1, jet.Item2)) Then
                                ' autreParent holds only when both routes come from real,
                                ' non-anchor parents sitting on different positions.
                                Dim autreParent As Boolean = existant.Parent IsNot Nothing AndAlso Not existant.DepuisAncre AndAlso Not noeud.DepuisAncre AndAlso existant.Parent.Etape.Etat.Cle() <> noeud.Etape.Etat.Cle()
                                ' Example with an existing score of 10: a new 9 from another
                                ' parent replaces it and is marked AmbiguIci (gap 1) and
                                ' DernierCoupIncertain (gap up to 4). A new 13 from another parent
                                ' leaves the existing node but marks its last move uncertain
                                ' without AmbiguIci.
                                If score < existant.Score Then
                                    Dim nouveau As NoeudFaisceau = NouveauNoeudFaisceau(noeud, jeu, jet.Item1, jet.Item2, couleurJoueur, score, ecart, penalite)
                                    If existant.Score - score <= 1 Then
                                        nouveau.AmbiguIci = True
                                    End If
                                    ' The replacing node also inherits the uncertainty of the node
                                    ' it displaces.
                                    If existant.DernierCoupIncertain OrElse (autreParent AndAlso existant.Score - score <= 4) Then
                                        nouveau.DernierCoupIncertain = True
                                    End If
                                    nouveau.AmbiguChemin = nouveau.AmbiguChemin OrElse nouveau.AmbiguIci OrElse nouveau.DernierCoupIncertain
                                    atteints(cle) = nouveau
                                Else
                                    If score - existant.Score <= 1 Then
                                        existant.AmbiguIci = True
                                        existant.AmbiguChemin = True
                                    End If
                                    If autreParent AndAlso score - existant.Score <= 4 Then
                                        existant.DernierCoupIncertain = True
                                        existant.AmbiguChemin = True
                                    End If
                                End If
                            End If
                        Else
                            atteints(cle) = NouveauNoeudFaisceau(noeud, jeu, jet.Item1, jet.Item2, couleurJoueur, score, ecart, penalite)
                        End If
                    Next
                Next
            End If
        Next

        ' Sorting by score and then photo gap puts the best node first. DepartFaisceau and the
        ' cache key depend on that ordering.
        Dim gardes As List(Of NoeudFaisceau) = atteints.Values.OrderBy(Function(nd) nd.Score).ThenBy(Function(nd) nd.EcartPhoto).Take(TailleFaisceau).ToList()
        _faisceauCalcule = gardes
        _cleFaisceauCalcule = If(gardes.Count > 0, gardes(0).Etape.Etat.Cle(), "")
        ' Clearing the refusal key stops DepartFaisceau from reusing a beam through the "no move
        ' seen" branch after a fresh advance.
        _cleDepartFaisceauAucun = ""
        lignes.Add(String.Format("SUIVI : FAISCEAU — {0} position(s) de départ, {1} jeu(x) essayé(s), {2} position(s) atteinte(s), {3} gardée(s)", depart.Count, essais, atteints.Count, gardes.Count) &
                   If(photoLue AndAlso _barreClairesLuePhoto >= 0, String.Format(" ; barre lue : {0} claire(s), comptée dans l'écart.", _barreClairesLuePhoto), "."))
        Return gardes
    End Function

    ''' <summary>
    ''' Builds a child node from a legal play. The plays list is copied, and the path ambiguity and
    ''' anchor origin are taken from the parent. The per-step flags start false for the caller to
    ''' set.
    ''' </summary>
    Private Shared Function NouveauNoeudFaisceau(parent As NoeudFaisceau, jeu As JeuCandidat, de1 As Integer, de2 As Integer, couleur As Integer, score As Integer, ecart As Integer, penalite As Integer) As NoeudFaisceau
        Return New NoeudFaisceau With {
            .Parent = parent,
            .Etape = New EtapeRattrapage With {
                .Couleur = couleur,
                .De1 = de1,
                .De2 = de2,
                .Coups = New List(Of CoupApplicatif)(jeu.Coups),
                .EtatAvant = parent.Etape.Etat,
                .Etat = jeu.Etat},
            .Score = score,
            .EcartPhoto = ecart,
            .PenaliteJet = penalite,
            .AmbiguChemin = parent.AmbiguChemin,
            .DepuisAncre = parent.DepuisAncre}
    End Function

    ''' <summary>
    ''' Lists how two states differ, showing at most six entries followed by an ellipsis, or returns
    ''' "rien" when they are identical. visible is set only when a point's count differs after
    ''' capping at 4, so 5 against 6 checkers on a point stays invisible. barreOuSorties is set for
    ''' any bar difference, but for borne-off counts only when one side is zero.
    ''' </summary>
    Private Shared Function DifferenceEtatsFaisceau(etatA As EtatJeu, etatB As EtatJeu, ByRef visible As Boolean, ByRef barreOuSorties As Boolean) As String
        Dim differences As New List(Of String)()
        visible = False
        barreOuSorties = False
        For point As Integer = 1 To 24
            If etatA.Clair(point) <> etatB.Clair(point) Then
                differences.Add(String.Format("point {0} claires {1}/{2}", point, etatA.Clair(point), etatB.Clair(point)))
                If Math.Min(4, etatA.Clair(point)) <> Math.Min(4, etatB.Clair(point)) Then
                    visible = True
                End If
            End If
            If etatA.Fonce(point) <> etatB.Fonce(point) Then
                differences.Add(String.Format("point {0} foncées {1}/{2}", point, etatA.Fonce(point), etatB.Fonce(point)))
                If Math.Min(4, etatA.Fonce(point)) <> Math.Min(4, etatB.Fonce(point)) Then
                    visible = True
                End If
            End If
        Next
        If etatA.BarreClair <> etatB.BarreClair Then
            differences.Add(String.Format("barre claires {0}/{1}", etatA.BarreClair, etatB.BarreClair))
            barreOuSorties = True
        End If
        If etatA.BarreFoncee <> etatB.BarreFoncee Then
            differences.Add(String.Format("barre foncées {0}/{1}", etatA.BarreFoncee, etatB.BarreFoncee))
            barreOuSorties = True
        End If
        If etatA.SortiesClair <> etatB.SortiesClair Then
            differences.Add(String.Format("sorties claires {0}/{1}", etatA.SortiesClair, etatB.SortiesClair))
            If etatA.SortiesClair = 0 OrElse etatB.SortiesClair = 0 Then
                barreOuSorties = True
            End If
        End If
        If etatA.SortiesFoncee <> etatB.SortiesFoncee Then
            differences.Add(String.Format("sorties foncées {0}/{1}", etatA.SortiesFoncee, etatB.SortiesFoncee))
            If etatA.SortiesFoncee = 0 OrElse etatB.SortiesFoncee = 0 Then
                barreOuSorties = True
            End If
        End If
        If differences.Count = 0 Then
            Return "rien"
        End If
        Return String.Join(", ", differences.Take(6)) & If(differences.Count > 6, ", …", "") & If(visible, "", " (invisible sur la photo)")
    End Function

    ''' <summary>
    ''' Returns True only when bar and borne-off counts match and exactly two point counts differ.
    ''' Both must belong to one colour on adjacent points, one up by 1 and the other down by 1.
    ''' Example: light checkers going from 2 to 1 on point 5 and from 0 to 1 on point 4 give True.
    ''' </summary>
    Private Shared Function DecalageVoisinUnique(etatA As EtatJeu, etatB As EtatJeu) As Boolean
        If etatA.BarreClair <> etatB.BarreClair OrElse etatA.BarreFoncee <> etatB.BarreFoncee OrElse etatA.SortiesClair <> etatB.SortiesClair OrElse etatA.SortiesFoncee <> etatB.SortiesFoncee Then
            Return False
        End If
        Dim ecarts As New List(Of (Integer, Integer, Integer))()
        For point As Integer = 1 To 24
            If etatA.Clair(point) <> etatB.Clair(point) Then
                ecarts.Add((point, 1, etatB.Clair(point) - etatA.Clair(point)))
            End If
            If etatA.Fonce(point) <> etatB.Fonce(point) Then
                ecarts.Add((point, 2, etatB.Fonce(point) - etatA.Fonce(point)))
            End If
            ' The loop stops as soon as a third difference appears, since the result can no longer
            ' be True.
            If ecarts.Count > 2 Then
                Return False
            End If
        Next
        If ecarts.Count <> 2 Then
            Return False
        End If
        Dim premier As (Integer, Integer, Integer) = ecarts(0)
        Dim second As (Integer, Integer, Integer) = ecarts(1)
        Return premier.Item2 = second.Item2 AndAlso Math.Abs(premier.Item1 - second.Item1) = 1 AndAlso Math.Abs(premier.Item3) = 1 AndAlso premier.Item3 + second.Item3 = 0
    End Function

    ''' <summary>
    ''' Formats a step for the log as colour, dice high-low, and the first word of each formatted
    ''' play. A step without plays becomes "Cannot Move", and a missing step or play list gives an
    ''' empty string.
    ''' </summary>
    Private Function TexteEtapeFaisceau(etape As EtapeRattrapage) As String
        If etape Is Nothing OrElse etape.Coups Is Nothing Then
            Return ""
        End If
        Dim texteCoups As String = If(etape.Coups.Count = 0, "Cannot Move", String.Join(" ", etape.Coups.Select(Function(c) FormaterCoupApplicatif(c, etape.Couleur).Split(" "c)(0))))
        Return String.Format("{0} {1}-{2} : {3}", If(etape.Couleur = 1, "claires", "foncées"), Math.Max(etape.De1, etape.De2), Math.Min(etape.De1, etape.De2), texteCoups)
    End Function

#End Region

End Class
