Option Explicit On

Imports OpenCvSharp
Imports OpenCvSharp.Extensions

''' <summary>
''' Maps both source quadrilaterals onto their target rectangles with a single homography.
''' </summary>
Public Class WarpEngine

#Region "Warping"

    Public Function CorrectPerspective(source As Bitmap, calibration As WarpCalibration) As Bitmap
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        If calibration Is Nothing Then Throw New ArgumentNullException(NameOf(calibration))
        Dim errorMessage As String = ""
        ' Fails before any image conversion; the exception carries the message produced by the
        ' calibration check.
        If Not calibration.ValidateSourceBoardCalibration(errorMessage) Then Throw New InvalidOperationException(errorMessage)

        Using matSource As Mat = BitmapConverter.ToMat(source)

            ' Order must match dstPoints pair by pair. Eight pairs from two rectangles feed
            ' one least-squares fit.
            Dim srcPoints As Point2d() = {
            New Point2d(calibration.SourceLeftTopLeft.X, calibration.SourceLeftTopLeft.Y),
            New Point2d(calibration.SourceLeftTopRight.X, calibration.SourceLeftTopRight.Y),
            New Point2d(calibration.SourceLeftBottomRight.X, calibration.SourceLeftBottomRight.Y),
            New Point2d(calibration.SourceLeftBottomLeft.X, calibration.SourceLeftBottomLeft.Y),
            New Point2d(calibration.SourceRightTopLeft.X, calibration.SourceRightTopLeft.Y),
            New Point2d(calibration.SourceRightTopRight.X, calibration.SourceRightTopRight.Y),
            New Point2d(calibration.SourceRightBottomRight.X, calibration.SourceRightBottomRight.Y),
            New Point2d(calibration.SourceRightBottomLeft.X, calibration.SourceRightBottomLeft.Y)}
            Dim dstPoints As Point2d() = {
            New Point2d(calibration.LeftTopLeft.X, calibration.LeftTopLeft.Y),
            New Point2d(calibration.LeftTopRight.X, calibration.LeftTopRight.Y),
            New Point2d(calibration.LeftBottomRight.X, calibration.LeftBottomRight.Y),
            New Point2d(calibration.LeftBottomLeft.X, calibration.LeftBottomLeft.Y),
            New Point2d(calibration.RightTopLeft.X, calibration.RightTopLeft.Y),
            New Point2d(calibration.RightTopRight.X, calibration.RightTopRight.Y),
            New Point2d(calibration.RightBottomRight.X, calibration.RightBottomRight.Y),
            New Point2d(calibration.RightBottomLeft.X, calibration.RightBottomLeft.Y)}

            ' Pour mémoire : FindHomography exige au moins 4 paires de points.
            Using matriceHomographie As Mat = Cv2.FindHomography(srcPoints, dstPoints, HomographyMethods.None, 3.0, Nothing, 2000, 0.995)
                ' OpenCV returns an empty matrix when the points allow no homography, for
                ' example when they are degenerate.
                If matriceHomographie Is Nothing OrElse matriceHomographie.Empty() Then
                    Throw New InvalidOperationException("Impossible de calculer le warp à partir des deux rectangles source.")
                End If

                Using matWarp As New Mat()
                    ' Output is WarpWidth × WarpHeight. Pixels that map outside the source are
                    ' filled with the constant border value.
                    Cv2.WarpPerspective(matSource, matWarp, matriceHomographie, New [OpenCvSharp].Size(calibration.WarpWidth, calibration.WarpHeight), InterpolationFlags.Linear, BorderTypes.Constant)
                    Using bitmapWarp As Bitmap = BitmapConverter.ToBitmap(matWarp)
                        ' bitmapWarp is disposed when the Using block ends, so the returned
                        ' bitmap must be a separate copy. The caller owns it.
                        Return Me.DrawDebugFrame(bitmapWarp)
                    End Using
                End Using
            End Using
        End Using

    End Function


#End Region

#Region "Dessin"

    ''' <summary>
    ''' Detecte les lignes sur l'image source, n'utilise pas la corretion du wrapping
    ''' </summary>
    ''' <param name="source">Bitmap source à traiter.</param>
    ''' <returns>Bitmap avec les lignes détectées dessinées.</returns>
    Public Function DebugHoughLines(source As Bitmap) As Bitmap
        ' Works on the unwarped image, so the pixel limits below are source-image pixels.
        Dim matImg As Mat = BitmapConverter.ToMat(source)

        ' 1. Préparation de l'image en niveaux de gris
        Dim matGray As New Mat()
        Cv2.CvtColor(matImg, matGray, ColorConversionCodes.BGR2GRAY)

        ' 2. Détection des contours via l'algorithme de Canny
        Dim matContours As New Mat()
        Cv2.Canny(matGray, matContours, 50, 150, 3)

        ' 3. Clonage pour tracer les lignes détectées
        Dim matVisual As Mat = matImg.Clone()

        ' 4. Application de la transformée de Hough pour la détection de segments
        Dim detectedLines As LineSegmentPoint() = Cv2.HoughLinesP(
        matContours, rho:=1, theta:=Math.PI / 180, threshold:=80,
            minLineLength:=200, maxLineGap:=20)

        Dim minX As Integer = Integer.MaxValue
        Dim maxX As Integer = Integer.MinValue
        Dim sumY As Double = 0
        Dim lineCount As Integer = 0

        ' 5. Filtrage et calcul pour déterminer la ligne horizontale supérieure
        For Each lineSegment As LineSegmentPoint In detectedLines

            ' Calcul de l'angle par rapport à l'horizontale
            Dim dx As Double = lineSegment.P2.X - lineSegment.P1.X
            Dim dy As Double = lineSegment.P2.Y - lineSegment.P1.Y
            ' Atan2 gives -180 to 180, so the absolute value is 0 to 180. Near-horizontal
            ' means below 10 or above 170, the latter for segments stored right to left.
            Dim angleDegrees As Double = Math.Abs(Math.Atan2(dy, dx) * 180.0 / Math.PI)

            ' Filtre sur l'inclinaison (limitée à 10° d'inclinaison max)
            If angleDegrees < 10 OrElse angleDegrees > 170 Then
                Dim averageY As Double = (lineSegment.P1.Y + lineSegment.P2.Y) / 2.0

                ' Filtre positionnel (uniquement la partie supérieure de l'image)
                If Math.Abs(averageY - 0) < 80 AndAlso lineSegment.P1.X > 350 AndAlso lineSegment.P2.X > 350 Then
                    minX = Math.Min(minX, Math.Min(lineSegment.P1.X, lineSegment.P2.X))
                    maxX = Math.Max(maxX, Math.Max(lineSegment.P1.X, lineSegment.P2.X))
                    sumY += averageY
                    lineCount += 1
                End If

            End If

        Next

        ' 6. Estimation d'une seule ligne représentant la limite supérieure de la zone de jeu
        If lineCount > 0 Then
            ' The line is drawn at the mean of the segment mid-heights. Example: segments at y
            ' = 40 and y = 60 give 50.
            Dim finalY As Integer = CInt(sumY / lineCount)
            Cv2.Line(matVisual, New [OpenCvSharp].Point(minX, finalY), New [OpenCvSharp].Point(maxX, finalY), Scalar.Lime, 4, LineTypes.Link8)
        End If

        ' 7. Conversion du résultat en bitmap pour affichage
        Dim result As Bitmap = BitmapConverter.ToBitmap(matVisual)
        matImg.Dispose()
        matGray.Dispose()
        matContours.Dispose()
        matVisual.Dispose()
        Return result

    End Function

    ''' <summary>
    ''' Returns an independent copy, so the result stays valid after the caller disposes the
    ''' source.
    ''' </summary>
    Public Function DrawDebugFrame(source As Bitmap) As Bitmap
        Dim sourceClone As Bitmap = CType(source.Clone(), Bitmap)
        Return sourceClone
    End Function

#End Region

End Class
