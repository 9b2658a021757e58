Imports System.Reflection
Imports System.Threading
Imports Femto

' frmMatch's private members, reached as the program reaches them after the licence check
' (Licence.AutoriserNouveauMatch), for the start check and test bench tests.
Public Module FenetreMatchDepart

    Private Const Membres As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Public Function Appeler(f As frmMatch, nom As String, ParamArray args As Object()) As Object
        Return GetType(frmMatch).GetMethod(nom, Membres).Invoke(f, args)
    End Function

    ' A field, or a control of the designer (a WithEvents property).
    Public Function Champ(f As frmMatch, nom As String) As Object
        Dim membre = GetType(frmMatch).GetField(nom, Membres)
        If membre IsNot Nothing Then Return membre.GetValue(f)
        Return GetType(frmMatch).GetProperty(nom, Membres).GetValue(f)
    End Function

    ' The window's awaits come back on its thread: its messages are pumped until the task ends.
    Public Function Attendre(Of T)(tache As Task(Of T)) As T
        AttendreFin(tache)
        Return tache.Result
    End Function

    Public Sub AttendreFin(tache As Task)
        Dim limite = DateTime.Now.AddMinutes(2)
        While Not tache.IsCompleted AndAlso DateTime.Now < limite
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        tache.Wait()
    End Sub

End Module
