Imports System.Net.Sockets
Imports System.Text
Imports System.Web.Script.Serialization
Imports MITARO_Server.TCPsck
Imports Microsoft.Win32


Partial Public Class Form1
    Inherits Form


#Region "AAF Client"
    Private Sub SetPositionToAll(FMS As String, Location As PointF, Zeit As Date)
        If Location.X = 0 Or Location.Y = 0 Then Return
        Try

            Dim SendFP As Boolean = False
            Dim FP As New FahrzeugClass

            If FMScoll.Contains(FMS) Then
                FP = DirectCast(FMScoll(FMS), FahrzeugClass)
                If FP.Position <> Location Then
                    FP.Position = Location
                    FP.ZeitPosition = Zeit
                    SendFP = True
                End If
            Else
                FP.FMS = FMS
                FP.Position = Location
                FP.ZeitPosition = Zeit
                FMScoll.Add(FP, FMS)
                SendFP = True
            End If

            If SendFP = True AndAlso AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 And Location.X <> 0 And Location.Y <> 0 Then
                sAAF.SendToAllClientsFiltered(Encrypt(":FP:" & Delimiter & FMS & Delimiter & Location.X.ToString("0.000000", New System.Globalization.CultureInfo("en-US")) & Delimiter & Location.Y.ToString("0.000000", New System.Globalization.CultureInfo("en-US")) & Delimiter & Zeit.ToBinary.ToString & Delimiter & vbCrLf, AAFServerKey), FMS)
            End If

        Catch ex As Exception
            ErrLogWrite("SetPositionToAll:" & ex.ToString)
        End Try
    End Sub
    Private Sub slisAAF(port As Int32) Handles sAAF.Listening
    End Sub
    Private Sub scloAAF() Handles sAAF.Closed
    End Sub
    Private Sub sconAAF(mess As String) Handles sAAF.ClientConnected
        Try
            Dim DeltaWrite As Int32 = 43200

            Dim ip As String = mess
            sAAF.SetClientRegEx(ip, "", DefaultRegEx)
            Dim TC As String = ""
            For x = 1 To 4
                If TCgeraet(x).Idx > 0 Then
                    TC &= Delimiter & TCgeraet(x).ToString
                End If
            Next
            If TC <> "" Then
                sAAF.SendToClient_byIPPort(ip, Encrypt(":KA:" & Delimiter & Now.ToString(New System.Globalization.CultureInfo("de-DE")) & TC & vbCrLf, AAFServerKey))
            End If
            If EinsatzAkt.Aktiv = 1 And AAFanALLE > 0 Then
                sAAF.SendToClient_byIPPort(ip, Encrypt(EinsatzAkt.EinsatzClass2String(EinsatzAkt, Delimiter) & vbCrLf, AAFServerKey))
            End If
            For Each Fz As FahrzeugClass In FMScoll
                If Fz.FMS.StartsWith("D") Then
                    DeltaWrite = CInt(StatusMaxAlter / 2)
                Else
                    DeltaWrite = StatusMaxAlter
                End If
                If Fz.Status = 2 Or Fz.Status = 6 Then
                    DeltaWrite = 604800
                End If
                If Now.Subtract(Fz.ZeitStatus).TotalSeconds < DeltaWrite Then
                    sAAF.SendToClient_byIPPort(ip, Encrypt(Fz.FahrzeugClass2String(Fz, Delimiter) & vbCrLf, AAFServerKey))
                End If
                If Fz.Position.X <> 0 And Fz.Position.Y <> 0 Then
                    If Now.Subtract(Fz.ZeitPosition).TotalSeconds < PosMaxAlter Then
                        sAAF.SendToClient_byIPPort(ip, Encrypt(Fz.FahrzeugPos2String(Fz, Delimiter) & vbCrLf, AAFServerKey))
                    End If
                End If
            Next
            UpdateClientListView()

        Catch ex As Exception
            ErrLogWrite("AAFClientConnected:" & ex.ToString)
        End Try
    End Sub
    Private Sub sdisAAF(Mess As String) Handles sAAF.ClientDisconnected
    End Sub
    Private Sub sdataAAF(Data As String) Handles sAAF.ClientDataReceived
        Try
            If Data.Contains(">") Then
                Dim DataDecr As String = Decrypt(Data.Substring(InStr(Data, ">")), AAFServerKey)
                Dim ip As String = Data.Substring(0, InStr(Data, ">") - 1)
                If DataDecr.StartsWith(":FP:") Then
                    Dim UID As String = "", XP As Single = 0.0, YP As Single = 0.0
                    Dim a1() As String = Split(DataDecr, Delimiter)
                    If UBound(a1) >= 3 Then
                        UID = a1(1).Trim
                        If UID.Length < 2 Then Exit Sub
                        XP = CSng(Val(a1(2).Replace(",", ".")))
                        YP = CSng(Val(a1(3).Replace(",", ".")))
                        If UID.Contains("?") Then
                            For Each Fz As FahrzeugClass In FMScoll
                                If Fz.Position.X <> 0 And Fz.Position.Y <> 0 And Now.Subtract(Fz.ZeitPosition).TotalSeconds < XP Then
                                    sAAF.SendToClient_byIPPort(ip, Encrypt(Fz.FahrzeugPos2String(Fz, Delimiter) & vbCrLf, AAFServerKey))
                                End If
                            Next
                        Else
                            For i = LBound(Fzg) To UBound(Fzg)
                                If Fzg(i) IsNot Nothing Then
                                    If Fzg(i).FMS = UID Then
                                        Fzg(i).Position.X = XP
                                        Fzg(i).Position.Y = YP
                                        Fzg(i).ZeitPosition = Now
                                        If UBound(a1) >= 4 Then
                                            If Val(a1(4)) <> 0 Then
                                                Fzg(i).ZeitPosition = Date.FromBinary(CLng(Val(a1(4))))
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            If YP > -10 And UID.Trim <> "" Then
                                Dim FP As New FahrzeugClass
                                FP.FMS = UID
                                If FMScoll.Contains(UID) Then
                                    FP = DirectCast(FMScoll(UID), FahrzeugClass)
                                    FMScoll.Remove(UID)
                                End If
                                FP.Position.X = XP
                                FP.Position.Y = YP
                                FP.ZeitPosition = Now
                                If UBound(a1) >= 4 Then
                                    If Val(a1(4)) <> 0 Then
                                        FP.ZeitPosition = Date.FromBinary(CLng(Val(a1(4))))
                                    End If
                                End If
                                FMScoll.Add(FP, UID)
                                If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
                                    sAAF.SendToAllClients(Encrypt(FP.FahrzeugPos2String(FP, Delimiter) & vbCrLf, AAFServerKey))
                                End If
                                If SendeFMS > 0 Then
                                    UpstreamAAFSendData(Encrypt(FP.FahrzeugPos2String(FP, Delimiter) & vbCrLf, AAFUpstreamServerKey))
                                End If
                            End If
                        End If
                    End If
                End If

                If DataDecr.StartsWith(":ID:") Then
                    If DataDecr.Contains(Delimiter) Then
                        Dim UARegEx As String = ""
                        Dim DClRegEx As String = DefaultRegEx
                        UARegEx = Split(DataDecr, Delimiter)(1).Trim
                        If Not dictRegEx.TryGetValue(UARegEx, DClRegEx) Then DClRegEx = DefaultRegEx
                        sAAF.SetClientRegEx(ip, UARegEx, DClRegEx)
                        UpdateClientListView()
                    End If
                End If

                If DataDecr.StartsWith(":FZ:") Then
                    Dim UID As String = ""
                    Dim Stat As Int32 = 0
                    Dim Zeit As Date = Now
                    Dim a1() As String = Split(DataDecr, Delimiter)
                    If UBound(a1) >= 3 Then
                        UID = a1(1).Trim
                        If UID.Length < 2 Then Exit Sub
                        Stat = CInt(Val(a1(2)))
                        Try : Zeit = Date.Parse(a1(3), New System.Globalization.CultureInfo("de-DE")) : Catch ex As Exception : Zeit = Now : End Try
                        SetStatus(UID, Stat, Zeit)
                    End If
                End If

                If DataDecr.StartsWith(":EC:") Then
                    If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
                        sAAF.SendToAllClients(Encrypt(DataDecr, AAFServerKey))
                    End If
                    EinsatzAkt = New EinsatzClass
                    EinsatzAkt.Aktiv = 1
                    EinsatzAkt.Zeit = Now
                    EinsatzAkt = EinsatzAkt.String2EinsatzClass(DataDecr, Delimiter)
                    TimerAutoFileCheck.Interval = XMLIntervallAktiv
                End If
                If DataDecr.StartsWith(":TC:") Then
                    ProcDataAAFTC(DataDecr)
                End If

            End If
        Catch ex As Exception
            ErrLogWrite("AAFClientDataReceived:" & ex.ToString)
        End Try
    End Sub
    Private Sub sclcAAF() Handles sAAF.ClientListChange
        UpdateClientListView()
    End Sub
#End Region

#Region "WSS Client"


    Private Sub slisWSS(port As Int32) Handles WSS.Listening
    End Sub
    Private Sub scloWSS() Handles WSS.Closed
    End Sub
    Private Sub sconWSS(mess As String) Handles WSS.ClientConnected
    End Sub
    Private Sub sdisWSS(Mess As String) Handles WSS.ClientDisconnected
    End Sub
    Private Sub sdataWSS(Data As String) Handles WSS.ClientDataReceived
        Try
            If Data.Contains(">") Then
                Dim ip As String = Data.Substring(0, InStr(Data, ">") - 1)
                Dim mess As String = Data.Substring(InStr(Data, ">"))

                If mess.Contains("Sec-WebSocket-Key:") Then
                    Dim webSocketKey As String = ""
                    Dim h() As String = Split(mess, vbCrLf)
                    For i = LBound(h) To UBound(h)
                        If h(i).StartsWith("Sec-WebSocket-Key:") Then
                            webSocketKey = h(i).Split(":"c)(1).Trim
                        End If
                    Next
                    webSocketKey &= "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"
                    webSocketKey = getSHA1Hash(webSocketKey)
                    Dim strresponse As String = "HTTP/1.1 101 Switching Protocols" & vbCrLf
                    strresponse &= "Upgrade: websocket" & vbCrLf
                    strresponse &= "Connection: Upgrade" & vbCrLf
                    strresponse &= "Sec-WebSocket-Accept: " & webSocketKey & vbCrLf & vbCrLf
                    WSS.SendToClient_byIPPort(ip, strresponse)
                Else
                    Dim MsgWSS As New WSSMsgClass(mess)
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("WSSClientDataReceived:" & ex.ToString)
        End Try
    End Sub

    Private Sub sclcWSS() Handles WSS.ClientListChange
    End Sub

    Public Function getSHA1Hash(strToHash As String) As String
        Dim sha1Obj As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strToHash)

        bytesToHash = sha1Obj.ComputeHash(bytesToHash)

        Return Convert.ToBase64String(bytesToHash)
    End Function

    Public Function WSSencodeMessage(message As String, Optional Type As Integer = 1) As Byte()
        Dim rawData() As Byte = System.Text.Encoding.UTF8.GetBytes(message)
        If Type < 0 Or Type > 15 Then Type = 1
        Dim frameCount As Integer = 0
        Dim frame(10) As Byte
        frame(0) = CByte(128 + Type)

        If rawData.Length <= 125 Then
            frame(1) = CByte(rawData.Length)
            frameCount = 2
        ElseIf rawData.Length >= 126 AndAlso rawData.Length <= 65535 Then
            frame(1) = 126
            Dim len As UInt64 = CULng(rawData.Length)
            frame(2) = CByte(((len >> 8) And 255))
            frame(3) = CByte((len And 255))
            frameCount = 4
        Else
            frame(1) = 127
            Dim len As UInt64 = CULng(rawData.Length)
            frame(2) = CByte(((len >> 56) And 255))
            frame(3) = CByte(((len >> 48) And 255))
            frame(4) = CByte(((len >> 40) And 255))
            frame(5) = CByte(((len >> 32) And 255))
            frame(6) = CByte(((len >> 24) And 255))
            frame(7) = CByte(((len >> 16) And 255))
            frame(8) = CByte(((len >> 8) And 255))
            frame(9) = CByte((len And 255))
            frameCount = 10
        End If

        Dim bLength As Integer = frameCount + rawData.Length

        Dim reply(bLength - 1) As Byte
        Dim res As Integer = 0

        For i As Integer = 0 To frameCount - 1
            reply(res) = frame(i)
            res += 1
        Next

        For i As Integer = 0 To rawData.Length - 1
            reply(res) = rawData(i)
            res += 1
        Next

        Return reply
    End Function
    Public Function WSSencodeMessage(rawData() As Byte, Optional Type As Integer = 1) As Byte()
        If Type < 0 Or Type > 15 Then Type = 1
        Dim frameCount As Integer = 0
        Dim frame(10) As Byte
        frame(0) = CByte(128 + Type)

        If rawData.Length <= 125 Then
            frame(1) = CByte(rawData.Length)
            frameCount = 2
        ElseIf rawData.Length >= 126 AndAlso rawData.Length <= 65535 Then
            frame(1) = 126
            Dim len As UInt64 = CULng(rawData.Length)
            frame(2) = CByte(((len >> 8) And 255))
            frame(3) = CByte((len And 255))
            frameCount = 4
        Else
            frame(1) = 127
            Dim len As UInt64 = CULng(rawData.Length)
            frame(2) = CByte(((len >> 56) And 255))
            frame(3) = CByte(((len >> 48) And 255))
            frame(4) = CByte(((len >> 40) And 255))
            frame(5) = CByte(((len >> 32) And 255))
            frame(6) = CByte(((len >> 24) And 255))
            frame(7) = CByte(((len >> 16) And 255))
            frame(8) = CByte(((len >> 8) And 255))
            frame(9) = CByte((len And 255))
            frameCount = 10
        End If

        Dim bLength As Integer = frameCount + rawData.Length

        Dim reply(bLength - 1) As Byte
        Dim res As Integer = 0

        For i As Integer = 0 To frameCount - 1
            reply(res) = frame(i)
            res += 1
        Next

        For i As Integer = 0 To rawData.Length - 1
            reply(res) = rawData(i)
            res += 1
        Next

        Return reply
    End Function
    Public Function WSSencodePing(message As String) As Byte()
        If message.Length > 100 Then
            message = message.Substring(0, 100)
        End If

        Dim rawData() As Byte = System.Text.Encoding.UTF8.GetBytes(message)
        Dim frame(rawData.Length + 1) As Byte
        frame(0) = CByte(128 + 9)
        frame(1) = CByte(rawData.Length)
        For i As Integer = 0 To rawData.Length - 1
            frame(i + 2) = rawData(i)
        Next

        Return frame
    End Function
#End Region


#Region "MasterServer Client"

#End Region

#Region "TC Client"

#End Region

#Region "TimerCLients"

    Private Sub TimerUpstreamConn_Tick(sender As Object, e As EventArgs) Handles TimerUpstreamConn.Tick
        Try
            If UpstreamAAFServerAddr.Trim <> "" And UpstreamAAFServerPort > 0 Then
                If UpstrTCl Is Nothing Then
                    If UpstreamAAFServerPort > 1 And (UpstreamAAFServerMode > 1 Or (UpstreamAAFServerMode = 1 And UpstreamAAFServerStatus = 0)) Then
                        UpstreamAAFConnectToServer(UpstreamAAFServerAddr, UpstreamAAFServerPort)
                    End If
                Else
                    If UpstreamAAFServerMode = 1 And UpstreamAAFServerStatus > 0 And Now.Subtract(UpstreamAAFServerConnectTime).TotalSeconds > 30 Then
                        UpstreamAAFDisconnectFromServer()
                    End If
                    If UpstreamAAFServerMode > 1 Then
                        If UpstrTCl.Connected = False Then
                            If Now.Subtract(UpstreamAAFServerConnectTime).TotalSeconds > 60 Then
                                If DebugMode Then DebugLogWrite("UpstreamAAF Disconnected. Reconnecting... ")
                                UpstreamAAFDisconnectFromServer()
                                UpstreamAAFConnectToServer(UpstreamAAFServerAddr, UpstreamAAFServerPort)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("UpstrTimerConnFMS:" & ex.ToString)
        End Try
        Try
            If MasterServerAdr <> "" And MasterServerPort > 0 And MasterServerUserName <> "" Then
                If MasterCl Is Nothing Then
                    MasterCl = New TCPClientAHK
                Else
                    If MasterCl.IsConnected = False Then
                        If Now.Subtract(MasterClConnectionStart).TotalSeconds > 60 Then
                            MasterClConnectionStart = Now
                            MasterServerCount = 0
                            MasterCl.Connect(MasterServerAdr, MasterServerPort)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("UpstrTimerConnMasterServer:" & ex.ToString)
        End Try
        Try
            If TCServerAdr <> "" And TCServerPort > 0 Then
                If TCServerSSL = False Then
                    If TCCl Is Nothing Then
                        TCCl = New TCPClientAHK
                    Else
                        If TCCl.IsConnected = False Then
                            If Now.Subtract(TCClConnectionStart).TotalSeconds > 60 Then
                                TCClConnectionStart = Now
                                TCCl.Connect(TCServerAdr, TCServerPort)
                            End If
                        End If
                    End If
                Else
                    If TCClS Is Nothing Then
                        TCClS = New TCPClientSSL
                    Else
                        If TCClS.IsConnected = False Then
                            If Now.Subtract(TCClConnectionStart).TotalSeconds > 60 Then
                                TCClConnectionStart = Now
                                TCClS.Connect(TCServerAdr, TCServerPort)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("UpstrTimerConnTCServer:" & ex.ToString)
        End Try
    End Sub

#End Region


    Public Sub UpstreamAAFConnectCallback(ByVal ar As IAsyncResult)          '  [к-т] Нашему объявленному нами экземпляру необходимо вызвать метод EndConnect, передав IAsyncResult который возвращается из BeginConnect(ВЫШЕ). Это сообщит системе, что она должна завершить подключение.
        Try
            UpstrTCl.EndConnect(ar)
            ReDim UpstrDataCl(UpstrTCl.ReceiveBufferSize)
            UpstrTCl.GetStream.BeginRead(UpstrDataCl, 0, UpstrTCl.ReceiveBufferSize, New AsyncCallback(AddressOf UpstreamAAFReceiveMessage), Nothing)  ' начало считывания с потока
            UpstreamAAFServerConnectTime = Now
            UpstreamAAFServerStatus = 1

            If AAFUpstreamUID <> "" Then
                Dim sUID As String = ":ID:" & Delimiter & AAFUpstreamUID
                UpstreamAAFSendData(Encrypt(sUID & vbCrLf, AAFUpstreamServerKey))
            End If
            StatusUpstrAAF(UpstreamAAFServerAddr & ":" & UpstreamAAFServerPort.ToString & " [" & UpstreamAAFcount.ToString & " seit " & UpstreamAAFServerConnectTime.ToString("dd.MM. HH:mm") & "]")
        Catch ex As Exception
            ErrLogWrite("UpstrTClConn - getr2:" & ex.ToString)
            StatusUpstrAAF("Verbindungsfehler! " & UpstreamAAFServerAddr & ":" & UpstreamAAFServerPort.ToString & " [" & Now.ToString("dd.MM. HH:mm") & "]")
            UpstrTCl.Close()
            UpstrTCl = Nothing
        End Try
    End Sub

    Public Sub UpstreamAAFConnectToServer(IPAddr As String, Port As Int32)
        If IPAddr.Trim = "" Or Port < 1 Or Port > 65533 Then Exit Sub
        UpstreamAAFcount = 0
        If UpstrTCl Is Nothing Then
            UpstrTCl = New TcpClient                                                                                                        ' Инициализируем новый объект TCP-клиент
            Try
                UpstrTCl.SendTimeout = 1000
                StatusUpstrAAF("Verbinde zu " & UpstreamAAFServerAddr & ":" & UpstreamAAFServerPort.ToString & " [" & Now.ToString("dd.MM. HH:mm") & "]")
                UpstrTCl.BeginConnect(IPAddr, Port, New AsyncCallback(AddressOf UpstreamAAFConnectCallback), UpstrTCl)                      ' начало асинхронной и попытка соедениться с сервером
            Catch ex As Exception
                ErrLogWrite("UpstrTClConn - getr:" & ex.ToString)
                StatusUpstrAAF("Verbindungsfehler! " & UpstreamAAFServerAddr & ":" & UpstreamAAFServerPort.ToString & " [" & Now.ToString("dd.MM. HH:mm") & "]")
                UpstrTCl = Nothing
            End Try
        End If
    End Sub
    Public Sub UpstreamAAFSendData(Message As String)
        Try
            If UpstrTCl IsNot Nothing Then
                If UpstrTCl.Connected Then
                    Dim ByteMessage() As Byte = System.Text.Encoding.Default.GetBytes(Message)                                                        ' Инициализируем новый массив и конвертируем сообщение клиента в принимаемый серверным приложением формат
                    UpstrTCl.GetStream.Write(ByteMessage, 0, ByteMessage.Length)                                                                      ' Отправка текстового сообщения серверу
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("UpstrTClSendData:" & ex.ToString)
            UpstreamAAFDisconnectFromServer()
        End Try
    End Sub
    Private Sub UpstreamAAFReceiveMessage(ByVal ar As IAsyncResult)
        Try
            Dim bytesRead As Int32 = UpstrTCl.GetStream.EndRead(ar)
            If bytesRead < 1 Then
                UpstreamAAFDisconnectFromServer()
                Exit Sub
            End If
            Me.Invoke(New delUpstreamAAFUpdateHistory(AddressOf UpstreamAAFUpdateHistory), System.Text.Encoding.Default.GetString(UpstrDataCl, 0, bytesRead))
            UpstrTCl.GetStream.BeginRead(UpstrDataCl, 0, UpstrTCl.ReceiveBufferSize, New AsyncCallback(AddressOf UpstreamAAFReceiveMessage), Nothing)              ' начинаем считывание с потока дальше
        Catch ex As Exception
            UpstrTCl = Nothing
        End Try
    End Sub

End Class
