' Reads a line-based KEY=value configuration file into the form's fields, lists and dictionaries,
' and can be called again to reload the settings. The collections and the NBX/UBX URL slots are
' reset first. Each line is then matched against a fixed set of upper-cased keys, and a later line
' for the same scalar key overwrites an earlier one. Encrypted SMTP and Divera credentials are
' held back until the whole file is read, and are decrypted only when no plain value was given.
' After the loop, derived values are computed (eMonitor URL and groups, default polling intervals,
' the config file timestamp), and plain credentials lead to UpdateSMTPcfg or UpdateDiveracfg being
' called.
Imports System.Text
Imports System.IO
Imports System.Windows.Forms
Imports System.Security.Permissions
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization
Imports System.Net.WebExceptionStatus
Imports System.Net.Mail

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Exceptions are not rethrown: a missing file is ignored and any other exception goes to the
    ''' error log, so the caller cannot tell from the call whether loading succeeded.
    ''' </summary>
    Public Sub LoadConfig(filename As String)
        Dim sr As StreamReader
        Dim c As String
        Dim count As Integer = -1

        ' These hold the raw ciphertexts of the KRYPT variants. They are decrypted only after the
        ' loop, so a plain SMTPUSER, SMTPPASS or DIVERAALARMKEY anywhere in the file takes
        ' precedence regardless of line order.
        Dim tmpSMTPu As String = ""
        Dim tmpSMTPp As String = ""
        Dim tmpDKS As String = ""
        ' Set when a plain-text credential is present; after reading, they cause UpdateSMTPcfg or
        ' UpdateDiveracfg to be called.
        Dim smtppwerror As Boolean = False, DiveraAlarmError As Boolean = False
        Try

            ' The reader is opened before anything is cleared, so if the file does not exist, the
            ' FileNotFoundException leaves all previously loaded lists and settings untouched.
            sr = New StreamReader(filename, System.Text.Encoding.Default)
            ' Clearing makes a reload replace entries rather than append to them, since USER,
            ' GRUPPE and UIDAAF lines add entries.
            UserList.Clear()
            GruppenListe.Clear()
            dictRegEx.Clear()
            dictMailto.Clear()
            dictMailtoInfo.Clear()
            dictDiveraAlarm.Clear()

            ' Each slot is reset to a single space, a last value of "x" and the current time, so a
            ' slot with no NBXURLn or UBXURLn line ends up blank instead of keeping a URL from an
            ' earlier load.
            For i = LBound(NBXURL) To UBound(NBXURL)
                NBXURL(i) = " "
                NBXLast(i) = "x"
                NBXLastTS(i) = Now
            Next
            For i = LBound(UBXURL) To UBound(UBXURL)
                UBXURL(i) = " "
                UBXLast(i) = "x"
                UBXLastTS(i) = Now
            Next

            Do While sr.EndOfStream = False
                c = sr.ReadLine()
                ' Only lines longer than two characters that contain "=" and do not start with "#"
                ' are parsed; comments, blank lines and bare words are skipped. Keys are compared
                ' without trimming, so a key must start at column one and be followed directly by
                ' "=".
                If c.Length > 2 And c.Contains("=") And c.StartsWith("#") = False Then
                    count = count + 1
                    ' "\=" is swapped for a placeholder before splitting, so an escaped equals
                    ' sign survives in the value; only tmpArr(1) gets it back. Example:
                    ' "HTTPSERVERPW=a\=b" becomes "HTTPSERVERPW=a\$#b", splits into two parts and
                    ' yields "a=b". An unescaped "=" inside a value still splits it, and text
                    ' after it is lost for keys that read tmpArr(1).
                    Dim tmpArr() As String = Split(c.Replace("\=", "\$#"), "=")
                    If UBound(tmpArr) >= 1 Then
                        tmpArr(1) = tmpArr(1).Replace("\$#", "=")

                        ' Any failure here is swallowed so the rest of the file is still read. The
                        ' trailing backslash lets file names be appended directly, and setting the
                        ' current directory makes later relative file paths resolve against
                        ' WorkDir.
                        If tmpArr(0).ToUpper = "WORKDIR" Then
                            Try
                                WorkDir = tmpArr(1).Trim
                                If Not (WorkDir.EndsWith("\")) Then WorkDir = WorkDir & "\"
                                If Not My.Computer.FileSystem.DirectoryExists(WorkDir) Then My.Computer.FileSystem.CreateDirectory(WorkDir)
                                My.Computer.FileSystem.CurrentDirectory = WorkDir
                            Catch ex As Exception

                            End Try

                        End If
                        ' The value must contain ";" to be parsed. An entry without its own
                        ' expression gets DefaultRegEx as it stands at this point of the file, so
                        ' DEFAULTREGEX has to appear above the UIDAAF lines to take effect. A
                        ' repeated ID overwrites the earlier expression.
                        If tmpArr(0).ToUpper = "UIDAAF" Then
                            If tmpArr(1).Contains(";") Then
                                Dim ID As New AAFUIDListeClass(tmpArr(1))
                                If ID.ID <> "" Then
                                    If ID.RegX = "" Then ID.RegX = DefaultRegEx
                                    If dictRegEx.ContainsKey(ID.ID) Then
                                        dictRegEx(ID.ID) = ID.RegX
                                    Else
                                        dictRegEx.Add(ID.ID, ID.RegX)
                                    End If
                                End If
                            End If

                        End If

                        ' Every parsed group is appended to GruppenListe. For the mail and Divera
                        ' dictionaries, however, the first line with a given ID wins and later
                        ' duplicates are ignored.
                        If tmpArr(0).ToUpper = "GRUPPE" Then
                            If tmpArr(1).Contains(Delimiter) Then
                                Dim ID As New EDokuGruppenListeClass(tmpArr(1))
                                GruppenListe.Add(ID)
                                If ID.MailTo <> "" Then
                                    If Not dictMailto.ContainsKey(ID.ID) Then dictMailto.Add(ID.ID, ID.MailTo)
                                End If
                                If ID.MailToInfo <> "" Then
                                    If Not dictMailtoInfo.ContainsKey(ID.ID) Then dictMailtoInfo.Add(ID.ID, ID.MailToInfo)
                                End If
                                If ID.DiveraKeyAlarm <> "" Then
                                    If Not dictDiveraAlarm.ContainsKey(ID.ID) Then
                                        dictDiveraAlarm.Add(ID.ID, ID.DiveraKeyAlarm)
                                        ' GetDiveraAlarm holds only what was parsed so far, so the
                                        ' timer and status labels are switched on here only when
                                        ' GETDIVERAALARM comes before the GRUPPE line.
                                        If GetDiveraAlarm > 0 Then
                                            TimerAutoFileCheck.Enabled = True
                                            lblEMonitor.Visible = True
                                            lblEMonitorStatus.Visible = True
                                            lblEMonitor.Text = "Divera:"
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Two formats are accepted: a full record containing Delimiter, or the
                        ' short form "name:password", which is split at ":" and passed with the
                        ' fixed arguments 2 and "". A value with neither is ignored.
                        If tmpArr(0).ToUpper = "USER" Then
                            If tmpArr(1).Contains(Delimiter) Then
                                Dim ID As New EDokuUserClass(tmpArr(1))
                                UserList.Add(ID)
                            Else
                                Try
                                    If tmpArr(1).Contains(":") Then
                                        ' Only the first two colon-separated parts are used;
                                        ' "a:b:c" yields name "a" and password "b".
                                        Dim User() As String = Split(tmpArr(1), ":")
                                        Dim ID As New EDokuUserClass(User(0), User(1), 2, "")
                                        UserList.Add(ID)
                                    End If
                                Catch ex As Exception

                                End Try

                            End If
                        End If
                        ' Keys read with c.Substring take everything after "KEY=" from the raw
                        ' line, so "=" characters in the value are kept and "\=" is not unescaped.
                        ' Example: "KRYPT=abc=" gives "abc=" this way, whereas tmpArr(1) would be
                        ' "abc". Each offset equals the key length plus one.
                        If tmpArr(0).ToUpper = "KRYPTLOG" Then
                            LogKey = c.Substring(9).Trim
                        End If
                        If tmpArr(0).ToUpper = "LOGENCRYPT" Then
                            ' Val reads the leading number, so "1", "2" or "1 yes" enable
                            ' encryption, while "0", "no" or an empty value disable it.
                            If Val(tmpArr(1)) > 0 Then
                                LogEncrypt = True
                            Else
                                LogEncrypt = False
                            End If
                        End If
                        If tmpArr(0).ToUpper = "KRYPT" Then
                            edServerKey = c.Substring(6).Trim
                        End If
                        If tmpArr(0).ToUpper = "KRYPTSTATUS" Then
                            AAFServerKey = c.Substring(12).Trim
                        End If
                        ' Numeric keys go through Val and then CInt, so non-numeric text becomes 0
                        ' instead of raising an error, and a fractional value is rounded.
                        If tmpArr(0).ToUpper = "SERVERPORT" Then LocalPort = CInt(Val(tmpArr(1)))
                        If tmpArr(0).ToUpper = "EIGENEID" Then EigeneID = tmpArr(1).Trim
                        If tmpArr(0).ToUpper = "MAXALTER" Then MaxAlterPaket = CInt(Val(tmpArr(1)))
                        If tmpArr(0).ToUpper = "STATUSMAXALTER" Then StatusMaxAlter = CInt(Val(tmpArr(1)))
                        If tmpArr(0).ToUpper = "POSMAXALTER" Then PosMaxAlter = CInt(Val(tmpArr(1)))
                        If tmpArr(0).ToUpper = "ACCESSLOG" Then AccessLogLevel = CInt(Val(tmpArr(1)))
                        If tmpArr(0).ToUpper = "AAFANALLE" Then AAFanALLE = CInt(Val(tmpArr(1)))

                        If tmpArr(0).ToUpper = "FMSSERVERPORT" Then ServerPort = CInt(Val(tmpArr(1)))
                        If tmpArr(0).ToUpper = "FMSSERVERADR" Then ServerAdr = tmpArr(1).Trim
                        If tmpArr(0).ToUpper = "AAFLOCALPORT" Then AAFLocalPort = CInt(Val(tmpArr(1)))
                        If tmpArr(0).ToUpper = "HTTPSERVERPORT" Then HTTPServerPort = tmpArr(1).Trim
                        If tmpArr(0).ToUpper = "HTTPSERVERPW" Then HTTPServerPW = tmpArr(1).Trim
                        If tmpArr(0).ToUpper = "SSLSERVERPORT" Then
                            SSLServerPort = CInt(Val(tmpArr(1).Trim))
                            ' Any port outside 1 to 65534, including an unparsable one, becomes 0.
                            If SSLServerPort < 1 Or SSLServerPort > 65534 Then
                                SSLServerPort = 0
                            End If
                        End If
                        If tmpArr(0).ToUpper = "SSLSERVERCERTFILE" Then
                            SSLServerCertFile = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "SSLSERVERCERTPW" Then
                            SSLServerCertPW = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "SMTPSERVER" Then SMTPServer = tmpArr(1).Trim
                        If tmpArr(0).ToUpper = "SMTPPORT" Then
                            SMTPPort = CInt(Val(tmpArr(1).Trim))
                            ' An out-of-range or unparsable port falls back to 25; for example,
                            ' "SMTPPORT=70000" and "SMTPPORT=abc" both give 25.
                            If SMTPPort < 1 Or SMTPPort > 65534 Then SMTPPort = 25
                        End If
                        If tmpArr(0).ToUpper = "SMTPFROM" Then
                            SMTPFrom = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "SMTPUSER" Then
                            SMTPUser = c.Substring(9).Trim
                            ' A non-empty plain user or password marks the SMTP settings for
                            ' UpdateSMTPcfg after loading.
                            If SMTPUser.Length > 0 Then smtppwerror = True
                        End If
                        If tmpArr(0).ToUpper = "SMTPPASS" Then
                            SMTPPass = c.Substring(9).Trim
                            If SMTPPass.Length > 0 Then smtppwerror = True
                        End If
                        If tmpArr(0).ToUpper = "SMTPUSERKRYPT" Then
                            ' Stored untrimmed; trimming is applied to the decrypted result
                            ' instead.
                            tmpSMTPu = c.Substring(14)
                        End If

                        If tmpArr(0).ToUpper = "SMTPPASSKRYPT" Then
                            tmpSMTPp = c.Substring(14)
                        End If

                        If tmpArr(0).ToUpper = "SMTPWAIT" Then MailWaitTime = CInt(Val(tmpArr(1).Trim))
                        If tmpArr(0).ToUpper = "SMTPSSL" Then
                            ' Only a value of exactly 1 enables SSL; 2 or "yes" leave it off.
                            If Val(tmpArr(1).Trim) <> 1 Then
                                SMTPssl = False
                            Else
                                SMTPssl = True
                            End If
                        End If
                        If tmpArr(0).ToUpper = "MAILBETREFFBERICHT" Then MailBetreffBericht = c.Substring(19).Trim
                        If tmpArr(0).ToUpper = "MAILBETREFFINFO" Then MailBetreffInfo = c.Substring(16).Trim
                        If tmpArr(0).ToUpper = "CRUPW" Then CruPW = tmpArr(1)
                        If tmpArr(0).ToUpper = "FMSFILTERLAND" Then FMSFilterLand = tmpArr(1)
                        If tmpArr(0).ToUpper = "FMSFILTERORG" Then FMSFilterOrg = tmpArr(1)
                        If tmpArr(0).ToUpper = "SENDEFMS" Then SendeFMS = CInt(Val(tmpArr(1)))
                        If tmpArr(0).ToUpper = "LIZENZ" Then LizenzKey = tmpArr(1).Trim
                        If tmpArr(0).ToUpper = "ENDEPW" Then EndPW = tmpArr(1).Trim
                        If tmpArr(0).ToUpper = "DEFAULTREGEX" Then DefaultRegEx = tmpArr(1).Trim

                        ' ToUpper turns "Löschcode" into the same key. Codes shorter than three
                        ' characters are discarded, leaving the empty string.
                        If tmpArr(0).ToUpper = "LÖSCHCODE" Then
                            LoeschCode = tmpArr(1).Trim
                            If LoeschCode.Length < 3 Then LoeschCode = ""
                        End If

                        If tmpArr(0).ToUpper = "SSLCLURL" Then
                            SSLCLURL = c.Substring(9).Trim
                        End If
                        If tmpArr(0).ToUpper = "SSLCLJWTURL" Then
                            SSLCLJWTURL = c.Substring(12).Trim
                        End If

                        If tmpArr(0).ToUpper = "TETRACONTROLSERVERADDR" Then
                            TCServerAdr = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "TETRACONTROLSERVERPORT" Then
                            TCServerPort = CInt(Val(tmpArr(1)))
                        End If
                        If tmpArr(0).ToUpper = "TETRACONTROLSERVERUSER" Then
                            TCServerUserName = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "TETRACONTROLSERVERKEY" Then
                            TCServerKey = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "TETRACONTROLSERVERPASSWORT" Then
                            TCServerPasswort = c.Substring(27).Trim
                        End If
                        If tmpArr(0).ToUpper = "TETRACONTROLSERVERSSL" Then
                            ' Any nonzero number gives True; 0 or non-numeric text gives False.
                            TCServerSSL = Convert.ToBoolean(CInt(Val(tmpArr(1).Trim)))
                        End If

                        If tmpArr(0).ToUpper = "UPSTREAMAAFSERVERADDR" Then
                            UpstreamAAFServerAddr = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "UPSTREAMAAFSERVERPORT" Then
                            UpstreamAAFServerPort = CInt(Val(tmpArr(1)))
                        End If
                        If tmpArr(0).ToUpper = "UPSTREAMAAFSERVERMODE" Then
                            UpstreamAAFServerMode = CInt(Val(tmpArr(1)))
                        End If
                        If tmpArr(0).ToUpper = "UPSTREAMAAFSERVERKRYPT" Then
                            AAFUpstreamServerKey = c.Substring(23).Trim
                        End If
                        If tmpArr(0).ToUpper = "UPSTREAMAAFUID" Then
                            AAFUpstreamUID = c.Substring(15).Trim
                        End If

                        If tmpArr(0).ToUpper = "MASTERSERVERADDR" Then
                            MasterServerAdr = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "MASTERSERVERPORT" Then
                            MasterServerPort = CInt(Val(tmpArr(1)))
                        End If
                        If tmpArr(0).ToUpper = "MASTERSERVERKRYPT" Then
                            MasterServerKey = c.Substring(18).Trim
                        End If
                        If tmpArr(0).ToUpper = "MASTERSERVERUSER" Then
                            MasterServerUserName = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "MASTERSERVERPASSWORT" Then
                            MasterServerPasswort = c.Substring(21).Trim
                        End If
                        If tmpArr(0).ToUpper = "MASTERSERVERGRPRI" Then
                            MasterServerGrPri = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "MASTERSERVERGRRW" Then
                            MasterServerGrRW = tmpArr(1).Trim
                        End If

                        If tmpArr(0).ToUpper = "MASTERSERVERGRRO" Then
                            MasterServerGrRO = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "EDOKUAUTOFILE" Then
                            eDokuAutoFile = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "EDOKUXMLDIR" Then
                            eDokuXMLDir = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "EDOKUAUTOFILEGRPRI" Then
                            eDokuAutoFileGrPri = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "EDOKUAUTOFILEGRRW" Then
                            eDokuAutoFileGrRW = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "EDOKUAUTOFILEGRRO" Then
                            eDokuAutoFileGrRO = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "EDOKUXMLFILEGRPRI" Then
                            eDokuXMLFileGrPri = tmpArr(1).Trim
                        End If
                        If tmpArr(0).ToUpper = "EDOKUXMLFILEGRRW" Then
                            eDokuXMLFileGrRW = tmpArr(1).Trim
                        End If

                        If tmpArr(0).ToUpper = "EDOKUXMLFILEGRRO" Then
                            eDokuXMLFileGrRO = tmpArr(1).Trim
                        End If

                        If tmpArr(0).ToUpper = "DEBUG" Then
                            ' This only ever switches debug mode on; a later reload with DEBUG=0
                            ' does not switch it off.
                            If Val(tmpArr(1).Trim) <> 0 Then DebugMode = True
                        End If

                        If tmpArr(0).ToUpper = "EINSATZEXPORTFILE" Then
                            EinsatzExportFile = tmpArr(1).Trim
                        End If

                        ' "NBXURLn=" is eight characters long, so Substring(8) returns the value
                        ' for slot n and keeps any "=" inside the URL.
                        If tmpArr(0).ToUpper = "NBXURL0" Then NBXURL(0) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "NBXURL1" Then NBXURL(1) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "NBXURL2" Then NBXURL(2) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "NBXURL3" Then NBXURL(3) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "NBXURL4" Then NBXURL(4) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "NBXURL5" Then NBXURL(5) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "NBXURL6" Then NBXURL(6) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "NBXURL7" Then NBXURL(7) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "NBXURL8" Then NBXURL(8) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "NBXURL9" Then NBXURL(9) = c.Substring(8).Trim

                        If tmpArr(0).ToUpper = "UBXURL0" Then UBXURL(0) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "UBXURL1" Then UBXURL(1) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "UBXURL2" Then UBXURL(2) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "UBXURL3" Then UBXURL(3) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "UBXURL4" Then UBXURL(4) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "UBXURL5" Then UBXURL(5) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "UBXURL6" Then UBXURL(6) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "UBXURL7" Then UBXURL(7) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "UBXURL8" Then UBXURL(8) = c.Substring(8).Trim
                        If tmpArr(0).ToUpper = "UBXURL9" Then UBXURL(9) = c.Substring(8).Trim

                        If tmpArr(0).ToUpper = "AKTIONFILE1" Then AktionFile1 = c.Substring(12).Trim
                        If tmpArr(0).ToUpper = "AKTIONFILE2" Then AktionFile2 = c.Substring(12).Trim
                        If tmpArr(0).ToUpper = "AKTIONURL1" Then AktionURL1 = c.Substring(11).Trim
                        If tmpArr(0).ToUpper = "AKTIONURL2" Then AktionURL2 = c.Substring(11).Trim

                        If tmpArr(0).ToUpper = "FEUERSOFTWAREKEY" Then FeuerSoftwareKey = c.Substring(17).Trim
                        If tmpArr(0).ToUpper = "FEUERSOFTWAREURL" Then FeuerSoftwareURL = c.Substring(17).Trim
                        If tmpArr(0).ToUpper = "DIVERAURL" Then DiveraURL = c.Substring(10).Trim

                        ' A non-empty plain key marks the Divera settings for UpdateDiveracfg; the
                        ' encrypted form below is used only when this stays empty.
                        If tmpArr(0).ToUpper = "DIVERAALARMKEY" Then
                            DiveraAlarmKey = c.Substring(15).Trim
                            If DiveraAlarmKey.Length > 0 Then DiveraAlarmError = True
                        End If

                        If tmpArr(0).ToUpper = "DIVERAALARMKEYKRYPT" Then tmpDKS = c.Substring(20)
                        If tmpArr(0).ToUpper = "GETDIVERAALARM" Then
                            GetDiveraAlarm = CInt(Val(tmpArr(1)))
                        End If
                        If tmpArr(0).ToUpper = "GETDIVERADATA" Then
                            GetDiveraData = CInt(Val(tmpArr(1)))
                        End If
                        If tmpArr(0).ToUpper = "SENDDIVERAALARM" Then
                            SendDiveraAlarm = CInt(Val(tmpArr(1)))
                        End If
                        If tmpArr(0).ToUpper = "EMONITOR" Then
                            eMonitorURL = c.Substring(9).Trim
                        End If
                        If tmpArr(0).ToUpper = "XMLINTERVALL" Then
                            ' Configured in seconds and stored in milliseconds. Values from 1 to
                            ' 19 seconds are raised to 21123 ms, while 0 is kept. Example: 10
                            ' gives 10000, which is replaced by 21123; 30 gives 30000 unchanged.
                            XMLIntervall = CInt(Val(tmpArr(1))) * 1000
                            If XMLIntervall < 20000 And XMLIntervall > 0 Then XMLIntervall = 21123
                        End If
                        If tmpArr(0).ToUpper = "XMLINTERVALLAKTIV" Then
                            XMLIntervallAktiv = CInt(Val(tmpArr(1))) * 1000
                            ' Same rule as above, with a floor of 20123 ms.
                            If XMLIntervallAktiv < 20000 And XMLIntervallAktiv > 0 Then XMLIntervallAktiv = 20123
                        End If

                    End If
                End If


            Loop
            ' Closed here, so the file is released before the post-processing and decryption
            ' below.
            sr.Close()
            ' A value containing Delimiter carries group names in front of the URL or key. The
            ' last part becomes the URL, the first two are the Pri and RW groups, and the third
            ' becomes the RO group when there are more than two parts. Example: "A<d>B<d>C<d>K"
            ' gives URL "K" with groups A, B and C; with only three parts, the RO group equals the
            ' URL part. The groups are copied into slot 1 of the eMonitor group arrays.
            If eMonitorURL.Contains(Delimiter) Then
                Dim ID() As String = Split(eMonitorURL, Delimiter)
                eMonitorURL = ID(UBound(ID))
                eMonitor1GrPri = ID(0)
                eMonitor1GrRW = ID(1)
                If (UBound(ID) > 1) Then eMonitor1GrRO = ID(2)
                eMonitorGrPri(1) = eMonitor1GrPri
                eMonitorGrRW(1) = eMonitor1GrRW
                eMonitorGrRO(1) = eMonitor1GrRO
            End If
            ' Values over ten characters without an http prefix are treated as a bare user key and
            ' appended to the fixed eMonitor base address; shorter values are left as they are.
            If eMonitorURL.Length > 10 Then
                If Not eMonitorURL.ToLower.StartsWith("http") Then eMonitorURL = "https://emonitor.example/eMonitor/?userkey=" & eMonitorURL
            End If

            If tmpSMTPp <> "" And SMTPPass = "" Then

                ' Decrypted only when no plain password was given; TrimStart keeps trailing
                ' spaces, unlike the user name below.
                SMTPPass = Decrypt(tmpSMTPp, SMTPKey).TrimStart
            End If

            If tmpSMTPu <> "" And SMTPUser = "" Then

                SMTPUser = Decrypt(tmpSMTPu, SMTPKey).Trim
            End If

            ' The Divera key follows the same precedence, decrypted with DIVERAKey.
            If tmpDKS <> "" And DiveraAlarmKey = "" Then DiveraAlarmKey = Decrypt(tmpDKS, DIVERAKey).Trim
            ' Runs after decryption, so plain and decrypted values are both in place when these
            ' are called.
            If smtppwerror = True Then UpdateSMTPcfg()
            If DiveraAlarmError = True Then UpdateDiveracfg()

            ' This applies when Divera alarm polling is enabled, the key is longer than ten
            ' characters and no XMLINTERVALL was configured. In that case, defaults of 45 s idle
            ' and 33 s active are used, and any configured XMLINTERVALLAKTIV is overwritten.
            If GetDiveraAlarm > 0 And DiveraAlarmKey.Length > 10 And XMLIntervall = 0 Then
                XMLIntervall = 45000
                XMLIntervallAktiv = 33000
            End If

            ' Records the modification time of FileNameConfigFull in FileConfigTime; this path is
            ' used rather than the filename argument.
            Dim zfileinfo As New FileInfo(FileNameConfigFull)
            FileConfigTime = zfileinfo.LastWriteTime

        Catch ex As FileNotFoundException

        Catch ex As Exception
            ' Values parsed before the failure stay in place, and the cleared lists may be only
            ' partly refilled.
            ErrLogWrite("LoadConfig: " & ex.ToString)
            If sr IsNot Nothing Then sr.Close()
        End Try

    End Sub

End Class
