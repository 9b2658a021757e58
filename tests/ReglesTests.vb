Imports Femto
Imports Femto.BackgammonTypes

' The rules of RegleCoups and BoardManager that every transcribed move is checked against.
Public Class ReglesTests

    ' Board part of an XGID: index 0 the black bar, 1..24 the points, 25 the white bar;
    ' capitals are White (who moves towards 1), small letters Black.
    Private Shared Function Plateau(board As String) As BoardManager
        Dim bm As New BoardManager()
        bm.LoadFromXGID("XGID=" & board & ":0:0:1:00:0:0:0:0:10")
        Return bm
    End Function

    <Fact>
    Public Sub UnCoupQuiEmpecheDeJouerLesDeuxDesEstRefuse()
        ' White on 24 and 12, Black holds 18 and 1; 6-5. 12->7 leaves the 6 blocked everywhere,
        ' 12->6 leaves 24->19 for the 5.
        Dim bm = Plateau("-b----------A-----b-----A-")
        Assert.Equal(2, RegleCoups.MaxJouables(bm, PlayerColor.White, {6, 5}))
        Assert.NotNull(RegleCoups.Verifier(bm, PlayerColor.White, {6, 5}, {6, 5}, 12, 5))
        Assert.Null(RegleCoups.Verifier(bm, PlayerColor.White, {6, 5}, {6, 5}, 12, 6))
    End Sub

    <Fact>
    Public Sub QuandUnSeulDePeutEtreJoueCestLePlusFort()
        ' A lone white checker on 12, Black on 1: either die alone, never both.
        Dim bm = Plateau("-b----------A-------------")
        Assert.Equal(1, RegleCoups.MaxJouables(bm, PlayerColor.White, {6, 5}))
        Assert.NotNull(RegleCoups.Verifier(bm, PlayerColor.White, {6, 5}, {6, 5}, 12, 5))
        Assert.Null(RegleCoups.Verifier(bm, PlayerColor.White, {6, 5}, {6, 5}, 12, 6))
    End Sub

    <Fact>
    Public Sub LaBarreDAbordEtPasDEntreeSurUnePointeFermee()
        ' White on the bar and on 12; Black holds 22 (entry with a 3) with two checkers.
        Dim bm = Plateau("------------A---------b--A")
        Assert.NotNull(RegleCoups.Verifier(bm, PlayerColor.White, {3, 1}, {3, 1}, 12, 1))
        Assert.False(RegleCoups.Possible(bm, PlayerColor.White, 25, 3))
        Assert.Null(RegleCoups.Verifier(bm, PlayerColor.White, {3, 1}, {3, 1}, 25, 1))
        Assert.Equal(24, RegleCoups.Arrivee(bm, PlayerColor.White, 25, 1))
    End Sub

    <Fact>
    Public Sub LaSortieSeulementDepuisLeJanInterieurEtParLaPlusHautePointe()
        ' White on 8 and 3: no bear-off while 8 is outside home.
        Dim dehors = Plateau("---A----A-----------------")
        Assert.NotNull(RegleCoups.Verifier(dehors, PlayerColor.White, {3, 2}, {3, 2}, 3, 3))
        ' White on 5 and 4, a 6: only the highest point may bear off with a higher die.
        Dim maison = Plateau("----AA--------------------")
        Assert.False(RegleCoups.Possible(maison, PlayerColor.White, 4, 6))
        Assert.True(RegleCoups.Possible(maison, PlayerColor.White, 5, 6))
        Assert.Equal(0, RegleCoups.Arrivee(maison, PlayerColor.White, 5, 6))
    End Sub

    <Fact>
    Public Sub UnPassageProvisoireQuiFrappeSAnnuleSansLaisserDeDameSurLaBarre()
        ' The two-dice drag tries White's 8 -> 7, where a black checker stands alone, then undoes it.
        Dim bm = Plateau("-------aA-----------------")
        bm.ApplyTemporaryMove(PlayerColor.White, 8, 7)
        bm.UndoTemporaryMove(PlayerColor.White, 8, 7)
        Assert.Equal(1, bm.GetPointCounts(7).BlackCount)
        Assert.Equal(0, bm.GetBarCount(PlayerColor.Black))
        Assert.Equal(1, bm.GetPointCounts(8).WhiteCount)
    End Sub

End Class
