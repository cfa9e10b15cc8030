' Fills in and edits the entries of the current operation held in EDAkt, and exports it. The Enter
' handler saves a combo's text in TempMeldText, so the sender and recipient Leave handlers act
' only when the text has changed; they then look up the units in EDAkt.Einheiten and pick a value
' for cmbMeldungAbschnitt. Loeschen and MeldungBearbeiten read the selected list item's Tag as an
' index into EDAkt.Meldungen, split that record and send a type 51 update through SendeUpdate.
' Loeschen then refreshes the list, while MeldungBearbeiten opens FrmEDokuMeldungEdit filled with
' the old fields. The export menus copy EDAkt as JSON to the clipboard, write it as XML, or open
' the mail form.
Imports System.Web.Script.Serialization

Partial Public Class FrmEDoku
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Text the sender or recipient combo held when it got focus; the Leave handlers compare
    ''' against it to skip work when nothing was changed.
    ''' </summary>
    Private TempMeldText As String
    ''' <summary>
    ''' Moved 5 seconds into the past by Loeschen and 8 seconds by MeldungBearbeiten, just before
    ''' the list is refreshed or the edit form is opened.
    ''' </summary>
    Private TSMeldungRefresh As System.DateTime

    Friend WithEvents cmbMeldungSender As System.Windows.Forms.ComboBox
    Friend WithEvents cmbMeldungAbschnitt As System.Windows.Forms.ComboBox
    Friend WithEvents cmbMeldungEmpf As System.Windows.Forms.ComboBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents TimerDelayRefresh As System.Windows.Forms.Timer

    Private Sub cmbMeldungSender_Leave(sender As Object, e As EventArgs) Handles cmbMeldungSender.Leave
        If cmbMeldungSender.Text <> TempMeldText Then
            Dim strEinheitSender As String = ""
            Dim strEinheitEmpf As String = ""
            ' Each unit is a Delimiter2-separated record whose field 0 is matched against the
            ' trimmed combo text and whose field 2 is an Abschnitt text. The loop does not stop at
            ' a match, so when names repeat, the last matching record wins.
            For i = LBound(EDAkt.Einheiten) To UBound(EDAkt.Einheiten)
                If EDAkt.Einheiten(i) IsNot Nothing Then
                    If EDAkt.Einheiten(i).Contains(Delimiter2) Then
                        If GetElem(EDAkt.Einheiten(i), 0, Delimiter2) = cmbMeldungEmpf.Text.Trim Then
                            strEinheitEmpf = GetElem(EDAkt.Einheiten(i), 2, Delimiter2)
                        End If
                    End If
                    If EDAkt.Einheiten(i).Contains(Delimiter2) Then
                        If GetElem(EDAkt.Einheiten(i), 0, Delimiter2) = cmbMeldungSender.Text.Trim Then
                            strEinheitSender = GetElem(EDAkt.Einheiten(i), 2, Delimiter2)
                            ' The sender's own Abschnitt is taken first; the recipient's Abschnitt
                            ' only serves as a fallback below.
                            cmbMeldungAbschnitt.Text = GetElem(EDAkt.Einheiten(i), 2, Delimiter2)
                        End If
                    End If
                End If
            Next
            ' If the sender's Abschnitt starts with "0:" but the recipient has a known Abschnitt
            ' that does not, the recipient's is used instead. For example, sender "0: x" and
            ' recipient "2: y" give "2: y".
            If strEinheitSender.StartsWith("0:") And Not strEinheitEmpf.StartsWith("0:") And strEinheitEmpf <> "" Then
                cmbMeldungAbschnitt.Text = strEinheitEmpf
            End If
            'Wenn immer noch Leer, dann die Abschnitte durchprobieren
            If cmbMeldungAbschnitt.Text.StartsWith("0:") And cmbMeldungEmpf.Text.StartsWith("AL-") Then
                ' Field 0 of Abschnitte(1) to (4) is the name that follows "AL-". If Abschnitte(2)
                ' has field 0 "Nord" and the recipient reads "AL-Nord", the result is "2: Nord".
                ' Index 0 is not tried, and a later match overwrites an earlier one.
                If cmbMeldungEmpf.Text = "AL-" & GetElem(EDAkt.Abschnitte(1), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "1: " & GetElem(EDAkt.Abschnitte(1), 0, Delimiter2)
                If cmbMeldungEmpf.Text = "AL-" & GetElem(EDAkt.Abschnitte(2), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "2: " & GetElem(EDAkt.Abschnitte(2), 0, Delimiter2)
                If cmbMeldungEmpf.Text = "AL-" & GetElem(EDAkt.Abschnitte(3), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "3: " & GetElem(EDAkt.Abschnitte(3), 0, Delimiter2)
                If cmbMeldungEmpf.Text = "AL-" & GetElem(EDAkt.Abschnitte(4), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "4: " & GetElem(EDAkt.Abschnitte(4), 0, Delimiter2)
            End If
            ' The sender is tried only if the recipient check left the Abschnitt still starting
            ' with "0:".
            If cmbMeldungAbschnitt.Text.StartsWith("0:") And cmbMeldungSender.Text.StartsWith("AL-") Then
                If cmbMeldungSender.Text = "AL-" & GetElem(EDAkt.Abschnitte(1), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "1: " & GetElem(EDAkt.Abschnitte(1), 0, Delimiter2)
                If cmbMeldungSender.Text = "AL-" & GetElem(EDAkt.Abschnitte(2), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "2: " & GetElem(EDAkt.Abschnitte(2), 0, Delimiter2)
                If cmbMeldungSender.Text = "AL-" & GetElem(EDAkt.Abschnitte(3), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "3: " & GetElem(EDAkt.Abschnitte(3), 0, Delimiter2)
                If cmbMeldungSender.Text = "AL-" & GetElem(EDAkt.Abschnitte(4), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "4: " & GetElem(EDAkt.Abschnitte(4), 0, Delimiter2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A single handler serves both combos, so TempMeldText always holds the text of whichever
    ''' combo was entered last.
    ''' </summary>
    Private Sub cmbMeldungEmpf_Enter(sender As Object, e As EventArgs) Handles cmbMeldungEmpf.Enter, cmbMeldungSender.Enter
        TempMeldText = CType(sender, ComboBox).Text
    End Sub

    ''' <summary>
    ''' Mirrors the sender handler with the roles swapped: the recipient's Abschnitt is set first,
    ''' and the sender's is used only when the recipient's starts with "0:".
    ''' </summary>
    Private Sub cmbMeldungEmpf_Leave(sender As Object, e As EventArgs) Handles cmbMeldungEmpf.Leave
        If cmbMeldungEmpf.Text <> TempMeldText Then
            Dim strEinheitSender As String = ""
            Dim strEinheitEmpf As String = ""
            For i = LBound(EDAkt.Einheiten) To UBound(EDAkt.Einheiten)
                If EDAkt.Einheiten(i) IsNot Nothing Then
                    If EDAkt.Einheiten(i).Contains(Delimiter2) Then
                        If GetElem(EDAkt.Einheiten(i), 0, Delimiter2) = cmbMeldungEmpf.Text.Trim Then
                            strEinheitEmpf = GetElem(EDAkt.Einheiten(i), 2, Delimiter2)
                            cmbMeldungAbschnitt.Text = GetElem(EDAkt.Einheiten(i), 2, Delimiter2)
                        End If
                    End If
                    If EDAkt.Einheiten(i).Contains(Delimiter2) Then
                        If GetElem(EDAkt.Einheiten(i), 0, Delimiter2) = cmbMeldungSender.Text.Trim Then
                            strEinheitSender = GetElem(EDAkt.Einheiten(i), 2, Delimiter2)
                        End If
                    End If
                End If
            Next
            If strEinheitEmpf.StartsWith("0:") And Not strEinheitSender.StartsWith("0:") And strEinheitSender <> "" Then
                cmbMeldungAbschnitt.Text = strEinheitSender
            End If
            'Wenn immer noch Leer, dann die Abschnitte durchprobieren
            If cmbMeldungAbschnitt.Text.StartsWith("0:") And cmbMeldungEmpf.Text.StartsWith("AL-") Then
                If cmbMeldungEmpf.Text = "AL-" & GetElem(EDAkt.Abschnitte(1), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "1: " & GetElem(EDAkt.Abschnitte(1), 0, Delimiter2)
                If cmbMeldungEmpf.Text = "AL-" & GetElem(EDAkt.Abschnitte(2), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "2: " & GetElem(EDAkt.Abschnitte(2), 0, Delimiter2)
                If cmbMeldungEmpf.Text = "AL-" & GetElem(EDAkt.Abschnitte(3), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "3: " & GetElem(EDAkt.Abschnitte(3), 0, Delimiter2)
                If cmbMeldungEmpf.Text = "AL-" & GetElem(EDAkt.Abschnitte(4), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "4: " & GetElem(EDAkt.Abschnitte(4), 0, Delimiter2)
            End If
            If cmbMeldungAbschnitt.Text.StartsWith("0:") And cmbMeldungSender.Text.StartsWith("AL-") Then
                If cmbMeldungSender.Text = "AL-" & GetElem(EDAkt.Abschnitte(1), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "1: " & GetElem(EDAkt.Abschnitte(1), 0, Delimiter2)
                If cmbMeldungSender.Text = "AL-" & GetElem(EDAkt.Abschnitte(2), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "2: " & GetElem(EDAkt.Abschnitte(2), 0, Delimiter2)
                If cmbMeldungSender.Text = "AL-" & GetElem(EDAkt.Abschnitte(3), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "3: " & GetElem(EDAkt.Abschnitte(3), 0, Delimiter2)
                If cmbMeldungSender.Text = "AL-" & GetElem(EDAkt.Abschnitte(4), 0, Delimiter2) Then cmbMeldungAbschnitt.Text = "4: " & GetElem(EDAkt.Abschnitte(4), 0, Delimiter2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggling any of the five Abschnitt filters rebuilds the list at once.
    ''' </summary>
    Private Sub chkAbschnitt_CheckedChanged(sender As Object, e As EventArgs) Handles chkAbschnitt0.CheckedChanged, chkAbschnitt1.CheckedChanged, chkAbschnitt2.CheckedChanged, chkAbschnitt3.CheckedChanged, chkAbschnitt4.CheckedChanged
        MeldungenRefresh()
    End Sub

    ''' <summary>
    ''' Clicking the status label dismisses its message by emptying it.
    ''' </summary>
    Private Sub lblStatus_Click(sender As Object, e As EventArgs) Handles lblStatus.Click
        lblStatus.Text = ""
    End Sub

    Private Sub TimerDelayRefresh_Tick(sender As Object, e As EventArgs) Handles TimerDelayRefresh.Tick
        ' The timer turns itself off before SetzeListen runs, so each time it is enabled gives
        ' exactly one delayed call.
        TimerDelayRefresh.Enabled = False
        SetzeListen()
    End Sub

    ''' <summary>
    ''' With Rueckfrage False, the confirmation is skipped. With True, CheckResult starts as Cancel,
    ''' so only an explicit Yes leads to the deletion.
    ''' </summary>
    Private Sub Loeschen(Optional ByVal Rueckfrage As Boolean = True)
        Dim zeile As Integer = -1
        Dim outboundMsg As String = ""
        Dim CheckResult As DialogResult = Windows.Forms.DialogResult.Cancel

        If lvwMeldungen.SelectedItems.Count = 1 Then

            If Rueckfrage Then
                ' The question quotes the text of sub-item 5 of the selected row and makes No the
                ' default button.
                CheckResult = MessageBox.Show("Soll  >>" & lvwMeldungen.SelectedItems(0).SubItems(5).Text & "<< wirklich gelöscht werden? Diese Funktion darf nur zur Korrektur von Fehleingaben verwendet werden.", "Meldung Löschen", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            End If

            If CheckResult = Windows.Forms.DialogResult.Yes Or Not Rueckfrage Then
                Try
                    ' Index holen
                    zeile = CInt(Val(lvwMeldungen.SelectedItems(0).Tag))
                    If zeile >= 0 Then
                        Dim Meldung() As String = Split(EDAkt.Meldungen(zeile), Delimiter2)
                        ' Meldung löschen
                        Dim MeldungKreis As String = ""

                        ' Field 7 is optional; records with fewer than eight fields send an empty
                        ' MeldungKreis.
                        If UBound(Meldung) > 6 Then MeldungKreis = Meldung(7)

                        ' At least seven fields (0 to 6) are needed to build the message; shorter
                        ' records are left untouched and nothing is sent.
                        If UBound(Meldung) > 5 Then
                            ' Keeps the unmodified record line, taken before the leading "-" is
                            ' stripped from field 0 below.
                            EDAkt.MeldungLoeschen = EDAkt.Meldungen(zeile)
                            ' A leading "-" is removed from field 0 only when that field is longer
                            ' than 10 characters, so shorter values keep their dash.
                            If Meldung(0).StartsWith("-") And Meldung(0).Length > 10 Then Meldung(0) = Meldung(0).Substring(1)

                            ' Layout: EID, field 0, field 1, "51" and "-" joined by Delimiter,
                            ' followed by fields 2 to 6 and MeldungKreis joined by Delimiter2.
                            outboundMsg = EDAkt.EID & Delimiter & Meldung(0) & Delimiter & Meldung(1) & Delimiter & "51" & Delimiter & "-" & Delimiter & Meldung(2) & Delimiter2 & Meldung(3) & Delimiter2 & Meldung(4) & Delimiter2 & Meldung(5) & Delimiter2 & Meldung(6) & Delimiter2 & MeldungKreis
                            SendeUpdate(outboundMsg, 51)

                            ' The timestamp is moved back before the list is rebuilt.
                            TSMeldungRefresh = Now.AddSeconds(-5)
                            MeldungenRefresh()
                        End If
                    End If

                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    Private Sub mniLoeschen_Click(sender As Object, e As EventArgs) Handles mniLoeschen.Click
        Loeschen()
    End Sub

    ''' <summary>
    ''' Sends the same type 51 message as Loeschen, without asking first, then fills the edit form
    ''' with the record's old values so the user can enter it again.
    ''' </summary>
    Private Sub MeldungBearbeiten(Optional ByVal Rueckfrage As Boolean = True)
        Dim zeile As Integer = -1
        Dim outboundMsg As String = ""

        If lvwMeldungen.SelectedItems.Count = 1 Then
            Try
                ' Index holen
                zeile = CInt(Val(lvwMeldungen.SelectedItems(0).Tag))
                If zeile >= 0 Then
                    Dim Meldung() As String = Split(EDAkt.Meldungen(zeile), Delimiter2)
                    ' Meldung bearbeiten
                    Dim MeldungKreis As String = ""

                    If UBound(Meldung) > 6 Then MeldungKreis = Meldung(7)

                    If UBound(Meldung) > 5 Then
                        TSMeldungRefresh = Now.AddSeconds(-8)
                        EDAkt.MeldungLoeschen = EDAkt.Meldungen(zeile)
                        If Meldung(0).StartsWith("-") And Meldung(0).Length > 10 Then Meldung(0) = Meldung(0).Substring(1)

                        outboundMsg = EDAkt.EID & Delimiter & Meldung(0) & Delimiter & Meldung(1) & Delimiter & "51" & Delimiter & "-" & Delimiter & Meldung(2) & Delimiter2 & Meldung(3) & Delimiter2 & Meldung(4) & Delimiter2 & Meldung(5) & Delimiter2 & Meldung(6) & Delimiter2 & MeldungKreis
                        SendeUpdate(outboundMsg, 51)
                        FrmEDokuMeldungEdit.Show()
                        FrmEDokuMeldungEdit.cmbMeldungTyp.Text = Meldung(2)
                        FrmEDokuMeldungEdit.cmbMeldungAbschnitt.Text = Meldung(3)
                        FrmEDokuMeldungEdit.cmbMeldungSender.Text = Meldung(4)
                        FrmEDokuMeldungEdit.cmbMeldungEmpf.Text = Meldung(5)
                        FrmEDokuMeldungEdit.txtMeldungText.Text = Meldung(6)
                        FrmEDokuMeldungEdit.chkZeitAktuell.Checked = False

                        ' Field 0 is split at the first space into date and time; if it has no
                        ' space, the current date and time are used instead.
                        If Meldung(0).Contains(" ") Then
                            Dim ZeitSplit() As String = Split(Meldung(0), " ")
                            FrmEDokuMeldungEdit.txtZeit.Text = ZeitSplit(1)
                            FrmEDokuMeldungEdit.txtDatum.Text = ZeitSplit(0)
                        Else
                            FrmEDokuMeldungEdit.txtZeit.Text = Now.ToString("HH:mm:ss")
                            FrmEDokuMeldungEdit.txtDatum.Text = Now.ToString("dd.MM.yy")
                        End If
                        FrmEDokuMeldungEdit.BringToFront()
                    End If
                End If

            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub mniBearbeiten_Click(sender As Object, e As EventArgs) Handles mniBearbeiten.Click
        MeldungBearbeiten()
    End Sub

    Private Sub MnuGelöschteMeldungen_Click(sender As Object, e As EventArgs) Handles MnuGelöschteMeldungen.Click
        MeldungenRefresh()
    End Sub

    Private Sub mnuEinsatzExportieren_Click(sender As Object, e As EventArgs) Handles mnuEinsatzExportieren.Click
        ' Aktiv = 0 means there is no current operation to export.
        If EDAkt.Aktiv = 0 Then Exit Sub
        Dim json As New JavaScriptSerializer
        Try
            Clipboard.Clear()
            Clipboard.Clear()
            ' The whole EDAkt object is serialized to JSON and every ",null" substring is removed.
            ' The False argument means the clipboard data is not kept after the application exits.
            Clipboard.SetDataObject(json.Serialize(EDAkt).Replace(",null", ""), False)
        Catch ex As Exception

        End Try
        ' The export dialog opens even if the clipboard step threw, since that exception is caught
        ' above.
        FrmEDokuEinsExport.ShowDialog()
    End Sub

    Private Sub mnuEinsatzMail_Click(sender As Object, e As EventArgs) Handles mnuEinsatzMail.Click
        ' The EID is passed to the form before it is shown.
        FrmEDokuSendeMail.MailEID = EDAkt.EID
        ' The subject is AppVendor with one fixed substring replaced, plus the StichwortText in
        ' parentheses.
        FrmEDokuSendeMail.txtBetreff.Text = AppVendor.Replace("dravaZa", "e:LION") & " Einsatzinformation (" & EDAkt.StichwortText & ")"
        FrmEDokuSendeMail.Show()
        FrmEDokuSendeMail.BringToFront()
    End Sub

    Private Sub mnuXMLExport_Click(sender As Object, e As EventArgs) Handles mnuXMLExport.Click
        If EDAkt.Aktiv = 0 Then Exit Sub

        Dim SaveFileDialog1 As SaveFileDialog = New SaveFileDialog()
        ' The name joins ZeitBeginn as yyyyMMddHHmmss, the trimmed Ort, and Strasse directly
        ' followed by Hausnummer.
        Dim DateiName As String = EDAkt.ZeitBeginn.ToString("yyyyMMddHHmmss") & "_" & EDAkt.Ort.Trim & "_" & EDAkt.Strasse.Trim & EDAkt.Hausnummer.Trim & ".xml"
        ' Characters that Windows does not allow in file names are stripped or replaced. "*" and
        ' "/" are dropped, "+" becomes "-", and the rest become "_", so an Ort of "A/B" turns into
        ' "AB".
        DateiName = DateiName.Replace("*", "").Replace("/", "").Replace("?", "_").Replace("\", "_").Replace(":", "_").Replace(";", "_").Replace("+", "-").Replace(">", "_").Replace("<", "_").Replace("|", "_").Replace("\", "_")

        SaveFileDialog1.FileName = DateiName
        SaveFileDialog1.Filter = "XML Dateien (*.xml)|*.xml"
        SaveFileDialog1.FilterIndex = 1
        SaveFileDialog1.RestoreDirectory = True
        SaveFileDialog1.OverwritePrompt = True

        ' EinsatzExportXML is called only when the user confirms a path; cancelling writes
        ' nothing.
        If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            EinsatzExportXML(SaveFileDialog1.FileName)
        End If
    End Sub

End Class
