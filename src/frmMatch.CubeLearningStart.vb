' Learns the colours of the videau resting at the centre of the side band during the start check,
' then uses those colours to find it again in later warped board images. ApprendreVideauAuDepart
' builds a mask of the pixels that differ from the band's own background and picks the largest
' plausible group near the centre. It keeps that group's dominant colours and confirms them by
' running LocaliserVideauBandeApprisImage on the same image. The learned colours, background
' colours, reference surface and digits flag are shared fields, so localisation only works after a
' successful learning pass. The file also loads and saves one grayscale template per face in the
' calibration profile folder, and builds dilated edge maps from grayscale images.
Imports System.IO
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ' Private Const DelaiDeBougeApresCoupBancSecondes As Double = 300.0
    ''' <summary>
    ''' An absolute cap in px², not scaled with the slot height.
    ''' </summary>
    ' Private Const SurfaceMaxEnveloppeVideau As Double = 15000.0
    Private ReadOnly _modelesVideau As Dictionary(Of Integer, Mat)
    ''' <summary>
    ''' Where each template came from: "disque" when loaded from the folder, otherwise the base name
    ''' of the warp file it was cut from.
    ''' </summary>
    Private ReadOnly _sourceModelesVideau As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Set before the load is attempted, so the folder is read at most once even when it is missing
    ''' or the read throws.
    ''' </summary>
    Private _modelesVideauCharges As Boolean

    ''' <summary>
    ''' Apprend au contrôle de départ les couleurs propres du videau posé au centre du plateau,
    ''' c'est-à-dire celles qui se distinguent du fond de la bande.
    ''' </summary>
    Private Function ApprendreVideauAuDepart(warpFileName As String) As VideauBande
        ' Default "absent" result, returned as is by every early exit that does not set its own
        ' Detail.
        Dim bandeVideau = New VideauBande With {.Trouve = False, .Place = "absent", .Detail = ""}
        ' Clears any earlier learning first, so a failed attempt leaves nothing learned behind.
        EffacerVideauAppris()
        ' Learning needs a calibration with a positive slot height, because every size threshold
        ' below scales with it.
        If _warpCalibration Is Nothing OrElse _warpCalibration.SlotHeight <= 0 OrElse String.IsNullOrEmpty(warpFileName) OrElse Not WarpDisponible(warpFileName) Then
            bandeVideau.Detail = "apprentissage impossible (warp ou étalonnage absent)"
            Return bandeVideau
        End If
        Dim slotHeight = _warpCalibration.SlotHeight
        Try
            Using warp = LireWarp(warpFileName)
                If warp Is Nothing OrElse warp.Empty() Then Return bandeVideau
                Dim zoneVideau = GetZoneVideauRect(warp)
                ' Clips the videau zone to the image so the crop below cannot fall outside the
                ' warp.
                Dim zone = zoneVideau.Intersect(New OpenCvSharp.Rect(0, 0, warp.Width, warp.Height))
                ' Zones under 20 px on a side are too small for the 5x5 and 9x9 morphology and
                ' contour search.
                If zone.Width < 20 OrElse zone.Height < 20 Then Return bandeVideau
                Using crop As Mat = New Mat(warp, zone)
                    Using bande As Mat = New Mat(zone.Height, zone.Width, MatType.CV_8UC1, Scalar.All(0))
                        ' Bande centrée sur le centre du plateau : le videau au départ y est bien
                        ' centré, et ses couleurs y sont sans équivoque sur fond de bandeau.
                        Dim ecranCentreLocal = warp.Height / 2.0 - zone.Y
                        ' The central band reaches the centre tolerance plus 0.9 slot heights
                        ' either side; e.g. tolerance×height = 40 and slotHeight = 50 give 85, so
                        ' with a local centre at 400 rows 315 to 485 are searched.
                        Dim demiBande = ToleranceCentreVideau * warp.Height + 0.9 * slotHeight
                        Dim bandeHaut = Math.Max(0, CInt(ecranCentreLocal - demiBande))
                        Dim bandeBas = Math.Min(zone.Height - 1, CInt(ecranCentreLocal + demiBande))
                        ' Couleurs du fond de la bande hors de la bande centrale. Les couleurs des
                        ' dames ne servent PAS de fond : le videau peut chevaucher une dame, cette
                        ' dernière ne doit pas bannir ses pixels.
                        Dim boardBandBgr As New List(Of Vec3b)()
                        ' Samples every second row and column outside the central band, a quarter
                        ' of those pixels, to estimate the band's background colours.
                        For y As Integer = 0 To zone.Height - 1 Step 2
                            If y >= bandeHaut AndAlso y <= bandeBas Then Continue For
                            For x As Integer = 0 To zone.Width - 1 Step 2
                                boardBandBgr.Add(crop.At(Of Vec3b)(y, x))
                            Next
                        Next
                        ' Keeps up to four dominant background colours; only their colour part is
                        ' used, not their share.
                        Dim boardBandColors As List(Of Color) = CouleursDominantes(boardBandBgr, 4).Select(Function(c) c.Item1).ToList()
                        If boardBandColors.Count = 0 Then
                            bandeVideau.Detail = "apprentissage : bande trop petite hors du centre"
                            Return bandeVideau
                        End If
                        Dim texteBandeVide = String.Join(" / ", boardBandColors.Select(Function(c) TexteCouleur(c)))
                        For y As Integer = bandeHaut To bandeBas
                            For x As Integer = 0 To zone.Width - 1
                                Dim bgr As Vec3b = crop.At(Of Vec3b)(y, x)
                                ' DistanceCouleurProche takes R, G, B, hence Item2, Item1, Item0
                                ' of the BGR pixel; a pixel 40 or more away from the band colours
                                ' becomes foreground.
                                If DistanceCouleurProche(bgr.Item2, bgr.Item1, bgr.Item0, boardBandColors) >= 40.0 Then bande.Set(Of Byte)(y, x, 255)
                            Next
                        Next
                        ' Opening first removes specks smaller than 5x5, then closing with 9x9
                        ' fills small gaps such as dark digits inside the object; the reverse
                        ' order would fuse specks into blobs.
                        Using kernelOuverture As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New OpenCvSharp.Size(5, 5))
                            Using kernelFermeture As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New OpenCvSharp.Size(9, 9))
                                Cv2.MorphologyEx(bande, bande, MorphTypes.Open, kernelOuverture)
                                Cv2.MorphologyEx(bande, bande, MorphTypes.Close, kernelFermeture)
                            End Using
                        End Using
                        Dim contours As OpenCvSharp.Point()() = Nothing
                        Dim hierarchyDataVideau() As OpenCvSharp.HierarchyIndex = Nothing
                        ' External mode returns only outer contours, so holes left inside an
                        ' object do not become separate candidates.
                        Cv2.FindContours(bande, contours, hierarchyDataVideau, RetrievalModes.External, ContourApproximationModes.ApproxSimple)
                        ' Limits scale with slot height; e.g. slotHeight 40 gives a minimum side
                        ' of 12 px and a minimum envelope of 240 px².
                        Dim tailleGroupe = FacteurTailleGroupeVideau * slotHeight
                        Dim elementMin = 0.3 * slotHeight
                        Dim surfaceMinEnveloppe = 0.15 * slotHeight * slotHeight
                        Dim groupes = GroupesTachesVideauAppris(contours, DelaiDeBougeApresCoupBancSecondes, tailleGroupe, 0.15 * slotHeight)
                        Dim meilleurGroupe As (rectangleEnglobant As Rect, contour As OpenCvSharp.Point(), ratioCircularite As Double, surface As Double, nombreTaches As Integer) = Nothing
                        Dim trouveObjetCentral = False
                        Dim raisonsNonRetenues As New List(Of String)
                        ' Recherche d'un objet proche du centre avec une taille proche d'un videau.
                        For Each g In groupes
                            Dim centreYGroupe = g.rectangleEnglobant.Y + g.rectangleEnglobant.Height / 2.0
                            Dim raisonRejet = ""
                            ' Only the vertical distance to the board centre is checked;
                            ' horizontal position within the zone is not constrained here.
                            If Math.Abs(centreYGroupe - ecranCentreLocal) > ToleranceCentreVideau * warp.Height Then
                                raisonRejet = "hors du centre"
                            ElseIf g.rectangleEnglobant.Width < elementMin OrElse g.rectangleEnglobant.Height < elementMin Then
                                raisonRejet = "trop petit"
                            ElseIf g.surface < surfaceMinEnveloppe OrElse g.surface > SurfaceMaxEnveloppeVideau Then
                                raisonRejet = $"enveloppe {g.surface:F0} px hors de [{surfaceMinEnveloppe:F0} ; {SurfaceMaxEnveloppeVideau:F0}]"
                            ElseIf Not FormeVideauPlausible(g.rectangleEnglobant) Then
                                raisonRejet = "forme allongée"
                            End If
                            ' Every group is logged with its size and any rejection reason, so a
                            ' failure message shows why each candidate was dropped.
                            raisonsNonRetenues.Add($"objet {g.rectangleEnglobant.Width}x{g.rectangleEnglobant.Height}, enveloppe {g.surface:F0} px, {g.nombreTaches} tache(s)" & If(raisonRejet = "", "", " -> " & raisonRejet))
                            If raisonRejet = "" Then
                                ' The first accepted group is always taken; later ones replace it
                                ' only with a larger envelope surface.
                                If Not trouveObjetCentral OrElse g.surface > meilleurGroupe.surface Then
                                    meilleurGroupe = g
                                    trouveObjetCentral = True
                                End If
                            End If
                        Next
                        If Not trouveObjetCentral Then
                            bandeVideau.Detail = $"apprentissage : aucun objet de la taille d'un videau au centre (bande vide {texteBandeVide})" & If(raisonsNonRetenues.Count = 0, "", " — " & String.Join(" ; ", raisonsNonRetenues))
                            Return bandeVideau
                        End If
                        ' Pixels “propres” du videau : à l'intérieur de l'objet, distincts des couleurs de la bande.
                        Dim videauBgr As New List(Of Vec3b)()
                        ' The filled contour limits sampling to the chosen object itself, not its
                        ' bounding box.
                        Using masque As Mat = New Mat(zone.Height, zone.Width, MatType.CV_8UC1, Scalar.All(0))
                            ' Seuls les pixels intérieurs AU VRAI OBJET comptent : le rectangle
                            ' englobant d'un objet soudé au bord du cadre déborde du couloir central.
                            Cv2.FillPoly(masque, New OpenCvSharp.Point()() {meilleurGroupe.contour}, Scalar.All(255))
                            Dim box = meilleurGroupe.rectangleEnglobant
                            For y = box.Top To box.Bottom - 1
                                For x = box.Left To box.Right - 1
                                    ' A pixel counts only if it lies inside the contour and was
                                    ' also foreground in the band mask, so background showing
                                    ' through is excluded.
                                    If masque.At(Of Byte)(y, x) <> 0 AndAlso bande.At(Of Byte)(y, x) <> 0 Then videauBgr.Add(crop.At(Of Vec3b)(y, x))
                                Next
                            Next
                        End Using
                        ' Fewer than 200 object pixels are too few for reliable dominant colours.
                        If videauBgr.Count < 200 Then
                            bandeVideau.Detail = $"apprentissage : objet au centre trop pauvre en pixels ({videauBgr.Count})"
                            Return bandeVideau
                        End If
                        Dim raisonsCouleur As New List(Of String)()
                        Dim boardDamier1 = _warpCalibration.Checker.Player1Color
                        Dim boardDamier2 = _warpCalibration.Checker.Player2Color
                        ' Item2 of each dominant colour is its share of the object pixels, hence
                        ' the 0.12 test and the percent formatting.
                        For Each c In CouleursDominantes(videauBgr, 3)
                            Dim rc = c.Item1
                            Dim r As Integer = rc.R
                            Dim v As Integer = rc.G
                            Dim rleu As Integer = rc.B
                            ' Luminance with the Rec. 601 weights, compared below with
                            ' ToleranceCouleurVideauBande.
                            Dim luminance = 0.299 * r + 0.587 * v + 0.114 * rleu
                            Dim raisonRejet = ""
                            ' Couleur trop rare parmi les pixels intérieurs : probablement du bruit
                            ' ou un reflet.
                            If c.Item2 < 0.12 Then
                                raisonRejet = "trop rare"
                            ElseIf luminance < ToleranceCouleurVideauBande AndAlso Math.Max(r, Math.Max(v, rleu)) - Math.Min(r, Math.Min(v, rleu)) < 40 Then
                                raisonRejet = "sombre et grise (chiffres, ombre)"
                            ElseIf DistanceCouleurProche(r, v, rleu, boardBandColors) < 40.0 Then
                                raisonRejet = "proche de la bande"
                            End If
                            ' A kept colour within 40 of either player's checker colour sets
                            ' _videauApprisExigeChiffres, which makes localisation demand at least
                            ' 5% dark pixels to tell the object from a checker.
                            Dim nearBoarColorNoeud =
                                raisonRejet = "" AndAlso ((DistanceCouleur(r, v, rleu, boardDamier1) < 40.0) OrElse DistanceCouleur(r, v, rleu, boardDamier2) < 40.0)
                            If nearBoarColorNoeud Then _videauApprisExigeChiffres = True
                            raisonsCouleur.Add($"{TexteCouleur(rc)} ({c.Item2:P0})" & If(raisonRejet <> "", " écartée : " & raisonRejet, If(nearBoarColorNoeud, " gardée (proche des dames : chiffres exigés)", " gardée")))
                            ' Only colours with no rejection reason are learned; rejected ones
                            ' appear only in the log text.
                            If raisonRejet = "" Then _couleursVideauAppris.Add(rc)
                        Next
                        If _couleursVideauAppris.Count = 0 Then
                            bandeVideau.Detail = $"apprentissage : objet {meilleurGroupe.rectangleEnglobant.Width}x{meilleurGroupe.rectangleEnglobant.Height} au centre, mais aucune couleur propre " & $"(bande vide {texteBandeVide}) — {String.Join(", ", raisonsCouleur)}"
                            Return bandeVideau
                        End If
                        ' Background colours are stored too, because localisation accepts a pixel
                        ' only if it is closer to a learned colour than to these.
                        _fondsBandeVideauAppris.AddRange(boardBandColors)
                        ' Validation: the freshly learned colours must find an object in this same
                        ' warp, and it must be placed "centre".
                        bandeVideau = LocaliserVideauBandeApprisImage(warp)
                        If bandeVideau.Trouve AndAlso bandeVideau.Place = "centre" Then
                            ' La surface du videau retrouvé au départ devient la valeur de
                            ' référence pendant la partie.
                            _surfaceVideauApprise = bandeVideau.Surface
                            ' Called only after validation; its board colours appear in the log
                            ' through _fondsPlateauVideauAppris.
                            ApprendreCouleursPlateau(warp)
                            Dim details = $"videau appris au contrôle de départ : couleurs {String.Join(", ", raisonsCouleur)} ; " &
                                   $"objet {bandeVideau.Largeur}x{bandeVideau.Hauteur}, enveloppe {bandeVideau.Surface} px, bande vide {texteBandeVide} ; " &
                                   $"plateau {String.Join(" / ", _fondsPlateauVideauAppris.Select(Function(c) TexteCouleur(c)))}"
                            bandeVideau.Detail = $"{details} ; {bandeVideau.Detail}"
                            JournaliserEvenement($"Contrôle de départ : {details}.")
                        Else
                            ' La couleur fraîchement apprise ne retrouve pas l'objet : doute sur
                            ' les pixels récupérés, l'apprentissage n'est pas validé.
                            bandeVideau.Detail = $"apprentissage : couleurs {String.Join(", ", raisonsCouleur)}, mais l'objet n'est pas retrouvé au centre avec elles — {bandeVideau.Detail}"
                            ' Unvalidated colours are discarded so later localisation reports
                            ' "rien d'appris" rather than using them.
                            EffacerVideauAppris()
                            bandeVideau = New VideauBande With {.Trouve = False, .Place = "absent", .Detail = bandeVideau.Detail}
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any exception clears partial learning and reports the message in Detail.
            EffacerVideauAppris()
            bandeVideau = New VideauBande With {.Trouve = False, .Place = "absent", .Detail = "apprentissage : " & ex.Message}
        End Try
        Return bandeVideau
    End Function

    ''' <summary>
    ''' Reads the warp file and delegates to LocaliserVideauBandeApprisImage; the Using block
    ''' disposes the image after the result is built.
    ''' </summary>
    Private Function LocaliserVideauBandeAppris(warpFileName As String) As VideauBande
        Dim bandeVideau = New VideauBande With {.Trouve = False, .Place = "absent", .Detail = "videau appris : warp absent"}
        If String.IsNullOrEmpty(warpFileName) OrElse Not WarpDisponible(warpFileName) Then Return bandeVideau
        Using src = LireWarp(warpFileName)
            If src Is Nothing OrElse src.Empty() Then Return bandeVideau
            Return LocaliserVideauBandeApprisImage(src)
        End Using
    End Function

    ''' <summary>
    ''' Retrouve le videau dans la bande à partir des couleurs apprises au contrôle de départ.
    ''' </summary>
    Private Function LocaliserVideauBandeApprisImage(img As Mat) As VideauBande
        Dim bandeVideau = New VideauBande With {.Trouve = False, .Place = "absent", .Detail = ""}
        ' Without learned colours or a usable slot height, nothing can be searched.
        If _couleursVideauAppris.Count = 0 OrElse _warpCalibration Is Nothing OrElse _warpCalibration.SlotHeight <= 0 Then
            bandeVideau.Detail = "videau appris : rien d'appris"
            Return bandeVideau
        End If
        Dim slotHeight = _warpCalibration.SlotHeight
        Dim zone = GetZoneVideauRect(img).Intersect(New OpenCvSharp.Rect(0, 0, img.Width, img.Height))
        If zone.Width < 20 OrElse zone.Height < 20 Then
            bandeVideau.Detail = "videau appris : bande vide"
            Return bandeVideau
        End If
        ' Arrays are taken once, before the per-pixel loop that reads them for every pixel.
        Dim coulVideau = _couleursVideauAppris.ToArray()
        Dim coulFond = _fondsBandeVideauAppris.ToArray()
        Using crop As Mat = New Mat(img, zone)
            Using gris As New Mat()
                Cv2.CvtColor(crop, gris, ColorConversionCodes.BGR2GRAY)
                Using masque As Mat = New Mat(zone.Height, zone.Width, MatType.CV_8UC1, Scalar.All(0))
                    For y As Integer = 0 To zone.Height - 1
                        For x As Integer = 0 To zone.Width - 1
                            Dim bgr As Vec3b = crop.At(Of Vec3b)(y, x)
                            Dim distVideau = DistanceCouleurProche(bgr.Item2, bgr.Item1, bgr.Item0, coulVideau)
                            ' A pixel is kept when it is within 50 of a learned colour and
                            ' strictly closer to it than to the band background; e.g. 30 against
                            ' 45 is kept, 30 against 25 is not.
                            If distVideau <= 50.0 AndAlso distVideau < DistanceCouleurProche(bgr.Item2, bgr.Item1, bgr.Item0, coulFond) Then masque.Set(Of Byte)(y, x, 255)
                        Next
                    Next
                    Using kernelOuverture As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New OpenCvSharp.Size(5, 5)), kernelFermeture As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New OpenCvSharp.Size(9, 9))
                        Cv2.MorphologyEx(masque, masque, MorphTypes.Open, kernelOuverture)
                        Cv2.MorphologyEx(masque, masque, MorphTypes.Close, kernelFermeture)
                    End Using
                    Dim contours As OpenCvSharp.Point()() = Nothing
                    Dim hierarchyDataVideau() As OpenCvSharp.HierarchyIndex = Nothing
                    Cv2.FindContours(masque, contours, hierarchyDataVideau, RetrievalModes.External, ContourApproximationModes.ApproxSimple)
                    Dim tailleGroupe = FacteurTailleGroupeVideau * slotHeight
                    Dim elementMin = 0.3 * slotHeight
                    Dim surfaceMinEnveloppe = 0.15 * slotHeight * slotHeight
                    Dim surfaceVideauMin As Double
                    Dim surfaceVideauMax As Double
                    ' With a learned surface the accepted envelope is relative; e.g. 2000 px²
                    ' allows 1000 to 3600. Without one, the absolute limits are used.
                    If _surfaceVideauApprise > 0 Then
                        surfaceVideauMin = 0.5 * _surfaceVideauApprise
                        surfaceVideauMax = 1.8 * _surfaceVideauApprise
                    Else
                        surfaceVideauMin = surfaceMinEnveloppe
                        surfaceVideauMax = SurfaceMaxEnveloppeVideau
                    End If
                    Dim groupes = GroupesTachesVideauAppris(contours, 150, tailleGroupe, 0.15 * slotHeight)
                    Dim raisonsNonRetenues As New List(Of String)()
                    Dim meilleureDiffSurface As Double = Double.MaxValue
                    For Each g In groupes
                        ' Centres are shifted by the zone offset into full-image coordinates,
                        ' which PlaceDansBande and MemoriserModeleVideau rely on.
                        Dim cx = zone.X + g.rectangleEnglobant.X + g.rectangleEnglobant.Width / 2.0
                        Dim cy = zone.Y + g.rectangleEnglobant.Y + g.rectangleEnglobant.Height / 2.0
                        ' Part des pixels sombres (chiffres) à l'intérieur de l'objet.
                        Dim fractionCouleurVideau As Double = 0
                        Using enveloppe As Mat = New Mat(zone.Height, zone.Width, MatType.CV_8UC1, Scalar.All(0))
                            Using measure As Mat = New Mat()
                                Using objetReel As Mat = New Mat()
                                    Cv2.FillPoly(enveloppe, New OpenCvSharp.Point()() {g.contour}, Scalar.All(255))
                                    Dim nbObjet As Integer = Cv2.CountNonZero(enveloppe)
                                    If nbObjet > 0 Then
                                        ' BinaryInv marks pixels not brighter than the threshold,
                                        ' so the fraction is dark pixels inside the contour over
                                        ' its filled area; e.g. 120 of 2000 gives 6%.
                                        Cv2.Threshold(gris, measure, ToleranceCouleurVideauBande, 255, ThresholdTypes.BinaryInv)
                                        Cv2.BitwiseAnd(measure, enveloppe, objetReel)
                                        fractionCouleurVideau = Cv2.CountNonZero(objetReel) / nbObjet
                                    End If
                                End Using
                            End Using
                        End Using
                        Dim fractionCouleurVideauAbsolue = fractionCouleurVideau
                        ' The larger of the absolute dark fraction and the first item of
                        ' FractionChiffresRelatifsTache is used; the absolute one is kept only for
                        ' the log.
                        fractionCouleurVideau = Math.Max(fractionCouleurVideau, FractionChiffresRelatifsTache(gris, g.contour, -1).Item1)
                        Dim fractionMinimale = 0.05
                        Dim raisonRejet = ""
                        If g.rectangleEnglobant.Width < elementMin OrElse g.rectangleEnglobant.Height < elementMin Then
                            raisonRejet = "trop petit"
                        ElseIf g.surface < surfaceVideauMin OrElse g.surface > surfaceVideauMax Then
                            raisonRejet = $"enveloppe hors de [{surfaceVideauMin:F0} ; {surfaceVideauMax:F0}]"
                        ElseIf Not FormeVideauPlausible(g.rectangleEnglobant) Then
                            raisonRejet = "forme allongée"
                        ElseIf _videauApprisExigeChiffres AndAlso fractionCouleurVideau < fractionMinimale Then
                            raisonRejet = $"pas de chiffres ({fractionCouleurVideau:P0} < {fractionMinimale:P0}, couleur proche des dames : pile de sorties ?)"
                        End If
                        raisonsNonRetenues.Add($"objet appris ({cx:F0};{cy:F0}) {g.rectangleEnglobant.Width}x{g.rectangleEnglobant.Height}, enveloppe {g.surface:F0} px, " & $"{g.nombreTaches} tache(s), chiffres {fractionCouleurVideau:P0} (absolus {fractionCouleurVideauAbsolue:P0})" & If(raisonRejet = "", " -> VIDEAU", " -> non retenu : " & raisonRejet))
                        ' Retient l'objet dont l'enveloppe est la plus proche de la surface apprise,
                        ' à défaut le plus grand.
                        If raisonRejet = "" Then
                            Dim diffSurface As Double
                            ' The absolute log ratio treats double and half the learned surface
                            ' alike (both about 0.69); without a reference, the negative surface
                            ' makes the largest object win.
                            If _surfaceVideauApprise > 0 Then diffSurface = Math.Abs(Math.Log(g.surface / _surfaceVideauApprise)) Else diffSurface = -g.surface
                            ' meilleureDiffSurface starts at Double.MaxValue, so the first
                            ' accepted group is always recorded.
                            If diffSurface < meilleureDiffSurface Then
                                meilleureDiffSurface = diffSurface
                                bandeVideau.Trouve = True
                                bandeVideau.X = cx
                                bandeVideau.Y = cy
                                bandeVideau.Surface = CInt(g.surface)
                                bandeVideau.FractionChiffres = fractionCouleurVideau
                                bandeVideau.Largeur = g.rectangleEnglobant.Width
                                bandeVideau.Hauteur = g.rectangleEnglobant.Height
                            End If
                        End If
                    Next
                    ' Place is computed only when something was found; otherwise it stays
                    ' "absent".
                    If bandeVideau.Trouve Then bandeVideau.Place = PlaceDansBande(bandeVideau.Y, img.Height)
                    Dim details = If(raisonsNonRetenues.Count = 0, "aucun objet des couleurs apprises", String.Join(" ; ", raisonsNonRetenues))
                    bandeVideau.Detail = $"{details} [videau appris : {String.Join(", ", coulVideau.Select(Function(c) TexteCouleur(c)))}, tolérance 50]"
                    ' Mesuree is set even when nothing is found, which separates a completed
                    ' search from the early exits.
                    bandeVideau.Mesuree = True
                    bandeVideau.NombreTaches = groupes.Count
                End Using
            End Using
        End Using
        Return bandeVideau
    End Function

    ''' <summary>
    ''' Face du videau : une valeur de 1 ou moins correspond à la face 64.
    ''' </summary>
    Private Shared Function FaceVideau(valeur As Integer) As Integer
        ' Values of 1 or less map to 64; e.g. 0 gives 64, 8 gives 8.
        If valeur <= 1 Then
            Return 64
        Else
            Return valeur
        End If
    End Function

    Private Shared Function DossierModelesVideau() As String
        ' Templates live in a "Videau" subfolder of the calibration profile directory.
        Return Path.Combine(CalibrationProfileStore.GetProfileDirectory(), "Videau")
    End Function

    Private Sub ChargerModelesVideau()
        If Not _modelesVideauCharges Then
            _modelesVideauCharges = True
            Try
                Dim dossier = DossierModelesVideau()
                If Not Directory.Exists(dossier) Then
                    Return
                End If
                ' Each face is looked up as face_{n}.png; missing files are skipped and the others
                ' still load.
                Dim faces As Integer() = {2, 4, 8, 16, TailleIconeFemtoSousMenu, 64}
                For Each face As Integer In faces
                    Dim chemin = Path.Combine(dossier, $"face_{face}.png")
                    If File.Exists(chemin) Then
                        ' Templates are read in grayscale, matching the grayscale templates
                        ' MemoriserModeleVideau writes.
                        Dim modele As Mat = Cv2.ImRead(chemin, ImreadModes.Grayscale)
                        If modele IsNot Nothing AndAlso Not modele.Empty() Then
                            _modelesVideau(face) = modele
                            _sourceModelesVideau(face) = "disque"
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub MemoriserModeleVideau(src As Mat, bande As VideauBande, face As Integer, warpFileName As String)
        If src IsNot Nothing AndAlso Not src.Empty() AndAlso bande.Trouve Then
            ' The template is a square whose side is the larger object dimension, and at least 16
            ' px.
            Dim cote = Math.Max(bande.Largeur, bande.Hauteur)
            If cote >= 16 Then
                ' Square centred on the found centre; e.g. X 300, Y 120, side 40 gives the
                ' rectangle 280,100,40,40.
                Dim cadre = New Rect(CInt(bande.X) - cote \ 2, CInt(bande.Y) - cote \ 2, cote, cote)
                cadre = cadre.Intersect(New Rect(0, 0, src.Width, src.Height))
                ' If clipping to the image removes more than 10% of either side (under 36 px for a
                ' side of 40), no template is stored.
                If Not (cadre.Width < cote * 0.9) AndAlso Not (cadre.Height < cote * 0.9) Then
                    Dim modele As New Mat()
                    Using extrait As New Mat(src, cadre)
                        Cv2.CvtColor(extrait, modele, ColorConversionCodes.BGR2GRAY)
                    End Using
                    ' The replaced template is disposed here because the dictionary owns it.
                    Dim ancien As Mat = Nothing
                    If _modelesVideau.TryGetValue(face, ancien) AndAlso ancien IsNot Nothing Then
                        ancien.Dispose()
                    End If
                    _modelesVideau(face) = modele
                    ' A Nothing file name gives an empty source label instead of failing.
                    Dim source = Path.GetFileNameWithoutExtension(If(warpFileName, ""))
                    _sourceModelesVideau(face) = source
                    ' Disk errors are ignored; the in-memory template has already been replaced
                    ' either way.
                    Try
                        Dim dossier = DossierModelesVideau()
                        Directory.CreateDirectory(dossier)
                        Cv2.ImWrite(Path.Combine(dossier, $"face_{face}.png"), modele)
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a new Mat that the caller must dispose; the blur buffer is released here.
    ''' </summary>
    Private Shared Function ContoursVideau(gris As Mat) As Mat
        Dim flou As New Mat()
        Dim bords As New Mat()
        ' A 3x3 Gaussian blur damps pixel noise before Canny with thresholds 50/150, aperture 3
        ' and the L1 gradient.
        Cv2.GaussianBlur(gris, flou, New OpenCvSharp.Size(3, 3), 0, 0, BorderTypes.Reflect101)
        Cv2.Canny(flou, bords, 50, 150, 3, False)
        flou.Dispose()
        Using noyau As Mat = Cv2.GetStructuringElement(MorphShapes.Rect, New OpenCvSharp.Size(3, 3))
            ' Dilating with a 3x3 rectangle thickens edges by one pixel so edge maps still overlap
            ' after small shifts.
            Cv2.Dilate(bords, bords, noyau)
        End Using
        Return bords
    End Function

End Class
