Imports System.Text.RegularExpressions

Partial Public Class frmMatch
	Inherits Form

	' Préfixes des lignes d'état (avant / après) d'un coup dans le fichier des coups XGID

	' Gestion des différés

	' Détections vision des coups différés, par fichier photo du coup

	' File de retraitement des coups différés

	' Périodes dont le départ a été contrôlé

	' Correction du départ d'une période en attente : coup et période

	' Entête d'un coup dans le fichier des coups XGID

	' Vérifie que la position de départ d'une période différée permet un coup
	' qui explique la photo du premier coup ; sinon, demande à l'utilisateur
	' comment poursuivre.
	Private Function DepartPeriodeAccepte(coup As CoupDiffere, memorise As CoupMemorise, periode As PeriodeDiffere, Optional premier As Boolean = True) As DialogResult
		' No means "carry on without blocking". It is returned both when the start is accepted and
		' when there is nothing to check against.
		If coup Is Nothing OrElse memorise Is Nothing OrElse memorise.Analyse Is Nothing _
			OrElse memorise.Analyse.EtatAvant Is Nothing Then Return DialogResult.No
		' Pas de confirmation possible (photo, couleur, détection) : on ne bloque pas
		If String.IsNullOrEmpty(coup.FichierPhoto) Then Return DialogResult.No
		Dim detection As (Integer(), Integer(), Integer(), Integer()) = Nothing
		If Not _detectionsCoupsDifferes.TryGetValue(coup.FichierPhoto, detection) Then Return DialogResult.No
		Dim couleur As Integer = coup.JoueurAuTrait
		If couleur <> 1 AndAlso couleur <> 2 Then Return DialogResult.No

		' Tirages possibles : d'abord les dés lus, puis tous les autres
		Dim ParDesPossibles As New List(Of (De1 As Integer, De2 As Integer))
		' Only digits 1 to 6 count; AscW - 48 turns '5' into 5.
		Dim D = If(coup.DesLus, "")
		Dim desCoup = (From ch In D Where ch >= "1"c AndAlso ch <= "6"c Select AscW(ch) - 48).ToList
		' Put the read dice first, larger die first, so that Contains below skips the same roll.
		' For example, "3-5" gives (5,3), and the nested loops then add the other 20 rolls, 21 in
		' all.
		If desCoup.Count >= 2 Then ParDesPossibles.Add((Math.Max(desCoup(0), desCoup(1)), Math.Min(desCoup(0), desCoup(1))))
		For i = 1 To 6
			For j = 1 To i
				If Not ParDesPossibles.Contains((i, j)) Then ParDesPossibles.Add((i, j))
			Next
		Next

		' Recherche, parmi les jeux légaux depuis le départ de la période, de
		' celui qui a le moins d'écarts visibles avec la photo
		Const SeuilEcarts = 2       ' au-delà, la position de départ ne correspond pas
		Dim ecartEnhelleDepart As Integer = Integer.MaxValue
		Dim meilleurJeuDepart As String = ""
		For Each de In ParDesPossibles
			Dim candidatsDepart = JeuxLegaux(memorise.Analyse.EtatAvant, memorise.Analyse.Couleur, de.De1, de.De2)
			Dim EtatsDepart As New List(Of EtatJeu)    ' Tous les états possibles depuis le départ de la période
			' With no legal play for this roll the player stays put, so the start itself is
			' compared with the photo.
			If candidatsDepart.Count = 0 Then
				EtatsDepart.Add(memorise.Analyse.EtatAvant)
			Else
				EtatsDepart.AddRange(candidatsDepart.Select(Function(j) j.Etat))
			End If

			For Each EtatDepart In EtatsDepart
				Dim ecartJeu = EcartVisible(EtatDepart, detection.Item1, detection.Item2,
											couleur, Nothing, detection.Item3, detection.Item4, False)
				' A strict comparison keeps the first candidate on a tie, so the read dice win
				' ties.
				If ecartJeu < ecartEnhelleDepart Then
					ecartEnhelleDepart = ecartJeu
					meilleurJeuDepart = $"{de.De1}-{de.De2}"
				End If
				' Stop as soon as a play falls within the threshold. The roll kept is then the
				' first one that fits, not the one with the fewest differences. This exit only
				' leaves the inner loop; the check on the next loop exits the outer one.
				If ecartEnhelleDepart <= SeuilEcarts Then Exit For
			Next
			If ecartEnhelleDepart <= SeuilEcarts Then Exit For
		Next

		If ecartEnhelleDepart <= SeuilEcarts Then
			' Un jeu explique la photo : le départ enregistré est accepté.
			Return DialogResult.No
		End If

		' When the start comes from a reprocessed move, Retry means re-entering that previous move
		' rather than correcting the start.
		If Not premier Then
			' Départ via la position obtenue par un coup retraité : si aucun coup
			' ne l'explique, c'est le coup précédent qui est probablement mal saisi.
			Const msgC = "Depuis la position obtenue par le coup retraité précédent, aucun coup n'explique la photo de ce coup (meilleur essai : {0} écart(s), avec {1}).{2}Le coup précédent est probablement mal saisi (un dé mal lu, une dame sortie d'une autre flèche…)."
			Dim msg2 = Traduction.Tr("retraitement.msgCoupPrecedentFaux", msgC, ecartEnhelleDepart.ToString, meilleurJeuDepart, vbCrLf)
			Dim titre2 = Traduction.Tr("retraitement.titre", "Retraitement du différé")
			Dim boutons3 As New Dictionary(Of String, DialogResult)
			boutons3.Add(Traduction.Tr("retraitement.btnRessaisirPrecedent", "Ressaisir le coup précédent"), DialogResult.Retry)
			boutons3.Add(Traduction.Tr("retraitement.btnLaisserPeriode", "Laisser la période en « ???? »"), DialogResult.Yes)
			boutons3.Add(Traduction.Tr("retraitement.btnSaisirQuandMeme", "Saisir quand même"), DialogResult.No)
			Return ChoixRetraitement(msg2, titre2, boutons3)
		End If

		Const msgB = "La position de départ de cette période (celle que Femto tenait au décrochage) ne permet aucun coup qui explique la photo du premier coup (meilleur essai : {0} écart(s), avec {1}).{2}Un coup inscrit en direct juste avant la période est probablement faux : comparez le plateau à la photo d'avant la période."
		Dim msg = Traduction.Tr("retraitement.msgDepartFaux2", msgB, ecartEnhelleDepart.ToString, meilleurJeuDepart, vbCrLf)
		Dim titre = Traduction.Tr("retraitement.titre", "Retraitement du différé")

		Dim boutons2 As New Dictionary(Of String, DialogResult)
		boutons2.Add(Traduction.Tr("retraitement.btnCorrigerDepart", "Corriger la position de départ"), DialogResult.Retry)
		boutons2.Add(Traduction.Tr("retraitement.btnLaisserPeriode", "Laisser la période en « ???? »"), DialogResult.Yes)
		boutons2.Add(Traduction.Tr("retraitement.btnSaisirQuandMeme", "Saisir quand même"), DialogResult.No)
		Return ChoixRetraitement(msg, titre, boutons2)
	End Function

	' Le départ de la période ne correspond pas : on reprend le coup précédent,
	' puis ce coup
	Private Sub ReprendreCoupPrecedent(coup As CoupDiffere, periode As PeriodeDiffere)
		Dim idx = periode.Coups.IndexOf(coup)
		' idx is 0 when the move opens the period and -1 when it is not in it. Either way there is
		' no earlier move to requeue.
		If idx <= 0 Then
			RetraiterCoupSuivant()
			Return
		End If

		Dim precedent = periode.Coups(idx - 1)
		precedent.Etat = EtatDiffere.ARetraiter

		' Remise en tête de file : le coup précédent, puis celui-ci
		Dim reste As New List(Of CoupDiffere)(_fileRetraitement)
		_fileRetraitement.Clear()
		_fileRetraitement.Enqueue(precedent)
		_fileRetraitement.Enqueue(coup)
		For Each c In reste
			_fileRetraitement.Enqueue(c)
		Next
		' Two moves went back into the queue, so the rank moves back by two, never below zero.
		_rangRetraitement = Math.Max(0, _rangRetraitement - 2)

		_differe.Enregistrer()
		If _iconeDiffere IsNot Nothing Then _iconeDiffere.Rafraichir()
		RetraiterCoupSuivant()
	End Sub

	' Meilleur jeu qui explique la photo mieux que la saisie du joueur —
	' Nothing si aucun jeu ne fait mieux que la saisie
	Private Function MeilleurJeuQueSaisi(etatAvant As EtatJeu, couleur As Integer, ecartSaisi As Integer,
											detection As (Integer(), Integer(), Integer(), Integer())) As String
		' A distance of 0 means the entry already matches the photo, so nothing can beat it.
		If etatAvant Is Nothing OrElse ecartSaisi <= 0 Then Return Nothing
		Dim coupAnalyse As New CoupAnalyse With {
			.Couleur = couleur, .EtatAvant = etatAvant, .EtatApres = etatAvant.Cloner, .Ouverture = False
		}
		' Starting from the entry's own distance means only a strictly better play is reported.
		Dim meilleurEcart = ecartSaisi
		Dim meilleur As String = Nothing
		For de1 = 1 To 6
			For de2 = 1 To de1
				For Each jeu In JeuxLegaux(coupAnalyse.EtatAvant, coupAnalyse.Couleur, de1, de2)
					Dim ecart = EcartVisible(jeu.Etat, detection.Item1, detection.Item2,
												couleur, Nothing, detection.Item3, detection.Item4, False)
					If ecart < meilleurEcart Then
						meilleurEcart = ecart
						' For example "53: 8/3 6/3 (1 écart(s))".
						meilleur = $"{de1}{de2}: {String.Join(" ", jeu.Coups.Select(Function(c) FormaterCoupApplicatif(c, couleur).Split(" "c)(0)))} {Traduction.Tr("retraitement.ecarts", "({0} écart(s))", ecart.ToString)}"
					End If
				Next
			Next
		Next
		Return meilleur
	End Function

	' Fin de la correction de la position de départ d'une période : écriture du
	' nouveau départ, puis reprise de la file par ce coup
	Private Sub FinCorrectionDepartPeriode(validee As Boolean)
		Dim coup = _correctionDepartEnAttente.Coup
		Dim periode = _correctionDepartEnAttente.Periode
		' Clear the pending correction first. Only Retry sets it again, so a later call cannot
		' reuse a finished one.
		_correctionDepartEnAttente = (Nothing, Nothing)
		If coup Is Nothing OrElse periode Is Nothing Then
			RetraiterCoupSuivant()
			Return
		End If

		If validee Then
			' Any exception skips the update of the start, but the queue still resumes below.
			Try
				Dim xgidNouveauDepart = CaptureCurrentXGID(JoueurDepuisCouleurInterne(coup.JoueurAuTrait))
				Dim xgidDeparFEMTO = periode.XgidDepart   ' Le XGID enregistré du départ de période
				' Nouveau départ de période, avec le reste du XGID enregistré
				Dim xgidNouveauDepartavecDo = XgidAvecPosition(xgidDeparFEMTO, xgidNouveauDepart)

				Dim departSensVu As Boolean = False
				Dim choix = ConfronterDepartCorrigeAuxCoups(coup, periode, xgidDeparFEMTO, xgidNouveauDepartavecDo, departSensVu)

				' Cancel keeps the recorded start, but the move is still requeued.
				If choix = DialogResult.Cancel Then xgidNouveauDepartavecDo = Nothing       ' On ne met pas à jour le départ pour le XGID
				If choix = DialogResult.Retry Then
					' Autre correction de la position de départ
					_correctionDepartEnAttente = (coup, periode)
					CommencerCorrectionPositionDepart(EtatDepuisXgidRetraitement(xgidNouveauDepartavecDo), AddressOf FinCorrectionDepartPeriode)
					Return
				End If

				If xgidNouveauDepartavecDo IsNot Nothing Then
					periode.XgidDepart = xgidNouveauDepartavecDo
					_differe.Enregistrer()

					If departSensVu = False Then
						' Le coup avant la période doit être vérifié sur l'historique.
						MarquerCoupAvantPeriodeAVerifier(coup)
					End If
				End If
			Catch ex As Exception
			End Try
		End If

		' on reprend la file : ce coup, puis la suite
		Dim suite As New List(Of CoupDiffere)(_fileRetraitement)
		_fileRetraitement.Clear()
		_fileRetraitement.Enqueue(coup)
		For Each c In suite
			_fileRetraitement.Enqueue(c)
		Next
		' Only this move was requeued, so the rank moves back by one.
		_rangRetraitement = Math.Max(0, _rangRetraitement - 1)
		' Forget that this period was checked, so its start is checked again against the new
		' position.
		_periodesDepartVerifie.Remove(periode.Numero)
		RetraiterCoupSuivant()
	End Sub

	' Surligne en "À vérifier" la ligne de l'historique du coup qui précède la période
	Private Sub MarquerCoupAvantPeriodeAVerifier(coup As CoupDiffere)
		' A move in the white column is preceded by the line above; otherwise the previous move is
		' on the same line.
		Dim idx = If(coup.ColonneBlanc, coup.IndexLigne - 1, coup.IndexLigne)
		If idx < 0 OrElse idx >= lvMoves.Items.Count Then Return
		Dim ligne = lvMoves.Items(idx)
		ligne.BackColor = Color.MistyRose
		If ligne.SubItems.Count > 5 Then ligne.SubItems(5).Text = Traduction.Tr("correctionPosition.aVerifier", "À vérifier")
	End Sub

	' XGID de "reference" dont la position est remplacée par celle de "capture" ;
	' à défaut (XGID mal formé), on garde "capture"
	Private Function XgidAvecPosition(xgidReference As String, capture As String) As String
		Try
			Dim position = PositionDeXgid(capture)
			If Not String.IsNullOrEmpty(xgidReference) AndAlso
			  xgidReference.StartsWith(MarqueXgid, StringComparison.Ordinal) AndAlso
			  xgidReference.Length > MarqueXgid.Length + LongueurPositionXgid AndAlso
			  position IsNot Nothing AndAlso position.Length = LongueurPositionXgid Then
				' An XGID is "XGID=" plus 26 position characters plus the other fields. Only the
				' position is swapped, for example "XGID=" + P1 + ":0:0:1:..." with capture P2
				' gives "XGID=" + P2 + ":0:0:1:...". The length test requires something after the
				' position.
				Return MarqueXgid & position & xgidReference.Substring(MarqueXgid.Length + LongueurPositionXgid)
			End If
		Catch ex As Exception
		End Try
		' The fallback keeps the captured fields too, not those of the reference.
		Return capture
	End Function


	' XGID d'une ligne "    avant le coup : XGID=..." ("" sinon)
	Private Shared Function XgidDeLigne(ligne As String) As String
		If String.IsNullOrEmpty(ligne) Then Return ""
		Dim idx = ligne.IndexOf(MarqueXgid, StringComparison.Ordinal)
		Return If(idx < 0, "", ligne.Substring(idx).Trim)
	End Function

	' Décrit le bloc de 3 lignes du coup direct qui commence à l'index i du fichier
	' — entête, puis avant/après — ; Nothing si le bloc ne tient pas à cette position
	Private Function LireCoupDirectXgid(i As Integer) As CoupDirectXgid
		' The header, the "avant" line and the "après" line must all exist.
		If i < 0 OrElse i + 2 >= _lignesXgidCoups.Count Then Return Nothing
		Dim m = _regexEnteteXgidCoup.Match(_lignesXgidCoups(i).TrimEnd)
		If Not m.Success Then Return Nothing
		If Not _lignesXgidCoups(i + 1).StartsWith(PrefixeAvantCoupXgid, StringComparison.Ordinal) OrElse
		  Not _lignesXgidCoups(i + 2).StartsWith(PrefixeApresCoupXgid, StringComparison.Ordinal) Then Return Nothing
		Return New CoupDirectXgid With {
			.IndexEntete = i,
			.Numero = Integer.Parse(m.Groups(1).Value),
			.Blanc = m.Groups(2).Value = "Blanc",
			.Manche = Integer.Parse(m.Groups(3).Value),
			.Notation = m.Groups(4).Value.Trim,
			.XgidAvant = XgidDeLigne(_lignesXgidCoups(i + 1)),
			.XgidApres = XgidDeLigne(_lignesXgidCoups(i + 2))
		}
	End Function

	' Index du dernier bloc du coup direct (numéro, couleur, manche) dans les
	' XGID — un numéro peut se retrouver dans plusieurs manches
	Private Function IndexEnteteXgidCoup(numero As Integer, blanc As Boolean, manche As Integer) As Integer
		' The header prefix looks like "12) Blanc — manche 3 — ". The search runs from the end so
		' that the latest block wins when numbers repeat.
		Dim debut = $"{numero}) {If(blanc, "Blanc", "Noir")} — manche {manche} — "
		For i = _lignesXgidCoups.Count - 1 To 0 Step -1
			If _lignesXgidCoups(i).StartsWith(debut, StringComparison.Ordinal) Then Return i
		Next
		Return -1
	End Function

	' Dernier coup direct du même joueur et de la même manche qui précède le bloc
	' ciblé (Nothing s'il s'agit d'un "????" ou si on remonterait avant la manche)
	Private Function DernierCoupDirectAvant(h As Integer, blanc As Boolean, manche As Integer) As CoupDirectXgid
		For i = h - 1 To 0 Step -1
			Dim cd = LireCoupDirectXgid(i)
			If cd Is Nothing Then Continue For
			' A block from another game ends the search; games are never crossed.
			If cd.Manche <> manche Then Return Nothing
			' The first block of that colour decides: a "????" gives Nothing instead of searching
			' further back.
			If cd.Blanc = blanc Then Return If(cd.Notation.Contains("????"), Nothing, cd)
		Next
		Return Nothing
	End Function

	' Premier coup direct du même joueur et de la même manche qui suit le bloc
	' ciblé (Nothing s'il n'y en a pas ou s'il s'agit d'un "????")
	Private Function PremierCoupDirectApres(h As Integer, blanc As Boolean, manche As Integer) As CoupDirectXgid
		For i = h + 1 To _lignesXgidCoups.Count - 1
			Dim cd = LireCoupDirectXgid(i)
			If cd Is Nothing Then Continue For
			If cd.Manche <> manche Then Return Nothing
			If cd.Blanc = blanc Then Return If(cd.Notation.Contains("????"), Nothing, cd)
		Next
		Return Nothing
	End Function

	' Applique à une copie de baseEtat la différence entre de et vers pour les
	' couleurs données ; Nothing si une flèche, la barre ou les sorties deviennent
	' négatives, ou si une flèche porte des dames des deux couleurs
	Private Shared Function EtatPlusDifference(baseEtat As EtatJeu, de As EtatJeu, vers As EtatJeu, couleurs As Integer()) As EtatJeu
		If baseEtat Is Nothing OrElse de Is Nothing OrElse vers Is Nothing Then Return Nothing
		Dim etat = baseEtat.Cloner
		For Each couleur In couleurs
			Dim damesDe = etat.Dames(couleur) : Dim damesDeBase = de.Dames(couleur) : Dim damesVers = vers.Dames(couleur)
			For i = 1 To 24
				' Apply the shift point by point. For example, base 5, de 3 and vers 2 give 4; a
				' negative count rejects the state.
				damesDe(i) += damesVers(i) - damesDeBase(i)
				If damesDe(i) < 0 Then Return Nothing
			Next
			etat.AjouterBarre(couleur, vers.Barre(couleur) - de.Barre(couleur))
			etat.AjouterSorties(couleur, vers.Sorties(couleur) - de.Sorties(couleur))
			If etat.Barre(couleur) < 0 OrElse etat.Sorties(couleur) < 0 Then Return Nothing
		Next
		' Both colours are checked, even when only one was shifted.
		For i = 1 To 24
			If etat.Clair(i) > 0 AndAlso etat.Fonce(i) > 0 Then Return Nothing
		Next
		Return etat
	End Function

	' Texte "flèche X : a → b ; barre : …" des différences de dames/barre/sorties
	' d'une couleur entre deux états (flèches en repère d'affichage, plus haute
	' d'abord)
	Private Function TexteDifferenceCouleur(de As EtatJeu, vers As EtatJeu, couleur As Integer) As String
		Dim morceaux As New List(Of (Fleche As Integer, Texte As String))
		Dim damesDe = de.Dames(couleur) : Dim damesVers = vers.Dames(couleur)
		For i = 1 To 24
			If damesDe(i) <> damesVers(i) Then
				Dim f = NumeroPourAffichageJoueur(i, couleur)
				morceaux.Add((f, Traduction.Tr("retraitement.differenceFleche", "flèche {0} : {1} → {2}", f.ToString, damesDe(i).ToString, damesVers(i).ToString)))
			End If
		Next
		' Points are listed highest first, then the bar and borne-off changes follow.
		Dim brut = (From d In morceaux Order By d.Fleche Descending Select d.Texte).ToList
		If de.Barre(couleur) <> vers.Barre(couleur) Then brut.Add(Traduction.Tr("retraitement.differenceBarre", "barre : {0} → {1}", de.Barre(couleur).ToString, vers.Barre(couleur).ToString))
		If de.Sorties(couleur) <> vers.Sorties(couleur) Then brut.Add(Traduction.Tr("retraitement.differenceSorties", "sorties : {0} → {1}", de.Sorties(couleur).ToString, vers.Sorties(couleur).ToString))
		Return String.Join(" ; ", brut)
	End Function

	' Jeu qui mène de l'état avant à l'état cible avec les dés de la notation du
	' coup direct XGID
	Private Function JeuDuDirectVers(cd As CoupDirectXgid, couleur As Integer, avant As EtatJeu, cible As EtatJeu) As JeuCandidat
		If avant Is Nothing OrElse cible Is Nothing Then Return Nothing
		Dim de = DesDeNotation(cd.Notation)
		' Move number 1 is treated as the opening roll.
		Return TrouverJeuVers(New CoupAnalyse With {.Couleur = couleur, .EtatAvant = avant, .EtatApres = avant.Cloner, .De1 = de.Item1, .De2 = de.Item2, .Ouverture = cd.Numero = 1}, couleur, cible)
	End Function

	Private Shared Function DesDeNotation(notation As String) As (Integer, Integer)
		' "53: 8/3 6/3" gives (5,3); anything else gives (0,0).
		If notation Is Nothing OrElse notation.Length < 3 OrElse notation(2) <> ":"c OrElse Not Char.IsDigit(notation(0)) OrElse Not Char.IsDigit(notation(1)) Then Return (0, 0)
		Dim de1 = AscW(notation(0)) - 48
		Dim de2 = AscW(notation(1)) - 48
		Return (Math.Max(de1, de2), Math.Min(de1, de2))
	End Function

	Private Function TexteJeuDirect(jeu As JeuCandidat, couleur As Integer) As String
		' Dice are written larger first, as in "53".
		Dim dice As String = Math.Max(jeu.De1, jeu.De2).ToString & Math.Min(jeu.De1, jeu.De2).ToString
		If jeu.Coups Is Nothing OrElse jeu.Coups.Count = 0 Then Return dice & ": Cannot Move"
		Dim sauvJoueur = _moveManager.CurrentPlayer
		Dim coups As New List(Of String)
		Try
			' FormatMove runs with couleur's player as the current one. The saved player is
			' restored even on an exception.
			_moveManager.SetCurrentPlayer(JoueurDepuisCouleurInterne(couleur))
			For Each c In jeu.Coups
				coups.Add(FormatMove(NumeroPourMoveManager(c.Source), NumeroPourMoveManager(c.Destination), c.Prise))
			Next
		Finally
			_moveManager.SetCurrentPlayer(sauvJoueur)
		End Try
		Return dice & ": " & String.Join(" ", coups)
	End Function

	Private Shared Function MemeNotation(a As String, b As String) As Boolean
		' Hit marks are dropped and moves sorted, so "6/3* 13/8" equals "13/8 6/3".
		Dim canon = Function(s As String) String.Join(" ", If(s, "").Replace("*", "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries).OrderBy(Function(x) x, StringComparer.Ordinal))
		Return canon(a) = canon(b)
	End Function

	' Position XGID d'un état, lue sur le plateau après application de l'état
	Private Function PositionXgidDeEtat(etat As EtatJeu) As String
		' This redraws the board. The capture is always taken as White, but only the position part
		' is kept.
		AppliquerEtatAuPlateau(etat)
		Return PositionDeXgid(CaptureCurrentXGID(Femto.BackgammonTypes.PlayerColor.White))
	End Function

	' Décale, entre les lignes debut et fin du fichier des coups, les positions
	' XGID d'une couleur de la différence entre de et vers ; retourne le nombre
	' de lignes réécrites
	Private Function DecalerLignesXgid(debut As Integer, fin As Integer, de As EtatJeu, vers As EtatJeu, couleur As Integer) As Integer
		Dim nb = 0
		For i = Math.Max(0, debut) To Math.Min(fin, _lignesXgidCoups.Count - 1)
			Dim ligne = _lignesXgidCoups(i)
			' Only the indented "avant/après" lines carry positions; headers are skipped.
			If Not ligne.StartsWith("    ", StringComparison.Ordinal) Then Continue For
			Dim xgid = XgidDeLigne(ligne)
			If xgid = "" Then Continue For
			Dim nouveau = EtatPlusDifference(EtatDepuisXgidRetraitement(xgid), de, vers, {couleur})
			' Lines where the shift would be impossible stay unchanged and are not counted.
			If nouveau Is Nothing Then Continue For
			' la ligne existante est reconstituée : même préfixe, position remplacée
			Dim nouvelleLigne = LigneAvecPosition(ligne, PositionXgidDeEtat(nouveau))
			If nouvelleLigne Is Nothing Then Continue For
			_lignesXgidCoups(i) = nouvelleLigne
			nb += 1
		Next
		Return nb
	End Function

	' Ligne de lvMoves du coup direct (numéro, colonne du joueur non vide),
	' cherchée à partir de indexDepart vers le haut ou vers le bas
	Private Function LigneListeDuCoup(cd As CoupDirectXgid, indexDepart As Integer, versLeHaut As Boolean) As ListViewItem
		Dim colonne = If(cd.Blanc, 2, 3)
		Dim sens = If(versLeHaut, -1, 1)
		' The starting index is clamped into the list.
		Dim i = Math.Max(0, Math.Min(indexDepart, lvMoves.Items.Count - 1))
		While i >= 0 AndAlso i < lvMoves.Items.Count
			Dim it = lvMoves.Items(i)
			' The number must match and the cell of that colour must be non-empty. Column 2 is
			' White and column 3 is Black.
			If it.Text = cd.Numero.ToString AndAlso it.SubItems.Count > colonne AndAlso it.SubItems(colonne).Text.Trim <> "" Then Return it
			i += sens
		End While
		Return Nothing
	End Function

	' Réécrit un coup direct avec un autre jeu : cellule de l'historique, XGID
	' de l'historique et du fichier des coups ; retourne le texte du jeu,
	' Nothing si la ligne du coup est introuvable
	Private Function RecrireCoupDuDirect(cd As CoupDirectXgid, couleur As Integer, jeu As JeuCandidat, avant As EtatJeu, indexDepart As Integer, versLeHaut As Boolean) As String
		Dim ligne = LigneListeDuCoup(cd, indexDepart, versLeHaut)
		If ligne Is Nothing Then Return Nothing
		Dim texteJeu = TexteJeuDirect(jeu, couleur)
		Dim colonne = If(cd.Blanc, 2, 3)
		Dim m As New CoupMemorise With {.Analyse = Nothing, .Joueur = JoueurDepuisCouleurInterne(couleur), .Blanc = cd.Blanc, .Numero = cd.Numero, .Texte = ligne.SubItems(colonne).Text, .Ligne = ligne}
		ReecrireCelluleRetraitement(m, cd.Manche, texteJeu)
		If ligne.SubItems.Count > 5 Then ligne.SubItems(5).Text = Traduction.Tr("notation.Corrige", "Corrigé")
		ligne.BackColor = Color.LightYellow
		Try
			' The base position must be read before the board shows jeu.Etat, because
			' PositionXgidDeEtat redraws the board itself.
			Dim xgBase = PositionXgidDeEtat(avant)
			AppliquerEtatAuPlateau(jeu.Etat)
			' The after position is captured with the opponent to move. Colours are 1 and 2, so 3
			' - couleur is the other one.
			Dim xgApres = CaptureCurrentXGID(JoueurDepuisCouleurInterne(3 - couleur))
			' Columns 6 and 7 hold the after XGID for White and Black.
			Dim idxApresHist = If(cd.Blanc, 6, 7)
			If ligne.SubItems.Count > idxApresHist Then ligne.SubItems(idxApresHist).Text = xgApres
			ReecrireLignesXgidRetraitement(cd.Numero, cd.Blanc, cd.Manche, texteJeu, jeu.De1, jeu.De2, xgBase, PositionDeXgid(xgApres))
		Catch ex As Exception
		End Try
		Return texteJeu
	End Function

End Class
