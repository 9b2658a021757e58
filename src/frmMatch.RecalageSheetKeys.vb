' Handles keyboard entry for the restart sheet. Space is caught in ProcessCmdKey before focused
' controls see it and starts a new board photo. Digit keys fill the two dice combos alternately
' and Backspace clears them, but only when _info is set with a non-zero Couleur. Photo errors are
' shown through AfficherAvis rather than raised.
Option Strict On
Option Explicit On
Imports Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits Form

    Partial Private Class FeuilleRecalage
        Inherits Form

        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
            ' Intercepting Space here stops a focused button or check box from consuming it as a
            ' click.
            If keyData = Keys.Space Then
                Photo_Click(Me, EventArgs.Empty)
                Return True
            Else
                Return MyBase.ProcessCmdKey(msg, keyData)
            End If
        End Function

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            Dim valeur As Integer = ValeurToucheDe(e.KeyCode)
            Dim auChoix As Boolean = _info IsNot Nothing AndAlso _info.Couleur <> 0

            ' Only unmodified digits count, so Shift or Ctrl with a digit falls through to the
            ' base handler. Typing 5 then 3 sets die 1 to 5, resets die 2 to "?", then sets die 2
            ' to 3.
            If valeur > 0 AndAlso auChoix AndAlso e.Modifiers = Keys.None Then
                _desChoisis = True
                If _prochainDe = 1 Then
                    ' Selection changes happen with _chargement set, and the dice notice is
                    ' refreshed once through ActualiserAvisDes afterward.
                    _chargement = True
                    _cbDe1.SelectedIndex = valeur
                    _cbDe2.SelectedIndex = 0
                    _chargement = False
                    _prochainDe = 2
                Else
                    _chargement = True
                    _cbDe2.SelectedIndex = valeur
                    _chargement = False
                    _prochainDe = 1
                End If
                ActualiserAvisDes()
                e.Handled = True
                ' Suppressing the key press keeps the digit from also reaching the focused combo.
                e.SuppressKeyPress = True
            ElseIf e.KeyCode = Keys.Back AndAlso auChoix Then
                _desChoisis = False
                ChoisirDes(0, 0)
                e.Handled = True
                e.SuppressKeyPress = True
            Else
                MyBase.OnKeyDown(e)
            End If
        End Sub

        Private Shared Function ValeurToucheDe(touche As Keys) As Integer
            ' Top-row and numeric-pad digits map to the same die value; any other key gives 0,
            ' meaning not a die.
            Select Case touche
                Case Keys.D1, Keys.NumPad1 : Return 1
                Case Keys.D2, Keys.NumPad2 : Return 2
                Case Keys.D3, Keys.NumPad3 : Return 3
                Case Keys.D4, Keys.NumPad4 : Return 4
                Case Keys.D5, Keys.NumPad5 : Return 5
                Case Keys.D6, Keys.NumPad6 : Return 6
                Case Else : Return 0
            End Select
        End Function

        Private Async Sub Photo_Click(sender As Object, e As EventArgs)
            Try
                ' Clears any earlier notice first. Because this is an Async Sub, the Catch is what
                ' keeps a failure of the photo task from escaping as an unhandled exception.
                AfficherAvis("")
                Await _f.NouvellePhotoRecalageAsync()
            Catch ex As Exception
                AfficherAvis(ex.Message)
            End Try
        End Sub

    End Class

End Class
