' Board photos drawn for tests and tries (no copied images), with the calibration profile that
' straightens and reads them.
'
' How to use it:
'   Dim photo As Bitmap = PhotosPlateau.DessinerPhoto("-b----E-C---eE---c-e----B-", 3, 1)
'   Dim profil As WarpCalibration = PhotosPlateau.ProfilPourPhoto()
'   Dim warp As Bitmap = New WarpEngine().CorrectPerspective(photo, profil)   ' 1650 x 1000
' - The position is the 26-char board part of an XGID (a whole "XGID=...:..." works too), as
'   BoardManager.LoadFromXGID reads it: index 0 black bar, 1..24 points, 25 white bar,
'   capitals White. White is the light colour (CheckerDetector state 1), Black the dark one (2).
'   Camera zone N shows point N (CheckerDetector.GetDetectionZone); a point shows at most five.
' - de1, de2: dice faces (0 = no die), drawn at (1017, 502) and (1241, 502) of the straightened
'   board, across slot 4 of points 4-5 and 20-21, 2-3 and 22-23 (DicePipAnalyzer reads them with
'   the profile's SlotHeight). videau: the cube's value (0 = no cube), placeVideau 0 in the
'   middle of the cube band right of the board, -1 at its top, 1 at its bottom.
' - inclinaison: 0 for a frontal view; 0.1 narrows the far (top) edge by 10 % on each side.
'   Give ProfilPourPhoto the same value.
' - EcrirePhoto(chemin, ...) writes the photo as JPEG or PNG (by the extension);
'   profil.SaveModel(CalibrationProfileStore.GetCurrentProfilePath()) puts the profile in place
'   for the program (its CameraIpWebcamUrl is http://127.0.0.1:8080, the camera stand-in).
' - From the command line (tests/Dessin builds this file as an exe):
'   mono tests/Dessin/bin/Debug/net48/DessinPhotos.exe <folder> [-i 0.1] <position>[/<dice>[/<cube>]] ...
'   writes 01.jpg, 02.jpg... (one per position, e.g. "-b----E-C---eE---c-e----B-/31") and
'   ProfilActuel.json into <folder>.
' - The camera stand-in (stubs/Serveurs) serves the newest photo written into its folder.
' - OpenCV and GDI+ each carry a libjpeg: PreparerOpenCv (called by everything here) loads GDI+,
'   then OpenCV's native library with RTLD_DEEPBIND, on Linux, so that both read and write JPEG.
'   A test that touches OpenCV before any drawing calls PreparerOpenCv itself.
Imports Femto
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

Public Module PhotosPlateau

    Public Const LargeurPhoto As Integer = 1440
    Public Const HauteurPhoto As Integer = 1080
    ' Drawn sizes, in pixels of the straightened board (1650 x 1000).
    Public Const RayonDame As Integer = 42
    Public Const CoteDe As Integer = 52
    Public Const CoteVideau As Integer = 60

    Public ReadOnly DameClaire As Color = Color.FromArgb(240, 235, 220)
    Public ReadOnly DameFoncee As Color = Color.FromArgb(40, 40, 45)
    Public ReadOnly FlecheClaire As Color = Color.FromArgb(215, 190, 120)
    Public ReadOnly FlecheSombre As Color = Color.FromArgb(50, 70, 130)
    Public ReadOnly Fond As Color = Color.FromArgb(40, 130, 80)
    Public ReadOnly Bordure As Color = Color.FromArgb(100, 60, 30)
    Public ReadOnly Table As Color = Color.FromArgb(70, 70, 75)
    Public ReadOnly De As Color = Color.FromArgb(210, 30, 40)
    Public ReadOnly Videau As Color = Color.FromArgb(230, 200, 40)

    Private Declare Function dlopen Lib "libdl.so.2" (chemin As String, mode As Integer) As IntPtr
    Private ReadOnly _verrou As New Object()
    Private _openCvPret As Boolean

    Public Sub PreparerOpenCv()
        SyncLock _verrou
            If _openCvPret OrElse Environment.OSVersion.Platform <> PlatformID.Unix Then Return
            _openCvPret = True
            ' GDI+ first, so that it binds the system libjpeg; then OpenCV with RTLD_NOW |
            ' RTLD_DEEPBIND, so that it binds its own. WinForms too, as at the program's start:
            ' its X11 driver loads GTK 2, which aborts once OpenCV's GTK 3 is loaded (the
            ' context a control installs on the test's thread is taken back off).
            Using New Bitmap(1, 1)
            End Using
            Dim contexte = Threading.SynchronizationContext.Current
            Using New Windows.Forms.Control()
            End Using
            Threading.SynchronizationContext.SetSynchronizationContext(contexte)
            dlopen(Path.Combine(Path.GetDirectoryName(GetType(WarpEngine).Assembly.Location), "libOpenCvSharpExtern.so"), 2 Or 8)
        End SyncLock
    End Sub

    Private Function Bgr(c As Color) As Scalar
        Return New Scalar(c.B, c.G, c.R)
    End Function

    ' Scene (straightened board) to photo: the board's corners land on this quadrilateral.
    Private Function Homographie(inclinaison As Double) As Mat
        Dim l As Single = LargeurPhoto * 0.06F, r As Single = LargeurPhoto * 0.94F
        Dim retrait As Single = CSng((r - l) * inclinaison)
        Dim scene = {New Point2f(0, 0), New Point2f(1650, 0), New Point2f(1650, 1000), New Point2f(0, 1000)}
        Dim photo = {New Point2f(l + retrait, HauteurPhoto * 0.14F), New Point2f(r - retrait, HauteurPhoto * 0.14F),
                     New Point2f(r, HauteurPhoto * 0.9F), New Point2f(l, HauteurPhoto * 0.9F)}
        Return Cv2.GetPerspectiveTransform(scene, photo)
    End Function

    Private Function Compte(c As Char) As Integer
        Return AscW(Char.ToUpper(c)) - AscW("A"c) + 1
    End Function

    Private Sub Dame(scene As Mat, x As Double, y As Double, claire As Boolean)
        Dim centre As New OpenCvSharp.Point(CInt(x), CInt(y))
        Cv2.Circle(scene, centre, RayonDame, Bgr(If(claire, DameClaire, DameFoncee)), -1, LineTypes.AntiAlias)
        Cv2.Circle(scene, centre, RayonDame - 2, If(claire, New Scalar(90, 90, 90), New Scalar(150, 150, 150)), 3, LineTypes.AntiAlias)
    End Sub

    Private Sub DessinerDe(scene As Mat, cx As Integer, cy As Integer, valeur As Integer)
        Dim d As Integer = CoteDe \ 2, q As Integer = 11
        Cv2.Rectangle(scene, New Rect(cx - d, cy - d, CoteDe, CoteDe), Bgr(De), -1)
        Dim points As New List(Of (Integer, Integer))
        If valeur Mod 2 = 1 Then points.Add((0, 0))
        If valeur >= 2 Then points.AddRange({(-q, -q), (q, q)})
        If valeur >= 4 Then points.AddRange({(q, -q), (-q, q)})
        If valeur = 6 Then points.AddRange({(-q, 0), (q, 0)})
        For Each p In points
            Cv2.Circle(scene, New OpenCvSharp.Point(cx + p.Item1, cy + p.Item2), 3, Scalar.White, -1, LineTypes.AntiAlias)
        Next
    End Sub

    Private Function DessinerMat(xgid As String, de1 As Integer, de2 As Integer, valeurVideau As Integer, placeVideau As Integer, inclinaison As Double) As Mat
        PreparerOpenCv()
        Dim plateau As String = xgid.Replace("XGID=", "").Split(":"c)(0)
        If plateau.Length <> 26 Then Throw New ArgumentException("Le board XGID doit contenir 26 caractères.")
        Dim cal As New WarpCalibration()
        Using scene As New Mat(1000, 1650, MatType.CV_8UC3, Bgr(Bordure))
            Dim haut As Single = WarpCalibration.CanonicalTopY, bas As Single = WarpCalibration.CanonicalBottomY
            For Each moitie In {(WarpCalibration.CanonicalLeftX1, WarpCalibration.CanonicalLeftX2), (WarpCalibration.CanonicalRightX1, WarpCalibration.CanonicalRightX2)}
                Cv2.Rectangle(scene, New Rect(CInt(moitie.Item1), CInt(haut), CInt(moitie.Item2 - moitie.Item1), CInt(bas - haut)), Bgr(Fond), -1)
            Next
            ' Arrows, then checkers, in the zones the detector reads (camera zone N = point N).
            For numero As Integer = 1 To 24
                Dim zone As WarpRectangle = CheckerDetector.GetDetectionZone(cal, numero)
                Dim x1 As Integer = CInt(zone.P1.X) + 4, x2 As Integer = CInt(zone.P2.X) - 4
                Dim enHaut As Boolean = numero > 12
                Dim baseY As Integer = CInt(If(enHaut, zone.P1.Y, zone.P4.Y))
                Dim pointeY As Integer = baseY + If(enHaut, 420, -420)
                Cv2.FillConvexPoly(scene, {New OpenCvSharp.Point(x1, baseY), New OpenCvSharp.Point(x2, baseY), New OpenCvSharp.Point((x1 + x2) \ 2, pointeY)},
                                   Bgr(If(numero Mod 2 = 0, FlecheClaire, FlecheSombre)), LineTypes.AntiAlias)
                Dim c As Char = plateau(numero)
                If c = "-"c Then Continue For
                Dim hauteurSlot As Double = cal.HauteurSlotZone(numero)
                For s As Integer = 0 To Math.Min(5, Compte(c)) - 1
                    Dim y As Double = If(enHaut, zone.P1.Y + (s + 0.5) * hauteurSlot, zone.P4.Y - (s + 0.5) * hauteurSlot)
                    Dim x As Double = (zone.P1.X + zone.P2.X) / 2
                    Dame(scene, x, y, Char.IsUpper(c))
                Next
            Next
            ' Bar: black (index 0) above the middle, white (index 25) below.
            Dim xBarre As Double = (WarpCalibration.CanonicalLeftX2 + WarpCalibration.CanonicalRightX1) / 2
            For Each barre In {(plateau(0), -1), (plateau(25), 1)}
                If barre.Item1 = "-"c Then Continue For
                For k As Integer = 0 To Math.Min(5, Compte(barre.Item1)) - 1
                    Dame(scene, xBarre, 502 + barre.Item2 * (48 + k * 88), barre.Item2 = 1)
                Next
            Next
            If de1 > 0 Then DessinerDe(scene, 1017, 502, de1)
            If de2 > 0 Then DessinerDe(scene, 1241, 502, de2)
            If valeurVideau > 0 Then
                Dim cx As Integer = CInt((WarpCalibration.CanonicalRightX2 + 1650) / 2)
                Dim cy As Integer = 502 + placeVideau * 400
                Cv2.Rectangle(scene, New Rect(cx - CoteVideau \ 2, cy - CoteVideau \ 2, CoteVideau, CoteVideau), Bgr(Videau), -1)
                Dim texte As String = If(valeurVideau = 1, "64", valeurVideau.ToString())
                Cv2.PutText(scene, texte, New OpenCvSharp.Point(cx - 11 * texte.Length, cy + 11), HersheyFonts.HersheySimplex, 1.0, Scalar.Black, 2, LineTypes.AntiAlias)
            End If
            Dim photo As New Mat()
            Using h As Mat = Homographie(inclinaison)
                Cv2.WarpPerspective(scene, photo, h, New OpenCvSharp.Size(LargeurPhoto, HauteurPhoto), InterpolationFlags.Linear, BorderTypes.Constant, Bgr(Table))
            End Using
            Return photo
        End Using
    End Function

    Public Function DessinerPhoto(xgid As String, Optional de1 As Integer = 0, Optional de2 As Integer = 0, Optional videau As Integer = 0,
                                  Optional placeVideau As Integer = 0, Optional inclinaison As Double = 0) As Bitmap
        Using photo As Mat = DessinerMat(xgid, de1, de2, videau, placeVideau, inclinaison)
            Return photo.ToBitmap()
        End Using
    End Function

    Public Sub EcrirePhoto(chemin As String, xgid As String, Optional de1 As Integer = 0, Optional de2 As Integer = 0, Optional videau As Integer = 0,
                           Optional placeVideau As Integer = 0, Optional inclinaison As Double = 0)
        Using photo As Mat = DessinerMat(xgid, de1, de2, videau, placeVideau, inclinaison)
            Cv2.ImWrite(chemin, photo)
        End Using
    End Sub

    ' The profile a user would make in the calibration window for these photos: both source
    ' rectangles on the drawn board, no rotation, and the drawn colours and sizes sampled.
    Public Function ProfilPourPhoto(Optional inclinaison As Double = 0) As WarpCalibration
        PreparerOpenCv()
        Dim p As New WarpCalibration With {.SourceRotation = 0, .SourceWidth = LargeurPhoto, .SourceHeight = HauteurPhoto,
                                           .CameraIpWebcamUrl = "http://127.0.0.1:8080"}
        Dim cibles = {p.LeftTopLeft, p.LeftTopRight, p.LeftBottomRight, p.LeftBottomLeft, p.RightTopLeft, p.RightTopRight, p.RightBottomRight, p.RightBottomLeft}
        Dim sources As Point2f()
        Using h As Mat = Homographie(inclinaison)
            sources = Cv2.PerspectiveTransform(cibles.Select(Function(c) New Point2f(c.X, c.Y)), h)
        End Using
        Dim s = sources.Select(Function(c) New PointF(c.X, c.Y)).ToArray()
        p.SourceLeftTopLeft = s(0) : p.SourceLeftTopRight = s(1) : p.SourceLeftBottomRight = s(2) : p.SourceLeftBottomLeft = s(3)
        p.SourceRightTopLeft = s(4) : p.SourceRightTopRight = s(5) : p.SourceRightBottomRight = s(6) : p.SourceRightBottomLeft = s(7)
        p.SourceBoardCalibrated = True
        With p.Checker
            .Player1Color = DameClaire : .Player1HSV = Hsv(DameClaire) : .IsCalibratedPlayer1 = True
            .Player2Color = DameFoncee : .Player2HSV = Hsv(DameFoncee) : .IsCalibratedPlayer2 = True
            .AverageDiameter = 2 * RayonDame
            .MinArea = Math.PI * RayonDame * RayonDame * 0.7 : .MaxArea = Math.PI * RayonDame * RayonDame * 1.3
        End With
        p.FlecheClaireColor = FlecheClaire : p.FlecheClaireColorARGB = FlecheClaire.ToArgb() : p.FlecheClaireHSVData = HsvData(FlecheClaire) : p.IsCalibratedFlecheClaire = True
        p.FlecheSombreColor = FlecheSombre : p.FlecheSombreColorARGB = FlecheSombre.ToArgb() : p.FlecheSombreHSVData = HsvData(FlecheSombre) : p.IsCalibratedFlecheSombre = True
        p.FondColor = Fond : p.FondColorARGB = Fond.ToArgb() : p.FondHSVData = HsvData(Fond) : p.IsCalibratedFond = True
        p.BordureColor = Bordure : p.BordureColorARGB = Bordure.ToArgb() : p.BordureHSVData = HsvData(Bordure) : p.IsCalibratedBordure = True
        Dim aireDe As Integer = CoteDe * CoteDe, aireVideau As Integer = CoteVideau * CoteVideau
        p.Dice1Color = De : p.Dice1ColorARGB = De.ToArgb() : p.Dice1HSVData = HsvData(De) : p.IsCalibratedDice1 = True
        p.Dice1AverageWidth = CoteDe : p.Dice1AverageHeight = CoteDe : p.Dice1MinArea = CInt(aireDe * 0.7) : p.Dice1MaxArea = CInt(aireDe * 1.3)
        p.Dice2Color = De : p.Dice2ColorARGB = De.ToArgb() : p.Dice2HSVData = HsvData(De) : p.IsCalibratedDice2 = True
        p.Dice2AverageWidth = CoteDe : p.Dice2AverageHeight = CoteDe : p.Dice2MinArea = CInt(aireDe * 0.7) : p.Dice2MaxArea = CInt(aireDe * 1.3)
        p.CubeColor = Videau : p.CubeColorARGB = Videau.ToArgb() : p.CubeHSVData = HsvData(Videau) : p.IsCalibratedCube = True
        p.CubeAverageWidth = CoteVideau : p.CubeAverageHeight = CoteVideau : p.CubeMinArea = CInt(aireVideau * 0.7) : p.CubeMaxArea = CInt(aireVideau * 1.3)
        Return p
    End Function

    ' OpenCV HSV (H 0-180), as the calibration window samples it.
    Private Function Hsv(c As Color) As Scalar
        Using pixel As New Mat(1, 1, MatType.CV_8UC3, Bgr(c)), hsvMat As New Mat()
            Cv2.CvtColor(pixel, hsvMat, ColorConversionCodes.BGR2HSV)
            Dim v As Vec3b = hsvMat.Get(Of Vec3b)(0, 0)
            Return New Scalar(v.Item0, v.Item1, v.Item2)
        End Using
    End Function

    Private Function HsvData(c As Color) As Double()
        Dim s As Scalar = Hsv(c)
        Return {s.Val0, s.Val1, s.Val2}
    End Function

    ' Command: <folder> [-i <tilt>] <position>[/<dice>[/<cube>]] ...
    Public Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("DessinPhotos <dossier> [-i inclinaison] <position XGID>[/<dés, ex. 31>[/<videau>]] ...")
            Return
        End If
        Dim dossier As String = args(0)
        Directory.CreateDirectory(dossier)
        Dim inclinaison As Double = 0
        Dim numero As Integer = 0
        Dim i As Integer = 1
        While i < args.Length
            If args(i) = "-i" Then
                inclinaison = Double.Parse(args(i + 1), Globalization.CultureInfo.InvariantCulture)
                i += 2
                Continue While
            End If
            Dim parties As String() = args(i).Split("/"c)
            Dim des As String = If(parties.Length > 1, parties(1), "")
            numero += 1
            EcrirePhoto(Path.Combine(dossier, numero.ToString("00") & ".jpg"), parties(0),
                        If(des.Length > 0, CInt(des.Substring(0, 1)), 0), If(des.Length > 1, CInt(des.Substring(1, 1)), 0),
                        If(parties.Length > 2, CInt(parties(2)), 0), 0, inclinaison)
            i += 1
        End While
        ProfilPourPhoto(inclinaison).SaveModel(Path.Combine(dossier, "ProfilActuel.json"))
    End Sub

End Module
