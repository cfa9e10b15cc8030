' Writes edits from the incident form back into the incident record whenever a field loses focus
' or the end-now button is clicked. Each handler looks up the record in EinsatzColl by the form's
' Tag and compares the control text with the stored value. On a change it passes the text through
' DelimX, stores it trimmed, puts the record back under its EID key and sends a numbered field
' update through FrmEDoku.SendeUpdate. The street handler also looks up target coordinates in
' OrteStr. The two end-time paths additionally send target data, log a completion message on the
' first close, and offer to move units still active on the incident to status 1.
Partial Public Class FrmTEL_Einsatz
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below can attach their Leave handlers to these
    ''' controls.
    ''' </summary>
    Friend WithEvents cmbInfo As ComboBox
    Friend WithEvents txtHausnr As TextBox
    Friend WithEvents txtMaßnahmen As TextBox
    Friend WithEvents txtLage As TextBox
    Friend WithEvents txtZeitEnde As TextBox
    Friend WithEvents txtZeitBeginn As TextBox
    Friend WithEvents txtKostenträger As TextBox
    Friend WithEvents txtGeschädigter As TextBox
    Friend WithEvents txtEigentümer As TextBox
    Friend WithEvents txtEntfernung As TextBox
    Friend WithEvents txtMeldenderTelefon As TextBox
    Friend WithEvents txtMeldenderName As TextBox

    ''' <summary>
    ''' A blank street reverts to the stored value and nothing is sent. A changed street is stored
    ''' and sent, then looked up in OrteStr to set the incident's target coordinates.
    ''' </summary>
    Private Sub cmbStrasse_Leave(sender As Object, e As EventArgs) Handles cmbStrasse.Leave
        ' Me.Tag holds the record key. If no record exists under it, the handler does nothing, as
        ' do all the handlers below that use the same check.
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim EDL = CType(EinsatzColl.Item(Me.Tag.ToString), EDokuClass)
            ' After reverting, the text equals EDL.Strasse, so the comparison below skips all
            ' further work for a blank entry.
            If cmbStrasse.Text.Trim = "" Then cmbStrasse.Text = EDL.Strasse
            If cmbStrasse.Text <> EDL.Strasse Then
                cmbStrasse.Text = DelimX(cmbStrasse.Text)
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                EDL.Strasse = cmbStrasse.Text.Trim
                ' The record is removed and added back under EDL.EID although it was found by
                ' Me.Tag, so this assumes the Tag string equals the EID. Otherwise Remove finds
                ' nothing under that key.
                EinsatzColl.Remove(EDL.EID)
                EinsatzColl.Add(EDL, EDL.EID)
                edChangedTELeliste = 1
                ' Field code 12 carries the street. The other handlers use their own codes: 13
                ' house number, 14 info text, 16 and 17 times, 20 to 24 report fields, 103
                ' reporter.
                FrmEDoku.SendeUpdate(EDL.EID, 12, EDL.Strasse, "", "")
                Try
                    Dim found As Integer = 0
                    ' The place must equal cmbOrt.Text exactly, while the street is compared
                    ' case-insensitively after trimming. Each match overwrites the coordinates,
                    ' and the loop stops only at a match whose Info is empty. Example: matching
                    ' entries A (Info set) then B (Info empty) leave B's coordinates, while A
                    ' alone leaves A's.
                    For i As Integer = LBound(OrteStr) To UBound(OrteStr)
                        If (cmbOrt.Text = OrteStr(i).Ort) And (LCase(cmbStrasse.Text.Trim) = LCase(OrteStr(i).Strasse)) Then
                            ' The box takes the list's spelling of the street, so typed
                            ' "hauptstrasse" is shown as the entry's casing.
                            cmbStrasse.Text = OrteStr(i).Strasse
                            EinsatzTempZiel.X = OrteStr(i).CoordE
                            EinsatzTempZiel.Y = OrteStr(i).CoordN
                            EinsatzTempZielPrecision = 1
                            found = 1
                            If OrteStr(i).Info = "" Then Exit For
                        End If
                    Next
                    ' Without a match the record's previous target is left untouched. The target
                    ' string is N, E and precision joined by Delimiter2, each coordinate scaled by
                    ' 1,000,000 and rounded by CInt. Example: 50.123456 becomes 50123456.
                    If found = 1 Then
                        EDL.ZielN = EinsatzTempZiel.Y
                        EDL.ZielE = EinsatzTempZiel.X
                        EDL.ZielPrecision = EinsatzTempZielPrecision
                        EinsatzColl.Remove(EDL.EID)
                        EinsatzColl.Add(EDL, EDL.EID)
                        FrmEDoku.SendeUpdate(EDL.EID, eDataType.Ziel, CInt(EDL.ZielN * 1000000).ToString & Delimiter2 &
                                             CInt(EDL.ZielE * 1000000) & Delimiter2 &
                                             EDL.ZielPrecision.ToString, "", "")
                    End If
                Catch ex As Exception

                End Try
                ' Reached whether or not the lookup threw, because the empty Catch above swallows
                ' any exception from the search or the send.
                System.Windows.Forms.Cursor.Current = Cursors.Default
            End If
        End If
    End Sub

    ''' <summary>
    ''' The untrimmed text is compared with the stored trimmed value. Trailing spaces therefore
    ''' count as a change, so "12 " against stored "12" stores "12" and sends code 13 again.
    ''' </summary>
    Private Sub txtHausnr_Leave(sender As Object, e As EventArgs) Handles txtHausnr.Leave
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim EDL = CType(EinsatzColl.Item(Me.Tag.ToString), EDokuClass)
            If txtHausnr.Text <> EDL.Hausnummer Then
                txtHausnr.Text = DelimX(txtHausnr.Text)
                EDL.Hausnummer = txtHausnr.Text.Trim
                EinsatzColl.Remove(EDL.EID)
                EinsatzColl.Add(EDL, EDL.EID)
                edChangedTELeliste = 1
                FrmEDoku.SendeUpdate(EDL.EID, 13, EDL.Hausnummer, "", "")
            End If
        End If
    End Sub

    Private Sub cmbInfo_Leave(sender As Object, e As EventArgs) Handles cmbInfo.Leave
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim EDL = CType(EinsatzColl.Item(Me.Tag.ToString), EDokuClass)
            ' The comparison uses the raw text, but the stored value is trimmed before DelimX.
            ' Surrounding spaces alone are therefore enough to trigger a resend.
            If cmbInfo.Text <> EDL.Text Then
                EDL.Text = DelimX(cmbInfo.Text.Trim)
                EinsatzColl.Remove(EDL.EID)
                EinsatzColl.Add(EDL, EDL.EID)
                edChangedTELeliste = 1
                FrmEDoku.SendeUpdate(EDL.EID, 14, EDL.Text, "", "")
            End If
        End If
    End Sub

    Private Sub txtZeitBeginn_Leave(sender As Object, e As EventArgs) Handles txtZeitBeginn.Leave
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim EDL = CType(EinsatzColl.Item(Me.Tag.ToString), EDokuClass)
            ' The stored time is formatted to minutes for the comparison, so leaving an untouched
            ' field sends nothing. The update itself carries seconds.
            If txtZeitBeginn.Text <> EDL.ZeitBeginn.ToString("dd.MM.yy HH:mm") Then
                Try
                    ' DateTime.Parse follows the current culture. Under a day-first culture,
                    ' "1.2.24 9:5" parses and is redisplayed as "01.02.24 09:05".
                    Dim dt As DateTime = DateTime.Parse(txtZeitBeginn.Text)
                    txtZeitBeginn.Text = dt.ToString("dd.MM.yy HH:mm")
                    EDL.ZeitBeginn = dt
                    EinsatzColl.Remove(EDL.EID)
                    EinsatzColl.Add(EDL, EDL.EID)
                    FrmEDoku.SendeUpdate(EDL.EID, 16, EDL.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss"), "", "")
                    edChangedTELeliste = 1
                Catch ex As Exception
                    ' On unparsable input the box is restored from the record, and neither the
                    ' record nor the collection nor any listener is changed.
                    txtZeitBeginn.Text = EDL.ZeitBeginn.ToString("dd.MM.yy HH:mm")
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Non-empty changed text is parsed and applied as the new end. Text emptied by the user is
    ''' handled separately at the bottom, where the record gets a fixed past end.
    ''' </summary>
    Private Sub txtZeitEnde_Leave(sender As Object, e As EventArgs) Handles txtZeitEnde.Leave
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim EDL = CType(EinsatzColl.Item(Me.Tag.ToString), EDokuClass)
            Dim dt As DateTime
            ' The old end is captured before it is overwritten, so the check below can tell a
            ' first close (old end before start) from a later correction.
            Dim AltZeitEnde As DateTime = EDL.ZeitEnde
            If txtZeitEnde.Text <> EDL.ZeitEnde.ToString("dd.MM.yy HH:mm") And txtZeitEnde.Text.Trim <> "" Then
                Try
                    dt = DateTime.Parse(txtZeitEnde.Text)
                    txtZeitEnde.Text = dt.ToString("dd.MM.yy HH:mm")
                    EDL.ZeitEnde = dt
                    EinsatzColl.Remove(EDL.EID)
                    EinsatzColl.Add(EDL, EDL.EID)
                    FrmEDoku.SendeUpdate(EDL.EID, 17, EDL.ZeitEnde.ToString("dd.MM.yy HH:mm:ss"), "", "")

                    Dim AddInfo As String
                    ' Target data is built only when both coordinates are nonzero. It is sent as
                    ' type 61 only while EDAkt.Aktiv is 1. The string holds EID, the scaled N and
                    ' E values, three fixed fields, the keyword text and the address, each
                    ' followed by Delimiter2.
                    If EDL.ZielE <> 0 And EDL.ZielN <> 0 Then
                        AddInfo = EDL.EID & Delimiter2 &
                                  CInt(EDL.ZielN * 1000000).ToString & Delimiter2 &
                                  CInt(EDL.ZielE * 1000000) & Delimiter2 &
                                  "$16" & Delimiter2 &
                                  "100" & Delimiter2 &
                                  "0" & Delimiter2 &
                                  EDL.StichwortText.Trim & Delimiter2 &
                                  Format(EDL.Ort & ", " &
                                         EDL.Strasse.Trim & " " &
                                         EDL.Hausnummer, "").Trim & Delimiter2

                        If EDAkt.Aktiv = 1 Then FrmEDoku.SendeUpdate(61, AddInfo)
                    End If

                    edChangedTELeliste = 1
                    ' Example: start 10:00 with the old end 01.01.2000 logs the completion
                    ' message. Moving an existing end from 12:00 to 12:30 does not, because 12:00
                    ' is not before 10:00.
                    If AltZeitEnde < EDL.ZeitBeginn Then
                        Dim m As String = "Einsatz: " & EDL.StichwortText & " - " & EDL.Ort & ", " &
                                            Trim(EDL.Strasse & " " & EDL.Hausnummer)
                        If EDL.Text.Trim <> "" Then m = m & " (" & EDL.Text.Trim & ")"
                        m = m & " BEENDET am " & EDL.ZeitEnde.ToString("dd.MM.yy") & " um " & EDL.ZeitEnde.ToString("HH:mm")
                        FrmEDoku.MeldungAdd(Now.ToString("dd.MM.yy HH:mm:ss"), "Info", "TEL",
                                            "EinsatzL", "0: " &
                                            GetElem(EDAkt.Abschnitte(0), 0, Delimiter2), m)
                    End If

                    ' Only when the new end lies after the start are units checked. An entry
                    ' counts when split by Delimiter2 it has at least six fields, field 3 is at
                    ' least 8 characters long and StatusAktuell returns 3, 4, 7, 8, 11 or 12.
                    If EDL.ZeitEnde > EDL.ZeitBeginn Then
                        Dim strEEs As String = ""
                        Dim cntEEs As Integer = 0
                        For j As Integer = LBound(EDL.Einheiten) To UBound(EDL.Einheiten)
                            If Not EDL.Einheiten(j) Is Nothing Then
                                If EDL.Einheiten(j).Trim <> "" Then
                                    Dim t = EDL.Einheiten(j).Split(Delimiter2)
                                    If UBound(t) > 4 Then
                                        If t(3).Length >= 8 Then
                                            Dim xx As Integer = StatusAktuell(EDL.Einheiten(j))
                                            If xx = 3 Or xx = 4 Or xx = 7 Or xx = 8 Or xx = 11 Or xx = 12 Then
                                                ' Field 0 of the entry is shown as the unit's label,
                                                ' with its status text, one unit per line in the
                                                ' dialog.
                                                strEEs = strEEs & t(0) & " (" & StatusKlartext(xx) & ")" & vbCrLf
                                                cntEEs = cntEEs + 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' With no matching unit, go stays No, so no dialog appears and no status
                        ' is changed. One unit gets the singular wording, several get the plural.
                        Dim go As DialogResult = Windows.Forms.DialogResult.No
                        If cntEEs = 1 Then
                            go = MessageBox.Show("Die folgende Einheit ist noch im Einsatz aktiv:" & vbCrLf &
                                                 strEEs & "Soll diese in >>" & StatusKlartext(1) & "<< gesetzt werden?",
                                                 "Einsatz beenden", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk)
                        End If
                        If cntEEs > 1 Then
                            go = MessageBox.Show("Die folgenden Einheiten sind noch im Einsatz aktiv:" & vbCrLf &
                                                 strEEs & "Sollen diese in >>" & StatusKlartext(1) & "<< gesetzt werden?",
                                                 "Einsatz beenden", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk)
                        End If
                        ' The second pass repeats every filter and rereads StatusAktuell. Each
                        ' matching unit is then set to status 1 at EDL.ZeitEnde, both for this
                        ' incident and through SetzeEinhStatusEDakt.
                        If go = Windows.Forms.DialogResult.Yes Then
                            For j As Integer = LBound(EDL.Einheiten) To UBound(EDL.Einheiten)
                                If Not EDL.Einheiten(j) Is Nothing Then
                                    If EDL.Einheiten(j).Trim <> "" Then
                                        Dim t = EDL.Einheiten(j).Split(Delimiter2)
                                        If UBound(t) > 4 Then
                                            If t(3).Length >= 8 Then
                                                Dim xx As Integer = StatusAktuell(EDL.Einheiten(j))
                                                If xx = 3 Or xx = 4 Or xx = 7 Or xx = 8 Or xx = 11 Or xx = 12 Then
                                                    SetzeEinhStatus(EDL.EID, t(0), 1, EDL.ZeitEnde)
                                                    SetzeEinhStatusEDakt(t(0), 1, EDL.ZeitEnde)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                    edChangedTELeliste += 1

                    ' The distance field is flagged only for a closed incident with no distance
                    ' when bit 0 of EDKMPflicht is set. Example: 3 And 1 = 1 flags it and opens
                    ' tab 2, while 2 And 1 = 0 resets the colour to that of txtZeitEnde.
                    If EDL.ZeitEnde > EDL.ZeitBeginn AndAlso EDL.Entfernung.Trim = "" Then
                        If (EDKMPflicht And 1) = 1 Then
                            txtEntfernung.BackColor = Color.OrangeRed
                            tabEinsatzbericht.SelectTab(2)
                        Else
                            txtEntfernung.BackColor = txtZeitEnde.BackColor
                        End If
                    Else
                        txtEntfernung.BackColor = txtZeitEnde.BackColor
                    End If
                Catch ex As Exception
                    ' Any exception in the block, including from the sends or the dialogs, lands
                    ' here. At that point the record may already hold the new end, which the box
                    ' then shows.
                    txtZeitEnde.Text = EDL.ZeitEnde.ToString("dd.MM.yy HH:mm")
                End Try
            End If
            ' Reached both when the text was blank from the start and after the branch above.
            ' Whitespace-only input is normalised to an empty box.
            If txtZeitEnde.Text.Trim = "" Then
                txtZeitEnde.Text = ""
                If EDL.ZeitEnde > EDL.ZeitBeginn Then
                    ' Clearing the field writes a fixed past end date into the record and
                    ' broadcasts it. The check above keeps an end that already lies at or before
                    ' EDL.ZeitBeginn from being written and sent again.
                    EDL.ZeitEnde = "01.01.2000"
                    EinsatzColl.Remove(EDL.EID)
                    EinsatzColl.Add(EDL, EDL.EID)
                    FrmEDoku.SendeUpdate(EDL.EID, 17, EDL.ZeitEnde.ToString("dd.MM.yy HH:mm:ss"), "", "")
                    edChangedTELeliste = 1
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The name and phone fields share this handler. A change in either re-stores both and sends
    ''' them together as one Delimiter2-joined value under code 103.
    ''' </summary>
    Private Sub txtMeldenderName_Leave(sender As Object, e As EventArgs) Handles txtMeldenderName.Leave, txtMeldenderTelefon.Leave
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim EDL = CType(EinsatzColl.Item(Me.Tag.ToString), EDokuClass)
            If txtMeldenderName.Text <> EDL.MeldenderName Or txtMeldenderTelefon.Text <> EDL.MeldenderTelefon Then
                txtMeldenderName.Text = DelimX(txtMeldenderName.Text)
                EDL.MeldenderName = txtMeldenderName.Text.Trim
                txtMeldenderTelefon.Text = DelimX(txtMeldenderTelefon.Text)
                EDL.MeldenderTelefon = txtMeldenderTelefon.Text.Trim
                EinsatzColl.Remove(EDL.EID)
                EinsatzColl.Add(EDL, EDL.EID)
                FrmEDoku.SendeUpdate(EDL.EID, 103, EDL.MeldenderName & Delimiter2 & EDL.MeldenderTelefon, "", "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the end to the current time without any comparison, then runs the same follow-up steps
    ''' as a typed end. The box shows minutes, while the record keeps the full time.
    ''' </summary>
    Private Sub btnZeitEndeNow_Click(sender As Object, e As EventArgs) Handles btnZeitEndeNow.Click
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim EDL = CType(EinsatzColl.Item(Me.Tag.ToString), EDokuClass)
            txtZeitEnde.Text = Now.ToString("dd.MM.yy HH:mm")
            ' Taken before the overwrite so the first-close check below still sees the previous
            ' end.
            Dim AltZeitEnde As DateTime = EDL.ZeitEnde
            EDL.ZeitEnde = Now
            FrmEDoku.SendeUpdate(EDL.EID, 17, EDL.ZeitEnde.ToString("dd.MM.yy HH:mm:ss"), "", "")

            Dim AddInfo As String
            If EDL.ZielE <> 0 And EDL.ZielN <> 0 Then
                AddInfo = EDL.EID & Delimiter2 &
                          CInt(EDL.ZielN * 1000000).ToString & Delimiter2 &
                          CInt(EDL.ZielE * 1000000) & Delimiter2 &
                          "$16" & Delimiter2 &
                          "100" & Delimiter2 &
                          "0" & Delimiter2 &
                          EDL.StichwortText.Trim & Delimiter2 &
                          Format(EDL.Ort & ", " &
                                 EDL.Strasse.Trim & " " &
                                 EDL.Hausnummer, "").Trim & Delimiter2

                If EDAkt.Aktiv = 1 Then FrmEDoku.SendeUpdate(61, AddInfo)
            End If

            edChangedTELeliste = 1
            If AltZeitEnde < EDL.ZeitBeginn Then
                Dim m As String = "Einsatz: " & EDL.StichwortText & " - " & EDL.Ort & ", " &
                                  Trim(EDL.Strasse & " " & EDL.Hausnummer)
                If EDL.Text.Trim <> "" Then m = m & " (" & EDL.Text.Trim & ")"
                m = m & " BEENDET am " & EDL.ZeitEnde.ToString("dd.MM.yy") & " um " & EDL.ZeitEnde.ToString("HH:mm")
                FrmEDoku.MeldungAdd(Now.ToString("dd.MM.yy HH:mm:ss"), "Info", "TEL",
                                    "EinsatzL", "0: " &
                                    GetElem(EDAkt.Abschnitte(0), 0, Delimiter2), m)
            End If

            ' Same unit scan and confirmation as for a typed end, but anchored to the end time
            ' just set.
            If EDL.ZeitEnde > EDL.ZeitBeginn Then
                Dim strEEs As String = ""
                Dim cntEEs As Integer = 0
                For j As Integer = LBound(EDL.Einheiten) To UBound(EDL.Einheiten)
                    If Not EDL.Einheiten(j) Is Nothing Then
                        If EDL.Einheiten(j).Trim <> "" Then
                            Dim t = EDL.Einheiten(j).Split(Delimiter2)
                            If UBound(t) > 4 Then
                                If t(3).Length >= 8 Then
                                    Dim xx As Integer = StatusAktuell(EDL.Einheiten(j))
                                    If xx = 3 Or xx = 4 Or xx = 7 Or xx = 8 Or xx = 11 Or xx = 12 Then
                                        strEEs = strEEs & t(0) & " (" & StatusKlartext(xx) & ")" & vbCrLf
                                        cntEEs = cntEEs + 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                Dim go As DialogResult = Windows.Forms.DialogResult.No
                If cntEEs = 1 Then
                    go = MessageBox.Show("Die folgende Einheit ist noch im Einsatz aktiv:" & vbCrLf &
                                         strEEs & "Soll diese in >>" & StatusKlartext(1) & "<< gesetzt werden?",
                                         "Einsatz beenden", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk)
                End If
                If cntEEs > 1 Then
                    go = MessageBox.Show("Die folgenden Einheiten sind noch im Einsatz aktiv:" & vbCrLf &
                                         strEEs & "Sollen diese in >>" & StatusKlartext(1) & "<< gesetzt werden?",
                                         "Einsatz beenden", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk)
                End If
                ' Only a Yes answer changes units. The filter is applied afresh, so a unit whose
                ' status changed while the dialog was open is judged by its new status.
                If go = Windows.Forms.DialogResult.Yes Then
                    For j As Integer = LBound(EDL.Einheiten) To UBound(EDL.Einheiten)
                        If Not EDL.Einheiten(j) Is Nothing Then
                            If EDL.Einheiten(j).Trim <> "" Then
                                Dim t = EDL.Einheiten(j).Split(Delimiter2)
                                If UBound(t) > 4 Then
                                    If t(3).Length >= 8 Then
                                        Dim xx As Integer = StatusAktuell(EDL.Einheiten(j))
                                        If xx = 3 Or xx = 4 Or xx = 7 Or xx = 8 Or xx = 11 Or xx = 12 Then
                                            SetzeEinhStatus(EDL.EID, t(0), 1, EDL.ZeitEnde)
                                            SetzeEinhStatusEDakt(t(0), 1, EDL.ZeitEnde)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            edChangedTELeliste += 1

            ' The Try keeps a failing highlight, such as SelectTab(2) on a tab control with fewer
            ' pages, from reaching the caller.
            If EDL.ZeitEnde > EDL.ZeitBeginn AndAlso EDL.Entfernung.Trim = "" Then
                Try
                    If (EDKMPflicht And 1) = 1 Then
                        txtEntfernung.BackColor = Color.OrangeRed
                        tabEinsatzbericht.SelectTab(2)
                    Else
                        txtEntfernung.BackColor = txtZeitEnde.BackColor
                    End If
                Catch ex As Exception
                End Try
            Else
                txtEntfernung.BackColor = txtZeitEnde.BackColor
            End If
        End If
    End Sub

    Private Sub txtLage_Leave(sender As Object, e As EventArgs) Handles txtLage.Leave
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim EDL = CType(EinsatzColl.Item(Me.Tag.ToString), EDokuClass)
            ' Code 20 carries this field. As in the other text handlers, surrounding spaces alone
            ' make the raw text differ and cause a resend.
            If txtLage.Text <> EDL.Lage Then
                txtLage.Text = DelimX(txtLage.Text)
                EDL.Lage = txtLage.Text.Trim
                EinsatzColl.Remove(EDL.EID)
                EinsatzColl.Add(EDL, EDL.EID)
                FrmEDoku.SendeUpdate(EDL.EID, 20, EDL.Lage, "", "")
            End If
        End If
    End Sub

    Private Sub txtMaßnahmen_Leave(sender As Object, e As EventArgs) Handles txtMaßnahmen.Leave
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim EDL = CType(EinsatzColl.Item(Me.Tag.ToString), EDokuClass)
            ' Code 21 carries this field. DelimX is applied to the box first, and the trimmed
            ' result is stored.
            If txtMaßnahmen.Text <> EDL.Massnahmen Then
                txtMaßnahmen.Text = DelimX(txtMaßnahmen.Text)
                EDL.Massnahmen = txtMaßnahmen.Text.Trim
                EinsatzColl.Remove(EDL.EID)
                EinsatzColl.Add(EDL, EDL.EID)
                FrmEDoku.SendeUpdate(EDL.EID, 21, EDL.Massnahmen, "", "")
            End If
        End If
    End Sub

    Private Sub txtEigentümer_Leave(sender As Object, e As EventArgs) Handles txtEigentümer.Leave
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim EDL = CType(EinsatzColl.Item(Me.Tag.ToString), EDokuClass)
            ' Code 22 carries this field, stored in EDL.AdrEigentuemer after DelimX and trimming.
            If txtEigentümer.Text <> EDL.AdrEigentuemer Then
                txtEigentümer.Text = DelimX(txtEigentümer.Text)
                EDL.AdrEigentuemer = txtEigentümer.Text.Trim
                EinsatzColl.Remove(EDL.EID)
                EinsatzColl.Add(EDL, EDL.EID)
                FrmEDoku.SendeUpdate(EDL.EID, 22, EDL.AdrEigentuemer, "", "")
            End If
        End If
    End Sub

    Private Sub txtGeschädigter_Leave(sender As Object, e As EventArgs) Handles txtGeschädigter.Leave
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim EDL = CType(EinsatzColl.Item(Me.Tag.ToString), EDokuClass)
            ' Code 23 carries this field, stored in EDL.AdrGeschaedigter after DelimX and
            ' trimming.
            If txtGeschädigter.Text <> EDL.AdrGeschaedigter Then
                txtGeschädigter.Text = DelimX(txtGeschädigter.Text)
                EDL.AdrGeschaedigter = txtGeschädigter.Text.Trim
                EinsatzColl.Remove(EDL.EID)
                EinsatzColl.Add(EDL, EDL.EID)
                FrmEDoku.SendeUpdate(EDL.EID, 23, EDL.AdrGeschaedigter, "", "")
            End If
        End If
    End Sub

    Private Sub txtKostenträger_Leave(sender As Object, e As EventArgs) Handles txtKostenträger.Leave
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim EDL = CType(EinsatzColl.Item(Me.Tag.ToString), EDokuClass)
            ' Code 24 carries this field, stored in EDL.AdrKostentraeger after DelimX and
            ' trimming.
            If txtKostenträger.Text <> EDL.AdrKostentraeger Then
                txtKostenträger.Text = DelimX(txtKostenträger.Text)
                EDL.AdrKostentraeger = txtKostenträger.Text.Trim
                EinsatzColl.Remove(EDL.EID)
                EinsatzColl.Add(EDL, EDL.EID)
                FrmEDoku.SendeUpdate(EDL.EID, 24, EDL.AdrKostentraeger, "", "")
            End If
            ' Runs even when nothing changed. Any non-empty value gives the box the colour of
            ' txtEigentümer, clearing a highlight set elsewhere, while an empty box keeps its
            ' current colour.
            If txtKostenträger.Text <> "" Then txtKostenträger.BackColor = txtEigentümer.BackColor
        End If
    End Sub
End Class
