' Takes a board photo over Wi‑Fi for warp calibration and feeds it to the source view, the warped
' view and the step display. A single flag, _photoEnCours, keeps two captures from overlapping.
' Both the photo button and the nine colour buttons go through PrendrePhotoAsync, and each
' restores its own cursors or buttons in Finally blocks. The colour buttons first map the clicked
' button to a calibration mode and store it in _checkerMode before capturing. The file also
' declares CoupDiffere, a property bag whose index and gap values default to -1.
Partial Public Class frmWarpCalibrationV2
    Inherits Form

    Private Async Function PrendrePhotoAsync() As Task(Of Boolean)

        ' A call made while a capture is running returns False at once, so callers report it as if
        ' no photo arrived.
        If _photoEnCours Then Return False

        ' The flag is set before the first Await, so a click handled during the capture sees it
        ' and backs off.
        _photoEnCours = True
        btnPhoto.Enabled = False

        Try
            Dim chemin As String = Await ModuleCapture.CaptureWiFiAsync(Nothing)

            ' An empty or whitespace path counts as a failure, and the Finally block still clears
            ' the flag and re-enables the button.
            If String.IsNullOrWhiteSpace(chemin) Then
                AfficherStatut("Aucune photo reçue.")
                Return False
            End If

            _dernierePhotoBrute = chemin
            AfficherPhotoSource(chemin)

            ' This only adds a hint: the warp below is still recomputed with the new photo even
            ' when the board is not calibrated yet.
            If Not _warpCalibration.SourceBoardCalibrated Then
                AfficherStatut("Placez précisément les deux rectangles sur les moitiés du plateau.")
            End If

            ' The warp is rebuilt from the new photo before the resolution warning and the step
            ' numbers are refreshed.
            UpdateWarp()
            AvertirResolutionDifferente()
            RafraichirNumerosEtapes()
            Return True

        Catch ex As Exception
            ' Any capture or display exception is shown to the user and reported to the caller as
            ' False rather than passed on.
            MessageBox.Show(ex.Message)
            Return False
        Finally
            ' Finally runs on every exit, including both early Return False paths, so the guard
            ' can never stay stuck on.
            _photoEnCours = False
            btnPhoto.Enabled = True
        End Try

    End Function

    Private Async Sub PrendrePhotoParClic() Handles btnPhoto.Click

        ' PrendrePhotoAsync checks the same flag, but checking here lets the user get a message
        ' instead of a silent failure.
        If _photoEnCours Then
            AfficherStatut("Photo déjà en cours…")
            Return
        End If

        AfficherStatut("Nouvelle photo du plateau en cours…")

        ' Both cursors are saved so the Finally block can put them back whatever PrendrePhotoAsync
        ' does.
        Dim curseurSource As Cursor = picSource.Cursor
        Dim curseurWarp As Cursor = picWarp.Cursor
        picSource.Cursor = Cursors.WaitCursor
        picWarp.Cursor = Cursors.WaitCursor

        Dim ok As Boolean
        Try
            ok = Await PrendrePhotoAsync()
        Finally
            picSource.Cursor = curseurSource
            picWarp.Cursor = curseurWarp
        End Try

        If ok Then
            AfficherStatut("Nouvelle photo prise. " & TexteEtape(_etape))
        Else
            AfficherStatut("Pas de nouvelle photo : vérifiez la caméra (étape 1), puis cliquez de nouveau sur le plateau.")
        End If

    End Sub

    Private Async Sub BoutonCouleur_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnChecker2.Click, btnChecker1.Click, btnDice1.Click, btnCube.Click, btnFlecheClaire.Click, btnFlecheSombre.Click, btnFond.Click, btnBordure.Click, btnDice2.Click

        ' Any sender other than the nine colour buttons maps to Aucun and is ignored.
        Dim mode As CheckerCalibrationMode = ModeDuBoutonCouleur(sender)
        If mode = CheckerCalibrationMode.Aucun Then Return

        Dim libelle As String = CType(sender, Button).Text

        ' When the step bar exists, colour buttons only act at steps 6 and 7. Without a step bar,
        ' no step restriction applies.
        If _barreEtapes IsNot Nothing AndAlso _etape <> 6 AndAlso _etape <> 7 Then Return

        If _photoEnCours Then
            AfficherStatut("Photo déjà en cours : recliquez sur « " & libelle & " » quand elle est arrivée.")
            Return
        End If

        _checkerMode = mode
        ActiverBoutonsCouleurs(False)

        Try
            AfficherStatut(String.Format("« {0} » : nouvelle photo du plateau en cours…", libelle))

            Dim ok As Boolean = Await PrendrePhotoAsync()

            ' If _checkerMode changed while awaiting, the status text for this button is skipped.
            ' Finally still re-enables the buttons.
            If _checkerMode <> mode Then Return

            If ok Then
                AfficherStatut(String.Format("Nouvelle photo prise : cliquez sur « {0} » dans l'image redressée (à droite).", libelle))
            Else
                AfficherStatut(String.Format("Pas de nouvelle photo : cliquez sur « {0} » dans l'image redressée de la photo précédente.", libelle))
            End If
        Finally
            ActiverBoutonsCouleurs(True)
        End Try

    End Sub

    ''' <summary>
    ''' Mode d'étalonnage associé à un bouton de couleur (Aucun pour tout autre objet).
    ''' </summary>
    Private Function ModeDuBoutonCouleur(sender As Object) As CheckerCalibrationMode
        ' Is compares references, so only these exact button instances map to a mode.
        If sender Is btnChecker1 Then Return CheckerCalibrationMode.Joueur1
        If sender Is btnChecker2 Then Return CheckerCalibrationMode.Joueur2
        If sender Is btnDice1 Then Return CheckerCalibrationMode.Dice1
        If sender Is btnDice2 Then Return CheckerCalibrationMode.Dice2
        If sender Is btnCube Then Return CheckerCalibrationMode.Cube
        If sender Is btnFlecheClaire Then Return CheckerCalibrationMode.FlecheClaire
        If sender Is btnFlecheSombre Then Return CheckerCalibrationMode.FlecheSombre
        If sender Is btnFond Then Return CheckerCalibrationMode.Fond
        If sender Is btnBordure Then Return CheckerCalibrationMode.Bordure
        Return CheckerCalibrationMode.Aucun
    End Function

    ''' <summary>
    ''' Active ou désactive les neuf boutons de couleur (désactivés pendant la photo).
    ''' </summary>
    Private Sub ActiverBoutonsCouleurs(actif As Boolean)
        ' This list names the same nine buttons as the Handles clause of BoutonCouleur_Click.
        For Each b As Button In {btnChecker1, btnChecker2, btnDice1, btnDice2, btnCube, btnFlecheClaire, btnFlecheSombre, btnFond, btnBordure}
            b.Enabled = actif
        Next
    End Sub

    Private Enum BordCadre As Integer
        Gauche = 0
        Haut = 1
        Droite = 2
        Bas = 3
    End Enum

    Private Enum CheckerCalibrationMode As Integer
        ''' <summary>
        ''' Zero is the enum default and is what ModeDuBoutonCouleur returns for an unknown sender.
        ''' </summary>
        Aucun = 0
        Joueur1 = 1
        Joueur2 = 2
        Dice1 = 3
        Dice2 = 4
        Cube = 5
        FlecheClaire = 6
        FlecheSombre = 7
        Fond = 8
        Bordure = 9
    End Enum

End Class

Public Class CoupDiffere
    ''' <summary>
    ''' Defaults to -1, as do the three proposed gap and penalty numbers below. ValeurVideau starts
    ''' at 1 and Etat at ARetraiter.
    ''' </summary>
    Public Property IndexLigne As Integer = -1
    Public Property NumeroManche As Integer
    Public Property NumeroCoup As Integer
    Public Property JoueurAuTrait As Integer
    Public Property Horodatage As DateTime
    Public Property ColonneBlanc As Boolean
    Public Property Raison As RaisonDiffere
    Public Property MessageAnalyse As String = ""
    Public Property FichierPhoto As String = ""
    Public Property DesLus As String = ""
    Public Property ValeurVideau As Integer = 1
    Public Property ProprietaireVideau As String = ""
    Public Property PenduleBlancMs As Long
    Public Property PenduleNoirMs As Long
    Public Property Etat As EtatDiffere = EtatDiffere.ARetraiter
    Public Property DesSaisis As String = ""
    Public Property CoupValide As String = ""
    Public Property XgidApres As String = ""
    Public Property DesProposes As String = ""
    Public Property CoupsProposes As String = ""
    Public Property NotationProposee As String = ""
    Public Property CleAvantProposee As String = ""
    Public Property CleApresProposee As String = ""
    Public Property EcartPhotoPropose As Integer = -1
    Public Property EcartPhotoSuivantePropose As Integer = -1
    Public Property PenaliteDesPropose As Integer = -1
    Public Property PlusieursJeuxPropose As Boolean
    Public Property CheminsProchesPropose As Boolean
End Class
