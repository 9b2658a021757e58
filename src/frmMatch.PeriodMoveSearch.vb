Option Strict On
Option Explicit On

Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    ' Private Const DilatationDifferenceReferenceLogo As Integer = 19

    ' Gestionnaire des coups différés.
    ' Pictogramme de différé posé sur la Form.
    ' Pendule des joueurs mise en pause pendant une intervention sur le plateau.
    ' Vrai pendant un recalage du plateau, jusqu'à sa validation ou son annulation.
    Private _recalageWarp As String
    Private _recalagePhotoEnCours As Boolean
    Private _recalageAuDecrochageImminent As Boolean
    Private _recalageExplication As ExplicationRecalage
    Private _recalageValidationAuto As Boolean
    ' Videau vu dans la bande sur la photo du recalage.
    ' Joueur au trait choisi pendant le recalage.
    ' Instantané du plateau avant le recalage, rendu en cas d'annulation.
    Private _recalagePlateauAvant As BoardSnapshot
    ' État de la pendule avant le recalage.
    Private _recalagePenduleTournait As Boolean
    ''' <summary>
    ''' Pause state before the resync. It is given back on cancel when the clock is not restarted.
    ''' </summary>
    Private _recalagePauseAvant As Boolean

    ' Dés choisis pendant le recalage ; (0, 0) si aucun.
    Private _recalageDesSaisis As (De1 As Integer, De2 As Integer)
    ' Videau choisi pendant le recalage.
    Private _recalageVideauChoisi As (Valeur As Integer, Proprietaire As String)
    ' Vrai si le videau choisi diffère du videau affiché.
    Private _recalageVideauModifie As Boolean

    ' Vrai tant que la fenêtre de recalage est ouverte.
    Private _recalageFenetreOuverte As Boolean
    ' Dés affichés à la fermeture de la dernière fenêtre de recalage, proposés
    ' par défaut à la suivante.
    Private _recalageDesDerniereFenetre As (De1 As Integer, De2 As Integer)
    ' Dés gardés par les joueurs malgré l'avis « aucun coup légal ».
    Private _recalageDesGardesMalgreAvis As Boolean
    ' Coup illégal inscrit pendant le recalage.
    Private _recalageCoupIllegalInscrit As String
    ' Feuille de recalage.
    ' Raison du dernier refus de validation par la feuille de recalage : vide = aucune.
    Private _recalageRefusFeuille As String

    ' XGID d'avant retraitement des lignes du différé, indexé par l'identifiant
    ' de ligne.
    Private ReadOnly _xgidAvantRetraitement As Dictionary(Of String, (XgidAvant As String, NoteAvant As String, DesLus_Avant As String))

#Region "Recalage de plateau"

    ' Sort d'un recalage du plateau : pendule, boutons, barre d'état.
    ' validee vaut Vrai quand la position du plateau est validée, Faux en cas
    ' d'annulation.
    Private Sub TerminerRecalagePlateau(validee As Boolean)
        If Me.CorrectionPositionEnCours Then
            ' Cleared before TerminerCorrectionPosition is called, so that call finds no pending
            ' start callback.
            _finCorrectionDepart = Nothing
            Me.TerminerCorrectionPosition()
        End If
        _recalagePlateauEnCours = False
        ' En cas d'annulation, restaure l'instantané pris au début du recalage.
        If Not validee AndAlso _recalagePlateauAvant IsNot Nothing Then
            _boardManager.RestoreSnapshot(_recalagePlateauAvant)
            boardPanel.BoardManager = _boardManager
        End If
        ' Cleared on both paths, so a later cancel can never restore a snapshot from an earlier
        ' resync.
        _recalagePlateauAvant = Nothing
        _recalageWarp = ""
        _recalageNote = ""
        ' Read before the reset below, because the cancel message still needs it.
        Dim decrochageFait As Boolean = _recalageDecrochage
        _recalageDecrochage = False
        _recalageCouleurDecrochage = 0
        _recalageDesSaisis = (0, 0)
        _recalageVideauModifie = False
        _recalageFenetreOuverte = False
        _recalageDesDerniereFenetre = (0, 0)
        _recalageDesGardesMalgreAvis = False
        _recalageCoupIllegalInscrit = ""
        FermerFeuilleRecalage()
        Me.EffacerAlerteJeu()
        RafraichirAffichageDiffere()
        ' La pendule repart si le recalage est validé, ou si elle tournait
        ' sans pause avant le recalage ; sinon la pause d'avant est rendue.
        If validee OrElse (_recalagePenduleTournait AndAlso Not _recalagePauseAvant) Then
            _penduleEnPause = False
            tmrClock.Start()
        Else
            _penduleEnPause = _recalagePauseAvant
        End If
        AfficherBoutonPause()
        RefreshMatchUI()
        RefreshBoardUI()
        If validee Then
            RefreshStatus(Traduction.Tr("recalagePlateau.etat.Valide", "Position du plateau validée : {0} au trait, le direct reprend.", NomJoueurCouleur(_joueurActif)))
        Else
            JournaliserEvenement("Repartir de la position du plateau : annulé" & If(decrochageFait, ", le différé continue.", "."))
            RefreshStatus(If(decrochageFait,
                             Traduction.Tr("recalagePlateau.etat.AnnuleDiffere", "Recalage annulé : le coup reste « ???? », le différé continue."),
                             Traduction.Tr("recalagePlateau.etat.Annule", "Repartir de la position du plateau : annulé, rien n'est changé.")))
        End If
    End Sub

    ' Retrouve le coup du différé qui mène à la position validée et réécrit
    ' sa ligne. Rend la notation du coup retrouvé, le verdict d'un coup
    ' illégal inscrit, ou une chaîne vide.
    Private Function RetrouverCoupDeLaPeriode(coup As CoupDiffere, etatValide As EtatJeu) As String
        Try
            If coup Is Nothing OrElse etatValide Is Nothing OrElse coup.Etat <> EtatDiffere.ARetraiter Then Return ""
            Dim couleur As Integer = coup.JoueurAuTrait
            ' Colors are 1 and 2 only, so 3 - couleur is always the opponent.
            If couleur <> 1 AndAlso couleur <> 2 Then Return ""
            Dim departScan As EtatJeu = EtatDepuisXgidRetraitement(_differe.XgidAvant(coup))
            If departScan Is Nothing Then Return ""
            ' Only the characters 1 to 6 are kept, so "5-3" and "53" both give [5, 3]. The two
            ' values are ordered high then low below. With fewer than two digits both dice are 0.
            Dim desDuCoup As List(Of Integer) = (If(coup.DesLus, "")).Where(Function(ch) ch >= "1"c AndAlso ch <= "6"c).Select(Function(ch) CInt(AscW(ch) - AscW("0"c))).ToList()
            Dim coupAnalyse As New CoupAnalyse With {
                .Couleur = couleur,
                .EtatAvant = departScan,
                .EtatApres = departScan.Cloner(),
                .De1 = If(desDuCoup.Count >= 2, Math.Max(desDuCoup(0), desDuCoup(1)), 0),
                .De2 = If(desDuCoup.Count >= 2, Math.Min(desDuCoup(0), desDuCoup(1)), 0),
                .Ouverture = False
            }
            Dim jetsScan As List(Of JeuCandidat) = JetsVersPosition(departScan, couleur, etatValide, False)
            Dim attendusScan As Boolean = False
            Dim manquantScan As String = ""
            Dim jetTrouve As JeuCandidat = ChoisirJetRecalage(jetsScan, _recalageDesSaisis, (0, 0), desDuCoup, attendusScan, manquantScan)
            ' Sans dés saisis, recherche de secours d'un jeu qui mène au plateau.
            Dim parForce As Boolean = False
            ' The fallback search runs only when no dice were entered. With entered dice, a miss
            ' goes to the illegal-move verdict instead.
            If jetTrouve Is Nothing AndAlso _recalageDesSaisis.De1 = 0 Then
                jetTrouve = TrouverJeuVers(coupAnalyse, couleur, etatValide)
                parForce = (jetTrouve IsNot Nothing)
                manquantScan = "recherche de secours"
            End If
            ' Dés saisis sans aucun jet légal : le coup illégal est soumis au
            ' verdict des joueurs.
            If jetTrouve Is Nothing AndAlso _recalageDesSaisis.De1 > 0 Then
                Dim verdict As String = InscrireCoupIllegalDeLaPeriode(coup, departScan, etatValide, couleur)
                If verdict <> "" Then
                    Return verdict
                End If
            End If
            ' Also reached when dice were entered but the verdict came back empty.
            If jetTrouve Is Nothing Then Return ""
            Dim ligneRetrait As CoupMemorise = CoupMemoriseRetraitement(coup, departScan)
            If ligneRetrait Is Nothing Then Return ""
            ' The roll is stored high then low. For example, dice 3 and 5 give maximum 5 and
            ' minimum 3, recorded as "53".
            Dim maximum As Integer = Math.Max(jetTrouve.De1, jetTrouve.De2)
            Dim minimum As Integer = Math.Min(jetTrouve.De1, jetTrouve.De2)
            Dim desDuCoupDirect As Boolean = (desDuCoup.Count >= 2 AndAlso maximum = coupAnalyse.De1 AndAlso minimum = coupAnalyse.De2)
            Dim candidatsScan As Integer = jetsScan.Count
            ' Certitude du coup retrouvé.
            Dim coupCertifie As Boolean = If(parForce, desDuCoupDirect OrElse candidatsScan = 1, Not attendusScan)
            ' La notation retrouvée réécrit la colonne coup de la ligne.
            Dim texteCoup As String = TexteJeuDirect(jetTrouve, couleur)
            ' The move cell is rewritten before the XGID block, so the notation stays even if that
            ' block fails.
            ReecrireCelluleRetraitement(ligneRetrait, coup.NumeroManche, texteCoup)
            ' Le XGID réécrit la colonne XGID et les lignes XGID des coups.
            Dim warp As String = ""
            ' A failure here is swallowed. warp then stays empty, and the move is still marked as
            ' reprocessed with an empty XGID.
            Try
                Dim positionCorrigee As String = PositionXgidDeEtat(departScan)
                AppliquerEtatAuPlateau(jetTrouve.Etat)
                ' The found position is put on the board first. The XGID is then captured with the
                ' opponent (3 - couleur) to move, since the move is complete.
                warp = CaptureCurrentXGID(JoueurDepuisCouleurInterne(3 - couleur))
                ' The XGID is in column 6 on a White line and column 7 on a Black line. A line
                ' with fewer columns is left unchanged.
                Dim iColoneXgid As Integer = If(ligneRetrait.Blanc, 6, 7)
                If ligneRetrait.Ligne.SubItems.Count > iColoneXgid Then ligneRetrait.Ligne.SubItems(iColoneXgid).Text = warp
                ReecrireLignesXgidRetraitement(ligneRetrait.Numero, ligneRetrait.Blanc, coup.NumeroManche, texteCoup, maximum, minimum, positionCorrigee, PositionDeXgid(warp))
            Catch ex As Exception
            End Try
            ' Mémorise le coup retraité.
            _differe.MarquerRetraite(coup, maximum.ToString() & minimum.ToString(), texteCoup, warp)
            ' This key must be built exactly as the key used when the entry was added (number,
            ' "Blanc"/"Noir", round). Otherwise Remove matches nothing and the old XGID entry
            ' stays.
            _xgidAvantRetraitement.Remove($"{ligneRetrait.Numero}) {If(ligneRetrait.Blanc, "Blanc", "Noir")} — manche {coup.NumeroManche} — ")
            ' Un coup retrouvé sans certitude est surligné pour vérification.
            If Not coupCertifie Then
                ligneRetrait.Ligne.BackColor = Color.MistyRose
                If ligneRetrait.Ligne.SubItems.Count > 5 Then ligneRetrait.Ligne.SubItems(5).Text = Traduction.Tr("correctionPosition.aVerifier", "À vérifier")
            End If
            If _iconeDiffere IsNot Nothing Then _iconeDiffere.Rafraichir()
            Return texteCoup
        Catch ex As Exception
            ' Any exception gives the same empty result as "no move found".
            Return ""
        End Try
    End Function

    ' Diagnostique le coup de la période quand aucun jet légal ne mène à la
    ' position validée : message à poser aux joueurs, consigne pour la barre
    ' d'état et ligne de journal. Rend Nothing si le coup s'explique.
    Private Function DiagnostiquerCoupDeLaPeriode(coup As CoupDiffere, etatValide As EtatJeu) As DiagnosticCoupIllegal
        Try
            If coup Is Nothing OrElse etatValide Is Nothing OrElse coup.Etat <> EtatDiffere.ARetraiter Then Return Nothing
            Dim couleur As Integer = coup.JoueurAuTrait
            If couleur <> 1 AndAlso couleur <> 2 Then Return Nothing
            Dim departScan As EtatJeu = EtatDepuisXgidRetraitement(_differe.XgidAvant(coup))
            If departScan Is Nothing Then Return Nothing
            Dim nom As String = NomJoueurCouleur(JoueurDepuisCouleurInterne(couleur))
            Dim cleValide As String = etatValide.Cle()
            ' Le coup s'explique : aucun avertissement.
            If departScan.Cle() = cleValide OrElse JetLegalVers(departScan, couleur, cleValide) <> "" Then Return Nothing
            ' Coupables examinés : la position d'avant le coup, puis les autres
            ' jeux possibles du coup précédent du même joueur.
            Dim coupables As New List(Of (Etat As EtatJeu, Suivi As String, Complement As String))
            ' The position before the move is examined first, with no previous-move mention.
            ' Alternatives from the same player's previous move follow.
            coupables.Add((departScan, "", ""))
            coupables.AddRange(AutresJeuxCoupPrecedent(couleur, departScan))
            Dim resultat As New DiagnosticCoupIllegal()
            Dim desDuCoup As String = If(coup.DesLus, "")
            For Each coupable In coupables
                Dim mention As String = If(coupable.Suivi = "", "", " " & Traduction.Tr("recalagePlateau.illegal.Precedent", "Son coup précédent était sans doute « {0} » et non « {1} » (ligne à corriger dans le .mat).", coupable.Suivi, coupable.Complement))
                ' For an alternative previous play, a legal roll to the board takes priority over
                ' a wrong-side entry. The first explanation found is returned.
                If coupable.Suivi <> "" Then
                    Dim jetCoupable As String = JetLegalVers(coupable.Etat, couleur, cleValide)
                    If jetCoupable <> "" Then
                        resultat.Message = Traduction.Tr("recalagePlateau.illegal.PrecedentFaux", "Le coup de {0} s'explique ({1}), mais seulement si son coup précédent était « {2} » et non « {3} ».{4}{4}Oui : garder le plateau (le coup restera « ???? » ; corrigez les deux lignes du .mat à la fin du match).{4}Non : reprendre la correction du plateau.", nom, jetCoupable, coupable.Suivi, coupable.Complement, vbCrLf)
                        resultat.Consigne = Traduction.Tr("recalagePlateau.illegal.ConsigneCorrection", "Corrigez le plateau (réel ou graphique), puis Valider.")
                        resultat.Journal = $"coup précédent de {nom} probablement « {coupable.Suivi} » (inscrit « {coupable.Complement} »)"
                        Return resultat
                    End If
                End If
                Dim entree As String = EntreeMauvaisCote(coupable.Etat, couleur, cleValide)
                If entree <> "" Then
                    resultat.Message = Traduction.Tr("recalagePlateau.illegal.MauvaisCote", "Coup illégal : aucun jet ne mène de la position d'avant le coup de {0} au plateau.{1}Cause probable : {2}.{3}{1}{1}Oui : garder ce plateau (le .mat ne sera plus relisible par XG à partir de ce coup).{1}Non (conseillé) : corriger le plateau réel et faire rejouer le coup.", nom, vbCrLf, entree, mention)
                    resultat.Consigne = Traduction.Tr("recalagePlateau.illegal.ConsigneMauvaisCote", "Coup illégal ({0}) : remettez la dame sur la barre (et la dame prise à sa place), faites rejouer {1} du bon côté, puis « Nouvelle photo » (Espace) et Valider.", entree, If(desDuCoup = "", Traduction.Tr("recalagePlateau.illegal.LeJet", "le jet"), desDuCoup))
                    resultat.Journal = $"coup illégal de {nom} : {entree}" & If(coupable.Suivi = "", "", $" (coup précédent probable « {coupable.Suivi} »)")
                    Return resultat
                End If
            Next
            ' Reached only when no candidate position is explained by a legal roll or a wrong-side
            ' entry.
            resultat.Message = Traduction.Tr("recalagePlateau.illegal.Inconnu", "Aucun jet légal ne mène de la position d'avant le coup de {0} à ce plateau : coup illégal, ou plateau graphique différent du plateau réel.{1}{1}Oui : garder ce plateau (le .mat ne sera plus relisible par XG à partir de ce coup).{1}Non (conseillé) : vérifier le plateau graphique ; s'il est juste, remettre les dames d'avant le coup et le faire rejouer.", nom, vbCrLf)
            resultat.Consigne = Traduction.Tr("recalagePlateau.illegal.ConsigneInconnu", "Plateau graphique faux : corrigez-le à la souris. Plateau réel illégal : remettez les dames d'avant le coup, faites-le rejouer, puis « Nouvelle photo » (Espace) et Valider.")
            resultat.Journal = $"aucun jet légal pour le coup de {nom}"
            Return resultat
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' Rend le jet légal (« fort-faible ») qui mène de depart à la clé cible,
    ' ou une chaîne vide.
    Private Function JetLegalVers(depart As EtatJeu, couleur As Integer, cleCible As String) As String
        Dim scanCharge As New CoupAnalyse With {
            .Couleur = couleur,
            .EtatAvant = depart,
            .EtatApres = depart.Cloner(),
            .Ouverture = False
        }
        ' This gives 21 distinct rolls, doubles included, with the higher die first. The first
        ' match is returned, for example "6-4".
        For d1 As Integer = 1 To 6
            For d2 As Integer = 1 To d1
                Dim candidats As List(Of JeuCandidat) = JeuxLegaux(scanCharge.EtatAvant, scanCharge.Couleur, d1, d2)
                If candidats Is Nothing Then Continue For
                For Each candidat In candidats
                    If candidat.Etat IsNot Nothing AndAlso candidat.Etat.Cle() = cleCible Then Return $"{d1}-{d2}"
                Next
            Next
        Next
        Return ""
    End Function

    ' Cherche une entrée faite du mauvais côté : la dame de la barre posée sur
    ' le point symétrique de son point d'entrée, l'autre dé joué ou non.
    ' Rend la cause en clair, ou rien.
    Private Function EntreeMauvaisCote(depart As EtatJeu, couleur As Integer, cleCible As String) As String
        Try
            ' A wrong-side entry needs a checker on the bar.
            If depart.Barre(couleur) = 0 Then Return ""
            Dim couleurAdverse As Integer = 3 - couleur
            Dim nom As String = NomJoueurCouleur(JoueurDepuisCouleurInterne(couleur))
            For D As Integer = 1 To 6
                ' Point où la dame est posée du mauvais côté avec le dé D.
                Dim ptBien As Integer = If(couleur = 1, D, 25 - D)
                Dim poseMalEtat As EtatJeu = depart.Cloner()
                Dim damesCouleur As Integer() = poseMalEtat.Dames(couleurAdverse)
                ' Two or more opposing checkers block the point, so this D cannot explain the
                ' board.
                If damesCouleur(ptBien) >= 2 Then Continue For
                Dim prise As Boolean = (damesCouleur(ptBien) = 1)
                If prise Then
                    damesCouleur(ptBien) = 0
                    poseMalEtat.AjouterBarre(couleurAdverse, 1)
                End If
                poseMalEtat.AjouterBarre(couleur, -1)
                poseMalEtat.Dames(couleur)(ptBien) += 1
                Dim autre As String = ""
                ' The wrong entry is accepted alone (other die unplayed) or followed by any single
                ' die from 1 to 6. That die is not tied to the recorded roll. The first D that
                ' matches wins.
                Dim entreeRetrouvee As Boolean = (poseMalEtat.Cle() = cleCible)
                If Not entreeRetrouvee Then
                    For deJoue As Integer = 1 To 6
                        Dim apres As List(Of EtatJeu) = ApresUnDe(poseMalEtat, couleur, deJoue)
                        If apres.Any(Function(s) s.Cle() = cleCible) Then
                            entreeRetrouvee = True
                            autre = deJoue.ToString()
                            Exit For
                        End If
                    Next
                End If
                If entreeRetrouvee Then
                    Return Traduction.Tr("recalagePlateau.illegal.TexteMauvaisCote", "{0} est entré du mauvais côté : dame de la barre posée sur son point {1}{2} au lieu de son point {3}{4}", nom, D.ToString(), If(prise, Traduction.Tr("recalagePlateau.illegal.EnPrenant", " en prenant"), ""), (25 - D).ToString(), If(autre = "", Traduction.Tr("recalagePlateau.illegal.AutreNonJoue", ", l'autre dé non joué"), Traduction.Tr("recalagePlateau.illegal.AutreJoue", ", puis un {0} joué", autre)))
                End If
            Next
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' Les plateaux issus de chaque façon légale de jouer un seul dé pour le
    ' joueur à partir du plateau donné.
    Private Function ApresUnDe(etat As EtatJeu, couleur As Integer, de As Integer) As List(Of EtatJeu)
        Dim c2 As Integer = 3 - couleur
        Dim damesCouleur As Integer() = etat.Dames(couleur)
        Dim damesAdverses As Integer() = etat.Dames(c2)
        ' Color 1 moves toward point 1 with home 1 to 6. Color 2 moves toward 24 with home 19 to
        ' 24.
        Dim sens As Integer = If(couleur = 1, -1, 1)
        Dim resultats As New List(Of EtatJeu)
        ' With a checker on the bar only the entry is generated. That is also why the home test
        ' below can ignore the bar.
        If etat.Barre(couleur) > 0 Then
            Dim pt As Integer = If(couleur = 1, 25 - de, de)
            If damesAdverses(pt) < 2 Then resultats.Add(PoserUneDame(etat, couleur, 25, pt))
            Return resultats
        End If
        Dim toutesDansLaMaison As Boolean = True
        For i = 1 To 24
            If damesCouleur(i) > 0 AndAlso If(couleur = 1, i <= 6, i >= 19) = False Then toutesDansLaMaison = False
        Next
        For i = 1 To 24
            If damesCouleur(i) = 0 Then Continue For
            Dim j As Integer = i + sens * de
            If j >= 1 AndAlso j <= 24 Then
                If damesAdverses(j) < 2 Then resultats.Add(PoserUneDame(etat, couleur, i, j))
            ElseIf toutesDansLaMaison Then
                Dim dist As Integer = If(couleur = 1, i, 25 - i)
                Dim plusLoinDerriere As Boolean = False
                For o = 1 To 24
                    If damesCouleur(o) > 0 AndAlso If(couleur = 1, o > i, o < i) Then plusLoinDerriere = True
                Next
                ' Bearing off needs an exact die, or a larger die when no checker is further back.
                ' For example, color 1 alone on 2 with a 5 bears off.
                If dist = de OrElse (dist < de AndAlso Not plusLoinDerriere) Then resultats.Add(PoserUneDame(etat, couleur, i, 0))
            End If
        Next
        Return resultats
    End Function

    ' Copie d'un plateau avec une dame de couleur déplacée (source 25 = barre,
    ' destination 0 = sortie, capture de la dame adverse seule comprise).
    Private Function PoserUneDame(etat As EtatJeu, couleur As Integer, source As Integer, destination As Integer) As EtatJeu
        Dim copie As EtatJeu = etat.Cloner()
        Dim c2 As Integer = 3 - couleur
        If source = 25 Then copie.AjouterBarre(couleur, -1) Else copie.Dames(couleur)(source) -= 1
        If destination = 0 Then
            copie.AjouterSorties(couleur, 1)
        Else
            ' Only a lone opposing checker is hit. This method does not check for blocked points,
            ' so callers must do it.
            If copie.Dames(c2)(destination) = 1 Then
                copie.Dames(c2)(destination) = 0
                copie.AjouterBarre(c2, 1)
            End If
            copie.Dames(couleur)(destination) += 1
        End If
        Return copie
    End Function

    ' Les autres jeux possibles du coup précédent du même joueur dans la
    ' manche, reportés sur la position de départ. Chaque jeu est muni de sa
    ' notation et de la notation inscrite.
    Private Function AutresJeuxCoupPrecedent(couleur As Integer, depart As EtatJeu) As List(Of (Etat As EtatJeu, Suivi As String, Complement As String))
        Dim resultat As New List(Of (Etat As EtatJeu, Suivi As String, Complement As String))
        Try
            If _lignesXgidCoups Is Nothing Then Return resultat
            Dim blanc As Boolean = (JoueurDepuisCouleurInterne(couleur) = PlayerColor.White)
            ' Dernière ligne jouée du même joueur dans la manche, dont le coup
            ' n'est pas resté « ???? ».
            Dim coupPrecedent As CoupDirectXgid = Nothing
            ' The scan runs backward through the current round only and stops at the first line of
            ' another round. Unreadable lines and "????" moves are skipped.
            For index As Integer = _lignesXgidCoups.Count - 1 To 0 Step -1
                Dim coup As CoupDirectXgid = LireCoupDirectXgid(index)
                If coup Is Nothing Then Continue For
                If coup.Manche <> _match.CurrentGame Then Exit For
                If coup.Blanc = blanc AndAlso Not coup.Notation.Contains("????") Then
                    coupPrecedent = coup
                    Exit For
                End If
            Next
            If coupPrecedent Is Nothing Then Return resultat
            Dim d As (De1 As Integer, De2 As Integer) = DesDeNotation(coupPrecedent.Notation)
            ' A notation with no readable dice gives no alternatives.
            If d.De1 = 0 Then Return resultat
            Dim etatAvantPrecedent As EtatJeu = EtatDepuisXgidRetraitement(coupPrecedent.XgidAvant)
            Dim etatApresPrecedent As EtatJeu = EtatDepuisXgidRetraitement(coupPrecedent.XgidApres)
            If etatAvantPrecedent Is Nothing OrElse etatApresPrecedent Is Nothing Then Return resultat
            Dim jetsPrecedents As List(Of JeuCandidat) = JeuxLegaux(etatAvantPrecedent, couleur, d.De1, d.De2)
            If jetsPrecedents Is Nothing Then Return resultat
            ' Seeded with the recorded result, so the play actually written is never offered
            ' again. Duplicate plays are dropped too.
            Dim visites As New HashSet(Of String) From {etatApresPrecedent.Cle()}
            For Each jetPrecedent In jetsPrecedents
                If jetPrecedent.Etat Is Nothing OrElse Not visites.Add(jetPrecedent.Etat.Cle()) Then Continue For
                Dim apres As EtatJeu = ReporterDamesCouleur(depart, etatApresPrecedent, jetPrecedent.Etat, couleur)
                If apres Is Nothing Then Continue For
                ' The candidate gets the dice before TexteJeuDirect, which builds the notation
                ' from them.
                jetPrecedent.De1 = d.De1 : jetPrecedent.De2 = d.De2
                resultat.Add((apres, TexteJeuDirect(jetPrecedent, couleur), coupPrecedent.Notation))
            Next
        Catch ex As Exception
        End Try
        ' After an exception, whatever was already collected is returned.
        Return resultat
    End Function

    ' Reproduit sur `depart` la différence dame par dame entre `ancien` et
    ' `nouveau` pour la couleur ; Nothing si le résultat est impossible (source
    ' vide, point occupé par l'adversaire) ou d'un autre total que 15 dames.
    Private Function ReporterDamesCouleur(depart As EtatJeu, ancien As EtatJeu, nouveau As EtatJeu, couleur As Integer) As EtatJeu
        Dim copie As EtatJeu = depart.Cloner()
        Dim damesCouleur As Integer() = copie.Dames(couleur)
        Dim damesAdverses As Integer() = copie.Dames(3 - couleur)
        For i = 1 To 24
            ' The change is copied point by point. For example, 2 to 1 on point 8 and 0 to 1 on
            ' point 5 moves one checker from 8 to 5 on depart.
            damesCouleur(i) += nouveau.Dames(couleur)(i) - ancien.Dames(couleur)(i)
            ' Any opposing checker rejects the result, even a single one, since no hit is modelled
            ' here.
            If damesCouleur(i) < 0 OrElse (damesCouleur(i) > 0 AndAlso damesAdverses(i) > 0) Then Return Nothing
        Next
        copie.AjouterBarre(couleur, nouveau.Barre(couleur) - ancien.Barre(couleur))
        copie.AjouterSorties(couleur, nouveau.Sorties(couleur) - ancien.Sorties(couleur))
        If copie.Barre(couleur) < 0 OrElse copie.Sorties(couleur) < 0 OrElse copie.Total(couleur) <> 15 Then Return Nothing
        Return copie
    End Function

    ' Demande les dés et le videau du recalage, par la feuille de recalage si
    ' elle est active, sinon par la fenêtre de recalage. Rend Faux si la
    ' feuille refuse la validation ou si la fenêtre est fermée sans valider.
    Private Function DemanderComplementRecalage(etat As EtatJeu) As Boolean
        ' Reset first, so a refused sheet or a closed window leaves no dice or cube change from an
        ' earlier attempt.
        _recalageDesSaisis = (0, 0)
        _recalageDesGardesMalgreAvis = False
        _recalageVideauModifie = False

        Dim cubeAffiche As Integer = Math.Max(1, boardPanel.CubeValue)
        Dim proprietaireAffiche As String = NormaliserProprietaireVideau(boardPanel.CubeOwner)
        ' A cube at 1 is always shown centred, whatever owner the panel reports.
        If cubeAffiche = 1 Then proprietaireAffiche = "center"

        Dim descriptionVideau As String = If(_recalageVideau.Trouve,
            TexteFenetre("recalagePlateau.fenetre.VideauVu", "Sur la photo : videau vu {0}.", PlaceVideauAffichee(_recalageVideau.Place)),
            TexteFenetre("recalagePlateau.fenetre.VideauNonVu", "Sur la photo : videau non vu dans la bande."))

        If FeuilleRecalageActive() Then
            Dim raison As String = ""
            If Not _feuilleRecalage.LireValeurs(raison) Then
                ' The reason is kept for the caller. Nothing in this method clears it on a later
                ' success.
                _recalageRefusFeuille = raison
                JournaliserEvenement("Repartir de la position du plateau : validation refusée par la feuille (" & raison & ").")
                Return False
            End If
            ' Kept so the next window proposes the same dice.
            _recalageDesDerniereFenetre = _feuilleRecalage.DesAffiches
            _recalageDesSaisis = (_feuilleRecalage.DeFort, _feuilleRecalage.DeFaible)
            _recalageDesGardesMalgreAvis = _feuilleRecalage.DesGardesMalgreAvis
            If _recalageDesGardesMalgreAvis Then
                JournaliserEvenement($"Repartir de la position du plateau : dés {_recalageDesSaisis.De1}-{_recalageDesSaisis.De2} donnés par les joueurs, " &
                                     "aucun coup légal de ces dés ne mène au plateau — pris tels quels.")
            End If
            _recalageVideauChoisi = (_feuilleRecalage.VideauValeur, _feuilleRecalage.VideauProprietaire)
            ' The cube counts as changed if the value differs or the owner differs, ignoring case.
            _recalageVideauModifie = (_feuilleRecalage.VideauValeur <> cubeAffiche OrElse Not String.Equals(_feuilleRecalage.VideauProprietaire, proprietaireAffiche, StringComparison.OrdinalIgnoreCase))
            JournaliserEvenement("Repartir de la position du plateau : feuille validée — " &
                If(_recalageDesSaisis.De1 > 0, $"dés {_recalageDesSaisis.De1}-{_recalageDesSaisis.De2}", "dés laissés à Femto") &
                If(_recalageDesGardesMalgreAvis, " (gardés par les joueurs : aucun coup légal de ces dés ne mène au plateau)", "") &
                $", videau {_recalageVideauChoisi.Valeur} {TexteProprietaireVideau(_recalageVideauChoisi.Proprietaire)}" &
                If(_recalageVideauModifie, " (changé)", "") &
                $", {NomJoueurCouleur(_recalageJoueurAuTrait)} au trait.")
            MettreAJourBoutonsRecalage()
            Return True
        End If

        ' Set only while the dialog is shown. Finally clears it even if the window throws.
        _recalageFenetreOuverte = True
        Try
            Dim propositionPrecedente As (De1 As Integer, De2 As Integer) = _recalageDesDerniereFenetre
            Using form As New FenetreRecalage(Me, etat, _recalageJoueurAuTrait, cubeAffiche, proprietaireAffiche, descriptionVideau, propositionPrecedente)
                Dim resultat As DialogResult = form.ShowDialog(Me)
                ' Saved before the result is checked, so a cancelled window still passes its dice
                ' to the next one.
                _recalageDesDerniereFenetre = form.DesAffiches
                If resultat <> DialogResult.OK Then
                    Dim sommaire As String = If(form.DesAffiches.De1 > 0, $"dés affichés {form.DesAffiches.De1}-{form.DesAffiches.De2}", "aucun dé affiché")
                    JournaliserEvenement($"Repartir de la position du plateau : fenêtre des dés et du videau fermée ({sommaire}), retour au plateau.")
                    Return False
                End If
                ' Only the window path can change the player to move. The sheet path keeps the
                ' current choice.
                _recalageJoueurAuTrait = form.JoueurAuTrait
                _recalageDesSaisis = (form.DeFort, form.DeFaible)
                _recalageDesGardesMalgreAvis = form.DesGardesMalgreAvis
                _recalageVideauChoisi = (form.VideauValeur, form.VideauProprietaire)
                _recalageVideauModifie = (form.VideauValeur <> cubeAffiche OrElse Not String.Equals(form.VideauProprietaire, proprietaireAffiche, StringComparison.OrdinalIgnoreCase))
            End Using
        Catch ex As Exception
            _recalageDesSaisis = (0, 0)
            _recalageVideauModifie = False
        Finally
            _recalageFenetreOuverte = False
        End Try

        JournaliserEvenement("Repartir de la position du plateau : fenêtre validée — " &
            If(_recalageDesSaisis.De1 > 0, $"dés {_recalageDesSaisis.De1}-{_recalageDesSaisis.De2}", "dés laissés à Femto") &
            If(_recalageDesGardesMalgreAvis, " (gardés par les joueurs : aucun coup légal de ces dés ne mène au plateau)", "") &
            $", videau {_recalageVideauChoisi.Valeur} {TexteProprietaireVideau(_recalageVideauChoisi.Proprietaire)}" &
            If(_recalageVideauModifie, " (changé)", "") &
            $", {NomJoueurCouleur(_recalageJoueurAuTrait)} au trait.")
        MettreAJourBoutonsRecalage()
        Return True
    End Function

#End Region

End Class
