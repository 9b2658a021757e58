Partial Public Class frmMatch
    Inherits Form

    ' Correction manuelle de la position : bascule le plateau en mode Edition (nombre de dames par clic,
    ' déplacement par glisser-déposer). Valide la position, recale les compteurs de sortie (les dames hors
    ' du plateau complètent à 15), et regénère le XGID pour que le .mat reste ensuite cohérent.

    ' Quand non Nothing, une correction de la position de départ est en cours. L'action reçoit True si la
    ' position a été validée, False si la correction a été annulée.
    Private _finCorrectionDepart As Action(Of Boolean)

    Private ReadOnly _coteDuJet As Dictionary(Of Integer, (Cote As Integer, Nb As Integer))
    Private _matchCoteDuJet As Object
    Private ReadOnly _verrouCoteDuJet As Object
    Private _coteDuJetSuspenduSignale As Boolean
    Private _coupDernierInscrit As CoupMemorise
    Private _coupRefusePourCouleur As Integer
    Private _diceAvailable As List(Of Integer)
    Private _matchLength As Integer
    Private _isCrawfordGame As Boolean

    Private Sub CommencerCorrectionPositionDepart(depart As EtatJeu, fin As Action(Of Boolean))
        ' A second request during a correction is ignored, and its `fin` is never called.
        If CorrectionPositionEnCours Then Return
        _finCorrectionDepart = fin
        ' Si un état de départ est fourni, il est d'abord appliqué au plateau : l'édition part de cette position.
        If depart IsNot Nothing Then AppliquerEtatAuPlateau(depart)
        ' The snapshot is taken after `depart` has been applied. Cancelling therefore returns to
        ' that starting state, not to the board shown before the call.
        _positionAvantCorrection = _boardManager.CloneSnapshot()
        _selectedSourcePoint = 0
        boardPanel.HighlightPoint = 0

        ' Le plateau bascule en mode Edition, avec le nom de chaque joueur ; les boutons de correction
        ' s'affichent.
        boardPanel.CouleurEdition = BackgammonTypes.PlayerColor.White
        boardPanel.ModeEdition = True
        boardPanel.NomEditionBlanc = NomJoueurCouleur(BackgammonTypes.PlayerColor.White)
        boardPanel.NomEditionNoir = NomJoueurCouleur(BackgammonTypes.PlayerColor.Black)
        _correctionEnCours = True
        AfficherBoutonsCorrection(True)
        AfficherComptesCorrection(
            Femto.Traduction.Tr("correctionPosition.debutDepart", "Position de départ de la période : corrigez le plateau d'après la photo d'avant la période, puis Valider ou Annuler (à gauche du plateau).")
        )
    End Sub

    ' Conclut la correction de la position de départ engagée par CommencerCorrectionPositionDepart : recale les
    ' sorties si elle est validée, restaure la position d'avant sinon, puis referme l'édition et prévient l'appelant.
    Private Sub TerminerCorrectionDepart(validee As Boolean)
        ' The field is cleared before anything else. Correction_Annuler and Correction_Valider
        ' then take the ordinary branch, and the callback may start a new correction, since
        ' TerminerCorrectionPosition has already closed this one.
        Dim fin = _finCorrectionDepart
        _finCorrectionDepart = Nothing
        If validee Then
            ' Les sorties complètent à 15 les dames encore en jeu.
            RecalculerSorties()
        ElseIf _positionAvantCorrection IsNot Nothing Then
            _boardManager.RestoreSnapshot(_positionAvantCorrection)
        End If
        TerminerCorrectionPosition()
        fin?.Invoke(validee)
    End Sub

    ' Nombre de dames effectivement en jeu pour la couleur (barre et points).
    Private Function DamesEnJeu(couleur As BackgammonTypes.PlayerColor) As Integer
        Dim nb = _boardManager.GetBarCount(couleur)
        For i = 1 To 24
            Dim c = _boardManager.GetPointCounts(i)
            nb += If(couleur = BackgammonTypes.PlayerColor.White, c.WhiteCount, c.BlackCount)
        Next
        Return nb
    End Function

    ' Recale les compteurs de sortie pour que chaque joueur ait ses 15 dames au total : en jeu plus en sortie.
    Private Sub RecalculerSorties()
        For Each c In {BackgammonTypes.PlayerColor.White, BackgammonTypes.PlayerColor.Black}
            ' Borne-off is 15 minus the checkers on the points and bar, never negative. For
            ' example, 12 in play gives 3 off, and 16 in play gives 0.
            _boardManager.SetOffCount(c, Math.Max(0, 15 - DamesEnJeu(c)))
        Next
    End Sub

    ' Rafraîchit l'état de l'édition : recale les sorties, redessine le plateau et affiche les comptes de
    ' chaque joueur (plateau, barre, sorties), précédés d'un message éventuel.
    Private Sub AfficherComptesCorrection(Optional message As String = "")
        ' Every refresh during editing recalculates borne-off first, so the displayed counts
        ' always match the board.
        RecalculerSorties()
        RefreshBoardUI()
        If CorrectionPositionEnCours Then
            Dim compte As Func(Of BackgammonTypes.PlayerColor, String) =
                Function(c)
                    Dim bar = _boardManager.GetBarCount(c)
                    ' DamesEnJeu includes the bar, so the bar is subtracted to get the count on
                    ' the points.
                    Return Femto.Traduction.Tr("correctionPosition.comptes", "{0} : {1} sur le plateau, {2} sur la barre, {3} sortie(s)", NomJoueurCouleur(c), DamesEnJeu(c) - bar, bar, _boardManager.GetOffCount(c))
                End Function
            RefreshStatus(If(message <> "", message & "   —   ", "") & compte(BackgammonTypes.PlayerColor.White) & " ; " & compte(BackgammonTypes.PlayerColor.Black))

            ' Pendant le recalage du plateau, la feuille de recalage reprend les mêmes comptes.
            If RecalagePlateauEnCours Then
                ActualiserFeuilleRecalage(compte(BackgammonTypes.PlayerColor.White) & vbCrLf & compte(BackgammonTypes.PlayerColor.Black))
            End If
        End If
    End Sub

    ' Couleur des dames sur une flèche d'édition (1..24), Aucun si elle est libre.
    Private Function CouleurSurFleche(p As Integer) As BackgammonTypes.PlayerColor
        Dim c = _boardManager.GetPointCounts(p)
        If c.WhiteCount > 0 Then Return BackgammonTypes.PlayerColor.White
        If c.BlackCount > 0 Then Return BackgammonTypes.PlayerColor.Black
        Return BackgammonTypes.PlayerColor.Aucun
    End Function

    ' Pose une dame du joueur sur la flèche (1..24) ou sur la barre (25). Retourne un message d'erreur en cas
    ' d'impossibilité (flèche déjà occupée par l'autre couleur, ou joueur ayant déjà ses 15 dames en jeu), ou
    ' une chaîne vide.
    Private Function PoserDame(p As Integer, couleur As BackgammonTypes.PlayerColor) As String
        ' Avant tout : un joueur ayant déjà ses 15 dames en jeu ne peut plus en mettre en jeu - il lui faut d'abord
        ' en retirer une.
        If DamesEnJeu(couleur) >= 15 Then
            Return Femto.Traduction.Tr("correctionPosition.quinzeEnJeu", "{0} a déjà ses 15 dames en jeu : retirez-en une d'abord.", NomJoueurCouleur(couleur))
        End If
        ' Sur la barre chaque couleur a son propre compte, donc jamais de conflit.
        If p = 25 Then
            _boardManager.SetBarCount(couleur, _boardManager.GetBarCount(couleur) + 1)
            Return ""
        End If
        Dim col = CouleurSurFleche(p)
        If col <> BackgammonTypes.PlayerColor.Aucun AndAlso col <> couleur Then
            Return Femto.Traduction.Tr("correctionPosition.flecheOccupee", "La flèche {0} porte déjà des dames de {1}.", p, NomJoueurCouleur(col))
        End If
        Dim c = _boardManager.GetPointCounts(p)
        If couleur = BackgammonTypes.PlayerColor.White Then
            ' SetPointCount takes the black count before the white count.
            _boardManager.SetPointCount(p, c.BlackCount, c.WhiteCount + 1)
        Else
            _boardManager.SetPointCount(p, c.BlackCount + 1, c.WhiteCount)
        End If
        Return ""
    End Function

    ' Retire une dame de la case p (1..24, ou 25 pour la barre) et retourne sa couleur, Aucun s'il n'y en a pas.
    ' Sur la barre, on prend d'abord une dame de la couleur d'édition, sinon une de l'autre couleur.
    Private Function EnleverDame(p As Integer) As BackgammonTypes.PlayerColor
        If p = 25 Then
            Dim c = boardPanel.CouleurEdition
            ' If the editing colour has nothing on the bar, a checker of the other colour is taken
            ' instead.
            If _boardManager.GetBarCount(c) = 0 Then c = If(c = BackgammonTypes.PlayerColor.White, BackgammonTypes.PlayerColor.Black, BackgammonTypes.PlayerColor.White)
            If _boardManager.GetBarCount(c) = 0 Then Return BackgammonTypes.PlayerColor.Aucun
            _boardManager.SetBarCount(c, _boardManager.GetBarCount(c) - 1)
            Return c
        End If
        Dim col = CouleurSurFleche(p)
        If col = BackgammonTypes.PlayerColor.Aucun Then Return BackgammonTypes.PlayerColor.Aucun
        Dim cnt = _boardManager.GetPointCounts(p)
        If col = BackgammonTypes.PlayerColor.White Then
            _boardManager.SetPointCount(p, cnt.BlackCount, cnt.WhiteCount - 1)
        Else
            _boardManager.SetPointCount(p, cnt.BlackCount - 1, cnt.WhiteCount)
        End If
        Return col
    End Function

    ' En mode Edition, un clic sur une flèche y fixe le nombre de dames de la couleur cliquée, dans la limite
    ' de 15 dames en jeu pour le joueur ; un clic sur la barre y pose une dame.
    Private Sub Edition_Clic(sender As Object, e As EditionClicEventArgs)
        If Not CorrectionPositionEnCours Then Return
        Dim nom = NomJoueurCouleur(e.Couleur)
        ' Un clic sur la barre y pose une dame de la couleur cliquée.
        If e.Point = 25 Then
            AfficherComptesCorrection(PoserDame(25, e.Couleur))
            Return
        End If
        If e.Point >= 1 AndAlso e.Point <= 24 Then
            Dim c = _boardManager.GetPointCounts(e.Point)
            Dim nbPointJoueur As Integer = If(e.Couleur = BackgammonTypes.PlayerColor.White, c.WhiteCount, c.BlackCount)
            Dim nb As Integer = e.Nombre
            ' Un clic en bout d'une pile d'au moins cinq dames en ajoute une.
            If e.BoutDePile AndAlso nbPointJoueur >= 5 Then nb = nbPointJoueur + 1
            ' Checkers this player has on other points and on the bar are subtracted, so the cap
            ' applies to this point alone. For example, with 13 in play and 3 on this point, 10
            ' are elsewhere and 5 are available here.
            Dim restantes = 15 - (DamesEnJeu(e.Couleur) - nbPointJoueur) ' dames disponibles pour ce point
            Dim ecart = ""
            If nb > restantes Then
                ' If no more than the current stack is available, the point cannot grow at all, so
                ' the click is refused and the board is left unchanged.
                If restantes <= nbPointJoueur Then
                    AfficherComptesCorrection(Femto.Traduction.Tr("correctionPosition.quinzeAilleurs", "{0} a déjà ses 15 dames en jeu : retirez-en une ailleurs d'abord.", nom))
                    Return
                End If
                ' Otherwise the request is cut to the available count and the player is told how
                ' many were set.
                nb = restantes
                ecart = Femto.Traduction.Tr("correctionPosition.disponibles", "{0} n'a que {1} dame(s) disponible(s) pour cette flèche (15 en jeu au plus).", nom, restantes)
            End If
            ' A point holds one colour only, so writing 0 for the other colour removes any
            ' opposing checkers there without a message.
            If nb = 0 Then
                _boardManager.SetPointCount(e.Point, 0, 0)
            ElseIf e.Couleur = BackgammonTypes.PlayerColor.White Then
                _boardManager.SetPointCount(e.Point, 0, nb)
            Else
                _boardManager.SetPointCount(e.Point, nb, 0)
            End If
            AfficherComptesCorrection(ecart)
        End If
    End Sub

    ' En mode Edition, un glisser-déposer déplace une dame de la case source vers la destination ; si la
    ' destination la refuse, elle retourne à la source.
    Private Sub Edition_Deplacer(sender As Object, e As CheckerDraggedEventArgs)
        If Not CorrectionPositionEnCours Then Return
        Dim col = EnleverDame(e.SourcePoint)
        If col = BackgammonTypes.PlayerColor.Aucun Then
            AfficherComptesCorrection(Femto.Traduction.Tr("correctionPosition.aucuneDame", "Aucune dame à déplacer ici."))
            Return
        End If
        ' Relâchée hors du plateau : la dame est simplement retirée.
        If e.DestinationPoint = 0 Then
            AfficherComptesCorrection("")
            Return
        End If
        Dim msg = PoserDame(e.DestinationPoint, col)
        ' Putting the checker back at the source always succeeds. Removing it left this colour
        ' under 15 in play, and the source is the bar, empty, or still the same colour.
        If msg <> "" Then PoserDame(e.SourcePoint, col)
        AfficherComptesCorrection(msg)
    End Sub

    Private Sub Correction_PositionDepart()
        _boardManager.ResetStartingPosition()
        AfficherComptesCorrection("")
    End Sub

    Private Sub Correction_Vider()
        ' An empty snapshot clears the points and bar. The refresh that follows recalculates
        ' borne-off from what remains in play.
        _boardManager.RestoreSnapshot(New BackgammonTypes.BoardSnapshot())
        AfficherComptesCorrection("")
    End Sub

    Private Function XgidPositionActuelle() As String
        RecalculerSorties()
        ' The XGID turn field is 1 when Black is to play and 0 otherwise.
        Dim turn = If(_moveManager.CurrentPlayer = BackgammonTypes.PlayerColor.Black, 1, 0)
        Return _boardManager.ExportXGID(turn, boardPanel.Dice1Value, boardPanel.Dice2Value, _match.CubeValue, _match.CubeOwner, _match.Score1, _match.Score2, _isCrawfordGame, _matchLength)
    End Function

    Private Sub Correction_Annuler()
        ' Annuler restaure la position d'avant la correction, sans regénérer le XGID.
        If _finCorrectionDepart IsNot Nothing Then
            TerminerCorrectionDepart(False)
            Return
        End If
        ' With no snapshot, the board stays as edited, but editing still ends.
        If _positionAvantCorrection IsNot Nothing Then _boardManager.RestoreSnapshot(_positionAvantCorrection)
        TerminerCorrectionPosition()
        RefreshStatus(Femto.Traduction.Tr("correctionPosition.etat.CorrectionPositionAnnulee", "Correction de la position annulée."))
    End Sub

    Private Sub Correction_Valider()
        ' La correction de la position de départ est conclue à part, sans XGID ni ligne de notation.
        If _finCorrectionDepart IsNot Nothing Then
            TerminerCorrectionDepart(True)
            Return
        End If
        ' Les dames hors du plateau complètent le nombre de dames par joueur jusqu'à 15.
        RecalculerSorties()

        ' The comparison must run before TerminerCorrectionPosition, which clears
        ' _positionAvantCorrection. Without a snapshot, MemePosition returns False and the
        ' position counts as modified.
        Dim positionModifiee = Not MemePosition(_positionAvantCorrection, _boardManager.CloneSnapshot())
        TerminerCorrectionPosition()

        If Not positionModifiee Then
            ' Rien à recalculer : la position n'a pas changé.
            RefreshStatus(Femto.Traduction.Tr("correctionPosition.etat.PositionInchangee", "Position inchangée."))
            Return
        End If
        ' La position corrigée est celle d'avant le prochain coup (bloc .xgid de SaveTurn).
        _snapshotAvantCoup = _boardManager.CloneSnapshot()

        ' Regénère le XGID depuis le plateau corrigé, et le recopie dans la zone de saisie du XGID.
        Dim xgid = ""
        ' Any failure while building the XGID leaves xgid empty and txtXGID unchanged. The status
        ' then uses the message without an XGID.
        Try
            xgid = XgidPositionActuelle()
            txtXGID.Text = xgid
        Catch ex As Exception
            ' Pas de XGID affichable : la position reste utilisable telle quelle.
        End Try

        Dim statut = If(xgid = "",
                        Femto.Traduction.Tr("correctionPosition.corrigee", "Position corrigée."),
                        Femto.Traduction.Tr("correctionPosition.corrigeeXgid", "Position corrigée (XGID dans le champ XGID)."))

        ' La dernière ligne de notation peut être devenue caduque : on la marque pour vérification.
        If lvMoves.Items.Count > 0 Then
            Dim item = lvMoves.Items(lvMoves.Items.Count - 1)
            item.BackColor = Drawing.Color.MistyRose
            ' The "to check" text is written only when the row has a sixth column. The row is
            ' highlighted either way.
            If item.SubItems.Count > 5 Then item.SubItems(5).Text = Femto.Traduction.Tr("correctionPosition.aVerifier", "À vérifier")
            statut &= " " & Femto.Traduction.Tr("correctionPosition.ligneAVerifier", "La dernière ligne de notation est marquée « {0} » : le .mat ne garde que les coups, à corriger à la main si XG2 refuse la partie.", Femto.Traduction.Tr("correctionPosition.aVerifier", "À vérifier"))
        End If

        ' Si la position corrigée ne permet aucun mouvement avec les dés, le joueur doit passer la main
        ' en cliquant sur les dés - jamais automatiquement.
        If _diceAvailable.Count > 0 AndAlso Not HasLegalMoves() Then
            statut &= " " & Femto.Traduction.Tr("correctionPosition.aucunDeJouable", "Aucun dé n'est jouable dans cette position : cliquez sur les dés pour valider le tour.")
        End If
        RefreshMatchUI()
        RefreshBoardUI()
        RefreshStatus(statut)
    End Sub

    Private Sub TerminerCorrectionPosition()
        _correctionEnCours = False
        _positionAvantCorrection = Nothing
        boardPanel.ModeEdition = False
        AfficherBoutonsCorrection(False)
        RefreshBoardUI()
    End Sub

    ' Annule sans confirmation une correction de position inachevée : la position d'avant la correction est
    ' restaurée, comme avec Correction_Annuler. Une correction de la position de départ est abandonnée sans
    ' prévenir l'appelant.
    Private Sub AnnulerCorrectionPositionEnCours()
        ' Clearing the callback first makes Correction_Annuler restore the snapshot through its
        ' regular branch, so the caller is never notified.
        _finCorrectionDepart = Nothing
        If CorrectionPositionEnCours Then Correction_Annuler()
    End Sub

    Private Shared Function MemePosition(a As BackgammonTypes.BoardSnapshot, b As BackgammonTypes.BoardSnapshot) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        If a.BarWhite <> b.BarWhite OrElse a.BarBlack <> b.BarBlack OrElse
           a.OffWhite <> b.OffWhite OrElse a.OffBlack <> b.OffBlack Then Return False
        For i = 1 To 24
            If a.Points(i).WhiteCount <> b.Points(i).WhiteCount OrElse
               a.Points(i).BlackCount <> b.Points(i).BlackCount Then Return False
        Next
        Return True
    End Function

    Private Shared Function TexteCoteDuJet(cote As Integer) As String
        ' A negative side is the left, a positive side is the right, and 0 is unknown.
        If cote < 0 Then Return "gauche"
        If cote > 0 Then Return "droite"
        Return "?"
    End Function

    ' Oublie les côtés de jet appris : ils seront réappris au fil des coups. Tant qu'aucun n'est appris,
    ' `CoteAttenduPourDes` retourne 0.
    Private Sub OublierCoteDuJet(raison As String)
        SyncLock _verrouCoteDuJet
            _coteDuJet.Clear()
            _matchCoteDuJet = _match
        End SyncLock
    End Sub

    ' Oublie les côtés de jet appris dès qu'un autre match est chargé.
    Private Sub VerifierMatchCoteDuJet()
        SyncLock _verrouCoteDuJet
            ' Matches are compared by reference, so loading another match object clears the
            ' learned sides even if its contents are identical.
            If Not ReferenceEquals(_matchCoteDuJet, _match) Then _coteDuJet.Clear() : _matchCoteDuJet = _match
        End SyncLock
    End Sub

    ' Apprend le côté du plateau d'où part le jet d'un joueur (1 ou 2), d'après les deux dés lus sur la photo,
    ' s'ils correspondent au jet joué et se trouvent dans la même moitié du plateau. Le côté n'est tenu pour
    ' appris qu'après trois confirmations ; un côté différent repart à une.
    Private Sub ApprendreCoteDuJet(couleur As Integer, desLus As List(Of (Nombre As Integer, Haut As Double, Bas As Double)), jet As (De1 As Integer, De2 As Integer), origine As String)
        If couleur <> 1 AndAlso couleur <> 2 Then Return
        If desLus Is Nothing OrElse desLus.Count <> 2 OrElse
           jet.De1 < 1 OrElse jet.De1 > 6 OrElse jet.De2 < 1 OrElse jet.De2 > 6 Then Return
        ' Les dés lus doivent correspondre au jet réellement joué.
        Dim de1 = Math.Max(desLus(0).Nombre, desLus(1).Nombre)
        Dim de2 = Math.Min(desLus(0).Nombre, desLus(1).Nombre)
        If de1 <> Math.Max(jet.De1, jet.De2) OrElse de2 <> Math.Min(jet.De1, jet.De2) Then Return
        ' Moitié du plateau de chaque dé lu.
        Dim moitieDe1 = MoitiePlateau(desLus(0).Haut), moitieDe2 = MoitiePlateau(desLus(1).Haut)
        ' A die whose half cannot be determined (0), or two dice in different halves, teaches
        ' nothing.
        If moitieDe1 = 0 OrElse moitieDe1 <> moitieDe2 Then Return
        ' Un autre match efface d'abord les côtés appris.
        VerifierMatchCoteDuJet()
        SyncLock _verrouCoteDuJet
            Dim cumul As (Cote As Integer, Nb As Integer)
            ' Counting runs per player. For example, left, left, right leaves right with a count
            ' of 1, and a third left in a row reaches 3.
            If _coteDuJet.TryGetValue(couleur, cumul) AndAlso cumul.Cote = moitieDe1 Then
                ' Même côté que précédemment : une confirmation de plus.
                _coteDuJet(couleur) = (moitieDe1, cumul.Nb + 1)
                If cumul.Nb + 1 = 3 Then Return
            Else
                ' Premier constat, ou côté différent : on repart à une.
                _coteDuJet(couleur) = (moitieDe1, 1)
            End If
        End SyncLock
    End Sub

    ' Le côté appris pour le jet du joueur `couleur`, ou 0 s'il n'a pas encore été confirmé trois fois.
    Private Function CoteDuJetAppris(couleur As Integer) As Integer
        SyncLock _verrouCoteDuJet
            Dim cumul As (Cote As Integer, Nb As Integer)
            If Not _coteDuJet.TryGetValue(couleur, cumul) Then Return 0
            ' Fewer than three consecutive confirmations count as unknown.
            If cumul.Nb < 3 Then Return 0
            Return cumul.Cote
        End SyncLock
    End Function

    ' Le côté attendu pour les dés du prochain jet, ou 0 s'il est inconnu. En position de départ, les deux
    ' joueurs doivent avoir appris le même côté. Après un coup refusé pour le joueur au trait, le côté appris
    ' est suspendu.
    Private Function CoteAttenduPourDes() As Integer
        VerifierMatchCoteDuJet()
        ' At the starting position either player may roll. A side is expected only if both players
        ' learned the same non-zero side. For example, left/left gives left, and left/right or
        ' left/unknown gives 0.
        If EstPositionDeDepartPourDes() Then
            Dim cWhite = CoteDuJetAppris(1)
            Dim cBlack = CoteDuJetAppris(2)
            Return If(cWhite <> 0 AndAlso cWhite = cBlack, cWhite, 0)
        End If
        ' When the player to move is not 1 or 2, no side is expected.
        If _couleurAuTraitPourSlotsDes <> 1 AndAlso
           _couleurAuTraitPourSlotsDes <> 2 Then Return 0
        Dim cote = CoteDuJetAppris(_couleurAuTraitPourSlotsDes)
        ' While the player to move has a refused move, their learned side is not used. The count
        ' itself is kept and applies again once the refusal no longer targets that player.
        If cote <> 0 AndAlso _coupRefusePourCouleur = _couleurAuTraitPourSlotsDes Then
            If Not _coteDuJetSuspenduSignale Then _coteDuJetSuspenduSignale = True
            Return 0
        End If
        ' The flag is reset here, so the next suspension is treated as new.
        _coteDuJetSuspenduSignale = False
        Return cote
    End Function

    ' Le jet (grand, petit) lu dans un texte de dés : les deux premiers chiffres de 1 à 6, ou (0, 0).
    Private Shared Function JetDeTexteDes(texte As String) As (De1 As Integer, De2 As Integer)
        If String.IsNullOrEmpty(texte) Then Return (0, 0)
        ' Only the characters 1 to 6 are kept and the first two are used. For example, "5-3" and
        ' "3 5" both give (5, 3), and "0-7" gives (0, 0).
        Dim jet = texte.Where(Function(ch) ch >= "1"c AndAlso ch <= "6"c).Select(Function(ch) AscW(ch) - AscW("0"c)).ToList()
        If jet.Count < 2 Then Return (0, 0)
        Return (Math.Max(jet(0), jet(1)), Math.Min(jet(0), jet(1)))
    End Function

    ' Autres jeux du même jet gardés quand l'analyse juge le coup conforme avec écarts : la photo suivante
    ' permettra de confirmer - ou d'invalider - le meilleur jeu. Restreint aux mêmes dés et à un écart au plus
    ' supérieur d'un à celui du meilleur jeu, au plus les huit plus proches.
    Private Function AlternativesProchesDuCoup(
            resultat As ResultatEtatApplicatif, meilleur As JeuCandidat,
            jeuxProches As List(Of JeuCandidat), couleurJoueur As Integer,
            lignes As List(Of String)) As List(Of JeuCandidat)
        If resultat Is Nothing OrElse meilleur Is Nothing OrElse meilleur.Etat Is Nothing OrElse jeuxProches Is Nothing Then Return Nothing
        ' Alternatives are kept only for "ConformeAvecEcarts" with no recalage text. Every other
        ' result returns Nothing.
        If resultat.Statut <> "ConformeAvecEcarts" OrElse Not String.IsNullOrEmpty(resultat.Recalage) Then Return Nothing
        Dim grand = Math.Max(meilleur.De1, meilleur.De2)
        Dim petit = Math.Min(meilleur.De1, meilleur.De2)
        ' The set starts with the best play's key, so a play ending in the same state as the best,
        ' or a repeated end state, is skipped.
        Dim vus = New HashSet(Of String) From {meilleur.Etat.Cle()}
        Dim gardes = New List(Of JeuCandidat)()
        ' Plays are taken in increasing Ecart order, so the eight kept are the closest ones.
        For Each jeu In jeuxProches.OrderBy(Function(j) j.Ecart)
            If gardes.Count >= 8 Then Exit For
            If jeu Is Nothing OrElse jeu.Etat Is Nothing OrElse jeu.Coups.Count = 0 Then Continue For
            If Math.Max(jeu.De1, jeu.De2) <> grand OrElse Math.Min(jeu.De1, jeu.De2) <> petit Then Continue For
            ' At most one above the best. For example, if the best play has Ecart 2, plays with
            ' Ecart 3 are still kept.
            If jeu.Ecart > meilleur.Ecart + 1 Then Continue For
            If vus.Add(jeu.Etat.Cle()) Then gardes.Add(jeu)
        Next
        If gardes.Count = 0 Then Return Nothing
        lignes.Add("Autres jeux du même jet gardés pour la photo suivante (correction automatique du coup) : " &
                   String.Join(" ; ", gardes.Select(Function(j) TexteJeuTrace(j, couleurJoueur))))
        Return gardes
    End Function

    Private Function TexteJeuTrace(jeu As JeuCandidat, couleur As Integer) As String
        If jeu Is Nothing Then Return "?"
        Dim coups = New List(Of String)()
        For Each c In jeu.Coups
            If couleur = 1 OrElse couleur = 2 Then
                coups.Add(FormaterCoupApplicatif(c, couleur).Trim())
            Else
                ' Without a known colour, a raw format is used: 25 is written as the bar, 0 as
                ' off, and a hit is marked with *.
                coups.Add($"{If(c.Source = 25, "barre", c.Source.ToString())}/{If(c.Destination = 0, "off", c.Destination.ToString())}{If(c.Prise, "*", "")}")
            End If
        Next
        ' The dice are shown high-low, for example "6-4 : ...", and "aucun coup" is shown for an
        ' empty play.
        Return $"{Math.Max(jeu.De1, jeu.De2)}-{Math.Min(jeu.De1, jeu.De2)} : {If(coups.Count = 0, "aucun coup", String.Join(" ", coups))}"
    End Function

    ' Un résultat d'état assez propre pour une correction automatique : conforme, conforme avec écarts ou
    ' bloqué, avec un écart visible d'au plus 2.
    Private Shared Function ResultatAcceptablePourCorrectionAuto(r As ResultatEtatApplicatif) As Boolean
        If r Is Nothing Then Return False
        ' Besides the status, the visible deviation must be 2 or less. A "Bloque" result with
        ' deviation 3 is refused.
        Return (r.Statut = "Conforme" OrElse r.Statut = "ConformeAvecEcarts" OrElse r.Statut = "Bloque") AndAlso
               r.EcartVisible <= 2
    End Function

    ' Le dernier coup inscrit, joué par l'adversaire du joueur, s'il peut être corrigé automatiquement vers
    ' l'une de ses alternatives ; Nothing sinon (essai différé, banc d'essai, correction ou retraitement en
    ' cours, pas d'alternative, ou coup qui n'est plus le dernier mémorisé de sa couleur).
    Private Function CoupPrecedentPourCorrectionAuto(couleurJoueur As Integer, differeEnCours As Boolean) As CoupMemorise
        If differeEnCours OrElse _bancEssaiActif Then Return Nothing
        If CorrectionCoupEnCours OrElse RetraitementEnCours Then Return Nothing
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then Return Nothing
        Dim precedent = _coupDernierInscrit
        If precedent Is Nothing OrElse precedent.Analyse Is Nothing Then Return Nothing
        ' 3 - couleur swaps 1 and 2, so the stored move must belong to the opponent of the player
        ' now to move.
        If precedent.Analyse.Couleur <> (3 - couleurJoueur) Then Return Nothing
        If precedent.Analyse.Alternatives Is Nothing OrElse precedent.Analyse.Alternatives.Count = 0 Then Return Nothing
        ' The move is accepted only if it is still, by reference, the last stored move for its
        ' colour.
        If precedent.Analyse.EtatApres Is Nothing OrElse _coupsMemorises(precedent.Analyse.Couleur) IsNot precedent Then Return Nothing
        Return precedent
    End Function

End Class
