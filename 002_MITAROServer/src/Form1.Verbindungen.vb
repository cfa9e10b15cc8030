Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports MITARO_Server.TCPsck
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.AccessControl
Imports System.Web
Imports System.Web.Script
Imports System.Web.Script.Serialization
Imports MITARO_Server.ModGlobals

Partial Public Class Form1
    Inherits System.Windows.Forms.Form



    Private Sub ClientConnectedTCS(ByVal IP As String, ByVal Port As Integer) Handles TCClS.Connected
        ' When the event is raised off the form's thread, the handler calls itself again through
        ' the delegate with the same IP and port via Invoke, and the Else branch does the work on
        ' the form's thread. Nothing happens if the form is already disposed. The other socket
        ' handlers below follow the same pattern.
        If Me.InvokeRequired Then
            Dim d As New delClientConnectedTCS(AddressOf ClientConnectedTCS)
            Dim args() As Object = {IP, Port}
            If Not Me.IsDisposed Then
                Me.Invoke(d, args)
            End If
        Else
            Try
                Dim StringRest As String = "/live.json"
                ' Credentials go into the query string only when user name and password are both
                ' set and the key is shorter than 10 characters. With both set, a 5-character key
                ' gives the query credentials plus the cookie below. A 20-character key gives
                ' plain "/live.json" with only the cookie.
                If TCServerUserName <> "" And TCServerPasswort <> "" And TCServerKey.Length < 10 Then
                    StringRest = "/live.json?user=" + TCServerUserName + "&pw=" + TCServerPasswort
                End If
                ' The User-Agent carries the assembly's major, minor and build numbers joined by
                ' periods.
                Dim Req As String = "GET " & StringRest & " HTTP/1.1" & vbCrLf & "User-Agent: e:LION Server v" & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Build.ToString & vbCrLf
                If TCServerKey <> "" Then Req += "Cookie: UserKey=" & TCServerKey & vbCrLf

                ' These headers turn the GET into a WebSocket upgrade. The request ends with an
                ' empty line (two CRLF in a row), which closes the HTTP header block; without it
                ' the server keeps waiting for more headers.
                Req += "Sec-WebSocket-Version: 13" & vbCrLf & "Sec-WebSocket-Key: 9NjxsMu8zUgv+vz8QjJXaQ==" & vbCrLf & "Connection: keep-alive, Upgrade" & vbCrLf & "Upgrade: websocket" & vbCrLf & vbCrLf

                ' If the connection dropped before this point, nothing is sent. Exceptions while
                ' building or sending the request are swallowed.
                If TCClS.IsConnected Then TCClS.SendData(Req)
            Catch ex As Exception
            End Try
        End If
    End Sub

    'SSL Client

    Private Sub RecDataSSLCl(ByVal Data As String) Handles SSLCl.ReceivedData
        If Me.InvokeRequired Then
            Dim d As New delRecDataSSLCl(AddressOf RecDataSSLCl)
            Dim args() As Object = {Data}
            If Not Me.IsDisposed Then
                Me.Invoke(d, args)
            End If
        Else
            ' Text left over from the previous chunk is put in front and the buffer is emptied. It
            ' is refilled at the end with whatever could not be parsed.
            Data = RecDataOffenSSLCl + Data
            RecDataOffenSSLCl = ""
            ' The server's upgrade answer carries Sec-WebSocket-Accept. Seeing it marks the
            ' WebSocket as open, and only later chunks are parsed as frames; the rest of this
            ' chunk is not parsed.
            If Data.Contains("Sec-WebSocket-Accept:") Then
                SSLCl.WebSocketStarted = True
            Else
                If SSLCl.WebSocketStarted = True Then
                    Dim WSMclass As WSSMsgClass
                    Dim dlength As Integer = Data.Length
                    ' Each pass builds a WSSMsgClass from the front of Data. Frames whose Type is
                    ' neither -1 nor 2 are cut off by PacketLen. The loop ends when a frame's
                    ' PacketLen reaches the length Data had before that pass. Example: 30
                    ' characters holding frames of 10 and 20 are handled in two passes. The first
                    ' cuts 10 and repeats, since 10 < 30. The second sees 20 >= 20 and stops.
                    Do
                        WSMclass = New WSSMsgClass(Data)
                        dlength = Data.Length
                        If WSMclass.Type <> -1 And WSMclass.Type <> 2 Then
                            Data = Data.Substring(WSMclass.PacketLen)
                            ' Text starting with "0{"sid"" is the Engine.IO open packet requested
                            ' in ClientConnectedSSLCl. Its JSON follows the leading "0", which
                            ' TrimStart removes.
                            If WSMclass.Text.StartsWith("0{""sid""") Then
                                Try
                                    ' The timer is stopped first so the new interval counts from
                                    ' now. If deserializing throws, the timer stays stopped.
                                    TimerSSLclient.Stop()
                                    Dim JSONval As String = WSMclass.Text.TrimStart(CChar("0"))
                                    Dim JSS As New System.Web.Script.Serialization.JavaScriptSerializer
                                    Dim SIDJS As Divera_SID = JSS.Deserialize(Of Divera_SID)(JSONval)
                                    ' pingInterval is in milliseconds and is used only when
                                    ' strictly between 10000 and 600000. 25000 is used as it is,
                                    ' while 5000 or 900000 fall back to 25000.
                                    If SIDJS.pingInterval > 10000 And SIDJS.pingInterval < 600000 Then 'Ping Wert 10s-10min
                                        TimerSSLclient.Interval = SIDJS.pingInterval
                                    Else
                                        TimerSSLclient.Interval = 25000
                                    End If

                                    TimerSSLclient.Start()
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Loop Until WSMclass.PacketLen >= dlength

                    ' Unparsed text is kept for the next chunk. Past 32000 characters it is
                    ' dropped, so the buffer cannot keep growing.
                    RecDataOffenSSLCl = Data
                    If RecDataOffenSSLCl.Length > 32000 Then RecDataOffenSSLCl = ""

                End If
            End If
        End If
    End Sub

    Private Sub ClientDisConnectedSSLCl(ByVal Why As String) Handles SSLCl.Disconnected
        If Me.InvokeRequired Then
            Dim d As New delClientDisConnectedSSLCl(AddressOf ClientDisConnectedSSLCl)
            Dim args() As Object = {Why}
            ' On the form's thread this handler does nothing more; the disconnect only crosses
            ' threads here.
            If Not Me.IsDisposed Then
                Me.Invoke(d, args)
            End If
        End If
    End Sub

    Private Sub ClientConnectedSSLCl(ByVal IP As String, ByVal Port As Integer) Handles SSLCl.Connected
        If Me.InvokeRequired Then
            Dim d As New delClientConnectedSSLCl(AddressOf ClientConnectedSSLCl)
            Dim args() As Object = {IP, Port}
            If Not Me.IsDisposed Then
                Me.Invoke(d, args)
            End If
        Else
            Try
                ' EIO=3 and transport=websocket ask the server for Engine.IO protocol version 3
                ' directly over WebSocket.
                Dim StringRest As String = "/socket.io/?EIO=3&transport=websocket"

                Dim Req As String = "GET " & StringRest & " HTTP/1.1" & vbCrLf
                ' Unlike the TCClS request, this one sends a Host header built from SSLCLURL.
                Req += "Host: " & SSLCLURL & vbCrLf
                Req += "Sec-WebSocket-Version: 13" & vbCrLf & "Sec-WebSocket-Key: 9NjxsMu8zUgv+vz8QjJXaQ==" & vbCrLf & "Upgrade: websocket" & vbCrLf & vbCrLf

                If SSLCl.IsConnected Then
                    SSLCl.SendData(Req)
                    My.Application.DoEvents()
                    ' The frame built from JWTdata is sent right after the upgrade request, before
                    ' RecDataSSLCl has seen the Sec-WebSocket-Accept answer. DoEvents only lets
                    ' pending UI messages run in between.
                    SSLCl.SendDataByte(WSSencodeMessage(JWTdata(), 1))
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub

    'Master Server

    Private Sub RecData(ByVal Data As String) Handles MasterCl.ReceivedData
        If Me.InvokeRequired Then
            Dim d As New delRecData(AddressOf RecData)
            Dim args() As Object = {Data}
            Me.Invoke(d, args)
        Else

            ' An empty chunk while a fragment is pending is turned into a bare CRLF. The pending
            ' fragment is then completed and processed as one line.
            If RecDataOffenMasterCl.Trim <> "" And Data = "" Then Data = vbCrLf

            ' Chunks shorter than two characters are neither counted nor buffered.
            ' MasterServerCount counts chunks, not lines.
            If Len(Data) >= 2 Then
                MasterServerCount += 1
                Data = RecDataOffenMasterCl + Data
                RecDataOffenMasterCl = ""
                ' Example: "A" CRLF "B" processes A and keeps "B". A following "C" CRLF then
                ' processes "BC". When the data ends with CRLF, the empty segment after it is
                ' decrypted and passed on too.
                If Data.EndsWith(vbCrLf) Then

                    Dim DataArray() As String = Split(Data, vbCrLf)
                    For i As Integer = LBound(DataArray) To UBound(DataArray)
                        PreProcDataMaster(Decrypt(DataArray(i), MasterServerKey))
                    Next
                Else
                    If Data.Contains(vbCrLf) Then
                        Dim DataArray() As String = Split(Data, vbCrLf)
                        For i As Integer = LBound(DataArray) To UBound(DataArray) - 1
                            PreProcDataMaster(Decrypt(DataArray(i), MasterServerKey))
                        Next
                        RecDataOffenMasterCl = DataArray(UBound(DataArray))
                    Else
                        ' Text with no CRLF at all waits in the buffer for the rest of its line.
                        RecDataOffenMasterCl = Data
                    End If
                End If
                StatusMaster(MasterServerAdr + ":" + MasterServerPort.ToString + " [" + MasterServerCount.ToString + " seit " + MasterClConnectionStart.ToString("dd.MM. HH:mm") + "]")
            End If

        End If
    End Sub

    Private Sub ClientConnected(ByVal IP As String, ByVal Port As Integer) Handles MasterCl.Connected
        If Me.InvokeRequired Then
            Dim d As New delClientConnected(AddressOf ClientConnected)
            Dim args() As Object = {IP, Port}
            Me.Invoke(d, args)
        Else
            Try
                ' The login line starts with the delimiter, so field 0 is empty, field 1 is the
                ' time, field 2 is EigeneID and field 3 is the format "4". PreProcDataMaster reads
                ' the format from that same position. User name and password are joined by
                ' Delimiter2 in the last field.
                Dim Message As String = Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "4" & Delimiter & "+" & Delimiter & MasterServerUserName & Delimiter2 & MasterServerPasswort
                If MasterCl.IsConnected Then
                    MasterCl.SendData(Encrypt(Message, MasterServerKey) + vbCrLf)
                    Sleep(3)
                    ' After the login, each incident in EListe that began less than 48 hours ago
                    ' and has MasterSlaveSync above 0 is sent again through
                    ' SendeEinsatzToMasterServer.
                    For i As Integer = LBound(EListe) To UBound(EListe)
                        If EListe(i) IsNot Nothing Then
                            If Now.Subtract(EListe(i).ZeitBeginn).TotalHours < 48 Then
                                If EListe(i).MasterSlaveSync > 0 Then
                                    SendeEinsatzToMasterServer(EListe(i).EID)
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub SendeEinsatzToMasterServer(ByVal TT As String)
        Try
            Dim EID As String = TT.Trim
            ' TT may be a bare incident ID or a whole delimited line. For a line, the ID is its
            ' first field.
            If TT.Contains(Delimiter) Then
                Dim TTA() As String = TT.Split(Delimiter)
                EID = TTA(0)
            End If

            ' PaketNr gives the row of stored packets for this ID. They are sent in column order,
            ' and sending stops at the first empty column, so packets must sit without gaps from
            ' the first column on. An empty first column sends nothing. Errors are swallowed.
            Dim iP As Integer = PaketNr(EID)
            If Paket(iP, 0) IsNot Nothing Then
                For i As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                    If Paket(iP, i) IsNot Nothing Then
                        MasterCl.SendData(Encrypt(Paket(iP, i), MasterServerKey) + vbCrLf)
                        My.Application.DoEvents()
                        Sleep(1)
                    Else
                        Exit Sub
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub


    Private Sub PreProcDataMaster(ByVal lData As String)
        Dim ret As Integer
        Try
            ' Blank lines, such as the empty segment after a final CRLF, end here, as do lines
            ' without the delimiter.
            If lData.Trim = "" Then Exit Sub
            If DebugMode Then DebugLogWrite("MasterRec: " & lData)
            If Not lData.Contains(Delimiter) Then Exit Sub
            Dim EID As String = ""
            Dim Format As Integer = 0
            Dim DataArray() As String = Split(lData, Delimiter)
            EID = DataArray(0)
            ' The format number is the fourth field, read with Val, so "12abc" gives 12. Lines
            ' with fewer than four fields get format 0 and fall through every branch below.
            If UBound(DataArray) > 2 Then
                Format = CInt(Val(DataArray(3)))
            End If
            If Format = 4 Then
                ' Format 4 carrying UNAUTHORIZED-PLSAUTH makes the server send the same login line
                ' as ClientConnected again.
                If lData.Contains("UNAUTHORIZED-PLSAUTH") Then
                    Dim Message As String = Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "4" & Delimiter & "+" & Delimiter & MasterServerUserName & Delimiter2 & MasterServerPasswort
                    MasterCl.SendData(Encrypt(Message, MasterServerKey) + vbCrLf)
                    Sleep(2)
                End If
            End If

            ' Only formats 10 to 90 and 101 to 899 are handed to ProcData. Formats 91 to 100, 900
            ' and above, and 3 or 4 are not. Example: 95 is neither processed nor forwarded.
            If (Format > 9 And Format < 91) Or (Format > 100 And Format < 900) Then
                ret = ProcData(lData, True, MasterServerGrPri, MasterServerGrRW, MasterServerGrRO, True, "")
                ' The line is forwarded to local clients only when ProcData returns a code in the
                ' same ranges. Code 90 is forwarded but not logged. The groups come from
                ' EinsatzGruppen for the line's incident ID.
                If (ret > 9 And ret < 91) Or (ret > 100 And ret < 900) Then
                    Dim EGruppen As String = EinsatzGruppen(EID)
                    If ret <> 90 Then LogWrite(lData, "")
                    ' The CRLF is added before forwarding so receivers can split on it as RecData
                    ' does.
                    If Not lData.EndsWith(vbCrLf) Then lData += vbCrLf
                    s.SendToAllClients(lData, EGruppen, edServerKey, ret, TCPsck.NetServer.MsgType.Data, "xxx")
                End If
            End If

            ' Monitor lines (format 3) skip ProcData and go straight to the incident's groups. ret
            ' is still 0 here, because the ProcData branch cannot run for format 3.
            If Format = 3 Then 'Monitor
                Dim EGruppen As String = EinsatzGruppen(EID)
                s.SendToAllClients(lData, EGruppen, edServerKey, ret, TCPsck.NetServer.MsgType.Data, "xxx")
            End If
        Catch ex As Exception
            ErrLogWrite("PreProcDataMaster: " + ex.ToString)
        End Try
    End Sub

    Public Sub StartHTTPServer(ByVal prefixes() As String)
        If prefixes Is Nothing OrElse prefixes.Length = 0 Then
            Return
        End If
        Try
            ' The listener is started once and then kept accepting by ListenerCallback, which
            ' queues the next BeginGetContext for each request.
            If Not HttpListener.IsSupported Then Exit Sub
            Dim listener As HttpListener = New HttpListener()
            For Each s As String In prefixes
                listener.Prefixes.Add(s)
            Next
            listener.Start()
            listener.BeginGetContext(New AsyncCallback(AddressOf ListenerCallback), listener)
        Catch ex As Exception
            ErrLogWrite("StartHTTP: " + ex.ToString)
        End Try
    End Sub


    Public Sub StartHTTPServer(ByVal Port As String)
        Try
            ' Val turns "8080" into 8080. "0" or non-numeric text gives a value below 1, and no
            ' listener is started.
            If CInt(Val(Port)) < 1 Then Exit Sub
            If Not HttpListener.IsSupported Then Exit Sub
            Dim listener As HttpListener = New HttpListener()
            ' The * host in the prefix accepts requests for every host name on that port.
            listener.Prefixes.Add("http://*:" + Port.Trim + "/")
            listener.Start()
            listener.BeginGetContext(New AsyncCallback(AddressOf ListenerCallback), listener)
        Catch ex As Exception
            ErrLogWrite("StartHTTP: " + ex.ToString)
        End Try
    End Sub

    Public Sub ListenerCallback(ByVal result As IAsyncResult)
        Try
            Dim listener As HttpListener = CType(result.AsyncState, HttpListener)
            ' Call EndGetContext to complete the asynchronous operation.
            Dim context As HttpListenerContext = listener.EndGetContext(result)
            Dim request As HttpListenerRequest = context.Request
            ' Obtain a response object.
            Dim response As HttpListenerResponse = context.Response
            If DebugMode Then DebugLogWrite("HTTP Req: " + request.RawUrl)
            ' Construct a response.
            Dim responseString As String = "<HTML><BODY>OK</BODY></HTML>"
            Dim buffer() As Byte = System.Text.Encoding.UTF8.GetBytes(responseString)
            ' Get a response stream and write the response to it.
            response.ContentLength64 = buffer.Length
            Dim output As System.IO.Stream = response.OutputStream
            output.Write(buffer, 0, buffer.Length)
            output.Close()
            ' Query the next request
            listener.BeginGetContext(New AsyncCallback(AddressOf ListenerCallback), listener)
            ' Two URL shapes carry a position: /POS with loc=, or any URL with lat=, lon= and
            ' either user= or fms=. ProcHTTPpos runs through Invoke on the form's thread, where
            ' the socket handlers also change FMScoll.
            If (request.RawUrl.StartsWith("/POS&") Or request.RawUrl.StartsWith("/POS?")) And request.RawUrl.ToLower.Contains("loc=") Then
                Me.Invoke(New Action(Of String)(AddressOf ProcHTTPpos), request.RawUrl)
            End If
            If request.RawUrl.ToLower.Contains("lat=") And request.RawUrl.ToLower.Contains("lon=") And (request.RawUrl.ToLower.Contains("user=") Or request.RawUrl.ToLower.Contains("fms=")) Then
                Me.Invoke(New Action(Of String)(AddressOf ProcHTTPpos), request.RawUrl)
            End If
        Catch ex As Exception
            ErrLogWrite("HTTPCallback: " + ex.ToString)
        End Try
    End Sub

    Public Sub ProcHTTPpos(ByVal Req As String)
        Dim PWOK As Boolean = False
        ' With no password configured, every request passes. Otherwise PWOK is set only by a pw
        ' parameter, and the last pw parameter wins.
        If HTTPServerPW = "" Then PWOK = True

        ' These replacements turn the first separator into "&" so the split below yields key=value
        ' pairs. For example, "/POS?loc=1,2&fms=7" becomes "/POS&loc=1,2&fms=7". The leading piece
        ' before the first "&" has no "=" and is skipped.
        If Req.StartsWith("/POS?") Then Req = Req.Replace("/POS?", "/POS&")
        If Req.StartsWith("/?") Then Req = Req.Replace("/?", "/&")
        If Req.StartsWith("/user") Then Req = Req.Replace("/user", "/&user")
        If Req.StartsWith("/fms") Then Req = Req.Replace("/fms", "/&fms")
        If Req.Contains("&") Then
            Dim Reqa() As String = Split(Req, "&")
            Dim FMS As String = ""
            Dim IMEI As String = ""
            Dim Zeit As DateTime = Now
            Dim Loc As PointF = New PointF(0, 0)
            For i As Integer = LBound(Reqa) To UBound(Reqa)
                If Reqa(i).Contains("=") Then
                    Dim Reqb() As String = Split(Reqa(i), "=")
                    ' loc holds "latitude,longitude". The first number goes to Y and the second to
                    ' X, matching lat into Y and lon into X below. Commas are not replaced here
                    ' because they separate the two values.
                    If Reqb(0).ToLower = "loc" Then
                        If Reqb(1).Contains(",") Then
                            Dim Reqc() As String = Split(Reqb(1), ",")
                            Loc.X = Val(Reqc(1))
                            Loc.Y = Val(Reqc(0))
                        End If
                    End If
                    If Reqb(0).ToLower = "pw" And HTTPServerPW <> "" Then
                        If Reqb(1) = HTTPServerPW Then
                            PWOK = True
                        Else
                            PWOK = False
                        End If
                    End If
                    If Reqb(0).ToLower = "fms" Then FMS = Reqb(1).Trim
                    If Reqb(0).ToLower = "user" Then FMS = Reqb(1).Trim
                    If Reqb(0).ToLower = "imei" Then IMEI = Reqb(1).Trim
                    ' Commas in lat and lon become periods, so Val reads "48,1" as 48.1 rather
                    ' than 48.
                    If Reqb(0).ToLower = "lat" Then Loc.Y = Val(Reqb(1).Replace(",", "."))
                    If Reqb(0).ToLower = "lon" Then Loc.X = Val(Reqb(1).Replace(",", "."))
                    ' age is seconds before now, and time is Unix time in seconds (UTC) converted
                    ' to local time. Whichever comes later in the URL wins. Example: age=30 gives
                    ' a position time 30 seconds ago.
                    If Reqb(0).ToLower = "age" Then Zeit = Now.AddSeconds(-Val(Reqb(1)))
                    If Reqb(0).ToLower = "time" Then
                        Zeit = New DateTime(1970, 1, 1, 0, 0, 0, 0).AddSeconds(Val(Reqb(1))).ToLocalTime
                    End If
                End If
            Next
            If PWOK Then
                ' Without fms or user, the IMEI serves as the vehicle key.
                If FMS.Trim = "" Then FMS = IMEI.Trim

                ' After the tag, the relayed :FP: line holds the key, Loc.X, Loc.Y and the time as
                ' DateTime.ToBinary. The en-US format always writes a period and six decimals, so
                ' 11.5 becomes "11.500000". ToBinary lets the receiver restore the exact time.
                If (AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0) And Loc.X <> 0 And Loc.Y <> 0 And FMS.Trim <> "" Then
                    sAAF.SendToAllClients(Encrypt(":FP:" + Delimiter + FMS + Delimiter + Loc.X.ToString("0.000000", New System.Globalization.CultureInfo("en-US")) + Delimiter + Loc.Y.ToString("0.000000", New System.Globalization.CultureInfo("en-US")) + Delimiter + Zeit.ToBinary.ToString + Delimiter + vbCrLf, AAFServerKey))
                End If

                ' A zero X or Y counts as no fix, and the position is dropped. An existing entry
                ' is taken out and re-added with its other fields kept. A new key gets a fresh
                ' FahrzeugClass.
                If Loc.X <> 0 And Loc.Y <> 0 And FMS.Trim <> "" Then
                    Dim Fzg As New FahrzeugClass
                    Fzg.FMS = FMS
                    If FMScoll.Contains(FMS) And Loc.X <> 0 And Loc.Y <> 0 Then
                        Fzg = CType(FMScoll(FMS), FahrzeugClass)
                        FMScoll.Remove(FMS)
                    End If
                    Fzg.Position = Loc
                    Fzg.ZeitPosition = Zeit
                    FMScoll.Add(Fzg, FMS)
                End If
            End If
        End If
    End Sub

    Public Sub StartSSLServerAlt()
        ' This variant needs port, certificate file and password all set, and it calls
        ' StartListening on the calling thread.
        If SSLServerPort > 0 AndAlso Not SSLServerCertFile = "" AndAlso Not SSLServerCertPW = "" Then
            Try
                Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(SSLServerCertFile, SSLServerCertPW)
                SSLs = New TCPsck.SecureTcpServer(SSLServerPort, cert)
                SSLs.StartListening()
            Catch ex As Exception
                ErrLogWrite("StartSSLServer:" + ex.ToString)
            End Try
        End If
    End Sub

    Public Sub StartSSLServer()
        If SSLServerPort > 0 Then
            Try
                If Not IsNothing(SSLs) Then SSLs = Nothing
                ' There are three certificate sources: the configured file with its password, the
                ' file without a password, or, when no file is configured, the certificate
                ' embedded in the application resources. In each case StartListening runs on its
                ' own thread, so this method returns at once. If loading the certificate fails,
                ' the error is logged and no server starts.
                If SSLServerCertFile <> "" Then
                    If SSLServerCertPW <> "" Then
                        Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(SSLServerCertFile, SSLServerCertPW)
                        SSLs = New TCPsck.SecureTcpServer(SSLServerPort, cert)
                        SSLsrvthread = New Thread(Sub()
                                                      SSLs.StartListening()
                                                  End Sub)
                        SSLsrvthread.Start()
                    Else
                        Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(SSLServerCertFile)
                        SSLs = New TCPsck.SecureTcpServer(SSLServerPort, cert)
                        SSLsrvthread = New Thread(Sub()
                                                      SSLs.StartListening()
                                                  End Sub)
                        SSLsrvthread.Start()
                    End If
                Else
                    Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(My.Resources.CERT, "CERT_PASSWORD_PLACEHOLDER")
                    SSLs = New TCPsck.SecureTcpServer(SSLServerPort, cert)
                    SSLsrvthread = New Thread(Sub()
                                                  SSLs.StartListening()
                                              End Sub)
                    SSLsrvthread.Start()
                End If

            Catch ex As Exception
                ErrLogWrite("StartSSLServer:" + ex.ToString)
            End Try
        End If
    End Sub

    Private Sub SSLclCon(ByVal mess As String) Handles SSLs.ClientConnected

    End Sub
End Class
