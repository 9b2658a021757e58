' Turns the move list into per-player match statistics and shows them in a read-only grid at the
' bottom of the XGID field's parent. The same partial class also installs the disk trace listener,
' keeps a small in-memory cache of warped board images, maps camera zone numbers to game zone
' numbers, and wires the form, board, clocks and dice at load. For the statistics,
' ToursDepuisNotation parses the lvMoves rows into TourStatistique records. CalculerStatistiques
' aggregates them per player, and AjouterSectionStatistiques or BlocStatistique render the result.
' The grid in _grilleStatistiques is created once and rebuilt on each display, and the warp list
' _warpsEnMemoire is read and changed only under _verrouWarps. Zone mirroring depends on
' _orientationNormaleConfirmee.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' Statistics grid, created on the first call to AfficherTableauStatistiques and reused
    ''' afterwards; MasquerTableauStatistiques only empties and hides it.
    ''' </summary>
    Private _grilleStatistiques As DataGridView
    ''' <summary>
    ''' True when the match is played without a clock (set by InitialiserPendule when minutes is 0
    ''' or less); clock texts then show "—" and delays are blank.
    ''' </summary>
    Private _sansPendule As Boolean
    ''' <summary>
    ''' Disk trace listener, or Nothing when traces are off or the folder could not be created; it
    ''' guards against a second install.
    ''' </summary>
    Private _traceFichier As TraceVersFichier

    ''' <summary>
    ''' Reads every lvMoves row as column 0 turn number, column 1 game number, column 2 White's
    ''' cell, column 3 Black's cell, and yields one record per cell that starts with a roll. Rows
    ''' with fewer than four sub-items or non-numeric number/game are skipped, and an absent list
    ''' gives an empty result.
    ''' </summary>
    Private Function ToursDepuisNotation() As List(Of TourStatistique)
        Dim tours As New List(Of TourStatistique)
        If lvMoves Is Nothing Then Return tours
        For Each item As ListViewItem In lvMoves.Items
            If item.SubItems.Count < 4 Then Continue For
            Dim numero, manche As Integer
            ' Both the turn number and the game number must parse, otherwise the whole row is
            ' ignored.
            If Not Integer.TryParse(item.Text.Trim, numero) OrElse Not Integer.TryParse(item.SubItems(1).Text.Trim, manche) Then Continue For
            For colonne = 2 To 3
                ' A null cell text is treated as empty, so it fails the length test below instead
                ' of throwing.
                Dim cellule = If(item.SubItems(colonne).Text, "").Trim
                Dim manetteGauche, manetteDroite As Integer
                ' A cell counts only if its first two characters are dice from 1 to 6 and the
                ' third is a colon; "53: 8/3 6/3" gives De1 5 and De2 3, while "", "7 2:" or "05:"
                ' are dropped.
                If cellule.Length >= 3 AndAlso cellule(2) = ":"c AndAlso
                    Integer.TryParse(cellule.Substring(0, 1), manetteGauche) AndAlso Integer.TryParse(cellule.Substring(1, 1), manetteDroite) AndAlso
                    manetteGauche >= 1 AndAlso manetteGauche <= 6 AndAlso manetteDroite >= 1 AndAlso manetteDroite <= 6 Then
                    ' "Cannot Move" is found anywhere in the cell regardless of case; the
                    ' random-roll and illegal-move flags come from two sets queried with the same
                    ' CleJetAuHasard key built from game, turn, colour and both dice.
                    tours.Add(New TourStatistique With {
                        .Manche = manche,
                        .Numero = numero,
                        .Blanc = (colonne = 2),
                        .De1 = manetteGauche,
                        .De2 = manetteDroite,
                        .CannotMove = cellule.IndexOf("Cannot Move", StringComparison.OrdinalIgnoreCase) >= 0,
                        .JetAuHasard = _toursJetAuHasard.Contains(CleJetAuHasard(manche, numero, colonne = 2, manetteGauche, manetteDroite)),
                        .CoupIllegal = _toursCoupIllegal.Contains(CleJetAuHasard(manche, numero, colonne = 2, manetteGauche, manetteDroite))
                    })
                End If
            Next
        Next
        Return tours
    End Function

    ' Compare la liste construite depuis la notation avec celle collectee par _toursStatistiques.
    Private Sub TracerEcartStatistiques(ByVal depuisNotation As List(Of TourStatistique))
        Try
            ' Key per turn is game|turn|colour|high die then low die, so 3-5 and 5-3 on the same
            ' turn give the same key, e.g. "2|7|N|53".
            Dim cleComplete = Function(t As TourStatistique) $"{t.Manche}|{t.Numero}|{If(t.Blanc, "B", "N")}|{Math.Max(t.De1, t.De2)}{Math.Min(t.De1, t.De2)}"
            Dim setNotation = New HashSet(Of String)(From t In depuisNotation Select cleComplete(t))
            Dim setSuivi = New HashSet(Of String)(From t In _toursStatistiques.Values Select cleComplete(t))
            Dim tropSuivi = (From k In setSuivi Where Not setNotation.Contains(k) Order By k Select k).ToList
            Dim tropNotation = (From k In setNotation Where Not setSuivi.Contains(k) Order By k Select k).ToList
            If tropSuivi.Count = 0 AndAlso tropNotation.Count = 0 Then Exit Sub
        Catch ex As Exception
            ' Trace entierement protegee par principe zero-risque.
        End Try
    End Sub

    ''' <summary>
    ''' Statistics of each player (index 0 White, 1 Black) for one game, or for the whole match when
    ''' manche is 0, from the turns of the move list. A double counts its pips four times. The first
    ''' turn of a game is its player's start; on the same row White's cell comes first.
    ''' </summary>
    Private Function CalculerStatistiques(ByVal manche As Integer) As StatistiquesJoueurs
        ' Each StatistiquesJoueurs array uses index 0 for White and 1 for Black.
        Dim s As New StatistiquesJoueurs
        Dim tours = ToursDepuisNotation()
        ' The comparison runs on the full list, before the filter by game.
        TracerEcartStatistiques(tours)
        ' Game 0 keeps every turn; any other value keeps that game's turns only.
        tours = tours.Where(Function(t) manche = 0 OrElse t.Manche = manche).ToList
        For Each groupe In tours.GroupBy(Function(t) t.Manche)
            ' Turns of a game are ordered by number, then White before Black on the same row. If
            ' row 1 has only a Black cell, Black gets the start.
            Dim premier = groupe.OrderBy(Function(t) t.Numero).ThenBy(Function(t) If(t.Blanc, 0, 1)).First
            s.Demarrages(If(premier.Blanc, 0, 1)) += 1
        Next
        For Each t In tours
            Dim j = If(t.Blanc, 0, 1)
            ' A roll drawn by the program (resignation, time out, blocked player) is no turn played.
            If Not t.JetAuHasard Then
                s.Tours(j) += 1
                If t.De1 = t.De2 Then s.Doubles(j) += 1
                ' A double counts four times its face: 4-4 adds 16, while 5-3 adds 8.
                s.Pips(j) += If(t.De1 = t.De2, 4 * t.De1, t.De1 + t.De2)
            End If
            If t.CannotMove Then s.CannotMove(j) += 1
            If t.CoupIllegal Then s.CoupsIllegaux(j) += 1
            ' The photo reading noted for the turn is compared with the roll of the list; a roll
            ' drawn at random has no reading to compare.
            Dim lus As Integer() = Nothing
            ' Readings are keyed game|turn|B or N, e.g. "2|7|N", without the dice; a turn without
            ' a stored reading adds nothing to the two reading rows.
            If Not t.JetAuHasard AndAlso _lecturesDesTours.TryGetValue($"{t.Manche}|{t.Numero}|{If(t.Blanc, "B", "N")}", lus) Then
                ' The two counts from EcartLectureDes are added to the reading rows of the player
                ' who rolled.
                Dim ecart = EcartLectureDes(lus, t.De1, t.De2)
                s.DesMalLus(j) += ecart.Absentes
                s.DesNonLus(j) += ecart.Erreurs
            End If
        Next
        Return s
    End Function

    ' Construit le texte d'un bloc statistique (titre + ligne Score + lignes de tours).
    Private Function BlocStatistique(ByVal titre As String, ByVal s As StatistiquesJoueurs) As String
        ' Player names are read once and reused on every line.
        Dim nomBlanc = NomJoueurAffiche(PlayerColor.White)
        Dim nomNoir = NomJoueurAffiche(PlayerColor.Black)
        ' Each line is the label padded to 18 characters, then "white value  White name/black
        ' value" padded to 24, then the Black name. For label "Doubles" with {3, 5} and names A
        ' and B, the line is "Doubles" plus 11 spaces, then "3  A/5" plus 18 spaces, then "B".
        Dim format As Func(Of String, Integer(), String) = Function(libelle, ls) $"{libelle}".PadRight(18) & $"{ls(0)}  {nomBlanc}/{ls(1)}".PadRight(24) & $"{nomNoir}"
        Dim lignes As New List(Of String) From {$"── {titre} ──"}
        ' The Score line takes the match score, not a value from s, so it is the same whatever
        ' game s covers.
        lignes.Add(format(Traduction.Tr("statistiques.score", "Score"), {_match.Score1, _match.Score2}))
        lignes.Add(format(Traduction.Tr("statistiques.coups", "Coups joués"), s.Tours))
        lignes.AddRange({
            format(Traduction.Tr("statistiques.doubles", "Doubles"), s.Doubles),
            format(Traduction.Tr("statistiques.demarrages", "Démarrages"), s.Demarrages),
            format(Traduction.Tr("statistiques.pips", "Pips tirés"), s.Pips),
            format("Cannot Move", s.CannotMove)
        })
        lignes.Add(format(Traduction.Tr("statistiques.coupsIllegaux", "Coups illégaux"), s.CoupsIllegaux))
        lignes.Add(format(Traduction.Tr("statistiques.desMalLus", "Dés mal lus"), s.DesMalLus))
        lignes.Add(format(Traduction.Tr("statistiques.desNonLus", "Dés non lus"), s.DesNonLus))
        ' Extra lines from LignesActionsStatistiques follow the fixed ones in the order they are
        ' returned.
        For Each ligne In LignesActionsStatistiques()
            lignes.Add(format(ligne.Item1, ligne.Item2))
        Next
        ' Every line is also written to the trace listeners before the block is returned with CRLF
        ' separators.
        For Each ligne In lignes
            Trace.TraceInformation($"Statistiques : {ligne}")
        Next
        Return String.Join(vbCrLf, lignes)
    End Function

    ''' <summary>
    ''' Shows the grid only when the match has ended, its statistics belong to the current match
    ''' date and at least one turn was tracked; the returned text is empty in every case.
    ''' </summary>
    Private Function TexteBilanStatistique(ByVal matchTermine As Boolean) As String
        If _match Is Nothing Then Return ""
        If _dateMatchStatistiques <> _matchDate OrElse _toursStatistiques.Count = 0 Then Return ""
        If matchTermine Then AfficherTableauStatistiques()
        Return ""
    End Function

    ' Cache le tableau de statistiques.
    Private Sub MasquerTableauStatistiques()
        ' The grid object and its columns are kept, so a later display only refills the rows.
        If _grilleStatistiques IsNot Nothing Then
            _grilleStatistiques.Rows.Clear()
            _grilleStatistiques.Visible = False
        End If
    End Sub

    ' Construit (a la premiere utilisation) le tableau de statistiques sous le champ XGID, dans le parent du champ XGID.
    Private Sub AfficherTableauStatistiques()
        If _match Is Nothing Then Exit Sub
        ' Statistics tied to another match date are never shown; the grid is hidden instead.
        If _dateMatchStatistiques <> _matchDate Then MasquerTableauStatistiques() : Return
        Try
            ' The grid is placed relative to txtXGID: its parent receives the grid and its Left
            ' becomes the margin.
            Dim chkEtiquettes = txtXGID
            If chkEtiquettes Is Nothing OrElse chkEtiquettes.Parent Is Nothing Then Exit Sub
            Dim parent As Control = chkEtiquettes.Parent
            ' Column setup runs only when the grid is first created; headers, rows and bounds are
            ' redone on every call.
            If _grilleStatistiques Is Nothing Then
                _grilleStatistiques = New DataGridView() With {
                    .ReadOnly = True,
                    .AllowUserToAddRows = False,
                    .AllowUserToDeleteRows = False,
                    .AllowUserToResizeRows = False,
                    .AllowUserToResizeColumns = False,
                    .AllowUserToOrderColumns = False,
                    .RowHeadersVisible = False,
                    .MultiSelect = False,
                    .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                    .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                    .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing,
                    .ScrollBars = ScrollBars.None,
                    .BorderStyle = BorderStyle.FixedSingle,
                    .BackgroundColor = Color.White,
                    .Font = New Font("Segoe UI", 9.0F),
                    .TabStop = False,
                    .Visible = False
                }
                _grilleStatistiques.ColumnHeadersHeight = 24
                _grilleStatistiques.RowTemplate.Height = 20
                _grilleStatistiques.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
                _grilleStatistiques.ColumnHeadersDefaultCellStyle.Alignment = TailleIconeFemtoSousMenu
                _grilleStatistiques.EnableHeadersVisualStyles = False
                ' Selection colours equal the normal colours, so a selected row looks unselected.
                _grilleStatistiques.DefaultCellStyle.SelectionBackColor = _grilleStatistiques.DefaultCellStyle.BackColor
                _grilleStatistiques.DefaultCellStyle.SelectionForeColor = _grilleStatistiques.DefaultCellStyle.ForeColor
                _grilleStatistiques.Columns.Add("libelle", "")
                _grilleStatistiques.Columns.Add("blanc", Traduction.Tr("frmMatch.lvMoves.colonne2", "Blanc"))
                _grilleStatistiques.Columns.Add("noir", Traduction.Tr("frmMatch.lvMoves.colonne3", "Noir"))
                ' The label column gets 150 fill weight against the default for the two value
                ' columns, making it wider.
                _grilleStatistiques.Columns(0).FillWeight = 150
                For colonne As Integer = 1 To 2
                    _grilleStatistiques.Columns(colonne).DefaultCellStyle.Alignment = TailleIconeFemtoSousMenu
                Next
                For Each col As DataGridViewColumn In _grilleStatistiques.Columns
                    col.SortMode = DataGridViewColumnSortMode.NotSortable
                Next
            End If
            ' If txtXGID moved to another container, the grid is taken out of its old parent
            ' before joining the new one, so it is never owned by two parents.
            If _grilleStatistiques.Parent IsNot parent Then
                If _grilleStatistiques.Parent IsNot Nothing Then _grilleStatistiques.Parent.Controls.Remove(_grilleStatistiques)
                parent.Controls.Add(_grilleStatistiques)
            End If
            ' Headers are refreshed every time, since player names can change between displays.
            _grilleStatistiques.Columns(1).HeaderText = NomJoueurAffiche(PlayerColor.White)
            _grilleStatistiques.Columns(2).HeaderText = NomJoueurAffiche(PlayerColor.Black)
            _grilleStatistiques.Rows.Clear()
            ' From game 2 on, the title carries the current game number; the section always covers
            ' the whole match (game 0).
            Dim titreBilan = If(_match.CurrentGame > 1,
                Traduction.Tr("statistiques.bilanManches", "Bilan du match ({0} manches)", _match.CurrentGame),
                Traduction.Tr("statistiques.bilan", "Bilan du match"))
            AjouterSectionStatistiques(titreBilan, CalculerStatistiques(0))
            _grilleStatistiques.ClearSelection()
            Dim marge = chkEtiquettes.Left
            Dim largeur = If(parent Is Me, 200, Math.Max(200, parent.ClientSize.Width - 2 * marge))
            ' Height fits every row without scrolling: with the ten fixed rows and no action rows,
            ' 24 + 10 × 20 + 3 gives 227 pixels.
            Dim hauteur = _grilleStatistiques.ColumnHeadersHeight + _grilleStatistiques.Rows.Count * _grilleStatistiques.RowTemplate.Height + 3
            ' The grid sits at the parent's bottom with a gap of the margin but at least 4 pixels.
            ' Its width is the parent's width minus both margins, at least 200, or exactly 200
            ' when the parent is the form itself.
            _grilleStatistiques.Bounds = New Rectangle(marge, parent.ClientSize.Height - hauteur - Math.Max(4, marge), largeur, hauteur)
            ' Bottom-left anchoring keeps the grid at the bottom edge when the parent is resized.
            _grilleStatistiques.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
            _grilleStatistiques.Visible = True
            ' A visible game alert label is kept above the grid.
            If _lblAlerteJeu IsNot Nothing AndAlso _lblAlerteJeu.Visible Then _lblAlerteJeu.BringToFront()
        Catch ex As Exception
            ' Whatever - affichage du tableau de statistiques
        End Try
    End Sub

    ' Ajoute une section (titre, score et lignes de statistiques) au tableau de statistiques.
    Private Sub AjouterSectionStatistiques(ByVal titre As String, ByVal s As StatistiquesJoueurs)
        ' The title row gets a bold font and a steel-blue background, also when selected, to mark
        ' the section start.
        Dim indexTitre = _grilleStatistiques.Rows.Add(titre, "", "")
        Dim styleTitre = _grilleStatistiques.Rows(indexTitre).DefaultCellStyle
        styleTitre.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        styleTitre.BackColor = Color.LightSteelBlue
        styleTitre.SelectionBackColor = Color.LightSteelBlue
        styleTitre.SelectionForeColor = Color.Black
        ' The score row is bold and shows the match score, not a value from s.
        Dim indexScore = _grilleStatistiques.Rows.Add(Traduction.Tr("statistiques.score", "Score"), _match.Score1, _match.Score2)
        _grilleStatistiques.Rows(indexScore).DefaultCellStyle.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        _grilleStatistiques.Rows.Add(Traduction.Tr("statistiques.coups", "Coups joués"), s.Tours(0), s.Tours(1))
        _grilleStatistiques.Rows.Add(Traduction.Tr("statistiques.doubles", "Doubles"), s.Doubles(0), s.Doubles(1))
        _grilleStatistiques.Rows.Add(Traduction.Tr("statistiques.demarrages", "Démarrages"), s.Demarrages(0), s.Demarrages(1))
        _grilleStatistiques.Rows.Add(Traduction.Tr("statistiques.pips", "Pips tirés"), s.Pips(0), s.Pips(1))
        _grilleStatistiques.Rows.Add("Cannot Move", s.CannotMove(0), s.CannotMove(1))
        _grilleStatistiques.Rows.Add(Traduction.Tr("statistiques.coupsIllegaux", "Coups illégaux"), s.CoupsIllegaux(0), s.CoupsIllegaux(1))
        _grilleStatistiques.Rows.Add(Traduction.Tr("statistiques.desMalLus", "Dés mal lus"), s.DesMalLus(0), s.DesMalLus(1))
        _grilleStatistiques.Rows.Add(Traduction.Tr("statistiques.desNonLus", "Dés non lus"), s.DesNonLus(0), s.DesNonLus(1))
        ' Action rows come after the fixed rows in the order LignesActionsStatistiques returns
        ' them.
        For Each ligne In LignesActionsStatistiques()
            _grilleStatistiques.Rows.Add(ligne.Item1, ligne.Item2(0), ligne.Item2(1))
        Next
    End Sub

    ' Installe le listener des traces sur disque (un fichier par jour, dossier Femto\Traces des
    ' données locales), quand TraceDisque l'active.
    Private Sub InstallerTraceFichier()
        ' A second call does nothing once a listener is installed, and nothing is installed while
        ' TraceDisque.TracesActives is false.
        If Not TraceDisque.TracesActives OrElse _traceFichier IsNot Nothing Then Exit Sub
        Try
            ' The folder is LocalApplicationData\Femto\Traces.
            _traceFichier = New TraceVersFichier(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Femto", "Traces"))
            Trace.Listeners.Add(_traceFichier)
        Catch
            ' Sans dossier de traces, Femto démarre sans elles.
            _traceFichier = Nothing
        End Try
    End Sub

    ' Retire le listener (cote principal, a la fermeture explicite du formulaire).
    Private Sub RetirerTraceFichier()
        If _traceFichier Is Nothing Then Exit Sub
        Try
            ' The listener leaves the collection before Close, so no trace reaches a closed
            ' listener; the field is cleared even if either step throws.
            Trace.Listeners.Remove(_traceFichier)
            _traceFichier.Close()
        Catch
        End Try
        _traceFichier = Nothing
    End Sub


    ''' <summary>
    ''' Stores a warped capture under its file name as a 3-channel BGR Mat in a cache of at most
    ''' four entries, and passes it to ArchiverWarp.
    ''' </summary>
    Private Sub EnregistrerWarp(ByVal warpBitmap As Bitmap, ByVal warpFileName As String)
        Dim matSource = BitmapConverter.ToMat(warpBitmap)
        Dim matCapture As Mat
        ' Normalise la capture en BGR sur 3 canaux.
        If matSource.Channels() = 4 Then
            matCapture = New Mat()
            Cv2.CvtColor(matSource, matCapture, ColorConversionCodes.BGRA2BGR)
            matSource.Dispose()
        ElseIf matSource.Channels() = 1 Then
            matCapture = New Mat()
            Cv2.CvtColor(matSource, matCapture, ColorConversionCodes.GRAY2BGR)
            matSource.Dispose()
        Else
            matCapture = matSource
        End If
        SyncLock _verrouWarps
            ' An entry already held under the same name, ignoring case, is disposed and removed,
            ' so each name appears once and the new image replaces it.
            _warpsEnMemoire.RemoveAll(Function(entree)
                                          If Not String.Equals(entree.Key, warpFileName, StringComparison.OrdinalIgnoreCase) Then Return False
                                          entree.Value.Dispose()
                                          Return True
                                      End Function)
            ' New entries go to the end, so index 0 is always the oldest.
            _warpsEnMemoire.Add(New KeyValuePair(Of String, Mat)(warpFileName, matCapture))
            ArchiverWarp(matCapture, warpFileName)
            ' Above four entries, the oldest are disposed and removed first.
            While _warpsEnMemoire.Count > 4
                _warpsEnMemoire(0).Value.Dispose()
                _warpsEnMemoire.RemoveAt(0)
            End While
        End SyncLock
    End Sub

    ' Lit un warp : memoire d'abord, fichier seulement en repli.
    Private Function LireWarp(ByVal warpFileName As String) As Mat
        ' A cached image is returned as a clone, so the caller owns its copy and a later eviction
        ' cannot dispose it under the caller.
        SyncLock _verrouWarps
            For Each entree In _warpsEnMemoire
                If String.Equals(entree.Key, warpFileName, StringComparison.OrdinalIgnoreCase) Then Return entree.Value.Clone()
            Next
        End SyncLock
        ' Disk fallback reads outside the lock; OpenCV gives an empty Mat when the file cannot be
        ' read.
        Return Cv2.ImRead(warpFileName, ImreadModes.Color)
    End Function

    Private Function WarpDisponible(ByVal warpFileName As String) As Boolean
        ' An empty or null name is never available.
        If String.IsNullOrEmpty(warpFileName) Then Return False
        SyncLock _verrouWarps
            ' The cache is checked before the disk, so an image that was kept in memory counts as
            ' available.
            If _warpsEnMemoire.Any(Function(entree) String.Equals(entree.Key, warpFileName, StringComparison.OrdinalIgnoreCase)) Then Return True
        End SyncLock
        Return IO.File.Exists(warpFileName)
    End Function

    ' Numero de zone dans le repere "jeu" : une fois l'orientation normale confirmee, la zone N
    ' vue par la camera correspond a la zone 25 - N du jeu ; sinon les zones sont deja au repere jeu.
    Private Function ZoneJeuCamera(ByVal zone As Integer) As Integer
        ' Only zones 1 to 24 are mirrored; other numbers such as 0 or 25 pass through unchanged.
        ' With orientation confirmed, zone 3 becomes 22 and zone 24 becomes 1.
        If Not _orientationNormaleConfirmee OrElse zone < 1 OrElse zone > 24 Then Return zone
        Return 25 - zone
    End Function

    ' Conversion camera -> jeu d'une liste de zones.
    Private Function ZonesDansRepereJeu(ByVal zones As List(Of CheckerDetector.ZoneDetectionResult)) As List(Of CheckerDetector.ZoneDetectionResult)
        If zones Is Nothing Then Return Nothing
        ' Without confirmed orientation the same list is returned; otherwise a new list of new
        ' results is built, leaving the input list untouched.
        If Not _orientationNormaleConfirmee Then Return zones
        Return zones.Select(Function(z) New CheckerDetector.ZoneDetectionResult() With {
            .NumeroZone = ZoneJeuCamera(z.NumeroZone),
            .Slots = z.Slots,
            .Anomalie = z.Anomalie,
            .JoueurAttendu = z.JoueurAttendu
        }).ToList()
    End Function

    ' Conversion camera -> jeu d'un ensemble de slots "zone:slot".
    Private Function SlotsDansRepereJeu(ByVal slots As HashSet(Of String)) As HashSet(Of String)
        If slots Is Nothing Then Return Nothing
        ' Without confirmed orientation the same set is returned unchanged.
        If Not _orientationNormaleConfirmee Then Return slots
        Dim resultat = New HashSet(Of String)()
        For Each cle In slots
            Dim partiesCle = cle.Split(":"c)
            Dim zone, indexSlot As Integer
            ' A key "3:1" is rebuilt through CleSlot with zone 22 and slot 1 when orientation is
            ' confirmed; keys that do not split into two integers are copied as they are.
            If partiesCle.Length = 2 AndAlso Integer.TryParse(partiesCle(0), zone) AndAlso Integer.TryParse(partiesCle(1), indexSlot) Then
                resultat.Add(CheckerDetector.CleSlot(ZoneJeuCamera(zone), indexSlot))
            Else
                resultat.Add(cle)
            End If
        Next
        Return resultat
    End Function
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' A second running Femto shows a message and closes. Close is queued with BeginInvoke so
        ' it runs after Load returns, and the flag tells other code this instance is the
        ' duplicate.
        If Not PrendreInstanceUnique() Then
            MessageBox.Show(Traduction.Tr("frmMatch.msg.FemtoDejaOuvert", "Femto est déjà ouvert. Fermez l'autre Femto avant d'en lancer un second."), "Femto", MessageBoxButtons.OK, MessageBoxIcon.Information)
            _secondFemto = True
            BeginInvoke(Sub() Close())
            Exit Sub
        End If
        ' The trace listener is installed first, so traces from the rest of the startup reach the
        ' file.
        InstallerTraceFichier()
        AjouterMenuLicence()
        AjouterMenuCorrectionPosition()
        AjouterCorrectionCoup()
        AjouterMenuConfiguration()
        InstallerMenuEnvoiMatchs()
        Langue.TraduireFenetre(Me)
        AfficherCouleursEnteteNotation()
        InitializeBoard()
        InitializeDiceControls()
        InitialiserDiffere()
        ActiverDoubleTamponNotation()
        AjusterColonnesNotation()
        AjouterIconeFemto()
        PreparerBarreDuHaut()
        ' When the startup update offer returns true, the process ends at once and nothing below
        ' runs.
        If MiseAJour.ProposerMiseAJourAuDemarrage(Me) Then Environment.Exit(0)

        ProposerEtalonnageAuDemarrage()
        ' A new match is started only after the board, dice and calibration offer are set up.
        StartNewMatch(Nothing)
        ' Titre de la fenetre.
        Text = Me.Text & "Version : " & My.Application.Info.Version.ToString
        Try
            Me.Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch ex As Exception

        End Try
        ' No turn is set yet, so the board has no active player until the match flow assigns one.
        boardPanel.CurrentTurn = Nothing  ' no turn yet
        boardPanel.Invalidate()
        AddHandler boardPanel.UndoRequested, AddressOf BoardPanel_UndoRequested
        AddHandler boardPanel.BearOffRequested, AddressOf BoardPanel_BearOffRequested
        AddHandler boardPanel.CheckerDragged, AddressOf BoardPanel_CheckerDragged
        ' Initialise les handlers de clic sur les pendules de chaque joueur.
        InitializeClockClickHandlers()
        AddHandler pnlClockWhite.Paint, AddressOf PnlClock_Paint
        AddHandler pnlClockBlack.Paint, AddressOf PnlClock_Paint

        ActiverJugeDecor()
        NettoyerDossierWarpAuDemarrage()
        AjouterMenuBancEssai()
        DeplacerMenusEtalonnageVersOutils()
        AjouterMenuControleDepart()
    End Sub

    ' Initialise les handlers de clic sur les pendules des deux joueurs (with Tag).
    Private Sub InitializeClockClickHandlers()
        ' Each clock panel and all its children carry the player colour in Tag and the same click
        ' handler, so a click on any label inside a clock is counted for that player.
        AttachClockClickHandler(pnlClockWhite, PlayerColor.White)
        AttachClockClickHandler(pnlClockBlack, PlayerColor.Black)
    End Sub

    ' Attache un handler de clic (and its descendants) to a parent clock container.
    Private Sub AttachClockClickHandler(ByVal parent As Control, ByVal player As PlayerColor)
        ' Tag is set before recursing, and every nested control gets the same player.
        parent.Tag = player
        AddHandler parent.Click, AddressOf ClockControl_Click
        For Each c As Control In parent.Controls
            AttachClockClickHandler(c, player)
        Next
    End Sub


    ''' <summary>Formate un temps de pendule, vide "—" en mode sans pendule.</summary>
    Private Function TexteTempsPendule(ByVal temps As TimeSpan) As String
        ' Example: 90 seconds shows "01:30".
        If _sansPendule Then Return "—"
        Return temps.ToString("mm\:ss")
    End Function

    ' Initialise la pendule selon une durée en minutes (0 = sans pendule) et un delai.
    Private Sub InitialiserPendule(ByVal minutes As Integer, ByVal delay As Integer)
        ' Zero or negative minutes selects no-clock mode, in which the delay is forced to 0 and
        ' the delay labels stay empty.
        _sansPendule = minutes <= 0
        If _sansPendule Then delay = 0
        _tempsBlanc = TimeSpan.FromMinutes(minutes)
        _tempsNoir = TimeSpan.FromMinutes(minutes)
        _delayInitial = delay
        lblWhiteMain.Text = TexteTempsPendule(_tempsBlanc)
        lblBlackMain.Text = TexteTempsPendule(_tempsNoir)
        ' The delay shows on two digits, so 8 seconds gives "08".
        lblWhiteDelay.Text = If(_sansPendule, "", delay.ToString("00"))
        lblBlackDelay.Text = If(_sansPendule, "", delay.ToString("00"))
        tmrClock.Interval = SurfaceMinimaleVideauALaPlace
        ' The timer is stopped and the pause flag cleared before AppliquerPenduleSelonMode applies
        ' the mode.
        tmrClock.Stop()
        _penduleEnPause = False
        AfficherBoutonPause()
        AgrandirPoliceDelai(lblWhiteDelay, lblWhiteMain)
        AgrandirPoliceDelai(lblBlackDelay, lblBlackMain)
        AppliquerPenduleSelonMode()
    End Sub

    Private Sub AgrandirPoliceDelai(ByVal libelleDelai As Label, ByVal libellePrincipal As Label)
        If libelleDelai Is Nothing Then Exit Sub
    End Sub

    ' Vide le plateau graphique (zeros partout).
    Private Sub ViderPlateauGraphique()
        ' Points 1 to 24, both bars and both borne-off counts are set to zero for both colours;
        ' the emptied manager is then handed back to the panel.
        For p As Integer = 1 To 24
            _boardManager.SetPointCount(p, 0, 0)
        Next
        _boardManager.SetBarCount(PlayerColor.White, 0)
        _boardManager.SetBarCount(PlayerColor.Black, 0)
        _boardManager.SetOffCount(PlayerColor.White, 0)
        _boardManager.SetOffCount(PlayerColor.Black, 0)
        boardPanel.BoardManager = _boardManager
    End Sub
    Private Sub InitializeBoard()
        ' The MoveManager is built on this BoardManager, so both refer to the same board state.
        _boardManager = New BoardManager()
        _moveManager = New MoveManager(_boardManager)
        ' Charge le modele de calibration persiste s'il existe.
        Dim profilPath = CalibrationProfileStore.GetCurrentProfilePath()
        ' A saved calibration model is loaded only if the profile file exists, but the capture is
        ' configured from _warpCalibration in either case.
        If IO.File.Exists(profilPath) Then _warpCalibration.LoadModel(profilPath)
        ' Configure la capture depuis le modele de calibration.
        ModuleCapture.ConfigurerDepuisProfil(_warpCalibration)
        boardPanel.Calibration = _warpCalibration
        boardPanel.BoardManager = _boardManager
        boardPanel.ActivePlayer = PlayerColor.Aucun
        boardPanel.HighlightPoint = 0
        AddHandler boardPanel.PointClicked, AddressOf BoardPanel_PointClicked
        AddHandler boardPanel.DiceClicked, AddressOf BoardPanel_DiceClicked
        AddHandler boardPanel.DoublingAccepted, AddressOf BoardPanel_DoublingAccepted
        AddHandler boardPanel.DoublingRejected, AddressOf BoardPanel_DoublingRejected
        AddHandler boardPanel.DoublingOffered, AddressOf BoardPanel_DoublingOffered
        ' Autres raisons de revalidation du coup hypothétique.
        AddHandler boardPanel.RevalidationRequested, AddressOf BoardPanel_RevalidationRequested
        ' Met à jour le fond de la pendule du joueur dont c'est le tour.
        UpdateClockHighlight()
    End Sub

    ' Initialise les gestionnaires d'événements des boutons de dé
    Private Sub InitializeDiceControls()
        ' Handler de clic pour les six pictureboxes de dé
        Dim des As PictureBox() = {pbTopDie1, pbTopDie2, pbTopDie3, pbTopDie4, pbTopDie5, pbTopDie6}
        ' Each die picture gets Tag 1 to 6, matching pbTopDie1 to pbTopDie6, and the same click
        ' handler.
        For d As Integer = 0 To des.Length - 1
            AddHandler des(d).Click, AddressOf TopDie_Click
            des(d).Tag = d + 1
            des(d).BackColor = Color.WhiteSmoke
            des(d).BorderStyle = BorderStyle.FixedSingle
            des(d).SizeMode = PictureBoxSizeMode.CenterImage
        Next
    End Sub
End Class
