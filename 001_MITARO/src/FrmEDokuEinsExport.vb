Imports System.IO

Public Class FrmEDokuEinsExport
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtExport As TextBox
    Friend WithEvents btnSpeichern As Button
    Friend WithEvents btnSchliessen As Button

    Public Sub New()
        Me.Text = "Einsatz exportieren"
        Me.Size = New Size(700, 500)
        ' The box is read-only, and the text it shows is exactly what gets saved to the file.
        txtExport = New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both}
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        btnSpeichern = New Button With {.Text = "Speichern...", .AutoSize = True}
        btnSchliessen = New Button With {.Text = "Schließen", .AutoSize = True, .DialogResult = DialogResult.Cancel}
        pnl.Controls.AddRange({btnSpeichern, btnSchliessen})
        Me.Controls.Add(txtExport)
        Me.Controls.Add(pnl)
        Me.CancelButton = btnSchliessen
    End Sub

    Private Sub FrmEDokuEinsExport_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' Der Aufrufer hat das JSON des Einsatzes in die Zwischenablage gelegt
        If Me.Visible Then txtExport.Text = Clipboard.GetText()
    End Sub

    Private Sub btnSpeichern_Click(sender As Object, e As EventArgs) Handles btnSpeichern.Click
        ' The suggested file name is the operation's EID plus ".json", and the dialog asks before
        ' an existing file is replaced.
        Dim sfd As New SaveFileDialog With {.Filter = "JSON Dateien (*.json)|*.json", .FileName = EDAkt.EID & ".json", .OverwritePrompt = True}
        If sfd.ShowDialog() = DialogResult.OK Then
            ' The displayed text is written as UTF-8. If the dialog is cancelled, no file is
            ' written.
            File.WriteAllText(sfd.FileName, txtExport.Text, System.Text.Encoding.UTF8)
        End If
    End Sub
End Class
