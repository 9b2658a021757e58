Imports Femto.BackgammonTypes

''' <summary>
''' Application des règles du backgammon sur le plateau : enumère les coups
''' légaux, calcule la destination, valide un déplacement au regard de la règle
''' du joueur (du plus grand nombre de dés, puis du plus fort), et reconstitue
''' le chemin d'une source vers une destination (lecture seule du plateau).
''' </summary>
Public Module RegleCoups

    ''' <summary>
    ''' Copie profonde du plateau (les simulations ne doivent pas le modifier).
    ''' </summary>
    Public Function Copie(bm As BoardManager) As BoardManager
        ' MaxJouables and Verifier play their trial moves on the board returned here, never on the
        ' board passed in.
        Dim nouveau As New BoardManager()
        nouveau.RestoreSnapshot(bm.CloneSnapshot())
        Return nouveau
    End Function

    ''' <summary>
    ''' Sources possibles pour un joueur : la barre s'il y a des dames captives
    ''' (alors seule la barre, 25), sinon les pointes 1-24 où le joueur a au
    ''' moins une dame.
    ''' </summary>
    Public Function Sources(bm As BoardManager, joueur As PlayerColor) As List(Of Integer)
        Dim res As New List(Of Integer)()

        ' While any checker is on the bar, 25 is the only source and no point is listed.
        If bm.GetBarCount(joueur) > 0 Then
            res.Add(25)
            Return res
        End If

        For p = 1 To 24
            Dim stack = bm.GetPointCounts(p)
            Dim possede = (joueur = PlayerColor.White AndAlso stack.WhiteCount > 0) OrElse (joueur = PlayerColor.Black AndAlso stack.BlackCount > 0)
            If possede Then res.Add(p)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Case d'arrivée pour une source et un déplacement de de pointes (sans
    ''' tenir compte des dames adverses) : 0 = sortie du bac, 25 = barre.
    ''' </summary>
    Public Function Arrivee(bm As BoardManager, joueur As PlayerColor, source As Integer, de As Integer) As Integer
        If source = 25 Then
            ' Entry from the bar: with a 3, White lands on 22 and Black on 3.
            Return If(joueur = PlayerColor.White, 25 - de, de)
        End If

        ' Bear-off is tested first. Otherwise White counts down and Black up, so from 8 with a 3
        ' White reaches 5 and Black reaches 11.
        If bm.IsBearOffMove(joueur, source, de) Then Return 0
        Return If(joueur = PlayerColor.White, source - de, source + de)
    End Function

    ''' <summary>
    ''' Indique si un déplacement est légal (avec la barre prioritaire).
    ''' </summary>
    Public Function Possible(bm As BoardManager, joueur As PlayerColor, source As Integer, de As Integer) As Boolean
        ' Same bar priority as Sources, so a point source is refused while the bar holds a
        ' checker.
        If bm.GetBarCount(joueur) > 0 AndAlso source <> 25 Then Return False
        Return bm.CanMove(joueur, source, de)
    End Function

    ''' <summary>
    ''' Nombre maximal de dés legalement jouables dans l'état donné, en essayant
    ''' chaque valeur (sans remise) comme premier dé.
    ''' </summary>
    Public Function MaxJouables(bm As BoardManager, joueur As PlayerColor, des As IList(Of Integer)) As Integer
        ' Null or empty dice give 0, which also ends the recursion.
        If des Is Nothing OrElse des.Count = 0 Then Return 0

        Dim meilleur As Integer = 0
        ' Distinct tries each value once per level, so a double such as 4-4-4-4 branches only on
        ' sources. Each level copies the board once per legal source.
        For Each valeur In des.Distinct()
            For Each source In Sources(bm, joueur)
                If Not Possible(bm, joueur, source, valeur) Then Continue For

                Dim apres = Copie(bm)
                If apres.Move(joueur, source, valeur, False) <> MoveResult.Ok Then Continue For

                Dim restants As New List(Of Integer)(des)
                ' Remove takes out a single occurrence, so after one 4 of a double the next level
                ' still sees three 4s.
                restants.Remove(valeur)
                Dim total As Integer = 1 + MaxJouables(apres, joueur, restants)
                If total > meilleur Then meilleur = total
                ' Inutile de chercher plus loin : tous les dés sont jouables.
                If meilleur = des.Count Then Return meilleur
            Next
        Next
        Return meilleur
    End Function

    ''' <summary>
    ''' Vérifie la validité d'un déplacement (source -> de pointes). Retourne
    ''' une raison textuelle en cas de coup refusé, ou Nothing si le coup est
    ''' légal (notamment l'obligation de jouer le plus grand nombre de dés
    ''' lorsque ce coup en fait perdre un).
    ''' </summary>
    Public Function Verifier(bm As BoardManager, joueur As PlayerColor, desRestants As IList(Of Integer), desDuTour As IList(Of Integer), source As Integer, de As Integer) As String
        If Not desRestants.Contains(de) Then
            Return Traduction.Tr("regle.DeIndisponible", "Le dé {0} n'est pas disponible.", de)
        End If
        If bm.GetBarCount(joueur) > 0 AndAlso source <> 25 Then
            Return Traduction.Tr("regle.BarreDabord", "Vous devez d'abord rentrer la dame de la barre.")
        End If
        If Not bm.CanMove(joueur, source, de) Then
            Return Traduction.Tr("regle.Bloque", "Déplacement impossible (flèche bloquée ou sortie interdite).")
        End If

        ' This is measured on the board before the trial move, with every remaining die.
        Dim maxActuel As Integer = MaxJouables(bm, joueur, desRestants)
        Dim apres = Copie(bm)
        If apres.Move(joueur, source, de, False) <> MoveResult.Ok Then
            Return Traduction.Tr("regle.Impossible", "Déplacement impossible.")
        End If
        Dim restants As New List(Of Integer)(desRestants)
        restants.Remove(de)
        Dim maxApres As Integer = MaxJouables(apres, joueur, restants)
        ' A move that lowers the number of dice playable is refused. For example, if 2 are
        ' playable but none remain after this move, 1 + 0 < 2.
        If 1 + maxApres < maxActuel Then
            Return Traduction.Tr("regle.JouerMaximum", "Coup refusé : il est possible de jouer {0} dé(s), et ce déplacement en empêche un. Jouez autrement.", maxActuel)
        End If

        ' Lorsque les deux dés du tour sont différents et qu'un seul des deux
        ' peut être joué, c'est le plus fort qui doit l'être s'il est légal.
        If desDuTour.Distinct().Count() = 2 AndAlso desRestants.Count = 2 AndAlso maxActuel = 1 Then
            ' Reached only with two different dice, neither played yet, and at most one playable.
            ' If the higher die is blocked everywhere, the lower one is accepted.
            Dim plusFort As Integer = desDuTour.Distinct().Max()
            If de <> plusFort AndAlso desRestants.Contains(plusFort) _
                AndAlso Sources(bm, joueur).Any(Function(s) Possible(bm, joueur, s, plusFort)) Then
                Return Traduction.Tr("regle.PlusFort", "Coup refusé : un seul dé peut être joué, c'est donc le plus fort ({0}) qui doit l'être.", plusFort)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Reconstitue le chemin (liste des dés joués successivement) menant de la
    ''' source à la destination, dans les limites de la règle du plus grand
    ''' nombre de dés. Retourne Nothing si aucun chemin légal ne permet la
    ''' destination (la raison du refus est alors placée dans raison).
    ''' </summary>
    Public Function Chemin(bm As BoardManager, joueur As PlayerColor, desRestants As IList(Of Integer), desDuTour As IList(Of Integer), source As Integer, destination As Integer, Optional ByRef raison As String = Nothing) As List(Of Integer)
        ' Holds the first refusal met during the search and is cleared again when a path is found.
        raison = Nothing

        ' On cherche d'abord un chemin d'un seul dé, puis des chemins de plus
        ' en plus longs jusqu'au nombre de dés restants.
        For longueur = 1 To desRestants.Count
            ' Lengths are tried shortest first, so a single die reaching the destination wins over
            ' any combination.
            Dim res = CheminDeLongueur(bm, joueur, desRestants, desDuTour, source, destination, longueur, raison)
            If res IsNot Nothing Then
                raison = Nothing
                Return res
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Cherche un chemin de longueur exacte menant de la source à la
    ''' destination, en vérifiant chaque simple déplacement avec Verifier.
    ''' </summary>
    Private Function CheminDeLongueur(bm As BoardManager, joueur As PlayerColor, desRestants As IList(Of Integer),
        desDuTour As IList(Of Integer), source As Integer, destination As Integer,
        longueur As Integer, ByRef raison As String) As List(Of Integer)

        ' Higher dice are tried first. With 3 and 5, White going from 13 to 5 gets [5, 3] through
        ' 8 before [3, 5] through 10.
        For Each de In desRestants.Distinct().OrderByDescending(Function(x) x)
            If Not Possible(bm, joueur, source, de) Then Continue For

            Dim apres As Integer = Arrivee(bm, joueur, source, de)
            If longueur = 1 Then
                If apres <> destination Then Continue For
            Else
                ' An intermediate stop cannot be a bear-off or the destination itself, which the
                ' shorter length already covered. It also cannot lie past the destination in the
                ' player's direction.
                If apres = 0 OrElse apres = destination Then Continue For
                If destination <> 0 Then
                    Dim vers = If(joueur = PlayerColor.White, apres < destination, apres > destination)
                    If vers Then Continue For
                End If
            End If

            ' Each step is checked against the current board and the dice still left, so a step
            ' that breaks the maximum-dice rule blocks the whole path.
            Dim erreur As String = Verifier(bm, joueur, desRestants, desDuTour, source, de)
            If erreur IsNot Nothing Then
                If raison Is Nothing Then raison = erreur
                Continue For
            End If

            ' Premier déplacement accepté : seul ou combiné à un chemin de longueur-1.
            If longueur = 1 Then Return New List(Of Integer)() From {de}

            Dim apresCopie = Copie(bm)
            apresCopie.Move(joueur, source, de, False)
            Dim restants As New List(Of Integer)(desRestants)
            restants.Remove(de)
            ' The next leg starts from the intermediate point with one die fewer, and the dice of
            ' the turn stay unchanged.
            Dim suite = CheminDeLongueur(apresCopie, joueur, restants, desDuTour, apres, destination, longueur - 1, raison)
            If suite IsNot Nothing Then
                suite.Insert(0, de)
                Return suite
            End If
        Next
        Return Nothing
    End Function

End Module
