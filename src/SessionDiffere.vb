' Plain data classes that XmlSerializer can write and read: a session holds a list of periods,
' each period holds its moves plus start and resync fields (strings default to empty), and a
' separate snapshot keeps only counts and the last resync fields.
Imports System.Xml.Serialization

Public Class PeriodeDiffere
    Public Property Numero As Integer
    Public Property XgidDepart As String = ""
    Public Property FichierPhotoDepart As String = ""
    Public Property Debut As Date
    Public Property Coups As New List(Of CoupDiffere)
    Public Property EstFermee As Boolean
    Public Property XgidResynchro As String = ""
    Public Property FichierPhotoResynchro As String = ""
    Public Property HeureResynchro As Date
End Class

''' <summary>
''' The root element name is fixed here, so renaming the class does not change saved XML.
''' </summary>
<XmlRoot("FemtoDiffere")>
Public Class SessionDiffere
    ''' <summary>
    ''' New sessions start at 2; on load, a value present in the XML replaces it.
    ''' </summary>
    Public Property VersionFormat As Integer = 2

    Public Property IdMatch As String = ""
    Public Property NomMatch As String = ""

    Public Property Creation As Date

    Public Property MatchTermine As Boolean
    Public Property NombreRattrapages As Integer
    Public Property Periodes As New List(Of PeriodeDiffere)
End Class

Public Class InstantaneDiffere
    Public Property NombrePeriodes As Integer
    Public Property NombreCoupsDernierePeriode As Integer
    Public Property DernierePeriodeFermee As Boolean

    Public Property XgidResynchro As String = ""
    Public Property FichierPhotoResynchro As String = ""

End Class
