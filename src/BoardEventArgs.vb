''' <summary>
''' Event argument types for board interaction, each holding values fixed at construction: a clicked
''' point number, an edit click (point, colour, count, pile-end flag), and a drag from a source
''' point to a destination point.
''' </summary>
Public Class PointClickedEventArgs
    Inherits EventArgs

    Public ReadOnly Property PointNumber As Integer

    Public Sub New(pointNumber As Integer)
        ' Assigns the implicit underscore backing field that Visual Basic generates for the
        ' read-only auto-property.
        _PointNumber = pointNumber
    End Sub
End Class

Public Class EditionClicEventArgs
    Inherits EventArgs

    Public ReadOnly Property Point As Integer
    Public ReadOnly Property Couleur As BackgammonTypes.PlayerColor
    Public ReadOnly Property Nombre As Integer
    Public ReadOnly Property BoutDePile As Boolean

    Public Sub New(point As Integer, couleur As BackgammonTypes.PlayerColor, nombre As Integer, boutDePile As Boolean)
        _Point = point
        _Couleur = couleur
        _Nombre = nombre
        _BoutDePile = boutDePile
    End Sub
End Class

Public Class CheckerDraggedEventArgs
    Inherits EventArgs

    Public ReadOnly Property SourcePoint As Integer
    Public ReadOnly Property DestinationPoint As Integer

    Public Sub New(source As Integer, destination As Integer)
        _SourcePoint = source
        _DestinationPoint = destination
    End Sub
End Class
