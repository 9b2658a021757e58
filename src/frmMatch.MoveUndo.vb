' Handles two actions during a match: undoing a move picked in the move list, and reading the
' answer to a doubling-cube offer after a clock press. The undo handler first runs a chain of
' guards, and each guard logs and stops. It then prefers cancelling a cube take, and only after
' that checks the targeted move, photographs the dice and checks again. The move is undone only
' when the dice seen match one of the move's recorded rolls. The cube response photographs the
' board and locates the cube off the UI thread. While that runs, _visionOperationInProgress is
' set, which makes the undo handler refuse.
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
  Inherits System.Windows.Forms.Form

  Private Const DureeAvertissementVideauMalPlaceMs As Integer = 10000

  ''' <summary>
  ''' Undoes the move of the cell chosen in the move list, after checking that the dice physically
  ''' on the board still show that move's roll.
  ''' </summary>
  Private Async Sub AnnulerCeCoup_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim titre As String = Tr("annulationCoup.titre", "Annuler un coup")
    If Not _matchInitialized Then Exit Sub
    ' Logged only for a real menu click; a Nothing sender means the handler was called from code.
    If sender IsNot Nothing Then JournaliserEvenement("Menu « Annuler ce coup » (clic droit sur la liste des coups).")
    If RecalagePlateauEnCours Then
      Dim msgRec As String = Tr("annulationCoup.etat.PendantRecalage", "Pas d'annulation pendant « Repartir de la position du plateau » : remettez les dames sur le plateau graphique, Valider, puis donnez les vrais dés et le videau dans la fenêtre.")
      JournaliserEvenement("Annulation ignorée : recalage du plateau en cours (dames, dés et videau se donnent dans le recalage).")
      RefreshStatus(msgRec)
      Exit Sub
    End If
    If CorrectionCoupEnCours Then
      JournaliserEvenement("Annulation ignorée : correction d'un coup en cours.")
      Exit Sub
    End If
    If AnnulationCoupEnAttente Then
      JournaliserEvenement($"Annulation ignorée : le coup annulé de {NomJoueurCouleur(_annulationJoueur)} attend d'être rejoué.")
      SignalerAnnulationCoupEnAttente()
      Exit Sub
    End If
    If Not _modeAutomatique OrElse _bancEssaiActif Then
      MessageBox.Show(Me, Tr("annulationCoup.msgModeAutomatique", "Un coup ne s'annule qu'en mode automatique, pendant un match."), titre, MessageBoxButtons.OK, MessageBoxIcon.Information)
      Exit Sub
    End If
    If _visionOperationInProgress OrElse _appuiAnalyseEnCours OrElse _repriseAnalyseEnCours Then
      JournaliserEvenement("Annulation ignorée : analyse d'un coup en cours.")
      RefreshStatus(Tr("annulationCoup.etat.AnalyseEnCours", "Analyse d'un coup en cours — réessayez l'annulation dans un instant."))
      Exit Sub
    End If
    ' While a cube offer is on the board, no move is undone: a proposal still being presented is
    ' withdrawn, otherwise the user is told to answer first.
    If boardPanel.DoublingCubeProposed Then
      If AnnulerPresentationEnCours() Then
        JournaliserEvenement("Proposition de videau annulée (« Doubles » retiré, videau remis) : pas de redouble.")
        Dim msgPres As String = Tr("annulationCoup.alerte.PresentationAnnulee", "Proposition de videau annulée : « Doubles » retiré, le videau reste où il était. Le jeu continue : lancez les dés, jouez, puis la pendule.")
        AfficherAlerteJeu(msgPres, 8000, False)
        RefreshStatus(msgPres)
      Else
        JournaliserEvenement("Annulation ignorée : proposition de videau en cours.")
        RefreshStatus(Tr("correctionCoup.etat.RepondezAbordPropositionVideauCours", "Répondez d'abord à la proposition de videau en cours."))
      End If
      Exit Sub
    End If
    If CorrectionPositionEnCours Then
      JournaliserEvenement("Annulation ignorée : correction de la position en cours.")
      RefreshStatus(Tr("correctionCoup.etat.TerminezAbordCorrectionPosition", "Terminez d'abord la correction de la position."))
      Exit Sub
    End If

    Dim msgVideau As String = ""
    If AnnulerPriseVideau(msgVideau) Then
      JournaliserEvenement("Prise du videau annulée (« Doubles » et « Takes » retirés, videau d'avant remis).")
      AfficherAlerteJeu(msgVideau, 0, True)
      RefreshStatus(msgVideau)
      Exit Sub
    End If

    ' The target comes from the move-list cell recorded when the context menu opened; it is
    ' Nothing when that cell holds no undoable move.
    Dim cible As CibleAnnulation = CibleDeLaCellule(_ligneMenuCorrection, _blancMenuCorrection)
    Dim raison As String = ""
    If Not CoupAnnulable(cible, raison) Then
      ' The refused cell is traced only when no target could be built from it.
      If cible Is Nothing Then TracerRefusCorrection(_ligneMenuCorrection, _blancMenuCorrection)
      Dim suffix As String = If(cible Is Nothing, "", " (coup de " & NomJoueurCouleur(cible.Joueur) & " « " & cible.Texte & " »)")
      JournaliserEvenement("Annulation refusée" & suffix & " : " & raison)
      MessageBox.Show(Me, raison, titre, MessageBoxButtons.OK, MessageBoxIcon.Information)
      Exit Sub
    End If

    Dim nomJoueur As String = NomJoueurCouleur(cible.Joueur)
    Me.RefreshStatus(Tr("annulationCoup.etat.Verification", "Annulation du coup de {0} : photo et recherche des dés sur le plateau…", nomJoueur))
    Dim desPhoto As List(Of Integer) = Nothing
    Try
      ' Any exception during the photo is treated like a failed photo, so nothing is undone.
      desPhoto = Await PhotographierDesPourAnnulation(cible.Couleur)
    Catch ex As Exception
      desPhoto = Nothing
    End Try
    If desPhoto Is Nothing Then
      JournaliserEvenement($"Annulation du coup de {nomJoueur} « {cible.Texte} » : photo de vérification impossible, rien n'est annulé.")
      Me.AfficherAlerteJeu(Tr("annulationCoup.alerte.PhotoImpossible", "Annulation du coup de {0} : photo impossible, rien n'est annulé (réessayez).", nomJoueur), 8000, True)
      Exit Sub
    End If
    ' Checked again because the game may have moved on during the awaited photo.
    If Not CoupAnnulable(cible, raison) Then
      JournaliserEvenement($"Annulation refusée après la photo de vérification : {raison}")
      MessageBox.Show(Me, raison, titre, MessageBoxButtons.OK, MessageBoxIcon.Information)
      Exit Sub
    End If

    ' Values outside 1..6 are dropped, so desLus can hold any number of dice, including none; only
    ' the first two are compared.
    Dim desLus As List(Of Integer) = desPhoto.Where(Function(d) d >= 1 AndAlso d <= 6).ToList()
    ' Up to three candidate rolls: the dice read at this player's last clock press, the dice
    ' stored on the move, and the dice kept at the Space press for this player.
    Dim desDuCoup As New List(Of (Integer, Integer))()
    Dim desReferenceCouleur As New List(Of Integer)()
    If _joueurDesLusDernierAppui = cible.Joueur Then
      desDuCoup.Add(_desLusDernierAppui)
      desReferenceCouleur = New List(Of Integer) From {_desLusDernierAppui.Item1, _desLusDernierAppui.Item2}
      ' The reference dice for a deferred move are filtered to 1..6 in the same way.
      desReferenceCouleur = desReferenceCouleur.Where(Function(d) d >= 1 AndAlso d <= 6).ToList()
    End If
    If cible.De1 >= 1 AndAlso cible.De2 >= 1 Then
      desDuCoup.Add((cible.De1, cible.De2))
    End If
    If _joueurDesEspaceGarde = cible.Joueur AndAlso _desEspaceGarde.Item1 >= 1 AndAlso _desEspaceGarde.Item2 >= 1 Then
      desDuCoup.Add(_desEspaceGarde)
    End If
    ' An exact match in order comes first; for example, read [5,3] matches candidate (5,3).
    Dim vus2Garde As Boolean = desLus.Count >= 2 AndAlso desDuCoup.Any(Function(j) j.Item1 = desLus(0) AndAlso j.Item2 = desLus(1))
    Dim vus2GardeUn As Boolean = False
    If Not vus2Garde AndAlso desLus.Count >= 2 Then
      ' Then either order is allowed: read [3,5] also matches (5,3). vus2GardeUn only changes the
      ' wording of the acceptance log.
      vus2GardeUn = desDuCoup.Any(Function(j) (j.Item1 = desLus(0) AndAlso j.Item2 = desLus(1)) OrElse (j.Item2 = desLus(0) AndAlso j.Item1 = desLus(1)))
      vus2Garde = vus2GardeUn
    End If
    ' For a deferred move with fewer than two reference dice, a looser rule applies. It accepts
    ' when there is no reference die, or when either read die equals the one reference die. For
    ' example, reference [4] and read [2,4] is accepted.
    If Not vus2Garde AndAlso cible.EnDiffere AndAlso desLus.Count >= 2 AndAlso desReferenceCouleur.Count < 2 Then
      vus2Garde = (desReferenceCouleur.Count = 0 OrElse desLus(0) = desReferenceCouleur(0) OrElse desLus(1) = desReferenceCouleur(0))
    End If
    ' Produces the two-dice text, a single die followed by "-?", or "aucun" when no die was read.
    Dim texteLus As String = If(desLus.Count >= 2, TexteJet(desLus(0), desLus(1)), If(desLus.Count = 1, desLus(0).ToString() & "-?", "aucun"))
    ' Distinct drops identical rolls held by several sources; "?" is used when there is no
    ' candidate at all.
    Dim texteDuCoup As String = String.Join(" / ", desDuCoup.Select(Function(j) TexteJet(j.Item1, j.Item2)).Distinct())
    If texteDuCoup = "" Then texteDuCoup = "?"
    If Not vus2Garde Then
      JournaliserEvenement($"Annulation refusée : coup de {nomJoueur} « {cible.Texte} », dés vus {texteLus}, dés du coup {texteDuCoup} (dés repris, coup validé).")
      Dim msgRefus As String = Tr("annulationCoup.alerte.DesDifferents", "Annulation refusée : dés vus {1}, dés du coup {2}. Les dés ont été repris : le coup de {0} est validé, le jeu continue.", nomJoueur, texteLus, texteDuCoup)
      ' The refusal wording switches to the moved-die message when a die was recorded as moved
      ' after this player's move.
      If _joueurDeBougeApresCoup = cible.Joueur AndAlso _desDuCoupDeBouge <> "" Then
        JournaliserEvenement($"Annulation refusée : dé bougé après le coup (photo du coup {_desDuCoupDeBouge}, Espace {_desVusDeBouge}).")
        msgRefus = Tr("annulationCoup.alerte.DeBougeApresCoup", "Annulation refusée : sur la photo du coup, les dés montraient {2} ; ils montrent {1} maintenant, un dé a bougé après le coup. Le coup de {0} est validé, le jeu continue.", nomJoueur, texteLus, _desDuCoupDeBouge)
      End If
      AfficherAlerteJeu(msgRefus, 10000, True)
      RefreshStatus(msgRefus)
      Exit Sub
    End If

    JournaliserEvenement($"Annulation ACCEPTÉE : coup de {nomJoueur} « {cible.Texte} », dés vus {texteLus} = dés du coup {texteDuCoup}" & If(vus2GardeUn, " (« 1 » lu à la place d'un autre dé)", "") & If(cible.EnDiffere, " (coup en différé)", "") & ".")
    ' The statistic is counted before the undo, so it is recorded even if AnnulerDernierCoup
    ' throws.
    CompterActionStatistique(ActionStatistique.AnnulationCtrlZ, cible.Joueur)
    ' When a past position is being inspected, the live position is restored first, so the undo
    ' starts from the live game.
    If _inspecting Then RestoreLivePosition()
    Try
      AnnulerDernierCoup(cible)
    Catch ex As Exception
      MessageBox.Show(Me, "Annulation du coup : erreur" & vbCrLf & ex.Message, titre, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try
  End Sub

  ''' <summary>
  ''' Handles a clock press while a cube offer is pending: the responder's cube placement in the
  ''' right-hand strip decides refusal or acceptance.
  ''' </summary>
  Private Async Function TraiterReponseVideauParPenduleAsync(ByVal joueurPendule As PlayerColor) As Task
    Dim doubleur As PlayerColor = _doubleurAutomatique
    ' With no recorded doubler, the opponent of the active player is taken and stored; if the
    ' active player is neither colour, the press is ignored.
    If doubleur <> PlayerColor.White AndAlso doubleur <> PlayerColor.Black Then
      If _joueurActif <> PlayerColor.White AndAlso _joueurActif <> PlayerColor.Black Then Exit Function
      doubleur = If(_joueurActif = PlayerColor.White, PlayerColor.Black, PlayerColor.White)
      _doubleurAutomatique = doubleur
    End If
    Dim repondant As PlayerColor = If(doubleur = PlayerColor.White, PlayerColor.Black, PlayerColor.White)
    ' A press by the responder cancels any keypad answer mode left from an earlier undecided read;
    ' a press by the doubler is rejected with an alert.
    If joueurPendule = repondant Then _reponseVideauPaveActive = False
    If joueurPendule <> repondant Then
      AfficherAlerteJeu(Tr("frmMatch.alerte.PropositionVideauCoursEstRepondre", "Proposition de videau en cours : c'est à {0} de répondre — videau posé au centre = refus, en haut ou en bas = acceptation, puis appui sur SA pendule. Appui ignoré.", NomJoueurCouleur(repondant)), 8000, True)
      Exit Function
    End If
    ' A paused clock is restarted and the pause button shown again before the photo.
    If _penduleEnPause Then
      _penduleEnPause = False
      Me.tmrClock.Start()
      AfficherBoutonPause()
    End If
    ChronoDemarrer()
    Me.RefreshStatus(Tr("frmMatch.etat.ReponseVideauPhotoCours", "[Réponse au videau] Photo en cours ({0})...", NomJoueurCouleur(repondant)))
    Dim cap As CaptureResult = Await CaptureAndCreateWarpAsync(False, 0, Nothing)
    ' An empty warp file name means the capture failed; the offer stays pending until the next
    ' press.
    If String.IsNullOrEmpty(cap.WarpFileName) Then
      ChronoTerminer(cap.WarpFileName, "réponse au videau : capture échouée")
      AfficherAlerteJeu(Tr("frmMatch.alerte.ReponseVideauPhotoNonObtenue", "Réponse au videau : photo non obtenue. Rappuyez sur la pendule."), 0, True)
      Exit Function
    End If
    Dim warpFile As String = cap.WarpFileName
    Dim res As VideauBande
    ' The flag is set for the whole background localisation, and Finally clears it even when
    ' LocaliserVideauBande throws.
    _visionOperationInProgress = True
    Try
      res = Await Task.Run(Function() LocaliserVideauBande(warpFile))
    Finally
      _visionOperationInProgress = False
    End Try
    ChronoEtape("réponse au videau : localisation dans la bande")
    Dim inv As Boolean = Not _orientationNormaleConfirmee
    ' Expected side of the responder: White gives "haut" with normal orientation confirmed and
    ' "bas" otherwise, and Black is the reverse.
    Dim cote As String = If((repondant = PlayerColor.White) = inv, "bas", "haut")
    Select Case res.Place
      Case "centre"
        'Videau remis au centre = refus.
        _priseVideauMalPlaceSignalee = PlayerColor.Aucun
        ChronoTerminer(warpFile, "réponse au videau : refus (centre)")
        EffacerAlerteJeu()
        RefreshStatus(Tr("frmMatch.etat.VideauRemisCentreRefuse", "Videau remis au centre : {0} refuse.", NomJoueurCouleur(repondant)))
        If Not boardPanel.RefuserPropositionVideau() Then
          RefreshStatus(Tr("frmMatch.etat.ReponseVideauPlusPropositionCours", "Réponse au videau : plus de proposition en cours."))
        End If
      Case "haut", "bas"
        ' The first wrong-side take is flagged and the press is ignored. A second press with the
        ' cube still there passes, because the flag already names the responder, and ends in
        ' acceptance with a timed warning.
        If res.Place <> cote AndAlso _priseVideauMalPlaceSignalee <> repondant Then
          _priseVideauMalPlaceSignalee = repondant
          ChronoTerminer(warpFile, $"réponse au videau : posé du côté du doubleur ({res.Place}), à corriger")
          AfficherAlerteJeu(Tr("frmMatch.alerte.VideauPrisMalPlaceCorriger", "{0} prend le videau, mais il est posé du côté de {1}. {0} : posez-le de votre côté, puis rappuyez sur votre pendule (sinon vous ne pourrez pas redoubler).", NomJoueurCouleur(repondant), NomJoueurCouleur(doubleur)), 0, True)
          Exit Function
        End If
        _priseVideauMalPlaceSignalee = PlayerColor.Aucun
        ChronoTerminer(warpFile, $"réponse au videau : acceptation ({res.Place})")
        EffacerAlerteJeu()
        ' The accepted place becomes the reference position of the cube, and the cube-absent photo
        ' counter is reset.
        If boardPanel.AccepterPropositionVideau(res.Place) Then
          _placeVideauReference = res.Place
          _photosNormalesVideauAbsent = 0
          If res.Place <> cote Then
            AfficherAlerteJeu(Tr("frmMatch.alerte.VideauPrisMalPlace", "Videau pris par {0}, mais posé du côté de {1} : placez-le de votre côté. Le videau appartient à {0} ; seul {0} pourra redoubler.", NomJoueurCouleur(repondant), NomJoueurCouleur(doubleur)), DureeAvertissementVideauMalPlaceMs, True)
          End If
        Else
          RefreshStatus(Tr("frmMatch.etat.ReponseVideauPlusPropositionCours", "Réponse au videau : plus de proposition en cours."))
        End If
      Case Else
        ' Place may be Nothing here, shown as "?".
        ChronoTerminer(warpFile, $"réponse au videau : indécise ({If(res.Place, "?")})")
        Dim constat As String = If(res.Trouve, Tr("frmMatch.constat.NiCentreNiHautBas", "le videau n'est ni au centre ni nettement en haut ou en bas de la bande droite"), Tr("frmMatch.constat.PasVu", "le videau n'est pas vu dans la bande droite"))
        ' Fallback for an unreadable placement: Take/Pass buttons on the board and keypad input,
        ' which keeps the expected side and the responder for that answer.
        boardPanel.AfficherBoutonsReponseVideau = True
        RefreshBoardUI()
        _reponseVideauPaveActive = True
        _reponseVideauPaveCote = cote
        _reponseVideauPaveRepondant = repondant
        AfficherAlerteJeu(Tr("frmMatch.alerte.ReponseVideauNonReconnuePosez", "Réponse au videau non reconnue : {0}. {1} : posez-le au centre (refus) ou en haut / en bas (acceptation), puis rappuyez sur votre pendule{2}", constat, NomJoueurCouleur(repondant), " " & Tr("frmMatch.alerte.OuPrendPasse", "— ou tapez 1 (Prend) ou 0 (Passe) sur le pavé numérique, ou cliquez sur Prend / Passe sur le plateau.")), 0, True)
    End Select
  End Function

End Class
