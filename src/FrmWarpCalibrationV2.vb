Imports System.Runtime.InteropServices
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports System.Drawing.Imaging
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmWarpCalibrationV2
    Inherits System.Windows.Forms.Form

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlColor As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Button2 As Button
    Friend WithEvents Button1 As Button
    Friend WithEvents btnRectangle As Button
    Friend WithEvents Panel4 As Panel
    Friend WithEvents btnLoadModel As Button
    Friend WithEvents btnSaveModel As Button
    Friend WithEvents btnQuitter As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents txtAdresse As TextBox
    Friend WithEvents btnPhoto As Button
    Friend WithEvents btnRechercheCamera As Button
    Friend WithEvents btnVerifierCadres As Button
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents picWarp As PictureBox
    Friend WithEvents picSource As PictureBox
    Friend WithEvents btnChecker2 As Button
    Friend WithEvents btnChecker1 As Button
    Friend WithEvents btnDice1 As Button
    Friend WithEvents btnCube As Button
    Friend WithEvents btnFlecheClaire As Button
    Friend WithEvents btnFlecheSombre As Button
    Friend WithEvents btnFond As Button
    Friend WithEvents btnBordure As Button
    Friend WithEvents btnDice2 As Button
    Friend WithEvents lblRotation As Label
    Friend WithEvents nudRotation As NumericUpDown

#Region "Variables & Déclarations"

    Private _warpCalibration As New WarpCalibration()
    Private _warpEngine As New WarpEngine()
    Private _WarpEditor As WarpEditorV2
    Private _WarpChecker As WarpChecker

    ''' <summary>
    ''' One HttpClient for the life of the form. It is reused rather than created for each request.
    ''' </summary>
    Private ReadOnly client As New System.Net.Http.HttpClient

    ''' <summary>
    ''' -1 means no handle is being dragged.
    ''' </summary>
    Private _dragHandle As Integer = -1
    Private _dragging As Boolean = False

    'Couleur de l'équipe 1
    Private Player1ColorARGB As Integer
    'Couleur de l'équipe 2
    Private Player2ColorARGB As Integer
    Private Player1Color As Color
    Private Player2Color As Color

    Private Const ColorTolerance As Double = 60

    Private _derniersResultatsZones As New List(Of CheckerDetector.ZoneDetectionResult)

#End Region

#Region "Variables & Déclarations propres à cette partie"

    Private _checkerMode As CheckerCalibrationMode = CheckerCalibrationMode.Aucun

    '-- Défilement automatique par glisser (sans clic) ----------------------
    '   Si True -> pendant un glissement d'un rectangle, la photo source
    '   défile automatiquement quand le curseur approche du bord visible.
    '   Si False -> défilement automatique désactivé.
    Private Const ActiverDefilementPhotoSource As Boolean = True
    ''' <summary>
    ''' Distance in pixels from the visible edge at which automatic scrolling starts during a drag.
    ''' </summary>
    Private Const MargeDefilementAutomatique As Integer = 30
    ''' <summary>
    ''' Pixels scrolled per automatic scrolling step.
    ''' </summary>
    Private Const PasDefilementAutomatique As Integer = 20
    Private _pnlDefilementSource As Panel = Nothing

    '-- Canevas de la souris : poignées autorisées jusqu'à 40 px de la photo.
    '   Le canevas est la zone où la souris peut saisir une poignée ; il
    '   dépasse l'image de MargeCanevasPoignees pixels de chaque côté.
    Private Const MargeCanevasPoignees As Integer = 40

    '-- Mode assisté ImageSource --------------------------------------------------
    Private _largeurSourceProfil As Integer = 0
    Private _hauteurSourceProfil As Integer = 0

    '-- Zoom sur la photo source (molette de la souris) --------------------------
    '   Si True, la molette de la souris au-dessus de la photo source la zoome
    '   ou la dézoome, centrée sur les coordonnées du curseur.
    Private Const ActiverZoomPhotoSource As Boolean = True
    ''' <summary>
    ''' Zoom grows by this factor per wheel notch: two notches give 1.25 × 1.25 = 1.5625. Ten
    ''' notches would give about 9.31, which is above ZoomMaximumSource.
    ''' </summary>
    Private Const FacteurZoomMolette As Single = 1.25F
    ''' <summary>
    ''' Upper limit of the source photo zoom: eight times.
    ''' </summary>
    Private Const ZoomMaximumSource As Single = 8.0F
    Private _zoomManuelSource As Single = 0


    '-- Pose automatique de rectangles sur la photo source ----------------------
    Private Const ActiverRectanglesParDefautSurPhoto As Boolean = True

    '-- Recherche automatique des caméras au lancement -------------------------
    Private _rechercheCameraEnCours As Boolean = False

    '-- Correction en place des cadres (sans confirmation) ---------------------
    Private Const ActiverCorrectionCadresSansConfirmation As Boolean = True

    '-- Bilan de fin d'installation ---------------------------------------------
    Private Const ActiverBilanInstallation As Boolean = True
    Private Const ActiverCorrectionAvantBilan As Boolean = True
    ''' <summary>
    ''' Maximum number of verification passes before the installation summary.
    ''' </summary>
    Private Const PassesVerificationMax As Integer = 3
    Private Const ActiverEtape9ApresVerificationReussie As Boolean = True
    Private Const ActiverVerificationAutoALEtape8 As Boolean = True
    Private Const ActiverEtapesAReprendre As Boolean = True
    ''' <summary>
    ''' Step 0 is below EtapeCamera, so it is never one of the numbered steps. It is used to name
    ''' the equipment as a subject, as in the lighting entries of EtapesParMotDuSujet.
    ''' </summary>
    Private Const EtapeMateriel As Integer = 0
    Private Const ActiverBilanRassurant As Boolean = True

    '-- Prise de photo --------------------------------------------------------
    Private _photoEnCours As Boolean = False
    Private _dernierePhotoBrute As String = ""
    Private Const ActiverPhotoSourceCentree As Boolean = True

    '-- Rotation du warp --------------------------------------------------------
    Private _majReglagesWarp As Boolean = False
    Private Const DelaiApplicationRotationMs As Integer = 400
    Private Const ActiverRectanglesSuiventRotation As Boolean = True
    Private Const EcartRotationRectanglesSuivisMax As Integer = 45
    Private _timerRotation As Timer = Nothing

    '-- Bulle d'alerte sur l'image --------------------------------------------
    Private Const ActiverAlerteClicImageGauche As Boolean = True
    Private Const DureeBulleImageGaucheMs As Integer = 6000
    ''' <summary>
    ''' A balloon tooltip titled "Image de droite". It is created with the form and stays the same
    ''' instance.
    ''' </summary>
    Private ReadOnly _bulleImageGauche As New ToolTip With {.IsBalloon = True, .ToolTipIcon = ToolTipIcon.Info, .ToolTipTitle = "Image de droite"}

    '-- Calage automatique des cadres après les rectangles --------------------
    Private Const ActiverCadresAutoApresRectangles As Boolean = True
    ''' <summary>
    ''' Maximum number of automatic frame-fitting passes after the rectangles.
    ''' </summary>
    Private Const PassesCalageCadresMax As Integer = 2
    ''' <summary>
    ''' Minimum number of measured frames required for the automatic fitting.
    ''' </summary>
    Private Const CadresMesuresMinCalage As Integer = 3
    Private Const ActiverConfirmationOuiParDefaut As Boolean = True

    '-- Changement d'étape sans scintillement ----------------------------------
    Private Const ActiverEtapeSansScintillement As Boolean = True
    ''' <summary>
    ''' The Win32 message number for WM_SETREDRAW. Windows expects exactly &amp;HB; any other value
    ''' sends a different message.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = &HB
    Private _gelDessin As Integer = 0
    Private _photoDuWarpEtape As Image = Nothing

    '-- Barre d'étapes : titres abrégés et alignés -----------------------------
    Private Const ActiverBarreEtapesAdaptee As Boolean = True
    Private Const HauteurMinBarreEtapes As Integer = 58

    '-- Zoom sur le plateau (étapes de réglage) ------------------------------
    '   Si True, l'image redressée du Warp défile dans une vue zoomée avec
    '   un ascenseur vertical et un ascenseur horizontal.
    Private Const ActiverZoomPlateauRedresse As Boolean = True
    Private Const ActiverAscenseursZoomPlateau As Boolean = True
    ''' <summary>
    ''' 1.0 means the straightened board is shown without zoom.
    ''' </summary>
    Private _zoomWarp As Single = 1.0F
    Private _ascenseurVWarp As VScrollBar = Nothing
    Private _ascenseurHWarp As HScrollBar = Nothing
    Private _centreVueWarp As PointF = PointF.Empty

#End Region

#Region "Parcours des étapes"

    ''' <summary>
    ''' Must equal the highest step constant, EtapeEnregistrement = 9, so that steps 1 to 9 can all
    ''' be reached.
    ''' </summary>
    Private Const NombreEtapes As Integer = 9
    Private Const EtapeCamera As Integer = 1
    Private Const EtapeRectangles As Integer = 2
    Private Const EtapeZones As Integer = 3
    Private Const EtapeLogo As Integer = 4
    Private Const EtapeBandeVideau As Integer = 5
    Private Const EtapeObjets As Integer = 6
    Private Const EtapeDecor As Integer = 7
    Private Const EtapeVerification As Integer = 8
    Private Const EtapeEnregistrement As Integer = 9

    '-- Étapes de l'étalonnage -------------------------------------------------
    Private Const ActiverEtapesEtalonnage As Boolean = True

    '-- Clic sur le plateau ---------------------------------------------------
    '   Si True, le clic gauche simple sur le plateau déclenche la prise de
    '   photo.
    Private Const ActiverPhotoParClicPlateau As Boolean = True


    '-- Vérification fondée sur une nouvelle photo -------------------------
    '   Si True, la vérification des cadres (étape 8) se fait à partir d'une
    '   nouvelle photo.
    Private Const ActiverPhotoNeuveVerification As Boolean = True

    ''' <summary>
    ''' Starts at 0, below EtapeCamera, so no step is shown before the first step change.
    ''' </summary>
    Private _etape As Integer = 0
    Private _verificationFaite As Boolean = False
    Private _barreEtapes As TableLayoutPanel = Nothing
    Private _lblEtape As Label = Nothing
    Private _btnEtapePrecedente As Button = Nothing
    Private _btnEtapeSuivante As Button = Nothing
    Private _btnEnregistrerEtTerminer As Button = Nothing
    Private ReadOnly _btnNumerosEtapes As New List(Of Button)
    Private ReadOnly _bulleOutilsEtapes As New ToolTip

    '-- Choix entre plateau seul et plateau avec logo -------------------------
    Private _lblQuestionLogo As Label = Nothing
    Private _rdoLogoOui As RadioButton = Nothing
    Private _rdoLogoNon As RadioButton = Nothing
    Private _majQuestionLogo As Boolean = False

    '-- Indication d'étape : consignes et action de l'étape -----------------
    Private Const TexteClicPhoto As String = " Un clic sur le plateau, hors des poignées, reprend une photo."
    Private Const TexteZoomPlateau As String = " Ctrl + molette pour zoomer."

    '-- Alignement du bouton Vérification avec le bas du Warp ----------------
    Private Const ActiverAlignementBoutonVerification As Boolean = True

    ''' <summary>
    ''' Declared WithEvents so that handlers can attach with Handles once a CheckBox is assigned.
    ''' Until then it is Nothing.
    ''' </summary>
    Private WithEvents chkPlateauAvecLogo As CheckBox = Nothing

    '-- Tirage des cadres au doigt -------------------------------------------

    Private _cadreSelectionne As Integer = -1
    Private _bordSelectionne As BordCadre = BordCadre.Gauche
    Private _glisserCadre As Boolean = False
    Private Const RayonPoigneeCadre As Integer = 7
    ''' <summary>
    ''' Six frame names. A frame index is valid from 0 to 5, and the -1 in _cadreSelectionne is
    ''' outside that range.
    ''' </summary>
    Private ReadOnly _noms() As String = {"gauche haut", "gauche bas", "droite haut", "droite bas", "logo gauche", "logo droite"}
    Private _timerRecalculCadres As Timer = Nothing
    Private _timerRecalculSource As Timer = Nothing
    ''' <summary>
    ''' Fixed order of the four edges: left, top, right, bottom. Code that walks the edges by
    ''' position relies on this order.
    ''' </summary>
    Private Shared ReadOnly _bords() As BordCadre = {BordCadre.Gauche, BordCadre.Haut, BordCadre.Droite, BordCadre.Bas}

    ''' <summary>
    ''' Maps a word to the steps it concerns. The numbers must follow the step constants: 1 Caméra,
    ''' 2 Rectangles, 3 Zones, 4 Logo, 5 Bande du videau, 6 Dames, dés et videau, 7 Décor. 0 is
    ''' EtapeMateriel, which sits outside the numbered steps. Renumbering a step means updating
    ''' every matching entry here.
    ''' </summary>
    Private Shared ReadOnly EtapesParMotDuSujet As (Motif As String, Etapes As Integer())() = {
        ("cadre", New Integer() {3}),
        ("zone", New Integer() {3}),
        ("rectangle", New Integer() {2}),
        ("logo", New Integer() {4}),
        ("bande", New Integer() {5}),
        ("videau", New Integer() {6, 7}),
        ("dé", New Integer() {6, 7}),
        ("dés", New Integer() {6, 7}),
        ("dame", New Integer() {6, 7}),
        ("joueur", New Integer() {6, 7}),
        ("contraste", New Integer() {6}),
        ("claire", New Integer() {6, 7}),
        ("foncée", New Integer() {6, 7}),
        ("flèche", New Integer() {7}),
        ("fond", New Integer() {7}),
        ("bordure", New Integer() {7}),
        ("décor", New Integer() {7}),
        ("lumière", New Integer() {0, 6, 7}),
        ("éclairage", New Integer() {0, 6, 7}),
        ("reflet", New Integer() {0, 6, 7}),
        ("netteté", New Integer() {1}),
        ("flou", New Integer() {1}),
        ("définition", New Integer() {1}),
        ("résolution", New Integer() {1}),
        ("caméra", New Integer() {1}),
        ("photo", New Integer() {1})
    }

    ''' <summary>
    ''' Indexed by step number. Index 0 stays empty so that entry 1 is EtapeCamera. The array must
    ''' hold NombreEtapes + 1 entries, here 10.
    ''' </summary>
    Private Shared ReadOnly NomsEtapes() As String = {"", "Caméra", "Rectangles", "Zones", "Logo", "Bande du videau", "Dames, dés et videau", "Décor", "Vérification", "Enregistrement"}

#End Region

#Region "Apprentissage de la reconnaissance de l'état des checkers"

    '-- Objet blanc de l'étalonnage ------------------------------------------
    Private Const ActiverObjetBlancEtalonnage As Boolean = True
    ''' <summary>
    ''' Half of the measured area must be bright before an object counts as white.
    ''' </summary>
    Private Const FractionClairePourObjetBlanc As Double = 0.5
    Private Const LuminositeSaturee As Double = 256

    '-- Surfaces claires ----------------------------------------------------
    '   Si True, l'algorithme peut retenir une surface claire en second plan
    '   d'un dé, d'une dame ou du videau.
    Private Const ActiverSurfaceClaireEtalonnage As Boolean = True

    Private Const ActiverPhotoAChaqueBoutonCouleur As Boolean = True

#End Region

    ''' <summary>
    ''' Win32 SendMessageW. It is used with WM_SETREDRAW to stop a control from repainting while a
    ''' step is rebuilt, then to let it repaint again.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Private Shared Function EnvoyerMessageFenetre(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' InitializeComponent creates the designer controls, so it must run before any code uses them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The Finally block makes sure the base Dispose still runs if disposing the components throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
