Imports System.Reflection
Imports System.Threading
Imports Femto

' frmMatch's private members, reached as the program reaches them after the licence check
' (Licence.AutoriserNouveauMatch), for the start check, recalage photo and test bench tests.
' A class, not a module: its names stay out of the other helpers' way.
Public NotInheritable Class FenetreMatchDepart

    Private Const Membres As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    ' Mono's WinForms context posts to the first WinForms thread of the process, which may be
    ' another test's, ended: the window's awaits come back here instead, run by AttendreFin.
    Private NotInheritable Class ContexteDuTest
        Inherits SynchronizationContext
        Public Shared ReadOnly Attente As New Concurrent.ConcurrentQueue(Of (SendOrPostCallback, Object))
        Public Overrides Sub Post(d As SendOrPostCallback, etat As Object)
            Attente.Enqueue((d, etat))
        End Sub
    End Class

    Public Shared Function Appeler(f As frmMatch, nom As String, ParamArray args As Object()) As Object
        SynchronizationContext.SetSynchronizationContext(New ContexteDuTest())
        Return GetType(frmMatch).GetMethod(nom, Membres).Invoke(f, args)
    End Function

    ' A field, or a control of the designer (a WithEvents property).
    Public Shared Function Champ(f As frmMatch, nom As String) As Object
        Dim membre = GetType(frmMatch).GetField(nom, Membres)
        If membre IsNot Nothing Then Return membre.GetValue(f)
        Return GetType(frmMatch).GetProperty(nom, Membres).GetValue(f)
    End Function

    Public Shared Sub FixerChamp(f As frmMatch, nom As String, valeur As Object)
        GetType(frmMatch).GetField(nom, Membres).SetValue(f, valeur)
    End Sub

    ' The window's work is run on this thread, its messages pumped, until the task ends.
    Public Shared Function Attendre(Of T)(tache As Task(Of T)) As T
        AttendreFin(tache)
        Return tache.Result
    End Function

    Public Shared Sub AttendreFin(tache As Task)
        Dim limite = DateTime.Now.AddMinutes(2)
        Dim suite As (SendOrPostCallback, Object) = Nothing
        While Not tache.IsCompleted AndAlso DateTime.Now < limite
            While ContexteDuTest.Attente.TryDequeue(suite)
                suite.Item1(suite.Item2)
            End While
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        tache.Wait()
    End Sub

End Class
