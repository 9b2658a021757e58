Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices
Imports Femto
Imports Microsoft.VisualBasic.ApplicationServices

' The main window (frmMatch) for the tests of the jobs behind the licence check. Demarrer starts
' it as My.Application does; a Repondeur answers the modal windows opened meanwhile (at start:
' calibration offer, camera search, licence). NouveauMatch then sets up a manual match as
' StartNewMatch does right after Licence.AutoriserNouveauMatch. Private members are reached by
' name; the mouse acts on the board and the top dice through the controls' own handlers.
Public Module FenetreMatch

    Private Const Membres As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    ' A method by name and argument count; cible Nothing for frmMatch's Shared ones.
    Function Appeler(cible As Object, nom As String, ParamArray args() As Object) As Object
        Return If(cible?.GetType(), GetType(frmMatch)).GetMethods(Membres).First(Function(m) m.Name = nom AndAlso m.GetParameters().Length = args.Length).Invoke(cible, args)
    End Function

    ' A field, or a control of the designer (a WithEvents property).
    Function Champ(cible As Object, nom As String) As Object
        Dim c = cible.GetType().GetField(nom, Membres)
        Return If(c IsNot Nothing, c.GetValue(cible), cible.GetType().GetProperty(nom, Membres).GetValue(cible))
    End Function

    Sub Fixer(cible As Object, nom As String, valeur As Object)
        cible.GetType().GetField(nom, Membres).SetValue(cible, valeur)
    End Sub

    ' Runs the window's messages until fini() holds or the time is up.
    Function Attendre(fini As Func(Of Boolean), Optional secondes As Double = 120) As Boolean
        Dim limite = Date.Now.AddSeconds(secondes)
        Dim contexte = TryCast(Threading.SynchronizationContext.Current, ContexteFenetre)
        Do Until fini()
            If Date.Now > limite Then Return False
            Application.DoEvents()
            Dim suite As (Threading.SendOrPostCallback, Object) = Nothing
            If contexte IsNot Nothing AndAlso contexte.Suites.TryDequeue(suite) Then
                suite.Item1(suite.Item2)
            Else
                Threading.Thread.Sleep(10)
            End If
        Loop
        Return True
    End Function

    ' The window's awaits come back on its thread: its messages run until the task ends.
    Sub Attendre(tache As Task)
        Attendre(Function() tache.IsCompleted)
        tache.Wait()
    End Sub

    Function Attendre(Of T)(tache As Task(Of T)) As T
        Attendre(CType(tache, Task))
        Return tache.Result
    End Function

    ' An object of one of frmMatch's private classes, with the given properties.
    Function Nouveau(nomClasse As String, ParamArray proprietes As (Nom As String, Valeur As Object)()) As Object
        Dim o = Activator.CreateInstance(GetType(frmMatch).GetNestedType(nomClasse, BindingFlags.NonPublic), True)
        For Each p In proprietes
            o.GetType().GetProperty(p.Nom).SetValue(o, p.Valeur)
        Next
        Return o
    End Function

    ' Returns once the start (the form's Load) is over; the windows it opens are cancelled, their
    ' type names given in annulees.
    Function Demarrer(Optional ByRef annulees As List(Of String) = Nothing) As frmMatch
        Dim f As frmMatch = Nothing
        annulees = Repondeur.Annulees(
            Sub()
                Dim typeApplication = GetType(frmMatch).Assembly.GetType("Femto.My.MyApplication")
                Dim programme = Activator.CreateInstance(typeApplication)
                Appeler(programme, "MyApplication_Startup", programme, New StartupEventArgs(New ReadOnlyCollection(Of String)(New String() {})))
                Appeler(programme, "OnCreateMainForm")
                f = CType(typeApplication.GetProperty("MainForm", Membres).GetValue(programme), frmMatch)
                f.Show()
            End Sub)
        Return f
    End Function

    ' A one-point match between Alice (White) and Bruno (Black), no e-mail on the match sheet,
    ' saved to fichierMat (its name stamped with the time); manual entry, or manual with the camera
    ' beside it (diagnostic).
    Sub NouveauMatch(f As frmMatch, fichierMat As String, Optional diagnostic As Boolean = False)
        Fixer(f, "_modeAutomatique", False)
        Fixer(f, "_modeDiagnosticParallele", diagnostic)
        Fixer(f, "_blancEstClair", True)
        Appeler(f, "MemoriserEmailsJoueurs", "", "")
        Fixer(f, "_match", New BackgammonTypes.MatchState With {.Player1 = "Alice", .Player2 = "Bruno", .CurrentGame = 1, .CubeValue = 1, .CubeOwner = "Center", .MatchLength = 1, .Pendule = 10, .Delai = 12, .Tournament = "Essai"})
        Dim dateMatch = Date.Now
        Fixer(f, "_matchDate", dateMatch)
        Fixer(f, "_matchLength", 1)
        Fixer(f, "_effectiveMatchLength", 1)
        Fixer(f, "_transcriptor", "")
        Fixer(f, "_tournamentName", "Essai")
        Fixer(f, "_saveFileName", Appeler(f, "NomFichierMatAvecHeure", fichierMat, dateMatch))
        Appeler(f, "DemarrerDiffereMatch")
        Fixer(f, "_matchTermine", False)
        Fixer(f, "_firstRollPending", True)
        Fixer(f, "_matchInitialized", True)
        Appeler(f, "InitNewGame")
        Appeler(f, "InitialiserPendule", 10, 12)
        CType(Champ(f, "_boardManager"), BoardManager).ResetStartingPosition()
        Appeler(f, "RefreshBoardUI")
    End Sub

    ' White's opening 53 as typed and clicked: the dice 5 (White) and 3 (Black), then point 3
    ' clicked twice for 8/3 6/3. The caller validates the turn (board's dice or clock).
    Sub JouerOuverture53(f As frmMatch)
        Appeler(f, "TaperDeManuel", 5)
        Appeler(f, "TaperDeManuel", 3)
        Appeler(f, "BoardPanel_PointClicked", Nothing, New PointClickedEventArgs(3))
        Appeler(f, "BoardPanel_PointClicked", Nothing, New PointClickedEventArgs(3))
    End Sub

    Function Statut(f As frmMatch) As String
        Return CType(Champ(f, "lblStatusMessage"), Label).Text
    End Function

    ' A key-down as the keyboard hook receives it (KBDLLHOOKSTRUCT: virtual key, scan code, no
    ' flags), the window holding the keyboard focus as a window manager gives it: Xvfb runs none,
    ' and Mono's Form.ActiveForm then reads the X input focus.
    Sub Touche(f As frmMatch, vk As Integer, scan As Integer)
        Dim affichage = XOpenDisplay(IntPtr.Zero)
        XSetInputFocus(affichage, f.Handle, 2, IntPtr.Zero)
        XCloseDisplay(affichage)
        Dim donnees = Marshal.AllocHGlobal(24)
        Marshal.WriteInt32(donnees, 0, vk)
        Marshal.WriteInt32(donnees, 4, scan)
        Marshal.WriteInt32(donnees, 8, 0)
        Appeler(f, "CrochetClavierProc", 0, New IntPtr(&H100), donnees)
        Marshal.FreeHGlobal(donnees)
    End Sub

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (nom As IntPtr) As IntPtr
    Private Declare Function XSetInputFocus Lib "libX11.so.6" (affichage As IntPtr, fenetre As IntPtr, retour As Integer, instant As IntPtr) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (affichage As IntPtr) As Integer

    ' A click on the die of the given face in the top bar.
    Sub CliquerDeDuHaut(f As frmMatch, face As Integer)
        Appeler(Champ(f, "pbTopDie" & face), "OnClick", EventArgs.Empty)
    End Sub

    ' A checker dragged from one point to another on the board.
    Sub Glisser(f As frmMatch, source As Integer, destination As Integer)
        Dim plateau = Champ(f, "boardPanel")
        Dim depart = Centre(CType(Appeler(plateau, "GetPointRect", source), Rectangle))
        Dim arrivee = Centre(CType(Appeler(plateau, "GetPointRect", destination), Rectangle))
        Appeler(plateau, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, depart.X, depart.Y, 0))
        Appeler(plateau, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, arrivee.X, arrivee.Y, 0))
        Appeler(plateau, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, arrivee.X, arrivee.Y, 0))
    End Sub

    ' A click on the dice shown on the board (validates the turn).
    Sub CliquerDesDuPlateau(f As frmMatch)
        Dim plateau = Champ(f, "boardPanel")
        Dim des = Centre(CType(Appeler(plateau, "ZoneDes"), Rectangle))
        Appeler(plateau, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, des.X, des.Y, 0))
        Appeler(plateau, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, des.X, des.Y, 0))
    End Sub

    ' The pixels near a control's text colour once it is drawn as on the screen, within zone (all
    ' of it when empty): none when Mono leaves its text out.
    Function PixelsDuTexte(c As Control, Optional zone As Rectangle = Nothing) As Integer
        Using image As New Bitmap(c.Width, c.Height)
            c.DrawToBitmap(image, New Rectangle(Point.Empty, c.Size))
            If zone.IsEmpty Then zone = New Rectangle(Point.Empty, c.Size)
            Dim proche = Function(p As Color) Math.Abs(CInt(p.R) - c.ForeColor.R) + Math.Abs(CInt(p.G) - c.ForeColor.G) + Math.Abs(CInt(p.B) - c.ForeColor.B) < 120
            Return Enumerable.Range(zone.Left, zone.Width).Sum(Function(x) Enumerable.Range(zone.Top, zone.Height).Count(Function(y) proche(image.GetPixel(x, y))))
        End Using
    End Function

    Private Function Centre(r As Rectangle) As Point
        Return New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
    End Function

    ' Awaited work comes back to the window's thread through this context, run by Attendre; the
    ' windows do not install their own: Mono's WindowsFormsSynchronizationContext posts to the
    ' thread that first made one, which may be another test's.
    Private NotInheritable Class ContexteFenetre
        Inherits Threading.SynchronizationContext
        Public ReadOnly Suites As New Collections.Concurrent.ConcurrentQueue(Of (Threading.SendOrPostCallback, Object))()
        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            Suites.Enqueue((d, state))
        End Sub
    End Class

    ' Runs action on a thread of its own, whose awaits come back to it, as the program's window.
    Sub SurFilFenetre(action As Action)
        Dim erreur As Exception = Nothing
        Dim fil As New Threading.Thread(Sub()
                                            WindowsFormsSynchronizationContext.AutoInstall = False
                                            Try
                                                Threading.SynchronizationContext.SetSynchronizationContext(New ContexteFenetre())
                                                action()
                                            Catch ex As Exception
                                                erreur = ex
                                            Finally
                                                WindowsFormsSynchronizationContext.AutoInstall = True
                                            End Try
                                        End Sub)
        fil.SetApartmentState(Threading.ApartmentState.STA)
        fil.Start()
        fil.Join()
        If erreur IsNot Nothing Then ExceptionDispatchInfo.Capture(If(TryCast(erreur, TargetInvocationException)?.InnerException, erreur)).Throw()
    End Sub

End Module

' Answers the modal windows (message boxes, dialogs) opened while it lives: each one is handed
' once to repondre with its text, and closed with the answer given (Nothing leaves it open).
Public Class Repondeur
    Implements IDisposable

    Public ReadOnly Fenetres As New List(Of Form)
    Public ReadOnly Textes As New List(Of String)
    Private ReadOnly _minuterie As New Timer With {.Interval = 50}

    Sub New(Optional repondre As Func(Of Form, String, DialogResult?) = Nothing)
        AddHandler _minuterie.Tick,
            Sub()
                For Each fenetre In Application.OpenForms.Cast(Of Form)().ToList()
                    If fenetre.Modal AndAlso fenetre.Visible AndAlso Not Fenetres.Contains(fenetre) Then
                        Fenetres.Add(fenetre)
                        ' Mono's message box draws its text and keeps it in msgbox_text.
                        Dim c = fenetre.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                        Dim texte = If(c IsNot Nothing, CStr(c.GetValue(fenetre)), fenetre.Text)
                        Textes.Add(texte)
                        Dim reponse = If(repondre Is Nothing, DialogResult.Cancel, repondre(fenetre, texte))
                        If reponse.HasValue Then fenetre.DialogResult = reponse.Value
                    End If
                Next
            End Sub
        _minuterie.Start()
    End Sub

    ' Runs action while every modal window it opens is cancelled; gives their type names.
    Shared Function Annulees(action As Action) As List(Of String)
        Using r As New Repondeur()
            action()
            Return r.Fenetres.Select(Function(fenetre) fenetre.GetType().Name).ToList()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _minuterie.Dispose()
    End Sub

End Class
