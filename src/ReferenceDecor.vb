Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports OpenCvSharp

''' <summary>
''' <para>Référence du décor : image BGRA dans le repère du warp. L'alpha marque les pixels connus de la référence, et les pixels d'alpha nul sont ignorés par la comparaison.</para>
''' <para>Sidecar texte <c>_decor.txt</c> (signature de l'étalonnage suivie des cadres) et image PNG <c>_decor.png</c> à côté du profil.</para>
''' </summary>
Public Class ReferenceDecor
    Implements IDisposable

    ''' <summary>Écart de couleur (norme BGR, après correction d'éclairage) au-delà duquel un pixel diffère de la référence.</summary>
    Public Const SeuilEcartPixel As Integer = 40

    ''' <summary>Rayon du disque mesuré dans un slot, en fraction du demi-plus-petit-côté.</summary>
    Public Const FractionRayonDisque As Double = 0.85

    ''' <summary>Part minimale du disque couverte par des pixels de référence pour que la mesure ait un sens.</summary>
    Public Const FractionDisqueValideMin As Double = 0.6

    ''' <summary>Pas d'échantillonnage de l'estimation de l'éclairage, en pixels.</summary>
    Public Const PasEchantillonEclairage As Integer = 4

    ''' <summary>Marge retirée de chaque côté de la barre, en pixels.</summary>
    Public Const MargeBarre As Integer = 4

    ''' <summary>Pas de la fenêtre glissante sur la barre, en fraction de sa hauteur.</summary>
    Public Const FractionPasFenetreBarre As Double = 0.25

    Public Const ZoneBarre As Integer = 25

    Public Const FractionToleranceCadres As Double = 0.5

    ''' <summary>Saturation (HSV) sous laquelle une tache claire est prise pour du métal de charnière.</summary>
    Public Const SaturationMaxCharniere As Integer = 70

    ''' <summary>Écart de valeur (HSV) au-dessus de la médiane de la barre pour qu'une tache soit prise pour une charnière.</summary>
    Public Const EcartValeurCharniere As Integer = 40

    ''' <summary>Aire minimale d'une tache de charnière, en pixels.</summary>
    Public Const AireMinCharniere As Integer = 300

    ''' <summary>Marge ajoutée au-dessus et au-dessous de chaque tache de charnière, en pixels.</summary>
    Public Const MargeCharniere As Integer = 10

    ''' <summary>Part maximale de la hauteur de la barre que les charnières peuvent couvrir.</summary>
    Public Const FractionMaxCharnieresBarre As Double = 0.5

    ''' <summary>Début de la partie « cadres » d'une signature enregistrée.</summary>
    Private Const MarqueCadres As String = "|cadre0:"

    ''' <summary>Image de la référence, BGRA dans le repère du warp.</summary>
    Private _image As Mat

    ''' <summary>Signature de l'étalonnage, voir <see cref="CalculerSignature"/>.</summary>
    Private _Signature As String

    ''' <summary>Position des quatre cadres au moment de la construction, voir <see cref="TexteCadres"/>.</summary>
    Private _cadres As String = ""

    ''' <summary>Compteur de modifications de la référence.</summary>
    Private _version As Integer = 0

    ''' <summary>Signature de l'étalonnage de la référence.</summary>
    Public ReadOnly Property Signature As String
        Get
            Return _Signature
        End Get
    End Property

    ''' <summary>Position des quatre cadres, texte de <see cref="TexteCadres"/>.</summary>
    Public ReadOnly Property Cadres As String
        Get
            Return _cadres
        End Get
    End Property

    ''' <summary>Version de la référence, incrémentée à chaque modification.</summary>
    Public ReadOnly Property Version As Integer
        Get
            Return _version
        End Get
    End Property

    ''' <summary>Largeur de l'image, pixels.</summary>
    Public ReadOnly Property Largeur As Integer
        Get
            Return _image.Width
        End Get
    End Property

    ''' <summary>Hauteur de l'image, pixels.</summary>
    Public ReadOnly Property Hauteur As Integer
        Get
            Return _image.Height
        End Get
    End Property

    ''' <summary>Référence vide : passer par <see cref="Charger"/>.</summary>
    Private Sub New(ByVal largeurWarp As Integer, ByVal hauteurWarp As Integer, ByVal signatureGeometrie As String, ByVal cadresGeometrie As String)
        ' Every pixel starts at zero alpha, so the new reference has no known pixel.
        _image = New Mat(hauteurWarp, largeurWarp, MatType.CV_8UC4, Scalar.All(0))
        _Signature = signatureGeometrie
        _cadres = cadresGeometrie
    End Sub

    ''' <summary>Libère l'image.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _image?.Dispose()
        _image = Nothing
    End Sub

    ''' <summary>Chemin à côté du profil, nom du profil sans extension suivi de <paramref name="suffixe"/>.</summary>
    Private Shared Function CheminAvecSuffixe(ByVal cheminProfil As String, ByVal suffixe As String) As String
        Dim resultat As String
        Dim dossier As String = Path.GetDirectoryName(cheminProfil)
        Dim nom As String = Path.GetFileNameWithoutExtension(cheminProfil) & suffixe
        ' A profile path with no folder gives a bare file name, relative to the current
        ' directory.
        If String.IsNullOrEmpty(dossier) Then
            resultat = nom
        Else
            resultat = Path.Combine(dossier, nom)
        End If
        Return resultat
    End Function

    ''' <summary>Chemin de l'image PNG.</summary>
    Public Shared Function CheminImage(ByVal cheminProfil As String) As String
        Return CheminAvecSuffixe(cheminProfil, "_decor.png")
    End Function

    ''' <summary>Chemin de la signature.</summary>
    Public Shared Function CheminSignature(ByVal cheminProfil As String) As String
        Return CheminAvecSuffixe(cheminProfil, "_decor.txt")
    End Function

    ''' <summary>Chemin des statistiques.</summary>
    Public Shared Function CheminStatistiques(ByVal cheminProfil As String) As String
        Return CheminAvecSuffixe(cheminProfil, "_decor_stats.txt")
    End Function

    ''' <summary>Chemin de la qualification.</summary>
    Public Shared Function CheminQualification(ByVal cheminProfil As String) As String
        Return CheminAvecSuffixe(cheminProfil, "_decor_qualification.txt")
    End Function

    ''' <summary>Signature de l'étalonnage (warp et zones du logo), sans les cadres.</summary>
    Public Shared Function CalculerSignature(ByVal wc As WarpCalibration) As String
        ' Changing this prefix makes every saved reference fail the base comparison, so all of
        ' them are rebuilt.
        Return "decor-v3|" & wc.SignatureReferenceLogo()
    End Function

    ''' <summary>Position des quatre cadres de <paramref name="wc"/>, <c>|cadreN:gauche;haut;droite;bas</c>.</summary>
    Public Shared Function TexteCadres(ByVal wc As WarpCalibration) As String
        Dim culture As CultureInfo = CultureInfo.InvariantCulture
        Dim sb As New System.Text.StringBuilder()
        For i As Integer = 0 To 3
            Dim z As RectangleF = wc.CadreZone(i)
            ' F0 rounds edges to whole pixels, so a reread gap can differ from the true one by
            ' up to 0.5 px.
            sb.Append($"|cadre{i}:{z.Left.ToString("F0", culture)};{z.Top.ToString("F0", culture)};" & $"{z.Right.ToString("F0", culture)};{z.Bottom.ToString("F0", culture)}")
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Sépare une signature lue en sa base et sa partie « cadres ».</summary>
    Public Shared Sub SeparerSignature(ByVal signatureLue As String, ByRef base As String, ByRef cadres As String)
        ' Nothing counts as empty. Without the marker the frames part is empty, and
        ' EcartCadres then returns -1, which is refused.
        Dim s As String = If(signatureLue, "").Trim()
        Dim p As Integer = s.IndexOf(MarqueCadres, StringComparison.Ordinal)
        If p < 0 Then
            base = s
            cadres = ""
        Else
            base = s.Substring(0, p)
            cadres = s.Substring(p)
        End If
    End Sub

    ''' <summary>
    ''' Lower bound, in warp pixels, of the frame tolerance used by ToleranceCadresPx.
    ''' </summary>
    Public Const ToleranceCadresMinPx As Double = 10.0

    ''' <summary>Déplacement toléré des cadres, en pixels du warp : la moitié de la hauteur d'un slot, au moins <see cref="ToleranceCadresMinPx"/>.</summary>
    Public Shared Function ToleranceCadresPx(ByVal wc As WarpCalibration) As Double
        ' For example, a slot height of 30 gives 15 px, and a height of 12 gives the 10 px
        ' floor.
        Return Math.Max(ToleranceCadresMinPx, 0.5 * wc.SlotHeight)
    End Function

    ''' <summary>
    ''' <para>Écart maximal entre les bords des cadres lus dans <paramref name="cadres"/> et ceux de <paramref name="wc"/>.</para>
    ''' <para>-1 si le texte est vide ou si un cadre manque ou est illisible.</para>
    ''' </summary>
    Public Shared Function EcartCadres(ByVal cadres As String, ByVal wc As WarpCalibration) As Double
        If String.IsNullOrEmpty(cadres) Then Return -1
        Dim culture As CultureInfo = CultureInfo.InvariantCulture
        Dim lus As New Dictionary(Of Integer, Double())
        ' A signature's frames text starts with "|", so the first piece is empty and gets
        ' skipped.
        For Each morceau As String In cadres.Split("|"c)
            If Not morceau.StartsWith("cadre", StringComparison.Ordinal) Then Continue For
            Dim p As Integer = morceau.IndexOf(":"c)
            Dim i As Integer
            ' "cadre" has 5 characters, so the index lies between position 5 and the colon. p
            ' <= 5 means there are no digits.
            If p <= 5 OrElse Not Integer.TryParse(morceau.Substring(5, p - 5), Globalization.NumberStyles.Integer, culture, i) Then Continue For
            Dim v() As String = morceau.Substring(p + 1).Split(";"c)
            If v.Length <> 4 Then Continue For
            Dim c(3) As Double
            Dim ok As Boolean = True
            For k As Integer = 0 To 3
                If Not Double.TryParse(v(k), Globalization.NumberStyles.Float, culture, c(k)) Then ok = False
            Next
            ' A malformed piece is ignored. A repeated index keeps the last readable value.
            If ok Then lus(i) = c
        Next
        Dim ecart As Double = 0
        For i As Integer = 0 To 3
            Dim c() As Double = Nothing
            ' Every frame from 0 to 3 must have been read. Otherwise -1 marks the text as
            ' unreadable.
            If Not lus.TryGetValue(i, c) Then Return -1
            Dim z As RectangleF = wc.CadreZone(i)
            ecart = Math.Max(ecart, Math.Abs(z.Left - c(0)))
            ecart = Math.Max(ecart, Math.Abs(z.Top - c(1)))
            ecart = Math.Max(ecart, Math.Abs(z.Right - c(2)))
            ecart = Math.Max(ecart, Math.Abs(z.Bottom - c(3)))
        Next
        Return ecart
    End Function

    ''' <summary>Vrai si les cadres lus sont lisibles et ne s'écartent pas de plus de <see cref="ToleranceCadresPx"/>.</summary>
    Public Shared Function CadresCompatibles(ByVal cadres As String, ByVal wc As WarpCalibration, ByRef ecart As Double) As Boolean
        ecart = EcartCadres(cadres, wc)
        ' -1 means unreadable and is always refused.
        Return ecart >= 0 AndAlso ecart <= ToleranceCadresPx(wc)
    End Function

    ''' <summary>Vrai si la signature lue a la même base que l'étalonnage courant et des cadres compatibles ; <paramref name="raison"/> explique le refus ou le déplacement toléré.</summary>
    Public Shared Function SignatureCompatible(ByVal signatureLue As String, ByVal wc As WarpCalibration, ByRef ecart As Double, ByRef raison As String) As Boolean
        Dim baseLue As String = ""
        Dim maintenant As String = ""
        SeparerSignature(signatureLue, baseLue, maintenant)
        ecart = -1
        If baseLue <> CalculerSignature(wc) Then
            raison = "autre étalonnage (warp ou zones du logo)"
            Return False
        End If
        If Not CadresCompatibles(maintenant, wc, ecart) Then
            ' A negative gap means the frames could not be read, not that they moved.
            raison = If(ecart < 0, "cadres illisibles dans la signature", $"cadres déplacés de {ecart:F0} px (plus de {ToleranceCadresPx(wc):F0} px : nouvel étalonnage)")
            Return False
        End If
        ' The reason is set even on success, so Charger can report a tolerated move.
        raison = If(ecart > 0, $"cadres déplacés de {ecart:F0} px au plus (tolérance {ToleranceCadresPx(wc):F0} px)", "")
        Return True
    End Function

    ''' <summary>Adopte la position des cadres de <paramref name="wc"/>.</summary>
    Public Sub AdopterCadres(ByVal wc As WarpCalibration)
        _cadres = TexteCadres(wc)
    End Sub

    ''' <summary>Charge la référence enregistrée si sa signature est compatible avec l'étalonnage courant ; sinon rend une référence vide. <paramref name="message"/> décrit le résultat.</summary>
    Public Shared Function Charger(ByVal cheminProfil As String, ByVal wc As WarpCalibration, ByRef message As String) As ReferenceDecor
        Dim signatureAttendue As String = CalculerSignature(wc)
        Dim cadresAttendus As String = TexteCadres(wc)
        ' Built first so every return path gives a reference of the current warp size, with
        ' the current signature and frames and no known pixel.
        Dim nouveau As New ReferenceDecor(wc.WarpWidth, wc.WarpHeight, signatureAttendue, cadresAttendus)
        Dim chemin As String = CheminImage(cheminProfil)
        Dim chemSig As String = CheminSignature(cheminProfil)
        Try
            If Not System.IO.File.Exists(chemin) OrElse Not System.IO.File.Exists(chemSig) Then
                message = "aucune référence du décor enregistrée : construction à partir de zéro."
                Return nouveau
            End If
            ' Trim matches the Trim in SeparerSignature, so trailing line breaks do not break
            ' the comparison.
            Dim sigLue As String = System.IO.File.ReadAllText(chemSig).Trim()
            Dim ecart As Double
            Dim was As String = ""
            If Not SignatureCompatible(sigLue, wc, ecart, was) Then
                message = $"référence du décor prise avec un autre étalonnage ({was}) : effacée."
                Return nouveau
            End If
            Dim img As Mat = Cv2.ImRead(chemin, ImreadModes.Unchanged)
            ' A stored image is accepted only as four channels at exactly the warp size.
            ' Anything else yields the blank reference.
            If img Is Nothing OrElse img.Empty() OrElse img.Channels() <> 4 OrElse img.Width <> wc.WarpWidth OrElse img.Height <> wc.WarpHeight Then
                img?.Dispose()
                message = "référence du décor illisible ou d'une autre taille : effacée."
                Return nouveau
            End If
            ' The blank image is released before the loaded one replaces it.
            nouveau._image.Dispose()
            nouveau._image = img
            ' A loaded reference has Version 1, a fresh one 0.
            nouveau._version += 1
            ' A non-empty reason here means the frames moved but stayed within tolerance. The
            ' loaded image is kept, while _cadres holds the current positions, so the next
            ' save records those positions.
            message = $"référence du décor chargée ({nouveau.PixelsValides()} pixels de référence)" & If(was = "", ".", $" ; {was} : référence gardée.")
        Catch ex As Exception
            message = "référence du décor non relue : " & ex.Message
        End Try
        Return nouveau
    End Function

    ''' <summary>Écrit l'image et la signature du décor.</summary>
    Public Sub Enregistrer(ByVal cheminProfil As String)
        Dim chemin As String = CheminImage(cheminProfil)
        Dim dossier As String = IO.Path.GetDirectoryName(chemin)
        If Not String.IsNullOrEmpty(dossier) Then
            IO.Directory.CreateDirectory(dossier)
        End If
        ' PNG keeps the alpha channel and is lossless. Level 1 trades file size for speed.
        Cv2.ImWrite(chemin, _image, New ImageEncodingParam(ImwriteFlags.PngCompression, 1))
        ' The base is written directly followed by the frames text, which starts with
        ' MarqueCadres, so SeparerSignature can split it again.
        IO.File.WriteAllText(CheminSignature(cheminProfil), Signature & _cadres)
    End Sub

    ''' <summary>Nombre de pixels de la référence dont l'alpha n'est pas nul.</summary>
    Public Function PixelsValides() As Integer
        ' Split allocates four matrices, and all of them are released in Finally.
        Dim canaux() As Mat = Cv2.Split(_image)
        Try
            ' Channel 3 is alpha.
            Return Cv2.CountNonZero(canaux(3))
        Finally
            For Each c As Mat In canaux
                c.Dispose()
            Next
        End Try
    End Function

    ''' <summary>Rectangle englobant (repère du warp) de la zone de détection <paramref name="numeroZone"/>.</summary>
    Public Shared Function RectangleZone(ByVal wc As WarpCalibration, ByVal numeroZone As Integer) As Rect
        Dim quad As WarpRectangle = CheckerDetector.GetDetectionZone(wc, numeroZone)
        Dim x0 As Integer = CInt(Math.Min(Math.Min(quad.P1.X, quad.P2.X), Math.Min(quad.P3.X, quad.P4.X)))
        Dim x1 As Integer = CInt(Math.Max(Math.Max(quad.P1.X, quad.P2.X), Math.Max(quad.P3.X, quad.P4.X)))
        Dim y0 As Integer = CInt(Math.Min(Math.Min(quad.P1.Y, quad.P2.Y), Math.Min(quad.P3.Y, quad.P4.Y)))
        Dim y1 As Integer = CInt(Math.Max(Math.Max(quad.P1.Y, quad.P2.Y), Math.Max(quad.P3.Y, quad.P4.Y)))
        ' CInt rounds each corner to the nearest integer, halves to even.
        Return New Rect(x0, y0, x1 - x0, y1 - y0)
    End Function

    ''' <summary>Rectangle du slot <paramref name="numeroSlot"/> de la zone <paramref name="numeroZone"/> ; rectangle vide si la zone sort du warp ou si le slot n'est pas exploitable.</summary>
    Public Shared Function RectangleSlot(ByVal wc As WarpCalibration, ByVal numeroZone As Integer, ByVal numeroSlot As Integer) As Rect
        Dim zone As Rect = RectangleZone(wc, numeroZone)
        ' Nothing gives an all-zero Rect, which callers detect by Width <= 0.
        If zone.Width <= 0 OrElse zone.Height <= 0 Then Return Nothing
        ' The zone must lie inside the warp, because submatrices are taken from it later.
        If zone.X < 0 OrElse zone.Y < 0 OrElse zone.Right > wc.WarpWidth OrElse zone.Bottom > wc.WarpHeight Then Return Nothing
        Dim bornes As (Integer, Integer) = CheckerDetector.BornesSlot(wc, numeroZone, numeroSlot, zone.Height)
        If Not CheckerDetector.SlotExploitable(wc, numeroZone, bornes, zone.Height) Then Return Nothing
        ' The bounds are row offsets within the zone's height.
        Return New Rect(zone.X, zone.Y + bornes.Item1, zone.Width, bornes.Item2 - bornes.Item1)
    End Function

    ''' <summary>Rectangle de la barre entre les cadres, moitié 0 en haut, moitié 1 en bas ; rectangle vide s'il est trop petit.</summary>
    Public Shared Function RectangleBarre(ByVal wc As WarpCalibration, ByVal moitie As Integer) As Rect
        Dim xMax As Double = Math.Max(wc.CadreZone(0).Right, wc.CadreZone(1).Right)
        Dim xMin As Double = Math.Min(wc.CadreZone(2).Left, wc.CadreZone(3).Left)
        Dim yHaut As Double = Math.Min(wc.CadreZone(0).Top, wc.CadreZone(2).Top)
        Dim yBas As Double = Math.Max(wc.CadreZone(1).Bottom, wc.CadreZone(3).Bottom)
        Dim mi As Double = (yHaut + yBas) / 2.0
        ' The bar lies between the right edge of frames 0 and 1 and the left edge of frames 2
        ' and 3, shrunk by MargeBarre on each side.
        Dim x0 As Integer = CInt(Math.Ceiling(xMax)) + MargeBarre
        Dim x1 As Integer = CInt(Math.Floor(xMin)) - MargeBarre
        ' Ceiling and floor keep both halves inside the frame span. For example, tops at 100
        ' and bottoms at 501 put the midline at 300.5, giving a top half of rows 100 to 300
        ' and a bottom half of rows 301 to 501.
        Dim y0 As Integer = CInt(Math.Ceiling(If(moitie = 0, yHaut, mi)))
        Dim y1 As Integer = CInt(Math.Floor(If(moitie = 0, mi, yBas)))
        x0 = Math.Max(0, x0)
        y0 = Math.Max(0, y0)
        x1 = Math.Min(wc.WarpWidth, x1)
        y1 = Math.Min(wc.WarpHeight, y1)
        ' Anything narrower than 20 px or shorter than 40 px gives the empty rectangle.
        If x1 - x0 < 20 OrElse y1 - y0 < 40 Then Return Nothing
        Return New Rect(x0, y0, x1 - x0, y1 - y0)
    End Function

    ''' <summary>Écart entre l'image redressée <paramref name="warp"/> (BGR) et la référence, après correction de l'éclairage : masques des pixels valides et des pixels qui diffèrent. <c>Nothing</c> si l'image ne correspond pas à la référence.</summary>
    Public Function CalculerEcart(ByVal warp As Mat) As EcartPhotoDecor
        If warp Is Nothing OrElse warp.Empty() OrElse warp.Channels() <> 3 Then Return Nothing
        If warp.Width <> _image.Width OrElse warp.Height <> _image.Height Then Return Nothing
        Dim r As New EcartPhotoDecor()
        Dim canaux() As Mat = Cv2.Split(_image)
        Try
            r.Valide = New Mat()
            ' Any non-zero alpha becomes 255 in the validity mask.
            Cv2.Threshold(canaux(3), r.Valide, 0, 255, ThresholdTypes.Binary)
            ' With no reference pixel, Differe is all zero and no gain is computed.
            If Cv2.CountNonZero(r.Valide) = 0 Then
                r.Differe = New Mat(warp.Rows, warp.Cols, MatType.CV_8UC1, Scalar.All(0))
                r.Detail = "aucun pixel de référence"
                Return r
            End If
            Using fond As New Mat(), photoFloute As New Mat(), fondFloute As New Mat()
                Using photoFFP As New Mat(), fondFFP As New Mat(), difference As New Mat()
                    Using somme As New Mat(), sommeSeuil As New Mat(), differe8UC1 As New Mat()
                        ' The alpha channel is dropped, so the comparison runs on BGR only.
                        Cv2.Merge(New Mat() {canaux(0), canaux(1), canaux(2)}, fond)
                        ' Photo and backdrop get the same 5 × 5 blur, so the gap compares
                        ' images smoothed the same way.
                        Cv2.GaussianBlur(warp, photoFloute, New Size(5, 5), 0, 0, BorderTypes.Reflect101)
                        Cv2.GaussianBlur(fond, fondFloute, New Size(5, 5), 0, 0, BorderTypes.Reflect101)
                        ' The gain is estimated on the blurred images and only over reference
                        ' pixels.
                        Dim gain() As Double = GainEclairageImages(photoFloute, fondFloute, r.Valide)
                        r.Detail = $"éclairage corrigé x{gain(0):F2}/{gain(1):F2}/{gain(2):F2} (B/G/R, médiane des rapports)"
                        photoFloute.ConvertTo(photoFFP, MatType.CV_32FC3)
                        fondFloute.ConvertTo(fondFFP, MatType.CV_32FC3)
                        Using gainMat As New Mat(fondFFP.Size(), MatType.CV_32FC3, New Scalar(gain(0), gain(1), gain(2)))
                            ' The gain is photo / backdrop per channel, so the backdrop is
                            ' scaled to the photo's lighting and the photo is left as it is.
                            Cv2.Multiply(fondFFP, gainMat, fondFFP)
                        End Using
                        Cv2.Absdiff(photoFFP, fondFFP, difference)
                        Dim canauxDiff() As Mat = Cv2.Split(difference)
                        Try
                            For Each canal As Mat In canauxDiff
                                Cv2.Multiply(canal, canal, canal)
                            Next
                            Cv2.Add(canauxDiff(0), canauxDiff(1), somme)
                            Cv2.Add(somme, canauxDiff(2), somme)
                            ' This is the Euclidean norm of the BGR gap. For example, (24, 24,
                            ' 24) gives about 41.6 and exceeds 40, while (20, 20, 20) gives
                            ' about 34.6 and does not.
                            Cv2.Sqrt(somme, somme)
                        Finally
                            For Each canal As Mat In canauxDiff
                                canal.Dispose()
                            Next
                        End Try
                        ' A binary threshold keeps only values strictly greater than
                        ' SeuilEcartPixel.
                        Cv2.Threshold(somme, sommeSeuil, SeuilEcartPixel, 255, ThresholdTypes.Binary)
                        sommeSeuil.ConvertTo(differe8UC1, MatType.CV_8UC1)
                        r.Differe = New Mat()
                        ' Pixels with no reference are never counted as different.
                        Cv2.BitwiseAnd(differe8UC1, r.Valide, r.Differe)
                    End Using
                End Using
            End Using
            Return r
        Catch ex As Exception
            ' A partly built result is released before the exception goes on to the caller.
            r.Dispose()
            Throw
        Finally
            For Each c As Mat In canaux
                c.Dispose()
            Next
        End Try
    End Function

    ''' <summary>Copie des octets de <paramref name="m"/>, rendue continue par un clone.</summary>
    Private Shared Function CopierOctets(ByVal m As Mat) As Byte()
        Using c As Mat = m.Clone()
            ' The clone is continuous, so Total × ElemSize bytes can be copied from Data in
            ' one block.
            Dim n As Integer = CInt(c.Total()) * c.ElemSize()
            Dim b() As Byte = New Byte(n - 1) {}
            Marshal.Copy(c.Data, b, 0, n)
            Return b
        End Using
    End Function

    ''' <summary>Part des pixels valides du disque centré dans <paramref name="rectSlot"/> (rayon <see cref="FractionRayonDisque"/> du demi-plus-petit-côté) qui diffèrent de la référence. <c>NaN</c> si trop peu de pixels valides.</summary>
    Public Shared Function FractionDisque(ByVal ecart As EcartPhotoDecor, ByVal rectSlot As Rect) As Double
        If ecart Is Nothing OrElse rectSlot.Width <= 0 OrElse rectSlot.Height <= 0 Then Return Double.NaN
        ' For example, a 40 × 60 slot gives 0.5 × 40 × 0.85 = 17 px. Radii under 3 px give
        ' NaN.
        Dim rayon As Integer = CInt(0.5 * Math.Min(rectSlot.Width, rectSlot.Height) * FractionRayonDisque)
        If rayon < 3 Then Return Double.NaN
        Using forme As New Mat(rectSlot.Height, rectSlot.Width, MatType.CV_8UC1, Scalar.All(0))
            Cv2.Circle(forme, New Point(rectSlot.Width \ 2, rectSlot.Height \ 2), rayon, Scalar.All(255), -1)
            Return FractionForme(ecart, rectSlot, forme)
        End Using
    End Function

    ''' <summary>Comme <see cref="FractionDisque"/>, pour un cercle de centre et de rayon donnés, rogné à l'image.</summary>
    Public Shared Function FractionCercle(ByVal ecart As EcartPhotoDecor, ByVal centreX As Double, ByVal centreY As Double, ByVal rayon As Double) As Double
        If ecart Is Nothing OrElse rayon <= 0 Then Return Double.NaN
        Dim r As Integer = CInt(rayon * FractionRayonDisque)
        If r < 3 Then Return Double.NaN
        Dim cx As Integer = CInt(centreX)
        Dim cy As Integer = CInt(centreY)
        Dim image As New Rect(0, 0, ecart.Valide.Width, ecart.Valide.Height)
        ' The square around the circle is clipped to the image, and the circle is drawn
        ' relative to the clipped square. Parts outside the image simply drop out of the
        ' count.
        Dim cadre As Rect = New Rect(cx - r, cy - r, 2 * r + 1, 2 * r + 1).Intersect(image)
        If cadre.Width <= 0 OrElse cadre.Height <= 0 Then Return Double.NaN
        Using forme As New Mat(cadre.Height, cadre.Width, MatType.CV_8UC1, Scalar.All(0))
            Cv2.Circle(forme, New Point(cx - cadre.X, cy - cadre.Y), r, Scalar.All(255), -1)
            Return FractionForme(ecart, cadre, forme)
        End Using
    End Function

    ''' <summary>Part maximale de pixels différents sur une fenêtre glissante de hauteur <paramref name="hauteurFenetre"/> le long de la barre. <c>NaN</c> si aucune fenêtre n'est mesurable.</summary>
    Public Shared Function FractionBarre(ByVal ecart As EcartPhotoDecor, ByVal rectBarre As Rect, ByVal hauteurFenetre As Integer) As Double
        If ecart Is Nothing OrElse rectBarre.Width <= 0 OrElse rectBarre.Height <= 0 Then Return Double.NaN
        ' The window is at least 10 rows high and at most the bar's height. A bar under 10
        ' rows high therefore has no window, and the result is NaN.
        Dim fenetre As Integer = Math.Max(10, Math.Min(hauteurFenetre, rectBarre.Height))
        ' For example, a 60-row window moves 15 rows at a time. The step never drops below 4.
        Dim pas As Integer = Math.Max(4, CInt(fenetre * FractionPasFenetreBarre))
        Dim meilleure As Double = Double.NaN
        Using forme As New Mat(fenetre, rectBarre.Width, MatType.CV_8UC1, Scalar.All(255))
            Dim y As Integer = rectBarre.Y
            ' A window must end within the bar, so the last rows can go unmeasured when the
            ' remaining height is not a multiple of the step.
            While y + fenetre <= rectBarre.Bottom
                Dim f As Double = FractionForme(ecart, New Rect(rectBarre.X, y, rectBarre.Width, fenetre), forme)
                If Not Double.IsNaN(f) Then
                    If Double.IsNaN(meilleure) OrElse f > meilleure Then
                        meilleure = f
                    End If
                End If
                y += pas
            End While
        End Using
        Return meilleure
    End Function

    ''' <summary>Part des pixels valides de <paramref name="forme"/> posée sur <paramref name="r"/> qui diffèrent de la référence.</summary>
    Private Shared Function FractionForme(ByVal ecart As EcartPhotoDecor, ByVal r As Rect, ByVal forme As Mat) As Double
        Dim image As New Rect(0, 0, ecart.Valide.Width, ecart.Valide.Height)
        ' A shape that does not fit inside the image gives NaN, because the submatrices below
        ' need an in-bounds rectangle.
        If r.X < 0 OrElse r.Y < 0 OrElse r.Right > image.Width OrElse r.Bottom > image.Height Then Return Double.NaN
        Using valide As New Mat(ecart.Valide, r), differe As New Mat(ecart.Differe, r)
            Using valideForme As New Mat(), differeForme As New Mat()
                Cv2.BitwiseAnd(valide, forme, valideForme)
                Cv2.BitwiseAnd(differe, forme, differeForme)
                Dim nForme As Integer = Cv2.CountNonZero(forme)
                Dim nValide As Integer = Cv2.CountNonZero(valideForme)
                ' The same 60 % rule applies to any shape. Below it, the fraction is NaN
                ' rather than a figure drawn from too few pixels.
                If nForme = 0 OrElse nValide < FractionDisqueValideMin * nForme Then Return Double.NaN
                ' The denominator is the valid pixels, not the whole shape.
                Return Cv2.CountNonZero(differeForme) / nValide
            End Using
        End Using
    End Function

    ''' <summary>Copie le rectangle <paramref name="r"/> de <paramref name="warp"/> dans la référence (alpha plein), limité à <paramref name="autorise"/> s'il a la taille de l'image.</summary>
    Public Sub MettreAJour(ByVal warp As Mat, ByVal r As Rect, Optional ByVal autorise As Mat = Nothing)
        ' Invalid input is ignored without error, and Version does not change.
        If warp IsNot Nothing AndAlso Not warp.Empty() AndAlso r.Width > 0 AndAlso r.Height > 0 AndAlso r.X >= 0 AndAlso r.Y >= 0 AndAlso r.Right <= _image.Width AndAlso r.Bottom <= _image.Height Then
            Using source As New Mat(warp, r), bgra As New Mat(), cible As New Mat(_image, r)
                ' BGR2BGRA sets alpha to 255, so every copied pixel becomes known.
                Cv2.CvtColor(source, bgra, ColorConversionCodes.BGR2BGRA)
                ' A mask of the wrong size is ignored, and the whole rectangle is copied.
                If autorise Is Nothing OrElse autorise.Width <> _image.Width OrElse autorise.Height <> _image.Height Then
                    bgra.CopyTo(cible)
                Else
                    Using masque As New Mat(autorise, r)
                        ' Pixels outside the mask keep their previous colour and alpha.
                        bgra.CopyTo(cible, masque)
                    End Using
                End If
            End Using
            _version += 1
        End If
    End Sub

    ''' <summary>Efface de la référence (alpha nul) les bandes de la barre où apparaissent des taches claires et peu saturées (charnières). Rend le nombre de pixels effacés, 0 si rien, -1 si les bandes couvrent trop de la barre ; <paramref name="bandes"/> décrit la détection.</summary>
    Public Function MasquerCharnieresBarre(ByVal warp As Mat, ByVal rectBarre As Rect, ByRef bandes As String) As Integer
        bandes = ""
        If warp Is Nothing OrElse warp.Empty() OrElse warp.Channels() <> 3 Then Return 0
        If rectBarre.Width <= 0 OrElse rectBarre.Height <= 0 Then Return 0
        If rectBarre.X < 0 OrElse rectBarre.Y < 0 OrElse rectBarre.Right > _image.Width OrElse rectBarre.Bottom > _image.Height Then Return 0
        Dim taches As New List(Of (Integer, Integer))
        Using roi As New Mat(warp, rectBarre), hsv As New Mat(), masque As New Mat()
            Using etiquettes As New Mat(), stats As New Mat(), centres As New Mat()
                Cv2.CvtColor(roi, hsv, ColorConversionCodes.BGR2HSV)
                Dim histo(255) As Integer
                Using valeur As New Mat()
                    Cv2.ExtractChannel(hsv, valeur, 2)
                    ' The clone makes the bar's region continuous before its bytes are copied.
                    Dim octets() As Byte = New Byte(CInt(valeur.Total()) - 1) {}
                    Using copie As Mat = valeur.Clone()
                        Marshal.Copy(copie.Data, octets, 0, octets.Length)
                    End Using
                    For Each o As Byte In octets
                        histo(o) += 1
                    Next
                End Using
                Dim cumul As Integer = 0
                Dim mediane As Integer = 0
                ' Half the pixel count of the bar. The median is the first V level at which
                ' the cumulative count reaches it.
                Dim moitie As Integer = (rectBarre.Width * rectBarre.Height) \ 2
                For z As Integer = 0 To 255
                    cumul += histo(z)
                    If cumul >= moitie Then
                        mediane = z
                        Exit For
                    End If
                Next
                ' The cap of 254 keeps seuil + 1 within 255, so the V range is never empty.
                Dim seuil As Integer = Math.Min(254, mediane + EcartValeurCharniere)
                bandes = $"médiane V {mediane}, seuil {seuil} ; "
                ' InRange bounds are inclusive, so seuil + 1 and SaturationMaxCharniere - 1
                ' give V strictly above the threshold and S strictly below 70. Hue 0 to 180
                ' covers the full 8-bit OpenCV hue range.
                Cv2.InRange(hsv, New Scalar(0, 0, seuil + 1), New Scalar(180, SaturationMaxCharniere - 1, 255), masque)
                ' Label 0 is the background. In the stats columns, 1 is the top, 3 is the
                ' height and 4 is the area.
                For i As Integer = 1 To Cv2.ConnectedComponentsWithStats(masque, etiquettes, stats, centres, PixelConnectivity.Connectivity8) - 1
                    If stats.At(Of Integer)(i, 4) >= AireMinCharniere Then
                        Dim y0 As Integer = stats.At(Of Integer)(i, 1) - MargeCharniere
                        ' This works out to top + height + margin, so the band runs from
                        ' margin rows above the blob to margin rows below it. For example, top
                        ' 50 and height 20 give rows 40 to 80.
                        Dim y1 As Integer = y0 + MargeCharniere + stats.At(Of Integer)(i, 3) + MargeCharniere
                        taches.Add((Math.Max(0, y0), Math.Min(rectBarre.Height, y1)))
                    End If
                Next
            End Using
        End Using
        If taches.Count = 0 Then
            bandes = bandes & "aucune tache de métal"
            Return 0
        End If
        ' Sorting by start lets a single pass merge overlapping or touching bands.
        taches = taches.OrderBy(Function(b) b.Item1).ToList()
        Dim fusion As New List(Of (Integer, Integer))
        For Each t As (Integer, Integer) In taches
            If fusion.Count > 0 AndAlso t.Item1 <= fusion(fusion.Count - 1).Item2 Then
                Dim derniere As (Integer, Integer) = fusion(fusion.Count - 1)
                fusion(fusion.Count - 1) = (derniere.Item1, Math.Max(derniere.Item2, t.Item2))
            Else
                fusion.Add(t)
            End If
        Next
        ' Coverage is measured on the merged bands, so overlaps are not counted twice.
        Dim couvert As Integer = fusion.Sum(Function(b) b.Item2 - b.Item1)
        bandes = bandes & "y " & String.Join(" ; ", fusion.Select(Function(b) $"{rectBarre.Y + b.Item1}-{rectBarre.Y + b.Item2}"))
        ' When the bands cover too much, the method returns before any erasure, so the
        ' reference and Version stay unchanged.
        If couvert > FractionMaxCharnieresBarre * rectBarre.Height Then Return -1
        Dim efface As Integer = 0
        Using alpha As New Mat()
            Cv2.ExtractChannel(_image, alpha, 3)
            For Each t As (Integer, Integer) In fusion
                Dim bande As New Rect(rectBarre.X, rectBarre.Y + t.Item1, rectBarre.Width, t.Item2 - t.Item1)
                Using zone As New Mat(alpha, bande)
                    zone.SetTo(Scalar.All(0))
                End Using
                ' Counts the band's full area, including pixels whose alpha was already zero.
                efface += bande.Width * bande.Height
            Next
            ' ExtractChannel made a copy, so the edited alpha must be written back into the
            ' image.
            Cv2.InsertChannel(alpha, _image, 3)
        End Using
        _version += 1
        Return efface
    End Function

    ''' <summary>Copie de l'image de référence.</summary>
    Public Function CopieImage() As Mat
        Return _image.Clone()
    End Function

    ''' <summary>Gain d'éclairage B/G/R de <paramref name="warp"/> par rapport à la référence BGRA <paramref name="referenceBgra"/>.</summary>
    Public Shared Function GainEclairage(ByVal warp As Mat, ByVal referenceBgra As Mat) As Double()
        Using fond As New Mat(), valide As New Mat()
            ' BGRA2BGR drops alpha, which is taken separately as the validity mask.
            Cv2.CvtColor(referenceBgra, fond, ColorConversionCodes.BGRA2BGR)
            Cv2.ExtractChannel(referenceBgra, valide, 3)
            Return GainEclairageImages(warp, fond, valide)
        End Using
    End Function

    ''' <summary>Gain par canal : médiane des rapports photo / fond sur les pixels valides, images réduites d'un facteur <see cref="PasEchantillonEclairage"/>. 1/1/1 sans pixel valide.</summary>
    Private Shared Function GainEclairageImages(ByVal photo As Mat, ByVal fond As Mat, ByVal valide As Mat) As Double()
        ' For example, a 1000 × 600 warp is sampled at 250 × 150. The size never drops below 1
        ' × 1.
        Dim taille As New Size(Math.Max(1, photo.Cols \ PasEchantillonEclairage), Math.Max(1, photo.Rows \ PasEchantillonEclairage))
        Dim histoB(CasesGain) As Integer
        Dim histoG(CasesGain) As Integer
        Dim histoR(CasesGain) As Integer
        Dim total As Integer = 0
        Using petitePhoto As New Mat(), petitFond As New Mat(), petitValide As New Mat()
            Cv2.Resize(photo, petitePhoto, taille, 0, 0, InterpolationFlags.Area)
            Cv2.Resize(fond, petitFond, taille, 0, 0, InterpolationFlags.Area)
            ' Nearest keeps mask values as they are. Area would blend edge cells and mark
            ' partly known cells as valid.
            Cv2.Resize(valide, petitValide, taille, 0, 0, InterpolationFlags.Nearest)
            Dim octetsPhoto() As Byte = CopierOctets(petitePhoto)
            Dim octetsFond() As Byte = CopierOctets(petitFond)
            Dim octetsValide() As Byte = CopierOctets(petitValide)
            For n As Integer = 0 To octetsValide.Length - 1
                If octetsValide(n) <> 0 Then
                    ' Photo and backdrop are 8-bit three-channel images and the mask has one
                    ' channel, all at the same reduced size. Because CopierOctets makes them
                    ' continuous, pixel n starts at byte 3n.
                    Dim o As Integer = 3 * n
                    histoB(CaseGain(octetsPhoto(o), octetsFond(o))) += 1
                    histoG(CaseGain(octetsPhoto(o + 1), octetsFond(o + 1))) += 1
                    histoR(CaseGain(octetsPhoto(o + 2), octetsFond(o + 2))) += 1
                    total += 1
                End If
            Next
        End Using
        ' With no valid pixel, the gain is neutral.
        If total = 0 Then
            Return New Double() {1, 1, 1}
        End If
        Return New Double() {MedianeGain(histoB, total), MedianeGain(histoG, total), MedianeGain(histoR, total)}
    End Function

    ''' <summary>Nombre de cases de l'histogramme des rapports d'éclairage, un centième de rapport par case.</summary>
    Private Const CasesGain As Integer = 400

    ''' <summary>Case de l'histogramme pour le rapport (photo + 1) / (fond + 1).</summary>
    Private Shared Function CaseGain(ByVal p As Byte, ByVal f As Byte) As Integer
        ' Adding 1 to both sides avoids a division by zero on black pixels. For example, photo
        ' 99 and backdrop 49 give 100 / 50 = 2.00, which lands in case 200.
        Dim rapport As Double = (p + 1) / (f + 1)
        ' Ratios above 4.00 all land in the last case, 400. The histograms have CasesGain + 1
        ' entries, indices 0 to 400.
        Return Math.Max(0, Math.Min(CasesGain, CInt(rapport * 100)))
    End Function

    ''' <summary>Rapport médian d'un histogramme de <paramref name="total"/> valeurs, au moins 0,01 ; 1 si introuvable.</summary>
    Private Shared Function MedianeGain(ByVal histo() As Integer, ByVal total As Integer) As Double
        Dim cumul As Integer = 0
        For i As Integer = 0 To histo.Length - 1
            cumul += histo(i)
            If 2 * cumul >= total Then
                ' The floor of 0.01 keeps a median in case 0 from giving a zero gain, which
                ' would turn the whole backdrop black.
                Return Math.Max(0.01, i / 100)
            End If
        Next
        Return 1
    End Function

    ''' <summary>Mesure locale : copie du cadre autour du cercle avant le flou.</summary>
    Public Const ActiverCopiesCadreCercleLocale As Boolean = True

    ''' <summary>Mesure locale : flou sur une image tamponnée d'une marge de garde.</summary>
    Public Const ActiverFlouAvecTamponGarde As Boolean = True

    ''' <summary>Marge de garde ajoutée à droite et en bas de l'image floutée, en pixels.</summary>
    Private Const MargeTamponFlou As Integer = 16

    ''' <summary>Flou gaussien 5×5 de <paramref name="src"/> dans <paramref name="dst"/>, calculé sur une vue d'une image tamponnée de <see cref="MargeTamponFlou"/> pixels.</summary>
    Private Shared Sub FlouGaussien5(ByVal src As Mat, ByVal dst As Mat)
        Using tamponne As New Mat(src.Rows + MargeTamponFlou, src.Cols + MargeTamponFlou, src.Type(), Scalar.All(0))
            Using visible As New Mat(tamponne, New Rect(0, 0, src.Cols, src.Rows))
                src.CopyTo(visible)
                ' Isolated makes the blur treat the view as the whole image, so the zero
                ' padding is never read and borders are reflected inside the view. The result
                ' is the same as blurring the source alone with Reflect101.
                Cv2.GaussianBlur(visible, dst, New Size(5, 5), 0, 0, BorderTypes.Reflect101 Or BorderTypes.Isolated)
                ' Keeps the padded buffer alive until the blur that reads its view has
                ' finished.
                GC.KeepAlive(tamponne)
            End Using
        End Using
    End Sub

    ''' <summary>Part des pixels valides d'un cercle (centre, rayon × <see cref="FractionRayonDisque"/>) qui diffèrent entre <paramref name="warp"/> (BGR) et <paramref name="referenceBgra"/>, éclairage corrigé par <paramref name="gain"/>. <c>NaN</c> si les entrées ne conviennent pas ou si trop peu de pixels sont valides.</summary>
    Public Shared Function FractionCercleLocale(ByVal warp As Mat, ByVal referenceBgra As Mat, ByVal gain() As Double, ByVal centreX As Double, ByVal centreY As Double, ByVal rayon As Double) As Double
        If warp Is Nothing OrElse referenceBgra Is Nothing OrElse rayon <= 0 Then Return Double.NaN
        If warp.IsDisposed OrElse referenceBgra.IsDisposed OrElse warp.Empty() Then Return Double.NaN
        If warp.Width <> referenceBgra.Width OrElse warp.Height <> referenceBgra.Height Then Return Double.NaN
        If referenceBgra.Empty() OrElse warp.Channels() <> 3 OrElse referenceBgra.Channels() <> 4 Then Return Double.NaN
        If gain Is Nothing OrElse gain.Length < 3 Then Return Double.NaN
        Dim r As Integer = CInt(rayon * FractionRayonDisque)
        If r < 3 Then Return Double.NaN
        Dim cx As Integer = CInt(centreX)
        Dim cy As Integer = CInt(centreY)
        Dim image As New Rect(0, 0, warp.Width, warp.Height)
        ' The crop extends 4 px beyond the disc, so the 5 × 5 blur reads real neighbours at
        ' the disc's edge. Crops of 8 px or less after clipping give NaN.
        Dim cadre As Rect = New Rect(cx - r - 4, cy - r - 4, 2 * (r + 4) + 1, 2 * (r + 4) + 1).Intersect(image)
        If cadre.Width <= 8 OrElse cadre.Height <= 8 Then Return Double.NaN
        Try
            Using vuePhoto As New Mat(warp, cadre), vueReference As New Mat(referenceBgra, cadre)
                ' The clones detach the measurement from the caller's images.
                Using copiePhoto As Mat = vuePhoto.Clone(), copieReference As Mat = vueReference.Clone()
                    ' The rectangle is the whole copy, and the centre is moved into the crop's
                    ' coordinates.
                    Return MesurerCercleLocal(copiePhoto, copieReference, gain, New Rect(0, 0, cadre.Width, cadre.Height), cx - cadre.X, cy - cadre.Y, r)
                End Using
            End Using
        Finally
            GC.KeepAlive(warp)
            GC.KeepAlive(referenceBgra)
        End Try
    End Function

    ''' <summary>Mesure du cercle de centre (<paramref name="cx"/>, <paramref name="cy"/>) et de rayon <paramref name="r"/> dans <paramref name="cadre"/> : flou, correction de l'éclairage du fond, seuil <see cref="SeuilEcartPixel"/> sur la norme de l'écart, part des pixels valides qui diffèrent.</summary>
    Private Shared Function MesurerCercleLocal(ByVal warp As Mat, ByVal referenceBgra As Mat, ByVal gain() As Double, ByVal cadre As Rect, ByVal cx As Integer, ByVal cy As Integer, ByVal r As Integer) As Double
        Using vuePhoto As New Mat(warp, cadre), vueReference As New Mat(referenceBgra, cadre)
            Using fond As New Mat(), alpha As New Mat(), photoFloue As New Mat(), fondFloue As New Mat()
                Using photoF As New Mat(), fondF As New Mat(), difference As New Mat(), somme As New Mat(), differe8UC1 As New Mat()
                    Using disque As New Mat(cadre.Height, cadre.Width, MatType.CV_8UC1, Scalar.All(0)), valideDisque As New Mat(), differeDisque As New Mat()
                        Cv2.CvtColor(vueReference, fond, ColorConversionCodes.BGRA2BGR)
                        ' The reference's alpha marks its known pixels inside the crop.
                        Cv2.ExtractChannel(vueReference, alpha, 3)
                        FlouGaussien5(vuePhoto, photoFloue)
                        FlouGaussien5(fond, fondFloue)
                        photoFloue.ConvertTo(photoF, MatType.CV_32FC3)
                        fondFloue.ConvertTo(fondF, MatType.CV_32FC3)
                        ' The gain comes from the caller, for instance GainEclairage over the
                        ' whole image, and is not re-estimated on this small patch.
                        Using gainMat As New Mat(fondF.Size(), MatType.CV_32FC3, New Scalar(gain(0), gain(1), gain(2)))
                            Cv2.Multiply(fondF, gainMat, fondF)
                        End Using
                        Cv2.Absdiff(photoF, fondF, difference)
                        Cv2.Multiply(difference, difference, difference)
                        Dim canauxDiff() As Mat = Cv2.Split(difference)
                        Try
                            Cv2.Add(canauxDiff(0), canauxDiff(1), somme)
                            Cv2.Add(somme, canauxDiff(2), somme)
                        Finally
                            For Each canal As Mat In canauxDiff
                                canal.Dispose()
                            Next
                        End Try
                        ' Comparing the sum of squares with 40 × 40 = 1600 is the same test as
                        ' comparing the norm with 40 in CalculerEcart, so the square root can
                        ' be skipped. For example, an even gap of 24 per channel gives 1728
                        ' and differs, while 20 per channel gives 1200 and does not.
                        Cv2.Threshold(somme, somme, SeuilEcartPixel * SeuilEcartPixel, 255, ThresholdTypes.Binary)
                        somme.ConvertTo(differe8UC1, MatType.CV_8UC1)
                        Cv2.Circle(disque, New Point(cx - cadre.X, cy - cadre.Y), r, Scalar.All(255), -1)
                        ' Any non-zero alpha becomes 255, so it matches the disc mask in the
                        ' AND.
                        Cv2.Threshold(alpha, alpha, 0, 255, ThresholdTypes.Binary)
                        Cv2.BitwiseAnd(alpha, disque, valideDisque)
                        Cv2.BitwiseAnd(differe8UC1, valideDisque, differeDisque)
                        Dim nDisque As Integer = Cv2.CountNonZero(disque)
                        Dim nValide As Integer = Cv2.CountNonZero(valideDisque)
                        ' At least 60 % of the disc must be known. For example, a 900 px disc
                        ' needs 540 valid pixels.
                        If nDisque = 0 OrElse nValide < FractionDisqueValideMin * nDisque Then Return Double.NaN
                        Return Cv2.CountNonZero(differeDisque) / nValide
                    End Using
                End Using
            End Using
        End Using
    End Function

End Class
