Imports Femto.BackgammonTypes
Imports System.IO
Imports System.Text
Imports OpenCvSharp
Imports System.Text.RegularExpressions

Partial Public Class frmMatch
    Inherits Form

    Private Const DebutLigneAvantCoup As String = "avant le coup"
    Private ReadOnly _warpsEnMemoire As List(Of KeyValuePair(Of String, Mat))
    Private ReadOnly _verrouWarps As Object
    Private _boardManager As BoardManager
    ' Private _barrePrecedente As (Int32, Int32)
    ' Private _sortiesPrecedentes As (Int32, Int32)

#Region "Reproduction banc"

#Region "Utilitaires"

    ' Identité d'un coup suivant le banc : les chiffres du jet sont triés
    ' et l'ordre des mouvements ne compte pas.
    Private Shared Function MemeCoupBanc(attendu As String, obtenu As String) As Boolean
        Dim normaliser As Func(Of String, String) =
        Function(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            Dim deuxPoints = s.IndexOf(":"c)
            If deuxPoints < 0 Then Return s.Trim()
            'extraire les chiffres du jet
            Dim numero = s.Substring(0, deuxPoints).Trim()
            ' Digits are sorted high to low, so rolls written "13" and "31" compare equal.
            Dim SignesSeulement As Char() = (From ch In numero Where Char.IsDigit(ch) Order By ch Descending).ToArray
            Dim coup = s.Substring(deuxPoints + 1).Trim()
            If coup.StartsWith("Cannot", StringComparison.OrdinalIgnoreCase) Then
                coup = "Cannot Move"
            End If
            ' Soit ":Cannot Move" soit ":Board 24/20 21/18"
            Dim Mouvements = coup.Split(
                New Char() {" "c},
                StringSplitOptions.RemoveEmptyEntries
            )

            'trier les mouvements -> car ordre indifférent !
            Dim MouvementsTries = (From m In Mouvements Order By m).ToArray

            Return New String(SignesSeulement) & ":" & String.Join(" ", MouvementsTries)
        End Function
        Return String.Equals(
            normaliser(attendu),
            normaliser(obtenu),
            StringComparison.OrdinalIgnoreCase
        )
    End Function

    ' Jet attendu parmi les jets à confirmer : le coup attendu et le coup
    ' obtenu doivent avoir le même effet sur la position.
    Private Shared Function JetAttenduAConfirmerBanc(attendu As String, obtenu As String, res As ResultatEtatApplicatif) As Boolean
        ' With fewer than two candidate rolls there is nothing to choose between.
        If res Is Nothing OrElse res.JetsAConfirmer Is Nothing OrElse
           res.JetsAConfirmer.Count < 2 Then Return False
        If String.IsNullOrEmpty(attendu) OrElse attendu.Contains("????") Then Return False
        'extration du jet attendu
        Dim pos As Integer = attendu.IndexOf(":"c)
        If pos < 2 Then Return False
        Dim deJet As String = attendu.Substring(0, pos).Trim()
        If deJet.Length <> 2 OrElse Not Char.IsDigit(deJet(0)) OrElse Not Char.IsDigit(deJet(1)) Then Return False
        ' Subtracting 48 turns the digit character into its value. The digits keep their written
        ' order, so "31" needs De1 = 3 and De2 = 1.
        Dim deAQ7 As Integer = AscW(deJet(0)) - 48
        Dim deAQ8 As Integer = AscW(deJet(1)) - 48
        If Not res.JetsAConfirmer.Any(Function(cand) cand.De1 = deAQ7 AndAlso cand.De2 = deAQ8) Then Return False
        Dim effetAtt As String = EffetPositionBanc(attendu)
        Dim effetCalc As String = EffetPositionBanc(obtenu)
        Return effetAtt IsNot Nothing AndAlso effetCalc IsNot Nothing AndAlso effetAtt = effetCalc
    End Function

    Private Shared Function JetCorrigeApresCoupBanc(attendu As String, obtenu As String, moteurMatch As String) As Boolean
        If String.IsNullOrEmpty(moteurMatch) OrElse String.IsNullOrEmpty(attendu) OrElse attendu.Contains("????") Then Return False
        ' The computed move must equal the engine move logged with the photo before the effects
        ' are compared.
        If Not MemeCoupBanc(moteurMatch, obtenu) Then Return False

        ' Le coup attendu et le coup obtenu doivent avoir le même effet
        ' sur la position.
        Dim effetAtt As String = EffetPositionBanc(attendu)
        Dim effetCalc As String = EffetPositionBanc(obtenu)
        Return effetAtt IsNot Nothing AndAlso effetCalc IsNot Nothing AndAlso effetAtt = effetCalc
    End Function

    ' Effet d'une notation sur la position : solde des dames par case et
    ' cases frappées. "Cannot Move" donne "aucun".
    Private Shared Function EffetPositionBanc(notation As String) As String
        If String.IsNullOrEmpty(notation) Then Return Nothing
        Dim pos As Integer = notation.IndexOf(":"c)
        If pos < 0 Then Return Nothing
        Dim coup As String = notation.Substring(pos + 1).Trim()

        If coup.StartsWith("Cannot", StringComparison.OrdinalIgnoreCase) Then Return "aucun"

        Dim frappeEn As New SortedDictionary(Of Integer, Integer)  'solde des dames par case
        Dim lettres As New List(Of Integer) ' cases où une dame est frappée
        Dim xlate As Func(Of String, Integer) =
            Function(t As String) As Integer
                t = t.Trim().ToLowerInvariant()
                If t = "bar" Then Return 25
                If t = "off" Then Return 0
                Dim p As Integer
                If Integer.TryParse(t, p) AndAlso p >= 1 AndAlso p <= 24 Then Return p
                Return -1
            End Function

        'éléments atomiques de 'coup' (Board 9/3 6/1 = 2 éléments atomiques)
        For Each m As String In coup.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' A token is a start point, one or more "/point" steps, and an optional single-digit
            ' repeat count such as "(2)". Any other token, including plain words, makes the whole
            ' notation give Nothing.
            Dim r = Regex.Match(m, "^([^/()]+)((?:/[^/()]+)+)(?:\((\d)\))?$")
            If Not r.Success Then Return Nothing

            'répétitions du même coup
            Dim n = If(r.Groups(3).Success, Integer.Parse(r.Groups(3).Value), 1)
            'extraire la séquence des cases
            Dim seq As New List(Of String) From {r.Groups(1).Value}
            seq.AddRange(r.Groups(2).Value.Split({"/"c},
                                                 StringSplitOptions.RemoveEmptyEntries))
            For x = 1 To n
                For i = 1 To seq.Count - 1
                    Dim a = xlate(seq(i - 1).Replace("*", ""))
                    Dim b = xlate(seq(i).Replace("*", ""))
                    ' bar is 25 and off is 0. Anything outside 1..24 makes the effect Nothing, so
                    ' the two notations cannot compare equal.
                    If a < 0 OrElse b < 0 Then Return Nothing
                    ' A hit counts at the destination only when that point carries "*". With a
                    ' repeat count, it is recorded once per repetition.
                    If seq(i).Contains("*") Then lettres.Add(b)
                    ' Each step is a net balance per point. For "24/20/16", point 20 gets -1 then
                    ' +1 and ends at 0, which the final filter drops. So a chained move has the
                    ' same effect as "24/16".
                    frappeEn(a) = If(frappeEn.ContainsKey(a), frappeEn(a), 0) - 1
                    frappeEn(b) = If(frappeEn.ContainsKey(b), frappeEn(b), 0) + 1
                Next
            Next
        Next
        lettres.Sort()
        ' Example: "8/5 6/5" gives "5:2,6:-1,8:-1 | frappés " with an empty hit list. Hit points
        ' are sorted, so the order of the moves does not change the result.
        Return String.Join(",", From kv In frappeEn Where kv.Value <> 0 Select $"{kv.Key}:{kv.Value}") & " | frappés " & String.Join(",", lettres)
    End Function

    ' Texte attendu d'un coup : la notation du MAT si elle existe, sinon
    ' celle du XGID.
    Private Shared Function TexteAttenduBanc(entree As EntreeXgidBanc,
                                             mat As Dictionary(Of String, String)) As String
        Dim cle As String = Nothing
        If mat IsNot Nothing Then
            ' The key has the same "game|number|B/N" form that LireMatBanc writes.
            If mat.TryGetValue($"{entree.Manche}|{entree.Numero}|{If(entree.Blanc, "B", "N")}", cle) AndAlso
               Not String.IsNullOrWhiteSpace(cle) Then
                Return cle.Trim()
            End If
        End If
        Return entree.Notation
    End Function

    ' Anciens fichiers photos : un coup inscrit dont le numéro précédent
    ' n'a pas de photo, alors que ce coup précédent est un "Cannot Move"
    ' de l'autre couleur dans la même manche, est renuméroté d'un cran.
    ' Renvoie le nombre de photos corrigées.
    Private Shared Function CorrigerNumerosAnciensPhotos(photos As List(Of PhotoBanc), entrees As List(Of EntreeXgidBanc)) As Integer
        Dim occupes As New HashSet(Of Integer)(photos.Select(Function(p) p.NumeroCoup))
        Dim nbCorr As Integer = 0
        For Each p In photos
            Dim num As Integer = p.NumeroCoup
            ' Photo numbers are 1-based, so entry num sits at index num - 1. Index num - 2 must
            ' exist, so num must be at least 2.
            If Not p.Inscrite OrElse num < 2 OrElse num > entrees.Count Then Continue For
            If occupes.Contains(num - 1) Then Continue For
            Dim sans As EntreeXgidBanc = entrees(num - 1)
            Dim av As EntreeXgidBanc = entrees(num - 2)
            ' The entry at index num - 1 must be a Cannot Move and the entry before it must not be
            ' one, with the same game and different colours.
            If sans.Blanc <> av.Blanc AndAlso sans.Manche = av.Manche AndAlso
               sans.Notation.IndexOf("Cannot Move", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               av.Notation.IndexOf("Cannot Move", StringComparison.OrdinalIgnoreCase) < 0 Then
                p.NumeroCoup = num - 1
                ' Marking num - 1 as taken stops a second photo from being moved onto the same
                ' number.
                occupes.Add(num - 1)
                nbCorr += 1
            End If
        Next
        Return nbCorr
    End Function

    Private Shared Function LirePhotosBanc(chemin As String) As List(Of PhotoBanc)
        Dim photos As New List(Of PhotoBanc)
        Dim reCoup As New Regex("coup\s+(\d+)\s*\((inscrit|non inscrit)\)", RegexOptions.IgnoreCase)
        For Each ligne As String In File.ReadAllLines(chemin, Encoding.UTF8)
            ' Fields are separated by " ; ". The fourth field must hold "coup N (inscrit|non
            ' inscrit)". A fifth "moteur=" field is optional, and any other line is skipped.
            Dim champs() As String = ligne.Split(New String() {" ; "}, StringSplitOptions.None)
            If champs.Length < 4 Then Continue For
            Dim m = reCoup.Match(champs(3))
            If Not m.Success Then Continue For
            Dim moteur As String = ""
            If champs.Length >= 5 AndAlso
               champs(4).Trim().StartsWith("moteur=", StringComparison.OrdinalIgnoreCase) Then
                moteur = champs(4).Trim().Substring("moteur=".Length).Trim()
            End If
            photos.Add(New PhotoBanc With {
                .Heure = champs(0).Trim(),
                .Fichier = champs(1).Trim(),
                .Statut = champs(2).Trim().Replace("statut=", ""),
                .NumeroCoup = Integer.Parse(m.Groups(1).Value),
                .Inscrite = String.Equals(m.Groups(2).Value, "inscrit", StringComparison.OrdinalIgnoreCase),
                .Moteur = moteur})
        Next
        ' Non inscrit qui disposait de ses dés : si son statut est un
        ' enregistrement de coup, il devient inscrit.
        For Each p In photos
            ' Only non-inscribed photos whose status shows captured dice are looked at.
            If p.Inscrite OrElse DesSaisisDuStatutBanc(p.Statut).Item1 = 0 Then Continue For
            Dim st As String = p.Statut
            Dim coupDes As Integer = st.IndexOf(" (dés saisis", StringComparison.Ordinal)
            ' The " (dés saisis…" suffix is cut so the status can match the list of move-recording
            ' statuses.
            If coupDes >= 0 Then st = st.Substring(0, coupDes)
            If StatutsCoupEnregistre.Contains(st.Trim) Then p.Inscrite = True
        Next

        ' Dédoublonnage : si plusieurs photos existent pour le même fichier → garder la dernière.
        Dim vus = photos.GroupBy(Function(p) p.Fichier).Select(Function(g) g.Last()).OrderBy(Function(p) p.Heure)
        Dim resultat = vus.ToList()

        ' Pour chaque coup inscrit photographié plusieurs fois, seule la
        ' dernière photo reste valide ; les précédentes sont annulées.
        For Each grpCoup In resultat.Where(Function(p) p.Inscrite).GroupBy(Function(p) p.NumeroCoup)
            Dim liste = grpCoup.ToList
            For i As Integer = 0 To liste.Count - 2
                liste(i).Annulee = True
            Next
        Next

        Return resultat
    End Function

    Private Shared Function LireXgidBanc(chemin As String) As List(Of EntreeXgidBanc)
        Dim entrees As New List(Of EntreeXgidBanc)
        ' Header form: "N) Blanc|Noir — manche M — notation", with em dashes.
        Dim reEntete As New Regex("^\s*(\d+)\)\s+(Blanc|Noir)\s+—\s+manche\s+(\d+)\s+—\s+(.*)$")
        Dim courante As EntreeXgidBanc = Nothing
        Dim manchesVues As New HashSet(Of Integer)
        For Each ligne As String In File.ReadAllLines(chemin, Encoding.UTF8)
            Dim m = reEntete.Match(ligne)
            If m.Success Then
                courante = New EntreeXgidBanc With {.Numero = Integer.Parse(m.Groups(1).Value),
                    .Blanc = (m.Groups(2).Value = "Blanc"),
                    .Manche = Integer.Parse(m.Groups(3).Value), .Notation = m.Groups(4).Value.Trim()}
            ElseIf courante IsNot Nothing Then
                Dim t As String = ligne.Trim()
                ' An entry is only kept once its "avant le coup" line is read. A header without
                ' that line is dropped.
                If t.StartsWith(DebutLigneAvantCoup, StringComparison.OrdinalIgnoreCase) Then
                    ' With no colon, IndexOf returns -1, so the whole line is kept.
                    courante.Avant = t.Substring(t.IndexOf(":"c) + 1).Trim()
                    ' HashSet.Add returns True only the first time, which marks the first move of
                    ' each game.
                    courante.PremierDeManche = manchesVues.Add(courante.Manche)
                    entrees.Add(courante)
                ElseIf t.StartsWith("après le coup", StringComparison.OrdinalIgnoreCase) Then
                    ' The entry is already in the list, so this still updates it.
                    courante.Apres = t.Substring(t.IndexOf(":"c) + 1).Trim()
                End If
            End If
        Next
        Return entrees
    End Function

    ' Toutes les notations de coup du MAT, par (manche, numéro, couleur).
    Private Shared Function LireMatBanc(chemin As String) As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)
        Dim manche As Integer = 0
        Dim reGame As New Regex("^\s*Game\s+(\d+)", RegexOptions.IgnoreCase)
        Dim reCoup As New Regex("^\s*(\d+)\)")
        Dim lignesMat() As String = File.ReadAllLines(chemin, Encoding.UTF8)
        Dim abandon As HashSet(Of (Integer, Boolean)) = CasesAbandon(lignesMat)
        For ligne As Integer = 0 To lignesMat.Length - 1
            Dim l As String = lignesMat(ligne)
            Dim m1 = reGame.Match(l)
            If m1.Success Then
                manche = Integer.Parse(m1.Groups(1).Value)
                Continue For
            End If
            Dim m = reCoup.Match(l)
            ' Move lines before any "Game" header are ignored, since the game is still 0.
            If Not m.Success OrElse manche = 0 OrElse l.Length < 5 Then Continue For
            Dim num As Integer = Integer.Parse(m.Groups(1).Value)
            'colonnes de largeur fixe : 38 caractères pour le coup blanc
            Dim debutJet As Integer = m.Index + m.Length + 1
            Dim jetBlanc As String = If(l.Length > debutJet, l.Substring(debutJet, Math.Min(38, l.Length - debutJet)), "")
            Dim jetNoir As String = If(l.Length > debutJet + 38, l.Substring(debutJet + 38), "")
            ' Cells without a colon, or marked as resignations in CasesAbandon, are left out. A
            ' later line with the same key overwrites an earlier one.
            If jetBlanc.Trim <> "" AndAlso jetBlanc.Contains(":"c) AndAlso
                    Not abandon.Contains((ligne, True)) Then res($"{manche}|{num}|B") = jetBlanc.Trim
            If jetNoir.Trim <> "" AndAlso jetNoir.Contains(":"c) AndAlso
                    Not abandon.Contains((ligne, False)) Then res($"{manche}|{num}|N") = jetNoir.Trim
        Next
        Return res
    End Function

    ' Position décrite par un XGID observé dans le banc, chargée telle
    ' quelle par BoardManager.LoadFromXGID.
    Private Shared Function SnapshotDepuisXgidBanc(xgid As String) As BackgammonTypes.BoardSnapshot
        If String.IsNullOrWhiteSpace(xgid) Then Return Nothing
        Try
            ' A separate BoardManager leaves the form's board untouched. Only the board is kept;
            ' the other XGID values are discarded.
            Dim bm As New BoardManager()
            Dim victoryLevel As Integer = 0
            Dim curPlayer As BackgammonTypes.PlayerColor = BackgammonTypes.PlayerColor.White
            Dim doubleMode As Integer = 0
            Dim dblw As Integer = 0
            Dim dblb As Integer = 0
            Dim positionId As String = ""
            Dim sc_w As Integer = 0
            Dim sc_b As Integer = 0
            Dim diceRollType As Integer = 0
            Dim crawfordUsed As Boolean = False
            bm.LoadFromXGID(xgid.Trim(), victoryLevel, curPlayer,
                      doubleMode, dblw, dblb,
                      positionId, sc_w, sc_b,
                      crawfordUsed, diceRollType)
            Return bm.CloneSnapshot()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' Mise en place BANC : la position lue dans le MAT est posée
    ' directement
    Private Sub AppliquerPositionPourBanc(position As BackgammonTypes.BoardSnapshot)
        _boardManager.RestoreSnapshot(position)
        Dim etat As New Dictionary(Of Integer, (Integer, Integer))
        ' The previous state is rebuilt from the position so the next photo is compared against
        ' it.
        For i As Integer = 1 To 24
            Dim t = DamesXgid(position, i)
            etat(i) = (t.Item1, t.Item2)
        Next
        _etatPrecedent = etat
        ' The first element is always the light-coloured side and the second the dark side.
        _barrePrecedente = (If(_blancEstClair, position.BarWhite, position.BarBlack),
                            If(_blancEstClair, position.BarBlack, position.BarWhite))
        _sortiesPrecedentes = (If(_blancEstClair, position.OffWhite, position.OffBlack),
                               If(_blancEstClair, position.OffBlack, position.OffWhite))
    End Sub

    ' Chargement BANC : l'image est gardée en mémoire, au plus quatre à la fois.
    Private Function ChargerWarpPourBanc(chemin As String) As Boolean
        ' An image already in memory is reused without reading the file again.
        If WarpDisponible(chemin) Then
            SyncLock _verrouWarps
                If _warpsEnMemoire.Any(Function(w) w.Key = chemin) Then Return True
            End SyncLock
        End If
        Dim r = Cv2.ImRead(chemin, ImreadModes.Color)
        If r Is Nothing OrElse r.Empty Then
            r?.Dispose()
            Return False
        End If
        SyncLock _verrouWarps
            _warpsEnMemoire.Add(New KeyValuePair(Of String, Mat)(chemin, r))
            ' The oldest image is disposed first, so at most four Mats stay in memory.
            While _warpsEnMemoire.Count > 4
                _warpsEnMemoire(0).Value.Dispose()
                _warpsEnMemoire.RemoveAt(0)
            End While
        End SyncLock
        Return True
    End Function

#End Region
#End Region

End Class
