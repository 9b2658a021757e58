' Hosts the wizard logic of the warp calibration form. It reloads a calibration profile and
' refreshes the form, and freezes form redraw through a nesting counter. It drives a nine-step bar
' that supplies each step's help text, checks whether a step may be left, and decides which
' overlays show, which overlays can be edited and when a click takes a photo. It also zooms and
' scrolls the straightened board in picWarp, using scroll bars it creates itself. _zoomWarp and
' _centreVueWarp, the image-pixel point kept at the view centre, are shared by the wheel,
' scroll-bar and layout methods, and RectangleVuePlateau clamps and writes _centreVueWarp back on
' every call. When _barreEtapes is Nothing, the step checks fall back to fixed answers instead of
' reading _etape.
Partial Public Class frmWarpCalibrationV2
    Inherits Form

    ' Facteur de zoom progressif par cran de molette sur la vue du plateau redressé.

    ' Dernière photo brute, réaffichée après le chargement d'un profil.

#Region "Profils et fermeture"

    ''' <summary>
    ''' Everything after the dialog runs only when LoadModel returns True, so a cancelled dialog or
    ''' a failed load leaves the form untouched. The source size is memorised before capture is
    ''' reconfigured from the new profile, and the warp is recomputed only after the source canvas
    ''' has been readjusted.
    ''' </summary>
    Private Sub btnLoadModel_Click(sender As Object, e As EventArgs) Handles btnLoadModel.Click
        Using dlg As New OpenFileDialog()
            dlg.Title = "Choisir un profil d'étalonnage"
            dlg.InitialDirectory = CalibrationProfileStore.GetProfileDirectory()
            dlg.Filter = "Profil d'étalonnage (*.json)|*.json"
            dlg.Multiselect = False
            If dlg.ShowDialog() <> DialogResult.OK Then Return
            If _warpCalibration.LoadModel(dlg.FileName) Then
                MemoriserTailleSourceProfil()
                ModuleCapture.ConfigurerDepuisProfil(_warpCalibration)
                _warpCalibration.AutoSaveCalibration()
                RafraichirBoutonsCouleurs()
                AfficherReglagesWarp()
                ' The logo check box may not exist yet, so it is synchronised only when it has
                ' been created.
                If chkPlateauAvecLogo IsNot Nothing Then chkPlateauAvecLogo.Checked = _warpCalibration.PlateauAvecLogo
                ' The last raw photo is shown again only if a path was kept and ModuleCapture
                ' reports it still available; otherwise the image already in picSource stays.
                If Not String.IsNullOrEmpty(_dernierePhotoBrute) AndAlso ModuleCapture.PhotoDisponible(_dernierePhotoBrute) Then
                    AfficherPhotoSource(_dernierePhotoBrute)
                End If
                AjusterCanevasSource()
                UpdateWarp()
                AvertirResolutionDifferente()
                picSource.Invalidate()
                picWarp.Invalidate()
                RafraichirNumerosEtapes()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Loads a profile through the same dialog but only reconfigures capture, autosaves and
    ''' repaints both views; it does not refresh the colour buttons, the settings or the warp the
    ''' way btnLoadModel_Click does.
    ''' </summary>
    Private Sub ChargerModele()
        Using dlg As New OpenFileDialog()
            dlg.Title = "Choisir un profil de reconnaissance"
            dlg.InitialDirectory = CalibrationProfileStore.GetProfileDirectory()
            dlg.Filter = "Profils de reconnaissance (*.json)|*.json"
            dlg.Multiselect = False
            If dlg.ShowDialog() <> DialogResult.OK Then Return
            If _warpCalibration.LoadModel(dlg.FileName) Then
                ModuleCapture.ConfigurerDepuisProfil(_warpCalibration)
                _warpCalibration.AutoSaveCalibration()
                picSource.Invalidate()
                picWarp.Invalidate()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' With AddExtension and DefaultExt set, a name typed without extension gets ".json" appended;
    ''' cancelling returns at once.
    ''' </summary>
    Private Sub SauverModele()
        Using dlg As New SaveFileDialog()
            dlg.Title = "Enregistrer un profil de reconnaissance"
            dlg.InitialDirectory = CalibrationProfileStore.GetProfileDirectory()
            dlg.Filter = "Profils de reconnaissance (*.json)|*.json"
            dlg.DefaultExt = "json"
            dlg.AddExtension = True
            dlg.FileName = "NouveauProfil.json"
            If dlg.ShowDialog() <> DialogResult.OK Then Return
            System.IO.Path.GetFullPath(dlg.FileName)
        End Using
    End Sub

    Private Sub btnQuitter_Click(sender As Object, e As EventArgs) Handles btnQuitter.Click
        Me.Close()
    End Sub

    Private Sub RefreshWarp()
        ' Callers can request a refresh at any time, because the warp is recomputed only once a
        ' source photo exists.
        If picSource.Image IsNot Nothing Then UpdateWarp()
    End Sub

#End Region

#Region "Gel du dessin"

    ' --- Gel du dessin du formulaire -------------------------------------------------
    '
    ' Certaines opérations changent plusieurs propriétés d'affichage d'un coup ; chacune
    ' invalide le formulaire et déclenche un redessin. Le formulaire ne se redessine
    ' donc qu'une fois les modifications d'affichage terminées.

    ' Message que TreeView.BeginUpdate / EndUpdate envoient pour geler / dégeler le
    ' dessin.
    'Private Const WM_SETREDRAW As Integer = 11
    ' Imbrication des gels.

    ' Suspend / rétablit le dessin du formulaire (BeginUpdate / EndUpdate, comme font
    ' TreeView et ListView nativement).
    Private Sub GelerDessin(geler As Boolean)
        ' Without a window handle nothing is counted, so a later unfreeze finds the counter at
        ' zero and is ignored by the guard below.
        If Not Me.IsHandleCreated Then Exit Sub
        If geler Then
            _gelDessin += 1
            ' Only the outermost freeze sends WM_SETREDRAW; nested freezes only raise the count,
            ' so a caller freezing inside a frozen block does not unfreeze it early.
            ' user32 n'existe que sous Windows (Mono : le gel est sauté, le dessin se fait quand même).
            If _gelDessin = 1 AndAlso Environment.OSVersion.Platform = PlatformID.Win32NT Then EnvoyerMessageFenetre(Me.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
        Else
            ' An unbalanced unfreeze is ignored, so the counter never goes below zero.
            If _gelDessin > 0 Then
                _gelDessin -= 1
                ' Only the last unfreeze turns drawing back on. For example, freeze, freeze,
                ' unfreeze leaves the count at 1 and the form still frozen; the next unfreeze
                ' brings it to 0.
                If _gelDessin = 0 Then
                    ' wParam 1 re-enables redraw (the freeze sent 0), and Refresh then repaints at
                    ' once everything invalidated while frozen.
                    If Environment.OSVersion.Platform = PlatformID.Win32NT Then EnvoyerMessageFenetre(Me.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
                    Me.Refresh()
                End If
            End If
        End If
    End Sub

#End Region

#Region "Barre d'étapes"


    ''' <summary>
    ''' Returns the help line for steps 1 to 9 and an empty string for any other number. Steps 2 to
    ''' 5 append the shared zoom and click-photo hints, while steps 1 and 8 state the photo click
    ''' inline.
    ''' </summary>
    Private Shared Function TexteEtape(etape As Integer) As String
        Dim clicReprendPhoto As String = TexteClicPhoto
        Dim zoom As String = TexteZoomPlateau
        Select Case etape
            Case 1
                Return "Étape 1 sur 9 — Caméra : saisissez l'adresse affichée par IP Webcam (ou cliquez sur " &
                   "« Rechercher »), puis réglez la rotation au degré près pour que le plateau soit droit. Un clic sur la photo en reprend une."
            Case 2
                Return "Étape 2 sur 9 — Rectangles : dames en position de départ (des dames sur " &
                   "les flèches 7 aident). Placez le rectangle GAUCHE (vert) et le DROITE " &
                   "(bleu) sur les bords des deux moitiés : poignées à la souris, ou clic sur " &
                   "une poignée puis flèches du clavier." & zoom & clicReprendPhoto
            Case 3
                Return "Étape 3 sur 9 — Zones : ajustez les 4 cadres jaunes sur les flèches (5 dames " &
                   "par cadre), poignées à la souris, ou clic sur une poignée puis flèches du " &
                   "clavier." & zoom & clicReprendPhoto
            Case 4
                Return "Étape 4 sur 9 — Logo : votre plateau a-t-il un logo au centre ? Répondez Oui ou Non en haut. " &
                   "Si oui, réglez les 2 rectangles cyan pour couvrir tout le logo " &
                   "(Femto en tient compte en cherchant les dés)." & zoom & clicReprendPhoto
            Case 5
                Return "Étape 5 sur 9 — Bande du videau : placez la ligne magenta sur le bord " &
                   "droit de la mallette, sans dépasser (poignée à la souris, ou clic sur la " &
                   "poignée puis flèches du clavier)." & zoom & clicReprendPhoto
            Case 6
                Return "Étape 6 sur 9 — Dames, dés et videau : cliquez sur un bouton (une nouvelle " &
                   "photo est prise), puis sur l'objet correspondant dans le plateau redressé. " &
                   "Les cinq boutons sont à faire."

            Case 7
                Return "Étape 7 sur 9 — Décor : même principe pour une flèche claire, une flèche " &
                   "sombre, le fond du plateau et la bordure de la mallette, en visant un " &
                   "endroit sans dame ni dé."

            Case 8
                Return "Étape 8 sur 9 — Vérification : dames en position de départ, dés et videau " &
                   "posés. La vérification se lance d'elle-même (une nouvelle photo est prise) ; " &
                   "suivez les conseils du bilan. « Vérification » la refait. Un clic sur le " &
                   "plateau reprend une photo."

            Case 9
                Return "Étape 9 sur 9 — Enregistrement : cliquez sur « Enregistrer et terminer » " &
                       "pour enregistrer le profil et fermer l'étalonnage."
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns True when the step may be left. On False, raison holds the text to show, and
    ''' confirmable is True only when the user may go on anyway: untouched default rectangles at
    ''' step 2, or no verification yet at step 8. Steps without a case, such as 3, 4 and 5, always
    ''' pass.
    ''' </summary>
    Private Function VerifierEtape(etape As Integer, ByRef raison As String, ByRef confirmable As Boolean) As Boolean
        raison = ""
        confirmable = False
        Select Case etape
            Case 1
                If picSource.Image Is Nothing Then
                    raison = "aucune photo du plateau. Vérifiez l'adresse de la caméra, puis cliquez dans la zone de la photo."
                    Return False
                End If
            Case 2
                Dim detail As String = ""
                ' Geometry is validated before the calibrated flag is read, so misplaced
                ' rectangles are a hard failure, while rectangles left at their defaults are only
                ' a confirmable one.
                If Not _warpCalibration.ValidateSourceBoardCalibration(detail) Then
                    raison = "les rectangles ne sont pas bien placés : " & detail
                    Return False
                End If
                If Not _warpCalibration.SourceBoardCalibrated Then
                    raison = "les rectangles sont encore à leur place par défaut."
                    confirmable = True
                    Return False
                End If
            Case 6
                ' The captions of the buttons still uncalibrated are gathered so the reason names
                ' exactly what remains, for example "reste à étalonner : A, B." when two items are
                ' missing.
                Dim manquants As New List(Of String)
                If Not _warpCalibration.Checker.IsCalibratedPlayer1 Then manquants.Add(btnChecker1.Text)
                If Not _warpCalibration.Checker.IsCalibratedPlayer2 Then manquants.Add(btnChecker2.Text)
                If Not _warpCalibration.IsCalibratedDice1 Then manquants.Add(btnDice1.Text)
                If Not _warpCalibration.IsCalibratedDice2 Then manquants.Add(btnDice2.Text)
                If Not _warpCalibration.IsCalibratedCube Then manquants.Add(btnCube.Text)
                If manquants.Count > 0 Then
                    raison = "reste à étalonner : " & String.Join(", ", manquants) & "."
                    Return False
                End If
            Case 7
                Dim manquants As New List(Of String)
                If Not _warpCalibration.IsCalibratedFlecheClaire Then manquants.Add(btnFlecheClaire.Text)
                If Not _warpCalibration.IsCalibratedFlecheSombre Then manquants.Add(btnFlecheSombre.Text)
                If Not _warpCalibration.IsCalibratedFond Then manquants.Add(btnFond.Text)
                If Not _warpCalibration.IsCalibratedBordure Then manquants.Add(btnBordure.Text)
                If manquants.Count > 0 Then
                    raison = "reste à étalonner : " & String.Join(", ", manquants) & "."
                    Return False
                End If
            Case 8
                If Not _verificationFaite Then
                    raison = "la vérification n'a pas été faite."
                    confirmable = True
                    Return False
                End If
            Case 9
                ' Step 9 is the last one and can never be left through this check; raison stays
                ' empty and confirmable stays False.
                Return False
        End Select
        Return True
    End Function


    ' Seuls les éléments de l'étape en cours sont réglables : les 4 cadres à l'étape 3,
    ' les zones du logo à l'étape 4, la ligne de la bande du videau à l'étape 5.

    Private Function ElementReglableALEtape(k As Integer) As Boolean
        ' Without the step bar every element stays adjustable. With it, indices 0 to 3 are the
        ' four frames at step 3, and every other step outside 3, 4 and 5 returns False for any k.
        If _barreEtapes Is Nothing Then Return True
        Select Case _etape
            Case 3 : Return k >= 0 AndAlso k < 4
            Case 4 : Return EstZoneLogo(k)
            Case 5 : Return EstLimiteBandeVideau(k)
            Case Else : Return False
        End Select
    End Function

    Private Function LigneBandeVideauVisible() As Boolean
        ' With the step bar, the magenta line is shown only at step 5, the same step where
        ' ElementReglableALEtape lets it be dragged.
        Return _barreEtapes Is Nothing OrElse _etape = 5
    End Function

    Private Function ZonesLogoVisibles() As Boolean
        ' With the step bar, the logo zones show only at step 4, matching the step where they can
        ' be edited.
        Return _barreEtapes Is Nothing OrElse _etape = 4
    End Function


    ' Les 2 rectangles source sont masqués à l'étape 1 de la barre (sans photo, ils
    ' gênent).
    Private Function RectanglesSourceVisibles() As Boolean
        ' The source rectangles are hidden only at step 1; without the step bar they always show.
        Return _barreEtapes Is Nothing OrElse _etape <> 1
    End Function

#End Region

#Region "Photos des étapes par clic, zoom du dessin"

    ' Aux étapes 1, 2, 3, 4, 5 et 8, un clic sur le canevas source reprend une nouvelle
    ' photo.
    Private Function PhotoParClicALEtape() As Boolean
        ' Unlike the editing rule, having no step bar here means a click never takes a photo.
        If _barreEtapes Is Nothing Then Return False

        Select Case _etape
            ' At steps 6, 7 and 9, and any number outside 1 to 9, a click on the source canvas
            ' takes no photo.
            Case 1, 2, 3, 4, 5, 8 : Return True
            Case Else : Return False
        End Select
    End Function


    Private Sub pnlDefilementSource_MouseDown(sender As Object, e As MouseEventArgs)
        ' Only the left button triggers a capture, and only at the steps listed above.
        If e.Button = MouseButtons.Left AndAlso PhotoParClicALEtape() Then PrendrePhotoParClic()
    End Sub

    ' La molette (avec Ctrl) zoome le dessin du plateau redressé pendant les étapes
    ' dédiées à un réglage sur le plateau ; le zoom reste centré sur le point visé.

    ' Point de la photo redressée (en pixels image) actuellement au centre de la vue,
    ' maintenu constant d'un re-cadrage à l'autre.


    Private Function ZoomPlateauALEtape() As Boolean
        ' Zoom and wheel scrolling are available only at steps 3 to 5 and only when the step bar
        ' exists.
        If _barreEtapes Is Nothing Then Return False

        Select Case _etape
            Case 3, 4, 5 : Return True
            Case Else : Return False
        End Select

    End Function

    ' Rectangle de l'image ajustée dans le PictureBox.
    Private Function RectangleAjustePlateau() As RectangleF
        ' The fit scale is the smaller of the width and height ratios, and the image is centred.
        ' For example, an 800×600 box and a 1000×500 image give a scale of min(0.8, 1.2) = 0.8, a
        ' size of 800×400 and the rectangle (0, 100, 800, 400). picWarp.Image must not be Nothing.
        Dim img As Image = picWarp.Image
        Dim scale As Single = Math.Min(CSng(picWarp.ClientSize.Width) / img.Width, CSng(picWarp.ClientSize.Height) / img.Height)
        Dim w As Single = img.Width * scale
        Dim h As Single = img.Height * scale
        Return New RectangleF((picWarp.ClientSize.Width - w) / 2.0F, (picWarp.ClientSize.Height - h) / 2.0F, w, h)
    End Function

    ''' <summary>
    ''' Places the zoomed image so that _centreVueWarp falls at the middle of the visible area,
    ''' excluding scroll bars, then clamps the position. The clamped centre is written back, so
    ''' later wheel or scroll moves start from a reachable position.
    ''' </summary>
    Private Function RectangleVuePlateau() As RectangleF
        Dim img As Image = picWarp.Image
        Dim echelle As Single = EchelleVuePlateau()
        Dim w As Single = img.Width * echelle
        Dim h As Single = img.Height * echelle
        Dim tailleVue As SizeF = TailleVuePlateau(echelle)
        Dim vueW As Single = tailleVue.Width
        Dim vueH As Single = tailleVue.Height
        Dim x As Single = vueW / 2.0F - _centreVueWarp.X * echelle
        Dim y As Single = vueH / 2.0F - _centreVueWarp.Y * echelle
        ' Sur un axe où l'image déborde de la vue : ne jamais laisser voir un bord ; sur
        ' un axe où elle tient tout entière : la centrer.
        x = If(w <= vueW, (vueW - w) / 2.0F, Math.Min(0.0F, Math.Max(vueW - w, x)))
        y = If(h <= vueH, (vueH - h) / 2.0F, Math.Min(0.0F, Math.Max(vueH - h, y)))
        _centreVueWarp = New PointF((vueW / 2.0F - x) / echelle, (vueH / 2.0F - y) / echelle)
        Return New RectangleF(x, y, w, h)
    End Function

    Private Function EchelleVuePlateau() As Single
        ' The fit scale multiplied by the zoom factor. For example, an 800-pixel-wide fit of a
        ' 1000-pixel image at zoom 2 gives 0.8 × 2 = 1.6; at zoom 1 it is just the fit scale.
        Return RectangleAjustePlateau().Width / picWarp.Image.Width * _zoomWarp
    End Function

    ' Diagnostique si un ascenseur serait affiché pour la vue dans cette échelle, sans
    ' rien dimensionner. Un ascenseur prenant de la place, il peut lui-même rendre la
    ' seconde barre nécessaire, d'où le second test.
    Private Function AscenseursNecessaires(echelle As Single, ByRef vertical As Boolean, ByRef horizontal As Boolean) As Boolean
        vertical = False
        horizontal = False
        ' At zoom 1 or less the image fits the box, so no bar is ever needed.
        If picWarp.Image Is Nothing OrElse _zoomWarp <= 1 Then Return False
        Dim w As Single = picWarp.Image.Width * echelle
        Dim h As Single = picWarp.Image.Height * echelle
        Dim clientW As Single = picWarp.ClientSize.Width
        Dim clientH As Single = picWarp.ClientSize.Height
        ' The 0.5-pixel tolerance keeps rounding alone from calling for a bar.
        vertical = h > clientH + 0.5F
        horizontal = w > clientW - If(vertical, SystemInformation.VerticalScrollBarWidth, 0) + 0.5F
        ' A horizontal bar shortens the view, so the vertical check is redone. For example, in an
        ' 800×600 client, an image scaled to 900×590 first needs no vertical bar, but it does need
        ' a horizontal one. With a 17-pixel bar the vertical test becomes 590 > 583.5, so both
        ' bars are needed.
        If horizontal AndAlso Not vertical Then vertical = h > clientH - SystemInformation.HorizontalScrollBarHeight + 0.5F
        Return vertical OrElse horizontal
    End Function

    ' Vue de l'image = zone du PictureBox moins les ascenseurs affichés.
    Private Function TailleVuePlateau(echelle As Single) As SizeF
        ' Subtracts the system bar sizes for the bars AscenseursNecessaires calls for at this
        ' scale, whether or not the bar controls are currently visible.
        Dim vertical As Boolean
        Dim horizontal As Boolean
        AscenseursNecessaires(echelle, vertical, horizontal)
        Return New SizeF(picWarp.ClientSize.Width - If(vertical, SystemInformation.VerticalScrollBarWidth, 0),
                         picWarp.ClientSize.Height - If(horizontal, SystemInformation.HorizontalScrollBarHeight, 0))
    End Function

    ' Affiche ou masque les ascenseurs selon les débordements de la vue zoomée.
    Private Sub MettreAJourAscenseursWarp()
        ' With no image or no zoom, the scale stays 1 and both flags stay False, so any existing
        ' bars are hidden below.
        Dim echelle As Single = 1
        Dim vertical As Boolean
        Dim horizontal As Boolean
        If picWarp.Image IsNot Nothing AndAlso _zoomWarp > 1 Then
            echelle = EchelleVuePlateau()
            AscenseursNecessaires(echelle, vertical, horizontal)
        End If
        ' The bars are created together, the first time either one is needed, and added as
        ' children of picWarp so they overlay its edges. After that, _ascenseurHWarp is set
        ' whenever _ascenseurVWarp is.
        If _ascenseurVWarp Is Nothing Then
            If Not vertical AndAlso Not horizontal Then Exit Sub
            _ascenseurVWarp = New VScrollBar With {.Visible = False, .Cursor = Cursors.Default}
            _ascenseurHWarp = New HScrollBar With {.Visible = False, .Cursor = Cursors.Default}
            AddHandler _ascenseurVWarp.Scroll, AddressOf AscenseurWarp_Scroll
            AddHandler _ascenseurHWarp.Scroll, AddressOf AscenseurWarp_Scroll
            picWarp.Controls.Add(_ascenseurVWarp)
            picWarp.Controls.Add(_ascenseurHWarp)
        End If
        Dim largeurAscenseur As Integer = SystemInformation.VerticalScrollBarWidth
        Dim hauteurAscenseur As Integer = SystemInformation.HorizontalScrollBarHeight
        Dim w As Integer = picWarp.ClientSize.Width
        Dim h As Integer = picWarp.ClientSize.Height
        If vertical OrElse horizontal Then
            ' RectangleVuePlateau also clamps _centreVueWarp, so the bar positions set here
            ' reflect the clamped view.
            Dim dr As RectangleF = RectangleVuePlateau()
            Dim tailleVue As SizeF = TailleVuePlateau(echelle)
            If vertical Then
                ' The vertical bar is shortened by the horizontal bar's height when both show,
                ' leaving the corner empty.
                _ascenseurVWarp.SetBounds(w - largeurAscenseur, 0, largeurAscenseur, h - If(horizontal, hauteurAscenseur, 0))
                ' The extent is the scaled image height and the page is the visible height. The
                ' value is −dr.Y, which is how many scaled pixels of the image lie above the view.
                RegleAscenseur(_ascenseurVWarp, CInt(Math.Ceiling(dr.Height)), CInt(Math.Floor(tailleVue.Height)), CInt(-dr.Y))
            End If
            If horizontal Then
                _ascenseurHWarp.SetBounds(0, h - hauteurAscenseur, w - If(vertical, largeurAscenseur, 0), hauteurAscenseur)
                RegleAscenseur(_ascenseurHWarp, CInt(Math.Ceiling(dr.Width)), CInt(Math.Floor(tailleVue.Width)), CInt(-dr.X))
            End If
        End If
        If _ascenseurVWarp.Visible <> vertical Then _ascenseurVWarp.Visible = vertical
        If _ascenseurHWarp.Visible <> horizontal Then _ascenseurHWarp.Visible = horizontal
    End Sub

    ''' <summary>
    ''' A Windows Forms scroll bar can be moved only up to Maximum − LargeChange + 1, so Maximum =
    ''' extent − 1 and LargeChange = page make extent − page the highest value. For example, extent
    ''' 1600, page 800 and valeur 900 give Maximum 1599, a value of 800 and a SmallChange of 80.
    ''' </summary>
    Private Shared Sub RegleAscenseur(ByVal barre As ScrollBar, ByVal etendue As Integer, ByVal page As Integer, ByVal valeur As Integer)
        ' The page is kept between 1 and the extent, so LargeChange is never zero and never larger
        ' than the range.
        page = Math.Max(1, Math.Min(page, etendue))
        barre.Minimum = 0
        barre.Maximum = Math.Max(0, etendue - 1)
        barre.LargeChange = page
        barre.SmallChange = Math.Max(1, page \ 10)
        barre.Value = Math.Max(0, Math.Min(Math.Max(0, etendue - page), valeur))
    End Sub

    ' Un ascenseur déplace le centre de la vue (donc la vue dessinée) sur son axe.
    Private Sub AscenseurWarp_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
        ' Reverses the mapping used in MettreAJourAscenseursWarp: the bar value is the offset of
        ' the view in scaled pixels, so adding half the view and dividing by the scale gives the
        ' centre in image pixels. For example, with NewValue 400, a view height of 583 and a scale
        ' of 1.6, the centre Y is (400 + 291.5) / 1.6 ≈ 432.
        If picWarp.Image Is Nothing OrElse _zoomWarp <= 1 Then Exit Sub
        Dim echelle As Single = EchelleVuePlateau()
        Dim tailleVue As SizeF = TailleVuePlateau(echelle)
        If sender Is _ascenseurVWarp Then
            _centreVueWarp = New PointF(_centreVueWarp.X, (e.NewValue + tailleVue.Height / 2.0F) / echelle)
        Else
            _centreVueWarp = New PointF((e.NewValue + tailleVue.Width / 2.0F) / echelle, _centreVueWarp.Y)
        End If
        picWarp.Invalidate()
    End Sub

    ' Ctrl + molette : zoom centré sur le curseur, avec message dans le journal de
    ' statut ; sans Ctrl, la molette fait défiler la vue zoomée (Maj : horizontalement).
    Private Sub picWarp_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picWarp.MouseWheel
        ' Outside the zoom steps, or without an image, the wheel event is left unhandled.
        If ZoomPlateauALEtape() AndAlso picWarp.Image IsNot Nothing Then
            Dim dr As RectangleF = GetImageDisplayRectangle(picWarp)
            If (ModifierKeys And Keys.Control) = Keys.Control Then
                ' The image point under the cursor is computed from the display rectangle before
                ' the zoom changes, so it can be pinned below.
                Dim ancrage As PointF = EcranVersWarp(e.Location, dr)
                ' Each notch multiplies or divides the zoom by FacteurZoomMolette. Results at or
                ' below 1.01 snap to exactly 1, and the zoom is capped at 8.
                Dim zoom As Single = If(e.Delta > 0, _zoomWarp * FacteurZoomMolette, _zoomWarp / FacteurZoomMolette)
                If zoom <= 1.01F Then zoom = 1
                zoom = Math.Min(8.0F, zoom)
                _zoomWarp = zoom
                Dim echelle As Single = EchelleVuePlateau()
                Dim tailleVue As SizeF = TailleVuePlateau(echelle)
                ' Chosen so the anchor stays under the cursor. For example, with vueW 800, e.X
                ' 600, a scale of 2 and an anchor at X 300, the centre becomes 300 + (400 − 600) /
                ' 2 = 200, and the anchor is drawn at 400 − 400 + 600 = 600. Near the edges,
                ' clamping in RectangleVuePlateau can shift it.
                _centreVueWarp = New PointF(ancrage.X + (tailleVue.Width / 2.0F - e.X) / echelle,
                                            ancrage.Y + (tailleVue.Height / 2.0F - e.Y) / echelle)
                ' The status message names the scrolling gestures only when the zoom is above 100
                ' %.
                AfficherStatut(String.Format("Zoom du plateau : {0:0} %", _zoomWarp * 100) &
                               If(_zoomWarp > 1, " — molette : défilement vertical, Maj + molette : horizontal, " &
                                                 "Ctrl + molette vers soi : retour à 100 %.", "."))
            Else
                ' Without zoom, a plain wheel does nothing and leaves the event unhandled.
                If _zoomWarp <= 1 Then Exit Sub
                ' A notch moves 60 screen pixels, converted to image pixels through the current
                ' display scale. For example, a 1600-pixel display of a 1000-pixel image moves
                ' 37.5 image pixels; wheeling away from the user (positive Delta) lowers the
                ' centre and shows more of the top or left.
                Dim pas As Single = 60 / (dr.Width / picWarp.Image.Width) * Math.Sign(e.Delta)
                If (ModifierKeys And Keys.Shift) = Keys.Shift Then
                    _centreVueWarp = New PointF(_centreVueWarp.X - pas, _centreVueWarp.Y)
                Else
                    _centreVueWarp = New PointF(_centreVueWarp.X, _centreVueWarp.Y - pas)
                End If
            End If
            ' Marking the event handled stops the wheel's default handling once the zoom or scroll
            ' has been applied here.
            Dim hm As HandledMouseEventArgs = TryCast(e, HandledMouseEventArgs)
            If hm IsNot Nothing Then hm.Handled = True
            picWarp.Invalidate()
        End If
    End Sub

#End Region

#Region "Logos du plateau source"

    ' La réponse Oui / Non à la question du logo règle la case du plateau avec logo.
    Private Sub QuestionLogo_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' _majQuestionLogo mutes this handler while SynchroniserQuestionLogo sets the radios from
        ' code.
        If _majQuestionLogo OrElse chkPlateauAvecLogo Is Nothing Then Exit Sub

        Dim rdo As RadioButton = DirectCast(sender, RadioButton)
        ' Switching the answer also raises the event on the radio being unchecked; only the newly
        ' checked one acts, so Oui sets the box to True and Non sets it to False.
        If rdo.Checked Then
            chkPlateauAvecLogo.Checked = (rdo Is _rdoLogoOui)
            picWarp.Invalidate()
        End If
    End Sub

    ' Recopie l'état du plateau dans la question, sans déclencher d'événement.
    Private Sub SynchroniserQuestionLogo()
        ' Nothing is done until the question's radios have been created.
        If _rdoLogoOui Is Nothing Then Exit Sub

        ' The mute flag is cleared in Finally, so an exception cannot leave the handler muted for
        ' good.
        _majQuestionLogo = True
        Try
            _rdoLogoOui.Checked = _warpCalibration.PlateauAvecLogo
            _rdoLogoNon.Checked = Not _warpCalibration.PlateauAvecLogo
        Finally
            _majQuestionLogo = False
        End Try
    End Sub
#End Region

#Region "Positionnement des boutons de la fin des étapes"

    Private Sub CentrerBoutonsFinEtapes()
        ' Both buttons share a parent and take the size of _btnEnregistrerEtTerminer, centred on
        ' the same point, so they sit exactly on top of each other. Math.Max keeps them at 0 or
        ' more when the parent is smaller than a button, and size and location are reassigned only
        ' when they differ.
        If _btnEnregistrerEtTerminer Is Nothing OrElse btnVerifierCadres.Parent Is Nothing Then Exit Sub
        Dim zone As Control = btnVerifierCadres.Parent
        Dim taille As Size = _btnEnregistrerEtTerminer.Size
        Dim x As Integer = Math.Max(0, (zone.ClientSize.Width - taille.Width) \ 2)
        Dim y As Integer = Math.Max(0, (zone.ClientSize.Height - taille.Height) \ 2)
        For Each btn As Button In {btnVerifierCadres, _btnEnregistrerEtTerminer}
            If btn.Size <> taille Then btn.Size = taille
            If btn.Left <> x OrElse btn.Top <> y Then btn.Location = New Point(x, y)
        Next
    End Sub

#End Region

#Region "Hauteur de la barre d'étapes"

    ' La ligne de la barre d'étapes ne descend pas sous cette hauteur ; au-delà elle
    ' se dimensionne sur le texte de l'étape.

    Private Sub AjusterHauteurBarreEtapes()
        ' Measures the step text word-wrapped to the label's width minus its padding, adds a
        ' 12-pixel margin and never goes below HauteurMinBarreEtapes. The result sets the first
        ' row of TableLayoutPanel3.
        If _lblEtape Is Nothing OrElse _barreEtapes Is Nothing Then Exit Sub
        Dim largeurTexte As Integer = _lblEtape.ClientSize.Width - _lblEtape.Padding.Horizontal
        ' Widths under 50 pixels are skipped, leaving the row height as it was.
        If largeurTexte < 50 Then Exit Sub
        Dim mesure As Size = TextRenderer.MeasureText(_lblEtape.Text, _lblEtape.Font,
            New Size(largeurTexte, Integer.MaxValue),
            TextFormatFlags.WordBreak Or TextFormatFlags.TextBoxControl)
        ' For example, text measured at 40 pixels high gives 52, unless HauteurMinBarreEtapes is
        ' larger.
        Dim hauteur As Single = Math.Max(HauteurMinBarreEtapes, mesure.Height + 12)
        Dim style As RowStyle = TableLayoutPanel3.RowStyles(0)
        ' The row is resized only when the height changes by at least one pixel, so rounding
        ' differences do not reassign it.
        If Math.Abs(style.Height - hauteur) >= 1.0F Then style.Height = hauteur

    End Sub

#End Region

End Class
