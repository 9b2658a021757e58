' Sends the match's .mat file to the players by e-mail through the licence site's sending script,
' using this PC's stored licence key as the identity. The end-of-match offer in ProposerEnvoiMat
' calls EnvoyerMatAuxJoueursAsync, which checks the addresses, the file, the licence key and the
' script address in that order and stops with a message at the first one missing. It then posts a
' form-encoded request that carries the file as base64 and turns the site's reply line into a
' status text and a message box. The _envoiMatEnCours flag keeps two sends from overlapping.
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Femto.Traduction
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' True only while the request is being built, posted and read, so a call that comes in during
    ''' an awaited send returns at once without any message.
    ''' </summary>
    Private _envoiMatEnCours As Boolean

    ' ==========================================================
    ' Envoi du fichier .mat du match par e-mail (la licence de ce PC est l'identité).
    ' ==========================================================

    ' Adresses e-mail des joueurs saisies dans la feuille de match, Blanc d'abord.
    Private Function AdressesEnvoiMat() As List(Of String)
        ' Blank addresses are left out, and one address given for both players is kept once.
        Return {_emailBlanc, _emailNoir}.Where(Function(a) Not String.IsNullOrWhiteSpace(a)).Select(Function(a) a.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ' Adresse du script d'envoi du site de licence, réglée dans le profil ("" : pas d'envoi).
    Private Function AdresseScriptEnvoiMat() As String
        ' A missing calibration object and an unset address both give "", and the Trim makes a
        ' whitespace-only setting count as no script as well.
        Return If(_warpCalibration?.AdresseScriptEnvoiMat, "").Trim()
    End Function

    ' Bouton d'envoi de l'éditeur du .mat : le texte est enregistré, puis envoyé sans autre question.
    Private Function BoutonEnvoiMat() As Button
        ' With no sending script there is nothing to send to, so the editor shows no button.
        If AdresseScriptEnvoiMat() = "" Then Return Nothing
        Dim bouton As New Button With {.Text = Tr("frmMatch.mat.EnregistrerEnvoyer", "Enregistrer et envoyer aux joueurs"), .AutoSize = True}
        AddHandler bouton.Click, Sub(sender As Object, e As EventArgs) EnvoyerMatEnCoursAuxJoueurs()
        Return bouton
    End Function

    ' Fin de match sans éditeur : l'envoi du .mat est proposé aux joueurs qui ont donné une adresse.
    Private Async Sub ProposerEnvoiMat()
        ' Without a .mat on disk or an address on the match sheet nothing is offered.
        If String.IsNullOrEmpty(_saveFileName) OrElse Not File.Exists(_saveFileName) OrElse AdressesEnvoiMat().Count = 0 Then Return
        ' Confirmation is asked here because this path comes straight from the end of the match.
        ' Being an Async Sub, it cannot be awaited, and the send itself catches read and network
        ' errors.
        Await EnvoyerMatAuxJoueursAsync(Path.GetFullPath(_saveFileName), True)
    End Sub

    ' Envoie le fichier .mat aux joueurs par e-mail (via le site + licence).
    Private Async Function EnvoyerMatAuxJoueursAsync(fichier As String, demanderConfirmation As Boolean) As Task
        If _envoiMatEnCours Then Exit Function

        ' Adresses e-mail de la feuille de match
        Dim adresses As List(Of String) = AdressesEnvoiMat()
        ' With at least one address, adresses(0) is always valid for the "a1" field later.
        If adresses.Count = 0 Then
            MessageBox.Show(Me, "Aucune adresse e-mail n'a été saisie pour les joueurs dans la feuille de match.",
                            "Envoi du .mat", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Function
        End If

        ' Checked again because the callers may pass a path that has not been checked, or the file
        ' may have gone since.
        If String.IsNullOrEmpty(fichier) OrElse Not File.Exists(fichier) Then
            MessageBox.Show(Me, "Le fichier .mat est introuvable : " & fichier,
                            "Envoi du .mat", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Function
        End If

        ' Identité : la licence de ce PC
        Dim cle As String = Licence.CleEnregistree()
        Dim urlScript As String = AdresseScriptEnvoiMat()
        ' A missing script address gets the same licence message as a missing key.
        If cle = "" OrElse urlScript = "" Then
            MessageBox.Show(Me, "L'envoi passe par le site de licence : il faut une licence Femto activée sur ce PC (menu Aide > Licence…).",
                            "Envoi du .mat", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Function
        End If

        ' Any answer other than Yes leaves before the flag or the status changes.
        If demanderConfirmation Then
            If MessageBox.Show(Me, "Envoyer le fichier .mat du match à :" & vbCrLf & String.Join(vbCrLf, adresses) & " ?",
                               "Envoi du .mat", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Function
        End If

        ' Set only after every dialog, so cancelling or a failed check never leaves the flag
        ' stuck.
        _envoiMatEnCours = True
        RefreshStatus(Tr("frmMatch.etat.EnvoiFichierMatAuxJoueurs", "Envoi du fichier .mat aux joueurs…"))
        Dim ligneSiteEnvoi As String = Nothing
        Dim detailErreur As String = ""
        Try
            Dim donnees As Byte() = File.ReadAllBytes(fichier)
            ' These field names are what the sending script receives. "a2" is added only when a
            ' second, distinct address exists.
            Dim champs As New List(Of KeyValuePair(Of String, String)) From {
                New KeyValuePair(Of String, String)("cle", cle),
                New KeyValuePair(Of String, String)("machine", Licence.CodeMachine()),
                New KeyValuePair(Of String, String)("a1", adresses(0))
            }
            If adresses.Count > 1 Then champs.Add(New KeyValuePair(Of String, String)("a2", adresses(1)))
            champs.Add(New KeyValuePair(Of String, String)("blanc", If(_match?.Player1, "")))
            champs.Add(New KeyValuePair(Of String, String)("noir", If(_match?.Player2, "")))
            ' The score is sent only when a match object exists. The invariant culture keeps plain
            ' digits, so scores 7 and 5 give "7-5".
            If _match IsNot Nothing Then champs.Add(New KeyValuePair(Of String, String)("score", _match.Score1.ToString(Globalization.CultureInfo.InvariantCulture) & "-" & _match.Score2.ToString(Globalization.CultureInfo.InvariantCulture)))
            champs.Add(New KeyValuePair(Of String, String)("longueur", _matchLength.ToString(Globalization.CultureInfo.InvariantCulture)))
            champs.Add(New KeyValuePair(Of String, String)("tournoi", If(_tournamentName, "")))
            champs.Add(New KeyValuePair(Of String, String)("nommat", Path.GetFileName(fichier)))
            ' The whole file is held in memory, and base64 makes it about a third larger, so 3000
            ' bytes become 4000 characters.
            champs.Add(New KeyValuePair(Of String, String)("mat64", Convert.ToBase64String(donnees)))
            Using contenu As New FormUrlEncodedContent(champs)
                Using rep As HttpResponseMessage = Await _httpEnvoiMat.PostAsync(urlScript, contenu)
                    If rep.IsSuccessStatusCode Then
                        ' Trimming and dropping a leading byte-order mark lets a reply such as BOM
                        ' + "OK" match the "OK" test below.
                        ligneSiteEnvoi = (Await rep.Content.ReadAsStringAsync()).Trim().TrimStart(ChrW(&HFEFF))
                    Else
                        ' Only the numeric code is kept at first, for example "HTTP 500".
                        detailErreur = "le site répond HTTP " & CInt(rep.StatusCode).ToString(System.Globalization.CultureInfo.InvariantCulture)
                        ' Corps de réponse tronqué, en texte brut
                        Try
                            ' The error page is reduced to readable text. Head, script and style
                            ' blocks go with their content, then all tags go, entities are decoded
                            ' and runs of whitespace collapse. For example,
                            ' "<head><title>x</title></head><h1>Bad &amp; late</h1>" becomes "Bad
                            ' & late".
                            Dim corps As String = If(Await rep.Content.ReadAsStringAsync(), "")
                            Dim texte As String = corps
                            texte = System.Text.RegularExpressions.Regex.Replace(texte, "(?is)<(head|script|style)\b.*?</\1>", " ")
                            texte = System.Text.RegularExpressions.Regex.Replace(texte, "<[^>]+>", " ")
                            texte = Net.WebUtility.HtmlDecode(texte)
                            texte = System.Text.RegularExpressions.Regex.Replace(texte, "\s+", " ").Trim()
                            ' A long page is cut to 400 characters plus an ellipsis so the message
                            ' box stays readable.
                            If texte.Length > 400 Then texte = texte.Substring(0, 400) & "…"
                            ' If the body cannot be read, the empty Catch leaves only the HTTP
                            ' code in the detail.
                            If texte <> "" Then detailErreur &= " : " & texte
                        Catch ex As Exception
                        End Try
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' A read, network or timeout failure leaves ligneSiteEnvoi as Nothing, so the reply is
            ' reported through the empty-reply case with this message.
            detailErreur = ex.Message
        Finally
            ' Cleared in Finally so that a failed send still allows another try.
            _envoiMatEnCours = False
        End Try

        ' Only the start of the reply is tested, so anything after "OK" is ignored.
        If ligneSiteEnvoi IsNot Nothing AndAlso ligneSiteEnvoi.StartsWith("OK", StringComparison.Ordinal) Then
            RefreshStatus(Tr("frmMatch.etat.FichierMatEnvoye", "Fichier .mat envoyé à {0}.", New Object() {String.Join(", ", adresses)}))
            MessageBox.Show(Me, "Le fichier .mat a été envoyé à :" & vbCrLf & String.Join(vbCrLf, adresses),
                            "Envoi du .mat", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Function
        End If

        Dim motif As String
        ' Nothing becomes "", so a non-success status, an exception and an empty success body all
        ' land in the "" case. An empty body gives "le site ne répond pas ()".
        Select Case If(ligneSiteEnvoi, "")
            Case "ERREUR;licence"
                motif = "la licence de ce PC n'est pas reconnue par le site (menu Aide > Licence…)."
            Case "ERREUR;adresse"
                motif = "une adresse e-mail est invalide (feuille de match)."
            Case "ERREUR;quota"
                motif = "le nombre d'envois du jour pour cette licence est atteint. Réessayez demain."
            Case "ERREUR;taille"
                motif = "le fichier .mat est trop gros."
            Case "ERREUR;envoi"
                motif = "le site n'a pas pu expédier l'e-mail. Réessayez plus tard."
            Case ""
                motif = "le site ne répond pas (" & detailErreur & ")."
            ' An unknown reply is shown to the user exactly as the site sent it.
            Case Else
                motif = "réponse du site : " & ligneSiteEnvoi
        End Select
        RefreshStatus(Tr("frmMatch.etat.FichierMatNonEnvoye", "Fichier .mat NON envoyé : {0}", New Object() {motif}))
        ' The user is told that the file is still on disk at the same path.
        MessageBox.Show(Me, "Le fichier .mat n'a pas été envoyé : " & motif & vbCrLf & vbCrLf &
                        "Il reste enregistré : " & fichier, "Envoi du .mat", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Function

End Class
