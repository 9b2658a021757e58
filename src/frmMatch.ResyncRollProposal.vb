Imports Femto.BackgammonTypes
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ' Private Const DilatationDifferenceReferenceLogo As Integer = 19

    ' ---------------------------------------------------------- DIFFERE / RETRAITEMENT
    ' Tout ce qui suspend ou corrige le cours de la partie : état différé, mémoires du
    ' retraitement, correction de position.

    ' Dés lus à l'horloge pour le dernier coup inscrit, proposés au recalage.
    Private _recalageDesLus As List(Of Integer)

    ' Dés saisis par l'utilisateur pour le coup à recaler : ils bornent la
    ' recherche du jet. (0, 0) s'il n'y en a pas.

    ' Notation du dernier coup illégal ou incomplet inscrit pour un coup du
    ' retraitement.

    ' Feuille de recalage ouverte pour le retraitement ; Nothing si fermée.

    ' XGID de chaque coup avant son retraitement (clé = identifiant de la cellule
    ' déplacée).

    ' Situation sur laquelle portent les propositions de recalage du retraitement,
    ' ou une information vide (Couleur = 0) s'il n'y en a pas : le coup d'un
    ' décrochage du plateau, ou le dernier coup inscrit. Elle donne la position
    ' d'avant et la couleur au trait (`Couleur` = 1 Noir, 2 Blanc), la cible, les
    ' dés lus (`DesLus`), les dés de la ligne inscrite (`DesInscrits`) et les jets
    ' qui mènent à la cible.
    Private Function PreparerInfoCoupRecalage(etat As EtatJeu, joueurAuTrait As PlayerColor) As InfoCoupRecalage
        Dim infoVide As New InfoCoupRecalage
        Try
            If etat Is Nothing Then Return infoVide

            ' Cas d'un décrochage du plateau dans la période en cours : son unique
            ' coup logique se recale avec ses dés lus.
            If DiffereEnCours() AndAlso _differe.PeriodeEnCours?.Coups.Count = 1 Then
                Dim coupDecroche = _differe.PeriodeEnCours.Coups(0)
                If coupDecroche Is Nothing OrElse coupDecroche.Etat <> EtatDiffere.ARetraiter Then Return infoVide
                Dim couleurDecroche = coupDecroche.JoueurAuTrait
                If couleurDecroche <> 1 AndAlso couleurDecroche <> 2 Then Return infoVide
                Dim avantDecroche = EtatDepuisXgidRetraitement(_differe.XgidAvant(coupDecroche))
                If avantDecroche Is Nothing Then Return infoVide
                infoVide.Couleur = couleurDecroche
                infoVide.Avant = avantDecroche
                infoVide.Cible = etat
                infoVide.DesLus = ChiffresDes(coupDecroche.DesLus)
                infoVide.Libelle = TexteFenetre("recalagePlateau.fenetre.CoupDecrochage",
                                           "Coup de {0} non compris (dés lus : {1}).",
                                           NomJoueurCouleur(JoueurDepuisCouleurInterne(couleurDecroche)),
                                           If(infoVide.DesLus.Count = 0, "aucun",
                                              String.Join("-", infoVide.DesLus)))
                ' A disconnection compares only the moving colour's checkers (parCle False). The
                ' last-move case at 98 requires the full key.
                infoVide.Jets = JetsVersPosition(avantDecroche, couleurDecroche, etat, parCle:=False)
                infoVide.AuDecrochage = True
                infoVide.ParCle = False
                Return infoVide
            End If

            ' Cas courant : le dernier coup inscrit, celui de l'adversaire du joueur
            ' au trait. Sa position d'après reçoit l'écart entre la position de
            ' référence et le plateau si la couleur du coup a bougé depuis.
            If _etatPrecedent Is Nothing Then Return infoVide
            ' The last recorded move belongs to the opponent of the player to move.
            Dim couleur As PlayerColor = If(joueurAuTrait = PlayerColor.White, PlayerColor.Black, PlayerColor.White)
            Dim ancrage = DernierCoupInscritCouleur(couleur)
            If ancrage Is Nothing Then Return infoVide
            Dim couleurInterne = Me.CouleurInterne(couleur)
            Dim avant = EtatDepuisXgidRetraitement(ancrage.XgidAvant)
            Dim apres = EtatDepuisXgidRetraitement(ancrage.XgidApres)
            Dim courante = EtatJeuDepuisReference(_etatPrecedent, _barrePrecedente, _sortiesPrecedentes)
            If avant Is Nothing OrElse apres Is Nothing OrElse courante Is Nothing Then Return infoVide
            Dim cibleCorrigee As EtatJeu =
                If(MemePositionCouleur(courante, etat, couleurInterne), apres,
                   EtatPlusDifference(apres, courante, etat, New Integer() {couleurInterne}))
            If cibleCorrigee Is Nothing Then Return infoVide
            infoVide.Couleur = couleurInterne
            infoVide.Avant = avant
            infoVide.Cible = cibleCorrigee
            infoVide.DesInscrits = DesDeNotation(ancrage.Notation)
            infoVide.DesLus = New List(Of Integer)(_recalageDesLus)
            infoVide.Libelle = TexteFenetre("recalagePlateau.fenetre.DernierCoup",
                                             "Dernier coup de {0} : « {1} ».",
                                             NomJoueurCouleur(couleur), ancrage.Notation.Trim())
            infoVide.Jets = JetsVersPosition(avant, couleurInterne, cibleCorrigee, parCle:=True)
            Return infoVide
        Catch ex As Exception
            Return New InfoCoupRecalage
        End Try
    End Function

    ' Texte d'aide sur le joueur au trait après un coup décroché, ou "".
    Private Function TexteTraitApresCoupRetrouve(info As InfoCoupRecalage) As String
        ' This help applies only to a disconnection and is empty for the last recorded move.
        If info Is Nothing OrElse Not info.AuDecrochage Then Return ""
        If info.Couleur <> 1 AndAlso info.Couleur <> 2 Then Return ""
        Return Traduction.Tr("recalagePlateau.fenetre.TraitApresCoup",
                              "Si le coup de {0} est retrouvé ou inscrit avec ces dés, {1} sera au trait, quel que soit ce choix (ce choix ne sert que si le coup reste « ???? »).",
                             NomJoueurCouleur(JoueurDepuisCouleurInterne(info.Couleur)),
                             NomJoueurCouleur(JoueurDepuisCouleurInterne(3 - info.Couleur)))
    End Function

    ' Jet proposé à la saisie d'un recalage : le jet choisi parmi ceux qui mènent
    ' à la position, sinon les dés inscrits, sinon les deux premiers dés lus ;
    ' (0, 0) s'il n'y en a pas. Le 3e composant indique si le choix est douteux.
    Private Function JetProposeRecalage(info As InfoCoupRecalage) As (De1 As Integer, De2 As Integer, PossibleIndispensable As Boolean)
        If info Is Nothing OrElse info.Couleur = 0 Then Return (0, 0, False)
        Dim douteux As Boolean = False
        Dim raison As String = ""
        Dim choisi = ChoisirJetRecalage(info.Jets, (0, 0), info.DesInscrits, info.DesLus, douteux, raison)
        If choisi IsNot Nothing Then
            ' The result is normalised to larger die first, so 2 and 6 give (6, 2).
            Return (Math.Max(choisi.De1, choisi.De2), Math.Min(choisi.De1, choisi.De2), douteux)
        ElseIf info.DesInscrits.De1 > 0 Then
            ' The recorded dice are proposed without checking that they lead to the board, so the
            ' result is always flagged doubtful.
            Return (info.DesInscrits.De1, info.DesInscrits.De2, True)
        Else
            ' Only the first two read values between 1 and 6 are used.
            Dim dada = (From v In info.DesLus Where v >= 1 AndAlso v <= 6).ToList
            If dada.Count >= 2 Then
                Return (Math.Max(dada(0), dada(1)), Math.Min(dada(0), dada(1)), True)
            Else
                Return (0, 0, True)
            End If
        End If
    End Function

    ' Avis de la feuille sur la saisie courante : le jet qui mène au plateau avec
    ' ces dés, sinon le coup illégal ou incomplet qui y mènerait, sinon que rien
    ' n'y mène.
    Private Function AvisJetRecalage(info As InfoCoupRecalage, fort As Integer, faible As Integer) As (Texte As String, Choisi As Boolean)
        If info Is Nothing OrElse info.Couleur = 0 Then
            Return (TexteFenetre("recalagePlateau.fenetre.AvisSansCoup", "Aucun coup à corriger : les dés ne servent pas ici."), True)
        End If
        ' With no complete pair of dice, the result is not marked as chosen, so the sheet can
        ' still choose the dice itself.
        If fort < 1 OrElse faible < 1 Then
            Return (TexteFenetre("recalagePlateau.fenetre.AvisDesATaper",
                                  "Tapez les deux dés du coup (chiffres 1 à 6) ou cliquez un jet. Sans dés, Femto choisit lui-même."), False)
        End If
        ' The order of the dice does not matter when matching here.
        Dim jet = info.Jets.FirstOrDefault(Function(j) MemeJetDes(j.De1, j.De2, fort, faible))
        If jet IsNot Nothing Then
            Return (TexteFenetre("recalagePlateau.fenetre.AvisJuste",
                                  "{0}-{1} : « {2} » mène bien à ce plateau.",
                                  fort.ToString, faible.ToString, TexteJeuDirect(jet, info.Couleur)), True)
        ElseIf info.AuDecrochage Then
            ' An illegal or incomplete notation is offered only for a disconnection. For the last
            ' recorded move, the file must be fixed by hand.
            Dim infoIllegal = NotationCoupIllegal(info.Avant, info.Couleur, info.Cible,
                                                   fort, faible, info.ParCle)
            If infoIllegal.Notation <> "" Then
                Return (TexteFenetre(If(infoIllegal.EstIncomplet, "recalagePlateau.fenetre.AvisIncomplet", "recalagePlateau.fenetre.AvisIllegal"),
                                     If(infoIllegal.EstIncomplet,
                                        "Aucun coup complet de {0}-{1} ne mène à ce plateau : coup INCOMPLET « {2} ». Valider l'inscrit tel quel, ligne « À vérifier ».",
                                        "Aucun coup légal de {0}-{1} ne mène à ce plateau : coup ILLÉGAL « {2} ». Valider l'inscrit tel quel, ligne « À vérifier »."),
                                     fort.ToString, faible.ToString, infoIllegal.Notation), False)
            Else
                Return (TexteFenetre("recalagePlateau.fenetre.AvisFauxGarde",
                                     "Aucun jeu de {0}-{1} ne mène de la position d'avant le coup à ce plateau. Valider garde ces dés et ce plateau : le coup reste « ???? », ligne « À vérifier ».",
                                     fort.ToString, faible.ToString), False)
            End If
        Else
            Return (TexteFenetre("recalagePlateau.fenetre.AvisFauxDernier",
                                 "Aucun jeu de {0}-{1} ne mène de la position d'avant ce coup à ce plateau. Valider garde ces dés et ce plateau : dernière ligne « À vérifier », .mat à corriger à la main.",
                                 fort.ToString, faible.ToString), False)
        End If
    End Function

    ' Numéro de point du joueur (1 à 24) pour la case donnée du plateau.
    Private Shared Function PointJoueurZone(couleur As Integer, zone As Integer) As Integer
        ' Colour 1 uses the zone as is, and colour 2 mirrors it: zone 20 is point 5 for colour 2.
        Return If(couleur = 1, zone, 25 - zone)
    End Function

    ' Mouvements d'une dame pour un dé à partir d'un état, comme couples
    ' (état obtenu, notation) : entrée depuis la barre, déplacement ou sortie.
    Private Function MouvementsUnDe(etat As EtatJeu, couleur As Integer, de As Integer) As List(Of (Apres As EtatJeu, [Case] As String))
        Dim res As New List(Of (Apres As EtatJeu, [Case] As String))
        Dim adversaire = 3 - couleur
        Dim damesCouleur = etat.Dames(couleur)
        Dim damesAdversaire = etat.Dames(adversaire)
        ' Colour 1 moves toward zone 1, and colour 2 toward zone 24.
        Dim direction = If(couleur = 1, -1, 1)

        If etat.Barre(couleur) > 0 Then
            ' Entrée par la barre : un seul mouvement possible (s'il est libre).
            Dim zone = If(couleur = 1, 25 - de, de)
            If damesAdversaire(zone) < 2 Then
                res.Add((PoserUneDame(etat, couleur, 25, zone), "bar/" & PointJoueurZone(couleur, zone) &
                         If(damesAdversaire(zone) = 1, "*", "")))
            End If
            ' While a checker is on the bar, the bar entry is the only move for this die, even
            ' with several checkers there.
            Return res
        End If

        ' Sortie autorisée uniquement si aucune dame hors du camp de sortie.
        Dim peutSortirDirect = True
        ' A single checker outside the home zones (1–6 for colour 1, 19–24 for colour 2) forbids
        ' bearing off.
        For i = 1 To 24
            Dim dansCampSortie = If(couleur = 1, i <= 6, i >= 19)
            If damesCouleur(i) > 0 AndAlso Not dansCampSortie Then
                peutSortirDirect = False
            End If
        Next

        For i = 1 To 24
            If damesCouleur(i) = 0 Then Continue For
            Dim destination = i + direction * de
            If destination >= 1 AndAlso destination <= 24 Then
                If damesAdversaire(destination) < 2 Then
                    res.Add((PoserUneDame(etat, couleur, i, destination), PointJoueurZone(couleur, i) & "/" &
                             PointJoueurZone(couleur, destination) & If(damesAdversaire(destination) = 1, "*", "")))
                End If
            ElseIf peutSortirDirect Then
                ' Sortie : sortie exacte, ou sortie par un dé supérieur s'il n'y a
                ' aucune dame derrière celle sortie.
                Dim distance = If(couleur = 1, i, 25 - i)
                Dim derriere = False
                For j = 1 To 24
                    ' "Behind" means a higher zone for colour 1 and a lower zone for colour 2.
                    If damesCouleur(j) > 0 AndAlso If(couleur = 1, j > i, j < i) Then derriere = True
                Next
                If distance = de OrElse (distance < de AndAlso Not derriere) Then
                    ' Destination 0 means the checker is borne off.
                    res.Add((PoserUneDame(etat, couleur, i, 0), PointJoueurZone(couleur, i) & "/off"))
                End If
            End If
        Next
        Return res
    End Function

    ' Notation d'un coup illégal ou incomplet qui mène de la position d'avant le
    ' coup à une position cible sur le jet donné ; "" si aucune. « Cannot Move »
    ' si la position d'avant est déjà la cible ; un coup dont une partie seulement
    ' des dés, joués un à un, mène à la cible est incomplet (EstIncomplet) ; sinon
    ' la notation se déduit des dames déplacées.
    Private Function NotationCoupIllegal(avant As EtatJeu, couleur As Integer, cible As EtatJeu,
                                         fort As Integer, faible As Integer,
                                         Optional parCle As Boolean = False) As (Notation As String, EstIncomplet As Boolean)
        Try
            If avant Is Nothing OrElse cible Is Nothing Then Return ("", False)
            If (couleur <> 1 AndAlso couleur <> 2) OrElse fort < 1 OrElse faible < 1 Then Return ("", False)
            ' The prefix puts the larger die first, so dice 3 and 5 give "53: ".
            Dim prefixe = Math.Max(fort, faible) & Math.Min(fort, faible) & ": "
            Dim atteint As Func(Of EtatJeu, Boolean) =
                Function(e) If(parCle, e.Cle() = cible.Cle(), MemePositionCouleur(e, cible, couleur))
            ' A target already reached before any move gives "Cannot Move", and this is flagged as
            ' incomplete.
            If atteint(avant) Then Return (prefixe & "Cannot Move", True)
            Dim listeDes As New List(Of Integer)
            ' A double is played as four single dice, any other roll as two. The search plays
            ' the dice in this list order, larger die first, then in the reverse order.
            If fort = faible Then
                listeDes.AddRange({fort, fort, fort, fort})
            Else
                listeDes.AddRange({fort, faible})
            End If
            Dim resNotation As String = ""
            ' The delegate is declared as Nothing first so that the lambda can call itself.
            Dim rechercher As Action(Of EtatJeu, List(Of Integer), List(Of String)) = Nothing
            rechercher = Sub(etat As EtatJeu, desRestants As List(Of Integer), motifs As List(Of String))
                             ' The search is depth-first and stops at the first sequence found.
                             ' Any sequence that reaches the target, at whatever depth, is
                             ' returned with EstIncomplet = True.
                             If resNotation <> "" OrElse desRestants.Count = 0 Then Exit Sub
                             For Each essai In MouvementsUnDe(etat, couleur, desRestants(0))
                                 Dim motifsSuite As New List(Of String)(motifs) From {essai.[Case]}
                                 If atteint(essai.Apres) Then
                                     resNotation = String.Join(" ", motifsSuite)
                                     Exit Sub
                                 End If
                                 ' GetRange drops the die just played. Once the list is empty,
                                 ' that branch of the search ends.
                                 rechercher(essai.Apres, desRestants.GetRange(1, desRestants.Count - 1), motifsSuite)
                             Next
                         End Sub
            rechercher(avant, listeDes, New List(Of String))
            If resNotation = "" AndAlso fort <> faible Then
                rechercher(avant, New List(Of Integer) From {listeDes(1), listeDes(0)}, New List(Of String))
            End If
            If resNotation <> "" Then Return (prefixe & resNotation, True)

            ' Coup illégal : départs et arrivées déduits des dames déplacées.
            Dim adversaire = 3 - couleur
            Dim departs As New List(Of Integer)
            Dim arrivees As New List(Of Integer)
            Dim notations As List(Of String)
            ' Departures and arrivals come from per-point count differences. Each lost checker is
            ' one departure and each gained checker one arrival, both in the player's numbering.
            For i = 1 To 24
                Dim ecart = cible.Dames(couleur)(i) - avant.Dames(couleur)(i)
                For n = 1 To Math.Abs(ecart)
                    If ecart < 0 Then
                        departs.Add(PointJoueurZone(couleur, i))
                    Else
                        arrivees.Add(PointJoueurZone(couleur, i))
                    End If
                Next
            Next
            ' Checkers that left the bar count as departures from 25, and checkers borne off count
            ' as arrivals at 0.
            For n = 1 To Math.Max(0, avant.Barre(couleur) - cible.Barre(couleur))
                departs.Add(25)
            Next
            For n = 1 To Math.Max(0, cible.Sorties(couleur) - avant.Sorties(couleur))
                arrivees.Add(0)
            Next
            ' If the counts cannot be paired, no notation is produced.
            If departs.Count = 0 OrElse departs.Count <> arrivees.Count Then Return ("", False)
            ' Both lists are sorted in descending order and paired by rank. For example,
            ' departures {13, 8} and arrivals {10, 4} give "13/10 8/4".
            departs.Sort()
            departs.Reverse()
            arrivees.Sort()
            arrivees.Reverse()
            notations = New List(Of String)
            For n = 0 To departs.Count - 1
                Dim arrivee = arrivees(n)
                Dim touche = False
                If arrivee >= 1 AndAlso arrivee <= 24 Then
                    ' This turns the player's point back into a board zone, the index used by
                    ' Dames. A hit means the opponent had exactly one checker there before and
                    ' none after.
                    Dim caseAdverse = If(couleur = 1, arrivee, 25 - arrivee)
                    touche = avant.Dames(adversaire)(caseAdverse) = 1 AndAlso cible.Dames(adversaire)(caseAdverse) = 0
                End If
                notations.Add(If(departs(n) = 25, "bar", departs(n).ToString()) & "/" &
                              If(arrivee = 0, "off", arrivee.ToString()) & If(touche, "*", ""))
            Next
            Return (prefixe & String.Join(" ", notations), False)
        Catch ex As Exception
            Return ("", False)
        End Try
    End Function

    ' Inscrit comme illégal ou incomplet le coup déplacé par le retraitement dont
    ' les dés saisis ne mènent à aucun jeu légal : renvoie sa notation, ou `""`
    ' s'il n'y en a pas ou si c'est impossible.
    Private Function InscrireCoupIllegalDeLaPeriode(coup As CoupDiffere, etatAvant As EtatJeu, etatValide As EtatJeu, couleur As Integer) As String
        Try
            ' With no typed dice, (0, 0) gives fort = 0, and NotationCoupIllegal then returns "".
            Dim fort = Math.Max(_recalageDesSaisis.De1, _recalageDesSaisis.De2)
            Dim faible = Math.Min(_recalageDesSaisis.De1, _recalageDesSaisis.De2)
            Dim info = NotationCoupIllegal(etatAvant, couleur, etatValide, fort, faible, False)
            If info.Notation = "" Then Return ""
            Dim memo = CoupMemoriseRetraitement(coup, etatAvant)
            If memo Is Nothing Then Return ""
            ReecrireCelluleRetraitement(memo, coup.NumeroManche, info.Notation)
            ' Le plateau reprend la position validée, dont le XGID après est
            ' réécrit dans la ligne du coup et dans ses lignes XGID.
            Dim xgidApres As String = ""
            ' A failure while rewriting the XGID does not stop the move from being marked. In that
            ' case xgidApres stays "".
            Try
                Dim xgidAvantMat = PositionXgidDeEtat(etatAvant)
                ' The board must show the validated position before capture, because the XGID is
                ' read from the board. It is captured with the opponent to move.
                AppliquerEtatAuPlateau(etatValide)
                xgidApres = CaptureCurrentXGID(JoueurDepuisCouleurInterne(3 - couleur))
                ' The after-move XGID sits in column 6 for White and column 7 for Black.
                Dim indiceXgid = If(memo.Blanc, 6, 7)
                If memo.Ligne.SubItems.Count > indiceXgid Then memo.Ligne.SubItems(indiceXgid).Text = xgidApres
                ReecrireLignesXgidRetraitement(memo.Numero, memo.Blanc, coup.NumeroManche,
                                                info.Notation, fort, faible, xgidAvantMat, PositionDeXgid(xgidApres))
            Catch ex As Exception
            End Try
            _differe.MarquerRetraite(coup, fort.ToString() & faible.ToString(), info.Notation, xgidApres)
            ' This key must match, character for character, the key the entry was stored under.
            ' Otherwise Remove does nothing and the entry stays.
            _xgidAvantRetraitement.Remove($"{memo.Numero}) {If(memo.Blanc, "Blanc", "Noir")} — manche {coup.NumeroManche} — ")
            memo.Ligne.BackColor = Color.MistyRose
            If memo.Ligne.SubItems.Count > 5 Then memo.Ligne.SubItems(5).Text = Traduction.Tr("correctionPosition.aVerifier", "À vérifier")
            If _iconeDiffere IsNot Nothing Then _iconeDiffere.Rafraichir()
            _recalageCoupIllegalInscrit = info.Notation
            Return info.Notation
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' Les jets (dé fort `De1`, dé faible `De2`) dont un jeu légal de `couleur`
    ' mène de `avant` au plateau de `cible`, chacun avec le premier jeu qui y
    ' mène. `parCle` impose l'égalité stricte des clés.
    Private Function JetsVersPosition(avant As EtatJeu, couleur As Integer, cible As EtatJeu, parCle As Boolean) As List(Of JeuCandidat)
        Dim res As New List(Of JeuCandidat)
        If avant Is Nothing OrElse cible Is Nothing OrElse (couleur <> 1 AndAlso couleur <> 2) Then Return res
        Dim cleCible = cible.Cle()
        Dim candChercheAnalyse As New CoupAnalyse With {.Couleur = couleur, .EtatAvant = avant, .EtatApres = avant.Cloner, .Ouverture = False}
        ' Setting de2 ≤ de1 covers the 21 distinct rolls once each, larger die first.
        For de1 = 1 To 6
            For de2 = 1 To de1
                Dim legaux = JeuxLegaux(candChercheAnalyse.EtatAvant, candChercheAnalyse.Couleur, de1, de2)
                Dim trouve As JeuCandidat = Nothing
                ' With no legal play, the roll leads to the board only if the position is
                ' unchanged. For example, a checker on the bar facing a closed board.
                If legaux Is Nothing OrElse legaux.Count = 0 Then
                    ' Aucun jeu possible avec ce jet : il ne mène au plateau que
                    ' si la position n'a pas changé.
                    If If(parCle, avant.Cle() = cleCible, MemePositionCouleur(avant, cible, couleur)) Then
                        trouve = New JeuCandidat With {.Etat = avant.Cloner}
                    End If
                Else
                    For Each essai In legaux
                        If essai.Etat Is Nothing Then Continue For
                        ' Only the first legal play that reaches the target is kept for each roll.
                        If If(parCle, essai.Etat.Cle() = cleCible, MemePositionCouleur(essai.Etat, cible, couleur)) Then
                            trouve = essai
                            Exit For
                        End If
                    Next
                End If
                If trouve IsNot Nothing Then
                    trouve.De1 = de1
                    trouve.De2 = de2
                    res.Add(trouve)
                End If
            Next
        Next
        Return res
    End Function

    ' Le jet retenu parmi ceux qui mènent à la position cible, par ordre de
    ' préférence : les dés tapés, les dés inscrits, les dés lus à l'horloge, un
    ' jet contenant le premier dé lu, enfin le premier jet (sans double de
    ' préférence). `douteux` est levé quand le choix n'est pas certain ; `raison`
    ' dit ce qui l'a décidé.
    Private Function ChoisirJetRecalage(trouves As List(Of JeuCandidat), imposes As (De1 As Integer, De2 As Integer), inscrits As (De1 As Integer, De2 As Integer),
                                        desLus As List(Of Integer), ByRef douteux As Boolean, ByRef raison As String) As JeuCandidat
        douteux = False
        raison = ""
        If trouves Is Nothing OrElse trouves.Count = 0 Then Return Nothing
        ' Typed dice override everything. If no roll found matches them, the result is Nothing,
        ' with no fallback to the other rules.
        If imposes.De1 > 0 AndAlso imposes.De2 > 0 Then
            raison = "dés tapés"
            Return trouves.FirstOrDefault(Function(j) MemeJetDes(j.De1, j.De2, imposes.De1, imposes.De2))
        End If
        ' Dés de la ligne inscrite, quand ils mènent à la position.
        If inscrits.De1 > 0 AndAlso inscrits.De2 > 0 Then
            Dim inscrit = trouves.FirstOrDefault(Function(j) MemeJetDes(j.De1, j.De2, inscrits.De1, inscrits.De2))
            If inscrit IsNot Nothing Then
                raison = "dés inscrits"
                Return inscrit
            End If
        End If
        Dim dada = (From v In If(desLus Is Nothing, New List(Of Integer), desLus)
                    Where v >= 1 AndAlso v <= 6).ToList
        If dada.Count >= 2 Then
            Dim lu = trouves.FirstOrDefault(Function(j) MemeJetDes(j.De1, j.De2, dada(0), dada(1)))
            If lu IsNot Nothing Then
                raison = "dés lus"
                Return lu
            End If
        End If
        ' Sans mêmes dés, le jet contenant un dé lu à l'horloge passe avant le
        ' premier jet possible.
        If dada.Count >= 1 Then
            ' Both dice, De1 and De2, are compared with the first read die, so a roll that
            ' holds that die as its smaller one also matches here.
            Dim contient = (From j In trouves Where j.De1 = dada(0) OrElse j.De2 = dada(0)).ToList
            ' If every roll contains the read die, this filter tells nothing, so the choice falls
            ' through to the generic rule.
            If contient.Count > 0 AndAlso contient.Count < trouves.Count Then
                raison = "jet contenant un dé lu"
                ' The choice is certain only when exactly one roll matches, exactly one die was
                ' read, and that die is not 1.
                douteux = contient.Count <> 1 OrElse dada.Count <> 1 OrElse dada(0) = 1
                Return PremierJetSimple(contient)
            End If
        End If
        ' The choice is doubtful as soon as more than one roll leads to the target.
        douteux = trouves.Count <> 1
        raison = If(trouves.Count = 1, "seul jet possible", "premier jet possible")
        Return PremierJetSimple(trouves)
    End Function

    ' Le premier jet sans double de la liste, sinon le premier de la liste.
    Private Shared Function PremierJetSimple(jets As List(Of JeuCandidat)) As JeuCandidat
        ' jets(0) throws on an empty list. Both callers pass a non-empty list, guarded at 394 and
        ' 420.
        Return If(jets.FirstOrDefault(Function(j) j.De1 <> j.De2), jets(0))
    End Function

    ''' <summary>
    ''' Matching ignores order: (3, 5) equals (5, 3).
    ''' </summary>
    Private Shared Function MemeJetDes(a1 As Integer, a2 As Integer, b1 As Integer, b2 As Integer) As Boolean
        Return Math.Max(a1, a2) = Math.Max(b1, b2) AndAlso Math.Min(a1, a2) = Math.Min(b1, b2)
    End Function

    Private Shared Function ChiffresDes(texte As String) As List(Of Integer)
        ' Only the characters 1 to 6 are kept. Subtracting 48 turns '1' into 1, so "5-3" gives {5,
        ' 3}.
        Return If(texte, "").Where(Function(ch) ch >= "1"c AndAlso ch <= "6"c).Select(Function(ch) AscW(ch) - 48).ToList
    End Function

    ' Dernière ligne inscrite (logique) de la couleur donnée dans la manche
    ' courante, ou Nothing (manche antérieure atteinte, ou coup non compris « ???? »).
    Private Function DernierCoupInscritCouleur(joueur As PlayerColor) As CoupDirectXgid
        If _lignesXgidCoups Is Nothing Then Return Nothing
        For i = _lignesXgidCoups.Count - 1 To 0 Step -1
            Dim coup = LireCoupDirectXgid(i)
            If coup Is Nothing Then Continue For
            ' The scan runs backward and stops at the first line from another game.
            If coup.Manche <> _match.CurrentGame Then Return Nothing
            If coup.Blanc = (joueur = PlayerColor.White) Then
                ' Only the latest line of that colour counts. If it is "????", earlier lines are
                ' not searched.
                Return If(coup.Notation.Contains("????"), Nothing, coup)
            End If
        Next
        Return Nothing
    End Function

    ' Propriétaire du videau ramené à "white", "black" ou "center".
    Private Shared Function NormaliserProprietaireVideau(proprietaire As String) As String
        ' Any value other than white or black, including Nothing, means the cube is centred.
        Dim normalise = If(proprietaire, "").Trim().ToLowerInvariant()
        If normalise = "white" OrElse normalise = "black" Then
            Return normalise
        Else
            Return "center"
        End If
    End Function

    ' Texte du propriétaire du videau pour la feuille.
    Private Function TexteProprietaireVideau(proprietaire As String) As String
        Select Case NormaliserProprietaireVideau(proprietaire)
            Case "white"
                Return TexteFenetre("recalagePlateau.fenetre.VideauA", "à {0}", NomJoueurCouleur(PlayerColor.White))
            Case "black"
                Return TexteFenetre("recalagePlateau.fenetre.VideauA", "à {0}", NomJoueurCouleur(PlayerColor.Black))
            Case Else
                Return TexteFenetre("recalagePlateau.fenetre.VideauCentre", "au centre")
        End Select
    End Function

    ' `True` si la feuille de recalage est ouverte.
    Private Function FeuilleRecalageActive() As Boolean
        ' A disposed sheet counts as closed, so it can be reopened.
        Return _feuilleRecalage IsNot Nothing AndAlso Not _feuilleRecalage.IsDisposed
    End Function

    ' Ouvre la feuille de recalage si elle ne l'est pas ; `False` en cas d'échec.
    Private Function OuvrirFeuilleRecalage() As Boolean
        ' Calling this again while the sheet is open does nothing.
        If FeuilleRecalageActive() Then Return True
        Try
            _feuilleRecalage = New FeuilleRecalage(Me)
            _feuilleRecalage.Show(Me)
            PlacerFeuilleRecalage(_feuilleRecalage)
            AfficherBoutonsCorrection(CorrectionPositionEnCours)
            Return True
        Catch ex As Exception
            ' Cleanup errors are ignored. The field is reset so the next call tries a fresh sheet.
            Try
                If _feuilleRecalage IsNot Nothing Then _feuilleRecalage.FermerDefinitivement()
            Catch
            End Try
            _feuilleRecalage = Nothing
            Return False
        End Try
    End Function

    ' ---------------------------------------------------------- CORRECTION DE POSITION
    ' Corriger la position du plateau pour recaler le match avec la vidéo.

    ' Dernière position de référence capturée sur le plateau : dames par point,
    ' barre et sorties de chaque couleur.
    ' Private _barrePrecedente As (Noires As Integer, Blanches As Integer)
    ' Private _sortiesPrecedentes As (Noires As Integer, Blanches As Integer)

End Class
