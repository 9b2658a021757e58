Imports Microsoft.VisualBasic.ApplicationServices

Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
            Try
                ' Any failure applying the language is ignored, so startup still opens the match
                ' window.
                Langue.Appliquer(ConfigurationFemto.Actuelle.Langue)
            Catch ex As Exception
            End Try
        End Sub

    End Class
End Namespace
