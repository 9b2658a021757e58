Imports OpenCvSharp
Imports OpenCvSharp.Extensions

Partial Public Class frmWarpCalibrationV2
    Inherits System.Windows.Forms.Form

    ' Moteur métier

    Private Sub UpdateWarp()

        ' Without an image or a known source size the method returns silently.
        If picSource.Image IsNot Nothing AndAlso
           _warpCalibration.SourceWidth > 0 AndAlso
           _warpCalibration.SourceHeight > 0 Then

            ' Contrôle strict de l'étalonnage : s'il échoue, le message
            ' décrit le réglage à corriger.
            Dim erreurEtalonnage As String = ""
            If Not _warpCalibration.ValidateSourceBoardCalibration(erreurEtalonnage) Then
                AfficherStatut("Étalonnage invalide : " & erreurEtalonnage)
                Exit Sub
            End If

            Dim warpSource As Bitmap
            Try
                ' On failure the status shows the message and the previous warp image and zone
                ' results stay as they were.
                warpSource = _warpEngine.CorrectPerspective(picSource.Image, _warpCalibration)
            Catch ex As Exception
                AfficherStatut("Warp impossible : " & ex.Message)
                Exit Sub
            End Try
            ' On passe en Mat
            _derniersResultatsZones.Clear()

            Using warpMat As Mat = warpSource.ToMat()

                ' Independent copy of the warp taken before any marking is drawn on warpMat.
                Using originalMat As Mat = warpMat.Clone()
                    Dim resultats As List(Of CheckerDetector.ZoneDetectionResult) = CheckerDetector.AnalyserPlateau(_warpCalibration, warpMat, originalMat, Nothing, 15, 15, True, True, Nothing, 0, Nothing)
                    _derniersResultatsZones.AddRange(resultats)
                End Using

                ' ============================================================
                ' Marquage du warp
                ' ============================================================
                CheckerDetector.DessinerResultatsResolus(_warpCalibration, warpMat, _derniersResultatsZones)

                ' The unmarked bitmap is released and replaced by a new bitmap built from the
                ' marked Mat. That new bitmap outlives the Using block.
                warpSource.Dispose()
                warpSource = warpMat.ToBitmap()
            End Using

            ' The picture box owns its bitmap, so the old one is disposed before the new one is
            ' assigned.
            If picWarp.Image IsNot Nothing Then picWarp.Image.Dispose()
            picWarp.Image = warpSource
            picWarp.Refresh()   ' déclenche picWarp_Paint
            AfficherStatut(If(_warpCalibration.SourceBoardCalibrated,
                         "V7-32 : warp calculé avec les deux rectangles source.",
                         "V7-32 : ajustez les rectangles GAUCHE et DROITE sur la photo source."))
        End If
    End Sub
#Region "V7.35 : Check adresse mise en forme"
    ''' <summary>
    ''' Analyse et reconstruit l'adresse saisie, puis la mémorise dans le
    ''' profil et la transmet au module de capture. Sans dialogue : ce contrôle
    ''' ne doit pas perturber les prises automatiques.
    ''' </summary>
    Private Sub ValiderAdresseIP()
        Dim adresses As List(Of String) = ModuleCapture.AnalyserAdresses(txtAdresse.Text)
        ' An empty parse leaves the text box, the profile and the capture module unchanged.
        If adresses.Count = 0 Then
            AfficherStatut("Adresse de la caméra invalide (exemple : 192.168.1.150 ou http://192.168.1.150:8080).")
            Exit Sub
        End If

        Dim adresseNormalisee As String = ModuleCapture.JoindreAdresses(adresses)
        ' The text is rewritten only when it differs from the normalised form.
        If txtAdresse.Text <> adresseNormalisee Then txtAdresse.Text = adresseNormalisee

        ' Profile, capture module and saved calibration are touched only when the normalised
        ' address changes. The URL is set before ConfigurerDepuisProfil so the capture module gets
        ' the new value, and the first parsed address becomes the active one.
        If adresseNormalisee <> _warpCalibration.CameraIpWebcamUrl Then
            _warpCalibration.CameraIpWebcamUrl = adresseNormalisee
            ModuleCapture.ConfigurerDepuisProfil(_warpCalibration)
            ModuleCapture.ChoisirAdresse(adresses(0))
            _warpCalibration.AutoSaveCalibration()
            AfficherStatut($"Adresse de la caméra mise à jour : {adresseNormalisee}")
        End If
    End Sub

    Private Sub AjouterRechercheCamera()
        Dim menu As New ContextMenuStrip()
        menu.Items.Add("Rechercher la caméra sur le réseau", Nothing, AddressOf RechercherCamera_Click)
        txtAdresse.ContextMenuStrip = menu

        Dim toolTip As New ToolTip()
        toolTip.SetToolTip(btnRechercheCamera, "Rechercher la caméra IP Webcam sur le réseau local")
        toolTip.SetToolTip(btnVerifierCadres, "Vérification de l'installation (dames en position de départ, dés et videau posés) : cadres, dames, lumière, reflets, netteté, dés et videau. Dit quoi régler s'il le faut.")
    End Sub

    ''' <summary>
    ''' Recherche la caméra sur le réseau local (bouton « Rechercher » ou menu de
    ''' l'adresse) ; l'adresse trouvée passe en tête du profil et dans la zone de saisie.
    ''' </summary>
    Private Async Sub RechercherCamera_Click(sender As Object, e As EventArgs) Handles btnRechercheCamera.Click
        If _rechercheCameraEnCours Then Return
        _rechercheCameraEnCours = True
        btnRechercheCamera.Enabled = False
        Try
            Dim adresse As String = Await ModuleCapture.RechercherCameraAsync(New Progress(Of String)(AddressOf AfficherStatut))
            ' EnregistrerAdresseTrouvee met à jour le profil et lève AdressesCameraChangees.
            If adresse IsNot Nothing Then ModuleCapture.EnregistrerAdresseTrouvee(adresse)
        Finally
            _rechercheCameraEnCours = False
            btnRechercheCamera.Enabled = True
        End Try
    End Sub
#End Region

#Region "V7.31/V7.32 : assistant d'étapes"

    ''' <summary>
    ''' Lance automatiquement le contrôle des cadres quand l'assistant est à
    ''' l'étape 8 (photo), si aucune prise n'est en cours et que le bouton de
    ''' vérification est actif.
    ''' </summary>
    Private Sub LancerVerificationAutomatique()
        ' Does nothing once the form is disposed, outside step 8, during a photo, or while the
        ' check button is disabled.
        If IsDisposed OrElse _etape <> 8 OrElse _photoEnCours OrElse Not btnVerifierCadres.Enabled Then
            Return
        End If
        btnVerifierCadres_Click(btnVerifierCadres, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Vérification de l'installation : nouvelle photo, cadres corrigés jusqu'à
    ''' stabilité, puis bilan de l'installation. Le bouton reste désactivé pendant ce temps.
    ''' </summary>
    Private Async Sub btnVerifierCadres_Click(sender As Object, e As EventArgs) Handles btnVerifierCadres.Click
        btnVerifierCadres.Enabled = False
        Try
            ' Sans nouvelle photo, la vérification porte sur la photo précédente.
            If ActiverPhotoNeuveVerification Then Await PrendrePhotoAsync()
            If picSource.Image Is Nothing Then
                AfficherStatut("Pas de photo du plateau : vérifiez la caméra (étape 1), puis cliquez de nouveau sur « Vérification ».")
                Return
            End If
            Dim cadres As ControleCadres.Resultat = ControleCadres.Analyser(_warpCalibration, _derniersResultatsZones)
            ' -1 : aucun cadre n'a pu être contrôlé (pas assez de dames vues).
            Dim corriges As Integer = If(cadres.Cadres.Any(Function(c) c.Niveau >= 0), CorrigerCadresJusquaStabilite(cadres, PassesVerificationMax), -1)
            AfficherBilanInstallation(cadres, corriges)
        Finally
            btnVerifierCadres.Enabled = True
        End Try
    End Sub


    ''' <summary>
    ''' Corrige les cadres mesurés jusqu'à ce que le contrôle ne trouve plus de
    ''' correction utile, en au plus passesMax passes. Renvoie le nombre total
    ''' de corrections appliquées.
    ''' </summary>
    Private Function CorrigerCadresJusquaStabilite(ByRef r As ControleCadres.Resultat,
                                                  passesMax As Integer) As Integer
        Dim total As Integer = 0
        ' At most passesMax passes, and none when passesMax is zero or less. The loop stops early
        ' when there is no result, no correction is possible, or a pass applies nothing. For
        ' example, passes applying 3 then 1 then 0 corrections return 4.
        For passe As Integer = 1 To passesMax
            If r Is Nothing OrElse Not r.CorrectionPossible Then Exit For
            Dim nb As Integer = ControleCadres.AppliquerCorrections(_warpCalibration, r)
            If nb <= 0 Then Exit For
            total += nb
            _warpCalibration.AutoSaveCalibration()
            RefreshWarp()
            ' Reanalysed after each save and refresh, with the current zone results. Because r is
            ' ByRef, the caller receives the last analysis.
            r = ControleCadres.Analyser(_warpCalibration, _derniersResultatsZones)
        Next
        ' Invalidated even when no pass ran.
        picWarp.Invalidate()
        Return total
    End Function
#End Region
End Class
