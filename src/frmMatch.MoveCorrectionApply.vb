Imports Femto.BackgammonTypes
Partial Public Class frmMatch
    Inherits Form

    Private _penduleAvantCorrection As Boolean
    Private _affichageAvantCorrection As (Integer, Integer, PlayerColor, PlayerColor, PlayerColor?, Boolean, Integer, Boolean)
    Private _boutonsCorrectionCoup As List(Of Button)

    ''' <summary>
    ''' Demande à l'utilisateur le vrai jeu de dés d'un coup précédemment joué,
    ''' en présentant les jeux réellement jouables (une « même vue » peut regrouper
    ''' plusieurs jeux). Chaque jeu est accompagné d'un exemple de déplacement.
    ''' </summary>
    ''' <returns>Le jeu choisi, ou Nothing si l'utilisateur annule.</returns>
    Private Function DemanderJeuCorrige(coup As CoupMemorise) As JeuCandidat
        Dim analyse = coup.Analyse
        Dim nomJoueur = NomJoueurCouleur(coup.Joueur)
        Using dlg As New Form
            dlg.Text = Traduction.Tr("correctionCoup.fenetreTitre", "Corriger le coup de {0}", nomJoueur)
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ShowInTaskbar = False
            dlg.ClientSize = New Size(460, 380)
            dlg.Font = New Font("Segoe UI", 10)

            Dim lblCoup As New Label With {.AutoSize = False, .Location = New Point(12, 14), .Size = New Size(436, 24), .Text = Traduction.Tr("correctionCoup.inscrit", "Inscrit : « {0} »", coup.Texte)}
            Dim lblDes As New Label With {.AutoSize = True, .Location = New Point(12, 46), .Text = Traduction.Tr("correctionCoup.vraisDes", "Vrais dés :")}
            Dim cmbDe1 As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(110, 42), .Size = New Size(50, 26)}
            Dim cmbDe2 As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(170, 42), .Size = New Size(50, 26)}
            For v As Integer = 1 To 6
                cmbDe1.Items.Add(v)
                cmbDe2.Items.Add(v)
            Next
            ' Highest die first, clamped to 1..6, so an unknown 0 shows as 1.
            cmbDe1.SelectedItem = Math.Max(1, Math.Min(6, Math.Max(analyse.De1, analyse.De2)))
            cmbDe2.SelectedItem = Math.Max(1, Math.Min(6, Math.Min(analyse.De1, analyse.De2)))

            Dim lblJeux As New Label With {.AutoSize = False, .Location = New Point(12, 84), .Size = New Size(436, 24), .Text = Traduction.Tr("correctionCoup.jeuJoue", "Jeu joué (« même vue » = la photo ne les distingue pas) :")}
            Dim lstJeux As New ListBox With {.Location = New Point(12, 106), .Size = New Size(436, 210), .IntegralHeight = False}
            Dim lblErreur As New Label With {.AutoSize = False, .Location = New Point(12, 318), .Size = New Size(436, 22), .ForeColor = Color.DarkRed}

            Dim btnOk As New Button With {.Text = Traduction.Tr("correctionCoup.btnCorriger", "Corriger"), .Location = New Point(262, 344), .Size = New Size(90, 28), .DialogResult = DialogResult.OK, .Enabled = False}
            Dim btnAnnuler As New Button With {.Text = Traduction.Tr("correctionCoup.btnAnnuler", "Annuler"), .Location = New Point(358, 344), .Size = New Size(90, 28), .DialogResult = DialogResult.Cancel}

            Dim actualiserJeux As Action = Sub()
                                               lstJeux.Items.Clear()
                                               lblErreur.Text = ""
                                               Dim de1 = CType(cmbDe1.SelectedItem, Integer)
                                               Dim de2 = CType(cmbDe2.SelectedItem, Integer)
                                               If de1 = de2 Then
                                                   For Each j In EnumererJeuxDoubles(analyse.EtatAvant, coup.Blanc, de1)
                                                       lstJeux.Items.Add(New ChoixJeuCorrection(j))
                                                   Next
                                               Else
                                                   ' Seul compte le vrai jeu : l'ordre des dés est libre.
                                                   For Each j In EnumererJeusDistincts(analyse.EtatAvant, coup.Blanc, de1, de2)
                                                       lstJeux.Items.Add(New ChoixJeuCorrection(j))
                                                   Next
                                               End If
                                               If lstJeux.Items.Count > 0 Then lstJeux.SelectedIndex = 0
                                               ' Correct stays disabled while the chosen dice have
                                               ' no legal play.
                                               btnOk.Enabled = lstJeux.Items.Count > 0
                                           End Sub
            AddHandler cmbDe1.SelectedIndexChanged, Sub() actualiserJeux.Invoke()
            AddHandler cmbDe2.SelectedIndexChanged, Sub() actualiserJeux.Invoke()
            AddHandler lstJeux.SelectedIndexChanged, Sub() lblErreur.Text = ""
            ' Closes with OK only when a play is selected. Otherwise the double-click does
            ' nothing.
            AddHandler lstJeux.DoubleClick, Sub() If lstJeux.SelectedItem IsNot Nothing Then dlg.DialogResult = DialogResult.OK : dlg.Close()

            dlg.Controls.AddRange({lblCoup, lblDes, cmbDe1, cmbDe2, lblJeux, lstJeux, lblErreur, btnOk, btnAnnuler})
            dlg.AcceptButton = btnOk
            dlg.CancelButton = btnAnnuler
            ' The initial SelectedItem was set before the handlers were attached, so the list has
            ' to be filled explicitly once.
            actualiserJeux.Invoke()
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return Nothing

            ' Nothing when no play is selected, the same as cancelling.
            Dim choix = TryCast(lstJeux.SelectedItem, ChoixJeuCorrection)
            Return If(choix Is Nothing, Nothing, choix.Jeu)
        End Using
    End Function

    ''' <summary>Jeux légaux d'un double pour le joueur (Blanc ou Noir) depuis l'état donné.</summary>
    Private Function EnumererJeuxDoubles(etat As EtatJeu, blanc As Boolean, de As Integer) As List(Of (Jeu As JeuCandidat, Texte As String))
        Return EnumererJeusDistincts(etat, blanc, de, de)
    End Function

    ''' <summary>
    ''' Jeux légaux du jet (le plus grand dé d'abord), un par position d'arrivée. Les positions que
    ''' la photo ne distingue pas (même vue) forment un seul choix, montré par l'exemple de son
    ''' premier jeu.
    ''' </summary>
    Private Function EnumererJeusDistincts(etat As EtatJeu, blanc As Boolean, de1 As Integer, de2 As Integer) As List(Of (Jeu As JeuCandidat, Texte As String))
        Dim couleur As Integer = CouleurInterne(If(blanc, PlayerColor.White, PlayerColor.Black))
        Dim groupes As New List(Of List(Of JeuCandidat))
        For Each jeu In JeuxLegaux(etat, couleur, Math.Max(de1, de2), Math.Min(de1, de2))
            Dim groupe = groupes.FirstOrDefault(Function(g) MemeVue(g(0).Etat, jeu.Etat))
            If groupe Is Nothing Then groupes.Add(New List(Of JeuCandidat) From {jeu}) Else groupe.Add(jeu)
        Next
        Return groupes.Select(Function(g) (g(0), TexteJeuDirect(g(0), couleur) & If(g.Count > 1, Traduction.Tr("correctionCoup.memeVue", " (même vue : {0} jeux)", g.Count), ""))).ToList()
    End Function

    ''' <summary>
    ''' Ajoute la variation d'un coup (état avant → état après) à un état cible cumulé.
    ''' </summary>
    Private Shared Sub AjouterDifference(cible As EtatJeu, nouveau As EtatJeu, ancien As EtatJeu)
        ' Mutates cible in place, and counts may go negative or mix colours. Example:
        ' ancien.Clair(8)=3, nouveau.Clair(8)=1, cible.Clair(8)=4 gives 2. Callers must validate
        ' with EtatCoherent when that matters.
        For i = 1 To 24
            cible.Clair(i) += nouveau.Clair(i) - ancien.Clair(i)
            cible.Fonce(i) += nouveau.Fonce(i) - ancien.Fonce(i)
        Next
        cible.BarreClair += nouveau.BarreClair - ancien.BarreClair
        cible.BarreFoncee += nouveau.BarreFoncee - ancien.BarreFoncee
        cible.SortiesClair += nouveau.SortiesClair - ancien.SortiesClair
        cible.SortiesFoncee += nouveau.SortiesFoncee - ancien.SortiesFoncee
    End Sub

    ''' <summary>
    ''' Vérifie qu'un état reste une position valide (pas de compte négatif,
    ''' une seule couleur par case, 15 dames par couleur).
    ''' </summary>
    Private Shared Function EtatCoherent(etat As EtatJeu, ByRef raison As String) As Boolean
        ' Checks run in a fixed order, and only the first failure is reported in raison.
        For i = 1 To 24
            If etat.Clair(i) < 0 OrElse etat.Fonce(i) < 0 Then
                raison = Traduction.Tr("correctionCoup.raisonNegatif", "compte négatif en zone {0}", i) : Return False
            End If
            If etat.Clair(i) > 0 AndAlso etat.Fonce(i) > 0 Then
                raison = Traduction.Tr("correctionCoup.raisonDeuxCouleurs", "deux couleurs en zone {0}", i) : Return False
            End If
        Next
        If etat.BarreClair < 0 OrElse etat.BarreFoncee < 0 OrElse etat.SortiesClair < 0 OrElse etat.SortiesFoncee < 0 Then
            raison = Traduction.Tr("correctionCoup.raisonBarreSorties", "barre ou sorties négatives") : Return False
        End If
        ' Total(1) and Total(2) are the light and dark totals; each must be exactly 15.
        If etat.Total(1) <> 15 OrElse etat.Total(2) <> 15 Then
            raison = Traduction.Tr("correctionCoup.raisonTotaux", "{0} claires et {1} foncées", etat.Total(1), etat.Total(2)) : Return False
        End If
        raison = "" : Return True
    End Function

    ''' <summary>
    ''' Corrige l'analyse d'un coup : l'état enregistré est ajusté de la différence
    ''' entre le jeu choisi et le jeu inscrit, puis le plateau et les XGID du match
    ''' sont resynchronisés.
    ''' </summary>
    ''' <returns>True si la correction a été appliquée.</returns>
    Private Function AppliquerCorrectionCoup(coup As CoupMemorise, jeu As JeuCandidat) As Boolean
        Dim analyse = coup.Analyse
        Dim nomJoueur = NomJoueurCouleur(coup.Joueur)
        Dim desOrigine = Math.Max(analyse.De1, analyse.De2), desOrigineMin = Math.Min(analyse.De1, analyse.De2)
        ' Si le jeu choisi a les mêmes dés et produit le même état, il n'y a rien à corriger.
        If jeu.De1 = Math.Max(analyse.De1, analyse.De2) AndAlso
           jeu.De2 = Math.Min(analyse.De1, analyse.De2) AndAlso
           jeu.Etat.Cle() = analyse.EtatApres.Cle() Then
            RefreshStatus(Traduction.Tr("correctionCoup.etat.CoupInchange", "Coup de {0} inchangé.", nomJoueur))
            Return False
        End If
        ' Without a recorded state there is nothing to apply the difference to.
        If _etatPrecedent Is Nothing Then
            RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionImpossibleEtatPartieInconnu", "Correction impossible : état de la partie inconnu."))
            Return False
        End If

        ' On repart de l'état enregistré et on lui applique la différence entre
        ' le jeu choisi et l'état après inscrit.
        Dim etatCorrige = EtatJeuDepuisReference(_etatPrecedent, _barrePrecedente, _sortiesPrecedentes).Cloner()
        AjouterDifference(etatCorrige, jeu.Etat, analyse.EtatApres)
        Dim raison As String = ""
        If Not EtatCoherent(etatCorrige, raison) Then
            MessageBox.Show(Me, Traduction.Tr("correctionCoup.msgIncoherent", "Correction impossible : la position obtenue n'est plus cohérente ({0}).{1}Le coup joué depuis par l'adversaire dépend sans doute de ce coup.", raison, vbCrLf), Traduction.Tr("correctionCoup.titre", "Corriger un coup"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' Position du coup mémorisé de l'adversaire par rapport au coup corrigé.
        Dim coupSuivant = _coupsMemorises(3 - analyse.Couleur)
        ' An opponent move of the same rank makes both flags False, so neither the "after" nor the
        ' "before" branches run.
        Dim adversaireApresEnManche = coupSuivant IsNot Nothing AndAlso coupSuivant.Analyse IsNot Nothing AndAlso RangCoup(coupSuivant) > RangCoup(coup)
        Dim adversaireAvantEnManche = Not adversaireApresEnManche AndAlso
            (coupSuivant Is Nothing OrElse coupSuivant.Analyse Is Nothing OrElse RangCoup(coupSuivant) < RangCoup(coup))

        Dim texteApres = coup.Texte
        _correctionNotationEnAttente = New CorrectionNotation() With {.Coup = coup, .Jeu = jeu}
        ' The notation correction runs before any state is changed. Its message replaces the
        ' default status text.
        Dim messageNotation As String = AppliquerCorrectionNotationEnAttente()

        ' Keep the inscribed after-state now, because analyse.EtatApres is replaced further down.
        ' The opponent's saved state and analysis are shifted by the difference from this value.
        Dim etatApresVoulu = analyse.EtatApres
        ' Position affichée avant la correction, pour resynchroniser ensuite les XGID.
        Dim positionApres = PositionDeXgid(CaptureCurrentXGID(PlayerColor.White))

        _etatPrecedent = etatCorrige.VersDictionnaire()
        _barrePrecedente = (etatCorrige.BarreClair, etatCorrige.BarreFoncee)
        _sortiesPrecedentes = (etatCorrige.SortiesClair, etatCorrige.SortiesFoncee)

        ' Si l'adversaire a déjà joué après ce coup, son état sauvegardé est
        ' corrigé de la même façon, pour autant qu'il reste cohérent.
        If adversaireApresEnManche AndAlso _etatPrecedentSauvegarde IsNot Nothing Then
            Dim etatMancheAdverse = EtatJeuDepuisReference(_etatPrecedentSauvegarde, _barrePrecedenteSauvegarde, _sortiesPrecedentesSauvegarde)
            AjouterDifference(etatMancheAdverse, jeu.Etat, etatApresVoulu)
            Dim raisonAdverse As String = ""
            ' When the shifted state is incoherent, the opponent's saved state is left unchanged,
            ' and the correction still goes ahead.
            If EtatCoherent(etatMancheAdverse, raisonAdverse) Then
                _etatPrecedentSauvegarde = etatMancheAdverse.VersDictionnaire()
                _barrePrecedenteSauvegarde = (etatMancheAdverse.BarreClair, etatMancheAdverse.BarreFoncee)
                _sortiesPrecedentesSauvegarde = (etatMancheAdverse.SortiesClair, etatMancheAdverse.SortiesFoncee)
            End If
        End If
        ' Le plateau affiché reflète désormais l'état corrigé.
        AppliquerEtatAuPlateau(etatCorrige)

        ' L'état corrigé devient la référence « avant coup ».
        If _boardManager IsNot Nothing Then
            ' Taken after AppliquerEtatAuPlateau, so the snapshot holds the corrected position.
            _snapshotAvantCoup = _boardManager.CloneSnapshot()
        End If

        ' Resynchronise l'XGID affiché dans la ligne du coup corrigé.
        If adversaireAvantEnManche AndAlso coup.Ligne IsNot Nothing Then
            Dim indiceXgidCouleur = If(coup.Blanc, 6, 7) ' Colonne XGID : 6 pour Blanc, 7 pour Noir
            ' The XGID is captured for the colour opposite to the corrected player.
            Dim couleurCorrigee = If(coup.Joueur = PlayerColor.White, PlayerColor.Black, PlayerColor.White)
            If coup.Ligne.SubItems.Count > indiceXgidCouleur Then
                coup.Ligne.SubItems(indiceXgidCouleur).Text = CaptureCurrentXGID(couleurCorrigee)
            End If
        End If

        ' Mise à jour immédiate de l'analyse du coup corrigé.
        analyse.De1 = jeu.De1
        analyse.De2 = jeu.De2
        ' Clone so that later edits to the chosen candidate do not change the stored analysis.
        analyse.EtatApres = jeu.Etat.Cloner()
        ' Alternatives computed for the old dice no longer apply.
        analyse.Alternatives = Nothing

        ' Le coup suivant de l'adversaire reçoit la même variation d'état.
        If adversaireApresEnManche Then
            ' Both states of the opponent's analysis are changed in place, by the same difference
            ' as the corrected move.
            AjouterDifference(coupSuivant.Analyse.EtatAvant, jeu.Etat, etatApresVoulu)
            AjouterDifference(coupSuivant.Analyse.EtatApres, jeu.Etat, etatApresVoulu)
        End If

        ' Resynchronise les lignes XGID du match à partir du coup corrigé.
        Dim positionCorrigee = PositionDeXgid(CaptureCurrentXGID(PlayerColor.White))
        CorrigerLignesXgid(coup, jeu, positionApres, positionCorrigee)

        ' Si le plateau affiche encore les dés d'origine, on y met les vrais dés.
        If adversaireAvantEnManche Then
            Dim desDisplayMax = Math.Max(boardPanel.Dice1Value, boardPanel.Dice2Value)
            Dim desDisplayMin = Math.Min(boardPanel.Dice1Value, boardPanel.Dice2Value)
            ' Dice are compared regardless of order. The board dice are replaced only if they
            ' still show the original roll, so a newer roll is never overwritten.
            If desDisplayMax = desOrigine AndAlso desDisplayMin = desOrigineMin Then
                boardPanel.Dice1Value = jeu.De1
                boardPanel.Dice2Value = jeu.De2
                RefreshBoardUI()
            End If
        End If

        RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionCoup", "Correction du coup :{0}", If(String.IsNullOrEmpty(messageNotation), " " & Traduction.Tr("correctionCoup.CoupCorrige", "coup de {0} corrigé.", nomJoueur), messageNotation)))
        Return True
    End Function

#Region "Correction des XGID du match"

    ''' <summary>
    ''' Extrait la position d'une ligne XGID (les caractères qui suivent la marque).
    ''' </summary>
    Private Shared Function PositionDeXgid(xgid As String) As String
        If String.IsNullOrEmpty(xgid) Then Return ""
        Dim idx As Integer = xgid.IndexOf(MarqueXgid, StringComparison.Ordinal)
        ' Without the marker, the position is read from the start of the string.
        If idx < 0 Then idx = 0 Else idx += MarqueXgid.Length
        ' Too short gives "", which callers reject through their length checks.
        If xgid.Length < idx + LongueurPositionXgid Then Return ""
        Return xgid.Substring(idx, LongueurPositionXgid)
    End Function

    ''' <summary>
    ''' Lit une case de position XGID : '-' → vide, 'A'-'O' → nombre de dames du
    ''' joueur actif, 'a'-'o' → nombre de dames de l'adversaire.
    ''' </summary>
    Private Shared Function LireCaseXgid(c As Char, ByRef majuscules As Integer, ByRef minuscules As Integer) As Boolean
        majuscules = 0 : minuscules = 0
        If c = "-"c Then Return True
        ' 'A' gives 1 and 'O' gives 15. Any other character returns False with both counts at 0.
        If c >= "A"c AndAlso c <= "O"c Then majuscules = AscW(c) - Asc("A"c) + 1 : Return True
        If c >= "a"c AndAlso c <= "o"c Then minuscules = AscW(c) - Asc("a"c) + 1 : Return True
        Return False
    End Function

    ''' <summary>
    ''' Applique la variation positionnelle d'un coup (position avant → position
    ''' après) à une position XGID d'un état antérieur, cumulant ainsi les
    ''' différences, même entre des états non consécutifs.
    ''' </summary>
    Private Shared Function AppliquerDifferenceXgid(position As String, avant As String, apres As String) As String
        If position.Length <> LongueurPositionXgid Then Return Nothing
        If avant.Length <> LongueurPositionXgid OrElse apres.Length <> LongueurPositionXgid Then Return Nothing
        Dim sb As New Text.StringBuilder(LongueurPositionXgid)
        For i As Integer = 0 To LongueurPositionXgid - 1
            Dim absol, absol2, abso1, abso1c, abso2, abso2c As Integer
            ' An unreadable character in any of the three strings rejects the whole position.
            If Not LireCaseXgid(position(i), absol, absol2) OrElse
               Not LireCaseXgid(avant(i), abso1, abso1c) OrElse
               Not LireCaseXgid(apres(i), abso2, abso2c) Then Return Nothing
            ' Per point: residual = position + after - before, done separately for upper and lower
            ' case. Example: position 'B' (2), avant 'C' (3), apres 'A' (1) gives 0, which is
            ' written as '-'.
            Dim residuel = absol + abso2 - abso1
            Dim residuel2 = absol2 + abso2c - abso1c
            ' Any count below 0 or above 15, or both colours on one point, makes the whole
            ' position Nothing.
            If residuel < 0 OrElse residuel2 < 0 OrElse residuel > 15 OrElse residuel2 > 15 OrElse (residuel > 0 AndAlso residuel2 > 0) Then Return Nothing
            If residuel > 0 Then
                sb.Append(ChrW(Asc("A"c) + residuel - 1))
            ElseIf residuel2 > 0 Then
                sb.Append(ChrW(Asc("a"c) + residuel2 - 1))
            Else
                sb.Append("-"c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Remplace la position d'une ligne XGID par une nouvelle.
    ''' </summary>
    Private Shared Function LigneAvecPosition(ligne As String, nouvellePosition As String) As String
        Dim idx As Integer = ligne.IndexOf(MarqueXgid, StringComparison.Ordinal)
        ' Nothing when the marker is missing or the line is too short to hold a full position
        ' after it.
        If idx < 0 OrElse ligne.Length < idx + MarqueXgid.Length + LongueurPositionXgid Then Return Nothing
        idx += MarqueXgid.Length
        Return ligne.Substring(0, idx) & nouvellePosition & ligne.Substring(idx + LongueurPositionXgid)
    End Function

    ''' <summary>
    ''' Remplace les dés d'une ligne XGID (5e champ après la marque).
    ''' </summary>
    Private Shared Function LigneAvecDes(ligne As String, de1 As Integer, de2 As Integer) As String
        Dim idx As Integer = ligne.IndexOf(MarqueXgid, StringComparison.Ordinal)
        If idx < 0 Then Return Nothing
        ' The first field starts right after the marker, so index 4 is the fifth field. The fields
        ' are rejoined with ':' unchanged apart from that one.
        Dim champs = ligne.Substring(idx + MarqueXgid.Length).Split(":"c)
        If champs.Length < 5 Then Return Nothing
        ' Both dice are written as two digits, for example 6 and 3 give "63".
        champs(4) = $"{de1}{de2}"
        Return ligne.Substring(0, idx + MarqueXgid.Length) & String.Join(":", champs)
    End Function

    ''' <summary>
    ''' Met à jour, dans les lignes XGID du match, la ligne numérotée du coup
    ''' corrigé, les dés de la ligne qui la suit, et la position de toutes les
    ''' lignes XGID suivantes. Si une ligne ne peut être corrigée, rien n'est modifié.
    ''' </summary>
    Private Sub CorrigerLignesXgid(coup As CoupMemorise, jeu As JeuCandidat, positionAvant As String, positionApres As String)
        Try
            If positionAvant.Length <> LongueurPositionXgid OrElse positionApres.Length <> LongueurPositionXgid Then Return
            Dim couleur = If(coup.Blanc, "Blanc", "Noir")
            Dim prefixeLigne = $"{coup.Numero}) {couleur} — manche {_match.CurrentGame} — "

            ' Repère la dernière ligne numérotée du coup corrigé, qui doit être
            ' suivie des lignes avant et après coup.
            Dim idxCoup As Integer = -1
            ' Searching from the end picks the last line with this number, colour and game.
            For i = _lignesXgidCoups.Count - 1 To 0 Step -1
                If _lignesXgidCoups(i).StartsWith(prefixeLigne, StringComparison.Ordinal) Then
                    idxCoup = i : Exit For
                End If
            Next
            ' The move line must be followed by the before-move and after-move lines. Otherwise
            ' nothing is changed.
            If idxCoup < 0 OrElse idxCoup + 2 >= _lignesXgidCoups.Count OrElse
               Not _lignesXgidCoups(idxCoup + 1).StartsWith(PrefixeAvantCoupXgid, StringComparison.Ordinal) OrElse
               Not _lignesXgidCoups(idxCoup + 2).StartsWith(PrefixeApresCoupXgid, StringComparison.Ordinal) Then Return

            ' Changes are made on a copy. Any Return or exception before the copy-back leaves
            ' _lignesXgidCoups and the file as they were.
            Dim lignes As New List(Of String)(_lignesXgidCoups)
            Dim champJoue = If(coup.Blanc, 2, 3) ' Blanc / Noir : 1er ou 2e champ joué
            ' Prefers the text shown in the list row (column 2 for White, 3 for Black), and uses
            ' coup.Texte when that cell is missing or blank.
            Dim texteJoue = If(coup.Ligne IsNot Nothing AndAlso coup.Ligne.SubItems.Count > champJoue AndAlso Not String.IsNullOrWhiteSpace(coup.Ligne.SubItems(champJoue).Text), coup.Ligne.SubItems(champJoue).Text, coup.Texte)
            lignes(idxCoup) = prefixeLigne & texteJoue
            Dim nouvelleLigne = LigneAvecDes(lignes(idxCoup + 1), jeu.De1, jeu.De2)
            If nouvelleLigne Is Nothing Then Return
            lignes(idxCoup + 1) = nouvelleLigne

            ' Applique la même différence de position à toutes les lignes XGID
            ' postérieures au coup corrigé.
            Dim corrections = 0
            ' Starts at the after-move line, so that line and every later XGID line get the same
            ' difference. Lines without the marker are skipped.
            For i = idxCoup + 2 To lignes.Count - 1
                Dim positionI = PositionDeXgid(lignes(i))
                If lignes(i).IndexOf(MarqueXgid, StringComparison.Ordinal) >= 0 Then
                    Dim positionNouvelle = AppliquerDifferenceXgid(positionI, positionAvant, positionApres)
                    Dim nouvelleLigneXgid = If(positionNouvelle Is Nothing, Nothing, LigneAvecPosition(lignes(i), positionNouvelle))
                    ' A single line that cannot be shifted abandons the whole update.
                    If nouvelleLigneXgid Is Nothing Then Return
                    lignes(i) = nouvelleLigneXgid : corrections += 1
                End If
            Next

            _lignesXgidCoups.Clear()
            _lignesXgidCoups.AddRange(lignes)
            ' The file is written only after every line has been updated.
            EcrireFichierXgidCoups()
        Catch ex As Exception
            ' Si la correction des XGID est impossible, on conserve les XGID précédents.
        End Try
    End Sub

#End Region

#Region "Correction des coups à la souris"

    Private ReadOnly Property CorrectionCoupEnCours As Boolean
        Get
            Return _coupEnCorrection IsNot Nothing
        End Get
    End Property

    Private Function CouleurPlateauCorrection() As PlayerColor
        ' Colour 1 is played as White, any other value as Black.
        Return If(_coupEnCorrection.Analyse.Couleur = 1, PlayerColor.White, PlayerColor.Black)
    End Function

    ''' <summary>
    ''' Crée les deux boutons (masqués) de la correction à la souris.
    ''' </summary>
    Private Sub CreerBoutonsCorrectionCoup()
        Dim gauche As Integer = txtXGID.Left
        Dim bas As Integer = txtXGID.Bottom + 12
        ' The second button sits 111 pixels to the right, which is its 105-pixel width plus a
        ' 6-pixel gap.
        Dim boutons = {(Traduction.Tr("correctionCoup.btnRecommencer", "Recommencer"), "recommencer", gauche, bas), (Traduction.Tr("correctionCoup.btnAnnuler", "Annuler"), "annuler", gauche + 111, bas)}
        For Each b In boutons
            ' Tag identifies the action in BoutonCorrectionCoup_Click.
            Dim bouton As New Button With {.Text = b.Item1, .Tag = b.Item2, .Visible = False, .UseVisualStyleBackColor = True}
            bouton.SetBounds(b.Item3, b.Item4, 105, 28)
            AddHandler bouton.Click, AddressOf BoutonCorrectionCoup_Click
            txtXGID.Parent.Controls.Add(bouton)
            _boutonsCorrectionCoup.Add(bouton)
        Next
    End Sub

    Private Sub AfficherBoutonsCorrectionCoup(visible As Boolean)
        For Each bouton In _boutonsCorrectionCoup
            bouton.Visible = visible
            If visible Then bouton.BringToFront()
        Next
    End Sub

    Private Sub BoutonCorrectionCoup_Click(sender As Object, e As EventArgs)
        ' Clicks are ignored when no correction is running.
        If Not CorrectionCoupEnCours Then Return
        Dim bouton = TryCast(sender, Button)
        If bouton Is Nothing Then Return
        Select Case CStr(bouton.Tag)
            Case "recommencer"
                RecommencerCoupCorrection()
                RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionCoupRecommenceJouezDames", "Correction : coup recommencé — jouez les dames, puis cliquez sur les dés du plateau pour valider."))
            Case "annuler"
                ' Un re-jeu en cours est interrompu ; sinon la correction est
                ' abandonnée et la partie reste inchangée.
                If RetraitementEnCours Then
                    InterrompreRetraitement()
                Else
                    Dim nomJoueur = NomJoueurCouleur(_coupEnCorrection.Joueur)
                    TerminerCorrectionCoupSouris()
                    RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionCoupAnnuleePartieInchangee", "Correction du coup de {0} annulée — partie inchangée.", nomJoueur))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Commence la correction d'un coup à la souris. La pendule est suspendue
    ''' pendant la correction et l'affichage du plateau est mémorisé pour être
    ''' restauré ensuite. <paramref name="mancheTerminee"/> signale qu'une manche
    ''' vient de se terminer.
    ''' </summary>
    Private Sub CommencerCorrectionCoupSouris(coup As CoupMemorise, Optional mancheTerminee As Boolean = False)
        ' Remember whether the clock was running, so the clock is restarted only in that case.
        _penduleAvantCorrection = tmrClock.Enabled
        tmrClock.Stop()
        _correctionMancheTerminee = mancheTerminee
        ' Eight values, so the last one is reached through Rest in TerminerCorrectionCoupSouris.
        _affichageAvantCorrection = (boardPanel.Dice1Value, boardPanel.Dice2Value, boardPanel.DiceOwner, boardPanel.ActivePlayer, boardPanel.CurrentTurn, boardPanel.OpeningRoll, boardPanel.HighlightPoint, boardPanel.CanDouble)
        _coupEnCorrection = coup
        ' Edits happen on a copy, so _boardManager stays unchanged until the correction is
        ' validated.
        _plateauCorrection = RegleCoups.Copie(_boardManager)
        Dim analyse = coup.Analyse
        _de1Correction = Math.Max(analyse.De1, analyse.De2)
        _de2Correction = Math.Min(analyse.De1, analyse.De2)
        ' Dice are sorted, so these two tests cover the whole range. An invalid roll becomes 0/0,
        ' which DesDuJetCorrection treats as no dice.
        If _de2Correction < 1 OrElse _de1Correction > 6 Then
            _de1Correction = 0 : _de2Correction = 0
        End If
        _attenteDeuxiemeDeCorrection = False

        ' Le plateau passe au joueur du coup corrigé.
        Dim couleur As PlayerColor = CouleurPlateauCorrection()
        boardPanel.CanDouble = False
        boardPanel.OpeningRoll = False
        boardPanel.ActivePlayer = couleur
        boardPanel.DiceOwner = couleur
        boardPanel.CurrentTurn = couleur
        ' Needs _plateauCorrection and the dice set above, since it rebuilds the board and the
        ' remaining dice from them.
        RecommencerCoupCorrection()
        AfficherBoutonsCorrectionCoup(True)
        RefreshStatus(Traduction.Tr("correctionCoup.etat.CorrectionCoupChangezBesoinHaut", "Correction du coup de {0} : changez les dés au besoin (dés du haut), jouez les dames, puis cliquez sur les dés du plateau pour valider.", NomJoueurCouleur(coup.Joueur)))
    End Sub

    Private Sub TerminerCorrectionCoupSouris()
        _coupEnCorrection = Nothing
        _correctionMancheTerminee = False
        _plateauCorrection = Nothing
        _jeuEnCorrection.Clear()
        _desRestantsCorrection.Clear()
        _sourceCorrection = 0
        AfficherBoutonsCorrectionCoup(False)
        boardPanel.BandeauCorrectionCoup = Nothing
        boardPanel.BoardManager = _boardManager
        Dim a = _affichageAvantCorrection
        boardPanel.Dice1Value = a.Item1
        boardPanel.Dice2Value = a.Item2
        boardPanel.DiceOwner = a.Item3
        boardPanel.ActivePlayer = a.Item4
        boardPanel.CurrentTurn = a.Item5
        boardPanel.OpeningRoll = a.Item6
        boardPanel.HighlightPoint = a.Item7
        ' The eighth element of the tuple, CanDouble.
        boardPanel.CanDouble = a.Rest.Item1
        RefreshBoardUI()
        ' Reprise de l'horloge suspendue par CommencerCorrectionCoupSouris.
        If _penduleAvantCorrection Then tmrClock.Start()
        ' Reset so that a later end without a start does not restart the clock.
        _penduleAvantCorrection = False
    End Sub

    ''' <summary>
    ''' Renvoie les dés à jouer pour la correction : les deux dés du coup, ou
    ''' quatre dés en cas de doublet ; aucun si les dés sont inconnus ou si le
    ''' deuxième dé est attendu.
    ''' </summary>
    Private Function DesDuJetCorrection() As List(Of Integer)
        Dim des As New List(Of Integer)
        If _attenteDeuxiemeDeCorrection OrElse _de1Correction = 0 OrElse _de2Correction = 0 Then Return des
        des.Add(_de1Correction)
        des.Add(_de2Correction)
        ' A double is played four times, for example 4-4 gives 4, 4, 4, 4.
        If _de1Correction = _de2Correction Then
            des.Add(_de1Correction)
            des.Add(_de1Correction)
        End If
        Return des
    End Function

    Private Sub RecommencerCoupCorrection()
        Dim etat = _coupEnCorrection.Analyse.EtatAvant
        For p = 1 To 24
            ' SetPointCount takes the dark count before the light count.
            _plateauCorrection.SetPointCount(p, etat.Fonce(p), etat.Clair(p))
        Next
        ' Light checkers map to White and dark checkers to Black.
        _plateauCorrection.SetBarCount(PlayerColor.White, etat.BarreClair)
        _plateauCorrection.SetBarCount(PlayerColor.Black, etat.BarreFoncee)
        _plateauCorrection.SetOffCount(PlayerColor.White, etat.SortiesClair)
        _plateauCorrection.SetOffCount(PlayerColor.Black, etat.SortiesFoncee)
        _jeuEnCorrection.Clear()
        _sourceCorrection = 0
        _desRestantsCorrection.Clear()
        _desRestantsCorrection.AddRange(DesDuJetCorrection())
        AfficherPlateauCorrection()
    End Sub

    Private Sub AfficherPlateauCorrection()
        If _plateauCorrection Is Nothing Then Return
        boardPanel.BoardManager = _plateauCorrection
        boardPanel.Dice1Value = _de1Correction
        ' While the second die is awaited, only the first die is shown.
        boardPanel.Dice2Value = If(_attenteDeuxiemeDeCorrection, 0, _de2Correction)
        boardPanel.HighlightPoint = _sourceCorrection
        boardPanel.OffWhite = _plateauCorrection.GetOffCount(PlayerColor.White)
        boardPanel.OffBlack = _plateauCorrection.GetOffCount(PlayerColor.Black)
        Dim coup = _coupEnCorrection
        boardPanel.BandeauCorrectionCoup = Traduction.Tr("correctionCoup.bandeau1", "CORRECTION DU COUP DE {0} (inscrit « {1} »)", NomJoueurCouleur(coup.Joueur).ToUpperInvariant(), coup.Texte) & vbCrLf &
            Traduction.Tr("correctionCoup.bandeau2", "Dés du haut : changer les dés · jouez les dames · clic sur les dés du plateau : valider · Annuler : à gauche du plateau") &
            If(_correctionMancheTerminee, vbCrLf & Traduction.Tr("correctionCoup.bandeauFin", "Manche terminée : sa fin sera annulée ; elle reprend si le coup corrigé ne la termine plus."), "")
        boardPanel.Invalidate()
    End Sub

    Private Function NomPointCorrection(p As Integer) As String
        ' 25 stands for the bar and 0 for off. Other points are numbered from the corrected
        ' player's side.
        If p = 25 Then Return Traduction.Tr("correctionCoup.barre", "barre")
        If p = 0 Then Return "off"
        Return NumeroPourAffichageJoueur(p, _coupEnCorrection.Analyse.Couleur).ToString()
    End Function

#End Region

End Class
