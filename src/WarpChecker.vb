Imports System.Drawing
Imports System.Text.Json.Serialization
Imports OpenCvSharp

Public Class WarpChecker
    Public Property Player1Color As Color = Color.Aqua
    Public Property Player2Color As Color = Color.Red

    Public Property Player1ColorARGB As Integer
    Public Property Player2ColorARGB As Integer


    ''' <summary>
    ''' The upper bound 2 gives three elements, indexes 0 to 2.
    ''' </summary>
    Public Property Player1HSVData As Double() = New Double(2) {}
    Public Property Player2HSVData As Double() = New Double(2) {}

    ''' <summary>
    ''' Scalar values are left out of JSON, so among the HSV values only the HSVData arrays are
    ''' saved with these settings.
    ''' </summary>
    <JsonIgnore>
    Public Property Player1HSV As Scalar
    <JsonIgnore>
    Public Property Player2HSV As Scalar
    <JsonIgnore>
    Public Property Player1MeanHSV As Scalar
    <JsonIgnore>
    Public Property Player2MeanHSV As Scalar
    <JsonIgnore>
    Public Property Player1MinHSV As Scalar
    <JsonIgnore>
    Public Property Player2MinHSV As Scalar
    <JsonIgnore>
    Public Property Player1MaxHSV As Scalar
    <JsonIgnore>
    Public Property Player2MaxHSV As Scalar

    Public Property HueTolerance As Integer = 15
    Public Property SaturationTolerance As Integer = 40
    Public Property ValueTolerance As Integer = 40

    Public Property AverageDiameter As Double
    Public Property MinArea As Double
    Public Property MaxArea As Double

    Public Property IsCalibratedPlayer1 As Boolean
    Public Property IsCalibratedPlayer2 As Boolean


End Class
''' <summary>
''' One sampled colour measurement, with the mean, minimum and maximum HSV and the pixel count.
''' </summary>
Public Class WarpCheckerSample

    Public Property DisplayColor As Color
    Public Property MeanHSV As Scalar
    Public Property MinHSV As Scalar
    Public Property MaxHSV As Scalar
    Public Property PixelCount As Integer
End Class
''' <summary>
''' Shape of a sampled object in warp pixels: the diameter of the largest disc inside it (one
''' checker, even in a pile), the width and height of its bounding box and its outline area.
''' </summary>
Public Class WarpObjectShapeSample
    Public Property Diameter As Double
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Area As Double
End Class
