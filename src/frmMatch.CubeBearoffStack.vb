' Judges the doubling cube and borne-off checkers from camera results. Most functions reparse the
' " ; "-separated detail text of the cube-band photo and compare each blob with the reference cube
' place: a small blob, a blob cut by the board edge, a recognised face image, or a blob tall
' enough to hide the cube under the owner's borne-off stack. ApprendrePileSorties learns checker
' thickness and lone-cube height, which EpaisseurDameSortie and HauteurVideauSeul then serve.
' RegrouperTachesVideau tries each blob as a seed in EvaluerGroupeVideau, and that function writes
' the group detail format that VideauCoupeParLeBord parses.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports CheckerDetector
Imports FbsGraphique
Imports OpenCvSharp
Imports FemtoDisplacements

Partial Public Class frmMatch
    Inherits Form

    ' Private Const DilatationDifferenceReferenceLogo As Integer = 19
    ''' <summary>
    ''' Grey level at or below which a pixel inside the cube hull counts as digit ink.
    ''' </summary>
    ' Private Const ToleranceCouleurVideauBande As Double = 90

    Private Const SurfaceMinimaleVideauALaPlace As Integer = 1000
    ' Private Const MargeBordVideauCoupe As Double = 12
    Private Const FractionEpaisseurDameDepart As Double = 0.24
    ''' <summary>
    ''' Upper bound, in slot heights, on the lone-cube height that ApprendrePileSorties accepts. The
    ''' lower bound is 0.7.
    ''' </summary>
    Private Const FractionHauteurVideauMax As Double = 1.4

    ''' <summary>
    ''' Learned checker thickness in pixels. Zero means nothing has been learned yet, so the
    ''' slot-height fallback applies.
    ''' </summary>
    Private _epaisseurDameApprise As Double
    ''' <summary>
    ''' Learned height of the cube with no checkers under it. Zero means not learned yet.
    ''' </summary>
    Private _hauteurVideauApprise As Double

    ''' <summary>
    ''' Largest box side of a cube group, in slot heights. Larger blobs are kept out of grouping,
    ''' and a merge that would exceed this size is refused.
    ''' </summary>
    Private Const FacteurTailleGroupeVideau As Double = 1.7
    ''' <summary>
    ''' Minimum hull area for a split group when no reference cube surface is known.
    ''' </summary>
    Private Const SurfaceMinEnveloppeVideau As Double = 4500

    ''' <summary>
    ''' Last measurement of the expected cube face. VideauModeleALaPlace trusts it only for 20
    ''' seconds.
    ''' </summary>
    Private _faceAttendueVue As FaceAttendueVue

    ''' <summary>
    ''' Counts checkers missing from points 1 to 24 for the player. Expected per zone is the board
    ''' count capped at 5; seen is the number of slots whose Etat equals etat. With expected 5 and 3
    ''' and seen 5, two are missing and the message is returned.
    ''' </summary>
    Private Function DamesSortiesDuJoueur(joueur As BackgammonTypes.PlayerColor, zones As List(Of CheckerDetector.ZoneDetectionResult), etat As Integer) As String
        Dim totalSorties As Integer
        Dim totalRecues As Integer
        For Each zone In zones
            If zone.NumeroZone >= 1 AndAlso zone.NumeroZone <= 24 Then
                Dim indexBase1 As Integer = ZoneJeuCamera(zone.NumeroZone)
                Dim pile As BackgammonTypes.CheckerStack = _boardManager.GetPointCounts(indexBase1)

                Dim Nattendu As Integer = If(joueur = BackgammonTypes.PlayerColor.White, pile.WhiteCount, pile.BlackCount)
                Dim sortieDameLibre = If(joueur = BackgammonTypes.PlayerColor.White, indexBase1 <= 6, indexBase1 >= 19)
                ' A checker of this player outside the home board (white above 6, black below 19)
                ' means bearing off has not begun, so the function stops at once.
                If Nattendu > 0 AndAlso Not sortieDameLibre Then Return ""

                totalSorties += CInt(Math.Min(5, Nattendu))
                totalRecues += zone.Slots.Where(Function(slot) slot.Etat = etat).Count()
            End If
        Next

        Dim sorties As Integer = totalSorties - totalRecues

        ' A gap of one checker is tolerated; only two or more count as borne off.
        If sorties < 2 Then Return ""

        Return $"phase de sortie, {sorties} dame(s) de moins dans le jan ({totalRecues} vue(s) pour {totalSorties} attendue(s)) : dames sorties"

    End Function

    ''' <summary>
    ''' Keeps the small-blob finding only when its area is at least 40% of the cube surface from the
    ''' last band photo. The regex reads the "de N px" prefix that VideauPetitALaPlace writes. For
    ''' example, with a last surface of 3000 a 1000 px blob is dropped, since it is under 1200.
    ''' </summary>
    Private Function VideauPetitALaPlaceAuCoup(detail As String) As String
        Dim vetuste As String = VideauPetitALaPlace(detail)
        If vetuste = "" OrElse _surfaceVideauBandeDernierePhoto <= 0 Then Return vetuste

        Dim correspondance As Match = Regex.Match(vetuste, "^de (\d+) px")
        If Not correspondance.Success Then Return vetuste
        If Integer.Parse(correspondance.Groups(1).Value) >= 0.4 * _surfaceVideauBandeDernierePhoto Then Return vetuste

        Return ""
    End Function

    ''' <summary>
    ''' Scans the segments marked "trop petite" and returns the first that is large enough, inked
    ''' and cube-shaped, and whose place matches the reference place. The area floor is the larger
    ''' of 1000 and 15% of the reference surface; a reference of 8000 gives 1200.
    ''' </summary>
    Private Function VideauPetitALaPlace(detail As String) As String
        If String.IsNullOrEmpty(detail) Then Return ""
        If String.IsNullOrEmpty(_placeVideauReference) OrElse _placeVideauReference = "absent" Then Return ""

        Dim warpHauteur As Double = _warpCalibration.WarpHeight
        If warpHauteur <= 0 Then Return ""

        Dim surfaceMin As Double = Math.Max(SurfaceMinimaleVideauALaPlace, 0.15 * _surfaceVideauReference)
        For Each segment In detail.Split(New String() {" ; "}, StringSplitOptions.None)
            If Not segment.Contains("-> trop petite") Then Continue For
            ' Groups: 1 area, 2 x, 3 y, 4 width, 5 height, 6 digit percentage.
            Dim correspondance As Match = Regex.Match(segment, "tache (\d+) px \((-?\d+);(-?\d+)\) (\d+)x(\d+), chiffres (\d+)[^%]*%")
            If Not correspondance.Success Then Continue For

            Dim surfaceTache As Integer = Integer.Parse(correspondance.Groups(1).Value)
            Dim y As Double = Double.Parse(correspondance.Groups(3).Value)
            Dim largeur As Integer = Integer.Parse(correspondance.Groups(4).Value)
            Dim hauteur As Integer = Integer.Parse(correspondance.Groups(5).Value)
            Dim fractionChiffres As Double = Integer.Parse(correspondance.Groups(6).Value) / 100
            If surfaceTache < surfaceMin OrElse fractionChiffres < 0.05 Then Continue For

            If Not FormeVideauPlausible(New Rect(0, 0, largeur, hauteur)) Then Continue For
            Dim place As String
            ' The centre test runs first, so a blob inside the centre tolerance is "centre" even
            ' when it also lies in a third. Otherwise the warp height is split into thirds.
            If Math.Abs(y - warpHauteur / 2) <= ToleranceCentreVideau * warpHauteur Then
                place = "centre"
            ElseIf y < warpHauteur / 3 Then
                place = "haut"
            ElseIf y > 2 * warpHauteur / 3 Then
                place = "bas"
            Else
                place = "intermédiaire"
            End If

            If place = _placeVideauReference Then
                Return $"de {surfaceTache} px ({correspondance.Groups(2).Value};{correspondance.Groups(3).Value}) {largeur}x{hauteur}, chiffres {correspondance.Groups(6).Value} %"
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' For a cube kept at the top or bottom, looks for a blob or blob group at that place that
    ''' reaches the board edge. It must cover at least 30% of the reference surface (2500 when none
    ''' is known), be at least 0.6 slot heights wide and have at least 5% digit ink. For example,
    ''' with a warp height of 600, place "haut", y 40 and height 70, the top lies at 5, within the
    ''' edge margin.
    ''' </summary>
    Private Function VideauCoupeParLeBord(detail As String) As String
        If String.IsNullOrEmpty(detail) Then Return ""
        Dim place As String = _placeVideauReference
        If place <> "haut" AndAlso place <> "bas" Then Return ""
        If _warpCalibration Is Nothing OrElse _warpCalibration.WarpHeight <= 0 OrElse _warpCalibration.SlotHeight <= 0 Then Return ""

        Dim warpHauteur As Double = _warpCalibration.WarpHeight
        Dim bordAvantage As Double = 0.6 * _warpCalibration.SlotHeight
        Dim surfaceMinTache As Double = If(_surfaceVideauReference > 0, 0.3 * _surfaceVideauReference, 2500)
        For Each segment In detail.Split(New String() {" ; "}, StringSplitOptions.None)
            Dim surfaceTache As Integer
            Dim y As Double
            Dim largeur As Integer, hauteur As Integer
            Dim fractionChiffres As Double
            Dim taches As String
            ' Matches the group text written by EvaluerGroupeVideau. The hull area in group 2, not
            ' the summed area, becomes the surface.
            Dim groupe As Match = Regex.Match(segment, "groupe de (\d+) taches : \d+ px au total, enveloppe (\d+) px, centre \((-?\d+);(-?\d+)\), cadre (\d+)x(\d+), chiffres (\d+)[^%]*%")
            If groupe.Success Then
                surfaceTache = Integer.Parse(groupe.Groups(2).Value)
                y = Double.Parse(groupe.Groups(4).Value)
                largeur = Integer.Parse(groupe.Groups(5).Value)
                hauteur = Integer.Parse(groupe.Groups(6).Value)
                fractionChiffres = Integer.Parse(groupe.Groups(7).Value) / 100
                taches = $"un groupe de {groupe.Groups(1).Value} taches (enveloppe {surfaceTache} px, ({groupe.Groups(3).Value};{groupe.Groups(4).Value}) {largeur}x{hauteur}, chiffres {groupe.Groups(7).Value} %)"
            Else
                Dim tache As Match = Regex.Match(segment, "tache (\d+) px \((-?\d+);(-?\d+)\) (\d+)x(\d+), chiffres (\d+)[^%]*%")
                If Not tache.Success Then Continue For

                surfaceTache = Integer.Parse(tache.Groups(1).Value)
                y = Double.Parse(tache.Groups(3).Value)
                largeur = Integer.Parse(tache.Groups(4).Value)
                hauteur = Integer.Parse(tache.Groups(5).Value)
                fractionChiffres = Integer.Parse(tache.Groups(6).Value) / 100
                taches = $"une tache de {surfaceTache} px (({tache.Groups(2).Value};{tache.Groups(3).Value}) {largeur}x{hauteur}, chiffres {tache.Groups(6).Value} %)"
            End If

            If surfaceTache < surfaceMinTache OrElse largeur < bordAvantage OrElse fractionChiffres < 0.05 Then Continue For

            ' Le placement vu de cette tache : meme decoupage de quadrants que la detection du videau.
            Dim placeVue As String = If(y < warpHauteur / 3, "haut", If(y > 2 * warpHauteur / 3, "bas", "intermédiaire"))
            ' Same thirds as the cube detection, so a blob seen in another third is skipped.
            If placeVue <> place Then Continue For

            ' The blob's top edge (for "haut") or bottom edge (for "bas") must lie within
            ' MargeBordVideauCoupe of the board border.
            Dim debordement As Boolean = If(place = "haut", y - hauteur / 2 <= MargeBordVideauCoupe, y + hauteur / 2 >= warpHauteur - MargeBordVideauCoupe)
            If Not debordement Then Continue For

            ' Same 40%-of-last-surface rule as VideauPetitALaPlaceAuCoup.
            If _surfaceVideauBandeDernierePhoto > 0 AndAlso surfaceTache < 0.4 * _surfaceVideauBandeDernierePhoto Then Continue For

            Return taches
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Accepts the expected-face template match only when it is fresh, tied to the current band
    ''' photo, scores high enough in grey and contours, and beats every other face on contours.
    ''' </summary>
    Private Function VideauModeleALaPlace() As String
        Dim vue As FaceAttendueVue = _faceAttendueVue
        If Not vue.Mesuree Then Return ""
        If String.IsNullOrEmpty(_placeVideauReference) OrElse _placeVideauReference = "absent" Then Return ""
        If (DateTime.Now - vue.Heure).TotalSeconds > 20 Then Return ""

        Dim detailBande As String = If(_videauBandePhoto.Detail, "")
        ' Either detail text may be a prefix of the other, because text such as the owner-filter
        ' note can be appended after " ; ". Otherwise the measurement belongs to another photo.
        If vue.DetailBande <> "" AndAlso Not detailBande.StartsWith(vue.DetailBande) AndAlso Not vue.DetailBande.StartsWith(detailBande) Then Return ""
        If vue.ScoreGris < 0.8 OrElse vue.ScoreContours < 0.6 Then Return ""
        ' Contours must beat the best other face by 0.15; a value of -1 or lower skips this check.
        If vue.MeilleurAutreContours > -1 AndAlso vue.ScoreContours < vue.MeilleurAutreContours + 0.15 Then Return ""
        If vue.Place <> _placeVideauReference Then Return ""

        Return $"la face attendue {vue.Face} est reconnue par son image en {vue.Place} ({vue.X:F0};{vue.Y:F0}), " &
               $"gris {vue.ScoreGris:F2}, contours {vue.ScoreContours:F2} (autre face {vue.MeilleurAutreContours:F2})"
    End Function

    ''' <summary>
    ''' With a slot height of 100 and nothing learned, this gives 24 px.
    ''' </summary>
    Private Function EpaisseurDameSortie() As Double
        If _epaisseurDameApprise > 0 Then Return _epaisseurDameApprise
        Return FractionEpaisseurDameDepart * _warpCalibration.SlotHeight
    End Function

    ''' <summary>
    ''' With a slot height of 100 and nothing learned, this gives 99 px.
    ''' </summary>
    Private Function HauteurVideauSeul() As Double
        If _hauteurVideauApprise > 0 Then Return _hauteurVideauApprise
        Return 0.99 * _warpCalibration.SlotHeight
    End Function

    ''' <summary>
    ''' Returns the owner's borne-off count, or -1 for a centred cube, a null owner or any other
    ''' owner text.
    ''' </summary>
    Private Function SortiesProprietaireVideau() As Integer
        Dim proprietaire As String = If(boardPanel.CubeOwner, "center").ToLower()
        If proprietaire = "white" Then Return _boardManager.GetOffCount(BackgammonTypes.PlayerColor.White)
        If proprietaire = "black" Then Return _boardManager.GetOffCount(BackgammonTypes.PlayerColor.Black)
        Return -1
    End Function

    ''' <summary>
    ''' Among plain blob segments at least 0.6 slot heights wide, picks the tallest whose top edge
    ''' enters the top third (or bottom edge the bottom third). For example, with a warp height of
    ''' 600, y 150 and height 120, the top lies at 90, below 200, so the blob qualifies. With no
    ''' match it returns (0, 0, "").
    ''' </summary>
    Private Function TacheALaPlaceDuVideau(detail As String) As (largeur As Integer, hauteur As Integer, detail As String)
        Dim aucune As (largeur As Integer, hauteur As Integer, detail As String) = (0, 0, "")
        If String.IsNullOrEmpty(detail) Then Return aucune

        Dim place As String = _placeVideauReference
        If place <> "haut" AndAlso place <> "bas" Then Return aucune

        Dim warpHauteur As Double = _warpCalibration.WarpHeight
        If warpHauteur <= 0 Then Return aucune

        Dim largeurMin As Double = 0.6 * _warpCalibration.SlotHeight
        Dim meilleure As (largeur As Integer, hauteur As Integer, detail As String) = aucune
        For Each segment In detail.Split(New String() {" ; "}, StringSplitOptions.None)
            Dim correspondance As Match = Regex.Match(segment, "tache (\d+) px \((-?\d+);(-?\d+)\) (\d+)x(\d+), chiffres (\d+)[^%]*%")
            If Not correspondance.Success Then Continue For

            Dim y As Double = Double.Parse(correspondance.Groups(3).Value)
            Dim largeur As Integer = Integer.Parse(correspondance.Groups(4).Value)
            Dim hauteur As Integer = Integer.Parse(correspondance.Groups(5).Value)
            If largeur < largeurMin Then Continue For

            Dim versLaPlace As Boolean = If(place = "haut", y - hauteur / 2 < warpHauteur / 3, y + hauteur / 2 > 2 * warpHauteur / 3)
            If versLaPlace AndAlso hauteur > meilleure.hauteur Then
                meilleure = (largeur, hauteur, $"{correspondance.Groups(1).Value} px ({correspondance.Groups(2).Value};{correspondance.Groups(3).Value}) {largeur}x{hauteur}, chiffres {correspondance.Groups(6).Value} %")
            End If
        Next
        Return meilleure
    End Function

    Private Function VideauCacheSousPileSorties() As String
        If _warpCalibration Is Nothing OrElse _warpCalibration.SlotHeight <= 0 Then Return ""
        Dim nbSorties As Integer = SortiesProprietaireVideau()
        ' Both 0 and -1 (centred cube) end here.
        If nbSorties < 1 Then Return ""

        Dim tache As (largeur As Integer, hauteur As Integer, detail As String) = TacheALaPlaceDuVideau(_videauBandePhoto.Detail)
        If tache.hauteur <= 0 Then Return ""

        Dim epaisseurDame As Double = EpaisseurDameSortie()
        Dim hauteurVideau As Double = HauteurVideauSeul()
        Dim hauteurPile As Double = nbSorties * epaisseurDame
        ' Threshold = stack height plus half a cube. With slot 100 and nothing learned, 3 checkers
        ' give 72 + 49.5 = 121.5, so a 130 px blob returns the description.
        Dim seuil As Double = hauteurPile + 0.5 * hauteurVideau
        Dim resultat As String = $"tache {tache.detail} à la place du videau ({_placeVideauReference}), " &
                                $"pile de {nbSorties} dame(s) sortie(s) ≈ {hauteurPile:F0} px " &
                                $"(épaisseur {epaisseurDame:F1} px{If(_epaisseurDameApprise > 0, " apprise", " de départ")}), " &
                                $"videau ≈ {hauteurVideau:F0} px, seuil {seuil:F0} px"
        If tache.hauteur >= seuil Then Return resultat

        Return ""
    End Function

    ''' <summary>
    ''' Learns from the last band photo. It learns the lone-cube height when the owner has nothing
    ''' borne off, or the checker thickness otherwise. Both use a running blend of 70% old and 30%
    ''' new.
    ''' </summary>
    Private Sub ApprendrePileSorties(joueur As BackgammonTypes.PlayerColor)
        If _warpCalibration Is Nothing OrElse _warpCalibration.SlotHeight <= 0 Then Return

        Dim photo As VideauBande = _videauBandePhoto
        If photo.Place Is Nothing OrElse Not photo.Trouve OrElse photo.Hauteur <= 0 Then Return

        Dim hauteurCase As Double = _warpCalibration.SlotHeight
        Dim nbSorties As Integer = SortiesProprietaireVideau()
        ' A centred cube (-1) also lands here, so the lone-cube height is learned while the cube
        ' is in the centre.
        If nbSorties <= 0 Then
            Dim hauteurVue As Double = photo.Hauteur
            ' For slot 100, only heights between 70 and 140 are taken.
            If hauteurVue < 0.7 * hauteurCase OrElse hauteurVue > FractionHauteurVideauMax * hauteurCase Then Return
            _hauteurVideauApprise = If(_hauteurVideauApprise > 0, 0.7 * _hauteurVideauApprise + 0.3 * hauteurVue, hauteurVue)
            Return
        End If

        If photo.Place <> "haut" AndAlso photo.Place <> "bas" Then Return
        ' Learning is skipped when the given player owns the cube.
        If If(boardPanel.CubeOwner, "center").ToLower() = If(joueur = BackgammonTypes.PlayerColor.White, "white", "black") Then Return

        Dim tache As (largeur As Integer, hauteur As Integer, detail As String) = TacheALaPlaceDuVideau(photo.Detail)
        If tache.hauteur <= 0 Then Return

        ' For example, a blob 171 px tall with a 99 px cube over 3 checkers gives 24 px. That lies
        ' within 12 to 40 for slot 100, so it is kept.
        Dim epaisseur As Double = (tache.hauteur - HauteurVideauSeul()) / nbSorties
        If epaisseur < 0.12 * hauteurCase OrElse epaisseur > 0.4 * hauteurCase Then Return

        EpaisseurDameSortie()
        _epaisseurDameApprise = If(_epaisseurDameApprise > 0, 0.7 * _epaisseurDameApprise + 0.3 * epaisseur, epaisseur)
    End Sub

    ''' <summary>
    ''' Sorts blobs by area, largest first, and drops those whose box exceeds the group size. Each
    ''' remaining blob then seeds a group; the first accepted group wins. If none is accepted, the
    ''' rejection text of the first (largest) seed is returned, with a note on how many blobs were
    ''' dropped. The detail stays empty when no blob was given.
    ''' </summary>
    Private Function RegrouperTachesVideau(taches As List(Of Point()), gris As Mat, roi As Rect, surfaceMinimale As Double) As (retenu As Boolean, centreX As Double, centreY As Double, surface As Double, fractionChiffres As Double, enveloppe As Point(), detail As String)
        Dim result As (retenu As Boolean, centreX As Double, centreY As Double, surface As Double, fractionChiffres As Double, enveloppe As Point(), detail As String) = (False, 0, 0, 0, 0, Nothing, "")
        Dim minimumTaches As Integer = 1
        If taches Is Nothing OrElse taches.Count < minimumTaches OrElse gris Is Nothing OrElse gris.Empty() Then Return result

        Dim tailleMax As Double = FacteurTailleGroupeVideau * _warpCalibration.SlotHeight
        If tailleMax <= 0 Then Return result

        Dim TachesTriees = taches.OrderByDescending(Function(c) Cv2.ContourArea(c)).ToList
        Dim tachesGrimpeur = TachesTriees.Where(Function(c) Cv2.BoundingRect(c).Width <= tailleMax AndAlso Cv2.BoundingRect(c).Height <= tailleMax).ToList
        Dim trop_rapports As Integer = TachesTriees.Count - tachesGrimpeur.Count
        Dim noteEcartees As String = If(trop_rapports > 0, $" ({trop_rapports} tache(s) plus grande(s) qu'un videau écartée(s) du regroupement)", "")

        If tachesGrimpeur.Count < minimumTaches Then
            ' The detail stays empty unless blobs were dropped for size.
            Return If(trop_rapports = 0, result, (False, 0.0R, 0.0R, 0.0R, 0.0R, Nothing, "regroupement impossible" & noteEcartees))
        End If
        Dim raison As String = ""
        For Each graine In tachesGrimpeur
            Dim groupe = EvaluerGroupeVideau(tachesGrimpeur, graine, tailleMax, gris, roi, surfaceMinimale)
            If groupe.retenu Then
                Return (True, groupe.centreX, groupe.centreY, groupe.surface, groupe.fractionChiffres, groupe.enveloppe, groupe.detail & noteEcartees)
            End If
            If raison = "" Then raison = groupe.detail
        Next
        Return If(raison = "", result, (False, 0.0R, 0.0R, 0.0R, 0.0R, Nothing, raison & noteEcartees))
    End Function

    ''' <summary>
    ''' Grows a group greedily from the seed. Each pass adds any blob whose box, merged with the
    ''' group's box, stays within tailleMax; passes repeat until one adds nothing. Because the list
    ''' is sorted by area, larger blobs are absorbed first.
    ''' </summary>
    Private Function EvaluerGroupeVideau(taches As List(Of Point()), graine As Point(), tailleMax As Double, gris As Mat, roi As Rect, surfaceMinimale As Double) As (retenu As Boolean, centreX As Double, centreY As Double, surface As Double, fractionChiffres As Double, enveloppe As Point(), detail As String)
        Dim result As (retenu As Boolean, centreX As Double, centreY As Double, surface As Double, fractionChiffres As Double, enveloppe As Point(), detail As String) = (False, 0, 0, 0, 0, Nothing, "")

        Dim groupe As New List(Of Point()) From {graine}
        Dim boite As Rect = Cv2.BoundingRect(graine)
        Dim perime = True
        While perime
            perime = False
            For Each tache In taches
                ' Contains compares array references, so each blob instance joins at most once.
                If groupe.Contains(tache) Then Continue For

                Dim boiteFusionnee As Rect = boite.Union(Cv2.BoundingRect(tache))
                If boiteFusionnee.Width > tailleMax OrElse boiteFusionnee.Height > tailleMax Then Continue For
                groupe.Add(tache)
                boite = boiteFusionnee
                perime = True
            Next
        End While

        Dim groupeSeul As Boolean = groupe.Count < 2

        Dim surfaceTaches As Double = groupe.Sum(Function(c) Cv2.ContourArea(c))
        Dim enveloppe As Point() = Cv2.ConvexHull(groupe.SelectMany(Function(c) c).ToArray())

        Dim fractionChiffres As Double = 0
        ' The mask has the size of roi, so gris must match that size for BitwiseAnd.
        Using masque As New Mat(roi.Height, roi.Width, MatType.CV_8UC1, Scalar.All(0))
            Using brillant As New Mat()
                Using chiffresEnveloppe As New Mat()
                    Cv2.FillPoly(masque, New Point()() {enveloppe}, Scalar.All(255))
                    Dim pixelsEnveloppe As Integer = Cv2.CountNonZero(masque)
                    If pixelsEnveloppe > 0 Then
                        ' BinaryInv sets pixels at or below the tolerance to 255, so dark pixels
                        ' inside the hull count as digit ink.
                        Cv2.Threshold(gris, brillant, ToleranceCouleurVideauBande, 255, ThresholdTypes.BinaryInv)
                        Cv2.BitwiseAnd(brillant, masque, chiffresEnveloppe)
                        fractionChiffres = CDbl(Cv2.CountNonZero(chiffresEnveloppe)) / pixelsEnveloppe
                    End If
                End Using
            End Using
        End Using

        ' Blob coordinates are relative to roi, so the roi origin is added to give warp
        ' coordinates.
        Dim centreX As Double = roi.X + boite.X + boite.Width / 2
        Dim centreY As Double = roi.Y + boite.Y + boite.Height / 2
        Dim formeOk As Boolean = FormeVideauPlausible(boite)

        Dim videauVraisemblable As Boolean =
            surfaceTaches >= surfaceMinimale AndAlso fractionChiffres >= 0.05 AndAlso formeOk

        Dim surfaceEnveloppe As Double = Cv2.ContourArea(enveloppe)
        Dim eclateeAFaible_lesion As Boolean = False
        ' A lone blob is checked in order: shape, hull of at least 0.4 slot heights squared (4000
        ' for slot 100), the hull maximum, area of at least 1000 with at least 30% fill, and at
        ' least 10% digit ink. The first failure names the reason.
        If groupeSeul Then
            Dim surfaceMinItem As Double = 0.4 * _warpCalibration.SlotHeight * _warpCalibration.SlotHeight
            Dim remplissage As Double = If(surfaceEnveloppe > 0, surfaceTaches / surfaceEnveloppe, 0)
            Dim raisonRejet As String
            If Not formeOk Then
                raisonRejet = "forme allongée"
            ElseIf surfaceEnveloppe < surfaceMinItem Then
                raisonRejet = $"enveloppe sous {surfaceMinItem:F0} px"
            ElseIf surfaceEnveloppe > SurfaceMaxEnveloppeVideau Then
                raisonRejet = $"enveloppe au-dessus de {SurfaceMaxEnveloppeVideau:F0} px"
            ElseIf surfaceTaches < SurfaceMinimaleVideauALaPlace OrElse remplissage < 0.3 Then
                raisonRejet = $"tache trop creuse (minimum {SurfaceMinimaleVideauALaPlace} px et {0.3:P0} de l'enveloppe)"
            ElseIf fractionChiffres < 0.1 Then
                raisonRejet = $"chiffres sous {0.1:P0}"
            Else
                raisonRejet = ""
            End If
            Dim retenueSeule As Boolean = raisonRejet = ""
            Dim detailSeul As String = $"tache seule jugée par son enveloppe : {surfaceTaches:F0} px, enveloppe {surfaceEnveloppe:F0} px " &
                                $"({remplissage:P0} remplie), centre ({centreX:F0};{centreY:F0}), cadre {boite.Width}x{boite.Height}, chiffres {fractionChiffres:P0}" &
                                If(retenueSeule,
                   " -> VIDEAU (tache seule, surface de l'enveloppe)",
                   $" -> non retenue : {raisonRejet}")
            ' An accepted lone blob reports its hull area as its surface.
            Return (retenueSeule, centreX, centreY, If(retenueSeule, surfaceEnveloppe, surfaceTaches), fractionChiffres, enveloppe, detailSeul)
        Else
            Dim retenueGroupe As Boolean = videauVraisemblable
            ' A group failing the area or ink test but with a plausible shape is still kept if its
            ' hull lies between half the reference surface (or 4500) and the maximum, with at
            ' least 10% ink. Its hull area then becomes the surface.
            If Not retenueGroupe AndAlso formeOk Then
                Dim surfaceMinimaleElipse As Double = If(_surfaceVideauReference > 0, 0.5 * _surfaceVideauReference, SurfaceMinEnveloppeVideau)
                eclateeAFaible_lesion = surfaceEnveloppe >= surfaceMinimaleElipse AndAlso surfaceEnveloppe <= SurfaceMaxEnveloppeVideau AndAlso
                                                                             fractionChiffres >= 0.1
                retenueGroupe = eclateeAFaible_lesion

            End If
            ' The reason reflects the first failed test, in the order area, ink, shape.
            Dim raisonG As String = If(eclateeAFaible_lesion, " -> VIDEAU (morceaux regroupés, surface de l'enveloppe)",
                   If(retenueGroupe, " -> VIDEAU (morceaux regroupés)",
                      If(surfaceTaches < surfaceMinimale, " -> trop petit",
                         If(fractionChiffres < 0.05, " -> sans chiffres", " -> forme allongée"))))
            Dim detailG As String = $"groupe de {groupe.Count} taches : {surfaceTaches:F0} px au total, enveloppe {surfaceEnveloppe:F0} px, " &
                               $"centre ({centreX:F0};{centreY:F0}), cadre {boite.Width}x{boite.Height}, chiffres {fractionChiffres:P0}{raisonG}"
            Return (retenueGroupe, centreX, centreY, If(eclateeAFaible_lesion, surfaceEnveloppe, surfaceTaches), fractionChiffres, enveloppe, detailG)
        End If

    End Function

    ''' <summary>
    ''' A centred cube must be seen at the centre, and an owned cube at the top or bottom. Otherwise
    ''' the result is marked absent with zero measures, and the explanation is appended to the
    ''' detail after " ; ".
    ''' </summary>
    Private Function FiltrerVideauSelonProprietaire(photo As VideauBande, proprietaire As String) As VideauBande
        ' Photos with no cube found or no place pass through unchanged.
        If Not photo.Trouve OrElse photo.Place Is Nothing Then Return photo

        Dim auCentre As Boolean = String.IsNullOrEmpty(proprietaire) OrElse proprietaire = "center"
        Dim placePermise As Boolean = If(auCentre, photo.Place = "centre", photo.Place = "haut" OrElse photo.Place = "bas")
        If placePermise Then Return photo

        Dim detail As String = $"tache retenue ({photo.X:F0};{photo.Y:F0}) {photo.Largeur}x{photo.Hauteur} ÉCARTÉE : place « {photo.Place} » " &
            If(auCentre, "impossible pour un videau au centre (n'appartient à personne)", "impossible pour un videau possédé (rangé en haut ou en bas)") &
            " — main, reflet ?"
        Dim ecartee As VideauBande = photo
        ecartee.Trouve = False
        ecartee.Place = "absent"
        ecartee.Surface = 0
        ecartee.FractionChiffres = 0
        ecartee.Largeur = 0
        ecartee.Hauteur = 0
        ecartee.Detail = If(String.IsNullOrEmpty(photo.Detail), "", photo.Detail & " ; ") & detail
        Return ecartee

    End Function

    ''' <summary>
    ''' With a null reference place, VideauPetitALaPlace, VideauCoupeParLeBord, VideauModeleALaPlace
    ''' and TacheALaPlaceDuVideau all return empty until a place is set again.
    ''' </summary>
    Private Sub PreparerReferenceVideauApresPrise()
        _placeVideauReference = Nothing
        _photosNormalesVideauAbsent = 0
    End Sub

    ''' <summary>
    ''' Goes on with a cube offer only when the pending player matches, automatic mode is on and the
    ''' last band photo was analysed with no cube found. A doubling ban is reported through
    ''' SignalerPresentationInterdite instead.
    ''' </summary>
    Private Function PresentationRepecheeApresAucunDeplacement(joueur As BackgammonTypes.PlayerColor) As Boolean
        Dim presentee As BackgammonTypes.PlayerColor = _presentationEcarteeParDeplacement
        ' The pending player is cleared before any check, so it is used at most once.
        _presentationEcarteeParDeplacement = BackgammonTypes.PlayerColor.Aucun
        If joueur <> BackgammonTypes.PlayerColor.White AndAlso joueur <> BackgammonTypes.PlayerColor.Black Then Return False
        If presentee <> joueur Then Return False

        If Not _modeAutomatique Then Return False

        ' A null place means no band analysis yet; Trouve means the cube is still in its place.
        If _videauBandePhoto.Place Is Nothing OrElse _videauBandePhoto.Trouve Then Return False

        Dim raison As String = RaisonDoublerImpossible(joueur)
        If raison <> "" Then Return SignalerPresentationInterdite(joueur, raison)

        _coupRefusePourCouleur = 0
        _forcerMeilleurJeuProchaineAnalyse = False
        EffacerAlerteJeu()
        TraiterPresentationVideau(joueur)
        Return True
    End Function


End Class
