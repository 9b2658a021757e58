''' <summary>
''' Two Boolean switches, both False, so anything gated on them stays off until a constant is
''' changed and rebuilt.
''' </summary>
Public Module TraceDisque
    Public Const TracesActives As Boolean = False
    Public Const ChronometrageActif As Boolean = False
End Module

Namespace BackgammonTypes
Public Enum MoveResult
    Ok
    InvalidSource
    InvalidDestination
    NoCheckerOnSource
    MustEnterFromBar
    CannotBearOff
    PointBlocked
    NoLegalMove
End Enum
''' <summary>
''' Explicit values fix the Integer mapping: White is 0, Black is 1 and Aucun is 2.
''' </summary>
Public Enum PlayerColor As Integer
    White = 0
    Black = 1
    Aucun = 2
End Enum
End Namespace
