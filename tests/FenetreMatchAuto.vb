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

    ' Awaited work comes back to the window's thread through this context, run by Attendre; the
    ' windows do not install their own: Mono's WindowsFormsSynchronizationContext posts to the
    ' thread that first made one, which may be another test's, gone.
    Private NotInheritable Class ContexteFenetre
        Inherits SynchronizationContext
        Public ReadOnly Suites As New Concurrent.ConcurrentQueue(Of (SendOrPostCallback, Object))()
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            Suites.Enqueue((d, state))
        End Sub
    End Class

    Public Sub SurFilFenetre(action As Action)
        Dim erreur As Exception = Nothing
        Dim fil As New Thread(Sub()
                                  WindowsFormsSynchronizationContext.AutoInstall = False
                                  Try
                                      SynchronizationContext.SetSynchronizationContext(New ContexteFenetre())
                                      action()
                                  Catch ex As Exception
                                      erreur = ex
                                  Finally
                                      WindowsFormsSynchronizationContext.AutoInstall = True
                                  End Try
                              End Sub)
        fil.SetApartmentState(ApartmentState.STA)
        fil.Start()
        fil.Join()
        If erreur IsNot Nothing Then ExceptionDispatchInfo.Capture(If(TryCast(erreur, TargetInvocationException)?.InnerException, erreur)).Throw()
    End Sub

    ' Pumps the window's messages until the condition holds (at most delaiMs).
    Public Sub Attendre(condition As Func(Of Boolean), Optional delaiMs As Integer = 120000)
        Dim chrono As Stopwatch = Stopwatch.StartNew()
        Dim contexte = TryCast(SynchronizationContext.Current, ContexteFenetre)
        While Not condition() AndAlso chrono.ElapsedMilliseconds < delaiMs
            Application.DoEvents()
            Dim suite As (SendOrPostCallback, Object) = Nothing
            If contexte IsNot Nothing AndAlso contexte.Suites.TryDequeue(suite) Then
                suite.Item1(suite.Item2)
            Else
                Thread.Sleep(5)
            End If
        End While
    End Sub

End Module
