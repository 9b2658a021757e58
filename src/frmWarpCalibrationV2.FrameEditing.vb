Option Strict On

Partial Public Class frmWarpCalibrationV2
    Inherits System.Windows.Forms.Form

    ' État du protocole d'étalonnage par photo (verrou, bords, zones logo)

    ''' <summary>
    ''' Zone ou limite de bande videau actuellement réglable à l'étape courante.
    ''' </summary>
    Private Function RectangleEditable(k As Integer) As RectangleF
        If EstLimiteBandeVideau(k) Then
            Dim debut As Double = _warpCalibration.DebutBandeVideau()
            Dim fin As Double = _warpCalibration.XAffichageLimiteBandeVideau()
            ' Spans from the band start to its displayed limit over the full warp height, so the
            ' midpoint of its right edge is the handle.
            Return New RectangleF(CSng(debut), 0, CSng(fin - debut), _warpCalibration.WarpHeight)
        ElseIf EstZoneLogo(k) Then
            ' Logo zones come after the four zone frames: index 4 is logo zone 0.
            Return _warpCalibration.ZoneLogo(k - 4)
        End If
        Return _warpCalibration.CadreZone(k)
    End Function

    ''' <summary>
    ''' Redéfinit le rectangle en cours de réglage (zone, zone logo ou bord de bande videau).
    ''' </summary>
    Private Sub DefinirRectangleEditable(k As Integer, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        If EstLimiteBandeVideau(k) Then
            ' Only the right limit is stored; x1, y1 and y2 are ignored for the band.
            _warpCalibration.DefinirLimiteDroiteBandeVideau(x2)
        ElseIf EstZoneLogo(k) Then
            _warpCalibration.DefinirZoneLogo(k - 4, x1, y1, x2, y2)
        Else
            _warpCalibration.DefinirCadreZone(k, x1, y1, x2, y2)
        End If
    End Sub

    ''' <summary>
    ''' Trace les quatre poignées (milieux des bords du cadre) dans la couleur donnée :
    ''' celle qui est saisie passe en rouge.
    ''' </summary>
    Private Sub DessinerPoignees(g As Drawing.Graphics, rect As RectangleF, k As Integer, c As RectangleF, couleur As Drawing.Color)
        For Each bord In _bords
            Dim milieu As PointF = MilieuBord(c, bord)
            Dim ec As PointF = WarpVersEcran(milieu.X, milieu.Y, rect)
            Dim selectionne As Boolean = (k = _cadreSelectionne AndAlso bord = _bordSelectionne)
            Using brush As New Drawing.SolidBrush(If(selectionne, Drawing.Color.Red, couleur))
                ' 14 × 14 square centred on the edge midpoint.
                g.FillRectangle(brush, ec.X - 7, ec.Y - 7, 14, 14)
            End Using
            g.DrawRectangle(Drawing.Pens.Black, ec.X - 7, ec.Y - 7, 14, 14)
        Next
    End Sub

    ''' <summary>
    ''' Convertit une coordonnée de la photo warpée en point de l'écran.
    ''' </summary>
    Private Function WarpVersEcran(x As Double, y As Double, rect As RectangleF) As PointF
        ' picWarp.Image must be set; the max with 1 only guards a zero-size image. Example: an
        ' 800-pixel-wide warp shown at X 20 over 400 pixels maps x 200 to 20 + 200 × 400 / 800 =
        ' 120.
        Dim warpWidth As Single = Math.Max(1, picWarp.Image.Width)
        Dim warpHeight As Single = Math.Max(1, picWarp.Image.Height)
        Dim res As Double = rect.X + (x * rect.Width / warpWidth)
        Dim res2 As Double = rect.Y + (y * rect.Height / warpHeight)
        Return New PointF(CSng(res), CSng(res2))
    End Function

    ''' <summary>
    ''' Convertit un point de l'écran en point de la photo warpée.
    ''' </summary>
    Private Function EcranVersWarp(p As Point, rect As RectangleF) As PointF
        Dim warpWidth As Single = Math.Max(1, picWarp.Image.Width)
        Dim warpHeight As Single = Math.Max(1, picWarp.Image.Height)
        ' Inverse of WarpVersEcran. A zero-width display rectangle is treated as 1 pixel wide
        ' instead of dividing by zero.
        Dim res As Double = (p.X - rect.X) * warpWidth / Math.Max(1, rect.Width)
        Dim res2 As Double = (p.Y - rect.Y) * warpHeight / Math.Max(1, rect.Height)
        Return New PointF(CSng(res), CSng(res2))
    End Function

    ''' <summary>
    ''' Milieu (centre) d'un bord du cadre (coordonnées de la photo warpée).
    ''' </summary>
    Private Shared Function MilieuBord(r As RectangleF, b As BordCadre) As PointF
        Select Case b
            Case BordCadre.Gauche
                Return New PointF(r.Left, r.Top + r.Height / 2)
            Case BordCadre.Droite
                Return New PointF(r.Right, r.Top + r.Height / 2)
            Case BordCadre.Haut
                Return New PointF(r.Left + r.Width / 2, r.Top)
            Case Else
                Return New PointF(r.Left + r.Width / 2, r.Bottom)
        End Select
    End Function

#Disable Warning CA1510 ' Utilisez ThrowIfNull au lieu de lever explicitement
    ''' <summary>
    ''' Trace les cadres de zones détectées (jaune), les zones logo actives (cyan)
    ''' et la ligne magenta de limite de bande videau. Les quatre poignées (jaunes, ou rouge
    ''' pour celle saisie) permettent de régler chaque cadre par le bord, à l'étape
    ''' où il est réglable.
    ''' </summary>
    Private Sub DessinerCadresZones(g As Drawing.Graphics, rect As RectangleF)
        ' Nothing is drawn when the frames are not active.
        If Not CadresActifs() Then
            Return
        End If
        g.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias
        Using pen As New Drawing.Pen(Drawing.Color.Yellow, 2), penGuide As New Drawing.Pen(Drawing.Color.FromArgb(170, Drawing.Color.Yellow), 1)
            penGuide.DashStyle = Drawing.Drawing2D.DashStyle.Dash
            For k As Integer = 0 To 3
                Dim r As RectangleF = _warpCalibration.CadreZone(k)
                Dim ec1 As PointF = WarpVersEcran(r.Left, r.Top, rect)
                Dim ec2 As PointF = WarpVersEcran(r.Right, r.Bottom, rect)
                g.DrawRectangle(pen, ec1.X, ec1.Y, ec2.X - ec1.X, ec2.Y - ec1.Y)
                For i As Integer = 1 To 5
                    ' Five dashed lines split the frame into six equal columns. Only X of the
                    ' result is used, so Y is passed as 0.
                    Dim ec As PointF = WarpVersEcran(r.Left + r.Width * i / 6, 0, rect)
                    Dim lx As Single = ec.X
                    g.DrawLine(penGuide, lx, ec1.Y, lx, ec2.Y)
                Next
                Dim sommet As Boolean = (k = 0 OrElse k = 2)
                ' Four lines split the frame height into five equal slots.
                Dim pas As Single = r.Height / 5
                For i As Integer = 1 To 4
                    Dim y As Single = If(sommet, r.Top + pas * i, r.Bottom - pas * i)
                    ' Only Y of the result is used, so X is passed as 0.
                    Dim ec As PointF = WarpVersEcran(0, y, rect)
                    Dim ly As Single = ec.Y
                    g.DrawLine(penGuide, ec1.X, ly, ec2.X, ly)
                Next
                If ElementReglableALEtape(k) Then
                    DessinerPoignees(g, rect, k, r, Drawing.Color.Yellow)
                End If
            Next
        End Using
        If _warpCalibration.ZonesLogoUtilisees() AndAlso ZonesLogoVisibles() Then
            Using penLogo As New Drawing.Pen(Drawing.Color.Cyan, 2)
                penLogo.DashStyle = Drawing.Drawing2D.DashStyle.Dash
                For k As Integer = 4 To NombreRectanglesEditables() - 1
                    Dim r As RectangleF = RectangleEditable(k)
                    Dim ec1 As PointF = WarpVersEcran(r.Left, r.Top, rect)
                    Dim ec2 As PointF = WarpVersEcran(r.Right, r.Bottom, rect)
                    g.DrawRectangle(penLogo, ec1.X, ec1.Y, ec2.X - ec1.X, ec2.Y - ec1.Y)
                    If ElementReglableALEtape(k) Then
                        DessinerPoignees(g, rect, k, r, Drawing.Color.Cyan)
                    End If
                Next
            End Using
        End If
        If LigneBandeVideauVisible() Then
            Dim kLimite As Integer = IndexLimiteBandeVideau()
            ' Clamped to the last warp column so the line stays inside the image when the limit is
            ' at or past the right edge.
            Dim xLimite As Double = Math.Min(_warpCalibration.XAffichageLimiteBandeVideau(), _warpCalibration.WarpWidth - 1)
            Dim marge As Double = _warpCalibration.MargeLigneBandeVideau()
            Dim ecHaut As PointF = WarpVersEcran(xLimite, marge, rect)
            Dim ecBas As PointF = WarpVersEcran(xLimite, _warpCalibration.WarpHeight - marge, rect)
            Using penLimite As New Drawing.Pen(Drawing.Color.Magenta, 2)
                penLimite.DashStyle = Drawing.Drawing2D.DashStyle.Dash
                g.DrawLine(penLimite, ecHaut.X, ecHaut.Y, ecBas.X, ecBas.Y)
            End Using
            ' Poignée (seul son bord droit est réglable)
            Dim ecPoignee As PointF = WarpVersEcran(xLimite, _warpCalibration.WarpHeight / 2, rect)
            Dim selectionne As Boolean = (kLimite = _cadreSelectionne)
            Using brush As New Drawing.SolidBrush(If(selectionne, Drawing.Color.Red, Drawing.Color.Magenta))
                g.FillRectangle(brush, ecPoignee.X - 7, ecPoignee.Y - 7, 14, 14)
            End Using
            g.DrawRectangle(Drawing.Pens.Black, ecPoignee.X - 7, ecPoignee.Y - 7, 14, 14)
        End If
    End Sub
#Enable Warning CA1510 ' Utilisez ThrowIfNull au lieu de lever explicitement

    ''' <summary>
    ''' Clic dans la photo redressée : sélection d'un cadre de zone à modifier, ou
    ''' prise de la photo d'étalonnage si l'étape active le permet.
    ''' </summary>
    Private Sub picWarp_MouseDown(sender As Object, e As MouseEventArgs) Handles picWarp.MouseDown
        ' Frame editing is off while a colour is being picked, since MouseClick handles those
        ' clicks. Only the left button selects.
        If _checkerMode <> CheckerCalibrationMode.Aucun OrElse Not CadresActifs() OrElse e.Button <> MouseButtons.Left Then
            Return
        End If
        Dim cadrePrecedent As Integer = _cadreSelectionne
        Dim rect As RectangleF = GetImageDisplayRectangle(picWarp)
        ' Squared screen distance: 121 is an 11-pixel radius around a handle's centre. That is
        ' wider than the 14-pixel square drawn, so a click just outside the square still grabs the
        ' handle. Example: handle at (100, 50), click at (108, 56) gives 64 + 36 = 100, which
        ' selects it.
        Dim dist As Double = 121
        Dim trouve As Boolean = False
        For k As Integer = 0 To NombreElementsEditables() - 1
            ' Logo zones cannot be grabbed unless the board has a logo.
            If EstZoneLogo(k) AndAlso Not _warpCalibration.PlateauAvecLogo Then
                Continue For
            End If
            If Not ElementReglableALEtape(k) Then
                Continue For
            End If
            Dim c As RectangleF = RectangleEditable(k)
            For Each bord In _bords
                ' The band limit only offers its right-edge handle.
                If EstLimiteBandeVideau(k) AndAlso bord <> BordCadre.Droite Then
                    Continue For
                End If
                Dim milieu As PointF = MilieuBord(c, bord)
                Dim ec As PointF = WarpVersEcran(milieu.X, milieu.Y, rect)
                Dim dx As Double = ec.X - e.X
                Dim dy As Double = ec.Y - e.Y
                Dim d As Double = (dx * dx) + (dy * dy)
                ' The threshold shrinks to each hit, so the nearest handle wins. With "<=", an
                ' equal distance lets the later frame or edge in the loop take the selection.
                If d <= dist Then
                    dist = d
                    _cadreSelectionne = k
                    _bordSelectionne = bord
                    trouve = True
                End If
            Next
        Next
        If trouve Then
            ' Un réglage de cadre désélectionne la poignée de l'éditeur de warp
            If _WarpEditor IsNot Nothing AndAlso _WarpEditor.PoigneeSelectionnee >= 0 Then
                ' ProcessCmdKey gives arrow keys to a selected warp-editor handle first. That
                ' handle is released here, or the keys would move it instead of the frame edge.
                _WarpEditor.PoigneeSelectionnee = -1
                picSource.Invalidate()
            End If
            _glisserCadre = True
            picWarp.Cursor = If(_bordSelectionne = BordCadre.Gauche OrElse _bordSelectionne = BordCadre.Droite, Cursors.SizeWE, Cursors.SizeNS)
            ' Clearing focus keeps a text box, numeric field or list from holding focus, since
            ' ProcessCmdKey ignores arrow keys while one of them has it.
            ActiveControl = Nothing
            AfficherEtatCadre()
        Else
            _cadreSelectionne = -1
            ' This tests the selection from before this click. A click away from every handle only
            ' deselects when a frame was selected, and only takes the photo when none was.
            If cadrePrecedent < 0 AndAlso PhotoParClicALEtape() Then
                ' Un clic hors cadre, sans cadre sélectionné, prend la photo d'étalonnage ;
                ' un clic hors cadre avec un cadre sélectionné ne fait que le désélectionner.
                PrendrePhotoParClic()
            End If
        End If
        picWarp.Invalidate()
    End Sub

    Private Sub picWarp_MouseMove(sender As Object, e As MouseEventArgs) Handles picWarp.MouseMove
        ' Moves only count after MouseDown has grabbed a handle.
        If _glisserCadre AndAlso _cadreSelectionne >= 0 AndAlso CadresActifs() Then
            Dim pt As PointF = EcranVersWarp(e.Location, GetImageDisplayRectangle(picWarp))
            Dim c As RectangleF = RectangleEditable(_cadreSelectionne)
            Dim val As Double = If(_bordSelectionne = BordCadre.Gauche OrElse _bordSelectionne = BordCadre.Droite, pt.X, pt.Y)
            ' Rounded so a dragged edge lands on a whole warp pixel, in line with the 1-pixel
            ' keyboard steps.
            AppliquerBordCadre(c, Math.Round(val))
        End If
    End Sub

    Private Sub picWarp_MouseUp(sender As Object, e As MouseEventArgs) Handles picWarp.MouseUp
        If _glisserCadre Then
            _glisserCadre = False
            picWarp.Cursor = Cursors.Default
            ' Saving and recomputing wait for the release; during the drag only the calibration
            ' values and the drawing change.
            ProgrammerRecalculCadres()
        End If
    End Sub

    ''' <summary>
    ''' Applique la valeur d'un bord à un cadre, puis rafraîchit l'affichage.
    ''' </summary>
    Private Sub AppliquerBordCadre(c As RectangleF, valeur As Double)
        Dim x1 As Double = c.Left
        Dim y1 As Double = c.Top
        Dim x2 As Double = c.Right
        Dim y2 As Double = c.Bottom
        Select Case _bordSelectionne
            Case BordCadre.Gauche
                x1 = valeur
            Case BordCadre.Droite
                x2 = valeur
            Case BordCadre.Haut
                y1 = valeur
            Case BordCadre.Bas
                y2 = valeur
        End Select
        ' Only the selected edge changes; the other three keep their values.
        DefinirRectangleEditable(_cadreSelectionne, x1, y1, x2, y2)
        picWarp.Invalidate()
        AfficherEtatCadre()
    End Sub

    ''' <summary>
    ''' Réglage au clavier : des poignées d'un cadre de zone (1 pixel, Maj : 10 pixels),
    ''' du bord de la bande videau, ou d'une poignée de l'éditeur de warp. Sans effet
    ''' quand une zone de saisie (texte, numérique, liste) a le focus ; Échap désélectionne l'objet.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' 1) Réglage d'une poignée de l'éditeur de warp
        If _WarpEditor IsNot Nothing AndAlso _WarpEditor.PoigneeSelectionnee >= 0 AndAlso Not _dragging Then
            If TypeOf ActiveControl IsNot TextBox AndAlso TypeOf ActiveControl IsNot NumericUpDown AndAlso TypeOf ActiveControl IsNot ComboBox Then
                Dim touche = keyData And Keys.KeyCode
                ' Shift gives a 10-pixel step; otherwise the step is 1.
                Dim pas As Single = If((keyData And Keys.Shift) = Keys.Shift, 10, 1)
                Dim deltaDeX As Single = 0
                Dim deltaDeY As Single = 0
                Select Case touche
                    Case Keys.Left
                        deltaDeX = -pas
                    Case Keys.Right
                        deltaDeX = pas
                    Case Keys.Up
                        deltaDeY = -pas
                    Case Keys.Down
                        deltaDeY = pas
                    Case Keys.Escape
                        _WarpEditor.PoigneeSelectionnee = -1
                        picSource.Invalidate()
                        AfficherStatut("Poignée désélectionnée.")
                        Return True
                End Select
                ' Keys other than the arrows fall through to the frame block and then to the base
                ' handling.
                If deltaDeX <> 0 OrElse deltaDeY <> 0 Then
                    _WarpEditor.DeplacerPoignee(_WarpEditor.PoigneeSelectionnee, deltaDeX, deltaDeY)
                    picSource.Invalidate()
                    AfficherEtatPoigneeSource()
                    ProgrammerRecalculSource()
                    Return True
                End If
            End If
        End If
        ' 2) Réglage d'un cadre de zone sélectionné au clic dans la photo redressée
        If _cadreSelectionne >= 0 AndAlso CadresActifs() AndAlso TypeOf ActiveControl IsNot TextBox AndAlso TypeOf ActiveControl IsNot NumericUpDown AndAlso TypeOf ActiveControl IsNot ComboBox Then
            Dim touche = keyData And Keys.KeyCode
            Dim pas As Integer = If((keyData And Keys.Shift) = Keys.Shift, 10, 1)
            Dim brideeX As Boolean = (_bordSelectionne = BordCadre.Gauche OrElse _bordSelectionne = BordCadre.Droite)
            Dim delta As Integer = 0
            Select Case touche
                Case Keys.Left
                    If brideeX Then
                        delta = -pas
                    End If
                Case Keys.Right
                    If brideeX Then
                        delta = pas
                    End If
                Case Keys.Up
                    If Not brideeX Then
                        delta = -pas
                    End If
                Case Keys.Down
                    If Not brideeX Then
                        delta = pas
                    End If
                Case Keys.Escape
                    _cadreSelectionne = -1
                    picWarp.Invalidate()
                    AfficherStatut("Poignée désélectionnée.")
                    Return True
            End Select
            ' Once a frame edge is selected, every arrow key is consumed, even one across the
            ' edge's axis that gives zero delta, so it never reaches the base handling.
            If touche = Keys.Left OrElse touche = Keys.Right OrElse touche = Keys.Up OrElse touche = Keys.Down Then
                If delta <> 0 Then
                    Dim c As RectangleF = RectangleEditable(_cadreSelectionne)
                    Dim milieu As PointF = MilieuBord(c, _bordSelectionne)
                    ' The new value starts from the selected edge's midpoint, which lies on the
                    ' edge itself. Example: a left edge at X 120 with Shift+Right moves to 130.
                    AppliquerBordCadre(c, (If(brideeX, milieu.X, milieu.Y)) + delta)
                    ProgrammerRecalculCadres()
                End If
                Return True
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Indique dans la zone de texte principale le cadre sélectionné et son bord saisi.
    ''' </summary>
    Private Sub AfficherEtatCadre()
        If _cadreSelectionne < 0 Then
            Return
        End If
        Dim r As RectangleF = RectangleEditable(_cadreSelectionne)
        Dim nomBord As String = _bordSelectionne.ToString().ToLower()
        If EstLimiteBandeVideau(_cadreSelectionne) Then
            AfficherStatut($"Bord droit de la bande videau : X {r.Right:F0} (bande {r.Left:F0}-{r.Right:F0}, warp {_warpCalibration.WarpWidth} px) — " & "à placer sur le bord de la mallette, sans dépasser. " & "Flèches : 1 px, Maj + flèche : 10 px, Échap : désélection.")
        ElseIf EstZoneLogo(_cadreSelectionne) Then
            AfficherStatut($"Zone du {_noms(_cadreSelectionne)}, bord {nomBord} : X {r.Left:F0}-{r.Right:F0}, Y {r.Top:F0}-{r.Bottom:F0} — " & "à régler pour couvrir tout le logo ; référence reprise au prochain début de partie. " & "Flèches : 1 px, Maj + flèche : 10 px, Échap : désélection.")
        Else
            ' A column is a sixth of the width and a slot a fifth of the height. Example: a 300 ×
            ' 250 frame shows 50.0 px for each.
            AfficherStatut($"Cadre {_noms(_cadreSelectionne)}, bord {nomBord} : X {r.Left:F0}-{r.Right:F0}, Y {r.Top:F0}-{r.Bottom:F0} " &
                $"(colonne {r.Width / 6:F1} px, slot {r.Height / 5:F1} px) — " & "flèches : 1 px, Maj + flèche : 10 px, Échap : désélection.")
        End If
    End Sub

    ''' <summary>
    ''' Indique dans la zone de texte principale la poignée active de l'éditeur de warp
    ''' et sa position.
    ''' </summary>
    Private Sub AfficherEtatPoigneeSource()
        If _WarpEditor IsNot Nothing AndAlso _WarpEditor.PoigneeSelectionnee >= 0 Then
            Dim pos As PointF? = _WarpEditor.PositionPoignee(_WarpEditor.PoigneeSelectionnee)
            If pos.HasValue Then
                AfficherStatut($"Poignée {WarpEditorV2.NomPoignee(_WarpEditor.PoigneeSelectionnee)} : X {pos.Value.X:F0}, Y {pos.Value.Y:F0} (pixels de la photo) — " & "flèches : 1 px, Maj + flèche : 10 px, Échap : désélection. " & "Ce réglage refait le warp : vérifier ensuite les cadres.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Planifie le recalcul (debounce) du warp après un réglage au clavier d'une
    ''' poignée de l'éditeur de warp.
    ''' </summary>
    Private Sub ProgrammerRecalculSource()
        If _timerRecalculSource Is Nothing Then
            ' 700 ms debounce. Each nudge restarts the timer, so a run of key presses triggers one
            ' warp recomputation 700 ms after the last one.
            _timerRecalculSource = New Timer() With {.Interval = 700}
            AddHandler _timerRecalculSource.Tick, Sub(s, ev)
                                                      ' Stopped first so the tick runs once per scheduled
                                                      ' recomputation.
                                                      _timerRecalculSource.Stop()
                                                      Dim message As String = ""
                                                      ' An invalid source calibration is reported but
                                                      ' neither saved nor marked as calibrated, and the
                                                      ' warp is not redone.
                                                      If Not _warpCalibration.ValidateSourceBoardCalibration(message) Then
                                                          AfficherStatut("Étalonnage invalide : " & message)
                                                          picSource.Invalidate()
                                                          Return
                                                      End If
                                                      _warpCalibration.SourceBoardCalibrated = True
                                                      _warpCalibration.AutoSaveCalibration()
                                                      UpdateWarp()
                                                      AfficherEtatPoigneeSource()
                                                      ' The warp has just changed, so the zone frames are
                                                      ' fitted again after it.
                                                      CalerCadresApresRectangles()
                                                      RafraichirNumerosEtapes()
                                                  End Sub
        End If
        _timerRecalculSource.Stop()
        _timerRecalculSource.Start()
    End Sub

    ''' <summary>
    ''' Planifie le recalcul (debounce) du warp après un réglage d'un cadre de zone.
    ''' </summary>
    Private Sub ProgrammerRecalculCadres()
        If _timerRecalculCadres Is Nothing Then
            _timerRecalculCadres = New Timer() With {.Interval = 700}
            AddHandler _timerRecalculCadres.Tick, Sub(s, ev)
                                                      _timerRecalculCadres.Stop()
                                                      _warpCalibration.AutoSaveCalibration()
                                                      UpdateWarp()
                                                      AfficherEtatCadre()
                                                  End Sub
        End If
        _timerRecalculCadres.Stop()
        _timerRecalculCadres.Start()
    End Sub
#Disable Warning CA1822 ' Marquez les membres comme étant static
    Private Sub picWarp_MouseClick(sender As Object, e As MouseEventArgs) Handles picWarp.MouseClick
        If _checkerMode = CheckerCalibrationMode.Aucun Then
            Return
        End If
        ' Clicks are refused while a photo is under way, because the image is about to be
        ' replaced.
        If _photoEnCours Then
            AfficherStatut("Photo en cours : attendez la nouvelle image avant de cliquer.")
            Return
        End If
        If picWarp.Image Is Nothing Then
            Return
        End If
        Dim pt As Point = ConvertPictureBoxToImage(picWarp, e.Location)
        ' Premier échantillon : couleur moyenne (HSV) de l'objet cliqué.
        Dim sample As WarpCheckerSample = AnalyzeObjectColor(CType(picWarp.Image, Drawing.Bitmap), pt)
        If sample Is Nothing Then
            AfficherStatut($"Aucune couleur mesurée à cet endroit (point {pt.X};{pt.Y} du plateau redressé) : cliquez un peu à côté.")
            Return
        End If
        ' Second échantillon : forme (diamètre des pions, largeur et hauteur des dés et du cube).
        ' Non mesuré pour les couleurs unies (flèches, fond, bordure).
        Dim isCouleurUnie As Boolean = (_checkerMode = CheckerCalibrationMode.FlecheClaire OrElse _checkerMode = CheckerCalibrationMode.FlecheSombre OrElse _checkerMode = CheckerCalibrationMode.Fond OrElse _checkerMode = CheckerCalibrationMode.Bordure)
        Dim shapeSample As WarpObjectShapeSample = Nothing
        If Not isCouleurUnie Then
            shapeSample = AnalyzeObjectShape(CType(picWarp.Image, Drawing.Bitmap), pt, sample.DisplayColor)
            If shapeSample IsNot Nothing Then
                ' Pour les pions : on renseigne la taille et la tolérance des pions
                If _checkerMode = CheckerCalibrationMode.Joueur1 OrElse _checkerMode = CheckerCalibrationMode.Joueur2 Then
                    _warpCalibration.Checker.AverageDiameter = shapeSample.Diameter
                    ' Areas within ±30 % of the sample are accepted: an area of 1000 px gives a
                    ' range of 700 to 1300.
                    _warpCalibration.Checker.MinArea = CInt(shapeSample.Area * 0.7)
                    _warpCalibration.Checker.MaxArea = CInt(shapeSample.Area * 1.3)
                End If
            End If
        End If
        If _checkerMode = CheckerCalibrationMode.Joueur1 Then
            _warpCalibration.Checker.Player1Color = sample.DisplayColor
            _warpCalibration.Checker.Player1HSV = sample.MeanHSV
            btnChecker1.BackColor = sample.DisplayColor
            UpdateCheckerButton(btnChecker1, sample.DisplayColor)
            _warpCalibration.Checker.IsCalibratedPlayer1 = True
        ElseIf _checkerMode = CheckerCalibrationMode.Joueur2 Then
            _warpCalibration.Checker.Player2Color = sample.DisplayColor
            _warpCalibration.Checker.Player2HSV = sample.MeanHSV
            btnChecker2.BackColor = sample.DisplayColor
            UpdateCheckerButton(btnChecker2, sample.DisplayColor)
            _warpCalibration.Checker.IsCalibratedPlayer2 = True
        ElseIf _checkerMode = CheckerCalibrationMode.Dice1 Then
            _warpCalibration.Dice1Color = sample.DisplayColor
            _warpCalibration.Dice1ColorARGB = sample.DisplayColor.ToArgb()
            _warpCalibration.Dice1HSVData = {sample.MeanHSV.Val0, sample.MeanHSV.Val1, sample.MeanHSV.Val2}
            If shapeSample IsNot Nothing Then
                _warpCalibration.Dice1AverageWidth = shapeSample.Width
                _warpCalibration.Dice1AverageHeight = shapeSample.Height
                _warpCalibration.Dice1MinArea = CInt(shapeSample.Area * 0.7)
                _warpCalibration.Dice1MaxArea = CInt(shapeSample.Area * 1.3)
            End If
            _warpCalibration.IsCalibratedDice1 = True
            UpdateCheckerButton(btnDice1, sample.DisplayColor)
        ElseIf _checkerMode = CheckerCalibrationMode.Dice2 Then
            _warpCalibration.Dice2Color = sample.DisplayColor
            _warpCalibration.Dice2ColorARGB = sample.DisplayColor.ToArgb()
            _warpCalibration.Dice2HSVData = {sample.MeanHSV.Val0, sample.MeanHSV.Val1, sample.MeanHSV.Val2}
            If shapeSample IsNot Nothing Then
                _warpCalibration.Dice2AverageWidth = shapeSample.Width
                _warpCalibration.Dice2AverageHeight = shapeSample.Height
                _warpCalibration.Dice2MinArea = CInt(shapeSample.Area * 0.7)
                _warpCalibration.Dice2MaxArea = CInt(shapeSample.Area * 1.3)
            End If
            _warpCalibration.IsCalibratedDice2 = True
            UpdateCheckerButton(btnDice2, sample.DisplayColor)
        ElseIf _checkerMode = CheckerCalibrationMode.Cube Then
            _warpCalibration.CubeColor = sample.DisplayColor
            _warpCalibration.CubeColorARGB = sample.DisplayColor.ToArgb()
            _warpCalibration.CubeHSVData = {sample.MeanHSV.Val0, sample.MeanHSV.Val1, sample.MeanHSV.Val2}
            If shapeSample IsNot Nothing Then
                _warpCalibration.CubeAverageWidth = shapeSample.Width
                _warpCalibration.CubeAverageHeight = shapeSample.Height
                _warpCalibration.CubeMinArea = CInt(shapeSample.Area * 0.7)
                _warpCalibration.CubeMaxArea = CInt(shapeSample.Area * 1.3)
            End If
            _warpCalibration.IsCalibratedCube = True
            UpdateCheckerButton(btnCube, sample.DisplayColor)
        ElseIf _checkerMode = CheckerCalibrationMode.FlecheClaire Then
            _warpCalibration.FlecheClaireColor = sample.DisplayColor
            _warpCalibration.FlecheClaireColorARGB = sample.DisplayColor.ToArgb()
            _warpCalibration.FlecheClaireHSVData = {sample.MeanHSV.Val0, sample.MeanHSV.Val1, sample.MeanHSV.Val2}
            _warpCalibration.IsCalibratedFlecheClaire = True
            UpdateCheckerButton(btnFlecheClaire, sample.DisplayColor)
        ElseIf _checkerMode = CheckerCalibrationMode.FlecheSombre Then
            _warpCalibration.FlecheSombreColor = sample.DisplayColor
            _warpCalibration.FlecheSombreColorARGB = sample.DisplayColor.ToArgb()
            _warpCalibration.FlecheSombreHSVData = {sample.MeanHSV.Val0, sample.MeanHSV.Val1, sample.MeanHSV.Val2}
            _warpCalibration.IsCalibratedFlecheSombre = True
            UpdateCheckerButton(btnFlecheSombre, sample.DisplayColor)
        ElseIf _checkerMode = CheckerCalibrationMode.Fond Then
            _warpCalibration.FondColor = sample.DisplayColor
            _warpCalibration.FondColorARGB = sample.DisplayColor.ToArgb()
            _warpCalibration.FondHSVData = {sample.MeanHSV.Val0, sample.MeanHSV.Val1, sample.MeanHSV.Val2}
            _warpCalibration.IsCalibratedFond = True
            UpdateCheckerButton(btnFond, sample.DisplayColor)
        ElseIf _checkerMode = CheckerCalibrationMode.Bordure Then
            _warpCalibration.BordureColor = sample.DisplayColor
            _warpCalibration.BordureColorARGB = sample.DisplayColor.ToArgb()
            _warpCalibration.BordureHSVData = {sample.MeanHSV.Val0, sample.MeanHSV.Val1, sample.MeanHSV.Val2}
            _warpCalibration.IsCalibratedBordure = True
            UpdateCheckerButton(btnBordure, sample.DisplayColor)
        End If
        ' L'étalonnage est enregistré immédiatement dans le profil.
        _warpCalibration.AutoSaveCalibration()
        AfficherStatut($"Couleur « {_checkerMode} » étalonnée et enregistrée dans le profil.")
        ' Leaving colour mode hands later clicks back to frame editing in MouseDown.
        _checkerMode = CheckerCalibrationMode.Aucun
        ' L'aide de la zone de texte passe automatiquement à l'étape suivante.
        RafraichirNumerosEtapes()
    End Sub
#Enable Warning CA1822 ' Marquez les membres comme étant static

    ''' <summary>
    ''' Couleur de l'objet cliqué dans le plateau redressé : médiane d'un carré de 13 px centré
    ''' sur le point (les repères dessinés sur les dames et les points d'un dé n'y pèsent pas),
    ''' et sa valeur HSV à l'échelle d'OpenCV. Nothing si le point est hors de l'image.
    ''' </summary>
    Private Shared Function AnalyzeObjectColor(bmp As Drawing.Bitmap, pt As Point) As WarpCheckerSample
        Const rayon As Integer = 6
        If pt.X < 0 OrElse pt.Y < 0 OrElse pt.X >= bmp.Width OrElse pt.Y >= bmp.Height Then Return Nothing
        ' The crop reaches one window beyond the point, so the window of the point lies inside it.
        Dim zone As OpenCvSharp.Rect = New OpenCvSharp.Rect(pt.X - 2 * rayon, pt.Y - 2 * rayon, 4 * rayon + 1, 4 * rayon + 1).Intersect(New OpenCvSharp.Rect(0, 0, bmp.Width, bmp.Height))
        Using image As OpenCvSharp.Mat = OpenCvSharp.Extensions.BitmapConverter.ToMat(bmp),
              extrait As New OpenCvSharp.Mat(image, zone), lisse As New OpenCvSharp.Mat(), hsv As New OpenCvSharp.Mat()
            OpenCvSharp.Cv2.MedianBlur(extrait, lisse, 2 * rayon + 1)
            Using pixel As New OpenCvSharp.Mat(lisse, New OpenCvSharp.Rect(pt.X - zone.X, pt.Y - zone.Y, 1, 1))
                OpenCvSharp.Cv2.CvtColor(pixel, hsv, OpenCvSharp.ColorConversionCodes.BGR2HSV)
                Dim bgr As OpenCvSharp.Vec3b = pixel.At(Of OpenCvSharp.Vec3b)(0, 0)
                Dim teinte As OpenCvSharp.Vec3b = hsv.At(Of OpenCvSharp.Vec3b)(0, 0)
                Return New WarpCheckerSample With {
                    .DisplayColor = Drawing.Color.FromArgb(bgr.Item2, bgr.Item1, bgr.Item0),
                    .MeanHSV = New OpenCvSharp.Scalar(teinte.Item0, teinte.Item1, teinte.Item2)}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Forme de l'objet cliqué : contour extérieur, contenant le point, des pixels dont chaque
    ''' canal est à ColorTolerance au plus de la couleur mesurée. Nothing si aucun ne le contient.
    ''' </summary>
    Private Shared Function AnalyzeObjectShape(bmp As Drawing.Bitmap, pt As Point, couleur As Drawing.Color) As WarpObjectShapeSample
        Dim contours As OpenCvSharp.Point()() = Nothing
        Dim hierarchie As OpenCvSharp.HierarchyIndex() = Nothing
        Using image As OpenCvSharp.Mat = OpenCvSharp.Extensions.BitmapConverter.ToMat(bmp), masque As New OpenCvSharp.Mat()
            OpenCvSharp.Cv2.InRange(image, New OpenCvSharp.Scalar(couleur.B - ColorTolerance, couleur.G - ColorTolerance, couleur.R - ColorTolerance),
                                    New OpenCvSharp.Scalar(couleur.B + ColorTolerance, couleur.G + ColorTolerance, couleur.R + ColorTolerance), masque)
            ' Closing bridges the 5 px circles that UpdateWarp draws over the checkers it found, so
            ' they no longer cut the object (or a die lying under one) into pieces.
            Using noyau As OpenCvSharp.Mat = OpenCvSharp.Cv2.GetStructuringElement(OpenCvSharp.MorphShapes.Ellipse, New OpenCvSharp.Size(9, 9))
                OpenCvSharp.Cv2.MorphologyEx(masque, masque, OpenCvSharp.MorphTypes.Close, noyau)
            End Using
            OpenCvSharp.Cv2.FindContours(masque, contours, hierarchie, OpenCvSharp.RetrievalModes.External, OpenCvSharp.ContourApproximationModes.ApproxSimple)
            ' External outlines never nest, so at most one contains the point; a die pip inside
            ' the outline still counts as the die.
            Dim contour As OpenCvSharp.Point() = contours.FirstOrDefault(Function(c) OpenCvSharp.Cv2.PointPolygonTest(c, New OpenCvSharp.Point2f(pt.X, pt.Y), False) >= 0)
            If contour Is Nothing Then Return Nothing
            Using plein As New OpenCvSharp.Mat(masque.Size(), OpenCvSharp.MatType.CV_8UC1, OpenCvSharp.Scalar.All(0)), distances As New OpenCvSharp.Mat()
                ' Filled, so the marks drawn at a checker's centre leave no hole in it.
                OpenCvSharp.Cv2.DrawContours(plein, {contour}, -1, OpenCvSharp.Scalar.All(255), -1)
                OpenCvSharp.Cv2.DistanceTransform(plein, distances, OpenCvSharp.DistanceTypes.L2, OpenCvSharp.DistanceTransformMasks.Mask5)
                Dim mini, maxi As Double
                OpenCvSharp.Cv2.MinMaxLoc(distances, mini, maxi)
                Dim boite As OpenCvSharp.Rect = OpenCvSharp.Cv2.BoundingRect(contour)
                Return New WarpObjectShapeSample With {.Diameter = 2 * maxi, .Width = boite.Width, .Height = boite.Height, .Area = OpenCvSharp.Cv2.ContourArea(contour)}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Rafraîchit l'apparence des boutons d'étalonnage des couleurs du plateau.
    ''' Chaque bouton affiche la couleur étalonnée de son objet, si elle existe ;
    ''' sinon il reprend l'apparence par défaut (couleur de bouton et de texte natives).
    ''' </summary>
    Private Sub RafraichirBoutonsCouleurs()
        AppliquerCouleurBouton(btnChecker1, _warpCalibration.Checker.IsCalibratedPlayer1, _warpCalibration.Checker.Player1Color)
        AppliquerCouleurBouton(btnChecker2, _warpCalibration.Checker.IsCalibratedPlayer2, _warpCalibration.Checker.Player2Color)
        AppliquerCouleurBouton(btnDice1, _warpCalibration.IsCalibratedDice1, _warpCalibration.Dice1Color)
        AppliquerCouleurBouton(btnDice2, _warpCalibration.IsCalibratedDice2, _warpCalibration.Dice2Color)
        AppliquerCouleurBouton(btnCube, _warpCalibration.IsCalibratedCube, _warpCalibration.CubeColor)
        AppliquerCouleurBouton(btnFlecheClaire, _warpCalibration.IsCalibratedFlecheClaire, _warpCalibration.FlecheClaireColor)
        AppliquerCouleurBouton(btnFlecheSombre, _warpCalibration.IsCalibratedFlecheSombre, _warpCalibration.FlecheSombreColor)
        AppliquerCouleurBouton(btnFond, _warpCalibration.IsCalibratedFond, _warpCalibration.FondColor)
        AppliquerCouleurBouton(btnBordure, _warpCalibration.IsCalibratedBordure, _warpCalibration.BordureColor)
    End Sub

    ''' <summary>
    ''' Applique à un bouton d'étalonnage sa couleur s'il a été étalonné (couleur non vide),
    ''' ou le remet dans son aspect par défaut (couleur de bouton et de texte natives,
    ''' style visuel) sinon.
    ''' </summary>
    Private Sub AppliquerCouleurBouton(button As Button, calibre As Boolean, c As Color)
        ' A calibrated flag paired with an empty colour still gets the default look.
        If calibre AndAlso Not c.IsEmpty Then
            UpdateCheckerButton(button, c)
        Else
            button.BackColor = SystemColors.Control
            button.ForeColor = SystemColors.ControlText
            ' Restores the themed background instead of a flat Control colour.
            button.UseVisualStyleBackColor = True
        End If
    End Sub

    Private Sub UpdateCheckerButton(button As Button, c As Color)
        button.BackColor = c
        ' Rec. 601 luma weights choose a readable text colour. Pure blue (0, 0, 255) gives about
        ' 29, so the text is white. Yellow (255, 255, 0) gives about 226, so the text is black.
        Dim luminance = 0.299 * c.R + 0.587 * c.G + 0.114 * c.B
        If luminance < 128 Then
            button.ForeColor = Color.White
        Else
            button.ForeColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Convertit un point du contrôle en point de l'image affichée (-1 ; -1 sans image).
    ''' </summary>
    Private Function ConvertPictureBoxToImage(pb As PictureBox, mousePoint As Point) As Point
        ' (-1, -1) means there is no image.
        If pb.Image Is Nothing Then
            Return New Point(-1, -1)
        End If
        Dim rect As RectangleF = GetImageDisplayRectangle(pb)
        Dim dx As Single = mousePoint.X - rect.X
        Dim dy As Single = mousePoint.Y - rect.Y
        ' CInt rounds to the nearest pixel. A click in the margin around the displayed image gives
        ' a point outside the image bounds.
        Dim x As Integer = CInt(dx * pb.Image.Width / rect.Width)
        Dim y As Integer = CInt(dy * pb.Image.Height / rect.Height)
        Return New Point(x, y)
    End Function

End Class
