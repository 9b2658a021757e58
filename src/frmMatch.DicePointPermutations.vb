Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' Génère toutes les combinaisons possibles de k points parmi la liste.
    ''' </summary>
    Private Shared Iterator Function CombinaisonsPointsDe(points As IReadOnlyList(Of Point2f), k As Integer) As IEnumerable(Of List(Of Point2f))
        ' Out-of-range k, including zero, yields no combination at all, not one empty list.
        If k > points.Count OrElse k <= 0 Then
            Exit Function
        End If

        ' Initialisation : indices des premiers points de la combinaison
        Dim indices(k - 1) As Integer
        For i = 0 To k - 1
            indices(i) = i
        Next

        Do
            ' Construire la combinaison courante à partir des indices
            Dim combinaison = indices.Select(Function(index) points(index)).ToList()
            Yield combinaison

            ' Mise à jour des indices de façon à parcourir toutes les combinaisons
            Dim i As Integer = k - 1
            ' Position i is exhausted at Count - k + i; with 5 points and k = 3 the last
            ' combination is indices 2, 3, 4.
            While i >= 0 AndAlso indices(i) = points.Count - k + i
                i -= 1
            End While

            ' On sort de la boucle lorsqu'on a épuisé toutes les combinaisons
            If i < 0 Then Exit Do

            indices(i) += 1
            ' Consecutive values after i keep indices increasing, so combinations come in
            ' lexicographic order without repeats.
            For j = i + 1 To k - 1
                indices(j) = indices(j - 1) + 1
            Next
        Loop
    End Function

    ' la méthode renvoie un objet de type IEnumerable(Of List(Of Point2f)) :
    ' ce sera une suite logique de List(Of Point2f)

    Private Shared Iterator Function PermutationsPointsDe(points As List(Of Point2f)) As IEnumerable(Of List(Of Point2f))

        ' An empty list yields one empty permutation.
        If points.Count <= 1 Then
            Yield New List(Of Point2f)(points)
            Exit Function
        End If

        For index As Integer = 0 To points.Count - 1
            Dim point = points(index)
            Dim restant = New List(Of Point2f)(points)
            restant.RemoveAt(index)

            For Each permutationDuReste In PermutationsPointsDe(restant)
                ' Each recursive result is a fresh list, so inserting the head point alters no
                ' list already yielded.
                permutationDuReste.Insert(0, point)
                Yield permutationDuReste
            Next
        Next
    End Function

    Private Async Sub EnvoyerMatEnCoursAuxJoueurs()
        ' Sending happens only when saving returns True.
        If EnregistrerMatEdite(False) Then
            Await EnvoyerMatAuxJoueursAsync(_fichierMatEdite, False)
        End If
    End Sub

End Class
