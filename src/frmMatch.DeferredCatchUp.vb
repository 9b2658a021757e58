Imports System.Collections.Immutable
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits Form

    Private _raisonSansRattrapage As String
    Private _xgidDepartRattrapage As String
    Private _detectionPhotoDiffere As (Clair As Integer(), Fonce As Integer(), Inconnus As Integer())
    Private _clePhotoDepartCoup As (Partie As Integer, Coup As Integer, Couleur As Integer, NbLignes As Integer)
    Private _photoDepartCoup As OpenCvSharp.Mat
    Private _nomPhotoDepartCoup As String

    ' References

    ' Snapshot memory

    ' Tracking for current turn, dice and moves
    Private _turnNumber As Integer
    Private _snapshotAvantCoup As BoardSnapshot
    Private _notationAvantDernierCoup As InstantaneNotation

    ''' <summary>
    ''' Décide un coup absent de la notation par le faisceau multi-hypothèses :
    ''' départ = position sûre avant le coup et son complément, puis les jets possibles
    ''' (position inchangée = pas de jeu), dédupliqués par position. Chaque position
    ''' reçoit un score (écart à la photo + pénalité de jet) et, à score égal, la
    ''' séquence la plus courte est préférée. On avance toujours depuis la meilleure
    ''' position du faisceau. Si deux positions sûres sont atteintes, retour au live
    ''' par rattrapage (relecture des coups en différé + coup courant) ou réancrage
    ''' (coup courant « ???? » gardé pour le retraitement), par coup sans ambiguïté.
    ''' Résultat écrit dans <paramref name="resultat"/>. Retourne la décision
    ''' ("Rattrapage", "Reancrage" ou celle de la mise en différé).
    ''' </summary>
    Private Function DeciderParFaisceau(resultat As ResultatEtatApplicatif, lignes As List(Of String), ctx As ContexteDiffere,
            couleurJoueur As Integer, desLus As List(Of Integer), enDiffere As Boolean) As String
        lignes.Add("")
        Dim faisceau = DepartFaisceau(resultat, lignes, ctx, enDiffere, couleurJoueur)
        If faisceau.Count = 0 Then
            lignes.Add("SUIVI : FAISCEAU — aucune position de départ — hypothèse habituelle.")
            Return MettreEnDiffere(resultat, lignes, ctx, couleurJoueur, enDiffere)
        End If
        Dim nouveau = AvancerFaisceau(faisceau, couleurJoueur, desLus, resultat, lignes)
        If nouveau.Count = 0 Then
            lignes.Add("SUIVI : FAISCEAU — aucune position atteinte — hypothèse habituelle.")
            Return MettreEnDiffere(resultat, lignes, ctx, couleurJoueur, enDiffere)
        End If
        resultat.FaisceauSuivant = nouveau
        Dim meilleur = nouveau(0)
        ' Position suivante clairement distincte : première position du faisceau qui
        ' n'est ni indiscernable sur la photo, ni à une dame décalée d'une flèche.
        Dim prochain As NoeudFaisceau = Nothing
        Dim raisonProchain As String = ""
        Dim nbIndiscernables = 0
        Dim nbDecales = 0
        ' Starts at 1 because index 0 is the best node itself. The loop stops at the first
        ' position that is neither indistinguishable nor a one-point shift.
        For i = 1 To nouveau.Count - 1
            Dim diffCleoups As Boolean = False
            Dim diffBar As Boolean = False
            Dim diff = DifferenceEtatsFaisceau(meilleur.Etape.Etat, nouveau(i).Etape.Etat, diffCleoups, diffBar)
            If Not diffCleoups AndAlso Not diffBar Then
                nbIndiscernables += 1
            ElseIf Not diffBar AndAlso DecalageVoisinUnique(meilleur.Etape.Etat, nouveau(i).Etape.Etat) Then
                nbDecales += 1
            Else
                prochain = nouveau(i)
                raisonProchain = diff
                Exit For
            End If
        Next
        ' With no clearly distinct next position the gap is Integer.MaxValue, so the too-close
        ' brake below never fires. For example, a best score of 1 and a next score of 4 give a gap
        ' of 3.
        Dim scoreProchain = If(prochain Is Nothing, Integer.MaxValue, prochain.Score - meilleur.Score)
        lignes.Add($"SUIVI : FAISCEAU — meilleure position score {meilleur.Score} (photo : {meilleur.EcartPhoto} écart(s), dés : {meilleur.PenaliteJet}) — {TexteEtapeFaisceau(meilleur.Etape)}{If(meilleur.DepuisAncre, " [chemin depuis la photo]", "")} ; suivante : {If(prochain Is Nothing, "aucune", $"score {prochain.Score} ({TexteEtapeFaisceau(prochain.Etape)}) — diffère par {raisonProchain}")}{If(nbIndiscernables > 0, $" ; {nbIndiscernables} position(s) indiscernable(s) sur la photo écartée(s)", "")}{If(nbDecales > 0, $" ; {nbDecales} position(s) à une dame décalée d'une flèche écartée(s)", "")}.")
        If enDiffere Then
            ' Retour au live : la meilleure position doit expliquer la photo avec le jet
            ' lu, sans ambiguïté, depuis une photo précédente confirmée (à 2 écarts de
            ' photo près), et se détacher assez de la position suivante ; sinon le
            ' différé est maintenu.
            Dim depart = meilleur.Parent
            ' AndAlso binds tighter than OrElse: the parent must exist, and then either it has a
            ' parent of its own with at most 2 photo gaps and no dice penalty, or it is the root
            ' reached from the photo anchor.
            Dim deuxiemePhotoConfirmee = depart IsNot Nothing AndAlso
                (depart.Parent IsNot Nothing AndAlso depart.EcartPhoto <= 2 AndAlso depart.PenaliteJet = 0 OrElse
                 depart.Parent Is Nothing AndAlso depart.DepuisAncre)
            Dim freinsReancrage As New List(Of String)
            If meilleur.EcartPhoto > 1 Then freinsReancrage.Add($"photo à {meilleur.EcartPhoto} écart(s)")
            If meilleur.PenaliteJet > 0 Then freinsReancrage.Add("jet différent des dés lus")
            If meilleur.AmbiguIci Then freinsReancrage.Add("plusieurs jeux mènent à cette position")
            If meilleur.DernierCoupIncertain Then freinsReancrage.Add("une autre suite mène à cette position par un autre dernier coup")
            If Not deuxiemePhotoConfirmee Then freinsReancrage.Add("photo précédente non confirmée")
            ' Required score gap: 2 for an exact photo, 3 otherwise. It is raised to 4 when the
            ' next position differs on the bar or in borne-off checkers.
            Dim ecartMin = If(meilleur.EcartPhoto = 0, 2, 3)
            If prochain IsNot Nothing AndAlso (prochain.Etape.Etat.BarreClair <> meilleur.Etape.Etat.BarreClair OrElse prochain.Etape.Etat.BarreFoncee <> meilleur.Etape.Etat.BarreFoncee) Then ecartMin = Math.Max(ecartMin, 4)
            If prochain IsNot Nothing AndAlso (prochain.Etape.Etat.SortiesClair <> meilleur.Etape.Etat.SortiesClair OrElse prochain.Etape.Etat.SortiesFoncee <> meilleur.Etape.Etat.SortiesFoncee) Then ecartMin = Math.Max(ecartMin, 4)
            ' For example, a best score of 1 with one photo gap needs 3. A next position at score
            ' 3 gives 2, which keeps the deferral.
            If scoreProchain < ecartMin Then freinsReancrage.Add($"position suivante trop proche ({scoreProchain} point(s) pour {ecartMin})")
            If freinsReancrage.Count = 0 Then
                ' Chemin du départ sûr au meilleur nœud : rattrapage s'il couvre exactement
                ' les coups en différé plus le coup courant, sans jet douteux sur une photo
                ' imparfaite ni position voisine possible ; sinon réancrage sur le coup
                ' courant, les coups en différé restant « ???? ».
                Dim cheminMeilleur As New List(Of NoeudFaisceau)
                Dim cur = meilleur
                ' The root, which is the safe start, has no parent and is excluded, so the path
                ' lists only the moves played after it.
                Do While cur IsNot Nothing AndAlso cur.Parent IsNot Nothing
                    cheminMeilleur.Insert(0, cur)
                    cur = cur.Parent
                Loop
                Dim etapesRattrapage = cheminMeilleur.Select(Function(nd) nd.Etape).ToList()
                Dim nbEcartsPhoto = cheminMeilleur.Where(Function(nd) nd.EcartPhoto > 2).Count()
                Dim nbDiffereDemandes = If(ctx.CoupsDifferes Is Nothing, -1, ctx.CoupsDifferes.Count)
                Dim refusRattrapage = ""
                If meilleur.DepuisAncre Then
                    refusRattrapage = "chemin depuis la photo, pas depuis la position sûre"
                ElseIf meilleur.AmbiguChemin Then
                    refusRattrapage = "plusieurs chemins proches"
                ElseIf Not ctx.NotationAvantDecrochageConnue Then
                    refusRattrapage = "notation d'avant le décrochage inconnue"
                ElseIf etapesRattrapage.Count <> nbDiffereDemandes + 1 Then
                    refusRattrapage = $"{etapesRattrapage.Count} coup(s) dans le chemin pour {nbDiffereDemandes} coup(s) en différé"
                ElseIf nbDiffereDemandes > 4 Then
                    refusRattrapage = $"{nbDiffereDemandes} coups en différé (au plus {4})"
                ElseIf cheminMeilleur.Any(Function(nd) nd.PenaliteJet > 0 AndAlso nd.EcartPhoto > 0) Then
                    refusRattrapage = "un jet du chemin diffère des dés lus sur une photo imparfaite"
                ElseIf nouveau.Count > 1 AndAlso nouveau(1).Score - meilleur.Score < ecartMin Then
                    refusRattrapage = "une position voisine reste possible (dame décalée ou cachée)"
                ElseIf nbEcartsPhoto > 1 Then   ' photos à plus de 2 écarts
                    refusRattrapage = $"{nbEcartsPhoto} photos mal expliquées dans le chemin"
                End If
                If refusRattrapage = "" Then
                    lignes.Add($"SUIVI : FAISCEAU — chemin sûr depuis la position sûre — RATTRAPAGE de {nbDiffereDemandes} coup(s) en différé, retour au live :")
                    For Each e In etapesRattrapage
                        lignes.Add($"SUIVI : FAISCEAU —   {TexteEtapeFaisceau(e)}")
                    Next
                    AppliquerSuiteRetrouvee(resultat, etapesRattrapage, DecisionDiffereRattrapage, lignes)
                    Return DecisionDiffereRattrapage
                End If
                lignes.Add($"SUIVI : FAISCEAU — position confirmée par deux photos — RETOUR AU LIVE ; coups « ???? » gardés pour le retraitement ({refusRattrapage}).")
                ' The refusal reason is kept after re-anchoring.
                _raisonSansRattrapage = refusRattrapage
                ' Re-anchoring passes only the best step, so the deferred moves stay unresolved.
                AppliquerSuiteRetrouvee(resultat, New List(Of EtapeRattrapage) From {meilleur.Etape}, DecisionDiffereReancrage, lignes)
                Return DecisionDiffereReancrage
            End If
            lignes.Add("SUIVI : FAISCEAU — différé maintenu (" & String.Join(", ", freinsReancrage) & ").")
        End If
        ' Deferral continues with the best position recorded as the working hypothesis.
        resultat.HypotheseFaisceau = meilleur.Etape.Etat
        Return MettreEnDiffere(resultat, lignes, ctx, couleurJoueur, enDiffere)
    End Function

    ''' <summary>
    ''' Chemin du meilleur nœud du faisceau : du premier coup après la position de
    ''' départ jusqu'à ce nœud (vide si le faisceau est vide).
    ''' </summary>
    Private Shared Function CheminMeilleurFaisceau(faisceau As List(Of NoeudFaisceau)) As List(Of NoeudFaisceau)
        Dim chemin As New List(Of NoeudFaisceau)
        If faisceau Is Nothing OrElse faisceau.Count = 0 Then Return chemin
        Dim cur = faisceau(0)
        Do While cur IsNot Nothing AndAlso cur.Parent IsNot Nothing
            chemin.Insert(0, cur)
            cur = cur.Parent
        Loop
        Return chemin
    End Function

    ''' <summary>
    ''' Propose, pour chaque coup incertain de la période de différé en cours, le coup
    ''' correspondant du meilleur chemin du faisceau (dés, coups, notation, clés des
    ''' positions avant et après, écarts de photo et ambiguïtés), puis enregistre le
    ''' différé. Le coup courant n'est pris que si <paramref name="coupCourantInclus"/>.
    ''' Rien n'est proposé si les joueurs au trait ne concordent pas.
    ''' </summary>
    Private Sub ProposerCoupsDuFaisceau(faisceau As List(Of NoeudFaisceau), coupCourantInclus As Boolean)
        If _differe Is Nothing Then Return
        Dim periode = _differe.PeriodeEnCours
        If periode Is Nothing OrElse periode.Coups.Count = 0 Then Return
        Dim chemin = CheminMeilleurFaisceau(faisceau)
        Dim sequence As New List(Of NoeudFaisceau)(chemin)
        ' Without the current move, the last node is dropped because that move is inscribed
        ' separately.
        If Not coupCourantInclus AndAlso sequence.Count > 0 Then sequence.RemoveAt(sequence.Count - 1)
        If sequence.Count = 0 Then Return
        ' Aligns the tails of both lists. For example, 5 path nodes and 3 period moves give nbC 3,
        ' offSeq 2 and offP 0, so the last three nodes face the three moves.
        Dim nbC = Math.Min(sequence.Count, periode.Coups.Count)
        Dim offSeq = sequence.Count - nbC
        Dim offP = periode.Coups.Count - nbC
        ' A single player-to-move mismatch abandons every proposal, not just the mismatched move.
        For j = 0 To nbC - 1
            If periode.Coups(offP + j).JoueurAuTrait <> sequence(offSeq + j).Etape.Couleur Then Return
        Next
        ' L'écart à la photo suivante vaut -1 pour le dernier coup du chemin.
        Dim nbPropositions = 0
        For j = 0 To nbC - 1
            Dim coupPeriode = periode.Coups(offP + j)
            ' Only moves still marked uncertain receive proposals. Other moves keep their current
            ' values.
            If coupPeriode.Etat <> EtatDiffere.ARetraiter Then Continue For
            Dim nd = sequence(offSeq + j)
            Dim etape = nd.Etape
            If etape Is Nothing OrElse etape.EtatAvant Is Nothing OrElse etape.Etat Is Nothing OrElse etape.Coups Is Nothing Then Continue For
            ' Jet incomplet (dé inconnu) : rien à proposer.
            Dim desCoup = TexteDes(etape.De1, etape.De2)
            If desCoup = "" Then Continue For
            coupPeriode.DesProposes = desCoup
            coupPeriode.CoupsProposes = CoderCoupsProposes(etape.Coups)
            coupPeriode.NotationProposee = TexteEtapeFaisceau(etape)
            coupPeriode.CleAvantProposee = etape.EtatAvant.Cle()
            coupPeriode.CleApresProposee = etape.Etat.Cle()
            coupPeriode.EcartPhotoPropose = nd.EcartPhoto
            Dim idxNd = offSeq + j
            ' Reads from chemin, not sequence. When the current move is excluded, the last
            ' proposed move still gets the photo gap of the dropped current node. Only the very
            ' last path node gets -1.
            coupPeriode.EcartPhotoSuivantePropose = If(idxNd + 1 < chemin.Count, chemin(idxNd + 1).EcartPhoto, -1)
            coupPeriode.PenaliteDesPropose = nd.PenaliteJet
            coupPeriode.PlusieursJeuxPropose = nd.AmbiguIci
            coupPeriode.CheminsProchesPropose = nd.AmbiguChemin
            nbPropositions += 1
        Next
        ' Nothing is saved when no move received a proposal.
        If nbPropositions = 0 Then Return
        Try
            _differe.Enregistrer()
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    ''' <summary>Pénalité de jet : écarts de dés vis-à-vis des dés lus d'un coup.</summary>
    Private Shared Function PenaliteDes(de1 As Integer, de2 As Integer, spec As CoupDifferePourRattrapage) As Integer
        ' If no die was read there is no penalty. If only the first die was read, the penalty is 0
        ' when either rolled die matches it and 1 otherwise.
        If spec.De1 <= 0 Then Return 0
        If spec.De2 <= 0 Then Return If(de1 = spec.De1 OrElse de2 = spec.De1, 0, 1)
        If MemeJet(de1, de2, spec.De1, spec.De2) Then Return 0
        ' Each rolled die can match only one read die. For example, a roll of 3-3 read as 3-5
        ' costs 1, and a roll of 6-1 read as 2-4 costs 2.
        Dim dic = New List(Of Integer) From {de1, de2}
        Dim ecarts = 0
        For Each de In {spec.De1, spec.De2}
            If dic.Contains(de) Then
                dic.Remove(de)
            Else
                ecarts += 1
            End If
        Next
        Return ecarts
    End Function

    ''' <summary>Retour au live avec une suite retrouvée : rattrapage (plusieurs coups,
    ''' le dernier inclus dans la suite) ou réancrage (coup courant seul).</summary>
    Private Shared Sub AppliquerSuiteRetrouvee(resultat As ResultatEtatApplicatif, etapes As List(Of EtapeRattrapage),
            statut As String, lignes As List(Of String))
        ' etapes must not be empty. The last step is the current move, hence Count - 1 recovered
        ' deferred moves.
        Dim dernier = etapes(etapes.Count - 1)
        resultat.Statut = statut
        resultat.Message = If(statut = DecisionDiffereRattrapage,
            $"Rattrapage : {etapes.Count - 1} coup(s) différé(s) retrouvé(s) par les coups légaux.",
            "Réancrage : position de la photo précédente confirmée par un coup légal.")
        resultat.Coups = New List(Of CoupApplicatif)(dernier.Coups)
        resultat.DesJoues = New List(Of Integer) From {dernier.De1, dernier.De2}
        resultat.EtatFinal = dernier.Etat
        resultat.Recalage = ""
        resultat.EcartVisible = 0
        resultat.EtapesRattrapage = etapes
        lignes.Add(If(statut = DecisionDiffereRattrapage, "RATTRAPAGE RÉUSSI : retour au live.", "RÉANCRAGE RÉUSSI : retour au live."))
    End Sub

    Private Shared Function TexteDes(de1 As Integer, de2 As Integer) As String
        If de1 < 1 OrElse de2 < 1 Then Return ""
        ' Higher die first, for example 3 and 5 give "53". An empty string means a die is unknown.
        Return $"{Math.Max(de1, de2)}{Math.Min(de1, de2)}"
    End Function

    ''' <summary>Code les coups proposés pour un coup différé (CoupDiffere.CoupsProposes) :
    ''' « source/destination/dé » par coup, en numéros de zone (25 = barre, 0 = sortie), suivi de
    ''' « * » pour une prise, séparés par des espaces ; "" sans coup. Par exemple « 13/8/5 8/5/3* ».</summary>
    Private Shared Function CoderCoupsProposes(coups As List(Of CoupApplicatif)) As String
        If coups Is Nothing Then Return ""
        Return String.Join(" ", coups.Select(Function(c) $"{c.Source}/{c.Destination}/{c.De}{If(c.Prise, "*", "")}"))
    End Function

    ''' <summary>Avant l'inscription du coup lui-même : rejoue les coups retrouvés
    ''' (en restaurant la notation d'avant décrochage pour un rattrapage), pour que le
    ''' coup courant soit joué depuis la position sûre retrouvée.</summary>
    Private Sub PreparerInscriptionApresDiffere(decision As String, resultat As ResultatEtatApplicatif)
        If resultat Is Nothing OrElse resultat.EtapesRattrapage Is Nothing Then Return
        RattraperCoupsDifferes(resultat.EtapesRattrapage, decision = DecisionDiffereRattrapage)
    End Sub

    ''' <summary>Rejoue, par leurs effets mécaniques, les coups retrouvés, sauf le
    ''' dernier s'il comporte des déplacements ; restaure d'abord la notation d'avant
    ''' décrochage si demandé. Le coup courant reste à inscrire depuis la position
    ''' sûre.</summary>
    Private Sub RattraperCoupsDifferes(etapes As List(Of EtapeRattrapage),
            restaurerNotation As Boolean)
        If etapes Is Nothing OrElse etapes.Count = 0 Then Return
        If restaurerNotation Then
            ' Without the saved notation the whole catch-up is skipped and the board is not
            ' touched.
            If _notationAvantDecrochage Is Nothing Then Return
            _notationAvantDernierCoup = _notationAvantDecrochage
            RestaurerNotationAvantCoup()
            ' The saved notation is used once. A later catch-up in the same period finds none and
            ' stops at the check above.
            _notationAvantDecrochage = Nothing
        End If
        ' The board, snapshot and XGID are taken from the position before the first recovered
        ' step.
        AppliquerEtatAuPlateau(etapes(0).EtatAvant)
        _snapshotAvantCoup = _boardManager.CloneSnapshot()
        _xgidDepartRattrapage = CaptureCurrentXGID(JoueurDepuisCouleurInterne(etapes(0).Couleur))
        Dim dernier = etapes.Count - 1
        ' Le dernier coup n'est rejoué ici que s'il n'a aucun déplacement.
        Dim derniereRejouee = If(etapes(dernier).Coups.Count = 0, dernier, dernier - 1)
        For i = 0 To derniereRejouee
            Dim etape = etapes(i)
            ' When the last step is replayed here, the notation is memorised just before it so
            ' that it can still be undone.
            If i = dernier Then MemoriserNotationAvantCoup()
            AppliquerEtatAuPlateau(etape.Etat)
            _moveManager.SetCurrentPlayer(JoueurDepuisCouleurInterne(etape.Couleur))
            _currentTurnDice = TexteDes(etape.De1, etape.De2)
            _currentTurnMoves.Clear()
            If etape.Coups.Count = 0 Then
                _currentTurnMoves.Add("Cannot Move")
            Else
                For Each c In etape.Coups
                    AddMoveToList(NumeroPourMoveManager(c.Source), NumeroPourMoveManager(c.Destination), c.Prise)
                Next
            End If
            SaveTurn()
            _moveManager.EndTurn()
        Next
        If etapes(dernier).Coups.Count > 0 Then MemoriserNotationAvantCoup()
        Dim etatAvant = etapes(dernier).EtatAvant
        ' The previous-photo memory is set to the position before the last step, so the current
        ' move is compared from the recovered safe position.
        _etatPrecedentSauvegarde = etatAvant.VersDictionnaire()
        _barrePrecedenteSauvegarde = (etatAvant.BarreClair, etatAvant.BarreFoncee)
        _sortiesPrecedentesSauvegarde = (etatAvant.SortiesClair, etatAvant.SortiesFoncee)
        _instantaneDiffere = Nothing
    End Sub

    ''' <summary>Traite la décision rendue par l'analyse : décrochage proprement dit
    ''' (entrée en différé), rattrapage ou réancrage conclus, résynchro.
    ''' Retourne True si la procédure a été gérée de bout en bout (fin de manche
    ''' confirmée ou reconnue sur la photo).</summary>
    Private Function TraiterDiffereApresAnalyse(decision As String, statut As String, warpFileName As String, couleurJoueur As Integer,
            desAffiches As List(Of Integer), xgidAvant As String, message As String, enDiffereAuDepart As Boolean,
            resultat As ResultatEtatApplicatif) As Boolean
        If _differe Is Nothing Then Return False
        ' Only colours 1 and 2 are handled, so 3 - couleurJoueur is always the opponent.
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then Return False
        If (decision = DecisionDiffereDecrocher OrElse decision = DecisionDiffereFinManche) AndAlso statut = DecisionDiffereDecrocher Then
            ' If the opponent has no checkers left, the opponent won on the previous move. The
            ' board takes that final state, and the current move is not inscribed. No question is
            ' asked on the test bench.
            If decision = DecisionDiffereDecrocher AndAlso resultat IsNot Nothing AndAlso resultat.AdversaireSansDame AndAlso
                    resultat.EtatFinAdversaire IsNot Nothing AndAlso Not _bancEssaiActif AndAlso
                    ConfirmerFinManchePhoto(3 - couleurJoueur, True, couleurJoueur) Then
                AppliquerEtatAuPlateau(resultat.EtatFinAdversaire)
                Return True
            End If
            InscrireCoupDiffere(warpFileName, couleurJoueur, desAffiches, xgidAvant, message, enDiffereAuDepart, resultat)
            ProposerSaisieDesClavier(warpFileName, couleurJoueur, desAffiches, resultat)
            ' Both counters grow only when already deferred at the start and the result qualifies;
            ' otherwise they reset to 0.
            _conformesConsecutifs = If(enDiffereAuDepart AndAlso resultat IsNot Nothing AndAlso resultat.SuiviConforme, _conformesConsecutifs + 1, 0)
            _acceptablesConsecutifs = If(enDiffereAuDepart AndAlso resultat IsNot Nothing AndAlso resultat.SuiviAcceptable, _acceptablesConsecutifs + 1, 0)
            If resultat IsNot Nothing Then
                If resultat.DetecteClair IsNot Nothing Then
                    ' The photo detection is replaced only when a light-side detection exists.
                    _detectionPhotoDiffere = (resultat.DetecteClair, resultat.DetecteFonce, resultat.Inconnus)
                End If
                _ancreCandidate = resultat.AncreCandidate
                _faisceau = resultat.FaisceauSuivant
                ProposerCoupsDuFaisceau(resultat.FaisceauSuivant, True)
                _maisonPhotoPrecedenteClair = resultat.MaisonClair
                _maisonPhotoPrecedenteFoncee = resultat.MaisonFoncee
            End If
            ' An end of game recognised on the photo ends the procedure without asking the player.
            If decision = DecisionDiffereFinManche Then
                RefreshStatus(Traduction.Tr("frmMatch.etat.FinMancheDiffere", "Fin de manche reconnue sur la photo : coups en différé à compléter en fin de match."))
                Return True
            End If
            ' Here the photographed player is asked about as the winner. On a refusal, or on the
            ' test bench, the game goes on.
            If resultat Is Nothing OrElse Not resultat.FinMancheProbable OrElse resultat.EtatFinMancheProbable Is Nothing OrElse
                    _bancEssaiActif OrElse Not ConfirmerFinManchePhoto(couleurJoueur, False, couleurJoueur) Then
                Return False
            End If
            AppliquerEtatAuPlateau(resultat.EtatFinMancheProbable)
            RefreshStatus(Traduction.Tr("frmMatch.etat.FinMancheDiffere", "Fin de manche reconnue sur la photo : coups en différé à compléter en fin de match."))
            Return True
        End If
        If decision = DecisionDiffereRattrapage AndAlso statut = DecisionDiffereRattrapage Then
            TerminerRattrapage()
        ElseIf decision = DecisionDiffereReancrage AndAlso statut = DecisionDiffereReancrage Then
            If resultat IsNot Nothing Then ProposerCoupsDuFaisceau(resultat.FaisceauSuivant, False)
            TerminerReancrage(warpFileName)
        ElseIf decision = DecisionDiffereResynchro AndAlso (statut = "Conforme" OrElse statut = "ConformeAvecEcarts" OrElse statut = "Bloque") Then
            TerminerSuiviHypothese(warpFileName, xgidAvant)
        ElseIf DiffereEnCours() Then
            RafraichirAffichageDiffere()
        End If
        Return False
    End Function

    ''' <summary>
    ''' Questionne le joueur sur une fin de manche reconnue sur la photo.
    ''' Vrai si le joueur la confirme.
    ''' </summary>
    Private Function ConfirmerFinManchePhoto(gagnant As Integer, adversaireSansDame As Boolean, joueurPhoto As Integer) As Boolean
        Dim nomGagnant = NomJoueurCouleur(JoueurDepuisCouleurInterne(gagnant))
        Dim nomPhoto = NomJoueurCouleur(JoueurDepuisCouleurInterne(joueurPhoto))
        Dim question = If(adversaireSansDame,
            Traduction.Tr("frmMatch.differe.QuestionFinMancheAdversaire",
                "Il ne reste plus aucune dame de {0} sur le plateau : {0} a sorti sa dernière dame au coup précédent et a gagné la manche.{1}{1}Oui : fin de la manche, gagnée par {0} (le coup de {2} n'est pas inscrit).{1}Non : la partie continue.",
                nomGagnant, vbCrLf, nomPhoto),
            Traduction.Tr("frmMatch.differe.QuestionFinManche",
                "Femto ne voit plus aucune dame de {0} sur le plateau.{1}{1}{0} a-t-il sorti sa dernière dame ?{1}Oui : fin de la manche, gagnée par {0}.{1}Non : la partie continue.",
                nomGagnant, vbCrLf))
        ' 32 is the Question icon value of MessageBoxIcon. Yes is the default button.
        Return MessageBox.Show(Me, question,
            Traduction.Tr("frmMatch.differe.TitreFinManche", "Fin de la manche ?"),
            MessageBoxButtons.YesNo, CType(TailleIconeFemtoSousMenu, MessageBoxIcon),
            MessageBoxDefaultButton.Button1) = DialogResult.Yes
    End Function

    ''' <summary>Capture la photo de départ d'une période de différé : celle qui
    ''' précède la photo courante, ou celle déjà gardée pour le même coup.</summary>
    Private Sub EnregistrerPhotoDepartPeriode(warpFileName As String, couleurJoueur As Integer)
        Try
            ' The key includes the move list count, so a move inscribed in the same turn makes the
            ' cached photo stale.
            Dim cleCoup = (_match.CurrentGame, _turnNumber, couleurJoueur, lvMoves.Items.Count)
            ' Même coup : pas de relecture de la photo.
            If _photoDepartCoup IsNot Nothing AndAlso cleCoup.Equals(_clePhotoDepartCoup) Then
                ' A clone is recorded so that the cached photo survives the Using block.
                Using cl = _photoDepartCoup.Clone()
                    _differe.EnregistrerPhotoDepart(cl)
                End Using
                Return
            End If
            Dim fichierPrec As String = Nothing
            SyncLock _verrouWarps
                Dim i = _warpsEnMemoire.FindIndex(Function(p) p.Key = warpFileName)
                ' The previous warp is the one just before the current file in memory. If the
                ' current file is first or absent, nothing is recorded.
                If i > 0 Then fichierPrec = _warpsEnMemoire(i - 1).Key
            End SyncLock
            If String.IsNullOrEmpty(fichierPrec) Then Return
            Using w = LireWarp(fichierPrec)
                If w Is Nothing OrElse w.Empty() Then Return
                _differe.EnregistrerPhotoDepart(w)
                ' The old cached photo is disposed before it is replaced. w itself is disposed
                ' when the Using block ends, hence the clone.
                _photoDepartCoup?.Dispose()
                _photoDepartCoup = w.Clone()
                _clePhotoDepartCoup = cleCoup
                _nomPhotoDepartCoup = IO.Path.GetFileName(fichierPrec)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>Inscrit en différé le coup que l'analyse n'a pas compris : « ???? » dans la
    ''' notation, précédé des dés lus, et dans le différé avec sa photo et les détections de la
    ''' photo. Au décrochage, la période s'ouvre d'abord (position et notation d'avant le coup,
    ''' photo de départ), puis le plateau est recalé sur la photo quand c'est possible.</summary>
    Private Sub InscrireCoupDiffere(warpFileName As String, couleurJoueur As Integer, desAffiches As List(Of Integer),
            xgidAvant As String, message As String, enDiffereAuDepart As Boolean, resultat As ResultatEtatApplicatif)
        If _differe Is Nothing OrElse (couleurJoueur <> 1 AndAlso couleurJoueur <> 2) Then Return
        Dim joueur = JoueurDepuisCouleurInterne(couleurJoueur)
        Dim decrochage = Not _differe.EnDiffere
        If decrochage Then
            ' La notation d'avant le coup sert au rattrapage.
            _notationAvantDecrochage = _notationAvantDernierCoup
            _differe.Decrocher(xgidAvant)
            EnregistrerPhotoDepartPeriode(warpFileName, couleurJoueur)
        End If
        ' Only dice 1 to 6 are kept, higher first: [3, 5] gives "53", written as "53: ????".
        Dim desLus = String.Join("", If(desAffiches, New List(Of Integer)).Where(Function(d) d >= 1 AndAlso d <= 6).OrderByDescending(Function(d) d))
        _moveManager.SetCurrentPlayer(joueur)
        _currentTurnDice = desLus
        _currentTurnMoves.Clear()
        _currentTurnMoves.Add("????")
        SaveTurn()
        _moveManager.EndTurn()
        If lvMoves.Items.Count = 0 Then Return
        ' The move just saved is on the last row, in its player's column.
        Dim ligne = lvMoves.Items(lvMoves.Items.Count - 1)
        Dim numero As Integer
        Integer.TryParse(ligne.Text, numero)
        Dim texte = If(message, "")
        Dim raison = If(texte.StartsWith("Aucun déplacement vu", StringComparison.Ordinal), RaisonDiffere.AucunDeplacementVu,
            If(enDiffereAuDepart, RaisonDiffere.PendantDiffere,
            If(texte.StartsWith("Dés illisibles", StringComparison.Ordinal), RaisonDiffere.DesIllisibles,
            If(resultat Is Nothing OrElse resultat.DetecteClair Is Nothing, RaisonDiffere.PositionIllisible, RaisonDiffere.AucunCoupLegal))))
        Dim coup As New CoupDiffere With {
            .IndexLigne = ligne.Index, .NumeroManche = _match.CurrentGame, .NumeroCoup = numero,
            .JoueurAuTrait = couleurJoueur, .ColonneBlanc = (joueur = PlayerColor.White), .Raison = raison,
            .MessageAnalyse = texte, .DesLus = desLus,
            .ValeurVideau = boardPanel.CubeValue, .ProprietaireVideau = If(boardPanel.CubeOwner, ""),
            .PenduleBlancMs = CLng(_tempsBlanc.TotalMilliseconds), .PenduleNoirMs = CLng(_tempsNoir.TotalMilliseconds)}
        Try
            _differe.AjouterCoup(coup, warpFileName)
            ' Les détections de la photo contrôlent, au retraitement, le départ de la période et la saisie.
            If resultat IsNot Nothing AndAlso resultat.DetecteClair IsNot Nothing AndAlso coup.FichierPhoto <> "" Then
                _detectionsCoupsDifferes(coup.FichierPhoto) = (resultat.DetecteClair, resultat.DetecteFonce, resultat.Inconnus, resultat.MasqueInconnus)
            End If
        Catch ex As Exception
            _erreursMemorisationDiffere += 1
            _derniereErreurMemorisationDiffere = ex.Message
        End Try
        JournaliserEvenement($"Coup de {NomJoueurCouleur(joueur)} inscrit en différé « {desLus}: ???? » ({raison}{If(decrochage, ", décrochage", "")}) : {texte}")
        RafraichirAffichageDiffere()
        ' Au décrochage, le plateau est recalé sur la photo dès que la caméra est libre.
        If decrochage AndAlso RecalageAuDecrochagePossible() Then
            _recalageAuDecrochageImminent = True
            RafraichirAffichageDiffere()
            LancerRecalageApresDecrochage(warpFileName, couleurJoueur)
        End If
    End Sub

    ''' <summary>Pendant un différé, un coup où aucun déplacement n'est vu ne bloque pas la
    ''' partie : il est inscrit en différé, et le faisceau avancé par l'analyse est gardé pour
    ''' le coup suivant. Hors différé, rien n'est fait (False) : le joueur doit jouer.</summary>
    Private Function DiffererAucunDeplacementVu(warpFileName As String, couleurJoueur As Integer, desEffectifs As List(Of Integer),
            xgidAvant As String, message As String, enDiffere As Boolean, resultat As ResultatEtatApplicatif) As Boolean
        If Not enDiffere OrElse Not DiffereEnCours() Then Return False
        InscrireCoupDiffere(warpFileName, couleurJoueur, desEffectifs, xgidAvant, message, enDiffere, resultat)
        If resultat IsNot Nothing AndAlso resultat.FaisceauSuivant IsNot Nothing Then
            _faisceau = resultat.FaisceauSuivant
            ProposerCoupsDuFaisceau(resultat.FaisceauSuivant, True)
        End If
        Return True
    End Function

    ''' <summary>Rattrapage conclu : les coups retrouvés sont déjà réinscrits dans la notation
    ''' (RattraperCoupsDifferes) ; la période rattrapée quitte le différé, photos comprises, et
    ''' le direct reprend.</summary>
    Private Sub TerminerRattrapage()
        Dim nombre = If(_differe.PeriodeEnCours Is Nothing, 0, _differe.PeriodeEnCours.Coups.Count)
        Try
            _differe.AbandonnerPeriodeRattrapee()
        Catch ex As Exception
        End Try
        JournaliserEvenement($"Rattrapage : {nombre} coup(s) en différé retrouvé(s) par les coups légaux et inscrit(s), retour au direct.")
        _notationAvantDecrochage = Nothing
        _instantaneDiffere = Nothing
        OublierIndicesPhoto()
        RafraichirAffichageDiffere()
    End Sub

    ''' <summary>Réancrage conclu : la période est resynchronisée sur la position sûre d'avant
    ''' le coup courant (RattraperCoupsDifferes) ; ses coups restent « ???? » pour le
    ''' retraitement.</summary>
    Private Sub TerminerReancrage(warpFileName As String)
        JournaliserEvenement($"Réancrage : retour au direct, coup(s) « ???? » gardé(s) pour le retraitement ({_raisonSansRattrapage}).")
        TerminerSuiviHypothese(warpFileName, _xgidDepartRattrapage)
    End Sub

    ''' <summary>L'hypothèse suivie pendant le différé est confirmée : la période est
    ''' resynchronisée sur la position d'avant le coup courant, avec la photo de ce coup ; ses
    ''' coups restent « ???? » pour le retraitement et le direct reprend.</summary>
    Private Sub TerminerSuiviHypothese(warpFileName As String, xgidAvant As String)
        If Not DiffereEnCours() Then Return
        Try
            Using photo = LireWarp(warpFileName)
                _differe.Resynchroniser(xgidAvant, photo)
            End Using
        Catch ex As Exception
        End Try
        _notationAvantDecrochage = Nothing
        _instantaneDiffere = Nothing
        OublierIndicesPhoto()
        RafraichirAffichageDiffere()
    End Sub

End Class
