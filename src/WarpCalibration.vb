' Holds one board-calibration profile and turns a camera photo into a straightened image. The
' photo is first rotated by SourceRotation, then two source quadrilaterals are mapped onto fixed
' canonical rectangles in warp space. LoadModel reads JSON into a temporary instance, copies it in
' by reflection, migrates old widths and versions, then reimposes canonical geometry and rebuilds
' the slot rectangles; SaveModel does the reverse and carries over unknown JSON keys. Zone frames
' and logo zones live in flat coordinate arrays that are rebuilt with defaults whenever they are
' missing or too small. Geometry and logo-zone signatures detect when a stored logo reference no
' longer matches the current settings.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization
Imports OpenCvSharp

Public Class WarpCalibration
    ''' <summary>
    ''' LoadModel treats any stored version below this as having no usable source rectangles and
    ''' regenerates them.
    ''' </summary>
    Public Const CurrentVersion As Integer = 2
    ''' <summary>
    ''' Warp-space canonical board: the left half spans x 0..698 and the right half x 792..1466,
    ''' leaving a 94 px gap, both from y 6 to 998. SetCanonicalBoardGeometry and
    ''' InitialiserCadresZones read these values.
    ''' </summary>
    Public Const CanonicalLeftX1 As Single = 0.0F
    Public Const CanonicalLeftX2 As Single = 698.0F
    Public Const CanonicalRightX1 As Single = 792.0F
    Public Const CanonicalRightX2 As Single = 1466.0F
    Public Const CanonicalTopY As Single = 6.0F
    Public Const CanonicalBottomY As Single = 998.0F
    Public Property Version As Integer
    Public Property NomModele As String
    Public Property Commentaire As String
    Public Property DateCreation As Date
    Public Property DateModification As Date
    Public Const CameraIpWebcamUrlParDefaut As String = "http://192.168."
    Public Property CameraIpWebcamUrl As String
    Public Property CheminExecutableXG As String
    Public Property AdresseScriptEnvoiMat As String
    Public Const NomCouleurClaireParDefaut As String = "Blanc"
    Public Const NomCouleurFonceeParDefaut As String = "Noir"
    Public Property NomCouleurClaire As String
    Public Property NomCouleurFoncee As String
    ''' <summary>
    ''' Size of the straightened image; every clamp on frames, logo zones and the band limit is
    ''' bounded by these two values.
    ''' </summary>
    Public Property WarpWidth As Integer
    Public Property WarpHeight As Integer
    Public Const ActiverLargeurWarpMinimale As Boolean = True
    ''' <summary>
    ''' Used as the constructor default, and LoadModel raises any smaller stored width up to it.
    ''' </summary>
    Public Const LargeurWarpMinimale As Integer = 1650
    ''' <summary>
    ''' Recomputed by UpdateRectangles as the mean frame height divided by 5, rounded to 0.1;
    ''' HauteurSlotZone falls back to it for unknown zone numbers.
    ''' </summary>
    Public Property SlotHeight As Double
    Public Const ActiverRotationAuDegre As Boolean = True
    ''' <summary>
    ''' Any integer of degrees is accepted; readers go through RotationSourceNormalisee, so -90 and
    ''' 270 behave the same.
    ''' </summary>
    Public Property SourceRotation As Integer
    Public Const ActiverZonesLogo As Boolean = True
    Public Const NombreZonesLogo As Integer = 2
    ''' <summary>
    ''' Flat array of 4 values per zone (x1, y1, x2, y2), zone k starting at index 4*k. Nothing, a
    ''' wrong length or a zone under 20 px makes every accessor rebuild all zones from the frames.
    ''' </summary>
    Public Property ZonesLogo As Double()
    ''' <summary>
    ''' Compared with SignatureReferenceLogo by ReferenceLogoValide; an empty value means no
    ''' reference image is recorded.
    ''' </summary>
    Public Property ReferenceLogoSignature As String
    Public Property ReferenceLogoDate As Date
    ''' <summary>
    ''' The constructor sets False, but LoadModel forces True for files that lack this key.
    ''' </summary>
    Public Property PlateauAvecLogo As Boolean

    ''' <summary>
    ''' Sole gate for logo use: ReferenceLogoValide returns False straight away when this is off.
    ''' </summary>
    Public Function ZonesLogoUtilisees() As Boolean
        Return PlateauAvecLogo
    End Function

    ''' <summary>
    ''' The logo image sits beside the profile, named after it: "profils/jeu.json" gives
    ''' "jeu_logo.png" in the same folder, and a bare "jeu.json" gives just "jeu_logo.png".
    ''' </summary>
    Public Shared Function CheminReferenceLogo(cheminProfil As String) As String
        Dim dossier As String = Path.GetDirectoryName(cheminProfil)
        Dim nomLogo As String = Path.GetFileNameWithoutExtension(cheminProfil) & "_logo.png"
        If String.IsNullOrEmpty(dossier) Then
            Return nomLogo
        Else
            Return Path.Combine(dossier, nomLogo)
        End If
    End Function

    ''' <summary>
    ''' Rebuilds all zones first if the array is invalid, so the rectangle is always at least 20 by
    ''' 20 px; Width and Height are x2-x1 and y2-y1.
    ''' </summary>
    Public Function ZoneLogo(k As Integer) As RectangleF
        If Not ZonesLogoValides() Then InitialiserZonesLogo()
        Dim x1 As Double = ZonesLogo(4 * k)
        Dim y1 As Double = ZonesLogo(4 * k + 1)
        Dim x2 As Double = ZonesLogo(4 * k + 2)
        Dim y2 As Double = ZonesLogo(4 * k + 3)
        Return New RectangleF(CSng(x1), CSng(y1), CSng(x2 - x1), CSng(y2 - y1))
    End Function

    ''' <summary>
    ''' An out-of-range index is ignored with no error.
    ''' </summary>
    Public Sub DefinirZoneLogo(k As Integer, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        If k < 0 OrElse k >= NombreZonesLogo Then Return
        If Not ZonesLogoValides() Then InitialiserZonesLogo()
        ' Each corner is clamped so the zone stays inside the image and keeps the 20 px minimum
        ' that ZonesLogoValides requires. With WarpWidth 1650, x1=1700 and x2=1600 give x1=1629
        ' and x2=1649.
        x1 = Math.Max(0, Math.Min(WarpWidth - 21, x1))
        x2 = Math.Max(x1 + 20, Math.Min(WarpWidth - 1, x2))
        y1 = Math.Max(0, Math.Min(WarpHeight - 21, y1))
        y2 = Math.Max(y1 + 20, Math.Min(WarpHeight - 1, y2))
        ZonesLogo(4 * k) = x1
        ZonesLogo(4 * k + 1) = y1
        ZonesLogo(4 * k + 2) = x2
        ZonesLogo(4 * k + 3) = y2
    End Sub

    Public Function ZonesLogoValides() As Boolean
        ' Needs exactly 8 values, and each zone must be at least 20 px wide and high.
        If ZonesLogo Is Nothing OrElse ZonesLogo.Length <> 4 * NombreZonesLogo Then Return False
        For k As Integer = 0 To NombreZonesLogo - 1
            If ZonesLogo(4 * k + 2) - ZonesLogo(4 * k) < 20 Then Return False
            If ZonesLogo(4 * k + 3) - ZonesLogo(4 * k + 1) < 20 Then Return False
        Next
        Return True
    End Function

    Public Sub InitialiserZonesLogo()
        Dim z(4 * NombreZonesLogo - 1) As Double
        For k As Integer = 0 To NombreZonesLogo - 1
            ' Zone 0 joins the left frames (0 on top, 1 below) and zone 1 joins the right frames
            ' (2 and 3). Reading a frame may itself initialise CadresZones.
            Dim cadreHaut As Integer = If(k = 0, 0, 2)
            Dim cadreBas As Integer = If(k = 0, 1, 3)
            Dim rHaut As RectangleF = CadreZone(cadreHaut)
            Dim rBas As RectangleF = CadreZone(cadreBas)
            z(4 * k) = Math.Min(rHaut.Left, rBas.Left)
            ' Vertically the zone runs from the last fifth of the top frame to the first fifth of
            ' the bottom frame, straddling the split. With the default frames (y 6..499 and
            ' 505..998, height 493), zone 0 is x 0..698, y 400.4..603.6.
            z(4 * k + 1) = rHaut.Bottom - rHaut.Height / 5.0F
            z(4 * k + 2) = Math.Max(rHaut.Right, rBas.Right)
            z(4 * k + 3) = rBas.Top + rBas.Height / 5.0F
        Next
        ZonesLogo = z
    End Sub

    Public Function SignatureGeometrie() As String
        ' Invariant culture keeps the text identical whatever the machine locale, so a saved
        ' signature still compares equal.
        Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ' La signature inclut les coins source, l'angle de rotation, l'ajustement
        ' de perspective, et les dimensions de photo source et de warp.
        Dim coins() As PointF = {SourceLeftTopLeft, SourceLeftTopRight, SourceLeftBottomRight, SourceLeftBottomLeft, SourceRightTopLeft, SourceRightTopRight, SourceRightBottomRight, SourceRightBottomLeft}
        Dim elements As New List(Of String)
        For Each c As PointF In coins
            ' One decimal per coordinate, so a corner at (12.34, 5) becomes "12.3;5.0" and moves
            ' smaller than 0.05 px do not change the signature.
            elements.Add(c.X.ToString("F1", ci) & ";" & c.Y.ToString("F1", ci))
        Next
        elements.Add("rot" & RotationSourceNormalisee().ToString(ci))
        ' Fixed token; it never varies with the calibration.
        elements.Add("persp0.0")
        elements.Add("src" & SourceWidth.ToString(ci) & "x" & SourceHeight.ToString(ci))
        elements.Add("warp" & WarpWidth.ToString(ci) & "x" & WarpHeight.ToString(ci))
        Return String.Join("|", elements)
    End Function

    ''' <summary>
    ''' The geometry signature plus each logo zone rounded to whole pixels, for example
    ''' "logo0:0;400;698;604". Calling ZoneLogo may replace an invalid ZonesLogo array with defaults
    ''' as a side effect.
    ''' </summary>
    Public Function SignatureReferenceLogo() As String
        Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim elements As New List(Of String)
        elements.Add(SignatureGeometrie())
        For k As Integer = 0 To NombreZonesLogo - 1
            Dim r As RectangleF = ZoneLogo(k)
            elements.Add(String.Format("logo{0}:{1};{2};", k, r.Left.ToString("F0", ci), r.Top.ToString("F0", ci)) _
                         & String.Format("{0};{1}", r.Right.ToString("F0", ci), r.Bottom.ToString("F0", ci)))
        Next
        Return String.Join("|", elements)
    End Function

    Public Function ReferenceLogoValide(cheminProfil As String) As Boolean
        ' The cheap checks run first; the signature, which rebuilds all strings, is only computed
        ' once the flag, stored text and file are all present.
        If Not ZonesLogoUtilisees() Then Return False
        If String.IsNullOrEmpty(ReferenceLogoSignature) Then Return False
        If Not IO.File.Exists(CheminReferenceLogo(cheminProfil)) Then Return False
        Return ReferenceLogoSignature = SignatureReferenceLogo()
    End Function

    Public Const ActiverLimiteBandeVideau As Boolean = True
    Public Const LargeurMinimaleBandeVideau As Double = 40
    ''' <summary>
    ''' A value of zero or below means unset; the constructor stores -1.
    ''' </summary>
    Public Property LimiteDroiteBandeVideau As Double

    Public Function DebutBandeVideau() As Double
        ' Right edge of the right canonical rectangle, which is 1466 once
        ' SetCanonicalBoardGeometry has run.
        Return Math.Max(RightTopRight.X, RightBottomRight.X)
    End Function

    Public Function LimiteBandeVideauReglee() As Boolean
        Return LimiteDroiteBandeVideau > 0
    End Function

    Public Function FinBandeVideau() As Double
        ' Unset means the band runs to the image edge. Otherwise the limit is clamped between
        ' start+40 and WarpWidth: with WarpWidth 1650, 1480 gives 1506 and 2000 gives 1650.
        If Not LimiteBandeVideauReglee() Then Return WarpWidth
        Return Math.Max(DebutBandeVideau() + LargeurMinimaleBandeVideau, Math.Min(CDbl(WarpWidth), LimiteDroiteBandeVideau))
    End Function

    Public Sub DefinirLimiteDroiteBandeVideau(x As Double)
        ' Rounded and clamped exactly as FinBandeVideau reads it, so the stored value is already
        ' in range.
        LimiteDroiteBandeVideau = Math.Max(DebutBandeVideau() + LargeurMinimaleBandeVideau, Math.Min(CDbl(WarpWidth), Math.Round(x)))
    End Sub

    Public Function XAffichageLimiteBandeVideau() As Double
        If LimiteBandeVideauReglee() Then Return FinBandeVideau()
        ' When unset, the marker is drawn midway: (1466 + 1650) / 2 = 1558.
        Return Math.Round((DebutBandeVideau() + WarpWidth) / 2)
    End Function
    Public Const MargeVerticaleLigneBandeVideau As Double = 320
    Public Function MargeLigneBandeVideau() As Double
        ' Capped at 320 and at half the height less 20, never below 0: a height of 1000 gives 320
        ' and a height of 500 gives 230.
        Return Math.Max(0, Math.Min(MargeVerticaleLigneBandeVideau, WarpHeight / 2 - 20))
    End Function

    Public Const ActiverCadresZones As Boolean = True
    Public Const EcartCadresZones As Single = 6
    Public Const NombreCadresZones As Integer = 4
    Public Const NombreSlotsParCadre As Integer = 5
    ''' <summary>
    ''' Flat array of 4 values per frame (x1, y1, x2, y2); after InitialiserCadresZones frame 0 is
    ''' the left top, 1 the left bottom, 2 the right top and 3 the right bottom.
    ''' </summary>
    Public Property CadresZones As Double()

    Public Function CadreZone(k As Integer) As RectangleF
        ' Lazy rebuild: an invalid array is replaced by defaults before any index is read.
        If Not CadresZonesValides() Then InitialiserCadresZones()
        Dim x1 As Double = CadresZones(4 * k)
        Dim y1 As Double = CadresZones(4 * k + 1)
        Dim x2 As Double = CadresZones(4 * k + 2)
        Dim y2 As Double = CadresZones(4 * k + 3)
        Return New RectangleF(CSng(x1), CSng(y1), CSng(x2 - x1), CSng(y2 - y1))
    End Function

    Public Sub DefinirCadreZone(k As Integer, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        If k < 0 OrElse k >= NombreCadresZones Then Return
        If Not CadresZonesValides() Then InitialiserCadresZones()
        ' Clamping keeps each frame inside the image and at least 60 px wide and 100 px high, the
        ' same minimums CadresZonesValides checks, so an edit cannot trigger a rebuild.
        x1 = Math.Max(0, Math.Min(WarpWidth - 61, x1))
        x2 = Math.Max(x1 + 60, Math.Min(WarpWidth - 1, x2))
        y1 = Math.Max(0, Math.Min(WarpHeight - 101, y1))
        y2 = Math.Max(y1 + 100, Math.Min(WarpHeight - 1, y2))
        CadresZones(4 * k) = x1
        CadresZones(4 * k + 1) = y1
        CadresZones(4 * k + 2) = x2
        CadresZones(4 * k + 3) = y2
        ' Frame edits at once regenerate the slot rectangles and SlotHeight.
        UpdateRectangles()
    End Sub

    Public Function HauteurSlotZone(numeroZone As Integer) As Double
        ' Hauteur propre au cadre qui contient la zone, divisée en 5 slots.
        Dim k As Integer
        ' Zones 1-6 lie in the right bottom frame, 7-12 in the left bottom, 13-18 in the left top
        ' and 19-24 in the right top. A default frame of height 493 gives 98.6 px per slot.
        Select Case numeroZone
            Case 1 To 6 : k = 3
            Case 7 To 12 : k = 1
            Case 13 To 18 : k = 0
            Case 19 To 24 : k = 2
            Case Else : Return SlotHeight
        End Select
        Return CadreZone(k).Height / 5
    End Function

    Public Function CadresZonesValides() As Boolean
        ' Needs exactly 16 values, with each frame at least 60 px wide and 100 px high.
        If CadresZones Is Nothing OrElse CadresZones.Length <> 4 * NombreCadresZones Then Return False
        For k As Integer = 0 To NombreCadresZones - 1
            If CadresZones(4 * k + 2) - CadresZones(4 * k) < 60 Then Return False
            If CadresZones(4 * k + 3) - CadresZones(4 * k + 1) < 100 Then Return False
        Next
        Return True
    End Function

    Public Sub InitialiserCadresZones()
        ' Each half is split at y 502 with a 3 px gap on each side, so the top frames end at 499
        ' and the bottom frames start at 505.
        Dim lignePlateau As Double = 502
        Dim margeCadre As Double = 3
        CadresZones = New Double() _
        {0, CanonicalTopY, CanonicalLeftX2, lignePlateau - margeCadre, _
         0, lignePlateau + margeCadre, CanonicalLeftX2, CanonicalBottomY, _
         CanonicalRightX1, CanonicalTopY, CanonicalRightX2, lignePlateau - margeCadre, _
         CanonicalRightX1, lignePlateau + margeCadre, CanonicalRightX2, CanonicalBottomY}
    End Sub

    ''' <summary>
    ''' Cuts each frame into six equal columns and adds them interleaved (top column i, then bottom
    ''' column i), giving 12 rectangles; a 698 px frame yields columns about 116.3 px wide.
    ''' </summary>
    Private Sub RemplirZonesDepuisCadres(rectangles As List(Of WarpRectangle), cadreHaut As Integer, cadreBas As Integer)
        rectangles.Clear()
        Dim rH As RectangleF = CadreZone(cadreHaut)
        Dim rB As RectangleF = CadreZone(cadreBas)
        For i As Integer = 0 To 5
            Dim xH1 As Single = rH.X + rH.Width * i / 6
            Dim xH2 As Single = rH.X + rH.Width * (i + 1) / 6
            Dim xB1 As Single = rB.X + rB.Width * i / 6
            Dim xB2 As Single = rB.X + rB.Width * (i + 1) / 6
            rectangles.Add(New WarpRectangle With {
                .P1 = New PointF(xH1, rH.Top), .P2 = New PointF(xH2, rH.Top),
                .P3 = New PointF(xH2, rH.Bottom), .P4 = New PointF(xH1, rH.Bottom)})
            rectangles.Add(New WarpRectangle With {
                .P1 = New PointF(xB1, rB.Top), .P2 = New PointF(xB2, rB.Top),
                .P3 = New PointF(xB2, rB.Bottom), .P4 = New PointF(xB1, rB.Bottom)})
        Next
    End Sub

    Public Const ActiverClesExternesConservees As Boolean = True
    ''' <summary>
    ''' Keys listed here are dropped, not carried over, when SaveModel preserves keys unknown to
    ''' this class.
    ''' </summary>
    Private Shared ReadOnly ClesObsoletesProfil As String() = {"ResidualPerspective"}

    ' Photo source redressée uniquement par rotation. L'angle est borné à
    ' 0..359 : RotateFlip ne gère que les multiples de 90, WarpAffine tout
    ' autre angle.
    Public Function RotationSourceNormalisee() As Integer
        ' Always returns a value in 0..359.
        Return NormaliserAngle(SourceRotation)
    End Function

    Public Shared Function NormaliserAngle(angle As Integer) As Integer
        Dim a As Integer = angle
        ' The second Mod folds negative remainders: -90 gives (-90 + 360) Mod 360 = 270, and 450
        ' gives 90.
        Return ((a Mod 360) + 360) Mod 360
    End Function

    ''' <summary>
    ''' For 0, 90, 180 and 270 the input bitmap is rotated in place and that same instance is
    ''' returned; any other angle returns a new bitmap and leaves the input untouched. A null image
    ''' returns Nothing.
    ''' </summary>
    Public Function PhotoSourceTournee(image As Bitmap) As Bitmap
        If image Is Nothing Then Return Nothing
        Dim angle As Integer = RotationSourceNormalisee()
        Select Case angle
            Case 0
                Return image
            Case 90
                image.RotateFlip(RotateFlipType.Rotate90FlipNone)
                Return image
            Case 180
                image.RotateFlip(RotateFlipType.Rotate180FlipNone)
                Return image
            Case 270
                image.RotateFlip(RotateFlipType.Rotate270FlipNone)
                Return image
        End Select
        Return TournerAngleLibre(image, angle)
    End Function

    ''' <summary>
    ''' Redresse la photo (fichier, ou sa copie en mémoire) selon cet étalonnage : rotation de la
    ''' source, puis perspective. L'image redressée est rendue en BGR ; l'appelant la libère.
    ''' </summary>
    Public Function WarpImageFromFile(photo As String) As Mat
        Using image As Bitmap = ModuleCapture.OuvrirPhoto(photo)
            Dim tournee As Bitmap = PhotoSourceTournee(image)
            Try
                ' The rotated bitmap is passed with this calibration; the intermediate warp bitmap
                ' is disposed as soon as it has been converted to a Mat.
                Using warp As Bitmap = New WarpEngine().CorrectPerspective(tournee, Me)
                    Return OpenCvSharp.Extensions.BitmapConverter.ToMat(warp)
                End Using
            Finally
                ' A free angle gives a second bitmap; a multiple of 90 gives the same one back.
                If tournee IsNot image Then tournee.Dispose()
            End Try
        End Using
    End Function

    Public Shared Function TaillePhotoTournee(largeur As Integer, hauteur As Integer, angle As Integer) As Drawing.Size
        ' Cadre englobant la photo tournée de l'angle donné.
        Select Case NormaliserAngle(angle)
            Case 0, 180
                Return New Drawing.Size(largeur, hauteur)
            Case 90, 270
                Return New Drawing.Size(hauteur, largeur)
            Case Else
                ' The bounding box grows with |cos| and |sin|: 1000x500 at 30 degrees gives 866.03
                ' + 250 = 1116.03 and 500 + 433.01 = 933.01, rounded up to 1117x934. The -0.0001
                ' stops float noise from pushing an exact integer up by one.
                Dim radians As Double = NormaliserAngle(angle) * Math.PI / 180
                Dim cosinus As Double = Math.Abs(Math.Cos(radians))
                Dim sinus As Double = Math.Abs(Math.Sin(radians))
                Return New Drawing.Size(CInt(Math.Ceiling(largeur * cosinus + hauteur * sinus - 0.0001)), _
                                        CInt(Math.Ceiling(largeur * sinus + hauteur * cosinus - 0.0001)))
        End Select
    End Function

    Private Shared Function MatriceRotation(largeur As Integer, hauteur As Integer, angle As Integer) As Double()
        ' Matrice affine 2x3 (ligne par ligne) : rotation autour du centre de la
        ' photo brute, recentrée dans le cadre tourné.
        Dim cadre As Drawing.Size = TaillePhotoTournee(largeur, hauteur, angle)
        Dim radians As Double = NormaliserAngle(angle) * Math.PI / 180
        ' Rounding to 12 decimals makes cos and sin exactly 0 or ±1 at multiples of 90 degrees.
        Dim cosinus As Double = Math.Round(Math.Cos(radians), 12)
        Dim sinus As Double = Math.Round(Math.Sin(radians), 12)
        ' Centres use the (n-1)/2 pixel-centre convention in both the raw photo and the rotated
        ' frame.
        Dim centreX As Double = (largeur - 1) / 2
        Dim centreY As Double = (hauteur - 1) / 2
        Dim centreTourneX As Double = (cadre.Width - 1) / 2
        Dim centreTourneY As Double = (cadre.Height - 1) / 2
        ' Row-major 2x3 matrix, translated so the raw centre lands on the rotated centre. For a
        ' 4x2 photo at 90 degrees it is [0, -1, 1; 1, 0, 0], sending (0,0) to (1,0) and (3,1) to
        ' (0,3).
        Return New Double() {cosinus, -sinus, centreTourneX - centreX * cosinus + centreY * sinus, _
                             sinus, cosinus, centreTourneY - centreX * sinus - centreY * cosinus}
    End Function

    ''' <summary>
    ''' Set to False whenever the source corners are regenerated from defaults.
    ''' </summary>
    Public Property SourceBoardCalibrated As Boolean

    Public Function RectanglesSourceHorsPhoto(largeur As Integer, hauteur As Integer) As Boolean
        ' True si un des coins source dépasse les dimensions courantes de la
        ' photo : seuil de décalage 1 px.
        If largeur <= 0 OrElse hauteur <= 0 Then Return False
        Dim coins() As PointF = {SourceLeftTopLeft, SourceLeftTopRight, _
            SourceLeftBottomRight, SourceLeftBottomLeft, _
            SourceRightTopLeft, SourceRightTopRight, _
            SourceRightBottomRight, SourceRightBottomLeft}
        For Each p As PointF In coins
            ' The 1 px allowance applies only below zero; a coordinate equal to the width or
            ' height still counts as inside.
            If p.X < -1 OrElse p.Y < -1 OrElse p.X > largeur OrElse p.Y > hauteur Then Return True
        Next
        Return False
    End Function

    Public Const ToleranceRapportResolution As Double = 0.01

    ' L'adaptation de résolution suppose que la nouvelle et l'ancienne
    ' sont au même rapport largeur/hauteur (à la tolérance près) : alors l'écart
    ' de taille est uniforme et proportionnel. Si le rapport change : aucune
    ' adaptation.
    Public Function AdapterTailleSource(largeur As Integer, hauteur As Integer) As Boolean
        ' The new size is stored before any check, so a False result still leaves SourceWidth and
        ' SourceHeight updated with the corners unchanged.
        Dim ancienneLargeur As Integer = SourceWidth
        Dim ancienneHauteur As Integer = SourceHeight
        SourceWidth = largeur
        SourceHeight = hauteur
        If largeur <= 0 OrElse hauteur <= 0 OrElse ancienneLargeur <= 0 OrElse ancienneHauteur <= 0 _
            OrElse (largeur = ancienneLargeur AndAlso hauteur = ancienneHauteur) Then Return False
        Dim rapportAncien As Double = CDbl(ancienneLargeur) / CDbl(ancienneHauteur)
        ' Relative aspect-ratio difference: 1920x1080 to 1280x720 keeps 1.778 and passes, while
        ' 1920x1080 to 1600x1200 differs by 25% and returns False.
        If Math.Abs(CDbl(largeur) / CDbl(hauteur) - rapportAncien) / rapportAncien > ToleranceRapportResolution Then Return False
        ' Both scales are applied to every corner: at 1920x1080 to 1280x720 they are 0.667 each,
        ' so (960, 540) becomes (640, 360).
        Dim echelleX As Single = CSng(CDbl(largeur) / CDbl(ancienneLargeur))
        Dim echelleY As Single = CSng(CDbl(hauteur) / CDbl(ancienneHauteur))
        Dim mise As Func(Of PointF, PointF) = _
            Function(p As PointF) New PointF(p.X * echelleX, p.Y * echelleY)
        SourceLeftTopLeft = mise(SourceLeftTopLeft)
        SourceLeftTopRight = mise(SourceLeftTopRight)
        SourceLeftBottomRight = mise(SourceLeftBottomRight)
        SourceLeftBottomLeft = mise(SourceLeftBottomLeft)
        SourceRightTopLeft = mise(SourceRightTopLeft)
        SourceRightTopRight = mise(SourceRightTopRight)
        SourceRightBottomRight = mise(SourceRightBottomRight)
        SourceRightBottomLeft = mise(SourceRightBottomLeft)
        Return True
    End Function

    Private Shared Function TournerAngleLibre(image As Bitmap, angle As Integer) As Bitmap
        ' Bitmap tourné de l'angle libre, sans pré-alignement sur un multiple de
        ' 90 : le cadre est agrandi pour contenir l'image entière (fond noir).
        Dim cadre As Drawing.Size = TaillePhotoTournee(image.Width, image.Height, angle)
        Dim m() As Double = MatriceRotation(image.Width, image.Height, angle)
        ' The source Mat, the affine Mat and the destination Mat are all disposed here; only the
        ' bitmap built from the destination leaves this method.
        Using src As Mat = OpenCvSharp.Extensions.BitmapConverter.ToMat(image),
              affine As New Mat(2, 3, MatType.CV_64FC1), dst As New Mat
            For n As Integer = 0 To 5
                ' n \ 3 gives the row and n Mod 3 the column, matching the row-major order of
                ' MatriceRotation.
                affine.Set(Of Double)(n \ 3, n Mod 3, m(n))
            Next
            Cv2.WarpAffine(src, dst, affine, New OpenCvSharp.Size(cadre.Width, cadre.Height),
                           InterpolationFlags.Linear, BorderTypes.Constant, New Scalar(0, 0, 0, 255))
            Return OpenCvSharp.Extensions.BitmapConverter.ToBitmap(dst)
        End Using
    End Function

    Public Shared Function PointBrutVersTourne(p As PointF, largeurBrute As Integer, hauteurBrute As Integer, angle As Integer) As PointF
        ' Transformation directe point d'une photo brute → point dans la photo
        ' telle que rendue par PhotoSourceTournee.
        Dim m() As Double = MatriceRotation(largeurBrute, hauteurBrute, angle)
        ' Applies the MatriceRotation matrix: x' = m0*x + m1*y + m2 and y' = m3*x + m4*y + m5.
        Return New PointF(CSng(m(0) * p.X + m(1) * p.Y + m(2)), CSng(m(3) * p.X + m(4) * p.Y + m(5)))
    End Function

    Public Shared Function PointTourneVersBrut(p As PointF, largeurBrute As Integer, hauteurBrute As Integer, angle As Integer) As PointF
        ' Inverse : point d'une photo déjà tournée ramené dans la photo brute.
        Dim m() As Double = MatriceRotation(largeurBrute, hauteurBrute, angle)
        ' The rotation part is orthonormal, so the inverse removes the translation and then
        ' applies the transpose. With the 4x2, 90 degree matrix, (0,3) maps back to (3,1).
        Dim x As Double = p.X - m(2)
        Dim y As Double = p.Y - m(5)
        Return New PointF(CSng(m(0) * x + m(3) * y), CSng(m(1) * x + m(4) * y))
    End Function

    Public Function ReporterRectanglesSourceSurRotation(largeurBrute As Integer, hauteurBrute As Integer, ancienAngle As Integer, nouvelAngle As Integer) As Boolean
        ' Conserve le plateau enregistré quand seul l'angle de rotation change
        ' sur la même photo brute : les coins sont ramenés dans la photo brute
        ' avec l'ancien angle puis re-projetés avec le nouveau, SourceWidth/Height
        ' suivent le cadre tourné. Rien n'est modifié (False) si les dimensions
        ' courantes ne correspondent pas à l'ancien angle.
        If largeurBrute <= 0 OrElse hauteurBrute <= 0 Then Return False
        ' The current source size must equal the frame of the old angle: a 4000x3000 raw photo at
        ' 0 degrees requires 4000x3000, and moving to 90 degrees then makes it 3000x4000.
        Dim cadre As Drawing.Size = TaillePhotoTournee(largeurBrute, hauteurBrute, ancienAngle)
        If SourceWidth <> cadre.Width OrElse SourceHeight <> cadre.Height Then Return False
        Dim transfert As Func(Of PointF, PointF) = _
            Function(p As PointF) PointBrutVersTourne(PointTourneVersBrut(p, largeurBrute, hauteurBrute, ancienAngle), _
                                                      largeurBrute, hauteurBrute, nouvelAngle)
        SourceLeftTopLeft = transfert(SourceLeftTopLeft)
        SourceLeftTopRight = transfert(SourceLeftTopRight)
        SourceLeftBottomRight = transfert(SourceLeftBottomRight)
        SourceLeftBottomLeft = transfert(SourceLeftBottomLeft)
        SourceRightTopLeft = transfert(SourceRightTopLeft)
        SourceRightTopRight = transfert(SourceRightTopRight)
        SourceRightBottomRight = transfert(SourceRightBottomRight)
        SourceRightBottomLeft = transfert(SourceRightBottomLeft)
        Dim cadreNouveau As Drawing.Size = TaillePhotoTournee(largeurBrute, hauteurBrute, nouvelAngle)
        SourceWidth = cadreNouveau.Width
        SourceHeight = cadreNouveau.Height
        Return True
    End Function

    Public Function ValidateSourceBoardCalibration(ByRef message As String) As Boolean
        ' Checks run in order (size, left shape, right shape, left/right order), and the first
        ' failure sets the message.
        If SourceWidth <= 0 OrElse SourceHeight <= 0 Then
            message = "Dimensions de la photo source inconnues."
            Return False
        End If
        ' Corners are listed in perimeter order (TL, TR, BR, BL); IsValidQuadrilateral relies on
        ' that order.
        Dim lt() As PointF = {SourceLeftTopLeft, SourceLeftTopRight, SourceLeftBottomRight, SourceLeftBottomLeft}
        Dim rt() As PointF = {SourceRightTopLeft, SourceRightTopRight, SourceRightBottomRight, SourceRightBottomLeft}
        If Not IsValidQuadrilateral(lt) Then
            message = "Le rectangle source gauche est invalide ou croisé."
            Return False
        End If
        If Not IsValidQuadrilateral(rt) Then
            message = "Le rectangle source droit est invalide ou croisé."
            Return False
        End If
        Dim leftAverageX As Single = lt.Average(Function(p) p.X)
        Dim rightAverageX As Single = rt.Average(Function(p) p.X)
        ' Compares mean x values, so the left quadrilateral must lie to the left of the right one
        ' on average.
        If leftAverageX >= rightAverageX Then
            message = "Les rectangles source gauche et droit sont inversés."
            Return False
        End If
        message = ""
        Return True
    End Function

    Private Shared Function IsValidQuadrilateral(points() As PointF) As Boolean
        If points Is Nothing OrElse points.Length <> 4 Then Return False

        ' Orientation takes the sign of the first non-degenerate turn, and every later turn must
        ' match it, which rules out crossed and concave shapes.
        Dim orientation As Single = 0
        Dim area As Double = 0
        For i As Integer = 0 To 3
            Dim p1 As PointF = points(i)
            Dim p2 As PointF = points((i + 1) Mod 4)
            Dim p3 As PointF = points((i + 2) Mod 4)

            ' Shoelace sum, equal to twice the signed area; the 1000 threshold therefore means at
            ' least 500 px². The square (0,0),(100,0),(100,100),(0,100) sums to 20000.
            area += CDbl(p1.X) * p2.Y - CDbl(p2.X) * p1.Y
            Dim cross As Single = (p2.X - p1.X) * (p3.Y - p2.Y) - (p2.Y - p1.Y) * (p3.X - p2.X)
            ' Turns that are nearly collinear are skipped rather than rejected; if every turn is
            ' skipped, orientation stays 0 and the shape fails.
            If Math.Abs(cross) < 0.01F Then Continue For

            Dim currentOrientation As Single = Math.Sign(cross)
            If orientation = 0 Then
                orientation = currentOrientation
            ElseIf orientation <> currentOrientation Then
                Return False
            End If
        Next

        Return orientation <> 0 AndAlso Math.Abs(area) >= 1000
    End Function

    Private Function Interpolate(p1 As PointF, p2 As PointF, t As Single) As PointF
        ' Linear blend: t = 0 gives p1, t = 1 gives p2, and t = 0.5 gives the midpoint.
        Dim x As Single = p1.X + (p2.X - p1.X) * t
        Dim y As Single = p1.Y + (p2.Y - p1.Y) * t
        Return New PointF(x, y)
    End Function

    ''' <summary>
    ''' Splits a quadrilateral into six columns along its top and bottom edges, each cut at its
    ''' midline, and adds upper then lower halves per column, giving 12 rectangles.
    ''' </summary>
    Private Sub CalculateRectangles(p1 As PointF, p2 As PointF, p3 As PointF, p4 As PointF, rectangles As List(Of WarpRectangle))
        rectangles.Clear()
        Dim upperPoints(6) As PointF
        Dim lowerPoints(6) As PointF
        Dim middlePoints(6) As PointF
        For i = 0 To 6
            Dim t As Single = CSng(i / 6)
            upperPoints(i) = Interpolate(p1, p2, t)
            lowerPoints(i) = Interpolate(p4, p3, t)
            middlePoints(i) = Interpolate(upperPoints(i), lowerPoints(i), 0.5F)
        Next
        For k = 0 To 5
            Dim newRectangle1 As WarpRectangle = New WarpRectangle With {.P1 = upperPoints(k), .P2 = upperPoints(k + 1), .P3 = middlePoints(k + 1), .P4 = middlePoints(k)}
            Dim newRectangle2 As WarpRectangle = New WarpRectangle With {.P1 = middlePoints(k), .P2 = middlePoints(k + 1), .P3 = lowerPoints(k + 1), .P4 = lowerPoints(k)}
            rectangles.Add(newRectangle1)
            rectangles.Add(newRectangle2)
        Next
    End Sub

    Public Sub UpdateRectangles()
        ' The lists are created if missing, which can happen after deserialisation because both
        ' are ignored in JSON.
        If LeftRectangles Is Nothing Then LeftRectangles = New List(Of WarpRectangle)
        If RightRectangles Is Nothing Then RightRectangles = New List(Of WarpRectangle)
        LeftRectangles.Clear()
        RightRectangles.Clear()
        Dim totalHauteur As Double = 0
        For k As Integer = 0 To 3
            totalHauteur += CadreZone(k).Height
        Next
        ' Four default frames of 493 give 1972 / 4 / 5 = 98.6.
        SlotHeight = Math.Round(totalHauteur / 4 / 5, 1)
        RemplirZonesDepuisCadres(LeftRectangles, 0, 1)
        RemplirZonesDepuisCadres(RightRectangles, 2, 3)
    End Sub

    Public Function SaveModel(fileName As String) As Boolean
        ' Canonical geometry and rectangles are reapplied before writing, so stored warp-space
        ' corners always equal the constants.
        Version = CurrentVersion
        SetCanonicalBoardGeometry()
        UpdateRectangles()
        DateModification = Date.Now
        ' The checker colours are also stored as ARGB integers and HSV arrays; on load
        ' CopyAllProperties rebuilds each Color from its sibling property named with an ARGB
        ' suffix.
        Checker.Player1ColorARGB = Checker.Player1Color.ToArgb()
        Checker.Player2ColorARGB = Checker.Player2Color.ToArgb()
        Checker.Player1HSVData = New Double() {Checker.Player1HSV.Val0, Checker.Player1HSV.Val1, Checker.Player1HSV.Val2}
        Checker.Player2HSVData = New Double() {Checker.Player2HSV.Val0, Checker.Player2HSV.Val1, Checker.Player2HSV.Val2}
        Try
            Dim dossier As String = Path.GetDirectoryName(fileName)
            If Not String.IsNullOrWhiteSpace(dossier) Then IO.Directory.CreateDirectory(dossier)
            Dim options As New JsonSerializerOptions With {.WriteIndented = True}
            ' Le fichier existant peut porter des clés inconnues de cette classe :
            ' elles sont recopiées dans le JSON écrit, hors clés obsolètes.
            Dim noeud As JsonObject = TryCast(JsonSerializer.SerializeToNode(Me, options), JsonObject)
            If noeud IsNot Nothing Then ConserverClesExternes(fileName, noeud)
            Dim json As String = If(noeud IsNot Nothing, noeud.ToJsonString(options), JsonSerializer.Serialize(Me, options))
            IO.File.WriteAllText(fileName, json)
            Return True
        Catch ex As Exception
            ' Any failure, including directory creation or writing, is shown in a message box and
            ' reported as False.
            MessageBox.Show(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds to the new node each key of the existing file that the new node lacks and that is not
    ''' obsolete; keys this class writes always win.
    ''' </summary>
    Private Shared Sub ConserverClesExternes(fileName As String, noeud As JsonObject)
        If Not IO.File.Exists(fileName) Then Return
        Try
            Dim ancienNoeud As JsonObject = TryCast(JsonNode.Parse(IO.File.ReadAllText(fileName)), JsonObject)
            If ancienNoeud Is Nothing Then Return
            Dim clesConservees As New List(Of String)
            For Each entree As KeyValuePair(Of String, JsonNode) In ancienNoeud
                If noeud.ContainsKey(entree.Key) Then Continue For
                If ClesObsoletesProfil.Contains(entree.Key) Then Continue For
                ' Each value is re-parsed from text because a JsonNode can belong to only one
                ' parent.
                noeud(entree.Key) = If(entree.Value Is Nothing, Nothing, JsonNode.Parse(entree.Value.ToJsonString()))
                clesConservees.Add(entree.Key)
            Next
        Catch ex As Exception
        End Try
    End Sub
    Public Function LoadModel(fileName As String) As Boolean
        Try
            Dim options As New JsonSerializerOptions
            ' Deserialising into a temporary and then copying fills existing nested objects such
            ' as Checker in place instead of replacing them.
            Dim model As WarpCalibration = JsonSerializer.Deserialize(Of WarpCalibration)(File.ReadAllText(fileName), options)
            If model Is Nothing Then Return False
            CopyAllProperties(model, Me)
            Try
                ' Les profils antérieurs n'ont aucune clé "PlateauAvecLogo" :
                ' l'absence vaut donc plateau avec logo.
                Dim json As JsonObject = TryCast(JsonNode.Parse(IO.File.ReadAllText(fileName)), JsonObject)
                If json IsNot Nothing AndAlso Not json.ContainsKey("PlateauAvecLogo") Then PlateauAvecLogo = True
            Catch ex As Exception
            End Try
            If WarpWidth < LargeurWarpMinimale Then
                WarpWidth = LargeurWarpMinimale
                ' Une limite de bande-videau réglée sur l'ancienne largeur est
                ' abandonnée quand la largeur redressée augmente.
                If LimiteDroiteBandeVideau > 0 AndAlso LimiteDroiteBandeVideau <= 1506.0 Then LimiteDroiteBandeVideau = -1
            End If
            ' model.Version holds the stored version, because Version itself is overwritten below.
            If model.Version < 2 Then
                InitializeSourceRectanglesFromLegacy()
                SourceBoardCalibrated = False
            Else
                ' v2 : les rectangles source sont conservés ; seul un rectangle
                ' source invalide/inversé force un recadrage canonique.
                Dim message As String = ""
                ' Validation also fails when SourceWidth or SourceHeight is 0, which again
                ' regenerates the corners from defaults.
                If Not ValidateSourceBoardCalibration(message) Then
                    InitializeSourceRectanglesFromLegacy()
                    SourceBoardCalibrated = False
                End If
            End If
            Version = CurrentVersion
            SetCanonicalBoardGeometry()
            UpdateRectangles()
            Return True
        Catch ex As Exception
            ' Properties copied before an exception keep their loaded values; the caller only sees
            ' False and the message box.
            MessageBox.Show(ex.Message)
            Return False
        End Try
    End Function

    ' Persiste le profil courant dans le fichier du profil actif.
    Public Sub AutoSaveCalibration()
        ' The result of SaveModel is not checked; a failed save is only reported by its message
        ' box.
        Dim chemin As String = CalibrationProfileStore.GetCurrentProfilePath()
        SaveModel(chemin)
    End Sub

    Public Sub TraceChecker(texte As String)
    End Sub

    Private Shared Sub CopyAllProperties(source As Object, target As Object)
        If source Is Nothing OrElse target Is Nothing Then Return
        ' Only public instance properties that can be both read and written are copied, and
        ' indexers are skipped.
        For Each prop As System.Reflection.PropertyInfo In target.GetType().GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
            If Not prop.CanRead OrElse Not prop.CanWrite Then Continue For
            If prop.GetIndexParameters().Length > 0 Then Continue For
            ' JsonIgnore properties are left untouched, so LeftRectangles and RightRectangles keep
            ' their target values.
            If prop.GetCustomAttributes(GetType(System.Text.Json.Serialization.JsonIgnoreAttribute), True).Length > 0 Then Continue For
            ' A Color is rebuilt from a source Integer property with the same name plus "ARGB";
            ' without one it falls through to a direct assignment.
            If prop.PropertyType Is GetType(Drawing.Color) Then
                Dim argbProp As System.Reflection.PropertyInfo = source.GetType().GetProperty(prop.Name & "ARGB")
                If argbProp IsNot Nothing AndAlso argbProp.PropertyType Is GetType(Integer) Then
                    Dim argb As Integer = CInt(argbProp.GetValue(source))
                    prop.SetValue(target, Drawing.Color.FromArgb(argb))
                    Continue For
                End If
            End If
            ' Class-typed values other than strings and arrays are merged recursively into the
            ' target's existing object, or assigned when the target has none; a null source value
            ' leaves the target as it is.
            If prop.PropertyType.IsClass AndAlso prop.PropertyType IsNot GetType(String) AndAlso Not prop.PropertyType.IsArray Then
                Dim src As Object = prop.GetValue(source)
                Dim tgt As Object = prop.GetValue(target)
                If src IsNot Nothing AndAlso tgt IsNot Nothing Then
                    CopyAllProperties(src, tgt)
                ElseIf src IsNot Nothing Then
                    prop.SetValue(target, src)
                End If
            Else
                ' Value types, strings and arrays are assigned directly, so arrays end up shared
                ' with the source instance.
                prop.SetValue(target, prop.GetValue(source))
            End If
        Next
    End Sub

    Public Shared Function ElementsNonEtalonnesDuProfil() As List(Of String)
        ' Uses a fresh instance, so the live calibration is never touched; a missing file or any
        ' failure leaves profilLu False.
        Dim profil As New WarpCalibration()
        Dim profilLu As Boolean = False
        Try
            Dim chemin As String = CalibrationProfileStore.GetCurrentProfilePath()
            profilLu = IO.File.Exists(chemin) AndAlso profil.LoadModel(chemin)
        Catch ex As Exception
        End Try
        Return profil.ElementsNonEtalonnes(profilLu)
    End Function

    Public Function ElementsNonEtalonnes(Optional profilLu As Boolean = True) As List(Of String)
        Dim manquants As New List(Of String)
        ' When the profile was not read, all three items are reported as missing; an empty list
        ' means checkers, dice and cube are all calibrated.
        If Not profilLu OrElse Checker Is Nothing OrElse Not Checker.IsCalibratedPlayer1 OrElse Not Checker.IsCalibratedPlayer2 Then
            manquants.Add(Traduction.Tr("etalonnage.Dames", "dames"))
        End If
        If Not profilLu OrElse Not IsCalibratedDice1 OrElse Not IsCalibratedDice2 Then manquants.Add(Traduction.Tr("etalonnage.Des", "dés"))
        If Not profilLu OrElse Not IsCalibratedCube Then manquants.Add(Traduction.Tr("etalonnage.Videau", "videau"))
        Return manquants
    End Function

    ''' <summary>
    ''' Order matters: the outer corners and canonical geometry must be set before
    ''' InitializeSourceRectanglesFromLegacy reads them, and UpdateRectangles initialises the zone
    ''' frames if needed.
    ''' </summary>
    Public Sub Reset()
        Version = CurrentVersion
        TopLeft = New PointF(250.35873F, -4.573991F)
        TopRight = New PointF(1675.2915F, -4.573991F)
        BottomRight = New PointF(1675.2915F, 1071.6592F)
        BottomLeft = New PointF(250.35873F, 1071.6592F)
        SetCanonicalBoardGeometry()
        InitializeSourceRectanglesFromLegacy()
        SourceBoardCalibrated = False
        UpdateRectangles()
    End Sub

    Public Sub SetCanonicalBoardGeometry()
        ' Overwrites the warp-space rectangles with the constants; SaveModel, LoadModel and Reset
        ' all call this.
        LeftTopLeft = New PointF(CanonicalLeftX1, CanonicalTopY)
        LeftTopRight = New PointF(CanonicalLeftX2, CanonicalTopY)
        LeftBottomRight = New PointF(CanonicalLeftX2, CanonicalBottomY)
        LeftBottomLeft = New PointF(CanonicalLeftX1, CanonicalBottomY)
        RightTopLeft = New PointF(CanonicalRightX1, CanonicalTopY)
        RightTopRight = New PointF(CanonicalRightX2, CanonicalTopY)
        RightBottomRight = New PointF(CanonicalRightX2, CanonicalBottomY)
        RightBottomLeft = New PointF(CanonicalRightX1, CanonicalBottomY)
    End Sub

    Public Sub InitializeSourceRectanglesFromLegacy()
        ' Each canonical corner is mapped through the outer TopLeft..BottomLeft quadrilateral by
        ' LegacyWarpToSource.
        SourceLeftTopLeft = LegacyWarpToSource(LeftTopLeft)
        SourceLeftTopRight = LegacyWarpToSource(LeftTopRight)
        SourceLeftBottomRight = LegacyWarpToSource(LeftBottomRight)
        SourceLeftBottomLeft = LegacyWarpToSource(LeftBottomLeft)
        SourceRightTopLeft = LegacyWarpToSource(RightTopLeft)
        SourceRightTopRight = LegacyWarpToSource(RightTopRight)
        SourceRightBottomRight = LegacyWarpToSource(RightBottomRight)
        SourceRightBottomLeft = LegacyWarpToSource(RightBottomLeft)
    End Sub

    Private Function LegacyWarpToSource(pointWarp As PointF) As PointF
        ' Normalises by size minus 1 (at least 1) and clamps to 0..1, then blends the top and
        ' bottom edges bilinearly. With WarpWidth 1650 and WarpHeight 1000, the corner (1466, 998)
        ' gives tx = 0.889 and ty = 0.999.
        Dim denominateurLargeur As Single = Math.Max(1.0F, WarpWidth - 1.0F)
        Dim denominateurHauteur As Single = Math.Max(1.0F, WarpHeight - 1.0F)
        Dim tx As Single = Math.Max(0, Math.Min(1, pointWarp.X / denominateurLargeur))
        Dim ty As Single = Math.Max(0, Math.Min(1, pointWarp.Y / denominateurHauteur))
        Dim haut As PointF = Interpolate(TopLeft, TopRight, tx)
        Dim bas As PointF = Interpolate(BottomLeft, BottomRight, tx)
        Return Interpolate(haut, bas, ty)
    End Function

    Public Sub InitialiserRectanglesSourceParDefaut(largeur As Integer, hauteur As Integer)
        If largeur <= 0 OrElse hauteur <= 0 Then Return
        SourceWidth = largeur
        SourceHeight = hauteur
        ' A 5% margin on each side: 2000x1000 gives TopLeft (100, 50) and BottomRight (1899, 949).
        Dim marge As Single = CSng(largeur * MargeRectanglesSourceParDefaut)
        Dim margeVerticale As Single = CSng(hauteur * MargeRectanglesSourceParDefaut)
        TopLeft = New PointF(marge, margeVerticale)
        TopRight = New PointF(largeur - 1.0F - marge, margeVerticale)
        BottomRight = New PointF(largeur - 1.0F - marge, hauteur - 1.0F - margeVerticale)
        BottomLeft = New PointF(marge, hauteur - 1.0F - margeVerticale)
        SetCanonicalBoardGeometry()
        InitializeSourceRectanglesFromLegacy()
        SourceBoardCalibrated = False
    End Sub

    ''' <summary>
    ''' Outer quadrilateral in source pixels; it is only read through LegacyWarpToSource to derive
    ''' default source corners.
    ''' </summary>
    Public Property TopLeft As PointF
    Public Property TopRight As PointF
    Public Property BottomRight As PointF
    Public Property BottomLeft As PointF
    ''' <summary>
    ''' Source corners in pixels of the photo after rotation, always in perimeter order TL, TR, BR,
    ''' BL, inside a SourceWidth x SourceHeight frame.
    ''' </summary>
    Public Property SourceLeftTopLeft As PointF
    Public Property SourceLeftTopRight As PointF
    Public Property SourceLeftBottomRight As PointF
    Public Property SourceLeftBottomLeft As PointF
    Public Property SourceRightTopLeft As PointF
    Public Property SourceRightTopRight As PointF
    Public Property SourceRightBottomRight As PointF
    Public Property SourceRightBottomLeft As PointF
    ''' <summary>
    ''' Warp-space rectangles; they are reset to the canonical constants on every save, load and
    ''' reset.
    ''' </summary>
    Public Property LeftTopLeft As PointF
    Public Property LeftTopRight As PointF
    Public Property LeftBottomRight As PointF
    Public Property LeftBottomLeft As PointF
    Public Property RightTopLeft As PointF
    Public Property RightTopRight As PointF
    Public Property RightBottomRight As PointF
    Public Property RightBottomLeft As PointF
    ''' <summary>
    ''' Not written to JSON and not copied on load; UpdateRectangles rebuilds them from the zone
    ''' frames.
    ''' </summary>
    <JsonIgnore>
    Public Property LeftRectangles As List(Of WarpRectangle)
    <JsonIgnore>
    Public Property RightRectangles As List(Of WarpRectangle)
    ''' <summary>
    ''' Size of the rotated photo the source corners refer to; 0 or below means unknown and fails
    ''' validation.
    ''' </summary>
    Public Property SourceWidth As Integer
    Public Property SourceHeight As Integer
    Public Property Checker As WarpChecker
    ''' <summary>
    ''' Each Color with an ARGB sibling is restored from that integer by CopyAllProperties when a
    ''' profile is loaded.
    ''' </summary>
    Public Property FlecheClaireColor As Drawing.Color
    Public Property FlecheClaireColorARGB As Integer
    Public Property FlecheClaireHSVData As Double()
    Public Property IsCalibratedFlecheClaire As Boolean
    Public Property FlecheSombreColor As Drawing.Color
    Public Property FlecheSombreColorARGB As Integer
    Public Property FlecheSombreHSVData As Double()
    Public Property IsCalibratedFlecheSombre As Boolean
    Public Property FondColor As Drawing.Color
    Public Property FondColorARGB As Integer
    Public Property FondHSVData As Double()
    Public Property IsCalibratedFond As Boolean
    Public Property BordureColor As Drawing.Color
    Public Property BordureColorARGB As Integer
    Public Property BordureHSVData As Double()
    Public Property IsCalibratedBordure As Boolean
    Public Property Dice1Color As Drawing.Color
    Public Property Dice1ColorARGB As Integer
    Public Property Dice1HSVData As Double()
    Public Property Dice1AverageWidth As Integer
    Public Property Dice1AverageHeight As Integer
    Public Property Dice1MinArea As Integer
    Public Property Dice1MaxArea As Integer
    Public Property IsCalibratedDice1 As Boolean
    Public Property Dice2Color As Drawing.Color
    Public Property Dice2ColorARGB As Integer
    Public Property Dice2HSVData As Double()
    Public Property Dice2AverageWidth As Double
    Public Property Dice2AverageHeight As Double
    Public Property Dice2MinArea As Integer
    Public Property Dice2MaxArea As Integer
    Public Property IsCalibratedDice2 As Boolean
    Public Property CubeColor As Drawing.Color
    Public Property CubeColorARGB As Integer
    Public Property CubeHSVData As Double()
    Public Property CubeAverageWidth As Integer
    Public Property CubeAverageHeight As Integer
    Public Property CubeMinArea As Integer
    Public Property CubeMaxArea As Integer
    Public Property IsCalibratedCube As Boolean
    Public Const MargeRectanglesSourceParDefaut As Double = 0.05
    Public Const ActiverAdaptationResolutionSource As Boolean = True
    ''' <summary>
    ''' WarpWidth and WarpHeight are set before Reset because LegacyWarpToSource divides by them;
    ''' the zone and logo arrays start as Nothing and are built on first access.
    ''' </summary>
    Public Sub New()
        Version = CurrentVersion
        NomModele = "ProfilActuel"
        Commentaire = ""
        DateCreation = Date.Now
        DateModification = Date.Now
        CameraIpWebcamUrl = CameraIpWebcamUrlParDefaut
        CheminExecutableXG = ""
        AdresseScriptEnvoiMat = LicenceConfig.AdresseEnvoiMat
        NomCouleurClaire = NomCouleurClaireParDefaut
        NomCouleurFoncee = NomCouleurFonceeParDefaut
        WarpWidth = LargeurWarpMinimale
        WarpHeight = 1000
        SlotHeight = 92
        SourceRotation = 180
        ZonesLogo = Nothing
        ReferenceLogoSignature = ""
        ReferenceLogoDate = Date.MinValue
        PlateauAvecLogo = False
        LimiteDroiteBandeVideau = -1
        CadresZones = Nothing
        LeftRectangles = New List(Of WarpRectangle)()
        RightRectangles = New List(Of WarpRectangle)()
        Checker = New WarpChecker()
        Dice1HSVData = New Double(2) {}
        Dice2HSVData = New Double(2) {}
        Reset()
    End Sub
End Class
