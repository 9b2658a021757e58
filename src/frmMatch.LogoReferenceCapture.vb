' Supports a dice-reading test bench and a saved reference image of the board logo, all in the
' warped board image. The bench helpers parse and format dice readings, compare them with the true
' roll, match photos against patterns from a folder file, and merge true moves from .mat archives
' by priority. GetDetectionZone maps point numbers to calibration rectangles, and both
' ConstruireRegionsSlotsOccupes and EnregistrerReferenceLogo turn stack slots into pixel
' rectangles through it. EnregistrerReferenceLogo writes the reference as a BGRA image whose alpha
' is the usable-pixel mask and stamps the calibration. ObtenirReferenceLogo refuses that file when
' ReferenceLogoValide fails, and otherwise serves it from a cache shared under a lock.
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>Vrai quand un banc d'essai est en cours d'exécution.</summary>
    Private _bancEssaiActif As Boolean

    ''' <summary>Surface minimale (en pixels) pour qu'une référence du logo soit enregistrée.</summary>
    Private Const PixelsMinReferenceLogo As Integer = 2000

    Private Const DilatationDifferenceReferenceLogo As Integer = 19

    ''' <summary>
    ''' Cached logo reference owned by the form; it is replaced and disposed only under
    ''' _verrouReferenceLogo, and callers only ever receive clones of it.
    ''' </summary>
    Private _referenceLogo As Mat
    ''' <summary>
    ''' Path plus last write time in ticks of the file loaded into _referenceLogo, so rewriting the
    ''' file forces a reload on the next call.
    ''' </summary>
    Private _referenceLogoCle As String
    Private ReadOnly _verrouReferenceLogo As Object

    Private Const MotifFichierMatArchive As String = "*.mat"

    ''' <summary>
    ''' Stack counts indexed by point number (index 0 is not read); when set,
    ''' ConstruireRegionsSlotsOccupes uses it instead of the live board.
    ''' </summary>
    Private _slotsOccupesDepartPourDes() As Integer

    ''' <summary>
    ''' Internal colour of the side to move; a value above zero lets ConstruireRegionsSlotsOccupes
    ''' leave one slot unmasked on that side's stacks.
    ''' </summary>
    Private _couleurAuTraitPourSlotsDes As Integer

    ''' <summary>
    ''' Parses a reading in the form TexteDesBanc writes, "3-5 + 2 « 1 » douteux", into the dice
    ''' read and the count of doubtful ones; for example "6 + 2 « 1 » douteux" gives ([6], 2).
    ''' </summary>
    Private Shared Function LireDesLusBanc(texte As String) As (List(Of Integer), Integer)
        Dim des As New List(Of Integer)
        Dim unsDouteux As Integer = 0
        ' A blank text or a lone "-" means nothing was read, so the doubtful count is zero as
        ' well.
        If String.IsNullOrWhiteSpace(texte) OrElse texte.Trim() = "-" Then
            Return (des, 0)
        End If
        Dim parties As String() = texte.Split(New String() {" + "}, StringSplitOptions.None)
        ' "aucun" as the first part yields no dice, but a doubtful count after " + " is still
        ' read.
        If Not parties(0).Trim().StartsWith("aucun", StringComparison.OrdinalIgnoreCase) Then
            For Each morceau As String In parties(0).Split("-"c)
                Dim valeur As Integer
                ' Pieces that are not numbers from 1 to 6 are dropped silently, so "3-x-7" yields
                ' [3].
                If Integer.TryParse(morceau.Trim(), valeur) AndAlso valeur >= 1 AndAlso valeur <= 6 Then
                    des.Add(valeur)
                End If
            Next
        End If
        If parties.Length > 1 Then
            Dim resultat As Match = Regex.Match(parties(1), "^\s*(\d+)")
            If resultat.Success Then
                unsDouteux = Integer.Parse(resultat.Groups(1).Value)
            End If
        End If
        Return (des, unsDouteux)
    End Function

    ''' <summary>
    ''' Lists the mismatched (true, read) pairs between the roll and a reading, or Nothing when
    ''' fewer than two dice can be formed. Only the first two dice count, and doubtful ones are used
    ''' as 1s. Example: true (3,5), read [5] with one doubtful gives read [5,1]; the 5s cancel and
    ''' [(3,1)] remains. An empty list means the reading matches.
    ''' </summary>
    Private Shared Function EcartsDesBanc(jetVrai As (Integer, Integer), des As List(Of Integer), unsDouteux As Integer) As List(Of (Integer, Integer))
        Dim lus As New List(Of Integer)(des.Take(2))
        Dim reste As Integer = unsDouteux
        ' Doubtful dice fill only the places left empty, so ([2,4], 3) still compares [2,4].
        While lus.Count < 2 AndAlso reste > 0
            lus.Add(1)
            reste -= 1
        End While
        If lus.Count < 2 Then
            Return Nothing
        End If
        Dim vrais As New List(Of Integer) From {jetVrai.Item1, jetVrai.Item2}
        Dim restantsLus As New List(Of Integer)(lus)
        ' Iterates over a copy because vrais is modified in the loop; Remove drops one occurrence
        ' only. With a double, true (4,4) and read [4,2], one 4 cancels and [(4,2)] remains.
        For Each valeur As Integer In New List(Of Integer)(vrais)
            If restantsLus.Contains(valeur) Then
                restantsLus.Remove(valeur)
                vrais.Remove(valeur)
            End If
        Next
        ' Sorting both remainders pairs the smallest true die with the smallest read die, so the
        ' result does not depend on die order.
        vrais.Sort()
        restantsLus.Sort()
        Dim ecarts As New List(Of (Integer, Integer))
        For i As Integer = 0 To Math.Min(vrais.Count, restantsLus.Count) - 1
            ecarts.Add((vrais(i), restantsLus(i)))
        Next
        Return ecarts
    End Function

    Private Shared Function TexteDesBanc(jetVrai As (Integer, Integer), lecture As (List(Of Integer), Integer), ecarts As List(Of (Integer, Integer)), etat As EtatDesBanc) As String
        ' Rebuilds the reading in exactly the format LireDesLusBanc parses, so the text can be
        ' read back into the same dice and doubtful count.
        Dim lus As String = If(lecture.Item1.Count = 0, "aucun", String.Join("-", lecture.Item1)) & If(lecture.Item2 > 0, String.Format(" + {0} « 1 » douteux", lecture.Item2), "")
        Select Case etat
            Case EtatDesBanc.Inconnu
                Return String.Format("dés lus {0}, jet vrai inconnu", lus)
            Case EtatDesBanc.Illisibles
                Return String.Format("dés illisibles (lus {0}), vrai {1}{2}", lus, jetVrai.Item1, jetVrai.Item2)
            Case EtatDesBanc.Justes
                Return String.Format("dés justes ({0}{1})", jetVrai.Item1, jetVrai.Item2)
            ' Remaining states report every mismatch, so ecarts must not be Nothing when this
            ' branch is reached.
            Case Else
                Return String.Format("dés lus {0}, vrai {1}{2} : ", lus, jetVrai.Item1, jetVrai.Item2) & String.Join(", ", ecarts.Select(Function(x) String.Format("{0} lu {1}", x.Item1, x.Item2)))
        End Select
    End Function

    ''' <summary>
    ''' True when any pattern occurs, ignoring case, in the photo's file name or time text; a
    ''' Nothing list matches no photo.
    ''' </summary>
    Private Shared Function EstPhotoProvoquee(photo As PhotoBanc, provoques As List(Of String)) As Boolean
        If provoques Is Nothing Then
            Return False
        End If
        For Each motif As String In provoques
            If photo.Fichier.IndexOf(motif, StringComparison.OrdinalIgnoreCase) >= 0 OrElse photo.Heure.IndexOf(motif, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Reads the pattern file from the folder, dropping everything after "#" and any trimmed line
    ''' shorter than five characters, so short fragments never become patterns. A missing or
    ''' unreadable file yields an empty list.
    ''' </summary>
    Private Shared Function LireDifferesProvoques(dossier As String) As List(Of String)
        Dim motifs As New List(Of String)
        Dim chemin As String = Path.Combine(dossier, NomFichierDifferesProvoques)
        If Not File.Exists(chemin) Then
            Return motifs
        End If
        Try
            For Each ligne As String In File.ReadAllLines(chemin, System.Text.Encoding.UTF8)
                Dim diese As Integer = ligne.IndexOf("#"c)
                If diese >= 0 Then
                    ligne = ligne.Substring(0, diese)
                End If
                ligne = ligne.Trim()
                If ligne.Length >= 5 Then
                    motifs.Add(ligne)
                End If
            Next
        Catch ex As Exception
        End Try
        Return motifs
    End Function

    ''' <summary>
    ''' Merges true moves from every readable .mat file under the folder and returns them with a
    ''' summary line for the report. The files are read in priority order: root files whose name
    ''' contains "corrige", then files in Differe_* subfolders, then the other root files, each
    ''' group newest first. Files that fail to read are skipped.
    ''' </summary>
    Private Shared Function LireMatReferenceCauses(dossier As String) As (Dictionary(Of String, String), String)
        Dim coups As New Dictionary(Of String, String)
        Dim fichiers As New List(Of String)
        Try
            Dim racine As String() = Directory.GetFiles(dossier, MotifFichierMatArchive)
            Dim estCorrige As Func(Of String, Boolean) = Function(f) Path.GetFileName(f).IndexOf("corrige", StringComparison.OrdinalIgnoreCase) >= 0
            fichiers.AddRange(racine.Where(estCorrige).OrderByDescending(Function(f) File.GetLastWriteTime(f)))
            Dim differes As IEnumerable(Of String) = Directory.GetDirectories(dossier, "Differe_*").SelectMany(Function(d) Directory.GetFiles(d, MotifFichierMatArchive))
            fichiers.AddRange(differes.OrderByDescending(Function(f) File.GetLastWriteTime(f)))
            fichiers.AddRange(racine.Where(Function(f) Not estCorrige(f)).OrderByDescending(Function(f) File.GetLastWriteTime(f)))
        Catch ex As Exception
            ' If the folder cannot be listed, no file is read and the message carries the
            ' exception text.
            Return (coups, "Coup vrai (cause des décrochages) : .mat illisibles (" & ex.Message & ").")
        End Try
        Dim lus As New List(Of String)
        For Each fichier As String In fichiers
            Dim coupsFichier As Dictionary(Of String, String)
            Try
                coupsFichier = LireMatBanc(fichier)
            Catch ex As Exception
                Continue For
            End Try
            ' Records the path relative to the folder; GetFiles returns paths that begin with the
            ' folder string given, so the Substring is aligned.
            lus.Add(fichier.Substring(dossier.Length).TrimStart("\"c, "/"c))
            For Each paire As KeyValuePair(Of String, String) In coupsFichier
                Dim existant As String = Nothing
                ' AndAlso binds tighter than OrElse here. A key is taken when it is new, or when
                ' the stored move contains "????" and this file's move does not; otherwise the
                ' earlier, higher-priority file keeps it.
                If Not coups.TryGetValue(paire.Key, existant) OrElse existant.Contains("????") AndAlso Not paire.Value.Contains("????") Then
                    coups(paire.Key) = paire.Value
                End If
            Next
        Next
        ' Moves still holding "????" after the merge are counted for the summary as unknown
        ' causes.
        Dim inconnus As Integer = coups.Values.Where(Function(v) v.Contains("????")).Count()
        If lus.Count = 0 Then
            Return (coups, "Coup vrai (cause des décrochages) : aucun .mat — coups pris dans le .xgid (« ???? » non retraités).")
        End If
        Return (coups, String.Format("Coup vrai (cause des décrochages) : {0}", String.Join(", ", lus)) & If(inconnus > 0, String.Format(" ; {0} coup(s) encore « ???? » (cause INCONNUE).", inconnus), " ; aucun « ???? »."))
    End Function

    ''' <summary>
    ''' Maps point 1–24 to a calibration rectangle. Points 1–12 use odd indices and 13–24 even ones.
    ''' Point 1 gives right 11, point 6 gives right 1, point 7 gives left 11, point 13 gives left 0,
    ''' and point 24 gives right 10. Any other number throws.
    ''' </summary>
    Private Function GetDetectionZone(numero As Integer) As WarpRectangle
        Select Case numero
            Case 1 To 6
                Dim index As Integer = 13 - numero * 2
                Return _warpCalibration.RightRectangles(index)
            Case 7 To 12
                Dim index As Integer = 25 - numero * 2
                Return _warpCalibration.LeftRectangles(index)
            Case 13 To 18
                Dim index As Integer = (numero - 13) * 2
                Return _warpCalibration.LeftRectangles(index)
            Case 19 To 24
                Dim index As Integer = (numero - 19) * 2
                Return _warpCalibration.RightRectangles(index)
            Case Else
                Throw New ArgumentOutOfRangeException("numero")
        End Select
    End Function

    ''' <summary>
    ''' Builds one square pixel rectangle per checker slot to mask, at most five per point, clipped
    ''' to the image. Counts come from the start snapshot when set, otherwise from the live board.
    ''' It returns an empty list when neither source exists, when the image size is not positive, or
    ''' when the calibration slot height is not positive.
    ''' </summary>
    Private Function ConstruireRegionsSlotsOccupes(imageWidth As Integer, imageHeight As Integer) As List(Of OccupiedSlotRegion)
        Dim regions As New List(Of OccupiedSlotRegion)
        Dim slotsDepart As Integer() = _slotsOccupesDepartPourDes
        ' AndAlso binds tighter than OrElse, so this reads as (no board and no snapshot) or an
        ' invalid image size.
        If _boardManager Is Nothing AndAlso slotsDepart Is Nothing OrElse (imageWidth <= 0 OrElse imageHeight <= 0) Then
            Return regions
        End If
        If _warpCalibration.SlotHeight <= 0 Then
            Return regions
        End If
        Dim limites As New Rect(0, 0, imageWidth, imageHeight)
        For numero As Integer = 1 To 24
            Dim occupes As Integer
            Dim pile As CheckerStack = If(slotsDepart Is Nothing, _boardManager.GetPointCounts(ZoneJeuCamera(numero)), Nothing)
            If slotsDepart IsNot Nothing Then
                ' Points past the end of the snapshot array count as empty.
                occupes = If(numero < slotsDepart.Length, slotsDepart(numero), 0)
            Else
                occupes = pile.WhiteCount + pile.BlackCount
            End If
            Dim aMasquer As Integer = Math.Min(5, occupes)
            ' With live counts only: when every checker on a point of one to five belongs to the
            ' side to move, one slot fewer is masked, so the outermost checker of that stack stays
            ' visible.
            If slotsDepart Is Nothing AndAlso _couleurAuTraitPourSlotsDes > 0 AndAlso occupes >= 1 AndAlso occupes <= 5 Then
                Dim joueur As PlayerColor = JoueurDepuisCouleurInterne(_couleurAuTraitPourSlotsDes)
                If joueur = PlayerColor.White AndAlso pile.WhiteCount = occupes OrElse joueur = PlayerColor.Black AndAlso pile.BlackCount = occupes Then
                    aMasquer = occupes - 1
                End If
            End If
            If aMasquer > 0 Then
                Dim zone As WarpRectangle = GetDetectionZone(numero)
                Dim xMin As Integer = CInt(Math.Min(Math.Min(zone.P1.X, zone.P2.X), Math.Min(zone.P3.X, zone.P4.X)))
                Dim xMax As Integer = CInt(Math.Max(Math.Max(zone.P1.X, zone.P2.X), Math.Max(zone.P3.X, zone.P4.X)))
                Dim yMin As Integer = CInt(Math.Min(Math.Min(zone.P1.Y, zone.P2.Y), Math.Min(zone.P3.Y, zone.P4.Y)))
                Dim yMax As Integer = CInt(Math.Max(Math.Max(zone.P1.Y, zone.P2.Y), Math.Max(zone.P3.Y, zone.P4.Y)))
                ' Points 13–24 stack downward from the top of their zone, points 1–12 upward from
                ' the bottom.
                Dim depuisHaut As Boolean = numero > 12
                Dim hauteurSlot As Integer = CInt(_warpCalibration.HauteurSlotZone(numero))
                If hauteurSlot > 0 Then
                    For slot As Integer = 0 To aMasquer - 1
                        Dim ySlot As Integer
                        If depuisHaut Then
                            ySlot = yMin + slot * hauteurSlot
                        Else
                            ySlot = yMax - (slot + 1) * hauteurSlot
                        End If
                        ' The slot is square, with the side equal to the slot height but no wider
                        ' than the zone, and centred in it. Example: zone x 100–160, y 400–700,
                        ' height 50, point 5, slot 0 gives Rect(105, 650, 50, 50), and slot 1
                        ' starts at y 600.
                        Dim largeurSlot As Integer = Math.Min(hauteurSlot, xMax - xMin)
                        Dim centreX As Integer = (xMin + xMax) \ 2
                        Dim zoneSlot As New Rect(centreX - largeurSlot \ 2, ySlot, largeurSlot, hauteurSlot)
                        zoneSlot = zoneSlot.Intersect(limites)
                        If zoneSlot.Width > 0 AndAlso zoneSlot.Height > 0 Then
                            regions.Add(New OccupiedSlotRegion With {.PointNumber = numero, .SlotNumber = slot, .Bounds = zoneSlot})
                        End If
                    Next
                End If
            End If
        Next
        Return regions
    End Function

    ''' <summary>
    ''' Returns a private clone of the logo reference when the calibration has a logo, the file
    ''' exists, ReferenceLogoValide passes, and the image is four-channel and matches the warp size.
    ''' Otherwise it returns Nothing. Each outcome leaves a status text in
    ''' _referenceLogoDernierMessage.
    ''' </summary>
    Private Function ObtenirReferenceLogo(largeur As Integer, hauteur As Integer) As Mat
        Dim profil As String = CheminProfilReferenceLogo()
        Dim chemin As String = WarpCalibration.CheminReferenceLogo(profil)
        Dim message As String = ""
        Try
            If _warpCalibration Is Nothing OrElse Not _warpCalibration.PlateauAvecLogo Then
                message = "plateau sans logo (étalonnage) : recherche des dés sans référence."
                Return Nothing
            End If
            If Not File.Exists(chemin) Then
                message = "aucune référence du logo (prise à la prochaine vérification de départ) : recherche des dés sans référence."
                Return Nothing
            End If
            If Not _warpCalibration.ReferenceLogoValide(profil) Then
                message = "référence du logo périmée (warp ou zones du logo modifiés depuis) : ignorée jusqu'à la prochaine vérification de départ."
                Return Nothing
            End If
            ' The key changes whenever the file is rewritten, which forces a reload; an unreadable
            ' file keeps its key and is not read again until its write time changes.
            Dim cle As String = chemin & "|" & File.GetLastWriteTimeUtc(chemin).Ticks.ToString()
            SyncLock _verrouReferenceLogo
                If _referenceLogo Is Nothing OrElse cle <> _referenceLogoCle Then
                    _referenceLogo?.Dispose()
                    ' Unchanged keeps the alpha channel that EnregistrerReferenceLogo stores as
                    ' the usable-pixel mask; without it the four-channel check would reject the
                    ' file.
                    _referenceLogo = Cv2.ImRead(chemin, ImreadModes.Unchanged)
                    _referenceLogoCle = cle
                End If
                If _referenceLogo Is Nothing OrElse _referenceLogo.Empty() OrElse _referenceLogo.Channels() <> 4 Then
                    message = "référence du logo illisible : ignorée."
                    Return Nothing
                End If
                If _referenceLogo.Width <> largeur OrElse _referenceLogo.Height <> hauteur Then
                    message = String.Format("référence du logo {0}x{1}, warp {2}x{3} : ignorée.", _referenceLogo.Width, _referenceLogo.Height, largeur, hauteur)
                    Return Nothing
                End If
                message = String.Format("référence du logo du {0:dd/MM/yyyy HH:mm} utilisée.", _warpCalibration.ReferenceLogoDate)
                ' Cloning lets the caller dispose its copy while the cached Mat may later be
                ' disposed by another call under the lock.
                Return _referenceLogo.Clone()
            End SyncLock
        Finally
            ' The finally block runs on every return path, so the status text always reflects the
            ' last decision.
            If message <> _referenceLogoDernierMessage Then
                _referenceLogoDernierMessage = message
            End If
        End Try
    End Function

    ''' <summary>
    ''' Exporte les zones du logo dans la même perspective que la photo redressée
    ''' <paramref name="image"/> (repère du warp), avec la taille et la géométrie de l'étalonnage
    ''' qui les situent. Sans logo dans l'étalonnage, rien n'est écrit.
    ''' </summary>
    Private Sub ExporterLogoMemePerspective(image As String, fichierJson As String)
        If _warpCalibration Is Nothing OrElse Not _warpCalibration.PlateauAvecLogo Then Return
        Try
            ' Each logo zone becomes an [x, y, width, height] array in warp coordinates; with the
            ' warp size and geometry signature, the export can be checked against the calibration
            ' that produced it.
            Dim zones = Enumerable.Range(0, WarpCalibration.NombreZonesLogo).Select(Function(k) _warpCalibration.ZoneLogo(k)).Select(Function(r) New Single() {r.X, r.Y, r.Width, r.Height}).ToArray()
            Dim export = New With {.Image = image, .Horodatage = DateTime.Now, .WarpWidth = _warpCalibration.WarpWidth,
                                   .WarpHeight = _warpCalibration.WarpHeight, .Geometrie = _warpCalibration.SignatureGeometrie(), .ZonesLogo = zones}
            File.WriteAllText(fichierJson, JsonSerializer.Serialize(export, New JsonSerializerOptions With {.WriteIndented = True}))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub EnregistrerReferenceLogo(warpFileName As String, zones As List(Of CheckerDetector.ZoneDetectionResult))
        ' Nothing is recorded while a test bench runs or when the calibration has no logo; all
        ' errors, including I/O errors, are swallowed.
        If _warpCalibration IsNot Nothing AndAlso _warpCalibration.PlateauAvecLogo AndAlso Not _bancEssaiActif Then
            Try
                Using warp As Mat = LireWarp(warpFileName)
                    ' The warp must be a three-channel colour image, since its three channels
                    ' become the BGR part of the reference.
                    If warp Is Nothing OrElse warp.Empty() OrElse warp.Channels() <> 3 Then
                        Return
                    End If
                    Dim limites As New Rect(0, 0, warp.Cols, warp.Rows)
                    Using masque As New Mat(warp.Rows, warp.Cols, MatType.CV_8UC1, Scalar.All(0))
                        ' Starts from a mask that is white over logo zones 0 and 1 only, clipped
                        ' to the image.
                        For indexZone As Integer = 0 To 1
                            Dim zoneLogo As RectangleF = _warpCalibration.ZoneLogo(indexZone)
                            Dim rectLogo As Rect = New Rect(CInt(Math.Floor(zoneLogo.Left)), CInt(Math.Floor(zoneLogo.Top)), CInt(Math.Ceiling(zoneLogo.Width)), CInt(Math.Ceiling(zoneLogo.Height))).Intersect(limites)
                            If rectLogo.Width > 0 AndAlso rectLogo.Height > 0 Then
                                Using sousMasque As New Mat(masque, rectLogo)
                                    sousMasque.SetTo(Scalar.All(255))
                                End Using
                            End If
                        Next
                        Dim slotsMasques As Integer = 0
                        If zones IsNot Nothing Then
                            For Each zone As CheckerDetector.ZoneDetectionResult In zones
                                If zone.NumeroZone >= 1 AndAlso zone.NumeroZone <= 24 Then
                                    Dim rectZone As WarpRectangle = GetDetectionZone(zone.NumeroZone)
                                    Dim xMin As Double = Math.Min(Math.Min(rectZone.P1.X, rectZone.P2.X), Math.Min(rectZone.P3.X, rectZone.P4.X))
                                    Dim xMax As Double = Math.Max(Math.Max(rectZone.P1.X, rectZone.P2.X), Math.Max(rectZone.P3.X, rectZone.P4.X))
                                    Dim yMin As Double = Math.Min(Math.Min(rectZone.P1.Y, rectZone.P2.Y), Math.Min(rectZone.P3.Y, rectZone.P4.Y))
                                    Dim yMax As Double = Math.Max(Math.Max(rectZone.P1.Y, rectZone.P2.Y), Math.Max(rectZone.P3.Y, rectZone.P4.Y))
                                    Dim hauteurSlot As Double = _warpCalibration.HauteurSlotZone(zone.NumeroZone)
                                    Dim marge As Double = 0.25 * hauteurSlot
                                    For slot As Integer = 0 To zone.Slots.Count - 1
                                        Dim resultatSlot As CheckerDetector.SlotDetectionResult = zone.Slots(slot)
                                        ' Slots in states 1, 2 or 3, or holding a circle of
                                        ' unknown colour, are cleared from the mask over the full
                                        ' zone width plus a margin of a quarter slot on every
                                        ' side. Example: slot height 40 gives a margin of 10, so
                                        ' the cleared rect is 20 wider than the zone and 60 tall.
                                        If resultatSlot.Etat = 1 OrElse resultatSlot.Etat = 2 OrElse resultatSlot.Etat = 3 OrElse resultatSlot.CercleCouleurInconnue Then
                                            Dim ySlot As Double = If(zone.NumeroZone > 12, yMin + slot * hauteurSlot, yMax - (slot + 1) * hauteurSlot)
                                            Dim rectSlot As Rect = New Rect(CInt(xMin - marge), CInt(ySlot - marge), CInt(xMax - xMin + 2 * marge), CInt(hauteurSlot + 2 * marge)).Intersect(limites)
                                            If rectSlot.Width > 0 AndAlso rectSlot.Height > 0 Then
                                                Using sousMasque As New Mat(masque, rectSlot)
                                                    sousMasque.SetTo(Scalar.All(0))
                                                End Using
                                                slotsMasques += 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                        ' Any further change this makes to the mask happens before the pixel
                        ' count, so it also counts against the minimum area.
                        RetirerObjetsPosesDeLaReferenceLogo(warp, masque)
                        ' Too few usable pixels means no file is written, and the calibration
                        ' stamp is left unchanged.
                        If Cv2.CountNonZero(masque) < PixelsMinReferenceLogo Then
                            Return
                        End If
                        Dim chemin As String = WarpCalibration.CheminReferenceLogo(CalibrationProfileStore.GetCurrentProfilePath())
                        Dim dossier As String = Path.GetDirectoryName(chemin)
                        If Not String.IsNullOrEmpty(dossier) Then
                            Directory.CreateDirectory(dossier)
                        End If
                        Dim canaux As Mat() = Cv2.Split(warp)
                        Try
                            Using referenceBgra As New Mat()
                                ' The mask becomes the alpha channel, which is why
                                ' ObtenirReferenceLogo insists on four channels.
                                Cv2.Merge(New Mat() {canaux(0), canaux(1), canaux(2), masque}, referenceBgra)
                                Cv2.ImWrite(chemin, referenceBgra)
                            End Using
                        Finally
                            For Each canal As Mat In canaux
                                canal.Dispose()
                            Next
                        End Try
                        ' Stamping the signature and date and then saving the calibration is what
                        ' ReferenceLogoValide and the "utilisée" message in ObtenirReferenceLogo
                        ' read later.
                        _warpCalibration.ReferenceLogoSignature = _warpCalibration.SignatureReferenceLogo()
                        _warpCalibration.ReferenceLogoDate = DateTime.Now
                        _warpCalibration.AutoSaveCalibration()
                    End Using
                End Using
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
