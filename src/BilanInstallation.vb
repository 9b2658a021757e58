' Grades the setup once calibration is done, using the flattened board image, the checker
' detection results and the frame-check result, and never changes the calibration itself.
' `Analyser` is the single entry point. It converts the image to BGR and grayscale, measures the
' centre of every reliably detected checker, then asks a series of `Ligne…` builders for one
' `Ligne` each. Each builder compares one measurement against the paired thresholds below.
' `NiveauGlobal` reduces the rows to their worst level. `Texte` turns them into a user report
' followed by technical details, and `Enregistrer` writes that report to disk.
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

''' <summary>
''' Diagnostic de qualité de l'installation, une fois l'étalonnage terminé. Le
''' module ne change rien au jeu : il mesure, sur la photo du plateau remis à
''' plat, la qualité de l'environnement (éclairage, netteté, contraste entre les
''' dames, reflets, taille des dés, couleurs…) et en déduit ce qui risque de
''' gêner Femto pendant la partie, avec un message clair et un conseil concret.
''' 
''' Seuils choisis de façon prudente, pour que le diagnostic ne soit pas trop
''' alarmant. Les mesures sur les dames se basent sur la partie centrale du
''' cercle détecté. Les dames récupérées par continuité sont écartées, car
''' leurs mesures ne sont pas fiables.
''' </summary>
Public Class BilanInstallation

    ''' <summary>
    ''' Levels are ordered so that a plain maximum over rows gives the worst one; Info sits below
    ''' OK, so a purely informative row never raises the overall level.
    ''' </summary>
    Public Const NiveauInfo As Integer = -1 ' mesure indicative, non notée
    Public Const NiveauOk As Integer = 0
    Public Const NiveauASurveiller As Integer = 1
    Public Const NiveauACorriger As Integer = 2

    ''' <summary>
    ''' One row of the diagnosis. Every builder fills `Sujet`, `Niveau` and usually `Details`, while
    ''' `Resultat` and `Conseil` are set only when the level is above OK.
    ''' </summary>
    Public Class Ligne
        Public Property Sujet As String = ""
        ''' <summary>-1 = info, 0 = OK, 1 = à surveiller, 2 = à corriger.</summary>
        Public Property Niveau As Integer = NiveauInfo
        Public Property Resultat As String = ""
        Public Property Conseil As String = ""
        ''' <summary>
        ''' Technical line for the report; when it is empty, `Texte` prints `Resultat` in its place.
        ''' </summary>
        Public Property Details As String = ""
    End Class

    'Seuils. Tous les seuils prudents sont définis ici, commentés à côté
    'de chaque constante.
    ''' <summary>Sur la photo à plat, les dames claires les plus sombres doivent dépasser les dames foncées les plus claires d'au moins cette marge.</summary>
    Public Const MargeContrasteOk As Double = 50
    ''' <summary>
    ''' Each measurement has an OK bound and a lower warning bound: a value at or above OK is OK, a
    ''' value between the two is "to watch", and a value below both is "to fix" (for reflections and
    ''' light ratio the comparisons are reversed).
    ''' </summary>
    Public Const MargeContrasteSurveiller As Double = 30
    ''' <summary>Part moyenne maximale de la surface des dames saturée par des reflets.</summary>
    Public Const RefletsOk As Double = 0.05
    Public Const RefletsSurveiller As Double = 0.1
    ''' <summary>Rapport maximal lumière la plus claire / la plus sombre entre quarts de la photo à plat.</summary>
    Public Const RapportLumiereOk As Double = 1.4
    Public Const RapportLumiereSurveiller As Double = 1.7
    ''' <summary>Netteté minimale.</summary>
    Public Const NetteteOk As Double = 0.08
    Public Const NetteteSurveiller As Double = 0.065
    ''' <summary>Échelle minimale du plateau (pixels de photo par pixel de warp).</summary>
    Public Const EchelleOk As Double = 0.75
    Public Const EchelleSurveiller As Double = 0.5
    ''' <summary>Taille minimale de dé sur la photo, en pixels.</summary>
    Public Const TailleDeOk As Double = 28
    Public Const TailleDeSurveiller As Double = 20
    ''' <summary>Écart minimal de couleur entre le décor et les dames, ou entre le videau et la bordure.</summary>
    Public Const DistanceCouleurDecor As Double = 35
    ''' <summary>Les dés sont plus facilement distinctifs que les dames : seuil plus souple.</summary>
    Public Const DistanceCouleurDecorDes As Double = 12
    Public Const DistanceDeuxCouleursDes As Double = 80
    Public Const ActiverBilanRassurant As Boolean = True

    ''' <summary>Mesure du contraste entre les dames : disque central de la dame.</summary>
    Public Const FractionRayonGris As Double = 0.6
    ''' <summary>Mesure de la part saturée : disque central de la dame.</summary>
    Public Const FractionRayonReflets As Double = 0.9
    ''' <summary>Luminosité (canal BGR le plus clair) à partir de laquelle un pixel est considéré saturé.</summary>
    Public Const SeuilPixelSature As Integer = 250

    ''' <summary>
    ''' Maps a level to its report label; any value other than 0, 1 or 2, including -1, becomes
    ''' "Info".
    ''' </summary>
    Public Shared Function NomNiveau(niveau As Integer) As String
        Select Case niveau
            Case NiveauOk
                Return "OK"
            Case NiveauASurveiller
                Return "Suggestion"
            Case NiveauACorriger
                Return "À refaire"
            Case Else
                Return "Info"
        End Select
    End Function

    ''' <summary>
    ''' Returns an empty list when calibration or the image is missing, so callers must accept zero
    ''' rows. The order of the `Add` calls below is the order rows appear in the report.
    ''' </summary>
    Public Shared Function Analyser(calibration As WarpCalibration, warp As Mat, zones As List(Of CheckerDetector.ZoneDetectionResult), cadres As ControleCadres.Resultat, largeurPhoto As Integer, hauteurPhoto As Integer) As List(Of Ligne)
        Dim lignes As New List(Of Ligne)()
        If calibration Is Nothing OrElse warp Is Nothing OrElse warp.Empty() Then Return lignes

        Using bgr As New Mat()
            ' Brings a 4-channel or single-channel image to 3-channel BGR, so that the grayscale
            ' conversion and the per-channel maximum in `MesurerDames` can assume three channels.
            Select Case warp.Channels()
                Case 4
                    Cv2.CvtColor(warp, bgr, ColorConversionCodes.BGRA2BGR)
                Case 1
                    Cv2.CvtColor(warp, bgr, ColorConversionCodes.GRAY2BGR)
                Case Else
                    warp.CopyTo(bgr)
            End Select
            ' Version en niveaux de gris du plateau : contraste, éclairage et netteté.
            Using gris As New Mat()
                Cv2.CvtColor(bgr, gris, ColorConversionCodes.BGR2GRAY)
                lignes.Add(LigneCadres(cadres))
                ' The checker measurements are computed once and shared by the checker-count,
                ' contrast and reflection rows.
                Dim dames = MesurerDames(calibration, bgr, gris, zones)
                lignes.Add(LigneDamesVues(calibration, dames))
                lignes.Add(LigneContraste(dames))
                lignes.Add(LigneReflets(dames))
                lignes.Add(LigneLumiere(calibration, gris))
                lignes.Add(LigneNettete(calibration, gris))
                lignes.Add(LigneDefinition(calibration, largeurPhoto, hauteurPhoto))
                lignes.Add(LigneDes(calibration))
                lignes.Add(LigneVideau(calibration))
            End Using
        End Using

        ' Final pass: a warning or error row with no advice is downgraded to OK. This keeps
        ' `Texte`, which lists only rows carrying advice, in step with `NiveauGlobal`.
        For Each ligne In lignes
            If ligne.Niveau >= NiveauASurveiller AndAlso String.IsNullOrWhiteSpace(ligne.Conseil) Then
                ' Aucun conseil utile à donner pour cette mesure : tout va bien.
                ligne.Niveau = NiveauOk
            End If
        Next
        Return lignes
    End Function

    ''' <summary>
    ''' Frames whose `Niveau` is negative were not checked, 0 means checked and correct, and 1 or
    ''' more means the frame was re-adjusted. Geometry alerts take priority over re-adjusted frames,
    ''' which take priority over partial coverage of the four frames; with none of these the row
    ''' stays OK.
    ''' </summary>
    Private Shared Function LigneCadres(r As ControleCadres.Resultat) As Ligne
        Dim ligne As New Ligne With {.Sujet = "Cadres des zones", .Niveau = NiveauOk}
        ' A missing result, or one where not a single frame could be checked, is treated as a
        ' setup to redo rather than as a pass.
        If r Is Nothing OrElse r.Cadres.All(Function(c) c.Niveau < 0) Then
            ligne.Niveau = NiveauACorriger
            ligne.Resultat = "Femto a besoin des dames en position de départ pour contrôler les cadres jaunes."
            ligne.Conseil = "Rangez les 30 dames en position de départ, puis cliquez de nouveau sur « Vérification » : Femto refait la photo et ajuste les cadres lui-même."
        Else
            Dim aControler = r.Cadres.Where(Function(c) c.Niveau >= 0).ToList()
            Dim mesures = aControler.Where(Function(c) c.Niveau >= 1).ToList()
            Dim aCorriger = New List(Of String)()
            ' Despite its name, this list only collects detail text, for example "3 cadre(s) sur 4
            ' vérifié(s) sur 22 dames"; it never affects the level.
            aCorriger.Add($"{aControler.Count} cadre(s) sur 4 vérifié(s) sur {aControler.Sum(Function(c) c.NombreDames)} dames")
            If r.GeometrieConfirmeeParDames.Count > 0 Then
                aCorriger.Add("écarts de géométrie confirmés par les dames (sans effet) : " & String.Join(" ", r.GeometrieConfirmeeParDames))
            End If
            If r.AlertesGeometrie.Count > 0 Then
                ligne.Niveau = NiveauACorriger
                ligne.Resultat = String.Join(" ", r.AlertesGeometrie)
                ligne.Conseil = "À l'étape 3 (Zones), faites glisser les poignées de ce cadre jaune pour qu'il suive les flèches, puis revenez à l'étape 8."
            ElseIf mesures.Count > 0 Then
                ligne.Niveau = NiveauASurveiller
                ligne.Resultat = $"{String.Join(", ", mesures.Select(Function(c) "Cadre " & ControleCadres.NomsCadres(c.Cadre)))} : Femto l'a déjà presque entièrement recalé."
                ligne.Conseil = "Un nouveau clic sur « Vérification » termine le recalage, si vous le souhaitez."
            ElseIf aControler.Count < 4 Then
                ligne.Niveau = NiveauASurveiller
                ligne.Resultat = $"{aControler.Count} cadre(s) jaune(s) sur 4 contrôlé(s) et juste(s) ; les autres manquaient de dames pour être contrôlés."
                ligne.Conseil = "Si vous le souhaitez : rangez les 30 dames en position de départ et cliquez de nouveau sur « Vérification »."
            End If
            ligne.Details = String.Join(" ; ", aCorriger) & "."
        End If
        Return ligne
    End Function

    ''' <summary>
    ''' Produces one tuple per usable checker: its state (1 light, 2 dark), its mean gray level on a
    ''' central disc, and the share of saturated pixels on a wider disc. Returns an empty list when
    ''' `zones` is Nothing.
    ''' </summary>
    Private Shared Function MesurerDames(calibration As WarpCalibration, bgr As Mat, gris As Mat, zones As List(Of CheckerDetector.ZoneDetectionResult)) As List(Of (Etat As Integer, Gris As Double, FractionSaturee As Double))
        Dim sorties As New List(Of (Etat As Integer, Gris As Double, FractionSaturee As Double))()
        If zones Is Nothing Then Return sorties

        ' Luminosité maximum par pixel sur les trois canaux.
        Using canalMax As New Mat()
            ' The per-pixel maximum of B, G and R is used so that a highlight that saturates any
            ' single channel counts as a reflection. The split channels are disposed in `Finally`
            ' even if `Max` fails.
            Dim canaux = Cv2.Split(bgr)
            Try
                Cv2.Max(canaux(0), canaux(1), canalMax)
                Cv2.Max(canalMax, canaux(2), canalMax)
            Finally
                For Each canal In canaux
                    canal.Dispose()
                Next
            End Try

            Dim image As New Rect(0, 0, gris.Width, gris.Height)
            For Each zone In zones
                If zone Is Nothing OrElse zone.Slots Is Nothing Then Continue For
                Dim warpZone = CheckerDetector.GetDetectionZone(calibration, zone.NumeroZone)
                If warpZone Is Nothing Then Continue For
                ' Slot circles are expressed relative to their zone's crop. The left edge and top
                ' of the zone's bounding box, plus the slot's vertical offset returned by
                ' `BornesSlot`, bring them back to image coordinates.
                Dim xGauche = CInt(Math.Round(Math.Min(Math.Min(warpZone.P1.X, warpZone.P2.X), Math.Min(warpZone.P3.X, warpZone.P4.X))))
                Dim yHaut = CInt(Math.Round(Math.Min(Math.Min(warpZone.P1.Y, warpZone.P2.Y), Math.Min(warpZone.P3.Y, warpZone.P4.Y))))
                Dim yBas = CInt(Math.Round(Math.Max(Math.Max(warpZone.P1.Y, warpZone.P2.Y), Math.Max(warpZone.P3.Y, warpZone.P4.Y))))

                Dim indexSlot = 0
                Do While indexSlot < zone.Slots.Count
                    Dim slot = zone.Slots(indexSlot)
                    ' Only slots in state 1 or 2 with a positive radius are measured, and slots
                    ' recovered by continuity are skipped. The index still advances for every
                    ' slot, because `BornesSlot` needs the slot's real position in the zone.
                    If slot Is Nothing OrElse (slot.Etat <> 1 AndAlso slot.Etat <> 2) OrElse slot.RecupereeParContinuite OrElse slot.Cercle.Radius <= 0 Then
                        indexSlot += 1
                        Continue Do
                    End If

                    Dim bornes = CheckerDetector.BornesSlot(calibration, zone.NumeroZone, indexSlot, yBas - yHaut)
                    Dim cx = CInt(Math.Round(xGauche + slot.Cercle.Center.X))
                    Dim cy = CInt(Math.Round(yHaut + bornes.Item1 + slot.Cercle.Center.Y))
                    ' Both radii have a floor of 3 pixels. For a detected radius of 20 they are
                    ' round(12)=12 for gray and round(18)=18 for reflections; for a radius of 4
                    ' the gray radius becomes max(3, 2)=3.
                    Dim rayonGris = Math.Max(3, CInt(Math.Round(slot.Cercle.Radius * FractionRayonGris)))
                    Dim rayonReflets = Math.Max(3, CInt(Math.Round(slot.Cercle.Radius * FractionRayonReflets)))
                    Dim moyennePion = MoyenneDisque(gris, cx, cy, rayonGris, image)
                    Dim fractionSaturee = FractionSatureeDisque(canalMax, cx, cy, rayonReflets, image)
                    ' A NaN mean means the disc fell almost entirely outside the image; such
                    ' checkers are dropped entirely, including their reflection value.
                    If Not Double.IsNaN(moyennePion) Then
                        sorties.Add((slot.Etat, moyennePion, fractionSaturee))
                    End If
                    indexSlot += 1
                Loop
            Next
        End Using
        Return sorties
    End Function

    ''' <summary>
    ''' Mean of a single-channel image over a filled disc. The square of side 2r+1 is clipped to the
    ''' image and the circle is drawn in the clipped square's local coordinates. For example, r=3 at
    ''' cx=1 gives a box starting at x=-2 that is clipped to x 0..4. A clip narrower or shorter than
    ''' 3 pixels returns NaN.
    ''' </summary>
    Private Shared Function MoyenneDisque(img As Mat, cx As Integer, cy As Integer, r As Integer, image As Rect) As Double
        Dim boite As New Rect(cx - r, cy - r, 2 * r + 1, 2 * r + 1)
        Dim inter = boite.Intersect(image)
        If inter.Width < 3 OrElse inter.Height < 3 Then Return Double.NaN
        Using extrait As New Mat(img, inter)
            Using masque As New Mat(inter.Height, inter.Width, MatType.CV_8UC1, Scalar.All(0))
                Cv2.Circle(masque, New Point(cx - inter.X, cy - inter.Y), r, Scalar.All(255), -1)
                Return Cv2.Mean(extrait, masque).Val0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Share of the disc's in-image pixels whose channel maximum is at least `SeuilPixelSature`.
    ''' Binary threshold at `seuil - 1` keeps values strictly above 249, that is 250 to 255. Returns
    ''' 0 rather than NaN when the clip is too small, so the value is always in 0..1.
    ''' </summary>
    Private Shared Function FractionSatureeDisque(canalMax As Mat, cx As Integer, cy As Integer, r As Integer, image As Rect) As Double
        Dim boite As New Rect(cx - r, cy - r, 2 * r + 1, 2 * r + 1)
        Dim inter = boite.Intersect(image)
        If inter.Width < 3 OrElse inter.Height < 3 Then Return 0
        Dim seuil = SeuilPixelSature
        Using extrait As New Mat(canalMax, inter)
            Using masque As New Mat(inter.Height, inter.Width, MatType.CV_8UC1, Scalar.All(0))
                Using saturees As New Mat()
                    Cv2.Circle(masque, New Point(cx - inter.X, cy - inter.Y), r, Scalar.All(255), -1)
                    Cv2.Threshold(extrait, saturees, seuil - 1, 255, ThresholdTypes.Binary)
                    Cv2.BitwiseAnd(saturees, masque, saturees)
                    Dim pixelsDisque = Cv2.CountNonZero(masque)
                    If pixelsDisque = 0 Then Return 0
                    Return CDbl(Cv2.CountNonZero(saturees)) / pixelsDisque
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' For light and dark checkers, finds the nearest calibrated decor colour by RGB distance. It
    ''' appends one detail string per checker colour to the caller's `details` list, and returns a
    ''' cause for each distance under `DistanceCouleurDecor`. It returns no causes when checker
    ''' colours or decor colours are not calibrated.
    ''' </summary>
    Private Shared Function DamesProchesDuDecor(calibration As WarpCalibration, details As List(Of String)) As List(Of String)
        Dim causes As New List(Of String)()
        Dim checker = calibration.Checker
        Dim decor = DecorEtalonne(calibration)
        If checker Is Nothing OrElse decor.Count = 0 Then Return causes

        For Each pionEtalonne In {(Nom:="dames claires", Couleur:=checker.Player1Color), (Nom:="dames foncées", Couleur:=checker.Player2Color)}
            Dim plusProche = decor.OrderBy(Function(d) Distance(pionEtalonne.Couleur, d.Couleur)).First()
            Dim ecart = Distance(pionEtalonne.Couleur, plusProche.Couleur)
            details.Add($"{pionEtalonne.Nom} : couleur la plus proche celle {plusProche.Nom} (écart {ecart:F0}, {DistanceCouleurDecor:F0} ou plus souhaité)")
            If ecart < DistanceCouleurDecor Then
                causes.Add($"les {pionEtalonne.Nom} ont presque la couleur {plusProche.Nom}")
            End If
        Next
        Return causes
    End Function

    ''' <summary>
    ''' Uncalibrated checker colours stop here as an error. Otherwise the row counts light and dark
    ''' checkers against 15 each.
    ''' </summary>
    Private Shared Function LigneDamesVues(calibration As WarpCalibration, dames As List(Of (Etat As Integer, Gris As Double, FractionSaturee As Double))) As Ligne
        Dim ligne As New Ligne With {.Sujet = "Dames", .Niveau = NiveauOk}
        Dim checker = calibration.Checker
        If checker Is Nothing OrElse Not checker.IsCalibratedPlayer1 OrElse Not checker.IsCalibratedPlayer2 Then
            ligne.Niveau = NiveauACorriger
            ligne.Resultat = "Il reste à montrer à Femto la couleur des dames."
            ligne.Conseil = "À l'étape 6, cliquez sur « Joueur 1 » puis sur une dame claire, et sur « Joueur 2 » puis sur une dame foncée."
            Return ligne
        End If
        Dim vuesClaires = dames.Where(Function(d) d.Etat = 1).Count()
        Dim vuesFoncees = dames.Where(Function(d) d.Etat = 2).Count()
        ' `details` is created before `DamesProchesDuDecor` so that call can append its colour
        ' comparisons; `Details` is therefore set even when every checker was seen.
        Dim details As New List(Of String) From {$"{vuesClaires} claire(s) et {vuesFoncees} foncée(s) vues sur 15 et 15"}
        Dim causes = DamesProchesDuDecor(calibration, details)
        ligne.Details = String.Join(" ; ", details) & "."
        ' Each colour's shortfall is counted separately, and an extra checker of one colour never
        ' offsets a missing one of the other. For example, 14 light and 13 dark give 1+2=3
        ' missing, which is "to watch"; 4 or more missing is "to fix".
        Dim manquantes = Math.Max(0, 15 - vuesClaires) + Math.Max(0, 15 - vuesFoncees)
        If manquantes = 0 Then Return ligne

        ligne.Niveau = If(manquantes <= 3, NiveauASurveiller, NiveauACorriger)
        ligne.Resultat = $"Femto a reconnu {vuesClaires + vuesFoncees} dames sur 30 ({vuesClaires} claires et {vuesFoncees} foncées)" & If(causes.Count > 0, " ; cause probable : " & String.Join(", ", causes), "") & "."
        Dim conseil As String = "Le plus souvent, c'est une dame un peu décalée : vérifiez que les 30 dames sont bien rangées en position de départ, puis cliquez de nouveau sur « Vérification »."
        ' The advice points to lighting and colour recalibration only when a checker colour is
        ' close to the decor; otherwise it suggests re-picking the checker colours.
        If causes.Count > 0 Then
            conseil &= " S'il en manque encore, ajoutez un peu de lumière, puis refaites les étapes 6 et 7 en cliquant sur une dame et sur une flèche bien éclairées."
            If ligne.Niveau >= NiveauACorriger Then conseil &= " En dernier recours seulement, un jeu de dames plus contrasté avec le plateau."
        Else
            conseil &= " S'il en manque encore, refaites l'étape 6 (« Joueur 1 » et « Joueur 2 ») en cliquant sur une dame bien éclairée, ni la plus claire ni la plus sombre."
        End If
        ligne.Conseil = conseil
        Return ligne
    End Function

    ''' <summary>
    ''' Lower nearest-rank percentile on a sorted copy: index floor(f·(n−1)). With 15 values, f=0.1
    ''' picks index 1 (the second smallest) and f=0.9 picks index 12. An empty list would have no
    ''' element, so callers check the count first.
    ''' </summary>
    Private Shared Function Centile(valeurs As List(Of Double), f As Double) As Double
        Dim triees = valeurs.OrderBy(Function(v) v).ToList()
        Return triees(CInt(Math.Floor(f * (triees.Count - 1))))
    End Function

    Private Shared Function LigneContraste(dames As List(Of (Etat As Integer, Gris As Double, FractionSaturee As Double))) As Ligne
        Dim ligne As New Ligne With {.Sujet = "Contraste des dames", .Niveau = NiveauOk}
        Dim clairs = dames.Where(Function(d) d.Etat = 1).Select(Function(d) d.Gris).ToList()
        Dim foncees = dames.Where(Function(d) d.Etat = 2).Select(Function(d) d.Gris).ToList()
        ' At least five checkers of each colour are required, so that both percentiles are
        ' meaningful and `Centile` never sees an empty list; otherwise the row stays OK with an
        ' explanatory detail.
        If clairs.Count < 5 OrElse foncees.Count < 5 Then
            ligne.Details = "Pas mesurable (trop peu de dames vues)."
            Return ligne
        End If
        ' The margin compares the darker end of the light checkers with the lighter end of the
        ' dark ones, ignoring the single extremes. For example, a light 10th percentile of 150 and
        ' a dark 90th percentile of 110 give a margin of 40, which lies between 30 and 50: "to
        ' watch".
        Dim marge = Centile(clairs, 0.1) - Centile(foncees, 0.9)
        ligne.Details = $"Marge {marge:F0} (claires : médiane {Centile(clairs, 0.5):F0}, la plus sombre {clairs.Min():F0} ; " &
            $"foncées : médiane {Centile(foncees, 0.5):F0}, la plus claire {foncees.Max():F0} ; conseillé : {MargeContrasteOk:F0} ou plus)."
        ligne.Niveau = If(marge >= MargeContrasteOk, NiveauOk, If(marge >= MargeContrasteSurveiller, NiveauASurveiller, NiveauACorriger))
        If ligne.Niveau = NiveauOk Then Return ligne
        ligne.Resultat = "Sur la photo, certaines dames claires sont presque aussi sombres que des dames foncées."
        ligne.Conseil = "Éclairez le plateau un peu plus, de préférence avec une lumière blanche (pas orangée), puis refaites l'étape 6." &
                        If(ligne.Niveau >= NiveauACorriger, " Si cela ne suffit pas, un jeu de dames plus contrasté aidera.", "")
        Return ligne
    End Function

    Private Shared Function LigneReflets(dames As List(Of (Etat As Integer, Gris As Double, FractionSaturee As Double))) As Ligne
        Dim ligne As New Ligne With {.Sujet = "Reflets", .Niveau = NiveauOk}
        ' Requires at least five measured checkers of any colour before judging reflections.
        If dames.Count < 5 Then
            ligne.Details = "Pas mesurable (trop peu de dames vues)."
            Return ligne
        End If
        Dim fracMoyenne = dames.Average(Function(d) d.FractionSaturee)
        Dim fracMax = dames.Max(Function(d) d.FractionSaturee)
        ligne.Details = $"{fracMoyenne:P1} de la surface des dames saturée (pire dame : {fracMax:P0} ; conseillé : moins de {RefletsOk:P0})."
        ' Graded on the mean saturated share, while the worst checker is only shown in the
        ' details. A mean of 0.07 is "to watch"; 0.10 or more is "to fix".
        ligne.Niveau = If(fracMoyenne < RefletsOk, NiveauOk, If(fracMoyenne < RefletsSurveiller, NiveauASurveiller, NiveauACorriger))
        If ligne.Niveau = NiveauOk Then Return ligne
        ligne.Resultat = "La lampe fait quelques taches blanches sur les dames."
        ligne.Conseil = "Déplacez la lampe sur le côté et inclinez-la vers le plateau (jamais juste au-dessus ni à côté de la caméra) ; une lumière douce, diffusée, est préférable."
        Return ligne
    End Function

    ''' <summary>
    ''' Euclidean distance in RGB, from 0 up to about 442. Each channel is widened to Integer before
    ''' subtraction so that the difference can be negative.
    ''' </summary>
    Private Shared Function Distance(a As Color, b As Color) As Double
        Dim dr = CDbl(CInt(a.R) - CInt(b.R))
        Dim dg = CDbl(CInt(a.G) - CInt(b.G))
        Dim db = CDbl(CInt(a.B) - CInt(b.B))
        Return Math.Sqrt(dr * dr + dg * dg + db * db)
    End Function

    ''' <summary>
    ''' Only calibrated decor colours are included, so the list can be empty; callers treat an empty
    ''' list as "nothing to compare".
    ''' </summary>
    Private Shared Function DecorEtalonne(calibration As WarpCalibration) As List(Of (Nom As String, Couleur As Color))
        Dim liste As New List(Of (Nom As String, Couleur As Color))()
        If calibration.IsCalibratedFlecheClaire Then liste.Add(("des flèches claires", calibration.FlecheClaireColor))
        If calibration.IsCalibratedFlecheSombre Then liste.Add(("des flèches sombres", calibration.FlecheSombreColor))
        If calibration.IsCalibratedFond Then liste.Add(("du fond du plateau", calibration.FondColor))
        Return liste
    End Function

    ''' <summary>
    ''' Compares the mean gray level of the four zone frames of the flattened image. `nomsQuarts` is
    ''' indexed in the same order as `CadreZone(0..3)`.
    ''' </summary>
    Private Shared Function LigneLumiere(calibration As WarpCalibration, gris As Mat) As Ligne
        Dim ligne As New Ligne With {.Sujet = "Lumière", .Niveau = NiveauOk}
        Dim nomsQuarts = {"en haut à gauche", "en bas à gauche", "en haut à droite", "en bas à droite"}
        Dim moyennes As New List(Of Double)()
        Dim bornes As New Rect(0, 0, gris.Width, gris.Height)
        For index = 0 To 3
            Dim cadreZone = calibration.CadreZone(index)
            Dim inter = New Rect(CInt(Math.Round(cadreZone.X)), CInt(Math.Round(cadreZone.Y)), CInt(Math.Round(cadreZone.Width)), CInt(Math.Round(cadreZone.Height))).Intersect(bornes)
            ' If any frame lies mostly outside the image, the whole row stops at OK with no ratio,
            ' instead of comparing fewer than four quarters.
            If inter.Width < 10 OrElse inter.Height < 10 Then
                ligne.Details = "Pas mesurable (cadres hors de l'image)."
                Return ligne
            Else
                Using quart As New Mat(gris, inter)
                    moyennes.Add(Cv2.Mean(quart).Val0)
                End Using
            End If
        Next
        ' `IndexOf` returns the first match, so on tied means the earliest frame in `nomsQuarts`
        ' order is named.
        Dim indexLePlusClair = moyennes.IndexOf(moyennes.Max())
        Dim indexLePlusSombre = moyennes.IndexOf(moyennes.Min())
        ' The divisor has a floor of 1 so that a fully black quarter cannot cause a division by
        ' zero. For example, 160 over 100 gives 1.60, which is at least 1.4 but under 1.7: "to
        ' watch".
        Dim rapport = moyennes.Max() / Math.Max(1.0, moyennes.Min())
        ligne.Details = $"Quart le plus clair {nomsQuarts(indexLePlusClair)} ({moyennes.Max():F0}), le plus sombre {nomsQuarts(indexLePlusSombre)} ({moyennes.Min():F0}), " &
                        $"rapport {rapport:F2} (conseillé : moins de {RapportLumiereOk:F1})."
        ligne.Niveau = If(rapport < RapportLumiereOk, NiveauOk, If(rapport < RapportLumiereSurveiller, NiveauASurveiller, NiveauACorriger))
        If ligne.Niveau = NiveauOk Then Return ligne
        ligne.Resultat = $"Le quart {nomsQuarts(indexLePlusSombre)} du plateau est un peu moins éclairé que le reste."
        ligne.Conseil = "Placez la lampe face au milieu du plateau et vérifiez qu'aucune ombre (joueur, caméra, support) ne tombe dessus."
        Return ligne
    End Function

    ''' <summary>
    ''' Sharpness index: total mean absolute Laplacian divided by total mean Sobel gradient
    ''' magnitude over the usable frames. Both operators are linear, so scaling the brightness
    ''' scales both sums equally and leaves the ratio unchanged; the index reacts to blur rather
    ''' than to lighting.
    ''' </summary>
    Private Shared Function LigneNettete(calibration As WarpCalibration, gris As Mat) As Ligne
        Dim ligne As New Ligne With {.Sujet = "Netteté", .Niveau = NiveauOk}
        Dim amplitude As Double = 0
        Dim nivGris As Double = 0
        Dim bornes As New Rect(0, 0, gris.Width, gris.Height)
        For index = 0 To 3
            Dim cadreZone = calibration.CadreZone(index)
            Dim inter = New Rect(CInt(Math.Round(cadreZone.X)), CInt(Math.Round(cadreZone.Y)), CInt(Math.Round(cadreZone.Width)), CInt(Math.Round(cadreZone.Height))).Intersect(bornes)
            ' Unlike the light row, a frame that is too small is simply skipped here; only when no
            ' frame contributes does the gradient total stay at 0.
            If inter.Width < 10 OrElse inter.Height < 10 Then Continue For
            Using quart As New Mat(gris, inter)
                Using contours As New Mat()
                    Using contourX As New Mat()
                        Using contourY As New Mat()
                            Using gradient As New Mat()
                                Cv2.Laplacian(quart, contours, MatType.CV_64F, 1, 1, 0, BorderTypes.Default)
                                Cv2.Sobel(quart, contourX, MatType.CV_64F, 1, 0, 3, 1, 0, BorderTypes.Default)
                                Cv2.Sobel(quart, contourY, MatType.CV_64F, 0, 1, 3, 1, 0, BorderTypes.Default)
                                Cv2.Magnitude(contourX, contourY, gradient)
                                Using valeurAbsolue As Mat = Cv2.Abs(contours).ToMat()
                                    amplitude += Cv2.Mean(valeurAbsolue).Val0
                                End Using
                                nivGris += Cv2.Mean(gradient).Val0
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Next
        If nivGris <= 0 Then
            ligne.Details = "Pas mesurable."
            Return ligne
        End If
        ' For example, a Laplacian total of 8 over a gradient total of 100 gives 0.080, which is
        ' OK; 0.070 is "to watch" and under 0.065 is "to fix".
        Dim nettete = amplitude / nivGris
        ligne.Details = $"Indice {nettete:F3} (photo nette : 0,10 environ ; conseillé : {NetteteOk:F2} ou plus)."
        ligne.Niveau = If(nettete >= NetteteOk, NiveauOk, If(nettete >= NetteteSurveiller, NiveauASurveiller, NiveauACorriger))
        If ligne.Niveau = NiveauOk Then Return ligne
        ligne.Resultat = "La photo manque un peu de netteté."
        ligne.Conseil = "Touchez l'écran du téléphone sur le plateau pour faire la mise au point (ou bloquez-la dans l'application), nettoyez l'objectif, puis reprenez la photo."
        Return ligne
    End Function

    ''' <summary>Taille des dés (ou, à défaut, du plateau) sur la photo, et définition de la photo.</summary>
    Private Shared Function LigneDefinition(calibration As WarpCalibration, largeurPhoto As Integer, hauteurPhoto As Integer) As Ligne
        Dim ligne As New Ligne With {.Sujet = "Taille des dés sur la photo", .Niveau = NiveauOk}
        ' The board's width in the photo is taken from the calibrated source corners, once along
        ' the top edge and once along the bottom; a non-positive width means the corners are not
        ' placed yet.
        Dim largeurHaut = calibration.SourceRightTopRight.X - calibration.SourceLeftTopLeft.X
        Dim largeurBas = calibration.SourceRightBottomRight.X - calibration.SourceLeftBottomLeft.X
        Dim largeurDeWarp As Double = 1466 ' Largeur du plateau dans le warp
        If largeurHaut <= 0 OrElse largeurBas <= 0 OrElse largeurDeWarp <= 0 Then
            ligne.Details = "Pas mesurable (rectangles de la photo à placer)."
            Return ligne
        End If
        ' Photo pixels per warp pixel: the mean of the two widths over the fixed warp width. For
        ' example, widths of 1100 and 1000 give 1050/1466 ≈ 0.716.
        Dim echelle = (largeurHaut + largeurBas) / 2.0 / largeurDeWarp
        ' The die side is the largest of the four average die dimensions in the warp. For example,
        ' 40 warp pixels × 0.716 ≈ 28.6 photo pixels, which reaches the OK threshold of 28.
        Dim coteWarpDe = New Double() {calibration.Dice1AverageWidth, calibration.Dice1AverageHeight,
                                       calibration.Dice2AverageWidth, calibration.Dice2AverageHeight}.Max()
        Dim taillePhotoDe = coteWarpDe * echelle
        Dim echelleCorrecte = False
        ' The recommended resolution depends on which capture source the configured address points
        ' to. The "WxH" string is parsed so that the photo's own size can be compared with it.
        Dim avecDroidCam = ModuleCapture.EstAdresseDroidCam(ModuleCapture.IPWebcamURL)
        Dim resolutionAdaptee = If(avecDroidCam, "1024x768", "1440x1080")
        Dim largeurAdaptee = 0
        Dim hauteurAdaptee = 0
        Dim composants = resolutionAdaptee.ToLowerInvariant().Split("x"c)
        If composants.Length = 2 Then
            Integer.TryParse(composants(0), largeurAdaptee)
            Integer.TryParse(composants(1), hauteurAdaptee)
            ' `echelleCorrecte` is true only when the photo is at least as large as the
            ' recommended size in both directions. It never affects the level; it only adds the
            ' resolution advice.
            echelleCorrecte = (largeurAdaptee > 0 AndAlso largeurPhoto >= largeurAdaptee AndAlso hauteurPhoto >= hauteurAdaptee)
        End If
        Dim nomResolution = resolutionAdaptee.Replace("x", " x ")
        Dim details As New System.Text.StringBuilder()
        details.Append($"Photo {largeurPhoto} x {hauteurPhoto} ({If(avecDroidCam, "DroidCam", "IP Webcam")}, conseillé : {nomResolution})")
        ' When the die dimensions are unknown (0), the board scale is graded against the scale
        ' thresholds instead.
        If coteWarpDe > 0 Then
            details.Append($" ; dé d'environ {taillePhotoDe:F0} px sur la photo (conseillé : {TailleDeOk:F0} ou plus)")
            ligne.Niveau = If(taillePhotoDe >= TailleDeOk, NiveauOk, If(taillePhotoDe >= TailleDeSurveiller, NiveauASurveiller, NiveauACorriger))
        Else
            ligne.Niveau = If(echelle >= EchelleOk, NiveauOk, If(echelle >= EchelleSurveiller, NiveauASurveiller, NiveauACorriger))
        End If
        details.Append($" ; plateau sur {(largeurHaut + largeurBas) / 2:F0} px de large, {echelle:F2} px de photo par px du warp")
        ' The result of the capture-resolution setting is appended only for the non-default
        ' capture source, and only when it is not empty.
        If Not avecDroidCam AndAlso ModuleCapture.ResultatReglageDefinition <> "" Then details.Append($" ; {ModuleCapture.ResultatReglageDefinition}")
        ligne.Details = details.ToString() & "."
        If ligne.Niveau = NiveauOk Then Return ligne
        ligne.Resultat = If(coteWarpDe > 0, "Les dés paraissent un peu petits sur la photo : en les grossissant, Femto lira leurs points plus sûrement.", "Le plateau paraît un peu petit sur la photo.")
        Dim conseil = "Rapprochez la caméra du plateau (baissez-la) en gardant tout le plateau et la bande du videau dans l'image."
        If Not echelleCorrecte Then conseil &= If(avecDroidCam, " Relancez aussi DroidCam sur l'appareil : Femto lui demande une image plus grande.", $" Dans IP Webcam (Préférences vidéo, Résolution vidéo), choisissez {nomResolution}, ou la plus grande définition en 4:3.")
        ' This sentence is always appended, because any of the advice above moves the camera and
        ' invalidates the calibration from the rectangles onward.
        conseil &= " La caméra ayant bougé, reprenez ensuite l'étalonnage à partir de l'étape 2 (Rectangles) : les étapes suivantes iront vite."
        ligne.Conseil = conseil
        Return ligne
    End Function

    ''' <summary>
    ''' Missing die colours are an error; close colours are at most "to watch", since dice are
    ''' graded against a looser distance threshold than checkers.
    ''' </summary>
    Private Shared Function LigneDes(calibration As WarpCalibration) As Ligne
        Dim ligne As New Ligne With {.Sujet = "Dés", .Niveau = NiveauOk}
        If Not calibration.IsCalibratedDice1 OrElse Not calibration.IsCalibratedDice2 Then
            ligne.Niveau = NiveauACorriger
            ligne.Resultat = "Il reste à montrer à Femto la couleur des dés."
            ligne.Conseil = "À l'étape 6, cliquez sur « Dé 1 » puis sur un dé, et sur « Dé 2 » puis sur l'autre dé."
            Return ligne
        End If
        Dim seuil As Double = DistanceCouleurDecorDes
        Dim details As New List(Of String)()
        Dim troopProches As New List(Of String)()
        Dim decor = DecorEtalonne(calibration)
        ' Each die is matched with its nearest calibrated decor colour. A decor name is added to
        ' `troopProches` only once, even if both dice are close to it, and the loop stops at once
        ' when there is no decor to compare with.
        For Each des In {(Nom:="dé 1", Couleur:=calibration.Dice1Color), (Nom:="dé 2", Couleur:=calibration.Dice2Color)}
            If decor.Count = 0 Then
                Exit For
            End If
            Dim plusProche = decor.OrderBy(Function(d) Distance(des.Couleur, d.Couleur)).First()
            Dim ecart = Distance(des.Couleur, plusProche.Couleur)
            details.Add($"{des.Nom} : couleur la plus proche celle {plusProche.Nom} (écart {ecart:F0})")
            If ecart < (seuil) AndAlso Not troopProches.Contains(plusProche.Nom) Then troopProches.Add(plusProche.Nom)
        Next
        details.Add($"écart de couleur entre dé 1 et dé 2 : {Distance(calibration.Dice1Color, calibration.Dice2Color):F0}")
        details.Add($"seuil d'alerte : écart sous {seuil:F0}")
        ligne.Details = String.Join(" ; ", details) & "."
        If troopProches.Count = 0 Then Return ligne
        ligne.Niveau = NiveauASurveiller
        ligne.Resultat = $"Les dés sont presque de la couleur {String.Join(" et ", troopProches)}."
        ' Turns the stored names into phrases with a definite article: "des flèches claires"
        ' becomes "les flèches claires", and "du fond du plateau" drops its first three characters
        ' to become "le fond du plateau".
        ligne.Conseil = "Refaites l'étape 6 (« Dé 1 », « Dé 2 ») et l'étape 7 en cliquant sur des endroits bien éclairés. " &
                        $"Si, pendant vos parties, des dés posés sur {String.Join(" ou ", troopProches.Select(Function(n) If(n.StartsWith("des "), "les " & n.Substring(4), "le " & n.Substring(3))))} " &
                        "sont mal lus, essayez des dés d'une autre couleur."
        Return ligne
    End Function

    ''' <summary>
    ''' The cube colour is required, and the border colour is optional; without the border the row
    ''' stays OK and only says that no comparison was made.
    ''' </summary>
    Private Shared Function LigneVideau(calibration As WarpCalibration) As Ligne
        Dim ligne As New Ligne With {.Sujet = "Videau", .Niveau = NiveauOk}
        If Not calibration.IsCalibratedCube Then
            ligne.Niveau = NiveauACorriger
            ligne.Resultat = "Il reste à montrer à Femto la couleur du videau."
            ligne.Conseil = "À l'étape 6, posez le videau au milieu de la bande à droite du plateau, cliquez sur « Videau » puis sur le videau."
            Return ligne
        End If
        If Not calibration.IsCalibratedBordure Then
            ligne.Details = "Videau étalonné (bordure non étalonnée : pas de comparaison)."
            Return ligne
        End If
        Dim ecart = Distance(calibration.CubeColor, calibration.BordureColor)
        ligne.Details = $"Écart de couleur entre le videau et la bordure : {ecart:F0} (conseillé : {DistanceCouleurDecor:F0} ou plus)."
        If ecart >= DistanceCouleurDecor Then Return ligne
        ligne.Niveau = NiveauASurveiller
        ligne.Resultat = "Le videau est presque de la couleur du bord de la mallette."
        ligne.Conseil = "Refaites l'étape 6 (« Videau ») et l'étape 7 (« Bordure ») en cliquant sur des endroits bien éclairés. Si, pendant vos parties, Femto ne trouve pas le videau, essayez un videau d'une autre couleur."
        Return ligne
    End Function

    ''' <summary>
    ''' Worst level among the rows. `NiveauInfo` is returned for an empty or missing list, and also
    ''' when every row is Info.
    ''' </summary>
    Public Shared Function NiveauGlobal(lignes As List(Of Ligne)) As Integer
        If lignes Is Nothing OrElse lignes.Count = 0 Then Return NiveauInfo
        Return lignes.Max(Function(l) l.Niveau)
    End Function

    ''' <summary>
    ''' Builds the report: a heading stamped with the current local time, a verdict, the list of
    ''' passed topics, the numbered advice, and then a technical section covering every row.
    ''' </summary>
    Public Shared Function Texte(lignes As List(Of Ligne), Optional detailCadres As String = "") As String
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine($"Vérification de l'étalonnage Femto — {Date.Now:dd/MM/yyyy HH:mm}")
        ' Rows to act on are those at warning level or above that carry advice. The sort is
        ' stable, so rows of equal level keep the order given by `Analyser`.
        Dim aTraiter = lignes.Where(Function(l) l.Niveau >= NiveauASurveiller AndAlso l.Conseil <> "").OrderByDescending(Function(l) l.Niveau).ToList()
        ' The verdict has three cases: nothing to act on, only optional suggestions, or at least
        ' one row to fix.
        If aTraiter.Count = 0 Then
            sb.AppendLine("Bravo, l'étalonnage est réussi : vous pouvez jouer.")
        ElseIf Not aTraiter.Any(Function(l) l.Niveau >= NiveauACorriger) Then
            sb.AppendLine("Étalonnage réussi : vous pouvez jouer. Les suggestions ci-dessous sont facultatives.")
        Else
            sb.AppendLine("Presque terminé : la plus grande partie de l'étalonnage est réussie, il reste un petit réglage avant de jouer.")
        End If
        ' Every row not listed for action counts as passed, including Info rows and rows
        ' downgraded to OK by `Analyser`.
        Dim sujetsRassurants = lignes.Where(Function(l) Not aTraiter.Contains(l)).Select(Function(l) l.Sujet).ToList()
        If sujetsRassurants.Count > 0 Then
            sb.AppendLine()
            sb.AppendLine("Réussi : " & String.Join(", ", sujetsRassurants) & ".")
        End If
        If aTraiter.Count > 0 Then
            sb.AppendLine()
            sb.AppendLine(If(aTraiter.Any(Function(l) l.Niveau >= NiveauACorriger), "À reprendre :", "Suggestions (facultatives) :"))
            Dim numero As Integer = 0
            For Each ligne In aTraiter
                numero += 1
                sb.AppendLine($"{numero}. {ligne.Sujet} ({NomNiveau(ligne.Niveau).ToLowerInvariant()}) : {ligne.Resultat}")
                sb.AppendLine("   → " & ligne.Conseil)
            Next
        End If
        sb.AppendLine()
        sb.AppendLine("Détails techniques (pour l'auteur de Femto) :")
        For Each ligne In lignes
            ' Rows without technical details show their result text instead, so every row gets a
            ' line in this section.
            Dim details = If(ligne.Details <> "", ligne.Details, ligne.Resultat)
            sb.AppendLine($"  [{NomNiveau(ligne.Niveau)}] {ligne.Sujet} : {details}")
        Next
        If detailCadres <> "" Then
            sb.AppendLine("  Détail des cadres :")
            ' Line endings are normalised to LF before splitting, so both CRLF and LF input give
            ' one indented line per frame detail.
            For Each ligne In detailCadres.Replace(vbCrLf, vbLf).Split(vbLf)
                sb.AppendLine("    " & ligne)
            Next
        End If
        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Overwrites a fixed file in an application subfolder of the user's Documents folder, creating
    ''' the folder if needed, in UTF-8 with a byte-order mark. Returns the file path, or an empty
    ''' string if any step throws.
    ''' </summary>
    Public Shared Function Enregistrer(texte As String) As String
        Try
            Dim dossier = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Femto")
            IO.Directory.CreateDirectory(dossier)
            Dim fichier = IO.Path.Combine(dossier, "Bilan_installation.txt")
            IO.File.WriteAllText(fichier, texte & Environment.NewLine, New System.Text.UTF8Encoding(True))
            Return fichier
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
