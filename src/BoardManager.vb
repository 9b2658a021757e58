' Keeps a backgammon position in a BoardSnapshot and applies the movement rules to it. White moves
' from point 24 down toward 1 and bears off below 1, Black moves from 1 up toward 24 and bears off
' above 24, and 25 as a source stands for the bar. The query methods (CanMove, HasLegalMove,
' CanBearOff) and the mutating Move path share GetDestinationPoint and IsPointOpenFor, so both
' sides judge legality the same way. A move is reversed either with UndoMove, where the caller
' says whether a hit happened, or with the temporary-move pair, which remembers hits on a stack
' and must be undone in reverse order. The position is read from and written to a colon-separated
' XGID string, and the extra fields come back through ByRef arguments rather than being stored in
' the properties.
Option Strict On
Option Explicit On

Imports Femto.BackgammonTypes

Public Class BoardManager

    ''' <summary>
    ''' Match and cube state kept alongside the board; no method of this class writes these
    ''' properties, and LoadFromXGID returns its parsed values only through its ByRef arguments.
    ''' </summary>
    Public Property CubeValue As Integer = 1
    ''' <summary>
    ''' Holds one of "center", "white" or "black", the same strings LoadFromXGID produces for its
    ''' cubeOwner argument and ExportXGID recognises regardless of case.
    ''' </summary>
    Public Property CubeOwner As String = "center"
    Public Property CurrentPlayer As PlayerColor = PlayerColor.Aucun
    Public Property Dice1 As Integer = 0
    Public Property Dice2 As Integer = 0
    Public Property ScoreWhite As Integer = 0
    Public Property ScoreBlack As Integer = 0
    Public Property IsCrawford As Boolean = False
    Public Property MatchLength As Integer = 0
    Public Const CubeMaximumParDefaut As Integer = 1024
    ''' <summary>
    ''' Largest cube value allowed; LoadFromXGID resets it to the default on every call, and sets it
    ''' to 0, meaning no cube, when a tenth field holds zero or a negative number.
    ''' </summary>
    Public Property CubeMaximum As Integer = CubeMaximumParDefaut

    Private Const ActiverVideauPlafonneAuMaximum As Boolean = True

    ''' <summary>
    ''' The letter at index n-1 encodes n checkers, so 3 White checkers become the third letter;
    ''' uppercase marks White and lowercase Black, matching DecodeCheckerColor.
    ''' </summary>
    Private Const TableBlanc As String = "ABCDEFGHIJKLMNOP"
    Private Const TableNoir As String = "abcdefghijklmnop"

    Private _board As BoardSnapshot
    ''' <summary>
    ''' Holds one entry per ApplyTemporaryMove, true when that move hit a lone opposing checker;
    ''' UndoTemporaryMove pops it, so undos must come in the reverse order of the applies.
    ''' </summary>
    Private ReadOnly _temporaryCaptures As New Stack(Of Boolean)()

    Public Sub New()
        _board = New BoardSnapshot()
    End Sub

    Public Sub ResetStartingPosition()

        ' Starts from an empty snapshot so that no checker survives from the previous position;
        ' each side gets 2+5+3+5 = 15 checkers, and Black's points mirror White's as 25 minus the
        ' point number (24 to 1, 13 to 12, 8 to 17, 6 to 19).
        _board = New BoardSnapshot()

        _board.Points(24).WhiteCount = 2
        _board.Points(13).WhiteCount = 5
        _board.Points(8).WhiteCount = 3
        _board.Points(6).WhiteCount = 5

        _board.Points(1).BlackCount = 2
        _board.Points(12).BlackCount = 5
        _board.Points(17).BlackCount = 3
        _board.Points(19).BlackCount = 5

        _board.BarWhite = 0
        _board.BarBlack = 0
        _board.OffWhite = 0
        _board.OffBlack = 0
    End Sub

    Public Function CloneSnapshot() As BoardSnapshot
        Return _board.Clone()
    End Function

    Public Sub RestoreSnapshot(snapshot As BoardSnapshot)
        If snapshot IsNot Nothing Then
            ' Keeps the result of Clone rather than the passed object; a Nothing argument leaves
            ' the position unchanged, and the temporary capture stack is not touched.
            Me._board = snapshot.Clone()
        End If
    End Sub


    Public Function GetPointCounts(point As Integer) As CheckerStack
        ' Accepts index 0 as well as 1 to 24, while SetPointCount only accepts 1 to 24.
        If point < 0 OrElse point > 24 Then
            Throw New ArgumentOutOfRangeException(NameOf(point), point, "Specified argument was out of the range of valid values.")
        End If
        Return _board.Points(point)
    End Function

    Public Function GetBarCount(player As PlayerColor) As Integer
        ' Any colour other than White, Aucun included, reads Black's bar; GetOffCount treats
        ' colours the same way.
        If player = PlayerColor.White Then
            Return _board.BarWhite
        Else
            Return _board.BarBlack
        End If
    End Function

    Public Function GetOffCount(player As PlayerColor) As Integer
        If player = PlayerColor.White Then
            Return _board.OffWhite
        Else
            Return _board.OffBlack
        End If
    End Function

    Public Sub SetPointCount(pointNo As Integer, blackCount As Integer, whiteCount As Integer)
        ' Out-of-range point numbers are ignored without error, and the counts are stored as
        ' given, with none of the clamping to zero that the bar and off setters apply.
        If pointNo < 1 OrElse pointNo > 24 Then Return

        _board.Points(pointNo).BlackCount = blackCount
        _board.Points(pointNo).WhiteCount = whiteCount
    End Sub

    Public Sub SetBarCount(player As PlayerColor, count As Integer)
        If player = PlayerColor.White Then
            _board.BarWhite = Math.Max(0, count)
        ElseIf player = PlayerColor.Black Then
            _board.BarBlack = Math.Max(0, count)
        End If
        ' Aucun ou autre -> ignoré en silence
    End Sub

    Public Sub SetOffCount(player As PlayerColor, count As Integer)
        If player = PlayerColor.White Then
            _board.OffWhite = Math.Max(0, count)
        ElseIf player = PlayerColor.Black Then
            _board.OffBlack = Math.Max(0, count)
        End If
        ' Aucun ou autre -> ignoré en silence
    End Sub

    Public Function CanBearOff(player As PlayerColor) As Boolean
        ' A checker on the bar blocks bearing off; otherwise White needs nothing on 7 to 24 and
        ' Black nothing on 1 to 18, so every checker sits on 1 to 6 or on 19 to 24.
        If GetBarCount(player) > 0 Then Return False

        If player = PlayerColor.White Then
            For i = 7 To 24
                If _board.Points(i).WhiteCount > 0 Then Return False
            Next
        Else
            For i = 1 To 18
                If _board.Points(i).BlackCount > 0 Then Return False
            Next
        End If

        Return True
    End Function

    Public Function HasLegalMove(player As PlayerColor, dieValue As Integer) As Boolean
        ' With a checker on the bar only an entry counts, so the answer depends on the entry point
        ' alone and the checkers on the board are not examined.
        If GetBarCount(player) > 0 Then
            Return CanEnterFromBar(player, dieValue)
        End If

        For i = 1 To 24
            Dim cs = _board.Points(i)

            If player = PlayerColor.White AndAlso cs.WhiteCount > 0 Then
                If CanMove(player, i, dieValue) Then Return True
            ElseIf player = PlayerColor.Black AndAlso cs.BlackCount > 0 Then
                If CanMove(player, i, dieValue) Then Return True
            End If
        Next

        Return False
    End Function

    Public Function CanEnterFromBar(player As PlayerColor, dieValue As Integer) As Boolean
        Dim dest As Integer

        ' The entry point mirrors each side's home: a 3 puts White on 22 and Black on 3, and a die
        ' value that lands outside 1 to 24 gives no entry.
        If player = PlayerColor.White Then
            ' Blanc entre de l'extérieur vers les points 19..24
            dest = 25 - dieValue
        Else
            ' Noir entre depuis le point 0 vers les points 1..6
            dest = dieValue
        End If

        If dest < 1 OrElse dest > 24 Then Return False

        Return IsPointOpenFor(player, dest)
    End Function

    Public Function CanMove(player As PlayerColor, sourcePoint As Integer, dieValue As Integer) As Boolean
        ' 25 stands for the bar for both colours, the same source value Move expects while a
        ' checker must enter.
        If sourcePoint = 25 Then
            Return CanEnterFromBar(player, dieValue)
        End If

        If sourcePoint < 1 OrElse sourcePoint > 24 Then Return False

        Dim cs = _board.Points(sourcePoint)

        If player = PlayerColor.White Then
            If cs.WhiteCount <= 0 Then Return False
        Else
            If cs.BlackCount <= 0 Then Return False
        End If

        ' GetDestinationPoint returns 0 for a legal bear-off and -1 for a bear-off that is not
        ' allowed, and the range check below turns -1 into False.
        Dim destPoint = GetDestinationPoint(player, sourcePoint, dieValue)

        If destPoint = 0 Then
            Return CanBearOff(player)
        End If

        If destPoint < 1 OrElse destPoint > 24 Then Return False

        Return IsPointOpenFor(player, destPoint)
    End Function

    Public Function Move(player As PlayerColor, sourcePoint As Integer, dieValue As Integer, Optional force As Boolean = False) As MoveResult
        ' Entering comes first: while the player has a checker on the bar, any source other than
        ' 25 is refused before the source point is examined.
        If GetBarCount(player) > 0 Then
            If sourcePoint <> 25 Then
                Return MoveResult.MustEnterFromBar
            End If
            Return MoveFromBar(player, dieValue, force)
        End If

        If sourcePoint < 1 OrElse sourcePoint > 24 Then
            Return MoveResult.InvalidSource
        End If

        Dim cs = _board.Points(sourcePoint)

        If player = PlayerColor.White AndAlso cs.WhiteCount <= 0 Then
            Return MoveResult.NoCheckerOnSource
        End If

        If player = PlayerColor.Black AndAlso cs.BlackCount <= 0 Then
            Return MoveResult.NoCheckerOnSource
        End If

        ' Same destination rules as CanMove, but each failure returns its own MoveResult and
        ' success changes the board.
        Dim destPoint = GetDestinationPoint(player, sourcePoint, dieValue)

        If destPoint = 0 Then
            If Not CanBearOff(player) Then
                Return MoveResult.CannotBearOff
            End If

            BearOff(player, sourcePoint)
            Return MoveResult.Ok
        End If

        If destPoint < 1 OrElse destPoint > 24 Then
            Return MoveResult.InvalidDestination
        End If

        If Not IsPointOpenFor(player, destPoint) Then
            Return MoveResult.PointBlocked
        End If

        ' ApplyMove sends a lone opposing checker on destPoint to the bar, so a caller that may
        ' later call UndoMove must record whether that happened.
        ApplyMove(player, sourcePoint, destPoint)
        Return MoveResult.Ok
    End Function

    Public Function MoveFromBar(player As PlayerColor, dieValue As Integer, Optional force As Boolean = False) As MoveResult
        ' This check is needed when the method is called directly, because Move only reaches it
        ' when the bar is not empty.
        If GetBarCount(player) <= 0 Then
            Return MoveResult.NoCheckerOnSource
        End If

        Dim dest As Integer

        If player = PlayerColor.White Then
            ' Blanc entre de l'extérieur vers les points 19..24
            dest = 25 - dieValue
        Else
            ' Noir entre depuis le point 0 vers les points 1..6
            dest = dieValue
        End If

        If dest < 1 OrElse dest > 24 Then
            Return MoveResult.InvalidDestination
        End If

        If Not IsPointOpenFor(player, dest) Then
            Return MoveResult.PointBlocked
        End If

        If player = PlayerColor.White Then
            _board.BarWhite -= 1

            ' Exactly one opposing checker is a blot, so it is moved to the opponent's bar before
            ' the entering checker is added; two or more would already have failed IsPointOpenFor.
            If _board.Points(dest).BlackCount = 1 Then
                _board.Points(dest).BlackCount = 0
                _board.BarBlack += 1
            End If

            _board.Points(dest).WhiteCount += 1
        Else
            _board.BarBlack -= 1

            If _board.Points(dest).WhiteCount = 1 Then
                _board.Points(dest).WhiteCount = 0
                _board.BarWhite += 1
            End If

            _board.Points(dest).BlackCount += 1
        End If

        Return MoveResult.Ok
    End Function

    Public Sub UndoMove(player As PlayerColor,
                        sourcePoint As Integer,
                        destPoint As Integer,
                        capturedChecker As Boolean)

        ' destPoint 0 marks a bear-off: one checker goes back from the off count to sourcePoint
        ' and nothing else changes.
        If destPoint = 0 Then
            If player = PlayerColor.White Then
                _board.Points(sourcePoint).WhiteCount += 1
                _board.OffWhite -= 1
            Else
                _board.Points(sourcePoint).BlackCount += 1
                _board.OffBlack -= 1
            End If
            Exit Sub
        End If

        If player = PlayerColor.White Then
            ' Source 25 puts the checker back on the bar, reversing MoveFromBar.
            If sourcePoint = 25 Then
                _board.BarWhite += 1
            Else
                _board.Points(sourcePoint).WhiteCount += 1
            End If

            _board.Points(destPoint).WhiteCount -= 1

            ' capturedChecker comes from the caller; when it is set, the hit checker leaves the
            ' opponent's bar and becomes a single checker on destPoint again.
            If capturedChecker Then
                _board.Points(destPoint).BlackCount = 1
                _board.BarBlack -= 1
            End If
        Else
            If sourcePoint = 25 Then
                _board.BarBlack += 1
            Else
                _board.Points(sourcePoint).BlackCount += 1
            End If

            _board.Points(destPoint).BlackCount -= 1

            If capturedChecker Then
                _board.Points(destPoint).WhiteCount = 1
                _board.BarWhite -= 1
            End If
        End If
    End Sub

    Public Sub ApplyTemporaryMove(player As PlayerColor, source As Integer, dest As Integer)
        ' The hit must be read before ApplyMove, which clears the single opposing checker from
        ' dest; only board points 1 to 24 are handled, not bar entries or bearing off.
        Dim captured As Boolean = If(player = PlayerColor.White,
                                     _board.Points(dest).BlackCount = 1,
                                     _board.Points(dest).WhiteCount = 1)
        ApplyMove(player, source, dest)
        _temporaryCaptures.Push(captured)
    End Sub

    Public Sub UndoTemporaryMove(player As PlayerColor, source As Integer, dest As Integer)
        ' An empty stack gives False, so an undo with no matching apply restores no hit.
        Dim captured As Boolean = _temporaryCaptures.Count > 0 AndAlso _temporaryCaptures.Pop()
        If player = PlayerColor.White Then
            _board.Points(dest).WhiteCount -= 1
            _board.Points(source).WhiteCount += 1
            If captured Then
                _board.Points(dest).BlackCount = 1
                _board.BarBlack -= 1
            End If
        Else
            _board.Points(dest).BlackCount -= 1
            _board.Points(source).BlackCount += 1
            If captured Then
                _board.Points(dest).WhiteCount = 1
                _board.BarWhite -= 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Performs no legality checks, so callers such as Move validate source, destination and
    ''' blocking first; a hit is any destination holding exactly one opposing checker.
    ''' </summary>
    Private Sub ApplyMove(player As PlayerColor, sourcePoint As Integer, destPoint As Integer)
        If player = PlayerColor.White Then
            _board.Points(sourcePoint).WhiteCount -= 1

            If _board.Points(destPoint).BlackCount = 1 Then
                _board.Points(destPoint).BlackCount = 0
                _board.BarBlack += 1
            End If

            _board.Points(destPoint).WhiteCount += 1
        Else
            _board.Points(sourcePoint).BlackCount -= 1

            If _board.Points(destPoint).WhiteCount = 1 Then
                _board.Points(destPoint).WhiteCount = 0
                _board.BarWhite += 1
            End If

            _board.Points(destPoint).BlackCount += 1
        End If
    End Sub

    ''' <summary>
    ''' Assumes sourcePoint holds one of the player's checkers, as Move checks before calling.
    ''' </summary>
    Private Sub BearOff(player As PlayerColor, sourcePoint As Integer)
        If player = PlayerColor.White Then
            _board.Points(sourcePoint).WhiteCount -= 1
            _board.OffWhite += 1
        Else
            _board.Points(sourcePoint).BlackCount -= 1
            _board.OffBlack += 1
        End If
    End Sub

    ''' <summary>
    ''' Returns the destination point, 0 for a legal bear-off, or -1 for a bear-off that is not
    ''' allowed. White example: from 3 with a 5 the target is -2; if bearing off is allowed and no
    ''' White checker sits on 4 to 6 the result is 0, otherwise -1, because a higher checker must
    ''' use that die.
    ''' </summary>
    Private Function GetDestinationPoint(player As PlayerColor,
                                         sourcePoint As Integer,
                                         dieValue As Integer) As Integer
        If player = PlayerColor.White Then
            Dim dest = sourcePoint - dieValue

            ' Une sortie est légale seulement si
            ' toutes les dames blanches sont dans la maison finale
            ' avant l'application du coup.
            ' On exclut ainsi les prises à haute valeur depuis loin
            ' si le joueur a encore des dames plus hautes.
            If dest < 1 Then
                If Not CanBearOff(player) Then
                    Return -1
                End If

                ' An exact roll bears off without the higher-point check.
                If dest = 0 Then
                    Return 0
                End If

                For i = sourcePoint + 1 To 6
                    If _board.Points(i).WhiteCount > 0 Then
                        Return -1
                    End If
                Next

                Return 0
            End If

            Return dest
        Else
            ' Black mirrors White: from 22 with a 5 the target is 27, and that bear-off is allowed
            ' only when Black has nothing on 19 to 21; an exact roll reaching 25 is returned as 0.
            Dim dest = sourcePoint + dieValue

            ' Symétrique noir : sortie autorisée seulement si
            ' toutes les dames noires sont dans la maison finale
            ' avant le coup.
            If dest > 24 Then
                If Not CanBearOff(player) Then
                    Return -1
                End If

                If dest = 25 Then
                    Return 0
                End If

                For i = 19 To sourcePoint - 1
                    If _board.Points(i).BlackCount > 0 Then
                        Return -1
                    End If
                Next

                Return 0
            End If

            Return dest
        End If
    End Function

    ''' <summary>
    ''' True only while bearing off is allowed, since GetDestinationPoint returns -1 otherwise.
    ''' </summary>
    Public Function IsBearOffMove(player As PlayerColor, sourcePoint As Integer, dieValue As Integer) As Boolean
        Return GetDestinationPoint(player, sourcePoint, dieValue) = 0
    End Function

    ''' <summary>
    ''' A point is open when the opponent holds at most one checker, so a blot can be hit while two
    ''' or more checkers block.
    ''' </summary>
    Private Function IsPointOpenFor(player As PlayerColor, pointNo As Integer) As Boolean
        If pointNo < 1 OrElse pointNo > 24 Then Return False

        Dim cs = _board.Points(pointNo)

        If player = PlayerColor.White Then
            Return cs.BlackCount <= 1
        Else
            Return cs.WhiteCount <= 1
        End If
    End Function

    ''' <summary>
    ''' Replaces the whole position from the board field, then parses the optional fields; when
    ''' fewer than 9 fields are present the ByRef arguments keep the values passed in.
    ''' </summary>
    Public Sub LoadFromXGID(xgid As String,
                            Optional ByRef barPosition As Integer = 0,
                            Optional ByRef currentPlayer As PlayerColor = PlayerColor.White,
                            Optional ByRef dice1 As Integer = 0,
                            Optional ByRef dice2 As Integer = 0,
                            Optional ByRef cubeValue As Integer = 1,
                            Optional ByRef cubeOwner As String = "center",
                            Optional ByRef whiteScore As Integer = 0,
                            Optional ByRef blackScore As Integer = 0,
                            Optional ByRef isCrawford As Boolean = False,
                            Optional ByRef matchLength As Integer = 0)
        If String.IsNullOrWhiteSpace(xgid) Then
            Throw New ArgumentException("XGID vide.")
        End If

        ' The XGID= prefix is optional and matched case-sensitively.
        If xgid.StartsWith("XGID=") Then
            xgid = xgid.Substring(5)
        End If

        Dim parts = xgid.Split(":"c)
        If parts.Length < 1 Then
            Throw New ArgumentException("Format XGID invalide.")
        End If

        Dim boardPart As String = parts(0)
        ' Exactly 26 characters: a bar at index 0, points 1 to 24, and the other bar at index 25.
        If boardPart.Length <> 26 Then
            Throw New ArgumentException("Le board XGID doit contenir 26 caractères.")
        End If

        _board = New BoardSnapshot()

        ' Convention XGID :
        ' index 0     : observateur noir (joueur 1)
        ' index 1..24 : points
        ' index 25    : observateur blanc (joueur 2)
        '
        ' On mappe tout ça vers joueur actif = blanc
        '
        ' Donc :
        ' - bar noir joueur1 = boardPart(0)  -> _bar(black)
        ' - bar blanc joueur2 = boardPart(25) -> _bar(white)

        Dim barChar = boardPart(0)
        ' Only the count of the index 0 character is used; its letter case is ignored and the
        ' count always goes to Black's bar.
        _board.BarBlack = DecodeCheckerCount(barChar)

        For i = 1 To 24
            Dim c = boardPart(i)
            Dim count = DecodeCheckerCount(c)
            ' Uppercase letters are White and lowercase Black; '-' or any other character leaves
            ' the point empty.
            Dim color = DecodeCheckerColor(c)

            _board.Points(i).WhiteCount = 0
            _board.Points(i).BlackCount = 0

            If color.HasValue Then
                If color.Value = PlayerColor.White Then
                    _board.Points(i).WhiteCount = count
                Else
                    _board.Points(i).BlackCount = count
                End If
            End If
        Next

        Dim blackOffChar = boardPart(25)
        ' Likewise, index 25 gives White's bar count whatever its letter case.
        _board.BarWhite = DecodeCheckerCount(blackOffChar)

        ' The string has no off counts, so they are derived from the 15 checkers each side starts
        ' with.
        RecalculateOffCounts()

        ' --- XGID format complet : XGID=board:cube:cubeowner:camp:dice:score1:score2:crawford:match
        If parts.Length >= 9 Then

            ' --- Cube value (log2 : 0 -> 1, 1 -> 2, 2 -> 4, ...)
            Dim cubeLog As Integer = 0
            ' The cube field is a power of two: 3 gives 8, zero or a negative number gives 1, and
            ' exponents above 10 are capped at 1024; an unparsable field leaves cubeValue
            ' unchanged.
            If Integer.TryParse(parts(1), cubeLog) Then
                If cubeLog <= 0 Then
                    cubeValue = 1
                Else
                    cubeValue = CInt(2 ^ Math.Min(cubeLog, 10))
                End If
            End If

            ' --- Cube owner
            Dim cubeOwnerId As Integer = 0
            If Integer.TryParse(parts(2), cubeOwnerId) Then
                Select Case cubeOwnerId
                    Case -1
                        cubeOwner = "black"
                    Case 1
                        cubeOwner = "white"
                    Case Else
                        cubeOwner = "center"
                End Select
            End If

            ' --- Camp actif
            Dim activeSide As Integer = 0
            If Integer.TryParse(parts(3), activeSide) Then
                ' Only -1 selects Black; any other number, 0 included, selects White.
                currentPlayer = If(activeSide = -1, PlayerColor.Black, PlayerColor.White)
            End If

            ' --- Dés
            Dim diceStr As String = parts(4)
            ' Two digits such as "31" give 3 and 1; a non-digit character makes Integer.Parse
            ' throw, and any other length leaves the dice as passed in.
            If diceStr = "0" Then
                dice1 = 0
                dice2 = 0
            ElseIf diceStr.Length = 2 Then
                dice1 = Integer.Parse(diceStr.Substring(0, 1))
                dice2 = Integer.Parse(diceStr.Substring(1, 1))
            End If

            ' --- Scores
            Integer.TryParse(parts(5), whiteScore)
            ' Field 5 goes to whiteScore and field 6 to blackScore; a field that cannot be parsed
            ' sets the score to 0, as TryParse does on failure.
            Integer.TryParse(parts(6), blackScore)

            ' --- Crawford
            isCrawford = parts(7) = "1"

            ' --- Longueur du match
            Integer.TryParse(parts(8), matchLength)

        End If

        ' --- XGID format 10 champs (avec cube maximum)
        CubeMaximum = CubeMaximumParDefaut
        ' CubeMaximum was reset just before, so a string without a tenth field never inherits the
        ' previous limit; a zero or negative exponent sets it to 0, and exponents above 10 cap it
        ' at 1024.
        If parts.Length >= 10 Then
            Dim cubeMaxLog As Integer = 0
            If Integer.TryParse(parts(9), cubeMaxLog) Then
                If cubeMaxLog <= 0 Then
                    CubeMaximum = 0
                Else
                    CubeMaximum = CInt(2 ^ Math.Min(cubeMaxLog, 10))
                End If
            End If
        End If

        If parts.Length >= 10 Then

            ' A maximum of 0 takes the cube out of play, so the value and owner are forced back to
            ' 1 and "center"; otherwise a larger value is clamped, e.g. a cube of 16 with a
            ' maximum of 4 becomes 4.
            If CubeMaximum <= 0 Then

                cubeValue = 1
                cubeOwner = "center"

            Else

                If cubeValue > CubeMaximum Then
                    cubeValue = CubeMaximum
                End If

            End If

        End If

    End Sub

    Public Function ExportXGID(activePlayer As PlayerColor,
                               dice1 As Integer,
                               dice2 As Integer,
                               cubeValue As Integer,
                               cubeOwner As String,
                               score1 As Integer,
                               score2 As Integer,
                               isCrawford As Boolean,
                               matchLength As Integer) As String
        ' Indices 0 to 25, the same 26-character layout LoadFromXGID reads.
        Dim board(25) As Char

        Dim barBlack = GetBarCount(PlayerColor.Black)
        ' Index 0 holds Black's bar as a lowercase letter, or '-' when empty, and index 25 holds
        ' White's as uppercase, so a reload puts each count back on the same bar.
        board(0) = EncodePoint(barBlack, False)

        For i = 1 To 24
            Dim cs = GetPointCounts(i)
            ' If a point holds checkers of both colours, only the White count is written.
            If cs.WhiteCount > 0 Then
                board(i) = EncodePoint(cs.WhiteCount, True)
            ElseIf cs.BlackCount > 0 Then
                board(i) = EncodePoint(cs.BlackCount, False)
            Else
                board(i) = "-"c
            End If
        Next

        Dim barWhite = GetBarCount(PlayerColor.White)
        board(25) = If(barWhite > 0, EncodePoint(barWhite, True), "-"c)

        Dim xgidBoard = New String(board)

        Dim camp = If(activePlayer = PlayerColor.White, 1, -1)
        ' Turns the cube value back into its exponent, so 8 gives 3; Math.Log returns a Double
        ' that CInt rounds to the nearest integer.
        Dim cubeLog As Integer = If(cubeValue <= 1, 0, CInt(Math.Log(cubeValue, 2)))

        Dim cubeOwnerId As Integer
        ' Nothing counts as "center" and case is ignored; any unrecognised owner is written as 0.
        Select Case (If(cubeOwner, "center")).ToLower()
            Case "white"
                cubeOwnerId = 1
            Case "black"
                cubeOwnerId = -1
            Case Else
                cubeOwnerId = 0
        End Select

        Dim crawfordFlag = If(isCrawford, 1, 0)
        ' A maximum of 1024 writes 10 and a maximum of 0 writes 0; Math.Max keeps any positive
        ' maximum from being written as 0, which the loader would read as no cube.
        Dim cubeMaxLog As Integer = If(CubeMaximum <= 0, 0, Math.Max(1, CInt(Math.Log(CubeMaximum, 2))))

        ' The dice digits are joined without a separator, so 0 and 0 become "00", which
        ' LoadFromXGID reads back as two zeros.
        Return "XGID=" & xgidBoard & ":" &
           cubeLog.ToString() & ":" &
           cubeOwnerId.ToString() & ":" &
           camp.ToString() & ":" &
           dice1.ToString() & dice2.ToString() & ":" &
           score1.ToString() & ":" &
           score2.ToString() & ":" &
           crawfordFlag.ToString() & ":" &
           matchLength.ToString() & ":" &
           cubeMaxLog.ToString()
    End Function

    Private Function EncodePoint(count As Integer, isWhite As Boolean) As Char
        If count <= 0 Then Return "-"c

        ' Counts above 15 are written as 15, so only the first fifteen letters of each table are
        ' ever used; 3 White checkers give the third uppercase letter.
        If count > 15 Then count = 15

        Return If(isWhite, TableBlanc(count - 1), TableNoir(count - 1))
    End Function

    Private Sub RecalculateOffCounts()
        Dim whiteCount As Integer = _board.BarWhite
        Dim blackCount As Integer = _board.BarBlack

        For i = 1 To 24
            whiteCount += _board.Points(i).WhiteCount
            blackCount += _board.Points(i).BlackCount
        Next

        ' Assumes 15 checkers per side: 13 White checkers on the points and bar give OffWhite 2,
        ' and more than 15 would give a negative count.
        _board.OffWhite = 15 - whiteCount
        _board.OffBlack = 15 - blackCount
    End Sub

    Private Function DecodeCheckerCount(c As Char) As Integer
        If c = "-"c Then Return 0

        If Char.IsUpper(c) Then
            ' The letter's position gives the count, so 'C' and 'c' both give 3, while '-' and any
            ' other character give 0.
            Return Asc(c) - Asc("A"c) + 1
        ElseIf Char.IsLower(c) Then
            Return Asc(c) - Asc("a"c) + 1
        End If

        Return 0
    End Function

    Private Function DecodeCheckerColor(c As Char) As PlayerColor?
        ' Returns Nothing for an empty point, so LoadFromXGID leaves both of its counts at zero.
        If c = "-"c Then Return Nothing

        If Char.IsUpper(c) Then
            Return PlayerColor.White
        ElseIf Char.IsLower(c) Then
            Return PlayerColor.Black
        End If

        Return Nothing
    End Function

End Class
