''' <summary>
''' Text prompt that hands its result back through the shared poCurrentInputBoxText rather than a
''' dialog result. OK or Return stores the typed text, Cancel or Escape stores an empty string, and
''' every path hides the form. Cancelling and confirming an empty entry therefore leave the same
''' value. A check box toggles masking of the input.
''' </summary>
Public Class fInputBox

    Private Sub bOK_Click(sender As Object, e As EventArgs) Handles bOK.Click
        poCurrentInputBoxText = tInputBox.Text
        Me.Hide()
    End Sub

    Private Sub bCancel_Click(sender As Object, e As EventArgs) Handles bCancel.Click
        poCurrentInputBoxText = ""
        Me.Hide()
    End Sub

    Private Sub tInputBox_KeyDown(sender As Object, e As KeyEventArgs) Handles tInputBox.KeyDown
        If e.KeyCode = Keys.Return Then
            poCurrentInputBoxText = tInputBox.Text
            Me.Hide()
        ElseIf e.KeyCode = Keys.Escape Then
            poCurrentInputBoxText = ""
            Me.Hide()
        End If
    End Sub

    Private Sub tInputBox_TextChanged(sender As Object, e As EventArgs) Handles tInputBox.TextChanged
        If cCheckBoxHidden.Checked Then
            tInputBox.PasswordChar = "*"c
        Else
            ' Setting PasswordChar to Chr(0) turns masking off, so the text shows as typed.
            tInputBox.PasswordChar = Chr(0)
        End If
    End Sub

    Private Sub cCheckBoxHidden_CheckedChanged(sender As Object, e As EventArgs) Handles cCheckBoxHidden.CheckedChanged
        If cCheckBoxHidden.Checked Then
            tInputBox.PasswordChar = "*"c
        Else
            tInputBox.PasswordChar = Chr(0)
        End If
    End Sub
End Class
