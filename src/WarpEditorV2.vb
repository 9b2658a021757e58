' Provides an interactive editor for a WarpCalibration with two parts. In source-image space it
' draws the left and right quadrilaterals over the displayed image with 16 handles, four corners
' and four edge midpoints each. It maps mouse positions onto those handles and writes moved
' handles back into the calibration's source points. In warp space it draws the target rectangles
' and numbered zones. Source coordinates reach the screen through the linear mapping in
' SourceToDisplay, and ScreenToImage inverts it. GetSourceHandles rebuilds the handle list from
' the calibration on every call, so midpoints are never stored and always follow the current
' corners.
Option Explicit On

Public Class WarpEditorV2

    ''' <summary>
    ''' Values 0-7 belong to the left rectangle and 8-15 to the right. Within each block the order
    ''' is top-left, top-right, bottom-right, bottom-left, then top, bottom, left and right
    ''' midpoints. NomPoignee relies on this layout through "&lt; 8" and "Mod 8".
    ''' </summary>
    Private Enum HandleType
        None = -1
        ' --- Rectangle source gauche ---
        LeftTopLeft = 0
        LeftTopRight = 1
        LeftBottomRight = 2
        LeftBottomLeft = 3
        LeftTopMiddle = 4
        LeftBottomMiddle = 5
        LeftLeftMiddle = 6
        LeftRightMiddle = 7

        ' --- Rectangle source droit ---
        RightTopLeft = 8
        RightTopRight = 9
        RightBottomRight = 10
        RightBottomLeft = 11
        RightTopMiddle = 12
        RightBottomMiddle = 13
        RightLeftMiddle = 14
        RightRightMiddle = 15
    End Enum

    ''' <summary>
    ''' Measured in display pixels. It is the hit radius in HitTest and the base diameter in
    ''' DrawHandle: 20 × 0.85 = 17 when selected, 20 × 0.56 = 11.2 otherwise.
    ''' </summary>
    Private Const HandleSize As Integer = 20

    ''' <summary>
    ''' The editor holds this instance and mutates it in place through MoveSourceHandle, so any
    ''' other holder of the same object sees every handle move.
    ''' </summary>
    Private ReadOnly _calibration As WarpCalibration

    ' --- États de l'éditeur ---
    Public Property Active As Boolean = False
    ''' <summary>
    ''' Holds the integer value of a HandleType, with -1 meaning no selection. Here it is only read,
    ''' to highlight the matching handle when drawing.
    ''' </summary>
    Public Property PoigneeSelectionnee As Integer = -1


#Region "Constructeur"

    Public Sub New(calibration As WarpCalibration)
        _calibration = calibration
    End Sub

#End Region

#Region "Dessin"

    ''' <summary>
    ''' Returns early when inactive or when either size is not positive, because SourceToDisplay
    ''' divides by the source size. Outlines and labels are drawn first, so the handles paint over
    ''' them.
    ''' </summary>
    Public Sub DrawWarpCalibration(g As Graphics, displayRect As RectangleF)

        If Not Me.Active Then Return
        If displayRect.Width <= 0 OrElse displayRect.Height <= 0 Then Return
        If _calibration.SourceWidth <= 0 OrElse _calibration.SourceHeight <= 0 Then Return

        Me.DrawSourceRectangle(g, displayRect,
                               New PointF() {_calibration.SourceLeftTopLeft,
                                             _calibration.SourceLeftTopRight,
                                             _calibration.SourceLeftBottomRight,
                                             _calibration.SourceLeftBottomLeft},
                               Color.Lime, "GAUCHE")

        Me.DrawSourceRectangle(g, displayRect,
                               New PointF() {_calibration.SourceRightTopLeft,
                                             _calibration.SourceRightTopRight,
                                             _calibration.SourceRightBottomRight,
                                             _calibration.SourceRightBottomLeft},
                               Color.Cyan, "DROITE")

        ' Poignées (16 au total)
        For Each handle In Me.GetSourceHandles()
            WarpEditorV2.DrawHandle(g,
                                    Me.SourceToDisplay(handle.pointSource, displayRect),
                                    CInt(handle.handleType) = Me.PoigneeSelectionnee)
        Next handle

    End Sub

    ''' <summary>
    ''' Draws in warp space: the translate-then-scale transform maps warp coordinates straight into
    ''' displayRect. For example, WarpWidth 1000 and a display width of 500 give scaleX 0.5, so x =
    ''' 200 lands at displayRect.X + 100.
    ''' </summary>
    Public Sub DrawBoardCalibration(g As Graphics, displayRect As RectangleF)

        If displayRect.Width <= 0 OrElse displayRect.Height <= 0 Then Return
        If _calibration.WarpWidth <= 0 OrElse _calibration.WarpHeight <= 0 Then Return

        Dim scaleX As Single = displayRect.Width / _calibration.WarpWidth
        Dim scaleY As Single = displayRect.Height / _calibration.WarpHeight

        ' Skips drawing rather than handing a non-finite scale to ScaleTransform.
        If Single.IsNaN(scaleX) OrElse Single.IsInfinity(scaleX) OrElse
           Single.IsNaN(scaleY) OrElse Single.IsInfinity(scaleY) Then Return

        ' The original matrix is restored in Finally so later drawing on g is not left scaled,
        ' even when an index below throws.
        Dim savedTransform = g.Transform
        Try
            g.TranslateTransform(displayRect.X, displayRect.Y)
            g.ScaleTransform(scaleX, scaleY)

            ' Les deux rectangles principaux, toujours dessinés
            Using penLeft As New Pen(Color.Lime, 2.0F)
                g.DrawPolygon(penLeft, New PointF() {_calibration.LeftTopLeft,
                                                     _calibration.LeftTopRight,
                                                     _calibration.LeftBottomRight,
                                                     _calibration.LeftBottomLeft})
            End Using

            Using penRight As New Pen(Color.Cyan, 2.0F)
                g.DrawPolygon(penRight, New PointF() {_calibration.RightTopLeft,
                                                      _calibration.RightTopRight,
                                                      _calibration.RightBottomRight,
                                                      _calibration.RightBottomLeft})
            End Using

            ' Zone outlines for every entry of both lists, with no count assumed.
            Using penRed As New Pen(Color.Red, 1)
                For Each z In _calibration.LeftRectangles
                    g.DrawPolygon(penRed, New PointF() {z.P1, z.P2, z.P3, z.P4})
                Next z
                For Each z In _calibration.RightRectangles
                    g.DrawPolygon(penRed, New PointF() {z.P1, z.P2, z.P3, z.P4})
                Next z
            End Using

            ' Numérotation dans l'ordre de génération source : droite décroissante
            ' (idx 11,9,...,1), gauche décroissante (idx 11,9,...,1),
            ' gauche croissante (idx 0,2,...,10), droite croissante (idx 0,2,...,10).
            Dim numero As Integer = 1
            For i As Integer = 11 To 1 Step -2
                WarpEditorV2.DrawZoneNumber(g, _calibration.RightRectangles(i), numero)
                numero += 1
            Next i
            For i As Integer = 11 To 1 Step -2
                WarpEditorV2.DrawZoneNumber(g, _calibration.LeftRectangles(i), numero)
                numero += 1
            Next i
            For i As Integer = 0 To 10 Step 2
                WarpEditorV2.DrawZoneNumber(g, _calibration.LeftRectangles(i), numero)
                numero += 1
            Next i
            For i As Integer = 0 To 10 Step 2
                WarpEditorV2.DrawZoneNumber(g, _calibration.RightRectangles(i), numero)
                numero += 1
            Next i
        Finally
            g.Transform = savedTransform
            savedTransform.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Maps each source corner to display space, then draws the closed outline and its label. The
    ''' label is placed at the vertex average, shifted by (-32, -10) pixels so the text sits roughly
    ''' centred.
    ''' </summary>
    Private Sub DrawSourceRectangle(g As Graphics, displayRect As RectangleF,
                                    sourcePoints() As PointF, couleur As Color, libelle As String)
        ' Fait correspondre les coins du rectangle image aux coins du rectangle affichage
        Dim points As PointF() = sourcePoints.Select(Function(p) Me.SourceToDisplay(p, displayRect)).ToArray()
        Using crayon As New Pen(couleur, 2)
            g.DrawPolygon(crayon, points)
        End Using
        ' Averages the four vertices, not the area centroid; for a convex quadrilateral the result
        ' is still inside it.
        Dim centreX As Single = CSng(points.Average(Function(p) p.X))
        Dim centreY As Single = CSng(points.Average(Function(p) p.Y))
        Using police As New Font("Arial", 11, FontStyle.Bold)
            Using brush As New SolidBrush(couleur)
                g.DrawString(libelle, police, brush, centreX - 32, centreY - 10)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Centres the circle on the point by offsetting half the diameter on each axis.
    ''' </summary>
    Private Shared Sub DrawHandle(g As Graphics, pointAffiche As PointF, Optional selectionnee As Boolean = False)
        Dim taille As Single = WarpEditorV2.HandleSize * If(selectionnee, 0.85F, 0.56F)
        Using brush As New SolidBrush(If(selectionnee, Color.Yellow, Color.Red))
            g.FillEllipse(brush,
                  pointAffiche.X - taille / 2, pointAffiche.Y - taille / 2,
                  taille, taille)
        End Using
    End Sub

    ''' <summary>
    ''' Averages the four vertices. Single divided by Integer yields Single in Visual Basic, so no
    ''' rounding occurs.
    ''' </summary>
    Private Shared Function GetRectangleCenter(rectangle As WarpRectangle) As PointF
        Return New PointF((rectangle.P1.X + rectangle.P2.X + rectangle.P3.X + rectangle.P4.X) / 4,
                          (rectangle.P1.Y + rectangle.P2.Y + rectangle.P3.Y + rectangle.P4.Y) / 4)
    End Function

    ''' <summary>
    ''' Runs under DrawBoardCalibration's transform, so the 24-point font and the (-8, -10) offset
    ''' are in warp units and scale with the display.
    ''' </summary>
    Private Shared Sub DrawZoneNumber(g As Graphics, rectangle As WarpRectangle, numero As Integer)
        Dim centre = WarpEditorV2.GetRectangleCenter(rectangle)

        Using police As New Font("Arial", 24, FontStyle.Bold)
            Using brun As New SolidBrush(Color.Black)
                g.DrawString(numero.ToString(), police, brun, centre.X - 8, centre.Y - 10)
            End Using
        End Using
    End Sub

#End Region

#Region "Poignées"

    ''' <summary>
    ''' Linear search over the 16 handles. Returns Nothing for any index outside 0-15, including -1.
    ''' For a midpoint handle it returns the midpoint computed from the current corners.
    ''' </summary>
    Public Function PositionPoignee(handleIndex As Integer) As PointF?
        For Each handle In Me.GetSourceHandles()
            If CInt(handle.handleType) = handleIndex Then Return handle.pointSource
        Next handle
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the label from the index alone, so it needs no instance. Below 8 means left and the
    ''' rest right, while Mod 8 picks the segment. For example, 13 gives "milieu du bord bas du
    ''' rectangle DROITE (bleu)", and any index outside 0-15 gives "".
    ''' </summary>
    Public Shared Function NomPoignee(handleIndex As Integer) As String
        If handleIndex < 0 OrElse handleIndex > 15 Then Return ""
        Dim rectangle = If(handleIndex < 8, "GAUCHE (vert)", "DROITE (bleu)")
        Dim rectangleSegment() As String =
    {"coin haut gauche",
     "coin haut droit",
     "coin bas droit",
     "coin bas gauche",
     "milieu du bord haut",
     "milieu du bord bas",
     "milieu du bord gauche",
     "milieu du bord droit"}
        Return $"{rectangleSegment(handleIndex Mod 8)} du rectangle {rectangle}"
    End Function

    ''' <summary>
    ''' Moves a handle by a relative offset and clamps the result to [0, size - 1] on each axis. For
    ''' example, SourceWidth 1920, x = 1915 and dx = 10 gives Min(1919, 1925) = 1919. For a midpoint
    ''' handle MoveSourceHandle then keeps only one axis of the result.
    ''' </summary>
    Public Sub DeplacerPoignee(handleIndex As Integer, dx As Single, dy As Single)
        Dim position = Me.PositionPoignee(handleIndex)
        If position Is Nothing Then Return
        Dim x = Math.Max(0.0F, Math.Min(_calibration.SourceWidth - 1.0F, position.Value.X + dx))
        Dim y = Math.Max(0.0F, Math.Min(_calibration.SourceHeight - 1.0F, position.Value.Y + dy))
        Me.MoveSourceHandle(handleIndex, New PointF(x, y))
    End Sub

#End Region

#Region "mesures"

    ''' <summary>
    ''' A fresh list on every call, in enum order, with midpoints derived from the current corners.
    ''' HitTest priority and draw order both come from this order.
    ''' </summary>
    Private Function GetSourceHandles() As List(Of (handleType As HandleType, pointSource As PointF))
        Return New List(Of (HandleType, PointF)) From {
        (HandleType.LeftTopLeft, _calibration.SourceLeftTopLeft),
        (HandleType.LeftTopRight, _calibration.SourceLeftTopRight),
        (HandleType.LeftBottomRight, _calibration.SourceLeftBottomRight),
        (HandleType.LeftBottomLeft, _calibration.SourceLeftBottomLeft),
        (HandleType.LeftTopMiddle, Midpoint(_calibration.SourceLeftTopLeft, _calibration.SourceLeftTopRight)),
        (HandleType.LeftBottomMiddle, Midpoint(_calibration.SourceLeftBottomLeft, _calibration.SourceLeftBottomRight)),
        (HandleType.LeftLeftMiddle, Midpoint(_calibration.SourceLeftTopLeft, _calibration.SourceLeftBottomLeft)),
        (HandleType.LeftRightMiddle, Midpoint(_calibration.SourceLeftTopRight, _calibration.SourceLeftBottomRight)),
        (HandleType.RightTopLeft, _calibration.SourceRightTopLeft),
        (HandleType.RightTopRight, _calibration.SourceRightTopRight),
        (HandleType.RightBottomRight, _calibration.SourceRightBottomRight),
        (HandleType.RightBottomLeft, _calibration.SourceRightBottomLeft),
        (HandleType.RightTopMiddle, Midpoint(_calibration.SourceRightTopLeft, _calibration.SourceRightTopRight)),
        (HandleType.RightBottomMiddle, Midpoint(_calibration.SourceRightBottomLeft, _calibration.SourceRightBottomRight)),
        (HandleType.RightLeftMiddle, Midpoint(_calibration.SourceRightTopLeft, _calibration.SourceRightBottomLeft)),
        (HandleType.RightRightMiddle, Midpoint(_calibration.SourceRightTopRight, _calibration.SourceRightBottomRight))}
    End Function

    ''' <summary>
    ''' Returns the first handle, in list order, whose display position lies within 20 pixels. Where
    ''' handles overlap, left beats right and corners beat midpoints. Only an exactly empty
    ''' rectangle is rejected up front.
    ''' </summary>
    Public Function HitTest(pt As PointF, displayRect As RectangleF) As Integer
        If displayRect = RectangleF.Empty Then Return -1
        For Each handle In Me.GetSourceHandles()
            Dim ptAffiche = Me.SourceToDisplay(handle.pointSource, displayRect)
            If WarpEditorV2.Distance(pt, ptAffiche) < WarpEditorV2.HandleSize Then Return CInt(handle.handleType)
        Next handle
        Return -1

    End Function

    ''' <summary>
    ''' Inverts SourceToDisplay and clamps to the image bounds. For example, displayRect.X 100,
    ''' width 960, SourceWidth 1920 and pt.X 580 give (580 - 100) × 1920 / 960 = 960. When any size
    ''' is not positive it returns (0, 0), the same value as a click on the top-left pixel.
    ''' </summary>
    Public Function ScreenToImage(pt As PointF, displayRect As RectangleF) As PointF
        If displayRect.Width <= 0 OrElse displayRect.Height <= 0 OrElse
    _calibration.SourceWidth <= 0 OrElse _calibration.SourceHeight <= 0 Then Return PointF.Empty

        Dim imgX As Single = (pt.X - displayRect.X) * _calibration.SourceWidth / displayRect.Width
        Dim imgY As Single = (pt.Y - displayRect.Y) * _calibration.SourceHeight / displayRect.Height
        imgX = Math.Max(0.0F, Math.Min(_calibration.SourceWidth - 1.0F, imgX))
        imgY = Math.Max(0.0F, Math.Min(_calibration.SourceHeight - 1.0F, imgY))
        Return New PointF(imgX, imgY)
    End Function

    ''' <summary>
    ''' Corner handles replace their point outright. Midpoint handles move both corners of their
    ''' edge along one axis only: top and bottom set Y, left and right set X, and the other
    ''' coordinate of pointSource is ignored. For example, LeftTopMiddle moved to (500, 40) turns
    ''' top-left (10, 30) into (10, 40) and top-right (300, 35) into (300, 40), which levels that
    ''' edge. No clamping happens here, and an index outside 0-15 changes nothing.
    ''' </summary>
    Public Sub MoveSourceHandle(handleIndex As Integer, pointSource As PointF)
        Dim handle As HandleType = CType(handleIndex, HandleType)
        ' Mise à jour des coordonnées liées lorsqu'il s'agit d'un milieu de bord.
        Select Case handle
            Case HandleType.LeftTopLeft
                _calibration.SourceLeftTopLeft = pointSource
            Case HandleType.LeftTopRight
                _calibration.SourceLeftTopRight = pointSource
            Case HandleType.LeftBottomRight
                _calibration.SourceLeftBottomRight = pointSource
            Case HandleType.LeftBottomLeft
                _calibration.SourceLeftBottomLeft = pointSource
            Case HandleType.LeftTopMiddle
                _calibration.SourceLeftTopLeft = New PointF(_calibration.SourceLeftTopLeft.X, pointSource.Y)
                _calibration.SourceLeftTopRight = New PointF(_calibration.SourceLeftTopRight.X, pointSource.Y)
            Case HandleType.LeftBottomMiddle
                _calibration.SourceLeftBottomLeft = New PointF(_calibration.SourceLeftBottomLeft.X, pointSource.Y)
                _calibration.SourceLeftBottomRight = New PointF(_calibration.SourceLeftBottomRight.X, pointSource.Y)
            Case HandleType.LeftLeftMiddle
                _calibration.SourceLeftTopLeft = New PointF(pointSource.X, _calibration.SourceLeftTopLeft.Y)
                _calibration.SourceLeftBottomLeft = New PointF(pointSource.X, _calibration.SourceLeftBottomLeft.Y)
            Case HandleType.LeftRightMiddle
                _calibration.SourceLeftTopRight = New PointF(pointSource.X, _calibration.SourceLeftTopRight.Y)
                _calibration.SourceLeftBottomRight = New PointF(pointSource.X, _calibration.SourceLeftBottomRight.Y)
            Case HandleType.RightTopLeft
                _calibration.SourceRightTopLeft = pointSource
            Case HandleType.RightTopRight
                _calibration.SourceRightTopRight = pointSource
            Case HandleType.RightBottomRight
                _calibration.SourceRightBottomRight = pointSource
            Case HandleType.RightBottomLeft
                _calibration.SourceRightBottomLeft = pointSource
            Case HandleType.RightTopMiddle
                _calibration.SourceRightTopLeft = New PointF(_calibration.SourceRightTopLeft.X, pointSource.Y)
                _calibration.SourceRightTopRight = New PointF(_calibration.SourceRightTopRight.X, pointSource.Y)
            Case HandleType.RightBottomMiddle
                _calibration.SourceRightBottomLeft = New PointF(_calibration.SourceRightBottomLeft.X, pointSource.Y)
                _calibration.SourceRightBottomRight = New PointF(_calibration.SourceRightBottomRight.X, pointSource.Y)
            Case HandleType.RightLeftMiddle
                _calibration.SourceRightTopLeft = New PointF(pointSource.X, _calibration.SourceRightTopLeft.Y)
                _calibration.SourceRightBottomLeft = New PointF(pointSource.X, _calibration.SourceRightBottomLeft.Y)
            Case HandleType.RightRightMiddle
                _calibration.SourceRightTopRight = New PointF(pointSource.X, _calibration.SourceRightTopRight.Y)
                _calibration.SourceRightBottomRight = New PointF(pointSource.X, _calibration.SourceRightBottomRight.Y)
        End Select
    End Sub

    ''' <summary>
    ''' Scales each axis independently, so the aspect ratio follows displayRect. For example, a
    ''' 1920×1080 source drawn in (0, 0, 960, 540) gives scale 0.5, so (400, 200) maps to (200,
    ''' 100). Callers ensure the source sizes are positive.
    ''' </summary>
    Private Function SourceToDisplay(pointSource As PointF, displayRect As RectangleF) As PointF
        ' Conversion coordonnées image -> affichage
        Dim scaleX As Single = displayRect.Width / _calibration.SourceWidth
        Dim scaleY As Single = displayRect.Height / _calibration.SourceHeight
        Return New PointF(displayRect.X + pointSource.X * scaleX, displayRect.Y + pointSource.Y * scaleY)
    End Function

    Private Shared Function Midpoint(a As PointF, b As PointF) As PointF
        Return New PointF((a.X + b.X) / 2.0F, (a.Y + b.Y) / 2.0F)
    End Function

    ''' <summary>
    ''' Euclidean distance, compared in HitTest against HandleSize in display pixels.
    ''' </summary>
    Private Shared Function Distance(a As PointF, b As PointF) As Single
        Dim dx As Single = a.X - b.X
        Dim dy As Single = a.Y - b.Y
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function

#End Region

End Class
