Imports System.Globalization
Imports System.Text

''' <summary>
''' Carte de qualification des décors (idée 9) : la photo de REFERENCE DECOR,
''' au lieu de servir seule, sert de terrain d'exercice. Chaque zone de
''' lecture de case y habille un décor (flèches paires, impaires, logo,
''' barre) ; selon qu'il y est vu par temps clair ou par temps foncé, il se
''' met à dénoncer l'ombre par l'expérience au lieu de l'interdire.
'''
''' Pour chaque décor on constitue un double histogramme des fractions
''' sombres observées : sur les cases vides (0 dame), et sur les cases qui
''' n'apparaissent qu'à la lueur des dames (toujours ≥ 1 dame). On prend le
''' 5e centile des cases pleines (un quantile robuste aux quelques poussières)
''' et le 95e centile des cases vides ; si les deux ne se recouvrent pas assez
''' largement, le décor est « qualifié » pour cette couleur, et son seuil est
''' le point médian. Un décor non qualifié ne sert rien à la décision : la
''' règle de la majorité en 3 avis reprend seule le pas (idée 8), l'ombre au
''' premier rang et le fond rouge gardent leur droit.
'''
''' Rien ne se met à jour en cours de partie : les statistiques sont lues au
''' lancement et ne sont enregistrées qu'en quittant (signature identique).
''' </summary>
Public Class QualificationDecor

    ''' <summary>
    ''' Decor indices: 0..4 are even arrows, 5..9 odd arrows, 10 logo, 11 bar. CodesDecors and
    ''' NomDecor follow this order.
    ''' </summary>
    Public Const NombreDecors As Integer = 12        ' 5 paires + 5 impaires + logo + barre
    Public Const DecorLogo As Integer = 10
    Public Const DecorBarre As Integer = 11
    Public Const ClasseVide As Integer = 0
    Public Const NombreClasses As Integer = 3        ' vide, dame claire, dame foncée
    ''' <summary>
    ''' One bin per whole percent of dark fraction, 0 to 100 inclusive.
    ''' </summary>
    Public Const NombreCases As Integer = 101        ' fractions 0..100 %

    ' --- Critères de qualification d'un décor, en HTML5 ---
    Public Const EchantillonsMinOccupe As Integer = 20   ' minimum de cases avec dame
    Public Const EchantillonsMinVide As Integer = 50     ' minimum de cases vides
    Public Const RapportSeparationMin As Double = 3.0    ' 5 % des cases pleines dans la paire
    Public Const EcartSeparationMin As Integer = 15      ' l'écart clair/sombre (points)
    ' --- HTML6 (idée 13) : renforcement par le rejet strict ---
    Public Const FractionRejetStrictMin As Double = 0.03 ' plancher de la règle de majorité
    Public Const BruitMaxRejetPoints As Integer = 3      ' statistiques propres tant qu'au plus
    '                                                    ' 3 % des cases vides atteignent le plancher
    Public Const ActiverPlancherRejetDecorBruite As Boolean = True
    Public Const FractionRejetPlancherDecorBruite As Double = 0.01
    ' --- HTML10 (idée 20) : le seuil en dur sous l'histogramme ---
    Public Const P5DamesMinPlancher As Integer = 15      ' 5 % des cases pleines au plancher
    '                                                    ' suffisent pour qu'un bruit de fond
    '                                                    ' déjà appris ne rejette plus nulle part
    ' --- Plafond statistique (idée 15) : moitié du stock dès le dépassement ---
    Public Const MaxEchantillonsVides As Integer = 400
    Public Const MaxEchantillonsDames As Integer = 150

    ' --- HTML11 (idée 22) : le logo recolorié par bandes (laque/bois, roulis,
    '     perspective) le long d'une flèche du demi-tour bas ; une ligne
    '     rallongée les lit et réclame la qualification du décor logo ---
    Public Const FractionLogoMinSlot As Double = 0.25 ' part de slot sous un cadre du logo
    '                                                ' pour que le décor logo la vise

    Private Shared ReadOnly CodesDecors() As String = New String() {
        "P0", "P1", "P2", "P3", "P4", "I0", "I1", "I2", "I3", "I4", "LOGO", "BARRE"}
    ''' <summary>
    ''' Index order is class 0 empty, 1 light, 2 dark. Saved files store these codes, so reordering
    ''' would misfile loaded counts.
    ''' </summary>
    Private Shared ReadOnly CodesClasses() As String = New String() {"VIDE", "CLAIR", "FONCE"}

    ' --- La distribution des fractions sombres : classe × décor × case ---
    Private ReadOnly _cases(NombreClasses - 1, NombreDecors - 1, NombreCases - 1) As Integer

    ''' <summary>La photo d'où les fractions sont tirées.</summary>
    Public Property Signature As String = ""
    Public Property Cadres As String = ""

    ''' <summary>HTML11 : le décor-slot de la case (numeroZone, numeroSlot) - le
    ''' décor logo lorsque le slot passe sous un cadre du logo recolorié par
    ''' bandes (ZonesLogoValides), les décors flèches sinon, indifféremment du
    ''' rang (le demi-tour bas ne jouant que l'ordre d'examen).</summary>
    Public Shared Function DecorSlot(wc As WarpCalibration, numeroZone As Integer,
                                     numeroSlot As Integer, rectSlot As OpenCvSharp.Rect) As Integer
        ' An empty slot rectangle never maps to the logo decor.
        If wc.ZonesLogoValides() AndAlso rectSlot.Width > 0 AndAlso rectSlot.Height > 0 Then
            Dim rectSlotF As New Drawing.RectangleF(rectSlot.X, rectSlot.Y, rectSlot.Width, rectSlot.Height)
            Dim aireSlot As Double = CDbl(rectSlot.Width) * rectSlot.Height
            For quadrant As Integer = 0 To 1
                Dim inter As Drawing.RectangleF = Drawing.RectangleF.Intersect(rectSlotF, wc.ZoneLogo(quadrant))
                ' The overlap must cover at least 25 % of the slot area. For a 40 × 100 slot, that
                ' is 1000 px².
                If inter.Width > 0 AndAlso inter.Height > 0 AndAlso
                   CDbl(inter.Width) * CDbl(inter.Height) >= FractionLogoMinSlot * aireSlot Then
                    Return DecorLogo
                End If
            Next
        End If
        ' Out-of-range slot numbers are clamped to the end decors. Even zones give 0..4 and odd
        ' zones give 5..9. A negative odd zone has Mod result -1 and also counts as odd.
        Dim slot As Integer = Math.Max(0, Math.Min(4, numeroSlot))
        Return If(numeroZone Mod 2 = 0, slot, 5 + slot)
    End Function

#Region "Accumulation"

    ''' <summary>
    ''' Ajoute un échantillon : la case a été vue de la couleur (0 vide, 1 dame
    ''' claire, 2 dame foncée) avec cette fraction sombre. Une case trop peu
    ''' vue s'amenuise par deux (idée 15).
    ''' </summary>
    Public Sub Ajouter(classe As Integer, decor As Integer, fraction As Double)
        ' An out-of-range class or decor, or a NaN fraction, is dropped without counting.
        If classe < 0 OrElse classe >= NombreClasses OrElse
           decor < 0 OrElse decor >= NombreDecors OrElse Double.IsNaN(fraction) Then
            Return
        End If
        ' Flooring puts 0.129 in bin 12. Negative fractions fall into bin 0, and fractions of 1.0
        ' or more fall into bin 100.
        Dim caseFrac As Integer = CInt(Math.Floor(fraction * 100))
        caseFrac = Math.Max(0, Math.Min(100, caseFrac))
        _cases(classe, decor, caseFrac) += 1
        Dim plafond As Integer = If(classe = ClasseVide, MaxEchantillonsVides, MaxEchantillonsDames)
        ' Once a class exceeds its cap, every bin is halved. The halving rounds up, so a bin
        ' holding one sample keeps it. For example, bins {3, 1, 1} become {2, 1, 1}. Older
        ' observations lose weight, but the shape of the distribution stays.
        If Nombre(classe, decor) > plafond Then
            For c As Integer = 0 To 100
                _cases(classe, decor, c) = (_cases(classe, decor, c) + 1) \ 2
            Next
        End If
    End Sub

    ''' <summary>Nombre d'échantillons d'une classe pour un décor.</summary>
    Public Function Nombre(classe As Integer, decor As Integer) As Integer
        Dim n As Integer = 0
        For c As Integer = 0 To 100
            n += _cases(classe, decor, c)
        Next
        Return n
    End Function

    ''' <summary>La case (fraction en %) où le cumul atteint une part du total,
    ''' par défaut -1 si la classe est vide.</summary>
    Private Function CaseCumul(classe As Integer, decor As Integer, part As Double) As Integer
        Dim total As Integer = Nombre(classe, decor)
        If total = 0 Then
            Return -1
        End If
        Dim seuilCumul As Double = part * total
        Dim cumul As Integer = 0
        For c As Integer = 0 To 100
            cumul += _cases(classe, decor, c)
            ' The first bin whose running total reaches part × total. With 20 samples and part
            ' 0.05, the target is 1, so this is the first non-empty bin.
            If cumul >= seuilCumul Then
                Return c
            End If
        Next
        ' Reached only when part is greater than 1.
        Return 100
    End Function

#End Region

#Region "Qualification"

    ''' <summary>Le diagnostic de la qualification d'un décor pour une couleur.</summary>
    Public Class ResultatQualification
        Public Property Qualifiee As Boolean
        Public Property Seuil As Double            ' le point médian, fraction sombre
        Public Property NombreDames As Integer
        Public Property NombreVides As Integer
        Public Property P5Dames As Integer = -1    ' le 5e centile des cases pleines, en %
        Public Property P95Vides As Integer = -1   ' le 95e centile des cases vides, en %
        Public Property Raison As String = ""
    End Class

    ''' <summary>Évalue la qualification d'un décor pour une couleur (classe
    ''' claire ou foncée), selon les critères de constance (HTML5).</summary>
    Public Function Evaluer(couleur As Integer, decor As Integer) As ResultatQualification
        Dim r As New ResultatQualification() With {
            .NombreDames = Nombre(couleur, decor),
            .NombreVides = Nombre(ClasseVide, decor)
        }
        If r.NombreDames > 0 Then r.P5Dames = CaseCumul(couleur, decor, 0.05)
        ' Bin c covers fractions from c % up to c+1 %, so the +1 takes the upper edge of the
        ' empty-point bin. P5Dames is the lower edge of its own bin. Both ends of the comparison
        ' therefore lean against qualifying.
        If r.NombreVides > 0 Then r.P95Vides = Math.Min(100, CaseCumul(ClasseVide, decor, 0.95) + 1)

        ' The sample counts are checked first. The percentiles are -1 only when a count is 0, and
        ' such a decor already fails here.
        If r.NombreDames < EchantillonsMinOccupe OrElse r.NombreVides < EchantillonsMinVide Then
            r.Raison = $"échantillons insuffisants ({r.NombreDames}/{EchantillonsMinOccupe} dames, " &
                       $"{r.NombreVides}/{EchantillonsMinVide} vides)"
            Return r
        End If
        ' With P95Vides = 5, P5Dames must reach at least 15. P95Vides is at least 1 here, so a 0 %
        ' P5Dames always fails.
        If r.P5Dames < RapportSeparationMin * r.P95Vides Then
            r.Raison = $"rapport insuffisant ({r.P5Dames} % < {RapportSeparationMin:F0} x " &
                       $"{r.P95Vides} %)"
            Return r
        End If
        ' When P95Vides is small, the gap rule decides. With P95Vides = 2, the ratio rule asks for
        ' 6, but the gap rule asks for 17.
        If r.P5Dames - r.P95Vides < EcartSeparationMin Then
            r.Raison = $"écart trop mince ({r.P5Dames - r.P95Vides} points < {EcartSeparationMin})"
            Return r
        End If
        r.Qualifiee = True
        ' Midpoint converted from percent to a fraction. For example, P95Vides 10 and P5Dames 40
        ' give 0.25.
        r.Seuil = (r.P95Vides + r.P5Dames) / 200.0
        r.Raison = $"seuil de rejet {r.Seuil * 100:F0} %"
        Return r
    End Function

    ''' <summary>Le seuil de rejet (fraction sombre) d'un décor pour une
    ''' couleur lue (1 claire, 2 foncée, 3 indéterminée - elle exige les deux
    ''' qualifications, et prend le plus sûr des deux seuils) ; NaN si non
    ''' qualifié.</summary>
    Public Function SeuilRejet(couleurLue As Integer, decor As Integer) As Double
        If couleurLue = 1 OrElse couleurLue = 2 Then
            Dim r As ResultatQualification = Evaluer(couleurLue, decor)
            Return If(r.Qualifiee, r.Seuil, Double.NaN)
        End If
        If couleurLue = 3 Then
            Dim rc As ResultatQualification = Evaluer(1, decor)
            ' Colour 3 needs both colours qualified. It then takes the lower of the two
            ' thresholds, which rejects less.
            Dim rf As ResultatQualification = Evaluer(2, decor)
            If Not rc.Qualifiee OrElse Not rf.Qualifiee Then
                Return Double.NaN
            End If
            Return Math.Min(rc.Seuil, rf.Seuil)
        End If
        Return Double.NaN
    End Function

    ''' <summary>HTML6, renforcement par le rejet strict : la fraction sombre
    ''' en deçà de laquelle un décor muet dénonce l'absence de dame même si sa
    ''' statistique propre ne l'a pas appris. Tant que les cases vides dépassant
    ''' 1 % ne dépassent pas 3 % des échantillons (fabrication propre), le
    ''' plancher général de la règle de majorité sert de filet ; sur fond
    ''' bruité, le décor relève de sa propre qualification seule, au plancher de
    ''' 1 % - un décor ouvert ou artistique, dont la case ne tient que par sa
    ''' statistique propre (N % élevé ou seuil renforcé), garde ainsi une
    ''' marge vrai-positif/faux-positif confortable faute de ce plancher fort.
    ''' NaN : le décor ne peut rien dénoncer - il est neutralisé. La
    ''' qualification de l'autre couleur ne compte pas.</summary>
    Public Function SeuilRejetStrict(couleurLue As Integer, decor As Integer) As Double
        Dim seuilDecor As Double = SeuilRejet(couleurLue, decor)
        If Double.IsNaN(seuilDecor) Then
            Return Double.NaN
        End If
        ' Upper edge of the 95th percentile of empty points, in percent. It is 0 when there are no
        ' empty samples, because CaseCumul returns -1.
        Dim _bruit As Integer = Math.Max(0, CaseCumul(ClasseVide, decor, 0.95) + 1)
        ' Above 3 points counts as a noisy background. The decor then rejects only if 5 % of its
        ' pieces read at least 15 %, and never above 1 %. Otherwise it returns NaN and the decor
        ' is neutralised.
        If _bruit > BruitMaxRejetPoints Then
            ' HTML10 : un bruit de fond déjà appris ne suffit plus à rejeter :
            ' cinq pour cent des cases pleines au plancher renvoient au vide
            Return If(P5DamesCouleur(couleurLue, decor) >= P5DamesMinPlancher,
                      Math.Min(seuilDecor, FractionRejetPlancherDecorBruite), Double.NaN)
        End If
        ' The result is never above 0.03 and never above the decor's own midpoint threshold.
        Return Math.Min(seuilDecor, FractionRejetStrictMin)
    End Function

    ''' <summary>Le 5e centile des cases pleines pour une couleur lue (1 claire,
    ''' 2 foncée, 3 indéterminée), en %, -1 si inconnu.</summary>
    Private Function P5DamesCouleur(couleurLue As Integer, decor As Integer) As Integer
        If couleurLue = 1 OrElse couleurLue = 2 Then
            Return Evaluer(couleurLue, decor).P5Dames
        ElseIf couleurLue = 3 Then
            ' Reached only after both colours qualified, so neither P5 is -1.
            Return Math.Min(Evaluer(1, decor).P5Dames, Evaluer(2, decor).P5Dames)
        End If
        Return -1
    End Function

    ''' <summary>Le tableau de la qualification, ligne par ligne (HTML7).</summary>
    Public Function TexteTableau() As List(Of String)
        Dim l As New List(Of String)
        l.Add("Décor                     | Couleur     | Dames | Vides | P5 dames | P95 vides | Résultat")
        l.Add(New String("-"c, 110))
        For decor As Integer = 0 To NombreDecors - 1
            For couleur As Integer = 1 To 2
                Dim r As ResultatQualification = Evaluer(couleur, decor)
                ' A dash appears when the class has no samples.
                Dim _p5 As String = If(r.P5Dames < 0, "-", r.P5Dames.ToString(CultureInfo.InvariantCulture) & " %")
                Dim _p95 As String = If(r.P95Vides < 0, "-", r.P95Vides.ToString(CultureInfo.InvariantCulture) & " %")
                l.Add(NomDecor(decor).PadRight(25) & " | " & NomClasse(couleur).PadRight(11) & " | " &
                      r.NombreDames.ToString(CultureInfo.InvariantCulture).PadLeft(5) & " | " &
                      r.NombreVides.ToString(CultureInfo.InvariantCulture).PadLeft(5) & " | " &
                      _p5.PadLeft(8) & " | " & _p95.PadLeft(9) & " | " &
                      If(r.Qualifiee, "QUALIFIÉE, ", "non qualifiée : ") & r.Raison)
            Next
        Next
        Return l
    End Function

    ''' <summary>Le nom français d'un décor (paire ou impaire).</summary>
    Public Shared Function NomDecor(decor As Integer) As String
        Select Case decor
            Case 0 To 4 : Return $"flèches paires, slot {decor}"
            Case 5 To 9 : Return $"flèches impaires, slot {decor - 5}"
            Case DecorLogo : Return "zone du logo"
            Case DecorBarre : Return "barre"
            Case Else : Return "?"
        End Select
    End Function

    ''' <summary>Le nom français d'une classe de case.</summary>
    Public Shared Function NomClasse(classe As Integer) As String
        Select Case classe
            Case 1 : Return "dame claire"
            Case 2 : Return "dame foncée"
            ' Class 0 and any unknown class are both named empty.
            Case Else : Return "vide"
        End Select
    End Function

#End Region

#Region "Fichier"

    ''' <summary>
    ''' Charge les statistiques du fichier s'il correspond à la signature
    ''' actuelle ; sinon (étalonnage différent, illisible) reprend le travail
    ''' à zéro. Le message décrit ce qui s'est passé.
    ''' </summary>
    Public Shared Function Charger(chemin As String, signatureActuelle As String,
                                   ByRef message As String,
                                   Optional wc As WarpCalibration = Nothing) As QualificationDecor
        ' The current Signature is set even when the file is rejected, so the next save writes
        ' under the current calibration.
        Dim q As New QualificationDecor() With {.Signature = signatureActuelle}
        If wc IsNot Nothing Then
            q.Cadres = ReferenceDecor.TexteCadres(wc)
        End If
        Dim _gardees As String = ""
        Try
            If Not IO.File.Exists(chemin) Then
                message = "aucune statistique enregistrée : départ à zéro."
                Return q
            End If
            Dim lignes() As String = IO.File.ReadAllLines(chemin)
            If lignes.Length = 0 OrElse Not lignes(0).StartsWith("signature=", StringComparison.Ordinal) Then
                message = "statistiques sans signature : effacées."
                Return q
            End If
            Dim sigFichier As String = lignes(0).Substring("signature=".Length)
            ' With a calibration, compatibility is judged on the frames. Without one, the whole
            ' stored string, which is Signature with Cadres appended, must equal
            ' signatureActuelle.
            If wc IsNot Nothing Then
                ' HTML9 : la comparaison par cadres, et non par chaîne
                Dim _ecart As Double = 0
                Dim _raisonCompat As String = ""
                If Not ReferenceDecor.SignatureCompatible(sigFichier, wc, _ecart, _raisonCompat) Then
                    message = $"statistiques prises avec un autre étalonnage ({_raisonCompat}) : effacées."
                    Return q
                End If
                ' A compatible but non-identical calibration keeps the statistics and reports why.
                If _raisonCompat <> "" Then
                    _gardees = $" ; {_raisonCompat} : statistiques gardées"
                End If
            ElseIf sigFichier <> signatureActuelle Then
                message = "statistiques prises avec un autre étalonnage : effacées."
                Return q
            End If
            ' HTML9, point 6 : les signatures suffisent à l'identité, la photo
            ' de la mise en page laquelle les statistiques furent prises se
            ' souvient d'où elles proviennent avant l'effacement
            For i As Integer = 1 To lignes.Length - 1
                ' Expected format is CLASS;DECOR;n0,...,n100. Lines with the wrong shape or
                ' unknown codes are skipped. A repeated class/decor line overwrites the earlier
                ' one rather than adding to it.
                Dim morceaux() As String = lignes(i).Split(";"c)
                If morceaux.Length <> 3 Then
                    Continue For
                End If
                Dim classe As Integer = Array.IndexOf(CodesClasses, morceaux(0))
                Dim decor As Integer = Array.IndexOf(CodesDecors, morceaux(1))
                If classe < 0 OrElse decor < 0 Then
                    Continue For
                End If
                Dim valeurs() As String = morceaux(2).Split(","c)
                ' Values beyond 101 are ignored. Missing bins keep their current value, and so
                ' does an unparsable value.
                For c As Integer = 0 To Math.Min(NombreCases, valeurs.Length) - 1
                    Dim n As Integer
                    If Integer.TryParse(valeurs(c), NumberStyles.Integer,
                                        CultureInfo.InvariantCulture, n) Then
                        q._cases(classe, decor, c) = n
                    End If
                Next
            Next
            Dim total As Integer = 0
            For classe As Integer = 0 To NombreClasses - 1
                For decor As Integer = 0 To NombreDecors - 1
                    total += q.Nombre(classe, decor)
                Next
            Next
            message = $"statistiques chargées ({total} échantillons){_gardees}."
        Catch ex As Exception
            message = "statistiques non relues : " & ex.Message
        End Try
        Return q
    End Function

    ''' <summary>Enregistre les statistiques sous la signature actuelle.</summary>
    Public Sub Enregistrer(chemin As String)
        Dim sb As New StringBuilder()
        ' No separator between Signature and Cadres. Charger reads both back as one signature
        ' string.
        sb.Append("signature=").Append(Signature).Append(Cadres).Append(vbCrLf)
        ' 3 classes × 12 decors give 36 lines after the signature line, each with 101 counts.
        For classe As Integer = 0 To NombreClasses - 1
            For decor As Integer = 0 To NombreDecors - 1
                sb.Append(CodesClasses(classe)).Append(";"c).Append(CodesDecors(decor)).Append(";"c)
                For c As Integer = 0 To 100
                    If c > 0 Then
                        sb.Append(","c)
                    End If
                    sb.Append(_cases(classe, decor, c).ToString(CultureInfo.InvariantCulture))
                Next
                sb.Append(vbCrLf)
            Next
        Next
        Dim dossier As String = IO.Path.GetDirectoryName(chemin)
        ' A bare file name has no directory part and is written to the current directory.
        If Not String.IsNullOrEmpty(dossier) Then
            IO.Directory.CreateDirectory(dossier)
        End If
        ' The whole file is replaced on every save.
        IO.File.WriteAllText(chemin, sb.ToString())
    End Sub

#End Region

End Class
