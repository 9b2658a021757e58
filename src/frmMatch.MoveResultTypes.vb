' Declares private data classes nested in the match form; none has methods, so each only carries
' values between code elsewhere in the form. They hold move-application results, candidate plays,
' evaluated dice candidates, a notation snapshot, capture output and one Boolean flag. JeuCandidat
' and ResultatEtatApplicatif both hold lists of CoupApplicatif, and the result class also refers
' to JeuCandidat lists.
Imports OpenCvSharp
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    Partial Private Class CoupApplicatif
        Public Property De As Integer
        Public Property Prise As Boolean
    End Class

    Private Class JeuCandidat
        Public Property Etat As EtatJeu
        ''' <summary>
        ''' Coups starts as an empty list, so moves can be added without first checking for Nothing.
        ''' </summary>
        Public Property Coups As New List(Of CoupApplicatif)
        Public Property De1 As Integer
        Public Property De2 As Integer
        Public Property Ecart As Integer
    End Class

    Private Class ResultatEtatApplicatif
        ''' <summary>
        ''' Statut starts as "Echec", so a result that is never updated still reports that value;
        ''' the other String properties start empty rather than Nothing.
        ''' </summary>
        Public Property Statut As String = "Echec"
        Public Property Message As String = ""
        Public Property EtatFinal As EtatJeu
        Public Property Coups As New List(Of CoupApplicatif)
        Public Property DesJoues As New List(Of Integer)
        Public Property EcartVisible As Integer
        Public Property ResumeControle As String = ""
        Public Property Recalage As String = ""
        Public Property EtatDepart As EtatJeu
        ''' <summary>
        ''' The arrays and EtatJeu references here have no initialiser and stay Nothing until
        ''' assigned, so check them before indexing or reading.
        ''' </summary>
        Public Property DetecteClair() As Integer()
        Public Property DetecteFonce() As Integer()
        Public Property Inconnus() As Integer()
        Public Property MasqueInconnus() As Integer()
        ''' <summary>
        ''' Unlike Coups and DesJoues, this list and the other three List properties below start as
        ''' Nothing.
        ''' </summary>
        Public Property EtapesRattrapage As List(Of EtapeRattrapage)
        Public Property AncreCandidate As EtatJeu
        Public Property FaisceauSuivant As List(Of NoeudFaisceau)
        Public Property HypotheseFaisceau As EtatJeu
        Public Property MaisonClair As Boolean
        Public Property MaisonFoncee As Boolean
        Public Property EtatMeilleurJeu As EtatJeu
        Public Property SuiviConforme As Boolean
        Public Property SuiviAcceptable As Boolean
        Public Property FinMancheProbable As Boolean
        Public Property EtatFinMancheProbable As EtatJeu
        Public Property AdversaireSansDame As Boolean
        Public Property EtatFinAdversaire As EtatJeu
        Public Property EtatMeilleurDesLus As EtatJeu
        Public Property TexteMeilleurDesLus As String = ""
        Public Property PhotoIncoherente As Boolean
        Public Property JetsAConfirmer As List(Of JeuCandidat)
        Public Property CoupIllegal As Boolean
        Public Property CoupIllegalPossible As Boolean
        Public Property DesLusCoupIllegalPossible As String = ""
        Public Property CannotMoveIllegal As Boolean
        Public Property ExempleCoupLegal As String = ""
        Public Property AlternativesProches As List(Of JeuCandidat)
        Public Property EtatJeuInscrit As EtatJeu
        Public Property CoupPrecedentCorrige As JeuCandidat
    End Class

    Private Class DiceCandidateEvaluation
        Public Property Candidate As DiceDetectionResult
        Public Property GeographicRank As Integer
        Public Property Analysis As DicePipAnalysis
        Public Property PicPointFortEcartePremiereLecture As Double
        ''' <summary>
        ''' The nullable Point2f lets "no point" be told apart from a point at (0, 0).
        ''' </summary>
        Public Property PointFortEcartePremiereLecture As Point2f?
    End Class

    Private Class InstantaneNotation
        ''' <summary>
        ''' These are public fields rather than properties, and Lignes starts as Nothing.
        ''' </summary>
        Public Lignes As List(Of String)
        Public EnAttente As String
        Public NumeroTour As Integer
        Public NombreLignes As Integer
        Public DerniereLigne As ListViewItem
        Public NombreLignesXgid As Integer
        Public PlateauAvant As BoardSnapshot
        Public PremierCoupXgidDeManche As Boolean
    End Class

    Private Class CaptureResult
        ''' <summary>
        ''' Both members are initialised, so a fresh CaptureResult exposes no Nothing values.
        ''' </summary>
        Public Property WarpFileName As String = String.Empty
        Public Property PipValues As New List(Of Integer)
    End Class

    Private NotInheritable Class EtatAppuiPendule
        ''' <summary>
        ''' Differe defaults to False; because the holder is a class, every reference to one
        ''' instance sees the same flag.
        ''' </summary>
        Public Differe As Boolean
    End Class

End Class
