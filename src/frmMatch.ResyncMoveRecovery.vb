Imports System.IO.Compression
Imports Femto.BackgammonTypes
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' Vérifie que le coup du décrochage de la période différée se retrouve sur la photo
    ''' du plateau : un jeu légal mène de la position d'avant le coup (XGID retraité) à la
    ''' position lue, les dés lus le désignent (ou il n'y a qu'un jet possible), et le videau
    ''' est vu à la place attendue. Renvoie les dés, la notation du coup et la raison.
    ''' </summary>
    Private Function CoupRetrouveSurPhotoRecalage(ByRef fort As Integer,
                                                  ByRef faible As Integer,
                                                  ByRef notation As String,
                                                  ByRef raison As String) As Boolean
        ' Every out value is cleared first, so any False return leaves the dice and notation empty
        ' and only raison filled.
        fort = 0 : faible = 0 : notation = "" : raison = ""
        ' This applies only to a resync after a disconnect where a photo has been taken, while
        ' position correction is open and neither the window nor a photo is in progress.
        If Not RecalagePlateauEnCours OrElse Not _recalageDecrochage _
                OrElse Not CorrectionPositionEnCours OrElse _recalageFenetreOuverte _
                OrElse _recalagePhotoEnCours OrElse String.IsNullOrEmpty(_recalageWarp) Then
            raison = "pas un recalage au décrochage avec photo"
            Return False
        End If
        ' Points flagged for checking block automatic validation.
        If _recalageNote <> "" Then
            raison = $"points à vérifier ({_recalageNote})"
            Return False
        End If
        If boardPanel.DoublingCubeProposed Then
            raison = "présentation du videau en cours"
            Return False
        End If
        ' The deferred period must hold exactly one move, the one played at the disconnect. With
        ' zero or several moves there is nothing to match.
        If Not DiffereEnCours() OrElse _differe.PeriodeEnCours Is Nothing _
                OrElse _differe.PeriodeEnCours.Coups.Count <> 1 Then
            raison = "pas de coup de décrochage"
            Return False
        End If
        Dim coup = _differe.PeriodeEnCours.Coups(0)
        ' Only a move still in the Prepare state is matched. A move already processed is left as
        ' it is.
        If coup Is Nothing OrElse coup.Etat <> EtatDiffere.ARetraiter Then
            raison = "coup déjà traité"
            Return False
        End If
        Dim couleur = coup.JoueurAuTrait
        ' The internal colour must be 1 or 2 and must equal the colour recorded at the disconnect.
        If (couleur <> 1 AndAlso couleur <> 2) OrElse couleur <> _recalageCouleurDecrochage Then
            raison = "joueur du coup inconnu"
            Return False
        End If
        Dim etat = EtatDuPlateauRecalage()
        ' Each side must total PasAngleModeleVideau checkers. The refusal message reports this as
        ' 15 each.
        If etat.Total(1) <> PasAngleModeleVideau OrElse etat.Total(2) <> PasAngleModeleVideau Then
            raison = "pas 15 dames par camp"
            Return False
        End If
        ' The position before the move comes from the reprocessed XGID. JetsVersPosition searches
        ' the legal plays from there that reach the position read on the photo.
        Dim etatAvant = EtatDepuisXgidRetraitement(_differe.XgidAvant(coup))
        If etatAvant Is Nothing Then
            raison = "position d'avant le coup inconnue"
            Return False
        End If
        Dim jets = JetsVersPosition(etatAvant, couleur, etat, True)
        If jets.Count = 0 Then
            raison = "aucun jeu légal ne mène à la position lue"
            Return False
        End If
        Dim des = ChiffresDes(coup.DesLus)
        Dim choisi As JeuCandidat = Nothing
        ' With two read dice, the roll is accepted only if one of its plays reaches the read
        ' position. Otherwise the possible rolls are listed in the reason.
        If des.Count >= 2 Then
            ' les dés lus désignent déjà le jeu
            Dim di = des(0), df = des(1)
            choisi = jets.FirstOrDefault(Function(j) MemeJetDes(j.De1, j.De2, di, df))
            If choisi Is Nothing Then
                raison = $"dés lus {Math.Max(di, df)}-{Math.Min(di, df)} : aucun de leurs jeux " &
                    $"ne mène à la position lue (jets possibles {String.Join(", ", jets.Select(Function(j) $"{j.De1}{j.De2}"))})"
                Return False
            End If
        ElseIf jets.Count = 1 AndAlso (des.Count = 0 OrElse des(0) = jets(0).De1 OrElse des(0) = jets(0).De2) Then
            ' un seul jeu possible (les dés lus concordent s'ils l'ont été)
            choisi = jets(0)
        Else
            ' jet incertain : le coup n'est pas validé automatiquement
            raison = $"jet incertain (dés lus « {If(coup.DesLus, "")} », " &
                $"jets possibles {String.Join(", ", jets.Select(Function(j) $"{j.De1}{j.De2}"))})"
            Return False
        End If
        ' videau : place attendue d'après son propriétaire
        Dim couleurVideau = If(boardPanel.CubeOwner, "center").ToLower()
        Dim placeVideau = If(Not _orientationNormaleConfirmee, "bas", "haut")
        Select Case couleurVideau
            Case "white" : placeVideau = If(Not _orientationNormaleConfirmee, "bas", "haut")
            Case "black" : placeVideau = If(Not _orientationNormaleConfirmee, "haut", "bas")
            Case Else : placeVideau = "centre"
        End Select
        ' The photo only contradicts the expectation when the cube was found at a known place. A
        ' cube that was not found, or was found at another place, does not block.
        If _recalageVideau.Trouve AndAlso {"centre", "haut", "bas"}.Contains(_recalageVideau.Place) _
                AndAlso _recalageVideau.Place <> placeVideau Then
            raison = $"videau vu en {_recalageVideau.Place}, attendu en {placeVideau}"
            Return False
        End If
        ' The dice are stored high first. For example, a play with 2 and 6 gives fort 6 and faible
        ' 2.
        fort = Math.Max(choisi.De1, choisi.De2)
        faible = Math.Min(choisi.De1, choisi.De2)
        notation = TexteJeuDirect(choisi, couleur)
        raison = If(des.Count >= 2, "dés lus", "seul jet possible")
        Return True
    End Function

    ''' <summary>
    ''' Si le coup du décrochage se retrouve sur la photo, le valider sans attendre la
    ''' pendule : les dés du coup retrouvé sont saisis, le videau n'est pas modifié et le
    ''' joueur suivant reçoit le trait.
    ''' </summary>
    Private Sub ValiderRecalageSiCoupRetrouve()
        Dim fort As Integer, faible As Integer
        Dim notation As String = "", raison As String = ""
        If Not CoupRetrouveSurPhotoRecalage(fort, faible, notation, raison) Then
            Exit Sub
        End If
        ' Le coup retrouvé est celui du joueur du décrochage, le coup suivant sera joué par l'autre.
        Dim couleur = JoueurDepuisCouleurInterne(_recalageCouleurDecrochage)
        ' The internal colours are 1 and 2, so 3 minus one colour gives the other: 1 gives 2, and
        ' 2 gives 1.
        Dim suivant = JoueurDepuisCouleurInterne(3 - _recalageCouleurDecrochage)
        ' Saisie des dés (fort/faible) et du joueur au trait : on ne touche pas au videau
        _recalageDesSaisis = (fort, faible)
        _recalageDesGardesMalgreAvis = False
        _recalageVideauModifie = False
        _recalageJoueurAuTrait = suivant
        JournaliserEvenement($"Repartir de la position du plateau : coup de {NomJoueurCouleur(couleur)} retrouvé sur la photo " &
            $"« {notation} » ({raison}), validé sans attendre la pendule.")
        ' This flag makes FinRecalagePlateau skip the complement dialog. Finally clears it even if
        ' validation throws, so a later manual validation asks again.
        _recalageValidationAuto = True
        Try
            Edition_Commande(Me, "valider")
        Finally
            _recalageValidationAuto = False
        End Try
        ' Si le recalage est terminé, on annonce le coup inscrit et le joueur au trait.
        If Not RecalagePlateauEnCours Then
            AfficherAlerteJeu(Traduction.Tr("recalagePlateau.alerte.ValideSansAttendre",
                "Coup de {0} retrouvé sur la photo : « {1} » inscrit. {2} au trait.",
                NomJoueurCouleur(couleur), notation, NomJoueurCouleur(_joueurActif)), 6000, False)
        End If
    End Sub

    ''' <summary>
    ''' Donne la main au joueur contraire (pendant le recalage).
    ''' </summary>
    Private Sub ChangerJoueurAuTraitRecalage()
        If Not RecalagePlateauEnCours Then Exit Sub
        _recalageJoueurAuTrait = If(_recalageJoueurAuTrait = PlayerColor.White,
            PlayerColor.Black, PlayerColor.White)
        AfficherMessageRecalage()
    End Sub

    ''' <summary>
    ''' Appui sur une pendule pendant le recalage : le trait passe à l'adversaire de celui
    ''' qui a appuyé.
    ''' </summary>
    Private Sub AppuiPenduleRecalage(ByVal sender As Object)
        ' Presses are ignored while a photo is being taken or the window is open.
        If Not RecalagePlateauEnCours OrElse _recalagePhotoEnCours OrElse _recalageFenetreOuverte Then Exit Sub
        Dim couleur = JoueurDePendule(TryCast(sender, Control))
        ' A press from a control that is not tied to a player changes nothing.
        If couleur <> PlayerColor.White AndAlso couleur <> PlayerColor.Black Then Exit Sub
        _recalageJoueurAuTrait = If(couleur = PlayerColor.White, PlayerColor.Black, PlayerColor.White)
        ' La feuille de recalage suit le trait
        If FeuilleRecalageActive() Then _feuilleRecalage.SynchroniserTrait()
        ' Pendant la correction de position, l'appui sur la pendule valide aussi
        If CorrectionPositionEnCours Then Edition_Commande(Me, "valider")
    End Sub

    ''' <summary>
    ''' Fin du recalage du plateau : si la position est validée (15 dames par camp, photo
    ''' prise, complément accepté), elle est expliquée par les derniers coups inscrits puis
    ''' installée. Sinon, on retourne dans la correction.
    ''' </summary>
    Private Sub FinRecalagePlateau(ByVal validee As Boolean)
        If Not RecalagePlateauEnCours Then Exit Sub
        If Not validee Then
            TerminerRecalagePlateau(False)
            Exit Sub
        End If
        Dim etat = EtatDuPlateauRecalage()
        ' If either side is off the count, correction reopens with FinRecalagePlateau as its
        ' callback again. The user can repeat this until both counts are right.
        If etat.Total(1) <> PasAngleModeleVideau OrElse etat.Total(2) <> PasAngleModeleVideau Then
            ' On retourne dans la correction, et on rappelle pourquoi
            Dim refus = Traduction.Tr("recalagePlateau.refus15",
                "Position refusée : {0} a {1} dame(s), {2} en a {3} (15 chacun). Corrigez le plateau, puis validez.",
                NomJoueurCouleur(PlayerColor.White), etat.Total(1).ToString(),
                NomJoueurCouleur(PlayerColor.Black), etat.Total(2).ToString())
            JournaliserEvenement($"Repartir de la position du plateau : {refus}")
            CommencerCorrectionPositionDepart(Nothing, AddressOf FinRecalagePlateau)
            AfficherMessageRecalage()
            AlerteRecalage(refus, 0, False)
            Exit Sub
        End If
        If String.IsNullOrEmpty(_recalageWarp) Then
            ' Pas de photo du plateau prise : la validation n'est acceptée qu'après une
            ' nouvelle photo
            CommencerCorrectionPositionDepart(Nothing, AddressOf FinRecalagePlateau)
            AfficherMessageRecalage()
            AlerteRecalage(Traduction.Tr("recalagePlateau.refusSansPhoto",
                "Pas encore de photo : « Nouvelle photo » (ou Espace), puis validez."), 0, False)
            Exit Sub
        End If
        ' Hors validation automatique, l'utilisateur complète le recalage (dés, videau)
        If Not _recalageValidationAuto AndAlso Not DemanderComplementRecalage(etat) Then
            CommencerCorrectionPositionDepart(Nothing, AddressOf FinRecalagePlateau)
            ' The read state is written back to the board, so correction resumes from it.
            EcrireEtatSurPlateauRecalage(etat)
            AfficherMessageRecalage()
            ' On motive le refus
            If _recalageRefusFeuille <> "" Then
                AlerteRecalage(_recalageRefusFeuille, 0, False)
                ' The refusal reason is shown once and then cleared, so a later refusal does not
                ' repeat it.
                _recalageRefusFeuille = ""
            End If
            Exit Sub
        End If
        _recalageExplication = Nothing
        ' When the deferred period holds the disconnect move, InstallerPositionRecalee handles it
        ' and _recalageExplication stays Nothing.
        Dim coupTrouve = DiffereEnCours() AndAlso _differe.PeriodeEnCours IsNot Nothing _
            AndAlso _differe.PeriodeEnCours.Coups.Count = 1
        If Not coupTrouve Then
            ' The last move is attributed to the opponent of the player now on turn.
            Dim couleur = If(_recalageJoueurAuTrait = PlayerColor.White, PlayerColor.Black, PlayerColor.White)
            _recalageExplication = ExpliquerParDernierCoup(etat, couleur)
            If _recalageExplication.Statut = "introuvable" Then
                ' Une position inexplicable par les coups inscrits ne bloque pas le recalage :
                ' on le note simplement au journal.
                JournaliserEvenement("Repartir de la position du plateau : position inexplicable par les coups inscrits " &
                    $"({_recalageExplication.Texte}) — position des joueurs gardée sans question (dernière ligne « À vérifier »).")
            End If
        End If
        InstallerPositionRecalee(etat)
        TerminerRecalagePlateau(True)
    End Sub

    ''' <summary>
    ''' Explique la position recalée par le dernier coup inscrit de chaque joueur dont la
    ''' position a changé (ou dont les dés ont été saisis) : cherche un jet compatible avec la
    ''' position lue. Statut « inchange », « trouve » ou « introuvable ».
    ''' </summary>
    Private Function ExpliquerParDernierCoup(ByVal etat As EtatJeu, ByVal joueurDernierCoup As PlayerColor) As ExplicationRecalage
        Dim explication As New ExplicationRecalage()
        Try
            ' If the move lines or the previous state are missing, an empty explanation is
            ' returned.
            If _lignesXgidCoups Is Nothing OrElse etat Is Nothing OrElse _etatPrecedent Is Nothing Then
                Return explication
            End If
            Dim etatAvant = EtatJeuDepuisReference(_etatPrecedent, _barrePrecedente, _sortiesPrecedentes)
            If etatAvant Is Nothing Then
                Return explication
            End If
            ' Typed dice (Item1 > 0) tie the check to the last mover's colour even when that
            ' player's checkers did not move. A value of 0 means no dice were typed.
            Dim couleurDes = If(_recalageDesSaisis.Item1 > 0, CouleurInterne(joueurDernierCoup), 0)
            ' Same position key and no typed dice: there is nothing to explain.
            If etatAvant.Cle() = etat.Cle() AndAlso couleurDes = 0 Then
                explication.Statut = "inchange"
                Return explication
            End If
            Dim details As New List(Of String)
            Dim tousTrouves = True
            For couleur = 1 To 2
                Dim memePosition = MemePositionCouleur(etatAvant, etat, couleur)
                ' A colour is examined when its checkers moved, or when dice were typed for it.
                If Not memePosition OrElse couleur = couleurDes Then
                    Dim joueur = JoueurDepuisCouleurInterne(couleur)
                    Dim cc As New CoupACorrigerRecalage With {.Couleur = couleur, .Nom = NomJoueurCouleur(joueur)}
                    cc.Coup = DernierCoupInscritCouleur(joueur)
                    Dim desSaisis = (0, 0)
                    If couleur = couleurDes Then desSaisis = _recalageDesSaisis
                    If memePosition Then
                        ' Position inchangée : rien à corriger si les dés saisis sont ceux du coup
                        If cc.Coup Is Nothing Then Continue For
                        Dim desCoup = DesDeNotation(cc.Coup.Notation)
                        If MemeJetDes(desCoup.Item1, desCoup.Item2, desSaisis.Item1, desSaisis.Item2) Then Continue For
                    End If
                    explication.Coups.Add(cc)
                    If cc.Coup Is Nothing Then
                        tousTrouves = False
                        details.Add($"{cc.Nom} : aucun coup à rejouer dans la manche")
                    Else
                        cc.Avant = EtatDepuisXgidRetraitement(cc.Coup.XgidAvant)
                        cc.Apres = EtatDepuisXgidRetraitement(cc.Coup.XgidApres)
                        ' The recorded after-position is shifted by the difference between the
                        ' previous state and the read state, for this colour only. This gives the
                        ' position the last move must have reached.
                        Dim apresCorrige As EtatJeu = If(cc.Avant Is Nothing OrElse cc.Apres Is Nothing, Nothing,
                            EtatPlusDifference(cc.Apres, etatAvant, etat, New Integer() {couleur}))
                        If apresCorrige Is Nothing Then
                            tousTrouves = False
                            details.Add($"{cc.Nom} « {cc.Coup.Notation} » : position incompatible")
                        Else
                            Dim jeux = JetsVersPosition(cc.Avant, couleur, apresCorrige, True)
                            For Each jeu In jeux
                                cc.Jets.Add($"{jeu.De1}{jeu.De2}")
                            Next
                            If jeux.Count = 0 Then
                                tousTrouves = False
                                details.Add($"{cc.Nom} « {cc.Coup.Notation} » : aucun jeu des 21 jets")
                            Else
                                Dim desNotation = DesDeNotation(cc.Coup.Notation)
                                ' Read dice count only for the player of the last move. The other
                                ' colour gets an empty list.
                                Dim desLus = If(joueur = joueurDernierCoup, _recalageDesLus, New List(Of Integer))
                                Dim douteux = False
                                Dim motif = ""
                                Dim retenu = ChoisirJetRecalage(jeux, desSaisis, desNotation, desLus, douteux, motif)
                                If retenu Is Nothing Then
                                    tousTrouves = False
                                    details.Add($"{cc.Nom} « {cc.Coup.Notation} » : aucun jeu de {desSaisis.Item1}-{desSaisis.Item2} " &
                                        $"(jets possibles {String.Join(", ", cc.Jets)})")
                                Else
                                    cc.Douteux = douteux
                                    cc.Jeu = retenu
                                    details.Add($"{cc.Nom} « {cc.Coup.Notation} » : jets possibles {String.Join(", ", cc.Jets)}, " &
                                        $"retenu {retenu.De1}{retenu.De2} ({motif})" & If(cc.Douteux, " (à vérifier)", ""))
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' No move to correct means unchanged. A single failure for either colour makes the
            ' whole status "introuvable".
            explication.Statut = If(explication.Coups.Count = 0, "inchange", If(tousTrouves, "trouve", "introuvable"))
            explication.Texte = String.Join(" ; ", details)
        Catch ex As Exception
            Return New ExplicationRecalage()
        End Try
        Return explication
    End Function

    ''' <summary>
    ''' Installe la position recalée : joueur au trait, coups réécrits d'après l'explication,
    ''' état de référence, videau, XGID et période différée ; le tout est noté au journal.
    ''' </summary>
    Private Sub InstallerPositionRecalee(ByVal etat As EtatJeu)
        Dim couleur = _recalageJoueurAuTrait
        _nombreRecalagesMatch += 1
        ' The statistic is credited to the disconnect player if there was a disconnect, otherwise
        ' to the opponent of the player on turn.
        CompterActionStatistique(ActionStatistique.Recalage,
                                 If(_recalageDecrochage,
                                    JoueurDepuisCouleurInterne(_recalageCouleurDecrochage),
                                    If(couleur = PlayerColor.White, PlayerColor.Black, PlayerColor.White)))
        ' Le coup du décrochage de la période différée, s'il y en a un
        Dim coupTrouve = DiffereEnCours() AndAlso _differe.PeriodeEnCours IsNot Nothing _
            AndAlso _differe.PeriodeEnCours.Coups.Count = 1
        Dim notationCoup = If(coupTrouve, RetrouverCoupDeLaPeriode(_differe.PeriodeEnCours.Coups(0), etat), "")
        ' When the disconnect move is found, the turn goes to the other player whatever the window
        ' chose. The change is logged only if it differs from the window's choice.
        If _recalageDecrochage AndAlso notationCoup <> "" AndAlso
           _recalageCouleurDecrochage >= 1 AndAlso _recalageCouleurDecrochage <= 2 Then
            ' Le coup inscrit est celui du joueur du décrochage : le trait passe au joueur suivant.
            Dim suivant = JoueurDepuisCouleurInterne(3 - _recalageCouleurDecrochage)
            If couleur <> suivant Then
                JournaliserEvenement($"Repartir de la position du plateau : coup de {NomJoueurCouleur(JoueurDepuisCouleurInterne(_recalageCouleurDecrochage))} " &
                    $"inscrit « {notationCoup} » : {NomJoueurCouleur(suivant)} au trait " &
                    $"(la fenêtre donnait {NomJoueurCouleur(couleur)}).")
            End If
            couleur = suivant
            _recalageJoueurAuTrait = couleur
        End If
        Dim explication = _recalageExplication
        ' notEstAjoutee stays True only when the last row needs no "À vérifier" mark. It starts
        ' True when the move was found or nothing changed.
        Dim notEstAjoutee = coupTrouve OrElse (explication IsNot Nothing _
            AndAlso explication.Statut = "inchange")
        Dim infosCoups As New List(Of String)
        ' Moves are rewritten only when every examined colour got an explaining play.
        If Not coupTrouve AndAlso explication IsNot Nothing AndAlso explication.Statut = "trouve" Then
            notEstAjoutee = True
            Dim enChaine = False
            ' Réécriture des coups dont la notation ou les dés ne correspondent pas au jeu retenu
            For Each cc In explication.Coups
                If cc.Jeu Is Nothing OrElse cc.Coup Is Nothing Then Continue For
                Try
                    Dim notationAprecorriger = TexteJeuDirect(cc.Jeu, cc.Couleur)
                    Dim jets = DesDeNotation(cc.Coup.Notation)
                    Dim jetsCorriges = DesDeNotation(notationAprecorriger)
                    ' A move is rewritten when its notation or its dice differ from the retained
                    ' play. Matching moves still get their later XGID lines shifted.
                    If Not MemeNotation(notationAprecorriger, cc.Coup.Notation) _
                        OrElse Not MemeJetDes(jets.Item1, jets.Item2, jetsCorriges.Item1, jetsCorriges.Item2) Then
                        Dim recrite = RecrireCoupDuDirect(cc.Coup, cc.Couleur, cc.Jeu, cc.Avant,
                                                          lvMoves.Items.Count - 1, True)
                        ' If the rewrite returns Nothing, the last row is left to be checked.
                        If recrite Is Nothing Then
                            notEstAjoutee = False
                            Continue For
                        End If
                        infosCoups.Add($"« {cc.Coup.Notation} » -> « {recrite} »" & If(cc.Douteux, " (à vérifier)", ""))
                    End If
                    ' The lines from IndexEntete + 3 to the last line are shifted from the
                    ' recorded after-position to the retained one. The XGID file is written once
                    ' after the loop, and only if some line changed.
                    If DecalerLignesXgid(cc.Coup.IndexEntete + 3, _lignesXgidCoups.Count - 1,
                                         cc.Apres, cc.Jeu.Etat, cc.Couleur) > 0 Then enChaine = True
                    ' Un coup incertain est surligné dans la liste des coups
                    If cc.Douteux Then
                        Dim lvItemDouteux = LigneListeDuCoup(cc.Coup, lvMoves.Items.Count - 1, True)
                        If lvItemDouteux IsNot Nothing Then
                            lvItemDouteux.BackColor = Color.MistyRose
                            If lvItemDouteux.SubItems.Count > 5 Then _
                                lvItemDouteux.SubItems(5).Text = Traduction.Tr("correctionPosition.aVerifier", "À vérifier")
                        End If
                    End If
                Catch ex As Exception
                    notEstAjoutee = False
                End Try
            Next
            If enChaine Then
                Try
                    EcrireFichierXgidCoups()
                Catch ex As Exception
                End Try
            End If
        End If
        ' The previous state and its saved copy both take the new position, so the next
        ' comparisons start from it.
        _etatPrecedent = etat.VersDictionnaire()
        _barrePrecedente = (etat.BarreClair, etat.BarreFoncee)
        _sortiesPrecedentes = (etat.SortiesClair, etat.SortiesFoncee)
        _etatPrecedentSauvegarde = etat.VersDictionnaire()
        _barrePrecedenteSauvegarde = _barrePrecedente
        _sortiesPrecedentesSauvegarde = _sortiesPrecedentes
        AppliquerEtatAuPlateau(etat)
        ' The snapshot is taken after the board is applied, so the next move is measured from the
        ' resynced position.
        _snapshotAvantCoup = _boardManager.CloneSnapshot()
        ' Plus rien à se rappeler des marques et dernières saisies
        _ecartsPlateauLive = Nothing
        _ecartsPlateauLiveSauvegarde = Nothing
        _dernierJoueurTraite = PlayerColor.Aucun
        _dernierEtaitPremierCoup = False
        _coupRefusePourCouleur = 0
        _repriseDesDouteuxDemandeePour = 0
        _forcerMeilleurJeuProchaineAnalyse = False
        _refusLieAuxDes = False
        _appuiPhotoImpossible = PlayerColor.Aucun
        _presentationRefuseePour = PlayerColor.Aucun
        ' Les dés sont effacés du plateau
        boardPanel.Dice1Value = 0
        boardPanel.Dice2Value = 0
        ' The turn is set in the move manager, the active player and the clock highlight together.
        ' The delay restarts from its initial value.
        _moveManager.SetCurrentPlayer(couleur)
        _joueurActif = couleur
        boardPanel.ActivePlayer = _joueurActif
        _delayRestant = _delayInitial
        UpdateClockHighlight()
        ' Videau : remis à la valeur choisie s'il a été réglé pendant le recalage
        Dim infoVideau = ""
        ' A cube set during the resync overrides the board and marks the last row for checking. A
        ' missed double has to be added to the .mat by hand.
        If _recalageVideauModifie Then
            Dim videauAvant = String.Format("{0} {1}", boardPanel.CubeValue, TexteProprietaireVideau(If(boardPanel.CubeOwner, "center")))
            boardPanel.CubeValue = _recalageVideauChoisi.Item1
            boardPanel.CubeOwner = _recalageVideauChoisi.Item2
            infoVideau = $", videau remis à {_recalageVideauChoisi.Item1} {TexteProprietaireVideau(_recalageVideauChoisi.Item2)} " &
                $"(avant : {videauAvant} ; « Doubles / Takes » à ajouter au .mat si un videau a été manqué)"
            notEstAjoutee = False
        End If
        Dim infoDes = If(_recalageDesSaisis.Item1 > 0,
            $", dés tapés {_recalageDesSaisis.Item1}-{_recalageDesSaisis.Item2}", "")
        ' Place attendue du videau d'après son propriétaire
        Dim couleurVideau = If(boardPanel.CubeOwner, "center").ToLower()
        Dim placeVideau = If(Not _orientationNormaleConfirmee, "bas", "haut")
        Select Case couleurVideau
            Case "white" : placeVideau = If(Not _orientationNormaleConfirmee, "bas", "haut")
            Case "black" : placeVideau = If(Not _orientationNormaleConfirmee, "haut", "bas")
            Case Else : placeVideau = "centre"
        End Select
        ' La place vue sur la photo sert de référence si elle est connue
        Dim placeRetenue As String
        ' A cube changed by hand ignores the photo reading and uses the place deduced from its
        ' owner.
        If Not _recalageVideauModifie AndAlso _recalageVideau.Trouve _
                AndAlso {"centre", "haut", "bas"}.Contains(_recalageVideau.Place) Then
            placeRetenue = _recalageVideau.Place
            _videauBandePhoto = _recalageVideau
        Else
            placeRetenue = placeVideau
        End If
        _placeVideauReference = placeRetenue
        _photosNormalesVideauAbsent = 0
        MemoriserPhotoAvantCoup(_recalageWarp, "repartir de la position du plateau", True)
        Dim xgid As String = ""
        Try
            xgid = CaptureCurrentXGID(couleur)
            txtXGID.Text = xgid
            NoterPositionRecaleePourXgid(xgid)
        Catch ex As Exception
        End Try
        ' The deferred period is resynchronised with the new XGID and the photo taken for the
        ' resync. The notation and snapshot kept from the disconnect are then dropped.
        If DiffereEnCours() Then
            Try
                Using zoom = LireWarp(_recalageWarp)
                    _differe.Resynchroniser(xgid, zoom)
                End Using
            Catch ex As Exception
            End Try
            _notationAvantDecrochage = Nothing
            _instantaneDiffere = Nothing
        End If
        OublierIndicesPhoto()
        RafraichirAffichageDiffere()
        ' The last row is marked "À vérifier" unless the position was explained or matched without
        ' any manual cube change.
        If Not notEstAjoutee AndAlso lvMoves.Items.Count > 0 Then
            Dim lvItemRecoloie = lvMoves.Items(lvMoves.Items.Count - 1)
            lvItemRecoloie.BackColor = Color.MistyRose
            If lvItemRecoloie.SubItems.Count > 5 Then
                lvItemRecoloie.SubItems(5).Text = Traduction.Tr("correctionPosition.aVerifier", "À vérifier")
            End If
        End If
        JournaliserEvenement($"Repartir de la position du plateau : recalage n° {_nombreRecalagesMatch} du match, position validée ({xgid}), " &
            $"{NomJoueurCouleur(couleur)} au trait, videau en {placeRetenue}" & If(_recalageVideauModifie, "", If(_recalageVideau.Trouve, "", " (déduit)")) &
            infoVideau & infoDes &
            If(coupTrouve,
                If(notationCoup <> "", $", coup retrouvé « {notationCoup} »",
                    ", coup non retrouvé (« ???? » à retraiter en fin de match)"),
                "") &
            If(_recalageCoupIllegalInscrit <> "",
                $" (coup incomplet ou illégal inscrit tel que joué, ligne « À vérifier » : « {_recalageCoupIllegalInscrit} »)", "") &
            If(infosCoups.Count > 0,
                ", coup(s) réécrit(s) " & String.Join(", ", infosCoups),
                If(explication IsNot Nothing AndAlso explication.Statut = "introuvable", ", position inexplicable par les coups inscrits (.mat à corriger à la main)",
                If(explication IsNot Nothing AndAlso explication.Statut = "inchange", ", notation inchangée", ""))) & ".")
    End Sub

End Class
