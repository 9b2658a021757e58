' Manages the orange game-alert banner on the match form and the checks that decide when to raise
' it. Alerts from capture checks, camera failures and unchanged dice all go through
' AfficherAlerteJeu, which places the banner under txtXGID and shows the text in the status bar.
' It can also beep and arm a shared timer that hides the banner later. When the banner cannot be
' placed, the text is drawn on boardPanel instead. The file also lays out the notation list's
' colour columns, names players and checker colours, infers uncertain stack tops, and routes board
' clicks by mode.
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports System.Text.Json
Imports System.Net.Http
Imports System.Reflection
Imports System.Diagnostics.Eventing.Reader
Imports System.Text.RegularExpressions
Imports Femto.Licensing
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Femto.BackgammonTypes
Imports Femto.Properties
Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

#Region "Variables locales"

    ''' <summary>
    ''' Created once, on the first AfficherAlerteJeu call, and reused after that. Its Tick stops it
    ''' and hides the banner, so each start hides the banner at most once.
    ''' </summary>
    Private _timerAlerteJeu As System.Windows.Forms.Timer
    ''' <summary>
    ''' Created lazily by PositionnerEtiquetteAlerteJeu. It stays Nothing while txtXGID has no
    ''' parent, and alerts then fall back to boardPanel.AlerteJeu.
    ''' </summary>
    Private _lblAlerteJeu As System.Windows.Forms.Label
    ' Texte de l'alerte actuellement affichée à cause d'une panne caméra (liveview/capture).
    ' Sert à l'effacer automatiquement quand la caméra se rétablit.
    Private _texteAlerteCamera As String
    ''' <summary>
    ''' Reset by AfficherAlerteJeu and EffacerAlerteJeu. RelancerControleDepartAuClavier reads it to
    ''' decide whether a keyboard revalidation may run.
    ''' </summary>
    Private _revalidationDepartEnAttente As Boolean
    ' Noms des couleurs affichés en notation.
    Private _nomCouleurBlanc As String
    ''' <summary>
    ''' NomCouleurDames uses these before the warp calibration names, whenever they are not blank.
    ''' </summary>
    Private _nomCouleurNoir As String

#End Region

#Region "Plateau automatique"

    ''' <summary>
    ''' 20 s. This is how long the unchanged-dice warning stays up when no other alert shares the
    ''' banner.
    ''' </summary>
    Private Const DelaiSaisieDesClavierMs As Integer = 20000

    ''' <summary>
    ''' Does nothing unless txtXGID has a parent. The banner is placed 12 px below txtXGID, or 84 px
    ''' below it (12 + 34 + 28 + 10) while a position correction is in progress.
    ''' </summary>
    Private Sub PositionnerEtiquetteAlerteJeu()
        Dim reference As System.Windows.Forms.Control = txtXGID
        If reference IsNot Nothing AndAlso reference.Parent IsNot Nothing Then
            Dim conteneur As System.Windows.Forms.Control = reference.Parent
            ' Minimum area of the banner, 200 × 32 px. Only Left, Top and the minimums are used
            ' below.
            Dim zone As New System.Drawing.Rectangle(reference.Left, reference.Bottom + 12, 200, 32)
            If CorrectionPositionEnCours Then
                zone.Y = reference.Bottom + 12 + 34 + 28 + 10
            End If
            If _lblAlerteJeu Is Nothing Then
                _lblAlerteJeu = New System.Windows.Forms.Label() With {
                    .AutoSize = False,
                    .BackColor = System.Drawing.Color.FromArgb(255, 140, 0),
                    .ForeColor = System.Drawing.Color.Black,
                    .Font = New System.Drawing.Font("Segoe UI", 12.0F, System.Drawing.FontStyle.Bold),
                    .TextAlign = System.Drawing.ContentAlignment.MiddleCenter,
                    .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle,
                    .Padding = New System.Windows.Forms.Padding(6),
                    .Visible = False}
                AddHandler _lblAlerteJeu.Click, AddressOf EtiquetteAlerteJeu_Click
            End If
            ' Moves the label to txtXGID's current parent if it has changed, so it is never left
            ' in an old container.
            If _lblAlerteJeu.Parent IsNot conteneur Then
                If _lblAlerteJeu.Parent IsNot Nothing Then
                    _lblAlerteJeu.Parent.Controls.Remove(_lblAlerteJeu)
                End If
                conteneur.Controls.Add(_lblAlerteJeu)
            End If
            Dim marge As Integer = zone.Left
            ' When the parent is the form itself, the width stays at 200. Otherwise it spans the
            ' container minus the left margin on each side. For example, a width of 400 with Left
            ' = 10 gives 380.
            Dim largeur As Integer = If(conteneur Is Me, zone.Width, Math.Max(zone.Width, conteneur.ClientSize.Width - 2 * marge))
            ' Fills down to the container's bottom, leaving the larger of 4 and the margin, with a
            ' minimum of 64 px. For example, a height of 500, Top = 62 and margin 10 give 428.
            Dim hauteur As Integer = Math.Max(zone.Height * 2, conteneur.ClientSize.Height - zone.Top - Math.Max(4, marge))
            _lblAlerteJeu.Bounds = New System.Drawing.Rectangle(zone.Left, zone.Top, largeur, hauteur)
            ' Anchored top, bottom and left, so a resize stretches it vertically while its width
            ' stays fixed.
            _lblAlerteJeu.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
            _lblAlerteJeu.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Always clears the board-drawn alert first, so the message never shows in both places. An
    ''' empty message only hides the label.
    ''' </summary>
    Private Sub AfficherTexteAlerteJeu(message As String)
        boardPanel.AlerteJeu = Nothing
        If String.IsNullOrEmpty(message) Then
            If _lblAlerteJeu IsNot Nothing Then
                _lblAlerteJeu.Visible = False
            End If
        Else
            PositionnerEtiquetteAlerteJeu()
            If _lblAlerteJeu Is Nothing Then
                boardPanel.AlerteJeu = message
                Return
            End If
            _lblAlerteJeu.Text = message
            _lblAlerteJeu.Visible = True
            _lblAlerteJeu.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Handles candidates that hit on points 1 to 24. It tests two states against the detections.
    ''' In the first, each hit checker is still on its point. In the second, it has left the point
    ''' but is not on the bar. The smaller visible gap is returned, or Integer.MaxValue when nothing
    ''' applies.
    ''' </summary>
    Private Function EcartFrappeNonRangee(candidat As JeuCandidat, couleurJoueur As Integer, detecteClair() As Integer, detecteFonce() As Integer,
                                          inconnus() As Integer, masqueInconnus() As Integer, verificationAutreCouleur As Boolean) As Integer
        Dim adversaire = If(couleurJoueur = 1, 2, 1)
        Dim coupsPrise = candidat.Coups.Where(Function(c) c.Prise AndAlso c.Destination >= 1 AndAlso c.Destination <= 24).ToList()
        ' With no hits or no candidate state, there is nothing to test, and MaxValue keeps this
        ' from winning any comparison.
        If coupsPrise.Count = 0 OrElse candidat.Etat Is Nothing Then Return Integer.MaxValue

        Dim etatSansPrise = candidat.Etat.Cloner()
        Dim etatAvecPrise = candidat.Etat.Cloner()
        For Each coupPrise In coupsPrise
            ' For example, with one hit on point 5 and an opponent bar of 1, the first state gets
            ' one opponent checker back on point 5 and a bar of 0. The second state also gets a
            ' bar of 0 but leaves point 5 as it is.
            etatSansPrise.Dames(adversaire)(coupPrise.Destination) += 1
            etatSansPrise.AjouterBarre(adversaire, -1)
            etatAvecPrise.AjouterBarre(adversaire, -1)
        Next

        Dim ecart As Integer = Integer.MaxValue
        For Each etat In {etatSansPrise, etatAvecPrise}
            ' Drops any state that would need more bar checkers than the candidate has.
            If etat.Barre(adversaire) < 0 Then Continue For
            Dim ecartCourant = EcartVisible(etat, detecteClair, detecteFonce, couleurJoueur, Nothing, inconnus, masqueInconnus, False)
            ' When the live light-checker bar count is known (>= 0), a difference from it adds to
            ' the gap, except during the other-colour verification.
            If Not verificationAutreCouleur AndAlso _barreClairesEnDirect >= 0 Then
                ecartCourant += Math.Abs(etat.BarreClair - _barreClairesEnDirect)
            End If
            ecart = Math.Min(ecart, ecartCourant)
        Next
        Return ecart
    End Function

    ''' <summary>
    ''' Returns True only when every check passes. Not moving must match the board exactly (Ecart
    ''' 0). The two read dice must be valid and certain, with no alternatives and no processing
    ''' deferred. The best candidate for the read dice must move but differ from the board.
    ''' </summary>
    Private Function CannotMoveIllegalCertain(meilleur As JeuCandidat, meilleurDesLus As JeuCandidat, meilleurSansEcart As JeuCandidat,
                                               desLus As List(Of Integer), desDouteux As IEnumerable(Of Integer),
                                               nombreAlternativesDes As Integer, unsDouteux As Integer) As Boolean
        If meilleur Is Nothing OrElse meilleur.Coups.Count <> 0 OrElse meilleur.Ecart <> 0 Then Return False

        If desLus IsNot Nothing AndAlso desLus.Count >= 2 Then
            ' Exit Function returns the default False when either of the first two read dice falls
            ' outside 1 to 6.
            If Not desLus.Take(2).All(Function(d) d >= 1 AndAlso d <= 6) Then Exit Function
        Else
            Return False
        End If

        If desDouteux IsNot Nothing AndAlso desDouteux.Any() Then Return False
        If nombreAlternativesDes > 0 Then Return False
        If unsDouteux > 0 Then Return False
        If DiffereEnCours() Then Return False

        If meilleurDesLus Is Nothing OrElse meilleurDesLus.Coups.Count = 0 OrElse meilleurDesLus.Ecart = 0 Then
            Return False
        End If

        ' If a zero-gap candidate that moves uses one of the read dice values, the reading may be
        ' wrong rather than the play, so the result is False.
        If meilleurSansEcart IsNot Nothing AndAlso meilleurSansEcart.Coups.Count > 0 Then
            If desLus.Take(2).Contains(meilleurSansEcart.De1) OrElse desLus.Take(2).Contains(meilleurSansEcart.De2) Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Dice are shown highest first and joined by hyphens, so {3,5} becomes "5-3", or "?" when
    ''' there are none. The banner stays until cleared and does not beep, and any exception is
    ''' ignored.
    ''' </summary>
    Private Sub SignalerCannotMoveIllegal(couleurJoueur As Integer, des As IEnumerable(Of Integer), exemple As String)
        Try
            Dim desChaine = If(des IsNot Nothing AndAlso des.Any(), String.Join("-", des.OrderByDescending(Function(d) d)), "?")
            Dim nomJoueur = NomJoueurCouleur(JoueurDepuisCouleurInterne(couleurJoueur))
            AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.CannotMoveIllegal",
                                "Coup illégal de {0} : aucune dame jouée avec {1}, alors que {1} permettait de jouer (ex. {2}). " &
                                "Aux joueurs de décider : pour le rejouer, Ctrl + Z (dés laissés sur le plateau).", nomJoueur, desChaine, exemple), 0, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Uses the "misread die or illegal move" wording when desLusDifferents is filled in, and the
    ''' plain illegal-move wording otherwise. Both stay on screen without a beep and are written to
    ''' the event log.
    ''' </summary>
    Private Sub SignalerCoupIllegal(couleurJoueur As Integer, coups As List(Of CoupApplicatif), des As IEnumerable(Of Integer), Optional desLusDifferents As String = "")
        Try
            Dim coupsTexte = String.Join(" ", coups.Select(Function(c) FormaterCoupApplicatif(c, couleurJoueur)))
            Dim desChaine = If(des IsNot Nothing AndAlso des.Any(), String.Join("-", des.OrderByDescending(Function(d) d)), "?")
            Dim nomJoueur = NomJoueurCouleur(JoueurDepuisCouleurInterne(couleurJoueur))
            If desLusDifferents <> "" Then
                AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.CoupIllegalOuDeMalLu",
                                    "Coup de {0} inscrit « {1} » avec {2}, mais les dés lus sont {3} : " &
                                    "dé mal lu ou coup illégal. " &
                                    "Aux joueurs de décider : si c'était {3}, Ctrl + Z (dés laissés sur le plateau).",
                                    nomJoueur, coupsTexte, desChaine, desLusDifferents), 0, False)
                JournaliserEvenement($"Bandeau « dé mal lu ou coup illégal » : {nomJoueur}, inscrit {desChaine}: {coupsTexte}, dés lus {desLusDifferents} (« Ctrl + Z » proposé).")
            Else
                AfficherAlerteJeu(Traduction.Tr("frmMatch.alerte.CoupIllegalSignale",
                                    "Coup illégal de {0} : « {1} » avec {2}. " &
                                    "Aux joueurs de décider : pour le rejouer, Ctrl + Z (dés laissés sur le plateau).",
                                    nomJoueur, coupsTexte, desChaine), 0, False)
                JournaliserEvenement($"Bandeau « coup illégal » : {nomJoueur}, {desChaine}: {coupsTexte} (« Ctrl + Z » proposé).")
            End If
        Catch ex As Exception
            ' Signalement non bloquant : ne doit pas perturber le traitement de la capture.
        End Try
    End Sub

    ''' <summary>
    ''' A dureeMs of 0 leaves the banner up until another call clears or replaces it. Every call
    ''' also cancels a pending revalidation and copies the message to the status bar.
    ''' </summary>
    Private Sub AfficherAlerteJeu(message As String, Optional dureeMs As Integer = 0, Optional avecBip As Boolean = True)
        _revalidationDepartEnAttente = False
        If _lblAlerteJeu IsNot Nothing Then
            _lblAlerteJeu.Cursor = Cursors.Default
        End If
        AfficherTexteAlerteJeu(message)
        RefreshStatus(message)
        If avecBip Then
            Try
                System.Media.SystemSounds.Exclamation.Play()
            Catch
            End Try
        End If

        If _timerAlerteJeu Is Nothing Then
            _timerAlerteJeu = New System.Windows.Forms.Timer()
            AddHandler _timerAlerteJeu.Tick, Sub(sender As Object, e As EventArgs)
                                                 _timerAlerteJeu.Stop()
                                                 AfficherTexteAlerteJeu(Nothing)
                                             End Sub
        End If
        ' Stopped on every call, so a countdown from an earlier alert cannot hide this new message
        ' early.
        _timerAlerteJeu.Stop()
        If dureeMs > 0 Then
            _timerAlerteJeu.Interval = dureeMs
            _timerAlerteJeu.Start()
        End If
    End Sub

    ''' <summary>
    ''' May be called from a capture thread. BeginInvoke re-enters on the UI thread without blocking
    ''' the caller.
    ''' </summary>
    Private Sub NotifierCamera(message As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String)(AddressOf NotifierCamera), message)
            Return
        End If
        If String.IsNullOrEmpty(message) Then
            ' Clears the banner only while it still shows exactly the camera text, so an alert
            ' raised since then survives the camera recovering.
            If Not String.IsNullOrEmpty(_texteAlerteCamera) AndAlso _lblAlerteJeu IsNot Nothing AndAlso
               _lblAlerteJeu.Visible AndAlso _lblAlerteJeu.Text = _texteAlerteCamera Then
                EffacerAlerteJeu()
            End If
            _texteAlerteCamera = ""
        Else
            AfficherAlerteJeu(message)
            _texteAlerteCamera = message
        End If
    End Sub

    ''' <summary>
    ''' Distance in pixels within which a die counts as not having moved.
    ''' </summary>
    Private Const DistanceDesImmobilesMaxPx As Double = 10.0
    ''' <summary>
    ''' True only when both lists have the same non-zero count and each new die pairs with a
    ''' distinct previous die on the same point within 10 px. For example, (5, 100, 100) and (5,
    ''' 106, 108) are exactly 10 px apart and match.
    ''' </summary>
    Private Shared Function DesImmobiles(precedents As List(Of (Point As Integer, X As Double, Y As Double)),
                                         nouveaux As List(Of (Point As Integer, X As Double, Y As Double))) As Boolean
        If precedents Is Nothing OrElse nouveaux Is Nothing OrElse nouveaux.Count = 0 OrElse nouveaux.Count <> precedents.Count Then Return False
        Dim restants = New List(Of (Point As Integer, X As Double, Y As Double))(precedents)
        For Each n In nouveaux
            Dim index = -1
            For i = 0 To restants.Count - 1
                Dim dx = restants(i).X - n.X
                Dim dy = restants(i).Y - n.Y
                If restants(i).Point = n.Point AndAlso Math.Sqrt(dx * dx + dy * dy) <= DistanceDesImmobilesMaxPx Then
                    index = i : Exit For
                End If
            Next
            If index < 0 Then Return False
            ' Removing the match stops two new dice from pairing with the same previous die.
            restants.RemoveAt(index)
        Next
        Return True
    End Function

    Private Sub AfficherAvertissementDesImmobiles()
        Dim desTexte = String.Join("-", _desLusDerniereCapture.Select(Function(d) d.Valeur.ToString()))
        Dim avertText = Traduction.Tr("frmMatch.alerte.DesImmobiles",
            "Les dés n'ont pas bougé depuis la photo précédente : ils sont relus {0}, comme avant. " &
            "S'ils sont mal lus, déplacez-les un peu, sans toucher aux dames, avant de reprendre la photo " &
            "— ou corrigez le coup (clic droit sur sa ligne).",
            desTexte)
        Dim anteText As String = ""
        ' Keeps an alert that is already visible, unless it begins with this same warning, so
        ' repeated captures do not stack the warning.
        If _lblAlerteJeu IsNot Nothing AndAlso _lblAlerteJeu.Visible AndAlso
           Not String.IsNullOrEmpty(_lblAlerteJeu.Text) AndAlso Not _lblAlerteJeu.Text.StartsWith(avertText, StringComparison.Ordinal) Then
            anteText = _lblAlerteJeu.Text
        End If
        ' Combined text stays up with no timeout. The warning on its own hides after
        ' DelaiSaisieDesClavierMs.
        If anteText <> "" Then
            AfficherAlerteJeu(avertText & vbCrLf & vbCrLf & anteText, 0, True)
        Else
            AfficherAlerteJeu(avertText, DelaiSaisieDesClavierMs, True)
        End If
    End Sub

    Private Sub EffacerAlerteJeu()
        ' Stops the timer first, so a pending tick cannot hide a banner shown later.
        If _timerAlerteJeu IsNot Nothing Then _timerAlerteJeu.Stop()
        _revalidationDepartEnAttente = False
        If _lblAlerteJeu IsNot Nothing Then
            _lblAlerteJeu.Cursor = Cursors.Default
        End If
        AfficherTexteAlerteJeu(Nothing)
    End Sub

    ''' <summary>
    ''' Returns True when the key press is consumed. That happens either by reporting that a capture
    ''' is busy or by running the same handler as a click on the board.
    ''' </summary>
    Private Function RelancerControleDepartAuClavier() As Boolean
        If boardPanel Is Nothing OrElse (Not boardPanel.RevalidationSurClic AndAlso Not _revalidationDepartEnAttente) Then Return False
        If _visionOperationInProgress Then
            ' Saisie clavier demandée pendant qu'une capture est en cours : on informe l'utilisateur
            ' plutôt que de lancer une seconde capture.
            RefreshStatus(Traduction.Tr("frmMatch.etat.CaptureEstDejaCours", "Une capture est déjà en cours"))
            Return True
        End If
        If _revalidationDepartEnAttente Then
            AfficherTexteAlerteJeu(Traduction.Tr("frmMatch.alerte.VerificationEnCours", "Vérification en cours..."))
        End If
        BoardPanel_RevalidationRequested(boardPanel, EventArgs.Empty)
        Return True
    End Function

    Private Function NomCouleurDames(joueur As PlayerColor) As String
        Dim nomCalibration = If(joueur = PlayerColor.White, _nomCouleurBlanc, _nomCouleurNoir)
        If Not String.IsNullOrWhiteSpace(nomCalibration) Then Return nomCalibration.Trim()
        ' Internal colour 1 is the light checkers, which selects the light calibration name or the
        ' "Blanc" default.
        Dim couleurClaire = CouleurInterne(joueur) = 1
        Dim nom = If(couleurClaire, _warpCalibration.NomCouleurClaire, _warpCalibration.NomCouleurFoncee)
        If String.IsNullOrWhiteSpace(nom) Then nom = If(couleurClaire, "Blanc", "Noir")
        Return nom.Trim()
    End Function

    Private Sub ActiverDoubleTamponNotation()
        If lvMoves Is Nothing Then Exit Sub
        Try
            ' DoubleBuffered is protected on Control, so it is set through reflection to reduce
            ' flicker while the notation list redraws. Any failure leaves the list as it was.
            Dim propriete = GetType(System.Windows.Forms.Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If propriete IsNot Nothing Then propriete.SetValue(lvMoves, True, Nothing)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Floor for each colour column, even when the list is too narrow for two equal halves.
    ''' </summary>
    Private Const LargeurMinColonneCoups As Integer = 60

    ''' <summary>
    ''' Partage la largeur disponible entre les deux colonnes de couleur (indices 2 et 3)
    ''' à parts égales, sans descendre sous une largeur minimale.
    ''' </summary>
    Private Sub AjusterColonnesNotation()
        If lvMoves Is Nothing OrElse lvMoves.Columns.Count < 4 Then Exit Sub
        Try
            ' The vertical scrollbar width is always reserved. For example, width 500, 3D borders
            ' of 2 and a 17 px scrollbar give 478. With 200 px in the other columns, each colour
            ' column gets (478 − 200) \ 2 = 139.
            Dim largeurUtile As Integer = lvMoves.Width - (SystemInformation.Border3DSize.Width * 2) - SystemInformation.VerticalScrollBarWidth - 1
            Dim autresColonnes As Integer = 0
            For i As Integer = 0 To lvMoves.Columns.Count - 1
                If i <> 2 AndAlso i <> 3 Then autresColonnes += Math.Max(0, lvMoves.Columns(i).Width)
            Next
            Dim largeurColonneCoups As Integer = Math.Max(LargeurMinColonneCoups, (largeurUtile - autresColonnes) \ 2)
            ' Each width is assigned only when it changes.
            If lvMoves.Columns(2).Width <> largeurColonneCoups Then lvMoves.Columns(2).Width = largeurColonneCoups
            If lvMoves.Columns(3).Width <> largeurColonneCoups Then lvMoves.Columns(3).Width = largeurColonneCoups
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Re-splits the colour columns on every resize of the list.
    ''' </summary>
    Private Sub Notation_TailleChangee(sender As Object, e As EventArgs) Handles lvMoves.SizeChanged
        AjusterColonnesNotation()
    End Sub

    ''' <summary>
    ''' Headers of columns 2 and 3 follow the colour names, which may come from calibration.
    ''' </summary>
    Private Sub AfficherCouleursEnteteNotation()
        If lvMoves Is Nothing OrElse lvMoves.Columns.Count < 4 Then Exit Sub
        Try
            lvMoves.Columns(2).Text = NomCouleurDames(PlayerColor.White)
            lvMoves.Columns(3).Text = NomCouleurDames(PlayerColor.Black)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Player1 is paired with White and Player2 with Black. The result is "Name (colour)", or just
    ''' the colour when there is no match or the name is blank.
    ''' </summary>
    Private Function NomJoueurCouleur(joueur As PlayerColor) As String
        Dim nomJoueur = If(_match Is Nothing, "", If(joueur = PlayerColor.White, _match.Player1, _match.Player2))
        Dim nomCouleur = NomCouleurDames(joueur)
        If String.IsNullOrWhiteSpace(nomJoueur) Then Return nomCouleur
        Return $"{nomJoueur.Trim()} ({nomCouleur})"
    End Function

    ''' <summary>
    ''' Only zones holding a single checker colour are handled. The run of that colour is walked
    ''' from slot 0. The slot just after it may take that colour, provided its circle colour is
    ''' unknown, it is uncoloured and every later slot is empty. For example, [1, 1, ?, 0] becomes
    ''' [1, 1, 1, 0].
    ''' </summary>
    Private Shared Sub CompleterIncertainsSommetDePile(zones As List(Of CheckerDetector.ZoneDetectionResult))
        For Each zone In zones
            Dim etatsPresents = zone.Slots.Where(Function(s) s.Etat = 1 OrElse s.Etat = 2).Select(Function(s) s.Etat).Distinct().ToList()
            If etatsPresents.Count = 1 Then
                Dim etatPile = etatsPresents(0)
                Dim index As Integer = 0
                Do While index < zone.Slots.Count AndAlso zone.Slots(index).Etat = etatPile
                    index += 1
                Loop
                ' A zone whose slot 0 does not hold the colour (index 0), or one filled entirely
                ' by the run, is left unchanged.
                If index <> 0 AndAlso index < zone.Slots.Count Then
                    Dim sommet = zone.Slots(index)
                    Dim videAuDela = zone.Slots.Skip(index + 1).All(Function(s) s.Etat <> 1 AndAlso s.Etat <> 2)
                    If sommet.CercleCouleurInconnue AndAlso sommet.Etat <> 1 AndAlso sommet.Etat <> 2 Then
                        If videAuDela Then
                            sommet.Etat = etatPile
                            sommet.RecupereeParContinuite = True
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True exactly when automatic mode is active.
    ''' </summary>
    Private Function ClicPlateauIgnore(origine As String) As Boolean
        If Not _modeAutomatique Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A move correction in progress takes every click, even in automatic mode. Manual entry needs
    ''' automatic mode to be off and a match to have been initialised.
    ''' </summary>
    Private Sub BoardPanel_PointClicked(sender As Object, e As PointClickedEventArgs)
        If CorrectionCoupEnCours Then
            CorrectionCoupClicFleche(e.PointNumber)
            Return
        End If
        If ClicPlateauIgnore($"Clic sur la flèche {e.PointNumber}") Then Return
        Dim numeroPoint As Integer = e.PointNumber
        If Not _matchInitialized Then
            MessageBox.Show(Traduction.Tr("frmMatch.msg.CreerMatchDabord", "Veuillez d'abord créer un nouveau match."),
                            Traduction.Tr("frmMatch.titre.AucunMatch", "Aucun match"),
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        SaisieManuelleClicFleche(numeroPoint)
    End Sub


#End Region

End Class
