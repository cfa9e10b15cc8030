''' <summary>
''' Extended dialog for a message with type, section, sender, receiver, text and an optional manual
''' time, which is handed to FrmEDoku.MeldungAdd. On load and on every activation, the four choice
''' lists take over any entries they don't have yet from the matching combo boxes on FrmEDoku.
''' Saving closes the dialog; empty text or a time that can't be parsed keeps it open.
''' </summary>
Public Class FrmEDokuMeldungEdit
    Inherits System.Windows.Forms.Form

    Friend WithEvents cmbMeldungTyp As ComboBox
    Friend WithEvents cmbMeldungAbschnitt As ComboBox
    Friend WithEvents cmbMeldungSender As ComboBox
    Friend WithEvents cmbMeldungEmpf As ComboBox
    Friend WithEvents txtMeldungText As TextBox
    Friend WithEvents txtDatum As TextBox
    Friend WithEvents txtZeit As TextBox
    Friend WithEvents chkZeitAktuell As CheckBox
    Friend WithEvents btnSpeichern As Button

    Public Sub New()
        Me.Text = "Meldung erweitert"
        Me.Size = New Size(460, 420)
        ' TopDown flow stacks the labels and fields in the order they are added below.
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        cmbMeldungTyp = New ComboBox With {.Width = 200}
        cmbMeldungAbschnitt = New ComboBox With {.Width = 200}
        cmbMeldungSender = New ComboBox With {.Width = 200}
        cmbMeldungEmpf = New ComboBox With {.Width = 200}
        txtMeldungText = New TextBox With {.Width = 420, .Height = 80, .Multiline = True}
        txtDatum = New TextBox With {.Width = 80}
        txtZeit = New TextBox With {.Width = 80}
        ' The box starts checked, so the date and time fields are ignored unless the user unchecks
        ' it.
        chkZeitAktuell = New CheckBox With {.Text = "Aktuelle Zeit", .Checked = True, .AutoSize = True}
        btnSpeichern = New Button With {.Text = "Speichern", .AutoSize = True}
        Dim pnlZeit As New FlowLayoutPanel With {.AutoSize = True}
        pnlZeit.Controls.AddRange({txtDatum, txtZeit, chkZeitAktuell})
        pnl.Controls.AddRange({New Label With {.Text = "Typ / Abschnitt:", .AutoSize = True}, cmbMeldungTyp, cmbMeldungAbschnitt,
                               New Label With {.Text = "Sender / Empfänger:", .AutoSize = True}, cmbMeldungSender, cmbMeldungEmpf,
                               New Label With {.Text = "Meldung:", .AutoSize = True}, txtMeldungText,
                               New Label With {.Text = "Datum / Zeit:", .AutoSize = True}, pnlZeit, btnSpeichern})
        Me.Controls.Add(pnl)
    End Sub

    ''' <summary>
    ''' This handles both Load and Activated, so entries added to the main window's lists in the
    ''' meantime appear when the dialog is reactivated. Entries removed there stay here, and the
    ''' text typed into the fields is kept.
    ''' </summary>
    Private Sub FrmEDokuMeldungEdit_Activated(sender As Object, e As EventArgs) Handles Me.Load, Me.Activated
        ' Auswahllisten wie im Hauptfenster; der eingegebene Text bleibt erhalten
        ListeErgaenzen(FrmEDoku.cmbMeldungTyp, cmbMeldungTyp)
        ListeErgaenzen(FrmEDoku.cmbMeldungAbschnitt, cmbMeldungAbschnitt)
        ListeErgaenzen(FrmEDoku.cmbMeldungSender, cmbMeldungSender)
        ListeErgaenzen(FrmEDoku.cmbMeldungEmpf, cmbMeldungEmpf)
    End Sub

    Private Sub ListeErgaenzen(ByVal Quelle As ComboBox, ByVal Ziel As ComboBox)
        For Each o As Object In Quelle.Items
            ' Contains compares items by equality, so repeated activations don't add duplicates.
            If Not Ziel.Items.Contains(o) Then Ziel.Items.Add(o)
        Next
    End Sub

    Private Sub btnSpeichern_Click(sender As Object, e As EventArgs) Handles btnSpeichern.Click
        ' Text that is empty or only whitespace saves nothing, and the dialog stays open.
        If txtMeldungText.Text.Trim = "" Then Exit Sub
        ' The current time and the manual time both end up in the format "dd.MM.yy HH:mm:ss".
        Dim Zeit As String = Now.ToString("dd.MM.yy HH:mm:ss")
        If Not chkZeitAktuell.Checked Then
            Try
                ' Date and time are joined with a space and parsed with German culture. If the
                ' seconds are left out, they come out as 00.
                Zeit = DateTime.Parse(txtDatum.Text.Trim & " " & txtZeit.Text.Trim, New Globalization.CultureInfo("de-DE")).ToString("dd.MM.yy HH:mm:ss")
            Catch ex As Exception
                ' If parsing fails, nothing is sent and the dialog stays open so the input can be
                ' corrected.
                MsgBox("Datum oder Zeit ungültig.", MsgBoxStyle.Exclamation, "Meldung")
                Exit Sub
            End Try
        End If
        ' The combo box texts are passed as they stand, so free text that isn't in a list is
        ' allowed.
        FrmEDoku.MeldungAdd(Zeit, cmbMeldungTyp.Text, cmbMeldungSender.Text, cmbMeldungEmpf.Text, cmbMeldungAbschnitt.Text, txtMeldungText.Text)
        Me.Close()
    End Sub
End Class
