Imports System.Text

''' <summary>Mesure la précision des 24 cadres (zones) à partir des dames
''' détectées par un scan.</summary>
''' <remarks>
''' Idée : les dames reposent contre l'un des quatre bords du cadre de leur
''' zone (haut-gauche pour les zones 13-18, bas-gauche 7-12, haut-droit 19-24,
''' bas-droit 1-6). En comparant la position de chaque dame à la case idéale
''' déduite du cadre, on obtient un décalage par bord, exprimé par un modèle
''' linéaire selon l'indice du slot.
''' </remarks>
Public Class ControleCadres

    ' --- Seuils, en fraction de la hauteur d'un slot. ---
    ''' <summary>Écart maximal toléré (fraction de slot) — en dessous, tout est vert.</summary>
    Public Const SeuilVert As Double = 0.08
    ''' <summary>Écart au-dessus duquel le cadre passe au rouge — entre vert et
    ''' ce seuil : écart orange, correction proposée.</summary>
    Public Const SeuilOrange As Double = 0.15
    ''' <summary>Écart (fraction de slot) au modèle linéaire au-delà duquel une
    ''' dame est écartée comme aberrante.</summary>
    Public Const FractionAberrante As Double = 0.25

    ' --- Cohérence géométrique entre les quatre cadres. ---
    ''' <summary>Écart de largeur toléré entre cadres d'une même rangée ou d'une
    ''' même moitié (part de la plus grande).</summary>
    Public Const ToleranceLargeur As Double = 0.03
    ''' <summary>Écart de hauteur toléré entre cadres d'une même rangée (part du plus grand).</summary>
    Public Const ToleranceHauteur As Double = 0.06
    ''' <summary>Écart d'alignement toléré des bords extérieurs entre cadres
    ''' parallèles (fraction de hauteur de slot).</summary>
    Public Const ToleranceAlignement As Double = 0.1
    ''' <summary>Active la vérification de la hauteur des slots des cadres.</summary>
    Public Const ActiverComparaisonHauteursSlots As Boolean = True
    ''' <summary>Tolérance sur la hauteur d'un slot, par rapport à la médiane
    ''' des autres cadres (tous les slots d'un même plateau ont la même hauteur
    ''' sur l'image ; un écart est donc un écart de calibration).</summary>
    Public Const ToleranceHauteurSlot As Double = 0.07
    ''' <summary>Si les dames confirment les cadres concernés par une incohérence
    ''' géométrique, celle-ci est signalée sans effet.</summary>
    Public Const ActiverGeometrieConfirmeeParDames As Boolean = True

    ' --- Libellés d'affichage ---
    Public Shared ReadOnly PlacesCadresImage As String() = {"en haut à gauche de l'image", "en bas à gauche de l'image", "en haut à droite de l'image", "en bas à droite de l'image"}
    Public Shared ReadOnly NomsCadres As String() = {"gauche haut (zones 13-18)", "gauche bas (zones 7-12)", "droite haut (zones 19-24)", "droite bas (zones 1-6)"}

    ''' <summary>Cadre d'étalonnage d'une zone : 0 = gauche haut, 1 = gauche
    ''' bas, 2 = droite haut, 3 = droite bas.</summary>
    Public Shared Function CadreDeZone(numeroZone As Integer) As Integer
        Select Case numeroZone
            ' Zones 1-6 map to frame 3, 7-12 to frame 1, 13-18 to frame 0 and 19-24 to frame 2.
            ' Anything else gives -1.
            Case 1 To 6 : Return 3
            Case 7 To 12 : Return 1
            Case 13 To 18 : Return 0
            Case 19 To 24 : Return 2
            Case Else : Return -1
        End Select
    End Function

    Private Shared Function EstCadreHaut(k As Integer) As Boolean
        ' Frames 0 and 2 are the top row; their checkers rest against the top edge.
        Return k = 0 OrElse k = 2
    End Function

    ''' <summary>Une mesure du décalage des dames par rapport au cadre de la zone.
    ''' Les corrections sont exprimées par le modèle linéaire de l'écart selon
    ''' l'indice du slot : correction(i) = valeur à l'indice 0 + pente × i.</summary>
    Public Class MesureCadre
        Public Property Cadre As Integer
        ''' <summary>Nombre de dames retenues pour la mesure.</summary>
        Public Property NombreDames As Integer
        ''' <summary>Nombre de dames écartées comme aberrantes.</summary>
        Public Property NombreEcartees As Integer
        ''' <summary>Nombre de colonnes (flèches) occupées par les dames.
        ''' Inclinaison non fiable si une seule flèche est occupée.</summary>
        Public Property NombreColonnes As Integer
        ''' <summary>Étage (indice de slot) le plus haut vu sur ce cadre : 0 si
        ''' les piles n'ont qu'une dame (inclinaison non fiable).</summary>
        Public Property EtageMax As Integer
        ''' <summary>Correction (px) du bord gauche du cadre (indice 0).</summary>
        Public Property CorrectionGauche As Double = Double.NaN
        ''' <summary>Correction (px) du bord droit du cadre.</summary>
        Public Property CorrectionDroite As Double = Double.NaN
        ''' <summary>Correction (px) au bord extérieur (haut du cadre pour les cadres
        ''' du haut, bas pour ceux du bas) : où vont buter les dames posées.</summary>
        Public Property CorrectionExterieur As Double = Double.NaN
        ''' <summary>Correction (px) au bord intérieur (bas du cadre pour les cadres
        ''' du haut, haut pour ceux du bas).</summary>
        Public Property CorrectionInterieur As Double = Double.NaN
        ''' <summary>Écart moyen (px).</summary>
        Public Property EcartMoyenPx As Double = Double.NaN
        ''' <summary>Hauteur d'un slot (px).</summary>
        Public Property HauteurSlot As Double
        ''' <summary>Niveau : 0 vert, 1 orange, 2 rouge,
        ''' -1 non mesuré (moins de deux dames).</summary>
        Public Property Niveau As Integer = -1
        ''' <summary>Écart max (part de hauteur de slot).</summary>
        Public Property EcartMaxFraction As Double = Double.NaN
    End Class

    ''' <summary>Résultat de l'analyse des quatre cadres.</summary>
    Public Class Resultat
        Public Property Cadres As New List(Of MesureCadre)
        ''' <summary>Incohérences géométriques entre les cadres.</summary>
        Public Property AlertesGeometrie As New List(Of String)

        ''' <summary>Incohérences géométriques dont tous les cadres concernés
        ''' sont confirmés (vert) par les dames.</summary>
        Public Property GeometrieConfirmeeParDames As New List(Of String)

        ''' <summary>Niveau global : pire des quatre cadres mesurés
        ''' (0 vert, 1 orange, 2 rouge), ou -1 si aucun n'est mesurable. Une
        ''' incohérence géométrique porte le niveau au moins à l'orange.</summary>
        Public ReadOnly Property NiveauGlobal As Integer
            Get
                Dim mesures = Cadres.Where(Function(c) c.Niveau >= 0).ToList
                Dim niveau = If(mesures.Count <> 0, mesures.Max(Function(c) c.Niveau), -1)
                ' Only unconfirmed geometry alerts count. They raise the level to orange even when
                ' no frame was measurable (-1).
                If AlertesGeometrie.Count > 0 Then niveau = Math.Max(niveau, 1)
                Return niveau
            End Get
        End Property

        ''' <summary>Vrai si au moins un cadre a pu être mesuré et présente un
        ''' écart : une correction est proposée.</summary>
        Public ReadOnly Property CorrectionPossible As Boolean
            Get
                ' Geometry alerts alone never make a correction possible; only a measured orange
                ' or red frame does.
                Return Cadres.Any(Function(c) c.Niveau >= 1)
            End Get
        End Property
    End Class

    ''' <summary>Mesure les quatre cadres d'une calibration à partir du scan
    ''' (tableau des zones détectées).</summary>
    Public Shared Function Analyser(calibration As WarpCalibration, zones As IEnumerable(Of CheckerDetector.ZoneDetectionResult)) As Resultat
        Dim r As New Resultat
        ' A missing calibration gives an empty result whose global level is -1.
        If calibration Is Nothing Then Return r

        ' --- 1. Regrouper les observations par cadre ---
        ' Une dame marquée "RecupereeParContinuite" a un décalage biaisé : elle
        ' est exclue de la mesure.
        Dim bruts(3) As List(Of (indice As Double, rang As Double, ecartX As Double, ecartY As Double))
        For d As Integer = 0 To 3
            bruts(d) = New List(Of (indice As Double, rang As Double, ecartX As Double, ecartY As Double))
        Next
        If zones IsNot Nothing Then
            For Each z In zones
                Dim idxCadre = CadreDeZone(z.NumeroZone)
                ' Zones outside 1 to 24, or without slots, are skipped.
                If idxCadre < 0 OrElse z.Slots Is Nothing Then Continue For
                Dim cadre = calibration.CadreZone(idxCadre)
                Dim rect = CheckerDetector.GetDetectionZone(calibration, z.NumeroZone)
                If rect Is Nothing Then Continue For
                ' Colonne de la case (0 = gauche), déduite du centre de la zone.
                Dim xMin As Integer = CInt(Math.Min(Math.Min(rect.P1.X, rect.P2.X), Math.Min(rect.P3.X, rect.P4.X)))
                Dim xMax As Integer = CInt(Math.Max(Math.Max(rect.P1.X, rect.P2.X), Math.Max(rect.P3.X, rect.P4.X)))
                Dim yMin As Integer = CInt(Math.Min(Math.Min(rect.P1.Y, rect.P2.Y), Math.Min(rect.P3.Y, rect.P4.Y)))
                Dim hauteurZone As Integer = CInt(Math.Max(Math.Max(rect.P1.Y, rect.P2.Y), Math.Max(rect.P3.Y, rect.P4.Y))) - yMin
                ' A frame is six slots wide and five slots high.
                Dim largeurSlot = cadre.Width / 6.0
                Dim hauteurSlot As Double = cadre.Height / 5
                If largeurSlot <= 0 OrElse hauteurSlot <= 0 Then Continue For
                ' The zone centre's position in slot widths, minus one half, rounds to the column
                ' index. Example: X 100, width 600, centre 350 gives 2.5 - 0.5 = 2.
                Dim col As Integer = CInt((((xMin + xMax) / 2.0 - cadre.X) / largeurSlot) - 0.5)
                ' A zone centre outside the frame's six columns cannot be matched to a slot.
                If col < 0 OrElse col > 5 Then Continue For
                For rang As Integer = 0 To z.Slots.Count - 1
                    Dim slot = z.Slots(rang)
                    ' Only slots whose Etat is 1 or 2 contribute observations.
                    If slot.Etat <> 1 AndAlso slot.Etat <> 2 Then Continue For
                    ' Checkers flagged RecupereeParContinuite, or with no detected circle, give no
                    ' usable position.
                    If slot.RecupereeParContinuite OrElse slot.Cercle.Radius <= 0 Then Continue For
                    Dim bornes = CheckerDetector.BornesSlot(calibration, z.NumeroZone, rang, hauteurZone)
                    Dim dameX As Double = xMin + slot.Cercle.Center.X
                    ' The circle centre is relative to the slot's bounds, which are themselves
                    ' relative to the zone's top.
                    Dim dameY As Double = yMin + bornes.Item1 + slot.Cercle.Center.Y
                    ' The half-slot offset puts the ideal position at the slot centre, so the
                    ' intercept of the fit falls on the frame's left edge.
                    Dim indice = col + 0.5
                    Dim rangCover = rang + 0.5
                    Dim idealeX As Double = cadre.X + indice * largeurSlot
                    ' Case idéale : rangée 0 contre le bord où reposent les dames.
                    Dim idealeY As Double = If(EstCadreHaut(idxCadre), cadre.Top + rangCover * hauteurSlot, cadre.Bottom - rangCover * hauteurSlot)
                    bruts(idxCadre).Add((indice, rangCover, dameX - idealeX, dameY - idealeY))
                Next
            Next
        End If

        ' --- 2. Mesure de chaque cadre observé ---
        For k As Integer = 0 To 3
            ' All four frames are always added, in index order, even those with no observations.
            r.Cadres.Add(MesurerCadre(calibration, k, bruts(k)))
        Next

        ' --- 3. Alertes de géométrie entre cadres, en séparant celles dont les
        '        cadres sont confirmés par les dames. ---
        For Each g In ControlerGeometrieDetaillee(calibration)
            ' Only alerts naming at least one frame can be confirmed, and only when every named
            ' frame measured green. Overlap and bar alerts carry an empty list, so they always
            ' stay in AlertesGeometrie.
            Dim confirmee As Boolean = g.cadres.Length > 0 AndAlso
                                       g.cadres.All(Function(j) r.Cadres.Any(Function(m) m.Cadre = j AndAlso m.Niveau = 0))
            If confirmee Then
                r.GeometrieConfirmeeParDames.Add(g.message)
            Else
                r.AlertesGeometrie.Add(g.message)
            End If
        Next
        Return r
    End Function

    ''' <summary>Mesure un cadre à partir de ses observations (correction
    ''' par modèle linéaire : correction(i) = valeur(i=0) + pente × i).</summary>
    Private Shared Function MesurerCadre(calibration As WarpCalibration, k As Integer,
                                         pts As List(Of (indice As Double, rang As Double, ecartX As Double, ecartY As Double))) As MesureCadre
        Dim cadre = calibration.CadreZone(k)
        Dim hauteurSlot As Double = cadre.Height / 5
        Dim m As New MesureCadre With {
            .Cadre = k, .HauteurSlot = hauteurSlot, .NombreDames = pts.Count}
        ' With fewer than two checkers, Niveau stays -1 and every correction stays NaN, so no
        ' correction will be applied.
        If pts.Count < 2 OrElse hauteurSlot <= 0 Then Return m

        ' A separate list, so outlier rejection can replace it without touching the caller's list.
        Dim obs = pts.ToList
        Dim gauche = Ajuster(obs.Select(Function(p) (indice:=p.indice, ecart:=p.ecartX)).ToList)
        Dim haut = Ajuster(obs.Select(Function(p) (indice:=p.rang, ecart:=p.ecartY)).ToList)

        ' --- Dames aberrantes : trop loin du modèle, on les écarte et on
        '     refait l'ajustement. ---
        Dim seuil As Double = FractionAberrante * hauteurSlot
        ' A checker must lie within the threshold on both axes. Example: a 40 px slot gives a 10
        ' px threshold.
        Dim retenus = obs.Where(Function(p) Math.Abs(p.ecartX - (gauche.alpha + gauche.beta * p.indice)) <= seuil AndAlso
                                            Math.Abs(p.ecartY - (haut.alpha + haut.beta * p.rang)) <= seuil).ToList
        ' The refit happens only if something was rejected and at least two checkers remain. If
        ' nearly all are rejected, every observation is kept and NombreEcartees stays 0.
        If retenus.Count >= 2 AndAlso retenus.Count < obs.Count Then
            m.NombreEcartees = obs.Count - retenus.Count
            obs = retenus
            gauche = Ajuster(obs.Select(Function(p) (indice:=p.indice, ecart:=p.ecartX)).ToList)
            haut = Ajuster(obs.Select(Function(p) (indice:=p.rang, ecart:=p.ecartY)).ToList)
        End If
        ' From here on the count is the retained checkers, not the raw count set above.
        m.NombreDames = obs.Count
        m.NombreColonnes = obs.Select(Function(p) p.indice).Distinct.Count
        ' Ranks carry a +0.5 offset, so Floor recovers the highest stack rank. obs holds at least
        ' two items here.
        m.EtageMax = CInt(Math.Floor(obs.Max(Function(p) p.rang)))

        m.CorrectionGauche = gauche.alpha
        ' X was fitted in slot-width units with slot centres at 0.5 to 5.5, so the left edge is at
        ' index 0 and the right edge at index 6.
        m.CorrectionDroite = gauche.alpha + 6 * gauche.beta
        m.CorrectionExterieur = haut.alpha
        ' Y was fitted in slot-height units from the resting edge, so the outer edge is at 0 and
        ' the inner edge at 5, the frame height.
        m.CorrectionInterieur = haut.alpha + 5 * haut.beta

        m.EcartMoyenPx = obs.Average(Function(p) Math.Sqrt(p.ecartX * p.ecartX + p.ecartY * p.ecartY))
        Dim corrections As Double() = {m.CorrectionGauche, m.CorrectionDroite, m.CorrectionExterieur, m.CorrectionInterieur}
        ' All four edge corrections, horizontal ones too, are divided by the slot height. Example:
        ' largest |correction| 5 px with a 40 px slot gives 0.125, which is orange.
        m.EcartMaxFraction = corrections.Max(Function(c) Math.Abs(c)) / hauteurSlot
        ' Both bounds are inclusive: exactly 0.08 is still green and exactly 0.15 is still orange.
        m.Niveau = If(m.EcartMaxFraction <= SeuilVert, 0,
                   If(m.EcartMaxFraction <= SeuilOrange, 1, 2))

        Return m
    End Function

    ''' <summary>Ajustement linéaire par moindres carrés : écart = alpha + beta × indice.</summary>
    Private Shared Function Ajuster(donnees As List(Of (indice As Double, ecart As Double))) As (alpha As Double, beta As Double)
        ' An empty list gives a zero fit. MesurerCadre never calls this with fewer than two
        ' points.
        If donnees.Count = 0 Then Return (0, 0)
        Dim moyenneX = donnees.Average(Function(d) d.indice)
        Dim moyenneY = donnees.Average(Function(d) d.ecart)
        Dim denom = donnees.Sum(Function(d) (d.indice - moyenneX) * (d.indice - moyenneX))
        ' All indices are (nearly) equal, as with one column or one-checker stacks. The slope is
        ' set to 0 and the mean becomes a pure shift, so both edges get the same correction.
        If denom < 0.01 Then Return (moyenneY, 0)
        Dim beta = donnees.Sum(Function(d) (d.indice - moyenneX) * (d.ecart - moyenneY)) / denom
        Return (moyenneY - beta * moyenneX, beta)
    End Function

    ''' <summary>Description courte du décalage d'un bord : « X à déplacer de
    ''' N px vers la droite ».</summary>
    Private Shared Function DecrireBord(nom As String, correction As Double, horizontal As Boolean) As String
        If Double.IsNaN(correction) Then Return String.Format("{0} non mesuré", nom)
        ' CInt rounds to the nearest whole number, so a shift under half a pixel is reported as
        ' correct.
        Dim px As Integer = CInt(Math.Abs(correction))
        If px = 0 Then Return String.Format("{0} juste", nom)
        Dim direction As String
        If horizontal Then
            direction = If(correction > 0, "vers la droite", "vers la gauche")
        Else
            direction = If(correction > 0, "vers le bas", "vers le haut")
        End If
        Return String.Format("{0} à déplacer de {1} px {2}", nom, px, direction)
    End Function

    ''' <summary>Libellé d'un niveau.</summary>
    Public Shared Function NomNiveau(niveau As Integer) As String
        Select Case niveau
            Case 0 : Return "VERT"
            Case 1 : Return "ORANGE"
            Case 2 : Return "ROUGE"
            Case Else : Return "non mesuré"
        End Select
    End Function

    ''' <summary>Synthèse multi-ligne détaillée (section "Précision des
    ''' cadres" du détail) : niveau, écarts et correction proposée par bord.</summary>
    Public Shared Function Texte(r As Resultat) As String
        Dim sb As New StringBuilder
        For Each c In r.Cadres
            sb.Append(String.Format("Cadre {0} : ", NomsCadres(c.Cadre)))
            ' An unmeasured frame reports the raw count of checkers seen.
            If c.Niveau < 0 Then
                sb.AppendLine(String.Format("{0} dame(s) vue(s), pas assez pour mesurer.", c.NombreDames))
                Continue For
            End If
            sb.AppendLine(String.Format("{0} — écart max {1:P0} d'un slot, ", NomNiveau(c.Niveau), c.EcartMaxFraction) +
                String.Format("{0} dame(s)", c.NombreDames) +
                If(c.NombreEcartees > 0, String.Format(" ({0} écartée(s), aberrante(s))", c.NombreEcartees), "") +
                String.Format(", écart moyen {0:F1} px.", c.EcartMoyenPx))
            Dim bordH As String = If(EstCadreHaut(c.Cadre), "bord du haut", "bord du bas")
            Dim bordH2 As String = If(EstCadreHaut(c.Cadre), "bord du bas (pointes)", "bord du haut (pointes)")
            sb.AppendLine("    " + DecrireBord("bord gauche", c.CorrectionGauche, True) +
                          " ; " + DecrireBord("bord droit", c.CorrectionDroite, True) +
                          If(c.NombreColonnes < 2, " (une seule flèche occupée : décalage seul)", ""))
            sb.AppendLine("    " + DecrireBord(bordH, c.CorrectionExterieur, False) +
                          " ; " + DecrireBord(bordH2, c.CorrectionInterieur, False) +
                          If(c.EtageMax < 1, " (piles d'une seule dame : décalage seul)", ""))
        Next

        If r.AlertesGeometrie.Count > 0 Then
            sb.AppendLine("Géométrie des cadres :")
            For Each e In r.AlertesGeometrie
                sb.AppendLine("    " + e)
            Next
        End If

        If r.GeometrieConfirmeeParDames.Count > 0 Then
            sb.AppendLine("Écarts de géométrie sans effet (les dames confirment les cadres concernés, rien à faire) :")
            For Each e In r.GeometrieConfirmeeParDames
                sb.AppendLine("    " + e)
            Next
        End If

        ' Removes the trailing line break left by the last AppendLine.
        Return sb.ToString.TrimEnd
    End Function

    ''' <summary>Synthèse courte pour la ligne "Cadres" : ne mentionne que
    ''' les zones à corriger.</summary>
    Public Shared Function Synthese(r As Resultat) As String
        Dim alertes = r.Cadres.Where(Function(c) c.Niveau >= 1).OrderByDescending(Function(c) c.EcartMaxFraction).ToList
        ' Unmeasured frames do not prevent this message; only orange or red frames or unconfirmed
        ' geometry alerts do.
        If alertes.Count = 0 AndAlso r.AlertesGeometrie.Count = 0 Then Return "Cadres de zones : précision correcte."
        Dim parties As New List(Of String)
        For Each c In alertes
            parties.Add(String.Format("{0} {1} ({2:P0} d'un slot)", NomsCadres(c.Cadre), NomNiveau(c.Niveau), c.EcartMaxFraction))
        Next
        ' Only slot-height alerts start with "Cadre ". They are appended in full, while the other
        ' geometry alerts are only counted.
        Dim autres = r.AlertesGeometrie.Where(Function(a) a.StartsWith("Cadre ")).ToList
        Dim nbAutres = r.AlertesGeometrie.Count - autres.Count
        If nbAutres > 0 Then parties.Add(String.Format("{0} alerte(s) de géométrie", nbAutres))
        Dim s = If(parties.Count > 0, "Cadres de zones : " & String.Join(", ", parties) & ".", "")
        For Each a In autres
            ' A space goes in only when text already precedes.
            s &= If(s = "", "", " ") & a
        Next
        Return s
    End Function

    ''' <summary>Cadres dont la hauteur de slot (hauteur du cadre divisée par
    ''' cinq) s'écarte de la médiane des trois autres cadres au-delà de
    ''' ToleranceHauteurSlot.</summary>
    ''' <returns>La liste des cadres à hauteur de slot anormale, avec leur
    ''' hauteur de slot et la médiane des autres cadres.</returns>
    Public Shared Function CadresHauteurSlotAnormale(calibration As WarpCalibration) As List(Of (cadre As Integer, hauteurCadre As Double, hauteurMediane As Double))
        Dim anormales As New List(Of (cadre As Integer, hauteurCadre As Double, hauteurMediane As Double))
        If calibration Is Nothing Then Return anormales
        Dim hauteurSlot As Double = 5
        If hauteurSlot <= 0 Then Return anormales
        Dim hauteurSlots(0 To 3) As Double
        For k As Integer = 0 To 3
            Dim c = calibration.CadreZone(k)
            hauteurSlots(k) = c.Height / hauteurSlot
        Next
        For k As Integer = 0 To 3
            ' A frame with no height is neither judged here, though it still enters the other
            ' frames' medians.
            If hauteurSlots(k) <= 0 Then Continue For

            ' Médiane des trois autres cadres.
            Dim mediane = (From i In Enumerable.Range(0, 4) Where i <> k Select hauteurSlots(i)).OrderBy(Function(h) h).ToList()(1)
            If mediane <= 0 Then Continue For
            ' The tolerance is relative to the median. Example: median 40 px flags values outside
            ' 37.2 to 42.8 px.
            If Math.Abs(hauteurSlots(k) - mediane) / mediane > ToleranceHauteurSlot Then anormales.Add((k, hauteurSlots(k), mediane))
        Next
        Return anormales
    End Function

    ''' <summary>Texte d'alerte « hauteur du cadre anormale » pour le contrôle
    ''' manuel de l'étalonnage.</summary>
    Private Shared Function TexteHauteurSlotAnormale(a As (cadre As Integer, hauteurCadre As Double, hauteurMediane As Double), n As Double) As String
        ' Multiplying by the slot count turns the slot-height gap into a frame-height gap.
        ' Example: 37 vs 40 px gives about 15 px.
        Dim delta As Double = Math.Abs(a.hauteurCadre - a.hauteurMediane) * n
        Return String.Format("Cadre {0}, {1} : slots de {2:F0} px, ", NomsCadres(a.cadre), PlacesCadresImage(a.cadre), a.hauteurCadre) +
               String.Format("contre {0:F0} px pour les autres cadres — cadre trop ", a.hauteurMediane) +
               If(a.hauteurCadre < a.hauteurMediane, "court", "haut") +
               String.Format(" d'environ {0:F0} px. ", delta) +
               "C'est CE cadre qu'il faut corriger dans l'étalonnage."
    End Function

    ''' <summary>Alertes « hauteur du cadre anormale », une ligne par cadre.</summary>
    Public Shared Function ControlerHauteursSlots(calibration As WarpCalibration) As List(Of String)
        Dim alertes As New List(Of String)
        Dim n As Double = 5
        For Each a In CadresHauteurSlotAnormale(calibration)
            alertes.Add(TexteHauteurSlotAnormale(a, n))
        Next
        Return alertes
    End Function

    ''' <summary>Vérifie la cohérence GÉOMÉTRIQUE entre les quatre cadres :
    ''' largeurs et hauteurs des cadres d'une même rangée, largeurs d'une même
    ''' moitié, chevauchements, alignement des bords extérieurs et hauteur des
    ''' slots. Ces incohérences sont des tracés faux, pas des erreurs de mesure.</summary>
    Public Shared Function ControlerGeometrie(calibration As WarpCalibration) As List(Of String)
        Return ControlerGeometrieDetaillee(calibration).Select(Function(a) a.message).ToList
    End Function

    Private Shared Function ControlerGeometrieDetaillee(calibration As WarpCalibration) As List(Of (message As String, cadres As Integer()))
        Dim alertes As New List(Of (message As String, cadres As Integer()))
        If calibration Is Nothing Then Return alertes
        Dim c(0 To 3) As RectangleF
        For k As Integer = 0 To 3 : c(k) = calibration.CadreZone(k) : Next
        ' A floor of 1 px keeps the alignment tolerance from reaching zero. Example: a 40 px slot
        ' allows 4 px.
        Dim hauteurSlot = Math.Max(1.0, calibration.SlotHeight)
        Dim paire As Integer() = Array.Empty(Of Integer)()

        ' Rangées : les deux cadres d'une même rangée doivent avoir même largeur
        ' et même hauteur.
        For Each rangee In {(a:=0, b:=2, libelle:="haut"), (a:=1, b:=3, libelle:="bas")}
            Dim largeurA As Double = c(rangee.a).Width, largeurB As Double = c(rangee.b).Width
            ' Relative to the wider frame. If both widths are zero, 0/0 gives NaN, the comparison
            ' is false, and no alert is raised.
            If Math.Abs(largeurA - largeurB) / Math.Max(largeurA, largeurB) > ToleranceLargeur Then
                alertes.Add(($"Rangée du {rangee.libelle} : largeurs différentes — cadre {NomsCadres(rangee.a)} {largeurA:F0} px, " +
                               $"cadre {NomsCadres(rangee.b)} {largeurB:F0} px.", {rangee.a, rangee.b}))
            End If
            Dim hauteurA As Double = c(rangee.a).Height, hauteurB As Double = c(rangee.b).Height
            If Math.Abs(hauteurA - hauteurB) / Math.Max(hauteurA, hauteurB) > ToleranceHauteur Then
                alertes.Add(($"Rangée du {rangee.libelle} : hauteurs différentes — cadre {NomsCadres(rangee.a)} {hauteurA:F0} px, " +
                               $"cadre {NomsCadres(rangee.b)} {hauteurB:F0} px.", {rangee.a, rangee.b}))
            End If
        Next
        ' Moitiés : même largeur, et le cadre du haut ne doit pas chevaucher
        ' celui du bas.
        For Each colonne In {(a:=0, b:=1, libelle:="gauche"), (a:=2, b:=3, libelle:="droite")}
            Dim largeurA As Double = c(colonne.a).Width, largeurB As Double = c(colonne.b).Width
            If Math.Abs(largeurA - largeurB) / Math.Max(largeurA, largeurB) > ToleranceLargeur Then
                alertes.Add(($"Moitié {colonne.libelle} : largeurs différentes — cadre {NomsCadres(colonne.a)} {largeurA:F0} px, " +
                               $"cadre {NomsCadres(colonne.b)} {largeurB:F0} px.", {colonne.a, colonne.b}))
            End If
            ' Y grows downward. Frames that exactly touch do not count as overlapping.
            If c(colonne.a).Bottom > c(colonne.b).Top Then
                alertes.Add(($"Moitié {colonne.libelle} : le cadre {NomsCadres(colonne.a)} chevauche le cadre {NomsCadres(colonne.b)}.", paire))
            End If
        Next
        ' Alignement des bords extérieurs des cadres parallèles.
        If Math.Abs(c(0).Top - c(2).Top) > ToleranceAlignement * hauteurSlot Then
            alertes.Add(($"Bords du haut non alignés : cadre {NomsCadres(0)} à Y {c(0).Top:F0}, " +
                           $"cadre {NomsCadres(2)} à Y {c(2).Top:F0}.", {0, 2}))
        End If
        If Math.Abs(c(1).Bottom - c(3).Bottom) > ToleranceAlignement * hauteurSlot Then
            alertes.Add(($"Bords du bas non alignés : cadre {NomsCadres(1)} à Y {c(1).Bottom:F0}, " +
                           $"cadre {NomsCadres(3)} à Y {c(3).Bottom:F0}.", {1, 3}))
        End If
        ' Un cadre de gauche ne doit pas déborder sur la moitié droite.
        If c(0).Right > c(2).Left OrElse c(1).Right > c(3).Left Then
            alertes.Add(("Un cadre de gauche déborde sur la moitié droite (barre).", paire))
        End If

        Dim n As Double = 5

        ' Each slot-height alert names its single frame, so it can be confirmed by that frame's
        ' checkers.
        For Each a In CadresHauteurSlotAnormale(calibration)
            alertes.Add((TexteHauteurSlotAnormale(a, n), {a.cadre}))
        Next
        Return alertes
    End Function

    ''' <summary>Applique les corrections d'un contrôle à la calibration : les
    ''' cadres désaxés reçoivent un déplacement de chaque bord.</summary>
    ''' <returns>Le nombre de cadres corrigés.</returns>
    Public Shared Function AppliquerCorrections(calibration As WarpCalibration, r As Resultat) As Integer
        Dim n As Integer = 0
        For Each c In r.Cadres
            ' Only orange and red frames are moved; green and unmeasured frames keep their edges.
            If c.Niveau >= 1 Then
                Dim rect = calibration.CadreZone(c.Cadre)
                Dim gauche As Double = rect.Left, droite As Double = rect.Right
                Dim haut As Double = rect.Top, bas As Double = rect.Bottom
                If Not Double.IsNaN(c.CorrectionGauche) Then gauche += c.CorrectionGauche
                If Not Double.IsNaN(c.CorrectionDroite) Then droite += c.CorrectionDroite
                ' The outer edge is the top for top frames and the bottom for bottom frames,
                ' matching how the Y fit was anchored.
                If EstCadreHaut(c.Cadre) Then
                    If Not Double.IsNaN(c.CorrectionExterieur) Then haut += c.CorrectionExterieur
                    If Not Double.IsNaN(c.CorrectionInterieur) Then bas += c.CorrectionInterieur
                Else
                    If Not Double.IsNaN(c.CorrectionExterieur) Then bas += c.CorrectionExterieur
                    If Not Double.IsNaN(c.CorrectionInterieur) Then haut += c.CorrectionInterieur
                End If
                ' Edges are rounded to 0.1 px and passed as left, top, right, bottom.
                calibration.DefinirCadreZone(c.Cadre, Math.Round(gauche, 1), Math.Round(haut, 1),
                                                     Math.Round(droite, 1), Math.Round(bas, 1))
                n += 1
            End If
        Next
        Return n
    End Function
End Class
