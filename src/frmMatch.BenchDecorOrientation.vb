' Supports bench-folder runs: it picks the board orientation and the white-colour setting by
' scoring photos against recorded XGID positions, swaps the current décor for a profile archived
' in the bench folder, and saves and restores the live analysis state around the run. It also lays
' the steps of the best beam path onto the entered moves as proposals. Décor fields are changed
' only under _verrouDecor, and the before-move photo fields only under _verrouPhotoAvantCoup.
' RestaurerDecorApresBanc undoes UtiliserDecorArchivePourBanc, and RestaurerEtatApresBanc reads
' back, by position, the array built by SauvegarderEtatPourBanc.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

Partial Class frmMatch
    Inherits System.Windows.Forms.Form

    ' Décor courant mis de côté le temps d'un dossier de banc, rétabli ensuite.
    Private _referenceDecorAvantBanc As ReferenceDecor
    Private _qualificationDecorAvantBanc As QualificationDecor
    ''' <summary>
    ''' Set to True only by UtiliserDecorArchivePourBanc. RestaurerDecorApresBanc returns at once
    ''' while it is False, so a restore with no prior swap leaves the current décor untouched.
    ''' </summary>
    Private _decorMisDeCotePourBanc As Boolean

    ' Élargissement de la zone de recherche par rapport à la différence avec la référence du logo.
    ' Private Const DilatationDifferenceReferenceLogo As Integer = 19

    ' Plancher du nombre de cases servies lors de la vérification globale du décor.


    Private _referenceDecor As ReferenceDecor
    ''' <summary>
    ''' Swapped together with _referenceDecor, and cleared with it when a bench profile takes over.
    ''' </summary>
    Private _qualificationDecor As QualificationDecor

    ' Fichier profil du dossier de banc en cours de lecture ; Nothing hors banc.
    Private _cheminProfilDecorBanc As String

    ' Évite que plusieurs détections concurrentes reconstruisent ou modifient le décor en même temps.
    Private ReadOnly _verrouDecor As Object
    ''' <summary>
    ''' This copy and its version are reset to Nothing and -1 each time the décor is swapped, in
    ''' either direction.
    ''' </summary>
    Private _copieReferenceJuge As Mat
    Private _versionCopieReferenceJuge As Integer

    ' Nombre de plages par lesquelles le scan peut remonter en arrière.
    Private Const ScanRetourArriere As Integer = 14

    ''' <summary>
    ''' These last-capture dice fields are among the values that SauvegarderEtatPourBanc captures
    ''' and RestaurerEtatApresBanc writes back.
    ''' </summary>
    Private _desSuspectsDerniereCapture As List(Of OpenCvSharp.Point)
    Private _unsDouteuxDerniereCapture As Integer
    Private _unsMisEnDoute As List(Of DiceCandidateEvaluation)
    Private _analysesUnsDouteux As HashSet(Of DicePipAnalysis)
    ' Côté minimal, en pixels, de la fenêtre carrée utilisée pour les dés.
    Private Const TailleFenetreDesMinimale As Integer = 21
    Private _centresUnsDouteuxDerniereCapture As List(Of Point2d)

    ' Constantes Win32 du hook clavier.
    Private Const VK_MENU As Integer = 18
    ''' <summary>
    ''' Every before-move photo field except _photoAvantCoupNomAuDebutCapture is part of the bench
    ''' save/restore array.
    ''' </summary>
    Private _photoAvantCoup As Mat           ' photo brute conservée avant le coup
    Private _photoAvantCoupNom As String     ' nom du fichier d'origine
    Private _photoAvantCoupNomAuDebutCapture As String
    Private _photoAvantCoupOrigine As String    ' dossier ou archive d'origine
    Private _photoAvantCoupPositionSure As Boolean
    Private ReadOnly _verrouPhotoAvantCoup As Object     ' synchronise les lectures/écritures de _photoAvantCoup
    Private _detailRefusDesJoues As String
    Private _detailRefusDesJouesAffiche As String  ' détail affiché à l'utilisateur
    ' Écarts mesurés sur le plateau live.
    Private _ecartsPlateauLive As Integer(,)
    Private _ecartsPlateauLiveSauvegarde As Integer(,)

    ' état du plateau à la précédente analyse live
    ' Private _barrePrecedente As (couleur1 As Integer, couleur2 As Integer)
    ' Private _sortiesPrecedentes As (couleur1 As Integer, couleur2 As Integer)

    Private _desLocalisesDerniereCapture As List(Of DiceDetectionResult)
    Private _desLusDerniereCapture As List(Of (Valeur As Integer, X As Double, Y As Double))

    ' Couples évalués pour les faces incertaines, mémorisés lors de l'analyse de la
    ' capture la plus récente.
    Private _alternativesDesDerniereCapture As List(Of (De1 As Integer, De2 As Integer))
    Private _desDouteuxDerniereCapture As List(Of Integer)

    ''' <summary>
    ''' DeterminerOrientationBanc sets these two flags to opposite values when it falls back to the
    ''' lowest-discrepancy setting.
    ''' </summary>
    Private _orientationRetournee As Boolean
    Private _orientationNormaleConfirmee As Boolean

    ' Pas de balayage de l'angle du plateau modèle.


    ''' <summary>Détermine l'orientation et les réglages de lecture du tirage.</summary>
    Private Function DeterminerOrientationBanc(dossier As String, photos As List(Of PhotoBanc), entrees As List(Of EntreeXgidBanc)) As String
        ' Pour chaque photo lisible, on essaie Blanc clair puis Blanc foncé et l'on cumule les
        ' écarts des deux orientations. Dès qu'une position lue concorde exactement, on s'arrête.
        ' Sinon on retient le réglage au moindre écart et l'on signale le désaccord.
        Dim photosTestees = photos.Where(Function(pp) File.Exists(Path.Combine(dossier, pp.Fichier))).Take(8).ToList()
        If photosTestees.Count = 0 Then Return "Orientation : aucune photo inscrite, réglages actuels conservés."
        ' The trial loop overwrites _blancEstClair for each colour it tests. This copy is written
        ' back when no photo matches exactly.
        Dim blancEstClairDepart As Boolean = _blancEstClair
        Dim photosServies As New List(Of String)
        ' Keyed "flip|white-light", for example "True|False". Despite its name, it sums the
        ' discrepancies of each setting over all analysed photos.
        Dim exactes As New Dictionary(Of String, Integer)
        ' Keeps only the details from the first analysed photo for each setting.
        Dim ecartsDeccodeG As New Dictionary(Of String, List(Of String))
        For Each pt In photosTestees
            Dim cheminPhoto = Path.Combine(dossier, pt.Fichier)
            ' NumeroCoup is a 1-based index into entrees, and the position compared is the one
            ' after the move.
            Dim snapshot = SnapshotDepuisXgidBanc(entrees(pt.NumeroCoup - 1).Apres)
            If snapshot Is Nothing OrElse Not ChargerWarpPourBanc(cheminPhoto) Then Continue For
            ' The photo is recorded before its warp is read, so the counts in the messages include
            ' photos whose warp was empty or gave no zones.
            photosServies.Add(pt.Fichier)
            Dim zones As List(Of CheckerDetector.ZoneDetectionResult) = Nothing
            Using warp As Mat = LireWarp(cheminPhoto)
                If warp Is Nothing OrElse warp.Empty() Then Continue For
                Using annote As Mat = warp.Clone()
                    zones = CheckerDetector.AnalyserPlateau(_warpCalibration, warp, annote, Nothing, PasAngleModeleVideau, PasAngleModeleVideau, True, True, Nothing, 0, Nothing)
                End Using
            End Using
            If zones Is Nothing Then Continue For
            Dim departPhoto As New DepartXgid With {.Texte = entrees(pt.NumeroCoup - 1).Apres, .Position = snapshot}
            ' The starting colour is tried first. On an exact match the function returns with
            ' _blancEstClair still set to the matching value.
            For Each blancClair In {blancEstClairDepart, Not blancEstClairDepart}
                _blancEstClair = blancClair
                ' True here means the normal mapping in EcartsOrientationBanc, where zone 1 is
                ' XGID point 24.
                For Each retournerPlateau In {True, False}
                    Dim clefTest As String = $"{retournerPlateau}|{blancClair}"
                    Dim detailsPhoto As New List(Of String)
                    Dim ecartsPhoto As Integer = EcartsOrientationBanc(zones, snapshot, retournerPlateau, detailsPhoto)
                    Dim total As Integer = 0
                    ' TryGetValue leaves total at 0 for a setting not yet seen, so the first photo
                    ' starts its sum.
                    exactes.TryGetValue(clefTest, total)
                    exactes(clefTest) = total + ecartsPhoto
                    If Not ecartsDeccodeG.ContainsKey(clefTest) Then ecartsDeccodeG(clefTest) = detailsPhoto
                Next
                Dim horsChampCase As String = ""
                ' The exact check runs once per colour, not once per orientation. The reported
                ' orientation is whatever _orientationNormaleConfirmee holds after this call.
                If VerifierPositionXgid(zones, departPhoto, horsChampCase) Then
                    Return $"Orientation : retrouvée sur {pt.Fichier} (essai {photosServies.Count}) — " &
                           $"Blanc {If(blancClair, "clair", "foncé")}, " &
                           $"orientation {If(_orientationNormaleConfirmee, "normale", "retournée")}."
                End If
            Next
        Next
        _blancEstClair = blancEstClairDepart
        ' Empty only when no photo produced zones. The starting colour has already been put back.
        If exactes.Count = 0 Then
            Return $"Orientation : NON retrouvée (aucune photo lisible ; " &
                   $"réglages actuels conservés : Blanc {If(blancEstClairDepart, "clair", "foncé")}) — " &
                   $"les résultats peuvent être faux."
        End If
        ' OrderBy is stable, so ties keep insertion order. With sums True|True 3, False|True 7,
        ' True|False 3 and False|False 5, the first key, True|True, wins.
        Dim meilleure = exactes.OrderBy(Function(kv) kv.Value).First()
        Dim morceaux = meilleure.Key.Split("|"c)
        ' "True|False" splits into meilleurRetour True (normal orientation) and meilleurClair
        ' False (white dark).
        Dim meilleurRetour As Boolean = Boolean.Parse(morceaux(0))
        Dim meilleurClair As Boolean = Boolean.Parse(morceaux(1))
        _blancEstClair = meilleurClair
        _orientationRetournee = Not meilleurRetour
        _orientationNormaleConfirmee = meilleurRetour
        ' Each remaining setting is labelled from its key: a leading "True" reads as normal, and a
        ' trailing "True" reads as white light.
        Dim autres = String.Join(", ",
            exactes.OrderBy(Function(kv) kv.Value).Skip(1) _
                .Select(Function(kv) $"{If(kv.Key.StartsWith("True"), "normale", "retournée")}/Blanc {If(kv.Key.EndsWith("True"), "clair", "foncé")} {kv.Value}"))
        Dim detailsMeilleure = ecartsDeccodeG(meilleure.Key)
        ' At most eight zone discrepancies are appended to the message.
        Return $"Orientation : APPROCHÉE (aucune des {photosServies.Count} premières photos ne concorde exactement) — " &
               $"Blanc {If(meilleurClair, "clair", "foncé")}, orientation {If(meilleurRetour, "normale", "retournée")}, " &
               $"{meilleure.Value} écart(s) sur ces photos (autres réglages : {autres})." &
               If(detailsMeilleure.Count = 0, "",
                  Environment.NewLine & $"  Écarts sur {photosServies(0)} : " & String.Join(" ; ", detailsMeilleure.Take(8)))
    End Function

    ''' <summary>Compte les écarts entre une lecture de tablier et le jeu d'arrivée.</summary>
    Private Function EcartsOrientationBanc(zones As List(Of CheckerDetector.ZoneDetectionResult),
                                           position As BackgammonTypes.BoardSnapshot,
                                           normale As Boolean,
                                           details As List(Of String)) As Integer
        Dim total As Integer = 0
        For numeroZone = 1 To 24
            ' Normal orientation reverses the numbering, so zone 1 maps to point 24 and zone 24 to
            ' point 1. Otherwise zone and point are the same.
            Dim pointXgid = If(normale, 25 - numeroZone, numeroZone)
            Dim valeurs = DamesXgid(position, pointXgid)
            ' Expected counts are capped at 5, so a point holding 7 checkers matches a reading of
            ' 5 slots.
            Dim damesCouleur1 = Math.Min(valeurs.Item1, 5)
            Dim damesCouleur2 = Math.Min(valeurs.Item2, 5)
            Dim zone = zones.FirstOrDefault(Function(zz) zz.NumeroZone = numeroZone)
            ' Slots in state 1 are compared with colour 1 and slots in state 2 with colour 2. A
            ' zone missing from the reading counts as empty.
            Dim champCases As Integer = If(zone IsNot Nothing, zone.Slots.Where(Function(sl) sl.Etat = 1).Count(), 0)
            Dim champNonCases As Integer = If(zone IsNot Nothing, zone.Slots.Where(Function(sl) sl.Etat = 2).Count(), 0)
            ' With 3/0 expected and 2 state-1 plus 1 state-2 slots seen, the discrepancy is |2−3|
            ' + |1−0| = 2.
            Dim ecart = Math.Abs(champCases - damesCouleur1) + Math.Abs(champNonCases - damesCouleur2)
            If ecart > 0 Then
                total += ecart
                details.Add($"zone {numeroZone} (point {pointXgid}) : attendu {damesCouleur1}c/{damesCouleur2}f, vu {champCases}c/{champNonCases}f")
            End If
        Next
        Return total
    End Function

    ''' <summary>Met de côté le décor courant et pointe le profil archivé dans le dossier de banc.</summary>
    Private Function UtiliserDecorArchivePourBanc(dossier As String) As Boolean
        ' The current profile's file name is used to find its copy under the bench folder's Profil
        ' subfolder.
        Dim cheminProfil = CalibrationProfileStore.GetCurrentProfilePath()
        If String.IsNullOrEmpty(cheminProfil) Then Return False

        Dim cheminProfilBanc = Path.Combine(dossier, "Profil", Path.GetFileName(cheminProfil))
        Dim referenceProfil = ReferenceDecor.CheminImage(cheminProfilBanc)
        ' Returns False without touching any state when the archived reference image is missing.
        If Not File.Exists(referenceProfil) Then Return False

        SyncLock _verrouDecor
            ' The current décor is stashed rather than disposed, so RestaurerDecorApresBanc can
            ' put it back.
            _referenceDecorAvantBanc = _referenceDecor
            _qualificationDecorAvantBanc = _qualificationDecor
            _decorMisDeCotePourBanc = True
            _referenceDecor = Nothing
            _qualificationDecor = Nothing
            _copieReferenceJuge = Nothing
            _versionCopieReferenceJuge = -1
            ' A non-Nothing path marks that the décor should come from the bench profile.
            _cheminProfilDecorBanc = cheminProfilBanc

        End SyncLock
        Return True
    End Function

    Private Sub RestaurerDecorApresBanc()
        If Not _decorMisDeCotePourBanc Then Return
        SyncLock _verrouDecor
            ' Disposes whatever décor was built during the bench run, which may be Nothing, before
            ' reinstating the stashed one.
            _referenceDecor?.Dispose()
            _referenceDecor = _referenceDecorAvantBanc
            _qualificationDecor = _qualificationDecorAvantBanc
            _referenceDecorAvantBanc = Nothing
            _qualificationDecorAvantBanc = Nothing
            _decorMisDeCotePourBanc = False
            _copieReferenceJuge = Nothing
            _versionCopieReferenceJuge = -1
            _cheminProfilDecorBanc = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a 24-item positional array. Its order is the contract with RestaurerEtatApresBanc,
    ''' which casts each index back. Lists and arrays are stored as the same objects, not copies.
    ''' The photo is cloned under its lock and stays independent of the live photo.
    ''' </summary>
    Private Function SauvegarderEtatPourBanc() As Object()
        Dim photoAvant As Mat = Nothing
        Dim nomPhoto As String = ""
        Dim origine As String = ""
        Dim sure As Boolean = False
        SyncLock _verrouPhotoAvantCoup
            ' Left as Nothing when there is no photo or it has been disposed.
            If _photoAvantCoup IsNot Nothing AndAlso Not _photoAvantCoup.IsDisposed Then photoAvant = _photoAvantCoup.Clone()
            nomPhoto = _photoAvantCoupNom
            origine = _photoAvantCoupOrigine
            sure = _photoAvantCoupPositionSure
        End SyncLock
        Return {_boardManager.CloneSnapshot(), _etatPrecedent, _barrePrecedente, _sortiesPrecedentes,
                _orientationRetournee, _orientationNormaleConfirmee, _blancEstClair,
                _ecartsPlateauLive, _ecartsPlateauLiveSauvegarde, _detailRefusDesJoues, _detailRefusDesJouesAffiche,
                _desLocalisesDerniereCapture, _desSuspectsDerniereCapture, _unsDouteuxDerniereCapture,
                _unsMisEnDoute, _analysesUnsDouteux, _centresUnsDouteuxDerniereCapture,
                _alternativesDesDerniereCapture, _desDouteuxDerniereCapture,
                _desLusDerniereCapture, photoAvant, nomPhoto, origine, sure}
    End Function

    Private Sub RestaurerEtatApresBanc(s As Object())
        ' A failed cast is swallowed. Fields assigned before the failure stay restored, and the
        ' rest keep their current values. The board is repainted either way.
        If s Is Nothing Then Return
        Try
            _boardManager.RestoreSnapshot(CType(s(0), BackgammonTypes.BoardSnapshot))
            _etatPrecedent = CType(s(1), Dictionary(Of Integer, (couleur1 As Integer, couleur2 As Integer)))
            _barrePrecedente = CType(s(2), (couleur1 As Integer, couleur2 As Integer))
            _sortiesPrecedentes = CType(s(3), (couleur1 As Integer, couleur2 As Integer))
            _orientationRetournee = CType(s(4), Boolean)
            _orientationNormaleConfirmee = CType(s(5), Boolean)
            _blancEstClair = CType(s(6), Boolean)
            _ecartsPlateauLive = CType(s(7), Integer(,))
            _ecartsPlateauLiveSauvegarde = CType(s(8), Integer(,))
            _detailRefusDesJoues = CStr(s(9))
            _detailRefusDesJouesAffiche = CStr(s(10))
            _desLocalisesDerniereCapture = CType(s(11), List(Of DiceDetectionResult))
            _desSuspectsDerniereCapture = CType(s(12), List(Of OpenCvSharp.Point))
            _unsDouteuxDerniereCapture = CInt(s(13))
            _unsMisEnDoute = CType(s(14), List(Of DiceCandidateEvaluation))
            _analysesUnsDouteux = CType(s(15), HashSet(Of DicePipAnalysis))
            _centresUnsDouteuxDerniereCapture = CType(s(16), List(Of Point2d))
            _alternativesDesDerniereCapture = CType(s(17), List(Of (De1 As Integer, De2 As Integer)))
            _desDouteuxDerniereCapture = CType(s(18), List(Of Integer))
            _desLusDerniereCapture = CType(s(19), List(Of (Valeur As Integer, X As Double, Y As Double)))
            SyncLock _verrouPhotoAvantCoup
                ' The live photo is disposed and replaced by the saved clone, which the field then
                ' owns.
                _photoAvantCoup?.Dispose()
                _photoAvantCoup = CType(s(20), Mat)
                _photoAvantCoupNom = CStr(s(21))
                _photoAvantCoupOrigine = CStr(s(22))
                _photoAvantCoupPositionSure = CBool(s(23))
            End SyncLock
        Catch ex As Exception
        End Try
        boardPanel.Invalidate()
    End Sub

    ''' <summary>
    ''' Keeps the text after the first space, then pads or cuts it to eight characters. For example,
    ''' "d 12:34:56.789" gives "12:34:56", and "9:05" gives "9:05" followed by four spaces.
    ''' </summary>
    Private Shared Function HeureCourte(horodatage As String) As String
        Dim idx = horodatage.IndexOf(" "c)
        Dim h = If(idx >= 0, horodatage.Substring(idx + 1), horodatage)
        If h.Length < 8 Then Return h.PadRight(8)
        Return h.Substring(0, 8)
    End Function

    Private Shared Function Tronquer(texte As String, longueur As Integer) As String
        If texte Is Nothing Then Return ""
        If texte.Length <= longueur Then Return texte
        ' Keeps longueur−1 characters plus an ellipsis, so the result is exactly longueur long.
        ' For example, "abcdef" with 4 gives "abc…".
        Return texte.Substring(0, longueur - 1) & "…"
    End Function

    Private Shared Function CleEntreeBanc(e As EntreeXgidBanc) As String
        ' For example, game 2, move 5 with White gives "2|5|B". This key links entries to their
        ' proposals.
        Return $"{e.Manche}|{e.Numero}|{If(e.Blanc, "B", "N")}"
    End Function

    Private Sub ProposerCoupsBanc(faisceau As List(Of NoeudFaisceau),
                                  entreesPeriode As List(Of EntreeXgidBanc),
                                  coupCourantInclus As Boolean,
                                  propositions As Dictionary(Of String, PropositionSuiviBanc))
        ' Les étapes du meilleur chemin du faisceau sont posées, dans l'ordre, sur les derniers
        ' coups saisis de la période — on rallie ainsi chaque coup saisi à une proposition.
        If entreesPeriode Is Nothing Then Exit Sub
        For Each e In entreesPeriode
            ' Every entry gets a placeholder proposal, so entries left without a placed step still
            ' show up.
            If Not propositions.ContainsKey(CleEntreeBanc(e)) Then propositions(CleEntreeBanc(e)) = New PropositionSuiviBanc() With {.Entree = e}
        Next
        Dim chemin = CheminMeilleurFaisceau(faisceau)
        Dim cheminConsidere As New List(Of NoeudFaisceau)(chemin)
        ' Le dernier nœud suivi est la position live non encore jouée ; on ne l'utilise à
        ' poser un coup que lorsque la saisie en acte s'y rattache (inclusion du coup courant).
        If Not coupCourantInclus AndAlso cheminConsidere.Count > 0 Then cheminConsidere.RemoveAt(cheminConsidere.Count - 1)
        ' With a six-node path, the live node dropped and three entries, poses is 3. Entries 0–2
        ' pair with path nodes 2–4.
        Dim poses = Math.Min(cheminConsidere.Count, entreesPeriode.Count)
        If poses = 0 Then Exit Sub
        ' Garde-fou : ne poser que si l'enchaînement des couleurs concorde bout à bout.
        Dim idxCh As Integer = cheminConsidere.Count - poses
        Dim idxEntree As Integer = entreesPeriode.Count - poses
        For i = 0 To poses - 1
            ' One colour mismatch anywhere stops all placements and leaves only the placeholders.
            If CouleurInterne(If(entreesPeriode(idxEntree + i).Blanc, BackgammonTypes.PlayerColor.White, BackgammonTypes.PlayerColor.Black)) <> cheminConsidere(idxCh + i).Etape.Couleur Then Exit Sub
        Next
        For i = 0 To poses - 1
            Dim e = entreesPeriode(idxEntree + i)
            Dim j = idxCh + i
            Dim noeud = cheminConsidere(j)
            Dim etape = noeud.Etape
            ' A node with no step, no moves or an unread die is skipped, and its entry keeps the
            ' placeholder.
            If etape Is Nothing OrElse etape.Coups Is Nothing OrElse etape.De1 < 1 OrElse etape.De2 < 1 Then Continue For
            ' The next node is taken from the full path. When the live node was dropped, the last
            ' placed step still reports the live node's photo discrepancy.
            Dim suivant As NoeudFaisceau = If(j + 1 < chemin.Count, chemin(j + 1), Nothing)
            propositions(CleEntreeBanc(e)) = New PropositionSuiviBanc() With {.Entree = e, .Proposee = NotationEtapeBanc(etape),
                .EcartPhoto = noeud.EcartPhoto, .EcartSuivante = If(suivant Is Nothing, -1, suivant.EcartPhoto),
                .PenaliteJet = noeud.PenaliteJet, .AmbiguIci = noeud.AmbiguIci, .AmbiguChemin = noeud.AmbiguChemin,
                .DepuisAncre = noeud.DepuisAncre, .PhotosApres = chemin.Count - 1 - j}

        Next
    End Sub

    ''' <summary>
    ''' EcartSuivante is −1 when there is no next node, and it is then shown as a dash.
    ''' </summary>
    Private Shared Function TexteIndicesProposition(pr As PropositionSuiviBanc) As String
        Dim indices As New List(Of String) From {$"photo {pr.EcartPhoto}",
            If(pr.EcartSuivante < 0, "suivante —", $"suivante {pr.EcartSuivante}"),
            If(pr.PenaliteJet = 0, "dés lus d'accord", $"dés lus en désaccord ({pr.PenaliteJet})"),
            $"{pr.PhotosApres} photo(s) après"}
        If pr.AmbiguIci Then indices.Add("plusieurs jeux ici")
        If pr.AmbiguChemin Then indices.Add("chemins proches")
        If pr.DepuisAncre Then indices.Add("depuis la photo")
        Return "[" & String.Join(", ", indices) & "]"
    End Function
End Class
