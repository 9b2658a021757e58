''' <summary>
''' Gère la file d'attente des déplacements et l'attribution du tour
''' </summary>
Public Class MoveManager
    Private _boardManager As BoardManager
    Private _currentPlayer As BackgammonTypes.PlayerColor

    Public ReadOnly Property CurrentPlayer As BackgammonTypes.PlayerColor
        Get
            Return _currentPlayer
        End Get
    End Property

    Public Sub New(boardManager As BoardManager)
        _boardManager = boardManager
        ' White moves first until StartNewGame or SetCurrentPlayer says otherwise.
        _currentPlayer = BackgammonTypes.PlayerColor.White
    End Sub


    Public Sub StartNewGame(startingPlayer As BackgammonTypes.PlayerColor)
        _currentPlayer = startingPlayer
    End Sub

    ''' <summary>
    ''' Termine le tour actuel et passe au joueur suivant
    ''' </summary>
    Public Sub EndTurn()
        ' Any value other than White, including an undefined enum value, hands the turn to White.
        If _currentPlayer = BackgammonTypes.PlayerColor.White Then
            _currentPlayer = BackgammonTypes.PlayerColor.Black
        Else
            _currentPlayer = BackgammonTypes.PlayerColor.White
        End If
    End Sub

    ''' <summary>
    ''' Définit le joueur dont c'est le tour
    ''' </summary>
    ''' <param name="player">Joueur dont c'est le tour</param>
    Public Sub SetCurrentPlayer(player As BackgammonTypes.PlayerColor)
        _currentPlayer = player
    End Sub

End Class
