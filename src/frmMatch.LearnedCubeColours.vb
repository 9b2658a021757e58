' Recognises a cube offer from the board image and learns the colours the cube-detection code
' uses. PresentationParDesInchanges treats an offer as made when, in automatic mode, the two dice
' read in the latest capture still match, by value and position, the dice of the opponent's last
' recorded move. It then asks RaisonDoublerImpossible whether doubling is allowed, and either
' refuses the offer through SignalerPresentationInterdite or passes it to
' TraiterPresentationVideau. ApprendreCouleursPlateau uses CouleursDominantes (k-means) to keep
' board background colours that are unlike the checker and learned cube colours.
' GroupesTachesVideauAppris merges nearby blobs into cube candidates, and EffacerVideauAppris
' resets all learned state together.
Imports System.IO
Imports Femto.BackgammonTypes
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ' ── Arbitrage sur présentation du videau ──────────────


    ' ── Dés lus lors du dernier traitement de capture d'écran ───────────────────
    ' Valeur et position (valeur, x, y) de chaque dé
    ' ── Dés lus lors du dernier coup enregistré ─

    Private ReadOnly _fondsBandeVideauAppris As List(Of Color)

    Private _videauApprisExigeChiffres As Boolean
    ''' <summary>
    ''' A dominant colour must cover at least 3% of the sampled board pixels to be kept as a learned
    ''' board background.
    ''' </summary>
    Private Const PartMinCouleurPlateauVideauAppris As Double = 0.03
    ''' <summary>
    ''' Zero means nothing has been learned; VideauApprisDisponible requires it to be positive.
    ''' </summary>
    Private _surfaceVideauApprise As Double

    ''' <summary>
    ''' Returns True when the offer was handled, whether it was processed or refused. Returns False
    ''' when the dice do not show an offer, so other detection can go on.
    ''' </summary>
    Private Function PresentationParDesInchanges(joueur As PlayerColor) As Boolean
        If joueur <> PlayerColor.White AndAlso joueur <> PlayerColor.Black Then Return False
        If Not _modeAutomatique Then Return False

        Dim adversaire As PlayerColor = If(joueur = PlayerColor.White, PlayerColor.Black, PlayerColor.White)
        ' Only the player whose opponent recorded the last move can offer, because that player has
        ' not rolled yet.
        If _joueurDernierCoupEnregistre <> adversaire Then Return False

        Dim avant As List(Of (Integer, Double, Double)) = _desDernierCoupEnregistre
        Dim apres As List(Of (Integer, Double, Double)) = _desLusDerniereCapture
        If avant Is Nothing OrElse apres Is Nothing OrElse avant.Count <> 2 OrElse apres.Count <> 2 Then Return False
        ' A cube already found in the bar strip of the photo rules out this detection path.
        If _videauBandePhoto.Trouve Then Return False

        ' The tolerance is half the largest calibrated die side, or 0.3 × slot height when there
        ' is no die size. For example, 40 px dice allow at most 20 px of drift.
        Dim tailleDe As Double = (New Double() {_warpCalibration.Dice1AverageWidth, _warpCalibration.Dice1AverageHeight, _warpCalibration.Dice2AverageWidth, _warpCalibration.Dice2AverageHeight}).Max()
        If tailleDe <= 0 Then tailleDe = 0.6 * _warpCalibration.SlotHeight
        Dim ecartMax As Double = 0.5 * tailleDe

        ' Greedy matching: each current die must pair with a still-unused old die of the same
        ' value. Removing the matched die stops a 3-3 read from matching a 3-5 move twice.
        Dim restants As New List(Of (Integer, Double, Double))(avant)
        Dim details As New List(Of String)
        For Each de In apres
            Dim meilleur As Integer = -1
            Dim distanceMin As Double = Double.MaxValue
            For i As Integer = 0 To restants.Count - 1
                If restants(i).Item1 = de.Item1 Then
                    Dim distance As Double = Math.Sqrt((restants(i).Item2 - de.Item2) ^ 2 + (restants(i).Item3 - de.Item3) ^ 2)
                    If distance < distanceMin Then
                        distanceMin = distance
                        meilleur = i
                    End If
                End If
            Next
            If meilleur < 0 OrElse distanceMin > ecartMax Then Return False
            details.Add(String.Format("{0} à {1:F0} px", de.Item1, distanceMin))
            restants.RemoveAt(meilleur)
        Next

        ' An empty reason means the doubling is legal.
        Dim raison As String = RaisonDoublerImpossible(joueur)
        If raison <> "" Then
            Return SignalerPresentationInterdite(joueur, raison)
        End If

        ' Clears the refused-move state and any alert before the offer is processed.
        _coupRefusePourCouleur = 0
        _forcerMeilleurJeuProchaineAnalyse = False
        EffacerAlerteJeu()
        TraiterPresentationVideau(joueur)
        Return True
    End Function

    ''' <summary>
    ''' Returns False only for an empty reason. Otherwise it records the refused player and always
    ''' returns True, so the caller treats the offer as handled.
    ''' </summary>
    Private Function SignalerPresentationInterdite(joueur As PlayerColor, raison As String) As Boolean
        If String.IsNullOrEmpty(raison) Then Return False

        Dim proprietaire As PlayerColor = If(joueur = PlayerColor.White, PlayerColor.Black, PlayerColor.White)
        ' Only the cube-ownership reason is rewritten, into translated text that names the owner.
        ' Other reasons are shown as given.
        Dim texteRaison As String = If(raison = RaisonVideauChezAdversaire,
                                       Traduction.Tr("frmMatch.refusVideau.AppartientA", "le videau appartient à {0}, qui l'a pris", New Object() {NomJoueurCouleur(proprietaire)}),
                                       raison)
        _presentationRefuseePour = joueur
        AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.PresentationInterdite", "Videau présenté par {0} NON pris en compte : {1}. Coup non enregistré : remettez le videau à sa place, lancez les dés, jouez, puis {0} rappuie sur sa pendule.", New Object() {NomJoueurCouleur(joueur), texteRaison}), 0, True)
        Return True
    End Function

    ''' <summary>
    ''' Checks in this order: Crawford game, cube owned by the opponent, dead cube, then cube limit.
    ''' The first reason found is returned as text, and an empty string means allowed.
    ''' </summary>
    Private Function RaisonDoublerImpossible(doubleur As PlayerColor) As String
        If _isCrawfordGame Then Return "partie Crawford"

        ' A null owner counts as centred, and the comparison is done in lower case.
        Dim proprietaire As String = If(boardPanel.CubeOwner, "center").ToLower()
        If proprietaire <> "center" AndAlso proprietaire <> If(doubleur = PlayerColor.White, "white", "black") Then
            Return RaisonVideauChezAdversaire
        End If

        ' The cube value is treated as at least 1, even without a match.
        Dim valeurVideau As Integer = If(_match Is Nothing, 1, Math.Max(1, _match.CubeValue))
        If _matchLength > 0 AndAlso _match IsNot Nothing Then
            Dim score As Integer = If(doubleur = PlayerColor.White, _match.Score1, _match.Score2)
            ' In a 7-point match, a doubler on 5 with the cube on 2 gets 5 + 2 = 7 ≥ 7, so the
            ' cube is dead.
            If score + valeurVideau >= _matchLength Then
                Return String.Format("videau mort : {0} point(s) dans un match en {1}", score, _matchLength)
            End If
        End If

        Dim maximum As Integer = boardPanel.VideauMaximum
        If maximum <= 0 Then Return "jeu sans videau"
        ' With a maximum of 64, a cube on 32 may still go to 64, but a cube on 64 is refused
        ' because 128 > 64.
        If valeurVideau * 2 > maximum Then Return String.Format("maximum du videau ({0}) atteint", maximum)
        Return ""
    End Function

    Private Sub ApprendreCouleursPlateau(img As Mat)
        ' Cleared first, so any early return leaves no stale background colours.
        _fondsPlateauVideauAppris.Clear()
        If img Is Nothing OrElse img.Empty() OrElse _warpCalibration Is Nothing Then Return

        Dim cadreImage As New Rect(0, 0, img.Width, img.Height)
        Dim pixels As New List(Of Vec3b)
        ' Reads the four calibration zones, each clipped to the image, taking every 4th pixel in
        ' each direction.
        For zone As Integer = 0 To 3
            Dim cadre As RectangleF = _warpCalibration.CadreZone(zone)
            If cadre.Width <= 0 OrElse cadre.Height <= 0 Then Continue For
            Dim zoneImage As Rect = New Rect(CInt(cadre.Left), CInt(cadre.Top), CInt(cadre.Width), CInt(cadre.Height)).Intersect(cadreImage)
            For y As Integer = zoneImage.Top To zoneImage.Bottom - 1 Step 4
                For x As Integer = zoneImage.Left To zoneImage.Right - 1 Step 4
                    pixels.Add(img.At(Of Vec3b)(y, x))
                Next
            Next
        Next

        Dim couleurJoueur1 As Color = _warpCalibration.Checker.Player1Color
        Dim couleurJoueur2 As Color = _warpCalibration.Checker.Player2Color
        ' Six clusters are tried. A cluster is kept only if it is common enough, lies at least 40
        ' from both checker colours, and lies at least 20 from every learned cube colour.
        For Each dominante In CouleursDominantes(pixels, 6)
            Dim couleur As Color = dominante.Item1
            If dominante.Item2 < PartMinCouleurPlateauVideauAppris OrElse
               DistanceCouleur(couleur.R, couleur.G, couleur.B, couleurJoueur1) < 40 OrElse
               DistanceCouleur(couleur.R, couleur.G, couleur.B, couleurJoueur2) < 40 OrElse
               DistanceCouleurProche(couleur.R, couleur.G, couleur.B, _couleursVideauAppris) < 20 Then Continue For
            _fondsPlateauVideauAppris.Add(couleur)
        Next
    End Sub

    ''' <summary>
    ''' Any exception is swallowed, so a logging failure never disrupts play. The lock serialises
    ''' appends to the shared file.
    ''' </summary>
    Private Sub NoterVideauApprisFichier(warpFileName As String, texte As String)
        Try
            Dim dossier As String = Path.Combine(AppContext.BaseDirectory, "Warp", "Verification")
            Directory.CreateDirectory(dossier)
            Dim ligne As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} ; {1} ; {2}", DateTime.Now, If(String.IsNullOrEmpty(warpFileName), "-", Path.GetFileName(warpFileName)), texte)
            SyncLock _verrouFichierVideauAppris
                File.AppendAllText(Path.Combine(dossier, "Videau_appris.txt"), ligne & Environment.NewLine, System.Text.Encoding.UTF8)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Private Function VideauApprisDisponible() As Boolean
        Return _couleursVideauAppris.Count > 0 AndAlso _surfaceVideauApprise > 0
    End Function

    Private Sub EffacerVideauAppris()
        _couleursVideauAppris.Clear()
        _fondsBandeVideauAppris.Clear()
        _fondsPlateauVideauAppris.Clear()
        _videauApprisExigeChiffres = False
        _surfaceVideauApprise = 0
    End Sub

    ''' <summary>
    ''' Formats a colour as "R;G;B".
    ''' </summary>
    Private Shared Function TexteCouleur(c As Color) As String
        Return String.Format("{0};{1};{2}", c.R, c.G, c.B)
    End Function

    ''' <summary>
    ''' Returns k cluster colours with their share of the sample, largest first. Returns an empty
    ''' list when there are fewer pixels than k.
    ''' </summary>
    Private Shared Function CouleursDominantes(pixels As List(Of Vec3b), k As Integer) As List(Of (Color, Double))
        Dim resultat As New List(Of (Color, Double))
        If pixels Is Nothing OrElse pixels.Count < k Then Return resultat

        ' Thins the input to roughly 5000 samples. For example, 12,000 pixels give a step of 2, so
        ' 6000 samples are used.
        Dim pas As Integer = Math.Max(1, pixels.Count \ 5000)
        Dim echantillon As List(Of Vec3b) = pixels.Where(Function(p, index) index Mod pas = 0).ToList()

        ' One float row per pixel, with the three channel bytes in order; column 0 is read back as
        ' blue.
        Using donnees As New Mat(echantillon.Count, 3, MatType.CV_32FC1), etiquettes As New Mat(), centres As New Mat()
            For i As Integer = 0 To echantillon.Count - 1
                donnees.Set(Of Single)(i, 0, CSng(echantillon(i).Item0))
                donnees.Set(Of Single)(i, 1, CSng(echantillon(i).Item1))
                donnees.Set(Of Single)(i, 2, CSng(echantillon(i).Item2))
            Next
            ' k-means++ seeding with 3 attempts, each stopping after 20 iterations or when centres
            ' move less than 1.0.
            Cv2.Kmeans(donnees, k, etiquettes, New TermCriteria(CriteriaTypes.Count Or CriteriaTypes.Eps, 20, 1.0), 3, KMeansFlags.PpCenters, centres)

            Dim compte(k - 1) As Integer
            For i As Integer = 0 To echantillon.Count - 1
                Dim etiquette As Integer = etiquettes.At(Of Integer)(i, 0)
                If etiquette >= 0 AndAlso etiquette < k Then compte(etiquette) += 1
            Next

            For centre As Integer = 0 To k - 1
                ' Centres are clamped to 0–255 before being turned into colour bytes.
                Dim bleu As Integer = CInt(Math.Max(0.0F, Math.Min(255.0F, centres.At(Of Single)(centre, 0))))
                Dim vert As Integer = CInt(Math.Max(0.0F, Math.Min(255.0F, centres.At(Of Single)(centre, 1))))
                Dim rouge As Integer = CInt(Math.Max(0.0F, Math.Min(255.0F, centres.At(Of Single)(centre, 2))))
                ' Share is cluster count divided by sample size; for example, 600 of 6000 samples
                ' gives 0.1.
                resultat.Add((Color.FromArgb(rouge, vert, bleu), compte(centre) / echantillon.Count))
            Next
        End Using

        Return resultat.OrderByDescending(Function(c) c.Item2).ToList()
    End Function

    ''' <summary>
    ''' Returns Double.MaxValue for an empty list, so a "closer than" test against no colours always
    ''' fails.
    ''' </summary>
    Private Shared Function DistanceCouleurProche(r As Integer, g As Integer, b As Integer, couleurs As IList(Of Color)) As Double
        Dim minimum As Double = Double.MaxValue
        For Each couleur As Color In couleurs
            Dim distance As Double = DistanceCouleur(r, g, b, couleur)
            If distance < minimum Then minimum = distance
        Next
        Return minimum
    End Function

    Private Shared Function GroupesTachesVideauAppris(contours As OpenCvSharp.Point()(), surfaceMinTache As Double, tailleMax As Double, ecartMax As Double) As List(Of (rectangleEnglobant As Rect, contour As OpenCvSharp.Point(), ratioCircularite As Double, surface As Double, nombreTaches As Integer))
        Dim groupes As New List(Of (rectangleEnglobant As Rect, contour As OpenCvSharp.Point(), ratioCircularite As Double, surface As Double, nombreTaches As Integer))
        If contours Is Nothing Then Return groupes

        ' Blobs below the minimum area are dropped. The rest are sorted by descending area, so
        ' each group is seeded by the largest unused blob.
        Dim taches As List(Of OpenCvSharp.Point()) = contours.Where(Function(c) Cv2.ContourArea(c) >= surfaceMinTache).OrderByDescending(Function(c) Cv2.ContourArea(c)).ToList()
        Dim utilises As New HashSet(Of OpenCvSharp.Point())

        For Each tache As OpenCvSharp.Point() In taches
            If utilises.Contains(tache) Then Continue For
            Dim cadre As Rect = Cv2.BoundingRect(tache)
            ' A blob whose own box exceeds the size limit is never grouped, since any union would
            ' be at least as large.
            If cadre.Width > tailleMax OrElse cadre.Height > tailleMax Then Continue For

            Dim groupe As New List(Of OpenCvSharp.Point()) From {tache}
            Dim ajoute As Boolean = True
            ' Repeats until a pass adds nothing, because a grown box can bring new blobs within
            ' reach.
            While ajoute
                ajoute = False
                For Each autre As OpenCvSharp.Point() In taches
                    If groupe.Contains(autre) OrElse utilises.Contains(autre) Then Continue For
                    Dim cadreAutre As Rect = Cv2.BoundingRect(autre)
                    ' Gap between the boxes on each axis, 0 when they overlap. For example, x
                    ' spans 0–10 and 14–20 give a gap of 4.
                    Dim ecartX As Integer = Math.Max(0, Math.Max(cadre.Left, cadreAutre.Left) - Math.Min(cadre.Right, cadreAutre.Right))
                    Dim ecartY As Integer = Math.Max(0, Math.Max(cadre.Top, cadreAutre.Top) - Math.Min(cadre.Bottom, cadreAutre.Bottom))
                    If Math.Max(ecartX, ecartY) > ecartMax Then Continue For
                    Dim union As Rect = cadre.Union(cadreAutre)
                    ' A blob joins only if the merged box stays within the size limit on both
                    ' sides.
                    If union.Width <= tailleMax AndAlso union.Height <= tailleMax Then
                        groupe.Add(autre)
                        cadre = union
                        ajoute = True
                    End If
                Next
            End While

            For Each membre As OpenCvSharp.Point() In groupe
                utilises.Add(membre)
            Next

            ' The group outline is the convex hull of all member points. The third tuple field
            ' receives the summed blob area and the fourth the hull area.
            Dim enveloppe As OpenCvSharp.Point() = Cv2.ConvexHull(groupe.SelectMany(Function(c) c).ToArray())
            groupes.Add((cadre, enveloppe, groupe.Sum(Function(c) Cv2.ContourArea(c)), Cv2.ContourArea(enveloppe), groupe.Count))
        Next

        Return groupes
    End Function

    ''' <summary>
    ''' Within ToleranceCentreVideau × height of the middle gives "centre". Otherwise thirds decide:
    ''' with height 300, y = 50 is "haut" and y = 250 is "bas", unless they fall within the centre
    ''' tolerance.
    ''' </summary>
    Private Shared Function PlaceDansBande(y As Double, hauteur As Double) As String
        If Math.Abs(y - hauteur / 2) <= ToleranceCentreVideau * hauteur Then
            Return "centre"
        ElseIf y < hauteur / 3 Then
            Return "haut"
        ElseIf y > 2 * hauteur / 3 Then
            Return "bas"
        Else
            Return "intermédiaire"
        End If
    End Function

End Class
