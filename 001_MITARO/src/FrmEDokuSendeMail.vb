Public Class FrmEDokuSendeMail
    Inherits System.Windows.Forms.Form

    Public MailEID As String = ""
    Friend WithEvents txtEmpfaenger As TextBox
    Friend WithEvents txtBetreff As TextBox
    Friend WithEvents btnSenden As Button

    Public Sub New()
        Me.Text = "Einsatzbericht per Mail senden"
        Me.Size = New Size(450, 200)
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        txtEmpfaenger = New TextBox With {.Width = 400}
        txtBetreff = New TextBox With {.Width = 400}
        btnSenden = New Button With {.Text = "Senden", .AutoSize = True}
        pnl.Controls.AddRange({New Label With {.Text = "Empfänger (mehrere mit Komma getrennt):", .AutoSize = True}, txtEmpfaenger, New Label With {.Text = "Betreff:", .AutoSize = True}, txtBetreff, btnSenden})
        Me.Controls.Add(pnl)
    End Sub

    ''' <summary>
    ''' Typ 8: Feld 4 = Modus (0 = alle Daten), 5 = Empfänger, 6 = Betreff. Der Server schickt kein
    ''' Echo; SendeUpdate hält Typ 8 daher nicht in der Sendeschlange, also nur online senden. Ohne "@"
    ''' in den Empfängern sendet der Server nichts.
    ''' </summary>
    Private Sub btnSenden_Click(sender As Object, e As EventArgs) Handles btnSenden.Click
        If Not ((FrmEDoku.cl IsNot Nothing AndAlso FrmEDoku.cl.IsConnected) Or (FrmEDoku.cl2 IsNot Nothing AndAlso FrmEDoku.cl2.IsConnected)) Then
            MsgBox("Keine Verbindung zum Server. Die Mail wurde nicht gesendet.", MsgBoxStyle.Exclamation, "Mail senden")
            Exit Sub
        End If
        FrmEDoku.SendeUpdate(MailEID, 8, DelimX(txtEmpfaenger.Text.Trim), "0", DelimX(txtBetreff.Text.Trim))
        Me.Close()
    End Sub
End Class
