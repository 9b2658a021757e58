Imports Femto.BackgammonTypes
Imports Femto.BgGammons
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ' Différé et icône qui le rend accessible depuis la liste des coups.
    ' Taille des icônes des sous-menus du menu contextuel de la liste des coups.
    ' Instantané de la fin de manche (lignes du .mat, liste, plateau, score et issue).

    ' -- Retraitement des coups différés --
    ' File des coups différés à retraiter, dans l'ordre.
    ' Coup en cours de retraitement, et sa transcription en attente de validation.
    ' Progression du retraitement.
    ' État du jeu atteint par le dernier coup retraité : point de départ du coup suivant.
    ' Dernier coup retraité (avec l'état où il a conduit) et état du jeu juste avant le
    ' coup en cours : sert à recalculer la position de départ d'un coup après une période
    ' de différé.
    ' Le recalcul d'une position de départ n'est signalé qu'une fois.

    ''' <summary>
    ''' Un coup du joueur au trait (couleur interne 1 ou 2) vient d'être retraité. S'il sort
    ''' sa quinzième dame, la manche s'achève ici : les coups de la même manche encore dans
    ''' la file ne sont pas retraités, et l'on propose de corriger l'issue ; à défaut, on
    ''' signale ce qui reste à corriger dans l'éditeur du .mat.
    ''' </summary>
    Private Sub SignalerQuinziemeDameRetraitee(coup As CoupDiffere, etatApres As EtatJeu, memorise As CoupMemorise, nouveau As String, de1 As Integer, de2 As Integer)
        If coup Is Nothing OrElse etatApres Is Nothing Then Return
        Dim couleur As Integer = coup.JoueurAuTrait
        If couleur <> 1 AndAlso couleur <> 2 Then Return
        ' Fifteen checkers borne off means the game ended with this move.
        If etatApres.Sorties(couleur) < 15 Then Return

        Dim joueur As PlayerColor = JoueurDepuisCouleurInterne(couleur)
        Dim nomJoueur As String = NomJoueurCouleur(joueur)
        Dim file As New List(Of CoupDiffere)(_fileRetraitement)
        ' The queue is in order, so every queued move of this game comes after the one just
        ' reprocessed and was played after the game ended.
        Dim apresFin As List(Of CoupDiffere) = file.Where(Function(c) c.NumeroManche = coup.NumeroManche).ToList()
        If apresFin.Count > 0 Then
            _fileRetraitement.Clear()
            For Each restant As CoupDiffere In file
                If Not apresFin.Contains(restant) Then
                    _fileRetraitement.Enqueue(restant)
                End If
            Next
            ' Removed moves shrink the total, but never below the rank already reached, so
            ' progress never shows fewer moves than are done.
            _nombreRetraitement = Math.Max(_rangRetraitement, _nombreRetraitement - apresFin.Count)
        End If

        ' A true result means the correction was applied, was unneeded or was refused. In all
        ' three cases no warning follows.
        If CorrigerFinDeMancheRetraitee(coup, etatApres, memorise, nouveau, de1, de2, joueur, apresFin) Then Return

        Dim issueContraire As Boolean = _instantaneFinManche IsNot Nothing AndAlso _instantaneFinManche.Manche = coup.NumeroManche AndAlso _instantaneFinManche.Gagnant <> joueur
        ' Without dropped moves or a contradicting recorded winner, the end needs no warning.
        If apresFin.Count = 0 AndAlso Not issueContraire Then Return

        Dim message As String = Traduction.Tr("retraitement.msgQuinzieme", "Ce coup sort la 15e dame de {0} : la manche {1} s'est terminée ici.", New Object() {nomJoueur, coup.NumeroManche.ToString()})
        If apresFin.Count > 0 Then
            message = message & vbCrLf & vbCrLf & Traduction.Tr("retraitement.msgQuinziemeApres", "{0} coup(s) « ???? » inscrit(s) après, dans la même manche, ont été joués après la fin : ils ne sont pas retraités. Supprimez-les dans l'éditeur du .mat (lignes {1}).", New Object() {apresFin.Count.ToString(), String.Join(", ", apresFin.Select(Function(c) (c.IndexLigne + 1).ToString()))})
        End If
        If issueContraire Then
            message = message & vbCrLf & vbCrLf & Traduction.Tr("retraitement.msgQuinziemeIssue", "L'issue inscrite donne la manche à {0} : corrigez-la (clic droit sur la ligne « Wins » > « Modifier l'issue de la manche… », ou dans l'éditeur du .mat).", New Object() {NomJoueurCouleur(_instantaneFinManche.Gagnant)})
        End If
        MessageBox.Show(Me, message, Traduction.Tr("retraitement.titre", "Retraitement du différé", New Object() {}), MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' Propose, quand le coup retraité sort la quinzième dame, de ramener l'instantané de la
    ''' manche à ce coup et de terminer la manche avec l'issue que donne la position (les
    ''' coups inscrits après sont retirés). Retourne vrai si le cas est traité, si l'issue
    ''' inscrite est déjà juste ou si l'utilisateur refuse ; faux si la correction n'est pas
    ''' possible.
    ''' </summary>
    Private Function CorrigerFinDeMancheRetraitee(coup As CoupDiffere, etatApres As EtatJeu, memorise As CoupMemorise, nouveau As String, de1 As Integer, de2 As Integer, gagnant As PlayerColor, apresFin As List(Of CoupDiffere)) As Boolean
        Dim instantane As InstantaneFinManche = _instantaneFinManche
        ' The move's row must still belong to the move list.
        If instantane Is Nothing OrElse instantane.Manche <> coup.NumeroManche OrElse memorise Is Nothing OrElse memorise.Ligne Is Nothing OrElse memorise.Ligne.ListView IsNot lvMoves Then
            Return False
        End If

        Dim raison As String = ""
        If Not FinDeMancheModifiable(raison) Then Return False

        Dim indexLigne As Integer = memorise.Ligne.Index
        ' The row must lie inside the part of the list the snapshot covers.
        If indexLigne < 0 OrElse indexLigne >= instantane.NombreLignesListe Then Return False

        ' Coups inscrits dans la liste après le coup retraité.
        Dim coupsApres As New List(Of String)()
        For q As Integer = indexLigne To Math.Min(instantane.NombreLignesListe, lvMoves.Items.Count) - 1
            Dim item As ListViewItem = lvMoves.Items(q)
            For Each colonne As Integer In New Integer() {2, 3}
                ' On the move's own row only Black's cell counts, and only when the
                ' reprocessed move was White's. Black's reply on that row then comes after it.
                If q <> indexLigne OrElse (colonne <> 2 AndAlso coup.ColonneBlanc) Then
                    ' Empty cells and "Wins" result cells are not moves.
                    If item.SubItems.Count > colonne AndAlso item.SubItems(colonne).Text.Trim() <> "" AndAlso Not item.SubItems(colonne).Text.StartsWith("Wins", StringComparison.Ordinal) Then
                        Dim couleurColonne As PlayerColor = If(colonne = 2, PlayerColor.White, PlayerColor.Black)
                        coupsApres.Add(String.Format("{0}) {1} « {2} »", item.Text, NomJoueurCouleur(couleurColonne), item.SubItems(colonne).Text))
                    End If
                End If
            Next
        Next

        Dim position As BoardSnapshot = Nothing
        Try
            ' The board is rebuilt from the snapshot before the state is applied. The clone is
            ' the position scored for gammon or backgammon. Any failure here means no
            ' correction.
            If instantane.Plateau IsNot Nothing Then
                _boardManager.RestoreSnapshot(instantane.Plateau)
            End If
            AppliquerEtatAuPlateau(etatApres)
            position = _boardManager.CloneSnapshot()
        Catch ex As Exception
            Return False
        End Try

        ' A zero or unset cube value counts as 1. For example, a gammon (multiple 2) with the
        ' cube at 4 gives 8 points.
        Dim valeurVideau As Integer = Math.Max(1, instantane.ValeurVideau)
        Dim multiple As Integer = ValeurSelonPosition(position, gagnant)
        Dim points As Integer = multiple * valeurVideau
        Dim typeVictoire As String = If(multiple >= 3, "backgammon", If(multiple = 2, "gammon", "simple"))
        Dim score1 As Integer = instantane.Score1 + If(gagnant = PlayerColor.White, points, 0)
        Dim score2 As Integer = instantane.Score2 + If(gagnant = PlayerColor.Black, points, 0)
        ' A length of 0 never ends the match. For example, length 7, score 5–3, White gammon
        ' at cube 1 gives 7–3, and the match ends.
        Dim matchTermine As Boolean = instantane.LongueurEffective > 0 AndAlso (score1 >= instantane.LongueurEffective OrElse score2 >= instantane.LongueurEffective)
        Dim nomGagnant As String = NomJoueurCouleur(gagnant)

        ' The recorded end already matches, so the user is not asked.
        If coupsApres.Count = 0 AndAlso instantane.Gagnant = gagnant AndAlso instantane.Points = points Then Return True
        ' A correction that would reopen a finished match is refused, and the caller warns
        ' instead.
        If instantane.MatchTermine AndAlso Not matchTermine Then Return False

        Dim message As String = Traduction.Tr("retraitement.msgFinRetrouvee", "Ce coup sort la 15e dame de {0} : la manche {1} s'est terminée ici.", New Object() {nomGagnant, coup.NumeroManche.ToString()})
        If coupsApres.Count > 0 Then
            message = message & vbCrLf & vbCrLf & Traduction.Tr("retraitement.msgFinRetrouveeApres", "{0} coup(s) inscrit(s) après ont été joués après la fin, ils seront retirés :", New Object() {coupsApres.Count.ToString()}) & vbCrLf & String.Join(vbCrLf, coupsApres.Take(10).Select(Function(t) "  - " & t)) & If(coupsApres.Count > 10, vbCrLf & "  - …", "")
        End If
        message = message & vbCrLf & vbCrLf & Traduction.Tr("retraitement.msgFinRetrouveeIssue", "Issue : {0} gagne {1} point(s) ({2}, videau à {3}). Score : {4} {5} – {6} {7}.", New Object() {nomGagnant, points.ToString(), typeVictoire, valeurVideau.ToString(), NomJoueurCouleur(PlayerColor.White), score1.ToString(), score2.ToString(), NomJoueurCouleur(PlayerColor.Black)})
        If instantane.Gagnant <> gagnant OrElse instantane.Points <> points Then
            message = message & vbCrLf & Traduction.Tr("retraitement.msgFinRetrouveeAncienne", "(Inscrit jusqu'ici : {0} gagne {1} point(s).)", New Object() {NomJoueurCouleur(instantane.Gagnant), instantane.Points.ToString()})
        End If
        message = message & vbCrLf & vbCrLf & Traduction.Tr("retraitement.msgFinRetrouveeQuestion", "Oui : corriger la notation et l'issue.{0}Non : tout laisser tel quel (à corriger dans l'éditeur du .mat).", New Object() {vbCrLf})

        ' Declining still counts as handled, so the caller adds no second warning.
        If MessageBox.Show(Me, message, Traduction.Tr("retraitement.titre", "Retraitement du différé", New Object() {}), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) <> DialogResult.Yes Then
            Return True
        End If

        ' Nothing is restored or removed unless the record could be cut at this move.
        If Not CouperInstantaneApresCoupRetraite(instantane, coup, etatApres, memorise, nouveau, de1, de2, position) Then Return False

        ' The state before the game end is restored before the dropped moves leave the
        ' deferred store and before the game is ended again with the computed result.
        RestaurerAvantFinDeManche()
        Try
            If apresFin IsNot Nothing AndAlso apresFin.Count > 0 Then
                _differe.RetirerCoups(apresFin)
            End If
        Catch ex As Exception
        End Try
        ' The next queued move starts from the position this move reached.
        _etatFinalAvantRetraitement = etatApres.Cloner()
        If _iconeDiffere IsNot Nothing Then
            _iconeDiffere.Rafraichir()
        End If
        TerminerMancheAvecIssue(New IssueChoisie With {.Gagnant = gagnant, .Points = points, .TypeVictoire = typeVictoire}, True, False)
        Return True
    End Function

    ''' <summary>
    ''' Ramène l'instantané de fin de manche au coup retraité : les lignes du .mat qui le
    ''' suivent dans la manche sont coupées, la ligne du coup reprend sa nouvelle
    ''' transcription, et les coups mémorisés situés après sont effacés. Retourne faux si la
    ''' ligne du coup n'est pas retrouvée.
    ''' </summary>
    Private Function CouperInstantaneApresCoupRetraite(instantane As InstantaneFinManche, coup As CoupDiffere, etatApres As EtatJeu, memorise As CoupMemorise, nouveau As String, de1 As Integer, de2 As Integer, position As BoardSnapshot) As Boolean
        If instantane.LignesMat Is Nothing Then Return False

        Dim lignes As New List(Of String)(instantane.LignesMat)
        Dim prefixe As String = PrefixeCoupMat(memorise.Numero)
        Dim debutManche As Integer = 0
        For l As Integer = 0 To lignes.Count - 1
            Dim texte As String = lignes(l).Trim()
            Dim numero As Integer
            If texte.StartsWith("Game ", StringComparison.Ordinal) AndAlso Integer.TryParse(texte.Substring(5).Trim(), numero) AndAlso numero = instantane.Manche Then
                debutManche = l
            End If
        Next

        ' White's half of a turn that has no Black reply yet is held apart from the written
        ' lines.
        Dim ligneBlanc As String = If(instantane.LigneBlancEnAttente, "")
        Dim indexCoup As Integer = IndexLigneCoupMat(lignes, debutManche, prefixe)
        If coup.ColonneBlanc Then
            If indexCoup >= 0 Then
                ' For a White move, its line and everything after are removed. The move
                ' becomes the pending White line again.
                lignes.RemoveRange(indexCoup, lignes.Count - indexCoup)
            ElseIf Not ligneBlanc.StartsWith(prefixe, StringComparison.Ordinal) Then
                Return False
            End If
            ' Padding to 38 characters keeps Black's column aligned when the reply is
            ' appended.
            ligneBlanc = prefixe & nouveau.PadRight(38)
        Else
            If indexCoup < 0 Then Return False
            Dim debutMancheJeu As Integer = 0
            For r As Integer = 0 To _gameLines.Count - 1
                Dim texte As String = _gameLines(r).Trim()
                Dim numero As Integer
                If texte.StartsWith("Game ", StringComparison.Ordinal) AndAlso Integer.TryParse(texte.Substring(5).Trim(), numero) AndAlso numero = instantane.Manche Then
                    debutMancheJeu = r
                End If
            Next
            Dim indexJeu As Integer = IndexLigneCoupMat(_gameLines, debutMancheJeu, prefixe)
            ' For a Black move, the line is taken from the live game lines when it already
            ' ends with the new transcription. Otherwise the stored line must already end with
            ' it.
            If indexJeu >= 0 AndAlso _gameLines(indexJeu).EndsWith(nouveau, StringComparison.Ordinal) Then
                lignes(indexCoup) = _gameLines(indexJeu)
            ElseIf Not lignes(indexCoup).EndsWith(nouveau, StringComparison.Ordinal) Then
                Return False
            End If
            ' For a Black move, the line itself stays and only what follows is cut.
            lignes.RemoveRange(indexCoup + 1, lignes.Count - indexCoup - 1)
            ligneBlanc = ""
        End If

        Dim ligne As ListViewItem = memorise.Ligne
        Dim textes As New List(Of String)()
        For Each sousElement As ListViewItem.ListViewSubItem In ligne.SubItems
            textes.Add(sousElement.Text)
        Next
        If coup.ColonneBlanc Then
            ' For a White move, at most 7 cells are kept and Black's cell is cleared.
            While textes.Count > 7
                textes.RemoveAt(textes.Count - 1)
            End While
            If textes.Count > 3 Then
                textes(3) = ""
            End If
        End If

        ' Read before the tag is overwritten below.
        Dim etaitBlanc As Boolean = String.Equals(Convert.ToString(instantane.DerniereLigneTag), "white", StringComparison.Ordinal)
        instantane.LignesMat = lignes
        instantane.LigneBlancEnAttente = ligneBlanc
        instantane.NumeroTour = memorise.Numero
        instantane.NombreLignesListe = ligne.Index + 1
        instantane.DerniereLigne = ligne
        instantane.DerniereLigneTag = If(coup.ColonneBlanc, "white", "complete")
        instantane.DerniereLigneTextes = textes

        For x As Integer = 1 To 2
            Dim memo As CoupMemorise = instantane.CoupsMemorises(x)
            If memo IsNot Nothing AndAlso memo.Ligne IsNot Nothing Then
                ' Memorized moves past the cut are forgotten: those on another list, on a
                ' later row, or Black's move on this row when the cut is at White's move.
                If memo.Ligne.ListView IsNot lvMoves OrElse memo.Ligne.Index > ligne.Index OrElse (memo.Ligne.Index = ligne.Index AndAlso coup.ColonneBlanc AndAlso Not memo.Blanc) Then
                    instantane.CoupsMemorises(x) = Nothing
                End If
            End If
        Next

        ' The memorized move is rebuilt only when the state before it is known.
        If _etatAvantRetraite IsNot Nothing Then
            If coup.JoueurAuTrait = 1 OrElse coup.JoueurAuTrait = 2 Then
                instantane.CoupsMemorises(coup.JoueurAuTrait) = New CoupMemorise With {
                    .Analyse = New CoupAnalyse With {
                        .Couleur = coup.JoueurAuTrait,
                        .EtatAvant = _etatAvantRetraite.Cloner(),
                        .EtatApres = etatApres.Cloner(),
                        .De1 = de1,
                        .De2 = de2,
                        .Ouverture = False},
                    .Joueur = memorise.Joueur,
                    .Blanc = coup.ColonneBlanc,
                    .Numero = memorise.Numero,
                    .Texte = nouveau,
                    .Ligne = ligne}
            End If
        End If

        instantane.Plateau = position
        ' The saved copies get the same values, so the cut position is also the fallback.
        instantane.EtatPrecedent = etatApres.VersDictionnaire()
        instantane.BarrePrecedente = (etatApres.BarreClair, etatApres.BarreFoncee)
        instantane.SortiesPrecedentes = (etatApres.SortiesClair, etatApres.SortiesFoncee)
        instantane.EtatPrecedentSauvegarde = etatApres.VersDictionnaire()
        instantane.BarrePrecedenteSauvegarde = instantane.BarrePrecedente
        instantane.SortiesPrecedentesSauvegarde = instantane.SortiesPrecedentes
        ' The side to play flips when the last row changes kind. For example, a snapshot
        ' ending on a White-only row cut at a Black move flips both players.
        If etaitBlanc <> coup.ColonneBlanc Then
            instantane.JoueurCourant = AutreJoueurRetraitement(instantane.JoueurCourant)
            instantane.JoueurActif = AutreJoueurRetraitement(instantane.JoueurActif)
        End If
        instantane.FinParSortie = True
        instantane.PenduleTournait = False
        Return True
    End Function

    ''' <summary>
    ''' Index de la première ligne, à partir de debut, qui commence par le préfixe ; -1 sinon.
    ''' </summary>
    Private Shared Function IndexLigneCoupMat(lignes As List(Of String), debut As Integer, prefixe As String) As Integer
        If lignes Is Nothing Then Return -1
        ' A negative start is treated as 0.
        For c As Integer = Math.Max(0, debut) To lignes.Count - 1
            If lignes(c) IsNot Nothing AndAlso lignes(c).StartsWith(prefixe, StringComparison.Ordinal) Then
                Return c
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Values other than White and Black are returned unchanged.
    ''' </summary>
    Private Shared Function AutreJoueurRetraitement(joueur As PlayerColor) As PlayerColor
        If joueur = PlayerColor.White Then
            Return PlayerColor.Black
        ElseIf joueur = PlayerColor.Black Then
            Return PlayerColor.White
        Else
            Return joueur
        End If
    End Function

    ''' <summary>
    ''' Pour le premier coup d'une période de différé qui suit, dans la même manche, le dernier
    ''' coup retraité d'une autre période : recalcule l'état de départ à partir de l'état
    ''' réellement atteint, en reportant l'écart entre la position tenue et celle de la
    ''' resynchronisation de la période précédente. Prévient une seule fois. Retourne Nothing
    ''' s'il n'y a rien à corriger.
    ''' </summary>
    Private Function DepartCorrigeParPeriodePrecedente(coup As CoupDiffere, departTenu As EtatJeu) As EtatJeu
        If coup Is Nothing OrElse departTenu Is Nothing Then Return Nothing

        Dim dernier As CoupDiffere = _dernierRetraite.Coup
        Dim etatDernier As EtatJeu = _dernierRetraite.Etat
        ' Corrections apply only within the same game as the last reprocessed move.
        If dernier Is Nothing OrElse etatDernier Is Nothing OrElse dernier.NumeroManche <> coup.NumeroManche Then Return Nothing

        Dim periodeCoup As PeriodeDiffere = _differe.PeriodeDe(coup)
        Dim periodeDernier As PeriodeDiffere = _differe.PeriodeDe(dernier)
        If periodeCoup Is Nothing OrElse periodeDernier Is Nothing OrElse periodeCoup Is periodeDernier Then Return Nothing
        ' Only the first move of a period is corrected. Later moves start from what the
        ' earlier ones reached.
        If periodeCoup.Coups.Count = 0 OrElse periodeCoup.Coups(0) IsNot coup Then Return Nothing
        If String.IsNullOrEmpty(periodeDernier.XgidResynchro) Then Return Nothing

        Dim resynchro As EtatJeu = EtatDepuisXgidRetraitement(periodeDernier.XgidResynchro)
        ' If the resync position equals the state actually reached, live play resumed on the
        ' right position and there is nothing to carry over.
        If resynchro Is Nothing OrElse resynchro.Cle() = etatDernier.Cle() Then Return Nothing

        ' The corrected start is the reached state plus the gap between the held start and the
        ' resync position. For example, on point 6: reached 3, held 4, resync 5 gives 3 + (4 -
        ' 5) = 2. Checkers moved live between the two periods carry over as that gap.
        Dim corrige As EtatJeu = etatDernier.Cloner()
        For i As Integer = 1 To 24
            corrige.Clair(i) += departTenu.Clair(i) - resynchro.Clair(i)
            corrige.Fonce(i) += departTenu.Fonce(i) - resynchro.Fonce(i)
        Next
        corrige.BarreClair += departTenu.BarreClair - resynchro.BarreClair
        corrige.BarreFoncee += departTenu.BarreFoncee - resynchro.BarreFoncee
        corrige.SortiesClair += departTenu.SortiesClair - resynchro.SortiesClair
        corrige.SortiesFoncee += departTenu.SortiesFoncee - resynchro.SortiesFoncee

        ' The result is kept only if it is a legal position: no negative bar or off count, 15
        ' checkers per side, no negative point, and no point held by both sides. Otherwise
        ' nothing is corrected.
        Dim valide As Boolean = corrige.BarreClair >= 0 AndAlso corrige.BarreFoncee >= 0 AndAlso corrige.SortiesClair >= 0 AndAlso corrige.SortiesFoncee >= 0 AndAlso corrige.Total(1) = 15 AndAlso corrige.Total(2) = 15
        For k As Integer = 1 To 24
            If corrige.Clair(k) < 0 OrElse corrige.Fonce(k) < 0 OrElse (corrige.Clair(k) > 0 AndAlso corrige.Fonce(k) > 0) Then
                valide = False
            End If
        Next
        If Not valide Then Return Nothing
        If corrige.Cle() = departTenu.Cle() Then Return Nothing

        ' The warning appears only while the flag is unset. Later corrections are silent.
        If Not _departCorrigeSignale Then
            _departCorrigeSignale = True
            MessageBox.Show(Me, Traduction.Tr("retraitement.msgDepartCorrige", "Le direct avait repris sur une position fausse après la période précédente. La position de départ de ce coup est recalculée d'après les coups que vous venez de retraiter (les coups inscrits en direct entre les deux sont reportés tels quels).{0}{0}Vérifiez-la sur le plateau avant de saisir le coup.", New Object() {vbCrLf}), Traduction.Tr("retraitement.titre", "Retraitement du différé", New Object() {}), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return corrige
    End Function

    ''' <summary>
    ''' Remet en tête de la file du retraitement les coups d'une période de différé (à
    ''' retraiter de nouveau), suivis des autres coups de la file, puis reprend le retraitement.
    ''' </summary>
    Private Sub ReprendrePeriodeRetraitement(periode As PeriodeDiffere)
        Dim restants As New List(Of CoupDiffere)(_fileRetraitement)
        _fileRetraitement.Clear()
        For Each coupPeriode As CoupDiffere In periode.Coups
            ' Every move of the period is reprocessed again, even those already done.
            coupPeriode.Etat = EtatDiffere.ARetraiter
            _fileRetraitement.Enqueue(coupPeriode)
        Next
        For Each coupRestant As CoupDiffere In restants
            If Not periode.Coups.Contains(coupRestant) Then
                _fileRetraitement.Enqueue(coupRestant)
            End If
        Next
        ' The rank steps back by the period's size and is floored at 0.
        _rangRetraitement = Math.Max(0, _rangRetraitement - periode.Coups.Count)
        ' Forgetting the last reprocessed move stops a start correction from using a period
        ' being redone.
        _dernierRetraite = Nothing
        _differe.Enregistrer()
        If _iconeDiffere IsNot Nothing Then
            _iconeDiffere.Rafraichir()
        End If
        ' Clearing the current move lets the next step take the head of the queue.
        _coupDiffereRetraite = Nothing
        _coupMemoriseRetraite = Nothing
        RetraiterCoupSuivant()
    End Sub

    ''' <summary>
    ''' Interrompt le retraitement en cours : la correction à la souris éventuelle est
    ''' terminée et les coups restant dans la file sont abandonnés.
    ''' </summary>
    Private Sub InterrompreRetraitement()
        If CorrectionCoupEnCours Then
            TerminerCorrectionCoupSouris()
        End If
        ' The queue is emptied only when a move is being reprocessed.
        If _coupDiffereRetraite IsNot Nothing Then
            _fileRetraitement.Clear()
        End If
        TerminerRetraitement(False)
    End Sub

    ''' <summary>
    ''' Écart visible entre deux états (point par point, plafonné à 5 dames, plus l'écart des
    ''' barres). Incomparable : maximum.
    ''' </summary>
    Private Shared Function EcartVisibleEntreEtats(etatA As EtatJeu, etatB As EtatJeu) As Integer
        ' Maximum when either state is missing, so such a pair ranks as the furthest apart.
        If etatA Is Nothing OrElse etatB Is Nothing Then Return Integer.MaxValue
        Dim ecart As Integer = 0
        For pointIndex As Integer = 1 To 24
            ' Counts above 5 on a point compare as 5. For example, 7 against 9 adds 0, and 3
            ' against 6 adds 2.
            ecart += Math.Abs(Math.Min(etatA.Clair(pointIndex), 5) - Math.Min(etatB.Clair(pointIndex), 5))
            ecart += Math.Abs(Math.Min(etatA.Fonce(pointIndex), 5) - Math.Min(etatB.Fonce(pointIndex), 5))
        Next
        ecart += Math.Abs(etatA.BarreClair - etatB.BarreClair) + Math.Abs(etatA.BarreFoncee - etatB.BarreFoncee)
        Return ecart
    End Function

End Class
