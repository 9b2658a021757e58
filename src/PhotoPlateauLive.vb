''' <summary>
''' Holds a board image with left and right source rectangles, both empty until set.
''' </summary>
Public Class PhotoPlateauLive

    Public Sub New()
        SourceGauche = Rectangle.Empty
        SourceDroite = Rectangle.Empty
    End Sub

    Public Property Image As Image
    Public Property SourceGauche As Rectangle
    Public Property SourceDroite As Rectangle

End Class
