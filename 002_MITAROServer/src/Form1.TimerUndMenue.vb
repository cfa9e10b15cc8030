' Runs the form's periodic work on three timers and handles the incident list's context menu.
' Timer1 rebroadcasts recently updated incidents when a change counter is set, expires the current
' alarm after an hour, ends demo runs and saves vehicle status. TimerKeepalive restarts or pings
' the client server, drops idle clients, sends keepalives to the AAF, upstream, master and TC
' links, and reloads the config and FMS files when their write time changes. TimerAutoFileCheck
' polls files and external alarm services at rates that depend on whether clients are connected.
' Deleting and exporting an incident both find its stored lines through PaketNr in the shared
' Paket array, and nearly every step swallows its exceptions so that one failure does not stop a
' tick.
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports MITARO_Server.TCPsck
Imports System.Windows.Forms.VisualStyles

Partial Public Class Form1
    Inherits Form


#Region "Ticker"

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try

            ' The counter is reset before the loop, so a change flagged while the loop is sending
            ' is not lost and is picked up on the next tick.
            If EinsatzListeAktualisiert > 0 Then

                EinsatzListeAktualisiert = 0
                ' Each entry has its own Try, so one faulty incident does not stop the broadcast
                ' of the others.
                For i As Integer = LBound(EListe) To UBound(EListe)
                    Try
                        If Not EListe(i) Is Nothing Then '2024-02-14 Beschleunigung
                            ' An incident qualifies if it began less than MaxAlterPaket hours ago,
                            ' or if its end time lies before its begin time and it began less than
                            ' four times that long ago. For example, with MaxAlterPaket = 24 such
                            ' an entry is still sent at 80 hours.
                            If Now.Subtract(EListe(i).ZeitBeginn).TotalHours < MaxAlterPaket Or (EListe(i).ZeitEnde < EListe(i).ZeitBeginn And Now.Subtract(EListe(i).ZeitBeginn).TotalHours < MaxAlterPaket * 4) Then
                                ' Of those, only incidents updated within the last 600 seconds are
                                ' rebroadcast.
                                If Now.Subtract(EListe(i).ZeitUpdate).TotalSeconds < 600 Then

                                    ' Without a primary group the line goes to all clients with a
                                    ' trailing "2". Otherwise the group overload receives the
                                    ' primary, read-write and read-only groups, each prefixed with
                                    ' "$", and the line ends with "0". Fields are joined by
                                    ' Delimiter and incident details by Delimiter2.
                                    If EListe(i).GruppePri = "" Then
                                        s.SendToAllClients(EListe(i).EID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "03" & Delimiter & "+" & Delimiter & EListe(i).EinsatzNr & Delimiter2 & EListe(i).StichwortText & Delimiter2 & EListe(i).Ort & Delimiter2 & EListe(i).Strasse & Delimiter2 & EListe(i).Hausnummer & Delimiter2 & EListe(i).Text & Delimiter2 & EListe(i).ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter2 & EListe(i).ZeitEnde.ToString("dd.MM.yy HH:mm:ss") & Delimiter & "2" & vbNewLine, True, edServerKey)
                                    Else
                                        s.SendToAllClients(EListe(i).EID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "03" & Delimiter & "+" & Delimiter & EListe(i).EinsatzNr & Delimiter2 & EListe(i).StichwortText & Delimiter2 & EListe(i).Ort & Delimiter2 & EListe(i).Strasse & Delimiter2 & EListe(i).Hausnummer & Delimiter2 & EListe(i).Text & Delimiter2 & EListe(i).ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter2 & EListe(i).ZeitEnde.ToString("dd.MM.yy HH:mm:ss") & Delimiter & "0" & vbNewLine, EListe(i).GruppePri, "$" & EListe(i).GruppenRW, "$" & EListe(i).GruppenRO, edServerKey, 3, TCPsck.NetServer.MsgType.Data)
                                    End If
                                    Sleep(1)
                                End If
                            End If
                            ' Permission changes are forwarded to master clients regardless of the
                            ' age and update filters above, and the flag is cleared first.
                            If EListe(i).PermissionChanged Then
                                EListe(i).PermissionChanged = False
                                SendeEinsatzToMasterClients(EListe(i).EID, EListe(i).GruppePri, "$" & EListe(i).GruppenRW, "$" & EListe(i).GruppenRO)
                            End If
                        End If '2024-02-14 Beschleunigung
                    Catch ex As Exception
                    End Try
                Next
            End If

            ' An active current alarm expires 60 minutes after its Zeit and is replaced by a fresh
            ' instance. The file-check timer returns to XMLIntervall only if that is at least
            ' 20000 ms.
            If EinsatzAkt.Aktiv = 1 Then
                If Now.Subtract(EinsatzAkt.Zeit).TotalMinutes > 60 Then
                    EinsatzAkt = New EinsatzClass
                    EinsatzAkt.Aktiv = 0
                    If XMLIntervall >= 20000 Then TimerAutoFileCheck.Interval = XMLIntervall
                End If
            End If

        Catch ex As Exception
        End Try

        If DemoMode > 0 Then
            ' TimeCheck holds the time of the previous tick, so a clock jump of more than 15
            ' minutes in either direction also ends the demo. For example, setting the clock back
            ' one hour gives an absolute difference of 60.
            If Now.Subtract(StartTime).TotalMinutes > DemoRunTime Or Math.Abs(Now.Subtract(TimeCheck).TotalMinutes) > 15 Then
                Try
                    If s.Open Then
                        s.Close()
                    End If
                    If sAAF.Open Then
                        sAAF.Close()
                    End If
                Catch ex As Exception
                End Try
                LocalPort = 0 'Kein Verbindungsaufbau bei Disconnect
                AAFLocalPort = 0 'Kein Verbindungsaufbau bei Disconnect
                ' The timer is disabled before the modal message so that no further ticks run
                ' while it is shown. End then terminates the process.
                Timer1.Enabled = False
                MessageBox.Show("Diese Test-Version von " & AppName & " wird jetzt beendet.", AppName & " DEMO", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                End
            End If
        End If
        TimeCheck = Now

        ' Status is saved only when the last status timestamp is no older than one timer interval.
        ' With Interval 1000, a status 400 ms old triggers a save and one 1500 ms old does not.
        If Now.Subtract(StatusLetzterTimestamp).TotalMilliseconds <= Timer1.Interval Then
            SaveFzgStatus()
        End If

    End Sub

    Private Sub TimerKeepalive_Tick(sender As Object, e As EventArgs) Handles TimerKeepalive.Tick

        SystemShutdown = False

        ' A closed server is reopened on LocalPort; an open one gets a keepalive line of type "99"
        ' whose ID is the current timestamp followed by "KA". A port of 0 disables both.
        If LocalPort > 0 Then
            Try
                If Not s.Open Then
                    s.Listen(LocalPort)
                Else
                    s.SendToAllClients(Now.ToString("yyyyMMddHHmmss") & "KA" & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "99" & Delimiter & "+" & Delimiter & "Status 3 IT" & vbNewLine, False, edServerKey)
                End If
            Catch ex As Exception
            End Try
        End If

        'Alte Clienten raus werfen
        Try
            Dim TimeOutError As Integer = 0
            ' The initial 1200 is always overwritten: clients with AuthLevel 0 time out after 180
            ' seconds, all others after 900.
            Dim ZeitOut As Integer = 1200
            Dim Keys2Delete As New List(Of String)

            If ClColl.Count > 0 Then
                For i As Integer = 0 To ClColl.Count - 1
                    If ClColl(i).IPPort <> "" Then
                        Try
                            If ClColl(i).AuthLevel = 0 Then
                                ZeitOut = 180
                            Else
                                ZeitOut = 900
                            End If
                            ' Entries whose last update is 24 hours or older are not kicked here.
                            ' For example, an authenticated client silent for 1000 seconds is
                            ' kicked, but one silent for 30 hours is not.
                            If Now.Subtract(ClColl(i).TimeUpdate).TotalSeconds > ZeitOut And Now.Subtract(ClColl(i).TimeUpdate).TotalHours < 24 Then
                                TimeOutError = 1
                                s.KickClientIPPort(ClColl(i).IPPort)
                                Keys2Delete.Add(ClColl(i).IPPort)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If

            ' Removal happens after the loop so that deleting entries does not shift the indices
            ' being iterated. Each key is looked up again, and -1 means it is already gone.
            If TimeOutError > 0 AndAlso Keys2Delete.Count > 0 Then
                Try
                    For Each KeyItem As String In Keys2Delete
                        Dim Idx As Integer = ClListeIndex(KeyItem)
                        If Idx > -1 Then ClColl.RemoveAt(Idx)
                    Next
                Catch ex As Exception
                End Try
            End If
            If TimeOutError > 0 Then
                UpdateClientListView()
            End If
        Catch ex As Exception
        End Try

        If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
            Try
                Dim AAF_Start As String = ""

                ' Every TCgeraet slot 1 to 4 with Idx > 0 appends its ToString text, after a
                ' Delimiter, to the AAF keepalive.
                For TCindex As Integer = 1 To 4
                    If TCgeraet(TCindex).Idx > 0 Then
                        AAF_Start &= Delimiter & TCgeraet(TCindex).ToString
                    End If
                Next

                ' The timestamp uses German culture formatting, and the newline is encrypted
                ' together with the message.
                sAAF.SendToAllClients(Encrypt(":KA:" & Delimiter & Now.ToString(New Globalization.CultureInfo("de-DE")) & AAF_Start & vbNewLine, AAFServerKey))
            Catch ex As Exception
            End Try
        End If

        Try
            ' Upstream keepalives are sent only in mode 2 or higher. Here the newline is appended
            ' after encryption, not inside it.
            If UpstreamAAFServerMode > 1 Then
                UpstreamAAFSendData(Encrypt(":KA:" & Delimiter & EigeneID & Delimiter, AAFUpstreamServerKey) & vbNewLine)
            End If

            If Not MasterCl Is Nothing AndAlso MasterCl.IsConnected Then
                ' Uses the same layout as the client keepalive but with the text "KEEPALIVE",
                ' encrypted with MasterServerKey.
                Dim senddata As String = Now.ToString("yyyyMMddHHmmss") & "KA" & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "99" & Delimiter & "+" & Delimiter & "KEEPALIVE"
                MasterCl.SendData(Encrypt(senddata, MasterServerKey) & vbNewLine)
            End If

            ' TC connections receive a ping frame built by WSSencodePing instead of a text line.
            If Not TCCl Is Nothing AndAlso TCCl.IsConnected Then
                TCCl.SendDataByte(WSSencodePing("eLIONserver"))
            End If

            If Not TCClS Is Nothing AndAlso TCClS.IsConnected Then
                TCClS.SendDataByte(WSSencodePing("eLIONserver"))
            End If

        Catch ex As Exception
        End Try

        Try 'Config File überprüfen
            Dim file As New System.IO.FileInfo(FileNameConfigFull)
            ' Any difference from the stored time triggers a reload, not only a newer one; errors
            ' are ignored until the next tick.
            If file.LastWriteTime <> FileConfigTime Then
                LoadConfig(FileNameConfigFull)
            End If
        Catch ex As Exception
        End Try

        Try 'FMS File überprüfen
            Dim file As New System.IO.FileInfo(FileNameFMS)
            If file.LastWriteTime <> FileFMSTime Then
                LoadFMS(FileNameFMS)
            End If
        Catch ex As Exception
        End Try


        'KeepAlive zum ServerFMS
        If ServerPort > 1 AndAlso ServerAdr <> "" Then
            ' A single space serves as the keepalive to the FMS server, which requires a port
            ' above 1 and a non-empty address.
            ServerFMSSendData(" ")
        End If

    End Sub

    Private Sub TimerAutoFileCheck_Tick(sender As Object, e As EventArgs) Handles TimerAutoFileCheck.Tick

        ' A non-positive interval switches this timer off instead of polling.
        If XMLIntervall <= 0 Then
            TimerAutoFileCheck.Enabled = False
            Exit Sub
        End If

        Try

            If eMonitorURL <> "" Then
                StatuseMonitor(Now.ToString("HH:mm:ss") & " - Abfrage läuft...")
                ' The status text is set before the asynchronous request starts, so it shows while
                ' the query runs.
                GetEMonitorXMLAsync()
            End If

            If eDokuAutoFile <> "" Then
                ' The file is read, the active alarm is forwarded to AAF clients if that is
                ' enabled, and the file is then deleted so each file is processed only once.
                ' DoEvents lets the form handle pending messages between these steps.
                If My.Computer.FileSystem.FileExists(eDokuAutoFile) Then
                    eDokuAutoZeit = Now
                    LogReadWrite(eDokuAutoFile)
                    My.Application.DoEvents()

                    If EinsatzAkt.Aktiv = 1 And sAAF.ClientCount > 0 And AAFanALLE > 0 Then
                        sAAF.SendToAllClients(Encrypt(EinsatzAkt.EinsatzClass2String(EinsatzAkt, Delimiter) & vbNewLine, AAFServerKey))
                    End If

                    My.Computer.FileSystem.DeleteFile(eDokuAutoFile)
                    My.Application.DoEvents()
                End If
            End If

            If eDokuXMLDir <> "" Then
                LadeXMLdaten(eDokuXMLDir)
            End If

            'interne Timer-Routinen
            If FeuerSoftwareKey.Length > 20 Then
                If s.ClientCount > 0 Then
                    If Now.Subtract(FeuerSoftwareCheckTS).TotalSeconds > 55 Then
                        GetFeuerSoftwareEinsatz()
                    End If
                Else
                    If Now.Subtract(FeuerSoftwareCheckTS).TotalSeconds > 360 Then
                        GetFeuerSoftwareEinsatz()
                    End If
                End If
            End If

            If GetDiveraAlarm > 0 Then
                ' Divera alarms are checked every 45 seconds with clients and every 90 without.
                ' The global key goes with an empty group, and each group key goes with its group
                ' ID.
                Dim CheckIntervall As Integer = 90
                If s.ClientCount > 0 Then CheckIntervall = 45
                If Now.Subtract(DiveraEinsatzCheckTS).TotalSeconds > CheckIntervall Then
                    If DiveraAlarmKey.Length > 20 Then
                        GetDiveraEinsatz(DiveraAlarmKey, "")
                    End If
                    For Each GItem As EDokuGruppenListeClass In GruppenListe
                        If GItem.DiveraKeyAlarm.Length > 20 And GetDiveraAlarm > 0 Then
                            GetDiveraEinsatz(GItem.DiveraKeyAlarm, GItem.ID)
                        End If
                    Next
                End If
            End If

            If GetDiveraData > 0 Then
                ' Full Divera data is fetched at most once per hour for the global key and each
                ' group key.
                If Now.Subtract(DiveraDataCheckTS).TotalSeconds > (3600) Then
                    If DiveraAlarmKey.Length > 20 Then
                        GetDiveraAllData(DiveraAlarmKey)
                    End If
                    For Each GItem As EDokuGruppenListeClass In GruppenListe
                        If GItem.DiveraKeyAlarm.Length > 20 And GetDiveraData > 0 Then
                            GetDiveraAllData(GItem.DiveraKeyAlarm)
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
        End Try

        ' A short interval is reset to XMLIntervall, and the timer is restarted so the next tick
        ' waits that full interval.
        If TimerAutoFileCheck.Interval < 4000 Then 'Start verzögern, falls Einstellungen laufender Update-Session geändert wurden
            TimerAutoFileCheck.Interval = XMLIntervall
            TimerAutoFileCheck.Stop()
            TimerAutoFileCheck.Start()
        End If

    End Sub

#End Region

#Region "Menü ListView"

    ''' <summary>
    ''' Deletes the incident's files, appends its ID with a "$" separator to GeloeschteEinsaetze,
    ''' clears its list entry and Paket row, and sends a "-" message to its group and the master.
    ''' The group is looked up before the entry is cleared.
    ''' </summary>
    Private Sub EinsatzLoeschen(locEID As String)
        Try
            Dim Gruppe As String = EinsatzGruppen(locEID)
            ' Each file delete has its own handler, so a missing .mitaro file does not stop the log
            ' file delete.
            Try
                My.Computer.FileSystem.DeleteFile(My.Computer.FileSystem.CurrentDirectory & "\Einsätze\" & locEID & ".mitaro")
            Catch ex As Exception : End Try
            Try
                My.Computer.FileSystem.DeleteFile(My.Computer.FileSystem.CurrentDirectory & "\Einsätze\" & locEID & LogExtension)
            Catch ex As Exception : End Try
            GeloeschteEinsaetze &= locEID & "$"
            For i As Integer = LBound(EListe) To UBound(EListe)
                If Not EListe(i) Is Nothing Then
                    If EListe(i).EID = locEID Then
                        EListe(i) = Nothing
                        Dim Nr As Integer = PaketNr(locEID)
                        ' This clears the whole Paket row, so a reused row keeps no old lines.
                        For z2 As Integer = 0 To UBound(Paket, 2)
                            Paket(Nr, z2) = Nothing
                        Next
                        ' A removal line of type "03" with operation "-" and placeholder texts in
                        ' place of the incident details.
                        Dim SendString As String = locEID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "03" & Delimiter & "-" & Delimiter & Delimiter2 & "KEIN EINSATZ" & Delimiter2 & "KEIN ORT" & Delimiter2 & Delimiter2 & Delimiter2 & vbNewLine
                        s.SendToAllClients(SendString, Gruppe, edServerKey, 0, TCPsck.NetServer.MsgType.Data, "xxx")
                        If Not IsNothing(MasterCl) Then
                            If MasterCl.IsConnected Then
                                MasterCl.SendData(Encrypt(SendString, MasterServerKey))
                            End If
                        End If
                    End If
                End If
            Next
            ' The list view is rebuilt once all matching entries are removed.
            UpdateListView()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub mniLoeschen_Click(sender As Object, e As EventArgs) Handles mniLoeschen.Click
        Dim EinsID As String = ""
        ' Runs only with exactly one selected row. The confirmation defaults to No and shows the
        ' row text and sub-item 4.
        If lvwEListe.SelectedItems.Count = 1 Then
            If MessageBox.Show("Soll der Einsatz " & lvwEListe.SelectedItems(0).Text & " vom " & lvwEListe.SelectedItems(0).SubItems(4).Text & " endgültig gelöscht werden?", "Einsatz Löschen", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then

                Try
                    ' Sub-item 6 holds the incident ID used for deletion.
                    EinsID = lvwEListe.SelectedItems(0).SubItems(6).Text
                    lvwEListe.Items.Remove(lvwEListe.SelectedItems(0))
                    EinsatzLoeschen(EinsID)
                Catch ex As Exception
                End Try

            End If
        End If
    End Sub

    Private Sub mniEinsatzExport_Click(sender As Object, e As EventArgs) Handles mniEinsatzExport.Click
        If lvwEListe.SelectedItems.Count = 1 Then
            Dim EinsID As String = ""
            Dim SaveFileDlg As New SaveFileDialog

            Try
                EinsID = lvwEListe.SelectedItems(0).SubItems(6).Text
                ' The suggested file name is the incident ID followed by "_export.mitaro", and the
                ' dialog asks before overwriting.
                SaveFileDlg.FileName = EinsID & "_export.mitaro"
                SaveFileDlg.Filter = "MITARO Dateien (*.mitaro)|*.mitaro"
                SaveFileDlg.FilterIndex = 1
                SaveFileDlg.RestoreDirectory = True
                SaveFileDlg.OverwritePrompt = True
                If SaveFileDlg.ShowDialog() = DialogResult.OK Then
                    EinsatzExport(SaveFileDlg.FileName, EinsID)
                End If

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes each non-empty line of the incident's Paket row in order to the file, replacing any
    ''' existing content and using the system default encoding. A blank or whitespace-only name
    ''' writes nothing.
    ''' </summary>
    Private Sub EinsatzExport(Dateiname As String, EinsID As String)

        If Dateiname.Trim <> "" Then
            'Exportdatei schreiben
            Try
                Dim ExportDatei As New StreamWriter(Dateiname, False, Encoding.Default)

                ' The inner Try ensures the writer is closed even if the row lookup or a write
                ' fails.
                Try
                    Dim Nr As Integer = PaketNr(EinsID)
                    For z2 As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                        If Not IsNothing(Paket(Nr, z2)) AndAlso Paket(Nr, z2) <> "" Then
                            ExportDatei.WriteLine(Paket(Nr, z2))
                        End If
                    Next
                Catch ex As Exception
                End Try

                ExportDatei.Close()
                ExportDatei.Dispose()

            Catch ex As Exception
            End Try

        End If

    End Sub

#End Region

End Class
