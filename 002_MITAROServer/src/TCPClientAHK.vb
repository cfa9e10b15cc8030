''' <summary>
''' TCP-Client für Textzeilen und WebSocket-Frames. Ein Zeichen entspricht einem Byte (Latin-1).
''' Connect baut im Hintergrund auf; alle Ereignisse kommen aus dem Empfangs-Thread.
''' </summary>
Public Class TCPClientAHK

    ''' <summary>
    ''' Each event carries one chunk exactly as a single Read returned it, up to 8192 bytes, so one
    ''' event may hold part of a message or several messages; the handler must assemble lines or
    ''' frames itself.
    ''' </summary>
    Public Event ReceivedData(ByVal Data As String)
    Public Event Connected(ByVal IP As String, ByVal Port As Integer)
    Public Event Disconnected(ByVal Why As String)

    ''' <summary>
    ''' This class only resets the flag to False, in Disconnect and when the receive thread ends;
    ''' callers set it and read it to track the WebSocket handshake.
    ''' </summary>
    Public WebSocketStarted As Boolean = False
    ''' <summary>
    ''' Code page 28591 maps each byte 0–255 to the character with the same code, so binary
    ''' WebSocket frames survive the trip through a String in both directions.
    ''' </summary>
    Private Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
    ''' <summary>
    ''' Guards Sock and Strm so that Connect, Disconnect and the receive threads agree on which
    ''' TcpClient is current.
    ''' </summary>
    Private ReadOnly Sperre As New Object
    Private Sock As System.Net.Sockets.TcpClient
    Private Strm As System.IO.Stream

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Stays False while the background connect and the TLS setup in OeffneStream are still
            ' running.
            Return Strm IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Trennt eine bestehende Verbindung und verbindet neu, ohne zu warten.
    ''' </summary>
    Public Sub Connect(ByVal Host As String, ByVal Port As Integer)
        ' Clearing Sock first makes the old receive thread see that its client is stale, so it
        ' ends without raising Disconnected.
        Disconnect()
        Dim c As New System.Net.Sockets.TcpClient
        SyncLock Sperre
            Sock = c
        End SyncLock
        Dim t As New System.Threading.Thread(Sub() Empfang(c, Host, Port))
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Liefert den Datenstrom einer aufgebauten Verbindung (TCPClientSSL: TLS).
    ''' </summary>
    Protected Overridable Function OeffneStream(ByVal c As System.Net.Sockets.TcpClient, ByVal Host As String) As System.IO.Stream
        Return c.GetStream
    End Function

    Private Sub Empfang(ByVal c As System.Net.Sockets.TcpClient, ByVal Host As String, ByVal Port As Integer)
        Dim Why As String = "Verbindung beendet"
        Try
            c.Connect(Host, Port)
            Dim st As System.IO.Stream = OeffneStream(c, Host)
            SyncLock Sperre
                ' A Disconnect or a newer Connect replaced Sock during the connect, so this thread
                ' gives up without raising Connected.
                If Sock IsNot c Then Return
                Strm = st
            End SyncLock
            Dim ep As System.Net.IPEndPoint = CType(c.Client.RemoteEndPoint, System.Net.IPEndPoint)
            RaiseEvent Connected(ep.Address.ToString, ep.Port)
            Dim buf(8191) As Byte
            Do
                Dim n As Integer = st.Read(buf, 0, buf.Length)
                ' A return of 0 means the peer closed the connection.
                If n <= 0 Then Exit Do
                RaiseEvent ReceivedData(Latin1.GetString(buf, 0, n))
            Loop
        Catch ex As Exception
            Why = ex.Message
        End Try
        ' Nur melden, wenn nicht inzwischen lokal getrennt oder neu verbunden wurde
        SyncLock Sperre
            ' The same stale-client check as before: after a local Disconnect or a reconnect, no
            ' Disconnected event is raised for the old client.
            If Sock IsNot c Then Return
            Sock = Nothing
            Strm = Nothing
        End SyncLock
        c.Close()
        ' Reset here so that a reconnect starts with no WebSocket state left over.
        WebSocketStarted = False
        Try
            RaiseEvent Disconnected(Why)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SendData(ByVal Data As String)
        SendDataByte(Latin1.GetBytes(Data))
    End Sub

    Public Sub SendDataByte(ByVal Data As Byte())
        Dim st As System.IO.Stream = Strm
        If st Is Nothing Then Exit Sub
        Try
            ' The lock on the stream keeps concurrent senders from interleaving their bytes.
            SyncLock st
                st.Write(Data, 0, Data.Length)
            End SyncLock
        Catch ex As Exception
            ' Schließen beendet den Empfang, der dann Disconnected meldet
            Strm = Nothing
            Try : Sock.Close() : Catch : End Try
        End Try
    End Sub

    Public Sub Disconnect()
        Dim c As System.Net.Sockets.TcpClient
        SyncLock Sperre
            c = Sock
            Sock = Nothing
            Strm = Nothing
        End SyncLock
        WebSocketStarted = False
        If c IsNot Nothing Then c.Close()
    End Sub

End Class
