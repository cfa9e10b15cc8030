' Loads a semicolon-separated device file into EMColl and keeps the list views and status labels
' current, sending one-time mails and alarms as a side effect of the incident list refresh.
' LoadFMS turns each usable line into an EMClass, derives adjusted display names and up to four
' ISSI values, and records the file's write time in FileFMSTime. UpdateListView sorts the shared
' EListe array, rebuilds lvwEListe from it, sets each entry's MasterSlaveSync, and uses per-entry
' timestamps and flags so report, info and alarm messages are not repeated. UpdateClientListView
' lists ClColl and sAAF connections, using EinsatzInfoByID to describe each client's incident and
' counting distinct authorized client IDs. TimerMaintenance10min_Tick refreshes the incident list
' and, depending on the time since the last check stored in My.Settings, runs CheckLizenzUpdate to
' fetch a license profile for UpdateLicense.
Imports System.Net

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "> Classes <"

#End Region

#Region "> Lade FMS Datei <"
    ' ===========================================================================
    ' * Lade FMS Datei
    ' ===========================================================================
    Public Sub LoadFMS(ByVal filename As String)
        Dim line As String
        ' When the file does not exist nothing is touched, so EMColl keeps whatever it held
        ' before.
        If My.Computer.FileSystem.FileExists(filename) Then
            Try
                ' EMColl is emptied before reading, so if an exception stops the loop part way,
                ' the collection holds only the lines parsed up to that point and FileFMSTime is
                ' not updated.
                EMColl.Clear()
                Dim file As New System.IO.StreamReader(filename, System.Text.Encoding.Default)
                Do While file.EndOfStream = False
                    line = file.ReadLine()
                    ' Lines of eight characters or fewer, or without any semicolon, are skipped
                    ' without an error.
                    If line.Length > 8 And line.Contains(";") Then
                        Dim E As New EMClass
                        Dim arr() As String = Split(line, ";")
                        ' At least three fields are needed. Example: "6x;A;B" gives FMS "6x",
                        ' Name2 "A", and NameDRAVAZA and NameLEIS "B".
                        If UBound(arr) >= 2 Then
                            E.FMS = arr(0)
                            E.NameDRAVAZA = arr(2)
                            E.NameLEIS = arr(2)
                            E.Name2 = arr(1)
                            ' Entries whose FMS starts with "6" get an "FW " prefix on NameLEIS
                            ' and Name3 unless the third field already contains "FW ". Example:
                            ' "61234567;Wache;Wache 1" gives NameLEIS "FW Wache 1" and Name3 "FW
                            ' Wache"; otherwise Name3 stays unset.
                            If (E.FMS.StartsWith("6") And Not E.NameDRAVAZA.Contains("FW ")) Then
                                E.NameLEIS = "FW " & E.NameDRAVAZA
                                E.Name3 = "FW " & E.Name2
                            End If
                            ' Runs after the "6" rule and overwrites NameLEIS. The four-character
                            ' prefix keeps its trailing space, so "DRK Rettung 1" becomes "DRK MKK
                            ' Rettung 1"; names already containing "MKK " are left alone.
                            If ((arr(2).StartsWith("DRK ") Or arr(2).StartsWith("ASB ") Or arr(2).StartsWith("DLR ") Or arr(2).StartsWith("JUH ") Or arr(2).StartsWith("MHD ")) And (Not arr(2).Contains("MKK "))) Then
                                E.NameLEIS = arr(2).Substring(0, 4) & "MKK " & arr(2).Substring(4)
                            End If
                            ' Checked last, so it wins over both earlier rules: "KBM MKK 1"
                            ' becomes "FW MKK 1".
                            If arr(2).StartsWith("KBM MKK") Then
                                E.NameLEIS = arr(2).Replace("KBM MKK", "FW MKK")
                            End If
                            ' Fields 7 to 10 hold the ISSI values, each optionally followed by a
                            ' colon and further text; only the trimmed part before the first colon
                            ' is kept. Example: "1234567 : Fahrer" gives ISSI1 "1234567". Missing
                            ' fields leave the matching ISSI unset.
                            If UBound(arr) > 6 Then
                                arr(7) = arr(7) & ":"
                                Dim A_a() As String = Split(arr(7), ":")
                                E.ISSI1 = A_a(0).Trim
                            End If
                            If UBound(arr) > 7 Then
                                arr(8) = arr(8) & ":"
                                Dim A_a() As String = Split(arr(8), ":")
                                E.ISSI2 = A_a(0).Trim
                            End If
                            If UBound(arr) > 8 Then
                                arr(9) = arr(9) & ":"
                                Dim A_a() As String = Split(arr(9), ":")
                                E.ISSI3 = A_a(0).Trim
                            End If
                            If UBound(arr) > 9 Then
                                arr(10) = arr(10) & ":"
                                Dim A_a() As String = Split(arr(10), ":")
                                E.ISSI4 = A_a(0).Trim
                            End If
                            ' Every accepted line adds a new entry; repeated FMS values are not
                            ' merged.
                            EMColl.Add(E)
                        End If
                    End If
                Loop
                file.Close()
                Dim fileInfo As New System.IO.FileInfo(filename)
                ' Stored only after the whole file was read without an exception.
                FileFMSTime = fileInfo.LastWriteTime
            Catch fnfEx As System.IO.FileNotFoundException
                ' nichts machen, die Datei ist noch nicht da
            Catch ex As Exception
                ' FileNotFoundException is swallowed separately because the file can vanish
                ' between the existence check and opening it; every other error is only logged.
                ErrLogWrite("LoadFMS: " & ex.ToString)
            End Try
        End If
    End Sub
#End Region


#Region "> LISTVIEW UpdateListView <"
    ' THREADSAFE ControlInvokeRequiredDelegate  
    ' ===========================================================================
    ' * Lade ListView neu
    ' ===========================================================================
    Public Sub UpdateListView()
        ' Invoke is synchronous, so a background caller waits until the UI thread has finished the
        ' whole rebuild, including any mail sending below.
        If Me.InvokeRequired Then
            Dim d As New UpdateListViewDelegate(AddressOf UpdateListView)
            Me.Invoke(d)
        Else
            Dim ListBoxstring As String
            Dim sync As Integer
            UpdateListViewNeeded = 0

            ' Sorts the shared EListe in place by the element type's own ordering, then reverses
            ' it so the list shows highest first; Nothing entries, which Array.Sort places first
            ' by default, end up last and are skipped in the loop.
            Array.Sort(EListe)
            Array.Reverse(EListe)
            lvwEListe.BeginUpdate()
            lvwEListe.Items.Clear()
            For item_Idx As Integer = LBound(EListe) To UBound(EListe)
                If Not EListe(item_Idx) Is Nothing Then
                    sync = 0
                    ListBoxstring = EListe(item_Idx).StichwortText
                    If EListe(item_Idx).EinsatzNr.Trim <> "" Then
                        ListBoxstring = "Nr. " & EListe(item_Idx).EinsatzNr.Trim & ": " & EListe(item_Idx).StichwortText
                    End If
                    Dim lvitem As New ListViewItem(ListBoxstring)
                    Dim onlinestatus As String = ""
                    ' An end time earlier than the begin time marks an incident that is still
                    ' open.
                    If EListe(item_Idx).ZeitEnde < EListe(item_Idx).ZeitBeginn Then
                        onlinestatus = "OFFEN"
                        lvitem.BackColor = Color.Yellow
                        ' Sync rule: an entry is flagged for master/slave sync if it is open and
                        ' began under 48 hours ago, closed and began under 24 hours ago, or was
                        ' updated under 65 minutes ago. Example: closed, began 30 hours ago,
                        ' updated 10 minutes ago gives sync 1.
                        If (Now.Subtract(EListe(item_Idx).ZeitBeginn)).TotalHours < 48 Then
                            sync = 1
                        End If
                    Else
                        onlinestatus = EListe(item_Idx).ZeitEnde.ToString("dd.MM. HH:mm")
                        If (Now.Subtract(EListe(item_Idx).ZeitBeginn)).TotalHours < 24 Then
                            sync = 1
                        End If
                    End If
                    ' Applied after the yellow colour, so open incidents older than 24 hours are
                    ' shown grey as well.
                    If (Now.Subtract(EListe(item_Idx).ZeitBeginn)).TotalHours > 24 Then
                        lvitem.BackColor = Color.LightGray
                    End If
                    If (Now.Subtract(EListe(item_Idx).ZeitUpdate)).TotalMinutes < 65 Then
                        sync = 1
                    End If
                    EListe(item_Idx).MasterSlaveSync = sync

                    With lvitem.SubItems
                        .Add(EListe(item_Idx).Ort)
                        .Add(EListe(item_Idx).Strasse & " " & EListe(item_Idx).Hausnummer)
                        .Add(EListe(item_Idx).Text)  ' OSD Einsatztext
                        .Add(EListe(item_Idx).ZeitBeginn.ToString("dd.MM. HH:mm"))
                        .Add(onlinestatus)
                        .Add(EListe(item_Idx).EID)
                        .Add(EListe(item_Idx).GruppePri & "/" & EListe(item_Idx).GruppenRW & "/" & EListe(item_Idx).GruppenRO)
                    End With
                    ' The Tag carries the EID so a selected row can be mapped back to its
                    ' incident.
                    lvitem.Tag = EListe(item_Idx).EID
                    lvwEListe.Items.Add(lvitem)

                    'EVENT High **********************************************************
                    If EListe(item_Idx).ZeitEnde >= StartTime Then
                        If EListe(item_Idx).ZeitEnde.AddSeconds(MailWaitTime) < Now AndAlso EListe(item_Idx).ZeitEnde >= EListe(item_Idx).ZeitBeginn Then
                            ' A ZeitMailSent in the year 2000 serves as the "never mailed" marker.
                            ' The first report goes out only within 48 hours of the begin;
                            ' ZeitMailSent is set before the recipient lookup, so an incident
                            ' whose group has no entry in dictMailto is never retried.
                            If EListe(item_Idx).ZeitMailSent.Year = 2000 Then
                                If (Now.Subtract(EListe(item_Idx).ZeitBeginn)).TotalHours < 48 Then
                                    EListe(item_Idx).ZeitMailSent = Now
                                    If dictMailto.ContainsKey(EListe(item_Idx).GruppePri) Then
                                        Dim s_Subject = AppVendor.Replace("dravaZa", "e:LION") & " Einsatzbericht"  ' e:LION Einsatzbericht
                                        If MailBetreffBericht <> "" Then
                                            s_Subject = MailBetreffBericht
                                        End If
                                        Dim s_MailTo As String = dictMailto(EListe(item_Idx).GruppePri)
                                        If s_MailTo <> "" Then
                                            SendeEinsatzMail(EListe(item_Idx).EID, s_MailTo, s_Subject, MailOptionen.Alle)
                                        End If
                                    End If
                                End If
                            Else
                                ' Follow-up reports go out within 8 days of the begin when the
                                ' incident changed after the last mail and that mail is older than
                                ' MailWaitTime. Example with MailWaitTime 300: mail at 10:00 and
                                ' update at 10:02 give the next mail on the first refresh after
                                ' 10:05.
                                If (Now.Subtract(EListe(item_Idx).ZeitBeginn)).TotalDays < 8 Then
                                    If EListe(item_Idx).ZeitUpdate > EListe(item_Idx).ZeitMailSent And EListe(item_Idx).ZeitMailSent.AddSeconds(MailWaitTime) < Now Then
                                        EListe(item_Idx).ZeitMailSent = Now
                                        If dictMailto.ContainsKey(EListe(item_Idx).GruppePri) Then
                                            Dim s_Subject = "[UPDATE] " & AppVendor.Replace("dravaZa", "e:LION") & " Einsatzbericht"  ' e:LION Einsatzbericht
                                            If MailBetreffBericht <> "" Then
                                                ' A leading "$" on the custom subject is moved in
                                                ' front of the tag: "$Bericht" becomes "$[UPDATE]
                                                ' Bericht".
                                                s_Subject = "$[UPDATE] " & MailBetreffBericht.TrimStart("$"c)
                                            End If
                                            Dim s_MailTo As String = dictMailto(EListe(item_Idx).GruppePri)
                                            If s_MailTo <> "" Then
                                                SendeEinsatzMail(EListe(item_Idx).EID, s_MailTo, s_Subject, MailOptionen.Alle)
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End If
                    ' The info mail is sent at most once per entry, only within the first 1800
                    ' seconds after the begin and only once keyword and place are filled in; the
                    ' flag is set before the recipient lookup, so a missing group means no later
                    ' attempt.
                    If EListe(item_Idx).MailInfoSent = 0 Then
                        If (Now.Subtract(EListe(item_Idx).ZeitBeginn)).TotalSeconds < 1800 AndAlso (EListe(item_Idx).StichwortText <> "" And EListe(item_Idx).Ort <> "") Then
                            EListe(item_Idx).MailInfoSent = 1
                            If dictMailtoInfo.ContainsKey(EListe(item_Idx).GruppePri) Then
                                Dim s_Subject = AppVendor.Replace("dravaZa", "e:LION") & " Einsatzinfo"
                                If MailBetreffInfo <> "" Then
                                    s_Subject = MailBetreffInfo
                                End If
                                Dim s_MailTo As String = dictMailtoInfo(EListe(item_Idx).GruppePri)
                                If s_MailTo <> "" Then
                                    SendeEinsatzMail(EListe(item_Idx).EID, s_MailTo, s_Subject, MailOptionen.Alle)
                                End If
                            End If
                        End If
                    End If
                    ' Same one-shot pattern for SendeDiveraAlarm, with a 900-second window and the
                    ' street also required. The flag is set even when SendDiveraAlarm is 0, so
                    ' enabling it later does not alarm incidents already seen.
                    If EListe(item_Idx).DiveraAlarmSent = 0 Then
                        If (Now.Subtract(EListe(item_Idx).ZeitBeginn)).TotalSeconds < 900 AndAlso (EListe(item_Idx).StichwortText <> "" And EListe(item_Idx).Ort <> "" And EListe(item_Idx).Strasse <> "") Then
                            EListe(item_Idx).DiveraAlarmSent = 1
                            If dictDiveraAlarm.ContainsKey(EListe(item_Idx).GruppePri) Then
                                Dim s_Alarmgruppe As String = dictDiveraAlarm(EListe(item_Idx).GruppePri)
                                If s_Alarmgruppe <> "" And SendDiveraAlarm > 0 Then
                                    SendeDiveraAlarm(EListe(item_Idx).EID, s_Alarmgruppe)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            For Each column As ColumnHeader In lvwEListe.Columns
                ' A width of -2 sizes each column to fit the wider of its header and its contents.
                column.Width = -2
            Next column
            lvwEListe.EndUpdate()
        End If
    End Sub
#End Region

#Region "> CLIENTLISTVIEW UpdateClientListView <"
    ' THREADSAFE ControlInvokeRequiredDelegate  
    ' ===========================================================================
    ' * Lade ListView neu
    ' ===========================================================================
    Public Sub UpdateClientListView()
        ' Like UpdateListView, this marshals itself onto the UI thread and blocks the caller until
        ' done.
        If Me.InvokeRequired Then
            Dim d As New UpdateClientListViewDelegate(AddressOf UpdateClientListView)
            Me.Invoke(d)
        Else
            ' ConnectedClients is rebuilt each call as a "#"-delimited list of counted client IDs,
            ' e.g. "#A#B#", so a client ID with several connections is counted once.
            ConnectedClients = "#"

            lvwClients.BeginUpdate()
            lvwClients.Items.Clear()
            ConnectionCount = 0
            ' The master connection counts as one when it exists and is connected, except when its
            ' address contains the fixed host name tested here.
            If MasterServerAdr <> "" Then
                If IsNothing(MasterCl) = False Then
                    If MasterServerAdr.ToLower.Contains("vendorhost.example") = False Then
                        If MasterCl.IsConnected = True Then
                            ConnectionCount = 1
                        End If
                    End If
                End If
            End If

            ' Only clients with an IPPort are listed; inserting at index 0 shows them in reverse
            ' ClColl order.
            For Each Cl As ClientClass In ClColl
                If Cl.IPPort <> "" Then
                    Dim item As String = Cl.CLID
                    If Cl.ChatName <> "" Then
                        item = Cl.ChatName
                    End If
                    Dim lvitem As New ListViewItem(item & "[" & Cl.Username & "]")
                    Dim eid As String = Cl.EID
                    If eid = "" Then
                        eid = "Kein Einsatz"
                    Else
                        ' EinsatzInfoByID returns the EID itself when no incident matches, so such
                        ' a client is still coloured green.
                        eid = EinsatzInfoByID(Cl.EID)
                    End If
                    If eid = "Kein Einsatz" Then
                        lvitem.BackColor = Color.LightGray
                    Else
                        lvitem.BackColor = Color.LightGreen
                    End If
                    ' Unauthorized clients override colour and incident text and are not counted.
                    If Cl.AuthLevel = 0 Then
                        lvitem.BackColor = Color.OrangeRed
                        eid = "NICHT AUTHORISIERT"
                    End If
                    If Cl.AuthLevel > 0 And Not ConnectedClients.Contains("#" & Cl.CLID & "#") Then
                        ConnectionCount = ConnectionCount + 1
                        ConnectedClients &= Cl.CLID & "#"
                    End If
                    With lvitem.SubItems
                        .Add(eid)
                        .Add(Cl.TimeConnect.ToString("dd.MM.yy HH:mm:ss"))
                        .Add(Cl.TimeUpdate.ToString("dd.MM.yy HH:mm:ss"))
                        .Add(Cl.IPPort & ":" & Cl.AuthLevel.ToString())
                    End With
                    lvitem.Tag = Cl.IPPort
                    lvwClients.Items.Insert(0, lvitem)
                End If
            Next
            ' sAAF connections are appended after the clients and are never added to
            ' ConnectionCount; only the first six characters of their ID are shown.
            For Each aaf_row As TCPsck.NetServer.ListClientsEntry In sAAF.ListClients()
                Dim lvitem As New ListViewItem(Strings.Left(aaf_row.ID, 6))
                With lvitem.SubItems
                    .Add("AAF:" & aaf_row.Username & "/" & aaf_row.RegX)
                    .Add(aaf_row.TimeStampConnect.ToString("dd.MM.yy HH:mm:ss"))
                    .Add(" ")
                    .Add(aaf_row.IPAddress & ":" & aaf_row.Port)
                End With
                lvitem.Tag = aaf_row.ID
                lvwClients.Items.Add(lvitem)
            Next
            For Each column As ColumnHeader In lvwClients.Columns
                column.Width = -2
            Next column
            lvwClients.EndUpdate()
            Dim MaxCnt As String = ""
            ' The license limit is shown only below 90: 25 connections with MaxConnections 50
            ' shows "25/50", with 90 or more just "25".
            If Lic.MaxConnections < 90 Then MaxCnt = "/" & Lic.MaxConnections.ToString
            lblConnectionCount.Text = ConnectionCount.ToString & MaxCnt
        End If
    End Sub
#End Region

#Region "> Einsatzinfo via EID <"
    ' ===========================================================================
    ' *  Einsatzinfo via EID
    ' ========================================================

    Function EinsatzInfoByID(ByVal EID As String) As String
        ' Defaults to the EID itself and returns on the first match of a linear scan. Example:
        ' number 12, keyword "Brand", street "Hauptstr" and number "5" give "Nr. 12: Brand,
        ' Hauptstr 5".
        EinsatzInfoByID = EID
        For Idx As Integer = LBound(EListe) To UBound(EListe)
            If Not EListe(Idx) Is Nothing Then
                If EListe(Idx).EID = EID Then
                    Dim AlarmText As String = EListe(Idx).StichwortText
                    If EListe(Idx).EinsatzNr.Trim <> "" Then
                        AlarmText = "Nr. " & EListe(Idx).EinsatzNr.Trim & ": " & EListe(Idx).StichwortText
                    End If
                    Dim AlarmOrt As String = Trim(EListe(Idx).Strasse & " " & EListe(Idx).Hausnummer)
                    ' With street and house number both empty the trimmed value is empty, so no
                    ' trailing comma is added.
                    If AlarmOrt.Length > 1 Then
                        AlarmOrt = ", " & AlarmOrt
                    End If
                    EinsatzInfoByID = AlarmText & AlarmOrt
                    Exit For
                End If
            End If
        Next

    End Function
#End Region

#Region "> Timer UpdateListviews <"
    ' ===========================================================================
    ' *  Aktualisiere ListView Events
    ' ===========================================================================

    Private Sub TimerMaintenance10min_Tick(sender As Object, e As EventArgs) Handles TimerMaintenance10min.Tick
        ' The incident list is refreshed on every tick before any license work.
        UpdateListView()

        ' Keys of 12 characters or fewer skip license checks. When the license expires within 30
        ' days the profile is checked once more than a day has passed; Exit Sub stops the five-day
        ' check below from downloading a second time in the same tick.
        If LizenzKey.Length > 12 Then
            If Now.Subtract(My.Settings.LizenzLetzterUpdateCheck).TotalDays > 1 Then
                If Lic.Expiration.Subtract(Now).TotalDays < 30 Then
                    CheckLizenzUpdate()
                    Exit Sub
                End If
            End If
        End If

        ' Otherwise the profile is checked only after more than five days.
        If LizenzKey.Length > 12 Then
            If Now.Subtract(My.Settings.LizenzLetzterUpdateCheck).TotalDays > 5 Then
                CheckLizenzUpdate()
            End If
        End If

    End Sub

    ' ===========================================================================
    ' * Update Lizenz Profile
    ' ===========================================================================

    Private Sub CheckLizenzUpdate()
        Try
            'Lizenz nach Server Profil prüfen
            Dim lizname As String = Lic.Name.Replace("Feuerwehr", "")
            Dim LizenzProfileDownload As String = ""
            ' The check time is stored before the download, so a 404 or a short response waits for
            ' the normal interval; other failures reset it below.
            My.Settings.LizenzLetzterUpdateCheck = Now
            ' The name is normalized for use as a file name: "Feuerwehr", spaces and slashes
            ' removed, umlauts and ß spelled out, then the first ten key characters appended.
            ' Example: "Feuerwehr Süd/Ost" with key "ABCDEFGHIJKLM" gives "SuedOstABCDEFGHIJ".
            lizname = lizname.Replace(" ", "")
            lizname = lizname.Replace("/", "")
            lizname = lizname.Replace("ä", "ae")
            lizname = lizname.Replace("ö", "oe")
            lizname = lizname.Replace("ü", "ue")
            lizname = lizname.Replace("ß", "ss")
            lizname = lizname.Replace("Ä", "AE")
            lizname = lizname.Replace("Ö", "OE")
            lizname = lizname.Replace("Ü", "UE")
            lizname = lizname & Strings.Left(LizenzKey, 10)
            System.Net.ServicePointManager.FindServicePoint(New Uri("https://lizenz.vendorhost.example/" & lizname & ".txt")).Expect100Continue = False
            ' SecurityProtocol is process-wide, so every later connection in the program is
            ' limited to TLS 1.2 or 1.1.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11
            Dim wc As New CGWebClient
            wc.Timeout = 5000
            wc.Proxy = HTTPProxy
            LizenzProfileDownload = wc.DownloadString("https://lizenz.vendorhost.example/" & lizname & ".txt")
            wc.Dispose()
            ' Responses of five characters or fewer are ignored without changing the license.
            If LizenzProfileDownload.Length > 5 Then
                UpdateLicense(LizenzProfileDownload)
            End If
            ' The error label is hidden after any download that did not throw, even if its content
            ' was ignored.
            lblFehler.Visible = False
        Catch ex As Exception
            ' A 404 means no profile exists for this name: nothing is shown or logged and the
            ' stored check time stays current. Any other error shows the label, logs, and dates
            ' the last check seven days back so the next tick retries.
            If ex.ToString.Contains("(404)") = False Then
                lblFehler.Text = "Fehler: Lizenzserver nicht erreichbar!"
                lblFehler.Visible = True
                ErrLogWrite("LizenzUpdate:" & ex.ToString)
                My.Settings.LizenzLetzterUpdateCheck = Now.AddDays(-7)
            End If
        End Try
    End Sub

#End Region

#Region "> LABEL UpdateTCstatus - lblStatus1 <"
    ' ===========================================================================
    ' * Thread Safe OSD Protokoll UpdateTCstatus
    ' ===========================================================================
    Public Sub UpdateTCstatus()
        If Me.InvokeRequired Then
            Dim d As New UpdateTCstatusDelegate(AddressOf UpdateTCstatus)
            Me.Invoke(d)
        Else
            ' The label is filled only when an address is set and the port is above 1; otherwise
            ' it is left unchanged.
            If TCServerAdr <> "" And TCServerPort > 1 Then
                lblFMSServer.Text = "TETRAcontr:"
                lblFMSServer.Visible = True
                lblStatus1.Text = ""
                lblStatus1.Visible = True
                ' Each device with Idx above 0 adds "Idx:[GSSIname]" followed by T or D for Mode 0
                ' or 1 and L, R, C, H for the flags set. Example: Idx 2, name "G1", Mode 1, LIP 1
                ' gives "2:[G1] D L  ".
                For Idx As Integer = LBound(TCgeraet) To UBound(TCgeraet)
                    If Not IsNothing(TCgeraet(Idx)) Then
                        If TCgeraet(Idx).Idx > 0 Then
                            lblStatus1.Text &= (TCgeraet(Idx).Idx).ToString & ":[" & TCgeraet(Idx).GSSIname & "] "
                            If TCgeraet(Idx).Mode = 0 Then lblStatus1.Text &= "T"
                            If TCgeraet(Idx).Mode = 1 Then lblStatus1.Text &= "D"
                            If TCgeraet(Idx).LIP > 0 Then lblStatus1.Text &= " L"
                            If TCgeraet(Idx).RC > 0 Then lblStatus1.Text &= " R"
                            If TCgeraet(Idx).CallOut > 0 Then lblStatus1.Text &= " C"
                            If TCgeraet(Idx).HomeDisplay > 0 Then lblStatus1.Text &= " H"
                            lblStatus1.Text &= "  "
                        End If
                    End If
                Next
            End If
        End If

    End Sub
#End Region

End Class
