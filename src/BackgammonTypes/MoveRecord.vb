' Holds one backgammon move as a plain mutable record of dice, points and flags, without any
' validation.
Namespace BackgammonTypes

    ''' <summary>
    ''' Represents a single move with source and destination points.
    ''' </summary>
    Public Class MoveRecord
        Public Property MoveNumber As Integer
        Public Property GameNumber As Integer
        Public Property Player As PlayerColor
        ''' <summary>
        ''' Neither die value is range-checked here, so callers must keep them valid.
        ''' </summary>
        Public Property Die1 As Integer
        Public Property Die2 As Integer
        Public Property SourcePoint As Integer
        Public Property DestinationPoint As Integer
        Public Property IsBarMove As Boolean
        Public Property IsBearOff As Boolean
        Public Property IsHit As Boolean
        ''' <summary>
        ''' Starts empty rather than Nothing, so readers need no null check.
        ''' </summary>
        Public Property Notes As String = ""
    End Class
End Namespace
