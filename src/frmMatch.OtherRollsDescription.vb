' Explains why a detected move was refused when it fits dice other than those read from the photo.
' DecrireDeplacementAutresJets builds a raw and a translated message naming every dice pair whose
' legal plays reach the gap-free candidate's final position. JetsOntUnDeCommun checks whether read
' dice and an alternative pair share a die, and ComparerCles orders integer keys
' lexicographically.
Partial Public Class frmMatch
  Inherits System.Windows.Forms.Form

  Private Shared Function JetsOntUnDeCommun(lu1 As Integer, lu2 As Integer, autre1 As Integer, autre2 As Integer, lignes As List(Of String)) As Boolean
    If lu1 = autre1 OrElse lu1 = autre2 OrElse lu2 = autre1 OrElse lu2 = autre2 Then
      Return True
    End If
    ' lignes may be Nothing; then nothing is logged but False is still returned, e.g. read 6-5
    ' against 3-2.
    lignes?.Add($"Le jet {autre1}-{autre2} explique la photo sans écart, mais n'a aucun dé en commun avec les dés lus " &
                  $"{lu1}-{lu2} : les deux dés devraient être mal lus — dés lus gardés, écart de détection toléré.")
    Return False
  End Function

  ''' <summary>Décrit un déplacement des autres jets pour expliquer pourquoi il a été refusé.
  ''' Renseigne le détail complet et sa version traduite pour l'affichage.</summary>
  Private Sub DecrireDeplacementAutresJets(etatDepart As EtatJeu, couleurJoueur As Integer, desLus As List(Of Integer),
                                           sansEcart As JeuCandidat, ByRef detail As String, ByRef detailAffiche As String)
    detail = ""
    detailAffiche = ""
    If sansEcart Is Nothing OrElse sansEcart.Etat Is Nothing OrElse sansEcart.Coups.Count = 0 OrElse desLus Is Nothing OrElse desLus.Count < 2 Then
      Return
    End If

    ' Dice are ordered high-low so 3-5 and 5-3 compare and print alike as 5-3.
    Dim d1 As Integer = Math.Max(desLus(0), desLus(1))
    Dim d2 As Integer = Math.Min(desLus(0), desLus(1))
    If MemeJet(sansEcart.De1, sansEcart.De2, d1, d2) Then
      Return
    End If

    Dim cleSansEcart As String = sansEcart.Etat.Cle()
    ' The candidate's own pair is listed first, so the list is never empty.
    Dim libellesCompatibles As New List(Of String) From {$"{Math.Max(sansEcart.De1, sansEcart.De2)}-{Math.Min(sansEcart.De1, sansEcart.De2)}"}
    Try
      For Each js In JetsPossibles()
        If MemeJet(js.Item1, js.Item2, d1, d2) OrElse MemeJet(js.Item1, js.Item2, sansEcart.De1, sansEcart.De2) Then
          Continue For
        End If
        Dim compatibles As List(Of JeuCandidat) = JeuxLegaux(etatDepart, couleurJoueur, js.Item1, js.Item2)
        ' A pair counts when any of its legal plays ends on the same position key as the
        ' candidate.
        If compatibles.Any(Function(c) c.Etat.Cle() = cleSansEcart) Then
          libellesCompatibles.Add($"{Math.Max(js.Item1, js.Item2)}-{Math.Min(js.Item1, js.Item2)}")
        End If
      Next
    Catch ex As Exception
    End Try

    Dim joueCoups As String = String.Join(" ", sansEcart.Coups.Select(Function(c) FormaterCoupApplicatif(c, couleurJoueur)))
    Dim possibles As String = String.Join(" / ", libellesCompatibles)
    detail = $"le déplacement vu ({joueCoups}) correspond à {possibles}, pas aux dés lus {d1}-{d2}"
    detailAffiche = Traduction.Tr("frmMatch.detailRefus.DeplacementAutresJets", "le déplacement vu ({0}) correspond à {1}, pas aux dés lus {2}-{3}",
                                  joueCoups, possibles, d1, d2)
  End Sub

  Private Shared Function ComparerCles(a As Integer(), b As Integer()) As Integer
    ' A Nothing b sorts after a; b needs at least a.Length entries, e.g. {1,4} vs {1,5} gives -1.
    If b Is Nothing Then Return -1
    For k As Integer = 0 To a.Length - 1
      If a(k) < b(k) Then Return -1
      If a(k) > b(k) Then Return 1
    Next
    Return 0
  End Function

End Class
