' Holds the plain data of a backgammon game: CheckerStack counts one point's white and black
' checkers, BoardSnapshot groups 25 of them with bar and borne-off counts, MatchState carries
' match details with the running score and cube, and DiceState the current roll.
Namespace BackgammonTypes
Public Class CheckerStack
    Public Property WhiteCount As Integer = 0
    Public Property BlackCount As Integer = 0
End Class


Public Class BoardSnapshot
    ' Index 1–24 en standard, 0 en plus pour plus de confort
    Public Property Points As CheckerStack()
    Public Property BarWhite As Integer
    Public Property BarBlack As Integer
    Public Property OffWhite As Integer
    Public Property OffBlack As Integer

    Public Sub New()
        ' ReDim with upper bound 24 gives 25 slots, indices 0 through 24, and each gets its own
        ' CheckerStack so no slot is Nothing.
        ReDim Points(24)
        For i As Integer = 0 To 24
            Points(i) = New CheckerStack()
        Next
        BarWhite = 0
        BarBlack = 0
        OffWhite = 0
        OffBlack = 0
    End Sub

    Public Function Clone() As BoardSnapshot
        Dim c As New BoardSnapshot()
        c.BarWhite = Me.BarWhite
        c.BarBlack = Me.BarBlack
        c.OffWhite = Me.OffWhite
        c.OffBlack = Me.OffBlack

        ' The new snapshot already owns fresh stacks, so copying the counts into them means
        ' changing the clone never alters this board.
        For i As Integer = 0 To 24
            c.Points(i).WhiteCount = Me.Points(i).WhiteCount
            c.Points(i).BlackCount = Me.Points(i).BlackCount
        Next

        Return c
    End Function
End Class

Public Class MatchState
    Public Property Player1 As String = ""
    Public Property Player2 As String = ""
    Public Property Recorder As String = ""
    Public Property Tournament As String = ""
    Public Property Location As String = ""
    Public Property MatchLength As Integer
    Public Property Pendule As Integer
    Public Property Delai As Integer
    Public Property FileName As String = ""
    Public Property SaveFolder As String = ""

    ' --- Valeurs dynamiques de match en cours ---
    Public Property CurrentGame As Integer
    Public Property Score1 As Integer
    Public Property Score2 As Integer
    ''' <summary>
    ''' A fresh match has the cube at 1 and owned by nobody ("center").
    ''' </summary>
    Public Property CubeValue As Integer = 1
    Public Property CrawfordActive As Boolean
    Public Property CubeOwner As String = "center"
End Class

Public Class DiceState
    Public Property Die1 As Integer
    Public Property Die2 As Integer
    Public Property IsDouble As Boolean
    Public Property ActiveDieIndex As Integer 'soit 0, soit 1, indique quel dé est joué
End Class
End Namespace
