' Manages the left-hand source photo of the calibration form, where the operator drags the handles
' of the two board rectangles over a photo that can be zoomed and scrolled. At load, the picture
' box is moved into a scrolling panel. From then on, ZoomSource, GetImageDisplayRectangle and the
' Paint handler must agree on one display rectangle, because the mouse handlers convert screen
' points to image points through that same rectangle. The field _zoomManuelSource is shared: zero
' means the photo is fitted to the panel, and any other value is a zoom set with the mouse wheel.
' Rotation changes are debounced by a timer and reapplied to the last raw photo. Releasing a
' handle validates, saves and recomputes the warped board and its frames.
Imports System.ComponentModel
Imports Femto.Module_Main
Imports OpenCvSharp.Extensions

Partial Public Class frmWarpCalibrationV2
    Inherits Form

    ' --- Logique métier de la calibration de la caméra et du plateau de jeu ---

    ' --- Variables d'état ---

    ' --- Marge (en pixels écran) du bord visible du canevas dans lequel l'éditeur défile automatiquement quand une poignée y est ramenée
    ' --- Vitesse (en pixels écran par mouvement de la souris) du défilement automatique

    ' --- Conteneur qui CADRE la photo source et permet de la faire défiler avec les barres
    ' de défilement et à la molette quand elle s'affiche plus grande que le canevas. ---

    ' --- Marge autour de la photo réservée au cours du défilement, pour que les
    ' poignées posées loin des bords restent toujours accessibles. ---

    ' --- Largeur et hauteur (en pixels) de la photo source telle que les rectangles
    ' du profil y sont placés : la comparaison avec la résolution de la
    ' photo actuelle rend immédiatement visible un changement de définition. ---

    ' --- Facteur (> 1) d'agrandissement (ou de réduction, 1 / facteur)
    ' de la photo source par cran de molette ---
    ' --- Zoom manuel réglé à la molette (0 = zoom AUTOMATIQUE : la photo
    ' s'ajuste pleinement au canevas) ---
    ' --- Chemin de la dernière photo brute prise, conservé pour relire l'image à sa nouvelle
    ' rotation quand l'opérateur change le sens de la prise de vue ---
    ' --- Vrai pendant que la case « rotation » des réglages est réécrite par programme
    ' (configuration, affichage du profil, normalisation de l'angle) : évite
    ' l'aller-retour avec le gestionnaire ValueChanged de la case. ---
    ' --- Temporisation (ms) entre un clic sur un bouton ROTATION et la relecture de la
    ' photo : permet de cliquer plusieurs fois sans relecture intempestive de l'image ---
    ' --- Écart de rotation (en degrés) en deçà duquel les rectangles sont reportés
    ' sur la photo tournée ---
    ' --- Temporisation (ms) de l'application de la rotation : chaque clic sur « - »/« + »
    ' relance le compte à rebours, ce qui agrège une rafale de clics en une seule relecture ---
    ' --- Durée d'affichage (ms) de la bulle rappelant ce qu'il faut cliquer dans l'image de DROITE
    ' quand un mode de calibration est actif et que l'opérateur clique l'image de GAUCHE ---

    Private Sub CentrerPhotoSource()
        ' Runs only once the scrolling panel exists and a photo is loaded. When the picture box
        ' fits inside the visible area on an axis, the displayed photo is centred on that axis.
        ' Otherwise the current scroll offset is kept, so scrolling is not reset.
        If _pnlDefilementSource IsNot Nothing AndAlso picSource.Image IsNot Nothing Then
            Dim pnl As Panel = _pnlDefilementSource
            Dim zoom As Single = ZoomSource()
            ' The zoomed size is rounded up, so centring never leaves a fractional pixel of photo
            ' hidden.
            Dim largeurAffichee As Integer = CInt(Math.Ceiling(picSource.Image.Width * zoom))
            Dim hauteurAffichee As Integer = CInt(Math.Ceiling(picSource.Image.Height * zoom))
            Dim largeurVisible As Integer = pnl.ClientSize.Width
            Dim hauteurVisible As Integer = pnl.ClientSize.Height
            ' Example: visible width 800, displayed width 600, picture box width 600 gives
            ' Min(100, 200) = 100. The outer Max keeps the offset at zero or more, and the inner
            ' Min keeps the picture box's right edge inside the visible area.
            Dim gauche As Integer = If(picSource.Width <= largeurVisible, Math.Max(0, Math.Min((largeurVisible - largeurAffichee) \ 2, largeurVisible - picSource.Width)), pnl.AutoScrollPosition.X)
            Dim haut As Integer = If(picSource.Height <= hauteurVisible, Math.Max(0, Math.Min((hauteurVisible - hauteurAffichee) \ 2, hauteurVisible - picSource.Height)), pnl.AutoScrollPosition.Y)
            ' Location is only written when it changes, which avoids a layout pass and repaint on
            ' every call.
            If picSource.Left <> gauche OrElse picSource.Top <> haut Then
                picSource.Location = New Point(gauche, haut)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns 1 before a photo or the scrolling panel exists. Otherwise it returns the manual
    ''' wheel zoom when one is set (greater than zero), or the fit-to-panel zoom.
    ''' </summary>
    Private Function ZoomSource() As Single
        Dim zoom As Single
        If _pnlDefilementSource Is Nothing OrElse picSource.Image Is Nothing Then
            zoom = 1.0F
        ElseIf _zoomManuelSource > 0.0F Then
            zoom = _zoomManuelSource
        Else
            zoom = ZoomAutomatiqueSource()
        End If
        Return zoom
    End Function

    ''' <summary>
    ''' Computes the scale at which the larger of the current photo and the profile's reference
    ''' size, plus the handle margin, fits in the panel on both axes.
    ''' </summary>
    Private Function ZoomAutomatiqueSource() As Single
        Dim zoom As Single
        If _pnlDefilementSource Is Nothing OrElse picSource.Image Is Nothing Then
            zoom = 1.0F
        Else
            ' Using the profile's size as well as the photo's size keeps room for handles placed
            ' on a larger reference photo, so they stay reachable after a resolution change.
            Dim largeurRequise As Integer = Math.Max(picSource.Image.Width, _largeurSourceProfil) + MargeCanevasPoignees
            Dim hauteurRequise As Integer = Math.Max(picSource.Image.Height, _hauteurSourceProfil) + MargeCanevasPoignees
            ' The room for both scrollbars and a few pixels of border is subtracted whether or not
            ' the bars are shown. This keeps the fitted photo from triggering the scrollbars it
            ' would then have to make room for.
            Dim largeurDispo As Integer = _pnlDefilementSource.Width - SystemInformation.VerticalScrollBarWidth - 4
            Dim hauteurDispo As Integer = _pnlDefilementSource.Height - SystemInformation.HorizontalScrollBarHeight - 4
            ' A panel smaller than 50 pixels (for example while the form is being laid out or
            ' minimised) or a zero required size falls back to 1, so no division by zero and no
            ' tiny zoom is ever produced.
            If largeurDispo < 50 OrElse hauteurDispo < 50 OrElse largeurRequise <= 0 OrElse hauteurRequise <= 0 Then
                zoom = 1.0F
            Else
                ' Example: 979 pixels of available width for a required width of 1958 gives 0.5.
                ' The smaller of the two axis ratios wins, and the result is clamped to the range
                ' 0.05 to 8.
                zoom = Math.Max(0.05F, Math.Min(8.0F, Math.Min(CSng(largeurDispo) / CSng(largeurRequise), CSng(hauteurDispo) / CSng(hauteurRequise))))
            End If
        End If
        Return zoom
    End Function

    ''' <summary>
    ''' Zooms only while Ctrl is held, by one wheel factor per notch. The zoom is anchored so the
    ''' photo point under the cursor stays under the cursor.
    ''' </summary>
    Private Sub picSource_MouseWheel(sender As Object, e As MouseEventArgs) Handles picSource.MouseWheel
        If _pnlDefilementSource IsNot Nothing AndAlso picSource.Image IsNot Nothing AndAlso (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            ' Marking the event handled stops the scrolling panel from also scrolling on this same
            ' notch.
            Dim args As HandledMouseEventArgs = TryCast(e, HandledMouseEventArgs)
            If args IsNot Nothing Then
                args.Handled = True
            End If
            Dim zoomActuel As Single = ZoomSource()
            ' Only the sign of Delta is used, so a high-resolution wheel that sends small deltas
            ' still zooms by a whole factor.
            Dim nouveauZoom As Single = If(e.Delta > 0, zoomActuel * FacteurZoomMolette, zoomActuel / FacteurZoomMolette)
            Dim zoomAuto As Single = ZoomAutomatiqueSource()
            ' Zooming out to within 1 % of the fitted zoom, or below it, switches back to
            ' automatic mode (sentinel 0). This makes the fitted view the minimum, and it then
            ' follows panel resizes again.
            If nouveauZoom <= zoomAuto * 1.01F Then
                _zoomManuelSource = 0.0F
                nouveauZoom = zoomAuto
            Else
                nouveauZoom = Math.Min(8.0F, nouveauZoom)
                _zoomManuelSource = nouveauZoom
            End If
            Dim pnl As Panel = _pnlDefilementSource
            ' AutoScrollPosition reads back as negative offsets, so it is negated here to get the
            ' scrolled distance.
            Dim defilX As Integer = -pnl.AutoScrollPosition.X
            Dim defilY As Integer = -pnl.AutoScrollPosition.Y
            Dim decalageX As Integer = e.X - defilX
            Dim decalageY As Integer = e.Y - defilY
            ' e.X is in picture-box (content) coordinates. Example: cursor at content X 400 with
            ' scroll 100 is 300 pixels into the view; with a ratio of 1.25 the point moves to 500,
            ' so the new scroll is 500 - 300 = 200.
            Dim rapport As Single = nouveauZoom / zoomActuel
            AjusterCanevasSource()
            ' Scrolling is set after AjusterCanevasSource has resized the canvas, because the
            ' panel can only scroll as far as the new content allows. AutoScrollPosition is
            ' written as positive values.
            pnl.AutoScrollPosition = New Point(Math.Max(0, CInt(e.X * rapport) - decalageX), Math.Max(0, CInt(e.Y * rapport) - decalageY))
            AfficherStatut(String.Format("Zoom photo : {0:0} %{1} — ", nouveauZoom * 100.0F, If(_zoomManuelSource = 0.0F, " (automatique)", "")) & "Ctrl + molette pour zoomer, double-clic pour revenir à l'ajustement automatique.")
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking returns to the fitted zoom and the top-left scroll position. The click that
    ''' ends a handle drag is ignored so it does not reset the view.
    ''' </summary>
    Private Sub picSource_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles picSource.MouseDoubleClick
        If _pnlDefilementSource IsNot Nothing AndAlso Not _dragging Then
            _zoomManuelSource = 0.0F
            AjusterCanevasSource()
            _pnlDefilementSource.AutoScrollPosition = New Point(0, 0)
            AfficherStatut(String.Format("Zoom photo : {0:0} % (automatique).", ZoomSource() * 100.0F))
        End If
    End Sub

    ''' <summary>
    ''' Only the automatic zoom depends on the panel size, so a manual zoom is left as it is when
    ''' the panel is resized.
    ''' </summary>
    Private Sub pnlDefilementSource_Resize(sender As Object, e As EventArgs)
        If _zoomManuelSource = 0.0F Then
            AjusterCanevasSource()
        End If
    End Sub

    ''' <summary>
    ''' Reports, in the status line only, when the profile's reference resolution is known (both
    ''' sides greater than zero) and differs from the loaded photo. Example: rectangles placed on
    ''' 1920 x 1080 while the photo is 1280 x 720.
    ''' </summary>
    Private Sub AvertirResolutionDifferente()
        If picSource.Image IsNot Nothing AndAlso _largeurSourceProfil > 0 AndAlso _hauteurSourceProfil > 0 Then
            If _largeurSourceProfil <> picSource.Image.Width OrElse _hauteurSourceProfil <> picSource.Image.Height Then
                Dim message As String = String.Format("Rectangles placés sur une photo {0} x {1}, ", _largeurSourceProfil, _hauteurSourceProfil) & String.Format("photo actuelle {0} x {1} : ", picSource.Image.Width, picSource.Image.Height) & "faites défiler et ramenez les poignées sur le plateau."
                AfficherStatut(message)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the rotation box to whole degrees in steps of 1. The guard flag keeps the property
    ''' changes from reaching the ValueChanged handler.
    ''' </summary>
    Private Sub ConfigurerCompteurRotation()
        _majReglagesWarp = True
        Try
            Dim pas As Integer = 1
            nudRotation.DecimalPlaces = 0
            nudRotation.Increment = pas
            ' Allowing one step below zero and up to 360 lets the arrows step past either end.
            ' ValueChanged then passes the value through WarpCalibration.NormaliserAngle and
            ' writes back the result when it differs.
            nudRotation.Minimum = -pas
            nudRotation.Maximum = 360
            ' Mono lays the box's text over its whole width, under the arrows, which then hide
            ' the right-aligned digits; brought to the front, the text keeps only the width left
            ' of the arrows.
            If Environment.OSVersion.Platform <> PlatformID.Win32NT Then nudRotation.Controls.OfType(Of TextBox)().First().BringToFront()
        Finally
            _majReglagesWarp = False
        End Try
    End Sub

    ''' <summary>
    ''' Shows the calibration's normalised rotation without triggering a rotation.
    ''' ConfigurerCompteurRotation must run first so the range accepts the value.
    ''' </summary>
    Private Sub AfficherReglagesWarp()
        _majReglagesWarp = True
        Try
            nudRotation.Value = _warpCalibration.RotationSourceNormalisee()
        Finally
            _majReglagesWarp = False
        End Try
    End Sub

    ''' <summary>
    ''' Normalises the typed or stepped value, then debounces: each change restarts one shared
    ''' timer, so a burst of clicks leads to a single AppliquerRotation with the final value.
    ''' </summary>
    Private Sub nudRotation_ValueChanged(sender As Object, e As EventArgs) Handles nudRotation.ValueChanged
        If Not _majReglagesWarp Then
            Dim valeur As Integer = CInt(nudRotation.Value)
            ' The write-back below is guarded, so the corrected value does not raise this handler
            ' again and restart the timer a second time.
            Dim angle As Integer = WarpCalibration.NormaliserAngle(valeur)
            If angle <> valeur Then
                _majReglagesWarp = True
                Try
                    nudRotation.Value = angle
                Finally
                    _majReglagesWarp = False
                End Try
            End If
            ' The timer is created once, on first use, with a single Tick handler. Creating it
            ' again would attach duplicate handlers.
            If _timerRotation Is Nothing Then
                _timerRotation = New Timer() With {.Interval = DelaiApplicationRotationMs}
                ' The timer is stopped before applying the rotation so it fires only once per
                ' burst. The box is read again at tick time, so the latest value wins.
                AddHandler _timerRotation.Tick, Sub(s As Object, ev As EventArgs)
                                                    _timerRotation.Stop()
                                                    AppliquerRotation(WarpCalibration.NormaliserAngle(CInt(nudRotation.Value)))
                                                End Sub
            End If
            ' Stop then Start resets the countdown to the full delay.
            _timerRotation.Stop()
            _timerRotation.Start()
            AfficherStatut(String.Format("Rotation de la photo : {0}°…", angle))
        End If
    End Sub

    ''' <summary>
    ''' Returns the shortest angular distance, from 0 to 180. Example: 350 and 10 give |340| mod 360
    ''' = 340, then Min(340, 20) = 20.
    ''' </summary>
    Private Shared Function EcartAngles(premierAngle As Integer, secondAngle As Integer) As Integer
        Dim ecart As Integer = Math.Abs(premierAngle - secondAngle) Mod 360
        Return Math.Min(ecart, 360 - ecart)
    End Function

    ''' <summary>
    ''' Does nothing when the angle is unchanged. Otherwise it may carry the rectangles over to the
    ''' rotated photo, stores and saves the rotation, reloads the last raw photo at the new angle,
    ''' and recomputes the warped board.
    ''' </summary>
    Private Sub AppliquerRotation(nouvelleRotation As Integer)
        Dim rotationActuelle As Integer = _warpCalibration.RotationSourceNormalisee()
        If nouvelleRotation <> rotationActuelle Then
            ' The raw photo is re-read only when a path was kept and ModuleCapture reports it
            ' available. The same flag decides both the rectangle carry-over and the reload below.
            Dim photoRelisible As Boolean = Not String.IsNullOrEmpty(_dernierePhotoBrute) AndAlso ModuleCapture.PhotoDisponible(_dernierePhotoBrute)
            Dim rectanglesReportes As Boolean = False
            ' Rectangles are carried over only for rotations smaller than the threshold; larger
            ' turns leave them for the operator to check. Example: 350 to 10 counts as 20 degrees.
            If photoRelisible AndAlso EcartAngles(rotationActuelle, nouvelleRotation) < EcartRotationRectanglesSuivisMax Then
                Try
                    ' The dimensions of the photo read back from the kept raw path are the ones
                    ' passed to the rectangle carry-over.
                    Using photo As Bitmap = ModuleCapture.OuvrirPhoto(_dernierePhotoBrute)
                        rectanglesReportes = _warpCalibration.ReporterRectanglesSourceSurRotation(photo.Width, photo.Height, rotationActuelle, nouvelleRotation)
                    End Using
                Catch ex As Exception
                    ' Any failure to open or carry over is treated as "not carried over". The
                    ' rotation itself is still applied below.
                    rectanglesReportes = False
                End Try
            End If
            ' The rotation is stored whether or not the rectangles followed.
            _warpCalibration.SourceRotation = nouvelleRotation
            ' After a carry-over, the reference size is taken from the calibration, so the
            ' resolution warning compares against the rectangles' new frame.
            If rectanglesReportes Then
                _largeurSourceProfil = _warpCalibration.SourceWidth
                _hauteurSourceProfil = _warpCalibration.SourceHeight
            End If
            ' The save follows the rotation change and comes before the photo reload, so the
            ' stored rotation is written even if the reload fails.
            _warpCalibration.AutoSaveCalibration()
            If photoRelisible Then
                Try
                    ' A failed reload only shows a message; the rotation stays applied and saved.
                    AfficherPhotoSource(_dernierePhotoBrute)
                Catch ex As Exception
                    AfficherStatut("Photo non relue : " & ex.Message)
                End Try
            End If
            UpdateWarp()
            If rectanglesReportes Then
                AfficherStatut(String.Format("Rotation de la photo : {0}° (enregistrée). ", nouvelleRotation) & "Rectangles GAUCHE et DROITE tournés avec la photo : vérifiez-les, puis les cadres.")
            Else
                AfficherStatut(String.Format("Rotation de la photo : {0}° (enregistrée). ", nouvelleRotation) & "Vérifiez la position des rectangles GAUCHE et DROITE sur la photo.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The order matters. The window is fitted to the screen and the scrolling panel installed
    ''' before anything reads _pnlDefilementSource. The profile is loaded before its reference size
    ''' is memorised and before the editor is built on it. The rotation box is configured before it
    ''' is filled.
    ''' </summary>
    Private Sub frmWarpCalibrationV2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LimiterFenetreAEcran()
        InstallerDefilementSource()
        InstallerEtapes()
        AddHandler Panel4.Resize, AddressOf RedisposerPanel4
        AddHandler TableLayoutPanel3.SizeChanged, AddressOf RedisposerTableau3
        AlignerBoutonVerification()
        Text = "Étalonnage du plateau — " & My.Application.Info.Version.ToString()
        Dim cheminProfil As String = CalibrationProfileStore.GetCurrentProfilePath()
        If IO.File.Exists(cheminProfil) Then
            ' A profile that fails to load is reset. A missing profile file leaves the calibration
            ' as constructed.
            If _warpCalibration.LoadModel(cheminProfil) Then
                _WarpChecker = _warpCalibration.Checker
                ModuleCapture.ConfigurerDepuisProfil(_warpCalibration)
            Else
                _warpCalibration.Reset()
            End If
        End If
        ' Called after loading or resetting, so the reference size matches the profile actually in
        ' use.
        MemoriserTailleSourceProfil()
        _WarpEditor = New WarpEditorV2(_warpCalibration)
        _WarpEditor.Active = True
        RafraichirBoutonsCouleurs()
        ConfigurerCompteurRotation()
        AfficherReglagesWarp()
        AjouterCasePlateauAvecLogo()
        txtAdresse.Text = _warpCalibration.CameraIpWebcamUrl
        AjouterRechercheCamera()
        DisposerOutilsEtapes()
        AppliquerVisibiliteOutils(1)
        ' Subscribes to camera address changes from ModuleCapture.
        AddHandler ModuleCapture.AdressesCameraChangees, AddressOf ModuleCapture_AdressesCameraChangees
        RefreshWarp()
        picSource.Invalidate()
        picWarp.Invalidate()
        ' A profile whose source rectangles were never validated asks the operator to place them
        ' again.
        If _warpCalibration.SourceBoardCalibrated Then
            AfficherStatut("Profil d'étalonnage chargé.")
        Else
            AfficherStatut("Ancien profil chargé : replacez les deux rectangles sur la photo source.")
        End If
    End Sub

    ' Fenêtre affichée : l'assistant entre à l'étape 1 (Caméra) et prend une première photo.
    Private Sub frmWarpCalibrationV2_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        AllerEtape(EtapeCamera, False)
        PrendrePhotoParClic()
    End Sub

    ''' <summary>
    ''' In the Normal window state, shrinks the window to the working area of its screen and then
    ''' moves it so it lies wholly inside. Example: a window 1400 wide at Left 600 on a 1366-wide
    ''' area starting at 0 becomes 1366 wide at X = Max(0, Min(600, 0)) = 0.
    ''' </summary>
    Private Sub LimiterFenetreAEcran()
        If Me.WindowState = FormWindowState.Normal Then
            Dim zone As Rectangle = Screen.FromControl(Me).WorkingArea
            Dim largeur As Integer = Math.Min(Me.Width, zone.Width)
            Dim hauteur As Integer = Math.Min(Me.Height, zone.Height)
            If largeur <> Me.Width OrElse hauteur <> Me.Height Then
                Me.Size = New Size(largeur, hauteur)
                Dim x As Integer = Math.Max(zone.Left, Math.Min(Me.Left, zone.Right - largeur))
                Dim y As Integer = Math.Max(zone.Top, Math.Min(Me.Top, zone.Bottom - hauteur))
                Me.Location = New Point(x, y)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Wraps picSource in an auto-scrolling panel that takes its place, layout properties and
    ''' z-order. The picture box can then be made larger than the view and scrolled. The null check
    ''' makes a second call a no-op.
    ''' </summary>
    Private Sub InstallerDefilementSource()
        If _pnlDefilementSource Is Nothing Then
            Dim parent As Control = picSource.Parent
            If parent IsNot Nothing Then
                Dim taille As Size = picSource.Size
                Dim panneau As Panel
                ' A freely placed picture box may extend past its parent; the panel is trimmed to
                ' the parent's remaining client area, but only when more than 50 pixels remain on
                ' that axis.
                If picSource.Dock = DockStyle.None AndAlso Not TypeOf parent Is TableLayoutPanel Then
                    Dim largeurDispo As Integer = parent.ClientSize.Width - picSource.Left
                    Dim hauteurDispo As Integer = parent.ClientSize.Height - picSource.Top
                    If largeurDispo > 50 Then
                        taille.Width = Math.Min(taille.Width, largeurDispo)
                    End If
                    If hauteurDispo > 50 Then
                        taille.Height = Math.Min(taille.Height, hauteurDispo)
                    End If
                End If
                panneau = New Panel() With {
                    .Name = "pnlDefilementSource",
                    .AutoScroll = True,
                    .AutoSize = False,
                    .Location = picSource.Location,
                    .Size = taille,
                    .Dock = picSource.Dock,
                    .Anchor = picSource.Anchor,
                    .Margin = picSource.Margin,
                    .BorderStyle = picSource.BorderStyle,
                    .BackColor = picSource.BackColor
                }
                ' Layout is suspended during the swap and always resumed by the Finally, even if a
                ' step throws.
                parent.SuspendLayout()
                Try
                    Dim tableau As TableLayoutPanel = TryCast(parent, TableLayoutPanel)
                    If tableau IsNot Nothing Then
                        Dim cellule As TableLayoutPanelCellPosition = tableau.GetPositionFromControl(picSource)
                        Dim colonnes As Integer = tableau.GetColumnSpan(picSource)
                        Dim lignes As Integer = tableau.GetRowSpan(picSource)
                        ' In a TableLayoutPanel, the cell and both spans are read before removal,
                        ' because they are lost once the picture box leaves the table.
                        tableau.Controls.Remove(picSource)
                        tableau.Controls.Add(panneau, cellule.Column, cellule.Row)
                        tableau.SetColumnSpan(panneau, colonnes)
                        tableau.SetRowSpan(panneau, lignes)
                    Else
                        Dim index As Integer = parent.Controls.GetChildIndex(picSource)
                        parent.Controls.Remove(picSource)
                        parent.Controls.Add(panneau)
                        ' For other parents, the child index is restored so the panel keeps the
                        ' picture box's docking order and z-order.
                        parent.Controls.SetChildIndex(panneau, index)
                    End If
                    ' Inside the panel, the picture box is undocked at the origin with no margin
                    ' or border, so its size and location alone set the scrollable area and the
                    ' centring offsets.
                    picSource.Dock = DockStyle.None
                    picSource.Anchor = AnchorStyles.Top Or AnchorStyles.Left
                    picSource.Margin = Padding.Empty
                    picSource.BorderStyle = BorderStyle.None
                    picSource.Location = New Point(0, 0)
                    ' Mono draws no part of the picture box when it shows a 24-bit photo larger than
                    ' itself unscaled (Normal), so there it fits the photo (Zoom) before Paint redraws it.
                    picSource.SizeMode = If(Environment.OSVersion.Platform = PlatformID.Win32NT, PictureBoxSizeMode.Normal, PictureBoxSizeMode.Zoom)
                    panneau.Controls.Add(picSource)
                Finally
                    parent.ResumeLayout(True)
                End Try
                ' Stored only after the swap has completed, and the Resize handler is attached
                ' then.
                _pnlDefilementSource = panneau
                AddHandler panneau.Resize, AddressOf pnlDefilementSource_Resize
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scrolls one fixed step when a dragged point, in photo (content) coordinates, comes within
    ''' the margin of a visible edge. Called on every mouse move, so holding a handle near the edge
    ''' keeps scrolling.
    ''' </summary>
    Private Sub DefilerSiPresDuBord(positionDansPhoto As Point)
        Dim pnl As Panel = _pnlDefilementSource
        If pnl IsNot Nothing Then
            Dim defilX As Integer = -pnl.AutoScrollPosition.X
            Dim defilY As Integer = -pnl.AutoScrollPosition.Y
            Dim xVisible As Integer = positionDansPhoto.X - defilX
            Dim yVisible As Integer = positionDansPhoto.Y - defilY
            Dim pasX As Integer = 0
            Dim pasY As Integer = 0
            ' Example: with scroll 200 and the handle at content X 210, the visible X is 10; if
            ' that is under the margin, the view scrolls left one step.
            If xVisible < MargeDefilementAutomatique Then
                pasX = -PasDefilementAutomatique
            ElseIf xVisible > pnl.ClientSize.Width - MargeDefilementAutomatique Then
                pasX = PasDefilementAutomatique
            End If
            If yVisible < MargeDefilementAutomatique Then
                pasY = -PasDefilementAutomatique
            ElseIf yVisible > pnl.ClientSize.Height - MargeDefilementAutomatique Then
                pasY = PasDefilementAutomatique
            End If
            If pasX <> 0 OrElse pasY <> 0 Then
                ' Clamped at zero on the low side. The panel itself limits scrolling beyond the
                ' content on the high side.
                pnl.AutoScrollPosition = New Point(Math.Max(0, defilX + pasX), Math.Max(0, defilY + pasY))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Once the panel exists, the photo is redrawn at the zoomed rectangle with smooth filtering,
    ''' over whatever the picture box drew in its own size mode. The editor's rectangles are then
    ''' drawn with that same rectangle, so handles line up with the photo.
    ''' </summary>
    Private Sub picSource_Paint(sender As Object, e As PaintEventArgs) Handles picSource.Paint
        If _pnlDefilementSource IsNot Nothing AndAlso picSource.Image IsNot Nothing Then
            e.Graphics.Clear(picSource.BackColor)
            e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            e.Graphics.DrawImage(picSource.Image, GetImageDisplayRectangle(picSource))
        End If
        ' The source rectangles are drawn only while the editor is active and the current step
        ' shows them.
        If _WarpEditor IsNot Nothing AndAlso _WarpEditor.Active AndAlso RectanglesSourceVisibles() Then
            Dim zoneImage As RectangleF = GetImageDisplayRectangle(picSource)
            _WarpEditor.DrawWarpCalibration(e.Graphics, zoneImage)
        End If
    End Sub

    ''' <summary>
    ''' The warped board is redrawn only when magnified. Otherwise the picture box's own drawing is
    ''' kept. The scrollbars are updated on every paint, before the overlays.
    ''' </summary>
    Private Sub picWarp_Paint(sender As Object, e As PaintEventArgs) Handles picWarp.Paint
        If _zoomWarp > 1.0F AndAlso picWarp.Image IsNot Nothing Then
            e.Graphics.Clear(picWarp.BackColor)
            e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            e.Graphics.DrawImage(picWarp.Image, GetImageDisplayRectangle(picWarp))
        End If
        MettreAJourAscenseursWarp()
        If _WarpEditor IsNot Nothing AndAlso _WarpEditor.Active Then
            Dim zoneImage As RectangleF = GetImageDisplayRectangle(picWarp)
            _WarpEditor.DrawBoardCalibration(e.Graphics, zoneImage)
        End If
        If picWarp.Image IsNot Nothing Then
            DessinerCadresZones(e.Graphics, GetImageDisplayRectangle(picWarp))
        End If
    End Sub

    ''' <summary>
    ''' While dragging, converts the cursor to image coordinates with the same display rectangle
    ''' used for painting, so the handle follows the cursor at any zoom.
    ''' </summary>
    Private Sub picSource_MouseMove(sender As Object, e As MouseEventArgs) Handles picSource.MouseMove
        If _dragging Then
            Dim zoneImage As RectangleF = GetImageDisplayRectangle(picSource)
            Dim pointImage As PointF = _WarpEditor.ScreenToImage(e.Location, zoneImage)
            _WarpEditor.MoveSourceHandle(_dragHandle, pointImage)
            ' e.Location is in content coordinates, which is what DefilerSiPresDuBord expects.
            DefilerSiPresDuBord(e.Location)
            picSource.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Builds the phrase telling the operator what to click for each colour-calibration mode. Modes
    ''' with no target, including Aucun, give an empty string.
    ''' </summary>
    Private Function CibleDuMode(mode As CheckerCalibrationMode) As String
        Dim cible As String
        Select Case mode
            Case CheckerCalibrationMode.Joueur1
                cible = "sur une dame claire (Joueur 1)"
            Case CheckerCalibrationMode.Joueur2
                cible = "sur une dame foncée (Joueur 2)"
            Case CheckerCalibrationMode.Dice1, CheckerCalibrationMode.Dice2
                cible = "sur un dé"
            Case CheckerCalibrationMode.Cube
                cible = "sur le videau"
            Case CheckerCalibrationMode.FlecheClaire
                cible = "sur une flèche claire"
            Case CheckerCalibrationMode.FlecheSombre
                cible = "sur une flèche sombre"
            Case CheckerCalibrationMode.Fond
                cible = "sur le fond du plateau"
            Case CheckerCalibrationMode.Bordure
                cible = "sur la bordure de la mallette"
            Case Else
                cible = ""
        End Select
        Return cible
    End Function

    ''' <summary>
    ''' Shows the reminder both in the status line (on one line) and as a tooltip near the click,
    ''' offset 12 pixels so the cursor does not cover it.
    ''' </summary>
    Private Sub SignalerClicImageGauche(position As Point)
        Dim message As String = String.Format("Cliquez {0} dans l'image de DROITE (le plateau redressé).", CibleDuMode(_checkerMode)) & vbCrLf & "L'image de gauche sert seulement à placer les rectangles du plateau."
        AfficherStatut(message.Replace(vbCrLf, " "))
        ' Hiding first lets each new click reposition the bubble and restart its display time.
        _bulleImageGauche.Hide(picSource)
        _bulleImageGauche.Show(message, picSource, position.X + 12, position.Y + 12, DureeBulleImageGaucheMs)
    End Sub

    ''' <summary>
    ''' Priority order: an active colour-calibration mode captures left clicks; otherwise a left
    ''' click takes a photo when the rectangles are hidden; otherwise the click is hit-tested
    ''' against the handles.
    ''' </summary>
    Private Sub picSource_MouseDown(sender As Object, e As MouseEventArgs) Handles picSource.MouseDown
        If _checkerMode <> CheckerCalibrationMode.Aucun AndAlso e.Button = MouseButtons.Left Then
            SignalerClicImageGauche(e.Location)
            Return
        End If
        If Not RectanglesSourceVisibles() Then
            If e.Button = MouseButtons.Left AndAlso PhotoParClicALEtape() Then
                PrendrePhotoParClic()
                Return
            End If
        Else
            Dim zoneImage As RectangleF = GetImageDisplayRectangle(picSource)
            ' HitTest returns a negative index when no handle is under the cursor.
            _dragHandle = _WarpEditor.HitTest(e.Location, zoneImage)
            If _dragHandle >= 0 Then
                _dragging = True
                picSource.Cursor = Cursors.SizeAll
                _WarpEditor.PoigneeSelectionnee = _dragHandle
                _cadreSelectionne = -1
                picWarp.Invalidate()
                ' Focus is cleared from any control, and the frame selection on the right image is
                ' dropped, so only the grabbed handle is selected.
                Me.ActiveControl = Nothing
                AfficherEtatPoigneeSource()
            ElseIf _WarpEditor.PoigneeSelectionnee >= 0 Then
                _WarpEditor.PoigneeSelectionnee = -1
                AfficherStatut("Poignée désélectionnée.")
            ElseIf e.Button = MouseButtons.Left AndAlso PhotoParClicALEtape() Then
                PrendrePhotoParClic()
            End If
            picSource.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Ending a drag validates the whole source calibration. When it is invalid, the moved handle
    ''' stays where it is, but the calibrated flag is not set and nothing is saved.
    ''' </summary>
    Private Sub picSource_MouseUp(sender As Object, e As MouseEventArgs) Handles picSource.MouseUp
        If _dragging Then
            _dragging = False
            _dragHandle = -1
            picSource.Cursor = Cursors.Default
            AfficherEtatPoigneeSource()
            Dim message As String = ""
            If Not _warpCalibration.ValidateSourceBoardCalibration(message) Then
                AfficherStatut("Étalonnage invalide : " & message)
                MessageBox.Show(message, "Étalonnage du plateau", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                picSource.Invalidate()
                Return
            End If
            ' The flag is set before the save so the stored profile records the validated state.
            _warpCalibration.SourceBoardCalibrated = True
            _warpCalibration.AutoSaveCalibration()
            UpdateWarp()
            ' Frame alignment runs after UpdateWarp because it analyses the freshly warped board.
            CalerCadresApresRectangles()
            RafraichirNumerosEtapes()
        End If
    End Sub

    ''' <summary>
    ''' Aligns the yellow frames to the checkers detected in the last zone results. It runs at most
    ''' two correct-and-save passes, then a final analysis for the summary.
    ''' </summary>
    Private Sub CalerCadresApresRectangles()
        If picSource.Image IsNot Nothing AndAlso CadresActifs() Then
            Try
                Dim corrections As Integer = 0
                Dim resultat As ControleCadres.Resultat = Nothing
                Dim resultatFinal As ControleCadres.Resultat
                ' A second pass lets corrections made in the first be checked and refined; the
                ' loop stops early when no correction is possible.
                For passe As Integer = 1 To 2
                    resultat = ControleCadres.Analyser(_warpCalibration, _derniersResultatsZones)
                    ' Fewer than three frames with a level of zero or more is too little evidence,
                    ' so the method stops without correcting. Corrections already saved in an
                    ' earlier pass are kept.
                    If resultat.Cadres.Where(Function(cadre) cadre.Niveau >= 0).Count() < 3 Then
                        AfficherStatut("Rectangles enregistrés. Cadres jaunes non calés : trop peu de dames vues — posez les dames en position de départ, reprenez une photo, puis cliquez sur « Vérification ».")
                        Return
                    End If
                    If Not resultat.CorrectionPossible Then
                        Exit For
                    End If
                    corrections += ControleCadres.AppliquerCorrections(_warpCalibration, resultat)
                    _warpCalibration.AutoSaveCalibration()
                    UpdateWarp()
                Next
                ' The final analysis is made on the corrected calibration so the summary reflects
                ' the saved state.
                resultatFinal = ControleCadres.Analyser(_warpCalibration, _derniersResultatsZones)
                picWarp.Invalidate()
                AfficherStatut(If(corrections > 0, String.Format("Rectangles enregistrés, cadres jaunes calés sur les dames ({0} correction(s)) — ", corrections), "Rectangles enregistrés, cadres jaunes déjà justes — ") & ControleCadres.Synthese(resultatFinal))
            Catch ex As Exception
                picWarp.Invalidate()
                AfficherStatut("Cadres jaunes non calés : " & ex.Message & " — vérifiez les cadres, puis cliquez sur « Vérification ».")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Single source of the image rectangle used for drawing and for hit-testing. It is empty when
    ''' there is no image.
    ''' </summary>
    Private Function GetImageDisplayRectangle(pb As PictureBox) As RectangleF
        Dim zoneImage As RectangleF
        If pb.Image Is Nothing Then
            zoneImage = RectangleF.Empty
        Else
            ' The zoomed source is placed at the origin, because scrolling moves the picture box
            ' itself inside the panel.
            If pb Is picSource AndAlso _pnlDefilementSource IsNot Nothing Then
                Dim zoom As Single = ZoomSource()
                zoneImage = New RectangleF(0.0F, 0.0F, pb.Image.Width * zoom, pb.Image.Height * zoom)
            ElseIf pb Is picWarp AndAlso _zoomWarp > 1.0F Then
                zoneImage = RectangleVuePlateau()
            Else
                ' Fit-and-centre case. Example: client 800 x 600 with a 1600 x 900 image gives
                ' Min(0.5, 0.667) = 0.5, so 800 x 450 at (0, 75).
                Dim echelle As Single = Math.Min(CSng(pb.ClientSize.Width) / CSng(pb.Image.Width), CSng(pb.ClientSize.Height) / CSng(pb.Image.Height))
                Dim largeur As Single = pb.Image.Width * echelle
                Dim hauteur As Single = pb.Image.Height * echelle
                Dim x As Single = (pb.ClientSize.Width - largeur) / 2.0F
                Dim y As Single = (pb.ClientSize.Height - hauteur) / 2.0F
                zoneImage = New RectangleF(x, y, largeur, hauteur)
            End If
        End If
        Return zoneImage
    End Function

    Private Sub btnTest1_Click(sender As Object, e As EventArgs)
        _warpEngine.DebugHoughLines(DirectCast(picSource.Image, Bitmap))
        If picWarp.Image IsNot Nothing Then
            picWarp.Image.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Saving needs a photo and validated rectangles. The source size is adapted to the current
    ''' photo before the dialog opens.
    ''' </summary>
    Private Sub btnSaveModel_Click(sender As Object, e As EventArgs) Handles btnSaveModel.Click
        If picSource.Image Is Nothing Then
            MessageBox.Show("Prenez d'abord une photo.")
            Return
        End If
        If Not _warpCalibration.SourceBoardCalibrated Then
            MessageBox.Show("Placez d'abord les deux rectangles sur la photo source.", "Étalonnage du plateau", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        _warpCalibration.AdapterTailleSource(picSource.Image.Width, picSource.Image.Height)
        Using dlg As New SaveFileDialog()
            dlg.Title = "Enregistrer un profil d'étalonnage"
            dlg.InitialDirectory = CalibrationProfileStore.GetProfileDirectory()
            dlg.Filter = "Profil d'étalonnage (*.json)|*.json"
            dlg.DefaultExt = "json"
            dlg.AddExtension = True
            dlg.FileName = IO.Path.GetFileName(CalibrationProfileStore.GetCurrentProfilePath())
            ' The built-in overwrite prompt is off; the loop below asks instead and reopens the
            ' dialog when the operator declines.
            dlg.OverwritePrompt = False
            Do
                If dlg.ShowDialog() <> DialogResult.OK Then
                    Return
                End If
                ' Exits the loop for a new file, or when replacement is confirmed with Yes.
                If Not IO.File.Exists(dlg.FileName) OrElse MessageBox.Show(String.Format("{0} existe déjà.", IO.Path.GetFileName(dlg.FileName)) & vbCrLf & "Voulez-vous le remplacer ?", "Confirmer l'enregistrement", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                    Exit Do
                End If
                ' After No, the dialog reopens in the chosen folder with the same name so another
                ' can be typed.
                dlg.InitialDirectory = IO.Path.GetDirectoryName(dlg.FileName)
                dlg.FileName = IO.Path.GetFileName(dlg.FileName)
            Loop
            Dim chemin As String = IO.Path.GetFullPath(dlg.FileName)
            Dim ancienNom As String = _warpCalibration.NomModele
            ' The profile name follows the file name, without its extension, and is restored when
            ' SaveModel reports failure.
            _warpCalibration.NomModele = IO.Path.GetFileNameWithoutExtension(chemin)
            If _warpCalibration.SaveModel(chemin) Then
                AfficherStatut("Profil enregistré : " & chemin)
                MessageBox.Show("Profil enregistré :" & vbCrLf & chemin, "Sauvegarde du modèle", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            _warpCalibration.NomModele = ancienNom
            AfficherStatut("Profil NON enregistré : " & chemin)
        End Using
    End Sub
End Class
