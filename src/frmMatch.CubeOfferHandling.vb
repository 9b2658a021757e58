Imports System.Drawing.Imaging
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports CheckerDetector.CheckerDetector
Imports Femto.BackgammonTypes
Imports Femto.Mcp
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports OpenCvSharp.Blob
Imports OpenCvSharp.ML


Partial Public Class frmMatch
	Inherits Form

	Private Enum CarreauEtat
		DameClair = 1
		DameFoncee = 2
		SansCouleur = 3
	End Enum

	'Session en cours="bancEssai"

	' Private Const DilatationDifferenceReferenceLogo As Integer = 19

	'Photos de position normale sans le videau dans la bande, tant qu'aucune photo n'a montré sa place.
	'Joueur dont la présentation du videau a été refusée ou annulée (Aucun quand tout le monde est prêt).
	'Notation d'avant la présentation du videau, pour pouvoir l'annuler (Nothing sans présentation en cours).

	'Prise du videau annulable par Ctrl + Z tant que le preneur n'a pas joué son coup : état du
	'videau avant la prise, notation à restaurer et nombres de lignes des coups au moment de la prise.

	'Joueur ayant signalé ("MAL PLACÉ ?") que le videau traîne encore sur la bande (Aucun sinon).
	Private _priseVideauMalPlaceSignalee As PlayerColor

	'Réponse au pavé attendue pour un videau proposé : côté où ranger le videau en cas de prise
	'("bas" ou "haut") et joueur qui répond.
	Private _reponseVideauPaveActive As Boolean
	Private _reponseVideauPaveCote As String
	Private _reponseVideauPaveRepondant As PlayerColor

	'Recalage du plateau virtuel Femto sur le plateau réel (« Repartir de la position du plateau ») :
	'videau vu, joueur au trait, note à vérifier, décrochage de pendule et couleur du joueur dont le
	'coup n'a pas été compris.
	Private _recalagePlateauEnCours As Boolean
	Private _recalageVideau As VideauBande
	Private _recalageJoueurAuTrait As PlayerColor
	Private _recalageNote As String
	Private _recalageDecrochage As Boolean
	Private _recalageCouleurDecrochage As Integer
	'Nombre de recalages du plateau dans le match.
	Private _nombreRecalagesMatch As Integer
	Private _feuilleRecalage As FeuilleRecalage

	'Joueur qui a proposé le videau en mode automatique (Aucun sinon) : son adversaire accepte ou refuse.
	Private _doubleurAutomatique As PlayerColor

	'Dernière place connue du videau en mode automatique ('absent' pendant une proposition).

	'Vrai dès que l'axe du plateau est fixé par l'utilisateur (CTRL+0) ou par une correction du
	'videau.

	' Horloges

	Private _notationAvantVideauManuel As InstantaneNotation

	'Joueur qui joue après une prise du videau en mode automatique

	'Raison du refus de la présentation quand le videau est chez l'adversaire
	Private Const RaisonVideauChezAdversaire As String = "le videau appartient à l'adversaire"

	''' <summary>
	''' Annule la prise du videau : tant que le preneur n'a pas joué son coup, la prise peut être
	''' annulée (Ctrl + Z). Restaure la notation enregistrée pour la prise, réécrit le .xgid du
	''' match, remet le videau dans son état d'avant la prise et rend la main au doubleur (pendule).
	''' </summary>
	''' <returns>False s'il n'y a rien à annuler : hors mode automatique, pas de prise annulable,
	''' proposition de videau en cours, ou le preneur a déjà joué (la prise n'est alors plus
	''' annulable).</returns>
	Private Function AnnulerPriseVideau(ByRef texte As String) As Boolean
		texte = ""
		If Not _modeAutomatique Then Return False

		Dim joueurAvantPrise = _priseAnnulableDoubleur
		' Aucun, or any value other than White or Black, means no take was recorded as undoable.
		If joueurAvantPrise <> PlayerColor.White AndAlso joueurAvantPrise <> PlayerColor.Black Then Return False

		If _priseAnnulableNotation Is Nothing OrElse boardPanel Is Nothing Then Return False
		' Nothing is undone while a new offer is still waiting for an answer.
		If boardPanel.DoublingCubeProposed Then Return False

		' Le preneur a-t-il joué son coup entre-temps ? Si les coups enregistrés ont changé, la
		' prise n'est plus annulable.
		If lvMoves.Items.Count <> _priseAnnulableNombreLignes OrElse
		   _gameLines.Count <> _priseAnnulableNombreLignesMat OrElse
		   _lignesXgidCoups.Count <> _priseAnnulableNombreLignesXgid OrElse
		   (If(_pendingWhiteLine, "") <> _priseAnnulableEnAttente) Then
			_priseAnnulableDoubleur = PlayerColor.Aucun
			_priseAnnulableNotation = Nothing
			Return False
		End If

		'La notation revient à celle enregistrée pour la prise.
		Dim notationSauvegardee As InstantaneNotation = _notationAvantDernierCoup
		_notationAvantDernierCoup = _priseAnnulableNotation
		RestaurerNotationAvantCoup()
		_notationAvantDernierCoup = notationSauvegardee

		' The match .xgid is rewritten after the notation rollback so the file no longer holds the
		' "Doubles" and "Takes" lines.
		EcrireFichierXgidCoups()

		' The presentation snapshot is dropped as well, so AnnulerPresentationEnCours cannot roll
		' back a second time after the take is undone.
		_notationAvantPresentation = Nothing
		_match.CubeValue = _priseAnnulableValeur
		_match.CubeOwner = _priseAnnulableProprietaire
		boardPanel.CubeValue = _priseAnnulableValeur
		boardPanel.CubeOwner = _priseAnnulableProprietaire
		' An empty saved place becomes Nothing, meaning no reference place is known, rather than
		' an empty string being compared with later photos.
		_placeVideauReference = If(String.IsNullOrEmpty(_priseAnnulablePlace), Nothing, _priseAnnulablePlace)
		_photosNormalesVideauAbsent = 0
		_priseVideauMalPlaceSignalee = PlayerColor.Aucun
		_reponseVideauPaveActive = False
		_joueurApresPriseVideau = PlayerColor.Aucun
		_doubleurAutomatique = PlayerColor.Aucun

		' Matching the alert text, the doubler's next photo is treated as a move and the cube is
		' not looked at.
		_presentationRefuseePour = joueurAvantPrise
		_moveManager.SetCurrentPlayer(joueurAvantPrise)
		_joueurActif = joueurAvantPrise
		boardPanel.ActivePlayer = joueurAvantPrise
		_delayRestant = _delayInitial

		UpdateClockHighlight()
		RefreshMatchUI()
		RefreshBoardUI()

		' "white" or "black" means the cube goes back at its old value on that side. Any other
		' owner, centre included, means it goes back to the centre on 64.
		Dim proprietaire As String = _priseAnnulableProprietaire.ToLower
		Dim installation As String
		Select Case proprietaire
			Case "white", "black" : installation = Traduction.Tr("frmMatch.alerte.PriseAnnuleeVideauPossede", "remettez le videau à {0} du côté de {1}", _
				   _priseAnnulableValeur, NomJoueurCouleur(If(proprietaire = "white", PlayerColor.White, PlayerColor.Black)))
			Case Else : installation = Traduction.Tr("frmMatch.alerte.PriseAnnuleeVideauCentre", "remettez le videau au centre de la bande, sur 64")
		End Select
		texte = Traduction.Tr("frmMatch.alerte.PriseVideauAnnulee", "Proposition et prise du videau annulées (« Doubles » et « Takes » retirés) : {0}. {1} : rappuyez sur votre pendule, votre coup sera analysé sans regarder le videau.",
			installation, NomJoueurCouleur(joueurAvantPrise))

		' The undo is one-shot: clearing the doubler makes the next Ctrl + Z return False at the
		' colour check.
		_priseAnnulableDoubleur = PlayerColor.Aucun
		_priseAnnulableNotation = Nothing
		Return True
	End Function

	''' <summary>
	''' Annule la présentation du videau (Ctrl + Z) tant que la proposition est encore sur le
	''' plateau graphique : retire la proposition, restaure la notation d'avant la présentation,
	''' remet le videau à sa place d'avant la présentation et rend la main au doubleur (pendule,
	''' alerte).
	''' </summary>
	''' <returns>False s'il n'y a rien à annuler : pas de doubleur, pas de notation d'avant la
	''' présentation, ou proposition déjà retirée du plateau graphique.</returns>
	Private Function AnnulerPresentationEnCours() As Boolean
		_reponseVideauPaveActive = False
		Dim joueurPresentation = _doubleurAutomatique
		' Only a White or Black doubler means a presentation is in progress.
		If joueurPresentation <> PlayerColor.White AndAlso joueurPresentation <> PlayerColor.Black Then Return False
		If _notationAvantPresentation Is Nothing Then Return False

		'La proposition doit encore être sur le plateau graphique
		If Not boardPanel.AnnulerPropositionVideau() Then Return False

		'La notation retrouve alors l'état sans la présentation
		Dim notationSauvegardee As InstantaneNotation = _notationAvantDernierCoup
		_notationAvantDernierCoup = _notationAvantPresentation
		RestaurerNotationAvantCoup()
		_notationAvantDernierCoup = notationSauvegardee

		_notationAvantPresentation = Nothing
		_doubleurAutomatique = PlayerColor.Aucun
		' Without a saved place, the reference keeps the "absent" value set while the offer was
		' pending.
		If Not String.IsNullOrEmpty(_placeVideauAvantPresentation) Then _placeVideauReference = _placeVideauAvantPresentation
		_photosNormalesVideauAbsent = 0

		' As in the refused-presentation path, the doubler must press the clock again and the next
		' photo is read as a move.
		_presentationRefuseePour = joueurPresentation
		_moveManager.SetCurrentPlayer(joueurPresentation)
		_joueurActif = joueurPresentation
		boardPanel.ActivePlayer = joueurPresentation
		_delayRestant = _delayInitial
		UpdateClockHighlight()
		RefreshMatchUI()
		RefreshBoardUI()

		AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.PresentationVideauParAnnuleeDoubles", "Présentation du videau par {0} annulée (« Doubles » retiré de la notation). {1} : rappuyez sur votre pendule, votre coup sera analysé sans regarder le videau.",
			NomJoueurCouleur(joueurPresentation), NomJoueurCouleur(joueurPresentation)), 0, True)
		Return True
	End Function

	''' <summary>
	''' Vrai si le videau est chez l'adversaire du joueur (prenable), False au centre, chez lui ou non connu.
	''' </summary>
	Private Function VideauAppartientAAdversaire(ByVal joueur As PlayerColor) As Boolean
		If joueur <> PlayerColor.White AndAlso joueur <> PlayerColor.Black Then Return False

		' A Nothing owner is read as "center", and an empty owner is handled the same way below.
		Dim cubeOwner As String = If(boardPanel.CubeOwner, "center").ToLower

		If cubeOwner = "" OrElse cubeOwner = "center" Then Return False
		If cubeOwner = If(joueur = PlayerColor.White, "white", "black") Then Return False
		Return True
	End Function

	''' <summary>
	''' Traite une présentation du videau vue sur une photo : la refuse (partie Crawford, videau
	''' chez l'adversaire, videau mort, proposition impossible) ou la propose à l'adversaire.
	''' </summary>
	Private Sub TraiterPresentationVideau(ByVal doubleur As PlayerColor)
		Dim adversaire = If(doubleur = PlayerColor.White, PlayerColor.Black, PlayerColor.White)

		'Le videau ne peut être présenté qu'hors partie Crawford, au centre ou chez le doubleur, et
		'tant qu'il n'est pas mort (une partie gagnée au videau actuel suffit déjà au doubleur).

		Dim cubeOwner As String = If(boardPanel.CubeOwner, "center").ToLower
		Dim raison As String = ""

		If _isCrawfordGame Then
			raison = Traduction.Tr("frmMatch.refusVideau.Crawford", "partie Crawford : le videau ne peut pas être proposé")
		ElseIf cubeOwner <> "center" AndAlso cubeOwner <> If(doubleur = PlayerColor.White, "white", "black") Then
			raison = Traduction.Tr("frmMatch.refusVideau.Adversaire", RaisonVideauChezAdversaire)
		ElseIf _matchLength > 0 Then
			Dim scoreDoubleur As Integer = If(doubleur = PlayerColor.White, _match.Score1, _match.Score2)
			' A cube value of 0 is counted as 1. Example: match to 7, doubler on 5, cube at 2: 5 +
			' 2 >= 7, so the presentation is refused.
			Dim valeurCube As Integer = Math.Max(1, _match.CubeValue)
			If scoreDoubleur + valeurCube >= _matchLength Then
				raison = Traduction.Tr("frmMatch.refusVideau.Mort", "le videau est mort pour {0} : avec {1} point(s) dans un match en {2}, une partie gagnée au videau actuel ({3}) lui suffit déjà, doubler ne lui rapporterait rien", NomJoueurAffiche(doubleur), scoreDoubleur, _matchLength, valeurCube)
			End If
		End If

		If raison = "" Then
			'Présentation valide : la notation d'avant est mémorisée pour l'annulation éventuelle de
			'la présentation (AnnulerPresentationEnCours)
			MemoriserAvantPresentation()
			_moveManager.SetCurrentPlayer(doubleur)
			_currentTurnMoves.Clear()
			_currentTurnDice = ""
			boardPanel.ActivePlayer = doubleur

			boardPanel.CanDouble = True
			'Les boutons de réponse ne s'affichent sur le plateau que si la réponse ne passe pas par
			'la pendule.
			boardPanel.AfficherBoutonsReponseVideau = Not ReponseVideauParPenduleActive()
			' If the board rejects the offer, raison is filled and the presentation falls into the
			' refusal path below.
			If boardPanel.TriggerDoublingProposal Then
			Else
				raison = Traduction.Tr("frmMatch.refusVideau.Impossible", "proposition impossible dans l'état actuel du jeu")
			End If
		End If

		If raison <> "" Then
			' On refusal the doubler keeps the turn with a fresh delay. _presentationRefuseePour
			' marks that the next photo is read as a move.
			_presentationRefuseePour = doubleur
			_joueurActif = doubleur
			boardPanel.ActivePlayer = doubleur
			_delayRestant = _delayInitial
			UpdateClockHighlight()
			RefreshBoardUI()
			Dim message As String = Traduction.Tr("frmMatch.etat.VideauPresenteParNonPris", "Videau présenté par {0} NON pris en compte : {1}. Remettez le videau à sa place, lancez les dés, jouez puis appuyez sur la pendule{2}",
				NomJoueurCouleur(doubleur), raison, " " & Traduction.Tr("frmMatch.etat.SiVousAviezDejaJoue", "(si vous aviez déjà joué, rappuyez sur votre pendule : la photo suivante est analysée comme un coup, sans regarder le videau)."))
			RefreshStatus(message)
			AfficherAlerteJeu(message, 0, True)
		Else
			_doubleurAutomatique = doubleur
			'L'adversaire répond au pavé.
			_reponseVideauPaveActive = True
			_reponseVideauPaveRepondant = adversaire
			'Côté de la bande où l'adversaire rangera le videau s'il le prend
			Dim orientationNormale As Boolean = Not _orientationNormaleConfirmee
			' Read as (adversaire = White) = orientationNormale. White answering with
			' orientationNormale True gives "bas"; flipping either one gives "haut".
			_reponseVideauPaveCote = If(adversaire = PlayerColor.White = orientationNormale, "bas", "haut")
			' "absent" marks the cube as off the bar while the offer is pending.
			_placeVideauReference = "absent"
			_joueurActif = adversaire
			boardPanel.ActivePlayer = adversaire
			UpdateClockHighlight()
			RefreshMatchUI()
			RefreshBoardUI()
			If ReponseVideauParPenduleActive() Then
				' The value shown is the proposed one, twice the current cube. Example: a cube at
				' 2 is offered at 4.
				RefreshStatus(Traduction.Tr("frmMatch.etat.ProposeVideauPosezVideauCentre", "{0} propose le videau à {1} — {2} : posez le videau (au centre = refus, en haut ou en bas = acceptation) puis appuyez sur votre pendule.", NomJoueurCouleur(doubleur), _match.CubeValue * 2, NomJoueurCouleur(adversaire)))
			Else
				RefreshStatus(Traduction.Tr("frmMatch.etat.ProposeVideauCliquezAccepterOu", "{0} propose le videau à {1} — {2} : cliquez Accepter ou Refuser sur le plateau.", NomJoueurCouleur(doubleur), _match.CubeValue * 2, NomJoueurCouleur(adversaire)))
			End If
		End If
	End Sub

	'En mode automatique, la réponse au videau proposé passe par la pendule.
	Private Function ReponseVideauParPenduleActive() As Boolean
		' Outside automatic mode the answer goes through the on-board buttons.
		If _modeAutomatique Then Return True
		Return False
	End Function

	''' <summary>
	''' Applique la réponse donnée au pavé au videau proposé : prise (videau rangé du côté retenu)
	''' ou refus. Sans proposition en cours, le signale dans la barre d'état.
	''' </summary>
	Private Sub RepondreVideauAuPave(ByVal prend As Boolean)
		' The flag is cleared first, so a repeated keypress does not answer the same offer twice.
		_reponseVideauPaveActive = False
		Dim repondant As String = NomJoueurCouleur(_reponseVideauPaveRepondant)
		'Réponse claire : la prise en compte n'est plus suspecte
		_priseVideauMalPlaceSignalee = PlayerColor.Aucun
		EffacerAlerteJeu()

		' Both calls return False when no offer is pending any more. That case only shows a status
		' message.
		If (If(prend, boardPanel.AccepterPropositionVideau(_reponseVideauPaveCote),
				boardPanel.RefuserPropositionVideau())) Then
		Else
			RefreshStatus(Traduction.Tr("frmMatch.etat.ReponseVideauPlusPropositionCours", "Réponse au videau : plus de proposition en cours."))
		End If
		RefreshBoardUI()
	End Sub

	Private Sub BoardPanel_DoublingAccepted(sender As Object, newValue As Integer)
		_reponseVideauPaveActive = False
		' The doubler is captured now because _doubleurAutomatique is cleared further down, while
		' the take undo needs it at the end. Outside automatic mode it stays Aucun, so no undoable
		' take is recorded.
		Dim accepteur As PlayerColor = If(_modeAutomatique, _doubleurAutomatique, PlayerColor.Aucun)
		_notationAvantVideauManuel = Nothing
		_match.CubeValue = newValue
		_match.CubeOwner = boardPanel.CubeOwner

		_currentTurnMoves.Clear()
		_currentTurnMoves.Add("Takes")
		_currentTurnDice = ""
		' "Takes" is saved by SaveTurn after a first EndTurn, and a second EndTurn follows it. In
		' automatic mode the clock and active player are then set to the doubler explicitly.
		_moveManager.EndTurn()
		boardPanel.ActivePlayer = _moveManager.CurrentPlayer

		SaveTurn()
		_moveManager.EndTurn()
		boardPanel.ActivePlayer = _moveManager.CurrentPlayer
		If _modeAutomatique AndAlso _doubleurAutomatique <> PlayerColor.Aucun Then
			Dim adversaire = If(_doubleurAutomatique = PlayerColor.White, PlayerColor.Black, PlayerColor.White)

			_joueurActif = _doubleurAutomatique
			boardPanel.ActivePlayer = _doubleurAutomatique
			_delayRestant = _delayInitial
			UpdateClockHighlight()

			' The doubler plays after the take, and _joueurApresPriseVideau records this.
			PreparerReferenceVideauApresPrise()
			_joueurApresPriseVideau = _doubleurAutomatique

			RefreshStatus(Traduction.Tr("frmMatch.etat.VideauAccepteRangezVideauVotre", "Videau accepté à {0} — {1} : rangez le videau de votre côté de la bande. {2} lance les dés, joue puis appuie sur sa pendule.", newValue, NomJoueurCouleur(adversaire), NomJoueurCouleur(_doubleurAutomatique)))
			_doubleurAutomatique = PlayerColor.Aucun
		End If
		RefreshMatchUI()
		RefreshBoardUI()

		If Not _modeAutomatique Then
			CheckAndAutoSkipFullPrime()
		End If

		' MemoriserPriseAnnulable may leave no undoable take. The log line is only written when
		' one was recorded.
		If accepteur <> PlayerColor.Aucun Then
			MemoriserPriseAnnulable(accepteur)
			If _priseAnnulableDoubleur <> PlayerColor.Aucun Then _
				JournaliserEvenement($"Videau pris : « Doubles / Takes » inscrits ; Ctrl + Z les annule tant que {NomJoueurCouleur(accepteur)} n'a pas joué.")
		End If

	End Sub

	Private Sub BoardPanel_DoublingRejected(sender As Object)
		_reponseVideauPaveActive = False
		' A drop ends the game, so any pending take undo is cleared.
		_priseAnnulableDoubleur = PlayerColor.Aucun
		_notationAvantVideauManuel = Nothing
		tmrClock.Stop()
		_doubleurAutomatique = PlayerColor.Aucun
		' The current player is taken before EndTurn. That player wins the game at the current
		' cube value, not the offered one.
		Dim gagnant As PlayerColor = _moveManager.CurrentPlayer
		_moveManager.EndTurn()
		boardPanel.ActivePlayer = _moveManager.CurrentPlayer
		_currentTurnMoves.Clear()
		_currentTurnMoves.Add("Drops")
		_currentTurnDice = ""
		SaveTurn()

		EndGameWithWinner(gagnant, _match.CubeValue, False, Traduction.Tr("frmMatch.victoire.VideauRefuse", "videau refusé"))
	End Sub

	''' <summary>
	''' Vrai pendant le recalage du plateau virtuel Femto sur le plateau réel (« Repartir de la
	''' position du plateau »).
	''' </summary>
	Private ReadOnly Property RecalagePlateauEnCours As Boolean
		Get
			Return _recalagePlateauEnCours
		End Get
	End Property

	''' <summary>
	''' Vrai quand le recalage vient d'un décrochage de la pendule : il ne peut alors pas être annulé.
	''' </summary>
	Private Function RecalageSansAnnulation() As Boolean
		' A realignment triggered by a clock unhook cannot be cancelled. The sheet's Cancel button
		' is disabled from this value.
		Return _recalagePlateauEnCours AndAlso _recalageDecrochage
	End Function

	''' <summary>
	''' Item de menu : repart de la position du plateau.
	''' </summary>
	Private Function CreerMenuRecalagePlateau() As ToolStripMenuItem
		Dim repartir As New ToolStripMenuItem(Traduction.Tr("recalagePlateau.menu", "Repartir de la position du plateau…"))
		AddHandler repartir.Click, AddressOf RecalagePlateau_Click
		Return repartir
	End Function

	''' <summary>
	''' Vrai quand un recalage du plateau est possible au décrochage de la pendule : session
	''' automatique hors banc d'essai, sans recalage, correction de position ou de coup, retraitement
	''' ni annulation en cours.
	''' </summary>
	Private Function RecalageAuDecrochagePossible() As Boolean
		' All listed activities are exclusive: a clock-unhook realignment only starts when none of
		' them is in progress.
		Return _modeAutomatique AndAlso Not _bancEssaiActif AndAlso Not RecalagePlateauEnCours AndAlso Not CorrectionPositionEnCours AndAlso
		Not RetraitementEnCours AndAlso Not CorrectionCoupEnCours AndAlso Not AnnulationCoupEnAttente
	End Function

	''' <summary>
	''' Remet à zéro le compte des recalages du match.
	''' </summary>
	Private Sub ReinitialiserRecalagesMatch()
		_nombreRecalagesMatch = 0

	End Sub

	''' <summary>
	''' Position proposée au recalage, lue flèche par flèche sur la photo : une flèche où deux
	''' couleurs sont vues garde la plus nombreuse, une pile d'au moins 5 dames plus basse que sur la
	''' position de référence reprend le compte de la référence. Les dames non vues (15 par couleur)
	''' sont sorties, ou mises sur la barre quand des dames restent hors du jan intérieur et que la
	''' référence compte moins de sorties. Les anomalies sont ajoutées à notes.
	''' </summary>
	Private Function PositionProposeeRecalage(ByVal zones As List(Of CheckerDetector.ZoneDetectionResult),
											  ByVal reference As EtatJeu,
											  ByVal notes As List(Of String)) As EtatJeu
		Dim proposee As New EtatJeu

		For Each zone In zones
			Dim zoneJeu = ZoneJeuCamera(zone.NumeroZone)
			' Zones that do not map to points 1 to 24 are ignored.
			If zoneJeu >= 1 AndAlso zoneJeu <= 24 Then
				proposee.Clair(zoneJeu) = zone.Slots.Where(Function(s) s.Etat = CarreauEtat.DameClair).Count
				proposee.Fonce(zoneJeu) = zone.Slots.Where(Function(s) s.Etat = CarreauEtat.DameFoncee).Count
				Dim sansCouleur As Integer = zone.Slots.Where(Function(s) s.Etat = CarreauEtat.SansCouleur).Count
				' Checkers seen without a colour count for neither side and only add a note.
				If sansCouleur > 0 Then notes.Add(Traduction.Tr("recalagePlateau.note.SansCouleur", "flèche {0} : {1} dame(s) sans couleur", zoneJeu.ToString, sansCouleur.ToString))
			End If
		Next

		For zoneJeu As Integer = 1 To 24
			If proposee.Clair(zoneJeu) > 0 AndAlso proposee.Fonce(zoneJeu) > 0 Then
				'Deux couleurs sur une même flèche : on garde la plus nombreuse.
				notes.Add(Traduction.Tr("recalagePlateau.note.DeuxCouleurs", "flèche {0} : deux couleurs vues", zoneJeu.ToString))
				' On a tie the light (Clair) count is kept.
				If proposee.Clair(zoneJeu) >= proposee.Fonce(zoneJeu) Then proposee.Fonce(zoneJeu) = 0 Else proposee.Clair(zoneJeu) = 0
			End If
			If reference IsNot Nothing Then
				' A single-colour stack of 5 or more is only ever raised to the reference count,
				' never lowered. Example: 5 seen where the reference has 7 gives 7.
				If proposee.Clair(zoneJeu) >= 5 AndAlso proposee.Fonce(zoneJeu) = 0 AndAlso reference.Clair(zoneJeu) > proposee.Clair(zoneJeu) Then proposee.Clair(zoneJeu) = reference.Clair(zoneJeu)
				If proposee.Fonce(zoneJeu) >= 5 AndAlso proposee.Clair(zoneJeu) = 0 AndAlso reference.Fonce(zoneJeu) > proposee.Fonce(zoneJeu) Then proposee.Fonce(zoneJeu) = reference.Fonce(zoneJeu)
			End If
		Next

		For couleur As Integer = 1 To 2
			Dim dames As Integer() = proposee.Dames(couleur)
			Dim vues As Integer = 0
			Dim vuesPlein As Integer = 0
			For zoneJeu As Integer = 1 To 24
				vues += dames(zoneJeu)
				' The home board is points 1 to 6 for colour 1 and 19 to 24 for colour 2.
				' vuesPlein counts the checkers seen outside it.
				If couleur = 1 AndAlso zoneJeu <= 6 Then
				ElseIf couleur = 2 AndAlso zoneJeu >= 19 Then
				Else
					vuesPlein += dames(zoneJeu)
				End If
			Next
			Dim couleurJoueur As String = NomJoueurCouleur(JoueurDepuisCouleurInterne(couleur))

			' With more than 15 seen, borne-off and bar counts are left unset for this colour and
			' only a note is added.
			If vues > 15 Then
				notes.Add(Traduction.Tr("recalagePlateau.note.TropDeDames", "{0} : {1} dames vues, plus de 15", couleurJoueur, vues.ToString))
				Continue For
			End If

			Dim sorties As Integer = 15 - vues
			Dim referenceSorties As Integer = If(reference Is Nothing, 0, reference.Sorties(couleur))
			Dim barre As Integer = 0
			' Fewer missing checkers than the reference's borne-off count: all missing checkers
			' are counted as borne off. A note is added when the count is strictly lower.
			If sorties <= referenceSorties Then
				If sorties < referenceSorties Then
					notes.Add(Traduction.Tr("recalagePlateau.note.SortiesEnMoins", "{0} : {1} sortie(s) au lieu de {2} (dame vue en trop ?)", couleurJoueur, sorties.ToString, referenceSorties.ToString))
				End If
			ElseIf vuesPlein = 0 Then
				'Toutes les dames vues sont dans le jan intérieur : les dames non vues sont comptées
				'comme sorties.
			Else
				' The reference's borne-off count is kept and the rest go on the bar. Example: 12
				' seen, some outside the home board, reference 1 borne off: 1 borne off, 2 on the
				' bar.
				barre = sorties - referenceSorties
				sorties = referenceSorties
				' The bar note is skipped only when the bar count matches the reference's.
				If reference Is Nothing OrElse barre <> reference.Barre(couleur) Then
					notes.Add(Traduction.Tr("recalagePlateau.note.Barre", "{0} : {1} dame(s) non vue(s) mise(s) sur la barre", couleurJoueur, barre.ToString))
				End If
			End If
			If couleur = 1 Then
				proposee.SortiesClair = sorties
				proposee.BarreClair = barre
			Else
				proposee.SortiesFoncee = sorties
				proposee.BarreFoncee = barre
			End If
		Next

		Return proposee

	End Function

	''' <summary>
	''' Écrit une position proposée sur le plateau virtuel Femto (points, barre et sorties) et
	''' rafraîchit le plateau graphique ; au joueur de le corriger à la souris et de valider.
	''' </summary>
	Private Sub EcrireEtatSurPlateauRecalage(ByVal etat As EtatJeu)

		If etat Is Nothing OrElse _boardManager Is Nothing Then Exit Sub

		For zoneJeu As Integer = 1 To 24
			' SetPointCount takes the dark count first, then the light one. Clair is White and
			' Fonce is Black, as in EtatDuPlateauRecalage.
			_boardManager.SetPointCount(zoneJeu, etat.Fonce(zoneJeu), etat.Clair(zoneJeu))
		Next
		_boardManager.SetBarCount(PlayerColor.White, etat.BarreClair)
		_boardManager.SetBarCount(PlayerColor.Black, etat.BarreFoncee)
		_boardManager.SetOffCount(PlayerColor.White, etat.SortiesClair)
		_boardManager.SetOffCount(PlayerColor.Black, etat.SortiesFoncee)

		' The panel is given the manager again before the refresh so it draws the written
		' position.
		boardPanel.BoardManager = _boardManager
		RefreshBoardUI()

	End Sub

	''' <summary>
	''' Position actuelle du plateau virtuel Femto (points, barre et sorties).
	''' </summary>
	Private Function EtatDuPlateauRecalage() As EtatJeu
		Dim etat As New EtatJeu
		For zoneJeu As Integer = 1 To 24
			Dim pile As CheckerStack = _boardManager.GetPointCounts(zoneJeu)
			etat.Clair(zoneJeu) = pile.WhiteCount
			etat.Fonce(zoneJeu) = pile.BlackCount
		Next
		etat.BarreClair = _boardManager.GetBarCount(PlayerColor.White)
		etat.BarreFoncee = _boardManager.GetBarCount(PlayerColor.Black)
		etat.SortiesClair = _boardManager.GetOffCount(PlayerColor.White)
		etat.SortiesFoncee = _boardManager.GetOffCount(PlayerColor.Black)
		Return etat
	End Function

	''' <summary>
	''' Affiche la consigne du recalage : dans la feuille de recalage quand elle s'ouvre, sinon en
	''' alerte de jeu ; met à jour le bouton du joueur au trait et les comptes.
	''' </summary>
	Private Sub AfficherMessageRecalage()

		Dim joueurAuTrait As String = NomJoueurCouleur(_recalageJoueurAuTrait)
		Dim videauInfo As String = If(_recalageVideau.Trouve,
			Traduction.Tr("recalagePlateau.videauVu", "videau vu ({0})", PlaceVideauAffichee(_recalageVideau.Place)),
			Traduction.Tr("recalagePlateau.videauNonVu", "videau non vu dans la bande (sa place sera déduite de son propriétaire)"))

		' The "did not understand the move" prefix only appears for a clock-unhook realignment.
		Dim message = If(_recalageDecrochage, Traduction.Tr("recalagePlateau.alerte.Decrochage", "Femto n'a pas compris le coup de {0}.", NomJoueurCouleur(JoueurDepuisCouleurInterne(_recalageCouleurDecrochage))) & " ", "") &
			Traduction.Tr("recalagePlateau.alerte.Consigne2", "Comparez le plateau graphique au plateau réel ({0} ; au trait : {1}).{2}• Identiques : Valider (ou pendule du joueur qui vient de jouer).{2}• Différents : corrigez le plateau réel puis « Nouvelle photo » (Espace), ou corrigez le plateau graphique à la souris, puis Valider.", videauInfo, joueurAuTrait, vbCrLf)

		message &= vbCrLf & Traduction.Tr("recalagePlateau.alerte.FenetreAValidation", "À la validation, une fenêtre montre les dés du coup (à corriger au clavier, 1 à 6), le videau et le joueur au trait (Ctrl + Z est inactif ici).")

		If _recalageNote <> "" Then message &= vbCrLf & Traduction.Tr("recalagePlateau.alerte.AVerifier", "À vérifier : {0}.", _recalageNote)

		' When the sheet opens, all instructions go there and the method exits. The game alert
		' only points to the sheet. The full message below is used only when the sheet does not
		' open.
		If OuvrirFeuilleRecalage() Then
			Dim poussee = If(_recalageDecrochage, Traduction.Tr("recalagePlateau.alerte.Decrochage", "Femto n'a pas compris le coup de {0}.", NomJoueurCouleur(JoueurDepuisCouleurInterne(_recalageCouleurDecrochage))), Traduction.Tr("recalagePlateau.feuille.EnteteMenu", "Repartir de la position du plateau : la position validée ici devient la position de la partie."))
			_feuilleRecalage.AfficherConsigne(poussee,
				Traduction.Tr("recalagePlateau.feuille.Consigne", "Comparez le plateau affiché à côté avec le plateau réel.{0}• Pareils : rien à faire ici, passez aux dés (②).{0}• Femto s'est trompé, le plateau réel est juste : corrigez le plateau affiché à la souris (clic gauche : dames de {1}, clic droit : dames de {2}, glisser : déplacer une dame). Si une main, un dé ou un reflet cachait une dame : écartez-le sans toucher aux dames, puis « Nouvelle photo ».{0}• Le coup joué sur le plateau réel est faux (coup illégal, dame mal posée) : gardez-le tel quel (Femto l'inscrit tel que joué, ligne « À vérifier »), ou faites-le rejouer : dames d'avant le coup remises, coup rejoué, puis « Nouvelle photo ».{0}Les dés réels ne sont plus lus pendant le recalage : laissez-les ou ramassez-les, les dés du coup se donnent au ②.",
					vbCrLf, NomJoueurCouleur(PlayerColor.White), NomJoueurCouleur(PlayerColor.Black)),
				If(_recalageNote <> "", Traduction.Tr("recalagePlateau.alerte.AVerifier", "À vérifier : {0}.", _recalageNote), ""), videauInfo)
			_feuilleRecalage.AfficherAvis("")
			_feuilleRecalage.SynchroniserTrait()
			' Cancel is only enabled for a realignment started from the menu.
			_feuilleRecalage.MettreAJourAnnuler(Not RecalageSansAnnulation())
			AfficherAlerteJeu(Traduction.Tr("recalagePlateau.alerte.VoirFeuille", "Repartir de la position du plateau : tout se fait dans la feuille « Repartir de la position du plateau » (plateau, dés, videau, joueur au trait, Valider)."), 0, False)
			MettreAJourBoutonsRecalage()
			AfficherComptesCorrection(Traduction.Tr("recalagePlateau.etat.Comptes", "Repartir de la position du plateau — au trait : {0}", joueurAuTrait))
			Exit Sub
		End If

		AfficherAlerteJeu(message, 0, False)
		MettreAJourBoutonsRecalage()
		AfficherComptesCorrection(Traduction.Tr("recalagePlateau.etat.Comptes", "Repartir de la position du plateau — au trait : {0}", joueurAuTrait))

	End Sub

	Private Sub MettreAJourBoutonsRecalage()

		For Each boutonCorrection In _boutonsCorrection
			' Only the buttons tagged "trait" show the player to move.
			If CStr(boutonCorrection.Tag) = "trait" Then boutonCorrection.Text = Traduction.Tr("recalagePlateau.btnTrait", "Au trait : {0}", NomJoueurCouleur(_recalageJoueurAuTrait))
		Next

	End Sub

End Class
