' Rebuilds one backgammon turn by comparing the game state the application holds before the move
' with the per-point checker counts read from the new photo. AnalyserTourParEtatApplicatif
' enumerates the legal plays for every dice roll, scores each against the photo, and keeps the
' best by a lexicographic key. It then runs an ordered series of rules (read dice kept, erased
' departure, forced replay, illegal move, refusals, blocked player) that may swap the chosen play
' before a status is set. Results go into a ResultatEtatApplicatif, while explanations are
' appended to the caller's lignes list and summarised from it at the end. Form fields such as
' _departsEffacesParCorrection and the refusal details are reset near the start of a call and read
' later in the same call; a verification pass (verificationAutreCouleur) skips most of the work
' that touches them.
Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' Kept apart from the full instruction so the phrase is written once and embedded in
    ''' ConsigneDesDouteuxMoteur by constant concatenation.
    ''' </summary>
    Private Const MarqueConsigneDesDouteux As String = "dés lus de façon douteuse"
    ''' <summary>
    ''' Appended to a refusal message only when no played-dice detail was found and the dice reading
    ''' was doubtful, had alternatives or lacked two dice; the leading space separates it from the
    ''' sentence it follows.
    ''' </summary>
    Private Const ConsigneDesDouteuxMoteur As String = " Attention, " & MarqueConsigneDesDouteux & " : écartez les deux dés l'un de l'autre, sans toucher aux dames, puis rappuyez sur la pendule."

    ''' <summary>
    ''' Point numbers, 1 to 24, used as indexes into Dames arrays by the erased-departure rules. A
    ''' new empty list is created on every call just before TracerDamesPhotoAvantCoup may run, so
    ''' entries never carry over from a previous turn; in the verification pass that helper is
    ''' skipped.
    ''' </summary>
    Private _departsEffacesParCorrection As List(Of Integer)
    ''' <summary>
    ''' Cleared with the refusal details at the start of each main (non-verification) analysis; this
    ''' method itself only resets it.
    ''' </summary>
    Private _refusDameALEnvers As Boolean

    ''' <summary>
    ''' Croisement principal du diff entre deux photos : jeux candidats × jets de dés.
    ''' </summary>
    Private Function AnalyserTourParEtatApplicatif(zones As List(Of CheckerDetector.ZoneDetectionResult),
                                                   referenceEtat As Dictionary(Of Integer, (Clair As Integer, Fonce As Integer)),
                                                   barreReference As (Clair As Integer, Fonce As Integer),
                                                   sortiesReference As (Fonce As Integer, Clair As Integer),
                                                   couleurJoueur As Integer,
                                                   desConnus As List(Of Integer),
                                                   lignes As List(Of String),
                                                   Optional adversaireFige As Boolean = False,
                                                   Optional verificationAutreCouleur As Boolean = False,
                                                   Optional refuserCoupIncoherent As Boolean = False,
                                                   Optional forcerMeilleurJeu As Boolean = False,
                                                   Optional slotsMasquesParDes As HashSet(Of String) = Nothing,
                                                   Optional alternativesDes As List(Of (De1 As Integer, De2 As Integer)) = Nothing,
                                                   Optional desDouteux As List(Of Integer) = Nothing,
                                                   Optional unsDouteux As Integer = 0,
                                                   Optional arriveesVuesParDecor As HashSet(Of Integer) = Nothing) As ResultatEtatApplicatif
        ' Accumulates everything the caller reads back; the status branches further down fill
        ' Statut, EtatFinal and DesJoues on their own paths.
        Dim resultat As New ResultatEtatApplicatif()

        '--- Photo avant le coup, sans aucun déplacement ---
        Dim etatAvant As EtatJeu = EtatJeuDepuisReference(referenceEtat, barreReference, sortiesReference)

        ' Keeps the live-board gap table as it stood before this turn, because a main pass may
        ' replace _ecartsPlateauLive at the end; a pass with verificationAutreCouleur set leaves
        ' the saved copy alone.
        If Not verificationAutreCouleur Then _ecartsPlateauLiveSauvegarde = _ecartsPlateauLive

        '--- Le refus « dés joués différents » et ses messages sont recalculés coup par coup. ---
        If Not verificationAutreCouleur Then
            ' Only the main pass clears these, so a pass run with verificationAutreCouleur set
            ' cannot wipe a refusal detail computed by the main pass.
            _detailRefusDesJoues = ""
            _refusDameALEnvers = False
            _detailRefusDesJouesAffiche = ""
        End If

        ' Marks where this call's log lines begin; the summary at the end scans only lines added
        ' after this index, so earlier content of lignes never reaches ResumeControle.
        Dim nbLignesAvant As Integer = lignes.Count

        '--- Arrivées et mesures relevées sur la photo d'avant le coup ---
        Dim arriveesPhotoAvant As New HashSet(Of Integer)
        ' Both collections are handed to TracerDamesPhotoAvantCoup in the main pass: point numbers
        ' where arrivals were seen, and string-keyed measurements that ArriveesNonConfirmees,
        ' ArriveesNonVuesSurSlotInchange and the bar checks consult later. In a verification pass
        ' they stay empty.
        Dim mesuresDamesPhotoAvant As New Dictionary(Of String, MesureSlotPhotoAvant)
        _departsEffacesParCorrection = New List(Of Integer)
        If Not verificationAutreCouleur Then TracerDamesPhotoAvantCoup(zones, etatAvant, couleurJoueur, slotsMasquesParDes, lignes, arriveesPhotoAvant, mesuresDamesPhotoAvant)
        ' Arrivals seen on the before-photo are merged into a new set rather than into the
        ' caller's arriveesVuesParDecor, so the caller's set is not changed; a Nothing set counts
        ' as empty. Example: caller {5}, before-photo {9} gives {5, 9} for this call only.
        If arriveesPhotoAvant.Count > 0 Then
            Dim arriveesElargies As New HashSet(Of Integer)(If(arriveesVuesParDecor, New HashSet(Of Integer)))
            arriveesElargies.UnionWith(arriveesPhotoAvant)
            arriveesVuesParDecor = arriveesElargies
        End If

        '--- État d'arrivée tel que la photo le montre (5 slots/flèche) ---
        Dim detecteClair(24) As Integer
        ' Per-point tallies indexed by point number 1 to 24, with index 0 unused. A point's counts
        ' cover only the slots the detector reports, five per point according to the log headings,
        ' which is why every reference count is capped at 5 before comparison. masqueInconnus
        ' holds one bit per slot index.
        Dim detecteFonce(24) As Integer
        Dim inconnus(24) As Integer
        Dim masqueInconnus(24) As Integer

        ' Dame de couleur lue récupérée en seconde passe : traitée comme dame sans couleur
        Dim estRecupereeSecondePasse As Func(Of CheckerDetector.SlotDetectionResult, Boolean) =
            Function(s) s.RecupereeSecondePasse AndAlso (s.Etat = 1 OrElse s.Etat = 2)

        ' Zones numbered outside 1 to 24 are ignored, so only board points feed the comparison
        ' arrays.
        For Each zone In zones
            If zone.NumeroZone < 1 OrElse zone.NumeroZone > 24 Then Continue For

            ' A slot read as light (state 1) or dark (state 2) counts for its colour unless it was
            ' recovered in a second pass, in which case it goes to inconnus. Example: states 1, 1,
            ' 2 recovered, plus one unknown-colour circle give light 2, dark 0, unknown 2.
            detecteClair(zone.NumeroZone) = zone.Slots.Where(Function(s) s.Etat = 1 AndAlso Not estRecupereeSecondePasse(s)).Count()
            detecteFonce(zone.NumeroZone) = zone.Slots.Where(Function(s) s.Etat = 2 AndAlso Not estRecupereeSecondePasse(s)).Count()
            inconnus(zone.NumeroZone) = zone.Slots.Where(Function(s) (s.CercleCouleurInconnue AndAlso s.Etat <> 1 AndAlso s.Etat <> 2) OrElse estRecupereeSecondePasse(s)).Count()

            ' Slots sans couleur lisible, ou masqués par les dés : exclus de la comparaison
            For i = 0 To Math.Min(zone.Slots.Count, 30) - 1
                ' The loop stops at 30 slots so 1 << i stays below the sign bit of a 32-bit
                ' Integer. Unknown-colour and recovered slots only set their bit here, since
                ' line-level counting above already added them to inconnus; a slot not read as a
                ' colour and listed as hidden by the dice both sets its bit and adds one unknown.
                Dim alt = zone.Slots(i)
                If (alt.CercleCouleurInconnue AndAlso alt.Etat <> 1 AndAlso alt.Etat <> 2) OrElse
                   estRecupereeSecondePasse(alt) Then
                    masqueInconnus(zone.NumeroZone) = masqueInconnus(zone.NumeroZone) Or (1 << i)
                ElseIf slotsMasquesParDes IsNot Nothing AndAlso
                       alt.Etat <> 1 AndAlso alt.Etat <> 2 AndAlso
                       slotsMasquesParDes.Contains(CheckerDetector.CleSlot(zone.NumeroZone, i)) Then
                    inconnus(zone.NumeroZone) += 1
                    masqueInconnus(zone.NumeroZone) = masqueInconnus(zone.NumeroZone) Or (1 << i)
                End If
            Next
        Next

        ' Premier coup : adversaire à la position de départ
        If adversaireFige AndAlso (couleurJoueur = 1 OrElse couleurJoueur = 2) Then
            ' On the first move the opponent's detected counts are overwritten with the starting
            ' counts capped at 5, so detection noise on the other colour adds nothing to any score
            ' and no play can seem to hit. Doubles are also skipped later under the same flag.
            For s = 1 To 24
                If couleurJoueur = 1 Then
                    detecteFonce(s) = Math.Min(5, etatAvant.Fonce(s))
                Else
                    detecteClair(s) = Math.Min(5, etatAvant.Clair(s))
                End If
            Next
            lignes.Add("(Premier coup : dames adverses reprises de la position de départ, aucune prise possible.)")
        End If

        ' Photo d'avant le coup + photo de fin, conservées pour l'affichage de contrôle
        resultat.EtatDepart = etatAvant.Cloner()
        ' Copies are stored for the control display, so the result keeps the raw detection
        ' whatever the local arrays are later used for.
        resultat.DetecteClair = CType(detecteClair.Clone(), Integer())
        resultat.DetecteFonce = CType(detecteFonce.Clone(), Integer())
        resultat.Inconnus = CType(inconnus.Clone(), Integer())
        resultat.MasqueInconnus = CType(masqueInconnus.Clone(), Integer())

        lignes.Add("=== État de la partie avant le coup (tenu par l'application) ===")
        DecrireEtatNonVisible(etatAvant, couleurJoueur, lignes)

        lignes.Add("")
        lignes.Add("=== Écarts visibles par rapport au tour précédent (5 slots par flèche) ===")
        ' Gap listing for the log only. Reference counts are capped at 5 like the detection, so a
        ' point holding 7 seen as 5 shows no gap. Example: reference 3 light on a point, photo 2
        ' light and 1 dark gives "claire -1 foncée +1", plus the colourless count when nonzero.
        Dim detailEcartsVides As Boolean = True
        For s = 1 To 24
            Dim clairRef As Integer = Math.Min(5, etatAvant.Clair(s))
            Dim fonceRef As Integer = Math.Min(5, etatAvant.Fonce(s))
            Dim ecartClair As Integer = detecteClair(s) - clairRef
            Dim ecartFonce As Integer = detecteFonce(s) - fonceRef
            If ecartClair <> 0 OrElse ecartFonce <> 0 Then
                detailEcartsVides = False
                Dim ligneDetail As String = $"Point {NumeroPourAffichageJoueur(s, couleurJoueur)} :"
                If ecartClair <> 0 Then ligneDetail &= $" claire {If(ecartClair > 0, "+", "")}{ecartClair}"
                If ecartFonce <> 0 Then ligneDetail &= $" foncée {If(ecartFonce > 0, "+", "")}{ecartFonce}"
                If inconnus(s) > 0 Then ligneDetail &= $" ({inconnus(s)} dame(s) vue(s) sans couleur)"
                lignes.Add(ligneDetail)
            End If
        Next
        If detailEcartsVides Then lignes.Add("(aucun)")
        lignes.Add("")

        '--- Dés lus (valeurs 1 à 6 seulement) ---
        Dim desLus As List(Of Integer) = If(desConnus, New List(Of Integer)()).Where(Function(v) v >= 1 AndAlso v <= 6).ToList()
        ' Read dice are filtered to faces 1 to 6 and a missing list becomes empty, so every later
        ' test on desLus.Count sees only valid faces; most rules use only the first two. Example:
        ' {5, 0, 3} gives desLus {5, 3} and the text "5-3"; an empty list gives "aucun".
        Dim desJouesTexte As String = If(desLus.Count = 0, "aucun", String.Join("-", desLus))
        lignes.Add("=== Coups reconstruits (état de la partie + dés) ===")
        ' Doubtful ones are not imposed on the roll; they only enter the sort key through
        ' UnsDouteuxNonCouverts, so a roll containing them wins ties.
        If unsDouteux > 0 Then
            lignes.Add($"« 1 » douteux (reflet possible) : {unsDouteux} — non imposé(s) ; à égalité, " &
                       "le jet qui les contient est préféré.")
        End If
        ' Doubtful readings reach PenaliteDesLusAbsents and exclude the read dice from every
        ' solid-dice or reliable-dice test below.
        If desDouteux IsNot Nothing AndAlso desDouteux.Count > 0 Then
            lignes.Add($"Lecture douteuse (point fort hors du motif) : dé(s) lu(s) {String.Join("-", desDouteux)} — " &
                       "pénalité « dé lu trop haut » non appliquée.")
        End If

        ' Sans couleur du joueur : pas de reconstruction, l'état détecté est gardé
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then
            ' Without a player colour of 1 or 2 nothing can be enumerated, so the state is rebuilt
            ' from detection by EtatDepuisDetectionPrudente with colour 0, and the method returns
            ' before scoring, live-board recalibration and MemoriserCoupAnalyse.
            resultat.Statut = "Echec"
            resultat.Message = "Couleur du joueur non fournie — pas de reconstruction."
            resultat.EtatFinal = EtatDepuisDetectionPrudente(etatAvant, detecteClair, detecteFonce, 0, Nothing)
            resultat.DesJoues = desLus
            lignes.Add(resultat.Message)
            resultat.ResumeControle = $"  Contrôle par le déplacement : dés lus {desJouesTexte} ; résultat {resultat.Statut} ; {resultat.Message}"
            Return resultat
        End If

        ' Meilleur jeu toutes catégories
        Dim meilleur As JeuCandidat = Nothing
        ' Best key found so far over all rolls and plays; cleMeilleur stays Nothing until the
        ' first candidate is compared. nonLusMeilleur is the number of read dice the chosen roll
        ' leaves unexplained, Integer.MaxValue standing for no choice yet.
        Dim cleMeilleur As Integer() = Nothing
        Dim nonLusMeilleur As Integer = Integer.MaxValue

        ' Dés lus solides : deux dés, sans lecture douteuse ni alternative connue
        Dim desLusSolides As Boolean = desLus.Count >= 2 AndAlso unsDouteux = 0 AndAlso
            (desDouteux Is Nothing OrElse Not desLus.Take(2).Any(Function(v) desDouteux.Contains(v))) AndAlso
            (alternativesDes Is Nothing OrElse Not alternativesDes.Any(Function(alt) desLus.Take(2).Contains(alt.De1)))

        ' Candidate-dictionary keys tied with the best key, collected to report several final
        ' positions. desLusSolides above needs two read dice, no doubtful one, neither of the
        ' first two among the doubtful readings, and no known alternative starting from them.
        Dim positionsMeilleures As New HashSet(Of String)
        ' Jets équivalents au sens des clés de rangement (dernier critère exclu)
        Dim cleJetsEquivalents As Integer() = Nothing
        ' Roll keys whose key without its last element (the pip sum) ties the best; the ambiguity
        ' note at the end lists them when a roll had to be reconstructed.
        Dim jetsEquivalents As New List(Of String)
        ' Par jet : meilleur écart, dés lus non consommés, « 1 » non couverts, arrivées non confirmées
        Dim meilleurEcartParJet As New Dictionary(Of String, (Ecart As Integer, NonLus As Integer, UnsNonCouverts As Integer, ArriveesNonConfirmees As Integer))
        ' Par jet : jeux au meilleur écart
        Dim jeuxParJet As New Dictionary(Of String, (Ecart As Integer, Jeux As List(Of JeuCandidat)))
        ' Smallest score among plays of rolls explaining both read dice; -1 means none, and only a
        ' non-negative value is printed in the ReconstruitAvecDes message.
        Dim ecartMinDesLus As Integer = -1
        ' Meilleur jeu non vide
        Dim meilleurNonVide As JeuCandidat = Nothing
        ' Meilleur jeu avec les dés lus
        Dim meilleurDesLus As JeuCandidat = Nothing
        ' Best play among rolls explaining both read dice, with its key and tied position keys;
        ' positionsDesLus.Count above 1 later blocks the rules that need a single position.
        Dim cleMeilleurDesLus As Integer() = Nothing
        Dim positionsDesLus As New HashSet(Of String)
        ' Best non-empty play over all rolls, used for forced replay and for the display of an
        ' empty winner; ties keep the first found because the comparison is strict.
        Dim cleMeilleurNonVide As Integer() = Nothing
        Dim nonLusMeilleurNonVide As Integer = Integer.MaxValue
        ' Meilleur jeu non vide sans écart
        Dim meilleurSansEcart As JeuCandidat = Nothing
        ' Best non-empty play with score 0, the move seen exactly, used by the illegal-move,
        ' read-dice-kept and move-wins rules.
        Dim cleMeilleurSansEcart As Integer() = Nothing
        Dim nonLusMeilleurSansEcart As Integer = Integer.MaxValue

        '--- Plus de contact entre les deux couleurs ---
        Dim plusDeContact As Boolean = SansContact(etatAvant)

        ' Jets sans aucun coup légal
        Dim jetsBloques As New HashSet(Of String)
        ' Jeux à écart raisonnable, proposés comme alternatives proches
        Dim jeuxProches As New List(Of JeuCandidat)
        ' Frappes non rangées : écart avant et après correction
        Dim frappesNonRangees As New Dictionary(Of JeuCandidat, (Avant As Integer, Apres As Integer))

        ' Without contact, key element 14 is the negated count of moves whose destination is 0, so
        ' at equal score the play with more such moves wins; the note is logged once per call.
        If plusDeContact Then
            lignes.Add("Plus de contact : à écart égal, le jeu qui sort le plus de dames est préféré.")
        End If

        '--- Toutes les paires de dés possibles : 6-6, 6-5, ..., 1-1 ---
        For d1 = 6 To 1 Step -1
            ' Rolls go from 6-6 down to 1-1 with d1 >= d2, so a key string is always high-low, and
            ' when even the pip sum ties the roll found first is kept. On the first move doubles
            ' are skipped, leaving 15 rolls.
            For d2 = d1 To 1 Step -1
                ' Premier coup : pas de doublet
                If adversaireFige AndAlso d1 = d2 Then Continue For

                '--- Dés lus consommés par le jet, directement ou via une alternative connue ---
                Dim verifMin As List(Of Integer) = Nothing
                Dim verifMax As List(Of Integer) = Nothing
                Dim desLusConsommes As Integer = 0
                ' Matches the first two read dice against the roll's two faces. An equal face is
                ' removed from verifMin; otherwise, on pass 0, an alternative whose De1 is the
                ' read die may consume a remaining face and counts in desLusConsommes; anything
                ' else goes to verifMax as unexplained. Example: read 5-3, roll 5-2, alternative
                ' (3, 2): 5 removes 5, 3 uses the alternative for 2, verifMax is empty.
                For passe = 0 To 1
                    verifMin = New List(Of Integer) From {d1, d2}
                    verifMax = New List(Of Integer)
                    desLusConsommes = 0
                    For Each deLu In desLus.Take(2)
                        If verifMin.Contains(deLu) Then
                            verifMin.Remove(deLu)
                        Else
                            Dim sousAutreD As Integer = 0
                            If passe = 0 AndAlso alternativesDes IsNot Nothing Then
                                For Each alt In alternativesDes
                                    If alt.De1 = deLu AndAlso verifMin.Contains(alt.De2) Then
                                        sousAutreD = alt.De2
                                        Exit For
                                    End If
                                Next
                            End If
                            If sousAutreD > 0 Then
                                verifMin.Remove(sousAutreD)
                                desLusConsommes += 1
                            Else
                                verifMax.Add(deLu)
                            End If
                        End If
                    Next
                    ' Pass 1 runs only when pass 0 used an alternative yet still left a read die
                    ' unexplained; it then redoes the match without alternatives. Example: read
                    ' 4-3, roll 6-2, alternative (4, 6): pass 0 uses 4 as 6 but leaves 3, so pass
                    ' 1 ends with verifMax {4, 3} and desLusConsommes 0.
                    If desLusConsommes <= 0 OrElse verifMax.Count <= 0 Then Exit For
                Next
                ' nDes1, from 0 to 2, counts the read dice this roll does not explain; 0 means the
                ' roll agrees with the reading, which many later rules require.
                Dim nDes1 As Integer = verifMax.Count
                ' Penalty added only to the first key element, computed from the unexplained read
                ' dice, the unused roll faces and the doubtful readings.
                Dim penaliteDesLus As Integer = PenaliteDesLusAbsents(verifMax, verifMin, desDouteux)
                Dim jetsVerif As List(Of Integer)
                ' A double is played four times, so the enumeration receives four copies of the
                ' face.
                If d1 <> d2 Then
                    jetsVerif = New List(Of Integer) From {d1, d2}
                Else
                    jetsVerif = Enumerable.Repeat(d1, 4).ToList()
                End If

                '--- Jeux légaux pour ce jet : seuls les jeux complets et le jeu vide sont gardés ---
                Dim candidatsJet As New Dictionary(Of String, JeuCandidat)
                ' EnumererJeux fills candidatsJet from the before-state; its string keys are later
                ' gathered as distinct positions. Max below throws on an empty dictionary, so the
                ' enumeration must yield at least one entry, even for a blocked roll.
                EnumererJeux(etatAvant, couleurJoueur, jetsVerif,
                             New List(Of CoupApplicatif), candidatsJet, New HashSet(Of String))
                Dim maxCoups As Integer = candidatsJet.Values.Max(Function(jeu) jeu.Coups.Count)
                ' A roll whose longest play has no move is blocked; its key feeds the display rule
                ' for an empty winner and the rolls proposed after an illegal Cannot Move.
                If maxCoups = 0 Then
                    jetsBloques.Add($"{d1}-{d2}")
                End If

                For Each kv In candidatsJet
                    Dim c As JeuCandidat = kv.Value
                    ' Only plays of maximal length and the empty play survive, matching the rule
                    ' that as many dice as possible must be used. Example: with 3-3, if the
                    ' longest play has three moves, plays of one or two moves are dropped while
                    ' the empty play is still scored.
                    If c.Coups.Count > 0 AndAlso c.Coups.Count < maxCoups Then Continue For

                    c.De1 = d1 : c.De2 = d2
                    ' The base score c.Ecart, lower meaning closer to the photo, comes from
                    ' EcartVisible with the unknown counts and masks, final argument False; the
                    ' roll and score are written onto the candidate object itself, which later
                    ' lists share.
                    c.Ecart = EcartVisible(c.Etat, detecteClair, detecteFonce, couleurJoueur, Nothing, inconnus, masqueInconnus, False)

                    ' Barre des claires saisie en direct
                    If Not verificationAutreCouleur AndAlso _barreClairesEnDirect >= 0 Then
                        ' A live light-bar count, negative meaning not entered, is compared
                        ' directly: each checker of difference from the play's light bar adds 1.
                        ' Example: live count 1, play leaves 0 on the bar, score +1.
                        c.Ecart += Math.Abs(c.Etat.BarreClair - _barreClairesEnDirect)
                    End If

                    ' Frappe non rangée : la dame frappée a pu rester sur son point
                    If nDes1 = 0 Then
                        ' Only for a roll explaining both solid read dice, in the main pass, with
                        ' a nonzero score and a hit: EcartFrappeNonRangee rescores the play, and a
                        ' lower result replaces c.Ecart. The pair before and after is kept for the
                        ' log and to waive arrival penalties at hit points.
                        If desLusSolides AndAlso Not verificationAutreCouleur AndAlso c.Ecart > 0 Then
                            If c.Coups.Any(Function(coup) coup.Prise) Then
                                Dim ecartFrappe As Integer = EcartFrappeNonRangee(c, couleurJoueur, detecteClair, detecteFonce, inconnus, masqueInconnus, verificationAutreCouleur)
                                If ecartFrappe < c.Ecart Then
                                    frappesNonRangees(c) = (c.Ecart, ecartFrappe)
                                    c.Ecart = ecartFrappe
                                End If
                            End If
                        End If
                    End If

                    ' Non-empty plays within 3 are kept for AlternativesProchesDuCoup at the end
                    ' of the main pass.
                    If Not verificationAutreCouleur AndAlso c.Coups.Count > 0 AndAlso c.Ecart <= 3 Then
                        jeuxProches.Add(c)
                    End If

                    If desLus.Count >= 2 AndAlso nDes1 = 0 Then
                        If ecartMinDesLus < 0 OrElse c.Ecart < ecartMinDesLus Then
                            ecartMinDesLus = c.Ecart
                        End If
                    End If

                    ' Fourth key element: the same score computed with the final argument True,
                    ' which only separates plays whose c.Ecart is equal.
                    Dim ecartSansMasque As Integer = EcartVisible(c.Etat, detecteClair, detecteFonce, couleurJoueur, Nothing, inconnus, masqueInconnus, True)
                    Dim arriveesOmises As New List(Of Integer)
                    ' ArriveesInvisibles returns how many arrivals of the play the photo does not
                    ' show and lists the points in arriveesOmises, which the next step needs.
                    Dim nbArriveesInvisibles As Integer = ArriveesInvisibles(etatAvant, c.Etat, couleurJoueur, detecteClair, detecteFonce, inconnus, arriveesOmises, arriveesVuesParDecor)
                    ' For an unstowed hit, an omitted arrival on the hit point is expected,
                    ' because the hit checker is taken as still on its point, so each such point
                    ' is subtracted before the penalty; Math.Max below keeps the count from going
                    ' negative.
                    If nbArriveesInvisibles > 0 AndAlso frappesNonRangees.ContainsKey(c) Then
                        nbArriveesInvisibles -= arriveesOmises.Where(Function(point) c.Coups.Any(Function(coup) coup.Prise AndAlso coup.Destination = point)).Count()
                    End If
                    ' Each invisible arrival costs 2 in the first key element only, leaving
                    ' c.Ecart unchanged. Example: score 1, penalty 0, one invisible arrival gives
                    ' 3, so a play at score 2 with all arrivals seen ranks ahead.
                    Dim ecartArrivees As Integer = 2 * Math.Max(0, nbArriveesInvisibles)
                    ' Unconfirmed arrivals (key element 10) are counted only in the main pass,
                    ' where before-photo measurements exist. The next element applies only with
                    ' solid dice: 0 for a non-empty play explaining both read dice at score at
                    ' most 1 with ExcedentsVus and DamesNonVuesBasDePile both 0, 1 otherwise.
                    Dim ecartArriveesConfirmer As Integer = If(Not verificationAutreCouleur, ArriveesNonConfirmees(etatAvant, c.Etat, couleurJoueur, detecteClair, detecteFonce, mesuresDamesPhotoAvant, arriveesVuesParDecor, slotsMasquesParDes, Nothing), 0)
                    Dim ecartPremiereMigration As Integer = If(desLusSolides,
                        If(nDes1 = 0 AndAlso c.Coups.Count > 0 AndAlso c.Ecart <= 1 AndAlso ExcedentsVus(c.Etat, detecteClair, detecteFonce) = 0 AndAlso DamesNonVuesBasDePile(c.Etat, detecteClair, detecteFonce) = 0, 0, 1),
                        0)

                    '--- Clé de rangement du jeu : la plus petite gagne ---
                    Dim ecartCle As Integer() = {
                        c.Ecart + penaliteDesLus + ecartArrivees,
                        ecartPremiereMigration,
                        c.Ecart,
                        ecartSansMasque,
                        nDes1,
                        ExcedentsVus(c.Etat, detecteClair, detecteFonce),
                        0,
                        If(verifMax.Count = 1, verifMax(0), 0),
                        desLusConsommes,
                        ecartArriveesConfirmer,
                        UnsDouteuxNonCouverts(unsDouteux, desLus, d1, d2),
                        If(c.Coups.Count < jetsVerif.Count, 1, 0),
                        If(d1 = d2, 1, 0),
                        If(plusDeContact, -c.Coups.Where(Function(coup) coup.Destination = 0).Count(), 0),
                        -c.Coups.Count,
                        d1 + d2}
                    ' The key just built is compared element by element, smallest first: adjusted
                    ' score, the solid-dice element, raw score, second score, unexplained read
                    ' dice, ExcedentsVus, a constant 0, the single unexplained die value,
                    ' alternatives used, unconfirmed arrivals, uncovered doubtful ones, incomplete
                    ' play, double, bear-offs without contact and moves (both negated), pip sum.
                    ' The copy without the pip sum defines equivalent rolls.
                    Dim ecartCleSansTrou As Integer() = ecartCle.Take(ecartCle.Length - 1).ToArray()
                    Dim cleJeu As String = $"{d1}-{d2}"

                    ' Per-roll statistics ignore empty plays. An entry is replaced by a lower
                    ' score, or an equal score with fewer unexplained read dice; at full equality
                    ' only the unconfirmed-arrivals count may drop, the other fields kept.
                    If c.Coups.Count > 0 Then
                        Dim positionDepart As (Ecart As Integer, NonLus As Integer, UnsNonCouverts As Integer, ArriveesNonConfirmees As Integer) = Nothing
                        Dim unsNonCouverts As Integer = UnsDouteuxNonCouverts(unsDouteux, desLus, d1, d2)
                        If Not meilleurEcartParJet.TryGetValue(cleJeu, positionDepart) OrElse
                           c.Ecart < positionDepart.Ecart OrElse
                           (c.Ecart = positionDepart.Ecart AndAlso nDes1 < positionDepart.NonLus) Then
                            meilleurEcartParJet(cleJeu) = (c.Ecart, nDes1, unsNonCouverts, ecartArriveesConfirmer)
                        ElseIf c.Ecart = positionDepart.Ecart AndAlso
                               nDes1 = positionDepart.NonLus AndAlso
                               ecartArriveesConfirmer < positionDepart.ArriveesNonConfirmees Then
                            ' À écart et dés lus égaux, le jet dont les arrivées sont confirmées prime
                            meilleurEcartParJet(cleJeu) = (positionDepart.Ecart, positionDepart.NonLus,
                                                           positionDepart.UnsNonCouverts, ecartArriveesConfirmer)
                        End If
                        ' jeuxParJet keeps, per roll, every non-empty play at its lowest score;
                        ' the tuple read back is a copy but its List is shared, so Add updates the
                        ' stored entry.
                        Dim liste As (Ecart As Integer, Jeux As List(Of JeuCandidat)) = Nothing
                        If Not jeuxParJet.TryGetValue(cleJeu, liste) OrElse c.Ecart < liste.Ecart Then
                            jeuxParJet(cleJeu) = (c.Ecart, New List(Of JeuCandidat) From {c})
                        ElseIf c.Ecart = liste.Ecart Then
                            liste.Jeux.Add(c)
                        End If
                    End If

                    ' A strictly smaller trimmed key restarts the list of equivalent rolls; an
                    ' equal one adds the roll once, since each roll has many plays.
                    Dim cmpJets As Integer = ComparerCles(ecartCleSansTrou, cleJetsEquivalents)
                    If cmpJets < 0 Then
                        cleJetsEquivalents = ecartCleSansTrou
                        jetsEquivalents.Clear()
                        jetsEquivalents.Add(cleJeu)
                    ElseIf cmpJets = 0 AndAlso Not jetsEquivalents.Contains(cleJeu) Then
                        jetsEquivalents.Add(cleJeu)
                    End If

                    ' Meilleur jeu avec les dés lus
                    If desLus.Count >= 2 AndAlso nDes1 = 0 AndAlso (c.Coups.Count > 0 OrElse maxCoups = 0) Then
                        ' Only rolls explaining both read dice compete here, with the empty play
                        ' allowed only when the roll is blocked, so meilleurDesLus is the read
                        ' dice's own best play.
                        Dim cmpDesLus As Integer = ComparerCles(ecartCle, cleMeilleurDesLus)
                        If cmpDesLus < 0 Then
                            meilleurDesLus = c
                            cleMeilleurDesLus = ecartCle
                            positionsDesLus.Clear()
                            positionsDesLus.Add(kv.Key)
                        ElseIf cmpDesLus = 0 Then
                            positionsDesLus.Add(kv.Key)
                        End If
                    End If

                    If c.Coups.Count > 0 AndAlso ComparerCles(ecartCle, cleMeilleurNonVide) < 0 Then
                        meilleurNonVide = c
                        cleMeilleurNonVide = ecartCle
                        nonLusMeilleurNonVide = nDes1
                    End If

                    If c.Coups.Count > 0 AndAlso c.Ecart = 0 AndAlso ComparerCles(ecartCle, cleMeilleurSansEcart) < 0 Then
                        meilleurSansEcart = c
                        cleMeilleurSansEcart = ecartCle
                        nonLusMeilleurSansEcart = nDes1
                    End If

                    ' Overall winner; an equal key adds the candidate's position key so the
                    ' ambiguity note can count distinct positions.
                    Dim cmp As Integer = ComparerCles(ecartCle, cleMeilleur)
                    If cmp < 0 Then
                        meilleur = c
                        cleMeilleur = ecartCle
                        nonLusMeilleur = nDes1
                        positionsMeilleures.Clear()
                        positionsMeilleures.Add(kv.Key)
                    ElseIf cmp = 0 Then
                        positionsMeilleures.Add(kv.Key)
                    End If
                Next
            Next
        Next

        Dim frappe As (Avant As Integer, Apres As Integer) = Nothing
        ' The unstowed-hit note is logged only when that correction belongs to the play ranked
        ' best, before any rule below replaces meilleur.
        If meilleur IsNot Nothing AndAlso frappesNonRangees.TryGetValue(meilleur, frappe) Then
            lignes.Add($"FRAPPE NON RANGÉE : jeu des dés lus {meilleur.De1}-{meilleur.De2} " &
                       $"({String.Join(" ", meilleur.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur)))}) " &
                       $"à {frappe.Apres} écart(s) au lieu de {frappe.Avant} : dame frappée encore sur son point ou " &
                       "dans la main, supposée sur la barre.")
        End If

        '--- Dés lus gardés quand le jet retenu n'en diffère que par une dame voisine ---
        If meilleur IsNot Nothing AndAlso nonLusMeilleur > 0 AndAlso Not forcerMeilleurJeu AndAlso
           meilleurDesLus IsNot Nothing AndAlso meilleurDesLus.Etat IsNot Nothing AndAlso meilleurDesLus.Coups.Count > 0 AndAlso
           meilleurDesLus.Ecart <= 2 AndAlso desLus.Count >= 2 AndAlso unsDouteux = 0 AndAlso
           (desDouteux Is Nothing OrElse Not desLus.Take(2).Any(Function(v) desDouteux.Contains(v))) AndAlso
           (alternativesDes Is Nothing OrElse Not desLus.Take(2).Any(Function(v) alternativesDes.Any(Function(alt) alt.De1 = v))) AndAlso
           DecalageVoisinUnique(meilleur.Etat, meilleurDesLus.Etat) Then
            ' Read dice kept: the winner replaced the read dice, but their best play is within 2,
            ' replay is not forced, the reading has no doubt or alternative, and
            ' DecalageVoisinUnique accepts the two positions as one neighbouring checker apart;
            ' the read-dice play is then taken and nonLusMeilleur reset to 0.
            lignes.Add($"Dés lus {meilleurDesLus.De1}-{meilleurDesLus.De2} gardés : le jet {meilleur.De1}-{meilleur.De2} " &
                       $"({meilleur.Ecart} écart(s)) ne s'en distingue que par une dame sur la flèche voisine ; " &
                       $"jeu des dés lus retenu ({meilleurDesLus.Ecart} écart(s)).")
            meilleur = meilleurDesLus
            nonLusMeilleur = 0
        End If

        '--- Jeu des dés lus au plus petit écart, sans dame en trop, d'une seule position ---
        Dim jeuDesLusPropre As JeuCandidat = Nothing
        ' Clean read-dice play: among the read roll's lowest-score plays (key high-low, so read 3
        ' and 5 give "5-3"), those with ExcedentsVus 0 are kept, and one is chosen only if all
        ' reach the same position key.
        If desLus.Count >= 2 Then
            Dim cleJetLu As String = $"{Math.Max(desLus(0), desLus(1))}-{Math.Min(desLus(0), desLus(1))}"
            Dim jeuxJetLu As (Ecart As Integer, Jeux As List(Of JeuCandidat)) = Nothing
            If jeuxParJet.TryGetValue(cleJetLu, jeuxJetLu) AndAlso jeuxJetLu.Jeux IsNot Nothing AndAlso jeuxJetLu.Jeux.Count > 0 Then
                Dim jeuxPropres As List(Of JeuCandidat) = jeuxJetLu.Jeux.Where(Function(jeu) ExcedentsVus(jeu.Etat, detecteClair, detecteFonce) = 0).ToList()
                If jeuxPropres.Count > 0 AndAlso jeuxPropres.Select(Function(jeu) jeu.Etat.Cle()).Distinct().Count() = 1 Then
                    jeuDesLusPropre = jeuxPropres(0)
                End If
            End If
        End If

        ' Règle de l'arrivée non vue : dés lus solides contre un jet remplacé
        Dim refusArriveeNonVue As Boolean = (refuserCoupIncoherent OrElse adversaireFige) AndAlso
            (Not forcerMeilleurJeu AndAlso Not verificationAutreCouleur AndAlso desLusSolides AndAlso meilleur IsNot Nothing AndAlso
             meilleur.Etat IsNot Nothing AndAlso meilleur.Coups.Count > 0 AndAlso nonLusMeilleur > 0 AndAlso
             jeuDesLusPropre IsNot Nothing AndAlso jeuDesLusPropre.Ecart <= meilleur.Ecart) AndAlso
            jeuDesLusPropre.Ecart <= 2

        ' refusArriveeNonVue, computed above, needs refusal permission or a first move, solid dice
        ' replaced by the winner, no forced replay, and a clean read-dice play no worse than the
        ' winner and within 2. The bracketed note traces every input of that rule when the winner
        ' replaced two read dice.
        If meilleur IsNot Nothing AndAlso nonLusMeilleur > 0 AndAlso desLus.Count >= 2 AndAlso Not verificationAutreCouleur Then
            lignes.Add($"[Contrôle jet remplacé] retenu {meilleur.De1}-{meilleur.De2} ({meilleur.Ecart} écart(s)) ; dés lus solides : " &
                       $"{If(desLusSolides, DeplacementSeulOui, DeplacementSeulNon)} ; jeu des dés lus au plus petit écart, sans dame en trop : " &
                       If(jeuDesLusPropre Is Nothing, "aucun (ou plusieurs positions)",
                          String.Join(" ", jeuDesLusPropre.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))) & $" ({jeuDesLusPropre.Ecart} écart(s))") &
                       $" ; refus permis : {If(refuserCoupIncoherent, DeplacementSeulOui, DeplacementSeulNon)} ; premier coup : {If(adversaireFige, DeplacementSeulOui, DeplacementSeulNon)} ; " &
                       $"reprise forcée : {If(forcerMeilleurJeu, DeplacementSeulOui, DeplacementSeulNon)} — règle de l'arrivée non vue : {If(refusArriveeNonVue, "OUI", DeplacementSeulNon)}.")
        End If

        ' On the first move no refusal is allowed, so the clean read-dice play is taken and the
        ' flag cleared; otherwise the flag leads to a CoupRefuse status in the cascade below.
        If refusArriveeNonVue Then
            lignes.Add($"Dés lus {jeuDesLusPropre.De1}-{jeuDesLusPropre.De2} sans doute : leur jeu (" &
                       String.Join(" ", jeuDesLusPropre.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))) &
                       $", {jeuDesLusPropre.Ecart} écart(s), dames non vues seulement) n'explique pas moins bien la photo que " &
                       $"{meilleur.De1}-{meilleur.De2} (" &
                       String.Join(" ", meilleur.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))) &
                       $", {meilleur.Ecart} écart(s)) — seule la pénalité d'arrivée non vue départage : jet NON remplacé en direct.")
            If adversaireFige Then
                lignes.Add($"Premier coup : pas de refus possible — jeu des dés lus {jeuDesLusPropre.De1}-{jeuDesLusPropre.De2} retenu.")
                meilleur = jeuDesLusPropre
                nonLusMeilleur = 0
                refusArriveeNonVue = False
            End If
        End If

        ' Diagnostic only: records the inputs of the erased-departure rule that follows.
        If Not verificationAutreCouleur AndAlso meilleur IsNot Nothing AndAlso nonLusMeilleur > 0 AndAlso desLus.Count >= 2 Then
            lignes.Add($"[Jet remplacé, départ effacé] contrôle : dés lus solides {If(desLusSolides, DeplacementSeulOui, DeplacementSeulNon)} ; jeu des dés lus " &
                       If(meilleurDesLus Is Nothing OrElse meilleurDesLus.Etat Is Nothing, "aucun",
                          $"{meilleurDesLus.De1}-{meilleurDesLus.De2} ({meilleurDesLus.Coups.Count} déplacement(s), " & $"{positionsDesLus.Count} position(s))") &
                       " ; départs effacés notés : " &
                       If(_departsEffacesParCorrection Is Nothing OrElse _departsEffacesParCorrection.Count = 0, "aucun", String.Join(", ", _departsEffacesParCorrection)) &
                       ".")
        End If

        '--- Jet remplacé à cause d'un départ effacé par la photo d'avant le coup ---
        If Not verificationAutreCouleur Then
            ' Erased departure: for solid dice replaced by the winner, points in
            ' _departsEffacesParCorrection where the read-dice play removes checkers and the photo
            ' shows more than that play leaves (capped at 5) are retested with one detected
            ' checker taken off. Example: a point holds 3, the play leaves 2, the photo shows 3,
            ' so the copy gets max(2, 2) = 2 and the play is rescored.
            If desLusSolides AndAlso meilleur IsNot Nothing AndAlso meilleur.Etat IsNot Nothing AndAlso nonLusMeilleur > 0 AndAlso
               meilleurDesLus IsNot Nothing AndAlso meilleurDesLus.Etat IsNot Nothing AndAlso meilleurDesLus.Coups.Count > 0 AndAlso
               positionsDesLus.Count <= 1 AndAlso _departsEffacesParCorrection IsNot Nothing AndAlso _departsEffacesParCorrection.Count > 0 Then
                Dim damesAvant As Integer() = etatAvant.Dames(couleurJoueur)
                Dim damesDesLus As Integer() = meilleurDesLus.Etat.Dames(couleurJoueur)
                Dim detecteesJoueur As Integer() = If(couleurJoueur = 1, detecteClair, detecteFonce)
                Dim departsDesLus As List(Of Integer) = _departsEffacesParCorrection.Where(
                    Function(point) damesDesLus(point) < damesAvant(point) AndAlso detecteesJoueur(point) > Math.Min(damesDesLus(point), 5)).Distinct().ToList()
                If departsDesLus.Count > 0 Then
                    Dim clairSansRemise As Integer() = CType(detecteClair.Clone(), Integer())
                    Dim fonceSansRemise As Integer() = CType(detecteFonce.Clone(), Integer())
                    Dim detecteesSansRemise As Integer() = If(couleurJoueur = 1, clairSansRemise, fonceSansRemise)
                    For Each pointDepart In departsDesLus
                        ' Removes at most one checker per point and never goes below the play's
                        ' expected count; the edits go to copies so the real detection arrays stay
                        ' intact for later rules.
                        detecteesSansRemise(pointDepart) = Math.Max(Math.Min(damesDesLus(pointDepart), 5), detecteesSansRemise(pointDepart) - 1)
                    Next
                    Dim ecartSansRemise As Integer = EcartVisible(meilleurDesLus.Etat, clairSansRemise, fonceSansRemise, couleurJoueur, Nothing, inconnus, masqueInconnus, False)
                    Dim texteDesLus As String = String.Join(" ", meilleurDesLus.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur)))
                    Dim textePoints As String = String.Join(", ", departsDesLus.Select(Function(point) NumeroPourAffichageJoueur(point, couleurJoueur)))
                    ' The read-dice play replaces the winner only if its rescored gap is no worse
                    ' than the winner's, at most 2, and ExcedentsVus finds nothing on the edited
                    ' arrays.
                    If ecartSansRemise <= meilleur.Ecart AndAlso ecartSansRemise <= 2 AndAlso ExcedentsVus(meilleurDesLus.Etat, clairSansRemise, fonceSansRemise) = 0 Then
                        lignes.Add($"JET REMPLACÉ À CAUSE D'UN DÉPART EFFACÉ : le jeu des dés lus {meilleurDesLus.De1}-{meilleurDesLus.De2} ({texteDesLus}) " &
                                   $"part du point {textePoints}, où la photo d'avant le coup a remis une dame que la détection voyait partie ; " &
                                   $"sans cette dame remise, il explique la photo à {ecartSansRemise} écart(s) (jet {meilleur.De1}-{meilleur.De2} : " &
                                   $"{meilleur.Ecart}) — jeu des dés lus retenu.")
                        meilleur = meilleurDesLus
                        nonLusMeilleur = 0
                    Else
                        lignes.Add($"[Jet remplacé, départ effacé] jeu des dés lus {meilleurDesLus.De1}-{meilleurDesLus.De2} ({texteDesLus}) depuis " &
                                   $"le point {textePoints} : {ecartSansRemise} écart(s) sans la dame remise, contre {meilleur.Ecart} au jet " &
                                   $"{meilleur.De1}-{meilleur.De2} — non retenu.")
                    End If
                End If
            End If
        End If

        '--- Photo incomplète : rien ne bouge, mais une dame a quitté une flèche ---
        If meilleur IsNot Nothing AndAlso meilleur.Coups.Count = 0 AndAlso Not forcerMeilleurJeu AndAlso meilleur.Ecart > 0 AndAlso
           meilleurDesLus IsNot Nothing AndAlso meilleurDesLus.Coups.Count > 0 AndAlso meilleurDesLus.Ecart <= meilleur.Ecart AndAlso
           meilleurDesLus.Ecart <= 2 AndAlso desLus.Count >= 2 AndAlso unsDouteux = 0 AndAlso
           (desDouteux Is Nothing OrElse Not desLus.Take(2).Any(Function(v) desDouteux.Contains(v))) Then
            ' Incomplete photo: the empty play won with a nonzero score, while the reliable read
            ' dice have a play within 2 and not worse. Points where the photo shows fewer of the
            ' player's checkers than before (capped at 5) are listed; if the read-dice play leaves
            ' every one of them, it replaces the empty play. Example: a point held 4, the photo
            ' shows 3, and the read-dice play moves one from it.
            Dim detecteesPhoto As Integer() = If(couleurJoueur = 1, detecteClair, detecteFonce)
            Dim damesAvantCoup As Integer() = etatAvant.Dames(couleurJoueur)
            Dim pointsQuittes As List(Of Integer) = Enumerable.Range(1, 24).Where(Function(point) detecteesPhoto(point) < Math.Min(damesAvantCoup(point), 5)).ToList()
            If pointsQuittes.Count > 0 AndAlso pointsQuittes.All(Function(point) meilleurDesLus.Etat.Dames(couleurJoueur)(point) < damesAvantCoup(point)) Then
                lignes.Add($"Photo incomplète : rien ne bouge à {meilleur.Ecart} écart(s), mais une dame a quitté la flèche " &
                           $"{String.Join(", ", pointsQuittes)} ; jeu des dés lus {meilleurDesLus.De1}-{meilleurDesLus.De2} retenu " &
                           $"({meilleurDesLus.Ecart} écart(s)) au lieu du refus « aucun déplacement vu ».")
                meilleur = meilleurDesLus
                nonLusMeilleur = 0
            End If
        End If

        '--- Reprise après refus : le jeu non vide le plus proche de la photo ---
        Dim nonVidePlusProche As Boolean = meilleurNonVide IsNot Nothing AndAlso meilleur IsNot Nothing AndAlso
            (meilleurNonVide.Ecart < meilleur.Ecart OrElse meilleur.Ecart > 2)
        ' Forced replay: an empty winner gives way to the best non-empty play when that one is
        ' strictly closer or the empty play exceeds 2 gaps; otherwise nothing is invented and the
        ' local forcerMeilleurJeu is cleared, so the later forced-replay rules treat the turn as
        ' unforced.
        If forcerMeilleurJeu AndAlso meilleur IsNot Nothing AndAlso meilleur.Coups.Count = 0 AndAlso nonVidePlusProche Then
            meilleur = meilleurNonVide
            nonLusMeilleur = nonLusMeilleurNonVide
        ElseIf forcerMeilleurJeu AndAlso meilleur IsNot Nothing AndAlso meilleur.Coups.Count = 0 Then
            lignes.Add("Reprise après refus : aucun déplacement vu sur la photo — aucun coup n'est inventé.")
            forcerMeilleurJeu = False
        End If
        If forcerMeilleurJeu AndAlso meilleur IsNot Nothing Then
            lignes.Add($"Reprise après refus : jeu légal le plus proche de la photo retenu ({meilleur.Ecart} écart(s)) — " & "à vérifier.")
        End If

        '--- Dés lus contre le jeu sans écart de la photo ---
        Dim desLusCoupIllegal As List(Of Integer) = Nothing
        ' Illegal move: the winner uses the read dice with some gap, while another roll's play
        ' explains the photo with none. It applies when the rolls differ, the winner moves
        ' checkers, the positions differ by one checker (or by one with a hit once the gap is 2 or
        ' more), and JetsOntUnDeCommun accepts the pair. Every branch then takes the zero-gap
        ' play; only the label and the recorded dice differ.
        If refuserCoupIncoherent AndAlso Not adversaireFige AndAlso Not verificationAutreCouleur AndAlso
           meilleur IsNot Nothing AndAlso meilleur.Ecart > 0 AndAlso desLus.Count >= 2 AndAlso nonLusMeilleur = 0 AndAlso
           meilleurSansEcart IsNot Nothing Then
            If (meilleurSansEcart.De1 <> meilleur.De1 OrElse meilleurSansEcart.De2 <> meilleur.De2) AndAlso
               meilleur.Coups.Count > 0 AndAlso
               (UneDameDeplaceeEntre(meilleur.Etat, meilleurSansEcart.Etat, couleurJoueur) OrElse
                (meilleur.Ecart >= 2 AndAlso UneDameDeplaceeAvecPriseEntre(meilleur.Etat, meilleurSansEcart.Etat, couleurJoueur))) AndAlso
               JetsOntUnDeCommun(meilleur.De1, meilleur.De2, meilleurSansEcart.De1, meilleurSansEcart.De2, lignes) Then
                Dim texteDeplacement As String = String.Join(" ", meilleurSansEcart.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur)))
                Dim lectureDouteuse As Boolean = False
                If desDouteux IsNot Nothing AndAlso desDouteux.Count > 0 Then
                    ' lectureDouteuse: every read die absent from the zero-gap roll must be found
                    ' in the doubtful list, each match consuming one copy. Example: read 6-3,
                    ' zero-gap roll 5-3, doubtful {6}: 6 is outside the roll and doubtful, so it
                    ' is true.
                    Dim desDuJet As New List(Of Integer) From {meilleurSansEcart.De1, meilleurSansEcart.De2}
                    Dim lusHorsJet As New List(Of Integer)
                    For Each deLu In desLus.Take(2)
                        If Not desDuJet.Remove(deLu) Then lusHorsJet.Add(deLu)
                    Next
                    Dim douteuxRestants As New List(Of Integer)(desDouteux)
                    lectureDouteuse = lusHorsJet.Count > 0 AndAlso lusHorsJet.All(Function(v) douteuxRestants.Remove(v))
                End If
                Dim unLuPourDeux As Boolean = False
                If Not lectureDouteuse Then
                    ' unLuPourDeux: exactly one read die is outside the roll, it is a 1, and the
                    ' roll's leftover face is a 2. Example: read 4-1 against roll 4-2.
                    Dim desDuJetReste As New List(Of Integer) From {meilleurSansEcart.De1, meilleurSansEcart.De2}
                    Dim lusHorsJetReste As New List(Of Integer)
                    For Each deLu In desLus.Take(2)
                        If Not desDuJetReste.Remove(deLu) Then lusHorsJetReste.Add(deLu)
                    Next
                    unLuPourDeux = lusHorsJetReste.Count = 1 AndAlso lusHorsJetReste(0) = 1 AndAlso desDuJetReste.Count = 1 AndAlso desDuJetReste(0) = 2
                End If
                If lectureDouteuse Then
                    lignes.Add($"Dés lus {meilleur.De1}-{meilleur.De2} dont une lecture DOUTEUSE : le déplacement correspond à " &
                               $"{meilleurSansEcart.De1}-{meilleurSansEcart.De2} ({texteDeplacement}) sans écart — jeu de la photo retenu, " &
                               "pas de refus (c'est la lecture qui est fausse, pas le coup).")
                    meilleur = meilleurSansEcart
                    nonLusMeilleur = nonLusMeilleurSansEcart
                ElseIf unLuPourDeux Then
                    lignes.Add($"Dés lus {meilleur.De1}-{meilleur.De2} : le « 1 » est très probablement un 2 vu de biais — le déplacement " &
                               $"correspond à {meilleurSansEcart.De1}-{meilleurSansEcart.De2} ({texteDeplacement}) sans écart : jeu de la photo " &
                               "retenu, pas de refus.")
                    meilleur = meilleurSansEcart
                    nonLusMeilleur = nonLusMeilleurSansEcart
                ElseIf forcerMeilleurJeu Then
                    lignes.Add($"Reprise après refus : dés lus {meilleur.De1}-{meilleur.De2} mal lus, jeu de la photo retenu : " &
                               $"{meilleurSansEcart.De1}-{meilleurSansEcart.De2} {texteDeplacement}.")
                    meilleur = meilleurSansEcart
                    nonLusMeilleur = nonLusMeilleurSansEcart
                Else
                    ' Otherwise the move counts as illegal: the read dice are stored high-low and
                    ' written onto the result later, while the position comes from the zero-gap
                    ' play.
                    desLusCoupIllegal = New List(Of Integer) From {Math.Max(desLus(0), desLus(1)), Math.Min(desLus(0), desLus(1))}
                    lignes.Add($"Coup ILLÉGAL joué : dés lus {desLusCoupIllegal(0)}-{desLusCoupIllegal(1)}, déplacement {texteDeplacement} " &
                               $"(légal avec {meilleurSansEcart.De1}-{meilleurSansEcart.De2}, sans écart) — inscrit tel que joué " &
                               "avec les dés lus, sans bandeau (les joueurs arbitrent).")
                    meilleur = meilleurSansEcart
                    nonLusMeilleur = nonLusMeilleurSansEcart
                End If
            End If
        End If

        '--- Meilleur jeu affiché et meilleur jeu des dés lus ---
        Dim etatRecale As EtatJeu = Nothing
        ' Filled only if TenterRecalageAdversaire succeeds in the status cascade; a nonempty text
        ' is then put in front of resultat.Recalage.
        Dim recalageAdversaire As String = ""
        If meilleur IsNot Nothing AndAlso meilleur.Etat IsNot Nothing Then
            Dim jeuAffiche As JeuCandidat = meilleur
            ' For display only: an empty winner from a roll that was not blocked is shown as the
            ' best non-empty play, since that roll allowed some move.
            If meilleur.Coups.Count = 0 AndAlso meilleurNonVide IsNot Nothing AndAlso meilleurNonVide.Etat IsNot Nothing AndAlso
               Not jetsBloques.Contains($"{meilleur.De1}-{meilleur.De2}") Then
                jeuAffiche = meilleurNonVide
                lignes.Add($"Hypothèse du différé : le jeu vide n'est pas légal avec {meilleur.De1}-{meilleur.De2} — " &
                           $"meilleur jeu non vide retenu ({meilleurNonVide.De1}-{meilleurNonVide.De2}, {meilleurNonVide.Ecart} écart(s)) : " &
                           String.Join(" ", meilleurNonVide.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))) &
                           ".")
            End If
            If meilleurDesLus IsNot Nothing AndAlso meilleurDesLus.Etat IsNot Nothing AndAlso
               (jeuAffiche.De1 <> meilleurDesLus.De1 OrElse jeuAffiche.De2 <> meilleurDesLus.De2) Then
                ' Photo incoherence: a colour shows more checkers on points than remain after
                ' bear-offs (15 minus those borne off), or three or more are colourless. Example:
                ' with 2 light checkers borne off, 14 light detected is incoherent. The read-dice
                ' play is then displayed when the reading is reliable.
                Dim totalClair As Integer = 0
                Dim totalFonce As Integer = 0
                Dim totalSansCouleur As Integer = 0
                For pointNum = 1 To 24
                    totalClair += Math.Max(0, detecteClair(pointNum))
                    totalFonce += Math.Max(0, detecteFonce(pointNum))
                    totalSansCouleur += Math.Max(0, inconnus(pointNum))
                Next
                Dim photoIncoherenteJeu As Boolean = totalClair > 15 - etatAvant.SortiesClair OrElse totalFonce > 15 - etatAvant.SortiesFoncee OrElse totalSansCouleur >= 3
                Dim desLusFiables As Boolean = desLus.Count >= 2 AndAlso unsDouteux = 0 AndAlso
                    (desDouteux Is Nothing OrElse Not desLus.Take(2).Any(Function(v) desDouteux.Contains(v)))
                If photoIncoherenteJeu AndAlso desLusFiables Then
                    jeuAffiche = meilleurDesLus
                    lignes.Add($"Hypothèse du différé : photo incohérente ({totalClair} claires, {totalFonce} foncées, " &
                               $"{totalSansCouleur} sans couleur) — jeu retenu avec les dés lus {meilleurDesLus.De1}-{meilleurDesLus.De2} " &
                               $"({meilleurDesLus.Ecart} écart(s)) : " &
                               If(meilleurDesLus.Coups.Count = 0, "Cannot Move", String.Join(" ", meilleurDesLus.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur)))) &
                               ".")
                End If
            End If
            resultat.EtatMeilleurJeu = jeuAffiche.Etat.Cloner()
            ' EtatMeilleurDesLus and its text are published only for two non-doubtful read dice;
            ' PhotoIncoherente repeats the same totals test as the display rule above.
            If meilleurDesLus IsNot Nothing AndAlso meilleurDesLus.Etat IsNot Nothing AndAlso desLus.Count >= 2 AndAlso unsDouteux = 0 AndAlso
               (desDouteux Is Nothing OrElse Not desLus.Take(2).Any(Function(v) desDouteux.Contains(v))) Then
                resultat.EtatMeilleurDesLus = meilleurDesLus.Etat.Cloner()
                Dim clairVues As Integer = 0
                Dim fonceVues As Integer = 0
                Dim sansCouleurVues As Integer = 0
                For pointNum = 1 To 24
                    clairVues += Math.Max(0, detecteClair(pointNum))
                    fonceVues += Math.Max(0, detecteFonce(pointNum))
                    sansCouleurVues += Math.Max(0, inconnus(pointNum))
                Next
                resultat.PhotoIncoherente = clairVues > 15 - etatAvant.SortiesClair OrElse fonceVues > 15 - etatAvant.SortiesFoncee OrElse sansCouleurVues >= 3
                resultat.TexteMeilleurDesLus = $"{meilleurDesLus.De1}-{meilleurDesLus.De2} " &
                    If(meilleurDesLus.Coups.Count = 0, "Cannot Move", String.Join(" ", meilleurDesLus.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur)))) &
                    $" ({meilleurDesLus.Ecart} écart(s))"
            End If
        End If

        ' Filled by JetBloqueParUnDe only when the cascade reaches that rule; (0, 0) otherwise.
        Dim jetBloque As (Integer, Integer) = (0, 0)
        ' A hidden move is possible when an empty winner has a non-empty rival at no greater gap;
        ' the one-die block rule then asks NoterCoupCachePossible first.
        Dim coupCachePossible As Boolean = meilleur IsNot Nothing AndAlso meilleur.Coups.Count = 0 AndAlso meilleurNonVide IsNot Nothing AndAlso
            meilleurNonVide.Etat IsNot Nothing AndAlso meilleurNonVide.Ecart <= meilleur.Ecart
        Dim refusAutreJet As Boolean = False
        Dim deplacementLEmporte As Boolean = False
        ' Solid read dice kept: the winner uses the solid read dice at exactly 1 gap, with a
        ' single position, ExcedentsVus 0 and DamesNonVuesBasDePile 0; the flag later blocks the
        ' other-roll refusal.
        Dim desLusSolidesGardes As Boolean = desLusSolides AndAlso meilleur IsNot Nothing AndAlso meilleur.Etat IsNot Nothing AndAlso
            meilleur.Coups.Count > 0 AndAlso nonLusMeilleur = 0 AndAlso meilleur.Ecart = 1 AndAlso positionsDesLus.Count <= 1 AndAlso
            ExcedentsVus(meilleur.Etat, detecteClair, detecteFonce) = 0 AndAlso DamesNonVuesBasDePile(meilleur.Etat, detecteClair, detecteFonce) = 0
        If desLusSolidesGardes Then
            Dim slotsInchanges As New List(Of String)
            Dim arriveesPossibles As New List(Of String)
            ' A nonzero count from ArriveesNonVuesSurSlotInchange, which also lists the slots,
            ' cancels the flag; zero keeps it and logs any possible arrivals the helper listed.
            If ArriveesNonVuesSurSlotInchange(etatAvant, meilleur.Etat, detecteClair, detecteFonce, mesuresDamesPhotoAvant, couleurJoueur, slotsInchanges, arriveesPossibles) = 0 Then
                If arriveesPossibles.Count > 0 Then
                    lignes.Add("DÉS LUS SOLIDES GARDÉS (dame non vue sur un slot inchangé, mais arrivée possible) : jeu des dés lus " &
                               $"{meilleur.De1}-{meilleur.De2} — " & String.Join(" ; ", arriveesPossibles) & ".")
                End If
            Else
                desLusSolidesGardes = False
                lignes.Add($"DÉS LUS SOLIDES NON GARDÉS : le jeu des dés lus {meilleur.De1}-{meilleur.De2} (" &
                           String.Join(" ", meilleur.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))) &
                           ") attend une dame non vue sur un slot vide avant le coup et INCHANGÉ depuis la photo d'avant le coup (" &
                           String.Join(", ", slotsInchanges) &
                           ") : la dame n'est pas là, ce n'est pas une dame manquée — le déplacement vu départage (coup illégal ou dé mal lu).")
            End If
        End If

        If desLusSolidesGardes AndAlso meilleurSansEcart IsNot Nothing AndAlso meilleurSansEcart.Coups.Count > 0 AndAlso meilleurSansEcart IsNot meilleur Then
            lignes.Add($"DÉS LUS SOLIDES GARDÉS CONTRE LE DÉPLACEMENT : jeu des dés lus {meilleur.De1}-{meilleur.De2} (" &
                       String.Join(" ", meilleur.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))) &
                       $", 1 écart : dame non vue en haut de pile) préféré au jeu sans écart {meilleurSansEcart.De1}-{meilleurSansEcart.De2} (" &
                       String.Join(" ", meilleurSansEcart.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))) &
                       ") — coup des dés inscrit.")
        End If

        '--- Un autre jet explique mieux la photo vers une autre position ---
        If refuserCoupIncoherent AndAlso Not forcerMeilleurJeu AndAlso Not desLusSolidesGardes AndAlso Not adversaireFige AndAlso
           Not verificationAutreCouleur AndAlso Not refusArriveeNonVue AndAlso
           meilleur IsNot Nothing AndAlso meilleur.Etat IsNot Nothing AndAlso meilleur.Coups.Count > 0 AndAlso meilleur.Ecart >= 1 Then
            ' Other-roll refusal: a different roll whose best non-empty plays score lower than the
            ' winner and do not all reach the winner's position marks the turn for refusal; the
            ' first such roll in dictionary order is logged. Example: winner 5-3 at 2 gaps, 6-1 at
            ' 0 gaps to another position, refusal.
            Dim jetMeilleur As String = $"{meilleur.De1}-{meilleur.De2}"
            Dim positionMeilleur As String = meilleur.Etat.Cle()
            For Each entree In jeuxParJet
                If entree.Key <> jetMeilleur AndAlso entree.Value.Ecart < meilleur.Ecart AndAlso entree.Value.Jeux IsNot Nothing AndAlso entree.Value.Jeux.Count <> 0 Then
                    Dim premierJeu As JeuCandidat = entree.Value.Jeux(0)
                    If premierJeu.Coups.Count <> 0 AndAlso premierJeu.Etat IsNot Nothing AndAlso
                       Not entree.Value.Jeux.All(Function(jeu) jeu.Etat IsNot Nothing AndAlso jeu.Etat.Cle() = positionMeilleur) Then
                        refusAutreJet = True
                        lignes.Add($"Jet retenu {jetMeilleur} (" &
                                   String.Join(" ", meilleur.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))) &
                                   $", {meilleur.Ecart} écart(s)) contre le jet {entree.Key} (" &
                                   String.Join(" ", premierJeu.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))) &
                                   $", {entree.Value.Ecart} écart(s)) qui explique mieux la photo — décidé par les dés seuls : coup NON inscrit en direct.")
                        Exit For
                    End If
                End If
            Next

            ' The refusal is cancelled when the winner is exactly the non-doubtful read roll, some
            ' departure points were erased by the before-photo correction, and the winner's gap is
            ' at most the number of those points. Example: one erased departure and 1 gap.
            If refusAutreJet AndAlso Not verificationAutreCouleur AndAlso _departsEffacesParCorrection IsNot Nothing AndAlso _departsEffacesParCorrection.Count > 0 AndAlso
               desLus.Count >= 2 AndAlso unsDouteux = 0 AndAlso
               (desDouteux Is Nothing OrElse Not desLus.Take(2).Any(Function(v) desDouteux.Contains(v))) AndAlso
               Math.Max(desLus(0), desLus(1)) = Math.Max(meilleur.De1, meilleur.De2) AndAlso
               Math.Min(desLus(0), desLus(1)) = Math.Min(meilleur.De1, meilleur.De2) Then
                Dim damesAvantJeu As Integer() = etatAvant.Dames(couleurJoueur)
                Dim damesApresJeu As Integer() = meilleur.Etat.Dames(couleurJoueur)
                Dim departsEffaces As List(Of Integer) = _departsEffacesParCorrection.Where(Function(point) damesApresJeu(point) < damesAvantJeu(point)).ToList()
                If departsEffaces.Count > 0 AndAlso meilleur.Ecart <= departsEffaces.Count Then
                    lignes.Add($"DÉS LUS CONTRE UN DÉPART EFFACÉ : le jeu des dés lus {meilleur.De1}-{meilleur.De2} (" &
                               String.Join(" ", meilleur.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))) &
                               $", {meilleur.Ecart} écart(s)) part du point {String.Join(", ", departsEffaces.Select(Function(point) NumeroPourAffichageJoueur(point, couleurJoueur)))}" &
                               ", où la détection voyait le sommet de pile vide et où la photo d'avant le coup l'a remis — coup des dés lus inscrit.")
                    refusAutreJet = False
                End If
            End If

            ' Move wins: distinct positions reachable at 0 gap are collected over all rolls. With
            ' exactly one, the read dice decide: a read die in that roll, or no read die, records
            ' the move; two read dice outside it keep the read roll; a single read die outside it
            ' keeps the refusal. Several positions keep the refusal.
            If refusAutreJet AndAlso meilleurSansEcart IsNot Nothing AndAlso meilleurSansEcart.Etat IsNot Nothing AndAlso meilleurSansEcart.Coups.Count > 0 Then
                Dim positionsSansEcart As New HashSet(Of String)
                For Each entree In jeuxParJet
                    If entree.Value.Ecart = 0 AndAlso entree.Value.Jeux IsNot Nothing Then
                        For Each jeuSansEcart In entree.Value.Jeux
                            If jeuSansEcart.Coups.Count > 0 AndAlso jeuSansEcart.Etat IsNot Nothing Then
                                positionsSansEcart.Add(jeuSansEcart.Etat.Cle())
                            End If
                        Next
                    End If
                Next
                Dim deLuDansJet As Boolean = desLus.Count = 0 OrElse desLus.Take(2).Any(Function(v) v = meilleurSansEcart.De1 OrElse v = meilleurSansEcart.De2)
                Dim unSeulDeLu As Boolean = desLus.Count = 1
                If positionsSansEcart.Count = 1 AndAlso Not deLuDansJet AndAlso unSeulDeLu Then
                    lignes.Add($"UN SEUL DÉ LU HORS DU JET DU DÉPLACEMENT : déplacement sans écart avec {meilleurSansEcart.De1}-{meilleurSansEcart.De2} (" &
                               String.Join(" ", meilleurSansEcart.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))) &
                               $"), seul dé lu {desLus(0)} absent de ce jet : dé mal lu ou coup illégal, rien ne départage — refus maintenu.")
                ElseIf positionsSansEcart.Count = 1 AndAlso Not deLuDansJet Then
                    lignes.Add($"Déplacement sans écart avec {meilleurSansEcart.De1}-{meilleurSansEcart.De2}, mais aucun des dés lus " &
                               $"({String.Join("-", desLus.Take(2))}) n'est dans ce jet : jet des dés retenu comme avant.")
                    refusAutreJet = False
                End If
                If positionsSansEcart.Count = 1 AndAlso deLuDansJet Then
                    lignes.Add("Le DÉPLACEMENT l'emporte : " &
                               String.Join(" ", meilleurSansEcart.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))) &
                               $" ({meilleurSansEcart.De1}-{meilleurSansEcart.De2}) explique la photo sans écart, seule position possible " &
                               "sans écart — coup inscrit (dés lus faux).")
                    meilleur = meilleurSansEcart
                    nonLusMeilleur = nonLusMeilleurSansEcart
                    refusAutreJet = False
                    deplacementLEmporte = True
                ElseIf positionsSansEcart.Count > 1 Then
                    lignes.Add($"{positionsSansEcart.Count} positions différentes s'expliquent sans écart : le déplacement ne " & "tranche pas, refus.")
                End If
            End If
        End If

        '--- Statut du coup ---
        If meilleur Is Nothing Then
            ' Status cascade, first matching branch wins: no candidate, other-roll refusal,
            ' unseen-arrival refusal, wrong player, opponent realignment, refusal above 2 gaps,
            ' resynchronisation, then the normal path. Only the normal path records the winner's
            ' state directly.
            resultat.Statut = "Echec"
            resultat.Message = "Aucun jeu candidat généré."
            resultat.EtatFinal = EtatDepuisDetectionPrudente(etatAvant, detecteClair, detecteFonce, 0, Nothing)
            resultat.DesJoues = desLus
            lignes.Add(resultat.Message)
        ElseIf refusAutreJet Then
            resultat.Statut = "CoupRefuse"
            resultat.EcartVisible = meilleur.Ecart
            resultat.EtatFinal = etatAvant
            resultat.DesJoues = desLus
            resultat.Message = $"Jet {meilleur.De1}-{meilleur.De2} retenu par les dés, mais un autre jet explique mieux la photo — " &
                               "coup REFUSÉ, état inchangé."
            lignes.Add("ANOMALIE : " & resultat.Message)
        ElseIf refusArriveeNonVue Then
            resultat.Statut = "CoupRefuse"
            resultat.EcartVisible = meilleur.Ecart
            resultat.EtatFinal = etatAvant
            resultat.DesJoues = desLus
            resultat.Message = $"Dés lus {jeuDesLusPropre.De1}-{jeuDesLusPropre.De2} contre le jet {meilleur.De1}-{meilleur.De2} : la photo ne " &
                               "départage pas (dame arrivée non vue) — coup REFUSÉ, état inchangé."
            lignes.Add("ANOMALIE : " & resultat.Message)
        ElseIf meilleur.Ecart >= 1 AndAlso Not adversaireFige AndAlso Not verificationAutreCouleur AndAlso
               AutreCouleurExpliqueMieux(zones, referenceEtat, barreReference, sortiesReference, couleurJoueur, desConnus, meilleur.Ecart, lignes) Then
            ' Tested only from 1 gap up, outside the first move and the verification pass;
            ' AutreCouleurExpliqueMieux is evaluated last in the condition, so the other colour is
            ' analysed only when the cheaper tests hold. The state stays unchanged.
            resultat.Statut = "MauvaisJoueur"
            resultat.EcartVisible = meilleur.Ecart
            resultat.EtatFinal = etatAvant
            resultat.DesJoues = desLus
            resultat.Message = $"Ce sont les dames {If(couleurJoueur = 1, "foncées", "claires")} qui ont bougé, alors que c'était " &
                               $"au tour des {If(couleurJoueur = 1, "claires", "foncées")} — coup NON enregistré, état inchangé."
            lignes.Add("ANOMALIE : " & resultat.Message)
        ElseIf meilleur.Ecart > 2 AndAlso Not adversaireFige AndAlso Not verificationAutreCouleur AndAlso Not forcerMeilleurJeu AndAlso
               meilleur.Coups.Count > 0 AndAlso
               TenterRecalageAdversaire(meilleur.Etat, detecteClair, detecteFonce, inconnus, masqueInconnus, couleurJoueur, lignes, etatRecale, recalageAdversaire) Then
            ' Above 2 gaps, a successful TenterRecalageAdversaire gives a realigned state that is
            ' recorded with the player's moves; the score is recomputed on it and the status
            ' follows the same dice rules as the normal path.
            resultat.EtatFinal = etatRecale
            resultat.EcartVisible = EcartVisible(etatRecale, detecteClair, detecteFonce, couleurJoueur, Nothing, inconnus, masqueInconnus, False)
            resultat.Coups = meilleur.Coups
            resultat.DesJoues = New List(Of Integer) From {meilleur.De1, meilleur.De2}
            resultat.Statut = If(desLus.Count >= 2 AndAlso nonLusMeilleur = 0,
                                 If(resultat.EcartVisible = 0, "Conforme", "ConformeAvecEcarts"),
                                 If(desLus.Count = 0, "ReconstruitSansDes", "ReconstruitAvecDes"))
            lignes.Add("Coup du joueur au trait sans écart sur ses dames ; écarts uniquement sur les dames adverses : " &
                       $"état de l'adversaire recalé sur la photo ({recalageAdversaire}).")
            For Each coupJoue In meilleur.Coups
                lignes.Add(FormaterCoupApplicatif(coupJoue, couleurJoueur))
            Next
            PreparerCorrectionNotation(meilleur.Etat, etatRecale, couleurJoueur)
        ElseIf meilleur.Ecart > 2 AndAlso Not adversaireFige AndAlso refuserCoupIncoherent AndAlso Not forcerMeilleurJeu Then
            ' With refusal allowed and more than 2 gaps, the state stays unchanged; EcartVisible
            ' runs again only to fill detailsEcarts for the log.
            resultat.Statut = "CoupRefuse"
            resultat.EcartVisible = meilleur.Ecart
            resultat.EtatFinal = etatAvant
            resultat.DesJoues = desLus
            resultat.Message = $"Aucun coup légal n'explique la photo (meilleur : {meilleur.Ecart} écart(s) avec " &
                               $"{meilleur.De1}-{meilleur.De2}) — coup REFUSÉ, état inchangé : les dames doivent être remises " &
                               "en place et le coup rejoué."
            lignes.Add("ANOMALIE : " & resultat.Message)
            Dim detailsEcarts As New List(Of String)
            EcartVisible(meilleur.Etat, detecteClair, detecteFonce, couleurJoueur, detailsEcarts, inconnus, masqueInconnus, False)
            For Each detail In detailsEcarts
                lignes.Add("ANOMALIE : " & detail)
            Next
        ElseIf meilleur.Ecart > 2 AndAlso Not adversaireFige AndAlso Not forcerMeilleurJeu Then
            ' Without refusal permission, the state is resynchronised on the photo by
            ' EtatDepuisDetectionPrudente, whose notes are logged; no moves are recorded.
            resultat.Statut = "Echec"
            resultat.EcartVisible = meilleur.Ecart
            resultat.Message = "Aucun jeu n'explique la photo à 2 écart(s) près " &
                               $"(meilleur : {meilleur.Ecart} écart(s) avec {meilleur.De1}-{meilleur.De2}) — " &
                               "état resynchronisé sur la photo (piles de plus de 5, barre et sorties conservées)."
            Dim notesResynchro As New List(Of String)
            resultat.EtatFinal = EtatDepuisDetectionPrudente(etatAvant, detecteClair, detecteFonce, couleurJoueur, notesResynchro)
            resultat.DesJoues = desLus
            lignes.Add(resultat.Message)
            lignes.AddRange(notesResynchro)
            Dim detailsResynchro As New List(Of String)
            EcartVisible(meilleur.Etat, detecteClair, detecteFonce, couleurJoueur, detailsResynchro, inconnus, masqueInconnus, False)
            For Each detail In detailsResynchro
                lignes.Add("ANOMALIE : " & detail)
            Next
        Else
            ' Normal path: the winner's state, moves and roll are set first, so the sub-branches
            ' below only overwrite what changes when they turn the turn into a refusal or a block.
            resultat.EcartVisible = meilleur.Ecart
            resultat.EtatFinal = meilleur.Etat
            resultat.Coups = meilleur.Coups
            resultat.DesJoues = New List(Of Integer) From {meilleur.De1, meilleur.De2}

            ' Un dé seul permet-il un coup depuis la position d'avant le coup ?
            Dim dePermetUnCoup As Func(Of Integer, Boolean) =
                Function(valeur)
                    ' dePermetUnCoup enumerates single-die plays from the before-state and reports
                    ' whether any has a move; each call runs a full enumeration.
                    Dim jeuxDe As New Dictionary(Of String, JeuCandidat)
                    EnumererJeux(etatAvant, couleurJoueur, New List(Of Integer) From {valeur},
                                 New List(Of CoupApplicatif), jeuxDe, New HashSet(Of String))
                    Return jeuxDe.Values.Any(Function(jeu) jeu.Coups.Count > 0)
                End Function

            ' Blocked player: empty winner, two read dice both explained, and neither face of the
            ' roll allows a move alone. Failing that, if the first two read dice themselves allow
            ' no move, the block is declared and the read dice replace the roll on meilleur.
            Dim desMeilleur As Integer() = {meilleur.De1, meilleur.De2}
            Dim joueurBloque As Boolean = meilleur.Coups.Count = 0 AndAlso desLus.Count >= 2 AndAlso nonLusMeilleur = 0 AndAlso
                Not desMeilleur.Any(dePermetUnCoup)
            If Not joueurBloque AndAlso meilleur.Coups.Count = 0 AndAlso desLus.Count >= 2 Then
                If desLus.Take(2).All(Function(d) d >= 1 AndAlso d <= 6) AndAlso Not desLus.Take(2).Any(dePermetUnCoup) Then
                    joueurBloque = True
                    meilleur.De1 = desLus(0)
                    meilleur.De2 = desLus(1)
                End If
            End If

            ' Dé du blocage lu de façon douteuse
            Dim deDouteuxBloque As Integer = 0
            ' The first die of the block that is doubtful, has a known alternative, or is a 1
            ' while ones are doubtful is remembered, making the block depend on the reading.
            If joueurBloque Then
                For Each valeurDe In New Integer() {meilleur.De1, meilleur.De2}
                    Dim estDouteux As Boolean = (desDouteux IsNot Nothing AndAlso desDouteux.Contains(valeurDe)) OrElse
                        (alternativesDes IsNot Nothing AndAlso alternativesDes.Any(Function(alt) alt.De1 = valeurDe)) OrElse
                        (unsDouteux > 0 AndAlso valeurDe = 1)
                    If estDouteux Then
                        deDouteuxBloque = valeurDe
                        Exit For
                    End If
                Next
            End If
            ' The doubt is dropped when no face from 1 to 6 allows a move (up to six more
            ' enumerations), or when the gap is at most 2, so Cannot Move is written with the read
            ' dice.
            If joueurBloque AndAlso deDouteuxBloque > 0 AndAlso Enumerable.Range(1, 6).All(Function(v) Not dePermetUnCoup(v)) Then
                lignes.Add($"Dé {deDouteuxBloque} lu de façon douteuse, mais aucun dé de 1 à 6 ne permet de coup : " & "le blocage ne dépend pas de la lecture.")
                deDouteuxBloque = 0
            End If
            If joueurBloque AndAlso deDouteuxBloque > 0 AndAlso meilleur.Ecart <= 2 Then
                lignes.Add($"Dé {deDouteuxBloque} lu de façon douteuse, mais aucune dame n'a bougé ({meilleur.Ecart} écart(s)) : " &
                           "Cannot Move inscrit avec les dés lus (le jet peut être faux, la position est juste).")
                deDouteuxBloque = 0
            End If

            '--- Dames sorties de la barre sans coup légal ---
            Dim desLusJouables As Boolean = meilleurDesLus IsNot Nothing AndAlso meilleurDesLus.Coups IsNot Nothing AndAlso meilleurDesLus.Coups.Count > 0
            ' Bar exit check for an empty winner under refusal rules; the numeric argument is 1
            ' when the read-dice play has moves and 2 otherwise. Any note the helper writes is
            ' logged, even when it returns False.
            Dim noteBarre As String = ""
            Dim sortieBarre As Boolean = refuserCoupIncoherent AndAlso Not adversaireFige AndAlso Not verificationAutreCouleur AndAlso
                meilleur.Coups.Count = 0 AndAlso
                DamesSortiesDeLaBarre(zones, etatAvant, couleurJoueur, mesuresDamesPhotoAvant, If(desLusJouables, 1, 2), noteBarre)
            If noteBarre <> "" Then lignes.Add(noteBarre)
            Dim pointsEntree As List(Of Integer) = Nothing
            Dim noteEntree As String = ""
            ' EntreeDuMauvaisCote runs only after a bar exit; when it returns True, pointsEntree
            ' must be filled because its Count is read in the message.
            Dim entreeMauvaisCote As Boolean = sortieBarre AndAlso
                EntreeDuMauvaisCote(zones, etatAvant, couleurJoueur, desLus, mesuresDamesPhotoAvant, If(desLusJouables, 1, 2), pointsEntree, noteEntree)
            If noteEntree <> "" Then lignes.Add(noteEntree)

            ' The wrong-side entry refusal takes precedence over the plain bar refusal; both leave
            ' the state unchanged with no moves, and the message quotes the read-dice play as a
            ' legal example when one exists.
            If entreeMauvaisCote Then
                resultat.Statut = "CoupRefuse"
                resultat.EtatFinal = etatAvant
                resultat.DesJoues = desLus
                resultat.Coups = New List(Of CoupApplicatif)
                Dim jetLu As String = If(desLus.Count >= 2, $"{Math.Max(desLus(0), desLus(1))}-{Math.Min(desLus(0), desLus(1))}", "")
                Dim exempleLegal As String = ""
                If meilleurDesLus IsNot Nothing AndAlso meilleurDesLus.Coups IsNot Nothing AndAlso meilleurDesLus.Coups.Count > 0 Then
                    exempleLegal = String.Join(" ", meilleurDesLus.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur)))
                End If
                Dim textePointsEntree As String = Me.TextePointsEntree(etatAvant, couleurJoueur, desLus)
                resultat.Message = $"{NomJoueurCouleur(JoueurDepuisCouleurInterne(couleurJoueur))} a fait entrer " &
                                   $"{If(pointsEntree.Count > 1, "ses dames", "sa dame")} du mauvais côté, sur ses propres points " &
                                   $"{String.Join(" et ", pointsEntree)} : depuis la barre, une dame entre dans le jan de l'adversaire, " &
                                   "au point 25 moins le dé" &
                                   If(textePointsEntree <> "", $" ({textePointsEntree})", "") &
                                   ". " &
                                   If(exempleLegal <> "",
                                      $"Coup légal{If(jetLu <> "", " avec " & jetLu, "")} : {exempleLegal}. ",
                                      If(jetLu <> "", $"Aucune entrée possible avec {jetLu} (Cannot Move). ", "")) &
                                   "Coup REFUSÉ, état inchangé : remettez les dames sur la barre, jouez l'entrée, puis rappuyez sur la pendule."
                lignes.Add("ANOMALIE : " & resultat.Message)
            ElseIf sortieBarre Then
                Dim damesBarre As Integer = etatAvant.Barre(couleurJoueur)
                resultat.Statut = "CoupRefuse"
                resultat.EtatFinal = etatAvant
                resultat.DesJoues = desLus
                resultat.Coups = New List(Of CoupApplicatif)
                resultat.Message = $"Dame(s) sortie(s) de la barre ({damesBarre} attendue(s) sur la barre), mais aucun coup légal " &
                                   If(desLus.Count >= 2, $"des dés lus {desLus(0)}-{desLus(1)} ", "") &
                                   "ne mène à ce plateau — coup REFUSÉ, état inchangé : remettez les dames sur la barre, vérifiez les dés (une dame entre dans le jan de l'adversaire), rejouez, puis rappuyez sur la pendule."
                lignes.Add("ANOMALIE : " & resultat.Message)
            ElseIf joueurBloque AndAlso deDouteuxBloque > 0 AndAlso Not forcerMeilleurJeu Then
                resultat.Statut = "CoupRefuse"
                resultat.EtatFinal = etatAvant
                resultat.DesJoues = desLus
                resultat.Coups = New List(Of CoupApplicatif)
                resultat.Message = $"Joueur bloqué avec {meilleur.De1}-{meilleur.De2}, mais le dé {deDouteuxBloque} est lu de façon " &
                                   "douteuse et aucun déplacement ne peut confirmer les dés — coup REFUSÉ : écartez les deux dés l'un de l'autre, puis rappuyez sur la pendule."
                lignes.Add("ANOMALIE : " & resultat.Message)
            ElseIf joueurBloque Then
                resultat.Statut = "Bloque"
                resultat.DesJoues = New List(Of Integer) From {meilleur.De1, meilleur.De2}
                lignes.Add($"Aucun coup possible avec {meilleur.De1}-{meilleur.De2}" &
                           If(etatAvant.Barre(couleurJoueur) > 0, " (dame à la barre, points d'entrée fermés)", "") &
                           " — Cannot Move.")
            ElseIf meilleur.Coups.Count = 0 AndAlso refuserCoupIncoherent AndAlso Not adversaireFige AndAlso Not forcerMeilleurJeu AndAlso
                   Not verificationAutreCouleur AndAlso meilleur.Ecart <= 1 AndAlso desLus.Count >= 2 AndAlso
                   JetBloqueParUnDe(etatAvant, couleurJoueur, desLus, alternativesDes, jetBloque) AndAlso
                   (Not coupCachePossible OrElse Not NoterCoupCachePossible(lignes, meilleurNonVide, meilleur.Ecart, couleurJoueur)) Then
                ' Block by one misread die: under refusal rules, an empty winner within 1 gap and
                ' JetBloqueParUnDe finding a blocked roll with one die re-read. If a hidden move
                ' is possible, NoterCoupCachePossible is called and a True return skips this
                ' branch.
                resultat.Statut = "Bloque"
                resultat.EtatFinal = etatAvant
                resultat.Coups = New List(Of CoupApplicatif)
                resultat.DesJoues = New List(Of Integer) From {jetBloque.Item1, jetBloque.Item2}
                meilleur.De1 = jetBloque.Item1
                meilleur.De2 = jetBloque.Item2
                lignes.Add($"Aucune dame n'a bougé ({meilleur.Ecart} écart(s)) alors que les dés lus {desLus(0)}-{desLus(1)} permettaient " &
                           $"un coup ; avec {jetBloque.Item1}-{jetBloque.Item2} (un seul dé relu), le joueur est bloqué — " &
                           "Cannot Move inscrit (dé mal lu).")
            ElseIf meilleur.Coups.Count = 0 AndAlso refuserCoupIncoherent AndAlso Not adversaireFige AndAlso Not forcerMeilleurJeu AndAlso
                   Not verificationAutreCouleur AndAlso
                   CannotMoveIllegalCertain(meilleur, meilleurDesLus, meilleurSansEcart, desLus, desDouteux, If(alternativesDes Is Nothing, 0, alternativesDes.Count), unsDouteux) Then
                ' Illegal Cannot Move: when CannotMoveIllegalCertain accepts, the turn is recorded
                ' as blocked with the read dice high-low, flagged illegal, and the read-dice play
                ' quoted as the legal example.
                Dim deFortLu As Integer = Math.Max(desLus(0), desLus(1))
                Dim deFaibleLu As Integer = Math.Min(desLus(0), desLus(1))
                resultat.Statut = "Bloque"
                resultat.EtatFinal = etatAvant
                resultat.Coups = New List(Of CoupApplicatif)
                resultat.DesJoues = New List(Of Integer) From {deFortLu, deFaibleLu}
                meilleur.De1 = deFortLu
                meilleur.De2 = deFaibleLu
                resultat.CoupIllegal = True
                resultat.CannotMoveIllegal = True
                resultat.ExempleCoupLegal = String.Join(" ", meilleurDesLus.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur)))
                ' Jets sans coup légal, proposés à la confirmation en fin de match
                Dim jetsBloquesProposes As New List(Of (Integer, Integer))
                ' Blocked roll keys are parsed back, normalised high-low, de-duplicated and sorted
                ' from highest; JetsAConfirmer starts with the read dice, then each blocked roll,
                ' all on the unchanged state. Example: blocked {"6-6", "6-5"} gives read roll,
                ' 6-6, 6-5.
                For Each jetTexte In jetsBloques
                    Dim parties As String() = jetTexte.Split("-"c)
                    Dim valeur1 As Integer
                    Dim valeur2 As Integer
                    If parties.Length = 2 AndAlso Integer.TryParse(parties(0), valeur1) AndAlso Integer.TryParse(parties(1), valeur2) Then
                        Dim jetPropose As (Integer, Integer) = (Math.Max(valeur1, valeur2), Math.Min(valeur1, valeur2))
                        If Not jetsBloquesProposes.Contains(jetPropose) Then jetsBloquesProposes.Add(jetPropose)
                    End If
                Next
                jetsBloquesProposes = jetsBloquesProposes.OrderByDescending(Function(j) j.Item1).ThenByDescending(Function(j) j.Item2).ToList()
                If jetsBloquesProposes.Count > 0 Then
                    resultat.JetsAConfirmer = New List(Of JeuCandidat) From {
                        New JeuCandidat With {.Etat = etatAvant, .De1 = deFortLu, .De2 = deFaibleLu, .Ecart = 0}}
                    For Each jetPropose In jetsBloquesProposes
                        resultat.JetsAConfirmer.Add(New JeuCandidat With {.Etat = etatAvant, .De1 = jetPropose.Item1, .De2 = jetPropose.Item2, .Ecart = 0})
                    Next
                End If
                lignes.Add($"CANNOT MOVE ILLÉGAL : aucune dame n'a bougé alors que les dés lus {deFortLu}-{deFaibleLu} permettaient un coup " &
                           $"(ex. {resultat.ExempleCoupLegal}) — inscrit « {deFortLu}{deFaibleLu}: Cannot Move », coup illégal" &
                           If(jetsBloquesProposes.Count <= 0,
                              " ; aucun jet bloqué : le .mat gardera ce coup illégal.",
                              " ; jets bloqués proposés en fin de match : " &
                              String.Join(", ", jetsBloquesProposes.Select(Function(j) j.Item1.ToString() & j.Item2.ToString())) & "."))
            ElseIf meilleur.Coups.Count = 0 AndAlso refuserCoupIncoherent AndAlso Not adversaireFige AndAlso Not forcerMeilleurJeu Then
                ' Remaining empty-winner refusal: when the read dice are not doubtful,
                ' DiffereEnCours is False and a zero-gap play exists, DecrireDeplacementAutresJets
                ' may describe the move as played with other dice; that text is stored in the form
                ' fields for display.
                resultat.Statut = "CoupRefuse"
                resultat.EtatFinal = etatAvant
                resultat.DesJoues = desLus
                Dim detailRefus As String = ""
                Dim detailRefusAffiche As String = ""
                If Not verificationAutreCouleur AndAlso desLus.Count >= 2 AndAlso Not DiffereEnCours() AndAlso meilleurSansEcart IsNot Nothing AndAlso
                   (desDouteux Is Nothing OrElse desDouteux.Count = 0) AndAlso unsDouteux <= 0 Then
                    DecrireDeplacementAutresJets(etatAvant, couleurJoueur, desLus, meilleurSansEcart, detailRefus, detailRefusAffiche)
                End If
                If detailRefus <> "" Then
                    _detailRefusDesJoues = detailRefus
                    _detailRefusDesJouesAffiche = detailRefusAffiche
                    resultat.Message = "Dés joués différents des dés tirés : " & _detailRefusDesJoues & " — coup REFUSÉ, état inchangé : les dames doivent être remises en place et le coup rejoué."
                Else
                    resultat.Message = "Aucun déplacement vu sur la photo alors qu'un coup légal existait — coup REFUSÉ, état inchangé."
                End If
                ' The dice-separating instruction is appended only when no played-dice detail was
                ' found and the reading was doubtful, had alternatives or lacked two dice.
                If detailRefus = "" AndAlso
                   ((desDouteux IsNot Nothing AndAlso desDouteux.Count > 0) OrElse
                    (alternativesDes IsNot Nothing AndAlso alternativesDes.Count > 0) OrElse
                    unsDouteux > 0 OrElse desLus.Count < 2) Then
                    resultat.Message &= ConsigneDesDouteuxMoteur
                End If
                lignes.Add("ANOMALIE : " & resultat.Message)
            ElseIf meilleur.Coups.Count = 0 Then
                ' Accepted empty turn without refusal permission; with two read dice the log still
                ' notes an anomaly.
                resultat.Statut = "AucunCoup"
                resultat.DesJoues = desLus
                lignes.Add("Aucun déplacement : la photo correspond à l'état précédent.")
                If desLus.Count >= 2 Then
                    lignes.Add("ANOMALIE : aucun déplacement détecté alors qu'un coup légal existait avec les dés lus.")
                End If
            ElseIf desLus.Count >= 2 AndAlso nonLusMeilleur = 0 Then
                ' Accepted move: Conforme when the roll explains both read dice with 0 gap,
                ' ConformeAvecEcarts when gaps remain, otherwise the roll is reconstructed with or
                ' without read dice.
                resultat.Statut = If(meilleur.Ecart = 0, "Conforme", "ConformeAvecEcarts")
                lignes.Add($"Déplacement conforme aux dés lus ({desJouesTexte})" &
                           If(meilleur.Ecart = 0, ".", $", avec {meilleur.Ecart} écart(s) de détection tolérés."))
            ElseIf desLus.Count = 0 Then
                resultat.Statut = "ReconstruitSansDes"
                lignes.Add($"Aucun dé détecté — dés reconstruits à partir du déplacement : {meilleur.De1}-{meilleur.De2}.")
            Else
                resultat.Statut = "ReconstruitAvecDes"
                Dim precisionDesLus As String = If(ecartMinDesLus >= 0, $" (meilleur jeu avec les dés lus : {ecartMinDesLus} écart(s))", "")
                lignes.Add($"Le déplacement ne correspond pas aux dés lus ({desJouesTexte}){precisionDesLus} — " &
                           $"dés reconstruits : {meilleur.De1}-{meilleur.De2}.")
            End If

            '--- Coup illégal inscrit avec les dés lus ---
            If desLusCoupIllegal IsNot Nothing AndAlso meilleur.Coups.Count > 0 AndAlso
               (resultat.Statut = "ReconstruitAvecDes" OrElse resultat.Statut = "ConformeAvecEcarts" OrElse resultat.Statut = "Conforme") Then
                ' Illegal move inscription: when the illegal-move rule fired and the status is an
                ' accepted one, the read dice are recorded instead of the move's roll; if they
                ' differ from it, both versions are offered for confirmation, read dice first.
                resultat.DesJoues = New List(Of Integer)(desLusCoupIllegal)
                resultat.CoupIllegal = True
                lignes.Add($"Coup illégal : inscrit avec les dés lus {desLusCoupIllegal(0)}-{desLusCoupIllegal(1)} " &
                           $"(déplacement de {meilleur.De1}-{meilleur.De2}).")
                If resultat.JetsAConfirmer Is Nothing AndAlso meilleur.Etat IsNot Nothing AndAlso
                   (desLusCoupIllegal(0) <> Math.Max(meilleur.De1, meilleur.De2) OrElse desLusCoupIllegal(1) <> Math.Min(meilleur.De1, meilleur.De2)) Then
                    Dim jeuDesLusIllegal As New JeuCandidat With {.Etat = meilleur.Etat, .Coups = meilleur.Coups, .Ecart = meilleur.Ecart,
                                                                 .De1 = desLusCoupIllegal(0), .De2 = desLusCoupIllegal(1)}
                    resultat.JetsAConfirmer = New List(Of JeuCandidat) From {jeuDesLusIllegal, meilleur}
                    lignes.Add($"POSITION SÛRE, DÉ À CONFIRMER : coup illégal {desLusCoupIllegal(0)}-{desLusCoupIllegal(1)} ou dé mal lu " &
                               $"({meilleur.De1}-{meilleur.De2}) — jet à confirmer sur la photo en fin de match.")
                End If
            End If

            '--- Jets indécidables sans deux dés lus ---
            If refuserCoupIncoherent AndAlso Not forcerMeilleurJeu AndAlso Not adversaireFige AndAlso Not verificationAutreCouleur AndAlso
               (resultat.Statut = "ReconstruitAvecDes" OrElse resultat.Statut = "ReconstruitSansDes") AndAlso
               desLus.Count < 2 AndAlso meilleur.Coups.Count > 0 Then
                ' Undecidable roll without two read dice: other rolls at the same best gap,
                ' leaving no more doubtful ones uncovered and with no more unconfirmed arrivals,
                ' count as equivalent. A non-Nothing list from JeuxMemePositionParJet keeps the
                ' move with rolls to confirm; Nothing turns the turn into a refusal.
                Dim jetMeilleurTexte As String = $"{meilleur.De1}-{meilleur.De2}"
                Dim unsNonCouvertsMeilleur As Integer = UnsDouteuxNonCouverts(unsDouteux, desLus, meilleur.De1, meilleur.De2)
                Dim arriveesNonConfirmeesMeilleur As Integer = ArriveesNonConfirmees(etatAvant, meilleur.Etat, couleurJoueur, detecteClair, detecteFonce, mesuresDamesPhotoAvant, arriveesVuesParDecor, slotsMasquesParDes, Nothing)
                Dim jetsEquivalentsMeilleur As List(Of String) = meilleurEcartParJet.Where(
                    Function(kv) kv.Key <> jetMeilleurTexte AndAlso kv.Value.Ecart = meilleur.Ecart AndAlso
                                 kv.Value.UnsNonCouverts <= unsNonCouvertsMeilleur AndAlso kv.Value.ArriveesNonConfirmees <= arriveesNonConfirmeesMeilleur).
                    Select(Function(kv) kv.Key).ToList()
                ' Rolls tying on gap but with more unconfirmed arrivals are only named as
                ' discarded; they never join the equivalent list.
                Dim jetsArriveesNonConfirmees As List(Of String) = meilleurEcartParJet.Where(
                    Function(kv) kv.Key <> jetMeilleurTexte AndAlso kv.Value.Ecart = meilleur.Ecart AndAlso
                                 kv.Value.ArriveesNonConfirmees > arriveesNonConfirmeesMeilleur).
                    Select(Function(kv) kv.Key).ToList()
                If jetsArriveesNonConfirmees.Count > 0 Then
                    lignes.Add($"Jet indécidable : {String.Join(", ", jetsArriveesNonConfirmees)} écarté(s) — arrivée(s) ni vue(s) ni " &
                               $"confirmée(s) (sous les dés ou au-delà des 5 slots visibles), alors que les arrivées de {jetMeilleurTexte} sont vues " &
                               "ou confirmées par la photo d'avant le coup ou le décor.")
                End If
                If unsDouteux > 0 Then
                    Dim jetsSansUnDouteux As List(Of String) = meilleurEcartParJet.Where(
                        Function(kv) kv.Key <> jetMeilleurTexte AndAlso kv.Value.Ecart = meilleur.Ecart AndAlso
                                     kv.Value.ArriveesNonConfirmees <= arriveesNonConfirmeesMeilleur AndAlso kv.Value.UnsNonCouverts > unsNonCouvertsMeilleur).
                        Select(Function(kv) kv.Key).ToList()
                    If jetsSansUnDouteux.Count > 0 Then
                        lignes.Add($"Jet indécidable : {String.Join(", ", jetsSansUnDouteux)} écarté(s) — ne couvre(nt) pas le « 1 » douteux, " &
                                   $"que {jetMeilleurTexte} couvre.")
                    End If
                End If
                If jetsEquivalentsMeilleur.Count > 0 Then
                    Dim listeJets As String = String.Join(", ", New String() {jetMeilleurTexte}.Concat(jetsEquivalentsMeilleur))
                    Dim jeuxMemePosition As List(Of JeuCandidat) = JeuxMemePositionParJet(meilleur, jetsEquivalentsMeilleur, jeuxParJet)
                    If jeuxMemePosition IsNot Nothing Then
                        resultat.JetsAConfirmer = jeuxMemePosition
                        lignes.Add($"POSITION SÛRE, DÉ À CONFIRMER : dés lus {If(desLus.Count = 0, "aucun", String.Join("-", desLus))}, " &
                                   $"les jets {listeJets} mènent tous à la même position — coup inscrit avec {meilleur.De1}-{meilleur.De2}, " &
                                   "jet à confirmer sur la photo en fin de match.")
                    Else
                        resultat.Statut = "CoupRefuse"
                        resultat.EtatFinal = etatAvant
                        resultat.DesJoues = desLus
                        resultat.Coups = New List(Of CoupApplicatif)
                        resultat.Message = $"Dés illisibles : dés lus {If(desLus.Count = 0, "aucun", String.Join("-", desLus))}, et plusieurs jets " &
                                           $"expliquent le déplacement aussi bien ({listeJets}) — coup REFUSÉ, état inchangé : déplacez un peu " &
                                           "les dés, sans toucher aux dames, puis rappuyez sur la pendule."
                        lignes.Add("ANOMALIE : " & resultat.Message)
                    End If
                End If
            End If

            '--- Dés lus remplacés, mais d'autres jets mènent à la même position ---
            If refuserCoupIncoherent AndAlso Not forcerMeilleurJeu AndAlso Not adversaireFige AndAlso Not verificationAutreCouleur AndAlso
               resultat.JetsAConfirmer Is Nothing AndAlso resultat.Statut = "ReconstruitAvecDes" AndAlso desLus.Count >= 2 AndAlso
               meilleur.Coups.Count > 0 AndAlso meilleur.Etat IsNot Nothing Then
                ' Read dice replaced, same position: other rolls at the winner's gap whose
                ' lowest-gap plays include the winner's position key lead to confirmation rather
                ' than a silent replacement.
                Dim jetReconstruit As String = $"{meilleur.De1}-{meilleur.De2}"
                Dim positionReconstruite As String = meilleur.Etat.Cle()
                Dim jetsMemePosition As List(Of String) = jeuxParJet.Where(
                    Function(kv) kv.Key <> jetReconstruit AndAlso kv.Value.Ecart = meilleur.Ecart AndAlso kv.Value.Jeux IsNot Nothing AndAlso
                                 kv.Value.Jeux.Any(Function(jeu) jeu.Etat IsNot Nothing AndAlso jeu.Etat.Cle() = positionReconstruite)).
                    Select(Function(kv) kv.Key).ToList()
                If jetsMemePosition.Count > 0 Then
                    Dim jeuxMemePositionJet As List(Of JeuCandidat) = JeuxMemePositionParJet(meilleur, jetsMemePosition, jeuxParJet)
                    If jeuxMemePositionJet IsNot Nothing Then
                        resultat.JetsAConfirmer = jeuxMemePositionJet
                        lignes.Add($"POSITION SÛRE, DÉ À CONFIRMER : dés lus {String.Join("-", desLus.Take(2))} remplacés par {jetReconstruit}, " &
                                   $"mais les jets {String.Join(", ", New String() {jetReconstruit}.Concat(jetsMemePosition))} mènent tous à la " &
                                   "même position — coup inscrit, jet à confirmer sur la photo en fin de match.")
                    End If
                End If
            End If

            '--- Dé mal lu ou coup illégal : jet à confirmer ---
            Dim jetRemplaceAConfirmer As Boolean = resultat.Statut = "ReconstruitAvecDes" AndAlso desLus.Count >= 2 AndAlso Not forcerMeilleurJeu AndAlso
                Not adversaireFige AndAlso Not verificationAutreCouleur AndAlso Not UnLuPourUnAutre(meilleur.De1, meilleur.De2, desLus(0), desLus(1))
            ' Roll still to confirm: when the move won over the read dice, or a reconstructed roll
            ' replaced two read dice without UnLuPourUnAutre excusing it, the same position is
            ' offered under both rolls and flagged as a possible illegal move. Applies only when
            ' no confirmation list exists yet and the rolls really differ.
            If deplacementLEmporte OrElse jetRemplaceAConfirmer Then
                If resultat.JetsAConfirmer Is Nothing AndAlso desLus.Count >= 2 AndAlso meilleur.Etat IsNot Nothing AndAlso meilleur.Coups.Count > 0 Then
                    Dim deFort As Integer = Math.Max(desLus(0), desLus(1))
                    Dim deFaible As Integer = Math.Min(desLus(0), desLus(1))
                    If deFort <> Math.Max(meilleur.De1, meilleur.De2) OrElse deFaible <> Math.Min(meilleur.De1, meilleur.De2) Then
                        If jetRemplaceAConfirmer AndAlso Not deplacementLEmporte Then
                            lignes.Add($"JET REMPLACÉ : TOUJOURS À CONFIRMER : dés lus {deFort}-{deFaible} remplacés par {meilleur.De1}-{meilleur.De2} " &
                                       "vers une autre position (ReconstruitAvecDes).")
                        End If
                        Dim jeuAvecDesLus As New JeuCandidat With {.Etat = meilleur.Etat, .Coups = meilleur.Coups, .Ecart = meilleur.Ecart,
                                                                  .De1 = deFort, .De2 = deFaible}
                        resultat.JetsAConfirmer = New List(Of JeuCandidat) From {meilleur, jeuAvecDesLus}
                        resultat.CoupIllegalPossible = True
                        resultat.DesLusCoupIllegalPossible = $"{deFort}-{deFaible}"
                        lignes.Add($"POSITION SÛRE, DÉ À CONFIRMER : dé mal lu ({meilleur.De1}-{meilleur.De2}, inscrit) ou coup illégal joué " &
                                   $"avec les dés lus ({deFort}-{deFaible}) — jet à confirmer sur la photo en fin de match.")
                    End If
                End If
            End If

            ' The winner's moves are logged even when a sub-branch above refused the turn.
            For Each coupJoue In meilleur.Coups
                lignes.Add(FormaterCoupApplicatif(coupJoue, couleurJoueur))
            Next

            ' On the first move a play beyond 2 gaps is still kept, with an anomaly noted.
            If adversaireFige AndAlso meilleur.Ecart > 2 Then
                lignes.Add($"ANOMALIE : {meilleur.Ecart} écarts de détection, au-delà de la tolérance (2) ; " &
                           "premier coup : le meilleur jeu légal depuis la position de départ est retenu quand même.")
            End If

            ' Arrivals the photo does not show are flagged for checking, one line per point.
            If meilleur.Coups.Count > 0 Then
                Dim arriveesNonVues As New List(Of Integer)
                ArriveesInvisibles(etatAvant, meilleur.Etat, couleurJoueur, detecteClair, detecteFonce, inconnus, arriveesNonVues, arriveesVuesParDecor)
                For Each arrivee As Integer In arriveesNonVues
                    lignes.Add($"ANOMALIE : ARRIVÉE NON VUE — point {NumeroPourAffichageJoueur(arrivee, couleurJoueur)} : le jeu retenu y " &
                               "pose une dame sur une flèche où le joueur n'avait rien, la photo n'y montre aucune dame (à vérifier).")
                Next
            End If

            ' Tolerated gaps are itemised by running EcartVisible again with a details list.
            If meilleur.Ecart > 0 Then
                Dim detailsToleres As New List(Of String)
                EcartVisible(meilleur.Etat, detecteClair, detecteFonce, couleurJoueur, detailsToleres, inconnus, masqueInconnus, False)
                For Each detail In detailsToleres
                    lignes.Add("ANOMALIE : " & detail & " (défaut de détection probable, écart toléré)")
                Next
            End If

            ' If the unchanged before-state scores no worse than the winner, the moves may be
            ' invisible on stacks of five or more; the full play is still kept.
            If meilleur.Coups.Count > 0 AndAlso EcartVisible(etatAvant, detecteClair, detecteFonce, couleurJoueur, Nothing, inconnus, masqueInconnus, False) <= meilleur.Ecart Then
                lignes.Add("AMBIGUÏTÉ : la photo s'explique aussi bien SANS aucun déplacement (coups entièrement invisibles, entre flèches à 5 dames ou plus) — le jeu complet est retenu.")
            End If

            ' positionsMeilleures comes from the main ranking, so it can describe a winner that a
            ' later rule replaced.
            If positionsMeilleures.Count > 1 Then
                lignes.Add($"AMBIGUÏTÉ : {positionsMeilleures.Count} positions finales expliquent la photo aussi bien " &
                           "(déplacements invisibles sur des flèches à 5 dames ou plus) — la première trouvée est retenue.")
            End If

            ' The equivalent-roll note appears only for reconstructed statuses and when the winner
            ' is among the tied rolls; since the pip sum is the last key element, the winner is
            ' the smallest of them.
            If jetsEquivalents.Count > 1 Then
                If resultat.Statut = "ReconstruitAvecDes" OrElse resultat.Statut = "ReconstruitSansDes" Then
                    If meilleur.Coups.Count > 0 AndAlso jetsEquivalents.Contains($"{meilleur.De1}-{meilleur.De2}") Then
                        lignes.Add($"AMBIGUÏTÉ : les jets {String.Join(", ", jetsEquivalents)} expliquent la photo aussi bien " &
                                   $"(dé non lu, sortie avec un dé plus fort que nécessaire) — {meilleur.De1}-{meilleur.De2} retenu " &
                                   "(le plus petit), à vérifier dans la notation.")
                    End If
                End If
            End If
        End If

        ' Snapshot of the recorded state before live-board recalibration;
        ' PreparerCorrectionNotation and MemoriserCoupAnalyse receive it as the inscribed state.
        Dim etatInscrit As EtatJeu = If(resultat.EtatFinal Is Nothing, Nothing, resultat.EtatFinal.Cloner())

        '--- Recalage de l'état final sur le plateau live ---
        If Not verificationAutreCouleur AndAlso Not _bancEssaiActif AndAlso resultat.EtatFinal IsNot Nothing AndAlso StatutsCoupEnregistre.Contains(resultat.Statut) Then
            ' Recalibration runs only in the main pass, outside the test bench, for statuses in
            ' StatutsCoupEnregistre. The final state is cloned first so etatInscrit and etatAvant,
            ' which EtatFinal may be, are not altered. The live gap table is replaced even on the
            ' first move, where recalibration itself is skipped.
            resultat.EtatFinal = resultat.EtatFinal.Cloner()
            Dim ecartsPresents As Integer(,) = CalculerEcartsPlateauLive(resultat.EtatFinal, detecteClair, detecteFonce, inconnus)
            If Not adversaireFige Then
                resultat.Recalage = RecalerSurPlateauLive(resultat.EtatFinal, ecartsPresents,
                                                          _ecartsPlateauLive, couleurJoueur, lignes)
                If Not String.IsNullOrEmpty(resultat.Recalage) Then
                    PreparerCorrectionNotation(etatInscrit, resultat.EtatFinal, couleurJoueur)
                End If
            End If
            _ecartsPlateauLive = ecartsPresents
        End If
        ' The opponent realignment text comes first, joined with " ; " to any live-board
        ' recalibration text.
        If recalageAdversaire <> "" Then
            resultat.Recalage = If(String.IsNullOrEmpty(resultat.Recalage), recalageAdversaire, recalageAdversaire & " ; " & resultat.Recalage)
        End If
        ' Near alternatives and the inscribed state are published only by the main pass.
        If Not verificationAutreCouleur Then
            resultat.EtatJeuInscrit = etatInscrit
            resultat.AlternativesProches = AlternativesProchesDuCoup(resultat, meilleur, jeuxProches, couleurJoueur, lignes)
        End If

        ' Called on every path that reaches here, verification passes included, with the
        ' before-state, the inscribed state and the full result.
        MemoriserCoupAnalyse(couleurJoueur, etatAvant, etatInscrit, resultat,
                             adversaireFige, verificationAutreCouleur)
        If Not verificationAutreCouleur AndAlso Not _bancEssaiActif Then _notationMoteurPhoto = NotationMoteurPhoto(resultat, couleurJoueur)

        '--- État de la partie après le nouveau tour ---
        lignes.Add("")
        lignes.Add("=== État de la partie après le coup ===")
        DecrireEtatNonVisible(resultat.EtatFinal, couleurJoueur, lignes)

        ' Summary labels: "aucun" when no move was recorded, "?" when no dice were.
        Dim labelCoups As String = If(resultat.Coups Is Nothing OrElse resultat.Coups.Count = 0, "aucun",
            String.Join(" ; ", resultat.Coups.Select(Function(coup) FormaterCoupApplicatif(coup, couleurJoueur))))
        Dim labelDes As String = If(resultat.DesJoues Is Nothing OrElse resultat.DesJoues.Count = 0, "?", String.Join("-", resultat.DesJoues))
        Dim separateur As String = " | "
        ' Only this call's lines beginning with ANOMALIE, AMBIGUÏTÉ or RECALAGE are kept,
        ' duplicates removed, joined with " | ".
        Dim signalements As String = String.Join(separateur,
                                                 lignes.Skip(nbLignesAvant).
                                                 Where(Function(l) l.StartsWith("ANOMALIE") OrElse l.StartsWith("AMBIGUÏTÉ") OrElse l.StartsWith("RECALAGE")).
                                                 Distinct())
        ' One-line summary; the message is added only for Echec, and the flagged lines only when
        ' any exist.
        resultat.ResumeControle =
            $"  Contrôle par le déplacement : dés lus {desJouesTexte} ; " &
            $"résultat {resultat.Statut} ; dés du déplacement {labelDes} ; " &
            $"écarts visibles {resultat.EcartVisible} ; coups : {labelCoups}" &
            If(resultat.Statut = "Echec" AndAlso resultat.Message.Length > 0, $" ; {resultat.Message}", "") &
            If(signalements.Length = 0, "", $" ; {signalements}")

        Return resultat
    End Function

End Class
