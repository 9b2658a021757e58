Imports OpenCvSharp

''' <summary>
''' Plain data holder; nothing here enforces consistency between IsValid, IsReliable and the other
''' values.
''' </summary>
Public Class DicePairAnalysis
  Public Property IsValid As Boolean
  Public Property IsReliable As Boolean
  Public Property FirstDie As DicePipAnalysis
  Public Property SecondDie As DicePipAnalysis
  Public Property Score As Double
  Public Property Margin As Double
  Public Property CandidatePointCount As Integer
  ''' <summary>
  ''' Starts empty rather than Nothing, unless a caller replaces it.
  ''' </summary>
  Public Property UnusedPoints As New List(Of Point2f)
  ''' <summary>
  ''' Integer points, unlike the float Point2f in UnusedPoints; also starts empty.
  ''' </summary>
  Public Property SeedCenters As New List(Of OpenCvSharp.Point)
End Class
