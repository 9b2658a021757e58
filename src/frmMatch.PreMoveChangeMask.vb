Imports CheckerDetector
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    Private _imageCouranteComparaison As Mat
    Private _imageAvantComparaison As Mat
    Private _raisonSansMasqueChangement As String

    ''' <summary>
    ''' Mention ajoutée aux logs de détection : l'image a-t-elle une variation significative
    ''' (au moins 10%) sur la position indiquée, par rapport à la photo d'avant le coup.
    ''' Sans variation, le score est ramené à sa valeur brute (divisé par 10%).
    ''' </summary>
    Private Shared Function MentionChangementPhotoAvantCoup(fractions As Mat, position As OpenCvSharp.Point, score As Double) As String
        If fractions Is Nothing OrElse fractions.Empty Then Return ""
        ' Reject positions outside the matrix before At reads, since At does not check bounds.
        If position.X < 0 OrElse position.Y < 0 OrElse position.X >= fractions.Cols OrElse position.Y >= fractions.Rows Then Return ""
        ' Fractions must be single-channel 32-bit float for this read.
        Dim fracPos As Double = fractions.At(Of Single)(position.Y, position.X)
        Dim changeAvant As Boolean = (fracPos >= 0.1)
        ' Without a change, the score is divided by 0.1, so a score of 5 is reported as a raw 50.
        Dim scoreBrut As Double = If(changeAvant, score, score / 0.1)
        Return $" — changé depuis la photo d'avant le coup : {If(changeAvant, DeplacementSeulOui, "NON")} ({fracPos:P0}), score brut {scoreBrut:F0}"
    End Function

    ''' <summary>
    ''' Verrou protégeant <see cref="_raisonSansMasqueChangement"/>,
    ''' <see cref="_imageCouranteComparaison"/>, <see cref="_imageAvantComparaison"/> et le
    ''' drapeau <see cref="_comparaisonPositionSure"/>.
    ''' </summary>
    Private _comparaisonPositionSure As Boolean
    Private ReadOnly _verrouMasqueChangement As Object

    ''' <summary>
    ''' Mémorise le masque de changement : la raison de son absence, ou, avec les images
    ''' de la comparaison, des copies de ces images. Le drapeau indique si la position
    ''' est sûre.
    ''' </summary>
    Private Sub MemoriserMasqueChangement(courante As Mat, avant As Mat, raison As String, Optional positionSure As Boolean = False)
        SyncLock _verrouMasqueChangement
            ' Everything is replaced together under the lock, so a reader never sees the new flag
            ' with old images.
            _comparaisonPositionSure = positionSure
            ' Previous copies are released before being replaced, since this class owns them.
            _imageCouranteComparaison?.Dispose()
            _imageAvantComparaison?.Dispose()
            _imageCouranteComparaison = Nothing
            _imageAvantComparaison = Nothing
            ' Images are stored only as a pair. If either is missing, both stay Nothing and only
            ' the reason is kept.
            If courante IsNot Nothing AndAlso avant IsNot Nothing Then
                ' Clones let callers dispose their own Mats freely.
                _imageCouranteComparaison = courante.Clone()
                _imageAvantComparaison = avant.Clone()
            End If
            _raisonSansMasqueChangement = raison
        End SyncLock
    End Sub

    Private Sub MemoriserMasqueChangement(rien As Mat, raison As String)
        ' No second image, so nothing is stored and the position is marked not sure.
        MemoriserMasqueChangement(rien, Nothing, raison, False)
    End Sub

    ''' <summary>
    ''' Mesure les 4 statistiques du slot : moyennes des canaux B, V et R sur l'image
    ''' couleur, et écart-type de luminosité sur l'image en niveaux de gris (BGR2GRAY).
    ''' Le rectangle <paramref name="r"/> doit déjà être clampé à l'image.
    ''' </summary>
    Private Shared Function MesurerRectangleSlot(img As Mat, r As Rect) As (MoyB As Double, MoyV As Double, MoyR As Double, EcartTypeGris As Double)
        ' The ROI shares pixels with img, and r must lie inside it.
        Using roi = New Mat(img, r)
            Using gris = New Mat()
                Dim moyCouleur As Scalar = Cv2.Mean(roi)
                Cv2.CvtColor(roi, gris, ColorConversionCodes.BGR2GRAY)
                Dim moyGris As Scalar, ecartGris As Scalar
                Cv2.MeanStdDev(gris, moyGris, ecartGris)
                Return (moyCouleur.Val0, moyCouleur.Val1, moyCouleur.Val2, ecartGris.Val0)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Nombre de jetons d'une couleur donnée dans des zones déjà analysées par le détecteur.
    ''' On ne compte que les vraies zones de jeu (1-24), et au plus 5 slots par zone.
    ''' </summary>
    Private Shared Function DamesVuesDeCouleur(zones As List(Of CheckerDetector.ZoneDetectionResult), couleur As Integer) As Integer
        Dim n As Integer = 0
        For Each zone In zones
            If zone.NumeroZone < 1 OrElse zone.NumeroZone > 24 Then Continue For
            ' Slots past the fifth are never counted.
            Dim nbSlots As Integer = Math.Min(zone.Slots.Count, 5)
            For s As Integer = 0 To nbSlots - 1
                If zone.Slots(s).Etat = couleur Then n += 1
            Next
        Next
        Return n
    End Function

    ''' <summary>
    ''' Rectangle de mesure d'un slot : le rectangle du slot réduit d'une marge de 20% de
    ''' sa hauteur sur chaque bord, puis clampé à l'image. Rectangle vide si trop petit.
    ''' </summary>
    Private Function RectangleMesureSlot(point As Integer, slot As Integer, image As Rect) As OpenCvSharp.Rect
        Dim s As Rect = ReferenceDecor.RectangleSlot(_warpCalibration, ZoneJeuCamera(point), slot)
        If s.Width <= 0 OrElse s.Height <= 0 Then Return New OpenCvSharp.Rect(0, 0, 0, 0)
        ' Height 50, width 40 gives m=10, so the rectangle shrinks to 20x30.
        Dim m As Integer = CInt(0.2 * s.Height)
        ' Math.Max keeps width and height at least 1 when 2*m exceeds the size.
        Dim r As Rect = New OpenCvSharp.Rect(s.X + m, s.Y + m, Math.Max(1, s.Width - 2 * m), Math.Max(1, s.Height - 2 * m))
        r = r.Intersect(image)
        ' An empty rectangle tells the caller to skip the slot.
        If r.Width <= 2 OrElse r.Height <= 2 Then Return New OpenCvSharp.Rect(0, 0, 0, 0)
        Return r
    End Function

    Private Shared Function MedianeValeurs(valeurs As IEnumerable(Of Double)) As Double
        Dim tri = valeurs.OrderBy(Function(v) v).ToList()
        ' An empty input returns 0, the same as a true median of 0.
        If tri.Count = 0 Then Return 0
        Dim m As Integer = tri.Count \ 2
        ' For an even count the two middle values are averaged, so {1,3,5,7} gives 4.
        Return If(tri.Count Mod 2 = 1, tri(m), (tri(m - 1) + tri(m)) / 2.0)
    End Function

End Class
