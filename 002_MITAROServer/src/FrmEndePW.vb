' Compares typed text with the shared EndPW value and clears EndPW on a match, so the outcome is
' held in EndPW rather than in the dialog result.
Option Explicit On
Partial Public Class FrmEndePW

    Private Sub btnBeenden_Click(sender As Object, e As EventArgs) Handles btnBeenden.Click
        If txtPasswort.Text = EndPW Then
            EndPW = ""
        End If
    End Sub

    Private Sub FrmEndePW_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        txtPasswort.Focus()
    End Sub

    Private Sub FrmEndePW_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtPasswort.Text = ""
        txtPasswort.Focus()
    End Sub

    Private Sub txtPasswort_KeyDown(sender As Object, e As KeyEventArgs) Handles txtPasswort.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Enter always closes with OK, whether or not the text matched.
            If txtPasswort.Text = EndPW Then
                EndPW = ""
            End If
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub
End Class
