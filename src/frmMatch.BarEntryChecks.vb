Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports System.Net.Http
Imports System.Text.Json
Imports System.IO.Compression
Imports System.Net.Mail

Imports System.Drawing.Imaging
Imports OpenCvSharp.Dnn
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.Logging

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    ' Private Const DilatationDifferenceReferenceLogo As Integer = 19
    Private Const SlotsMinControleGlobalDecor As Integer = 10

#Region "Barre vidée, arrivées depuis la barre et entrée du mauvais côté"
    ' Compte les slots restés inchangés entre la photo d'avant le coup et celle d'après
    ' alors qu'une dame aurait dû y arriver (au-dessus des dames déjà présentes avant le
    ' coup ou détectées). Un slot n'est retenu que si rien n'y montre une arrivée : il faut
    ' un contraste suffisant avec la dame mesurée juste en dessous, un écart couleur et un
    ' changement de texture restés faibles.
    ' Paramètres :
    '   - avant : état du jeu avant le coup.
    '   - apres : état du jeu après le coup.
    '   - detecteClair, detecteFonce : dames détectées sur chaque point.
    '   - slotsInchanges : mesures des slots entre les deux photos.
    '   - details : description des slots retenus.
    '   - ecartes : description des slots écartés, avec la raison du rejet.
    Private Function ArriveesNonVuesSurSlotInchange(avant As EtatJeu, apres As EtatJeu, detecteClair() As Integer, detecteFonce() As Integer, slotsInchanges As Dictionary(Of String, MesureSlotPhotoAvant), couleurJoueur As Integer, details As List(Of String), Optional ecartes As List(Of String) = Nothing) As Integer
        Dim compte As Integer = 0
        ' With no slot measures at all, nothing can be judged and the count is 0.
        If avant Is Nothing OrElse apres Is Nothing OrElse slotsInchanges Is Nothing OrElse slotsInchanges.Count = 0 Then Return 0
        For point As Integer = 1 To 24
            For couleur As Integer = 1 To 2
                Dim avantVisibles As Integer = Math.Min(5, If(couleur = 1, avant.Clair(point), avant.Fonce(point)))
                Dim apresVisibles As Integer = Math.Min(5, If(couleur = 1, apres.Clair(point), apres.Fonce(point)))
                ' Slots run from the higher of the pre-move stack and the detected stack up to the
                ' expected after-move height. Expected stacks are capped at five; detected counts
                ' are used as given and must be indexed 1 to 24.
                Dim visibles As Integer = If(couleur = 1, detecteClair(point), detecteFonce(point))
                ' Slots où une dame de cette couleur est attendue après le coup
                ' au-dessus des dames déjà présentes ou détectées.
                For slot As Integer = Math.Max(visibles, avantVisibles) To apresVisibles - 1
                    Dim mesure As MesureSlotPhotoAvant = Nothing
                    If Not slotsInchanges.TryGetValue(CheckerDetector.CleSlot(point, slot), mesure) Then
                        Continue For
                    End If
                    ' A slot that changed between the photos may hold the arrival, so it is never
                    ' counted as unseen.
                    If mesure.Change Then
                        Continue For
                    End If
                    Dim detail As String = $"point {NumeroPourAffichageJoueur(point, couleurJoueur)} slot {slot}, " & If(couleur = 1, "claire", "foncée") & $" — écart couleur {mesure.EcartCouleur:F1}, texture {mesure.TextureAvant:F1} -> {mesure.TextureApres:F1}"
                    ' Contrôle du contraste avec la dame mesurée juste en dessous.
                    Dim ecartement As String = ""
                    Dim dessous As MesureSlotPhotoAvant = Nothing
                    Dim premierGarni As Integer = Math.Max(avantVisibles, visibles)
                    ' Only the first expected slot above a real checker has a measured checker
                    ' under it. Slot 0 and higher slots are always set aside as "contrast
                    ' unknown", so each point and colour adds at most one to the count.
                    If slot = 0 OrElse premierGarni < slot OrElse Not slotsInchanges.TryGetValue(CheckerDetector.CleSlot(point, slot - 1), dessous) Then
                        ecartement = "pas de dame mesurée juste en dessous : contraste inconnu"
                    Else
                        ' Contrast is the largest per-channel gap between the checker below in the
                        ' after photo and this slot in the before photo, that is, how much a
                        ' checker landing here would change the slot.
                        Dim contraste As Double = Math.Max(Math.Abs(dessous.ApresB - mesure.AvantB), Math.Max(Math.Abs(dessous.ApresG - mesure.AvantG), Math.Abs(dessous.ApresR - mesure.AvantR)))
                        Dim ecartTexture As Double = Math.Abs(dessous.TextureApres - mesure.TextureAvant)
                        ' Seuils proportionnels au contraste et à l'écart de texture
                        Dim seuilCouleur As Double = 0.7 * contraste
                        ' Example: a contrast of 40 and a texture gap of 3 give a colour threshold
                        ' of 28 and a texture threshold of max(2, 1.05) = 2.
                        Dim seuilTexture As Double = Math.Max(2.0, 0.35 * ecartTexture)
                        detail &= $", contraste avec la dame du dessous {contraste:F1} (texture {ecartTexture:F1})"
                        If contraste < 5.0 Then
                            ecartement = $"contraste < {5.0:F0} : une vraie dame changerait peu le slot"
                        ElseIf mesure.EcartCouleur >= seuilCouleur Then
                            ecartement = $"écart couleur ≥ {seuilCouleur:F1} ({0.7:P0} du contraste) : arrivée possible"
                        ElseIf Math.Abs(mesure.TextureApres - mesure.TextureAvant) >= seuilTexture Then
                            ecartement = $"texture changée de {seuilTexture:F1} ou plus : arrivée possible"
                        End If
                    End If
                    ' Any rejection reason excludes the slot from the count, including an unknown
                    ' contrast.
                    If ecartement <> "" Then
                        If ecartes IsNot Nothing Then ecartes.Add(detail & " (" & ecartement & ")")
                        Continue For
                    End If
                    compte = compte + 1
                    If details IsNot Nothing Then details.Add(detail)
                Next slot
            Next couleur
        Next point
        Return compte
    End Function

    ' Retourne True si des dames du joueur sont entrées depuis la barre : la photo
    ' montre plus de dames du joueur sur le plateau qu'il ne devrait en rester.
    ' texte décrit la mesure et le verdict.
    Private Function DamesSortiesDeLaBarre(zones As List(Of CheckerDetector.ZoneDetectionResult), etatDepart As EtatJeu, couleurJoueur As Integer, slotsPhotoAvant As Dictionary(Of String, MesureSlotPhotoAvant), minimumEnTrop As Integer, ByRef texte As String) As Boolean
        texte = ""
        If zones Is Nothing OrElse etatDepart Is Nothing OrElse (couleurJoueur <> 1 AndAlso couleurJoueur <> 2) Then Return False
        ' PasAngleModeleVideau (15) is used as each side's total number of checkers.
        Dim barre As Integer = etatDepart.Barre(couleurJoueur)
        If barre <= 0 Then Return False
        Dim autreCouleur As Integer = 3 - couleurJoueur
        Dim sorties As Integer = If(couleurJoueur = 1, etatDepart.SortiesClair, etatDepart.SortiesFoncee)
        Dim sortiesAdverse As Integer = If(autreCouleur = 1, etatDepart.SortiesClair, etatDepart.SortiesFoncee)
        ' Dames du joueur encore à l'intérieur : ni sur la barre ni sorties
        Dim resteAuPlateau As Integer = PasAngleModeleVideau - barre - sorties
        ' Dames de l'adversaire encore à l'intérieur
        Dim resteAuPlateauAdverse As Integer = PasAngleModeleVideau - etatDepart.Barre(autreCouleur) - sortiesAdverse
        Dim dansCouleur As Integer = 0       ' dames vues de la couleur du joueur
        Dim auAdverse As Integer = 0         ' dames vues de la couleur de l'adversaire
        Dim douteuses As Integer = 0         ' dames lues sans couleur identifiée
        Dim slotsGarnisMesures As Integer = 0       ' slots mesurés garnis par une dame du joueur ou sans couleur
        Dim detailsGarnis As New List(Of String)
        For Each zone In zones
            Dim point As Integer = zone.NumeroZone
            If point < 1 OrElse point > 24 OrElse zone.Slots Is Nothing Then Continue For
            Dim premierGarni As Integer = Math.Min(5, etatDepart.Clair(point) + etatDepart.Fonce(point))
            For slotNumero As Integer = 0 To Math.Min(zone.Slots.Count, 5) - 1
                Dim slot As CheckerDetector.SlotDetectionResult = zone.Slots(slotNumero)
                ' A coloured checker recovered by the second pass is trusted as neither side and
                ' joins the colourless count.
                Dim arriveeSansFrappe As Boolean = slot.RecupereeSecondePasse AndAlso (slot.Etat = 1 OrElse slot.Etat = 2)
                Dim damesJoueur As Boolean = slot.Etat = couleurJoueur AndAlso Not arriveeSansFrappe
                Dim damesAdverses As Boolean = slot.Etat = autreCouleur AndAlso Not arriveeSansFrappe
                Dim douteux As Boolean = arriveeSansFrappe OrElse (slot.CercleCouleurInconnue AndAlso slot.Etat <> 1 AndAlso slot.Etat <> 2)
                If damesJoueur Then
                    dansCouleur += 1
                ElseIf damesAdverses Then
                    auAdverse += 1
                ElseIf douteux Then
                    douteuses += 1
                Else
                    Continue For
                End If
                If Not (damesJoueur OrElse douteux) Then Continue For
                ' Only slots at or above the pre-move stack (both colours, capped at five) can
                ' show an arrival, and only if a before-photo measure exists.
                If slotNumero < premierGarni OrElse slotsPhotoAvant Is Nothing Then Continue For
                Dim mesure As MesureSlotPhotoAvant = Nothing
                If Not slotsPhotoAvant.TryGetValue(CheckerDetector.CleSlot(point, slotNumero), mesure) Then Continue For
                slotsGarnisMesures += 1
                If mesure.Change Then detailsGarnis.Add($"point {NumeroPourAffichageJoueur(point, couleurJoueur)} slot {slotNumero}")
            Next slotNumero
        Next zone
        ' Dames sans couleur qui peuvent revenir à l'adversaire : au plus celles
        ' de ses dames restées sur le plateau et non vues
        Dim minTablier As Integer = Math.Min(douteuses, Math.Max(0, resteAuPlateauAdverse - auAdverse))
        ' Dames du joueur vues au-delà de celles qui devraient rester sur le plateau
        Dim enTrop As Integer = dansCouleur + (douteuses - minTablier) - resteAuPlateau
        ' texte stays empty when no extra checker is seen.
        If enTrop < 1 Then Return False
        ' Verdict : si des slots garnis ont été mesurés, il faut au moins une arrivée
        ' sur un slot changé ; sinon, au moins deux dames en trop.
        Dim pasJoueurChange As Boolean
        ' When no slot could be measured, one extra checker is treated as detection noise.
        If slotsGarnisMesures > 0 Then pasJoueurChange = detailsGarnis.Count >= 1 Else pasJoueurChange = enTrop >= 2
        ' Joueur bloqué avec les dés lus : exiger au moins minimumEnTrop dames en trop.
        pasJoueurChange = Not (enTrop < Math.Max(1, minimumEnTrop)) AndAlso pasJoueurChange
        Dim report As String = $"BARRE VIDÉE : {barre} dame(s) sur la barre, {resteAuPlateau} au plus sur le plateau ; photo : {dansCouleur} vue(s) " & $"de sa couleur + {douteuses - minTablier} sans couleur ({douteuses} en tout, {minTablier} laissée(s) à l'adversaire) = " & $"{enTrop} en trop ; slot(s) changé(s) depuis la photo d'avant le coup : " & If(detailsGarnis.Count = 0, If(slotsGarnisMesures = 0, "non mesurés", "aucun"), String.Join(", ", detailsGarnis)) & If(pasJoueurChange, " — dame(s) entrée(s) depuis la barre.", If(enTrop < minimumEnTrop, $" — non retenu (joueur bloqué avec les dés lus : {minimumEnTrop} dames en trop exigées, une seule est un écart de détection).", " — non retenu (aucune arrivée sur un slot changé)."))
        texte = report
        Return pasJoueurChange
    End Function

    ' Retourne True si des dames du joueur, alors sur la barre, sont apparues dans
    ' son propre jan sur des points de la valeur d'un dé lu (entrée du mauvais côté).
    ' points reçoit les points d'entrée (numérotation du joueur) triés dans l'ordre
    ' décroissant, texte décrit les arrivées retenues ou la raison du rejet.
    Private Function EntreeDuMauvaisCote(zones As List(Of CheckerDetector.ZoneDetectionResult), etatDepart As EtatJeu, couleurJoueur As Integer, desLus As List(Of Integer), slotsPhotoAvant As Dictionary(Of String, MesureSlotPhotoAvant), minimumArrivees As Integer, ByRef points As List(Of Integer), ByRef texte As String) As Boolean
        points = New List(Of Integer)
        texte = ""
        If zones Is Nothing OrElse etatDepart Is Nothing OrElse (couleurJoueur <> 1 AndAlso couleurJoueur <> 2) Then Return False
        Dim barre As Integer = etatDepart.Barre(couleurJoueur)
        If barre <= 0 Then Return False
        ' Valeurs des dés lus
        Dim des As HashSet(Of Integer) = New HashSet(Of Integer)
        If desLus IsNot Nothing Then
            For Each valeur In desLus
                If valeur >= 1 AndAlso valeur <= 6 Then des.Add(valeur)
            Next valeur
        End If
        Dim totalArrivees As Integer = 0
        Dim details As New List(Of String)
        For Each zone In zones
            Dim point As Integer = zone.NumeroZone
            If point <= 0 OrElse point >= 25 OrElse zone.Slots Is Nothing Then Continue For
            ' The own home board is display points 1 to 6. When no valid die was read, all six
            ' points are checked.
            Dim pointAffichage As Integer = NumeroPourAffichageJoueur(point, couleurJoueur)
            ' Seuls les points du propre jan de la valeur d'un dé lu
            If pointAffichage <= 0 OrElse pointAffichage >= 7 _
                OrElse (des.Count > 0 AndAlso Not des.Contains(pointAffichage)) Then Continue For
            Dim premierGarni As Integer = Math.Min(5, etatDepart.Clair(point) + etatDepart.Fonce(point))
            Dim nouvelles As Integer = 0
            For slot As Integer = premierGarni To Math.Min(zone.Slots.Count, 5) - 1
                Dim couleur As Integer = zone.Slots(slot).Etat
                ' Only the player's colour counts, and not if recovered by the second pass. The
                ' slot must have changed since the before photo; without before-photo measures
                ' nothing counts.
                If couleur <> couleurJoueur OrElse zone.Slots(slot).RecupereeSecondePasse _
                    OrElse slotsPhotoAvant Is Nothing Then Continue For
                Dim mesure As MesureSlotPhotoAvant = Nothing
                If slotsPhotoAvant.TryGetValue(CheckerDetector.CleSlot(point, slot), mesure) AndAlso mesure.Change Then nouvelles += 1
            Next slot
            If nouvelles > 0 Then
                totalArrivees += nouvelles
                points.Add(pointAffichage)
                details.Add($"point {pointAffichage} : {nouvelles}")
            End If
        Next zone
        ' More arrivals than checkers on the bar cannot all be entries, so the case is rejected. A
        ' minimumArrivees below 1 acts as 1.
        If totalArrivees < Math.Max(1, minimumArrivees) OrElse totalArrivees > barre Then
            If totalArrivees > barre Then
                texte = $"ENTRÉE DU MAUVAIS CÔTÉ non retenue : {totalArrivees} arrivée(s) dans le propre jan pour " & $"{barre} dame(s) sur la barre."
            ElseIf totalArrivees > 0 Then
                texte = $"ENTRÉE DU MAUVAIS CÔTÉ non retenue : {totalArrivees} arrivée(s) dans le propre jan, " & $"{minimumArrivees} exigée(s) " & "(joueur bloqué avec les dés lus : une seule dame de trop reste un écart de détection)."
            End If
            ' points is emptied so that a rejection never returns entry points.
            points.Clear()
            Return False
        End If
        points = points.OrderByDescending(Function(x) x).ToList
        texte = $"ENTRÉE DU MAUVAIS CÔTÉ : {barre} dame(s) sur la barre ; " & $"{totalArrivees} arrivée(s) dans le propre jan, " & $"sur des points de la valeur d'un dé ({String.Join(", ", details)})."
        Return True
    End Function

    ' Texte des points d'entrée pour chaque dé lu, avec l'occupation adverse.
    Private Function TextePointsEntree(etatDepart As EtatJeu, couleurJoueur As Integer, desLus As List(Of Integer)) As String
        Dim parties As New List(Of String)
        ' Invalid dice are dropped and duplicates listed once, highest die first.
        If desLus Is Nothing Then Return ""
        For Each de As Integer In desLus.Where(Function(x) x >= 1 AndAlso x <= 6).Distinct.OrderByDescending(Function(x) x)
            ' The entry point is 25 minus the die: a 6 gives 19 and a 1 gives 24.
            Dim pointVirtualDub As Integer = 25 - de
            Dim sensLabel As Integer = NumeroPourAffichageJoueur(pointVirtualDub, couleurJoueur)
            ' Two or more opposing checkers close the point; exactly one is a blot that would be
            ' hit.
            Dim dames As Integer = etatDepart.Dames(3 - couleurJoueur)(sensLabel)
            parties.Add($"{pointVirtualDub} pour le {de}{If(dames >= 2, " (fermé)", If(dames = 1, " (dame seule : frappée)", ""))}")
        Next de
        Return String.Join(", ", parties)
    End Function

    ' Cherche, en remplaçant l'un des deux dés lus par une valeur qui ne permet aucun coup,
    ' le jet bloqué le plus proche de la lecture ; jet reçoit ce jet (plus grand dé d'abord).
    Private Shared Function JetBloqueParUnDe(etat As EtatJeu, couleur As Integer, desLus As List(Of Integer), alternativesDes As List(Of (Integer, Integer)), ByRef jet As (Integer, Integer)) As Boolean
        jet = (0, 0)
        ' Only the first two read dice are used; jet stays (0, 0) when False is returned.
        If etat Is Nothing OrElse desLus Is Nothing OrElse desLus.Count < 2 Then Return False
        Dim des = {desLus(0), desLus(1)}
        If des.Any(Function(d) d < 1 OrElse d > 6) Then Return False
        ' Un dé est jouable s'il permet au moins un coup
        Dim jouable As Func(Of Integer, Boolean) = Function(d As Integer) CoupsPossibles(etat, couleur, d).Count > 0
        ' With neither read die playable the reading itself blocks the player: no die is re-read.
        If des.All(Function(d) Not jouable(d)) Then Return False
        Dim plusPetiteDifference As Integer = Integer.MaxValue
        For i = 0 To 1
            Dim garde = des(i)
            Dim ote = des(1 - i)
            ' Blocked means neither die of the roll can be played: the kept die and its new
            ' partner must both be unplayable.
            If Not jouable(garde) Then
                For laisse = 1 To 6
                    If laisse <> ote AndAlso Not jouable(laisse) Then
                        ' SlotsMinControleGlobalDecor (10) is the cost per pip between the dropped
                        ' die and its replacement. Example: read 6-3 with only the 3 playable; if
                        ' 5 is unplayable, replacing the 3 by 5 costs 20 and gives jet (6, 5).
                        Dim contraste = Math.Abs(laisse - ote) * SlotsMinControleGlobalDecor
                        ' A pair listed in alternativesDes as (read value, replacement) costs
                        ' nothing and beats any pip distance.
                        If alternativesDes IsNot Nothing AndAlso alternativesDes.Any(Function(a) a.Item1 = ote AndAlso a.Item2 = laisse) Then contraste = 0
                        ' The strict comparison keeps the first of equal costs: the first read die
                        ' is kept before the second, and lower replacements are tried before
                        ' higher ones.
                        If contraste < plusPetiteDifference Then
                            plusPetiteDifference = contraste
                            jet = (Math.Max(garde, laisse), Math.Min(garde, laisse))
                        End If
                    End If
                Next laisse
            End If
        Next i
        Return plusPetiteDifference < Integer.MaxValue
    End Function

    ''' <summary>
    ''' Single-die moves for couleur. Colour 1 moves toward point 1 and enters at 25 minus the die;
    ''' colour 2 moves toward 24 and enters at the die. For both colours, source 25 marks the bar
    ''' and destination 0 bearing off.
    ''' </summary>
    Private Shared Function CoupsPossibles(etat As EtatJeu, couleur As Integer, de As Integer) As List(Of CoupApplicatif)
        Dim coups As New List(Of CoupApplicatif)
        Dim propresDames = etat.Dames(couleur)
        Dim adversairesDames = etat.Dames(3 - couleur)
        Dim sensLabel As Boolean = couleur = 1
        ' While a checker is on the bar, only the entry can be played. Two or more opposing
        ' checkers on the entry point leave the list empty.
        If etat.Barre(couleur) > 0 Then
            Dim arrivee As Integer = If(sensLabel, 25 - de, de)
            If adversairesDames(arrivee) <= 1 Then coups.Add(New CoupApplicatif With {.Source = 25, .Destination = arrivee, .De = de, .Prise = adversairesDames(arrivee) = 1})
            Return coups
        End If
        ' Bearing off needs every own checker on points 1 to 24 to be in the home board.
        Dim maison As Boolean = True
        For point As Integer = 1 To 24
            If propresDames(point) > 0 AndAlso Not EstDansMaison(point, couleur) Then
                maison = False
                Exit For
            End If
        Next point
        For point As Integer = 1 To 24
            If propresDames(point) <= 0 Then Continue For
            Dim destination As Integer = If(sensLabel, point - de, point + de)
            If destination >= 1 AndAlso destination <= 24 Then
                If adversairesDames(destination) <= 1 Then coups.Add(New CoupApplicatif With {.Source = point, .Destination = destination, .De = de, .Prise = adversairesDames(destination) = 1})
            ElseIf maison Then
                ' An exact die bears off. A larger die bears off only when no own checker sits
                ' farther from home.
                Dim sortie As Boolean = If(sensLabel, destination = 0, destination = 25)
                Dim plusPetit As Boolean = False
                If Not sortie Then
                    If sensLabel Then
                        For p As Integer = point + 1 To 6
                            If propresDames(p) > 0 Then plusPetit = True : Exit For
                        Next p
                    Else
                        ' DilatationDifferenceReferenceLogo (19) is the first point of colour 2's
                        ' home board, so this scans its checkers farther from bearing off.
                        For p As Integer = DilatationDifferenceReferenceLogo To point - 1
                            If propresDames(p) > 0 Then plusPetit = True : Exit For
                        Next p
                    End If
                End If
                If sortie OrElse Not plusPetit Then coups.Add(New CoupApplicatif With {.Source = point, .Destination = 0, .De = de, .Prise = False})
            End If
        Next point
        Return coups
    End Function

    Private Shared Function AppliquerCoupApplicatif(etat As EtatJeu, couleur As Integer, coup As CoupApplicatif) As EtatJeu
        Dim resultat = etat.Cloner
        Dim propresDames = resultat.Dames(couleur)
        Dim adversairesDames = resultat.Dames(3 - couleur)
        If coup.Source = 25 Then resultat.AjouterBarre(couleur, -1) Else propresDames(coup.Source) -= 1
        If coup.Destination = 0 Then
            resultat.AjouterSorties(couleur, 1)
        Else
            ' A lone opposing checker on the destination is hit and goes to its bar.
            If adversairesDames(coup.Destination) = 1 Then adversairesDames(coup.Destination) = 0 : resultat.AjouterBarre(3 - couleur, 1)
            propresDames(coup.Destination) += 1
        End If
        Return resultat
    End Function

    ' Tous les jeux atteignables avec les dés restants.
    Private Shared Sub EnumererJeux(etat As EtatJeu, couleur As Integer, desRestants As List(Of Integer), coupsJoues As List(Of CoupApplicatif), resultats As Dictionary(Of String, JeuCandidat), visites As HashSet(Of String))
        Dim cle As String = etat.Cle
        Dim existant As JeuCandidat = Nothing
        ' For each reachable position, the longest move sequence is kept, so positions reached
        ' with more dice played win; on ties the first one found stays.
        If Not resultats.TryGetValue(cle, existant) OrElse existant.Coups.Count < coupsJoues.Count Then resultats(cle) = New JeuCandidat With {.Etat = etat, .Coups = New List(Of CoupApplicatif)(coupsJoues)}
        If desRestants.Count = 0 Then Return
        ' A position with the same remaining dice (sorted) is expanded only once; its entry in
        ' resultats is still refreshed above.
        If Not visites.Add(cle & "|" & String.Join(",", desRestants.OrderBy(Function(d) d))) Then Return
        For Each de As Integer In desRestants.Distinct.ToList
            Dim restants As List(Of Integer) = New List(Of Integer)(desRestants)
            ' Remove drops a single copy, so with doubles the other dice stay available.
            restants.Remove(de)
            For Each coup As CoupApplicatif In CoupsPossibles(etat, couleur, de)
                ' coupsJoues is one shared stack: each move is pushed before recursing and popped
                ' after, and results store a copy.
                coupsJoues.Add(coup)
                EnumererJeux(AppliquerCoupApplicatif(etat, couleur, coup), couleur, restants, coupsJoues, resultats, visites)
                coupsJoues.RemoveAt(coupsJoues.Count - 1)
            Next coup
        Next de
    End Sub

    ' Écart en nombre de dames entre les dames visibles attendues et les dames
    ' détectées, toutes couleurs confondues.
    Private Function EcartVisible(etat As EtatJeu, detecteClair() As Integer, detecteFonce() As Integer, couleurJoueur As Integer, Optional details As List(Of String) = Nothing, Optional inconnus() As Integer = Nothing, Optional masqueInconnus() As Integer = Nothing, Optional sansFlecheVoisine As Boolean = False) As Integer
        Dim differenceClair(24) As Integer
        Dim differenceFonce(24) As Integer
        Dim ecart As Integer = 0
        For point As Integer = 1 To 24
            Dim clair As Integer = Math.Min(5, etat.Clair(point))
            Dim fonce As Integer = Math.Min(5, etat.Fonce(point))
            Dim detectesClair As Integer = detecteClair(point)
            Dim detectesFonce As Integer = detecteFonce(point)
            ' Au-delà de cinq dames d'une couleur sur un point, quatre dames détectées
            ' sont comptées comme les cinq dames visibles.
            If etat.Clair(point) > 5 AndAlso detectesClair = 4 Then detectesClair = 5
            If etat.Fonce(point) > 5 AndAlso detectesFonce = 4 Then detectesFonce = 5
            ' Dames vues sans couleur identifiée sur ce point
            Dim inconnusPoint As Integer = If(inconnus Is Nothing, 0, inconnus(point))
            ' Limitées aux slots visibles marqués dans le masque
            If masqueInconnus IsNot Nothing AndAlso inconnusPoint > 0 Then
                ' Only slots below the taller expected stack can hold a colourless checker; bit n
                ' of the mask flags slot n.
                Dim preums As Integer = Math.Max(clair, fonce)
                Dim chahutesPoint As Integer = 0
                For slot As Integer = 0 To preums - 1
                    If (masqueInconnus(point) And (1 << slot)) <> 0 Then chahutesPoint = chahutesPoint + 1
                Next slot
                inconnusPoint = Math.Min(inconnusPoint, chahutesPoint)
            End If
            ' Colourless checkers fill the light shortfall first, then the dark one. A positive
            ' difference is a missing checker, a negative one an extra.
            Dim inconnusClair As Integer = Math.Min(inconnusPoint, Math.Max(0, clair - detectesClair))
            Dim inconnusFonce As Integer = Math.Min(inconnusPoint - inconnusClair, Math.Max(0, fonce - detectesFonce))
            differenceClair(point) = clair - (detectesClair + inconnusClair)
            differenceFonce(point) = fonce - (detectesFonce + inconnusFonce)
            ' Dames lues dans l'autre couleur : comptées une fois chacune dans l'écart
            Dim retoqueesSurSlotsClairFonce As Integer = Math.Min(Math.Max(0, -differenceClair(point)), Math.Max(0, differenceFonce(point)))
            differenceClair(point) += retoqueesSurSlotsClairFonce
            differenceFonce(point) -= retoqueesSurSlotsClairFonce
            ' Example: two light and no dark expected, with one light and one dark detected, give
            ' +1 and -1. The swap brings both to 0 and adds 1 to the gap instead of 2.
            Dim retoqueesSurSlotsFonceClair As Integer = Math.Min(Math.Max(0, differenceClair(point)), Math.Max(0, -differenceFonce(point)))
            differenceClair(point) -= retoqueesSurSlotsFonceClair
            differenceFonce(point) += retoqueesSurSlotsFonceClair
            Dim retoquees As Integer = retoqueesSurSlotsClairFonce + retoqueesSurSlotsFonceClair
            ecart += Math.Abs(differenceClair(point)) + Math.Abs(differenceFonce(point)) + retoquees
            If details IsNot Nothing AndAlso retoquees > 0 Then details.Add($"Point {NumeroPourAffichageJoueur(point, couleurJoueur)} : {retoquees} dame(s) lue(s) dans l'autre couleur (1 écart chacune)")
            If details IsNot Nothing AndAlso (differenceClair(point) <> 0 OrElse differenceFonce(point) <> 0) Then
                Dim detail As String = $"Point {NumeroPourAffichageJoueur(point, couleurJoueur)} :"
                If differenceClair(point) <> 0 Then detail &= $" claires attendues {clair} visible(s), {detecteClair(point)} détectée(s)"
                If differenceFonce(point) <> 0 Then detail &= $" foncées attendues {fonce} visible(s), {detecteFonce(point)} détectée(s)"
                If inconnusClair + inconnusFonce > 0 Then detail &= $" (+{inconnusClair + inconnusFonce} vue(s) sans couleur)"
                details.Add(detail)
            End If
        Next point
        If Not sansFlecheVoisine Then
            ' Dames détectées sur la flèche voisine de la flèche attendue :
            ' comptées une seule fois dans l'écart.
            Dim surFlecheVoisineClair As Integer = CompterDamesSurFlecheVoisine(differenceClair)
            Dim surFlecheVoisineFonce As Integer = CompterDamesSurFlecheVoisine(differenceFonce)
            ' Each shift to a neighbouring point removes one from the gap, leaving one per shifted
            ' checker.
            ecart -= surFlecheVoisineClair + surFlecheVoisineFonce
            If details IsNot Nothing AndAlso surFlecheVoisineClair + surFlecheVoisineFonce > 0 Then
                details.Add($"{surFlecheVoisineClair + surFlecheVoisineFonce} dame(s) détectée(s) sur la flèche voisine de la " & "flèche attendue (comptée(s) une seule fois dans l'écart)")
            End If
        End If
        Return ecart
    End Function

    ' Dames détectées sur une flèche voisine, dans la même rangée de six flèches.
    Private Shared Function CompterDamesSurFlecheVoisine(difference() As Integer) As Integer
        ' The copy keeps the caller's differences as computed.
        Dim residu() As Integer = difference.Clone
        Dim compte As Integer = 0
        For point As Integer = 1 To 23
            ' Pairs 6-7, 12-13 and 18-19 are skipped because they lie in different rows of six.
            If (point - 1) \ 6 <> point \ 6 Then Continue For
            ' Example: one missing on 8 and one extra on 9 cancel and count 1, so the gap drops
            ' from 2 to 1. The residue carries on to the next pair, so chains of shifts are
            ' matched in order.
            Dim retoquees As Integer = Math.Min(Math.Max(0, residu(point)), Math.Max(0, -residu(point + 1)))
            residu(point) -= retoquees : residu(point + 1) += retoquees
            Dim reculees As Integer = Math.Min(Math.Max(0, -residu(point)), Math.Max(0, residu(point + 1)))
            residu(point) += reculees : residu(point + 1) -= reculees
            compte += retoquees + reculees
        Next point
        Return compte
    End Function

    ''' <summary>
    ''' Source 25 is shown as "barre" and destination 0 as "off"; an asterisk marks a hit.
    ''' </summary>
    Private Function FormaterCoupApplicatif(coup As CoupApplicatif, couleurJoueur As Integer) As String
        Dim sourceAffichage As String = If(coup.Source = 25, "barre", NumeroPourAffichageJoueur(coup.Source, couleurJoueur).ToString)
        Dim destinationAffichage As String = If(coup.Destination = 0, "off", NumeroPourAffichageJoueur(coup.Destination, couleurJoueur).ToString)
        Return $"{sourceAffichage}/{destinationAffichage}{If(coup.Prise, "*", "")} (dé {coup.De})"
    End Function

#End Region

End Class
