Imports OpenCvSharp
Public Class DicePipAnalysis
    ''' <summary>
    ''' A new instance starts with IsValid False, zero counts and zero points until an analysis
    ''' fills them in.
    ''' </summary>
    Public Property IsValid() As Boolean
    Public Property IsReliable() As Boolean
    Public Property Center() As Point2f
    Public Property AngleDeg() As Double
    ''' <summary>
    ''' Axes of the pip pattern in camera (straightened image) coordinates: unit vectors along
    ''' AngleDeg and at right angles to it. Nothing when the pattern gives no orientation (a
    ''' single pip).
    ''' </summary>
    Public Property CameraAlignedVectors() As Point2f()
    Public Property PipCount() As Integer
    Public Property DetectedPeakCount() As Integer
    Public Property BrightPips() As Boolean
    Public Property MaxResponse() As Double
    Public Property MinPeakRatio() As Double
    Public Property MaxResponseLocation() As Point2f
    Public Property MaxRetainedPeakRatio() As Double
    Public Property MaxCandidatePeakRatio() As Double
    Public Property CredibleCandidateCentroid() As Point2f
    Public Property CredibleCandidateCount() As Integer
    ''' <summary>
    ''' Each list starts empty rather than Nothing, so callers can read or add to it without a null
    ''' check unless a setter replaces it.
    ''' </summary>
    Public Property CandidatePoints() As New List(Of Point2f)
    Public Property CandidatePeakValues() As New List(Of Double)
    Public Property CandidateCircularityValues() As New List(Of Double)
    Public Property Points() As New List(Of Point2f)

    Public Property RelueUnCommeDeux() As Boolean

    Public Property ConfirmeParDeuxPolarites() As Boolean

End Class
