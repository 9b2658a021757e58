' Cross-checks the detector's per-slot checker readings on points 1 to 24 against a pixel
' comparison between the photo taken before the move and the current photo, and writes a French
' report section into the caller's line list. Slots whose pixels did not change but whose reading
' differs from the known starting position are reset to that position, unless a guard says an
' arrival or departure is plausible. Slots whose pixels did change can be relabelled as a hit or a
' departure. Afterwards, corrections that leave more checkers of a colour than the position allows
' are rolled back. The images and the trust flag are copied under _verrouMasqueChangement, and
' _fractionsSlot0Decor is read and reset, so a value set for one call is never seen by the next.
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form


    ''' <summary>
    ''' Relabels entries of zones in place and fills lignes, arriveesVues, mesuresSlots and
    ''' _departsEffacesParCorrection. couleurJoueur uses 1 for claire and 2 for foncée, as NomType
    ''' shows; reference gathering, hit detection and colour doubt only run for those two values.
    ''' lignes may be Nothing, in which case only the debug echo is produced.
    ''' </summary>
    Private Sub TracerDamesPhotoAvantCoup(ByVal zones As List(Of CheckerDetector.ZoneDetectionResult), ByVal etatDepart As EtatJeu, ByVal couleurJoueur As Integer, ByVal slotsMasquesParDes As HashSet(Of String), ByVal lignes As List(Of String), Optional ByVal arriveesVues As HashSet(Of Integer) = Nothing, Optional ByVal mesuresSlots As Dictionary(Of String, MesureSlotPhotoAvant) = Nothing)
        ' Cleared before any early exit so callers never read measurements left over from an
        ' earlier photo.
        mesuresSlots?.Clear()
        If zones Is Nothing OrElse etatDepart Is Nothing Then Exit Sub
        ' Taking the slot-0 fractions and resetting the field makes them valid for this call only;
        ' when they are absent, the model-based guards further down never fire.
        Dim fractionsSlot0 = _fractionsSlot0Decor
        _fractionsSlot0Decor = Nothing
        Const enTete As String = "=== Dames et photo d'avant le coup ==="
        Dim imageCourante As Mat = Nothing
        Dim imageAvant As Mat = Nothing
        Dim comparaisonSure As Boolean
        Dim raisonSansMasque As String
        ' The trust flag, both images and the no-comparison reason are read together under the
        ' lock, so they describe the same comparison; the clones let the lock be released before
        ' the per-slot work.
        SyncLock _verrouMasqueChangement
            comparaisonSure = _comparaisonPositionSure
            If _imageCouranteComparaison IsNot Nothing AndAlso _imageAvantComparaison IsNot Nothing Then
                imageCourante = _imageCouranteComparaison.Clone()
                imageAvant = _imageAvantComparaison.Clone()
            End If
            raisonSansMasque = _raisonSansMasqueChangement
        End SyncLock
        ' With either image missing, nothing is corrected: the report only gives the stored
        ' reason, and any clone already taken is released.
        If imageCourante Is Nothing OrElse imageAvant Is Nothing Then
            imageCourante?.Dispose()
            imageAvant?.Dispose()
            lignes?.Add(enTete)
            lignes?.Add($"Pas de comparaison : {raisonSansMasque}.")
            lignes?.Add("")
            Exit Sub
        End If
        Try
            ' The Using blocks own the two clones and dispose them on every path, including the
            ' exception handler below.
            Using pCourant = imageCourante
                Using pAvant = imageAvant
                    ' The global mean shift per channel is subtracted from every slot difference
                    ' so a whole-image lighting change is not read as a move; for example, a photo
                    ' 10 brighter everywhere with a slot 12 brighter leaves a gap of 2.
                    Dim moyCourant = Cv2.Mean(imageCourante)
                    Dim moyAvant = Cv2.Mean(imageAvant)
                    Dim decalageB As Double = moyCourant.Val0 - moyAvant.Val0
                    Dim decalageG As Double = moyCourant.Val1 - moyAvant.Val1
                    Dim decalageR As Double = moyCourant.Val2 - moyAvant.Val2
                    Dim imgRect As New Rect(0, 0, imageCourante.Cols, imageCourante.Rows)
                    Dim lignesInchanges As New List(Of String)()
                    Dim lignesChangeesMemeDame As New List(Of String)()
                    Dim nbChangeAvecMouvement As Integer = 0
                    Dim nbInchangesAccord As Integer = 0
                    Dim nbMasquesParDesPhoto As Integer = 0
                    Dim comparaisonSurPhoto As Boolean = comparaisonSure
                    Dim nbCorrigesParPhoto As Integer = 0
                    ' Maps a slot state to its report word; 3 prints as "sans couleur", and any
                    ' value other than 1, 2 or 3 prints as "vide".
                    Dim NomType As Func(Of Integer, String) = Function(e) If(e = 3, "sans couleur", If(e = 2, "foncée", If(e = 1, "claire", "vide")))
                    ' Snapshot of each slot's fields before a correction over an empty reading,
                    ' together with the restored state, the colour gap and the report line index,
                    ' so the count check after the loop can restore the exact detector output.
                    Dim correctionsToutesFleches As New List(Of (Slot As CheckerDetector.SlotDetectionResult, EtatOriginal As Integer, CercleInconnueOriginal As Boolean, RecupereeSecondeOriginal As Boolean, RecupereeContinuiteOriginal As Boolean, CercleOriginal As OpenCvSharp.CircleSegment, EtatDetecte As Integer, EcartCouleur As Double, IndexLigneInchange As Integer))()
                    Dim destinationsTusCorriges As New List(Of (Numero As Integer, Slot As CheckerDetector.SlotDetectionResult))()
                    ' Slots accepted by DameRejeteeFondRendue, each with the index of its line in
                    ' lignesChangeesMemeDame so a later rollback can annotate that line.
                    Dim corrigesDepuisDeC As New List(Of (Slot As CheckerDetector.SlotDetectionResult, ValeurOriginale As Integer))()
                    ' Reference appearance of the player's own checker, keyed by point parity (num
                    ' Mod 2), so each reference is only compared with points of the same arrow
                    ' colour, as the report text states.
                    Dim fondsDames As New Dictionary(Of Integer, List(Of (B As Double, G As Double, R As Double, Texture As Double)))()
                    fondsDames(0) = New List(Of (B As Double, G As Double, R As Double, Texture As Double))()
                    fondsDames(1) = New List(Of (B As Double, G As Double, R As Double, Texture As Double))()
                    ' Reference samples come from slot 0 of every point where the player already
                    ' had a checker, the detector still reads the player's colour, and the pixels
                    ' barely moved (at most 15 per channel after the lighting shift and at most 6
                    ' in texture).
                    If couleurJoueur = 1 OrElse couleurJoueur = 2 Then
                        For Each dZone In zones
                            Dim num = dZone.NumeroZone
                            If num < 1 OrElse num > 24 OrElse dZone.Slots.Count = 0 Then Continue For
                            ' A masked slot 0 is skipped because dice cover the checker it would
                            ' sample.
                            If slotsMasquesParDes IsNot Nothing AndAlso slotsMasquesParDes.Contains(CheckerDetector.CleSlot(num, 0)) Then Continue For
                            Dim nbDameAvant = If(couleurJoueur = 1, etatDepart.Clair(num), etatDepart.Fonce(num))
                            If nbDameAvant < 1 OrElse dZone.Slots(0).Etat <> couleurJoueur Then Continue For
                            Dim rectSlot = RectangleMesureSlot(num, 0, imgRect)
                            If rectSlot.Width <= 0 Then Continue For
                            Dim etatAvant = MesurerRectangleSlot(imageAvant, rectSlot)
                            Dim etatApres = MesurerRectangleSlot(imageCourante, rectSlot)
                            ' These are the same thresholds as the change test below; a changed
                            ' slot may be a checker that left, which would pollute the reference.
                            If Math.Max(Math.Abs(etatApres.Item1 - etatAvant.Item1 - decalageB), Math.Max(Math.Abs(etatApres.Item2 - etatAvant.Item2 - decalageG), Math.Abs(etatApres.Item3 - etatAvant.Item3 - decalageR))) > 15 Then Continue For
                            If Math.Abs(etatApres.Item4 - etatAvant.Item4) > 6 Then Continue For
                            ' The values come from the before photo, so they carry no lighting
                            ' shift and compare directly with shifted current values.
                            fondsDames(num Mod 2).Add(CType(etatAvant, (Double, Double, Double, Double)))
                        Next
                    End If
                    For Each d In zones
                        Dim num = d.NumeroZone
                        If num < 1 OrElse num > 24 Then Continue For
                        ' signe is the value ReferenceDecor.RectangleSlot takes to locate this
                        ' point's slots.
                        Dim signe = ZoneJeuCamera(num)
                        ' Counts are capped at 5 because at most five slots per point are checked,
                        ' so a pile of 7 fills every checked slot.
                        Dim nbClairAvant = Math.Min(5, etatDepart.Clair(num))
                        Dim nbFonceeAvant = Math.Min(5, etatDepart.Fonce(num))
                        For i = 0 To Math.Min(d.Slots.Count, 5) - 1
                            If slotsMasquesParDes IsNot Nothing AndAlso slotsMasquesParDes.Contains(CheckerDetector.CleSlot(num, i)) Then
                                nbMasquesParDesPhoto += 1
                                Continue For
                            End If
                            ' Expected before-state of slot i, stacking out from slot 0: with 3
                            ' light checkers, slots 0 to 2 are 1 and slots 3 and 4 are 0. The
                            ' light count is tested first, so a dark checker is expected only
                            ' where no light count covers the slot.
                            Dim etatAvant = If(i < nbClairAvant, 1, If(i < nbFonceeAvant, 2, 0))
                            Dim etatApres = d.Slots(i).Etat
                            Dim rRect = ReferenceDecor.RectangleSlot(_warpCalibration, signe, i)
                            If rRect.Width <= 0 OrElse rRect.Height <= 0 Then Continue For
                            ' Inner patch: 20% of the height is trimmed from each side to keep rim
                            ' pixels out. A 50x40 rectangle gives a pad of 8 and a 34x24 patch,
                            ' and Math.Max keeps each size at least 1.
                            Dim pad = CInt(0.2 * rRect.Height)
                            Dim petit = New Rect(rRect.X + pad, rRect.Y + pad, Math.Max(1, rRect.Width - 2 * pad), Math.Max(1, rRect.Height - 2 * pad))
                            ' Clipping to the image can shrink the patch; a patch of 2 pixels or
                            ' less in either direction is skipped, so no measurement is stored for
                            ' it.
                            petit = petit.Intersect(imgRect)
                            If petit.Width <= 2 OrElse petit.Height <= 2 Then Continue For
                            Dim etatCourant = MesurerRectangleSlot(imageCourante, petit)
                            Dim etatAvantImg = MesurerRectangleSlot(imageAvant, petit)
                            ' Largest per-channel change after the global shift is removed; the
                            ' patch counts as changed when this exceeds 15 or when the texture
                            ' changes by more than 6.
                            Dim ecartCouleur As Double = Math.Max(Math.Abs(etatCourant.Item1 - etatAvantImg.Item1 - decalageB), Math.Max(Math.Abs(etatCourant.Item2 - etatAvantImg.Item2 - decalageG), Math.Abs(etatCourant.Item3 - etatAvantImg.Item3 - decalageR)))
                            Dim ecartTexture As Double = Math.Abs(etatCourant.Item4 - etatAvantImg.Item4)
                            Dim corrigeable = ecartCouleur > 15 OrElse ecartTexture > 6
                            ' The stored "after" colours already have the lighting shift removed,
                            ' so the caller can compare them with the "before" values directly.
                            If mesuresSlots IsNot Nothing Then mesuresSlots(CheckerDetector.CleSlot(num, i)) = New MesureSlotPhotoAvant With {.Change = corrigeable, .EcartCouleur = ecartCouleur, .AvantB = etatAvantImg.Item1, .AvantG = etatAvantImg.Item2, .AvantR = etatAvantImg.Item3, .ApresB = etatCourant.Item1 - decalageB, .ApresG = etatCourant.Item2 - decalageG, .ApresR = etatCourant.Item3 - decalageR, .TextureAvant = etatAvantImg.Item4, .TextureApres = etatCourant.Item4}
                            ' inchange means the detector agrees with the known starting position,
                            ' not that the pixels are unchanged; corrigeable holds the pixel
                            ' verdict.
                            Dim inchange = (etatApres = etatAvant)
                            Dim ligne As String = $"point {NumeroPourAffichageJoueur(num, couleurJoueur)} slot {i} : connu {NomType.Invoke(etatAvant)}, " &
                                $"détecté {NomType.Invoke(etatApres)} (écart couleur {ecartCouleur:F0}, texture {etatAvantImg.Item4:F0} -> {etatCourant.Item4:F0})"
                            If arriveesVues IsNot Nothing Then
                                ' The point was empty before and reads empty now, yet slot 0 moved
                                ' by 40 or more; the point is added to arriveesVues, which the
                                ' report text says lifts the invisible-arrival penalty.
                                If comparaisonSurPhoto AndAlso i = 0 AndAlso nbClairAvant = 0 AndAlso nbFonceeAvant = 0 AndAlso etatApres = 0 AndAlso ecartCouleur >= 40 Then
                                    arriveesVues.Add(num)
                                    ligne &= $" -> ARRIVÉE VUE par la photo d'avant le coup (flèche vide, écart couleur ≥ {40.0:F0}) : " &
                                        "pas de pénalité d'arrivée invisible"
                                End If
                            End If
                            If arriveesVues IsNot Nothing Then
                                If comparaisonSurPhoto AndAlso i = 0 AndAlso (couleurJoueur = 1 OrElse couleurJoueur = 2) Then
                                    ' Hit test on slot 0: the opponent had exactly one checker
                                    ' there and the player none, the detector still reads the
                                    ' opponent, and the pixels moved by 40 or more, so the photo
                                    ' is taken as evidence of a hit.
                                    If etatAvant <> 0 AndAlso etatAvant <> couleurJoueur AndAlso etatApres = etatAvant Then
                                        If (If(couleurJoueur = 1, nbFonceeAvant, nbClairAvant)) = 1 Then
                                            If (If(couleurJoueur = 1, nbClairAvant, nbFonceeAvant)) = 0 AndAlso ecartCouleur >= 40 Then
                                                arriveesVues.Add(num)
                                                ligne &= $" -> FRAPPE VUE par la photo d'avant le coup (blot de l'adversaire, écart couleur ≥ {40.0:F0}, " &
                                                    "même couleur lue) : pas de pénalité d'arrivée invisible"
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' etatApresApres is the expected before-state one slot higher, and
                            ' etatSuivant is the detector reading there (0 past the last checked
                            ' slot); together they tell whether slot i was the top of its pile.
                            Dim etatApresApres = If(i + 1 < nbClairAvant, 1, If(i + 1 < nbFonceeAvant, 2, 0))
                            Dim etatSuivant As Integer = If(i + 1 < Math.Min(d.Slots.Count, 5), d.Slots(i + 1).Etat, 0)
                            ' Slot 0 held a lone opponent checker (nothing expected above it,
                            ' nothing read above it), its pixels changed, and the detector found a
                            ' circle with no colour: the slot is relabelled to the player's colour
                            ' as a hit. This needs the trusted-comparison flag.
                            If corrigeable AndAlso comparaisonSure AndAlso i = 0 AndAlso etatAvant <> 0 AndAlso etatAvant <> couleurJoueur AndAlso etatApresApres = 0 AndAlso etatSuivant = 0 AndAlso d.Slots(i).CercleCouleurInconnue Then
                                Dim slotChange = d.Slots(i)
                                slotChange.Etat = couleurJoueur
                                slotChange.CercleCouleurInconnue = False
                                nbCorrigesParPhoto += 1
                                nbChangeAvecMouvement += 1
                                lignesChangeesMemeDame.Add(ligne & $" -> dame isolée de l'adversaire, slot changé, cercle SANS COULEUR : " &
                                    $"FRAPPE ({NomType.Invoke(couleurJoueur)})")
                            ElseIf corrigeable AndAlso inchange AndAlso DameRejeteeFondRendue(d, i, rRect, etatAvant, etatApres, couleurJoueur, etatApresApres, etatSuivant, nbClairAvant, nbFonceeAvant, ecartCouleur, comparaisonSure, ligne) Then
                                nbCorrigesParPhoto += 1
                                nbChangeAvecMouvement += 1
                                ' The index is taken before the Add, so it points at the line
                                ' added just below.
                                corrigesDepuisDeC.Add((d.Slots(i), lignesChangeesMemeDame.Count))
                                lignesChangeesMemeDame.Add(ligne)
                            ElseIf corrigeable AndAlso inchange AndAlso comparaisonSure AndAlso etatAvant <> 0 AndAlso etatAvant = couleurJoueur AndAlso etatApresApres = 0 AndAlso etatSuivant = 0 AndAlso d.Slots(i).CercleCouleurInconnue Then
                                Dim slotVide = d.Slots(i)
                                slotVide.Etat = 0
                                slotVide.CercleCouleurInconnue = False
                                slotVide.RecupereeSecondePasse = False
                                slotVide.RecupereeParContinuite = False
                                slotVide.Cercle = Nothing
                                nbCorrigesParPhoto += 1
                                nbChangeAvecMouvement += 1
                                lignesChangeesMemeDame.Add(ligne & $" -> sommet de pile changé, cercle SANS COULEUR : dame PARTIE (vide)")
                            ElseIf corrigeable AndAlso inchange Then
                                lignesChangeesMemeDame.Add(ligne)
                            ElseIf corrigeable Then
                                nbChangeAvecMouvement += 1
                            ElseIf inchange Then
                                nbInchangesAccord += 1
                            Else
                                ' Near-departure guard: the player's top checker now reads empty
                                ' and the change reached 66% of the change thresholds (9.9 of 15
                                ' in colour, 3.96 of 6 in texture), so the reading is kept.
                                Dim arrivePossible = etatAvant <> 0 AndAlso etatAvant = couleurJoueur AndAlso etatApres = 0 AndAlso etatApresApres = 0 AndAlso etatSuivant = 0 AndAlso (ecartCouleur >= 9.9 OrElse ecartTexture >= 3.96)
                                Dim douteNombre = If(couleurJoueur = 1, nbClairAvant, nbFonceeAvant)
                                Dim douteIndicateur = If(couleurJoueur = 1, nbFonceeAvant, nbClairAvant)
                                ' Colour doubt: a previously empty point now reads the player's
                                ' colour on slot 0, which may be a real arrival that the pixel
                                ' test missed.
                                Dim douteCouleur As Boolean = (couleurJoueur = 1 OrElse couleurJoueur = 2) AndAlso etatAvant = 0 AndAlso etatApres = couleurJoueur AndAlso douteIndicateur = 0 AndAlso douteNombre = 0 AndAlso i = 0
                                Dim indicateurEcartee = False
                                Dim contexteEcart As String = ""
                                ' The doubt is weighed by distance. ecartVide is the change from
                                ' the empty before-patch, and ecartDame is the largest gap to the
                                ' median reference checker of the same parity. A patch closer to
                                ' empty (say 8 against 30) lifts the doubt; with no references,
                                ' the doubt stays.
                                If douteCouleur Then
                                    Dim fondsRef = fondsDames(num Mod 2)
                                    If fondsRef.Count = 0 Then
                                        contexteEcart = $"aucune {NomType.Invoke(couleurJoueur)} inchangée au slot 0 d'une flèche de même couleur : " &
                                            "contraste non mesurable, détection gardée"
                                    Else
                                        Dim mediane As Func(Of Func(Of (B As Double, G As Double, R As Double, Texture As Double), Double), Double) = Function(f) MedianeValeurs(fondsRef.Select(f))
                                        Dim baRef = mediane(Function(x) x.B)
                                        Dim gaRef = mediane(Function(x) x.G)
                                        Dim raRef = mediane(Function(x) x.R)
                                        Dim txRef = mediane(Function(x) x.Texture)
                                        Dim ecartVideB = etatCourant.Item1 - decalageB
                                        Dim ecartVideG = etatCourant.Item2 - decalageG
                                        Dim ecartVideR = etatCourant.Item3 - decalageR
                                        Dim ecartVide = Math.Max(ecartCouleur, ecartTexture)
                                        Dim ecartDame = Math.Max(Math.Max(Math.Abs(ecartVideB - baRef), Math.Max(Math.Abs(ecartVideG - gaRef), Math.Abs(ecartVideR - raRef))), Math.Abs(etatCourant.Item4 - txRef))
                                        indicateurEcartee = ecartVide < ecartDame
                                        contexteEcart = $"écart au slot vide {ecartVide:F0}, à une {NomType.Invoke(couleurJoueur)} de flèche de même couleur " &
                                            $"{ecartDame:F0} ({fondsRef.Count} réf., texture de la dame {txRef:F0})"
                                    End If
                                End If
                                If indicateurEcartee Then douteCouleur = False
                                ' fondDeclare stays NaN unless the lookup succeeds, and it is only
                                ' printed in branches whose flag needs that lookup.
                                Dim fondDeclare As Double = Double.NaN
                                Dim declareDeModele As Boolean = False
                                Dim declareParDame As Boolean = False
                                ' The slot-0 fraction is only consulted when the colour gap
                                ' reaches 5. At 0.35 or more for an empty-to-player reading it
                                ' backs an arrival; below 0.2 for a player-to-empty reading it
                                ' backs a departure.
                                If i = 0 AndAlso fractionsSlot0 IsNot Nothing AndAlso ecartCouleur >= 5 AndAlso fractionsSlot0.TryGetValue(num, fondDeclare) Then
                                    declareDeModele = (couleurJoueur = 1 OrElse couleurJoueur = 2) AndAlso etatAvant = 0 AndAlso etatApres = couleurJoueur AndAlso
                                        douteIndicateur = 0 AndAlso douteNombre = 0 AndAlso fondDeclare >= 0.35
                                    declareParDame = etatAvant <> 0 AndAlso etatAvant = couleurJoueur AndAlso etatApres = 0 AndAlso etatApresApres = 0 AndAlso etatSuivant = 0 AndAlso fondDeclare < 0.2
                                End If
                                ' declareDeModele is checked before the reference-based doubt, so
                                ' a lifted doubt still cannot override a model-backed arrival;
                                ' when the doubt remains, the doubt branch further down logs it
                                ' instead.
                                If comparaisonSurPhoto AndAlso declareDeModele AndAlso Not douteCouleur Then
                                    ligne &= $" -> NON corrigé : slot 0 changé à {fondDeclare * 100:F0} % par rapport au décor (plateau vide), " &
                                        "dame du joueur présente, arrivée possible"
                                ElseIf comparaisonSurPhoto AndAlso declareParDame AndAlso Not arrivePossible Then
                                    ligne &= $" -> NON corrigé : slot 0 à {fondDeclare * 100:F0} % du décor (plateau vide), " &
                                        "slot vide, départ possible"
                                ElseIf comparaisonSurPhoto AndAlso arrivePossible Then
                                    ligne &= " -> NON corrigé : sommet de pile du joueur presque changé, départ possible"
                                ElseIf comparaisonSurPhoto AndAlso douteCouleur Then
                                    ligne &= " -> NON corrigé : dame du joueur au premier slot libre de sa pile, arrivée possible" &
                                        If(contexteEcart <> "", $" ({contexteEcart})", "")
                                ElseIf comparaisonSurPhoto Then
                                    Dim slot = d.Slots(i)
                                    ' Restoring the player's top checker over an empty reading
                                    ' erases a departure the detector may have seen; the point is
                                    ' kept for _departsEffacesParCorrection if the correction
                                    ' survives the rollbacks.
                                    If etatAvant = couleurJoueur AndAlso etatApres = 0 AndAlso etatSuivant = 0 AndAlso (etatApresApres = 0 OrElse etatApresApres = couleurJoueur) Then
                                        destinationsTusCorriges.Add((num, slot))
                                    End If
                                    If etatAvant = 1 OrElse etatAvant = 2 Then
                                        If etatApres = 0 Then
                                            ' Only corrections over an empty reading are
                                            ' snapshotted for the count check; the line index
                                            ' matches the Add at the end of this block.
                                            correctionsToutesFleches.Add((slot, slot.Etat, slot.CercleCouleurInconnue, slot.RecupereeSecondePasse, slot.RecupereeParContinuite, slot.Cercle, etatAvant, ecartCouleur, lignesInchanges.Count))
                                        End If
                                    End If
                                    slot.Etat = etatAvant
                                    slot.CercleCouleurInconnue = False
                                    slot.RecupereeSecondePasse = False
                                    slot.RecupereeParContinuite = False
                                    ' A synthetic circle is centred in the rectangle's own frame
                                    ' with a radius of 0.42 of its height; for example, a height
                                    ' of 40 gives a centre of (w/2, 20) and a radius of 16.8. An
                                    ' empty state leaves no circle.
                                    slot.Cercle = If(etatAvant <> 0, New CircleSegment(New Point2f(rRect.Width / 2.0F, rRect.Height / 2.0F), CSng(0.42 * rRect.Height)), Nothing)
                                    nbCorrigesParPhoto += 1
                                    ligne &= $" -> CORRIGÉ ({NomType.Invoke(etatAvant)})" &
                                        If(indicateurEcartee, If(contexteEcart <> "", $" — protection « arrivée possible » levée : slot plus proche du slot vide que d'une dame ({contexteEcart})", $" — protection « arrivée possible » levée : slot inchangé (écart couleur < {6.0:F0})"), "")
                                End If
                                ' Every unchanged-but-disagreeing slot is listed, corrected or
                                ' not, with its reason appended.
                                lignesInchanges.Add(ligne)
                            End If
                        Next
                    Next
                    ' Rollback of DameRejeteeFondRendue results. The surplus is the player's
                    ' checkers read on the zones (DamesVuesDeCouleur) minus PasAngleModeleVideau
                    ' less the player's Sorties count. The latest corrections are undone first,
                    ' one per surplus checker: 17 read for 15 allowed undoes the last two, which
                    ' note 17 and then 16.
                    If corrigesDepuisDeC.Count > 0 Then
                        Dim nbTus = PasAngleModeleVideau - If(couleurJoueur = 1, etatDepart.SortiesClair, etatDepart.SortiesFoncee)
                        Dim douteTus = DamesVuesDeCouleur(zones, couleurJoueur) - nbTus
                        For i = corrigesDepuisDeC.Count - 1 To 0 Step -1
                            If douteTus <= 0 Then Exit For
                            Dim correction = corrigesDepuisDeC(i)
                            correction.Slot.Etat = 0
                            correction.Slot.Cercle = Nothing
                            correction.Slot.PixelsP1 = 0
                            correction.Slot.PixelsP2 = 0
                            nbCorrigesParPhoto -= 1
                            nbChangeAvecMouvement -= 1
                            If correction.ValeurOriginale >= 0 AndAlso correction.ValeurOriginale < lignesChangeesMemeDame.Count Then
                                lignesChangeesMemeDame(correction.ValeurOriginale) &= $" -> ANNULÉ : {nbTus + douteTus} {NomType.Invoke(couleurJoueur)}s vues " &
                                    $"pour {nbTus} possibles"
                            End If
                            douteTus -= 1
                        Next
                    End If
                    If correctionsToutesFleches.Count > 0 Then
                        ' For each colour, detector readings are counted in the first five slots
                        ' of points 1 to 24. The allowed count is the player's as above, or for
                        ' the other colour the starting counts capped at 5 and summed over all 24
                        ' points.
                        For etatOrig = 1 To 2
                            Dim nbOrig = 0
                            For Each dZone In zones
                                If dZone.NumeroZone < 1 OrElse dZone.NumeroZone > 24 Then Continue For
                                For i = 0 To Math.Min(dZone.Slots.Count, 5) - 1
                                    If dZone.Slots(i).Etat = etatOrig Then nbOrig += 1
                                Next
                            Next
                            Dim nbTus = If(etatOrig = couleurJoueur, PasAngleModeleVideau - If(etatOrig = 1, etatDepart.SortiesClair, etatDepart.SortiesFoncee), Enumerable.Range(1, 24).Sum(Function(n) Math.Min(5, If(etatOrig = 1, etatDepart.Clair(n), etatDepart.Fonce(n)))))
                            Dim doute = nbOrig - nbTus
                            If doute <= 0 Then Continue For
                            ' Any surplus undoes that many snapshotted corrections to this colour,
                            ' largest colour gap first, restoring the saved fields exactly. nbOrig
                            ' is counted once, so 16 read for 15 allowed undoes only the single
                            ' largest-gap correction.
                            For Each correction In correctionsToutesFleches.Where(Function(x) x.EtatDetecte = etatOrig).OrderByDescending(Function(x) x.EcartCouleur).Take(doute).ToList()
                                correction.Slot.Etat = correction.EtatOriginal
                                correction.Slot.CercleCouleurInconnue = correction.CercleInconnueOriginal
                                correction.Slot.RecupereeSecondePasse = correction.RecupereeSecondeOriginal
                                correction.Slot.RecupereeParContinuite = correction.RecupereeContinuiteOriginal
                                correction.Slot.Cercle = correction.CercleOriginal
                                nbCorrigesParPhoto -= 1
                                If correction.IndexLigneInchange >= 0 AndAlso correction.IndexLigneInchange < lignesInchanges.Count Then
                                    lignesInchanges(correction.IndexLigneInchange) &= $" -> correction ANNULÉE : {nbOrig} {NomType.Invoke(etatOrig)}s vues " &
                                        $"pour {nbTus} possibles " &
                                        "(dame comptée deux fois : départ peu visible, arrivée vue ailleurs)"
                                End If
                            Next
                        Next
                    End If
                    ' This list is built after both rollbacks and filtered on the current state,
                    ' so a point counts only if its restored player checker is still in place;
                    ' duplicates are removed.
                    _departsEffacesParCorrection = destinationsTusCorriges.
                        Where(Function(d) d.Slot.Etat = couleurJoueur).
                        Select(Function(d) d.Numero).
                        Distinct().ToList()
                    If _departsEffacesParCorrection.Count > 0 Then
                        Dim ligneDepartsEffaces = $"[Dames avant le coup] Départ(s) effacé(s) par la correction, notés pour l'analyse du coup : " &
                            $"point(s) {String.Join(", ", _departsEffacesParCorrection)} (repère de jeu)."
                        lignes?.Add(ligneDepartsEffaces)
                    End If
                    ' The counts leave out masked slots and slots whose patch was too small. The
                    ' last sentence reports either that the comparison was not trusted or how many
                    ' corrections remain after the rollbacks.
                    Dim ligneResume As String =
                        $"{lignesInchanges.Count} slot(s) inchangé(s) mais détection différente (erreur corrigeable) ; " &
                        $"{lignesChangeesMemeDame.Count} changé(s) sans changement de dame ; {nbChangeAvecMouvement} changé(s) avec changement " &
                        $"(le coup) ; {nbInchangesAccord} inchangé(s) d'accord" &
                        If(nbMasquesParDesPhoto > 0, $" ; {nbMasquesParDesPhoto} masqué(s) par les dés", "") & "." &
                        If(Not comparaisonSurPhoto, " Position d'avant le coup recalée : aucune correction.", If(nbCorrigesParPhoto > 0, $" {nbCorrigesParPhoto} slot(s) corrigé(s) par la photo d'avant le coup.", ""))
                    lignes?.Add(enTete)
                    lignes?.Add(ligneResume)
                    For Each ligne In lignesInchanges
                        lignes?.Add("  INCHANGÉ, détection différente : " & ligne)
                    Next
                    For Each ligne In lignesChangeesMemeDame
                        lignes?.Add("  changé, même dame : " & ligne)
                    Next
                    lignes?.Add("")
                    ' Only the unchanged-but-disagreeing lines are echoed to the debug trace.
                    For Each ligne In lignesInchanges
                        ConsoleDebug($"  [PhotoAvant] {ligne}")
                    Next
                End Using
            End Using
        Catch ex As Exception
            ConsoleDebug($"  [PhotoAvant] Erreur : {ex.Message}")
        End Try
    End Sub

    ''' <summary>Trace de mise au point : sortie Debug, recueillie par les écouteurs de Trace
    ''' (journal de trace, banc d'essai).</summary>
    Private Shared Sub ConsoleDebug(texte As String)
        ' Debug.WriteLine is conditional on the DEBUG symbol, so builds without it write nothing
        ' here.
        Debug.WriteLine(texte)
    End Sub

End Class
