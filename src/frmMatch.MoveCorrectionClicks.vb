' Handles two editing modes of the match form. In move correction, the user picks two dice above
' the board, which restarts the move on a working board. Clicks, drags and bear-off requests are
' then turned into single-die moves through RegleCoups. JouerDeCorrection applies each move to
' _plateauCorrection, appends it to _jeuEnCorrection and removes its die from
' _desRestantsCorrection. Validation checks the result against the remaining dice and the current
' match position before applying it to later moves. In position correction, the menu entry saves a
' board snapshot, switches the board panel to edit mode and shows the contextual buttons.
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Anchor for the menu items added by AjouterMenuCorrectionPosition, which are inserted right
	''' after it.
	''' </summary>
	Friend WithEvents EtalonagePlateauToolStripMenuItem As ToolStripMenuItem

	''' <summary>
	''' Reset to 0 when a position correction opens.
	''' </summary>
	Private _selectedSourcePoint As Integer
	''' <summary>
	''' While True, CorrigerPosition_Click refuses to open a position correction.
	''' </summary>
	Private _modeAutomatique As Boolean

#Region "Correction d'un coup appliqué (flèches XGID rapides)"

	''' <summary>
	''' Passed to EtatActuelPourCorrection, and chooses between the two apply routines at the end of
	''' CorrectionCoupValider.
	''' </summary>
	Private _correctionMancheTerminee As Boolean
	''' <summary>
	''' Its Analyse supplies the before and after states, the colour and the opening flag used in
	''' the checks.
	''' </summary>
	Private _coupEnCorrection As CoupMemorise
	''' <summary>
	''' Working board that the corrected plays are applied to.
	''' </summary>
	Private _plateauCorrection As BoardManager
	''' <summary>
	''' Entries are appended only by JouerDeCorrection, after a successful move, so the list always
	''' matches the board.
	''' </summary>
	Private ReadOnly _jeuEnCorrection As List(Of CoupApplicatif)   ' flèches validées (sources/destinations absolues)
	Private ReadOnly _desRestantsCorrection As List(Of Integer)    ' dés restants dans l'ordre du coup corrigé
	Private _de1Correction, _de2Correction As Integer              ' jet de dés choisi pour le nouveau coup
	''' <summary>
	''' True between the first and second die click; it decides which die the next click sets.
	''' </summary>
	Private _attenteDeuxiemeDeCorrection As Boolean                ' 1er dé choisi, en attente du 2e
	''' <summary>
	''' 0 means no source is waiting; otherwise holds the point picked by the first click of a
	''' two-click move.
	''' </summary>
	Private _sourceCorrection As Integer                           ' flèche de départ en attente (clic-deux-temps)

	''' <summary>
	''' With depuis equal to the play count before a click, only that click's plays are listed; a
	''' '*' suffix marks a hit.
	''' </summary>
	Private Function TexteJeuCorrection(Optional ByVal depuis As Integer = 0) As String
		Return String.Join(" ", _jeuEnCorrection.Skip(depuis).Select(Function(c) NomPointCorrection(c.Source) & "/" & NomPointCorrection(c.Destination) & If(c.Prise, "*", "")))
	End Function

	''' <summary>Choix d'un dé au-dessus du plateau : le premier clic fixe le 1er dé,
	''' le second clic fixe le 2e dé et recommence le coup corrigé.</summary>
	Private Sub CorrectionCoupDeDuHaut(ByVal sender As Object)
		' Senders that are not a PictureBox are ignored.
		Dim image As PictureBox = TryCast(sender, PictureBox)
		If image IsNot Nothing Then
			' A missing Tag converts to 0, and any value outside 1–6 is ignored.
			Dim valeur As Integer = CInt(image.Tag)
			If valeur >= 1 AndAlso valeur <= 6 Then
				' The first click clears the second die and restarts, which discards any plays
				' already made.
				If Not _attenteDeuxiemeDeCorrection Then
					_de1Correction = valeur
					_de2Correction = 0
					_attenteDeuxiemeDeCorrection = True
					RecommencerCoupCorrection()
					RefreshStatus(Traduction.Tr("correctionCoup.etat.Correction1erCliquez2eDessus", "Correction : 1er dé {0} — cliquez le 2e dé au-dessus du plateau.", valeur))
					Return
				End If
				' An opening roll cannot be a double, so the same value is refused and the form
				' keeps waiting for a second die.
				If _coupEnCorrection.Analyse.Ouverture AndAlso valeur = _de1Correction Then
					RefreshStatus(Traduction.Tr("correctionCoup.etat.PasDoubleCoupOuvertureCliquez", "Pas de double au coup d'ouverture — cliquez un autre 2e dé."))
					Return
				End If
				_de2Correction = valeur
				_attenteDeuxiemeDeCorrection = False
				' The check below reads the remaining dice as set up by this restart.
				RecommencerCoupCorrection()
				Dim c As PlayerColor = CouleurPlateauCorrection()
				' A blocked roll stays selected but cannot be played, and validation later refuses
				' it because no play was made.
				If RegleCoups.MaxJouables(_plateauCorrection, c, _desRestantsCorrection) = 0 Then
					RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionAucunCoupPossibleJet", "Correction : dés {0}-{1}, aucun coup possible — un jet bloqué ne se corrige pas ici : changez les dés ou annulez.", _de1Correction, _de2Correction))
					Return
				End If
				RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionJouezDamesPuisCliquez", "Correction : dés {0}-{1} — jouez les dames, puis cliquez sur les dés du plateau pour valider.", _de1Correction, _de2Correction))
			End If
		End If
	End Sub

	''' <summary>
	''' Vérifie que les dés de la correction sont choisis et qu'il reste un dé
	''' jouable ; sinon affiche l'état et retourne False.
	''' </summary>
	Private Function DesPretsCorrection() As Boolean
		' The checks run in this order so each failure shows its own message, and the click
		' handlers stop before touching the board.
		If DesDuJetCorrection().Count = 0 Then
			RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionChoisissezAbordDeuxDessus", "Correction : choisissez d'abord les deux dés (dés au-dessus du plateau)."))
			Return False
		End If
		If _desRestantsCorrection.Count = 0 Then
			RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionTousSontJouesCliquez", "Correction : tous les dés sont joués — cliquez sur les dés du plateau pour valider."))
			Return False
		End If
		If RegleCoups.MaxJouables(_plateauCorrection, CouleurPlateauCorrection(), _desRestantsCorrection) = 0 Then
			RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionPlusAucunJouableCliquez", "Correction : plus aucun dé jouable — cliquez sur les dés du plateau pour valider."))
			Return False
		End If
		Return True
	End Function

	''' <summary>Joue le dé <paramref name="de"/> depuis la flèche <paramref name="source"/>
	''' sur le plateau de la correction, l'ajoute au jeu corrigé et le retire des dés
	''' restants. Retourne False si le déplacement n'est pas possible.</summary>
	Private Function JouerDeCorrection(ByVal source As Integer, ByVal de As Integer, Optional ByVal verifier As Boolean = True) As Boolean
		' verifier is False when the caller has already run Verifier, or when recorded plays are
		' replayed by undo.
		Dim couleur As PlayerColor = CouleurPlateauCorrection()
		If verifier Then
			Dim erreur As String = RegleCoups.Verifier(_plateauCorrection, couleur, _desRestantsCorrection, DesDuJetCorrection(), source, de)
			If erreur IsNot Nothing Then
				RefreshStatus(Traduction.Tr("correctionCoup.etat.Correction", "Correction : {0}", erreur))
				Return False
			End If
		End If
		' The destination and hit are worked out before Move, because after the move a hit checker
		' no longer sits on that point.
		Dim arrivee As Integer = RegleCoups.Arrivee(_plateauCorrection, couleur, source, de)
		Dim prise As Boolean = False
		' An arrival outside 1–24 cannot hold an opposing checker, so no hit is recorded.
		If arrivee >= 1 AndAlso arrivee <= 24 Then
			Dim pile As CheckerStack = _plateauCorrection.GetPointCounts(arrivee)
			' A single opposing checker on the arrival point counts as a hit.
			prise = If(couleur = PlayerColor.White, pile.BlackCount = 1, pile.WhiteCount = 1)
		End If
		If _plateauCorrection.Move(couleur, source, de, False) <> MoveResult.Ok Then
			RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionDeplacementImpossible", "Correction : déplacement impossible."))
			Return False
		End If
		' Remove drops only the first matching value, so when two dice are equal only one is used
		' up.
		_desRestantsCorrection.Remove(de)
		_jeuEnCorrection.Add(New CoupApplicatif With {.Source = source, .Destination = arrivee, .De = de, .Prise = prise})
		Return True
	End Function

	''' <summary>
	''' Déplace une dame de la correction de <paramref name="source"/> en
	''' <paramref name="destination"/> avec les dés restants, en suivant le chemin de
	''' dés donné par les règles. Retourne False s'il n'existe pas de déplacement possible.
	''' </summary>
	Private Function JouerVersCorrection(ByVal source As Integer, ByVal destination As Integer) As Boolean
		Dim couleur As PlayerColor = CouleurPlateauCorrection()
		Dim raison As String = Nothing
		' Chemin returns the ordered dice for the move, or Nothing with an optional reason;
		' without a reason, a generic message naming both points is shown.
		Dim chemin As List(Of Integer) = RegleCoups.Chemin(_plateauCorrection, couleur, _desRestantsCorrection, DesDuJetCorrection(), source, destination, raison)
		If chemin Is Nothing Then
			RefreshStatus(Traduction.Tr("correctionCoup.etat.Correction", "Correction : {0}", If(raison, Traduction.Tr("correctionCoup.AucunDeplacementVers", "aucun déplacement possible de {0} vers {1} avec les dés restants.", NomPointCorrection(source), NomPointCorrection(destination)))))
			Return False
		End If
		Dim depart As Integer = source
		For Each de As Integer In chemin
			' Each arrival is read before its die is played, so the next die starts where the
			' previous one landed. For example, with path [6,1] the 1 is played from the 6's
			' landing point.
			Dim arrivee As Integer = RegleCoups.Arrivee(_plateauCorrection, couleur, depart, de)
			' If a later die fails, the dice already played from this path stay applied.
			If Not JouerDeCorrection(depart, de, True) Then
				Return False
			End If
			depart = arrivee
		Next
		Return True
	End Function

	''' <summary>
	''' nbAvant is the play count before the click; the status shows only the new plays, then what
	''' remains.
	''' </summary>
	Private Sub ApresDeCorrection(ByVal nbAvant As Integer)
		_sourceCorrection = 0
		Dim joue As String = TexteJeuCorrection(nbAvant)
		If _desRestantsCorrection.Count = 0 Then
			RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionJoueTousSontJoues", "Correction : joué {0} — tous les dés sont joués : cliquez sur les dés du plateau pour valider.", joue))
		ElseIf RegleCoups.MaxJouables(_plateauCorrection, CouleurPlateauCorrection(), _desRestantsCorrection) = 0 Then
			RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionJouePlusAucunJouable", "Correction : joué {0} — plus aucun dé jouable : cliquez sur les dés du plateau pour valider.", joue))
		Else
			RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionJoueRestants", "Correction : joué {0} — dés restants : {1}", joue, String.Join(", ", _desRestantsCorrection)))
		End If
		AfficherPlateauCorrection()
	End Sub

	''' <summary>
	''' Handles a click in a fixed order: a checker on the bar must enter first, then a pending
	''' source takes this click as its destination, then a click on an own checker auto-plays a die,
	''' and otherwise the click is treated as a destination.
	''' </summary>
	Private Sub CorrectionCoupClicFleche(ByVal pointNo As Integer)
		If DesPretsCorrection() Then
			Dim couleur As PlayerColor = CouleurPlateauCorrection()
			Dim nbAvant As Integer = _jeuEnCorrection.Count
			' With a checker on the bar, every click is an entry target from 25 and any pending
			' selection is dropped.
			If _plateauCorrection.GetBarCount(couleur) > 0 Then
				_sourceCorrection = 0
				If JouerVersCorrection(25, pointNo) Then
					ApresDeCorrection(nbAvant)
					Return
				End If
				AfficherPlateauCorrection()
				Return
			End If
			If _sourceCorrection > 0 Then
				Dim source As Integer = _sourceCorrection
				_sourceCorrection = 0
				' Clicking the selected point again cancels the selection.
				If source = pointNo Then
					RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionSelectionAnnulee", "Correction : sélection annulée."))
					AfficherPlateauCorrection()
					Return
				End If
				If JouerVersCorrection(source, pointNo) Then
					ApresDeCorrection(nbAvant)
					Return
				End If
				AfficherPlateauCorrection()
				Return
			End If
			Dim pile As CheckerStack = _plateauCorrection.GetPointCounts(pointNo)
			If If(couleur = PlayerColor.White, pile.WhiteCount > 0, pile.BlackCount > 0) Then
				' Tries distinct dice from largest to smallest. For example, with 5 and 3 left the
				' 5 is played if it is legal from this point, and otherwise the 3.
				For Each de As Integer In _desRestantsCorrection.Distinct().OrderByDescending(Function(x) x).ToList()
					If RegleCoups.Possible(_plateauCorrection, couleur, pointNo, de) AndAlso RegleCoups.Verifier(_plateauCorrection, couleur, _desRestantsCorrection, DesDuJetCorrection(), pointNo, de) Is Nothing Then
						JouerDeCorrection(pointNo, de, False)
						ApresDeCorrection(nbAvant)
						Return
					End If
				Next
				' No die can move from here, so the point becomes the source for a second click.
				_sourceCorrection = pointNo
				RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionDameSelectionneeCliquezDestina", "Correction : dame sélectionnée en {0} — cliquez la destination.", NomPointCorrection(pointNo)))
				AfficherPlateauCorrection()
				Return
			End If
			' The point holds no own checker, so every source is searched for a move ending here.
			Dim meilleureSource As Integer = 0
			Dim meilleurChemin As List(Of Integer) = Nothing
			Dim raison As String
			For Each candidate As Integer In RegleCoups.Sources(_plateauCorrection, couleur)
				raison = Nothing
				Dim chemin As List(Of Integer) = RegleCoups.Chemin(_plateauCorrection, couleur, _desRestantsCorrection, DesDuJetCorrection(), candidate, pointNo, raison)
				If chemin IsNot Nothing Then
					' Prefers the path using the fewest dice, and on a tie the source nearest the
					' clicked point. For example, a one-die path beats a two-die path whatever the
					' distance.
					If meilleurChemin Is Nothing OrElse chemin.Count < meilleurChemin.Count OrElse (chemin.Count = meilleurChemin.Count AndAlso Math.Abs(candidate - pointNo) < Math.Abs(meilleureSource - pointNo)) Then
						meilleureSource = candidate
						meilleurChemin = chemin
					End If
				End If
			Next
			If meilleurChemin Is Nothing Then
				RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionAucuneDameNePeut", "Correction : aucune dame ne peut aller en {0} avec les dés restants.", NomPointCorrection(pointNo)))
				AfficherPlateauCorrection()
				Return
			End If
			If Not JouerVersCorrection(meilleureSource, pointNo) Then
				AfficherPlateauCorrection()
				Return
			End If
			' After one checker arrives with a single die, a second source that reaches the same
			' point with one remaining die is also played, nearest first. This makes a point in
			' one click.
			If meilleurChemin.Count = 1 AndAlso _desRestantsCorrection.Count > 0 Then
				For Each autre As Integer In RegleCoups.Sources(_plateauCorrection, couleur).OrderBy(Function(x) Math.Abs(x - pointNo)).ToList()
					If autre <> pointNo Then
						raison = Nothing
						Dim cheminAutre As List(Of Integer) = RegleCoups.Chemin(_plateauCorrection, couleur, _desRestantsCorrection, DesDuJetCorrection(), autre, pointNo, raison)
						If cheminAutre IsNot Nothing AndAlso cheminAutre.Count = 1 Then
							' cheminAutre(0) is that single die.
							JouerDeCorrection(autre, cheminAutre(0), True)
							Exit For
						End If
					End If
				Next
			End If
			ApresDeCorrection(nbAvant)
		End If
	End Sub

	Private Sub CorrectionCoupGlisser(ByVal source As Integer, ByVal destination As Integer)
		If DesPretsCorrection() Then
			Dim couleur As PlayerColor = CouleurPlateauCorrection()
			_sourceCorrection = 0
			' Source 25 is the bar; the own-checker check applies only to points.
			If source <> 25 Then
				Dim pile As CheckerStack = _plateauCorrection.GetPointCounts(source)
				If Not If(couleur = PlayerColor.White, pile.WhiteCount > 0, pile.BlackCount > 0) Then
					RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionPasDameCeJoueur", "Correction : pas de dame de ce joueur sur cette flèche."))
					AfficherPlateauCorrection()
					Return
				End If
			End If
			Dim nbAvant As Integer = _jeuEnCorrection.Count
			If JouerVersCorrection(source, destination) Then
				ApresDeCorrection(nbAvant)
				Return
			End If
			AfficherPlateauCorrection()
		End If
	End Sub

	''' <summary>
	''' Bears off in passes, each pass playing at most one die. The largest distinct die goes first,
	''' from the source nearest its exact point. Passes stop when a pass plays nothing, no dice
	''' remain, or all 15 checkers are off.
	''' </summary>
	Private Sub CorrectionCoupSortie()
		If DesPretsCorrection() Then
			Dim couleur As PlayerColor = CouleurPlateauCorrection()
			_sourceCorrection = 0
			If Not _plateauCorrection.CanBearOff(couleur) Then
				RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionCeJoueurNePeut", "Correction : ce joueur ne peut pas encore sortir ses dames."))
				AfficherPlateauCorrection()
				Return
			End If
			Dim nbAvant As Integer = _jeuEnCorrection.Count
			Dim joue As Boolean = True
			While joue AndAlso _desRestantsCorrection.Count > 0
				joue = False
				For Each de As Integer In _desRestantsCorrection.Distinct().OrderByDescending(Function(x) x).ToList()
					' The exact point for a die is the die value for White and 25 minus the die
					' for Black; for example, Black with a 4 targets 21.
					Dim cible As Integer = If(couleur = PlayerColor.White, de, 25 - de)
					' Ties in distance favour the higher value (p for White, 25 − p for Black).
					' For example, White with a 4 and checkers on 3 and 5 plays from 5.
					Dim sources As List(Of Integer) = RegleCoups.Sources(_plateauCorrection, couleur).Where(Function(p) RegleCoups.Possible(_plateauCorrection, couleur, p, de)).OrderBy(Function(p) Math.Abs(p - cible)).ThenByDescending(Function(p) If(couleur = PlayerColor.White, p, 25 - p)).ToList()
					For Each source As Integer In sources
						If RegleCoups.Verifier(_plateauCorrection, couleur, _desRestantsCorrection, DesDuJetCorrection(), source, de) Is Nothing Then
							JouerDeCorrection(source, de, False)
							joue = True
							Exit For
						End If
					Next
					If joue Then
						Exit For
					End If
				Next
				If _plateauCorrection.GetOffCount(couleur) = 15 Then
					Exit While
				End If
			End While
			' An unchanged play count means no pass played anything.
			If _jeuEnCorrection.Count = nbAvant Then
				RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionAucuneSortiePossibleAvec", "Correction : aucune sortie possible avec les dés restants."))
				AfficherPlateauCorrection()
				Return
			End If
			ApresDeCorrection(nbAvant)
		End If
	End Sub

	''' <summary>
	''' Undo rebuilds by replay: copy the plays, drop the last one, restart the move, then replay
	''' each source and die without checks. Destinations and hits are recomputed along the way.
	''' </summary>
	Private Sub CorrectionCoupAnnulerDernierDe()
		If _jeuEnCorrection.Count = 0 Then
			RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionAucunJoueAnnuler", "Correction : aucun dé joué à annuler."))
			Return
		End If
		Dim rejouer As New List(Of CoupApplicatif)(_jeuEnCorrection)
		rejouer.RemoveAt(rejouer.Count - 1)
		RecommencerCoupCorrection()
		For Each coup As CoupApplicatif In rejouer
			JouerDeCorrection(coup.Source, coup.De, False)
		Next
		AfficherPlateauCorrection()
		RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionDernierAnnuleRestants", "Correction : dernier dé annulé — dés restants : {0}", String.Join(", ", _desRestantsCorrection)))
	End Sub

	''' <summary>
	''' Converts the working board into an EtatJeu: bar and off counts per colour, plus each point
	''' 1–24.
	''' </summary>
	Private Function EtatDuPlateauCorrection() As EtatJeu
		Dim etat As New EtatJeu With {
			.BarreClair = _plateauCorrection.GetBarCount(PlayerColor.White),
			.BarreFoncee = _plateauCorrection.GetBarCount(PlayerColor.Black),
			.SortiesClair = _plateauCorrection.GetOffCount(PlayerColor.White),
			.SortiesFoncee = _plateauCorrection.GetOffCount(PlayerColor.Black)}
		For pointNo As Integer = 1 To 24
			Dim pile As CheckerStack = _plateauCorrection.GetPointCounts(pointNo)
			etat.Clair(pointNo) = pile.WhiteCount
			etat.Fonce(pointNo) = pile.BlackCount
		Next
		Return etat
	End Function

	''' <summary>
	''' Valide la correction depuis la barre Valider : réapplique les flèches
	''' corrigées à partir du plateau d'avant-coup et applique la correction aux
	''' coups du match en aval.
	''' </summary>
	Private Sub CorrectionCoupValider()
		' Validation needs both dice, and allows remaining dice only when none of them can legally
		' be played.
		If DesDuJetCorrection().Count = 0 Then
			RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionChoisissezAbordDeuxDessus", "Correction : choisissez d'abord les deux dés (dés au-dessus du plateau)."))
			Return
		End If
		Dim c As PlayerColor = CouleurPlateauCorrection()
		If _desRestantsCorrection.Count > 0 AndAlso RegleCoups.MaxJouables(_plateauCorrection, c, _desRestantsCorrection) > 0 Then
			RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionIlResteJouerJouez", "Correction : il reste des dés à jouer ({0}) — jouez-les avant de valider.", String.Join(", ", _desRestantsCorrection)))
			Return
		End If
		' During reprocessing, validation is handed over before the empty-play check below.
		If RetraitementEnCours Then
			ValiderCoupRetraitement()
			Return
		End If
		' An empty play means a blocked roll, which this mode does not accept.
		If _jeuEnCorrection.Count = 0 Then
			RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionAucunCoupPossibleAvec", "Correction : aucun coup possible avec {0}-{1} — un jet bloqué ne se corrige pas ici : changez les dés ou annulez.", _de1Correction, _de2Correction))
			Return
		End If
		Dim coup = _coupEnCorrection
		Dim analyse = coup.Analyse
		Dim etatApres = EtatDuPlateauCorrection()
		' De1 always holds the larger die; for example, dice 3 and 5 give De1 = 5 and De2 = 3.
		Dim candidat As New JeuCandidat With {
			.Etat = etatApres,
			.Coups = New List(Of CoupApplicatif)(_jeuEnCorrection),
			.De1 = Math.Max(_de1Correction, _de2Correction),
			.De2 = Math.Min(_de1Correction, _de2Correction)}
		Dim cle = etatApres.Cle()
		Dim conforme As Boolean = JeuxLegaux(analyse.EtatAvant, analyse.Couleur, candidat.De1, candidat.De2).Any(Function(j) j.Etat.Cle() = cle)
		' La correction est refusée si la position actuelle n'est plus cohérente
		' une fois la différence du coup corrigé appliquée.
		Dim etatAct = EtatActuelPourCorrection(_correctionMancheTerminee)
		If etatAct IsNot Nothing Then
			' Adds the gap between the corrected after-state and the originally recorded
			' after-state onto the current position.
			AjouterDifference(etatAct, etatApres, analyse.EtatApres)
			Dim pc As String = ""
			If Not EtatCoherent(etatAct, pc) Then
				RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionImpossiblePositionObtenueEst", "Correction impossible : la position obtenue n'est plus cohérente ({0}) — le coup joué depuis par l'adversaire dépend sans doute de ce coup. Annulez la correction.", pc))
				Return
			End If
		End If
		' The flag is copied before the correction mode ends, and that copy chooses the apply
		' routine.
		Dim derniere As Boolean = _correctionMancheTerminee
		TerminerCorrectionCoupSouris()
		If derniere Then
			AppliquerCorrectionCoupMancheTerminee(coup, candidat)
		Else
			AppliquerCorrectionCoup(coup, candidat)
		End If
	End Sub

#End Region

#Region "Correction de la position actuelle (menu « Corriger la position »)"

	' Vrai tant qu'une correction de position (menu « Corriger la position ») est en cours.
	Private _correctionEnCours As Boolean

	' Boutons contextuels (départ/tout sortir/valider/annuler) affichés à gauche du
	' plateau pendant une correction de position.
	Private ReadOnly _boutonsCorrection As List(Of Button)

	' Position du plateau juste avant l'ouverture de la correction, pour pouvoir
	' revenir en arrière si l'utilisateur annule.
	Private _positionAvantCorrection As BackgammonTypes.BoardSnapshot

	''' <summary>Vrai tant qu'une correction de la position actuelle est en cours.</summary>
	Private ReadOnly Property CorrectionPositionEnCours As Boolean
		Get
			Return _correctionEnCours
		End Get
	End Property

	''' <summary>Ajoute l'entrée de menu « Corriger la position » sous l'étalonnage
	''' du plateau et crée les boutons de la barre de validation.</summary>
	Private Sub AjouterMenuCorrectionPosition()
		' Board-panel edit events are wired once here; the menu items go right after the
		' calibration item.
		AddHandler boardPanel.EditionClic, AddressOf Edition_Clic
		AddHandler boardPanel.EditionDeplacer, AddressOf Edition_Deplacer

		CreerBoutonsCorrection()

		Dim itemCorriger As New ToolStripMenuItem(Traduction.Tr("correctionPosition.menu", "Corriger la position…"))
		AddHandler itemCorriger.Click, AddressOf CorrigerPosition_Click
		Dim itemRecaler As ToolStripMenuItem = CreerMenuRecalagePlateau()
		' If the calibration item sits in a parent drop-down, the items are inserted there;
		' otherwise they go into the strip that owns it.
		Dim parent As ToolStripMenuItem = TryCast(EtalonagePlateauToolStripMenuItem.OwnerItem, ToolStripMenuItem)
		If parent IsNot Nothing Then
			Dim index As Integer = parent.DropDownItems.IndexOf(EtalonagePlateauToolStripMenuItem) + 1
			parent.DropDownItems.Insert(index, itemCorriger)
			' The recalibration item is optional and is added only when CreerMenuRecalagePlateau
			' returns one.
			If itemRecaler IsNot Nothing Then parent.DropDownItems.Insert(index + 1, itemRecaler)
		Else
			Dim dropDown As ToolStrip = EtalonagePlateauToolStripMenuItem.Owner
			If dropDown IsNot Nothing Then
				Dim index As Integer = dropDown.Items.IndexOf(EtalonagePlateauToolStripMenuItem) + 1
				dropDown.Items.Insert(index, itemCorriger)
				If itemRecaler IsNot Nothing Then dropDown.Items.Insert(index + 1, itemRecaler)
			End If
		End If
	End Sub

	''' <summary>Crée les boutons Départ/Tout sortir/Valider/Annuler positionnés à
	''' gauche du plateau (ancrés sur la zone XGID à gauche du plateau).</summary>
	Private Sub CreerBoutonsCorrection()
		' The buttons form two columns 111 px apart below the XGID box, with rows 34 px apart.
		' Photo and turn share the top row with start and clear, so visibility decides which pair
		' shows.
		Dim marge As Integer = txtXGID.Left
		Dim haut As Integer = txtXGID.Bottom + 12
		For Each entree In New (String, String, Integer, Integer)() {
		  (Traduction.Tr("correctionPosition.btnDepart", "Départ"), "depart", marge, haut),
		  (Traduction.Tr("correctionPosition.btnVider", "Tout sortir"), "vider", marge + 111, haut),
		  (Traduction.Tr("correctionPosition.btnValider", "Valider"), "valider", marge, haut + 34),
		  (Traduction.Tr("correctionPosition.btnAnnuler", "Annuler"), "annuler", marge + 111, haut + 34),
		  (Traduction.Tr("recalagePlateau.btnPhoto", "Nouvelle photo"), "photo", marge, haut),
		  (Traduction.Tr("recalagePlateau.btnTrait", "Au trait : {0}", "?"), "trait", marge + 111, haut)}
			Dim bouton As New Button With {
				.Text = entree.Item1,
				.Tag = entree.Item2,
				.Visible = False,
				.UseVisualStyleBackColor = True
			}
			bouton.SetBounds(entree.Item3, entree.Item4, 105, 28)
			If entree.Item2 = "valider" Then bouton.Font = New Font(bouton.Font, FontStyle.Bold)
			' The Tag is the command key passed to Edition_Commande.
			AddHandler bouton.Click, Sub(sender, ev) Edition_Commande(sender, CStr(DirectCast(sender, Button).Tag))
			txtXGID.Parent.Controls.Add(bouton)
			_boutonsCorrection.Add(bouton)
		Next
	End Sub

	''' <summary>Affiche ou masque les boutons contextuels selon le mode et l'état du
	''' recalage/de la correction (les boutons de recalage en recalage diffusé, ceux de
	''' la correction de position hors recalage ; Annuler masqué quand les positions ne
	''' sont pas figées).</summary>
	Private Sub AfficherBoutonsCorrection(ByVal visible As Boolean)
		' Photo and turn buttons show only during recalibration, and start and clear only outside
		' it; validate and cancel follow the visible flag. Cancel is hidden when
		' RecalageSansAnnulation is True, and an active recalibration sheet hides every button.
		For Each b In _boutonsCorrection
			Dim cle As String = CStr(b.Tag)
			Dim boutonRecalage As Boolean = (cle = "photo" OrElse cle = "trait")
			Dim boutonCorrection As Boolean = (cle = "depart" OrElse cle = "vider")
			Dim affiche As Boolean = visible AndAlso If(boutonRecalage,
				RecalagePlateauEnCours, Not boutonCorrection OrElse Not RecalagePlateauEnCours)
			If cle = "annuler" AndAlso RecalageSansAnnulation() Then affiche = False
			If RecalagePlateauEnCours AndAlso FeuilleRecalageActive() Then affiche = False
			b.Visible = affiche
			If affiche Then b.BringToFront()
		Next
	End Sub

	''' <summary>Menu « Corriger la position » : ouvre le mode correction (ajout/
	''' retrait de dames sur le plateau, compteurs, cube, dés, trait) avec la barre
	''' Valider/Annuler à gauche du plateau.</summary>
	Private Sub CorrigerPosition_Click(sender As Object, e As EventArgs)
		' Refusal reasons are checked in order, and only the first one that applies is shown.
		If CorrectionPositionEnCours Then Return
		Dim refus As String = Nothing
		If Not _matchInitialized Then
			refus = Traduction.Tr("correctionPosition.refusMatch", "Créez d'abord un match.")
		ElseIf _modeAutomatique Then
			refus = Traduction.Tr("correctionPosition.refusAutomatique", "En mode Automatique, la position est recalée sur les photos : correction manuelle indisponible.")
		ElseIf _inspecting Then
			refus = Traduction.Tr("correctionPosition.refusInspection", "Terminez d'abord l'inspection en cours.")
		ElseIf boardPanel.DoublingCubeProposed Then
			refus = Traduction.Tr("correctionPosition.refusVideau", "Répondez d'abord à la proposition de videau.")
		ElseIf _moveHistory.Count > 0 Then
			refus = Traduction.Tr("correctionPosition.refusDesJoues", "Des dés ont déjà été joués ce tour : annulez-les (bouton Annuler du plateau) ou validez le tour, puis corrigez la position.")
		End If
		If refus IsNot Nothing Then
			MessageBox.Show(Me, refus, Traduction.Tr("correctionPosition.titre", "Corriger la position"), MessageBoxButtons.OK, MessageBoxIcon.Information)
			Return
		End If
		' L'état initial est sauvegardé (pour revenir en arrière à l'annulation).
		_positionAvantCorrection = _boardManager.CloneSnapshot()
		_selectedSourcePoint = 0
		boardPanel.HighlightPoint = 0
		' Editing starts on White, with both players' names passed to the panel.
		boardPanel.CouleurEdition = PlayerColor.White
		boardPanel.ModeEdition = True
		boardPanel.NomEditionBlanc = NomJoueurCouleur(PlayerColor.White)
		boardPanel.NomEditionNoir = NomJoueurCouleur(PlayerColor.Black)
		' The flag is set only after the snapshot and panel setup, just before the buttons are
		' shown.
		_correctionEnCours = True
		AfficherBoutonsCorrection(True)
		AfficherComptesCorrection(Traduction.Tr("correctionPosition.debut", "Correction de la position : modifiez le plateau, puis Valider ou Annuler (à gauche du plateau)."))
	End Sub

#End Region
End Class
