Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

#Region "Annulation d'un coup"
    Private _joueurDeBougeApresCoup As BackgammonTypes.PlayerColor   ' joueur dont un dé a bougé après le coup
    Private _desDuCoupDeBouge As String                             ' dés du coup dont un dé a bougé
    Private _desVusDeBouge As String                                ' dés vus sur le plateau après le mouvement
    Private _joueurDesEspaceGarde As BackgammonTypes.PlayerColor    ' joueur dont les dés ont été gardés à l'appui sur Espace
    Private _desEspaceGarde As (Integer, Integer)                   ' dés gardés à l'appui sur Espace
    Private _articleAnnulerCoup As ToolStripMenuItem
    Private _annulationJoueur As BackgammonTypes.PlayerColor        ' joueur dont le coup annulé est en attente d'être rejoué
    Private _annulationTexte As String                              ' notation du coup annulé
    Private _tempsBlancDernierAppui As TimeSpan                     ' pendule des blancs au dernier appui sur une pendule
    Private _tempsNoirDernierAppui As TimeSpan                      ' pendule des noirs au dernier appui sur une pendule
    Private _pendulesDernierAppuiConnues As Boolean                 ' vrai lorsque les deux valeurs ci-dessus sont connues
    Private _cannotMoveIllegalLigne As ListViewItem
    Private _cannotMoveIllegalBlanc As Boolean
    Private _cannotMoveIllegalTexte As String
    Private _cannotMoveIllegalJoueur As BackgammonTypes.PlayerColor
    Private _cannotMoveIllegalDes As (Integer, Integer)
    Private _joueurDesLusDernierAppui As BackgammonTypes.PlayerColor
    Private _desLusDernierAppui As (Integer, Integer)
    ' Private Const DelaiDeBougeApresCoupBancSecondes As Double = 300.0
    ' Private _barrePrecedente As (Integer, Integer)
    ' Private _sortiesPrecedentes As (Integer, Integer)
    ' Private _barrePrecedenteSauvegarde As (Integer, Integer)
    ' Private _sortiesPrecedentesSauvegarde As (Integer, Integer)
    Private _tempsBlanc As TimeSpan
    Private _tempsNoir As TimeSpan

    ''' <summary>
    ''' Memorise les valeurs de pendule à inscrire sur la prochaine ligne du LV.
    ''' </summary>
    ''' <param name="tempsBlanc">Temps des blancs à inscrire sur la prochaine ligne du LV.</param>
    ''' <param name="tempsNoir">Temps des noirs à inscrire sur la prochaine ligne du LV.</param>
    Private Sub MemoriserPendulesAppui(tempsBlanc As TimeSpan, tempsNoir As TimeSpan)
        _tempsBlancDernierAppui = tempsBlanc
        _tempsNoirDernierAppui = tempsNoir
        _pendulesDernierAppuiConnues = True
    End Sub

    '================================================================================================
    ' Vrai lorsqu'une annulation de coup est programmée
    Private ReadOnly Property AnnulationCoupEnAttente As Boolean
        Get
            ' Aucun means no undo is pending.
            Return _annulationJoueur <> BackgammonTypes.PlayerColor.Aucun
        End Get
    End Property

    ' Vrai lorsqu'une annulation attend sa remise en état pour un joueur donné
    Private Function AnnulationCoupAttenduePour(joueur As BackgammonTypes.PlayerColor) As Boolean
        Return AnnulationCoupEnAttente AndAlso _annulationJoueur = joueur
    End Function

    ' Ajoute l'article "Annuler ce coup" dans le menu contextuel de correction
    Private Sub AjouterArticleAnnulationCoup()
        If _menuCorrectionCoup Is Nothing Then Return
        _articleAnnulerCoup = New ToolStripMenuItem(Traduction.Tr("annulationCoup.menu", "Annuler ce coup"))
        _articleAnnulerCoup.ShortcutKeyDisplayString = "Ctrl+Z"
        AddHandler _articleAnnulerCoup.Click, AddressOf AnnulerCeCoup_Click
        ' The item goes right after "Corriger ce coup…" when that item is present, and is appended
        ' otherwise.
        Dim position As Integer = If(_articleCorrigerCoup Is Nothing, -1, _menuCorrectionCoup.Items.IndexOf(_articleCorrigerCoup))
        If position < 0 Then
            _menuCorrectionCoup.Items.Add(_articleAnnulerCoup)
        Else
            _menuCorrectionCoup.Items.Insert(position + 1, _articleAnnulerCoup)
        End If
    End Sub

    ' Affiche l'article d'annulation lors de l'ouverture du menu contextuel
    Private Sub AfficherArticleAnnulationCoup(corrigerVisible As Boolean)
        If _articleAnnulerCoup Is Nothing Then Return
        ' The item is shown only in automatic mode, and only when the correction item is visible.
        _articleAnnulerCoup.Visible = corrigerVisible AndAlso _modeAutomatique
    End Sub

    ' Signale, sur le bandeau d'état, que le coup annulé est à rejouer par le joueur visé
    Private Sub SignalerAnnulationCoupEnAttente()
        Dim nom As String = NomJoueurCouleur(_annulationJoueur)
        RefreshStatus(Traduction.Tr("annulationCoup.etat.EnAttente", "Coup de {0} annulé : dés laissés en place, dames remises, rejouez, puis appuyez sur la pendule de {0}.", nom))
    End Sub

    ' Signale que les dés du coup annulé ne se saisissent pas : ils sont lus sur le plateau
    Private Sub SignalerDesNonSaisissablesAnnulation()
        RefreshStatus(Traduction.Tr("annulationCoup.etat.DesNonSaisissables", "Coup annulé : les dés ne se saisissent pas, ils sont lus sur le plateau. Rejouez puis appuyez sur la pendule de {0}.", NomJoueurCouleur(_annulationJoueur)))
    End Sub

    ' Abandonne une annulation en attente
    Private Sub AbandonnerAnnulationCoup(raison As String)
        If Not AnnulationCoupEnAttente Then Return
        _annulationJoueur = BackgammonTypes.PlayerColor.Aucun
        _annulationTexte = ""
    End Sub

    ' Termine l'attente d'une annulation lorsque le joueur visé a rejoué, en notant les dés lus
    Private Sub TerminerAttenteAnnulationCoup(joueur As BackgammonTypes.PlayerColor, deLu1 As Integer, deLu2 As Integer)
        ' This does nothing unless an undo is pending for this exact player.
        If Not AnnulationCoupAttenduePour(joueur) Then Return
        JournaliserEvenement(String.Format("Coup annulé « {0} » rejoué par {1} : dés lus {2}-{3}.", _annulationTexte, NomJoueurCouleur(joueur), deLu1, deLu2))
        _annulationJoueur = BackgammonTypes.PlayerColor.Aucun
        _annulationTexte = ""
    End Sub

    ' Mémorise, comme cible d'annulation possible, le dernier coup inscrit lorsque la photo
    ' d'avant-coup fait apparaître un coup illégal (Cannot Move Illegal)
    Private Sub MemoriserCannotMoveIllegal(couleurJoueur As Integer, des As List(Of Integer))
        _cannotMoveIllegalLigne = Nothing
        ' The target is cleared first, so any early return leaves no stale target.
        If lvMoves.Items.Count = 0 OrElse des Is Nothing Then Return
        Dim joueur As BackgammonTypes.PlayerColor = JoueurDepuisCouleurInterne(couleurJoueur)
        Dim blanc As Boolean = joueur = BackgammonTypes.PlayerColor.White
        Dim ligne As ListViewItem = lvMoves.Items(lvMoves.Items.Count - 1)
        Dim colonne As Integer = If(blanc, 2, 3)
        If ligne.SubItems.Count <= colonne Then Return
        ' Only values 1 to 6 are kept. The first two form the roll and any others are ignored.
        Dim lus As List(Of Integer) = des.Where(Function(d) d >= 1 AndAlso d <= 6).ToList()
        If lus.Count < 2 Then Return
        _cannotMoveIllegalLigne = ligne
        _cannotMoveIllegalBlanc = blanc
        _cannotMoveIllegalTexte = ligne.SubItems(colonne).Text
        _cannotMoveIllegalJoueur = joueur
        _cannotMoveIllegalDes = (lus(0), lus(1))
    End Sub

    ' Cible d'annulation lorsque la cellule cliquée est encore le coup illégal mémorisé d'après la photo d'avant-coup
    Private Function CibleCannotMoveIllegal(ligne As ListViewItem, blanc As Boolean) As CibleAnnulation
        If _cannotMoveIllegalLigne Is Nothing OrElse ligne Is Nothing Then Return Nothing
        If ligne IsNot _cannotMoveIllegalLigne OrElse blanc <> _cannotMoveIllegalBlanc Then Return Nothing
        Dim colonne As Integer = If(blanc, 2, 3)
        ' If the cell text changed since it was memorised, even only by spacing, the cell is no
        ' longer this target.
        If ligne.SubItems.Count <= colonne OrElse Not String.Equals(ligne.SubItems(colonne).Text, _cannotMoveIllegalTexte, StringComparison.Ordinal) Then Return Nothing
        Return New CibleAnnulation With {.Coup = Nothing, .Joueur = _cannotMoveIllegalJoueur, .Ligne = ligne, .Blanc = blanc, .Texte = _cannotMoveIllegalTexte.Trim(), .Couleur = CouleurInterne(_cannotMoveIllegalJoueur), .De1 = _cannotMoveIllegalDes.Item1, .De2 = _cannotMoveIllegalDes.Item2, .EnDiffere = False}
    End Function

    ' Cible d'annulation lorsque la cellule cliquée est un "Cannot Move" inscrit pour le dernier joueur traité :
    ' le jet est relu dans la notation
    Private Function CibleCannotMoveInscrit(ligne As ListViewItem, blanc As Boolean) As CibleAnnulation
        If ligne Is Nothing Then Return Nothing
        Dim colonne As Integer = If(blanc, 2, 3)
        If ligne.SubItems.Count <= colonne Then Return Nothing
        Dim texte As String = ligne.SubItems(colonne).Text
        ' This matches, for example, "52: Cannot Move" in any letter case. Doubles are accepted.
        Dim analyse As Match = System.Text.RegularExpressions.Regex.Match(If(texte, ""), "^\s*([1-6])([1-6])\s*:\s*Cannot Move\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not analyse.Success Then Return Nothing
        ' Seul celui qui vient de jouer peut avoir une notation ainsi
        Dim joueur As BackgammonTypes.PlayerColor = _dernierJoueurTraite
        If joueur <> BackgammonTypes.PlayerColor.White AndAlso joueur <> BackgammonTypes.PlayerColor.Black Then Return Nothing
        If (joueur = BackgammonTypes.PlayerColor.White) <> blanc Then Return Nothing
        Dim d1 As Integer = Integer.Parse(analyse.Groups(1).Value)
        Dim d2 As Integer = Integer.Parse(analyse.Groups(2).Value)
        ' The dice are stored big first, so "25" gives 5 and 2.
        Return New CibleAnnulation With {.Coup = Nothing, .Joueur = joueur, .Ligne = ligne, .Blanc = blanc, .Texte = texte.Trim(), .Couleur = CouleurInterne(joueur), .De1 = Math.Max(d1, d2), .De2 = Math.Min(d1, d2), .EnDiffere = False}
    End Function

    ' Mémorise le joueur et les dés lus d'après la photo au dernier appui
    Private Sub MemoriserDesLusAppui(joueur As BackgammonTypes.PlayerColor, deLu1 As Integer, deLu2 As Integer)
        _joueurDesLusDernierAppui = joueur
        _desLusDernierAppui = (deLu1, deLu2)
        ' Une nouvelle période de jeu invalide les anciens rapprochements
        _joueurDesEspaceGarde = BackgammonTypes.PlayerColor.Aucun
        _desEspaceGarde = (0, 0)
        _joueurDeBougeApresCoup = BackgammonTypes.PlayerColor.Aucun
        _desDuCoupDeBouge = ""
        _desVusDeBouge = ""
    End Sub

    ' Mémorise, pour un joueur, les dés gardés à l'appui sur Espace
    Private Sub MemoriserDesEspaceGarde(joueur As BackgammonTypes.PlayerColor, de1 As Integer, de2 As Integer)
        _joueurDesEspaceGarde = joueur
        _desEspaceGarde = (de1, de2)
    End Sub

    ' Mémorise le coup dont un dé a bougé sur le plateau après le coup
    Private Sub MemoriserDeBougeApresCoup(joueur As BackgammonTypes.PlayerColor, desDuCoup As String, desVus As String)
        _joueurDeBougeApresCoup = joueur
        _desDuCoupDeBouge = desDuCoup
        _desVusDeBouge = desVus
    End Sub

    ' Vrai lorsque le jet lu (v1, v2) paraît pris pour le jet (a1, a2), qui comporte un as
    Private Shared Function UnLuPourUnAutre(v1 As Integer, v2 As Integer, a1 As Integer, a2 As Integer) As Boolean
        ' Example: with expected 3-1 the shared die is 3. Reading 3-5 or 5-3 gives true, while 3-1
        ' or 1-3 gives false because the other die is an ace. Doubles and rolls without an ace
        ' always give false.
        If v1 < 1 OrElse v1 > 6 OrElse v2 < 1 OrElse v2 > 6 OrElse a1 < 1 OrElse a1 > 6 OrElse a2 < 1 OrElse a2 > 6 OrElse a1 = a2 Then Return False
        ' Le jet attendu doit comporter un as : on retient son autre dé
        Dim partage As Integer
        If a2 = 1 Then
            partage = a1
        ElseIf a1 = 1 Then
            partage = a2
        Else
            Return False
        End If
        Return (v1 = partage AndAlso v2 <> 1) OrElse (v2 = partage AndAlso v1 <> 1)
    End Function

    ' Vrai lorsque deux ensembles de dés lus sont en fait le même jet, éventuellement inversé
    Private Shared Function MemeJetAnnulation(a1 As Integer, a2 As Integer, b1 As Integer, b2 As Integer) As Boolean
        ' Example: 6-3 and 3-6 are the same roll. Any value outside 1 to 6 gives false.
        If a1 < 1 OrElse a1 > 6 OrElse a2 < 1 OrElse a2 > 6 OrElse b1 < 1 OrElse b1 > 6 OrElse b2 < 1 OrElse b2 > 6 Then Return False
        Return (a1 = b1 AndAlso a2 = b2) OrElse (a1 = b2 AndAlso a2 = b1)
    End Function

    ' Le jet de dés d'un coup, sous la forme « grand-petit », ou « ? » s'il est inconnu
    Private Shared Function TexteJet(d1 As Integer, d2 As Integer) As String
        If d1 < 1 OrElse d2 < 1 Then Return "?"
        ' Example: 2 and 5 give "5-2". Any die below 1 gives "?".
        Return String.Format("{0}-{1}", Math.Max(d1, d2), Math.Min(d1, d2))
    End Function

    ' Annule le dernier coup inscrit au LV via le raccourci Ctrl+Z ; sans effet hors partie
    Private Sub AnnulerDernierCoupParClavier()
        If Not _matchInitialized Then Return
        JournaliserEvenement("Ctrl + Z : annulation du dernier coup demandée" & If(_penduleEnPause, " (pendule en pause).", "."))
        ' With no line in the list, there is nothing to undo.
        If lvMoves.Items.Count = 0 Then
            JournaliserEvenement("Annulation ignorée : aucun coup inscrit.")
            RefreshStatus(Traduction.Tr("annulationCoup.msgPasLeDernier", "Seul le tout dernier coup inscrit s'annule, tant que l'adversaire n'a pas appuyé sur sa pendule."))
            Return
        End If
        Dim ligne As ListViewItem = lvMoves.Items(lvMoves.Items.Count - 1)
        ' This flag is true when the black cell of the last line is filled. The target is then
        ' black, otherwise white, hence the inversion just below.
        Dim blanc As Boolean = (ligne.SubItems.Count > 3 AndAlso Not String.IsNullOrWhiteSpace(ligne.SubItems(3).Text))
        _ligneMenuCorrection = ligne
        _blancMenuCorrection = Not blanc
        ' The keyboard path goes through the menu handler with the last line as the clicked cell.
        AnnulerCeCoup_Click(Nothing, EventArgs.Empty)
    End Sub

    ' Cible d'annulation correspondant à la cellule cliquée, ou Nothing
    Private Function CibleDeLaCellule(ligne As ListViewItem, blanc As Boolean) As CibleAnnulation
        If ligne Is Nothing OrElse ligne.ListView Is Nothing Then Return Nothing
        ' D'abord un coup inscrit par nos soins
        Dim coup As CoupMemorise = CoupMemoriseDeLaCellule(ligne, blanc)
        ' Only a memorised move with an analysis gives the dice directly.
        If coup IsNot Nothing AndAlso coup.Analyse IsNot Nothing Then
            Return New CibleAnnulation With {.Coup = coup, .Joueur = coup.Joueur, .Ligne = coup.Ligne, .Blanc = coup.Blanc, .Texte = coup.Texte, .Couleur = coup.Analyse.Couleur, .De1 = coup.Analyse.De1, .De2 = coup.Analyse.De2, .EnDiffere = False}
        End If
        ' Sinon un coup illégal (Cannot Move Illegal) noté d'après la photo d'avant-coup
        Dim illegal As CibleAnnulation = CibleCannotMoveIllegal(ligne, blanc)
        If illegal IsNot Nothing Then Return illegal
        ' Sinon un Cannot Move inscrit pour le dernier joueur traité
        Dim banal As CibleAnnulation = CibleCannotMoveInscrit(ligne, blanc)
        If banal IsNot Nothing Then Return banal
        ' Sinon une cellule illisible (????) ou recalable : l'annulation se fera alors en différé,
        ' jet inconnu au moment où on la commande
        Dim colonne As Integer = If(blanc, 2, 3)
        If ligne.SubItems.Count <= colonne Then Return Nothing
        Dim texte As String = ligne.SubItems(colonne).Text
        ' Only an unreadable "????" cell or a recalable cell reaches this point. Its dice are left
        ' at 0 and read later.
        If Not texte.Contains("????") AndAlso Not CelluleRecalable(ligne, blanc) Then Return Nothing
        ' Le coup est attribué au dernier joueur traité
        Dim joueur As BackgammonTypes.PlayerColor = _dernierJoueurTraite
        ' A deferred undo needs a real player. Aucun or any other value gives no target.
        If joueur <> BackgammonTypes.PlayerColor.White AndAlso joueur <> BackgammonTypes.PlayerColor.Black Then Return Nothing
        Return New CibleAnnulation With {.Coup = Nothing, .Joueur = joueur, .Ligne = ligne, .Blanc = blanc, .Texte = texte.Trim(), .Couleur = CouleurInterne(joueur), .De1 = 0, .De2 = 0, .EnDiffere = True}
    End Function

    ' Vrai lorsque le coup ciblé peut être annulé ; sinon raison reçoit le motif du refus
    Private Function CoupAnnulable(cible As CibleAnnulation, ByRef raison As String) As Boolean
        Dim raisonSeulementDernier As String = Traduction.Tr("annulationCoup.msgPasLeDernier", "Seul le tout dernier coup inscrit s'annule, tant que l'adversaire n'a pas appuyé sur sa pendule.")
        If cible Is Nothing Then
            raison = raisonSeulementDernier
            Return False
        End If
        ' Un coup qui termine la manche est intouchable, sous peine de remettre au jeu des pions sortis
        If cible.Coup IsNot Nothing AndAlso CoupDeLaMancheTerminee(cible.Coup) Then
            raison = Traduction.Tr("annulationCoup.msgFinDeManche", "Ce coup a terminé la manche : il ne s'annule pas. Utilisez « Corriger ce coup… ».")
            Return False
        End If
        ' Le coup d'ouverture ne s'annule pas ici
        If cible.Coup IsNot Nothing AndAlso cible.Coup.Analyse.Ouverture OrElse _dernierEtaitPremierCoup Then
            raison = Traduction.Tr("annulationCoup.msgOuverture", "Le coup d'ouverture ne s'annule pas ici : remettez les dames, rejouez, puis « Reprendre photo » (Espace).")
            Return False
        End If
        ' Le coup doit être le dernier traité, et l'adversaire doit avoir la main
        Dim adversaire As BackgammonTypes.PlayerColor = If(cible.Joueur = BackgammonTypes.PlayerColor.White, BackgammonTypes.PlayerColor.Black, BackgammonTypes.PlayerColor.White)
        ' The undo is refused when another player moved last, when the opponent does not yet have
        ' the turn, or while a move is refused for a colour.
        If _dernierJoueurTraite <> cible.Joueur OrElse _joueurActif <> adversaire OrElse _coupRefusePourCouleur <> 0 Then
            raison = raisonSeulementDernier
            Return False
        End If
        ' Seule la dernière ligne du LV peut être annulée
        Dim nombreLignes As Integer = lvMoves.Items.Count
        ' A line removed from the list has no ListView and is rejected like any line that is not
        ' the last.
        If nombreLignes = 0 OrElse cible.Ligne Is Nothing OrElse cible.Ligne.ListView Is Nothing OrElse cible.Ligne.Index <> nombreLignes - 1 Then
            raison = raisonSeulementDernier
            Return False
        End If
        ' Un coup blanc suivi d'un coup noir sur la même ligne n'est plus le dernier
        If cible.Blanc AndAlso cible.Ligne.SubItems.Count > 3 AndAlso Not String.IsNullOrWhiteSpace(cible.Ligne.SubItems(3).Text) Then
            raison = raisonSeulementDernier
            Return False
        End If
        ' L'état d'avant le coup doit être connu pour être restauré
        Dim etatDernierCoup As InstantaneNotation = _notationAvantDernierCoup
        Dim raisonEtatInconnu As String = Traduction.Tr("annulationCoup.msgEtatInconnu", "Annulation impossible : l'état d'avant ce coup n'est plus connu. Utilisez « Corriger ce coup… ».")
        ' Both the notation snapshot and the saved board are needed. Either one missing refuses
        ' the undo.
        If etatDernierCoup Is Nothing OrElse _etatPrecedentSauvegarde Is Nothing Then
            raison = raisonEtatInconnu
            Return False
        End If
        ' The snapshot must hold exactly the lines that existed before the move. A white move
        ' opens a new line, so its snapshot must have one line fewer (5 lines now means 4 in the
        ' snapshot). A black move fills column 3, so its snapshot may have the same count or one
        ' fewer. The move must also have added at least one XGID line.
        If (etatDernierCoup.NombreLignes <> nombreLignes - 1 AndAlso (cible.Blanc OrElse etatDernierCoup.NombreLignes <> nombreLignes) OrElse etatDernierCoup.NombreLignesXgid >= _lignesXgidCoups.Count) Then
            raison = raisonEtatInconnu
            Return False
        End If
        raison = ""
        Return True
    End Function

    ' Annule le dernier coup inscrit au LV : notation, plateau et pendules reviennent à l'état d'avant le coup,
    ' puis le joueur annulé rejoue
    Private Sub AnnulerDernierCoup(cible As CibleAnnulation)
        Dim annule As BackgammonTypes.PlayerColor = cible.Joueur
        Dim nomAnnule As String = NomJoueurCouleur(annule)
        Dim texteAnnule As String = cible.Texte
        ' Tout ce qui pourrait concerner le coup à annuler est effacé
        TerminerSaisieDesClavier("annulation du coup")
        RestaurerNotationAvantCoup()
        RestaurerDiffereAvantCoup()
        ' The XGID file is rewritten only after notation and deferred state are back to the
        ' pre-move snapshot.
        EcrireFichierXgidCoups()
        ' Etat restauré du plateau
        _etatPrecedent = _etatPrecedentSauvegarde
        _barrePrecedente = _barrePrecedenteSauvegarde
        _sortiesPrecedentes = _sortiesPrecedentesSauvegarde
        _ecartsPlateauLive = _ecartsPlateauLiveSauvegarde
        ' La photo d'avant-coup sert à la reprise
        RendrePhotoAvantCoupPourReprise()
        _forcerMeilleurJeuProchaineAnalyse = False
        _coupRefusePourCouleur = 0
        ' Oublier le coup mémorisé qui a été annulé
        Dim couleur As Integer = cible.Couleur
        ' The slot is cleared only if it still holds this very move. Indexes 1 and 2 are the two
        ' colours.
        If cible.Coup IsNot Nothing AndAlso couleur >= 1 AndAlso couleur <= 2 AndAlso _coupsMemorises(couleur) Is cible.Coup Then
            _coupsMemorises(couleur) = Nothing
        End If
        ' Le coup illégal mémorisé d'après la photo d'avant-coup n'est plus une cible
        _cannotMoveIllegalLigne = Nothing
        ' Son propriétaire rejoue ce coup, ses dés sont sur le plateau
        _joueurActif = annule
        ' The undone player gets the turn back, with the dice shown as his.
        boardPanel.ActivePlayer = annule
        boardPanel.DiceOwner = annule
        ' Zero dice make the replay read its dice from the board instead of reusing the undone
        ' roll.
        boardPanel.Dice1Value = 0
        boardPanel.Dice2Value = 0
        ' Remise des pendules à leurs valeurs du dernier appui
        If _pendulesDernierAppuiConnues Then
            _tempsBlanc = _tempsBlancDernierAppui
            _tempsNoir = _tempsNoirDernierAppui
            ' The "mm" format shows only the minutes component, so hours are not displayed.
            lblWhiteMain.Text = _tempsBlanc.ToString("mm\:ss")
            lblBlackMain.Text = _tempsNoir.ToString("mm\:ss")
        End If
        ' Délai remis à sa valeur initiale
        _delayRestant = _delayInitial
        ' La pendule repart : reprise après une pause, ou redémarrage du minuteur
        If _penduleEnPause Then
            ReprendrePendule()
        ElseIf tmrClock.Enabled Then
            tmrClock.Stop()
            tmrClock.Start()
        Else
            tmrClock.Start()
        End If
        AfficherDelai()
        UpdateClockHighlight()
        ' Rafraîchir la zone de partie
        RefreshMatchUI()
        ' Rafraîchir l'état du plateau
        RefreshBoardUI()
        ' Noter l'annulation : on attend que le joueur rejoue
        _annulationJoueur = annule
        _annulationTexte = texteAnnule
        AfficherAlerteJeu(Traduction.Tr("annulationCoup.alerte.Rejouez", "Coup de {0} annulé ({1}). La pendule de {0} tourne : laissez les dés en place, remettez les dames, rejouez, puis appuyez sur la pendule.", nomAnnule, texteAnnule), 0, True)
        RefreshStatus(Traduction.Tr("annulationCoup.etat.Annule", "Coup de {0} annulé — sa pendule tourne : dés en place, dames remises, {0} rejoue puis appuie sur sa pendule.", nomAnnule))
    End Sub

    ' Lit dans le journal du match les dés changés ou bougés après le coup (heure, dés d'avant, dés vus)
    Private Shared Function LireDesBougesBanc(dossier As String) As List(Of (String, (Integer, Integer), String))
        Dim bouges As New List(Of (String, (Integer, Integer), String))()
        Dim chemin As String = Path.Combine(dossier, NomJournalMatch)
        If Not File.Exists(chemin) Then Return bouges
        ' Both log wordings are accepted. The dice before the move are stored big first as
        ' numbers, and the dice seen after as a "big-small" string.
        Dim motif As New Regex("^(\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d+) ; Touche Espace : (?:dés changés|DÉ BOUGÉ APRÈS LE COUP) \(([1-6])-([1-6]) -> ([1-6])-([1-6])\)")
        Try
            For Each ligne As String In File.ReadAllLines(chemin)
                Dim resultat As Match = motif.Match(ligne)
                If resultat.Success Then
                    Dim avant1 As Integer = Integer.Parse(resultat.Groups(2).Value)
                    Dim avant2 As Integer = Integer.Parse(resultat.Groups(3).Value)
                    Dim apres1 As Integer = Integer.Parse(resultat.Groups(4).Value)
                    Dim apres2 As Integer = Integer.Parse(resultat.Groups(5).Value)
                    bouges.Add((resultat.Groups(1).Value, (Math.Max(avant1, avant2), Math.Min(avant1, avant2)), String.Format("{0}-{1}", Math.Max(apres1, apres2), Math.Min(apres1, apres2))))
                End If
            Next
        Catch ex As Exception
        End Try
        Return bouges
    End Function

    ' Jet d'un coup dont un dé a bougé après la photo, dans le délai prévu ; (0, 0) sinon
    Private Shared Function DeBougeApresCoupBanc(photo As PhotoBanc, texteBanc As String, bouges As List(Of (String, (Integer, Integer), String)), ByRef desVus As String) As (Integer, Integer)
        desVus = ""
        If bouges Is Nothing OrElse bouges.Count = 0 OrElse photo Is Nothing Then Return (0, 0)
        Dim jetBanc As (Integer, Integer) = JetDeNotationBanc(texteBanc)
        If jetBanc.Item1 = 0 Then Return (0, 0)
        ' Timestamps are compared as ordinal strings. This picks the first move logged at or after
        ' the photo time.
        Dim premier As (String, (Integer, Integer), String) = bouges.Where(Function(b) String.CompareOrdinal(b.Item1, photo.Heure) >= 0).OrderBy(Function(b) b.Item1, StringComparer.Ordinal).FirstOrDefault()
        ' With no matching event, FirstOrDefault yields a default tuple whose string is Nothing.
        If premier.Item1 Is Nothing Then Return (0, 0)
        ' The dice before the move must match the roll noted in the notation, both big die first.
        If premier.Item2.Item1 <> jetBanc.Item1 OrElse premier.Item2.Item2 <> jetBanc.Item2 Then Return (0, 0)
        Dim formats As String() = {"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.ff", "yyyy-MM-dd HH:mm:ss.f"}
        Dim heurePhoto As DateTime
        Dim heureBouge As DateTime
        ' If either time fails to parse, the 300-second limit is not checked and the event is
        ' accepted.
        If DateTime.TryParseExact(photo.Heure, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, heurePhoto) AndAlso DateTime.TryParseExact(premier.Item1, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, heureBouge) Then
            If (heureBouge - heurePhoto).TotalSeconds > DelaiDeBougeApresCoupBancSecondes Then Return (0, 0)
        End If
        desVus = premier.Item3
        Return premier.Item2
    End Function

    ' Lit dans le journal du match les annulations acceptées (heure, notation du coup)
    Private Shared Function LireAnnulationsAccepteesBanc(dossier As String) As List(Of (String, String))
        Dim annulations As New List(Of (String, String))()
        Dim chemin As String = Path.Combine(dossier, NomJournalMatch)
        If Not File.Exists(chemin) Then Return annulations
        ' The lazy capture stops at the first closing guillemet, which takes the notation of the
        ' undone move.
        Dim motif As New Regex("^(\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d+) ; Annulation ACCEPTÉE : coup de .*? « (.+?) »")
        Try
            For Each ligne As String In File.ReadAllLines(chemin)
                Dim resultat As Match = motif.Match(ligne)
                If resultat.Success Then
                    annulations.Add((resultat.Groups(1).Value, resultat.Groups(2).Value.Trim()))
                End If
            Next
        Catch ex As Exception
        End Try
        Return annulations
    End Function

    ' Vrai lorsque le coup noté, de même jet que le coup attendu mais différent, est un coup annulé après la photo
    Private Shared Function CoupMalJoueAnnuleBanc(photo As PhotoBanc, attendu As String, texteBanc As String, annulations As List(Of (String, String))) As Boolean
        If annulations Is Nothing OrElse annulations.Count = 0 Then Return False
        ' Only a move that differs from the expected one but has the same roll can be an undone
        ' mistake.
        If String.IsNullOrWhiteSpace(texteBanc) OrElse MemeCoupBanc(attendu, texteBanc) Then Return False
        Dim jetAttendu As (Integer, Integer) = JetDeNotationBanc(attendu)
        Dim jetBanc As (Integer, Integer) = JetDeNotationBanc(texteBanc)
        If jetAttendu.Item1 = 0 OrElse jetAttendu.Item1 <> jetBanc.Item1 OrElse jetAttendu.Item2 <> jetBanc.Item2 Then Return False
        Dim premiere As (String, String) = annulations.Where(Function(a) String.CompareOrdinal(a.Item1, photo.Heure) >= 0).OrderBy(Function(a) a.Item1, StringComparer.Ordinal).FirstOrDefault()
        ' No undo logged at or after the photo time gives a default tuple whose notation is
        ' Nothing.
        If premiere.Item2 Is Nothing Then Return False
        Return MemeCoupBanc(premiere.Item2, texteBanc)
    End Function

    ' Compte les dés d'une photo annulée en match dans le bilan, et renvoie la ligne de détail des dés faux
    Private Shared Function CompterDesPhotoAnnuleeBanc(entree As EntreeXgidBanc, desLusTexte As String, matCauses As Dictionary(Of String, String), bilan As BilanCausesBanc, Optional jetDeLaPhoto As (Integer, Integer) = Nothing) As List(Of String)
        Dim lignes As New List(Of String)()
        If entree Is Nothing OrElse bilan Is Nothing Then Return lignes
        Try
            ' The default (0, 0) means no photo roll was given, so the roll comes from the
            ' expected notation.
            Dim jetAttendu As (Integer, Integer) = If(jetDeLaPhoto.Item1 > 0, jetDeLaPhoto, JetDeNotationBanc(TexteAttenduBanc(entree, matCauses)))
            If jetAttendu.Item1 = 0 Then Return lignes
            Dim desLus As (List(Of Integer), Integer) = LireDesLusBanc(desLusTexte)
            Dim ecarts As List(Of (Integer, Integer)) = EcartsDesBanc(jetAttendu, desLus.Item1, desLus.Item2)
            ' Nothing means the dice could not be read, and an empty list means the dice are all
            ' correct.
            Dim etat As EtatDesBanc = If(ecarts Is Nothing, EtatDesBanc.Illisibles, If(ecarts.Count = 0, EtatDesBanc.Justes, EtatDesBanc.Faux))
            bilan.CompterDes(etat, ecarts, False)
            If etat = EtatDesBanc.Faux Then
                ' Only wrong dice produce a detail line. Correct or unreadable dice are counted
                ' without one.
                lignes.Add(String.Format("         dés : {0} — photo annulée en match", TexteDesBanc(jetAttendu, desLus, ecarts, etat)))
            End If
        Catch ex As Exception
        End Try
        Return lignes
    End Function

#End Region

End Class
