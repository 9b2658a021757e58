Imports System.Text.RegularExpressions
Imports BackgammonLibrary2
Imports CheckerDetector.CheckerDetector
Imports Femto.BackgammonTypes
Imports OpenCvSharp
Imports OpenCvSharp.Extensions


Partial Public Class frmMatch
    Inherits Form

    Private _texteFinManche As String
    Private _lignesMatAvantMancheSuivante As Integer
    Private _lignesListeAvantMancheSuivante As Integer

    Private Sub EndGameWithWinner(ByVal winner As PlayerColor, ByVal points As Integer,
                                  Optional ByVal forceMatchEnd As Boolean = False, Optional ByVal typeVictoire As String = "")
        ' La manche est terminée : on mémorise les coups depuis le début de celle-ci.
        MemoriserAvantFinDeManche(winner, points, typeVictoire)
        ' Après calcul du bilan, la « dernière manche » (re)démarre vide.
        _desDernierCoupEnregistre = New List(Of (Des As Integer, X As Double, Y As Double))()
        _joueurDernierCoupEnregistre = PlayerColor.Aucun

        If winner = PlayerColor.White Then
            _match.Score1 += points
        Else
            _match.Score2 += points
        End If

        ' En fin de partie forcée (match abandonné par l'utilisateur) :
        ' la longueur effective du match devient le score atteint par le
        ' gagnant, afin de ne pas afficher une longueur de match arbitraire.
        If forceMatchEnd Then
            ' Setting the length to the best score makes the stored length agree with the forced
            ' end.
            _effectiveMatchLength = Math.Max(_match.Score1, _match.Score2)
        End If

        ' A forced end always ends the match. Otherwise a score reaching _effectiveMatchLength
        ' ends it.
        Dim isMatchEnd As Boolean = forceMatchEnd OrElse _match.Score1 >= _effectiveMatchLength OrElse
                    _match.Score2 >= _effectiveMatchLength
        Dim winsMsg As String = "Wins " & points.ToString() & " point"
        If isMatchEnd Then
            winsMsg &= " and the match"
        End If
        WriteTerminalLine(winner, winsMsg)
        NoterLigneWinsFinDeManche(isMatchEnd)

        ' Repositionner le joueur actif sur le gagnant.
        boardPanel.ActivePlayer = winner

        Dim gagnant As String = If(winner = PlayerColor.White, _match.Player1, _match.Player2)
        Dim suffixeType As String = ""
        Select Case typeVictoire
            Case "simple"
                suffixeType = " " & Tr("frmMatch.finManche.VictoireSimple", "(victoire simple)")
            Case "gammon"
                suffixeType = " — GAMMON"
            Case "backgammon"
                suffixeType = " — BACKGAMMON"
            Case ""
                suffixeType = ""
            ' Unknown victory types are shown as given, in parentheses. An empty type adds no
            ' suffix.
            Case Else
                suffixeType = String.Format(" ({0})", typeVictoire)
        End Select
        Dim message As String = Tr("frmMatch.finManche.Gagne", "{0} gagne {1} point(s){2} !", gagnant, points, suffixeType) & vbCrLf &
                                Tr("frmMatch.finManche.Score", "Score : {0} - {1}", _match.Score1, _match.Score2)
        ' Bilan statistique.
        message &= TexteBilanStatistique(isMatchEnd)

        If isMatchEnd Then
            _matchTermine = True
            JournaliserEvenement($"Match terminé : {gagnant} gagne, score {_match.Score1} - {_match.Score2}.")
            ' Match terminé : les statistiques exploitables sont consolidées.
            TerminerDiffereFinMatch()
            message &= vbCrLf & vbCrLf & Tr("frmMatch.finMatch.Remporte", "Match terminé ! {0} remporte le match !", gagnant)
            MessageBox.Show(message, Tr("frmMatch.finMatch.Titre", "Fin du match"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            WriteGameFile()
            RefreshMatchUI()
            ' Les jets du match sont confirmés : le tableau des statistiques
            ' peut être mis à jour (une seule fois, lorsque le match est
            ' définitivement terminé).
            ConfirmerJetsFinDeMatch()
            ' When end-of-match reprocessing is not started, the .mat end-of-match step runs here
            ' directly.
            If Not LancerRetraitementFinDeMatch(AddressOf FinDeMatchFichierMat) Then FinDeMatchFichierMat()
        Else
            ' Alerte de fin de manche affichée dans la zone gauche : cliquer
            ' sur le message permet d'arrêter le match.
            AfficherFinMancheZoneGauche(message, winner)
        End If
    End Sub
    Private Sub AfficherFinMancheZoneGauche(ByVal msg As String, ByVal winner As PlayerColor)
        ' Mémoriser le nombre de lignes déjà présentes, afin de pouvoir retirer
        ' ce qui aura été saisi pour la manche suivante si le match est arrêté.
        _lignesMatAvantMancheSuivante = _gameLines.Count
        _lignesListeAvantMancheSuivante = lvMoves.Items.Count

        ' Afficher le résumé de la manche terminée suivi de l'annonce de la
        ' manche suivante et d'une invitation à cliquer pour arrêter le match.
        Dim texte As String = msg & vbCrLf & vbCrLf &
                              Tr("frmMatch.finManche.MancheSuivanteLancee", "Manche {0} lancée.", _match.CurrentGame + 1) & vbCrLf &
                              Tr("frmMatch.finManche.CliquezPourArreter", "(cliquer ici pour arrêter le match)")
        AfficherAlerteJeu(texte, 0, True)
        ' The exact text is kept so that a later click, or a later clear, can check that the label
        ' still shows this message.
        _texteFinManche = texte
        If _lblAlerteJeu IsNot Nothing Then
            _lblAlerteJeu.Cursor = Cursors.Hand
        End If

        ' Démarrer immédiatement la manche suivante (sans attendre le clic).
        LancerMancheSuivante(winner)
    End Sub
    Private Sub EffacerFinMancheZoneGauche()
        If String.IsNullOrEmpty(_texteFinManche) Then Return
        ' The label is only cleared if it still shows this game-end text, so a different alert
        ' shown meanwhile is not wiped.
        Dim etaitVisible As Boolean = _lblAlerteJeu IsNot Nothing AndAlso _lblAlerteJeu.Visible AndAlso
                                      _lblAlerteJeu.Text = _texteFinManche
        _texteFinManche = ""
        If etaitVisible Then EffacerAlerteJeu()
    End Sub
    Private Function ClicSurFinMancheZoneGauche() As Boolean
        ' A click counts only while this game-end message is the text on the label.
        If String.IsNullOrEmpty(_texteFinManche) OrElse _lblAlerteJeu Is Nothing OrElse _lblAlerteJeu.Text <> _texteFinManche Then Return False
        ' La manche suivante est déjà engagée (premier lancer fait ou tour
        ' déjà joué) : le clic efface simplement le message.
        If Not _firstRollPending OrElse _turnNumber > 0 Then
            EffacerFinMancheZoneGauche()
            Return True
        End If
        ' Sinon, on demande une confirmation à l'utilisateur avant d'arrêter.
        If MessageBox.Show(Tr("frmMatch.finManche.ConfirmerArret", "Arrêter le match ici ?{0}Score final : {1} - {2}", vbCrLf, _match.Score1, _match.Score2), Tr("frmMatch.titre.MatchInterrompu", "Match interrompu"), MessageBoxButtons.YesNo, CType(TailleIconeFemtoSousMenu, MessageBoxIcon)) <> DialogResult.Yes Then
            Return True
        End If
        ' Retirer de _gameLines et de lvMoves tout ce qui a été saisi par le
        ' joueur depuis la fin de la manche, afin que la liste reflète
        ' exactement la manche terminée au moment où on décide d'arrêter.
        If _gameLines.Count > _lignesMatAvantMancheSuivante Then
            _gameLines.RemoveRange(_lignesMatAvantMancheSuivante, _gameLines.Count - _lignesMatAvantMancheSuivante)
        End If
        Do While lvMoves.Items.Count > _lignesListeAvantMancheSuivante
            lvMoves.Items.RemoveAt(lvMoves.Items.Count - 1)
        Loop
        ' LancerMancheSuivante already incremented the game number, so stopping here steps it back
        ' to the finished game. It never goes below 1.
        _match.CurrentGame = Math.Max(1, _match.CurrentGame - 1)
        _texteFinManche = ""
        EffacerAlerteJeu()
        ' Arrêt immédiat : écriture du fichier puis affichage du
        ' tableau de statistiques.
        ArreterMatchApresManche()
        Return True
    End Function


    Private Sub LancerMancheSuivante(ByVal winner As PlayerColor)
        _match.CurrentGame += 1
        ' En mode automatique, le tracé automatique de la manche terminée doit
        ' être retiré avant de saisir la suivante : le plateau graphique est
        ' réinitialisé.
        Dim modeAuto As Boolean = _modeAutomatique OrElse _modeDiagnosticParallele
        _boardManager.ResetStartingPosition()
        ' The new game is started with the loser's colour.
        _moveManager.StartNewGame(If(winner = PlayerColor.White, PlayerColor.Black, PlayerColor.White))
        If modeAuto Then ViderPlateauGraphique()
        _selectedSourcePoint = 0
        boardPanel.HighlightPoint = 0
        boardPanel.Dice1Value = 0
        boardPanel.Dice2Value = 0
        _diceAvailable.Clear()
        _waitingForSecondDice = False
        ' Re-positionner le tour de jeu sur le premier lancer manuel pour
        ' la manche suivante : les deux joueurs doivent lancer chacun à leur
        ' tour avant de jouer.
        _firstRollPending = True
        _firstRollWhite = 0
        _firstRollBlack = 0
        _delayRestant = _delayInitial
        boardPanel.OpeningRoll = True
        boardPanel.ResetDoublingCube()
        ' Each game starts with the cube at 1, in the centre.
        _match.CubeValue = 1
        _match.CubeOwner = "center"
        If Not _crawfordGameUsed Then
            ' The Crawford game happens at most once per match. It is the first game started with
            ' either score at one point from _matchLength. Example: in a 7-point match at 6-3 the
            ' next game is Crawford, and the one after it is not, even if the score is still 6-x.
            If _match.Score1 = _matchLength - 1 OrElse _match.Score2 = _matchLength - 1 Then
                _isCrawfordGame = True
                _crawfordGameUsed = True
            Else
                _isCrawfordGame = False
            End If
        Else
            _isCrawfordGame = False
        End If
        boardPanel.PartieCrawford = _isCrawfordGame
        InitNewGame()
        boardPanel.DisableDoublingCube()
        RefreshMatchUI()
        RefreshBoardUI()
        RefreshStatus(Tr("frmMatch.etat.MancheSaisissezPourDesignerQui", "Manche {0} — saisissez les dés pour désigner qui commence", _match.CurrentGame.ToString()))

        ' Mode automatique : relancer le contrôle de départ pour
        ' la manche suivante, sans intervention manuelle.
        If modeAuto Then
            ' Without this reset, the first detection of the new game would be compared with the
            ' last board of the previous game.
            _etatPrecedent = Nothing ' plus aucune comparaison avec l'ancien board
            _etatPrecedentSauvegarde = Nothing
            _ecartsPlateauLive = Nothing
            _ecartsPlateauLiveSauvegarde = Nothing
            _barrePrecedente = (0, 0)
            _sortiesPrecedentes = (0, 0)
            _dernierJoueurTraite = PlayerColor.Aucun
            boardPanel.ActivePlayer = PlayerColor.Aucun
            LancerControleDepartNouvelleManche()
        End If
    End Sub

    Private Sub ArreterMatchApresManche()
        ' La longueur effective du match est bornée au meilleur score atteint
        ' jusqu'ici par les deux joueurs : la partie est considérée comme
        ' terminée à ce stade.
        _effectiveMatchLength = Math.Max(_match.Score1, _match.Score2)
        JournaliserEvenement($"Match arrêté après la manche {_match.CurrentGame}, score {_match.Score1} - {_match.Score2}.")
        TerminerDiffereFinMatch()
        WriteGameFile()
        RefreshMatchUI()
        ' Le tableau des statistiques s'affiche automatiquement dès la fin de cette manche interrompue.
        AfficherTableauStatistiques()
        RefreshStatus(Tr("frmMatch.etat.MatchInterrompuApresMancheScore", "Match interrompu après la manche {0} — Score final : {1} - {2}", _match.CurrentGame.ToString(), _match.Score1.ToString(), _match.Score2.ToString()))
        MessageBox.Show(Tr("frmMatch.msg.MatchInterrompu", "Match interrompu à la demande de l'utilisateur.{0}Score final : {1} - {2}{0}Le fichier a été sauvegardé.", vbCrLf, _match.Score1, _match.Score2), Tr("frmMatch.titre.MatchInterrompu", "Match interrompu"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Permet de lancer à nouveau un match depuis la toolbar / le menu.
        _matchInitialized = False
        ' Les jets du match courant sont considérés comme définitifs.
        ConfirmerJetsFinDeMatch()
        ' Same rule as in EndGameWithWinner: without reprocessing, the .mat step runs directly.
        If Not LancerRetraitementFinDeMatch(AddressOf FinDeMatchFichierMat) Then FinDeMatchFichierMat()
    End Sub
    Private Function ComparerAPositionAttendue(ByVal zones As List(Of CheckerDetector.ZoneDetectionResult),
                                               ByVal positionAttendue As Dictionary(Of Integer, (Joueur As Integer, PionsChaqueMarque As Integer)),
                                               ByRef positionIncertaine As Boolean) As Integer
        Dim ecartsCount As Integer = 0
        positionIncertaine = False
        ' Totaux des pions lus pour chaque joueur.
        Dim totalJ1 As Integer = 0
        Dim totalJ2 As Integer = 0
        For Each z In zones
            ' One discrepancy is counted per zone, however many checkers are wrong in it.
            Dim comptePropreJ1 = z.Slots.Where(Function(s) s.Etat = 1).Count
            Dim comptePropreJ2 = z.Slots.Where(Function(s) s.Etat = 2).Count
            Dim compteConfusJ1J2 = z.Slots.Where(Function(s) s.Etat = 3).Count
            totalJ1 += comptePropreJ1
            totalJ2 += comptePropreJ2
            ' Une couleur est-elle incertaine à cause de cercles confus ?
            If compteConfusJ1J2 > 0 Then positionIncertaine = True
            Dim attenduJ1 As Integer = 0
            Dim attenduJ2 As Integer = 0
            Dim attendu As (Joueur As Integer, PionsChaqueMarque As Integer)
            ' A zone absent from the expected position expects zero checkers of each colour. Any
            ' Joueur other than 1 is treated as player 2.
            If positionAttendue.TryGetValue(z.NumeroZone, attendu) Then
                If attendu.Joueur = 1 Then
                    attenduJ1 = attendu.PionsChaqueMarque
                Else
                    attenduJ2 = attendu.PionsChaqueMarque
                End If
            End If
            If comptePropreJ1 <> attenduJ1 OrElse comptePropreJ2 <> attenduJ2 Then
                ecartsCount += 1
            End If
        Next
        ' Chaque total est comparé à la valeur attendue.
        If totalJ1 <> PasAngleModeleVideau Then ecartsCount += 1
        If totalJ2 <> PasAngleModeleVideau Then ecartsCount += 1
        Return ecartsCount
    End Function
    Private Function GetZoneVideauRect(ByVal srcWidth As Integer, ByVal srcHeight As Integer) As Rect
        Dim xMax = CInt(Math.Max(_warpCalibration.RightTopRight.X, _warpCalibration.RightBottomRight.X))
        ' The cube zone is the strip to the right of the rightmost calibrated right edge. Its
        ' width is at least 1.
        Dim largeur = Math.Max(1, srcWidth - xMax)
        Return New Rect(xMax, 0, largeur, srcHeight)
    End Function

    Private Function VerifierVideauEnZoneNeutre(ByVal cubeResult As CubeDetectionResult,
                                                ByRef message As String) As Boolean
        If Not cubeResult.Found Then
            message = "Le videau n'a pas été détecté dans la zone videau."
            Return False
        End If
        ' En début de partie, le videau doit être centré verticalement dans la
        ' zone videau (position neutre), pas plaqué en haut ou en bas.
        Dim yCentre = _warpCalibration.WarpHeight / 2
        Dim ecartVertical = Math.Abs(cubeResult.Center.Y - yCentre)
        ' The tolerance is 100 px around half the warped height. Example: WarpHeight 800 accepts
        ' centre Y from 300 to 500.
        If ecartVertical > 100.0 Then
            message = "Le videau doit être centré verticalement dans la zone videau (position neutre) au début d'un match, " & String.Format("pas plaqué en haut ou en bas (écart vertical : {0:F0}px, toléré : {1:F0}px).", ecartVertical, 100.0)
            Return False
        End If
        message = ""
        Return True
    End Function

    ''' <summary>
    ''' Uniformise la couleur de la flèche de départ de la zone avant le
    ''' traitement des cercles doublés : si la zone compte en majorité (au
    ''' moins deux) des pions d'une couleur, les cercles de l'autre couleur ou
    ''' confus qui montrent assez de pixels de la couleur majoritaire sont
    ''' rattachés à celle-ci et marqués récupérés par continuité.
    ''' </summary>
    Private Sub UniformiserCouleurFlecheDepart(ByVal zone As CheckerDetector.ZoneDetectionResult)
        If zone Is Nothing OrElse zone.Slots.Count = 0 Then Return
        Dim nbJ1 As Integer = zone.Slots.Where(Function(s) s.Etat = 1).Count
        Dim nbJ2 As Integer = zone.Slots.Where(Function(s) s.Etat = 2).Count
        ' Couleur majoritaire de la flèche : J1, J2, ou aucune (aucune flèche ou égalité).
        Dim etatMajori As Integer
        ' Fewer than two pieces, or a tie between the colours, gives no majority, and the zone is
        ' left unchanged.
        If nbJ2 >= 2 AndAlso nbJ2 > nbJ1 Then
            etatMajori = 2
        ElseIf nbJ1 >= 2 AndAlso nbJ1 > nbJ2 Then
            etatMajori = 1
        Else
            Return
        End If
        ' The other player colour: 1 gives 2, and 2 gives 1.
        Dim etatMinoritaire As Integer = 3 - etatMajori
        For p As Integer = 0 To zone.Slots.Count - 1
            Dim sl As CheckerDetector.SlotDetectionResult = zone.Slots(p)
            ' Only slots of the minority colour or confused slots (state 3) are reconsidered.
            ' Empty slots and majority slots are left alone.
            If sl.Etat <> etatMinoritaire AndAlso sl.Etat <> 3 Then Continue For
            ' Compte (en pixels remplissant le disque) des couleurs majoritaire
            ' et minoritaire.
            Dim nbMajori As Integer = If(etatMajori = 1, sl.PixelsP1, sl.PixelsP2)
            Dim nbMinori As Integer = If(etatMajori = 1, sl.PixelsP2, sl.PixelsP1)
            ' Proportion de la couleur majoritaire par rapport à la minoritaire
            ' (1 si rien de la couleur minoritaire n'est détecté).
            Dim ratioMajoritaire As Double = If(nbMinori > 0, nbMajori / nbMinori, 1.0)
            ' Le cercle est rattaché à la couleur majoritaire s'il y a un indice
            ' suffisant sur cette teinte.
            If nbMajori >= MinimumPixelsCouleurUniqueDepart AndAlso ratioMajoritaire >= 0.1 Then
                sl.Etat = etatMajori
                sl.CercleCouleurInconnue = False
                sl.RecupereeParContinuite = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' En début de partie, le sommet d'une pile haute peut ne pas avoir été
    ''' détecté. Au-dessus de la flèche (slots consécutifs de même couleur à
    ''' partir du slot 0, tous les slots suivants étant vides), chaque slot
    ''' dont le disque mesuré a la couleur moyenne de la flèche et un contraste
    ''' plausible reçoit un jeton de cette couleur ; la recherche s'arrête au
    ''' premier slot qui ne remplit pas ces conditions.
    ''' </summary>
    Private Sub RecupererSommetDePileDepart(ByVal zone As CheckerDetector.ZoneDetectionResult,
                                            ByVal analysisSrc As Mat)
        If zone Is Nothing OrElse analysisSrc Is Nothing OrElse analysisSrc.Empty() Then Return
        If zone.NumeroZone < 1 OrElse zone.NumeroZone > 24 OrElse zone.Slots.Count = 0 Then Return
        ' Couleur du bas de la pile (premier slot de la zone).
        Dim etatEncadre As Integer = zone.Slots(0).Etat
        If etatEncadre <> 1 AndAlso etatEncadre <> 2 Then Return
        ' Longueur de la flèche : nombre de slots consécutifs, à partir du bas,
        ' dont le jeton est de la même couleur que celui du slot 0.
        Dim longueurFleche As Integer = 0
        Do While longueurFleche < zone.Slots.Count AndAlso zone.Slots(longueurFleche).Etat = etatEncadre
            longueurFleche += 1
        Loop
        ' An arrow needs at least two slots of the same colour and at least one slot above it.
        ' Otherwise there is no pile top to recover.
        If longueurFleche < 2 OrElse longueurFleche >= zone.Slots.Count Then Return
        ' Tous les slots au-dessus de la flèche doivent être vides.
        For p As Integer = longueurFleche To zone.Slots.Count - 1
            If zone.Slots(p).Etat <> 0 Then Return
        Next

        Dim rectZone As WarpRectangle = GetDetectionZone(zone.NumeroZone)
        Dim yMin = Math.Min(Math.Min(rectZone.P1.Y, rectZone.P2.Y), Math.Min(rectZone.P3.Y, rectZone.P4.Y))
        Dim yMax = Math.Max(Math.Max(rectZone.P1.Y, rectZone.P2.Y), Math.Max(rectZone.P3.Y, rectZone.P4.Y))
        Dim hauteurSlot = _warpCalibration.HauteurSlotZone(zone.NumeroZone)
        If hauteurSlot <= 0 Then Return
        ' Abscisse moyenne des cercles de la flèche.
        Dim moyenneX As Double = 0
        For q As Integer = 0 To longueurFleche - 1
            moyenneX += CentreCercleSlotGlobal(zone.NumeroZone, q, zone.Slots(q)).X
        Next
        ' longueurFleche is at least 2 here, so the division is defined.
        moyenneX /= longueurFleche
        ' The measured disc is narrower than the slot so that neighbouring slots stay out.
        ' Example: slot height 60 gives a radius of 21 px.
        Dim rayonMesure = 0.35 * hauteurSlot
        Dim sommeB As Double = 0
        Dim sommeV As Double = 0
        Dim sommeR As Double = 0
        Dim nbCalibration As Integer = 0
        Dim sigmaMax As Double = 0
        ' Couleur moyenne de la flèche, calibrée sur les cercles de la flèche.
        For q As Integer = 0 To longueurFleche - 1
            Dim c As Point2d = CentreCercleSlotGlobal(zone.NumeroZone, q, zone.Slots(q))
            Dim m = MesurerDisqueSommet(analysisSrc, c.X, c.Y, rayonMesure)
            If m.n <> 0 Then
                sommeB += m.B
                sommeV += m.V
                sommeR += m.R
                sigmaMax = Math.Max(sigmaMax, m.sigma)
                nbCalibration += 1
            End If
        Next
        ' If no arrow disc could be measured, there is no reference colour, and nothing is
        ' recovered.
        If nbCalibration = 0 Then Return
        sommeB /= nbCalibration
        sommeV /= nbCalibration
        sommeR /= nbCalibration
        ' Plafond de contraste admis pour un jeton de la pile.
        Dim perfectionContrastMax = 1.5 * sigmaMax + 5

        ' Du bas vers le haut au-dessus de la flèche : tant que les slots
        ' mesurés sont cohérents avec la couleur de la flèche et un peu
        ' contrastés, le jeton y figure. La mesure s'arrête net dès qu'un
        ' slot ne remplit pas les conditions.
        For q As Integer = longueurFleche To zone.Slots.Count - 1
            ' Slot offset inside the zone: zones above 12 count slots down from the top edge,
            ' zones 1 to 12 count up from the bottom. Example: zone height 400, slot height 50, q
            ' = 2 gives 100 for a top zone and 400 - 150 = 250 for a bottom zone. yDisque then
            ' adds half a slot (25).
            Dim rang As Double = If(zone.NumeroZone > 12, q * hauteurSlot, yMax - yMin - (q + 1) * hauteurSlot)
            Dim yDisque As Double = yMin + rang + hauteurSlot / 2
            Dim m = MesurerDisqueSommet(analysisSrc, moyenneX, yDisque, rayonMesure)
            If m.n = 0 Then Exit For
            Dim ecartCouleur = Math.Sqrt((m.R - sommeR) ^ 2 + (m.V - sommeV) ^ 2 + (m.B - sommeB) ^ 2)
            ' The first slot whose colour drifts too far from the arrow, or whose contrast falls
            ' outside 4 to perfectionContrastMax, ends the recovery. No slot above it is examined.
            If ecartCouleur > EcartCouleurMaxSommetPile OrElse m.sigma < 4 OrElse m.sigma > perfectionContrastMax Then Exit For
            Dim sl As CheckerDetector.SlotDetectionResult = zone.Slots(q)
            ' Le slot est occupé par la couleur des pions de la flèche.
            sl.Etat = etatEncadre
            ' Le disque est recentré sur l'abscisse moyenne de la flèche, à
            ' mi-hauteur du slot.
            Dim xMin = Math.Min(Math.Min(rectZone.P1.X, rectZone.P2.X), Math.Min(rectZone.P3.X, rectZone.P4.X))
            ' The stored circle uses the slot-local convention that CercleDansZoneLogo reads back:
            ' x relative to the zone's left edge, y at mid-slot height.
            sl.Cercle = New CircleSegment(New Point2f(CSng(moyenneX - xMin), CSng(hauteurSlot / 2)), CSng(rayonMesure))
        Next
    End Sub
    ''' <summary>
    ''' Couleur moyenne d'un disque (espace BVR), écart-type de la luminance
    ''' du disque et nombre de pixels mesurés sur l'image source.
    ''' </summary>
    Private Shared Function MesurerDisqueSommet(ByVal img As Mat, ByVal cx As Double, ByVal cy As Double,
                                         ByVal rayon As Double) As (B As Double, V As Double, R As Double,
                                                                    sigma As Double, n As Integer)
        Dim x0 = Math.Max(0, CInt(Math.Floor(cx - rayon)))
        Dim x1 = Math.Min(img.Cols - 1, CInt(Math.Ceiling(cx + rayon)))
        Dim y0 = Math.Max(0, CInt(Math.Floor(cy - rayon)))
        Dim y1 = Math.Min(img.Rows - 1, CInt(Math.Ceiling(cy + rayon)))
        Dim n As Integer = 0
        Dim sB As Double = 0
        Dim sV As Double = 0
        Dim sR As Double = 0
        Dim sumYpond As Double = 0
        Dim sumY2 As Double = 0
        Dim rayonCarre As Double = rayon * rayon
        For y As Integer = y0 To y1
            For x As Integer = x0 To x1
                ' Only pixels inside the disc are counted. The bounding box was clipped to the
                ' image, so a disc near an edge yields fewer pixels, and one fully outside yields
                ' n = 0.
                If (x - cx) ^ 2 + (y - cy) ^ 2 > rayonCarre Then Continue For
                Dim vec = img.At(Of Vec3b)(y, x)
                ' Mat pixels are in BGR order, so Item0 is blue and Item2 is red. The luminance
                ' weights 0.299 / 0.587 / 0.114 are applied to R / G / B.
                Dim l = 0.114 * vec.Item0 + 0.587 * vec.Item1 + 0.299 * vec.Item2
                sB += vec.Item0
                sV += vec.Item1
                sR += vec.Item2
                sumYpond += l
                sumY2 += l * l
                n += 1
            Next
        Next
        ' Callers treat n = 0 as "no measurement" and ignore the zero colour.
        If n = 0 Then Return (0.0, 0.0, 0.0, 0.0, 0)
        Dim meanY = sumYpond / n
        ' The variance is computed as E[l²] - mean², which rounding can push slightly below zero.
        ' It is clamped before the square root.
        Dim var = Math.Max(0.0, sumY2 / n - meanY * meanY)
        Return (sB / n, sV / n, sR / n, Math.Sqrt(var), n)
    End Function

    ''' <summary>
    ''' Détecte les zones de départ sans contrainte de complétion : la couleur
    ''' de la flèche de départ est uniformisée et le sommet des piles hautes
    ''' récupéré. <paramref name="zoneVideAttendue"/> indique les zones
    ''' attendues vides : sur les zones logo de celles-ci, les cercles confus
    ''' ne sont que des reliquats et sont remis à vide.
    ''' </summary>
    Private Function DetecterZonesDepartSansCompletion(ByVal srcMat As Mat, ByVal analysisSrc As Mat,
                                               zoneVideAttendue As Func(Of Integer, Boolean)) As List(Of CheckerDetector.ZoneDetectionResult)
        Dim zones As New List(Of CheckerDetector.ZoneDetectionResult)
        For numeroZone As Integer = 1 To 24
            Dim rectZone = CheckerDetector.GetDetectionZone(_warpCalibration, numeroZone)
            Dim r = CheckerDetector.DetectCirclesInZone(_warpCalibration, srcMat, analysisSrc, rectZone, numeroZone, New HashSet(Of String), False)
            ' Le type de flèche de départ est connu : uniformiser les couleurs
            ' de cette flèche avant la recherche des cercles doublés.
            UniformiserCouleurFlecheDepart(r)
            ' En début de partie, le sommet d'une pile haute peut manquer : il
            ' faut le confirmer pour restituer un compte correct.
            RecupererSommetDePileDepart(r, analysisSrc)
            ' La zone est attendue vide : ses cercles confus situés dans une
            ' zone logo ne portent que du reliquat de couleur inconnue.
            If zoneVideAttendue IsNot Nothing AndAlso zoneVideAttendue(numeroZone) Then
                For p As Integer = 0 To r.Slots.Count - 1
                    Dim sl = r.Slots(p)
                    If sl.Etat = 3 AndAlso CercleDansZoneLogo(numeroZone, p, sl) Then
                        sl.Etat = 0
                        sl.CercleCouleurInconnue = False
                    End If
                Next
            End If
            zones.Add(r)
        Next
        Return zones
    End Function

    ''' <summary>Numéro de la zone décrite par une ligne du rapport
    ''' DetailDepart (« zone N : ... »), ou -1 pour une ligne qui ne décrit
    ''' pas une zone (vide, résumé ou conseil).</summary>
    Private Shared Function ZoneDepuisDetailDepart(ByVal ligne As String) As Integer
        If String.IsNullOrEmpty(ligne) OrElse Not ligne.StartsWith("zone ", StringComparison.Ordinal) Then Return -1
        ' The zone number runs from index 5 to the next space. Example: "zone 13 : manque 1" gives
        ' Substring(5, 2) = "13".
        Dim fin = ligne.IndexOf(" ", 5, StringComparison.Ordinal)
        If fin < 0 Then Return -1
        Dim num As Integer
        ' A non-numeric value or a number outside 1 to 24 makes the line count as a non-zone line.
        If Not Integer.TryParse(ligne.Substring(5, fin - 5), num) OrElse num < 1 OrElse num > 24 Then Return -1
        Return num
    End Function

    ''' <summary>Note sur un point (1..24, numéro en convention Femto) une erreur
    ''' de départ : <paramref name="nature"/> est une combinaison binaire de
    ''' 1 (manque) et 2 (laissé bloqué).</summary>
    Private Sub NoterPointErreurDepart(ByVal point As Integer, ByVal nature As Integer)
        If point < 1 OrElse point > 24 Then Return
        Dim etait As Integer = 0
        _pointsErreurDepart.TryGetValue(point, etait)
        ' Natures accumulate by OR, so a point reported both missing and blocked holds 3. No bit
        ' is ever cleared here.
        _pointsErreurDepart(point) = etait Or nature
    End Sub

    ''' <summary>
    ''' Note sur les points (1..24, numéros en convention Femto) de
    ''' <paramref name="details"/> (lignes DetailDepart du rapport) les
    ''' erreurs de position de départ (pions manquants ou en trop), ainsi
    ''' que les points dont les couleurs de départ et d'arrivée sont
    ''' inversées.
    ''' <paramref name="orientationNormale"/> = True lorsque la zone est
    ''' numérotée par le contrôle (25 - Femto), False lorsqu'elle
    ''' porte son numéro Femto.
    ''' </summary>
    Private Sub NoterPointsErreurDepart(ByVal details As IEnumerable(Of String),
                                        ByVal orientationNormale As Boolean)
        If details Is Nothing Then Return
        For Each ligne As String In details
            Dim zoneControle = ZoneDepuisDetailDepart(ligne)
            If zoneControle < 1 Then Continue For
            ' Under normal orientation the control numbering is mirrored. Example: control zone 6
            ' is Femto point 19.
            Dim zoneFemto As Integer = If(orientationNormale, 25 - zoneControle, zoneControle)
            ' Jeton manquant et/ou jeton laissé bloqué, selon la forme de la ligne.
            Dim nature As Integer = 0
            If ligne.Contains(", manque ") Then nature = nature Or 1
            If ligne.Contains(", en trop ") Then nature = nature Or 2
            ' Laissé bloqué sans autre précision.
            If nature = 0 Then nature = 2
            NoterPointErreurDepart(zoneFemto, nature)
            ' Les lignes « sans couleur » ne sont pas examinées pour une
            ' inversion de couleurs.
            If ligne.Contains("sans couleur") Then Continue For
            Dim m As Match = _regexInversionDepart.Match(ligne)
            If Not m.Success Then Continue For
            Dim reelDepart = Integer.Parse(m.Groups(1).Value)
            Dim cibleDepart = Integer.Parse(m.Groups(2).Value)
            Dim reelArrivee = Integer.Parse(m.Groups(3).Value)
            Dim cibleArrivee = Integer.Parse(m.Groups(4).Value)
            ' Vraie inversion : chacune des deux valeurs se trouve à la place
            ' de l'autre.
            If reelDepart <> cibleDepart AndAlso reelArrivee = cibleDepart AndAlso cibleArrivee = reelDepart Then
                _pointsCouleursInverseesDepart.Add(zoneFemto)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Écrit une liste de points de flèches de départ, dans l'ordre
    ''' décroissant, séparés par des virgules avec l'article final « et ».
    ''' </summary>
    Private Function ListeFlechesDepart(ByVal points As IEnumerable(Of Integer)) As String
        ' Example: points {6, 13, 8} give "13, 8" followed by "et 6", with the translated
        ' conjunction.
        Dim nums = (From pt In points Order By pt Descending Select texte = pt.ToString()).ToList()
        If nums.Count = 0 Then Return ""
        If nums.Count = 1 Then Return nums(0)
        Return String.Join(", ", nums.Take(nums.Count - 1)) & " " & Tr("frmMatch.depart.Et", "et") & " " & nums(nums.Count - 1)
    End Function

    ''' <summary>
    ''' Ignore, en début de partie, les pions récupérés en seconde passe
    ''' sans cercle « couleur inconnue » : ils sont remis à vide et ignorés
    ''' du contrôle de la position de départ.
    ''' </summary>
    Private Shared Sub IgnorerRecuperationsSansCercleDepart(ByVal zones As List(Of CheckerDetector.ZoneDetectionResult))
        If zones Is Nothing Then Return
        For Each z In zones
            For p As Integer = 0 To z.Slots.Count - 1
                Dim sl As CheckerDetector.SlotDetectionResult = z.Slots(p)
                ' Only player-coloured slots recovered in the second pass without an
                ' unknown-colour circle are emptied. Their recovery flags and circle are dropped
                ' with them.
                If sl.RecupereeSecondePasse AndAlso Not sl.CercleCouleurInconnue AndAlso
                   (sl.Etat = 1 OrElse sl.Etat = 2) Then
                    sl.Etat = 0
                    sl.RecupereeSecondePasse = False
                    sl.RecupereeParContinuite = False
                    sl.Cercle = Nothing
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Indique si la position globale du cercle du slot (numeroZone, slotIndex)
    ''' est incluse dans l'une des deux zones logo de la calibration.
    ''' </summary>
    Private Function CercleDansZoneLogo(ByVal numeroZone As Integer, ByVal slotIndex As Integer,
                                        ByVal sl As CheckerDetector.SlotDetectionResult) As Boolean
        If _warpCalibration Is Nothing OrElse sl Is Nothing Then Return False
        Dim rect = GetDetectionZone(numeroZone)
        Dim xMin = Math.Min(Math.Min(rect.P1.X, rect.P2.X), Math.Min(rect.P3.X, rect.P4.X))
        Dim yMin = Math.Min(Math.Min(rect.P1.Y, rect.P2.Y), Math.Min(rect.P3.Y, rect.P4.Y))
        Dim yMax = Math.Max(Math.Max(rect.P1.Y, rect.P2.Y), Math.Max(rect.P3.Y, rect.P4.Y))
        Dim hd = _warpCalibration.HauteurSlotZone(numeroZone)
        ' Décalage vertical du slot dans la zone.
        Dim rangImage = If(numeroZone > 12, slotIndex * hd, yMax - yMin - (slotIndex + 1) * hd)
        ' The circle centre is local to the slot: x from the zone's left edge, y from the slot's
        ' top edge. Adding xMin, yMin and the slot offset gives image coordinates.
        Dim px As Single = CSng(xMin + sl.Cercle.Center.X)
        Dim py As Single = CSng(yMin + rangImage + sl.Cercle.Center.Y)
        For i As Integer = 0 To 1
            ' The calibration holds two logo areas, at indices 0 and 1.
            If _warpCalibration.ZoneLogo(i).Contains(px, py) Then Return True
        Next
        Return False
    End Function

End Class
