''' <summary>
''' Builds six rows of label and text box in code and, on load, fills each box with field 0 of
''' EDAkt.Abschnitte(i), read through GetElem with Delimiter2. On saving, the trimmed text of each
''' box is compared with that field 0. Each changed name is sent through FrmEDoku.SendeUpdate as
''' type 30+i, followed by Delimiter2 and everything after the first Delimiter2 of the stored entry,
''' so the other fields are kept. ProcDataAlle maps types 30 to 35 back to Abschnitte(0) to (5).
''' Unchanged rows send nothing, and the form closes after saving.
''' </summary>
Public Class FrmEDokuAbschnitte
    Inherits System.Windows.Forms.Form

    Private txtAbschnitt(5) As TextBox
    Friend WithEvents btnSpeichern As Button

    Public Sub New()
        Me.Text = "Abschnitte"
        Me.AutoSize = True
        Dim tlp As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoSize = True}
        For i As Integer = 0 To 5
            txtAbschnitt(i) = New TextBox With {.Width = 250}
            tlp.Controls.Add(New Label With {.Text = "Abschnitt " & i, .AutoSize = True})
            tlp.Controls.Add(txtAbschnitt(i))
        Next
        btnSpeichern = New Button With {.Text = "Speichern", .AutoSize = True}
        tlp.Controls.Add(btnSpeichern, 1, 6)
        Me.Controls.Add(tlp)
    End Sub

    Private Sub FrmEDokuAbschnitte_Load(sender As Object, e As EventArgs) Handles Me.Load
        For i As Integer = 0 To 5
            txtAbschnitt(i).Text = GetElem(EDAkt.Abschnitte(i), 0, Delimiter2)
        Next
    End Sub

    ''' <summary>
    ''' Sendet geänderte Abschnittsnamen (Feld 0) als Typ 30..35; die übrigen Felder bleiben.
    ''' </summary>
    Private Sub btnSpeichern_Click(sender As Object, e As EventArgs) Handles btnSpeichern.Click
        For i As Integer = 0 To 5
            If txtAbschnitt(i).Text.Trim <> GetElem(EDAkt.Abschnitte(i), 0, Delimiter2) Then
                Dim Rest As String = ""
                If EDAkt.Abschnitte(i) IsNot Nothing AndAlso EDAkt.Abschnitte(i).Contains(Delimiter2) Then Rest = EDAkt.Abschnitte(i).Substring(EDAkt.Abschnitte(i).IndexOf(Delimiter2) + 1)
                FrmEDoku.SendeUpdate(30 + i, DelimX(txtAbschnitt(i).Text.Trim) & Delimiter2 & Rest)
            End If
        Next
        Me.Close()
    End Sub
End Class
