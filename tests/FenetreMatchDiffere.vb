' The main window for tests of the match jobs, behind the licence check: the window is built
' (not shown, so its Load does not run) with what its Load sets up for the move list, and a
' manual match is set up as StartNewMatch does once Licence.AutoriserNouveauMatch has agreed.
' Its private members are reached by name.
Imports System.Reflection
Imports Femto

' The window's set-up configures program-wide state (ModuleCapture's camera, WinForms on its
' thread), so test classes run one after the other.

Public Module FenetreMatchDiffere

    Private Const Prives As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public

    ' A window with a new manual match (start position, no clock); the .mat goes to dossier.
    Public Function NouveauMatch(dossier As String) As frmMatch
        PhotosPlateau.PreparerOpenCv()
        Dim f As New frmMatch()
        For Each etape In {"InitializeBoard", "InitialiserDiffere", "AjouterCorrectionCoup"}
            Appeler(f, etape)
        Next
        Fixer(f, "_match", New BackgammonTypes.MatchState With {.Player1 = "Blanc", .Player2 = "Noir", .CurrentGame = 1,
                                                                .CubeValue = 1, .CubeOwner = "Center", .MatchLength = 5})
        Fixer(f, "_matchLength", 5)
        Fixer(f, "_saveFileName", Path.Combine(dossier, "match.mat"))
        Appeler(f, "DemarrerDiffereMatch")
        Fixer(f, "_matchInitialized", True)
        Appeler(f, "InitNewGame")
        Appeler(f, "InitialiserPendule", 0, 0)
        DirectCast(Champ(f, "_boardManager"), BoardManager).ResetStartingPosition()
        Return f
    End Function

    Public Function Appeler(f As Object, nom As String, ParamArray args As Object()) As Object
        Dim m = f.GetType().GetMethods(Prives).First(Function(x) x.Name = nom AndAlso x.GetParameters().Length = args.Length)
        Return m.Invoke(f, args)
    End Function

    ' A field, or a control of the designer (a WithEvents property).
    Public Function Champ(f As Object, nom As String) As Object
        Dim c = f.GetType().GetField(nom, Prives)
        Return If(c IsNot Nothing, c.GetValue(f), f.GetType().GetProperty(nom, Prives).GetValue(f))
    End Function

    Public Sub Fixer(f As Object, nom As String, valeur As Object)
        f.GetType().GetField(nom, Prives).SetValue(f, valeur)
    End Sub

    ' An object of one of frmMatch's private classes, with the given properties.
    Public Function Nouveau(nomClasse As String, ParamArray proprietes As (Nom As String, Valeur As Object)()) As Object
        Dim o = Activator.CreateInstance(GetType(frmMatch).GetNestedType(nomClasse, BindingFlags.NonPublic), True)
        For Each p In proprietes
            o.GetType().GetProperty(p.Nom).SetValue(o, p.Valeur)
        Next
        Return o
    End Function

    ' Answers the next modal message (a MessageBox) as the user would, from within its own loop.
    Public Sub RepondreAuProchainMessage(reponse As DialogResult)
        Dim minuterie As New Timer With {.Interval = 100}
        AddHandler minuterie.Tick, Sub()
                                       Dim modal = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Modal)
                                       If modal Is Nothing Then Return
                                       minuterie.Stop()
                                       modal.DialogResult = reponse
                                   End Sub
        minuterie.Start()
    End Sub

End Module
