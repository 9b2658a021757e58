Imports System.Reflection
Imports System.Windows.Forms
Imports Femto

' The main window for the tests of the end of a match, the keyboard, the archives and the sending.
' Ouvrir shows it as the program starts it (no licence here: the licence window that its start
' opens is closed); NouveauMatch then sets up a match as StartNewMatch does right after
' Licence.AutoriserNouveauMatch. Private members are reached by reflection. Modal windows opened
' meanwhile are answered by a Repondeur.
Friend Module FenetreMatchFin

    Private Const Membres As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    Function Appeler(f As Object, nom As String, ParamArray args() As Object) As Object
        Return GetType(frmMatch).GetMethods(Membres).Single(Function(m) m.Name = nom AndAlso m.GetParameters().Length = args.Length).Invoke(f, args)
    End Function

    ' A field, or a control of the designer (a WithEvents property).
    Function Lire(f As Object, nom As String) As Object
        Dim champ = GetType(frmMatch).GetField(nom, Membres)
        Return If(champ IsNot Nothing, champ.GetValue(f), GetType(frmMatch).GetProperty(nom, Membres).GetValue(f))
    End Function

    Sub Ecrire(f As Object, nom As String, valeur As Object)
        GetType(frmMatch).GetField(nom, Membres).SetValue(f, valeur)
    End Sub

    ' Runs the window's messages until fini() holds or the time is up.
    Function Attendre(fini As Func(Of Boolean), Optional secondes As Double = 20) As Boolean
        Dim limite = Date.Now.AddSeconds(secondes)
        Do Until fini()
            If Date.Now > limite Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ' The window after its start: the windows its start opens (calibration offer, camera search,
    ' licence) are cancelled; Show returns once the start is over.
    Function Ouvrir() As frmMatch
        Dim f As New frmMatch()
        Using r As New Repondeur()
            f.Show()
        End Using
        Return f
    End Function

    ' A one-point match between Alice (White) and Bruno (Black), no e-mail on the match sheet,
    ' saved to fichierMat; manual entry, or manual with the camera beside it (diagnostic).
    Sub NouveauMatch(f As frmMatch, fichierMat As String, Optional diagnostic As Boolean = False)
        Ecrire(f, "_modeAutomatique", False)
        Ecrire(f, "_modeDiagnosticParallele", diagnostic)
        Appeler(f, "MemoriserEmailsJoueurs", "", "")
        Ecrire(f, "_match", New BackgammonTypes.MatchState With {.Player1 = "Alice", .Player2 = "Bruno", .CurrentGame = 1, .CubeValue = 1, .CubeOwner = "Center", .MatchLength = 1, .Pendule = 10, .Delai = 12, .Tournament = "Essai"})
        Dim dateMatch = Date.Now
        Ecrire(f, "_matchDate", dateMatch)
        Ecrire(f, "_matchLength", 1)
        Ecrire(f, "_effectiveMatchLength", 1)
        Ecrire(f, "_transcriptor", "")
        Ecrire(f, "_tournamentName", "Essai")
        Ecrire(f, "_saveFileName", Appeler(f, "NomFichierMatAvecHeure", fichierMat, dateMatch))
        Appeler(f, "DemarrerDiffereMatch")
        Ecrire(f, "_matchTermine", False)
        Ecrire(f, "_firstRollPending", True)
        Ecrire(f, "_matchInitialized", True)
        Appeler(f, "InitNewGame")
        Appeler(f, "InitialiserPendule", 10, 12)
        Dim plateau As BoardManager = Lire(f, "_boardManager")
        plateau.ResetStartingPosition()
        Appeler(f, "RefreshBoardUI")
    End Sub

    Function Statut(f As frmMatch) As String
        Return CType(Lire(f, "lblStatusMessage"), Label).Text
    End Function

End Module

' Answers the modal windows (message boxes, dialogs) opened while it lives: each one is handed
' once to repondre with its text, and closed with the answer given (Nothing leaves it open).
Friend Class Repondeur
    Implements IDisposable

    Public ReadOnly Textes As New List(Of String)
    Private ReadOnly _minuterie As New Timer With {.Interval = 50}
    Private ReadOnly _vues As New HashSet(Of Form)

    Sub New(Optional repondre As Func(Of Form, String, DialogResult?) = Nothing)
        AddHandler _minuterie.Tick,
            Sub()
                For Each fenetre In Application.OpenForms.Cast(Of Form)().ToList()
                    If fenetre.Modal AndAlso fenetre.Visible AndAlso _vues.Add(fenetre) Then
                        ' Mono's message box draws its text and keeps it in msgbox_text.
                        Dim champ = fenetre.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                        Dim texte = If(champ IsNot Nothing, CStr(champ.GetValue(fenetre)), fenetre.Text)
                        Textes.Add(texte)
                        Dim reponse = If(repondre Is Nothing, DialogResult.Cancel, repondre(fenetre, texte))
                        If reponse.HasValue Then fenetre.DialogResult = reponse.Value
                    End If
                Next
            End Sub
        _minuterie.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _minuterie.Dispose()
    End Sub

End Class
