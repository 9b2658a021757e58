' Stand-in for OpenCvSharp4.Extensions' BitmapConverter, whose package no registry here serves.
' Only the two members Femto calls: ToMat (a Bitmap as a 3-channel BGR Mat) and ToBitmap
' (a 1-, 3- or 4-channel 8-bit Mat as a Bitmap).
Imports System.Drawing.Imaging
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports OpenCvSharp

Namespace Global.OpenCvSharp.Extensions

    Public Module BitmapConverter

        <Extension>
        Public Function ToMat(src As Bitmap) As Mat
            ' Always three channels here, whatever the Bitmap's pixel format; OpenCvSharp's ToMat
            ' gives one or four for 8-bit indexed or 32-bit bitmaps.
            Dim mat As New Mat(src.Height, src.Width, MatType.CV_8UC3)
            Dim donnees As BitmapData = src.LockBits(New Rectangle(0, 0, src.Width, src.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            Try
                Dim ligne(src.Width * 3 - 1) As Byte
                For y As Integer = 0 To src.Height - 1
                    Marshal.Copy(donnees.Scan0 + y * donnees.Stride, ligne, 0, ligne.Length)
                    Marshal.Copy(ligne, 0, mat.Ptr(y), ligne.Length)
                Next
            Finally
                src.UnlockBits(donnees)
            End Try
            Return mat
        End Function

        <Extension>
        Public Function ToBitmap(src As Mat) As Bitmap
            ' No check that the Mat is 8-bit, which OpenCvSharp's ToBitmap makes.
            Dim canaux As Integer = src.Channels()
            Dim format As PixelFormat = If(canaux = 1, PixelFormat.Format8bppIndexed, If(canaux = 4, PixelFormat.Format32bppArgb, PixelFormat.Format24bppRgb))
            Dim bmp As New Bitmap(src.Width, src.Height, format)
            If canaux = 1 Then
                Dim palette As ColorPalette = bmp.Palette
                For i As Integer = 0 To 255
                    palette.Entries(i) = Color.FromArgb(i, i, i)
                Next
                bmp.Palette = palette
            End If
            Dim donnees As BitmapData = bmp.LockBits(New Rectangle(0, 0, src.Width, src.Height), ImageLockMode.WriteOnly, format)
            Try
                Dim ligne(src.Width * canaux - 1) As Byte
                For y As Integer = 0 To src.Height - 1
                    Marshal.Copy(src.Ptr(y), ligne, 0, ligne.Length)
                    Marshal.Copy(ligne, 0, donnees.Scan0 + y * donnees.Stride, ligne.Length)
                Next
            Finally
                bmp.UnlockBits(donnees)
            End Try
            Return bmp
        End Function

    End Module

End Namespace
