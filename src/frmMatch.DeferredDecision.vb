' Follows a backgammon game read from photos through a "différé" mode: when the engine cannot
' confirm a move, the form keeps a hypothesis position, a beam of candidate positions, or an
' anchor position rebuilt entirely from the photo's detections. Before each move,
' MemoriserNotationAvantCoup and MemoriserDiffereAvantCoup take snapshots, and the matching
' Restaurer methods put them back if the move is cancelled. DeciderEtConvertirDiffere routes each
' engine result to DeciderParFaisceau or keeps the beam for the next move. MettreEnDiffere turns a
' result into a deferred move and decides between end of game and unhooking. Checker arrays are
' read on points 1 to 24, and PasAngleModeleVideau serves as the full checker count per colour.
Partial Public Class frmMatch
    Inherits Form

#Region "Membres"

    ' Différé (Phase B)
    ' Instantané du différé pris avant le coup : base à restaurer si le coup est annulé.
    ' Faisceau d'hypothèses du différé : plusieurs positions suivies en parallèle,
    ' départagées par l'écart à la photo et par la pénalité de dés.
    ' Copie du faisceau d'avant-coup, restaurée quand le coup est annulé.
    Private _faisceauAvantCoup As List(Of NoeudFaisceau)
    ' Dernière clé de départ gardée pendant des coups « aucun déplacement vu ».
    ''' <summary>
    ''' These detections come from the previous photo. Corrections require a second, matching photo.
    ''' </summary>
    ' Private _detectionPhotoDiffere As (detecteClair As Integer(), detecteFonce As Integer(), inconnus As Integer())

#End Region

#Region "Différé (Phase B)"

    ''' <summary>
    ''' Returns one entry per move of the current deferred period, or an empty list when no deferral
    ''' is running. Dice come from the read text: for "5-3" the values are 5 and 3, for "6" they are
    ''' 6 and 0, and for a null text both are 0.
    ''' </summary>
    Private Function CoupsDifferesPourRattrapage() As List(Of CoupDifferePourRattrapage)
        Dim coups As New List(Of CoupDifferePourRattrapage)
        If Not DiffereEnCours() Then Return coups
        For Each coup As CoupDiffere In _differe.PeriodeEnCours.Coups
            ' Only the characters 1 to 6 are kept, so separators and misread symbols drop out;
            ' AscW(ch) - 48 turns the digit character into its value.
            Dim des = If(coup.DesLus, "").Where(Function(ch) ch >= "1"c AndAlso ch <= "6"c).Select(Function(ch) AscW(ch) - 48).ToList()
            Dim de1 = If(des.Count >= 1, des(0), 0)
            Dim de2 = If(des.Count >= 2, des(1), 0)
            coups.Add(New CoupDifferePourRattrapage With {.Couleur = coup.JoueurAuTrait, .De1 = de1, .De2 = de2})
        Next
        Return coups
    End Function

    ''' <summary>
    ''' The catch-up flag and the move list are always filled; the counters, previous-photo
    ''' detections, anchor, home flags and beam are copied in only while a deferral is running, and
    ''' otherwise stay at their defaults.
    ''' </summary>
    Private Function PreparerContexteDiffere() As ContexteDiffere
        Dim ctx As New ContexteDiffere With {.EnDiffere = DiffereEnCours()}
        ctx.RattrapageAutorise = PeutTenterRattrapage()
        ctx.CoupsDifferes = CoupsDifferesPourRattrapage()
        If ctx.EnDiffere Then
            ctx.ConformesConsecutifs = _conformesConsecutifs
            ctx.AcceptablesConsecutifs = _acceptablesConsecutifs
            ctx.PrecedenteClair = _detectionPhotoDiffere.Clair
            ctx.PrecedenteFonce = _detectionPhotoDiffere.Fonce
            ' The anchor is cloned, so changes made through ctx.Ancre do not reach
            ' _ancreCandidate.
            ctx.Ancre = If(_ancreCandidate Is Nothing, Nothing, _ancreCandidate.Cloner())
            ctx.MaisonClair = _maisonPhotoPrecedenteClair
            ctx.MaisonFoncee = _maisonPhotoPrecedenteFoncee
            ' The beam list is passed by reference, not copied.
            ctx.Faisceau = _faisceau
            ctx.NotationAvantDecrochageConnue = _notationAvantDecrochage IsNot Nothing
        End If
        Return ctx
    End Function

    ''' <summary>Mémorise, dans _notationAvantDernierCoup, la notation et le plateau d'avant le coup
    ''' à venir : lignes du .mat, ligne de Blanc en attente, numéro du tour, liste des coups (nombre
    ''' de lignes et copie de la dernière), nombre de lignes du .xgid.</summary>
    Private Sub MemoriserNotationAvantCoup()
        ' The row count is taken before the move is written, so the restore can cut the list back
        ' to this length.
        Dim nombreLignes As Integer = lvMoves.Items.Count
        _notationAvantDernierCoup = New InstantaneNotation With {
            .Lignes = New List(Of String)(_gameLines),
            .EnAttente = _pendingWhiteLine,
            .NumeroTour = _turnNumber,
            .NombreLignes = nombreLignes,
            .DerniereLigne = If(nombreLignes > 0, CType(lvMoves.Items(nombreLignes - 1).Clone(), ListViewItem), Nothing),
            .NombreLignesXgid = _lignesXgidCoups.Count,
            .PlateauAvant = If(_boardManager Is Nothing, Nothing, _boardManager.CloneSnapshot()),
            .PremierCoupXgidDeManche = _premierCoupXgidDeManche}
    End Sub

    ''' <summary>Remet la notation et le plateau mémorisés dans _notationAvantDernierCoup. La dernière
    ''' ligne de la liste est réécrite sur place (d'autres mémoires la désignent). Les fichiers sont
    ''' réécrits par l'appelant ou au coup suivant.</summary>
    Private Sub RestaurerNotationAvantCoup()
        Dim n As InstantaneNotation = _notationAvantDernierCoup
        If n Is Nothing Then Return
        ' Drops every row added since the snapshot; the list is only shortened here, never
        ' lengthened.
        While lvMoves.Items.Count > n.NombreLignes
            lvMoves.Items.RemoveAt(lvMoves.Items.Count - 1)
        End While
        ' The last row is rewritten only when the list is back to exactly the saved length. Extra
        ' subitems are trimmed first, then each saved text is copied or appended: a live row with
        ' 5 subitems and a saved one with 3 ends with 3 subitems holding the saved texts.
        If n.DerniereLigne IsNot Nothing AndAlso lvMoves.Items.Count = n.NombreLignes Then
            Dim ligne As ListViewItem = lvMoves.Items(lvMoves.Items.Count - 1)
            While ligne.SubItems.Count > n.DerniereLigne.SubItems.Count
                ligne.SubItems.RemoveAt(ligne.SubItems.Count - 1)
            End While
            For i As Integer = 0 To n.DerniereLigne.SubItems.Count - 1
                If i < ligne.SubItems.Count Then ligne.SubItems(i).Text = n.DerniereLigne.SubItems(i).Text Else ligne.SubItems.Add(n.DerniereLigne.SubItems(i).Text)
            Next
            ligne.Tag = n.DerniereLigne.Tag
            ligne.BackColor = n.DerniereLigne.BackColor
        End If
        _gameLines.Clear()
        _gameLines.AddRange(n.Lignes)
        _pendingWhiteLine = n.EnAttente
        _turnNumber = n.NumeroTour
        ' The .xgid move lines are cut back to the saved count, never extended.
        If _lignesXgidCoups.Count > n.NombreLignesXgid Then
            _lignesXgidCoups.RemoveRange(n.NombreLignesXgid, _lignesXgidCoups.Count - n.NombreLignesXgid)
        End If
        ' The partial moves and dice of the current turn are discarded, because the restored board
        ' precedes them.
        _currentTurnMoves.Clear()
        _currentTurnDice = ""
        If n.PlateauAvant IsNot Nothing AndAlso _boardManager IsNot Nothing Then
            _boardManager.RestoreSnapshot(n.PlateauAvant)
            ' The "before move" snapshot is taken again from the restored board, so it matches the
            ' position that has just been put back.
            _snapshotAvantCoup = _boardManager.CloneSnapshot()
        End If
        _premierCoupXgidDeManche = n.PremierCoupXgidDeManche
    End Sub

    ''' <summary>
    ''' Saves the deferred state together with a reference to the current beam list, not a copy of
    ''' it; nothing happens when no deferral object exists.
    ''' </summary>
    Private Sub MemoriserDiffereAvantCoup()
        If _differe IsNot Nothing Then
            _instantaneDiffere = _differe.PrendreInstantane()
            _faisceauAvantCoup = _faisceau
        End If
    End Sub

    Private Sub RestaurerDiffereAvantCoup()
        If _differe IsNot Nothing AndAlso _instantaneDiffere IsNot Nothing Then
            Try
                _differe.RestaurerInstantane(_instantaneDiffere)
            Catch ex As Exception
            End Try
            ' Clearing the snapshot makes a second call do nothing until MemoriserDiffereAvantCoup
            ' runs again.
            _instantaneDiffere = Nothing
            ' If the restored state is no longer deferred, the notation kept from before unhooking
            ' and the beam are both dropped; otherwise the beam from before the move comes back.
            If Not _differe.EnDiffere Then
                _notationAvantDecrochage = Nothing
            End If
            _faisceau = If(_differe.EnDiffere, _faisceauAvantCoup, Nothing)
            RafraichirAffichageDiffere()
        End If
    End Sub

    ''' <summary>
    ''' Returns a deferred decision string, or "" when no decision is taken. The "Aucun déplacement
    ''' vu" refusal is tested first because it has its own path even while a deferral is running;
    ''' every other result goes through DeciderParFaisceau, with True during a deferral and with
    ''' False only for refused or failed results outside one.
    ''' </summary>
    Private Function DeciderEtConvertirDiffere(resultat As ResultatEtatApplicatif, lignes As List(Of String), ctx As ContexteDiffere, couleurJoueur As Integer, desLus As List(Of Integer)) As String
        If resultat Is Nothing OrElse ctx Is Nothing Then Return ""
        Dim message = If(resultat.Message, "")
        If resultat.Statut = "CoupRefuse" AndAlso message.StartsWith("Aucun déplacement vu", StringComparison.Ordinal) Then
            ' During a deferral, a photo on which one colour has no checkers left is handled as a
            ' deferred move despite the refusal, so that a possible end of game can be put to the
            ' players.
            If ctx.EnDiffere AndAlso UneCouleurSansDameSurPhoto(resultat, couleurJoueur) Then
                lignes.Add("")
                lignes.Add("FIN DE MANCHE POSSIBLE : « aucun déplacement vu » pendant le différé, mais une couleur n'a plus aucune dame sur la photo — photo traitée comme un coup en différé (fin de manche, question aux joueurs).")
                Return DeciderParFaisceau(resultat, lignes, ctx, couleurJoueur, desLus, True)
            End If
            ' Otherwise the beam is advanced from its starting positions under the read dice. The
            ' result stays "" either way, but the advanced beam is stored on the result for the
            ' next photo.
            Dim depart = DepartFaisceau(resultat, lignes, ctx, ctx.EnDiffere, couleurJoueur)
            If depart.Count > 0 Then
                Dim suivant = AvancerFaisceau(depart, couleurJoueur, desLus, resultat, lignes)
                If suivant.Count > 0 Then
                    resultat.FaisceauSuivant = suivant
                    If resultat.EtatDepart IsNot Nothing Then
                        resultat.HypotheseFaisceau = suivant(0).Etape.Etat
                        ' The start key is kept so the same starting point can be reused across
                        ' several photos in a row that show no move.
                        _cleDepartFaisceauAucun = resultat.EtatDepart.Cle()
                        lignes.Add("SUIVI : FAISCEAU — gardé pour le coup suivant (refus « aucun déplacement vu ») ; meilleure position : " & TexteEtapeFaisceau(suivant(0).Etape) & String.Format(" (photo : {0} écart(s), dés : {1}).", suivant(0).EcartPhoto, suivant(0).PenaliteJet))
                    End If
                End If
            End If
            Return ""
        End If
        If ctx.EnDiffere Then
            Return DeciderParFaisceau(resultat, lignes, ctx, couleurJoueur, desLus, True)
        End If
        If resultat.Statut = "CoupRefuse" OrElse resultat.Statut = "Echec" Then
            Return DeciderParFaisceau(resultat, lignes, ctx, couleurJoueur, desLus, False)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' True only when exactly one colour has zero detected checkers: 0 light and 7 dark gives True,
    ''' and 0 and 0 gives False. It is also False when either detection array is missing or the
    ''' colour is not 1 or 2.
    ''' </summary>
    Private Shared Function UneCouleurSansDameSurPhoto(resultat As ResultatEtatApplicatif, couleurJoueur As Integer) As Boolean
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then Return False
        If resultat.DetecteClair Is Nothing OrElse resultat.DetecteFonce Is Nothing Then Return False
        Dim clairs = SommeDetectees(resultat.DetecteClair)
        Dim foncees = SommeDetectees(resultat.DetecteFonce)
        Return (clairs = 0 AndAlso foncees > 0) OrElse (foncees = 0 AndAlso clairs > 0)
    End Function

    ''' <summary>
    ''' Corrects the opponent's checkers in the final hypothesis on points where the current photo
    ''' and the previous photo agree with each other but not with the hypothesis. Only counts under
    ''' 4 are trusted, and a point is changed only if the photo shows it empty or neither the
    ''' hypothesis nor the photo puts the player's own checkers there.
    ''' </summary>
    Private Sub RecalerHypotheseSurPhoto(resultat As ResultatEtatApplicatif, ctx As ContexteDiffere, couleurJoueur As Integer, lignes As List(Of String))
        If resultat Is Nothing OrElse resultat.EtatFinal Is Nothing OrElse ctx Is Nothing Then Return
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then Return
        If ctx.PrecedenteClair Is Nothing OrElse ctx.PrecedenteFonce Is Nothing OrElse resultat.DetecteClair Is Nothing OrElse resultat.DetecteFonce Is Nothing Then Return
        Dim adversaire = 3 - couleurJoueur
        Dim detecte = If(adversaire = 1, resultat.DetecteClair, resultat.DetecteFonce)
        Dim precedente = If(adversaire = 1, ctx.PrecedenteClair, ctx.PrecedenteFonce)
        Dim detecteJoueur = If(adversaire = 1, resultat.DetecteFonce, resultat.DetecteClair)
        Dim etat = resultat.EtatFinal.Cloner()
        Dim damesAdverses = etat.Dames(adversaire)
        Dim damesJoueur = etat.Dames(couleurJoueur)
        Dim ecarts As New List(Of String)
        Dim hausses = 0
        Dim delta = 0
        For point = 1 To 24
            Dim vu = Math.Max(0, detecte(point))
            Dim suppose = damesAdverses(point)
            ' Example: the hypothesis has 2 opponent checkers on point 8, and both photos show 3.
            ' This logs "point 8 : 2 -> 3", counts one rise, adds +1 to delta and sets the point
            ' to 3.
            If Math.Min(5, suppose) <> vu AndAlso vu = Math.Max(0, precedente(point)) AndAlso vu < 4 AndAlso suppose < 4 Then
                If vu <= 0 OrElse (damesJoueur(point) <= 0 AndAlso detecteJoueur(point) <= 0) Then
                    ecarts.Add(String.Format("point {0} : {1} -> {2}", point, suppose, vu))
                    If vu > suppose Then
                        hausses += 1
                    End If
                    delta += vu - suppose
                    damesAdverses(point) = vu
                End If
            End If
        Next
        If ecarts.Count = 0 Then Return
        ' With contact, the extra checkers can only come from the bar: every change must be a rise
        ' and delta must fit within the bar count. Example: 1 on the bar and delta 1 gives bar 1
        ' -> 0. In every other contact case the hypothesis is left as it was.
        If Not SansContact(etat) Then
            Dim toutesEnHausse = ecarts.Count = hausses
            If toutesEnHausse AndAlso delta > 0 AndAlso delta <= etat.Barre(adversaire) Then
                Dim barreAvant = etat.Barre(adversaire)
                etat.AjouterBarre(adversaire, -delta)
                resultat.EtatFinal = etat
                lignes.Add(String.Format("SUIVI : hypothèse RECALÉE par la barre pour les {0} ", If(adversaire = 1, "claires", "foncées")) & String.Format("({0} ; barre {1} -> {2}), écart confirmé par la photo précédente.", String.Join(", ", ecarts), barreAvant, etat.Barre(adversaire)))
                Return
            End If
            lignes.Add(String.Format("SUIVI : écart persistant sur les {0} ({1}) — contact : pas de recalage.", If(adversaire = 1, "claires", "foncées"), String.Join(", ", ecarts)))
            Return
        End If
        ' Without contact, the difference is taken from the borne-off count: 5 borne off and delta
        ' -2 (two fewer checkers seen) gives 7. A result below 0 or above the full count is
        ' refused.
        Dim sorties = etat.Sorties(adversaire) - delta
        If sorties < 0 OrElse sorties > PasAngleModeleVideau Then
            lignes.Add(String.Format("SUIVI : écart persistant sur les {0} ({1}) — sorties incohérentes : pas de recalage.", If(adversaire = 1, "claires", "foncées"), String.Join(", ", ecarts)))
            Return
        End If
        If adversaire = 1 Then
            etat.SortiesClair = sorties
        Else
            etat.SortiesFoncee = sorties
        End If
        resultat.EtatFinal = etat
        lignes.Add(String.Format("SUIVI : hypothèse RECALÉE sur la photo pour les {0} ", If(adversaire = 1, "claires", "foncées")) & String.Format("({0} ; sorties {1}), écart confirmé par la photo précédente.", String.Join(", ", ecarts), sorties))
    End Sub

    ''' <summary>
    ''' Converts the result into a deferred move, then tests whether the hypothesis bears off the
    ''' player's last checker. That end is accepted only if the photo shows no checker of that
    ''' colour; otherwise the game continues. The remaining checks need both detection arrays and
    ''' end in either a photo-based end of game or an unhook with an anchor.
    ''' </summary>
    Private Function MettreEnDiffere(resultat As ResultatEtatApplicatif, lignes As List(Of String), ctx As ContexteDiffere, couleurJoueur As Integer, enDiffere As Boolean) As String
        ConvertirEnCoupDiffere(resultat, lignes, enDiffere)
        If resultat.EtatFinal IsNot Nothing Then
            If couleurJoueur = 1 OrElse couleurJoueur = 2 Then
                If resultat.EtatFinal.Sorties(couleurJoueur) >= PasAngleModeleVideau Then
                    Dim detecte = If(couleurJoueur = 1, resultat.DetecteClair, resultat.DetecteFonce)
                    Dim visibles = If(detecte Is Nothing, 0, SommeDetectees(detecte))
                    If visibles = 0 Then
                        lignes.Add("FIN DE MANCHE (différé) : l'hypothèse sort la 15e dame.")
                        Return DecisionDiffereFinManche
                    End If
                    lignes.Add(String.Format("FIN DE MANCHE (différé) REFUSÉE : l'hypothèse sort la 15e dame, mais la photo montre encore {0} ", visibles) & String.Format("dame(s) {0} — la manche continue, différé maintenu.", If(couleurJoueur = 1, "claire(s)", "foncée(s)")))
                End If
            End If
        End If
        If resultat.DetecteClair Is Nothing OrElse resultat.DetecteFonce Is Nothing Then
            Return DecisionDiffereDecrocher
        End If
        ' The home flags describe the current photo: true when every visible checker of that
        ' colour stands on its home points.
        resultat.MaisonClair = ToutesVisiblesDansMaison(resultat.DetecteClair, 1)
        resultat.MaisonFoncee = ToutesVisiblesDansMaison(resultat.DetecteFonce, 2)
        Dim etatFin = EtatFinDeMancheDepuisPhoto(resultat, ctx, couleurJoueur, lignes)
        If etatFin IsNot Nothing Then
            resultat.EtatFinal = etatFin
            Return DecisionDiffereFinManche
        End If
        ' Only reached when no photo-based end applies; this flags the cases where one colour has
        ' vanished so the players can be asked.
        ReconnaitreCouleurSansDameSurPhoto(resultat, couleurJoueur, lignes)
        resultat.AncreCandidate = AncreDepuisPhoto(resultat, lignes, True)
        Return DecisionDiffereDecrocher
    End Function

    ''' <summary>
    ''' False when no checker is visible at all, so an empty photo never counts as "all at home".
    ''' </summary>
    Private Shared Function ToutesVisiblesDansMaison(detecte As Integer(), couleur As Integer) As Boolean
        Dim total = 0
        For point = 1 To 24
            If detecte(point) > 0 Then
                If Not EstDansMaison(point, couleur) Then Return False
                total += detecte(point)
            End If
        Next
        Return total > 0
    End Function

    ''' <summary>
    ''' Negative entries count as zero: values of -1 and 3 on two points give 3.
    ''' </summary>
    Private Shared Function SommeDetectees(detecte As Integer()) As Integer
        Dim total = 0
        For point = 1 To 24
            total += Math.Max(0, detecte(point))
        Next
        Return total
    End Function

    ''' <summary>
    ''' False for a null state or any checker on the bar; a colour with no checkers on the points at
    ''' all counts as complete.
    ''' </summary>
    Private Shared Function JanComplet(etat As EtatJeu, couleur As Integer) As Boolean
        If etat Is Nothing OrElse etat.Barre(couleur) > 0 Then Return False
        Dim dames = etat.Dames(couleur)
        For point = 1 To 24
            If dames(point) > 0 AndAlso Not EstDansMaison(point, couleur) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds a photo-based end of game for the player only if all of these hold: the player's
    ''' colour is gone from the photo, the loser still has checkers, uncoloured circles are not in
    ''' the player's home and number at most one, and the player was fully home either at the start
    ''' of the move or, during a deferral, on the previous photo.
    ''' </summary>
    Private Shared Function EtatFinDeMancheDepuisPhoto(resultat As ResultatEtatApplicatif, ctx As ContexteDiffere, couleurJoueur As Integer, lignes As List(Of String)) As EtatJeu
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then Return Nothing
        Dim gagnant = couleurJoueur
        Dim perdant = 3 - couleurJoueur
        Dim detecteGagnant = If(gagnant = 1, resultat.DetecteClair, resultat.DetecteFonce)
        Dim detectePerdant = If(perdant = 1, resultat.DetecteClair, resultat.DetecteFonce)
        If SommeDetectees(detecteGagnant) <> 0 Then Return Nothing
        If SommeDetectees(detectePerdant) = 0 Then Return Nothing
        If resultat.Inconnus IsNot Nothing Then
            Dim inconnus = 0
            For point = 1 To 24
                ' Uncoloured circles on a point where the loser is detected are treated as the
                ' loser's, so only the remaining ones are checked and counted.
                If resultat.Inconnus(point) > 0 AndAlso detectePerdant(point) <= 0 Then
                    If EstDansMaison(point, gagnant) Then Return Nothing
                    inconnus += resultat.Inconnus(point)
                End If
            Next
            If inconnus > 1 Then Return Nothing
        End If
        If Not (JanComplet(resultat.EtatDepart, gagnant) OrElse (ctx.EnDiffere AndAlso If(gagnant = 1, ctx.MaisonClair, ctx.MaisonFoncee))) Then
            Return Nothing
        End If
        Return ConstruireEtatFinDeManche(resultat, gagnant, "FIN DE MANCHE (différé)", lignes)
    End Function

    ''' <summary>
    ''' Builds an end-of-game state in which the winner has borne off everything and the loser sits
    ''' exactly as detected. The loser's borne-off count can be raised from the photo only when all
    ''' their checkers are home and no stack reaches 4, because a tall stack may hide checkers.
    ''' </summary>
    Private Shared Function ConstruireEtatFinDeManche(resultat As ResultatEtatApplicatif, gagnant As Integer, libelle As String, lignes As List(Of String)) As EtatJeu
        Dim perdant = 3 - gagnant
        Dim detecte = If(perdant = 1, resultat.DetecteClair, resultat.DetecteFonce)
        Dim visibles = SommeDetectees(detecte)
        Dim etat As New EtatJeu()
        Dim pileHaute = False
        For point = 1 To 24
            If perdant = 1 Then
                etat.Clair(point) = detecte(point)
            Else
                etat.Fonce(point) = detecte(point)
            End If
            ' Any stack of 4 or more on the loser's side stops the borne-off count from being
            ' inferred.
            If detecte(point) >= 4 Then
                pileHaute = True
            End If
        Next
        Dim sortiesDepart = If(resultat.EtatDepart Is Nothing, 0, resultat.EtatDepart.Sorties(perdant))
        Dim sortiesPerdant As Integer
        If ToutesVisiblesDansMaison(detecte, perdant) AndAlso Not pileHaute Then
            ' Example: if PasAngleModeleVideau is 15, as the "15e dame" message suggests, with 9
            ' checkers visible and 2 borne off at the start, the loser keeps max(2, 6) = 6.
            sortiesPerdant = Math.Max(sortiesDepart, PasAngleModeleVideau - visibles)
        Else
            sortiesPerdant = sortiesDepart
        End If
        If gagnant = 1 Then
            etat.SortiesClair = PasAngleModeleVideau
            etat.SortiesFoncee = sortiesPerdant
        Else
            etat.SortiesFoncee = PasAngleModeleVideau
            etat.SortiesClair = sortiesPerdant
        End If
        lignes.Add(String.Format("{0} : plus aucune dame {1} sur la photo, ", libelle, If(gagnant = 1, "claire", "foncée")) & String.Format("{0} dame(s) adverse(s) visible(s), sorties du perdant retenues : {1}.", visibles, sortiesPerdant))
        Return etat
    End Function

    ''' <summary>
    ''' Only one flag can be set: the player's colour is tested first, giving a probable end won by
    ''' the player; otherwise a vanished opponent gives a guard state that ends the game at the
    ''' previous move, won by the opponent.
    ''' </summary>
    Private Shared Sub ReconnaitreCouleurSansDameSurPhoto(resultat As ResultatEtatApplicatif, couleurJoueur As Integer, lignes As List(Of String))
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then Return
        If resultat.DetecteClair Is Nothing OrElse resultat.DetecteFonce Is Nothing Then Return
        Dim adversaire = 3 - couleurJoueur
        Dim damesJoueur = SommeDetectees(If(couleurJoueur = 1, resultat.DetecteClair, resultat.DetecteFonce))
        Dim damesAdversaire = SommeDetectees(If(adversaire = 1, resultat.DetecteClair, resultat.DetecteFonce))
        If damesJoueur = 0 AndAlso damesAdversaire > 0 Then
            resultat.FinMancheProbable = True
            resultat.EtatFinMancheProbable = ConstruireEtatFinDeManche(resultat, couleurJoueur, "FIN DE MANCHE PROBABLE (question aux joueurs)", lignes)
            Return
        End If
        If damesAdversaire = 0 AndAlso damesJoueur > 0 Then
            resultat.AdversaireSansDame = True
            resultat.EtatFinAdversaire = ConstruireEtatFinDeManche(resultat, adversaire, "GARDE-FOU : adversaire sans dame, fin au coup précédent (question aux joueurs)", lignes)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds a full position from the photo alone, or returns Nothing and logs why. In follow-up
    ''' mode (enSuivi), the borne-off counts and bar checks come from the final hypothesis instead
    ''' of the start position.
    ''' </summary>
    Private Shared Function AncreDepuisPhoto(resultat As ResultatEtatApplicatif, lignes As List(Of String), Optional enSuivi As Boolean = False) As EtatJeu
        If resultat.EtatDepart Is Nothing Then Return Nothing
        Dim reference = If(enSuivi AndAlso resultat.EtatFinal IsNot Nothing, resultat.EtatFinal, resultat.EtatDepart)
        If resultat.DetecteClair Is Nothing OrElse resultat.DetecteFonce Is Nothing Then Return Nothing
        Dim ancre As New EtatJeu()
        Dim rattachees = 0
        Dim ignorees = 0
        For point = 1 To 24
            ancre.Clair(point) = Math.Max(0, resultat.DetecteClair(point))
            ancre.Fonce(point) = Math.Max(0, resultat.DetecteFonce(point))
            ' Both colours on one point cannot be a real position, so the whole anchor is
            ' rejected.
            If ancre.Clair(point) > 0 AndAlso ancre.Fonce(point) > 0 Then
                lignes.Add(String.Format("ANCRE : deux couleurs sur la flèche {0} — pas d'ancre.", point))
                Return Nothing
            End If
            Dim inconnus = If(resultat.Inconnus Is Nothing, 0, Math.Max(0, resultat.Inconnus(point)))
            ' An uncoloured circle joins the coloured stack on its point; when it is alone on the
            ' point it is not counted as a checker.
            If inconnus > 0 Then
                If ancre.Clair(point) > 0 Then
                    ancre.Clair(point) += inconnus
                    rattachees += inconnus
                ElseIf ancre.Fonce(point) > 0 Then
                    ancre.Fonce(point) += inconnus
                    rattachees += inconnus
                Else
                    ignorees += inconnus
                End If
            End If
        Next
        If rattachees > 0 Then
            lignes.Add(String.Format("ANCRE : {0} dame(s) sans couleur rattachée(s) à la pile de leur flèche.", rattachees))
        End If
        If ignorees > 0 Then
            lignes.Add(String.Format("ANCRE : {0} cercle(s) sans couleur seul(s) sur sa flèche ignoré(s) (dé probable).", ignorees))
        End If
        ancre.SortiesClair = reference.SortiesClair
        ancre.SortiesFoncee = reference.SortiesFoncee
        Dim contact = Not SansContact(ancre)
        For couleur = 1 To 2
            Dim dames = ancre.Dames(couleur)
            Dim vues = 0
            Dim pilesPleines As New List(Of Integer)
            For point = 1 To 24
                vues += dames(point)
                If dames(point) >= 4 Then
                    pilesPleines.Add(point)
                End If
            Next
            ' Checkers missing from the photo: the full count minus those seen minus those borne
            ' off. A negative value means too many checkers were seen.
            Dim manquantes = PasAngleModeleVideau - vues - ancre.Sorties(couleur)
            Dim nomCouleur = If(couleur = 1, "claires", "foncées")
            ' During follow-up, a surplus next to a stack of 5 or more is rejected, because that
            ' stack's count cannot be trusted.
            If enSuivi AndAlso manquantes < 0 AndAlso Enumerable.Range(1, 24).Any(Function(p) dames(p) >= 5) Then
                lignes.Add(String.Format("ANCRE : {0} {1} vues, mais une pile en montre {2} (dames cachées possibles) : ", vues, nomCouleur, 5) & "sorties non déduites de la photo — pas d'ancre.")
                Return Nothing
            End If
            ' Otherwise, during follow-up, a surplus is taken off the borne-off count when that
            ' count is large enough: 11 seen with 6 borne off gives -2 missing, so borne off goes
            ' from 6 to 4.
            If enSuivi AndAlso manquantes < 0 AndAlso ancre.Sorties(couleur) >= -manquantes Then
                lignes.Add(String.Format("ANCRE : {0} {1} vues — sorties {2} -> {3}.", vues, nomCouleur, ancre.Sorties(couleur), ancre.Sorties(couleur) + manquantes))
                ancre.AjouterSorties(couleur, manquantes)
                manquantes = 0
            End If
            If manquantes < 0 Then
                lignes.Add(String.Format("ANCRE : {0} {1} vues, trop pour {2} sortie(s) — pas d'ancre.", vues, nomCouleur, ancre.Sorties(couleur)))
                Return Nothing
            End If
            ' Missing checkers must have exactly one possible place: the bar (only with contact
            ' and, during follow-up, only if the reference bar holds exactly that many), borne off
            ' (when all visible checkers are home), or hidden in a stack of 4 or more. Two places
            ' or none mean no anchor.
            If manquantes <> 0 Then
                Dim surBarre = contact
                If enSuivi Then
                    If surBarre AndAlso reference.Barre(couleur) <> manquantes Then
                        surBarre = False
                    End If
                End If
                Dim dansMaison = ToutesVisiblesDansMaison(dames, couleur)
                Dim endroits = If(surBarre, 1, 0) + If(dansMaison, 1, 0) + pilesPleines.Count
                If endroits <> 1 Then
                    lignes.Add(String.Format("ANCRE : {0} {1} non visible(s), {2} endroit(s) possible(s) — pas d'ancre.", manquantes, nomCouleur, endroits))
                    Return Nothing
                End If
                ' During follow-up, missing checkers are never deduced as borne off from home,
                ' because a miscounted stack would bear checkers off.
                If enSuivi AndAlso Not surBarre Then
                    If dansMaison Then
                        lignes.Add(String.Format("ANCRE : {0} {1} non visible(s), toutes les autres dans le jan : sorties non déduites pendant le suivi ", manquantes, nomCouleur) & "(une pile mal comptée ferait sortir des dames) — pas d'ancre.")
                        Return Nothing
                    End If
                End If
                If surBarre Then
                    ancre.AjouterBarre(couleur, manquantes)
                ElseIf dansMaison Then
                    ancre.AjouterSorties(couleur, manquantes)
                Else
                    dames(pilesPleines(0)) += manquantes
                End If
            End If
        Next
        lignes.Add("ANCRE : position entièrement déduite de la photo, à confirmer par le coup suivant.")
        Return ancre
    End Function

    ''' <summary>
    ''' Logs the engine status, then replaces it with the unhook decision and clears the moves and
    ''' the correction. A hypothesis position is then chosen, and each later step overrides the
    ''' earlier ones: the engine's final state when its status is kept, else the best game or the
    ''' start; then the best position for the read dice when the engine did not give zero gap; and
    ''' finally the beam's best position when one exists.
    ''' </summary>
    Private Shared Sub ConvertirEnCoupDiffere(resultat As ResultatEtatApplicatif, lignes As List(Of String), enDiffere As Boolean)
        lignes.Add("")
        lignes.Add(String.Format("DIFFÉRÉ : {0} — ", If(enDiffere, "différé déjà en cours", "décrochage du live")) & String.Format("statut du moteur {0} : {1}", resultat.Statut, resultat.Message))
        Dim statutMoteur = resultat.Statut
        Dim coupsMoteur = resultat.Coups
        resultat.Statut = DecisionDiffereDecrocher
        resultat.Coups = New List(Of CoupApplicatif)
        resultat.Recalage = ""
        ' Only these engine statuses count as a kept game; for any other status the engine's final
        ' state is not used as the hypothesis.
        Dim jeuRetenu = (New String() {"Conforme", "ConformeAvecEcarts", "ReconstruitAvecDes", "ReconstruitSansDes", "AucunCoup", "Bloque"}).Contains(statutMoteur)
        Dim hypothese As EtatJeu = If(Not jeuRetenu OrElse resultat.EtatFinal Is Nothing, If(resultat.EtatMeilleurJeu, resultat.EtatDepart), resultat.EtatFinal)
        ' A kept game with zero visible gap on a coherent photo is preferred over the read dice.
        Dim sansEcart = jeuRetenu AndAlso resultat.EtatFinal IsNot Nothing AndAlso resultat.EcartVisible = 0 AndAlso Not resultat.PhotoIncoherente
        If sansEcart AndAlso resultat.EtatMeilleurDesLus IsNot Nothing AndAlso hypothese IsNot Nothing AndAlso hypothese.Cle() <> resultat.EtatMeilleurDesLus.Cle() Then
            lignes.Add(String.Format("SUIVI : jeu du moteur gardé ({0}, zéro écart sur une photo cohérente) plutôt que les dés lus {1}.", statutMoteur, resultat.TexteMeilleurDesLus))
        End If
        If Not sansEcart AndAlso resultat.EtatMeilleurDesLus IsNot Nothing AndAlso resultat.HypotheseFaisceau Is Nothing Then
            If hypothese Is Nothing OrElse hypothese.Cle() <> resultat.EtatMeilleurDesLus.Cle() Then
                hypothese = resultat.EtatMeilleurDesLus
                lignes.Add(String.Format("SUIVI : hypothèse aux dés lus — {0} (au lieu du jeu retenu par le moteur, {1}).", resultat.TexteMeilleurDesLus, statutMoteur))
            End If
        End If
        If resultat.HypotheseFaisceau IsNot Nothing Then
            hypothese = resultat.HypotheseFaisceau
            lignes.Add("SUIVI : hypothèse = meilleure position du faisceau.")
        End If
        If hypothese IsNot Nothing Then
            resultat.EtatFinal = hypothese
            ' Picks the text for the log line: the number of moves in the kept game, "aucun
            ' déplacement" for a kept game with no moves, or the best game of a refusal.
            Dim deplacements = If(jeuRetenu AndAlso coupsMoteur IsNot Nothing AndAlso coupsMoteur.Count > 0, CStr(coupsMoteur.Count) & " déplacement(s) du jeu retenu", If(jeuRetenu, "aucun déplacement", "meilleur jeu du refus"))
            If resultat.HypotheseFaisceau Is Nothing Then
                lignes.Add(String.Format("SUIVI : hypothèse = position après le jeu retenu ({0}, {1}, écart {2}).", statutMoteur, deplacements, resultat.EcartVisible))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists each distinct roll once, larger die first, from (6,6), (6,5) down to (1,1): 21 pairs,
    ''' doubles included.
    ''' </summary>
    Private Shared Function JetsPossibles() As List(Of (Integer, Integer))
        Dim jets As New List(Of (Integer, Integer))
        For premier = 6 To 1 Step -1
            For second As Integer = premier To 1 Step -1
                jets.Add((premier, second))
            Next
        Next
        Return jets
    End Function

    ''' <summary>Jeux candidats jouant le plus grand nombre de dés possible sous le jet lu.</summary>
    Private Shared Function JeuxLegaux(etat As EtatJeu, couleur As Integer, de1 As Integer, de2 As Integer) As List(Of JeuCandidat)
        ' A double is played as four dice of the same value.
        Dim desInitiaux As List(Of Integer)
        If de1 <> de2 Then
            desInitiaux = New List(Of Integer) From {de1, de2}
        Else
            desInitiaux = Enumerable.Repeat(de1, 4).ToList()
        End If
        Dim candidats As New Dictionary(Of String, JeuCandidat)
        EnumererJeux(etat, couleur, desInitiaux, New List(Of CoupApplicatif), candidats, New HashSet(Of String))
        If candidats.Count = 0 Then Return New List(Of JeuCandidat)
        ' Only the candidates that play the most dice are legal: if some play two dice and others
        ' only one, the one-die games are dropped.
        Dim maxCoups = candidats.Values.Max(Function(c) c.Coups.Count)
        Dim legaux = candidats.Values.Where(Function(c) c.Coups.Count >= maxCoups).ToList()
        ' Un seul dé jouable : le plus grand doit être joué s'il peut l'être.
        If maxCoups = 1 AndAlso de1 <> de2 Then
            ' If the larger die cannot be played, every one-die candidate stays.
            Dim plusGrand = Math.Max(de1, de2)
            If legaux.Any(Function(c) c.Coups.First.De = plusGrand) Then
                legaux = legaux.Where(Function(c) c.Coups.First.De = plusGrand).ToList()
            End If
        End If
        ' The read dice are written onto each kept candidate.
        For Each candidat In legaux
            candidat.De1 = de1
            candidat.De2 = de2
        Next
        Return legaux
    End Function

    ''' <summary>
    ''' The order of the dice does not matter: (3,5) and (5,3) count as the same roll.
    ''' </summary>
    Private Shared Function MemeJet(a1 As Integer, a2 As Integer, b1 As Integer, b2 As Integer) As Boolean
        Return (a1 = b1 AndAlso a2 = b2) OrElse (a1 = b2 AndAlso a2 = b1)
    End Function

#End Region

End Class
