' Implements the incident documentation window: it restores and saves window layout and menu
' states through application settings, fills lookup lists on load, and writes each edited incident
' field into EDAkt before passing a numeric field code to SendeUpdate when its control loses
' focus. A timer keeps a primary and a backup TCP client connected, sends keepalives and presence
' messages, and sends every queued ZuSenden entry, encrypted, over whichever clients are
' connected. Load restores settings before it reads the menu check states, and it enables the
' connect timer only at the end. Closing announces the departure, saves settings, closes child
' windows and persists the queue before it drops both connections.
Imports System.Globalization

Partial Public Class FrmEDoku
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Time of the last connect attempt per client. Setting it to a fixed past date makes the next
    ''' tick's "more than 10 seconds" test pass, so the reconnect fires at once.
    ''' </summary>
    Private cl1ConnectionStart As Date
    Private cl2ConnectionStart As Date
    ''' <summary>
    ''' Stamped whenever a reconnect attempt is made for either client and compared with Now by the
    ''' timer.
    ''' </summary>
    Private clLastConnTime As Date

    ''' <summary>
    ''' cl is the primary connection. cl2 is a backup that the timer only connects after
    ''' EDDisconnectCount exceeds 2, and drops again as soon as cl is back.
    ''' </summary>
    Public WithEvents cl As TCPClientAHK
    Public WithEvents cl2 As TCPClientAHK

    ''' <summary>
    ''' Queue of plain-text messages waiting to be sent. ZuSendenLoad restores it on load, and
    ''' ZuSendenWrite persists it on every timer tick and on closing.
    ''' </summary>
    Dim ZuSenden As Collection

    Friend WithEvents lvwMeldungen As System.Windows.Forms.ListView
    Friend WithEvents cmbInfo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbStrasse As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrt As System.Windows.Forms.ComboBox
    Friend WithEvents txtHausnr As System.Windows.Forms.TextBox
    Friend WithEvents cmbStichwort As System.Windows.Forms.ComboBox
    Friend WithEvents cmbMeldungTyp As System.Windows.Forms.ComboBox
    Friend WithEvents TimerCheckConnect As System.Windows.Forms.Timer
    Friend WithEvents txtZeitEnde As System.Windows.Forms.TextBox
    Friend WithEvents txtZeitBeginn As System.Windows.Forms.TextBox
    Friend WithEvents txtEntfernung As System.Windows.Forms.TextBox
    Friend WithEvents lblClientStatus As System.Windows.Forms.Label
    Friend WithEvents txtEigenesFzg As Label
    Friend WithEvents btnDrucken As Button
    Friend WithEvents mnuZeitenBeiEinheiten As ToolStripMenuItem
    Friend WithEvents TimerTerminCheck As Timer
    Friend WithEvents mnuTermineUeberwachen As ToolStripMenuItem
    Friend WithEvents mniAnsichtNavigationsleiste As ToolStripMenuItem
    Friend WithEvents mnuFenTEL As ToolStripMenuItem
    Friend WithEvents mnuFenSDS As ToolStripMenuItem
    Friend WithEvents mniAnsichtTTS As ToolStripMenuItem

    Private Sub SettingsSave()
        'Window State
        My.Settings.FrmEDokuWindow = Me.WindowState  'Vom Typ FormWindowState
        ' The size is stored only in the Normal state, so a maximized or minimized size never
        ' overwrites the normal bounds restored next time.
        If Me.WindowState = FormWindowState.Normal Then
            'Nur bei "Normal" Größe sichern
            My.Settings.FrmEDokuHeight = Me.Height
            My.Settings.FrmEDokuWidth = Me.Width
        End If

        My.Settings.FrmEDokuLastPosition = Me.Location
        My.Settings.ZeitenBeiEinheiten = mnuZeitenBeiEinheiten.Checked
        My.Settings.EDokuTermineUeberwachen = mnuTermineUeberwachen.Checked
        My.Settings.EDokuTTS = mniAnsichtTTS.Checked

        My.Settings.Save()
    End Sub
    Public Sub SettingsLoad()

        ' Size and location are applied before WindowState, so a saved Maximized state still keeps
        ' the stored normal bounds for a later restore.
        Me.Height = My.Settings.FrmEDokuHeight
        Me.Width = My.Settings.FrmEDokuWidth

        ' An X of -1 marks that no position has been saved yet. The current location is then
        ' seeded into the settings. Otherwise the saved point is passed through SetOnScreen before
        ' use.
        If My.Settings.FrmEDokuLastPosition.X = -1 Then
            My.Settings.FrmEDokuLastPosition = Me.Location
        Else
            Me.Location = SetOnScreen(My.Settings.FrmEDokuLastPosition)
        End If
        Me.WindowState = My.Settings.FrmEDokuWindow
        mnuZeitenBeiEinheiten.Checked = My.Settings.ZeitenBeiEinheiten
        mnuTermineUeberwachen.Checked = My.Settings.EDokuTermineUeberwachen
        mniAnsichtTTS.Checked = My.Settings.EDokuTTS
    End Sub
    Private Sub FrmEDoku_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' With an active incident, type 90 is sent with the chat user name and "-", unlike the
            ' timer's periodic type 90 presence message. DoEvents gives the message a chance to go
            ' out before the sockets are closed below.
            If EDAkt.Aktiv > 0 Then
                SendeUpdate(90, ChatUserName & Delimiter2, "-")
                Application.DoEvents()
            End If

            SettingsSave()

            FrmEDokuEListe.Hide()

            ' Same TC flag test as in Load, so the SDS menu visibility stays consistent.
            If (TC And TCfeature.TMO) = TCfeature.TMO Then
                mnuFenSDS.Visible = True
            Else
                mnuFenSDS.Visible = False
            End If

            If FrmEDokuPersonal.Visible Then FrmEDokuPersonal.Close()
            If FrmEDokuEinheiten.Visible Then FrmEDokuEinheiten.Close()
            If FrmEDokuMat.Visible Then FrmEDokuMat.Close()
            If FrmEDokuAbschnitte.Visible Then FrmEDokuAbschnitte.Close()
            If FrmEDokuPersEinh.Visible Then FrmEDokuPersEinh.Close()
            If FrmTEL_MDI.Visible Then FrmTEL_MDI.Close()
            If FrmEDokuMeldungEdit.Visible Then FrmEDokuMeldungEdit.Close()
            If FrmEDokuAuftraege.Visible Then FrmEDokuAuftraege.Close()
            If FrmEDokuLage.Visible Then FrmEDokuLage.Close()
            If FrmEDokuPatienten.Visible Then FrmEDokuPatienten.Close()
            If FrmEDokuSendeMail.Visible Then FrmEDokuSendeMail.Close()

            ' The queue is persisted before the incident data is cleared and the clients are
            ' dropped, so unsent entries survive the close.
            ZuSendenWrite()
            EinsatzDokuDatenLoeschen()
            EDAkt.Aktiv = 0          'Neu 2021-12-06
            Form1.SetzeKontextMenuKarte()
            Application.DoEvents()

            ' Each client is disconnected only if connected, then released, so the timer creates
            ' fresh clients the next time the form runs.
            If Not IsNothing(cl) Then
                If cl.IsConnected Then
                    cl.Disconnect()
                End If
            End If
            If Not IsNothing(cl2) Then
                If cl2.IsConnected Then
                    cl2.Disconnect()
                End If
            End If
            cl = Nothing
            cl2 = Nothing
            Sleep(2)

        Catch ex As Exception
            ' Any failure is only logged, and the close is not cancelled.
            ErrLogWrite("EDokuClosing:" & ex.ToString & "/" & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ""))
        End Try
    End Sub
    Private Sub FrmEDoku_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Application.DoEvents()
        Me.Refresh()

        ' The timer starts cl2 only when the counter exceeds 2. Starting at 3 (ConnectedServer =
        ' 2) means the first tick with cl down (counter 4) tries server 2 at once. Starting at 1
        ' needs two failed ticks (2, then 3).
        EDDisconnectCount = 1
        If ConnectedServer = 2 Then EDDisconnectCount = 3

        ' Any exception here is swallowed, and the remaining list loading in this block is
        ' skipped.
        Try
            'Font vergrößern bei Touch
            If TouchMode = 1 Then
                ' TouchMode 1 gives 18 px text and any mode of 2 or higher gives 24 px.
                lvwMeldungen.Font = New Font("Microsoft Sans Serif", 18, FontStyle.Regular, GraphicsUnit.Pixel)
            End If
            If TouchMode >= 2 Then
                lvwMeldungen.Font = New Font("Microsoft Sans Serif", 24, FontStyle.Regular, GraphicsUnit.Pixel)
            End If

            ' Must precede the TimerTerminCheck test further down, because mnuTermineUeberwachen
            ' gets its check state from the settings.
            SettingsLoad()

            FrmEDokuEListe.Show()

            'Funktionen laden
            EinsatzStichworteLaden()
            PersonalLaden()
            MaterialLaden()
            FunktionenLaden()
            MeldungVorgabenLaden()
            EinsatzDokuFelderAktiv(False)
            txtEigenesFzg.Text = FzgName(EigeneKennung)
            txtEigenesFzg.Tag = FzgFunkrufName(EigeneKennung)

            ' Restores the pending queue before TimerCheckConnect is enabled at the end of Load,
            ' because the timer reads ZuSenden on every tick.
            ZuSendenLoad()

            If Form1.TopMost = False Then FrmEDokuEListe.BringToFront()

        Catch ex As Exception

        End Try

        ' Resetting these to Now makes the timer's 120, 180 and 240 second keepalive and timeout
        ' checks count from the moment the form opens.
        EDZeitUebernommen = Now
        EDLastDataReceived = Now
        EDLastDataSent = Now

        Try
            ' edVorgabenMeldungsTyp is split on semicolons and fills both this combo and the edit
            ' form's combo alike. For example, "A;B" gives the items A and B. Without a semicolon,
            ' both lists stay unchanged.
            If edVorgabenMeldungsTyp.Contains(";") Then
                Dim tmp2 As String() = Split(edVorgabenMeldungsTyp, ";")
                cmbMeldungTyp.Items.Clear()
                FrmEDokuMeldungEdit.cmbMeldungTyp.Items.Clear()
                For i As Integer = LBound(tmp2) To UBound(tmp2)
                    cmbMeldungTyp.Items.Add(tmp2(i))
                    FrmEDokuMeldungEdit.cmbMeldungTyp.Items.Add(tmp2(i))
                Next
            End If
        Catch ex As Exception

        End Try

        ' The print button is shown only when a default printer name is found.
        If DefaultPrinterName() <> "" Then
            btnDrucken.Visible = True
        Else
            btnDrucken.Visible = False
        End If
        Me.Text = "Einsatzdokumentation - " & EDDruckName
        If mnuTermineUeberwachen.Checked Then
            TimerTerminCheck.Enabled = True
        End If
        mniAnsichtNavigationsleiste.Checked = FrmQuickButton.Visible

        If Lic.TELModul Then
            mnuFenTEL.Visible = True
        Else
            mnuFenTEL.Visible = False
        End If

        Try
            ' Fills the place list only when Orte has at least three slots and the combo holds at
            ' most one item. Empty slots and duplicate names are skipped.
            If UBound(Orte) > 1 AndAlso cmbOrt.Items.Count <= 1 Then
                For Each ort As OrtClass In Orte
                    If ort IsNot Nothing Then
                        If cmbOrt.Items.Contains(ort.Ort) = False Then
                            cmbOrt.Items.Add(ort.Ort)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
        If (TC And TCfeature.TMO) = TCfeature.TMO Then
            mnuFenSDS.Visible = True
        Else
            mnuFenSDS.Visible = False
        End If
        ' Enabled last. The first tick uses the interval set for the timer, and later ticks use 5
        ' seconds.
        TimerCheckConnect.Enabled = True

        GC.Collect()
    End Sub


#Region "Eigene Meldung"

    ''' <summary>
    ''' Enter moves focus to the next control as Tab would, wrapping at the end.
    ''' </summary>
    Private Sub cmbtxtEnterAsTab_KeyDown(sender As Object, e As KeyEventArgs) Handles cmbMeldungTyp.KeyDown, cmbMeldungSender.KeyDown, cmbMeldungEmpf.KeyDown, cmbMeldungAbschnitt.KeyDown
        If e.KeyCode = Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
        End If

    End Sub

#End Region

#Region "Update Einsatzdaten"

    Private Sub cmbStichwort_Leave(sender As Object, e As System.EventArgs) Handles cmbStichwort.Leave
        ' The text counts as unchanged when it equals either the stored keyword or the composite
        ' "text*ID" form. For example, keyword "Brand" with ID 3 shown as "Brand*3" sends nothing.
        ' Each field appends its code marker to EDUpdatesZuSenden (#15# here, #11# place, #12#
        ' street, #13# house number, #14# info).
        If cmbStichwort.Text <> EDAkt.StichwortText And cmbStichwort.Text <> EDAkt.StichwortText & "*" & EDAkt.StichwortID Then
            EDAkt.StichwortText = cmbStichwort.Text.Trim
            EDUpdatesZuSenden = EDUpdatesZuSenden & "#15#"
            SendeUpdate(eDataType.Stichwort, EDAkt.StichwortText)
        End If
    End Sub
    Private Sub cmbOrt_Leave(sender As Object, e As System.EventArgs) Handles cmbOrt.Leave
        ' A blank entry reverts to the stored place, so clearing the field sends no update.
        If cmbOrt.Text.Trim = "" Then cmbOrt.Text = EDAkt.Ort

        If cmbOrt.Text <> EDAkt.Ort Then
            'Bei Änderung des Ortes -> Strassenliste zsh.stellen
            Cursor.Current = Cursors.WaitCursor
            ' Rebuilds the street list from the OrteStr entries whose place matches
            ' case-insensitively, without duplicates.
            cmbStrasse.Items.Clear()
            For i As Integer = LBound(OrteStr) To UBound(OrteStr)
                If LCase(OrteStr(i).Ort) = LCase(cmbOrt.Text) Then
                    If Not cmbStrasse.Items.Contains(OrteStr(i).Strasse) Then
                        cmbStrasse.Items.Add(OrteStr(i).Strasse)
                    End If
                End If
            Next
            EDAkt.Ort = cmbOrt.Text.Trim
            EDUpdatesZuSenden = EDUpdatesZuSenden & "#11#"
            SendeUpdate(eDataType.edOrt)

            'Koords abfragen
            For i As Integer = LBound(Orte) To UBound(Orte)
                If Orte(i) Is Nothing Then Exit For
                If LCase(cmbOrt.Text) = Orte(i).OrtLC Then
                    cmbOrt.Text = Orte(i).Ort 'Richtige Groß/Kleinschreibung übernehmen
                    EinsatzTempZiel.X = Orte(i).CoordE
                    EinsatzTempZiel.Y = Orte(i).CoordN
                    EinsatzTempZielPrecision = 0
                    EDAkt.ZielN = EinsatzTempZiel.Y
                    EDAkt.ZielE = EinsatzTempZiel.X
                    EDAkt.ZielPrecision = EinsatzTempZielPrecision
                    SendeUpdate(eDataType.Ziel)
                    Exit For
                End If
            Next
            Cursor.Current = Cursors.Default
        End If
    End Sub
    Private Sub cmbStrasse_Leave(sender As Object, e As System.EventArgs) Handles cmbStrasse.Leave
        ' As with the place field, a blank street reverts to the stored value and sends nothing.
        If cmbStrasse.Text.Trim = "" Then cmbStrasse.Text = EDAkt.Strasse

        If cmbStrasse.Text <> EDAkt.Strasse Then
            ' The text is passed through DelimX before it is stored and sent.
            cmbStrasse.Text = DelimX(cmbStrasse.Text)
            Cursor.Current = Cursors.WaitCursor
            EDAkt.Strasse = cmbStrasse.Text.Trim
            EDUpdatesZuSenden = EDUpdatesZuSenden & "#12#"
            SendeUpdate(12)

            'Koords abfragen, selektierte Straßen übernehmen
            Try
                Dim found As Integer = 0
                ' A match needs an exact place and a case-insensitive street. The loop exits only
                ' on a matching entry with empty Info, so otherwise later matches overwrite the
                ' coordinates. For example, with "X" then "" in Info, the second entry's
                ' coordinates are used.
                For i As Integer = LBound(OrteStr) To UBound(OrteStr)
                    If cmbOrt.Text = OrteStr(i).Ort And LCase(cmbStrasse.Text.Trim) = LCase(OrteStr(i).Strasse) Then
                        cmbStrasse.Text = OrteStr(i).Strasse 'Richtige Groß/Kleinschreibung übernehmen
                        EinsatzTempZiel.X = OrteStr(i).CoordE
                        EinsatzTempZiel.Y = OrteStr(i).CoordN
                        EinsatzTempZielPrecision = 1
                        found = 1
                        If OrteStr(i).Info = "" Then Exit For 'links nach Info
                    End If
                Next
                ' The target is updated only when a street matched. Otherwise the previous target,
                ' such as the place coordinates, stays.
                If found = 1 Then
                    EDAkt.ZielN = EinsatzTempZiel.Y
                    EDAkt.ZielE = EinsatzTempZiel.X
                    EDAkt.ZielPrecision = EinsatzTempZielPrecision
                    SendeUpdate(eDataType.Ziel)
                End If

            Catch
            End Try
            Cursor.Current = Cursors.Default
        End If
    End Sub
    Private Sub txtHausnr_Leave(sender As Object, e As System.EventArgs) Handles txtHausnr.Leave
        ' Unlike place and street, an empty house number is accepted and sent as the new value.
        If txtHausnr.Text <> EDAkt.Hausnummer Then
            txtHausnr.Text = DelimX(txtHausnr.Text)
            EDAkt.Hausnummer = txtHausnr.Text.Trim
            EDUpdatesZuSenden = EDUpdatesZuSenden & "#13#"
            SendeUpdate(13)
        End If
    End Sub
    Private Sub cmbInfo_Leave(sender As Object, e As System.EventArgs) Handles cmbInfo.Leave
        If cmbInfo.Text <> EDAkt.Text Then
            EDAkt.Text = cmbInfo.Text.Trim
            EDUpdatesZuSenden = EDUpdatesZuSenden & "#14#"
            SendeUpdate(14)
        End If
    End Sub

    Private Sub txtZeitBeginn_Leave(sender As Object, e As System.EventArgs) Handles txtZeitBeginn.Leave
        ' Input is parsed with German culture and rewritten as zero-padded dd.MM.yy HH:mm. Text
        ' that cannot be parsed reverts to the stored time, and nothing is sent. Code 16 is the
        ' begin time and 17 the end time.
        If txtZeitBeginn.Text <> EDAkt.ZeitBeginn.ToString("dd.MM.yy HH:mm") Then
            Try
                Dim tmp As Date = Date.Parse(txtZeitBeginn.Text, (New CultureInfo("de-DE")))
                txtZeitBeginn.Text = tmp.ToString("dd.MM.yy HH:mm")
                EDAkt.ZeitBeginn = tmp
                SendeUpdate(16)
            Catch ex As Exception
                txtZeitBeginn.Text = EDAkt.ZeitBeginn.ToString("dd.MM.yy HH:mm")
            End Try
        End If
    End Sub
    Private Sub txtZeitEnde_Leave(sender As Object, e As System.EventArgs) Handles txtZeitEnde.Leave
        ' A blank end time is not parsed here. It is handled as a deletion below.
        If txtZeitEnde.Text <> EDAkt.ZeitEnde.ToString("dd.MM.yy HH:mm") And txtZeitEnde.Text.Trim <> "" Then
            Try
                Dim tmp As Date
                tmp = Date.Parse(txtZeitEnde.Text, (New CultureInfo("de-DE")))
                txtZeitEnde.Text = tmp.ToString("dd.MM.yy HH:mm")
                EDAkt.ZeitEnde = tmp
                SendeUpdate(17)
            Catch ex As Exception
                txtZeitEnde.Text = EDAkt.ZeitEnde.ToString("dd.MM.yy HH:mm")
            End Try
        End If

        If txtZeitEnde.Text.Trim = "" Then
            'Zeitende löschen
            txtZeitEnde.Text = ""
            ' Deleting sets the end to a fixed past date, but only if the end currently lies after
            ' the begin. That date also keeps the distance step below from running.
            If EDAkt.ZeitEnde > EDAkt.ZeitBeginn Then
                EDAkt.ZeitEnde = CDate("01.01.2000")
                SendeUpdate(17)
            End If
        End If

        ' The distance step runs only for a finished incident with no distance yet. EDKMPflicht
        ' bit 1 highlights the field, bit 2 queries GetEntf, and bit 4 shows a reminder.
        If EDAkt.ZeitEnde > EDAkt.ZeitBeginn AndAlso EDAkt.Entfernung.Trim = "" Then
            Try
                Dim MeldeBezug As String = ""
                'Einsatzbezug lt. EDKM Pflichteingabe
                If (EDKMPflicht And 1) = 1 Then
                    txtEntfernung.BackColor = Drawing.Color.OrangeRed
                Else
                    txtEntfernung.BackColor = txtZeitEnde.BackColor
                End If
                'Verkehrswege verwenden lt. EDKM Pflichteingabe
                If (EDKMPflicht And 2) = 2 Then
                    Cursor = Cursors.WaitCursor
                    ' Coordinates are used when ZielN is positive and ZielE is nonzero. They are
                    ' formatted as "N,E" with five decimals and a dot separator. Otherwise the
                    ' street, house number and place are sent as text.
                    If EDAkt.ZielN > 0 And EDAkt.ZielE <> 0 Then
                        MeldeBezug = GetEntf(EDAkt.ZielN.ToString("0.00000", (New CultureInfo("en-US"))) & "," & EDAkt.ZielE.ToString("0.00000", (New CultureInfo("en-US"))))
                    Else
                        MeldeBezug = GetEntf(EDAkt.Strasse & " " & EDAkt.Hausnummer & ", " & EDAkt.Ort)
                    End If
                    ' Only a non-empty lookup result is stored and sent with code 25.
                    If MeldeBezug <> "" Then
                        txtEntfernung.Text = MeldeBezug
                        EDAkt.Entfernung = MeldeBezug
                        SendeUpdate(25)
                    End If
                    Cursor = Cursors.Default
                End If

                If (EDKMPflicht And 4) = 4 Then
                    Dim msg As String = "Bitte unbedingt die Entfernung zur Einsatzstelle eintragen! " _
                                        & "Möglichst durch Abgleich mit dem Fahrtenbuch."
                    ' The reminder text changes when a distance was just looked up, asking for a
                    ' check against the logbook.
                    If MeldeBezug <> "" Then
                        msg = "Bitte unbedingt die Entfernung zur Einsatzstelle eintragen! " _
                              & "Die Entfernung wurde soeben im Internet abgefragt, der Wert sollte jedoch noch " _
                              & "mit dem Fahrtenbuch verglichen werden."
                    End If
                    MessageBox.Show(msg,
                                    "Entfernung Eintragen!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                End If
            Catch ex As Exception
                ' Restores the cursor on failure, since the wait cursor set before the lookup
                ' would otherwise remain.
                Cursor = Cursors.Default
                StatusInfo("Entfernung: " & ex.Message)
            End Try
        Else
            txtEntfernung.BackColor = txtZeitEnde.BackColor
        End If

    End Sub

#End Region


#Region "Timer"

    Private Sub TimerCheckConnect_Tick(sender As Object, e As EventArgs) Handles TimerCheckConnect.Tick
        ' The timer is stopped for the duration of the tick so a slow connect cannot cause
        ' overlapping ticks. It is restarted with a 5 second interval at the end, even after an
        ' exception.
        TimerCheckConnect.Enabled = False
        Try
            ' Clients are created on demand, which also covers the references released when the
            ' form closes.
            If IsNothing(cl) Then cl = New TCPClientAHK
            If IsNothing(cl2) Then cl2 = New TCPClientAHK

            're-Connect EDServer
            'Aufbau Client 1 bei allen Einsatzdokumentationen -> EDDisconnectCount
            If cl.IsConnected Then
                ' While cl is connected its attempt time is kept in the past, so a drop triggers a
                ' reconnect on the very next tick.
                cl1ConnectionStart = CDate("01.01.2000")
                lblClientStatus.BackColor = Color.FromArgb(&H3F, &HFF, &H3F)

                ' Type 99 is sent when nothing was received or sent for over 120 seconds. Silence
                ' on receive for over 180 seconds disconnects cl so the reconnect logic takes
                ' over.
                If Now.Subtract(EDLastDataReceived).TotalSeconds > 120 Or Now.Subtract(EDLastDataSent).TotalSeconds > 120 Then
                    SendeUpdate(99)
                End If
                If Now.Subtract(EDLastDataReceived).TotalSeconds > 180 Then
                    cl1ConnectionStart = CDate("01.01.2000")
                    cl.Disconnect()
                End If

                If cl2.IsConnected Then
                    lblClientStatus.Text = "Online 1+2"
                Else
                    lblClientStatus.Text = "Online 1"
                End If
                Dim clLastConnTimeSeconds = Now.Subtract(clLastConnTime).TotalSeconds
                'Statusmeldung Online bei allen Einsatzdokumentationen (Chat Kennung)
                If EDAkt.Aktiv > 0 Then
                    If Now.Subtract(EDLastChatSent).TotalSeconds > 91 Then
                        SendeUpdate(90, ChatUserName & Delimiter2)
                    End If
                End If
            ElseIf cl2.IsConnected Then
                'Zweiter Server aktiv und Client1 wieder in reconnect Versuch
                lblClientStatus.Text = "Online 2"
                lblClientStatus.BackColor = Color.FromArgb(&H3F, &HFF, &H3F)
                If Now.Subtract(EDLastDataReceived).TotalSeconds > 120 Or Now.Subtract(EDLastDataSent).TotalSeconds > 120 Then
                    SendeUpdate(99)
                End If
                'Aufgeben und Client 2 abbrechen
                If Now.Subtract(EDLastDataReceived).TotalSeconds > 240 Then
                    cl2ConnectionStart = CDate("01.01.2000")
                    cl2.Disconnect()
                End If
                If Now.Subtract(clLastConnTime).TotalSeconds < 7 Then
                End If

            Else
                lblClientStatus.Text = "OFFLINE"
                lblClientStatus.BackColor = Color.Red
            End If

            'Disconnected -> Max. alle 10 Sek. versuchen neu zu verbinden
            'Client 1
            If cl.IsConnected = False Then
                ' The counter rises on each tick with cl down. An attempt needs an address, a
                ' positive port and more than 10 seconds since the last attempt, so with 5 second
                ' ticks it fires about every other tick.
                EDDisconnectCount = EDDisconnectCount + 1
                If EDServer1Adr <> "" And EDServer1Port > 0 Then
                    clLastConnTime = Now
                    If Now.Subtract(cl1ConnectionStart).TotalSeconds > 10 Then
                        cl1ConnectionStart = Now
                        cl.Connect(EDServer1Adr, EDServer1Port)
                    End If
                End If
                'Client 2
                If EDDisconnectCount > 2 And cl2.IsConnected = False Then
                    If EDServer2Adr <> "" And EDServer2Port > 0 Then
                        clLastConnTime = Now
                        If Now.Subtract(cl2ConnectionStart).TotalSeconds > 10 Then
                            cl2ConnectionStart = Now
                            cl2.Connect(EDServer2Adr, EDServer2Port)
                        End If
                    End If
                End If
            Else
                ' Once cl is connected, the counter is reset and any backup connection is dropped,
                ' so cl2 is only used while the primary is down.
                EDDisconnectCount = 0
                If cl2.IsConnected = True Then
                    cl2ConnectionStart = CDate("01.01.2000")
                    cl2.Disconnect()
                End If
            End If

            'SendenBuffer
            If ZuSenden.Count > 0 And (cl.IsConnected = True Or cl2.IsConnected = True) Then

                'Alle Texte aus der Auflistung abarbeiten und senden
                Dim temp2 As String
                For Each temp2 In ZuSenden
                    If cl.IsConnected Then
                        cl.SendData(Encrypt(temp2, edServerKey) & vbCrLf)
                        Sleep(5)
                    End If
                    If cl2.IsConnected Then
                        cl2.SendData(Encrypt(temp2, edServerKey) & vbCrLf)
                        Sleep(5)
                    End If
                Next temp2
                If ZuSenden.Count = 0 Then
                    'Meldung am Bildschirm löschen
                    StatusInfo("")
                End If
            End If
            ' The queue is persisted on every tick, whether or not anything was sent.
            ZuSendenWrite()
            ' The own-vehicle label is refreshed each tick in case EigeneKennung changed.
            txtEigenesFzg.Text = FzgName(EigeneKennung)
            txtEigenesFzg.Tag = FzgFunkrufName(EigeneKennung)

        Catch ex As Exception
            StatusInfo("CheckConn: " & ex.ToString)
        End Try

        TimerCheckConnect.Interval = 5000
        TimerCheckConnect.Enabled = True
    End Sub
#End Region

#Region "Personal/Einheit"
    Private Sub btnMeldungAdd_Click(sender As Object, e As EventArgs) Handles btnMeldungAdd.Click
        MeldungAdd()
    End Sub
    Private Sub cmbMeldungText_KeyDown(sender As Object, e As KeyEventArgs) Handles cmbMeldungText.KeyDown
        ' A KeyValue of 13 is Enter, which adds the message just like the add button.
        If e.KeyValue = 13 Then
            'Enter
            MeldungAdd()
        End If
    End Sub
#End Region

End Class
