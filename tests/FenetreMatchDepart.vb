Imports System.Reflection
Imports System.Threading
Imports Femto

' frmMatch's private members, reached as the program reaches them after the licence check
' (Licence.AutoriserNouveauMatch), for the start check, recalage photo and test bench tests.
' A class, not a module: its names stay out of the other helpers' way.
Public NotInheritable Class FenetreMatchDepart

    Private Const Membres As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Public Shared Function Appeler(f As frmMatch, nom As String, ParamArray args As Object()) As Object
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

    ' The window's awaits come back on its thread: its messages are pumped until the task ends.
    Public Shared Function Attendre(Of T)(tache As Task(Of T)) As T
        AttendreFin(tache)
        Return tache.Result
    End Function

    Public Shared Sub AttendreFin(tache As Task)
        Dim limite = DateTime.Now.AddMinutes(2)
        While Not tache.IsCompleted AndAlso DateTime.Now < limite
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        tache.Wait()
    End Sub

End Class
