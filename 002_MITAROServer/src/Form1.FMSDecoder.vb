' Keeps a TCP client connection to a status server and turns its CRLF-terminated text lines into
' vehicle status and position updates. TimerCheckConnect drives connecting and reconnecting,
' ConnectToServer opens the socket and starts the read loop, and ReceiveMessage runs on an I/O
' thread and hands each chunk to UpdateHistory on the UI thread through Invoke. UpdateHistory
' splits lines and routes them to ProcCrusaderData or ProcFMS32data, which pass statuses to
' ProcStatusFzg and SetStatus, and GPS text to ProcGPSStatus. The shared field TCl being Nothing
' means disconnected, and every failure path sets it so the next timer tick reconnects.
Imports System.Text
Imports System.Net.Sockets
Imports System.Web.Script.Serialization
Imports System.Globalization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    'AAF Probleme???
    Private Sub TimerCheckConnect_Tick(sender As Object, e As EventArgs) Handles TimerCheckConnect.Tick
        ' Each tick either shuts the timer off when no status server is configured, or re-shows
        ' the labels and reconnects when TCl has been dropped, then keeps the sAAF listener open.
        Try
            ' With no status server configured, the labels are hidden unless a TC server is set,
            ' and the timer disables itself, so nothing restarts it from here.
            If (ServerAdr.Trim = "" Or ServerPort < 1) Then
                If TCServerAdr = "" Or TCServerPort < 1 Then
                    lblStatus1.Text = "Kein Server"
                    lblStatus1.BackColor = Color.FromKnownColor(KnownColor.Control)
                    lblStatus1.Visible = False
                    lblFMSServer.Visible = False
                Else
                    UpdateTCstatus()
                End If
                TimerCheckConnect.Enabled = False
                Exit Sub
            Else
                lblStatus1.Visible = True
                lblFMSServer.Visible = True
            End If

            ' TCl is set to Nothing by every receive, send or connect failure, so this check is
            ' the only reconnect path.
            If TCl Is Nothing Then
                lblStatus1.Text = "Getrennt!"
                lblStatus1.BackColor = Color.Red
                If ServerPort > 1 Then
                    ConnectToServer(ServerAdr, ServerPort)
                Else
                    lblStatus1.Text = "Kein Server"
                    lblStatus1.BackColor = Color.FromKnownColor(KnownColor.Control)
                End If
            Else
                lblStatus1.Text = ServerAdr & ":" & ServerPort.ToString & " > Verbunden"
                lblStatus1.BackColor = Color.Green
            End If

            '***** AAF Errichten ******
            If AAFLocalPort > 0 Then
                ' Runs on every tick, so the listener is reopened whenever it has closed, as long
                ' as a local port is configured.
                If Not sAAF.Open Then
                    sAAF.Listen(AAFLocalPort)
                End If
            End If

        Catch ex As Exception
            ' Errors are only logged, and the timer keeps running, so the next tick retries.
            ErrLogWrite("TimerCheckConnFMS:" & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Does nothing while TCl already exists, so a live or half-open client is never replaced;
    ''' callers must drop it to Nothing first.
    ''' </summary>
    Public Sub ConnectToServer(ByVal IPAddr As String, ByVal Port As Integer)
        If IPAddr.Trim = "" Or Port < 1 Then
            Exit Sub
        End If

        If TCl Is Nothing Then

            TCl = New TcpClient

            Try

                ' Only writes get the 1000 ms timeout; the Connect call below has none of its own.
                TCl.SendTimeout = 1000

                TCl.Connect(IPAddr, Port)

                ' ReDim with an upper bound of ReceiveBufferSize gives one element more than
                ' BeginRead ever fills.
                ReDim DataCl(TCl.ReceiveBufferSize)

                ' Starts the asynchronous read loop; ReceiveMessage re-arms it after each chunk,
                ' so this call is made once per connection.
                TCl.GetStream.BeginRead(DataCl, 0, TCl.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)

                TimerKeepalive.Enabled = True

                '****** Client Passwort - "CruLogin" ********
                If CruPW <> "" Then
                    If TCl.Connected Then
                        ' The password goes out as one ASCII line, "PASS:" plus CruPW plus CRLF,
                        ' straight after connecting and before any other traffic.
                        Dim sToSend As String = "PASS:" & CruPW & vbCrLf
                        Try
                            ' Locks on the stream object, so other writers that lock the same
                            ' stream cannot interleave bytes with the password line.
                            SyncLock TCl.GetStream
                                With TCl.GetStream
                                    Dim encodedData As Byte() = System.Text.Encoding.ASCII.GetBytes(sToSend)
                                    .Write(encodedData, 0, encodedData.Length)
                                End With
                            End SyncLock
                        Catch exp As Exception
                            ' A failed password write drops the client so the next check tick
                            ' reconnects and sends it again; the status stays "Getrennt!".
                            TCl = Nothing
                            Exit Sub
                        End Try
                    End If
                End If
                '*********************************************
                lblStatus1.Text = "Verbunden"
                lblStatus1.BackColor = Color.Green

            Catch ex As Exception
                ' On a failed connect, the retry interval grows by 20000 ms per failure while it
                ' is at most 240000, e.g. 10000, 30000, 50000 and so on; the last step can reach
                ' up to 260000.
                ErrLogWrite("TClConn - getr:" & ex.ToString)
                If TimerCheckConnect.Interval < 240001 And TimerCheckConnect.Enabled Then
                    ' Disabling and re-enabling makes the new interval take effect and restarts
                    ' the countdown from zero.
                    TimerCheckConnect.Enabled = False
                    TimerCheckConnect.Interval += 20000
                    TimerCheckConnect.Enabled = True
                End If


                ' Dropping the half-built client lets the next tick create a fresh TcpClient
                ' instead of reusing the failed one.
                TCl = Nothing
                lblStatus1.Text = "Getrennt!"
                lblStatus1.BackColor = Color.Red
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Completion callback of BeginRead; it always runs off the UI thread, so it touches controls
    ''' only through Invoke.
    ''' </summary>
    Private Sub ReceiveMessage(ByVal ar As IAsyncResult)

        Dim intReceiverBytes As Integer
        Try

            ' Runs on an I/O thread; EndRead returns 0 when the peer closed the connection, and
            ' then the client is dropped so the next TimerCheckConnect tick reconnects.
            intReceiverBytes = Me.TCl.GetStream.EndRead(ar)
            ' A read of zero bytes means the peer closed the stream; the client is released so the
            ' timer reconnects.
            If intReceiverBytes < 1 Then
                TCl.Close()
                TCl = Nothing
                Exit Sub
            End If

            ' Bytes are decoded with Encoding.Default, the same encoding ServerFMSSendData uses;
            ' the chunk can end in the middle of a line, which UpdateHistory buffers.
            Dim strReceiverMessage() As Object = New Object() {(System.Text.Encoding.Default.GetString(DataCl, 0, intReceiverBytes))}

            ' Invoke blocks until UpdateHistory has finished on the UI thread, so the next read
            ' starts only after this chunk is processed and chunks stay in order.
            Me.Invoke(New delUpdateHistory(AddressOf Me.UpdateHistory), strReceiverMessage)
            Me.TCl.GetStream.BeginRead(DataCl, 0, Me.TCl.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
        Catch e As Exception

            ' Any read or Invoke failure, including TCl already being Nothing, drops the client
            ' without logging; reconnecting is left to the timer.
            TCl = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Writes the message bytes as they are, with no line terminator added, so callers must append
    ''' CRLF if the server expects whole lines.
    ''' </summary>
    Public Sub ServerFMSSendData(ByVal Message As String)
        ' ********* Senden der Nachricht an den TC Server  *************

        Try
            If TCl Is Nothing = False Then
                If TCl.Connected Then

                    Dim sendBytes As [Byte]() = System.Text.Encoding.Default.GetBytes(Message)

                    ' Unlike the password write, this write takes no lock on the stream.
                    Me.TCl.GetStream.Write(sendBytes, 0, sendBytes.Length)
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("TClSendData:" & ex.ToString)
            ' A failed write drops the client, which makes the timer reconnect.
            TCl = Nothing
        End Try
    End Sub
    'Report updating History
    Public Sub UpdateHistory(ByVal str As String)

        ' TClReceive carries an unfinished trailing line from one chunk to the next, e.g. "A" &
        ' CRLF & "B" processes "A" and keeps "B", and a later "C" & CRLF completes "BC".
        Try
            TClReceive = TClReceive & str
            Dim Delim As String = vbCrLf
            ' Split returns one trailing empty element when the text ends in CRLF; that element
            ' matches no test below and is ignored.
            Dim TArr() As String = Split(TClReceive, Delim)

            ' Without a final CRLF, the last element is incomplete, so it is kept for the next
            ' call and only the elements before it are processed.
            If Not TClReceive.EndsWith(Delim) Then
                TClReceive = TArr(UBound(TArr))
                For ii As Integer = LBound(TArr) To UBound(TArr) - 1
                    ' The tests are independent, so a line holding the marker and starting with a
                    ' prefix goes to both handlers.
                    If TArr(ii).Contains("#![]!#") Then
                        ProcCrusaderData(TArr(ii))
                    End If
                    If TArr(ii).StartsWith("ZVEI") Then
                        ProcFMS32data(TArr(ii))
                    End If
                    If TArr(ii).StartsWith("FMSTlg") Then
                        ProcFMS32data(TArr(ii))
                    End If
                    If TArr(ii).StartsWith("POC") Then
                        ProcFMS32data(TArr(ii))
                    End If
                Next
            Else
                ' The text ends on a line boundary, so the buffer is emptied and every element is
                ' processed.
                TClReceive = ""
                For ii As Integer = LBound(TArr) To UBound(TArr)
                    If TArr(ii).Contains("#![]!#") Then
                        ProcCrusaderData(TArr(ii))
                    End If

                    If TArr(ii).StartsWith("ZVEI") Then
                        ProcFMS32data(TArr(ii))
                    End If
                    If TArr(ii).StartsWith("FMSTlg") Then
                        ProcFMS32data(TArr(ii))
                    End If
                    If TArr(ii).StartsWith("POC") Then
                        ProcFMS32data(TArr(ii))
                    End If
                Next
            End If



        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only a connected client is closed and cleared; a client that is not Connected is left in
    ''' TCl.
    ''' </summary>
    Private Sub DisconnectFromServer()
        Try
            If TCl Is Nothing Then

            Else

                If TCl.Connected Then

                    ' Close and then Nothing together make TimerCheckConnect treat the link as
                    ' down and reconnect on its next tick.
                    TCl.Close()
                    TCl = Nothing
                    lblStatus1.Text = "Getrennt!"
                    lblStatus1.BackColor = Color.Red
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Parses one tab-separated line whose first field selects the format; lines without a tab are
    ''' ignored.
    ''' </summary>
    Private Sub ProcFMS32data(ByVal SD As String)
        Try
            Dim Fahrzeug As String = ""
            Dim Status As Integer = 0
            Dim KurzText As String = ""
            Dim KurzTextCode As Integer = 0
            Dim LangText As String = ""
            Dim Text As String = ""

            If Not SD.Contains(Chr(9)) Then
                Exit Sub
            End If
            Dim DatArr As String() = Split(SD, Chr(9))
            ' For "ZVEI", only the vehicle field is read, and no status is set.
            If DatArr(0) = "ZVEI" Then
                Fahrzeug = DatArr(1)
            End If
            ' POC lines need at least six fields; the capcode is padded to seven digits, e.g.
            ' "123" gives "0000123".
            If DatArr(0) = "POC" And UBound(DatArr) >= 5 Then
                Dim CapCode As String = Val(DatArr(1)).ToString("0000000")
                Dim Bezeichner = DatArr(2).Trim
                Dim Nachricht As String = DatArr(3).Replace("[EOT]", "").Replace("<NUL>", "")
            End If

            ' FMSTlg lines need at least nine fields; the vehicle identifier is field 1, the
            ' status field 6, and field 8 chooses between status and text.
            If DatArr(0) = "FMSTlg" And UBound(DatArr) >= 8 Then
                Fahrzeug = Trim(DatArr(1))

                ' Only 8-character identifiers are accepted, which matches the organisation and
                ' country filter in ProcStatusFzg.
                If Len(Fahrzeug) <> 8 Then
                    Exit Sub
                End If

                ' Val yields 0 for non-numeric text, and ProcStatusFzg ignores status 0.
                Status = Val(DatArr(6))

                Dim SQ = DatArr(8)
                If SQ = "0" Then
                    KurzTextCode = 0
                Else
                    KurzTextCode = 1
                End If


                ' Field 8 equal to "0" marks a plain status; status 10 instead carries an
                ' 8-character hex GPS text in field 13.
                If KurzTextCode = 0 Then
                    If Status <> 10 Then
                        ProcStatusFzg(Fahrzeug, Status)
                    End If

                    If Status = 10 Then
                        If UBound(DatArr) >= 13 Then
                            KurzText = Trim(DatArr(13))
                        Else
                            KurzText = ""
                        End If
                        ' If Status 10 then  KurzText = Hex4 + Hex4 + "0" - > GPS - Daten abfragen (as Hex code)
                        If KurzText.Length = 8 Then
                            ProcGPSStatus(Fahrzeug, KurzText)
                        End If
                    End If
                Else
                    ' If Status 10 then  KurzText = Hex4 + Hex4 + "0" - > GPS - Daten abfragen (as Hex code)
                    If Status = 10 And UBound(DatArr) >= 13 Then
                        KurzText = Trim(DatArr(13))
                        If Strings.Right(KurzText, 1) = ")" And Len(KurzText) >= 3 Then
                            KurzText = Trim(Strings.Left(KurzText, Len(KurzText) - 3))
                            If Strings.Right(KurzText, 1) = "(" Then
                                KurzText = Trim(Strings.Left(KurzText, Len(KurzText) - 1))
                            End If
                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            ErrLogWrite("ProcFMS32data:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Parses one line whose fields are separated by the "#![]!#" marker; lines starting with
    ''' "#!XX" are skipped.
    ''' </summary>
    Private Sub ProcCrusaderData(ByVal S As String)
        Try

            If Strings.Left(S, 4) = "#!XX" Then
                Exit Sub
            End If

            Dim Fahrzeug As String = ""
            Dim Status As Integer = 0
            Dim KurzText As String = ""
            Dim KurzTextCode As Integer = 0
            Dim LangText As String = ""
            Dim Text As String = ""

            Dim DatArr() = Split(S, "#![]!#")
            ' At least seven fields are needed; field 2 is the vehicle or capcode, and field 3 is
            ' the status or the message type 16 or 17.
            If UBound(DatArr) > 5 Then
                If DatArr(3) = "16" Or DatArr(3) = "17" Then
                    ' POC - Meldung - Nachricht
                    If DatArr(3) = "16" Then
                        '****** Alarmierung *****
                        Fahrzeug = DatArr(2)
                    Else
                        '****** POC *****
                        Dim CapCode As String = DatArr(2).Trim
                        ' A trailing letter A to E on the capcode is split off, e.g. "1234567B"
                        ' leaves "1234567".
                        If InStr("ABCDE", Strings.Right(CapCode, 1)) > 0 Then
                            Dim tzd = Strings.Right(CapCode, 1)
                            CapCode = Strings.Left(CapCode, Len(CapCode) - 1)
                        End If
                        ' Field 6 is shifted to one-based, e.g. "2" gives "3".
                        Dim Bezeichner = CInt(Val(DatArr(6)) + 1).ToString
                        If UBound(DatArr) >= 11 Then
                            Dim Nachricht As String = DatArr(11).Replace("[EOT]", "").Replace("<NUL>", "")
                        End If
                    End If
                Else
                    ' Field 5 equal to "false" marks a plain status; any other value marks a text
                    ' telegram.
                    If DatArr(5) = "false" Then
                        KurzTextCode = 0
                    Else
                        KurzTextCode = 1
                    End If
                    Fahrzeug = DatArr(2)
                    Status = Val(DatArr(3))
                    If KurzTextCode = 0 Then
                        ' Unlike ProcFMS32data, status 10 is passed on here too; ProcStatusFzg
                        ' discards it.
                        ProcStatusFzg(Fahrzeug, Status)

                        ' If Status 10 then  DatArr(11) = "F_GPSINFO :  "0 0, ........."

                        If Status = 10 Then
                            If UBound(DatArr) >= 11 Then
                                If DatArr(11).Contains("F_GPSINFO") Then
                                    ' The prefix is removed and apostrophes become spaces before
                                    ' the text is parsed as the 8-character hex form in
                                    ' ProcGPSStatus.
                                    KurzText = Trim(Replace(DatArr(11), "EGLOF_GPSINFO : ", ""))
                                    If KurzText.Contains("'") Then
                                        KurzText = Replace(KurzText, "'", " ")
                                    End If
                                    ProcGPSStatus(Fahrzeug, KurzText)
                                End If
                            End If
                        End If
                    Else
                        If Status = 10 Then
                            If UBound(DatArr) >= 11 Then
                                ' ";TRN" is rewritten to "&TRN" before the same trailing-bracket
                                ' trimming as in ProcFMS32data.
                                KurzText = Trim(Replace(DatArr(11), ";TRN", "&TRN"))
                                If Strings.Right(KurzText, 1) = ")" And Len(KurzText) >= 3 Then
                                    KurzText = Trim(Strings.Left(KurzText, Len(KurzText) - 3))
                                    If Strings.Right(KurzText, 1) = "(" Then
                                        KurzText = Trim(Strings.Left(KurzText, Len(KurzText) - 1))
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("ProcCruData:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards only statuses 1 to 4 and 6 to 8; 8-character identifiers must also pass the
    ''' organisation filter on character 1 and the country filter on character 2, while other
    ''' lengths pass unfiltered.
    ''' </summary>
    Private Sub ProcStatusFzg(ByVal F As String, ByVal Status As Integer)
        Try
            If F.Length = 8 Then
                If Not FMSFilterOrg.Contains(F.Substring(0, 1)) Then
                    Exit Sub
                End If
                If Not FMSFilterLand.Contains(F.Substring(1, 1)) Then
                    Exit Sub
                End If
            End If


            If (Status > 0 And Status < 5) Or (Status > 5 And Status < 9) Then
                SetStatus(F, Status)
            End If
        Catch ex As Exception
            ErrLogWrite("ProcSFzg:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' A zero X or Y is treated as no fix, so (0, 0) results from Hex2GradN are neither sent nor
    ''' stored.
    ''' </summary>
    Private Sub ProcGPSStatus(ByVal FMS As String, ByVal Location As PointF)
        Try
            If ((AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0) And Location.X <> 0 And Location.Y <> 0) Then
                ' The record is ":FP:", then the identifier, longitude, latitude with six decimals
                ' in en-US format so the decimal point is always ".", and the send time as
                ' DateTime.ToBinary, all separated by Delimiter and encrypted with AAFServerKey.
                sAAF.SendToAllClients(Encrypt(":FP:" & Delimiter & FMS & Delimiter _
                                                      & Location.X.ToString("0.000000", New CultureInfo("en-US")) & Delimiter _
                                                      & Location.Y.ToString("0.000000", New CultureInfo("en-US")) & Delimiter _
                                                      & Now.ToBinary.ToString & Delimiter & vbCrLf, AAFServerKey))
            End If


            If FMScoll.Contains(FMS) And Location.X <> 0 And Location.Y <> 0 Then
                Dim tmpFZG As FahrzeugClass
                tmpFZG = FMScoll.Item(FMS)
                tmpFZG.Position = Location
                tmpFZG.ZeitPosition = Now
                ' Removing and re-adding under the same key stores the updated value and moves the
                ' entry to the end of the Collection's order.
                FMScoll.Remove(FMS)
                FMScoll.Add(tmpFZG, FMS)
            End If

        Catch ex As Exception
            ErrLogWrite("ProcGPSStatusPos:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Parses the hex text with Hex2GradN after the same organisation and country filter as
    ''' ProcStatusFzg, then sends and stores the position the same way as the PointF overload.
    ''' </summary>
    Private Sub ProcGPSStatus(ByVal FMS As String, ByVal KurzText As String)
        Try


            If FMS.Length = 8 Then
                If Not FMSFilterOrg.Contains(FMS.Substring(0, 1)) Then
                    Exit Sub
                End If
                If Not FMSFilterLand.Contains(FMS.Substring(1, 1)) Then
                    Exit Sub
                End If
            End If

            Dim GPSLevel As PointF
            GPSLevel = Hex2GradN(KurzText)

            If ((AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0) And GPSLevel.X <> 0 And GPSLevel.Y <> 0) Then
                sAAF.SendToAllClients(Encrypt(":FP:" & Delimiter & FMS & Delimiter _
                                                      & GPSLevel.X.ToString("0.000000", New CultureInfo("en-US")) & Delimiter _
                                                      & GPSLevel.Y.ToString("0.000000", New CultureInfo("en-US")) & Delimiter _
                                                      & Now.ToBinary.ToString & Delimiter & vbCrLf, AAFServerKey))
            End If

            If FMScoll.Contains(FMS) And GPSLevel.X <> 0 And GPSLevel.Y <> 0 Then
                Dim tmpFZG As FahrzeugClass
                tmpFZG = FMScoll.Item(FMS)
                tmpFZG.Position = GPSLevel
                tmpFZG.ZeitPosition = Now
                FMScoll.Remove(FMS)
                FMScoll.Add(tmpFZG, FMS)
            End If

        Catch ex As Exception
            ErrLogWrite("ProcGPSStatus:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns longitude as X and latitude as Y in degrees, or (0, 0) for every rejected or
    ''' unparsable input.
    ''' </summary>
    Private Function Hex2GradN(ByVal Wert As String) As PointF
        Dim lAbsB As Long
        Dim lAbsL As Long
        Dim bVorzeichen As Boolean

        Dim l As Long
        Dim lWert As Long

        'Für Darstellung Norden / Osten als +,
        'Westen / Süden als - Werte
        'Für Darstellung Norden / Süden als +/-
        'Norden für 90-Abs(Gradzahl) + Minuten/60 Werte
        'und Osten als Gradzahl + Minuten/60!!

        '8Zeichen √

        'Bänder: 
        'Linker: (Hex-Zahl und &HFFFE) * 64 mit zweitem Bandwert addieren/subtrahieren
        'Lat: 0 bis 4194303   (durch &H400000)
        'Long: 0 bis 2097151  (durch &H200000)
        'Rechter Wert: (Hex-Zahl and &H1FFFC) * 16
        'Lat: 0 bis 2097151
        'Long: 0 bis 1048575

        Try
            If Wert.Length <> 8 Then Return New PointF(0, 0)

            ' An all-zero start means no position.
            If Wert.StartsWith("00000") Then Return New PointF(0, 0)

            ' The first four hex digits give the longitude part; Mid from position 4 takes the
            ' last five digits, so digit 4 is shared by both values.
            lWert = Convert.ToInt32(Strings.Left(Wert, 4), 16)

            l = Convert.ToInt32(Mid(Wert, 4), 16)

            ' The two low bits of the second value must both be set as a validity marker, e.g.
            ' "0000F" gives 15, and 15 And 3 is 3.
            If (l And &H3) <> 3 Then Return New PointF(0, 0)

            ' Bit 0 is dropped, and the result is scaled by 64, giving 0 to 4194176.
            lAbsB = (lWert And &HFFFE) * 64
            ' The two low bits and everything above bit 16 are dropped, and the result is scaled
            ' by 16, giving 0 to 2097088.
            lAbsL = (l And &H1FFFC) * 16

            Dim dLong As Long
            Dim dLat As Long

            'Destinct: 
            If (lAbsB < 2097152) Then
                dLong = lAbsB + (GPSOffsetL1 * 4194304)   '   '  4194304(1600000 in HEX) - Longitude
            Else
                dLong = lAbsB + (GPSOffsetL2 * 4194304)
            End If

            If lAbsL < 1048576 Then
                dLat = lAbsL + (GPSOffsetB1 * 2097152)   '   '  2097152(200000 in HEX) - Latitude
            Else
                dLat = lAbsL + (GPSOffsetB2 * 2097152)   '   '  2097152(200000 in HEX) - Latitude
            End If

            ' Millionths of a degree become degrees, stored as Single in PointF.
            Return New PointF(dLong / 1000000, dLat / 1000000)

        Catch ex As Exception
            ' Conversion errors from non-hex digits end up here as no fix.
            Return New PointF(0, 0)
        End Try

    End Function


    'Setzt den Status
    Public Sub SetStatus(ByVal FMS As String, ByVal Status As Integer)
        ' Stamps the status with the current time.
        SetStatus(FMS, Status, Now)
    End Sub

    Public Sub SetStatus(ByVal FMS As String, ByVal Status As Integer, ByVal Zeit As DateTime)

        ' Only statuses 1 to 4 and 6 to 8 are stored; everything else returns before any state
        ' changes.
        If Status < 1 Or Status = 5 Or Status > 8 Then Exit Sub
        Try
            StatusLetzterTimestamp = Now

            ' A 7-digit number between 2000000 and 9000000 that is not itself a key is mapped to
            ' the FMS of the first vehicle listing it as ISSI1, ISSI2 or ISSI3.
            If FMS.Length = 7 Then
                If IsNumber(FMS) Then

                    If Val(FMS) > 2000000 And Val(FMS) < 9000000 Then

                        If Not FMScoll.Contains(FMS) Then

                            For Each F As FahrzeugClass In FMScoll
                                If F.ISSI1 = FMS Or F.ISSI2 = FMS Or F.ISSI3 = FMS Then
                                    FMS = F.FMS
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                End If

            End If


            Dim Fz As Boolean = False
            Dim Fahrzeug As New FahrzeugClass


            'Fahrzeug im Array ?????
            For ii As Integer = LBound(Fzg) To UBound(Fzg)
                If Not Fzg(ii) Is Nothing Then

                    If Fzg(ii).FMS = FMS Then
                        ' A report is applied only when it is strictly newer than the stored
                        ' status time, so late or repeated reports never overwrite a newer status.
                        If Zeit.Subtract(Fzg(ii).ZeitStatus).TotalSeconds > 0 Then

                            Fzg(ii).Status = Status
                            Fzg(ii).ZeitStatus = Zeit
                            If Status = 1 Then
                                Fzg(ii).Status1Zeit = Zeit
                            End If
                            If Status = 2 Then
                                Fzg(ii).Status2Zeit = Zeit
                            End If
                            If Status = 3 Then
                                Fzg(ii).Status3Zeit = Zeit
                            End If
                            If Status = 4 Then
                                Fzg(ii).Status4Zeit = Zeit
                            End If
                            If Status = 6 Then
                                Fzg(ii).Status6Zeit = Zeit
                            End If
                            If Status = 7 Then
                                Fzg(ii).Status7Zeit = Zeit
                            End If
                            If Status = 8 Then
                                Fzg(ii).Status8Zeit = Zeit
                            End If
                            ' Array updates are sent to local clients whenever any are connected,
                            ' but upstream only when SendeFMS is set.
                            If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
                                sAAF.SendToAllClientsFiltered(Encrypt(Fzg(ii).FahrzeugClass2String(Fzg(ii), Delimiter) & vbCrLf, AAFServerKey), Fzg(ii).FMS)
                            End If
                            If SendeFMS > 0 Then
                                UpstreamAAFSendData(Encrypt(Fzg(ii).FahrzeugClass2String(Fzg(ii), Delimiter) & vbCrLf, AAFUpstreamServerKey))
                            End If
                            Fz = True
                            Exit For
                        End If
                    End If

                End If
            Next
            ' Fz ends True when the FMScoll entry is not newer and False after an update; for a
            ' new vehicle it keeps the array result, so the final send happens only when something
            ' changed and was not already sent from the array.
            If FMScoll.Contains(FMS) Then
                Fahrzeug = FMScoll.Item(FMS)
                Fz = True

                If Zeit.Subtract(Fahrzeug.ZeitStatus).TotalSeconds > 0 Then
                    Fz = False
                    Fahrzeug.Status = Status
                    Fahrzeug.ZeitStatus = Zeit
                    If Status = 1 Then
                        Fahrzeug.Status1Zeit = Zeit
                    End If
                    If Status = 2 Then
                        Fahrzeug.Status2Zeit = Zeit
                    End If
                    If Status = 3 Then
                        Fahrzeug.Status3Zeit = Zeit
                    End If
                    If Status = 4 Then
                        Fahrzeug.Status4Zeit = Zeit
                    End If
                    If Status = 6 Then
                        Fahrzeug.Status6Zeit = Zeit
                    End If
                    If Status = 7 Then
                        Fahrzeug.Status7Zeit = Zeit
                    End If
                    If Status = 8 Then
                        Fahrzeug.Status8Zeit = Zeit
                    End If
                    ' Re-adding under the same key stores the updated value in the Collection.
                    FMScoll.Remove(FMS)
                    FMScoll.Add(Fahrzeug, FMS)
                End If
            Else
                ' An unknown identifier gets a fresh record with only its FMS, status and times
                ' set.
                Fahrzeug.FMS = FMS
                Fahrzeug.Status = Status
                Fahrzeug.ZeitStatus = Zeit
                If Status = 1 Then
                    Fahrzeug.Status1Zeit = Zeit
                End If
                If Status = 2 Then
                    Fahrzeug.Status2Zeit = Zeit
                End If
                If Status = 3 Then
                    Fahrzeug.Status3Zeit = Zeit
                End If
                If Status = 4 Then
                    Fahrzeug.Status4Zeit = Zeit
                End If
                If Status = 6 Then
                    Fahrzeug.Status6Zeit = Zeit
                End If
                If Status = 7 Then
                    Fahrzeug.Status7Zeit = Zeit
                End If
                If Status = 8 Then
                    Fahrzeug.Status8Zeit = Zeit
                End If
                FMScoll.Add(Fahrzeug, FMS)


            End If

            If Not Fz And (Status < 5 Or Status = 6 Or Status = 7 Or Status = 8) Then
                ' Here both the local send and the upstream send depend on SendeFMS.
                If SendeFMS > 0 Then
                    If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
                        sAAF.SendToAllClientsFiltered(Encrypt(Fahrzeug.FahrzeugClass2String(Fahrzeug, Delimiter) & vbCrLf, AAFServerKey), Fahrzeug.FMS)
                    End If
                    UpstreamAAFSendData(Encrypt(Fahrzeug.FahrzeugClass2String(Fahrzeug, Delimiter) & vbCrLf, AAFUpstreamServerKey))
                End If
            End If

            ' Persists the table after every accepted status, whether or not it changed.
            SaveFzgStatus()

        Catch ex As Exception
            ErrLogWrite("SetStatus:" & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Stamps the position with the current time and forwards it to the three-argument overload.
    ''' </summary>
    Private Sub SetPositionToAll(ByVal FMS As String, ByVal Location As PointF)
        SetPositionToAll(FMS, Location, Now)
    End Sub

End Class
