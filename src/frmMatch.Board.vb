Imports OpenCvSharp

Imports Femto.BackgammonTypes

Imports CheckerDetector

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    ' État du videau lu sur la photo de la bande.

    Private _remarqueControleDepart As String ' erreurs tolérées au contrôle du départ

    ''' <summary>
    ''' Marge minimale de niveau de gris entre dames claires et foncées au départ ;
    ''' en dessous, la reconnaissance est signalée comme fragile.
    ''' </summary>
    Const SeuilMargeContrasteDames As Integer = 50

    ''' <summary>
    ''' Marque, dans le détail de la photo, d'une tache au centre de la bande trop
    ''' grosse pour un videau possédé.
    ''' </summary>
    Const MarqueVideauPossedeAuCentre As String = "place « centre » impossible pour un videau possédé"

    ' Rapport largeur/hauteur maximal d'une tache pour être un videau.
    Const RapportMaxFormeVideau As Double = 2.5

    Private _limiteMalletteX As Integer
    Private _limiteBandeReglageTracee As Integer

    ' Joueur dont la présentation du videau a été écartée à cause d'un déplacement de dames.

    Private Function MesurerContrasteDamesDepart(source As Mat, zones As List(Of CheckerDetector.ZoneDetectionResult)) As String
        ' An empty string means nothing to report. Missing input is treated the same way.
        If source Is Nothing OrElse source.Empty() OrElse zones Is Nothing Then Return ""
        Try
            Dim clairs As New List(Of Double)()
            Dim foncees As New List(Of Double)()
            Dim niveauClair As Double, niveauFonce As Double, marge As Integer
            Using gris As New Mat()
                If source.Channels() = 1 Then
                    source.CopyTo(gris)
                Else
                    Cv2.CvtColor(source, gris, ColorConversionCodes.BGR2GRAY)
                End If
                For Each zone In zones
                    If zone Is Nothing OrElse zone.Slots Is Nothing Then Continue For
                    Dim wr = GetDetectionZone(zone.NumeroZone)
                    Dim x0 As Double = Math.Min(Math.Min(wr.P1.X, wr.P2.X), Math.Min(wr.P3.X, wr.P4.X))
                    Dim y0 As Double = Math.Min(Math.Min(wr.P1.Y, wr.P2.Y), Math.Min(wr.P3.Y, wr.P4.Y))
                    Dim yBas As Double = Math.Max(Math.Max(wr.P1.Y, wr.P2.Y), Math.Max(wr.P3.Y, wr.P4.Y))
                    Dim pasZone As Double = _warpCalibration.HauteurSlotZone(zone.NumeroZone)
                    For idxSlot As Integer = 0 To zone.Slots.Count - 1
                        Dim slot = zone.Slots(idxSlot)
                        If slot Is Nothing OrElse (slot.Etat <> 1 AndAlso slot.Etat <> 2) OrElse slot.Cercle.Radius <= 0 Then Continue For
                        ' Zones above 12 stack their cells downward from the top of the zone.
                        ' Zones 1 to 12 stack them upward from the bottom, with cell 0 lowest. The
                        ' circle centre is relative to its cell, so the cell offset is added to
                        ' the zone's top-left corner.
                        Dim yBase As Double = If(zone.NumeroZone > 12,
                                                 idxSlot * pasZone,
                                                 yBas - y0 - (idxSlot + 1) * pasZone)
                        Dim cx As Integer = CInt(Math.Round(x0 + slot.Cercle.Center.X))
                        Dim cy As Integer = CInt(Math.Round(y0 + yBase + slot.Cercle.Center.Y))
                        ' Only a disc of 60% of the detected radius is averaged, with at least 3
                        ' pixels. This keeps the sample on the checker's face.
                        Dim r As Integer = Math.Max(3, CInt(Math.Round(slot.Cercle.Radius * 0.6)))
                        ' The square is clipped to the image. A clipped square under 3 pixels on a
                        ' side gives no sample.
                        Dim cadre As Rect = New Rect(cx - r, cy - r, 2 * r + 1, 2 * r + 1).Intersect(New Rect(0, 0, gris.Width, gris.Height))
                        If cadre.Width < 3 OrElse cadre.Height < 3 Then Continue For
                        Using tuile As New Mat(gris, cadre), masque As New Mat(cadre.Height, cadre.Width, MatType.CV_8UC1, Scalar.All(0))
                            ' The disc centre is given relative to the clipped tile, not to the
                            ' image.
                            Cv2.Circle(masque, New Point(cx - cadre.X, cy - cadre.Y), r, Scalar.All(255), -1, LineTypes.AntiAlias, Nothing)
                            Dim niveau As Double = Cv2.Mean(tuile, masque).Val0
                            If slot.Etat = 1 Then clairs.Add(niveau) Else foncees.Add(niveau)
                        End Using
                    Next
                Next
            End Using
            ' With fewer than five checkers of either colour, no margin is reported. An empty
            ' string always means no warning.
            If clairs.Count < 5 OrElse foncees.Count < 5 Then Return ""
            clairs.Sort() : foncees.Sort()
            ' Lower tenth of the light levels against upper tenth of the dark ones, so a few
            ' misread checkers do not decide the margin. With 11 of each, index floor(0.1*10)=1 is
            ' the second darkest light checker and index floor(0.9*10)=9 is the second lightest
            ' dark one.
            niveauClair = clairs(CInt(Math.Floor(0.1 * (clairs.Count - 1))))
            niveauFonce = foncees(CInt(Math.Floor(0.9 * (foncees.Count - 1))))
            marge = CInt(Math.Round(niveauClair - niveauFonce))
            If marge >= SeuilMargeContrasteDames Then Return ""
            Return Traduction.Tr("frmMatch.depart.ContrasteDamesFaible",
                                 "Reconnaissance fragile : sur la photo, des dames claires et foncées ont presque le même niveau de gris (marge {0}, conseillé : au moins {1}). Éclairez le plateau plus franchement, sans reflets ni lumière orangée, ou prenez un jeu de dames plus contrasté. Le match peut commencer quand même.",
                                 marge.ToString(), SeuilMargeContrasteDames.ToString())
        Catch ex As Exception
            ' Any failure only suppresses the advisory message. It never blocks the match.
            Return ""
        End Try
    End Function

    ' Un écart d'une seule dame sur une zone d'une seule couleur est expliqué quand
    ' la pile vue présente exactement un trou (case vide sous la dernière dame de
    ' cette couleur).
    Private Shared Function TrouDePileExpliqueParAttendu(zoneVue As CheckerDetector.ZoneDetectionResult, att As (Item1 As Integer, Item2 As Integer),
                                                         vuJ1 As Integer, vuJ2 As Integer, sansCouleur As Integer) As Boolean
        ' Any uncoloured cell in the zone rules out this explanation.
        If zoneVue Is Nothing OrElse sansCouleur > 0 Then Return False
        ' Exactly one colour must be seen in the zone.
        If (vuJ1 > 0) = (vuJ2 > 0) Then Return False
        Dim c As Integer = If(vuJ1 > 0, 1, 2)
        Dim vu As Integer = If(c = 1, vuJ1, vuJ2)
        Dim exp As Integer = If(c = 1, att.Item1, att.Item2)
        ' The expected zone must hold only that same colour, and the counts must differ by exactly
        ' one.
        If (If(c = 1, att.Item2, att.Item1)) <> 0 OrElse Math.Abs(exp - vu) <> 1 Then Return False
        Dim dernier As Integer = -1
        For i As Integer = 0 To zoneVue.Slots.Count - 1
            If zoneVue.Slots(i).Etat = c Then dernier = i
        Next
        ' A last checker in cell 0 has no cell below it, so it cannot sit above a hole.
        If dernier < 1 Then Return False
        Dim blancs As Integer = 0
        For j As Integer = 0 To dernier - 1
            If zoneVue.Slots(j).Etat = 0 Then blancs += 1
        Next
        ' Example: cells [1,0,1,1] give a last light checker at index 3 with one empty cell below
        ' it, so the zone is explained.
        Return blancs = 1
    End Function

    ''' <summary>
    ''' Compte les écarts entre le compte de chaque zone et la position de départ
    ''' attendue ; les cellules sans couleur comblent d'abord les dames manquantes
    ''' et un trou de pile expliqué n'est pas compté.
    ''' </summary>
    Private Shared Function EcartsControleDepart(zones As List(Of CheckerDetector.ZoneDetectionResult),
                                                 attendu As Func(Of Integer, (Item1 As Integer, Item2 As Integer)),
                                                 details As List(Of String)) As Integer
        Dim ecarts As Integer = 0
        For numeroZone As Integer = 1 To 24
            ' A zone that is not in the list counts as seen empty. The list itself must not be
            ' Nothing.
            Dim zoneVue = zones.FirstOrDefault(Function(z) z.NumeroZone = numeroZone)
            Dim att As (Item1 As Integer, Item2 As Integer) = attendu(numeroZone)
            Dim vuJ1 As Integer = 0, vuJ2 As Integer = 0, sansCouleur As Integer = 0
            If zoneVue IsNot Nothing Then
                vuJ1 = zoneVue.Slots.Where(Function(sl) sl.Etat = 1).Count()
                vuJ2 = zoneVue.Slots.Where(Function(sl) sl.Etat = 2).Count()
                sansCouleur = zoneVue.Slots.Where(Function(sl) sl.Etat = 3).Count()
            End If
            If TrouDePileExpliqueParAttendu(zoneVue, att, vuJ1, vuJ2, sansCouleur) Then Continue For
            Dim manque As Integer = Math.Max(0, att.Item1 - vuJ1) + Math.Max(0, att.Item2 - vuJ2)
            Dim depasse As Integer = Math.Max(0, vuJ1 - att.Item1) + Math.Max(0, vuJ2 - att.Item2)
            ' Les cellules sans couleur comblent d'abord les dames manquantes de la zone ;
            ' celles qui restent comptent comme des dames en trop.
            Dim surplus As Integer = Math.Min(sansCouleur, manque)
            ' Example: expected 5 light, seen 3 light and 3 uncoloured. Missing is 2, and both are
            ' filled by uncoloured cells. The third uncoloured cell counts as one extra, giving 1
            ' discrepancy.
            Dim erreurs As Integer = depasse + (manque - surplus) + (sansCouleur - surplus)
            If erreurs = 0 Then Continue For
            ecarts += erreurs
            If details IsNot Nothing Then
                Dim d1 = manque - surplus
                Dim d2 = depasse + (sansCouleur - surplus)
                details.Add($"zone {numeroZone} : attendu {att.Item1} claire(s) / {att.Item2} foncée(s), " &
                            $"vu {vuJ1} / {vuJ2}" & If(sansCouleur > 0, $" + {sansCouleur} sans couleur", "") &
                            $" -> {erreurs} écart(s)" & If(d1 > 0, $", manque {d1}", "") & If(d2 > 0, $", en trop {d2}", ""))
            End If
        Next
        Return ecarts
    End Function

    Private Function ChoisirOrientationTolerante(ecartsNormale As Integer, detailsNormale As List(Of String),
                                                 ecartsRetournee As Integer, detailsRetournee As List(Of String),
                                                 origine As String, ByRef message As String) As Boolean?
        _remarqueControleDepart = ""
        ' On a tie, the normal orientation is chosen.
        Dim normalePlusProche As Boolean = ecartsNormale <= ecartsRetournee
        Dim meilleur As Integer = Math.Min(ecartsNormale, ecartsRetournee)
        Dim pire As Integer = Math.Max(ecartsNormale, ecartsRetournee)
        Dim detailsMeilleure = If(normalePlusProche, detailsNormale, detailsRetournee)

        Dim detail As String
        For Each detail In detailsMeilleure
        Next

        ' Aucun écart : tout va bien
        If ecartsNormale = 0 AndAlso ecartsRetournee = 0 Then
            message = ""
            Return Nothing
        End If

        ' Un écart isolé dans l'orientation nettement la plus proche : on tolère
        If meilleur <= 1 AndAlso pire > meilleur + 1 Then
            message = ""
            If meilleur > 0 Then
                _remarqueControleDepart = $"{meilleur} écart(s) de détection toléré(s) ({String.Join(" ; ", detailsMeilleure)})."
            End If
            Return normalePlusProche
        End If

        ' Records the closest orientation so its discrepancies can be shown to the player.
        NoterPointsErreurDepart(detailsMeilleure, normalePlusProche)
        _orientationNormaleErreursDepart = normalePlusProche
        ' The "XGID" origin gets its own message. This caller always passes "position standard".
        message = If(origine = "XGID",
                     $"Le plateau ne correspond pas à la position XGID ({meilleur} écart(s)).",
                     "Position de départ incorrecte." & ControlChars.CrLf & "Merci de corriger le plateau.")
        Return Nothing
    End Function

    Private Function VerifierPositionDepart(zones As List(Of CheckerDetector.ZoneDetectionResult), ByRef message As String) As Boolean
        ' Compare la position vue aux positions de départ attendues, dans les deux orientations du plateau
        Dim attenduAvec As Func(Of Dictionary(Of Integer, (Integer, Integer)), Func(Of Integer, (Integer, Integer))) =
            Function(position As Dictionary(Of Integer, (Integer, Integer)))
                Return Function(numeroZone As Integer) As (Integer, Integer)
                           ' Compte attendu (claires, foncées) de la zone ; une zone absente est vide
                           ' The tables hold (colour, count): colour 1 puts the count on the light side.
                           If position.ContainsKey(numeroZone) Then
                               Return If(position(numeroZone).Item1 = 1, (position(numeroZone).Item2, 0), (0, position(numeroZone).Item2))
                           End If
                           Return (0, 0)
                       End Function
            End Function

        Dim ecartsNormale As Integer, ecartsRetournee As Integer, choix As Boolean?
        Dim detailsNormale As New List(Of String), detailsRetournee As New List(Of String)
        ecartsNormale = EcartsControleDepart(zones, attenduAvec(PositionDepartAttendue), detailsNormale)
        ecartsRetournee = EcartsControleDepart(zones, attenduAvec(PositionDepartAttendueRetournee), detailsRetournee)
        choix = ChoisirOrientationTolerante(ecartsNormale, detailsNormale,
                                            ecartsRetournee, detailsRetournee,
                                            "position standard", message)
        ' On refusal, the orientation fields keep their previous values.
        If Not choix.HasValue Then Return False
        ' True means the normal orientation was chosen.
        _orientationRetournee = Not CBool(choix)
        _orientationNormaleConfirmee = CBool(choix)
        Return True
    End Function

    ' Photo redressée du contrôle de départ en cours, et son avertissement de contraste.
    Private _photoControleDepart As String
    Private _dernierAvertissementContrasteDepart As String = ""

    ''' <summary>
    ''' Compare la position lue sur la photo du contrôle de départ à la position de départ
    ''' attendue : la position standard, ou celle de <paramref name="positionXgid"/> pour un départ
    ''' .xgid. Les points en erreur vont dans <paramref name="dicError"/>, les flèches aux couleurs
    ''' inversées dans <paramref name="couleursInversees"/> (si <paramref name="VerifierCouleurDames"/>),
    ''' l'orientation la plus proche dans <paramref name="orientationNormale"/>. Avec
    ''' <paramref name="MemeAspectPoints"/>, les cercles confus des zones logo des flèches attendues
    ''' vides sont des reliquats du décor. Sur refus, <paramref name="message"/> dit pourquoi.
    ''' </summary>
    Private Function ComparerAuDepart(dicError As Dictionary(Of Integer, Integer), ByRef message As String, positionXgid As String,
                                      couleursInversees As HashSet(Of Integer), ByRef orientationNormale As Boolean?,
                                      MemeAspectPoints As Boolean, VerifierCouleurDames As Boolean,
                                      ByRef RemarqueControle As String) As Boolean
        ' The checks below write straight into the caller's collections.
        _pointsErreurDepart = dicError
        _pointsCouleursInverseesDepart = If(VerifierCouleurDames, couleursInversees, New HashSet(Of Integer))
        _dernierAvertissementContrasteDepart = ""
        Dim depart As DepartXgid = Nothing
        If Not String.IsNullOrEmpty(positionXgid) Then
            depart = New DepartXgid With {.Texte = positionXgid, .Position = SnapshotDepuisXgidBanc(positionXgid)}
        End If
        ' A point is expected empty when it is empty in both orientations of the board.
        Dim zoneVide As Func(Of Integer, Boolean) =
            Function(z As Integer) If(depart Is Nothing,
                                      Not PositionDepartAttendue.ContainsKey(z),
                                      DamesXgid(depart.Position, z).Item1 + DamesXgid(depart.Position, z).Item2 + DamesXgid(depart.Position, 25 - z).Item1 + DamesXgid(depart.Position, 25 - z).Item2 = 0)
        Using warp As Mat = LireWarp(_photoControleDepart), analyse As Mat = warp.Clone()
            Dim zones = DetecterZonesDepartSansCompletion(warp, analyse, If(MemeAspectPoints, zoneVide, Nothing))
            Dim conforme As Boolean = If(depart Is Nothing, VerifierPositionDepart(zones, message), VerifierPositionXgid(zones, depart, message))
            conforme = ControlerBarreEtManquantesDepart(zones, analyse, depart, conforme, message)
            _dernierAvertissementContrasteDepart = MesurerContrasteDamesDepart(analyse, zones)
            orientationNormale = _orientationNormaleErreursDepart
            RemarqueControle = _remarqueControleDepart
            Return conforme
        End Using
    End Function

    ''' <summary>Avertissement de contraste des dames de la dernière comparaison au départ ("" sans
    ''' avertissement).</summary>
    Private Function DernierAvertissementContrasteDepart() As String
        Return _dernierAvertissementContrasteDepart
    End Function

    ''' <summary>
    ''' Vérifie, sur la photo du contrôle de départ, que le videau est à sa place de départ : au
    ''' centre de la bande, ou du côté de son propriétaire <paramref name="couleur"/> ("white",
    ''' "black") pour un départ .xgid.
    ''' </summary>
    Private Function ComparerVideauAuDepart(couleur As String, ByRef message As String) As Boolean
        Dim placeVideau As String
        Select Case NormaliserProprietaireVideau(couleur)
            Case "white" : placeVideau = If(Not _orientationNormaleConfirmee, "bas", "haut")
            Case "black" : placeVideau = If(Not _orientationNormaleConfirmee, "haut", "bas")
            Case Else : placeVideau = "centre"
        End Select
        Dim videau As VideauBande = LocaliserVideauBande(_photoControleDepart)
        If videau.Trouve AndAlso videau.Place = placeVideau Then
            message = ""
            Return True
        End If
        message = If(videau.Trouve,
                     Traduction.Tr("frmMatch.depart.VideauMalPlace", "Le videau est vu en « {0} » sur la bande, il est attendu en « {1} ».", videau.Place, placeVideau),
                     Traduction.Tr("frmMatch.depart.VideauAbsent", "Le videau n'est pas vu sur la bande : posez-le en {0}.", placeVideau))
        Return False
    End Function

    ''' <summary>
    ''' Indique si la présentation du videau vue sur la photo doit être écartée :
    ''' videau possédé resté au centre de la bande (signalé au joueur), déplacement
    ''' de dames du doubleur, videau mal placé, coupé ou caché, doublement impossible
    ''' ou videau fragmenté en plusieurs petites taches.
    ''' </summary>
    Private Function PresentationVideauEcartee(doubleur As PlayerColor) As Boolean
        ' This check relies on the marker text that the photo analysis writes into Detail. It runs
        ' first because it is the only case that also alerts the player.
        If Not String.IsNullOrEmpty(_videauBandePhoto.Detail) AndAlso _videauBandePhoto.Detail.Contains(MarqueVideauPossedeAuCentre) Then
            JournaliserEvenement($"Videau possédé vu au centre de la bande à l'appui de {NomJoueurAffiche(doubleur)} : pas une présentation (fin de manche, videau remis à zéro ?).")
            Dim msgCentre = Traduction.Tr("frmMatch.alerte.VideauPossedeAuCentre",
                "Le videau est au centre de la bande alors qu'il appartient à un joueur : ce n'est pas une proposition. Si la manche est finie ou le videau remis à zéro, corrigez-le (clic droit sur la liste, ou Outils > Repartir de la position du plateau).")
            ' The alert is shown on the UI thread, and the check does not wait for it.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New Action(Sub() AfficherAlerteJeu(msgCentre, 10000, False)))
            Else
                AfficherAlerteJeu(msgCentre, 10000, False)
            End If
            Return True
        End If
        Dim joueurDames = DeplacementDamesDuJoueur(doubleur)
        If joueurDames <> "" Then
            ' Remembers which player's presentation was set aside for a checker move.
            _presentationEcarteeParDeplacement = doubleur
            Return True
        End If
        If VideauPetitALaPlaceAuCoup(_videauBandePhoto.Detail) <> "" Then Return True
        If VideauCoupeParLeBord(_videauBandePhoto.Detail) <> "" Then Return True
        If VideauModeleALaPlace() <> "" Then Return True
        If VideauCacheSousPileSorties() <> "" Then Return True
        If doubleur = PlayerColor.White OrElse doubleur = PlayerColor.Black Then
            Dim raison As String = RaisonDoublerImpossible(doubleur)
            ' A cube owned by the opponent always sets the presentation aside.
            If raison <> "" AndAlso raison = RaisonVideauChezAdversaire Then Return True
            If raison <> "" Then
                ' Any other reason to refuse a double is ignored only when the photo and the board
                ' differ by 0 to 2 checkers. A negative count also sets the presentation aside.
                Dim ecart As Integer = EcartDamesPhotoPlateau()
                If ecart >= 0 AndAlso ecart < 3 Then Return False
                Return True
            End If
        End If
        ' The presentation is also set aside when the clustered fragments cover at least 2500
        ' pixels in total.
        Return SurfaceVideauFragmente(_videauBandePhoto.Detail) >= 2500
    End Function

    ''' <summary>
    ''' Surface totale des petites taches regroupées autour de la plus grande, quand
    ''' le videau apparaît fragmenté en plusieurs taches jugées trop petites.
    ''' </summary>
    Private Function SurfaceVideauFragmente(detail As String) As Integer
        If String.IsNullOrEmpty(detail) Then Return 0
        Dim taches As New List(Of (Surface As Integer, X As Double, Y As Double))
        ' Parses entries such as "tache N px (X;Y) ... -> trop petite" separated by " ; ".
        ' Changing that text format silently disables this check.
        For Each element In detail.Split(New String() {" ; "}, StringSplitOptions.None)
            If element.Contains("-> trop petite") Then
                Dim m = System.Text.RegularExpressions.Regex.Match(element, "tache (\d+) px \((-?\d+);(-?\d+)\)")
                If m.Success Then
                    taches.Add((Integer.Parse(m.Groups(1).Value), Double.Parse(m.Groups(2).Value),
                                Double.Parse(m.Groups(3).Value)))
                End If
            End If
        Next
        If taches.Count < 2 Then Return 0
        Dim plusGrande = taches.OrderByDescending(Function(t) t.Surface).First()
        ' Fragments count when they lie within twice the square root of the largest fragment's
        ' area. For 400 pixels that is a 40-pixel radius. The largest fragment always counts, at
        ' distance 0.
        Dim secondesTaches = taches.Where(Function(t) Math.Sqrt((t.X - plusGrande.X) ^ 2 + (t.Y - plusGrande.Y) ^ 2) <= 2 * Math.Sqrt(plusGrande.Surface)).ToList()
        ' The largest fragment plus at least one neighbour is required.
        If secondesTaches.Count < 2 Then Return 0
        Return secondesTaches.Sum(Function(t) t.Surface)
    End Function

    ''' <summary>
    ''' N'accepte une tache comme videau que si sa hauteur ne dépasse pas quatre
    ''' cases et si son rapport largeur/hauteur reste dans les bornes ; une tache
    ''' étroite n'est admise que si elle est assez large par rapport à une case.
    ''' </summary>
    Private Function FormeVideauPlausible(cadre As Rect) As Boolean
        If cadre.Width <= 0 OrElse cadre.Height <= 0 Then Return False
        If _warpCalibration IsNot Nothing AndAlso _warpCalibration.SlotHeight > 0 AndAlso
           cadre.Height > 4 * _warpCalibration.SlotHeight Then
            Return False
        End If
        Dim rapport As Double = cadre.Width / cadre.Height
        If rapport > RapportMaxFormeVideau Then
            Return False
        End If
        ' A width/height ratio from 0.6 to 2.5 is accepted outright.
        If rapport >= 0.6 Then
            Return True
        End If
        If _warpCalibration IsNot Nothing AndAlso _warpCalibration.SlotHeight > 0 Then
            ' Example: with cells 50 high, a 35x70 box has a ratio of 0.5 but a width of 35 ≥ 30,
            ' so it is accepted. Without calibration, narrow boxes are always rejected.
            Return cadre.Width >= 0.6 * _warpCalibration.SlotHeight
        End If
        Return False
    End Function

    ' Zone du videau dans l'image, bornée à droite par la limite réglée de la bande
    ' ou, à défaut, par le bord de la mallette détecté dans l'image.
    Private Function GetZoneVideauRect(img As Mat) As Rect
        If img Is Nothing Then Return New Rect(0, 0, 0, 0)
        Dim zoneBrute As Rect = GetZoneVideauRect(img.Width, img.Height)
        Dim zoneImage As Rect = zoneBrute.Intersect(New Rect(0, 0, img.Width, img.Height))
        ' When the zone barely overlaps the image, the unclipped zone is returned as is.
        If zoneImage.Width < 20 OrElse zoneImage.Height < 20 Then Return zoneBrute
        Dim limite As Integer
        If _warpCalibration.LimiteBandeVideauReglee() Then
            Dim fin As Integer = CInt(_warpCalibration.FinBandeVideau())
            ' The set limit is clamped inside the zone, keeping the width at least 1.
            fin = Math.Max(zoneImage.X + 1, Math.Min(zoneImage.Right, fin))
            If fin <> _limiteBandeReglageTracee Then
                _limiteBandeReglageTracee = fin
            End If
            Return New Rect(zoneImage.X, zoneImage.Y, fin - zoneImage.X, zoneImage.Height)
        End If
        If img.Empty() Then Return zoneBrute
        limite = LimiteDroiteMallette(img, zoneImage)
        If limite < 0 Then Return zoneBrute
        ' Limits within 6 pixels of the previous one keep the previous value, so the zone does not
        ' jitter between frames.
        If _limiteMalletteX >= 0 AndAlso Math.Abs(limite - _limiteMalletteX) <= 6 Then
            limite = _limiteMalletteX
        Else
            _limiteMalletteX = limite
        End If
        If limite <= zoneImage.X Then Return zoneBrute
        Return New Rect(zoneImage.X, zoneImage.Y, limite - zoneImage.X, zoneImage.Height)
    End Function

    ' Cherche, dans la moitié droite de la zone, le début d'une bande nettement plus
    ' claire (médiane de chaque colonne) que la moitié gauche : le bord de la mallette.
    Private Function LimiteDroiteMallette(img As Mat, roi As Rect) As Integer
        Using zone As New Mat(img, roi)
            Using gris As New Mat()
                If zone.Channels() = 1 Then
                    zone.CopyTo(gris)
                ElseIf zone.Channels() = 4 Then
                    Cv2.CvtColor(zone, gris, ColorConversionCodes.BGRA2GRAY)
                Else
                    Cv2.CvtColor(zone, gris, ColorConversionCodes.BGR2GRAY)
                End If
                Dim largeur As Integer = gris.Cols
                Dim hauteur As Integer = gris.Rows
                Dim medianes(largeur - 1) As Integer
                Dim histo(255) As Integer
                ' The median is the first level whose cumulative count reaches half the rows. With
                ' 5 rows that is the third smallest value.
                Dim moitie As Integer = (hauteur + 1) \ 2
                Dim seuil As Double
                Dim limite As Integer, compte As Integer
                For col As Integer = 0 To largeur - 1
                    Array.Clear(histo, 0, histo.Length)
                    Dim cumul As Integer
                    For ligne As Integer = 0 To hauteur - 1
                        histo(gris.At(Of Byte)(ligne, col)) += 1
                    Next
                    cumul = 0
                    For niveau As Integer = 0 To 255
                        cumul += histo(niveau)
                        If cumul >= moitie Then
                            medianes(col) = niveau
                            Exit For
                        End If
                    Next
                Next
                Dim gauche As Integer() = medianes.Take(Math.Max(1, largeur \ 2)).OrderBy(Function(m) m).ToArray()
                ' Bright means at least 50 levels above the median of the left half's column
                ' medians.
                seuil = gauche(gauche.Length \ 2) + 50.0
                limite = -1
                compte = 0
                ' Scanning from the right edge, the limit moves left while bright columns still
                ' make up at least 90% of the columns from there to the edge. Example: at 20
                ' columns from the edge, 18 must be bright.
                For col As Integer = largeur - 1 To largeur \ 2 Step -1
                    Dim clair As Boolean = medianes(col) >= seuil
                    If clair Then
                        compte += 1
                    End If
                    If clair AndAlso compte >= 0.9 * (largeur - col) Then
                        limite = col
                    End If
                Next
                ' A bright band narrower than 5 columns is not taken as the case edge.
                If limite < 0 OrElse largeur - limite < 5 Then
                    Return -1
                End If
                ' Steps back 4 columns, but not below 1, and converts to image coordinates.
                Return roi.X + Math.Max(1, limite - 4)
            End Using
        End Using
    End Function

    ' Décrit un déplacement de dames du joueur vu sur la photo (une dame en moins à
    ' un point, une en plus à un point situé plus loin dans son sens de jeu, ou des
    ' dames sorties) ; chaîne vide sinon.
    Private Function DeplacementDamesDuJoueur(joueur As PlayerColor) As String
        If joueur <> PlayerColor.White AndAlso joueur <> PlayerColor.Black Then Return ""
        Dim zones As List(Of CheckerDetector.ZoneDetectionResult) = _zonesDerniereVerificationVideau
        If zones Is Nothing OrElse zones.Count = 0 OrElse _boardManager Is Nothing Then Return ""
        Dim etatJoueur As Integer = If(joueur = PlayerColor.White, 1, 2)
        Dim pointsEnMoins As New List(Of Integer)()
        Dim pointsEnPlus As New List(Of Integer)()
        For Each zone In zones
            If zone.NumeroZone >= 1 AndAlso zone.NumeroZone <= 24 Then
                Dim point As Integer = ZoneJeuCamera(zone.NumeroZone)
                ' Uncoloured cells may be the player's when counting a missing checker, but only
                ' sure cells count as an extra one. Both tests need clear evidence.
                Dim vusAuPlus As Integer = zone.Slots.Where(Function(sl) sl.Etat = etatJoueur OrElse sl.Etat = 3).Count()
                Dim vusSurs As Integer = zone.Slots.Where(Function(sl) sl.Etat = etatJoueur).Count()
                Dim pile As CheckerStack = _boardManager.GetPointCounts(point)
                Dim attendu As Integer = If(joueur = PlayerColor.White, pile.WhiteCount, pile.BlackCount)
                ' Expected counts above 5 are capped at 5, so only the first five of a stack are
                ' compared.
                Dim attenduVisible As Integer = Math.Min(5, attendu)
                If vusAuPlus < attenduVisible Then
                    pointsEnMoins.Add(point)
                End If
                If vusSurs > attenduVisible Then
                    pointsEnPlus.Add(point)
                End If
            End If
        Next
        For Each depart As Integer In pointsEnMoins
            For Each arrivee As Integer In pointsEnPlus
                ' White must land on a lower point number and Black on a higher one.
                If If(joueur = PlayerColor.White, arrivee < depart, arrivee > depart) Then
                    Return String.Format("une dame en moins au point {0}, une en plus au point {1}", depart, arrivee)
                End If
            Next
        Next
        ' Checkers borne off are looked for only when no move between points was found.
        Dim sorties As String = DamesSortiesDuJoueur(joueur, zones, etatJoueur)
        If sorties <> "" Then
            Return sorties
        Else
            Return ""
        End If
    End Function

End Class
