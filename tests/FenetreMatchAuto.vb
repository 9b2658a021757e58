Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports Femto

' Tests of the main window (frmMatch): its private members by reflection, and the window's work
' run on a thread with a WinForms message loop, as in the program.
Public Module FenetreMatchAuto

    Private Const Membres As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    ' A field, or a control of the designer (a property under WithEvents).
    Public Function Champ(f As frmMatch, nom As String) As Object
        Dim membre As FieldInfo = GetType(frmMatch).GetField(nom, Membres)
        Return If(membre IsNot Nothing, membre.GetValue(f), GetType(frmMatch).GetProperty(nom, Membres).GetValue(f))
    End Function

    Public Sub FixerChamp(f As frmMatch, nom As String, valeur As Object)
        GetType(frmMatch).GetField(nom, Membres).SetValue(f, valeur)
    End Sub

    Public Function Appeler(f As frmMatch, nom As String, ParamArray arguments As Object()) As Object
        Return GetType(frmMatch).GetMethod(nom, Membres).Invoke(f, arguments)
    End Function

    ' A private class of frmMatch (DepartXgid...), made with its constructor without arguments.
    Public Function Nouveau(nom As String) As Object
        Return Activator.CreateInstance(GetType(frmMatch).GetNestedType(nom, BindingFlags.NonPublic), True)
    End Function

    Private ReadOnly _travaux As New Concurrent.BlockingCollection(Of Action)()
    Private _fil As Thread

    ' Mono's WindowsFormsSynchronizationContext posts to the thread that first made one, so every
    ' test's window work runs on one long-lived thread.
    Public Sub SurFilFenetre(action As Action)
        Dim erreur As Exception = Nothing
        SyncLock _travaux
            If _fil Is Nothing Then
                _fil = New Thread(Sub()
                                      SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                      For Each travail In _travaux.GetConsumingEnumerable()
                                          travail()
                                      Next
                                  End Sub) With {.IsBackground = True}
                _fil.SetApartmentState(ApartmentState.STA)
                _fil.Start()
            End If
        End SyncLock
        Using fini As New ManualResetEventSlim()
            _travaux.Add(Sub()
                             Try
                                 action()
                             Catch ex As Exception
                                 erreur = ex
                             Finally
                                 fini.Set()
                             End Try
                         End Sub)
            fini.Wait()
        End Using
        If erreur IsNot Nothing Then ExceptionDispatchInfo.Capture(If(TryCast(erreur, TargetInvocationException)?.InnerException, erreur)).Throw()
    End Sub

    ' Pumps the window's messages until the condition holds (at most delaiMs).
    Public Sub Attendre(condition As Func(Of Boolean), Optional delaiMs As Integer = 120000)
        Dim chrono As Stopwatch = Stopwatch.StartNew()
        While Not condition() AndAlso chrono.ElapsedMilliseconds < delaiMs
            Application.DoEvents()
            Thread.Sleep(5)
        End While
    End Sub

End Module
