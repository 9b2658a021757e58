' Repairs and reports on bench replays of an archived match. It rewrites the « Avant le coup »
' positions of .xgid entries from recalage lines of Journal.txt, and picks earlier photos and
' verification images by timestamp. It also compares pip counts and dice, and turns moves and
' automatic-correction verdicts into report lines. Calibration profiles are switched through
' shared fields: UtiliserProfilArchivePourBanc loads the match's Profil\ copy and sets
' _cheminProfilBanc, ChargerProfilsSuccessifsBanc lists the dated copies,
' ChangerProfilBancPourPhoto loads the copy in force for each photo, and RestaurerProfilApresBanc
' clears that state and reloads the current profile. Many helpers answer unusable input with an
' empty string, -1, False or Nothing instead of throwing.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class frmMatch
    Inherits Form

    ' ===== Repère du recalage avant coup (« Avant le coup » du .xgid) =====
    ' Le journal (Journal.txt) trace la position validée à chaque recalage.
    ' Quand elle diffère du champ « Avant le coup » du .xgid du coup concerné,
    ' ce champ est réparé avec la position du journal.

    Private _essaiCorrectionAutoBanc As EssaiCoupPrecedent
    ''' <summary>
    ''' Reason reported by LignesCorrectionAutoBanc when no corrected candidate exists; it is
    ''' printed only when not empty.
    ''' </summary>
    Private _raisonCorrectionAutoBanc As String
    ''' <summary>
    ''' Path of the profile loaded for the bench; Nothing or empty means the current profile is in
    ''' use, and ChangerProfilBancPourPhoto does nothing in that case.
    ''' </summary>
    Private _cheminProfilBanc As String
    ''' <summary>
    ''' Dated profile copies, sorted by ascending date by ChargerProfilsSuccessifsBanc, so that the
    ''' last copy not after a photo's time is the one in force.
    ''' </summary>
    Private _profilsSuccessifsBanc As List(Of (DateTime, String))
    ''' <summary>
    ''' Archive profile used for photos taken before every dated copy.
    ''' </summary>
    Private _profilDebutBanc As String
    Private _referenceLogoDernierMessage As String

    ' Marque d'un XGID complet ; la position qui suit fait LongueurPositionXgid caractères.
    Private Const MarqueXgid As String = "XGID="
    ''' <summary>
    ''' PipsXgidBanc reads exactly this many characters, indices 0 to 25, and rejects shorter
    ''' positions.
    ''' </summary>
    Private Const LongueurPositionXgid As Integer = 26
    ' Statut d'une photo mise en différé.
    Private Const DecisionDiffereDecrocher As String = "Differe"
    ' Journal de match, lignes horodatées (« ; » comme séparateur).
    Private Const NomJournalMatch As String = "Journal.txt"
    ' FormatDateCopieProfil : format des copies horodatées de profil, reconnu
    ' aussi dans le nom des photos.
    Friend Const FormatDateCopieProfil As String = "yyyyMMdd_HHmmss"
    ''' <summary>
    ''' Model that the profile methods load and reload; after each successful load, ModuleCapture is
    ''' reconfigured from it.
    ''' </summary>
    Private ReadOnly _warpCalibration As WarpCalibration
    Private ReadOnly _warpEngine As WarpEngine
    ' Private Const DistanceDesImmobilesMaxPx As Double = 10
    Private _blancEstClair As Boolean

    ''' <summary>
    ''' Returns one report line per repaired entry. When Journal.txt is absent it returns an empty
    ''' list, and it mutates entree.Avant in place for each repair.
    ''' </summary>
    Private Shared Function RepererAvantCoupParJournalBanc(dossier As String, photos As List(Of PhotoBanc), entrees As List(Of EntreeXgidBanc)) As List(Of String)
        Dim lignes As New List(Of String)
        Dim cheminJournal As String = Path.Combine(dossier, NomJournalMatch)
        If Not File.Exists(cheminJournal) Then
            Return lignes
        End If
        ' Captures the timestamp, the recalage number and the position after XGID=. The position
        ' stops at the first colon, closing parenthesis or whitespace, so it compares with
        ' PositionXgidBanc output.
        Dim motif As New Regex("^(\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d+) ; .*recalage n° (\d+) du match, position validée \(XGID=([^:)\s]+)")
        Try
            For Each ligne As String In File.ReadAllLines(cheminJournal)
                Dim m As Match = motif.Match(ligne)
                If m.Success Then
                    Dim horodatage As String = m.Groups(1).Value
                    Dim positionJournal As String = m.Groups(3).Value
                    ' Takes the first photo in list order that sorts after the journal timestamp
                    ' and has a move number inside the entry list.
                    Dim photo As PhotoBanc = photos.FirstOrDefault(Function(p) PhotoDuRecalageJournalBanc(p, horodatage, entrees))
                    If photo IsNot Nothing Then
                        ' NumeroCoup is 1-based, and the predicate has already guaranteed that the
                        ' index is in range.
                        Dim entree As EntreeXgidBanc = entrees(photo.NumeroCoup - 1)
                        Dim positionAvant As String = PositionXgidBanc(entree.Avant)
                        ' An empty traced position is never overwritten, and an identical one
                        ' needs no repair.
                        If positionAvant <> "" AndAlso positionAvant <> positionJournal Then
                            Dim indice As Integer = entree.Avant.IndexOf(positionAvant, StringComparison.Ordinal)
                            If indice >= 0 Then
                                ' Only the first occurrence of the old position is replaced, so
                                ' any prefix such as XGID= and any trailing fields after it are
                                ' kept.
                                entree.Avant = entree.Avant.Substring(0, indice) & positionJournal & entree.Avant.Substring(indice + positionAvant.Length)
                                ' Substring(11, 8) of "2024-01-02 14:03:07.123" gives "14:03:07",
                                ' the clock part of the journal stamp.
                                lignes.Add(String.Format("« Avant le coup » du .xgid réparé par le recalage n° {0} du Journal ({1}) : ", m.Groups(2).Value, horodatage.Substring(11, 8)) &
                                           String.Format("coup {0} ({1}), {2} -> {3}.", photo.NumeroCoup, Path.GetFileName(photo.Fichier), positionAvant, positionJournal))
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Repairs made before the failure stay applied and reported. This line is appended
            ' after them.
            lignes.Add("« Avant le coup » : Journal.txt non lu (" & ex.Message & ").")
        End Try
        Return lignes
    End Function

    ''' <summary>
    ''' The photo a journal recalage stands before: logged after it (same timestamp format), for a
    ''' move of the .xgid. The move's « Avant le coup » is then the recalaged position.
    ''' </summary>
    Private Shared Function PhotoDuRecalageJournalBanc(p As PhotoBanc, horodatage As String, entrees As List(Of EntreeXgidBanc)) As Boolean
        ' Ordinal comparison is chronological only because both timestamps use the same
        ' fixed-width format. Equal stamps do not qualify.
        Return String.CompareOrdinal(p.Heure, horodatage) > 0 AndAlso p.NumeroCoup >= 1 AndAlso p.NumeroCoup <= entrees.Count
    End Function

    ''' <summary>
    ''' Walks backwards from the photo before indexCourant. It skips cancelled photos, photos for
    ''' which EstPhotoVideauBanc holds, recalage photos and photos whose move number lies outside
    ''' the entries.
    ''' </summary>
    Private Shared Function PhotoDecrochageAvantRecalageBanc(dossier As String, photos As List(Of PhotoBanc), indexCourant As Integer, entrees As List(Of EntreeXgidBanc), manche As Integer) As String
        For indice As Integer = indexCourant - 1 To 0 Step -1
            Dim photo As PhotoBanc = photos(indice)
            If Not photo.Annulee AndAlso Not EstPhotoVideauBanc(photo) AndAlso Not photo.Statut.StartsWith("recalage", StringComparison.OrdinalIgnoreCase) AndAlso photo.NumeroCoup >= 1 AndAlso photo.NumeroCoup <= entrees.Count Then
                ' The first eligible photo from another game ends the search with "", so the
                ' chosen photo never crosses a game boundary.
                If entrees(photo.NumeroCoup - 1).Manche <> manche Then
                    Return ""
                End If
                Dim chemin As String = Path.Combine(dossier, photo.Fichier)
                ' An eligible photo whose file is missing does not stop the walk; older photos are
                ' still tried.
                If File.Exists(chemin) Then
                    Return chemin
                End If
            End If
        Next
        Return ""
    End Function

    Private Shared Function EstPhotoVideauBanc(photo As PhotoBanc) As Boolean
        ' A null photo or null status reads as "", which matches no prefix.
        Dim statut As String = If(photo?.Statut, "")
        Return statut.StartsWith("présentation", StringComparison.OrdinalIgnoreCase) OrElse statut.StartsWith("réponse", StringComparison.OrdinalIgnoreCase) OrElse statut.StartsWith("photo impossible", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function CoupIllegalSignaleBanc(attendu As String, res As ResultatEtatApplicatif) As Boolean
        If res Is Nothing OrElse Not res.CoupIllegalPossible Then
            Return False
        End If
        ' A first die of 0 from the expected notation means no roll could be read, so no
        ' comparison is made.
        Dim jet As (Integer, Integer) = JetDeNotationBanc(attendu)
        If jet.Item1 = 0 Then
            Return False
        End If
        ' Accepts only "d-d" with faces 1 to 6 and optional spaces. Anything else, including
        ' Nothing, gives False.
        Dim m As Match = Regex.Match(If(res.DesLusCoupIllegalPossible, ""), "^\s*([1-6])\s*-\s*([1-6])\s*$")
        If Not m.Success Then
            Return False
        End If
        Dim de1 As Integer = Integer.Parse(m.Groups(1).Value)
        Dim de2 As Integer = Integer.Parse(m.Groups(2).Value)
        ' Order-independent comparison: "3-5" read against an expected roll of (5,3) matches.
        Return Math.Max(de1, de2) = Math.Max(jet.Item1, jet.Item2) AndAlso Math.Min(de1, de2) = Math.Min(jet.Item1, jet.Item2)
    End Function

    Private Shared Function PhotoMiseEnDiffereEnMatchBanc(photo As PhotoBanc) As Boolean
        If photo Is Nothing Then
            Return False
        End If
        ' Trimmed and case-insensitive, so " differe (photo floue)" counts as deferred.
        Return If(photo.Statut, "").Trim().StartsWith(DecisionDiffereDecrocher, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Weighted checker count. The letter code gives the number of checkers (A or a = 1, B or b =
    ''' 2, and so on up to P or p = 16), and the index gives the distance.
    ''' </summary>
    Private Shared Function PipsXgidBanc(position As String, blanc As Boolean) As Integer
        If String.IsNullOrEmpty(position) OrElse position.Length < LongueurPositionXgid Then
            Return -1
        End If
        Dim total As Integer = 0
        For indice As Integer = 0 To 25
            Dim car As Char = position(indice)
            If blanc AndAlso car >= "A"c AndAlso car <= "P"c Then
                ' Upper-case side, weighted by index: "B" at index 6 adds 2 × 6 = 12.
                total += (AscW(car) - AscW("A"c) + 1) * indice
            ElseIf Not blanc AndAlso car >= "a"c AndAlso car <= "p"c Then
                ' Lower-case side, weighted from the other end: "c" at index 20 adds 3 × (25 − 20)
                ' = 15.
                total += (AscW(car) - AscW("a"c) + 1) * (25 - indice)
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' True when « Avant » looks like a single turn played by the given side from the previous «
    ''' Après », or when either position cannot be counted.
    ''' </summary>
    Private Shared Function AvantRepriseAncienArtefactBanc(precedentApres As String, avant As String, blanc As Boolean) As Boolean
        Dim positionPrecedente As String = PositionXgidBanc(precedentApres)
        Dim positionAvant As String = PositionXgidBanc(avant)
        Dim pipsPrecedent As Integer = PipsXgidBanc(positionPrecedente, blanc)
        Dim pipsAvant As Integer = PipsXgidBanc(positionAvant, blanc)
        Dim pipsPrecedentAdverse As Integer = PipsXgidBanc(positionPrecedente, Not blanc)
        Dim pipsAvantAdverse As Integer = PipsXgidBanc(positionAvant, Not blanc)
        If pipsPrecedent < 0 OrElse pipsAvant < 0 Then
            Return True
        End If
        ' The own count must drop by 1 to 24 pips, 24 being the most one turn can move (double
        ' six). The opponent's count must not drop. Example: 167 → 160 with the opponent unchanged
        ' gives True.
        Return pipsAvant < pipsPrecedent AndAlso pipsPrecedent - pipsAvant <= 24 AndAlso Not (pipsAvantAdverse < pipsPrecedentAdverse)
    End Function

    ' Position d'un XGID complet ou d'un champ « Avant le coup » ; chaîne vide
    ' si rien n'est tracé.
    Private Shared Function PositionXgidBanc(xgid As String) As String
        If String.IsNullOrEmpty(xgid) Then
            Return ""
        End If
        Dim texte As String = xgid.Trim()
        Dim indice As Integer = texte.IndexOf(MarqueXgid, StringComparison.OrdinalIgnoreCase)
        If indice >= 0 Then
            ' 5 is the length of MarqueXgid. The marker is searched case-insensitively, so "xgid="
            ' also works.
            texte = texte.Substring(indice + 5)
        End If
        ' Keeps the text before the first colon, dropping the cube, turn and dice fields. Text
        ' without a colon is returned whole.
        Dim fin As Integer = texte.IndexOf(":"c)
        Return If(fin >= 0, texte.Substring(0, fin), texte)
    End Function

    ''' <summary>
    ''' A re-read point is near a thumbnail centre within DistanceDesImmobilesMaxPx (10 px).
    ''' </summary>
    Private Shared Function ReluProcheCentreBanc(r As (Double, Double), x As Double, y As Double) As Boolean
        ' The distance is Euclidean and the bound is inclusive.
        Return Math.Sqrt((r.Item1 - x) * (r.Item1 - x) + (r.Item2 - y) * (r.Item2 - y)) <= DistanceDesImmobilesMaxPx
    End Function

    ''' <summary>
    ''' Counts the two-point thumbnails whose centre lies near a point re-read as "2 reliable
    ''' points". Returns 0 for a null trace or when no such re-read line exists.
    ''' </summary>
    Private Shared Function NombreDeuxRelusRetenusBanc(lignesTrace As List(Of String)) As Integer
        If lignesTrace Is Nothing Then
            Return 0
        End If
        Dim relus As New List(Of (Double, Double))
        For Each ligne As String In lignesTrace
            ' Re-read coordinates are integers and may be negative.
            Dim m As Match = Regex.Match(ligne, "relu en \((-?\d+),(-?\d+)\) -> 2 points fiables contenant les deux — lecture 1 REMPLACÉE par 2")
            If m.Success Then
                relus.Add((CDbl(Integer.Parse(m.Groups(1).Value)), CDbl(Integer.Parse(m.Groups(2).Value))))
            End If
        Next
        If relus.Count = 0 Then
            Return 0
        End If
        Dim nombre As Integer = 0
        For Each ligne As String In lignesTrace
            ' Centres carry one decimal digit with "." or "," and use "," or ";" between x and y,
            ' for example "centre=(123,4 ; 56,7)". Negative centres do not match.
            Dim m As Match = Regex.Match(ligne, "Vignette dé \d+ : .*points=2,.*centre=\((\d+)[.,](\d)\s*[,;]\s*(\d+)[.,](\d)\)")
            If m.Success Then
                ' The tenths digit is divided by DistanceDesImmobilesMaxPx, so with a value of 10,
                ' "123,4" becomes 123.4.
                Dim x As Double = Integer.Parse(m.Groups(1).Value) + Integer.Parse(m.Groups(2).Value) / DistanceDesImmobilesMaxPx
                Dim y As Double = Integer.Parse(m.Groups(3).Value) + Integer.Parse(m.Groups(4).Value) / DistanceDesImmobilesMaxPx
                ' Each thumbnail line counts once, however many re-read points lie near it.
                If relus.Any(Function(r) ReluProcheCentreBanc(r, x, y)) Then
                    nombre += 1
                End If
            End If
        Next
        Return nombre
    End Function

    ''' <summary>
    ''' Reads the first yyyyMMdd_HHmmss_fff group in the name, ignoring the folder and the
    ''' extension.
    ''' </summary>
    Private Shared Function HorodatagePhotoBanc(nomFichier As String) As DateTime?
        Dim m As Match = Regex.Match(Path.GetFileNameWithoutExtension(If(nomFichier, "")), "(\d{8}_\d{6}_\d{3})")
        If Not m.Success Then
            Return Nothing
        End If
        Dim horodatage As DateTime
        ' Invariant culture and an exact format. A group that is not a real date, such as month
        ' 13, gives Nothing.
        If DateTime.TryParseExact(m.Groups(1).Value, "yyyyMMdd_HHmmss_fff", CultureInfo.InvariantCulture, DateTimeStyles.None, horodatage) Then
            Return horodatage
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the latest verif_*.png that is strictly before the photo and strictly after the
    ''' previous photo, when that one has a timestamp. Returns "" if the photo has no timestamp or
    ''' nothing fits.
    ''' </summary>
    Private Shared Function PhotoDepartConformeBanc(cheminPhoto As String, cheminPrecedente As String) As String
        Dim heurePhoto As DateTime? = HorodatagePhotoBanc(cheminPhoto)
        If Not heurePhoto.HasValue Then
            Return ""
        End If
        Dim heurePrecedente As DateTime? = HorodatagePhotoBanc(cheminPrecedente)
        Dim dossierPhoto As String = Path.GetDirectoryName(cheminPhoto)
        Dim dossiers As New List(Of String)
        ' Search order: the photo's folder, then its Verification subfolder, then
        ' Warp\Verification under the application base directory.
        If Not String.IsNullOrEmpty(dossierPhoto) Then
            dossiers.Add(dossierPhoto)
            dossiers.Add(Path.Combine(dossierPhoto, "Verification"))
        End If
        dossiers.Add(Path.Combine(AppContext.BaseDirectory, "Warp", "Verification"))
        Dim retenue As String = ""
        Dim heureRetenue As DateTime = DateTime.MinValue
        For Each dossier As String In dossiers
            Try
                If Not Directory.Exists(dossier) Then
                    Continue For
                End If
                For Each fichier As String In Directory.GetFiles(dossier, "verif_*.png")
                    Dim heure As DateTime? = HorodatagePhotoBanc(fichier)
                    ' Example: photo at 10:00:05.000 and previous photo at 09:59:50.000. A verif
                    ' at 09:59:40 is excluded, and one at 10:00:01 is kept.
                    If heure.HasValue AndAlso heure.Value < heurePhoto.Value Then
                        If Not heurePrecedente.HasValue OrElse heure.Value > heurePrecedente.Value Then
                            If heure.Value > heureRetenue Then
                                heureRetenue = heure.Value
                                retenue = fichier
                            End If
                        End If
                    End If
                Next
            Catch
            End Try
            ' The first folder that yields a match wins, so later folders are searched only when
            ' earlier ones gave nothing. A folder that throws is skipped silently.
            If retenue <> "" Then
                Exit For
            End If
        Next
        Return retenue
    End Function

    ''' <summary>
    ''' True when the bench produced the move played in the match but the .mat expected a different
    ''' one. Requires a known expected move (no "????") and an entry with an « Après » position.
    ''' </summary>
    Private Shared Function CoupCorrigeEnMatchBanc(attendu As String, obtenu As String, moteurMatch As String, entree As EntreeXgidBanc) As Boolean
        If String.IsNullOrEmpty(moteurMatch) OrElse String.IsNullOrEmpty(attendu) OrElse attendu.Contains("????") Then
            Return False
        End If
        If entree Is Nothing OrElse String.IsNullOrEmpty(entree.Apres) Then
            Return False
        End If
        Return MemeCoupBanc(moteurMatch, obtenu) AndAlso Not MemeCoupBanc(attendu, moteurMatch)
    End Function

    ''' <summary>
    ''' Returns Nothing when the XGID cannot be turned into a snapshot.
    ''' </summary>
    Private Function EtatJeuDepuisXgidBanc(xgid As String) As EtatJeu
        Dim snapshot As BackgammonTypes.BoardSnapshot = SnapshotDepuisXgidBanc(xgid)
        If snapshot Is Nothing Then
            Return Nothing
        End If
        ' _blancEstClair decides whether white's bar and borne-off counts go to the light side or
        ' to the dark side.
        Dim etat As New EtatJeu With {
            .BarreClair = If(_blancEstClair, snapshot.BarWhite, snapshot.BarBlack),
            .BarreFoncee = If(_blancEstClair, snapshot.BarBlack, snapshot.BarWhite),
            .SortiesClair = If(_blancEstClair, snapshot.OffWhite, snapshot.OffBlack),
            .SortiesFoncee = If(_blancEstClair, snapshot.OffBlack, snapshot.OffWhite)
        }
        For point As Integer = 1 To 24
            ' Points 1 to 24 only: the first value of the pair goes to Clair, the second to Fonce.
            Dim dames As (Integer, Integer) = DamesXgid(snapshot, point)
            etat.Clair(point) = dames.Item1
            etat.Fonce(point) = dames.Item2
        Next
        Return etat
    End Function

    ''' <summary>
    ''' In trial mode the candidate comes from _essaiCorrectionAutoBanc; otherwise it comes from the
    ''' result's corrected previous move. ajouter receives a short verdict, and the returned lines
    ''' hold the detailed report.
    ''' </summary>
    Private Function LignesCorrectionAutoBanc(ctx As ContexteCorrectionAutoBanc, resultat As ResultatEtatApplicatif, ajouter As Action(Of String)) As List(Of String)
        Dim lignes As New List(Of String)
        If ctx Is Nothing Then
            Return lignes
        End If
        Dim jeu As JeuCandidat = If(ctx.EssaiSeulement, _essaiCorrectionAutoBanc?.Jeu, resultat?.CoupPrecedentCorrige)
        Dim titre As String = If(ctx.EssaiSeulement,
                                 If(ctx.ApresRegression,
                                    "CORRECTION AUTOMATIQUE (essai — le banc a régressé sur le coup précédent, la chaîne suit le match)",
                                    "CORRECTION AUTOMATIQUE (essai — en match, le coup précédent a été corrigé à la souris)"),
                                 "CORRECTION AUTOMATIQUE du coup précédent")
        ' With no candidate and no stored reason, nothing is reported and ajouter is not called.
        If jeu Is Nothing Then
            If Not String.IsNullOrEmpty(_raisonCorrectionAutoBanc) Then
                lignes.Add(String.Format("         {0} : {1}", titre, _raisonCorrectionAutoBanc))
                ajouter.Invoke(If(ctx.EssaiSeulement, "correction automatique (essai) : aucune", "correction automatique : essayée, aucune"))
            End If
            Return lignes
        End If
        ' Dice are passed high first, and the notation is produced for the player of the context's
        ' colour.
        Dim notation As String = NotationBanc(New ResultatEtatApplicatif With {
            .DesJoues = New List(Of Integer) From {Math.Max(jeu.De1, jeu.De2), Math.Min(jeu.De1, jeu.De2)},
            .Coups = New List(Of CoupApplicatif)(jeu.Coups)
        }, JoueurDepuisCouleurInterne(ctx.Couleur))
        ' JUSTE requires a known expected move (no "????") that MemeCoupBanc matches with the
        ' candidate's notation.
        Dim juste As Boolean = Not String.IsNullOrEmpty(ctx.Attendu) AndAlso Not ctx.Attendu.Contains("????") AndAlso MemeCoupBanc(ctx.Attendu, notation)
        lignes.Add(String.Format("         {0} : « {1} » {2} « {3} » — ", titre, ctx.TexteBanc, If(ctx.EssaiSeulement, "aurait été corrigé en", "->"), notation) &
                   String.Format("{0} (.mat : « {1} »)", If(juste, "JUSTE", "FAUX"), ctx.Attendu))
        ajouter.Invoke(If(ctx.EssaiSeulement, "correction automatique (essai) : ", "correction automatique : ") & If(juste, "juste", "FAUSSE"))
        Return lignes
    End Function

    ' Profils d'étalonnage successifs : copies datées du profil archivé, à
    ' côté de lui (nom_AAAAMMJJ_HHMMSS).
    Private Function ChargerProfilsSuccessifsBanc(archive As String) As String
        ' Always resets the list and the start profile first, so a call with an empty archive
        ' leaves no copies from an earlier run.
        _profilsSuccessifsBanc = New List(Of (DateTime, String))
        _profilDebutBanc = archive
        If String.IsNullOrEmpty(archive) Then
            Return ""
        End If
        Try
            Dim nomBase As String = Path.GetFileNameWithoutExtension(archive)
            Dim extension As String = Path.GetExtension(archive)
            ' Lists the archive's siblings named base_*ext; for example, profil.json finds
            ' profil_20240102_140307.json.
            For Each copie As String In Directory.GetFiles(Path.GetDirectoryName(archive), nomBase & "_*" & extension)
                Dim dateCopie As DateTime
                ' Only the suffix after "base_" is parsed, and it must match FormatDateCopieProfil
                ' exactly, so a copy such as profil_old.json is skipped.
                If DateTime.TryParseExact(Path.GetFileNameWithoutExtension(copie).Substring(nomBase.Length + 1), FormatDateCopieProfil, CultureInfo.InvariantCulture, DateTimeStyles.None, dateCopie) Then
                    _profilsSuccessifsBanc.Add((dateCopie, copie))
                End If
            Next
            ' Ascending order is what ChangerProfilBancPourPhoto relies on to keep the last copy
            ' dated at or before the photo.
            _profilsSuccessifsBanc.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
        Catch ex As Exception
            Return "Profils successifs : liste illisible (" & ex.Message & ") — profil du début seul."
        End Try
        If _profilsSuccessifsBanc.Count = 0 Then
            Return "Profils successifs : aucun (étalonnage inchangé pendant le match, ou match archivé avant le 24/10)."
        End If
        Return String.Format("Profils successifs : {0} copie(s) datée(s) — ", _profilsSuccessifsBanc.Count) &
               String.Join(", ", _profilsSuccessifsBanc.Select(Function(p) p.Item1.ToString("HH:mm:ss"))) &
               " ; chaque photo est relue avec le profil en vigueur à son heure."
    End Function

    ''' <summary>
    ''' Needs the list from ChargerProfilsSuccessifsBanc and a bench profile set by
    ''' UtiliserProfilArchivePourBanc; otherwise it returns "" and loads nothing.
    ''' </summary>
    Private Function ChangerProfilBancPourPhoto(fichierPhoto As String) As String
        If _profilsSuccessifsBanc.Count = 0 OrElse String.IsNullOrEmpty(_cheminProfilBanc) Then
            Return ""
        End If
        ' Takes the first yyyyMMdd_HHmmss group in the photo name. Without a valid one, the
        ' profile is left as it is.
        Dim m As Match = Regex.Match(fichierPhoto, "(\d{8}_\d{6})")
        Dim heurePhoto As DateTime
        If Not m.Success OrElse Not DateTime.TryParseExact(m.Groups(1).Value, FormatDateCopieProfil, CultureInfo.InvariantCulture, DateTimeStyles.None, heurePhoto) Then
            Return ""
        End If
        Dim profil As String = _profilDebutBanc
        Dim heureProfil As DateTime? = Nothing
        ' Example: copies at 14:10 and 15:30. A photo at 15:00 gets the 14:10 copy, and a photo at
        ' 13:00 gets the start profile.
        For Each copie As (DateTime, String) In _profilsSuccessifsBanc
            If copie.Item1 <= heurePhoto Then
                profil = copie.Item2
                heureProfil = copie.Item1
            End If
        Next
        ' No reload when the chosen profile is already loaded; paths are compared
        ' case-insensitively.
        If String.Equals(profil, _cheminProfilBanc, StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If
        Try
            ' On a failed load the previous profile is reloaded, so the model and
            ' _cheminProfilBanc stay in step.
            If Not _warpCalibration.LoadModel(profil) Then
                _warpCalibration.LoadModel(_cheminProfilBanc)
                Return String.Format("         profil : {0} illisible — profil précédent gardé.", Path.GetFileName(profil))
            End If
            ' The capture module is reconfigured before the path is recorded, and only after a
            ' successful load.
            ModuleCapture.ConfigurerDepuisProfil(_warpCalibration)
            _cheminProfilBanc = profil
            Return String.Format("         profil : {0} à partir de cette photo", Path.GetFileName(profil)) &
                   If(heureProfil.HasValue, String.Format(" (étalonnage modifié en match à {0:HH:mm:ss}).", heureProfil.Value), " (profil du début).")
        Catch ex As Exception
            Try
                _warpCalibration.LoadModel(_cheminProfilBanc)
            Catch
            End Try
            Return String.Format("         profil : {0} non chargé ({1}) — profil précédent gardé.", Path.GetFileName(profil), ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same choice as CheminProfilAnalyse: the bench profile if one is loaded, otherwise the
    ''' current stored profile.
    ''' </summary>
    Private Function CheminProfilReferenceLogo() As String
        If Not String.IsNullOrEmpty(_cheminProfilBanc) Then
            Return _cheminProfilBanc
        End If
        Return CalibrationProfileStore.GetCurrentProfilePath()
    End Function

    ''' <summary>
    ''' Builds one report line on the logo reference. Checks run in order: logo on the board,
    ''' reference file present, reference valid for the profile, then its date. Any exception gives
    ''' an "unknown state" line.
    ''' </summary>
    Private Function LigneReferenceLogoBanc() As String
        _referenceLogoDernierMessage = ""
        Try
            If _warpCalibration Is Nothing OrElse Not _warpCalibration.PlateauAvecLogo Then
                Return "Référence du logo : sans objet (plateau sans logo dans l'étalonnage du match)."
            End If
            Dim profil As String = CheminProfilReferenceLogo()
            Dim profilDuMatch As Boolean = Not String.IsNullOrEmpty(_cheminProfilBanc)
            Dim cheminReference As String = WarpCalibration.CheminReferenceLogo(profil)
            Dim origine As String = If(profilDuMatch, "celle du match (Profil\ du dossier)", "ACTUELLE (profil actuel)")
            If Not File.Exists(cheminReference) Then
                Return String.Format("Référence du logo : ABSENTE ({0}, « {1} » introuvable) — dés cherchés sans ", origine, Path.GetFileName(cheminReference)) &
                       "référence, alors que le match en avait sans doute une : lectures des dés possiblement différentes du match."
            End If
            ' A reference that exists but does not fit the loaded profile's geometry is reported
            ' as stale.
            If Not _warpCalibration.ReferenceLogoValide(profil) Then
                Return String.Format("Référence du logo : {0}, PÉRIMÉE (autre géométrie que le profil chargé) — dés cherchés sans référence : ", origine) &
                       "lectures des dés possiblement différentes du match."
            End If
            Return String.Format("Référence du logo : {0}, du {1:dd/MM/yyyy HH:mm}", origine, _warpCalibration.ReferenceLogoDate) &
                   If(profilDuMatch, " (en match, reprise à chaque début de manche ; ici celle de l'archive).", ".")
        Catch ex As Exception
            Return "Référence du logo : état inconnu (" & ex.Message & ")."
        End Try
    End Function

    Private Function CheminProfilAnalyse() As String
        If Not String.IsNullOrEmpty(_cheminProfilBanc) Then
            Return _cheminProfilBanc
        End If
        Return CalibrationProfileStore.GetCurrentProfilePath()
    End Function

    ''' <summary>
    ''' Clears _cheminProfilBanc first, so every path that does not load the match profile leaves
    ''' the current profile in use.
    ''' </summary>
    Private Function UtiliserProfilArchivePourBanc(dossier As String) As String
        _cheminProfilBanc = Nothing
        Dim profilActuel As String = CalibrationProfileStore.GetCurrentProfilePath()
        If String.IsNullOrEmpty(profilActuel) Then
            Return "Profil d'étalonnage : ACTUEL (profil du match non utilisé)."
        End If
        ' The match copy is looked up under the current profile's file name in the folder's Profil
        ' subfolder.
        Dim profilMatch As String = Path.Combine(dossier, "Profil", Path.GetFileName(profilActuel))
        If Not File.Exists(profilMatch) Then
            Return "Profil d'étalonnage : ACTUEL (pas de Profil\ dans ce dossier) — si l'étalonnage a changé depuis le match (téléphone remis, cadres déplacés), les lectures peuvent différer du match."
        End If
        Try
            If Not _warpCalibration.LoadModel(profilMatch) Then
                _warpCalibration.LoadModel(profilActuel)
                Return "Profil d'étalonnage : ACTUEL (profil du match illisible)."
            End If
            ModuleCapture.ConfigurerDepuisProfil(_warpCalibration)
            _cheminProfilBanc = profilMatch
            Dim identique As Boolean = False
            Try
                ' Byte-for-byte text comparison, only for the report; an unreadable file counts as
                ' different.
                identique = File.ReadAllText(profilMatch) = File.ReadAllText(profilActuel)
            Catch
            End Try
            Return "Profil d'étalonnage : celui du match (Profil\" & Path.GetFileName(profilMatch) & ")" &
                   If(identique, " — identique au profil actuel.", " — différent du profil actuel (étalonnage refait depuis le match).")
        Catch ex As Exception
            ' After an exception, the current profile is reloaded and any error during that reload
            ' is ignored.
            _cheminProfilBanc = Nothing
            Try
                _warpCalibration.LoadModel(profilActuel)
            Catch
            End Try
            Return "Profil d'étalonnage : ACTUEL (profil du match non chargé : " & ex.Message & ")."
        End Try
    End Function

    ''' <summary>
    ''' Clears the successive-copy state. It reloads the current profile only when the bench had
    ''' switched to another one, and ignores any load error.
    ''' </summary>
    Private Sub RestaurerProfilApresBanc()
        _profilsSuccessifsBanc = New List(Of (DateTime, String))
        _profilDebutBanc = Nothing
        If Not String.IsNullOrEmpty(_cheminProfilBanc) Then
            _cheminProfilBanc = Nothing
            Try
                If _warpCalibration.LoadModel(CalibrationProfileStore.GetCurrentProfilePath()) Then
                    ModuleCapture.ConfigurerDepuisProfil(_warpCalibration)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Entrée « Banc d'essai… » posée après l'étalonnage du plateau, comme le contrôle de départ ;
    ''' DeplacerMenusEtalonnageVersOutils la range ensuite dans les outils.
    ''' </summary>
    Private Sub AjouterMenuBancEssai()
        ' Inserted right after the board calibration item. If that item has no menu item as owner,
        ' nothing is added.
        Dim menuParent As ToolStripMenuItem = TryCast(EtalonagePlateauToolStripMenuItem.OwnerItem, ToolStripMenuItem)
        If menuParent IsNot Nothing Then
            Dim menuBanc As New ToolStripMenuItem(Traduction.Tr("frmMatch.mnuBancEssai", "Banc d'essai…")) With {.Name = "mnuBancEssai"}
            AddHandler menuBanc.Click, AddressOf BancEssai_Click
            menuParent.DropDownItems.Insert(menuParent.DropDownItems.IndexOf(EtalonagePlateauToolStripMenuItem) + 1, menuBanc)
        End If
    End Sub

    ''' <summary>
    ''' Dice are passed in the step's order; NotationBanc puts the higher one first.
    ''' </summary>
    Private Function NotationEtapeBanc(e As EtapeRattrapage) As String
        Dim resultat As New ResultatEtatApplicatif With {
            .DesJoues = New List(Of Integer) From {e.De1, e.De2},
            .Coups = New List(Of CoupApplicatif)(e.Coups)
        }
        Return NotationBanc(resultat, JoueurDepuisCouleurInterne(e.Couleur))
    End Function

    Private Function NotationBanc(resultat As ResultatEtatApplicatif, joueur As BackgammonTypes.PlayerColor) As String
        Dim des As List(Of Integer) = If(resultat.DesJoues, New List(Of Integer))
        ' Dice {3,5} give "53". With fewer than two dice, the values are simply joined.
        Dim jet As String = If(des.Count >= 2, String.Format("{0}{1}", Math.Max(des(0), des(1)), Math.Min(des(0), des(1))), String.Join(Of Integer)("", des))
        If resultat.Coups Is Nothing OrElse resultat.Coups.Count = 0 Then
            ' A result with no moves gives, for example, "53: Cannot Move".
            Return jet & ": Cannot Move"
        End If
        Dim coups As New List(Of String)
        ' The move manager's current player is switched to the given player while the moves are
        ' formatted, then restored in Finally even if formatting throws.
        Dim joueurAvant As BackgammonTypes.PlayerColor = _moveManager.CurrentPlayer
        Try
            _moveManager.SetCurrentPlayer(joueur)
            For Each coup As CoupApplicatif In resultat.Coups
                coups.Add(FormatMove(NumeroPourMoveManager(coup.Source), NumeroPourMoveManager(coup.Destination), coup.Prise))
            Next
        Finally
            _moveManager.SetCurrentPlayer(joueurAvant)
        End Try
        Return jet & ": " & String.Join(" ", coups)
    End Function

End Class
