Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Data.Odbc
Imports System.Data.OleDb.OleDbCommand
Imports System.Security.Permissions
Imports System.Text
Imports System.Net.Mail
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Script.Serialization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Öffentliche Funktionen"
    ''' <summary>
    ''' Looks up the incident ID stored for a reference. It returns "" when the reference is not in
    ''' EIDRefColl, and also when the lookup throws after the error is logged, so callers cannot
    ''' tell "unknown" from "failed".
    ''' </summary>
    Private Function EIDRefGet(ByVal Ref As String) As String
        Try

            ' Contains is checked first so that reading a missing key never raises an exception on
            ' the normal path.
            If EIDRefColl.Contains(Ref) Then
                Return CType(EIDRefColl.Item(Ref), eMonitorRefClass).EID
            End If

        Catch ex As Exception
            ErrLogWrite("EIDRefGet: R=" & Ref & " EX=" & ex.ToString)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Stores the mapping from reference to incident ID and server ID in EIDRefColl, keyed by the
    ''' reference. A reference that is already present keeps its first entry unless the incoming
    ''' SrvID equals EigeneID. Only in that case is the old entry removed and the new one added.
    ''' </summary>
    Private Sub EIDRefSet(ByVal Ref As String, ByVal EID As String, ByVal SrvID As String)
        Try
            Dim L As New eMonitorRefClass
            L.Ref = Ref
            L.EID = EID
            L.SrvID = SrvID
            ' The collection is keyed by Ref, and adding a duplicate key throws, so an existing
            ' entry must be removed before the replacement is added.
            If EIDRefColl.Contains(Ref) Then
                If L.SrvID = EigeneID Then
                    'Update Einsatzreferenz, wenn eigene ID übereinstimmt
                    EIDRefColl.Remove(Ref)
                Else
                    ' A known reference reported by another server ID is ignored, and the stored
                    ' entry stays as it is.
                    Exit Sub
                End If
            End If
            ' Reached for a new reference, or after the own-server entry was removed. Any
            ' exception here is only logged.
            EIDRefColl.Add(L, Ref)
        Catch ex As Exception
            ErrLogWrite("EIDRefSet: R=" & Ref & " EID=" & EID & " EX=" & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Overwrites EinsatzExportFile, since append is False, in the system default encoding. It
    ''' writes a fixed tag frame. Each section is the part of E that XtractFirstLeer picks between
    ''' the given start and end markers, passed through HTMLtoText.
    ''' </summary>
    Public Sub eMonitorEinsatzExportToFile(ByVal E As String)
        Try
            Dim EFile As New StreamWriter(EinsatzExportFile, False, Encoding.Default)

            EFile.WriteLine("<Einsatz>")
            ' The header section is taken from E using "<!>" and "<Fremdkoordinate" as its
            ' markers, rather than a matching closing tag.
            EFile.WriteLine(HTMLtoText(XtractFirstLeer(E, "<!>", "<Fremdkoordinate")))
            EFile.Write("<Adresse>")
            EFile.WriteLine(HTMLtoText(XtractFirstLeer(E, "<Adresse>", "</Adresse>")))
            EFile.WriteLine("</Adresse>")
            EFile.Write("<Massnahmen>")
            EFile.WriteLine(HTMLtoText(XtractFirstLeer(E, "<Massnahmen>", "</Massnahmen>")))
            EFile.WriteLine("</Massnahmen>")
            EFile.Write("<Alarmierungen>")
            EFile.WriteLine(HTMLtoText(XtractFirstLeer(E, "<Alarmierungen>", "</Alarmierungen>")))
            EFile.WriteLine("</Alarmierungen>")
            EFile.WriteLine("</Einsatz>")
            ' Close flushes the buffered text to disk. If an exception occurs before this line,
            ' the writer is not closed here.
            EFile.Close()
            EFile.Dispose()
        Catch ex As Exception
            ErrLogWrite("eMonitorEinsatzExportToFile: " & ex.ToString)
        End Try


    End Sub

    Private Sub lblConnectionCount_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblConnectionCount.MouseClick
        ' Only a Ctrl+click toggles DebugMode. A plain click on the label does nothing.
        If My.Computer.Keyboard.CtrlKeyDown = True Then
            ' DebugMode is shared state. GetURLAsync, for example, writes each requested URL to
            ' the debug log while it is on.
            DebugMode = Not DebugMode
            If DebugMode = True Then
                MessageBox.Show("Debugging/Logging eingeschaltet", "Server", MessageBoxButtons.OK)
            End If
            If DebugMode = False Then
                MessageBox.Show("Debugging/Logging ausgeschaltet", "Server", MessageBoxButtons.OK)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts one non-blocking download of eMonitorURL. Its result is handled by
    ''' wbCompletedEMonitorXML. Cookies saved in CookieJar from the previous response are sent
    ''' along, so a session can carry over between polls.
    ''' </summary>
    Public Sub GetEMonitorXMLAsync()

        Try

            Dim wb As New CGWebClient
            wb.Tile = "eMonitor"
            wb.Filename = ""
            wb.URLorg = eMonitorURL
            wb.OvlNum = 0
            ' RetryCnt starts at 0. The completion handler allows exactly one retry, and only
            ' while the count is still 0.
            wb.RetryCnt = 0
            wb.CookieContainer.Add(CookieJar)
            AddHandler wb.DownloadDataCompleted, AddressOf Me.wbCompletedEMonitorXML
            wb.Timeout = 9000
            wb.Proxy = HTTPProxy
            wb.Encoding = System.Text.UTF8Encoding.UTF8
            wb.DownloadDataAsync(New Uri(eMonitorURL))

        Catch ex As Exception
            ErrLogWrite("GetEMonitorXMLAsync: " & ex.ToString)
            StatuseMonitor(Now.ToString("HH:mm:ss") & " - LEIS Fehler (GET)")
        End Try

        ' DoEvents lets pending window messages run before returning to the caller.
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Handles the eMonitor download. It first saves the response cookies back to CookieJar for the
    ''' next poll. An error shows an "(C)" status, and a 404 is retried once on the same client. A
    ''' good response is decoded as UTF-8 and routed by its maintenance flag.
    ''' </summary>
    Private Sub wbCompletedEMonitorXML(ByVal sender As Object, ByVal e As DownloadDataCompletedEventArgs)
        Dim wb As CGWebClient

        wb = sender
        Dim OvlNum = 1
        ' CookieJar is replaced on every completion, including failed ones, with the cookies the
        ' client holds for URLorg.
        CookieJar = wb.CookieContainer.GetCookies(New Uri(wb.URLorg))
        If Not e.Cancelled Then
            If Not e.Error Is Nothing Then
                ' Only a 404 is retried, and only once. RetryCnt goes from 0 to 1, so a second 404
                ' is not retried. Other errors are logged instead.
                If e.Error.Message.Contains("(404)") Then
                    If wb.RetryCnt = 0 Then
                        wb.RetryCnt += 1
                        wb.DownloadDataAsync(New Uri(eMonitorURL))
                    End If
                Else
                    ErrLogWrite("WbEmonitorComplXML-Err: " & e.Error.ToString & "/" & e.Error.Message)
                End If
                ' The error status is shown for every error, even when a retry has just been
                ' started.
                StatuseMonitor(Now.ToString("HH:mm:ss") & " - LEIS Fehler (C)")
            Else
                Try
                    Dim XML As String = System.Text.UTF8Encoding.UTF8.GetString(e.Result)
                    ' Both "false" and "true" maintenance flags lead to ProcXMLeMonitor. The
                    ' "true" case first shows the maintenance status. A body with neither flag and
                    ' no "Interner Fehler" text leaves the status unchanged.
                    If XML.Contains("<Wartung>false</Wartung>") = True Then
                        ProcXMLeMonitor(XML, OvlNum)
                    ElseIf XML.Contains("<Wartung>true</Wartung>") = True Then
                        StatuseMonitor(Now.ToString("HH:mm:ss") & " - System in Wartung")
                        ProcXMLeMonitor(XML, OvlNum)
                    ElseIf XML.Contains("Interner Fehler") = True Then
                        StatuseMonitor(Now.ToString("HH:mm:ss") & " - LEIS Interner Fehler")
                    End If

                Catch ex As Exception
                    StatuseMonitor(Now.ToString("HH:mm:ss") & " - LEIS Fehler (C2)")
                End Try
            End If
        End If
        wb.Dispose()
    End Sub

    ''' <summary>
    ''' Requests NBX target data number Num. The URL is the configured base NBXURL(Num) with gps and
    ''' msg appended after passing through FixURL. It is built outside the Try so the catch can log
    ''' the exact URL.
    ''' </summary>
    Public Sub GetNBXzielAsync(ByVal Num As Integer, ByVal GPS As String, ByVal MSG As String)
        Dim url As String = NBXURL(Num) & "&gps=" & FixURL(GPS) & "&msg=" & FixURL(MSG)

        Try

            Dim wb As New CGWebClient
            wb.Tile = "NBXziel"
            wb.Filename = ""
            wb.URLorg = url
            ' OvlNum carries Num on the client object.
            wb.OvlNum = Num
            wb.RetryCnt = 0
            AddHandler wb.DownloadDataCompleted, AddressOf Me.wbCompletedNBXzielXML
            wb.Timeout = 7500
            wb.Proxy = HTTPProxy
            wb.Encoding = System.Text.Encoding.Default
            wb.DownloadDataAsync(New Uri(url))

        Catch ex As Exception
            ErrLogWrite("GetNBXzielAsync: " & ex.ToString & " (" & url & ")")
        End Try

    End Sub
    ''' <summary>
    ''' Handles the NBX download. Unlike the eMonitor handler, any error is logged and retried once
    ''' on URLorg, whatever the status code.
    ''' </summary>
    Private Sub wbCompletedNBXzielXML(ByVal sender As Object, ByVal e As DownloadDataCompletedEventArgs)
        Dim wb As CGWebClient
        wb = sender

        If Not e.Cancelled Then
            If Not e.Error Is Nothing Then
                ErrLogWrite("wbNBXzielXML-Err: " & e.Error.ToString)
                If wb.RetryCnt = 0 Then
                    wb.RetryCnt += 1
                    wb.DownloadDataAsync(New Uri(wb.URLorg))
                End If
            Else
                Try
                    Dim XML As String = System.Text.Encoding.Default.GetString(e.Result)

                Catch ex As Exception
                    ErrLogWrite("wbCompletedNBXzielXML:" & ex.ToString)
                End Try
            End If
        End If
        wb.Dispose()
    End Sub

    Private Sub lblEMonitorStatus_Click(sender As System.Object, e As System.EventArgs) Handles lblEMonitorStatus.Click

        ' Without a configured eMonitor URL a click does nothing. Otherwise it starts a manual
        ' poll and shows a waiting text until the handler updates the label.
        If eMonitorURL = "" Then Exit Sub

        StatuseMonitor("Abfrage läuft...")
        GetEMonitorXMLAsync()

    End Sub

    Delegate Sub StatuseMonitorDelegate(ByVal T As String)
    ''' <summary>
    ''' Sets the eMonitor status label from any thread. Off the UI thread it calls itself again
    ''' through Invoke, which blocks until the UI thread has set the text. Setting a control from
    ''' another thread directly would throw.
    ''' </summary>
    Public Sub StatuseMonitor(ByVal T As String)
        If Me.InvokeRequired Then
            Dim d As New StatuseMonitorDelegate(AddressOf StatuseMonitor)
            ' Invoke takes the arguments as an object array. o(0) has one element, matching the
            ' one parameter.
            Dim o(0) As Object
            o(0) = T
            Me.Invoke(d, o)
        Else
            lblEMonitorStatus.Text = T
        End If
    End Sub

    Delegate Sub StatusMasterDelegate(ByVal T As String)
    ''' <summary>
    ''' Same marshalling pattern as StatuseMonitor, for the master-server status label.
    ''' </summary>
    Public Sub StatusMaster(ByVal T As String)
        If Me.InvokeRequired Then
            Dim d As New StatusMasterDelegate(AddressOf StatusMaster)
            Dim o(0) As Object
            o(0) = T
            Me.Invoke(d, o)
        Else
            lblMasterStatus.Text = T
        End If
    End Sub

    Delegate Sub StatusUpstrAAFDelegate(ByVal T As String)
    ''' <summary>
    ''' Same marshalling pattern as StatuseMonitor, for the upstream AAF status label.
    ''' </summary>
    Public Sub StatusUpstrAAF(ByVal T As String)
        If Me.InvokeRequired Then
            Dim d As New StatusUpstrAAFDelegate(AddressOf StatusUpstrAAF)
            Dim o(0) As Object
            o(0) = T
            Me.Invoke(d, o)
        Else
            lblStatusUpstreamAAF.Text = T
        End If
    End Sub

    ''' <summary>
    ''' Accepts a new licence key and saves it to the config file. It stops silently when the
    ''' trimmed key is shorter than 5 characters, the program ID is not 5 or 6, fewer than 14 days
    ''' remain, or the key equals the current one. For example, a key expiring in 10 days is
    ''' ignored.
    ''' </summary>
    Private Sub UpdateLicense(ByVal LicStr As String)
        Dim cfgfound As Boolean = False
        Dim Zeilendrucken As Boolean = True
        Dim cfgText As String

        LicStr = LicStr.Trim
        If LicStr.Length < 5 Then
            Exit Sub
        End If
        Dim IL As New LicenseClass
        IL.LizenzKey = LicStr
        ' The error label is hidden as soon as the key passes the length check, even if a later
        ' check then rejects it.
        lblFehler.Visible = False
        If IL.ProgramID < 5 Or IL.ProgramID > 6 Then
            Exit Sub
        End If

        ' TotalDays is fractional, so 13.9 days left counts as under 14 and the key is rejected.
        If IL.Expiration.Subtract(Now).TotalDays < 14 Then
            Exit Sub
        End If

        If LizenzKey = LicStr Then
            Exit Sub
        End If

        LizenzKey = LicStr
        Lic.LizenzKey = LicStr
        ' Demo mode is cleared only when the licence is not expired. This method never sets
        ' DemoMode back to 1.
        If Lic.Expired = False Then
            DemoMode = 0
        End If

        ' The key is already active in memory at this point. A failure while rewriting the file is
        ' swallowed, so the change may not persist to the next start.
        Try
            'Write to ConfigFile
            Dim sr As New StreamReader(FileNameConfigFull, System.Text.Encoding.Default)
            cfgText = sr.ReadToEnd()
            sr.Close()

            Dim cfgarray() As String
            ' Lines are split on CRLF only. A file shorter than 7 lines, with UBound at 5 or less,
            ' is left untouched.
            cfgarray = Split(cfgText, vbCrLf)
            If UBound(cfgarray) > 5 Then
                Dim sw As New StreamWriter(FileNameConfigFull, False, System.Text.Encoding.Default)
                For t = LBound(cfgarray) To UBound(cfgarray)
                    Zeilendrucken = True
                    ' Each line starting with "lizenz=", in any letter case, is replaced by the
                    ' new key with canonical casing. If no such line exists, one is appended after
                    ' the loop.
                    If cfgarray(t).ToLower.StartsWith("lizenz=") Then
                        cfgfound = True
                        Zeilendrucken = False
                        sw.WriteLine("Lizenz=" & LicStr)
                    End If
                    If Zeilendrucken = True Then
                        sw.WriteLine(cfgarray(t))
                    End If
                Next
                If cfgfound = False Then
                    sw.WriteLine("Lizenz=" & LicStr)
                End If
                sw.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rewrites the config so the SMTP user and password are stored only in encrypted form. The
    ''' "SMTPUser=" line is replaced by a block of four lines, and old plaintext and encrypted lines
    ''' are dropped. If there is no user line, the block is appended.
    ''' </summary>
    Private Sub UpdateSMTPcfg()
        Dim cfgfound As Boolean = False
        Dim Zeilendrucken As Boolean = True
        Dim cfgText As String

        ' Globalrandom.Next(3, 12) gives a prefix of 3 to 11 spaces, because the upper bound is
        ' exclusive. The same prefix is placed before both values, with an extra space before the
        ' password.
        Dim NL_uninteresting_bytes As New String(" "c, Globalrandom.Next(3, 12))

        Dim CSmtpUserKrypt As String = Encrypt(NL_uninteresting_bytes & SMTPUser, SMTPKey)
        Dim CSmtpPassKrypt As String = Encrypt(NL_uninteresting_bytes & " " & SMTPPass, SMTPKey)

        Try
            'Write to ConfigFile
            Dim sr As New StreamReader(FileNameConfigFull, System.Text.Encoding.Default)
            cfgText = sr.ReadToEnd()
            sr.Close()

            Dim cfgarray() As String
            ' CRLF is first turned into LF, so files with either line ending split into the same
            ' lines.
            cfgarray = Split(cfgText.Replace(vbCrLf, vbLf), vbLf)
            If UBound(cfgarray) > 5 Then
                Dim sw As New StreamWriter(FileNameConfigFull, False, System.Text.Encoding.Default)
                For t = LBound(cfgarray) To UBound(cfgarray)
                    Zeilendrucken = True
                    ' "smtpuser=" does not match "smtpuserkrypt=", since the ninth character
                    ' differs. The encrypted line is dropped by its own check below.
                    If cfgarray(t).ToLower.StartsWith("smtpuser=") Then
                        cfgfound = True
                        Zeilendrucken = False
                        sw.WriteLine("SMTPUser=")
                        sw.WriteLine("SMTPUserKrypt=" & CSmtpUserKrypt)
                        sw.WriteLine("SMTPPass=")
                        sw.WriteLine("SMTPPassKrypt=" & CSmtpPassKrypt)
                    End If
                    If cfgarray(t).ToLower.StartsWith("smtpuserkrypt=") Then
                        Zeilendrucken = False
                    End If
                    If cfgarray(t).ToLower.StartsWith("smtppasskrypt=") Then
                        Zeilendrucken = False
                    End If
                    ' Together with the two checks above, this removes every old SMTPPass,
                    ' SMTPUserKrypt and SMTPPassKrypt line. Only the new block remains, written
                    ' where "SMTPUser=" stood.
                    If cfgarray(t).ToLower.StartsWith("smtppass=") Then
                        Zeilendrucken = False
                    End If
                    If Zeilendrucken = True Then
                        sw.WriteLine(cfgarray(t))
                    End If
                Next
                If cfgfound = False Then
                    sw.WriteLine("SMTPUser=")
                    sw.WriteLine("SMTPUserKrypt=" & CSmtpUserKrypt)
                    sw.WriteLine("SMTPPass=")
                    sw.WriteLine("SMTPPassKrypt=" & CSmtpPassKrypt)
                End If
                sw.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same rewrite scheme as UpdateSMTPcfg, for the Divera alarm key. "DiveraAlarmKey=" is
    ''' replaced by an empty plaintext line plus the encrypted line, and old encrypted lines are
    ''' dropped.
    ''' </summary>
    Private Sub UpdateDiveracfg()
        Dim cfgfound As Boolean = False
        Dim Zeilendrucken As Boolean = True
        Dim cfgText As String

        ' The prefix of 3 to 11 spaces is placed before the key ahead of encryption with
        ' DIVERAKey.
        Dim NL_uninteresting_bytes As New String(" "c, Globalrandom.Next(3, 12))

        Dim CDiveraAlarmKeyKrypt As String = Encrypt(NL_uninteresting_bytes & DiveraAlarmKey, DIVERAKey)

        Try
            'Write to ConfigFile
            Dim sr As New StreamReader(FileNameConfigFull, System.Text.Encoding.Default)
            cfgText = sr.ReadToEnd()
            sr.Close()

            Dim cfgarray() As String
            cfgarray = Split(cfgText.Replace(vbCrLf, vbLf), vbLf)
            If UBound(cfgarray) > 5 Then
                Dim sw As New StreamWriter(FileNameConfigFull, False, System.Text.Encoding.Default)
                For t = LBound(cfgarray) To UBound(cfgarray)
                    Zeilendrucken = True
                    If cfgarray(t).ToLower.StartsWith("diveraalarmkey=") Then
                        cfgfound = True
                        Zeilendrucken = False
                        sw.WriteLine("DiveraAlarmKey=")
                        sw.WriteLine("DiveraAlarmKeyKrypt=" & CDiveraAlarmKeyKrypt)
                    End If
                    If cfgarray(t).ToLower.StartsWith("diveraalarmkeykrypt=") Then
                        Zeilendrucken = False
                    End If
                    If Zeilendrucken = True Then
                        sw.WriteLine(cfgarray(t))
                    End If
                Next
                If cfgfound = False Then
                    sw.WriteLine("DiveraAlarmKey=")
                    sw.WriteLine("DiveraAlarmKeyKrypt=" & CDiveraAlarmKeyKrypt)
                End If
                sw.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills the placeholders of the four configured actions with incident fields. Up to two files
    ''' or commands are started through the shell, and up to two URLs are requested. URL templates
    ''' get URL-escaped values, while file templates get the raw text.
    ''' </summary>
    Public Sub AktionenAusfuehren(ByVal lEins As EinsatzClass)
        Try
            ' $STR$ is replaced before $STRNR$, and the two tokens do not overlap. For example, an
            ' Ort of "A B" becomes "A%20B" in the URL, but stays "A B" in the file command.
            Dim lAktionURL1 As String = AktionURL1.Replace("$ORT$", URLfromTextDivera(lEins.Ort)).Replace("$STR$", URLfromTextDivera(lEins.Strasse)).Replace("$HSNR$", URLfromTextDivera(lEins.Hausnummer)).Replace("$STRNR$", URLfromTextDivera(lEins.StrasseNummer)).Replace("$STWID$", URLfromTextDivera(lEins.StichwortID)).Replace("$STWTXT$", URLfromTextDivera(lEins.StichwortText)).Replace("$TEXT$", URLfromTextDivera(lEins.Text)).Replace("$SOSI$", lEins.SoSi.ToString)
            Dim lAktionURL2 As String = AktionURL2.Replace("$ORT$", URLfromTextDivera(lEins.Ort)).Replace("$STR$", URLfromTextDivera(lEins.Strasse)).Replace("$HSNR$", URLfromTextDivera(lEins.Hausnummer)).Replace("$STRNR$", URLfromTextDivera(lEins.StrasseNummer)).Replace("$STWID$", URLfromTextDivera(lEins.StichwortID)).Replace("$STWTXT$", URLfromTextDivera(lEins.StichwortText)).Replace("$TEXT$", URLfromTextDivera(lEins.Text)).Replace("$SOSI$", lEins.SoSi.ToString)
            Dim lAktionFile1 As String = AktionFile1.Replace("$ORT$", lEins.Ort).Replace("$STR$", lEins.Strasse).Replace("$HSNR$", lEins.Hausnummer).Replace("$STRNR$", lEins.StrasseNummer).Replace("$STWID$", lEins.StichwortID).Replace("$STWTXT$", lEins.StichwortText).Replace("$TEXT$", lEins.Text).Replace("$SOSI$", lEins.SoSi.ToString)
            Dim lAktionFile2 As String = AktionFile2.Replace("$ORT$", lEins.Ort).Replace("$STR$", lEins.Strasse).Replace("$HSNR$", lEins.Hausnummer).Replace("$STRNR$", lEins.StrasseNummer).Replace("$STWID$", lEins.StichwortID).Replace("$STWTXT$", lEins.StichwortText).Replace("$TEXT$", lEins.Text).Replace("$SOSI$", lEins.SoSi.ToString)
            ' An empty or blank template is skipped. Any non-empty result goes to Process.Start,
            ' and an exception there skips every later action.
            If lAktionFile1.Trim <> "" Then System.Diagnostics.Process.Start(lAktionFile1)
            If lAktionFile2.Trim <> "" Then System.Diagnostics.Process.Start(lAktionFile2)
            If lAktionURL1.Trim <> "" Then
                ' Only templates beginning with "http", in any case, are requested. This covers
                ' https too.
                If lAktionURL1.ToLower.StartsWith("http") Then
                    GetURLAsync(lAktionURL1)
                End If
            End If
            If lAktionURL2.Trim <> "" Then
                If lAktionURL2.ToLower.StartsWith("http") Then
                    GetURLAsync(lAktionURL2)
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("Aktionausführen: " & ex.ToString)
        End Try

    End Sub

    Delegate Sub SendeDiveraAlarmDelegate(ByVal EID As String, ByVal DiveraKeyAlarm As String)
    ''' <summary>
    ''' Builds a Divera alarm URL from the stored packets of incident EID and sends it through
    ''' GetURLAsync. Off the UI thread it re-invokes itself with both arguments and exits, so the
    ''' body runs once, on the UI thread.
    ''' </summary>
    Public Sub SendeDiveraAlarm(ByVal EID As String, ByVal DiveraKeyAlarm As String)
        If Me.InvokeRequired Then
            Dim d As New SendeDiveraAlarmDelegate(AddressOf SendeDiveraAlarm)
            Dim o(1) As Object
            o(0) = EID
            o(1) = DiveraKeyAlarm
            Me.Invoke(d, o)
            Exit Sub
        End If

        Try

            ' PaketNr maps the incident ID to its row in Paket. Each non-empty slot of that row is
            ' one delimited packet.
            Dim Pft As Integer = PaketNr(EID)
            Dim myEin As New EDokuClass
            myEin.EID = EID
            Dim Cols() As String
            For j = LBound(Paket, 2) To UBound(Paket, 2)
                If Not Paket(Pft, j) Is Nothing Then
                    If Not Paket(Pft, j) = "" Then
                        ' In each packet, field 3 holds the numeric code and field 5 the value.
                        ' Later packets with the same code overwrite earlier ones.
                        Cols = Split(Paket(Pft, j), Delimiter)

                        If Val(Cols(3)) = 10 Then myEin.EinsatzNr = Cols(5)
                        If Val(Cols(3)) = 11 Then myEin.Ort = Cols(5)
                        If Val(Cols(3)) = 12 Then myEin.Strasse = Cols(5)
                        If Val(Cols(3)) = 13 Then myEin.Hausnummer = Cols(5)
                        If Val(Cols(3)) = 14 Then myEin.Text = Cols(5)
                        If Val(Cols(3)) = 15 Then myEin.StichwortText = Cols(5)
                        If Val(Cols(3)) = 16 Then myEin.ZeitBeginn = Date.Parse(Cols(5))
                        ' Code 18 holds the target as three parts in millionths of a degree. For
                        ' example, "52500000", "13400000" and "50" give ZielN 52.5, ZielE 13.4 and
                        ' a precision of 50. Any other part count is ignored.
                        If Val(Cols(3)) = 18 And Cols(5).Contains(Delimiter2) Then
                            Dim ZielSatz() As String = Cols(5).Split(Delimiter2)
                            If UBound(ZielSatz) = 2 Then
                                myEin.ZielN = Val(ZielSatz(0)) / 1000000
                                myEin.ZielE = Val(ZielSatz(1)) / 1000000
                                myEin.ZielPrecision = Val(ZielSatz(2))
                            End If
                        End If
                        ' Code 103 is read as name, then phone, split on Delimiter2 and trimmed.
                        If Val(Cols(3)) = 103 Then
                            If Cols(5).Contains(Delimiter2) Then
                                Dim v() As String = Cols(5).Split(Delimiter2)
                                myEin.MeldenderName = v(0).Trim
                                myEin.MeldenderTelefon = v(1).Trim
                            End If
                        End If
                        If Val(Cols(3)) = 27 Then myEin.Alarmschleifen = Cols(5)
                    End If
                End If
            Next
            ' Send Alarm to Divera
            Dim Divera_url = DiveraURL & "/api/alarm?" & "accesskey=" & DiveraKeyAlarm & "&type=" & URLfromTextDivera(myEin.StichwortText.TrimEnd("*"c)) & "&text=" & URLfromTextDivera(myEin.Text) & "&address=" & URLfromTextDivera(myEin.Ort & ", " & Trim(myEin.Strasse & " " & myEin.Hausnummer))
            ' The type is the keyword text with trailing "*" removed. The address is Ort, then ",
            ' ", then the trimmed street and house number. For example, Ort "X", street "Y" and no
            ' number give "X%2C%20Y".
            GetURLAsync(Divera_url)
        Catch ex As Exception
            ErrLogWrite("SendeDiveraAlarm: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Percent-escapes the characters that would break a query string. For example, "a&amp;b c"
    ''' becomes "a%26b%20c".
    ''' </summary>
    Public Function URLfromTextDivera(ByVal S As String) As String
        ' "%" must be escaped first. Done later, it would also rewrite the "%" of every escape
        ' already inserted.
        S = Replace(S, "%", "%25")
        S = Replace(S, " ", "%20")
        S = Replace(S, "+", "%2B")
        S = Replace(S, ",", "%2C")
        S = Replace(S, ":", "%3A")
        S = Replace(S, "&", "%26")
        S = Replace(S, "=", "%3D")
        S = Replace(S, "?", "%3F")
        S = Replace(S, Chr(34), "%22")
        S = Replace(S, "#", "%23")
        S = Replace(S, vbCr, "%0D")
        S = Replace(S, vbLf, "%0A")
        ' Strings.Replace returns Nothing for an empty or Nothing input, so this turns such
        ' results into "".
        If IsNothing(S) Then
            S = ""
        End If
        Return S

    End Function

    ''' <summary>
    ''' Sends an authenticated GET. It uses a bearer token and a JSON content type, decodes the
    ''' answer as UTF-8, and passes the result to wbCompletedURL. On failure the client is disposed,
    ''' and the eMonitor status shows an error.
    ''' </summary>
    Public Sub GetURLAsyncFS(ByVal URL As String, ByVal AuthToken As String)          '21.1.2022
        Dim wb As New CGWebClient
        Try
            wb.URLorg = URL
            wb.RetryCnt = 0
            AddHandler wb.DownloadStringCompleted, AddressOf Me.wbCompletedURL
            wb.Timeout = 8000
            wb.Headers.Add("Content-Type: application/json; charset=utf-8")
            wb.Headers.Add("Authorization", "Bearer " & AuthToken) 'Neue Header-style ITB-Standard
            wb.Encoding = System.Text.UTF8Encoding.UTF8  '26.2.2022
            ' SecurityProtocol is process-wide. Setting it here also changes the protocols of
            ' every later connection, including those started by GetURLAsync.
            If URL.ToLower.Contains("https") Then
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls
            End If
            wb.DownloadStringAsync(New Uri(URL))

        Catch ex As Exception
            ErrLogWrite("GetURLAsyncFS: " & ex.ToString & "/URL=" & URL)
            wb.Dispose()
            StatuseMonitor(Now.ToString("HH:mm:ss") & " - Fehler!")
        End Try
    End Sub

    ''' <summary>
    ''' Öffentliche Routine zum Starten eines WebClients
    ''' </summary>
    ''' <param name="URL">URL des aufzurufenten Service</param>
    ''' <param name="TILE">Zum Loggen wichtiger Aufrufe</param>
    ''' <remarks></remarks>
    Public Sub GetURLAsync(ByVal URL As String, Optional ByVal TILE As String = "")
        ' Errors are only logged, with the URL, and the caller is not told. The response goes to
        ' wbCompletedURL, as in GetURLAsyncFS.
        Dim wb As CGWebClient
        Try

            wb = New CGWebClient
            wb.URLorg = URL
            wb.RetryCnt = 0
            AddHandler wb.DownloadStringCompleted, AddressOf Me.wbCompletedURL
            wb.Timeout = 8000
            wb.Encoding = System.Text.Encoding.Default
            wb.Tile = TILE
            If DebugMode Then DebugLogWrite("GET URL:" & URL)
            If URL.ToLower.Contains("https") Then
                ' This sets TLS 1.1 and 1.2 only for the whole process. It replaces the wider set
                ' that GetURLAsyncFS may have chosen.
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            End If
            wb.DownloadStringAsync(New Uri(URL))

        Catch ex As Exception
            ErrLogWrite("GetURLAsync: " & ex.ToString & "/URL=" & URL)
        End Try

    End Sub

#End Region

End Class
