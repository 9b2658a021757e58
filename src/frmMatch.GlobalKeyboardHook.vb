' Gives the match window its keyboard and clock behaviour. A low-level Windows keyboard hook reads
' the keys of the whole desktop and sorts each one by scan code into clock zones, dice, cube
' answers, undo and photo retake. It posts the chosen action to the form's thread with
' BeginInvoke, and a Ctrl press and release with no other key in between asks for a pause. Shared
' foreground, enabled and text-focus checks decide whether a key may act. The same class colours,
' bevels and labels the two clocks, and it keeps a two-deep history of the reference photo taken
' before a move, under a lock. PenaliserZonesInchangees compares that reference with the current
' photo to damp scores in unchanged areas.
Imports Femto.BackgammonTypes
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Release and system (Alt-held) messages seen in wParam; the hook and SuivreCtrlSeul treat
    ''' plain and system forms of a press or release alike.
    ''' </summary>
    Private Const WM_KEYUP_LL As Integer = &H101
    Private Const WM_SYSKEYDOWN_LL As Integer = &H104
    Private Const WM_SYSKEYUP_LL As Integer = &H105
    ''' <summary>
    ''' Left and right Ctrl virtual-key codes; SuivreCtrlSeul accepts these as well as the generic
    ''' Ctrl code.
    ''' </summary>
    Private Const VK_LCONTROL As Integer = &HA2
    Private Const VK_RCONTROL As Integer = &HA3
    ''' <summary>
    ''' Second scan code treated by ToucheGlobale as a global key, which may act from another window
    ''' once a match is set up.
    ''' </summary>
    Private Const ScanMoinsPave As Integer = 74
    ''' <summary>
    ''' Player names start at three quarters of the label's base font size before any shrinking to
    ''' fit, e.g. 16 pt gives 12 pt.
    ''' </summary>
    Private Const RapportTailleNomPendule As Single = 0.75F
    ''' <summary>
    ''' Below this share of changed pixels (0.5 %) the current photo counts as the reference photo;
    ''' on 640×480 = 307200 pixels that means fewer than 1536 changed pixels.
    ''' </summary>
    Private Const FractionMinChangementPhotoAvantCoup As Double = 0.005
    
    <DllImport("user32.dll")>
    Private Shared Function SetWindowsHookEx(idHook As Integer, lpfn As ProcCrochetClavier, hMod As IntPtr, dwThreadId As UInteger) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function UnhookWindowsHookEx(hhk As IntPtr) As Boolean
    End Function
    
    <DllImport("user32.dll")>
    Private Shared Function CallNextHookEx(hhk As IntPtr, nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
    
    <DllImport("user32.dll")>
    Private Shared Function GetAsyncKeyState(vKey As Integer) As Short
    End Function
    
    <DllImport("user32.dll")>
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function
    
    <DllImport("user32.dll")>
    Private Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef processId As UInteger) As UInteger
    End Function
    
    <DllImport("user32.dll")>
    Private Shared Function IsWindowEnabled(hWnd As IntPtr) As Boolean
    End Function
    

    ''' <summary>
    ''' Pause image set in the designer, captured once as a fallback for when the resource lookup
    ''' finds nothing.
    ''' </summary>
    Private _imagePauseDuConcepteur As Image
    ''' <summary>
    ''' True while the button shows resume rather than pause; the designer image is captured only
    ''' while this is False, so a resume image is never kept as the pause image.
    ''' </summary>
    Private _boutonPauseSurReprendre As Boolean
    ''' <summary>
    ''' Ctrl state as followed by the hook, set on the first Ctrl down and cleared on Ctrl up; the
    ''' hook reads it for Ctrl+Z.
    ''' </summary>
    Private _ctrlEnfonce As Boolean
    ''' <summary>
    ''' Stays True only while Ctrl is held and no other key has gone down since; a Ctrl release that
    ''' finds it True asks for a pause.
    ''' </summary>
    Private _ctrlSeulEnCours As Boolean
    ''' <summary>
    ''' Hook handle, IntPtr.Zero when no hook is installed; installing and removing both test it, so
    ''' repeated calls do nothing.
    ''' </summary>
    Private _crochetClavier As IntPtr
    ' Kept in a field: Windows calls the procedure through this delegate, which must outlive the hook.
    Private _procCrochetClavier As ProcCrochetClavier
    ' user32 exists only on Windows; elsewhere (Mono) the key path uses the WinForms equivalents.
    Private Shared ReadOnly User32Disponible As Boolean = Environment.OSVersion.Platform = PlatformID.Win32NT
    ''' <summary>
    ''' Scan codes of clock-zone keys between their key-down and key-up events.
    ''' </summary>
    Private _touchesPenduleEnfoncees As HashSet(Of Integer)
    Private ReadOnly _chronoVerrou As Object
    Private _chronoTour As Stopwatch
    Private _chronoDernier As Long
    Private _chronoEtapes As List(Of String)
    ''' <summary>
    ''' Font of the name label at first display; every later resize starts from it, so repeated
    ''' calls don't shrink the text step by step.
    ''' </summary>
    Private _policeNomPendule As Font
    ''' <summary>
    ''' Found once and cached: after the first display the label shows the player's name, so a later
    ''' search by text would no longer match.
    ''' </summary>
    Private _libelleNomPenduleBlanc As Label
    Private _libelleNomPenduleNoir As Label

    Private Sub AfficherBoutonPause()
        If _imagePauseDuConcepteur Is Nothing AndAlso pbPause.Image IsNot Nothing AndAlso Not _boutonPauseSurReprendre Then
            _imagePauseDuConcepteur = pbPause.Image
        End If

        _boutonPauseSurReprendre = False
        lblPauseState.Text = Tr("frmMatch.btnPause", "Pause")

        ' The resource icon is preferred, and the designer image is used only if that lookup
        ' fails; with neither, the current image stays.
        Dim imagePause As Image = ImageDeRessource("icnpause")
        If imagePause Is Nothing Then
            imagePause = _imagePauseDuConcepteur
        End If
        If imagePause IsNot Nothing Then
            pbPause.Image = imagePause
        End If
    End Sub

    Private Shared Function ImageDeRessource(nom As String) As Image
        ' A normal lookup for the current resource culture comes first. If it gives nothing, each
        ' entry of the invariant resource set is scanned with a case-insensitive name match, and
        ' any error there is ignored, so the result is just Nothing.
        Dim valeur As Object = My.Resources.Resources.ResourceManager.GetObject(nom, My.Resources.Resources.Culture)

        If valeur Is Nothing Then
            Try
                Dim ensembleDeRessources As System.Resources.ResourceSet =
                    My.Resources.Resources.ResourceManager.GetResourceSet(CultureInfo.InvariantCulture, True, True)

                If ensembleDeRessources IsNot Nothing Then
                    For Each ressource As DictionaryEntry In ensembleDeRessources
                        If String.Equals(CStr(ressource.Key), nom, StringComparison.OrdinalIgnoreCase) Then
                            valeur = ressource.Value
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
        End If

        ' Icons are turned into bitmaps; a value that is neither Icon nor Image gives Nothing.
        If TypeOf valeur Is Icon Then
            Return CType(valeur, Icon).ToBitmap()
        Else
            Return TryCast(valeur, Image)
        End If
    End Function

    Private Shared Function RoleToucheClavier(scan As Integer, etendue As Boolean) As Integer
        ' Returns 0 for the left clock zone, 1 for the right, 2 for the ScanAbandon set and -1
        ' otherwise. Extended keys are rejected first, so their scan codes never count;
        ' ScanAbandon is tested before the zones, so a code in both gets 2.
        If etendue Then
            Return -1
        ElseIf ScanAbandon.Contains(scan) Then
            Return 2
        ElseIf ScanZoneGauche.Contains(scan) Then
            Return 0
        ElseIf ScanZoneDroite.Contains(scan) Then
            Return 1
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Only these two codes may act without the application in front; PenduleClavierAutorisee
    ''' applies that rule.
    ''' </summary>
    Private Shared Function ToucheGlobale(scan As Integer) As Boolean
        Return scan = 1 OrElse scan = ScanMoinsPave
    End Function

    Private Sub InstallerCrochetClavier()
        ' Without user32 (Mono) there is no hook: the clocks are pressed with the mouse.
        If _crochetClavier <> IntPtr.Zero OrElse Not User32Disponible Then Return
        _procCrochetClavier = AddressOf CrochetClavierProc
        ' Thread 0: a low-level hook sees the keys of the whole desktop, so the clocks answer even
        ' when another window has the focus.
        _crochetClavier = SetWindowsHookEx(WH_KEYBOARD_LL, _procCrochetClavier, Marshal.GetHINSTANCE(GetType(frmMatch).Module), 0UI)
    End Sub

    Private Sub RetirerCrochetClavier()
        If _crochetClavier = IntPtr.Zero Then
            Return
        End If

        Try
            ' A failed unhook is ignored and the handle is cleared anyway, so a later
            ' InstallerCrochetClavier installs a fresh hook.
            UnhookWindowsHookEx(_crochetClavier)
        Catch ex As Exception
        End Try

        _crochetClavier = IntPtr.Zero
    End Sub

    Private Function CrochetClavierProc(nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        Try
            ' A negative nCode goes straight to the next hook without being inspected. All the
            ' work is wrapped, so an exception is dropped and the key still reaches the chain.
            If nCode >= 0 Then
                Dim messageClavier As Integer = wParam.ToInt32()

                ' lParam points to the low-level keyboard structure: the virtual-key code at
                ' offset 0, the hardware scan code at offset 4 (only its low byte is kept), and
                ' the flags at offset 8, whose bit 0 marks an extended key.
                Dim codeTouche As Integer = Marshal.ReadInt32(lParam, 4) And &HFF
                Dim toucheEtendue As Boolean = (Marshal.ReadInt32(lParam, 8) And 1) <> 0

                ' Runs for every event, including keys acted on below, so any other key-down
                ' between Ctrl down and Ctrl up, Z included, cancels the lone-Ctrl pause.
                SuivreCtrlSeul(Marshal.ReadInt32(lParam, 0), messageClavier)

                Dim roleTouche = frmMatch.RoleToucheClavier(codeTouche, toucheEtendue)

                ' Other key-downs are posted like the clock press: Ctrl+Z undoes the last move,
                ' keypad 1 / 0 take / refuse the cube offered, digits (Backspace clears) give the
                ' dice waited for or the top-bar dice in manual mode, Space retakes the photo.
                If messageClavier = WM_KEYDOWN AndAlso PenduleClavierAutorisee(codeTouche) Then
                    ' The branches are exclusive and ordered. With Ctrl held only Z acts, so Ctrl
                    ' with a digit never types a die. A cube answer comes before dice entry, dice
                    ' entry before manual top-bar dice, and the photo retake is last. A valeurDe
                    ' of zero or less reaches dice entry only for ScanRetourArriere.
                    Dim valeurDe As Integer = ValeurToucheDe(codeTouche, toucheEtendue)
                    If _ctrlEnfonce Then
                        If Marshal.ReadInt32(lParam, 0) = Keys.Z Then BeginInvoke(New Action(AddressOf AnnulerDernierCoupParClavier))
                    ElseIf _reponseVideauPaveActive AndAlso Not toucheEtendue AndAlso (codeTouche = ScanPave1ReponseVideau OrElse codeTouche = 82) Then
                        ' The Boolean passed is True for ScanPave1ReponseVideau and False for the
                        ' other accepted code.
                        BeginInvoke(New Action(Sub() RepondreVideauAuPave(codeTouche = ScanPave1ReponseVideau)))
                    ElseIf SaisieDesClavierActive AndAlso (valeurDe > 0 OrElse codeTouche = ScanRetourArriere) Then
                        BeginInvoke(New Action(Sub() TaperToucheDe(valeurDe)))
                    ElseIf SaisieDesManuelleClavierActive() AndAlso ModeManuelPur() AndAlso valeurDe > 0 Then
                        BeginInvoke(New Action(Sub() TaperDeManuel(valeurDe)))
                    ElseIf codeTouche = 57 Then
                        BeginInvoke(New Action(Sub() pbRetakePhoto_Click(pbRetakePhoto, EventArgs.Empty)))
                    End If
                End If

                ' Of the zone roles, only the two clock zones are acted on here. Roles 2 and -1
                ' just fall through to the chaining call.
                If roleTouche = 0 OrElse roleTouche = 1 Then
                    ' A release only removes the code from the held set, so the next press of that
                    ' key counts as new.
                    Dim touchePenduleRelachee = messageClavier = WM_KEYUP_LL OrElse
                        messageClavier = WM_SYSKEYUP_LL
                    Dim nouvelleTouchePendule = messageClavier = WM_KEYDOWN OrElse
                        messageClavier = WM_SYSKEYDOWN_LL
                    If touchePenduleRelachee Then
                        _touchesPenduleEnfoncees.Remove(codeTouche)
                    ElseIf nouvelleTouchePendule Then
                        ' Add returns False when the code is already held, which filters out
                        ' auto-repeat key-downs.
                        Dim premiereDescente As Boolean = _touchesPenduleEnfoncees.Add(codeTouche)
                        ' VB binds AndAlso tighter than OrElse, so this reads: keyboard dice
                        ' entry, or manual dice entry in pure manual mode, and the key also gives
                        ' a die value. Such a key is left to the dice branch above instead of
                        ' pressing a clock.
                        Dim touchePenduleBloqueeParMenu = (SaisieDesClavierActive OrElse SaisieDesManuelleClavierActive() AndAlso ModeManuelPur()) AndAlso
                            ValeurToucheDe(codeTouche, toucheEtendue) > 0
                        ' A clock is pressed only on the first down, when no dice mode claims the
                        ' key, neither Ctrl nor Alt is held, and PenduleClavierAutorisee passes.
                        If premiereDescente AndAlso Not touchePenduleBloqueeParMenu AndAlso Not CtrlOuAltEnfoncee() AndAlso PenduleClavierAutorisee(codeTouche) Then
                            Dim gauche As Boolean = (roleTouche = 0)
                            ' The click is posted to the form's queue rather than run inside the
                            ' hook, so the hook returns promptly.
                            ' While the start check waits to be run again, the key runs it
                            ' instead of pressing the clock.
                            BeginInvoke(New Action(Sub() If Not RelancerControleDepartAuClavier() Then AppuyerPenduleClavier(gauche)))
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        ' The key is always handed on and never swallowed, so the focused application still
        ' receives it.
        Return If(User32Disponible, CallNextHookEx(_crochetClavier, nCode, wParam, lParam), IntPtr.Zero)
    End Function

    Private Sub SuivreCtrlSeul(vk As Integer, messageClavier As Integer)
        ' vk is the virtual-key code from offset 0 of the hook structure.
        Dim ctrl As Boolean = vk = VK_LCONTROL OrElse vk = VK_RCONTROL OrElse vk = VK_CONTROL
        Dim ctrlEnfonce As Boolean = messageClavier = WM_KEYDOWN OrElse messageClavier = WM_SYSKEYDOWN_LL
        Dim ctrlRelache As Boolean = messageClavier = WM_KEYUP_LL OrElse messageClavier = WM_SYSKEYUP_LL

        ' Any other key-down ends the lone-Ctrl sequence, but releases of other keys don't.
        If Not ctrl Then
            If ctrlEnfonce Then _ctrlSeulEnCours = False
            Return
        End If

        If ctrlEnfonce Then
            ' Auto-repeat sends repeated Ctrl downs. Only the first one starts the sequence, so
            ' holding Ctrl can't revive a sequence that another key has already cancelled.
            If Not _ctrlEnfonce Then
                _ctrlEnfonce = True
                _ctrlSeulEnCours = True
            End If
        ElseIf ctrlRelache Then
            _ctrlEnfonce = False
            ' The flag is read and cleared before posting, so one Ctrl tap gives at most one pause
            ' click. That click happens only if PauseClavierAutorisee passes at release time.
            Dim pauseDemandee As Boolean = _ctrlSeulEnCours
            _ctrlSeulEnCours = False
            If pauseDemandee AndAlso PauseClavierAutorisee() Then
                BeginInvoke(New Action(Sub() pbPause_Click(pbPause, EventArgs.Empty)))
            End If
        End If
    End Sub

    Private Function PauseClavierAutorisee() As Boolean
        ' Needs a live, enabled window and an initialized match; IsWindowEnabled is used when
        ' user32 is present and the WinForms Enabled property otherwise.
        If Not IsHandleCreated OrElse IsDisposed OrElse Not _matchInitialized OrElse Not If(User32Disponible, IsWindowEnabled(Handle), Enabled) Then
            Return False
        End If

        ' The foreground window's process id is compared with this process. If they differ, an
        ' active form of this application still counts as in front. Without user32 the id stays 0
        ' and only the Form.ActiveForm test applies.
        Dim processusPremierPlan As UInteger = 0UI
        If User32Disponible Then GetWindowThreadProcessId(GetForegroundWindow(), processusPremierPlan)
        Dim applicationAuPremierPlan As Boolean = processusPremierPlan = CUInt(Process.GetCurrentProcess().Id)
        If Not applicationAuPremierPlan AndAlso Form.ActiveForm IsNot Nothing Then
            applicationAuPremierPlan = True
        End If
        If Not applicationAuPremierPlan Then Return False
        ' Unlike the clock keys, no key escapes the text-field check here.
        Return Not SaisieBloqueToucheZone()
    End Function

    Private Function SaisieBloqueToucheZone() As Boolean
        ' Focus is followed through nested containers, and only a text box can block. Before the
        ' match is initialized any text box blocks. _editeurMat always blocks, a read-only or
        ' single-line box never does, and an editable multi-line box does.
        Dim champTexte As TextBoxBase = TryCast(ControleActifProfond(), TextBoxBase)
        If champTexte Is Nothing Then
            Return False
        ElseIf Not _matchInitialized Then
            Return True
        ElseIf champTexte Is _editeurMat Then
            Return True
        ElseIf champTexte.ReadOnly OrElse Not champTexte.Multiline Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Shared Function CtrlOuAltEnfoncee() As Boolean
        If Not User32Disponible Then Return (Control.ModifierKeys And (Keys.Control Or Keys.Alt)) <> Keys.None
        ' The high bit &H8000 of GetAsyncKeyState is set while the key is down; without user32 the
        ' WinForms ModifierKeys answers the same question.
        Return (GetAsyncKeyState(VK_CONTROL) And &H8000) <> 0 OrElse
            (GetAsyncKeyState(VK_MENU) And &H8000) <> 0
    End Function

    Private Function PenduleClavierAutorisee(scan As Integer) As Boolean
        ' Also gates every key-down action in the hook, so undo, dice, cube and photo keys follow
        ' the same window and focus rules as the clocks.
        If Not IsHandleCreated OrElse IsDisposed OrElse Not If(User32Disponible, IsWindowEnabled(Handle), Enabled) Then
            Return False
        End If

        Dim processusPremierPlan As UInteger = 0UI
        If User32Disponible Then GetWindowThreadProcessId(GetForegroundWindow(), processusPremierPlan)
        Dim applicationAuPremierPlan As Boolean = processusPremierPlan = CUInt(Process.GetCurrentProcess().Id)
        If Not applicationAuPremierPlan AndAlso Form.ActiveForm IsNot Nothing Then
            applicationAuPremierPlan = True
        End If

        ' Order matters. A focused text box blocks every key except scan code 1 when the
        ' application is in front. Then the two global keys need either the application in front
        ' or an initialized match, and every other key needs both. E.g. with the match
        ' initialized, ScanMoinsPave works from another window while a zone key there is refused.
        If applicationAuPremierPlan AndAlso scan <> 1 AndAlso SaisieBloqueToucheZone() Then
            Return False
        ElseIf ToucheGlobale(scan) Then
            Return applicationAuPremierPlan OrElse _matchInitialized
        Else
            Return applicationAuPremierPlan AndAlso _matchInitialized
        End If
    End Function

    Private Sub ChronoDemarrer()
    End Sub

    Private Sub ChronoEtape(nom As String)
    End Sub

    Private Sub ChronoTerminer(warpFileName As String, statut As String)
        JournaliserPhotoArchive(warpFileName, statut)
    End Sub

    Private Function ControleActifProfond() As Control
        'Suivre jusqu'au bout la chaîne ActiveControl des ContainerControl pour atteindre le vrai
        'contrôle ayant le focus. ActiveControl seul s'arrête au premier conteneur.
        Dim controle As Control = ActiveControl
        Dim conteneur As ContainerControl = TryCast(controle, ContainerControl)
        While conteneur IsNot Nothing AndAlso conteneur.ActiveControl IsNot Nothing
            controle = conteneur.ActiveControl
            conteneur = TryCast(controle, ContainerControl)
        End While
        Return controle
    End Function

    Private Function JoueurDePendule(c As Control) As PlayerColor
        ' Walks up the parent chain: a clock panel decides the colour itself, or else the first
        ' control whose Tag holds a PlayerColor does; reaching the top gives PlayerColor.Aucun.
        While c IsNot Nothing
            If c Is pnlClockWhite Then Return PlayerColor.White
            If c Is pnlClockBlack Then Return PlayerColor.Black
            If TypeOf c.Tag Is PlayerColor Then Return CType(c.Tag, PlayerColor)
            c = c.Parent
        End While
        Return PlayerColor.Aucun
    End Function

    Private Sub AppuyerPenduleClavier(gauche As Boolean)
        If pnlClockWhite Is Nothing OrElse pnlClockBlack Is Nothing Then Return
        ' Left and right follow the clocks' screen positions, not their colours. Each panel's
        ' top-left corner is converted to screen X, and white counts as left on a tie. E.g. white
        ' at X=800 and black at X=100 make blancEstAGauche False, so a left-zone key (gauche True)
        ' selects the black clock.
        Dim blancEstAGauche As Boolean = pnlClockWhite.PointToScreen(System.Drawing.Point.Empty).X <= pnlClockBlack.PointToScreen(System.Drawing.Point.Empty).X
        Dim pendule As Control = If(gauche = blancEstAGauche, CType(pnlClockWhite, Control), CType(pnlClockBlack, Control))
        ClockControl_Click(pendule, EventArgs.Empty)
    End Sub

    Private Sub AfficherNomsSurPendules(nomBlanc As String, nomNoir As String)
        ' Labels are looked up by tag or by their designer text, falling back to the title labels
        ' when the search finds nothing.
        If _libelleNomPenduleBlanc Is Nothing AndAlso pnlClockWhite IsNot Nothing Then
            _libelleNomPenduleBlanc = If(TrouverLibelleNomPendule(pnlClockWhite, "Blanc"), lblWhiteTitle)
        End If
        If _libelleNomPenduleNoir Is Nothing AndAlso pnlClockBlack IsNot Nothing Then
            _libelleNomPenduleNoir = If(TrouverLibelleNomPendule(pnlClockBlack, "Noir"), lblBlackTitle)
        End If

        Dim libelleBlanc As Label = _libelleNomPenduleBlanc
        Dim libelleNoir As Label = _libelleNomPenduleNoir
        If libelleBlanc Is Nothing AndAlso libelleNoir Is Nothing Then Return

        ' Blank names fall back to the translated colour titles, and other names are trimmed.
        Dim texteBlanc As String = If(String.IsNullOrWhiteSpace(nomBlanc),
                                    Tr("frmMatch.lblWhiteTitle", "BLANC"),
                                    nomBlanc.Trim())
        Dim texteNoir As String = If(String.IsNullOrWhiteSpace(nomNoir),
                                    Tr("frmMatch.lblBlackTitle", "NOIR"),
                                    nomNoir.Trim())

        Dim contexte As Label = If(libelleBlanc, libelleNoir)
        Dim policesDejaCreees As Boolean = _policeNomPendule IsNot Nothing
        ' The font captured on the first call is the base for all later calls. policesDejaCreees
        ' is False on that first call, so the fonts first set on the labels are not disposed then.
        If _policeNomPendule Is Nothing Then _policeNomPendule = contexte.Font
        Dim famillePolice As FontFamily = _policeNomPendule.FontFamily
        Dim stylePolice As FontStyle = _policeNomPendule.Style
        Dim taillePolice As Single = _policeNomPendule.Size * RapportTailleNomPendule

        Try
            Dim police As Font = New Font(famillePolice, taillePolice, stylePolice)
            ' Shrinks one point at a time while either fixed-size label is too narrow, and stops
            ' at 7 points even if the text still overflows; AutoSize labels are not measured. E.g.
            ' 12 pt that overflows tries 11, 10 and so on down to 7.
            Do While taillePolice > 7 AndAlso
                    ((libelleBlanc IsNot Nothing AndAlso Not libelleBlanc.AutoSize AndAlso TextRenderer.MeasureText(texteBlanc, police).Width > libelleBlanc.ClientSize.Width) OrElse
                     (libelleNoir IsNot Nothing AndAlso Not libelleNoir.AutoSize AndAlso TextRenderer.MeasureText(texteNoir, police).Width > libelleNoir.ClientSize.Width))
                taillePolice -= 1
                police.Dispose()
                police = New Font(famillePolice, taillePolice, stylePolice)
            Loop

            If libelleBlanc IsNot Nothing Then
                Dim anciennePoliceBlanc As Font = libelleBlanc.Font
                libelleBlanc.Font = police
                ' The replaced font is disposed only on later calls, and only when it is neither
                ' the base font nor the one just set.
                If policesDejaCreees AndAlso anciennePoliceBlanc IsNot _policeNomPendule AndAlso anciennePoliceBlanc IsNot police Then anciennePoliceBlanc.Dispose()
                libelleBlanc.Text = texteBlanc
            End If
            If libelleNoir IsNot Nothing Then
                Dim anciennePoliceNoir As Font = libelleNoir.Font
                libelleNoir.Font = New Font(famillePolice, taillePolice, stylePolice)
                If policesDejaCreees AndAlso anciennePoliceNoir IsNot _policeNomPendule AndAlso anciennePoliceNoir IsNot libelleNoir.Font Then anciennePoliceNoir.Dispose()
                libelleNoir.Text = texteNoir
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Function TrouverLibelleNomPendule(parent As Control, texteOrigine As String) As Label
        ' Depth-first search, and the first match wins. A match is a label other than the time and
        ' delay labels whose Tag is "NomJoueurPendule:" plus texteOrigine, or whose trimmed text
        ' equals texteOrigine ignoring case. Returns Nothing when none matches.
        For Each enfant As Control In parent.Controls
            Dim libelle As Label = TryCast(enfant, Label)
            If libelle IsNot Nothing AndAlso libelle IsNot lblWhiteMain AndAlso libelle IsNot lblBlackMain AndAlso
               libelle IsNot lblWhiteDelay AndAlso libelle IsNot lblBlackDelay AndAlso
               (If(TryCast(libelle.Tag, String), "") = "NomJoueurPendule:" & texteOrigine OrElse
                String.Equals(libelle.Text.Trim(), texteOrigine, StringComparison.OrdinalIgnoreCase)) Then
                Return libelle
            End If

            Dim trouve As Label = TrouverLibelleNomPendule(enfant, texteOrigine)
            If trouve IsNot Nothing Then Return trouve
        Next
        Return Nothing
    End Function

    Private Shared Function NomFichierMatAvecHeure(nomFichier As String, dateMatch As Date) As String
        ' Null or blank names come back unchanged. The hour and minute of dateMatch are inserted
        ' before the extension, and a missing extension becomes .mat: partie.mat at 09:30 gives
        ' partie_09-30.mat, and so does partie. The folder, if any, is kept.
        If String.IsNullOrWhiteSpace(nomFichier) Then Return nomFichier

        Dim dossier As String = Path.GetDirectoryName(nomFichier)
        Dim racine As String = Path.GetFileNameWithoutExtension(nomFichier)
        Dim extension As String = Path.GetExtension(nomFichier)
        If String.IsNullOrEmpty(extension) Then extension = ".mat"

        Dim nomAvecHeure As String = $"{racine}_{dateMatch:HH-mm}{extension}"
        If String.IsNullOrEmpty(dossier) Then Return nomAvecHeure
        Return Path.Combine(dossier, nomAvecHeure)
    End Function

    Private Sub pbResetDelay_Click(sender As Object, e As EventArgs) Handles pbResetDelay.Click, lblResetDelayState.Click
        ' Ignored in pure manual mode; otherwise the remaining delay goes back to its initial
        ' value and is redrawn.
        If ModeManuelPur() Then Return
        _delayRestant = _delayInitial
        AfficherDelai()
    End Sub

    Private Sub UpdateClockHighlight()
        If boardPanel Is Nothing Then Return

        Dim whiteColor As Color = boardPanel.WhiteCheckerRenderColor
        Dim blackColor As Color = boardPanel.BlackCheckerRenderColor
        Dim jActif As PlayerColor = boardPanel.ActivePlayer

        ' In automatic mode the form's own active player overrides the board's, but only when it
        ' is White or Black.
        If _modeAutomatique Then
            If _joueurActif = PlayerColor.White _
               OrElse _joueurActif = PlayerColor.Black Then
                jActif = _joueurActif
            End If
        End If

        ' The waiting player's clock has its colour multiplied by FractionReponseMinimaleDe; with
        ' no active player both clocks keep their colour.
        If jActif = PlayerColor.White Then
            pnlClockWhite.BackColor = whiteColor
            pnlClockBlack.BackColor = frmMatch.DarkenColor(blackColor, FractionReponseMinimaleDe)
        ElseIf jActif = PlayerColor.Black Then
            pnlClockWhite.BackColor = frmMatch.DarkenColor(whiteColor, FractionReponseMinimaleDe)
            pnlClockBlack.BackColor = blackColor
        Else
            pnlClockWhite.BackColor = whiteColor
            pnlClockBlack.BackColor = blackColor
        End If

        ' Text colours are chosen after the backgrounds are final, so they stay readable on a
        ' darkened clock.
        lblWhiteDelay.ForeColor = frmMatch.CouleurDelaiLisible(pnlClockWhite.BackColor)
        lblBlackDelay.ForeColor = frmMatch.CouleurDelaiLisible(pnlClockBlack.BackColor)
        lblWhiteMain.ForeColor = frmMatch.CouleurTextePenduleLisible(pnlClockWhite.BackColor)
        lblBlackMain.ForeColor = frmMatch.CouleurTextePenduleLisible(pnlClockBlack.BackColor)
        If _libelleNomPenduleBlanc IsNot Nothing Then
            _libelleNomPenduleBlanc.ForeColor = frmMatch.CouleurTextePenduleLisible(pnlClockWhite.BackColor)
        End If
        If _libelleNomPenduleNoir IsNot Nothing Then
            _libelleNomPenduleNoir.ForeColor = frmMatch.CouleurTextePenduleLisible(pnlClockBlack.BackColor)
        End If

        ' Invalidate(True) repaints the children too, so the labels and the bevel from
        ' PnlClock_Paint follow the new colour.
        pnlClockWhite.Invalidate(True)
        pnlClockBlack.Invalidate(True)
    End Sub

    Private Shared Function CouleurTextePenduleLisible(fond As Color) As Color
        ' Weighted luminance 0.299 R + 0.587 G + 0.114 B with a cut at 150. Mid grey (128,128,128)
        ' gives 128, so white text; pale yellow (255,255,128) gives about 241, so black text.
        Dim luminance As Double = 0.299 * fond.R + 0.587 * fond.G + 0.114 * fond.B
        If luminance >= 150 Then
            Return Color.Black
        Else
            Return Color.White
        End If
    End Function

    Private Shared Function CouleurDelaiLisible(fond As Color) As Color
        ' Same luminance test as CouleurTextePenduleLisible, choosing between the two delay
        ' colours.
        Dim luminance As Double = 0.299 * fond.R + 0.587 * fond.G + 0.114 * fond.B
        If luminance >= 150 Then
            Return CouleurDelaiSurFondClair
        Else
            Return CouleurDelaiSurFondSombre
        End If
    End Function

    Private Shared Function LightenColor(c As Color, factor As Double) As Color
        ' Moves each channel toward 255 by factor and keeps alpha; CInt rounds .5 to even, so
        ' R=100 with 0.5 gives 177.5, which becomes 178.
        Return Color.FromArgb(CInt(c.A),
            CInt(c.R + (255 - c.R) * factor),
            CInt(c.G + (255 - c.G) * factor),
            CInt(c.B + (255 - c.B) * factor))
    End Function

    Private Sub PnlClock_Paint(sender As Object, e As PaintEventArgs)
        Dim p As Panel = CType(sender, Panel)
        Dim bg As Color = p.BackColor
        Dim highlight As Color = LightenColor(bg, 0.5)
        Dim shadow As Color = frmMatch.DarkenColor(bg, 0.4)
        ' Width-1 and Height-1 keep the right and bottom lines inside the panel. Light top and
        ' left edges with dark bottom and right edges give a raised bevel, and the 3-pixel pens
        ' are centred on these lines, so part of each stroke falls outside the panel.
        Dim r As Rectangle = New Rectangle(0, 0, p.Width - 1, p.Height - 1)
        Using hPen As New Pen(highlight, 3), sPen As New Pen(shadow, 3)
            e.Graphics.DrawLine(hPen, r.Left, r.Top, r.Right, r.Top)
            e.Graphics.DrawLine(hPen, r.Left, r.Top, r.Left, r.Bottom)
            e.Graphics.DrawLine(sPen, r.Left, r.Bottom, r.Right, r.Bottom)
            e.Graphics.DrawLine(sPen, r.Right, r.Top, r.Right, r.Bottom)
        End Using
    End Sub

    Private Shared Function DarkenColor(c As Color, factor As Double) As Color
        ' Scales each channel toward black and keeps alpha; factor 0.4 turns 200 into 80.
        Return Color.FromArgb(CInt(c.A),
                  CInt(c.R * factor),
                  CInt(c.G * factor),
                  CInt(c.B * factor))
    End Function

    Private Sub NoterPhotoAvantCoupAuDebutCapture()
        'on garde le nom de la photo d'avant coup au début de la capture
        SyncLock _verrouPhotoAvantCoup
            ' RendrePhotoAvantCoupPourReprise later compares the current name with this one to
            ' tell whether the reference was replaced during the capture.
            _photoAvantCoupNomAuDebutCapture = _photoAvantCoupNom
        End SyncLock
    End Sub

    Private Sub RendrePhotoAvantCoupPourReprise()
        'Si la photo d'avant le coup a changé depuis le début de la capture,
        'on reprend la photo d'avant le coup précédente.
        SyncLock _verrouPhotoAvantCoup
            ' Nothing is undone when the reference name is unchanged since the capture began
            ' (compared ignoring case), or when no previous photo is kept.
            If String.Equals(_photoAvantCoupNom, _photoAvantCoupNomAuDebutCapture, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            If _photoAvantCoupPrecedente Is Nothing Then
                Return
            End If

            Dim photoDoutee As String = Path.GetFileName(_photoAvantCoupNom)

            ' The current reference is disposed and the previous one takes its place with its
            ' name, origin and position flag. The previous slot is then emptied, so only one step
            ' back is possible, and the start-of-capture name is resynced so a second call does
            ' nothing.
            _photoAvantCoup?.Dispose()
            _photoAvantCoup = _photoAvantCoupPrecedente
            _photoAvantCoupNom = _photoAvantCoupPrecedenteNom
            _photoAvantCoupOrigine = _photoAvantCoupPrecedenteOrigine
            _photoAvantCoupPositionSure = _photoAvantCoupPrecedentePositionSure
            _photoAvantCoupPrecedente = Nothing
            _photoAvantCoupPrecedenteNom = ""
            _photoAvantCoupNomAuDebutCapture = _photoAvantCoupNom
        End SyncLock
    End Sub

    Private Sub MemoriserPhotoAvantCoup(warpFileName As String, origine As String, Optional positionSure As Boolean = True)
        'On enregistre la photo de référence des photos d'après le prochain coup

        If Not String.IsNullOrEmpty(warpFileName) Then
            Try
                ' The new photo must be a non-empty 3-channel image, as PenaliserZonesInchangees
                ' expects. Anything else, or a read error, leaves both slots untouched.
                Dim nouvellePhoto As Mat = LireWarp(warpFileName)
                If nouvellePhoto Is Nothing OrElse nouvellePhoto.Empty() OrElse
                   nouvellePhoto.Channels() <> 3 Then
                    nouvellePhoto?.Dispose()
                    Return
                End If

                SyncLock _verrouPhotoAvantCoup
                    ' Two-deep history: the older previous photo is disposed, the current one
                    ' becomes previous and the new one becomes current, all under the lock shared
                    ' with the comparison.
                    _photoAvantCoupPrecedente?.Dispose()
                    _photoAvantCoupPrecedente = _photoAvantCoup
                    _photoAvantCoupPrecedenteNom = _photoAvantCoupNom
                    _photoAvantCoupPrecedenteOrigine = _photoAvantCoupOrigine
                    _photoAvantCoupPrecedentePositionSure = _photoAvantCoupPositionSure

                    _photoAvantCoup = nouvellePhoto
                    _photoAvantCoupNom = warpFileName
                    _photoAvantCoupOrigine = origine
                    _photoAvantCoupPositionSure = positionSure
                End SyncLock
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Function PenaliserZonesInchangees(src As Mat, scores As Mat, tailleFenetre As Integer) As Mat
        'Compare la photo courante avec la photo d'avant le coup et atténue les scores
        'des zones dont l'image n'a pas changé.
        'Retourne la densité de changement (Float32, 0..1), ou Nothing si la comparaison ne peut pas être faite.
        If src Is Nothing OrElse src.Empty() OrElse src.Channels() <> 3 Then
            MemoriserMasqueChangement(Nothing, "comparaison désactivée ou photo illisible")
            Return Nothing
        End If

        Dim avant As Mat = Nothing
        Dim nomAvant As String = ""
        Dim positionAvantSure As Boolean = False
        ' The reference is cloned under the lock, so the comparison can run outside it while the
        ' other methods replace and dispose the shared Mat.
        SyncLock _verrouPhotoAvantCoup
            If _photoAvantCoup IsNot Nothing AndAlso Not _photoAvantCoup.Empty() Then
                avant = _photoAvantCoup.Clone()
                positionAvantSure = _photoAvantCoupPositionSure
                nomAvant = $"{Path.GetFileName(_photoAvantCoupNom)} ({_photoAvantCoupOrigine})"
            End If
        End SyncLock
        If avant Is Nothing Then
            MemoriserMasqueChangement(Nothing, "aucune photo d'avant le coup (pas encore de départ conforme)")
            Return Nothing
        End If

        Try
            Using avant
                ' A pixel-wise comparison needs equal sizes; a mismatch leaves scores untouched.
                If avant.Width <> src.Width OrElse avant.Height <> src.Height Then
                    MemoriserMasqueChangement(Nothing, "photo d'avant le coup d'une autre taille")
                    Return Nothing
                End If

                Using srcLocal As New Mat(), avantLocal As New Mat(), diff As New Mat(), maxCanaux As New Mat(), seuille As New Mat(), masque As New Mat(), masqueFloat As New Mat(), douceChangement As New Mat()

                    ' Both images go through the same DetailsLocauxReferenceLogo step before the
                    ' absolute difference, so they are compared on equal terms.
                    DetailsLocauxReferenceLogo(src, srcLocal)
                    DetailsLocauxReferenceLogo(avant, avantLocal)
                    Cv2.Absdiff(srcLocal, avantLocal, diff)
                    Dim canaux As Mat() = Cv2.Split(diff)
                    Try
                        ' A pixel's change is its largest difference over the three channels.
                        Cv2.Max(canaux(0), canaux(1), maxCanaux)
                        Cv2.Max(maxCanaux, canaux(2), maxCanaux)
                    Finally
                        For Each canal In canaux
                            canal.Dispose()
                        Next
                    End Try

                    ' Differences above 40 become 255 and the rest 0. The 5×5 opening removes
                    ' isolated specks, and the 9×9 dilation widens what remains.
                    Cv2.Threshold(maxCanaux, seuille, 40, 255, ThresholdTypes.Binary)
                    seuille.ConvertTo(masque, MatType.CV_8UC1)
                    Using element3 As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New OpenCvSharp.Size(5, 5)), element9 As Mat = Cv2.GetStructuringElement(MorphShapes.Ellipse, New OpenCvSharp.Size(9, 9))
                        Cv2.MorphologyEx(masque, masque, MorphTypes.Open, element3)
                        Cv2.Dilate(masque, masque, element9)
                    End Using
                    ' Share of changed pixels. Below the minimum the photos count as the same;
                    ' above 40 % the whole view is taken to have moved or changed lighting. Either
                    ' way Nothing is returned and scores stay as they were.
                    Dim changementGlobal As Double = CDbl(Cv2.CountNonZero(masque)) / (masque.Rows * masque.Cols)
                    If changementGlobal < FractionMinChangementPhotoAvantCoup Then
                        MemoriserMasqueChangement(Nothing, "même photo que celle d'avant le coup")
                        Return Nothing
                    ElseIf changementGlobal > 0.4 Then
                        MemoriserMasqueChangement(Nothing, $"{changementGlobal:P0} du plateau changé (caméra bougée ou éclairage)")
                        Return Nothing
                    End If

                    ' The mask is scaled to 0..1. A normalised tailleFenetre×tailleFenetre box
                    ' filter then gives the share of changed pixels around each pixel, with edges
                    ' mirrored.
                    masque.ConvertTo(masqueFloat, MatType.CV_32FC1, 1 / 255.0)
                    Dim chiffres As New Mat()
                    Cv2.BoxFilter(masqueFloat, chiffres, MatType.CV_32FC1, New OpenCvSharp.Size(tailleFenetre, tailleFenetre), Nothing, True, BorderTypes.Reflect101)

                    ' The binary threshold maps a density above 0.1 to 0.9 and the rest to 0, and
                    ' adding 0.1 gives factors of 1.0 and 0.1. Scores in changed areas keep their
                    ' value, those in unchanged areas drop to a tenth, and scores is modified in
                    ' place.
                    Cv2.Threshold(chiffres, douceChangement, 0.1, 0.9, ThresholdTypes.Binary)
                    douceChangement.ConvertTo(douceChangement, MatType.CV_32FC1, 1, 0.1)
                    Cv2.Multiply(scores, douceChangement, scores)
                    MemoriserMasqueChangement(src, avant, "", positionAvantSure)
                    SauverImageComparaison(avant, src, masque, nomAvant, changementGlobal)
                    ' chiffres sits outside the Using blocks, so it survives the return and the
                    ' caller owns it, while avant and the temporaries are disposed on the way out.
                    Return chiffres
                End Using
            End Using
        Catch ex As Exception
            MemoriserMasqueChangement(Nothing, "comparaison impossible : " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Shared Sub SauverImageComparaison(avant As Mat, courante As Mat, change As Mat, nomReference As String,
                                              fractionGlobale As Double)
    End Sub

End Class
