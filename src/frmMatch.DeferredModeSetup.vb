Partial Public Class frmMatch
    Inherits Form

#Region "Declarations"

    ' Les dés non réponses pour lesquels l'utilisateur a eu un doute répété. Un de ces dés SUFFIT à
    ' déclencher la recherche d'un deplacement (mouvement visuel ou face opposee).
    ' Les candidats retenus pour leur face opposee (placés en 2e dé par
    ' RetenirFaceOpposeeCommeSecondDe).
    Private _retenusParFacesOpposees As List(Of DiceCandidateEvaluation)
    ' Les analyses des "uns" caracterisés PAR LEUR POSITION : un 1 reapparait a
    ' l'identique a chaque frame, la position ne ment pas.
    ' Les analyses des "uns" douteux, partagees avec _unsMisEnDoute.

    ' =========================================================================
    '   SUIVI « DIFFÉRÉ » D'UN MATCH
    ' =========================================================================
    '
    ' Les coups du match sont enregistrés au fur et à mesure dans un différé
    ' (GestionnaireDiffere), resynchronisé en fin de manche.

    ' Compteurs de lectures "photo" consécutives conformes / acceptables :
    Private _conformesConsecutifs As Integer
    Private _acceptablesConsecutifs As Integer
    ' Gestionnaire du différe en cours pour le match en cours (Nothing hors match).
    Private _differe As GestionnaireDiffere
    ' Icône du différe dans la colonne de lvMoves.
    Private _iconeDiffere As IconeDiffereLstMoves
    ' Session de lecture directe en différe (Nothing si aucune).
    Private _instantaneDiffere As InstantaneDiffere
    ' Notation du dernier ligne de notations
    Private _notationAvantDecrochage As InstantaneNotation
    ' La position candidate, ancrée sur la première lecture conforme d'une suite de
    ' bonnes lectures.
    Private _ancreCandidate As EtatJeu
    ' _maisonPhotoPrecedenteClair / _maisonPhotoPrecedenteFoncee les dernieres dames vues
    Private _maisonPhotoPrecedenteClair As Boolean
    Private _maisonPhotoPrecedenteFoncee As Boolean
    ' Memoires de mouvement du differe (les detections associees a un coup enregistre),
    ' et nombre de coups en erreur de memorisation accumules.
    '   - _detectionsCoupsDifferes : detections indexees par la description du coup enregistré.
    Private ReadOnly _detectionsCoupsDifferes As Dictionary(Of String, (Darks As Integer(), Brights As Integer(), NoirsBarre As Integer(), ClairsBarre As Integer()))
    Private _erreursMemorisationDiffere As Integer
    Private _dernierWarpDiffere As String
    ' Faisceau de re-verification : les noeuds de positions rejoues, et la cle de
    ' l'etat differe pour lequel il a été vérifié.
    Private _faisceau As List(Of NoeudFaisceau)
    Private _faisceauCalcule As List(Of NoeudFaisceau)
    Private _cleDepartFaisceauAucun As String
    Private _cleFaisceauCalcule As String
    ' Derniere erreur de memorisation du differe enregistrée, pour l'info-bulle de l'icone.
    Private _derniereErreurMemorisationDiffere As String
    ' Derniere detection pour la photo venue en différé : les dames claires et foncees
    ' du plateau et les dés.
    ' Private _detectionPhotoDiffere As (BlancsPhoto As Integer(), NoirsPhoto As Integer(), DesEnHaut As Integer())

    ' --- Barre ---
    Private Const FractionHautBarreUtile As Double = 0.26
    Private Const FractionBasBarreUtile As Double = 0.74
    Private _barreClairesLuePhoto As Integer
    Private _barreClairesEnDirect As Integer
    Private _derniereBarreWarp As String
    Private _derniereBarreLue As Integer
    Private _derniereBarreEcartees As Integer
    Private _derniereBarreTexte As String

    Private Const TailleIconeFemtoSousMenu As Integer = 32
    Private Const FractionReponseMinimaleDe As Double = 0.55
    Private Const EcartCouleurMaxSommetPile As Double = 25.0

    Private Sub RecupererDesEcartesCommeDame(selections As List(Of DiceCandidateEvaluation), ecartes As List(Of DiceDetectionResult), src As OpenCvSharp.Mat, slotHeight As Double)
        ' Restitue les pions d'une pile d'eclairage (paire a distance non negligeable,
        ' inferieure a la taille d'un dé) a partir des ecartes : centre a mi-chemin des
        ' candidats, a condition que ce centre se situe dans le champ du warp.
        If selections Is Nothing OrElse ecartes Is Nothing OrElse ecartes.Count = 0 _
           OrElse src Is Nothing OrElse src.Empty() Then Exit Sub

        ' Juste avant le repli sur les ecartes, recuperer s'il en est,
        ' le pion d'une pile d'eclairage.
        Dim estFiable As Func(Of DiceCandidateEvaluation, Boolean) = Function(s) s IsNot Nothing AndAlso s.Analysis IsNot Nothing AndAlso
            s.Analysis.IsValid AndAlso s.Analysis.IsReliable AndAlso s.Analysis.PipCount >= 1 AndAlso s.Analysis.PipCount <= 6
        Dim piecesFiables = selections.Where(estFiable)
        ' Nothing to recover once two dice pass estFiable: valid, reliable, 1 to 6 pips.
        If piecesFiables.Count() >= 2 Then Exit Sub

        ' The excluded markers themselves are evaluated too; pair midpoints are appended after
        ' them.
        Dim reperesEloignes = New List(Of DiceDetectionResult)(ecartes)
        Dim distanceMaxPile As Double = Enumerable.Max(New Double() {_warpCalibration.Dice1AverageWidth, _warpCalibration.Dice1AverageHeight,
                                                                      _warpCalibration.Dice2AverageWidth, _warpCalibration.Dice2AverageHeight})
        ' Without a calibrated die size the limit falls back to 0.6 slot height. For example, a 50
        ' px slot gives 30 px.
        If distanceMaxPile <= 0.0 Then distanceMaxPile = 0.6 * slotHeight
        Dim demiLargeurRepere As Integer = CInt(distanceMaxPile)
        Dim champReference As New OpenCvSharp.Rect(0, 0, src.Width, src.Height)

        For i = 0 To ecartes.Count - 1
            For j = i + 1 To ecartes.Count - 1

                Dim e1 = ecartes(i).Center
                Dim e2 = ecartes(j).Center
                Dim dx As Double = e2.X - e1.X
                Dim dy As Double = e2.Y - e1.Y
                Dim distancePaire As Double = Math.Sqrt(dx * dx + dy * dy)
                ' A pair is kept only if its spacing is at least 0.2 and under 1.0 times the
                ' limit. With a 30 px limit that is 6 px up to, but not including, 30 px.
                If distancePaire >= distanceMaxPile Then Continue For
                If distancePaire < 0.2 * distanceMaxPile Then Continue For
                Dim milieu = New OpenCvSharp.Point(CInt((e1.X + e2.X) / 2.0), CInt((e1.Y + e2.Y) / 2.0))

                ' Remplacer le repère par un rectangle dimensionné sur un dé,
                ' intersécté au warp.
                Dim zonePion As New OpenCvSharp.Rect(milieu.X - demiLargeurRepere \ 2, milieu.Y - demiLargeurRepere \ 2, demiLargeurRepere, demiLargeurRepere)
                Dim rectInter As OpenCvSharp.Rect = zonePion.Intersect(champReference)
                ' A square lying entirely outside the image leaves an empty intersection and is
                ' dropped.
                If rectInter.Width <= 0 OrElse rectInter.Height <= 0 Then Continue For

                reperesEloignes.Add(New DiceDetectionResult() With {
                .Bounds = rectInter,
                .Center = milieu,
                .Area = Math.Max(ecartes(i).Area, ecartes(j).Area),
                .Width = rectInter.Width,
                .Height = rectInter.Height
            })
            Next j
        Next i

        Dim candidatsEvalues As List(Of DiceCandidateEvaluation) = EvaluerCandidatsDes(src, reperesEloignes)
        For x = 0 To candidatsEvalues.Count - 1
            Dim candidatEvalue = candidatsEvalues(x)
            ' Recovered candidates get GeographicRank 41 and up, in the order EvaluerCandidatsDes
            ' returns them.
            candidatEvalue.GeographicRank = 41 + x
        Next

        ' Un candidat ne supplante un dé que s'il reussit presque aussi bien que la
        ' valeur maximale des dés fiables deja sur le plateau.
        ' Plancher en valeur absolue quand il n'y a aucun dé fiable.
        Dim reponseMaxFiables As Double = selections.Where(estFiable).Select(Function(s) s.Analysis.MaxResponse).DefaultIfEmpty(0).Max()
        ' For example, a best reliable response of 0.8 gives a floor of 0.56. With no reliable die
        ' the floor is 0.3.
        Dim seuilFaussementUns As Double = If(reponseMaxFiables > 0, 0.7 * reponseMaxFiables, 0.3)

        ' Restitutions de piles : les plus fiables d'abord.
        For Each candidat As DiceCandidateEvaluation In candidatsEvalues.Where(Function(c) c.Analysis IsNot Nothing AndAlso c.Analysis.PipCount = 1 AndAlso
                           c.Analysis.MaxResponse > seuilFaussementUns).OrderByDescending(Function(c) c.Analysis.MaxResponse).ToList()

            ' boucle sur les dés redevenus vraiment lues.
            If selections.Where(estFiable).Count() >= 2 Then Exit Sub

            ' A stack candidate is used only when no reliable die lies in an unchanged zone. If
            ' one does, the candidate is skipped.
            Dim piece = selections.Where(estFiable).FirstOrDefault(Function(s) CandidatEnZoneInchangee(s))
            If piece Is Nothing Then
                Dim pionInchange = selections.FirstOrDefault(AddressOf CandidatEnZoneInchangee)
                ' A 1 validated by its position is never replaced by a stack candidate.
                If pionInchange IsNot Nothing AndAlso pionInchange.Analysis IsNot Nothing AndAlso
                   pionInchange.Analysis.PipCount = 1 AndAlso _analysesUnsValidesParPosition.Contains(pionInchange.Analysis) Then
                    Continue For
                ElseIf pionInchange IsNot Nothing AndAlso pionInchange.Analysis IsNot Nothing AndAlso
                   pionInchange.Analysis.PipCount = 1 AndAlso (_analysesUnsDouteux.Contains(pionInchange.Analysis) OrElse _unsMisEnDoute.Contains(pionInchange)) AndAlso
                   candidat.Analysis.MaxResponse < 0.9 * pionInchange.Analysis.MaxResponse AndAlso Not RemplacantNetEnPleineSurfaceTrace(candidat, pionInchange) Then
                    Continue For
                End If

                ' Replacement keeps the slot's index in selections; with no die in an unchanged
                ' zone the candidate is appended instead.
                If pionInchange IsNot Nothing Then
                    Dim rangDeRestitution = selections.IndexOf(pionInchange)
                    selections(rangDeRestitution) = candidat
                Else
                    selections.Add(candidat)
                End If
            End If
        Next
    End Sub

    Private Function PlaceOccupeeAvantLeCoupPourRecuperation(point As OpenCvSharp.Point2d, slotHeight As Double) _
                         As (ColonneInterne As Integer, DisqueEnColonne As Integer, Ecart As Double)
        ' Selon les dames attendues avant le coup, determine si le pion detecte au point
        ' donne a pu deja etre present sur le plateau avant le mouvement.
        ' -> ColonneInterne et rang (0 = premier) dans la pile de la place la plus proche,
        ' (0, 0, 0) si le point est hors de toute place occupee plausible.
        Dim damesAvant = _damesAttenduesPourDes
        If damesAvant Is Nothing OrElse _warpCalibration Is Nothing OrElse slotHeight <= 0 Then
            Return (0, 0, 0.0)
        End If
        Dim distanceMax As Double = 0.5 * slotHeight
        ' rechercher la place occupee la plus proche, a moins d'un demi slot.
        Dim meilleure As (ColonneInterne As Integer, RangSur As Integer, Ecart As Double) = (0, 0, Double.MaxValue)
        For colonneInterne = 1 To 24
            ' damesAvant is indexed by column 1 to 24 and colour 1 or 2. The larger of the two
            ' counts is used, capped at 5 stack places.
            Dim nbr = Math.Min(5, Math.Max(damesAvant(colonneInterne, 1), damesAvant(colonneInterne, 2)))
            If nbr <= 0 Then Continue For
            Dim zone = GetDetectionZone(colonneInterne)
            Dim gauche = Math.Min(Math.Min(zone.P1.X, zone.P2.X), Math.Min(zone.P3.X, zone.P4.X))
            Dim droite = Math.Max(Math.Max(zone.P1.X, zone.P2.X), Math.Max(zone.P3.X, zone.P4.X))
            Dim haut = Math.Min(Math.Min(zone.P1.Y, zone.P2.Y), Math.Min(zone.P3.Y, zone.P4.Y))
            Dim bas = Math.Max(Math.Max(zone.P1.Y, zone.P2.Y), Math.Max(zone.P3.Y, zone.P4.Y))
            Dim centreX As Double = (gauche + droite) / 2.0
            Dim intervalleRecto As Double = _warpCalibration.HauteurSlotZone(colonneInterne)
            For rangSur = 0 To nbr - 1
                ' la pile cote haut croit vers le bas de la zone détectée, celle cote bas
                ' vers le haut.
                Dim y As Double = If(colonneInterne > 12, haut + (rangSur + 0.5) * intervalleRecto, bas - (rangSur + 0.5) * intervalleRecto)
                Dim dx As Double = point.X - centreX
                Dim dy As Double = point.Y - y
                Dim ecart As Double = Math.Sqrt(dx * dx + dy * dy)
                ' A place must be within half a slot height. On equal distance the earlier column
                ' or place is kept.
                If ecart < distanceMax AndAlso ecart < meilleure.Ecart Then meilleure = (colonneInterne, rangSur, ecart)
            Next
        Next
        ' Columns run from 1, so column 0 means no place was close enough.
        If meilleure.ColonneInterne = 0 Then Return (0, 0, 0.0)
        Return meilleure
    End Function

    ' Vrai si deux dés lus en clair montrent des faces opposees (total de 7), assez
    ' eloignes l'un de l'autre et sans point commun.
    Private Function FacesOpposeesDeuxDes(analyseA As DicePipAnalysis, analyseB As DicePipAnalysis, ByRef distance As Double) As Boolean
        ' distance stays NaN when the check stops before the centres are compared.
        distance = Double.NaN
        If analyseA Is Nothing OrElse analyseB Is Nothing Then Return False
        If Not analyseA.IsValid OrElse Not analyseA.IsReliable OrElse Not analyseB.IsValid OrElse Not analyseB.IsReliable Then Return False
        ' Only 2 to 5 pips are accepted, so with a total of 7 the only pairs are 2 and 5, or 3 and
        ' 4.
        If analyseA.PipCount < 2 OrElse analyseA.PipCount > 5 OrElse analyseB.PipCount < 2 OrElse analyseB.PipCount > 5 Then Return False
        If analyseA.PipCount + analyseB.PipCount <> 7 Then Return False
        If Not analyseA.BrightPips OrElse Not analyseB.BrightPips Then Return False

        Dim dx As Double = CDbl(analyseA.Center.X) - CDbl(analyseB.Center.X)
        Dim dy As Double = CDbl(analyseA.Center.Y) - CDbl(analyseB.Center.Y)
        distance = Math.Sqrt(dx * dx + dy * dy)

        Dim tailleDe As Double = 0.0
        If _warpCalibration IsNot Nothing Then
            tailleDe = Enumerable.Max(New Double() {_warpCalibration.Dice1AverageWidth, _warpCalibration.Dice1AverageHeight,
                                                    _warpCalibration.Dice2AverageWidth, _warpCalibration.Dice2AverageHeight})
            ' Without a calibrated die size the die size falls back to 0.6 slot height.
            If tailleDe <= 0.0 Then tailleDe = 0.6 * _warpCalibration.SlotHeight
        End If
        If tailleDe <= 0.0 Then Return False
        ' Centres closer than 0.4 die size are taken as the same die.
        If distance < 0.4 * tailleDe Then Return False
        If analyseA.Points Is Nothing OrElse analyseB.Points Is Nothing Then Return False

        ' Aucun point ne doit etre partage entre les deux dés.
        Dim seuilCarre As Double = 25.0
        For Each pointA In analyseA.Points
            For Each pointB In analyseB.Points
                Dim ex As Double = CDbl(pointA.X) - CDbl(pointB.X)
                Dim ey As Double = CDbl(pointA.Y) - CDbl(pointB.Y)
                If ex * ex + ey * ey < seuilCarre Then Return False
            Next
        Next
        Return True
    End Function

    Private Sub RetenirFaceOpposeeCommeSecondDe(selections As List(Of DiceCandidateEvaluation), candidats As IReadOnlyList(Of DiceCandidateEvaluation))
        ' Pour chaque dé lu, cherche ailleurs dans le warp un candidat qui montre la face
        ' opposee (total exactement égal à 7, points lus en clair, aucun point partagé
        ' avec le dé lu). Le meilleur de ces candidats est retenu comme second dé, a moins
        ' qu'un second dé fiable et assez marqué ne soit deja la.

        If selections Is Nothing OrElse candidats Is Nothing OrElse selections.Count = 0 OrElse selections.Count > 2 Then Return

        Dim distance As Double
        For i = 0 To selections.Count - 1

            Dim deLu = selections(i)
            If deLu Is Nothing OrElse deLu.Analysis Is Nothing Then Continue For

            Dim numerosGeographiquesDes = New HashSet(Of Integer)(selections.Where(Function(s) s IsNot Nothing).Select(Function(s) s.GeographicRank))

            Dim valeurFaiblePourFaceOpposee As DiceCandidateEvaluation = Nothing
            For Each candidat In candidats
                If candidat Is Nothing OrElse candidat.Analysis Is Nothing Then Continue For
                If selections.Contains(candidat) OrElse numerosGeographiquesDes.Contains(candidat.GeographicRank) OrElse Not FacesOpposeesDeuxDes(deLu.Analysis, candidat.Analysis, distance) Then
                    Continue For
                End If
                ' Un candidat installe dans une zone inchangee cède devant un dé lu qui
                ' ne l'est pas.
                If CandidatEnZoneInchangee(candidat) AndAlso Not CandidatEnZoneInchangee(deLu) Then Continue For
                ' The highest MaxResponse wins; on a tie the first candidate found is kept.
                If valeurFaiblePourFaceOpposee Is Nothing OrElse candidat.Analysis.MaxResponse > valeurFaiblePourFaceOpposee.Analysis.MaxResponse Then
                    valeurFaiblePourFaceOpposee = candidat
                End If
            Next

            If valeurFaiblePourFaceOpposee IsNot Nothing Then
                ' With two dice the other one is at 1 - i. With a single die, -1 means the
                ' candidate is appended.
                Dim rangEnSecond = If(selections.Count = 2, 1 - i, -1)
                ' Si un second dé fiable et assez marqué était déjà là, il n'y a pas lieu
                ' d'inferer un nouveau dé par face opposée.
                Dim zSecond As DiceCandidateEvaluation = If(rangEnSecond >= 0, selections(rangEnSecond), Nothing)
                If zSecond IsNot Nothing Then
                    Dim reponseMaximale As Double = Math.
                        Max(deLu.Analysis.MaxResponse, valeurFaiblePourFaceOpposee.Analysis.MaxResponse)
                    ' An existing second die is kept when it is valid and reliable, has 1 to 6
                    ' pips, and reaches 0.55 of the stronger response. For example, a peak of 0.8
                    ' needs 0.44.
                    If Not (zSecond.Analysis Is Nothing OrElse Not zSecond.Analysis.IsValid OrElse
                       Not zSecond.Analysis.IsReliable OrElse zSecond.Analysis.PipCount < 1 OrElse zSecond.Analysis.PipCount > 6 OrElse
                       zSecond.Analysis.MaxResponse < FractionReponseMinimaleDe * reponseMaximale) Then Continue For
                    selections(rangEnSecond) = valeurFaiblePourFaceOpposee
                Else
                    selections.Add(valeurFaiblePourFaceOpposee)
                End If

                ' Marquer le candidat retenu par sa face opposee.
                _retenusParFacesOpposees.Add(valeurFaiblePourFaceOpposee)
                ' The first die that yields a candidate ends the call, so at most one die is added
                ' or replaced.
                Exit Sub ' Un ajout au plus.
            End If
        Next
    End Sub


#End Region

#Region "Diffère"

    ''' <summary>
    ''' Nettoie les différés orphelins et parcourt les matchs interrompus, puis crée
    ''' l'icône du différé dans lvMoves.
    ''' </summary>
    Private Sub InitialiserDiffere()
        Try
            GestionnaireDiffere.NettoyerOrphelins()
            For Each differe In GestionnaireDiffere.ChercherMatchsInterrompus()
            Next
        Catch ex As Exception
        End Try
        ' The icon reads _differe through a lambda on every use, so it follows each later
        ' reassignment made by DemarrerDiffereMatch without being rebuilt.
        _iconeDiffere = New IconeDiffereLstMoves(lvMoves, Function() _differe, 2, 3)
    End Sub

    ''' <summary>
    ''' Met à jour l'affichage du différé : icônes des coups dans lvMoves, et photo d'un coup
    ''' différé retirée du plateau hors consultation.
    ''' </summary>
    Private Sub RafraichirAffichageDiffere()
        If _iconeDiffere IsNot Nothing Then _iconeDiffere.Rafraichir()
        If Not _inspecting Then MasquerPhotoSurPlateau()
    End Sub

    ''' <summary>
    ''' Retire du plateau la photo d'un coup différé ; le panneau libère son image.
    ''' </summary>
    Private Sub MasquerPhotoSurPlateau()
        boardPanel.PhotoPlateau = Nothing
    End Sub

    ''' <summary>
    ''' Clic sur la cellule d'un coup différé encore « ???? » : sa photo est montrée sur le
    ''' plateau, chaque moitié du warp sur sa moitié du plateau (cadres de zones du profil), en
    ''' mode consultation. Vrai si le clic est ainsi traité ; sinon la photo est retirée.
    ''' </summary>
    Private Function InspecterPhotoDiffere(itemIndex As Integer, isWhiteColumn As Boolean) As Boolean
        Dim image As Bitmap = Nothing
        Dim coup As CoupDiffere = Nothing
        If _differe IsNot Nothing AndAlso _differe.EstCoupDiffere(itemIndex, isWhiteColumn) Then
            coup = _differe.CoupParCellule(itemIndex, isWhiteColumn)
            If coup.Etat = EtatDiffere.ARetraiter Then image = _differe.ChargerPhoto(coup.FichierPhoto)
        End If
        ' A move read live, reprocessed, or without a photo is looked at through its XGID.
        If image Is Nothing Then
            MasquerPhotoSurPlateau()
            Return False
        End If
        If Not _inspecting Then EntrerModeInspection()
        ' Frames 0 and 1 are the warp's left half, 2 and 3 its right half.
        Dim moitie = Function(a As Integer, b As Integer) Rectangle.Round(RectangleF.Union(_warpCalibration.CadreZone(a), _warpCalibration.CadreZone(b)))
        boardPanel.PhotoPlateau = New PhotoPlateauLive With {.Image = image, .SourceGauche = moitie(0, 1), .SourceDroite = moitie(2, 3)}
        _inspectedItemIndex = itemIndex
        _inspectedIsWhiteColumn = isWhiteColumn
        RefreshStatus(Traduction.Tr("frmMatch.etat.PhotoCoupDiffere", "Photo du coup différé de {0} (ligne {1}) — cliquez à nouveau sur cette ligne pour revenir à la position actuelle.",
            NomJoueurCouleur(JoueurDepuisCouleurInterne(coup.JoueurAuTrait)), (itemIndex + 1).ToString()))
        Return True
    End Function


    ''' <summary>
    ''' Ouvre le différe pour un nouveau match. Les mémoires de mouvement (les
    ''' detections juste avant un coup) et les erreurs de memorisation sont remises a zero.
    ''' </summary>
    Private Sub DemarrerDiffereMatch()
        ' Per-match state is cleared before the new GestionnaireDiffere is created, so the new
        ' record starts with no detections or errors.
        ReinitialiserRecalagesMatch()
        _instantaneDiffere = Nothing
        _notationAvantDecrochage = Nothing
        _detectionsCoupsDifferes.Clear()
        _erreursMemorisationDiffere = 0
        _derniereErreurMemorisationDiffere = ""
        OublierIndicesPhoto()
        MasquerPhotoSurPlateau()
        ' The match id is the save file name without extension, or "" when no file is set.
        Dim idMatch As String = If(String.IsNullOrEmpty(_saveFileName), "", System.IO.Path.GetFileNameWithoutExtension(_saveFileName))
        _differe = GestionnaireDiffere.CreerPourMatch(GestionnaireDiffere.NouvelIdMatch(), idMatch)

        If _iconeDiffere IsNot Nothing Then _iconeDiffere.Rafraichir()
    End Sub

    ''' <summary>
    ''' Ferme l'état differe en fin de manche : les indices photo sont oubliés et le
    ''' différé en cours est resynchronisé.
    ''' </summary>
    Private Sub FermerDiffereFinDeManche()
        _notationAvantDecrochage = Nothing
        ' Photo clues are forgotten even when no deferred record is in progress.
        OublierIndicesPhoto()
        If DiffereEnCours() Then
            Try
                ' A failing resynchronisation is ignored so the display is still refreshed.
                _differe.Resynchroniser("", Nothing)
            Catch ex As Exception
            End Try
            RafraichirAffichageDiffere()
        End If
    End Sub

    ''' <summary>
    ''' Valeur de la fin de manche, déduite de la derniere photo differe : simple,
    ''' gammon ou backgammon. Si la photo ne permet pas de savoir si le perdant a
    ''' sorti des dames, la question est posée. -> False si aucune photo differe.
    ''' </summary>
    Private Function ValeurFinDeMancheDepuisPhoto(gagnant As BackgammonTypes.PlayerColor, ByRef valeur As (Integer, String)) As Boolean
        ' OublierIndicesPhoto resets the photo detection to Nothing, so after it this returns
        ' False until a new photo is recorded.
        If Not DiffereEnCours() OrElse _detectionPhotoDiffere.Clair Is Nothing OrElse _detectionPhotoDiffere.Fonce Is Nothing Then Return False

        Dim perdant As BackgammonTypes.PlayerColor = If(gagnant = BackgammonTypes.PlayerColor.White, BackgammonTypes.PlayerColor.Black, BackgammonTypes.PlayerColor.White)

        Dim couleurElue = CouleurInterne(gagnant)
        ' Clair holds the loser's checkers when the loser's internal colour is 1, otherwise
        ' Fonce.
        Dim camps = If(CouleurInterne(perdant) = 1, _detectionPhotoDiffere.Clair, _detectionPhotoDiffere.Fonce)
        Dim nombreDames = 0
        Dim aSorti = False
        Dim aDesMaisonElue = False
        For colonneInterne = 1 To 24
            ' Negative counts are clamped to zero before summing.
            Dim nombre = Math.Max(0, camps(colonneInterne))
            nombreDames += nombre
            ' The loser's counts are read only on columns 1 to 24. With 15 or more on the board no
            ' question is asked. If no column holds 4 or more, the game counts as single without
            ' asking. Otherwise the user is asked.
            If nombre >= 4 Then aSorti = True
            If nombre > 0 AndAlso EstDansMaison(colonneInterne, couleurElue) Then aDesMaisonElue = True
        Next
        Dim jouer As Boolean
        If nombreDames >= 15 Then
            ' Toutes les dames du perdant sont encore sur le plateau.
            jouer = False
        ElseIf Not aSorti Then
            jouer = True
        Else
            ' The dialog is modal. Yes means the loser has borne off, which gives a single. No
            ' falls through to gammon or backgammon.
            jouer = MessageBox.Show(Traduction.Tr("frmMatch.differe.QuestionSortiesPerdant", "La partie est en différé : Femto ne peut pas savoir, d'après la photo, si {0} a déjà sorti des dames.{1}{1}{0} a-t-il sorti au moins une dame ?", NomJoueurAffiche(perdant), ControlChars.NewLine), Traduction.Tr("frmMatch.differe.TitreValeurManche", "Valeur de la manche"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
        End If
        If jouer Then
            ' The first item is the game value: 1 single, 2 gammon, 3 backgammon.
            valeur = (1, "simple")
        ElseIf aDesMaisonElue Then
            valeur = (3, "backgammon")
        Else
            valeur = (2, "gammon")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Lit les claires sur la barre du warp en direct. La lecture est bornée par ce que
    ''' la partie permet : les claires tenues sur la barre, plus les frappes possibles
    ''' quand les foncées jouent.
    ''' </summary>
    Private Sub PreparerBarreEnDirect(warpFileName As String, Optional couleurJoueur As Integer = 0, Optional referenceEtat As Dictionary(Of Integer, (Integer, Integer)) = Nothing, Optional barreClairesTenue As Integer = -1, Optional lignes As List(Of String) = Nothing)
        _barreClairesEnDirect = LireClairesBarre(warpFileName)
        ' Une lecture qui depasse ce que la partie permet est un reflet sur la barre :
        ' elle est ramenée au maximum possible.
        If _barreClairesEnDirect >= 0 AndAlso barreClairesTenue >= 0 AndAlso
            (couleurJoueur = 1 OrElse couleurJoueur = 2) Then
            ' The ceiling is the held count. When couleurJoueur is 2, each point in referenceEtat
            ' whose Item1 is 1 adds one possible hit, capped at 4. Without a reference state, 4 is
            ' assumed. For example, 1 held plus 3 such points gives a ceiling of 4.
            Dim plusieursPariemaximum = barreClairesTenue
            If couleurJoueur = 2 Then
                Dim capturesPossibles As Integer = 0
                If referenceEtat Is Nothing Then
                    capturesPossibles = 4
                Else
                    For Each infos In referenceEtat.Values
                        If infos.Item1 = 1 Then capturesPossibles += 1
                    Next
                End If
                plusieursPariemaximum += Math.Min(4, capturesPossibles)
            End If
            If _barreClairesEnDirect > plusieursPariemaximum Then
                Dim reflet As String = $"BARRE BORNÉE PAR LA PARTIE : {_barreClairesEnDirect} claire(s) lue(s) sur la barre, {plusieursPariemaximum} possible(s) au plus " &
                $"({barreClairesTenue} tenue(s){If(couleurJoueur = 2, ", plus les frappes possibles", ", les claires jouent : la barre ne peut pas monter")}) — " &
                    $"lecture ramenée à {plusieursPariemaximum} (reflets sur la barre)."
                If lignes IsNot Nothing Then lignes.Add(reflet)
                ' The reading is only ever lowered to the ceiling, never raised.
                _barreClairesEnDirect = plusieursPariemaximum
            End If
        End If
    End Sub

    ''' <summary>
    ''' Retire la lecture directe de la barre.
    ''' </summary>
    Private Sub OublierBarreEnDirect()
        ' -1 is the same value a failed read returns, meaning no reading.
        _barreClairesEnDirect = -1
    End Sub

    ''' <summary>
    ''' Nombre de claires lues sur la barre du warp, entre les charnières haut et bas ;
    ''' celles situées sur une charnière sont écartées (<paramref name="ecartees"/>).
    ''' -1 si la lecture est impossible.
    ''' </summary>
    Private Function LireClairesBarre(warpFileName As String,
                                     Optional ByRef ecartees As Integer = 0, Optional ByRef texte As String = "") As Integer
        ' The ByRef outputs are reset first, so early exits never leave earlier values in them.
        ecartees = 0
        texte = ""
        If String.IsNullOrEmpty(warpFileName) OrElse _warpCalibration Is Nothing Then Return -1
        ' The bar reading is cached by warp file name, compared without case. The same name
        ' returns the stored count, excluded count and text even if the file has changed. Failed
        ' reads (-1) are never stored, so they are retried on the next call.
        If String.Equals(warpFileName, _derniereBarreWarp, StringComparison.OrdinalIgnoreCase) Then
            ecartees = _derniereBarreEcartees
            texte = _derniereBarreTexte
            Return _derniereBarreLue
        End If
        Try
            Using warp = LireWarp(warpFileName)
                If warp Is Nothing OrElse warp.Empty() Then Return -1
                Dim detection = CheckerDetector.DetecterDamesBarre(_warpCalibration, warp, warp)
                ' Only filled circles whose centres lie between 26% and 74% of the warp height
                ' count, both ends included. With 800 rows that is 208 to 592 px. Circles outside
                ' that band are counted in ecartees and tagged in the text.
                Dim yHaut As Double = FractionHautBarreUtile * warp.Rows
                Dim yBas As Double = FractionBasBarreUtile * warp.Rows
                Dim emplacements = 0
                Dim zones As New List(Of String)
                For Each c In detection.Cercles
                    If c.Etat <> CarreauEtat.DameClair Then Continue For
                    Dim horsCharnière = c.Cercle.Center.Y >= yHaut AndAlso c.Cercle.Center.Y <= yBas
                    If Not horsCharnière Then
                        ecartees += 1
                        zones.Add($"({CInt(c.Cercle.Center.X)};{CInt(c.Cercle.Center.Y)} r{CInt(c.Cercle.Radius)} charnière)")
                        Continue For
                    End If
                    emplacements += 1
                    zones.Add($"({CInt(c.Cercle.Center.X)};{CInt(c.Cercle.Center.Y)} r{CInt(c.Cercle.Radius)})")
                Next
                texte = String.Join(" ", zones)
                _derniereBarreWarp = warpFileName
                _derniereBarreLue = emplacements
                _derniereBarreEcartees = ecartees
                _derniereBarreTexte = texte
                Return emplacements
            End Using
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Lit les claires sur la barre du warp de la photo.
    ''' </summary>
    Private Sub PreparerBarrePhoto(warpFileName As String)
        _barreClairesLuePhoto = LireClairesBarre(warpFileName)
    End Sub

    ''' <summary>
    ''' Retire la lecture de la barre pour la photo en cours.
    ''' </summary>
    Private Sub OublierBarrePhoto()
        _barreClairesLuePhoto = -1
    End Sub

    ''' <summary>
    ''' Ajoute aux lignes de trace la lecture de la barre du warp, comparée à la barre
    ''' tenue par la partie.
    ''' </summary>
    Private Sub TracerBarre(warpFileName As String, etat As EtatJeu, lignes As List(Of String))
        If lignes Is Nothing OrElse String.IsNullOrEmpty(warpFileName) OrElse _warpCalibration Is Nothing Then Exit Sub
        Try
            Using warp = LireWarp(warpFileName)
                If warp Is Nothing OrElse warp.Empty() Then Exit Sub
                Dim detection = CheckerDetector.DetecterDamesBarre(_warpCalibration, warp, warp)
                Dim ecartees = 0
                Dim texte As String = ""
                ' The count goes through LireClairesBarre, so it uses the same cache as the live
                ' and photo readings.
                Dim lue = LireClairesBarre(warpFileName, ecartees, texte)
                If lue < 0 Then Exit Sub
                Dim ligne As String = $"BARRE (claires entre les charnières) : claires lues {lue}" &
                    If(ecartees > 0, $" ({ecartees} sur les charnières, ignorée(s))", "") &
                        If(texte <> "", " [" & texte & "]", "")
                If etat IsNot Nothing Then
                    ligne &= $" ; tenue par la partie : {etat.BarreClair}" & If(lue = etat.BarreClair, " — d'accord", " — DÉSACCORD")
                End If
                lignes.Add(ligne)
            End Using
        Catch ex As Exception
            ' A read failure is written to the trace instead of being raised.
            lignes.Add("BARRE : lecture impossible (" & ex.Message & ").")
        End Try
    End Sub

    ''' <summary>
    ''' Oublie les indices tirés des photos précédentes : compteurs de lectures,
    ''' détection différée, ancre candidate, faisceau et maisons vues.
    ''' </summary>
    Private Sub OublierIndicesPhoto()
        _conformesConsecutifs = 0
        _acceptablesConsecutifs = 0
        _detectionPhotoDiffere = Nothing
        _ancreCandidate = Nothing
        _faisceau = Nothing
        _faisceauCalcule = Nothing
        _cleFaisceauCalcule = ""
        _cleDepartFaisceauAucun = ""
        _maisonPhotoPrecedenteClair = False
        _maisonPhotoPrecedenteFoncee = False
    End Sub

    ''' <summary>
    ''' Indique si le guidage par la partie est permis.
    ''' </summary>
    Private Function GuidageParPartiePermis() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Marque la fin du match dans le différé et oublie les indices photo.
    ''' </summary>
    Private Sub TerminerDiffereFinMatch()
        If _differe Is Nothing Then Exit Sub
        Try
            _differe.MarquerFinMatch()
        Catch ex As Exception
        End Try
        _notationAvantDecrochage = Nothing
        OublierIndicesPhoto()
        RafraichirAffichageDiffere()
    End Sub

    ''' <summary>
    ''' Vrai si un différé est en cours.
    ''' </summary>
    Private Function DiffereEnCours() As Boolean
        Return _differe IsNot Nothing AndAlso _differe.EnDiffere
    End Function

    ''' <summary>
    ''' XGID de la position avant le coup du joueur, pour le différé ("" si le joueur
    ''' est inconnu ou si la capture échoue).
    ''' </summary>
    Private Function XgidAvantCoupPourDiffere(couleurJoueur As Integer) As String
        If couleurJoueur <> 1 AndAlso couleurJoueur <> 2 Then Return ""
        Try
            Return CaptureCurrentXGID(JoueurDepuisCouleurInterne(couleurJoueur))
        Catch
            ' Any capture failure gives "", the same as an unknown player.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Indique si un rattrapage peut être tenté.
    ''' </summary>
    Private Function PeutTenterRattrapage() As Boolean
        Dim candidat As Boolean = False
        Return candidat
    End Function

#End Region

End Class
