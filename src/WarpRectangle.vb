' Holds four public PointF points and a number, with no logic of its own.
Imports System.Drawing

Public Class WarpRectangle
    Public P1 As PointF
    Public P2 As PointF
    Public P3 As PointF
    Public P4 As PointF

    ' Numéro associé au rectangle
    Public Property PointNumber As Integer
End Class
