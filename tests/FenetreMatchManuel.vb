Imports System.Collections.ObjectModel
Imports System.Reflection
Imports Femto
Imports Microsoft.VisualBasic.ApplicationServices

' WinForms windows and GDI+ drawing from test classes run in parallel corrupt Mono's native state.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The main window for the tests of the start and of manual transcription. Demarrer starts it as
' My.Application does (its Startup event, then its main form, shown); FenetresAnnulees cancels the
' modal windows an action opens (at start: calibration offer, camera search, licence).
' NouveauMatchManuel then sets up a manual match as StartNewMatch does right after
' Licence.AutoriserNouveauMatch. The mouse acts on the board and the top dice through the
' controls' own mouse handlers. Private members are reached by reflection.
Friend Module FenetreMatchManuel

    Private Const Membres As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    Function Appeler(cible As Object, nom As String, ParamArray args() As Object) As Object
        Return cible.GetType().GetMethods(Membres).First(Function(m) m.Name = nom AndAlso m.GetParameters().Length = args.Length).Invoke(cible, args)
    End Function

    ' A field, or a control of the designer (a WithEvents property).
    Function Lire(f As frmMatch, nom As String) As Object
        Dim champ = GetType(frmMatch).GetField(nom, Membres)
        Return If(champ IsNot Nothing, champ.GetValue(f), GetType(frmMatch).GetProperty(nom, Membres).GetValue(f))
    End Function

    Sub Ecrire(f As frmMatch, nom As String, valeur As Object)
        GetType(frmMatch).GetField(nom, Membres).SetValue(f, valeur)
    End Sub

    ' Runs action while every modal window it opens is cancelled; gives their type names.
    Function FenetresAnnulees(action As Action) As List(Of String)
        Dim vues As New List(Of Form)
        Using minuterie As New Timer With {.Interval = 50}
            AddHandler minuterie.Tick,
                Sub()
                    For Each fenetre In Application.OpenForms.Cast(Of Form)().ToList()
                        If fenetre.Modal AndAlso fenetre.Visible AndAlso Not vues.Contains(fenetre) Then
                            vues.Add(fenetre)
                            fenetre.DialogResult = DialogResult.Cancel
                        End If
                    Next
                End Sub
            minuterie.Start()
            action()
        End Using
        Return vues.Select(Function(fenetre) fenetre.GetType().Name).ToList()
    End Function

    ' Returns once the start (the form's Load) is over.
    Function Demarrer() As frmMatch
        Dim typeApplication = GetType(frmMatch).Assembly.GetType("Femto.My.MyApplication")
        Dim programme = Activator.CreateInstance(typeApplication)
        Appeler(programme, "MyApplication_Startup", programme, New StartupEventArgs(New ReadOnlyCollection(Of String)(New String() {})))
        Appeler(programme, "OnCreateMainForm")
        Dim f = CType(typeApplication.GetProperty("MainForm", Membres).GetValue(programme), frmMatch)
        f.Show()
        Return f
    End Function

    Sub NouveauMatchManuel(f As frmMatch, fichierMat As String)
        Ecrire(f, "_modeAutomatique", False)
        Ecrire(f, "_modeDiagnosticParallele", False)
        Ecrire(f, "_blancEstClair", True)
        Ecrire(f, "_match", New BackgammonTypes.MatchState With {.Player1 = "Alice", .Player2 = "Bruno", .CurrentGame = 1, .CubeValue = 1, .CubeOwner = "Center", .MatchLength = 3, .Pendule = 10, .Delai = 12})
        Dim dateMatch = Date.Now
        Ecrire(f, "_matchDate", dateMatch)
        Ecrire(f, "_matchLength", 3)
        Ecrire(f, "_effectiveMatchLength", 3)
        Ecrire(f, "_transcriptor", "")
        Ecrire(f, "_tournamentName", "Essai")
        Ecrire(f, "_saveFileName", Appeler(f, "NomFichierMatAvecHeure", fichierMat, dateMatch))
        Appeler(f, "DemarrerDiffereMatch")
        Ecrire(f, "_firstRollPending", True)
        Ecrire(f, "_matchInitialized", True)
        Appeler(f, "InitNewGame")
        Appeler(f, "InitialiserPendule", 10, 12)
        CType(Lire(f, "_boardManager"), BoardManager).ResetStartingPosition()
        Appeler(f, "RefreshBoardUI")
    End Sub

    ' A click on the die of the given face in the top bar.
    Sub CliquerDeDuHaut(f As frmMatch, face As Integer)
        Appeler(Lire(f, "pbTopDie" & face), "OnClick", EventArgs.Empty)
    End Sub

    ' A checker dragged from one point to another on the board.
    Sub Glisser(f As frmMatch, source As Integer, destination As Integer)
        Dim plateau = Lire(f, "boardPanel")
        Dim depart = Centre(CType(Appeler(plateau, "GetPointRect", source), Rectangle))
        Dim arrivee = Centre(CType(Appeler(plateau, "GetPointRect", destination), Rectangle))
        Appeler(plateau, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, depart.X, depart.Y, 0))
        Appeler(plateau, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, arrivee.X, arrivee.Y, 0))
        Appeler(plateau, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, arrivee.X, arrivee.Y, 0))
    End Sub

    ' A click on the dice shown on the board (validates the turn).
    Sub CliquerDesDuPlateau(f As frmMatch)
        Dim plateau = Lire(f, "boardPanel")
        Dim des = Centre(CType(Appeler(plateau, "ZoneDes"), Rectangle))
        Appeler(plateau, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, des.X, des.Y, 0))
        Appeler(plateau, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, des.X, des.Y, 0))
    End Sub

    Private Function Centre(r As Rectangle) As Point
        Return New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
    End Function

End Module
