Imports OpenCvSharp

''' <summary>
''' La mise à jour par photo de REFERENCE DECOR gardée entre la boîte de
''' dialogue (qui montre les écarts) et la traduction des choix.
''' </summary>
Public Class EcartPhotoDecor
    Implements IDisposable

    ' La leçon rafraîchie, en couleurs réelles de la dernière photo
    Public Property Differe As Mat
    ' Les cases acceptées par l'utilisateur (vide, décors voulus cochés)
    Public Property Valide As Mat
    ' Résumé facultatif affiché dans la boîte de dialogue
    Public Property Detail As String = ""

    Public Sub Dispose() Implements IDisposable.Dispose
        Differe?.Dispose()
        Valide?.Dispose()
        ' Clearing the properties makes a repeated Dispose a no-op, and later readers see Nothing
        ' instead of a released Mat.
        Differe = Nothing
        Valide = Nothing
    End Sub
End Class
