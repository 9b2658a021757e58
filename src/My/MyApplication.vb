Imports Microsoft.VisualBasic.ApplicationServices

Namespace My

    Partial Friend Class MyApplication

        ' OpenCV (libOpenCvSharpExtern.so) porte sa propre libjpeg et Mono charge les bibliothèques en
        ' RTLD_GLOBAL : sous Linux, GDI+ est chargé d'abord, puis OpenCV avec RTLD_NOW | RTLD_DEEPBIND,
        ' avant tout appel à OpenCV, pour que chacun lise et écrive le JPEG avec la sienne.
        Private Declare Function dlopen Lib "libdl.so.2" (chemin As String, mode As Integer) As IntPtr

        Private Shared Sub SeparerJpegOpenCv()
            If Environment.OSVersion.Platform <> PlatformID.Unix Then Return
            Using New Bitmap(1, 1)
            End Using
            dlopen(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(MyApplication).Assembly.Location), "libOpenCvSharpExtern.so"), 2 Or 8)
        End Sub

        Private Sub MyApplication_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
            SeparerJpegOpenCv()
            Try
                ' Any failure applying the language is ignored, so startup still opens the match
                ' window.
                Langue.Appliquer(ConfigurationFemto.Actuelle.Langue)
            Catch ex As Exception
            End Try
        End Sub

    End Class
End Namespace
