' Works out, for a bench replay, why the tracker lost a move, and how good its guesses were for
' moves the reference marks « ???? ». AnalyserCauseBanc handles one move at a time. It reads the
' true roll from the reference notation, compares it with the dice read from the photo, and counts
' the result into the shared BilanCausesBanc. On the first move of a dropout it opens a period,
' and it closes that period when a later decision brings tracking back. To open a period it calls
' ClasserDecrochageBanc. That function plays every roll from JetsPossibles from the held start
' position and scores each arrival against the photo through EcartPhotoBanc. It then picks exactly
' one cause in a fixed priority order. The caller must pass etaitEnDiffere correctly, so that only
' the first dropout move opens a period.
Imports System.Text.RegularExpressions
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' File name quoted in the detail of the provoked cause; the list of provoked photos itself
    ''' arrives through the provoques argument.
    ''' </summary>
    Private Const NomFichierDifferesProvoques As String = "Differes_provoques.txt"
    ''' <summary>
    ''' Cause labels written in the report and stored in PeriodeCauseBanc.Cause.
    ''' ClasserDecrochageBanc returns exactly one of them per dropout, or the one inline combined
    ''' label.
    ''' </summary>
    Private Const CauseProvoque As String = "PROVOQUÉ"
    Private Const CauseDeMalLu As String = "DÉ MAL LU"
    Private Const CauseDeEtDames As String = "DÉ MAL LU + DAMES MAL VUES"
    Private Const CauseDesIllisibles As String = "DÉS ILLISIBLES"
    Private Const CauseDames As String = "DAMES MAL VUES"
    Private Const CausePhotoMasquee As String = "PHOTO MASQUÉE OU INCOHÉRENTE"
    Private Const CauseRefusMoteur As String = "REFUS DU MOTEUR (dés et dames justes)"
    Private Const CausePositionFausse As String = "POSITION DE DÉPART FAUSSE"
    Private Const CauseInconnue As String = "INCONNUE (coup « ???? » non retraité)"
    Private Const CauseAutresDes As String = "COUP JOUÉ AVEC D'AUTRES DÉS (dés justes, dames bien vues)"
    Private Const CauseCoupImpossible As String = "COUP IMPOSSIBLE (illégal depuis la position juste)"
    ''' <summary>
    ''' Verdicts on whether piece movement alone, without the dice, identifies the move. They are
    ''' returned as the third item of ClasserDecrochageBanc.
    ''' </summary>
    Private Const DeplacementSeulOui As String = "oui"
    Private Const DeplacementSeulPosition As String = "position seulement"
    Private Const DeplacementSeulNon As String = "non"
    Private Const DeplacementSeulProbable As String = "probable (coup vrai inconnu)"
    ''' <summary>
    ''' Decision strings compared with the decision argument. These four close a period or end a
    ''' game; the dropout decision is defined elsewhere.
    ''' </summary>
    Private Const DecisionDiffereRattrapage As String = "Rattrapage"
    Private Const DecisionDiffereReancrage As String = "Reancrage"
    Private Const DecisionDiffereFinManche As String = "FinManche"
    Private Const DecisionDiffereResynchro As String = "Resynchro"
    Private Const MinimumPixelsCouleurUniqueDepart As Integer = 100

    ' Bilan des coups proposés par le suivi pour les coups « ???? » du banc.
    Private Shared Function LignesPropositionsBanc(propositions As Dictionary(Of String, PropositionSuiviBanc), reference As Dictionary(Of String, String)) As List(Of String)
        ' The blank first line separates this block from the previous section of the report.
        Dim lignes As New List(Of String) From {"", "Coup proposé par le suivi (voir COUP PROPOSÉ PAR LE SUIVI) :"}
        If propositions.Count = 0 Then
            lignes.Add("  aucun coup « ???? » au banc.")
            Return lignes
        End If

        ' Known-outcome proposals are also kept in connues with their verdict, so the sorting
        ' criteria below can be applied to them.
        Dim justes As Integer = 0
        Dim faux As Integer = 0
        Dim inconnus As Integer = 0
        Dim sansProposition As Integer = 0
        Dim details As New List(Of String)
        Dim connues As New List(Of (PropositionSuiviBanc, Boolean))

        ' Game, then move number, then White before Black, so the detail lines read in playing
        ' order.
        For Each prop As PropositionSuiviBanc In propositions.Values.OrderBy(Function(v) v.Entree.Manche).ThenBy(Function(v) v.Entree.Numero).ThenBy(Function(v) If(v.Entree.Blanc, 0, 1))
            Dim entree As EntreeXgidBanc = prop.Entree
            Dim libelle As String = String.Format("manche {0}, coup {1} {2}", entree.Manche, entree.Numero, If(entree.Blanc, "Blanc", "Noir"))
            If String.IsNullOrEmpty(prop.Proposee) Then
                sansProposition += 1
                details.Add(String.Format("  {0} : sans proposition", libelle))
            Else
                Dim indices As String = " " & TexteIndicesProposition(prop)
                Dim attendu As String = TexteAttenduBanc(entree, reference)
                ' When the reference itself is still « ???? », the proposal cannot be judged and
                ' is counted apart from right and wrong.
                If attendu.Contains("????") Then
                    inconnus += 1
                    details.Add(String.Format("  {0} : proposé « {1} », coup vrai inconnu{2}", libelle, prop.Proposee, indices))
                ElseIf MemeCoupBanc(attendu, prop.Proposee) Then
                    justes += 1
                    connues.Add((prop, True))
                    details.Add(String.Format("  {0} : proposé « {1} » — JUSTE{2}", libelle, prop.Proposee, indices))
                Else
                    faux += 1
                    connues.Add((prop, False))
                    details.Add(String.Format("  {0} : proposé « {1} », vrai « {2} » — FAUX{3}", libelle, prop.Proposee, attendu, indices))
                End If
            End If
        Next

        Dim connus As Integer = justes + faux
        ' Integer percentage over known outcomes only: 7 right out of 9 known gives 700 \ 9 = 77.
        ' The connus > 0 guard avoids dividing by zero when every proposal has an unknown truth.
        lignes.Add(String.Format("  {0} coup(s) « ???? » au banc ; proposés {1} ; justes {2}", propositions.Count, propositions.Count - sansProposition, justes) &
                   If(connus > 0, String.Format(" ({0} % des coups vrais connus)", 100 * justes \ connus), "") &
                   String.Format(" ; faux {0} ; coup vrai inconnu {1} ; sans proposition {2}.", faux, inconnus, sansProposition))

        If connues.Count > 0 Then
            ' Each criterion is a label plus a filter. B, C and D each add one condition to the
            ' previous one, while E stands alone with a zero photo gap. A negative EcartSuivante
            ' fails C and D.
            Dim criteres As New List(Of (String, Func(Of PropositionSuiviBanc, Boolean)))
            criteres.Add(("A photo ≤ 1, dés lus d'accord",
                          New Func(Of PropositionSuiviBanc, Boolean)(Function(q) q.EcartPhoto <= 1 AndAlso q.PenaliteJet = 0)))
            criteres.Add(("B = A + un seul jeu ici",
                          New Func(Of PropositionSuiviBanc, Boolean)(Function(q) q.EcartPhoto <= 1 AndAlso q.PenaliteJet = 0 AndAlso Not q.AmbiguIci)))
            criteres.Add(("C = B + photo suivante ≤ 1",
                          New Func(Of PropositionSuiviBanc, Boolean)(Function(q) q.EcartPhoto <= 1 AndAlso q.PenaliteJet = 0 AndAlso Not q.AmbiguIci AndAlso q.EcartSuivante >= 0 AndAlso q.EcartSuivante <= 1)))
            criteres.Add(("D = C + pas de chemin proche",
                          New Func(Of PropositionSuiviBanc, Boolean)(Function(q) q.EcartPhoto <= 1 AndAlso q.PenaliteJet = 0 AndAlso Not q.AmbiguIci AndAlso q.EcartSuivante >= 0 AndAlso q.EcartSuivante <= 1 AndAlso Not q.AmbiguChemin)))
            criteres.Add(("E photo 0, dés lus d'accord, un seul jeu ici",
                          New Func(Of PropositionSuiviBanc, Boolean)(Function(q) q.EcartPhoto = 0 AndAlso q.PenaliteJet = 0 AndAlso Not q.AmbiguIci)))

            lignes.Add("  Tri (coups vrais connus) — propositions gardées par critère : gardées / dont justes / dont FAUSSES :")
            For Each critere As (String, Func(Of PropositionSuiviBanc, Boolean)) In criteres
                Dim filtre As Func(Of PropositionSuiviBanc, Boolean) = critere.Item2
                ' For each criterion, the line reports how many proposals it keeps and how those
                ' split between right and wrong. This shows whether the filter would have rejected
                ' wrong guesses.
                Dim gardees As List(Of (PropositionSuiviBanc, Boolean)) = connues.Where(Function(j) filtre(j.Item1)).ToList()
                lignes.Add(String.Format("    {0} : {1} / {2} / {3}", critere.Item1, gardees.Count,
                                         gardees.Where(Function(j) j.Item2).Count(),
                                         gardees.Where(Function(j) Not j.Item2).Count()))
            Next
        End If

        ' Per-move details come after the summary and criteria lines.
        lignes.AddRange(details)
        Return lignes
    End Function

    ' Analyse d'un coup du banc : état des dés, cause du décrochage et
    ' tenue des périodes de différé dans le bilan.
    Private Function AnalyserCauseBanc(photo As PhotoBanc, entree As EntreeXgidBanc, res As ResultatEtatApplicatif, decision As String, desLusTexte As String, matCauses As Dictionary(Of String, String), provoques As List(Of String), enchaine As Boolean, etaitEnDiffere As Boolean, bilan As BilanCausesBanc) As List(Of String)
        Dim lignes As New List(Of String)
        Try
            ' Expected notation from the .mat reference. It drives both the true roll and the
            ' cause classification.
            Dim attendu As String = TexteAttenduBanc(entree, matCauses)
            ' (0, 0) when the reference move is unknown or unparsable. In that case the dice state
            ' stays Inconnu.
            Dim jetVrai As (Integer, Integer) = JetDeNotationBanc(attendu)
            Dim desLus As (List(Of Integer), Integer) = LireDesLusBanc(desLusTexte)
            Dim ecarts As List(Of (Integer, Integer)) = Nothing
            Dim etatDes As EtatDesBanc = EtatDesBanc.Inconnu
            If jetVrai.Item1 > 0 Then
                ecarts = EcartsDesBanc(jetVrai, desLus.Item1, desLus.Item2)
                ' EcartsDesBanc returning Nothing means the dice could not be read. An empty list
                ' means every die matches, and any entry means a mismatch.
                etatDes = If(ecarts Is Nothing, EtatDesBanc.Illisibles, If(ecarts.Count = 0, EtatDesBanc.Justes, EtatDesBanc.Faux))
            End If

            ' A dropout needs both an enchained move and a dropout or end-of-game decision. A move
            ' that was not enchained can only count as deferred in the match.
            Dim decroche As Boolean = enchaine AndAlso (decision = DecisionDiffereDecrocher OrElse decision = DecisionDiffereFinManche)
            Dim miseEnDiffere As Boolean = Not enchaine AndAlso PhotoMiseEnDiffereEnMatchBanc(photo)
            ' Every move is counted, whatever branch follows, so the dice statistics cover the
            ' whole bench.
            bilan.CompterDes(etatDes, ecarts, decroche OrElse miseEnDiffere)

            Dim joueur As PlayerColor = If(entree.Blanc, PlayerColor.White, PlayerColor.Black)
            Dim texteDes As String = TexteDesBanc(jetVrai, desLus, ecarts, etatDes)

            ' Only the first move of a dropout is classified and opens a period. Later moves in
            ' the same period just add to its counters.
            If decroche AndAlso Not etaitEnDiffere Then
                Dim provoque As Boolean = EstPhotoProvoquee(photo, provoques)
                Dim classement As (String, String, String) = ClasserDecrochageBanc(res, attendu, jetVrai, etatDes, texteDes, CouleurInterne(joueur), joueur, provoque, entree)
                lignes.Add(String.Format("         CAUSE : {0} — {1}", classement.Item1, classement.Item2))
                Dim periode As New PeriodeCauseBanc With {.Heure = HeureCourte(photo.Heure), .Photo = photo.Fichier}
                periode.Coup = String.Format("coup {0}) {1}, manche {2}", entree.Numero, If(entree.Blanc, "Blanc", "Noir"), entree.Manche)
                periode.Cause = classement.Item1
                periode.DeplacementSeul = classement.Item3
                ' Marks the period when any dice gap has 1 as its second value.
                periode.UnLu = ecarts IsNot Nothing AndAlso ecarts.Any(Function(x) x.Item2 = 1)
                bilan.OuvrirPeriode(periode, etatDes)
            ElseIf decroche Then
                bilan.CompterCoupPeriode(etatDes)
                If etatDes = EtatDesBanc.Faux OrElse etatDes = EtatDesBanc.Illisibles Then
                    lignes.Add(String.Format("         dés pendant le différé : {0}", texteDes))
                End If
            ElseIf miseEnDiffere AndAlso (etatDes = EtatDesBanc.Faux OrElse etatDes = EtatDesBanc.Illisibles) Then
                lignes.Add(String.Format("         dés : {0} — coup mis en différé en match", texteDes))
            ElseIf etatDes = EtatDesBanc.Faux Then
                lignes.Add(String.Format("         dés : {0} — jet lu faux, coup inscrit quand même (en direct)", texteDes))
            End If

            If enchaine Then
                ' Closing happens after counting, so the move carrying the recovery decision is
                ' still tallied. Its label distinguishes catch-up, re-anchoring and a plain return
                ' to live.
                If decision = DecisionDiffereResynchro OrElse decision = DecisionDiffereRattrapage OrElse decision = DecisionDiffereReancrage Then
                    bilan.FermerPeriode(If(decision = DecisionDiffereRattrapage, "rattrapage", If(decision = DecisionDiffereReancrage, "réancrage", "retour au live")) & String.Format(" ({0})", HeureCourte(photo.Heure)))
                End If
            End If
        Catch ex As Exception
            lignes.Add("         CAUSE : non analysée (" & ex.Message & ")")
        End Try
        Return lignes
    End Function

    ' Classe un décrochage dans une seule cause : renvoie (cause, détail,
    ' verdict du déplacement seul).
    Private Function ClasserDecrochageBanc(res As ResultatEtatApplicatif, attenduRef As String, jetVrai As (Integer, Integer), etatDes As EtatDesBanc, texteDes As String, couleur As Integer, joueur As PlayerColor, provoque As Boolean, Optional entree As EntreeXgidBanc = Nothing) As (String, String, String)
        Dim texteRefus As String = If(res Is Nothing, "analyse impossible", String.Format("refus « {0} »", res.Statut))
        ' The photo counts as read only if the start position and both detected piece sets exist.
        ' Without them no arrival can be scored.
        Dim photoLue As Boolean = res IsNot Nothing AndAlso res.EtatDepart IsNot Nothing AndAlso res.DetecteClair IsNot Nothing AndAlso res.DetecteFonce IsNot Nothing
        ' Many roll/play pairs reach the same position. Caching by state key scores each distinct
        ' position only once.
        Dim cacheEcarts As New Dictionary(Of String, Integer)
        Dim ecartPhoto As Func(Of EtatJeu, Integer) =
            Function(etat As EtatJeu) As Integer
                Dim cleEtat As String = etat.Cle()
                Dim valeur As Integer
                If Not cacheEcarts.TryGetValue(cleEtat, valeur) Then
                    valeur = EcartPhotoBanc(res, etat, couleur)
                    cacheEcarts(cleEtat) = valeur
                End If
                Return valeur
            End Function
        ' Tracks the lowest gap over all arrivals, the distinct positions and rolls at that gap,
        ' and separately the best gap and matching play for the true roll.
        Dim meilleurEcart As Integer = Integer.MaxValue
        Dim positionsMeilleures As New HashSet(Of String)
        Dim jetsMeilleurs As New HashSet(Of String)
        Dim meilleurJeu As String = ""
        Dim ecartVrai As Integer = -1
        Dim vraiTrouve As Boolean = False
        Dim cleVrai As String = ""
        Dim meilleurDuJet As Integer = -1

        If photoLue Then
            For Each jet As (Integer, Integer) In JetsPossibles()
                Dim estJetVrai As Boolean = jetVrai.Item1 > 0 AndAlso MemeJet(jet.Item1, jet.Item2, jetVrai.Item1, jetVrai.Item2)
                Dim jeux As List(Of JeuCandidat) = JeuxLegaux(res.EtatDepart, couleur, jet.Item1, jet.Item2)
                Dim arrivees As New List(Of (EtatJeu, String))
                ' A roll with no legal play leaves the start position unchanged. It is still
                ' scored, labelled « Cannot Move ».
                If jeux.Count = 0 Then
                    arrivees.Add((res.EtatDepart, String.Format("{0}{1}: Cannot Move", jet.Item1, jet.Item2)))
                Else
                    For Each jeu As JeuCandidat In jeux
                        arrivees.Add((jeu.Etat, NotationJeuBanc(jeu, jet.Item1, jet.Item2, joueur)))
                    Next
                End If
                For Each arrivee As (EtatJeu, String) In arrivees
                    Dim ecart As Integer = ecartPhoto(arrivee.Item1)
                    Dim cle As String = arrivee.Item1.Cle()
                    ' A strictly lower gap empties both sets before the equality test below
                    ' refills them. meilleurJeu keeps the first play found at the new best.
                    If ecart < meilleurEcart Then
                        meilleurEcart = ecart
                        positionsMeilleures.Clear()
                        jetsMeilleurs.Clear()
                        meilleurJeu = arrivee.Item2
                    End If
                    If ecart = meilleurEcart Then
                        positionsMeilleures.Add(cle)
                        ' The roll is stored as two digits, for example "53". The cause test
                        ' further down decodes it back.
                        jetsMeilleurs.Add(String.Format("{0}{1}", jet.Item1, jet.Item2))
                    End If
                    If estJetVrai Then
                        If meilleurDuJet < 0 OrElse ecart < meilleurDuJet Then
                            meilleurDuJet = ecart
                        End If
                        ' Only the first arrival whose notation matches the reference is kept as
                        ' the true move.
                        If Not vraiTrouve AndAlso MemeCoupBanc(attenduRef, arrivee.Item2) Then
                            vraiTrouve = True
                            ecartVrai = ecart
                            cleVrai = cle
                        End If
                    End If
                Next
            Next
        End If

        Dim deplacementSeul As String = DeplacementSeulNon
        Dim texteDeplacement As String
        If Not photoLue Then
            texteDeplacement = "déplacement seul : photo non lue"
        ElseIf meilleurEcart > 2 Then
            texteDeplacement = String.Format("déplacement seul : aucun jeu des 21 jets dans la tolérance (meilleur à {0} écart(s))", meilleurEcart)
        ElseIf positionsMeilleures.Count > 1 Then
            texteDeplacement = String.Format("déplacement seul : {0} positions à {1} écart(s), indécis", positionsMeilleures.Count, meilleurEcart)
        ElseIf vraiTrouve AndAlso cleVrai <> "" AndAlso Not positionsMeilleures.Contains(cleVrai) Then
            texteDeplacement = String.Format("déplacement seul : FAUX (« {0} » à {1} écart(s), mieux que le vrai coup)", meilleurJeu, meilleurEcart)
        ElseIf jetsMeilleurs.Count > 1 Then
            deplacementSeul = DeplacementSeulPosition
            texteDeplacement = String.Format("déplacement seul : position unique à {0} écart(s), jets possibles ", meilleurEcart) &
                               String.Format("{0} (le dé tranche)", String.Join(", ", jetsMeilleurs))
        Else
            deplacementSeul = If(jetVrai.Item1 = 0, DeplacementSeulProbable, If(vraiTrouve, DeplacementSeulOui, DeplacementSeulNon))
            texteDeplacement = String.Format("déplacement seul : « {0} » seul jeu à {1} écart(s) sur les 21 jets", meilleurJeu, meilleurEcart) &
                               If(jetVrai.Item1 = 0, " (coup vrai inconnu)", If(vraiTrouve, " = coup vrai", ""))
        End If

        ' Provoked photos and moves with no known reference take priority over every other cause.
        If provoque Then
            Return (CauseProvoque, String.Format("photo listée dans {0} ; {1} ; {2}", NomFichierDifferesProvoques, texteDes, texteDeplacement), deplacementSeul)
        End If
        If jetVrai.Item1 = 0 Then
            Return (CauseInconnue, String.Format("coup du .mat « {0} » : retraiter le match puis relancer le banc ; {1} ; {2}", attenduRef, texteRefus, texteDeplacement), deplacementSeul)
        End If

        ' Falls back to the best gap of the true roll when none of its plays matches the reference
        ' notation. It stays -1 only when the photo was not read.
        Dim ecartRetenu As Integer = If(vraiTrouve, ecartVrai, meilleurDuJet)
        Dim texteVrai As String = If(Not photoLue, "écart du vrai coup inconnu (photo non lue)",
                                     If(vraiTrouve, String.Format("le vrai coup « {0} » explique la photo à {1} écart(s)", attenduRef, ecartVrai),
                                        String.Format("le vrai coup « {0} » n'est pas un jeu légal de la position tenue ; meilleur jeu de ce jet à {1} écart(s)", attenduRef, meilleurDuJet)))
        Dim detail As String = String.Format("{0} ; {1} ; {2} ; {3}", texteDes, texteVrai, texteRefus, texteDeplacement)
        Dim dansTolerance As Boolean = photoLue AndAlso ecartRetenu >= 0 AndAlso ecartRetenu <= 2
        Dim coupImpossible As Boolean = False
        ' Checks whether the reference move is legal at all. This runs only when the xgid « before
        ' » position equals the position the tracker held.
        If Not vraiTrouve AndAlso entree IsNot Nothing AndAlso res IsNot Nothing AndAlso res.EtatDepart IsNot Nothing AndAlso jetVrai.Item1 > 0 AndAlso Not String.IsNullOrEmpty(entree.Avant) AndAlso Not String.IsNullOrEmpty(entree.Apres) Then
            Dim avant As EtatJeu = EtatJeuDepuisXgidBanc(entree.Avant)
            Dim apres As EtatJeu = EtatJeuDepuisXgidBanc(entree.Apres)
            If avant IsNot Nothing AndAlso apres IsNot Nothing AndAlso avant.Cle() = res.EtatDepart.Cle() Then
                Dim cleApres As String = apres.Cle()
                Dim legaux As List(Of JeuCandidat) = JeuxLegaux(avant, couleur, jetVrai.Item1, jetVrai.Item2)
                ' With no legal play, the move is possible only if « after » equals « before ».
                ' Otherwise some legal play of the true roll must reach « after » exactly.
                coupImpossible = Not If(legaux.Count = 0, avant.Cle() = cleApres, legaux.Any(Function(jeu) jeu.Etat.Cle() = cleApres))
            End If
        End If

        ' Causes are tested in priority order. An impossible move outranks everything, then a
        ' start position no play explains, then dice problems, which are combined with piece
        ' errors when outside tolerance.
        Dim cause As String
        If coupImpossible Then
            cause = CauseCoupImpossible
            detail &= " ; position tenue = « avant le coup » du .xgid, mais aucun jeu légal du vrai jet ne mène à son « après le coup »"
        ElseIf photoLue AndAlso Not vraiTrouve AndAlso Not dansTolerance Then
            cause = CausePositionFausse
        ElseIf etatDes = EtatDesBanc.Illisibles Then
            cause = If(dansTolerance OrElse Not photoLue, CauseDesIllisibles, "DÉS ILLISIBLES + DAMES MAL VUES")
        ElseIf etatDes = EtatDesBanc.Faux Then
            cause = If(dansTolerance OrElse Not photoLue, CauseDeMalLu, CauseDeEtDames)
        ElseIf photoLue AndAlso Not dansTolerance AndAlso etatDes = EtatDesBanc.Justes AndAlso meilleurEcart = 0 AndAlso positionsMeilleures.Count = 1 AndAlso
               Not jetsMeilleurs.Any(Function(jet) MemeJet(AscW(jet(0)) - 48, AscW(jet(1)) - 48, jetVrai.Item1, jetVrai.Item2)) Then
            cause = CauseAutresDes
            detail &= String.Format(" ; la photo montre « {0} » (jet {1}), pas un coup des dés tirés", meilleurJeu, String.Join(", ", jetsMeilleurs))
        ElseIf Not photoLue Then
            cause = CauseInconnue
        ElseIf dansTolerance Then
            ' Dice right and the true move within tolerance, so the dropout comes from the engine
            ' refusing the move.
            cause = CauseRefusMoteur
        ElseIf res.PhotoIncoherente Then
            cause = CausePhotoMasquee
        Else
            cause = CauseDames
        End If
        Return (cause, detail, deplacementSeul)
    End Function

    ' Écart entre la photo lue du coup et une position d'arrivée (dames visibles).
    Private Function EcartPhotoBanc(res As ResultatEtatApplicatif, etat As EtatJeu, couleur As Integer) As Integer
        ' Compares the arrival state with the detected light and dark pieces of the photo, taking
        ' its unknown cells and mask into account.
        Return EcartVisible(etat, res.DetecteClair, res.DetecteFonce, couleur, Nothing, res.Inconnus, res.MasqueInconnus, False)
    End Function

    ''' <summary>
    ''' Wraps a candidate play in a simulated result so it gets the same notation as the moves
    ''' recorded in the match, which lets MemeCoupBanc compare the two.
    ''' </summary>
    Private Function NotationJeuBanc(jeu As JeuCandidat, de1 As Integer, de2 As Integer, joueur As PlayerColor) As String
        Dim simule As New ResultatEtatApplicatif With {
            .DesJoues = New List(Of Integer) From {de1, de2},
            .Coups = New List(Of CoupApplicatif)(jeu.Coups)
        }
        Return NotationBanc(simule, joueur)
    End Function

    ' Jet (grand dé, petit dé) lu avant le « : » d'une notation ; (0, 0) si inconnu.
    Private Shared Function JetDeNotationBanc(notation As String) As (Integer, Integer)
        ' Unknown or empty notations yield (0, 0), which callers treat as "true roll unknown".
        If String.IsNullOrWhiteSpace(notation) OrElse notation.Contains("????") Then Return (0, 0)
        Dim deuxPoints As Integer = notation.IndexOf(":"c)
        If deuxPoints < 0 Then Return (0, 0)
        ' Only digits before the colon count, so "53: 8/3 6/3" gives [5, 3]. "35:" is sorted to
        ' (5, 3).
        Dim des As List(Of Integer) = notation.Substring(0, deuxPoints).Where(Function(ch) Char.IsDigit(ch)).Select(Function(ch) AscW(ch) - 48).ToList()
        ' Exactly two dice, each from 1 to 6. Anything else is treated as unknown rather than
        ' guessed.
        If des.Count <> 2 OrElse des.Any(Function(d) d < 1 OrElse d > 6) Then Return (0, 0)
        Return (Math.Max(des(0), des(1)), Math.Min(des(0), des(1)))
    End Function

    ''' <summary>
    ''' Extracts dice typed at the keyboard from an engine status message. They are kept in typed
    ''' order, not sorted, and (0, 0) is returned when the phrase is absent.
    ''' </summary>
    Private Shared Function DesSaisisDuStatutBanc(statut As String) As (Integer, Integer)
        If String.IsNullOrEmpty(statut) Then Return (0, 0)
        Dim m As Match = Regex.Match(statut, "dés saisis au clavier\s+([1-6])([1-6])")
        If Not m.Success Then Return (0, 0)
        Return (Integer.Parse(m.Groups(1).Value), Integer.Parse(m.Groups(2).Value))
    End Function

End Class
