' Finds and tracks the doubling cube on the rectified board photo, and keeps the cube state needed
' to undo a cube take. LocaliserVideauParChangement compares cube-colour masks of the photo saved
' before the last move with the current warp to find a newly appeared cube-coloured blob inside
' the calibrated frame areas; PositionDeSurPlateau turns a photo position into a board point
' marker. VideauAQuitteSaPosition decides whether the cube moved, first from changed pixels and
' then from the colour references. DamesImmobilesSurLaPhoto and DesImmobilesDepuisPhotoPrecedente
' compare checkers and dice with the board model and the previous detection.
' MemoriserAvantPresentation must run before MemoriserPriseAnnulable, which copies the snapshot it
' takes.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    ' Photo prise juste avant le dernier coup à l'écran : sert à localiser le
    ' videau par changement de pixels (cf. LocaliserVideauParChangement).

    ' Gestion du videau perdu :
    ' - _presentationRefuseePour : le joueur pour qui une présentation du
    '   videau a été refusée (cf. PresentationIgnoreeApresRefus).
    ' - _priseAnnulable*, _placeVideauAvantPresentation, _videauValeurAvantPresentation,
    '   _videauProprietaireAvantPresentation : l'état du videau mémorisé juste
    '   avant la présentation, pour la prise annulable (cf.
    '   MemoriserAvantPresentation et MemoriserPriseAnnulable).
    Private _presentationRefuseePour As PlayerColor
    ''' <summary>
    ''' Snapshot taken by MemoriserAvantPresentation; MemoriserPriseAnnulable records nothing while
    ''' it is Nothing.
    ''' </summary>
    Private _notationAvantPresentation As InstantaneNotation
    Private _placeVideauAvantPresentation As String
    Private _videauValeurAvantPresentation As Integer
    Private _videauProprietaireAvantPresentation As String
    Private _priseAnnulableDoubleur As PlayerColor
    Private _priseAnnulableNotation As InstantaneNotation
    Private _priseAnnulablePlace As String
    Private _priseAnnulableValeur As Integer
    Private _priseAnnulableProprietaire As String
    ''' <summary>
    ''' These three counts are the sizes of lvMoves.Items, _gameLines and _lignesXgidCoups at the
    ''' moment MemoriserPriseAnnulable records a take.
    ''' </summary>
    Private _priseAnnulableNombreLignes As Integer
    Private _priseAnnulableNombreLignesMat As Integer
    Private _priseAnnulableNombreLignesXgid As Integer
    Private _priseAnnulableEnAttente As String
    ''' <summary>
    ''' Used by VideauAQuitteSaPosition only when the pixel-change count is unavailable and the
    ''' board shows the cube in the centre.
    ''' </summary>
    Private _videauHorsZoneNeutre As Boolean

    ' Résultat brut de la dernière vérification du plateau, conservé pour
    ' fournir la position des dames vue sur la photo (cf. EcartDamesPhotoPlateau).
    Private _zonesDerniereVerificationVideau As List(Of CheckerDetector.ZoneDetectionResult)

    ' Repère du videau lu sur les photos : nombre de pixels de la couleur du
    ' cube et position de leur centre.
    '   _couleurVideauReference  là où le videau a été vu en référence ;
    '   _couleurVideauPhoto      sur la photo de la vérification suivante ;
    '                            un écart de position trop grand est le signe
    '                            que le videau a été déplacé (cf.
    '                            VideauDeplaceSelonCouleur).
    Private _couleurVideauReference As (Pixels As Integer, X As Double, Y As Double)?
    ''' <summary>
    ''' If this or the reference has no value, VideauDeplaceSelonCouleur reports the cube as moved.
    ''' </summary>
    Private _couleurVideauPhoto As (Pixels As Integer, X As Double, Y As Double)?

    ' Notation capturée juste avant le dernier coup (avant son animation et
    ' sa détection) pour transmettre au moteur l'état pré-mouvement attendu
    ' par XGID.

    ' Surface maximale (en pixels) d'une tache retenue comme videau lorsque la
    ' surface de référence du videau n'est pas connue.
    ' Private Const SurfaceMaxEnveloppeVideau As Double = 15000.0

    Private Function PositionDeSurPlateau(cx As Double, cy As Double, valeur As Integer) As BoardPanel.MarqueDeDepart?
        ' Picks the detection zone nearest to (cx, cy), using the axis-aligned box around the
        ' zone's four corners. The distance is dx + dy, and it is 0 inside the box. Example: a
        ' point at (100, 50) and a box spanning x 120–160 and y 40–200 gives dx = 20, dy = 0, so
        ' the distance is 20. The strict < keeps the lower zone number on ties.
        Dim meilleureZone As Integer = 0
        Dim meilleureDistance As Double = Double.MaxValue
        For zone As Integer = 1 To 24
            Dim r As WarpRectangle = GetDetectionZone(zone)
            Dim minX As Double = Math.Min(Math.Min(r.P1.X, r.P2.X), Math.Min(r.P3.X, r.P4.X))
            Dim maxX As Double = Math.Max(Math.Max(r.P1.X, r.P2.X), Math.Max(r.P3.X, r.P4.X))
            Dim minY As Double = Math.Min(Math.Min(r.P1.Y, r.P2.Y), Math.Min(r.P3.Y, r.P4.Y))
            Dim maxY As Double = Math.Max(Math.Max(r.P1.Y, r.P2.Y), Math.Max(r.P3.Y, r.P4.Y))
            Dim dx As Double = If(cx < minX, minX - cx, If(cx > maxX, cx - maxX, 0.0))
            Dim dy As Double = If(cy < minY, minY - cy, If(cy > maxY, cy - maxY, 0.0))
            If dx + dy < meilleureDistance Then
                meilleureDistance = dx + dy
                meilleureZone = zone
            End If
        Next
        ' Zone 0 remains only if no zone distance came out below Double.MaxValue.
        If meilleureZone = 0 Then
            Return Nothing
        End If

        Dim rect As WarpRectangle = GetDetectionZone(meilleureZone)
        Dim gauche As Double = Math.Min(Math.Min(rect.P1.X, rect.P2.X), Math.Min(rect.P3.X, rect.P4.X))
        Dim droite As Double = Math.Max(Math.Max(rect.P1.X, rect.P2.X), Math.Max(rect.P3.X, rect.P4.X))
        Dim haut As Double = Math.Min(Math.Min(rect.P1.Y, rect.P2.Y), Math.Min(rect.P3.Y, rect.P4.Y))
        Dim bas As Double = Math.Max(Math.Max(rect.P1.Y, rect.P2.Y), Math.Max(rect.P3.Y, rect.P4.Y))
        ' With no calibrated slot height, the fallback divides the zone box height into five
        ' slots.
        Dim hauteurSlot As Double = _warpCalibration.HauteurSlotZone(meilleureZone)
        If hauteurSlot <= 0 Then
            hauteurSlot = (bas - haut) / 5
        End If
        If hauteurSlot <= 0 Then
            Return Nothing
        End If

        ' Counts slots from the board edge: zones above 12 measure downward from the top of the
        ' box, the others upward from the bottom. Negative values are clamped to 0, but there is
        ' no upper cap. Example: zone 5, bas = 400, cy = 340, slot 40 gives (400 − 340) / 40 =
        ' 1.5.
        Dim damesDepuisBord As Double = Math.Max(0.0, If(meilleureZone > 12, (cy - haut) / hauteurSlot, (bas - cy) / hauteurSlot))
        ' Horizontal position across the zone, clamped to 0..1. The width is at least 1 to avoid
        ' dividing by zero.
        Dim fraction As Double = Math.Max(0.0, Math.Min(1.0, (cx - gauche) / Math.Max(1.0, droite - gauche)))
        Dim pointJeu As Integer = ZoneJeuCamera(meilleureZone)
        Dim pointVoisin As Integer
        ' The reference neighbour is point + 1, except for 12 and 24, which use point − 1.
        Select Case pointJeu
            Case 12, 24
                pointVoisin = pointJeu - 1
            Case Else
                pointVoisin = pointJeu + 1
        End Select
        Dim rectVoisin As WarpRectangle = GetDetectionZone(ZoneJeuCamera(pointVoisin))
        ' True when the neighbour's box centre lies to the right exactly when its point number is
        ' higher, meaning point numbers grow left to right here. Otherwise the fraction is
        ' mirrored (0.3 becomes 0.7), so FractionVersCroissant always measures toward increasing
        ' point numbers.
        Dim memeSens As Boolean = ((Math.Min(Math.Min(rectVoisin.P1.X, rectVoisin.P2.X), Math.Min(rectVoisin.P3.X, rectVoisin.P4.X)) + Math.Max(Math.Max(rectVoisin.P1.X, rectVoisin.P2.X), Math.Max(rectVoisin.P3.X, rectVoisin.P4.X))) / 2 > (gauche + droite) / 2) = (pointVoisin > pointJeu)
        Return New BoardPanel.MarqueDeDepart With {
            .Point = pointJeu,
            .FractionVersCroissant = If(memeSens, fraction, 1 - fraction),
            .DamesDepuisBord = damesDepuisBord,
            .Valeur = valeur
        }
    End Function

    ''' <summary>
    ''' Returns a new 8-bit mask that the caller must dispose. A pixel is 255 when its BGR Euclidean
    ''' distance to the cube colour is at most the tolerance (BinaryInv keeps values not above the
    ''' threshold) and is strictly smaller than its distance to the background colour. The
    ''' temporaries are disposed by the Using blocks even on the early Return.
    ''' </summary>
    Private Shared Function MasqueCouleurVideau(img As Mat, cube As Color, fond As Color, tolerance As Double) As Mat
        Using flottant As New Mat()
            Using distanceCube As New Mat()
                Using distanceFond As New Mat()
                    Using procheCube As New Mat()
                        Using plusProcheDuCube As New Mat()
                            ' Float data lets the subtraction go negative and keeps the squares
                            ' from saturating as they would in 8-bit.
                            img.ConvertTo(flottant, MatType.CV_32FC3)
                            DistanceCouleurImage(flottant, cube, distanceCube)
                            DistanceCouleurImage(flottant, fond, distanceFond)
                            Cv2.Threshold(distanceCube, procheCube, tolerance, 255, ThresholdTypes.BinaryInv)
                            Cv2.Compare(distanceCube, distanceFond, plusProcheDuCube, CmpTypes.LT)
                            Dim masque As New Mat()
                            procheCube.ConvertTo(masque, MatType.CV_8UC1)
                            Cv2.BitwiseAnd(masque, plusProcheDuCube, masque)
                            Return masque
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Writes into distance the per-pixel Euclidean distance to c. The Scalar is built in B, G, R
    ''' order to match the Mat's channel layout. Example: pixel (B, G, R) = (10, 20, 30) against
    ''' black gives √(100 + 400 + 900) ≈ 37.4.
    ''' </summary>
    Private Shared Sub DistanceCouleurImage(flottant As Mat, c As Color, distance As Mat)
        Using ecart As New Mat()
            Using carre As New Mat()
                Cv2.Subtract(flottant, New Scalar(c.B, c.G, c.R), ecart)
                Cv2.Multiply(ecart, ecart, carre)
                Dim canaux As Mat() = Cv2.Split(carre)
                Try
                    Using somme As New Mat()
                        Cv2.Add(canaux(0), canaux(1), somme)
                        Cv2.Add(somme, canaux(2), somme)
                        Cv2.Sqrt(somme, distance)
                    End Using
                Finally
                    ' Cv2.Split returns new Mats; the Finally disposes them even if Add or Sqrt
                    ' throws.
                    For Each canal As Mat In canaux
                        canal.Dispose()
                    Next
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Trouve, Place and Detail are always filled in. Detail is a readable trace of every blob
    ''' considered and its verdict, including each early exit.
    ''' </summary>
    Private Function LocaliserVideauParChangement(warpFileName As String) As VideauBande
        Dim resultat As VideauBande = Nothing
        resultat.Trouve = False
        resultat.Place = "absent"
        resultat.Detail = ""
        If _warpCalibration Is Nothing OrElse Not _warpCalibration.IsCalibratedCube Then
            resultat.Detail = "videau ou cadres non calibrés"
            Return resultat
        End If

        Dim photoAvant As Mat = Nothing
        Dim nomPhotoAvant As String = ""
        ' Cloning inside the lock gives this method its own copy, disposed by the Using below. A
        ' later replacement of _photoAvantCoup under the same lock therefore cannot affect this
        ' analysis.
        SyncLock _verrouPhotoAvantCoup
            If _photoAvantCoup IsNot Nothing AndAlso Not _photoAvantCoup.Empty() Then
                photoAvant = _photoAvantCoup.Clone()
                nomPhotoAvant = Path.GetFileName(_photoAvantCoupNom)
            End If
        End SyncLock
        If photoAvant Is Nothing Then
            resultat.Detail = "pas de photo d'avant le coup"
            Return resultat
        End If

        Dim couleurCube As Color = _warpCalibration.CubeColor
        Dim tolerance As Double = ToleranceCouleurVideauBande
        Dim distancesVoisines As New List(Of Double)()
        If _warpCalibration.IsCalibratedBordure Then
            distancesVoisines.Add(DistanceCouleur(couleurCube.R, couleurCube.G, couleurCube.B, _warpCalibration.BordureColor))
        End If
        If _warpCalibration.IsCalibratedFond Then
            distancesVoisines.Add(DistanceCouleur(couleurCube.R, couleurCube.G, couleurCube.B, _warpCalibration.FondColor))
        End If
        If distancesVoisines.Count > 0 Then
            ' Caps the tolerance at the smallest distance from the cube colour to the calibrated
            ' border or background colour, with 20 as the floor. Example: default 60 with a
            ' background distance of 35 gives 35; a distance of 10 gives 20.
            tolerance = Math.Max(20.0, Math.Min(tolerance, distancesVoisines.Min()))
        End If
        ' Blob area range. Example: a reference area of 4000 gives min = max(2500, 2000) = 2500
        ' and max = 6400; a reference of 8000 gives 4000 to 12800.
        Dim surfaceMin As Double = If(_surfaceVideauReference > 0, Math.Max(2500.0, 0.5 * _surfaceVideauReference), 2500.0)
        Dim surfaceMax As Double = If(_surfaceVideauReference > 0, 1.6 * _surfaceVideauReference, SurfaceMaxEnveloppeVideau)

        Try
            ' Binding the clone here disposes it on every exit path below, including the early
            ' returns.
            Using photoAvant
                Using warp As Mat = LireWarp(warpFileName)
                    If warp Is Nothing OrElse warp.Empty() Then
                        resultat.Detail = "warp illisible"
                        Return resultat
                    End If
                    ' The masks are combined pixel by pixel, so both images must have the same
                    ' dimensions.
                    If photoAvant.Width <> warp.Width OrElse photoAvant.Height <> warp.Height Then
                        resultat.Detail = "photo d'avant le coup d'une autre taille"
                        Return resultat
                    End If

                    Dim couleurFond As Color
                    If _warpCalibration.IsCalibratedFond Then
                        couleurFond = _warpCalibration.FondColor
                    Else
                        ' Without a calibrated background, the warp's mean colour is used. The
                        ' Scalar holds B, G, R in Val0..Val2, hence the reordering into
                        ' FromArgb(R, G, B).
                        Dim moyenne As Scalar = Cv2.Mean(warp)
                        couleurFond = Color.FromArgb(CInt(moyenne.Val2), CInt(moyenne.Val1), CInt(moyenne.Val0))
                    End If

                    Using masqueApres As Mat = MasqueCouleurVideau(warp, couleurCube, couleurFond, tolerance)
                        Using masqueAvant As Mat = MasqueCouleurVideau(photoAvant, couleurCube, couleurFond, tolerance)
                            Using horsAvant As New Mat()
                                Using masqueCadres As New Mat(warp.Rows, warp.Cols, MatType.CV_8UC1, Scalar.All(0))
                                    Using nouveau As New Mat()
                                        Using gris As New Mat()
                                            Using noyau As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New OpenCvSharp.Size(7, 7))
                                                ' Widens the before-move mask so cube-coloured
                                                ' objects that were already present, and shifted
                                                ' slightly or only at their edges, are not counted
                                                ' as new.
                                                Cv2.Dilate(masqueAvant, masqueAvant, noyau)
                                            End Using
                                            Cv2.BitwiseNot(masqueAvant, horsAvant)

                                            Dim image As New Rect(0, 0, warp.Width, warp.Height)
                                            ' Frame zones are handled in pairs (0, 1) and (2, 3).
                                            ' The union box of each pair, clipped to the image, is
                                            ' filled in masqueCadres. A pair is skipped if either
                                            ' frame has no positive size.
                                            Dim pairesCadres As Integer()() = {New Integer() {0, 1}, New Integer() {2, 3}}
                                            For Each paire As Integer() In pairesCadres
                                                Dim cadreA As RectangleF = _warpCalibration.CadreZone(paire(0))
                                                Dim cadreB As RectangleF = _warpCalibration.CadreZone(paire(1))
                                                If Not (cadreA.Width <= 0) AndAlso Not (cadreA.Height <= 0) AndAlso Not (cadreB.Width <= 0) AndAlso Not (cadreB.Height <= 0) Then
                                                    Dim gauche As Integer = CInt(Math.Floor(Math.Min(cadreA.Left, cadreB.Left)))
                                                    Dim haut As Integer = CInt(Math.Floor(Math.Min(cadreA.Top, cadreB.Top)))
                                                    Dim droite As Integer = CInt(Math.Ceiling(Math.Max(cadreA.Right, cadreB.Right)))
                                                    Dim bas As Integer = CInt(Math.Ceiling(Math.Max(cadreA.Bottom, cadreB.Bottom)))
                                                    Dim zoneCadres As Rect = New Rect(gauche, haut, droite - gauche, bas - haut).Intersect(image)
                                                    If zoneCadres.Width > 0 AndAlso zoneCadres.Height > 0 Then
                                                        Cv2.Rectangle(masqueCadres, zoneCadres, Scalar.All(255), -1)
                                                    End If
                                                End If
                                            Next

                                            ' New pixels are cube-coloured now, not cube-coloured
                                            ' before, and inside a frame area.
                                            Cv2.BitwiseAnd(masqueApres, horsAvant, nouveau)
                                            Cv2.BitwiseAnd(nouveau, masqueCadres, nouveau)
                                            Using ouverture As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New OpenCvSharp.Size(5, 5))
                                                Using fermeture As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New OpenCvSharp.Size(9, 9))
                                                    ' The opening removes isolated specks, then the
                                                    ' larger closing fills small gaps inside the
                                                    ' remaining blobs.
                                                    Cv2.MorphologyEx(nouveau, nouveau, MorphTypes.Open, ouverture)
                                                    Cv2.MorphologyEx(nouveau, nouveau, MorphTypes.Close, fermeture)
                                                End Using
                                            End Using
                                            Cv2.CvtColor(warp, gris, ColorConversionCodes.BGR2GRAY)

                                            Dim contours As OpenCvSharp.Point()() = Nothing
                                            Dim hierarchie As HierarchyIndex() = Nothing
                                            ' External retrieval returns only outer outlines, so
                                            ' holes inside a blob do not become separate contours.
                                            Cv2.FindContours(nouveau, contours, hierarchie, RetrievalModes.External, ContourApproximationModes.ApproxSimple)

                                            Dim taches As New List(Of String)()
                                            Dim detailDes As String = ""
                                            Dim desMemeCouleur As Boolean = DesDeLaCouleurDuVideau(couleurCube, tolerance, detailDes)
                                            Dim nombreGrandesTaches As Integer = 0
                                            Dim meilleureSurface As Double = 0
                                            For Each contour As OpenCvSharp.Point() In contours
                                                Dim surface As Double = Cv2.ContourArea(contour)
                                                ' Blobs under 25 % of surfaceMin are dropped
                                                ' silently. Those at 40 % or more count as large for
                                                ' the dice check, even when outside the accepted
                                                ' range. Example with surfaceMin 2500: 600 px is
                                                ' ignored, 800 px is listed but not counted, 1200 px
                                                ' is counted and listed as out of range.
                                                If Not (surface < 0.25 * surfaceMin) Then
                                                    If surface >= 0.4 * surfaceMin Then
                                                        nombreGrandesTaches += 1
                                                    End If
                                                    Dim cadre As Rect = Cv2.BoundingRect(contour)
                                                    Dim centreX As Double = cadre.X + cadre.Width / 2
                                                    Dim centreY As Double = cadre.Y + cadre.Height / 2
                                                    Dim description As String = String.Format("tache nouvelle {0:F0} px ({1:F0};{2:F0}) {3}x{4}", surface, centreX, centreY, cadre.Width, cadre.Height)
                                                    If surface < surfaceMin OrElse surface > surfaceMax Then
                                                        taches.Add(description & String.Format(" -> surface hors de {0:F0} à {1:F0} px", surfaceMin, surfaceMax))
                                                    Else
                                                        Dim boite As RotatedRect = Cv2.MinAreaRect(contour)
                                                        Dim longueur As Double = Math.Max(boite.Size.Width, boite.Size.Height)
                                                        ' The short side is at least 1, so the ratio never
                                                        ' divides by zero. Blobs more than 1.8 times longer
                                                        ' than wide are rejected.
                                                        Dim largeur As Double = Math.Max(1.0, Math.Min(boite.Size.Width, boite.Size.Height))
                                                        If longueur / largeur > 1.8 Then
                                                            taches.Add(description & String.Format(" -> allongée (rapport {0:F2})", longueur / largeur))
                                                        Else
                                                            Dim fractionChiffres As Double = 0
                                                            Using enveloppe As New Mat(warp.Rows, warp.Cols, MatType.CV_8UC1, Scalar.All(0))
                                                                Using sombres As New Mat()
                                                                    Using chiffres As New Mat()
                                                                        ' Filling the convex hull brings in the dark digit
                                                                        ' pixels, which are not cube-coloured and so are
                                                                        ' missing from the mask. The dark fraction is
                                                                        ' measured over that filled area. Example: 300 dark
                                                                        ' pixels in a 4000 px hull gives 7.5 %, which passes
                                                                        ' the 5 % minimum.
                                                                        Cv2.FillPoly(enveloppe, New OpenCvSharp.Point()() {Cv2.ConvexHull(contour)}, Scalar.All(255))
                                                                        Dim surfaceEnveloppe As Integer = Cv2.CountNonZero(enveloppe)
                                                                        If surfaceEnveloppe > 0 Then
                                                                            Cv2.Threshold(gris, sombres, ToleranceCouleurVideauBande, 255, ThresholdTypes.BinaryInv)
                                                                            Cv2.BitwiseAnd(sombres, enveloppe, chiffres)
                                                                            fractionChiffres = Cv2.CountNonZero(chiffres) / surfaceEnveloppe
                                                                        End If
                                                                    End Using
                                                                End Using
                                                            End Using
                                                            description &= String.Format(", chiffres {0:P0}", fractionChiffres)
                                                            If fractionChiffres < 0.05 Then
                                                                taches.Add(description & " -> sans chiffres")
                                                            Else
                                                                taches.Add(description & " -> videau")
                                                                ' When several blobs pass, the largest one supplies
                                                                ' the result.
                                                                If surface > meilleureSurface Then
                                                                    meilleureSurface = surface
                                                                    resultat.Trouve = True
                                                                    resultat.Place = "plateau"
                                                                    resultat.X = centreX
                                                                    resultat.Y = centreY
                                                                    resultat.Surface = CInt(surface)
                                                                    resultat.FractionChiffres = fractionChiffres
                                                                    resultat.Largeur = cadre.Width
                                                                    resultat.Hauteur = cadre.Height
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next

                                            Dim refus As String = ""
                                            If resultat.Trouve Then
                                                ' If the dice can share the cube colour and two or
                                                ' more large new blobs appeared, the find is
                                                ' withdrawn as thrown dice. Only Trouve and Place
                                                ' are reset; X, Y and the other fields keep the
                                                ' blob's values.
                                                If desMemeCouleur AndAlso nombreGrandesTaches >= 2 Then
                                                    resultat.Trouve = False
                                                    resultat.Place = "absent"
                                                    refus = String.Format(" — REFUSÉ : {0} objets nouveaux de la couleur du videau alors que les dés peuvent ", nombreGrandesTaches) & String.Format("être de cette couleur ({0}) : des dés lancés, pas le videau", If(detailDes = "", "?", detailDes))
                                                End If
                                            End If
                                            ' Detail combines the photo name, every blob verdict,
                                            ' the tolerance and area range used, and any refusal.
                                            resultat.Detail = String.Format("par la photo d'avant le coup ({0}) : ", nomPhotoAvant) & If(taches.Count = 0, "aucune tache nouvelle de la couleur du videau", String.Join(" ; ", taches)) & String.Format(" [tolérance couleur {0:F0}, surface {1:F0} à {2:F0} px]", tolerance, surfaceMin, surfaceMax) & refus
                                        End Using
                                    End Using
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' After an exception only Trouve is reset. Place and any coordinates already set are
            ' left as they were.
            resultat.Trouve = False
            resultat.Detail = "par la photo d'avant le coup : erreur " & ex.Message
        End Try
        Return resultat
    End Function

    ''' <summary>
    ''' True only when every current die has some previous die within 15 % of the slot height. One
    ''' previous die may match several current ones, and extra previous dice are ignored. Example:
    ''' SlotHeight 60 gives a radius of 9 px. Null or empty lists give False.
    ''' </summary>
    Private Function DesImmobilesDepuisPhotoPrecedente(precedents As List(Of DiceDetectionResult), actuels As List(Of DiceDetectionResult)) As Boolean
        If precedents Is Nothing OrElse actuels Is Nothing OrElse precedents.Count = 0 OrElse actuels.Count = 0 Then
            Return False
        End If
        Dim seuil As Double = 0.15 * _warpCalibration.SlotHeight
        For Each actuel As DiceDetectionResult In actuels
            Dim retrouve As Boolean = False
            For Each precedent As DiceDetectionResult In precedents
                Dim dx As Double = CDbl(actuel.Center.X) - CDbl(precedent.Center.X)
                Dim dy As Double = CDbl(actuel.Center.Y) - CDbl(precedent.Center.Y)
                If Math.Sqrt(dx * dx + dy * dy) <= seuil Then
                    retrouve = True
                    Exit For
                End If
            Next
            If Not retrouve Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Any missing or weak evidence counts as a move. The result is True when either reading is
    ''' absent, when the reference has fewer pixels than 30 % of the cube area, or when the photo
    ''' has less than half the reference pixels. Otherwise the cube counts as moved only if its
    ''' centre shifted more than half a slot height. Example: area 3600 needs ≥ 1080 reference
    ''' pixels; a shift of (20, 15) = 25 px with SlotHeight 60 stays under 30, so the cube has not
    ''' moved.
    ''' </summary>
    Private Function VideauDeplaceSelonCouleur(surfaceVideau As Double) As Boolean
        If Not _couleurVideauReference.HasValue OrElse Not _couleurVideauPhoto.HasValue Then
            Return True
        End If
        Dim reference = _couleurVideauReference.Value
        Dim photo = _couleurVideauPhoto.Value
        If reference.Pixels < 0.3 * surfaceVideau Then
            Return True
        ElseIf photo.Pixels < 0.5 * reference.Pixels Then
            Return True
        End If
        Dim dx As Double = photo.X - reference.X
        Dim dy As Double = photo.Y - reference.Y
        Dim ecart As Double = Math.Sqrt(dx * dx + dy * dy)
        Dim seuil As Double = 0.5 * _warpCalibration.SlotHeight
        Return ecart > seuil
    End Function

    Private Function VideauAQuitteSaPosition() As Boolean
        ' A negative count means no pixel-change measure is available, which leads to the ElseIf
        ' branch.
        Dim pixelsChanges As Integer = PixelsChangesZoneVideau()
        If pixelsChanges >= 0 Then
            ' The cube area is 3600 px unless calibrated average width and height are both
            ' positive. Changes up to half that area mean the cube stayed; above it, the colour
            ' comparison decides.
            Dim surfaceVideau As Double = 3600
            If _warpCalibration.IsCalibratedCube AndAlso _warpCalibration.CubeAverageWidth > 0 AndAlso _warpCalibration.CubeAverageHeight > 0 Then
                surfaceVideau = CDbl(_warpCalibration.CubeAverageWidth) * CDbl(_warpCalibration.CubeAverageHeight)
            End If
            Dim seuil As Double = 0.5 * surfaceVideau
            If pixelsChanges <= seuil Then
                Return False
            End If
            Return VideauDeplaceSelonCouleur(surfaceVideau)
        ElseIf If(boardPanel.CubeOwner, "center").ToLower() = "center" AndAlso _videauHorsZoneNeutre Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Allows up to two mismatched slots in total. Missing data (−1) counts as not still.
    ''' </summary>
    Private Function DamesImmobilesSurLaPhoto() As Boolean
        Dim ecart As Integer = EcartDamesPhotoPlateau()
        If ecart < 0 Then
            Return False
        End If
        Return ecart <= 2
    End Function

    ''' <summary>
    ''' Returns −1 when there is no saved verification or board manager. Otherwise it returns the
    ''' total slot mismatch between the photo and the model. Only zones 1–24 are compared, and the
    ''' model counts are capped at 5, so more than five checkers on a point does not raise the
    ''' total. Example: 3 white slots on the photo against 7 white in the model gives |3 − 5| = 2.
    ''' </summary>
    Private Function EcartDamesPhotoPlateau() As Integer
        ' Reading the field once into a local keeps the whole loop on one list, even if the field
        ' is reassigned during it.
        Dim zones As List(Of CheckerDetector.ZoneDetectionResult) = _zonesDerniereVerificationVideau
        If zones Is Nothing OrElse zones.Count = 0 OrElse _boardManager Is Nothing Then
            Return -1
        End If
        Dim ecart As Integer = 0
        For Each zone As CheckerDetector.ZoneDetectionResult In zones
            If zone.NumeroZone >= 1 AndAlso zone.NumeroZone <= 24 Then
                Dim blanchesPhoto As Integer = zone.Slots.Where(Function(sl) sl.Etat = 1).Count()
                Dim noiresPhoto As Integer = zone.Slots.Where(Function(sl) sl.Etat = 2).Count()
                Dim pile As CheckerStack = _boardManager.GetPointCounts(ZoneJeuCamera(zone.NumeroZone))
                ecart += Math.Abs(blanchesPhoto - Math.Min(5, pile.WhiteCount)) + Math.Abs(noiresPhoto - Math.Min(5, pile.BlackCount))
            End If
        Next
        Return ecart
    End Function

    ''' <summary>
    ''' One-shot flag: any call clears the refusal, and it returns True only when the refusal was
    ''' for this player.
    ''' </summary>
    Private Function PresentationIgnoreeApresRefus(joueur As PlayerColor) As Boolean
        If _presentationRefuseePour = PlayerColor.Aucun Then
            Return False
        End If
        Dim ignoree As Boolean = _presentationRefuseePour = joueur
        _presentationRefuseePour = PlayerColor.Aucun
        Return ignoree
    End Function

    ''' <summary>
    ''' MemoriserNotationAvantCoup writes into _notationAvantDernierCoup. That field is saved first
    ''' and restored afterward, so only _notationAvantPresentation receives the new snapshot. The
    ''' cube value is at least 1, and the owner defaults to "center" when there is no match or the
    ''' owner is empty. Resetting the doubler invalidates any earlier cancellable take.
    ''' </summary>
    Private Sub MemoriserAvantPresentation()
        Dim notationSauvegardee As InstantaneNotation = _notationAvantDernierCoup
        MemoriserNotationAvantCoup()
        _notationAvantPresentation = _notationAvantDernierCoup
        _notationAvantDernierCoup = notationSauvegardee
        _placeVideauAvantPresentation = _placeVideauReference
        _videauValeurAvantPresentation = Math.Max(1, If(_match IsNot Nothing, _match.CubeValue, 1))
        _videauProprietaireAvantPresentation = If(_match Is Nothing OrElse String.IsNullOrEmpty(_match.CubeOwner), "center", _match.CubeOwner)
        _priseAnnulableDoubleur = PlayerColor.Aucun
    End Sub

    ''' <summary>
    ''' The record is always cleared first. It is filled only in automatic mode, for White or Black,
    ''' and only when a pre-presentation snapshot exists. A null pending white line is stored as "".
    ''' </summary>
    Private Sub MemoriserPriseAnnulable(doubleur As PlayerColor)
        _priseAnnulableDoubleur = PlayerColor.Aucun
        If _modeAutomatique Then
            If doubleur = PlayerColor.White OrElse doubleur = PlayerColor.Black Then
                If _notationAvantPresentation IsNot Nothing Then
                    _priseAnnulableDoubleur = doubleur
                    _priseAnnulableNotation = _notationAvantPresentation
                    _priseAnnulablePlace = _placeVideauAvantPresentation
                    _priseAnnulableValeur = _videauValeurAvantPresentation
                    _priseAnnulableProprietaire = _videauProprietaireAvantPresentation
                    _priseAnnulableNombreLignes = lvMoves.Items.Count
                    _priseAnnulableNombreLignesMat = _gameLines.Count
                    _priseAnnulableNombreLignesXgid = _lignesXgidCoups.Count
                    _priseAnnulableEnAttente = If(_pendingWhiteLine, "")
                End If
            End If
        End If
    End Sub

End Class
