''' <summary>
''' Raccourci vers <see cref="Langue.Tr"/> : le texte français donné sert de texte
''' de référence, par ex. Tr("clé", "Texte en français.").
''' </summary>
Public Module Traduction

    Public Function Tr(cle As String, texteFrancais As String, ParamArray args() As Object) As String
        ' The array is passed through as the ParamArray itself, so the arguments arrive unchanged.
        Return Langue.Tr(cle, texteFrancais, args)
    End Function

End Module
