''' <summary>
''' Lets a user write a message about one TEL sub-incident and files it into the message list of the
''' open incident. The incident choice in cmbEinsatz is rebuilt from EinsatzColl on every drop-down,
''' and only its text is copied into the saved message, so no EID is stored. Saving takes either the
''' current time or the typed date and time, passes everything to FrmEDoku.MeldungAdd, then clears
''' the text and hides the form so the same instance can be shown again.
''' </summary>
Public Class FrmTEL_Meldung
    Inherits System.Windows.Forms.Form

    Friend WithEvents cmbEinsatz As ComboBox
    Friend WithEvents txtZeit As TextBox
    Friend WithEvents txtDatum As TextBox
    Friend WithEvents chkZeitAktuell As CheckBox
    Friend WithEvents cmbTyp As ComboBox
    Friend WithEvents txtMeldung As TextBox
    Friend WithEvents btnSpeichern As Button

    Public Sub New()
        Me.Text = "TEL Meldung"
        Me.Size = New Size(520, 300)
        cmbEinsatz = New ComboBox With {.Width = 480}
        txtDatum = New TextBox With {.Width = 80}
        txtZeit = New TextBox With {.Width = 80}
        chkZeitAktuell = New CheckBox With {.Text = "aktuelle Zeit", .AutoSize = True}
        cmbTyp = New ComboBox With {.Width = 100, .Text = "Info"}
        cmbTyp.Items.AddRange({"Lage", "Info", "Auftrag", "Frage"})
        txtMeldung = New TextBox With {.Width = 480, .Height = 100, .Multiline = True}
        btnSpeichern = New Button With {.Text = "Speichern", .AutoSize = True}
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        pnl.Controls.AddRange({cmbEinsatz, txtDatum, txtZeit, chkZeitAktuell, cmbTyp, txtMeldung, btnSpeichern})
        Me.Controls.Add(pnl)
    End Sub

    ' Auswahl: alle Teileinsätze, beschriftet wie in FrmTEL_Einsatz.btnMeldungEdit_Click
    Private Sub cmbEinsatz_DropDown(sender As Object, e As EventArgs) Handles cmbEinsatz.DropDown
        ' The typed or chosen text is kept across Items.Clear, which would otherwise lose it.
        Dim Auswahl As String = cmbEinsatz.Text
        cmbEinsatz.Items.Clear()
        For Each ED As EDokuClass In EinsatzColl
            ' Only entries with IsTELSubEinsatz greater than zero are offered.
            If ED.IsTELSubEinsatz > 0 Then cmbEinsatz.Items.Add(ED.StichwortText & ": " & ED.Ort & ", " & ED.Strasse & " " & ED.Hausnummer & " (" & ED.ZeitBeginn.ToString("dd.MM. HH:mm") & ")")
        Next
        cmbEinsatz.Text = Auswahl
    End Sub

    ''' <summary>
    ''' Meldung zum gewählten Teileinsatz in die Meldungen des offenen Einsatzes (Typ 51).
    ''' </summary>
    Private Sub btnSpeichern_Click(sender As Object, e As EventArgs) Handles btnSpeichern.Click
        ' A blank or whitespace-only message saves nothing and leaves the form open.
        If txtMeldung.Text.Trim = "" Then Exit Sub
        Dim Zeit As String = Now.ToString("dd.MM.yy HH:mm:ss")
        If Not chkZeitAktuell.Checked Then
            Try
                ' CDate parses with the current culture; an unparsable date or time shows a
                ' warning and aborts without saving.
                Zeit = CDate(txtDatum.Text & " " & txtZeit.Text).ToString("dd.MM.yy HH:mm:ss")
            Catch ex As Exception
                MessageBox.Show("Datum/Zeit ungültig", "TEL Meldung", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End Try
        End If
        ' Sender is fixed to TEL and receiver to EinsatzL; the section is "0: " plus the first
        ' Delimiter2 field of the first section entry.
        FrmEDoku.MeldungAdd(Zeit, cmbTyp.Text, "TEL", "EinsatzL", "0: " & GetElem(EDAkt.Abschnitte(0), 0, Delimiter2),
                            "Einsatz: " & cmbEinsatz.Text & " - " & txtMeldung.Text.Trim)
        txtMeldung.Text = ""
        Me.Hide()
    End Sub
End Class
