' Holds the private enums, structures and delegate shared by the rest of the frmMatch partial
' class; nothing here has logic of its own. The structures are value types, so assigning one
' copies every field, and a new instance starts with False, zero, Nothing strings and a zero Date.
Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    ' État des bancs
    Private Enum EtatDesBanc As Integer
        ''' <summary>
        ''' Zero is the default, so an unassigned EtatDesBanc field reads as Inconnu.
        ''' </summary>
        Inconnu = 0
        Justes = 1
        Faux = 2
        Illisibles = 3
    End Enum

    Private Enum ActionStatistique As Integer
        ReprisePhoto = 0
        EspaceRefuse = 1
        AnnulationCtrlZ = 2
        Recalage = 3
    End Enum

    ' Résultat de l'analyse du videau détecté dans une bande du plateau.
    Private Structure VideauBande
        Dim Trouve As Boolean
        Dim Place As String
        Dim X As Double, Y As Double
        Dim Surface As Integer
        Dim FractionChiffres As Double
        Dim Detail As String
        Dim Largeur As Integer
        Dim Hauteur As Integer
        Dim Mesuree As Boolean
        Dim NombreTaches As Integer
    End Structure

    Private Structure FaceAttendueVue
        Public Mesuree As Boolean
        Public Face As Integer
        Public ScoreGris As Double
        Public ScoreContours As Double
        Public MeilleurAutreContours As Double
        Public X As Double, Y As Double
        Public Place As String
        Public DetailBande As String
        Public Heure As Date
    End Structure

    Private Structure MoveHistory
        Public Source As Integer
        Public Destination As Integer
        Public DieValue As Integer
        Public CapturedChecker As Boolean
    End Structure

    ''' <summary>
    ''' The parameter and return shape matches a Win32 hook procedure; any instance handed to native
    ''' code must stay referenced so the garbage collector does not free it.
    ''' </summary>
    Private Delegate Function ProcCrochetClavier(nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr

    Private Structure ResultatModeleVideau
        Public Trouve As Boolean
        Public X As Double, Y As Double
        Public Score As Double
        Public Angle As Integer
    End Structure

End Class
