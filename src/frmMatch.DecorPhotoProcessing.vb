Imports OpenCvSharp
Imports System.IO
Imports System.Globalization

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    ' ================================================================= '
    ' Lecteur du décor seul (cases vides).                             '
    '                                                                  '
    ' Pour chaque case, on mesure la fraction d'écart entre le warp    '
    ' et la référence du décor, hors des dames et des dés qui se       '
    ' posent.                                                          '
    '                                                                  '
    ' On contrôle d'abord l'ensemble des cases vides :                 '
    ' - si plus de la moitié des cases vides contrôlées (au moins 10)  '
    '   dépassent 15 %, la photo n'est pas exploitée ;                 '
    ' - sinon :                                                        '
    '   - une case vide sans référence reçoit sa référence ;           '
    '   - un écart inférieur à 15 % renouvelle la référence ;          '
    '   - au-delà, il faut trois écarts consécutifs pour remplacer     '
    '     la référence.                                                '
    ' ================================================================= '

    ''' <summary>
    ''' Facteur d'agrandissement du rayon de l'exclusion autour
    ''' d'un cercle détecté comme dame.
    ''' </summary>
    Private Const FacteurExclusionDame As Double = 1.15

    ''' <summary>Dernier warp traité, pour ne pas traiter deux fois la
    ''' même photo.</summary>
    Private _dernierWarpDecor As String

    ''' <summary>Rejets simulés sur des fantômes (logique : vide).</summary>
    Private _rejetsSimulesFantomes As Integer
    Private _derniersRejetsReels As Dictionary(Of String, DateTime)
    Private ReadOnly _verrouRejetsReels As Object

    ''' <summary>Rejets simulés sur de vraies dames.</summary>
    Private _rejetsSimulesErreurs As Integer

    ''' <summary>Rejets simulés sur une dame d'une autre couleur que
    ''' celle lue.</summary>
    Private _rejetsSimulesAutreCouleur As Integer

    ''' <summary>Vraies dames gardées grâce au seuil strict alors que
    ''' l'ancien seuil les aurait rejetées.</summary>
    Private _evitesStrictErreurs As Integer

    ''' <summary>Fantômes gardés grâce au seuil strict alors que l'ancien
    ''' seuil les aurait rejetés.</summary>
    Private _evitesStrictFantomes As Integer

    ''' <summary>
    ''' Nombre de lectures du décor depuis le dernier enregistrement de
    ''' la référence. La référence est enregistrée lorsque ce compteur
    ''' atteint 5, ou à chaque position certaine.
    ''' </summary>
    Private _toursDepuisEnregistrementDecor As Integer


    ''' <summary>
    ''' Lit le warp du décor et alimente le lecteur du décor seul :
    ''' chaque case vide reçoit sa référence ou un nouvel écart.
    ''' </summary>
    ''' <param name="warpFileName">Nom du fichier warp.</param>
    ''' <param name="origine">Origine du contrôle.</param>
    ''' <param name="occupation">Occupation de chaque case selon la logique.</param>
    ''' <param name="slotDetecte">Cercles détectés par le lecteur de pièces.</param>
    ''' <param name="slotsMasques">Cases où un dé vient de se poser.</param>
    ''' <param name="barreClair">Nombre de dames claires sur la barre.</param>
    ''' <param name="barreFoncee">Nombre de dames foncées sur la barre.</param>
    ''' <param name="positionCertaine">La position est certaine : toutes
    ''' les cases vides renouvellent leur référence.</param>
    ''' <param name="coupSansEcart">Autorise la mise à jour de la référence
    ''' des barres.</param>
    Private Sub TraiterPhotoDecor(warpFileName As String,
                                  origine As String,
                                  occupation As Func(Of Integer, Integer, Integer),
                                  slotDetecte As Func(Of Integer, Integer, CheckerDetector.SlotDetectionResult),
                                  slotsMasques As HashSet(Of String),
                                  barreClair As Integer, barreFoncee As Integer,
                                  positionCertaine As Boolean,
                                  Optional coupSansEcart As Boolean = False)

        ' Read once, so the profile path and the choice to save stay the same for the whole call.
        Dim banc As Boolean = Me._bancEssaiActif
        Dim cheminDecor As String =
            If(banc, CheminProfilDecor(), CalibrationProfileStore.GetCurrentProfilePath())
        Dim sw = Stopwatch.StartNew()

        ' DiagnosticBarreSeule takes the same lock, so the two readers do not interleave on the
        ' reference.
        SyncLock _verrouDecor
            ' A certain position processes the same warp again so that all empty points can renew
            ' their reference. Otherwise a repeated file name, compared without regard to case, is
            ' ignored.
            If Not positionCertaine AndAlso
               String.Equals(warpFileName, _dernierWarpDecor, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            PreparerDecor(cheminDecor)

            Using warp As Mat = LireWarp(warpFileName)
                ' Only three-channel images of the reference size are compared. These returns
                ' leave the last-warp name unchanged.
                If warp Is Nothing OrElse warp.Empty() OrElse warp.Channels() <> 3 Then
                    Return
                End If
                If warp.Width <> _referenceDecor.Largeur OrElse warp.Height <> _referenceDecor.Hauteur Then
                    Return
                End If

                ' Set only after the format and size checks, so a file that failed them is read
                ' again on the next call.
                _dernierWarpDecor = warpFileName

                Using ecart As EcartPhotoDecor = _referenceDecor.CalculerEcart(warp)
                    ' Mesures par case : fraction d'écart du disque, occupation,
                    ' cercle éventuellement détecté par le lecteur de pièces.
                    Dim mesures As New List(Of MesureSlotDecor)()
                    For zone As Integer = 1 To 24
                        For slot As Integer = 0 To 4
                            Dim rect As Rect = ReferenceDecor.RectangleSlot(_warpCalibration, zone, slot)
                            ' A point with an empty rectangle gets no measure, so it takes no part
                            ' in the checks or updates.
                            If rect.Width <= 0 OrElse rect.Height <= 0 Then
                                Continue For
                            End If
                            Dim mesure As MesureSlotDecor =
                                New MesureSlotDecor() With {
                                    .Zone = zone,
                                    .Slot = slot,
                                    .Rect = rect,
                                    .Decor = QualificationDecor.DecorSlot(_warpCalibration, zone, slot, rect),
                                    .Occupation = occupation(zone, slot),
                                    .Detection = If(slotDetecte Is Nothing, Nothing, slotDetecte(zone, slot)),
                                    .Masque = (slotsMasques IsNot Nothing AndAlso
                                               slotsMasques.Contains(CheckerDetector.CleSlot(zone, slot)))
                                }
                            ' Throughout this method, a NaN fraction marks a point without a
                            ' reference.
                            mesure.Fraction = ReferenceDecor.FractionDisque(ecart, rect)
                            mesures.Add(mesure)
                        Next
                    Next

                    Dim detail As String = If(ecart Is Nothing, "", ecart.Detail)

                    ' État des barres : 0 vides, 1 claires seules, 2 foncées seules,
                    ' -1 les deux couleurs.
                    Dim etatBarres As Integer =
                        If(barreClair + barreFoncee = 0, 0,
                           If(barreFoncee = 0, 1, If(barreClair = 0, 2, -1)))

                    Dim dimensionCharniere As Integer = CInt(_warpCalibration.SlotHeight)
                    ' At least 10 pixels. For example, SlotHeight 43.4 gives 43 and 6.0 gives 10;
                    ' CInt rounds half to even, so 42.5 gives 42.
                    Dim dimensionControle As Integer = System.Math.Max(SlotsMinControleGlobalDecor, dimensionCharniere)

                    ' Les champs des deux barres.
                    For slot As Integer = 0 To 1
                        Dim rect As Rect = ReferenceDecor.RectangleBarre(_warpCalibration, slot)
                        If rect.Width > 0 AndAlso rect.Height > 0 Then
                            Dim mesure As MesureSlotDecor =
                                New MesureSlotDecor() With {
                                    .Zone = 25,
                                    .Slot = slot,
                                    .Rect = rect,
                                    .Decor = 11,
                                    .Occupation = etatBarres
                                }
                            ' Bar fields use zone 25 and decor 11, with the bar state as
                            ' occupation, so -1 marks both colours. They carry no detection and no
                            ' die mask.
                            mesure.Fraction = ReferenceDecor.FractionBarre(ecart, rect, dimensionControle)
                            mesures.Add(mesure)
                        End If
                    Next

                    ' Trace des informations lues sur les barres.
                    TracerBarre(origine, mesures.Where(Function(m) m.EstBarre).ToList(),
                        $"{barreClair} claire(s), {barreFoncee} foncée(s)")

                    ' Contrôle global sur les cases vides non masquées qui ont une
                    ' référence : si plus de la moitié présentent un écart
                    ' significatif, la photo n'est pas exploitée.
                    Dim casesVidesControle As List(Of MesureSlotDecor) =
                        mesures.Where(Function(m) m.Occupation = 0 AndAlso
                                                  Not m.Masque AndAlso
                                                  Not Double.IsNaN(m.Fraction)).
                                          ToList()
                    ' Inclusive threshold: a fraction of exactly 0.15 counts as a deviation, as it
                    ' does in the per-point rule, where only values below 0.15 renew the
                    ' reference.
                    Dim avecEcart As Integer = casesVidesControle.Where(
                            Function(m) m.Fraction >= 0.15).
                        Count()
                    ' The photo is set aside only when at least 10 points are checked and strictly
                    ' more than half of them reach 15 %. For example, 12 checked with 7 at or
                    ' above 15 % rejects it, 6 does not, and 9 checked never reject. Empty bar
                    ' fields that have a reference have occupation 0 and no mask, so they count
                    ' here too.
                    Dim deCallMalCallé As Boolean =
                        casesVidesControle.Count >= SlotsMinControleGlobalDecor AndAlso
                        avecEcart > 0.5 * casesVidesControle.Count
                    ' A certain position overrides the rejection: processing goes on and every
                    ' empty point takes the current photo as its reference.
                    If deCallMalCallé AndAlso Not positionCertaine Then
                        For Each mesure In mesures
                            mesure.Action = "photo non exploitée"
                        Next
                        ' The warp name is already recorded, so a rejected photo is not read again
                        ' unless the position is certain. The consecutive-deviation counters are
                        ' left as they were.
                        EcrireControleDecor(warp, warpFileName, origine, mesures, detail)
                        Return
                    End If

                    ' Statistiques des écarts par occupation et par décor.
                    Dim nbEntretiens As Integer = 0
                    ' Here the flag can only be true under a certain position: statistics are then
                    ' not fed, but references are still refreshed below.
                    If Not deCallMalCallé Then
                        For Each mesure In mesures
                            ' Bars are handled by the steps below. Only occupations 0 to 2 feed
                            ' the statistics, so the mixed bar state -1 is never recorded.
                            If Not mesure.EstBarre AndAlso Not mesure.Masque AndAlso
                               Not Double.IsNaN(mesure.Fraction) AndAlso
                               mesure.Occupation >= 0 AndAlso mesure.Occupation <= 2 Then
                                _qualificationDecor.Ajouter(mesure.Occupation, mesure.Decor, mesure.Fraction)
                                nbEntretiens += 1
                            End If
                        Next

                        Dim reprisesBarres As List(Of MesureSlotDecor) =
                                        mesures.Where(Function(m) m.EstBarre AndAlso Not Double.IsNaN(m.Fraction)).
                                            ToList()

                        ' Barres vides : chaque champ compte.
                        If etatBarres = 0 Then
                            For Each mesure In reprisesBarres
                                ' An empty bar adds one sample per field under decor 11.
                                _qualificationDecor.Ajouter(0, 11, mesure.Fraction)
                                nbEntretiens += 1
                            Next
                            ' Une seule couleur sur la barre : le plus grand écart des deux champs.
                        ElseIf etatBarres = 1 OrElse etatBarres = 2 Then
                            ' Both colours on the bar (state -1) add nothing. One colour needs
                            ' both fields measured, and only the larger deviation is counted.
                            If reprisesBarres.Count = 2 Then ' uniquement si les deux champs existent
                                _qualificationDecor.Ajouter(etatBarres, 11, reprisesBarres.Max(Function(m) m.Fraction))
                                nbEntretiens += 1
                            End If
                        End If
                    End If

                    ' Contrôle, case par case, de la référence de décor.
                    Dim nbMisesAJour As Integer = 0 ' Création de la référence de décor
                    Dim nbRenouvellements As Integer = 0
                    Dim casesChangees As New List(Of String)()       ' référence remplacée
                    Dim casesVidesMaisChangees As New List(Of String)() ' écart significatif, référence gardée
                    ' Built once from all measures before any update, so each reference update
                    ' leaves out the pixels under this photo's checkers and dice.
                    Using masqueMarron As Mat = MasqueHorsDames(warp, mesures)
                        For Each mesure In mesures
                            ' The order of these branches decides which rule wins: die mask first,
                            ' then bars outside a certain position, then occupied points, then a
                            ' circle on an empty point, then creation or a certain position, then
                            ' the 15 % rule.
                            If mesure.Masque Then
                                mesure.Action = "caché par un dé"
                            ElseIf mesure.EstBarre AndAlso Not positionCertaine Then
                                ' La référence d'une barre vide n'est créée ou renouvelée
                                ' que sur un coup sans écart.
                                If Double.IsNaN(mesure.Fraction) AndAlso
                                    mesure.Occupation = 0 AndAlso coupSansEcart <> False Then
                                    ' Barre sans référence.
                                    _referenceDecor.MettreAJour(warp, mesure.Rect, masqueMarron)
                                    nbMisesAJour += 1
                                    mesure.Action = "référence créée"
                                ElseIf Not Double.IsNaN(mesure.Fraction) AndAlso
                                    mesure.Occupation = 0 AndAlso coupSansEcart Then
                                    ' Barre avec référence.
                                    _referenceDecor.MettreAJour(warp, mesure.Rect, masqueMarron)
                                    nbRenouvellements += 1
                                    mesure.Action = "référence renouvelée"
                                Else
                                    ' The bar keeps its reference when it is occupied or when the
                                    ' move was not flagged as without deviation. Its counter is
                                    ' neither raised nor reset.
                                    mesure.Action = "barre : référence du départ gardée"
                                End If
                            ElseIf mesure.Occupation <> 0 Then
                                ' Une case occupée n'a pas de référence de décor.
                                _ecartsConsecutifsDecor(mesure.Zone, mesure.Slot) = 0
                                ' Bars reach this branch only under a certain position. A negative
                                ' occupation comes from both colours on the bar; one colour gives
                                ' 1 or 2 and is labelled as occupied.
                                mesure.Action = If(mesure.Occupation < 0, "barre occupée", "occupé")
                            ElseIf mesure.CercleVu AndAlso Not positionCertaine Then
                                ' Vide selon la logique mais un cercle est détecté : on
                                ' garde la référence.
                                mesure.Action = "vide selon la logique, cercle détecté : référence gardée"
                            ElseIf positionCertaine OrElse Double.IsNaN(mesure.Fraction) Then
                                ' Case sans référence ou position certaine : on prend le décor actuel.
                                If Double.IsNaN(mesure.Fraction) Then
                                    ' Under a certain position, a point without reference still
                                    ' counts as created.
                                    nbMisesAJour += 1
                                Else
                                    nbRenouvellements += 1
                                End If
                                _referenceDecor.MettreAJour(warp, mesure.Rect, masqueMarron)
                                _ecartsConsecutifsDecor(mesure.Zone, mesure.Slot) = 0
                                mesure.Action = If(Double.IsNaN(mesure.Fraction),
                                                   "référence créée", "référence renouvelée")
                            ElseIf mesure.Fraction < 0.15 Then
                                ' Écart faible : la référence est tenue à jour.
                                _referenceDecor.MettreAJour(warp, mesure.Rect, masqueMarron)
                                _ecartsConsecutifsDecor(mesure.Zone, mesure.Slot) = 0
                                nbRenouvellements += 1
                                mesure.Action = "référence renouvelée"
                            Else
                                ' 3 écarts significatifs consécutifs sont requis pour remplacer
                                ' la référence de décor.
                                _ecartsConsecutifsDecor(mesure.Zone, mesure.Slot) += 1
                                ' Example: deviations of 20 %, 18 % and 25 % on three processed
                                ' photos in a row replace the reference on the third. A reading
                                ' below 15 %, an occupied point or a creation resets the count. A
                                ' die mask, a circle on an empty point or a photo that is set
                                ' aside leaves it unchanged.
                                Dim consecutifs As Integer = _ecartsConsecutifsDecor(mesure.Zone, mesure.Slot)
                                If consecutifs >= 3 Then
                                    _referenceDecor.MettreAJour(warp, mesure.Rect, masqueMarron)
                                    _ecartsConsecutifsDecor(mesure.Zone, mesure.Slot) = 0
                                    casesChangees.Add($"{mesure.Nom} ({mesure.Fraction:P0})")
                                    mesure.Action = $"changé {consecutifs} tours de suite : référence remplacée"
                                Else
                                    ' On garde la référence en attendant une confirmation
                                    ' ou la disparition de l'écart.
                                    casesVidesMaisChangees.Add(
                                        $"{mesure.Nom} ({mesure.Fraction:P0}, {consecutifs}/{3})")
                                    mesure.Action = $"vide mais changé ({consecutifs}/{3}) : référence gardée"
                                End If
                            End If
                        Next
                    End Using

                    ' Heure de la création ou du renouvellement de la référence des barres.
                    Dim referencesRenseignees As List(Of MesureSlotDecor) =
                        mesures.Where(Function(m) m.EstBarre AndAlso m.Occupation = 0 AndAlso
                                                  Not m.Masque AndAlso
                                                  (m.Action = "référence créée" OrElse
                                                   m.Action = "référence renouvelée")).
                            ToList()
                    If referencesRenseignees.Count > 0 Then
                        ' A certain position gives the start prefix. Otherwise the prefix reads as
                        ' renewed when at least one bar field was renewed, and as partly taken
                        ' when fields were only created.
                        Dim prefixeDepart As String = If(Not positionCertaine,
                            If(referencesRenseignees.Where(Function(m) m.Action = "référence renouvelée").Any(),
                               "renouvelée (coup conforme) à ", "reprise en partie à "),
                            "du départ de ")
                        Me._referenceBarreDepart =
                            prefixeDepart & DateTime.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
                        For Each mesure In referencesRenseignees
                            Dim occulter As String = ""
                            Dim pixels As Integer =
                                _referenceDecor.MasquerCharnieresBarre(warp, mesure.Rect, occulter)
                            If pixels >= 0 Then
                            End If
                        Next
                    End If

                    ' Enregistrement de la référence du décor et des statistiques ;
                    ' rien n'est enregistré sur le banc d'essai.
                    Try
                        ' The test bench goes through this exception so that neither the reference
                        ' nor the statistics are saved and the counter does not move. The control
                        ' is still written below.
                        If banc Then Throw New OperationCanceledException("banc d'essai : référence tenue en mémoire seulement")
                        ' The reference is saved on every fifth reading or on a certain position.
                        ' For example, counter values 1 to 4 skip, and the fifth saves and resets
                        ' to 0. If saving fails, the counter is not reset and the next reading
                        ' tries again.
                        Me._toursDepuisEnregistrementDecor += 1
                        If positionCertaine OrElse
                           Me._toursDepuisEnregistrementDecor >= 5 Then
                            _referenceDecor.Enregistrer(cheminDecor)
                            _toursDepuisEnregistrementDecor = 0
                        End If
                        ' Statistics are saved on every reading, except when saving the reference
                        ' has just failed.
                        _qualificationDecor.Enregistrer(ReferenceDecor.CheminStatistiques(cheminDecor))
                    Catch ex As OperationCanceledException ' Banc d'essai.
                    Catch ex As Exception ' On ne bloque pas si impossibilité d'enregistrement.
                    End Try

                    EcrireControleDecor(warp, warpFileName, origine, mesures, detail)

                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>Trace les informations du décor relevées sur les barres.</summary>
    ''' <param name="origine">Origine du contrôle.</param>
    ''' <param name="barres">Mesures des barres de ce warp.</param>
    ''' <param name="partie">Texte de l'état des barres de la partie.</param>
    Private Sub TracerBarre(origine As String, barres As List(Of MesureSlotDecor), partie As String)

        ' Plus grande fraction d'écart des barres relevée par ce contrôle.
        Me._derniereOccupationBarre = Double.NaN
        ' The maximum is reset to NaN on every call. It stays NaN until a bar reference time has
        ' been recorded, and while no field has a reference.
        If barres IsNot Nothing AndAlso Me._referenceBarreDepart <> "" Then
            Dim fractions As List(Of Double) =
                       barres.Where(Function(m) Not Double.IsNaN(m.Fraction)).
                           Select(Function(m) m.Fraction).
                           ToList()
            If fractions.Count > 0 Then
                Me._derniereOccupationBarre = fractions.Max()
            End If
        End If

        ' Returns after the reset, so an empty list still clears the previous maximum.
        If barres Is Nothing OrElse barres.Count = 0 Then
            Return
        End If

        Dim lecture As String = String.Join(", ", barres.Select(
            Function(m) If(Not Double.IsNaN(m.Fraction),
                           $"{If(m.Slot = 0, "haut", "bas")} {m.Fraction:P0}",
                           $"{If(m.Slot = 0, "haut", "bas")} sans référence")))
        If Me._referenceBarreDepart <> "" Then
            Dim suffixeDepartBarre As String = "référence " & Me._referenceBarreDepart
        End If
    End Sub

    ''' <summary>
    ''' Trace l'état des barres lu sur un warp, hors du traitement d'un coup.
    ''' </summary>
    ''' <param name="warpFileName">Chemin du warp.</param>
    ''' <param name="origine">Origine du contrôle, pour la ligne de suivi.</param>
    ''' <param name="etat">État des barres selon la logique de la partie, ou
    ''' Nothing si aucun état n'est retenu.</param>
    Private Sub DiagnosticBarreSeule(warpFileName As String, origine As String, etat As EtatJeu)

        ' Any failure is swallowed, since this is only a diagnostic.
        Try
            SyncLock _verrouDecor
                ' Always uses CheminProfilDecor, whereas TraiterPhotoDecor uses the current
                ' profile path outside the test bench.
                PreparerDecor(CheminProfilDecor())
                If Me._referenceDecor Is Nothing Then
                    Return
                End If

                Using warp As Mat = LireWarp(warpFileName)
                    If warp Is Nothing OrElse warp.Empty() OrElse warp.Channels() <> 3 Then
                        Return
                    End If
                    If warp.Width <> Me._referenceDecor.Largeur OrElse warp.Height <> Me._referenceDecor.Hauteur Then
                        Return
                    End If

                    Using ecart As EcartPhotoDecor = Me._referenceDecor.CalculerEcart(warp)
                        ' Same minimum as in TraiterPhotoDecor, so the bar fractions are
                        ' comparable.
                        Dim dimensionControle As Integer = System.Math.Max(SlotsMinControleGlobalDecor,
                                                             CInt(Me._warpCalibration.SlotHeight))
                        Dim mesures As New List(Of MesureSlotDecor)()
                        For slot As Integer = 0 To 1
                            Dim rect As Rect = ReferenceDecor.RectangleBarre(Me._warpCalibration, slot)
                            If rect.Width > 0 AndAlso rect.Height > 0 Then
                                ' Only the bar fractions and the recorded maximum come out of
                                ' this; no reference, counter or last-warp name is changed here.
                                Dim mesure As New MesureSlotDecor() With {
                                    .Zone = 25, .Slot = slot, .Rect = rect
                                }
                                mesure.Fraction = ReferenceDecor.FractionBarre(ecart, rect, dimensionControle)
                                mesures.Add(mesure)
                            End If
                        Next

                        Dim partie As String =
                            If(etat Is Nothing,
                               "état inconnu (coup non retenu)",
                               $"{etat.BarreClair} claire(s), {etat.BarreFoncee} foncée(s) selon l'état retenu")
                        TracerBarre(origine, mesures, partie)
                    End Using
                End Using
            End SyncLock
        Catch ' Diagnostic seulement.
        End Try
    End Sub

    ''' <summary>
    ''' Masque du décor lisible : 255 hors des dames et des dés qui se
    ''' posent, 0 dessus. L'exclusion agrandit d'un facteur
    ''' <see cref="FacteurExclusionDame"/> le rayon des dames.
    ''' </summary>
    Private Function MasqueHorsDames(warp As Mat, mesures As List(Of MesureSlotDecor)) As Mat
        ' Single channel, same size as the photo, all 255. The caller owns and disposes the
        ' result.
        Dim masque As New Mat(warp.Rows, warp.Cols, MatType.CV_8UC1, Scalar.All(255))
        For Each mesure In mesures
            ' Bars are never excluded, so bar updates use every pixel of the field.
            If mesure.EstBarre Then
                Continue For
            End If
            ' Circle coordinates are relative to the point rectangle, hence the offsets.
            If mesure.CercleVu AndAlso mesure.Detection.Cercle.Radius > 0F Then
                Dim circle = mesure.Detection.Cercle
                ' Example: radius 20 gives round(23.0) + 6 = 29 pixels. A thickness of -1 fills
                ' the disk.
                Dim rayon As Integer = CInt(Math.Round(circle.Radius * FacteurExclusionDame)) + 6
                Cv2.Circle(masque,
                            New Point(mesure.Rect.X + CInt(Math.Round(CDbl(circle.Center.X))),
                                      mesure.Rect.Y + CInt(Math.Round(CDbl(circle.Center.Y)))),
                            rayon, Scalar.All(0), -1)
            ElseIf mesure.CercleVu OrElse mesure.Occupation = 1 OrElse mesure.Occupation = 2 Then
                ' Sans cercle mesuré, le rayon est déduit de la taille de la case.
                Dim rayon As Integer =
                    CInt(Math.Round(0.5 * Math.Max(mesure.Rect.Width, mesure.Rect.Height) * FacteurExclusionDame)) + 6
                ' Example: a 40 × 44 rectangle gives round(0.5 × 44 × 1.15) = round(25.3) = 25,
                ' plus 6, so 31.
                Cv2.Circle(masque,
                            New Point(mesure.Rect.X + mesure.Rect.Width \ 2,
                                      mesure.Rect.Y + mesure.Rect.Height \ 2),
                            rayon, Scalar.All(0), -1)
            End If
            ' Le masquage des dés qui se posent se fait avec un rectangle agrandi.
            If mesure.Masque Then
                ' A quarter of the size is added on each side: 40 × 44 becomes 60 × 66, centred on
                ' the point.
                Dim marge_x As Integer = CInt(mesure.Rect.Width * 0.25)
                Dim marge_y As Integer = CInt(mesure.Rect.Height * 0.25)
                Cv2.Rectangle(masque,
                                New Rect(mesure.Rect.X - marge_x, mesure.Rect.Y - marge_y,
                                         mesure.Rect.Width + 2 * marge_x, mesure.Rect.Height + 2 * marge_y),
                                Scalar.All(0), -1)
            End If
        Next
        Return masque
    End Function

    ''' <summary>
    ''' Simule le rejet des cercles par le seuil strict de la qualification
    ''' du décor, compte les cas et les journalise dans
    ''' Warp/Decor/rejets_simules.txt.
    ''' </summary>
    Private Sub SimulerRejetDecor(ecart As EcartPhotoDecor,
                                  mesures As List(Of MesureSlotDecor),
                                  warpFileName As String,
                                  origine As String)

        ' Without a deviation or statistics, nothing is simulated, and counters and log stay
        ' unchanged.
        If ecart Is Nothing OrElse _qualificationDecor Is Nothing Then
            Return
        End If

        Dim simulations As New List(Of String)()
        Dim rejetsStrictsEssayes As Integer = 0
        For Each mesure In mesures
            ' Only unmasked points where a circle was seen are tested; bars never are.
            If mesure.EstBarre OrElse mesure.Masque OrElse Not mesure.CercleVu Then
                Continue For
            End If
            Dim couleur As Integer = mesure.CouleurLue
            Dim seuilStrict As Double = _qualificationDecor.SeuilRejetStrict(couleur, mesure.Decor)
            Dim seuilAnterieur As Double = _qualificationDecor.SeuilRejet(couleur, mesure.Decor)
            ' Without a strict threshold for this colour and decor, the point is skipped. A NaN
            ' earlier threshold makes the comparison below false, so such a point is never counted
            ' as kept.
            If Double.IsNaN(seuilStrict) Then
                Continue For
            End If
            Dim circle = mesure.Detection.Cercle
            Dim fraction As Double
            ' With a measured circle, the deviation is taken on its own disk; otherwise the disk
            ' fraction of the point rectangle is reused.
            If circle.Radius > 0F Then
                ' Le lecteur de pièces a détecté le cercle : l'écart est mesuré
                ' sur son disque.
                mesure.CentreRejetX = mesure.Rect.X + CInt(Math.Round(CDbl(circle.Center.X)))
                mesure.CentreRejetY = mesure.Rect.Y + CInt(Math.Round(CDbl(circle.Center.Y)))
                mesure.RayonRejet = CInt(Math.Round(CDbl(circle.Radius)))
                fraction = ReferenceDecor.FractionCercle(ecart,
                    CDbl(mesure.Rect.X) + CDbl(circle.Center.X),
                    CDbl(mesure.Rect.Y) + CDbl(circle.Center.Y), circle.Radius)
            Else
                mesure.CentreRejetX = mesure.Rect.X + mesure.Rect.Width \ 2
                mesure.CentreRejetY = mesure.Rect.Y + mesure.Rect.Height \ 2
                ' Example: 40 × 44 gives a radius of 20.
                mesure.RayonRejet = System.Math.Min(mesure.Rect.Width, mesure.Rect.Height) \ 2
                fraction = mesure.Fraction
            End If
            If Double.IsNaN(fraction) Then Continue For

            rejetsStrictsEssayes += 1
            ' At or above the strict threshold the circle is kept. It only counts as saved when
            ' the earlier threshold would have rejected it.
            If fraction >= seuilStrict Then
                If fraction < seuilAnterieur Then
                    ' Occupation 0 means the logic saw an empty point, so the kept circle was a
                    ' ghost.
                    Dim ancienDefaut As Boolean = (mesure.Occupation = 0)
                    If ancienDefaut Then
                        _evitesStrictFantomes += 1
                    Else
                        _evitesStrictErreurs += 1
                    End If
                    simulations.Add($"{mesure.Nom} ({QualificationDecor.NomDecor(mesure.Decor)}) : gardé grâce au seuil strict " &
                                    $"({fraction:P0} >= {seuilStrict:P0} ; ancien seuil {seuilAnterieur:P0}) — " &
                                    If(ancienDefaut,
                                       "c'était un fantôme (logique : vide)",
                                       $"vraie dame selon la logique ({QualificationDecor.NomClasse(mesure.Occupation)})"))
                End If
                Continue For
            End If

            ' Colour 3 means no colour was read.
            Dim labelCouleur As String = If(couleur = 3, "sans couleur", QualificationDecor.NomClasse(couleur))
            Dim verdict As String
            ' With no colour read, or with the read colour matching the logic, the rejection would
            ' lose a real checker. Any other colour is counted apart.
            If mesure.Occupation = 0 Then
                verdict = "fantôme du décor (logique : vide) — rejet juste"
                _rejetsSimulesFantomes += 1
            ElseIf couleur = 3 OrElse mesure.Occupation = couleur Then
                verdict = $"ERREUR : vraie dame (logique : {QualificationDecor.NomClasse(mesure.Occupation)})"
                _rejetsSimulesErreurs += 1
            Else
                verdict = $"logique : {QualificationDecor.NomClasse(mesure.Occupation)} (couleur mal lue ?)"
                _rejetsSimulesAutreCouleur += 1
            End If
            mesure.RejetSimule = $"REJETÉ (simulation), décor intact ({fraction:P0} < seuil {seuilStrict:P0}) — {verdict}"
            simulations.Add($"{mesure.Nom} ({QualificationDecor.NomDecor(mesure.Decor)}) : cercle {labelCouleur} {mesure.RejetSimule}")
        Next

        If simulations.Count = 0 Then
            Return
        End If

        For Each ligne In simulations
        Next

        Try
            ' The folder sits under the application base directory and is created if missing.
            Dim dossier As String = Path.Combine(AppContext.BaseDirectory, "Warp", "Decor")
            Directory.CreateDirectory(dossier)
            ' The header uses local time.
            Dim entete As String = $"{Date.Now:yyyy-MM-dd HH:mm:ss} — {Path.GetFileName(warpFileName)} — {origine}"
            Dim lignes As New List(Of String)() From {entete}
            lignes.AddRange(simulations.Select(Function(l) "    " & l))
            ' Each call appends one header and its indented lines. Failures are ignored so the
            ' control goes on.
            File.AppendAllLines(Path.Combine(dossier, "rejets_simules.txt"), lignes)
        Catch ' ne doit pas interrompre le contrôle.
        End Try
    End Sub

    ''' <summary>
    ''' Écrit le contrôle du décor d'un warp.
    ''' </summary>
    Private Sub EcrireControleDecor(warp As Mat,
                                    warpFileName As String,
                                    origine As String,
                                    mesures As List(Of MesureSlotDecor),
                                    detailEclairage As String)
    End Sub

End Class
