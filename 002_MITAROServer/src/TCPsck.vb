Namespace TCPsck

    ''' <summary>
    ''' TCP-Server für die Zeilenprotokolle (ED-Clients, AAF). Pro Verbindung ein Empfangspuffer;
    ''' ClientDataReceived liefert je vollständige Zeile "IPPort>Zeile" & vbCrLf. Die Ereignisse
    ''' laufen im Thread, der Listen aufgerufen hat (UI), sonst im Empfangs-Thread.
    ''' </summary>
    Public Class NetServer

        ''' <summary>
        ''' Reports the bound port taken from LocalEndpoint, so a port argument of 0 yields the port
        ''' the system picked.
        ''' </summary>
        Public Event Listening(ByVal port As Integer)
        Public Event Closed()
        Public Event ClientConnected(ByVal mess As String)
        Public Event ClientDisconnected(ByVal mess As String)
        Public Event ClientDataReceived(ByVal data As String)
        Public Event ClientListChange()

        ''' <summary>
        ''' Data = alle berechtigten Clients, Sync = nur Benutzer vom Typ 3 (Master/Slave-Server).
        ''' </summary>
        Public Enum MsgType
            ''' <summary>
            ''' Used in SendeGruppe: Data goes to every recipient with rights of at least 1, Sync
            ''' additionally needs u.Typ = 3.
            ''' </summary>
            Data = 0
            Sync = 3
        End Enum

        Public Class ListClientsEntry
            Public ID As String = ""
            Public Username As String = ""
            Public RegX As String = ""
            ''' <summary>
            ''' Set when the entry is created, which happens right after AcceptSocket.
            ''' </summary>
            Public TimeStampConnect As Date = Now
            Public IPAddress As String = ""
            Public Port As Integer
            ''' <summary>
            ''' The Send calls on this socket are serialised by a lock on the entry itself (see
            ''' Senden).
            ''' </summary>
            Friend Sock As System.Net.Sockets.Socket
            ''' <summary>
            ''' Set only by AuthorizeClient; it gates the sends that take NurAutorisiert and all
            ''' group sends.
            ''' </summary>
            Friend Autorisiert As Boolean = False
        End Class

        Private Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
        Private Lauscher As System.Net.Sockets.TcpListener
        ''' <summary>
        ''' Captured in Listen; when it is Nothing, Melde raises the events directly on the accept
        ''' or receive thread.
        ''' </summary>
        Private Kontext As System.Threading.SynchronizationContext
        ''' <summary>
        ''' Every access locks the list itself, because the accept thread adds entries and each
        ''' receive thread removes its own.
        ''' </summary>
        Private ReadOnly Liste As New List(Of ListClientsEntry)

        Public ReadOnly Property Open As Boolean
            Get
                Return Lauscher IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property ClientCount As Integer
            Get
                SyncLock Liste
                    Return Liste.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Lauscht auf allen Schnittstellen; schlägt das fehl, bleibt Open False.
        ''' </summary>
        Public Sub Listen(ByVal port As Integer)
            ' IPAddress.Any binds all interfaces; the listener is kept only if Start succeeds.
            Dim l As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, port)
            Try
                l.Start()
            Catch ex As Exception
                Exit Sub
            End Try
            ' Captured only after a successful Start, so a failed Listen leaves both Kontext and
            ' Lauscher unchanged.
            Kontext = System.Threading.SynchronizationContext.Current
            Lauscher = l
            Dim t As New System.Threading.Thread(Sub() Annehmen(l))
            t.IsBackground = True
            t.Start()
            RaiseEvent Listening(CType(l.LocalEndpoint, System.Net.IPEndPoint).Port)
        End Sub

        Public Sub Close()
            ' Stopping the listener makes the blocked AcceptSocket throw, which ends Annehmen.
            If Lauscher IsNot Nothing Then Lauscher.Stop()
            Lauscher = Nothing
            ' Runs over a snapshot because the receive threads remove entries concurrently; each
            ' closed socket ends its Empfang, which then raises ClientDisconnected.
            For Each v As ListClientsEntry In ListClients()
                Trennen(v)
            Next
            RaiseEvent Closed()
        End Sub

        Public Function ListClients() As ArrayList
            SyncLock Liste
                ' A copy taken under the lock; the entries in it are the live objects, not copies.
                Return New ArrayList(Liste)
            End SyncLock
        End Function

        ''' <summary>
        ''' Schließt die Verbindung; ClientDisconnected folgt aus dem Empfangs-Thread.
        ''' </summary>
        Public Sub KickClientIPPort(ByVal IPPort As String)
            Dim v As ListClientsEntry = Suche(IPPort)
            If v IsNot Nothing Then Trennen(v)
        End Sub

        Public Sub AuthorizeClient(ByVal IPPort As String, ByVal Username As String)
            Dim v As ListClientsEntry = Suche(IPPort)
            If v Is Nothing Then Exit Sub
            v.Username = Username
            v.Autorisiert = True
        End Sub

        Public Sub SetClientRegEx(ByVal IPPort As String, ByVal Username As String, ByVal RegX As String)
            Dim v As ListClientsEntry = Suche(IPPort)
            If v Is Nothing Then Exit Sub
            v.Username = Username
            v.RegX = RegX
        End Sub

        ''' <summary>
        ''' Sendet unverändert; NurAutorisiert = nur an angemeldete Verbindungen.
        ''' </summary>
        Public Sub SendToClient_byIPPort(ByVal IPPort As String, ByVal Data As String, Optional ByVal NurAutorisiert As Boolean = False)
            Dim v As ListClientsEntry = Suche(IPPort)
            ' A message goes out if the client is authorised, or whenever NurAutorisiert is False.
            If v IsNot Nothing AndAlso (v.Autorisiert Or Not NurAutorisiert) Then Senden(v, Data)
        End Sub

        ''' <summary>
        ''' Sendet unverändert an alle Verbindungen, deren RegX auf die FMS-Kennung passt.
        ''' </summary>
        Public Sub SendToAllClientsFiltered(ByVal Data As String, ByVal Filter As String)
            For Each v As ListClientsEntry In ListClients()
                ' The arguments are Filter as the input and RegX as the pattern: with RegX "^1",
                ' Filter "12345678" matches and "92345678" does not. An empty RegX receives
                ' everything. An invalid pattern makes IsMatch throw out of the loop.
                If v.RegX = "" OrElse System.Text.RegularExpressions.Regex.IsMatch(Filter, v.RegX) Then Senden(v, Data)
            Next
        End Sub

        Public Sub SendToAllClients(ByVal Data As String)
            For Each v As ListClientsEntry In ListClients()
                Senden(v, Data)
            Next
        End Sub

        ''' <summary>
        ''' Verschlüsselt je Empfänger; NurAutorisiert = nur an angemeldete Verbindungen.
        ''' </summary>
        Public Sub SendToAllClients(ByVal Data As String, ByVal NurAutorisiert As Boolean, ByVal Key As String)
            ' The line ending is added once, before the loop; Encrypt is then called again for
            ' each recipient.
            If Not Data.EndsWith(vbCrLf) Then Data &= vbCrLf
            For Each v As ListClientsEntry In ListClients()
                If v.Autorisiert Or Not NurAutorisiert Then Senden(v, Encrypt(Data, Key))
            Next
        End Sub

        ''' <summary>
        ''' An angemeldete Verbindungen mit Rechten an Gruppen ("Pri|$RW|$RO", "" = alle).
        ''' </summary>
        Public Sub SendToAllClients(ByVal Data As String, ByVal Gruppen As String, ByVal Key As String, ByVal Code As Integer, Optional ByVal Typ As MsgType = MsgType.Data, Optional ByVal SkipIPPort As String = "")
            ' Calls the default property of EDokuUserClass with the group string to get the
            ' recipient's rights value.
            SendeGruppe(Data, Key, Code, Typ, SkipIPPort, Function(u As EDokuUserClass) u(Gruppen))
        End Sub

        Public Sub SendToAllClients(ByVal Data As String, ByVal GrPri As String, ByVal GrRW As String, ByVal GrRO As String, ByVal Key As String, ByVal Code As Integer, ByVal Typ As MsgType)
            SendeGruppe(Data, Key, Code, Typ, "", Function(u As EDokuUserClass) u(GrPri, GrRW, GrRO))
        End Sub

        ''' <summary>
        ''' Rechte 0 keine, 1 lesen, 2 schreiben. Code 3 (Einsatzliste): das letzte Feld wird durch
        ''' die Rechte des Empfängers ersetzt.
        ''' </summary>
        Private Sub SendeGruppe(ByVal Data As String, ByVal Key As String, ByVal Code As Integer, ByVal Typ As MsgType, ByVal SkipIPPort As String, ByVal Rechte As Func(Of EDokuUserClass, Integer))
            ' Trailing CR and LF are removed so that the code-3 replacement works on the real last
            ' field; exactly one vbCrLf is appended again per recipient.
            Data = Data.TrimEnd(vbCr, vbLf)
            For Each v As ListClientsEntry In ListClients()
                ' IDs always contain ":", so an empty SkipIPPort never excludes anyone.
                If v.Autorisiert AndAlso v.ID <> SkipIPPort Then
                    Dim u As EDokuUserClass = GetUser(v.Username, True)
                    Dim r As Integer = Rechte(u)
                    ' Or evaluates both sides, but the result is the same: Data messages need only
                    ' r >= 1, Sync messages also need user type 3.
                    If r >= 1 AndAlso (Typ <> MsgType.Sync Or u.Typ = 3) Then
                        Dim Zeile As String = Data
                        ' Keeps everything up to and including the last Delimiter and appends the
                        ' recipient's rights. If Delimiter were "|", "E1|x|0" with r = 2 becomes
                        ' "E1|x|2". Without any Delimiter, LastIndexOf gives -1 and the line
                        ' becomes just "2".
                        If Code = 3 Then Zeile = Data.Substring(0, Data.LastIndexOf(Delimiter) + 1) & r.ToString
                        Senden(v, Encrypt(Zeile & vbCrLf, Key))
                    End If
                End If
            Next
        End Sub

        Private Function Suche(ByVal IPPort As String) As ListClientsEntry
            SyncLock Liste
                ' An exact, case-sensitive match on "IP:Port".
                Return Liste.Find(Function(v) v.ID = IPPort)
            End SyncLock
        End Function

        Private Sub Senden(ByVal v As ListClientsEntry, ByVal Data As String)
            Try
                SyncLock v
                    ' Blocks for at most SendTimeout (5000 ms, set in Annehmen); a timeout or any
                    ' other error ends in Trennen.
                    v.Sock.Send(Latin1.GetBytes(Data))
                End SyncLock
            Catch ex As Exception
                ' Only closes the socket; the client's receive thread then removes the entry and
                ' reports the disconnect.
                Trennen(v)
            End Try
        End Sub

        Private Sub Trennen(ByVal v As ListClientsEntry)
            Try
                ' Shutdown throws on a socket that is already disconnected; the exception is
                ' ignored so that Close still runs.
                v.Sock.Shutdown(System.Net.Sockets.SocketShutdown.Both)
            Catch ex As Exception
            End Try
            v.Sock.Close()
        End Sub

        Private Sub Melde(ByVal a As Action)
            Dim k As System.Threading.SynchronizationContext = Kontext
            Try
                ' Post queues the call to the captured context without waiting, so socket threads
                ' never block on the UI; exceptions are swallowed only when the call runs
                ' directly.
                If k Is Nothing Then a() Else k.Post(Sub(o) a(), Nothing)
            Catch ex As Exception
            End Try
        End Sub

        Private Sub MeldeDaten(ByVal Zeile As String)
            Melde(Sub() RaiseEvent ClientDataReceived(Zeile))
        End Sub

        Private Sub Annehmen(ByVal l As System.Net.Sockets.TcpListener)
            Try
                Do
                    Dim so As System.Net.Sockets.Socket = l.AcceptSocket()
                    ' Limits how long Senden can block on a client that does not read.
                    so.SendTimeout = 5000
                    Dim ep As System.Net.IPEndPoint = CType(so.RemoteEndPoint, System.Net.IPEndPoint)
                    Dim v As New ListClientsEntry With {.Sock = so, .IPAddress = ep.Address.ToString, .Port = ep.Port, .ID = ep.Address.ToString & ":" & ep.Port}
                    SyncLock Liste
                        Liste.Add(v)
                    End SyncLock
                    ' The entry is added to Liste before the events are posted, so handlers can
                    ' already call AuthorizeClient or the send methods for it.
                    Melde(Sub() RaiseEvent ClientConnected(v.ID))
                    Melde(Sub() RaiseEvent ClientListChange())
                    Dim t As New System.Threading.Thread(Sub() Empfang(v))
                    t.IsBackground = True
                    t.Start()
                Loop
            Catch ex As Exception
                ' Close hat den Listener gestoppt
            End Try
        End Sub

        Private Sub Empfang(ByVal v As ListClientsEntry)
            ' Holds the incomplete end of a line across reads.
            Dim Puffer As String = ""
            Dim buf(8191) As Byte
            Try
                Do
                    Dim n As Integer = v.Sock.Receive(buf)
                    If n <= 0 Then Exit Do
                    Puffer &= Latin1.GetString(buf, 0, n)
                    ' Each complete line is reported together with its vbCrLf. Example: Puffer
                    ' "A\r\nB" reports "ID>A\r\n" and keeps "B" for the next read. Bytes without a
                    ' vbCrLf still pending when the connection closes are never reported.
                    Dim p As Integer = Puffer.IndexOf(vbCrLf)
                    Do While p >= 0
                        MeldeDaten(v.ID & ">" & Puffer.Substring(0, p + 2))
                        Puffer = Puffer.Substring(p + 2)
                        p = Puffer.IndexOf(vbCrLf)
                    Loop
                Loop
            Catch ex As Exception
            End Try
            ' Removed before the events run, so ClientCount and ListClients in the handlers no
            ' longer include this client.
            SyncLock Liste
                Liste.Remove(v)
            End SyncLock
            v.Sock.Close()
            Melde(Sub() RaiseEvent ClientDisconnected(v.ID))
            Melde(Sub() RaiseEvent ClientListChange())
        End Sub

    End Class

    ''' <summary>
    ''' TLS-Server: StartListening nimmt blockierend Verbindungen an (eigener Thread) und meldet
    ''' jede Verbindung nach dem TLS-Handshake mit ClientConnected("IP:Port").
    ''' </summary>
    Public Class SecureTcpServer

        Public Event ClientConnected(ByVal mess As String)

        ''' <summary>
        ''' The port the listener opens each time StartListening is called.
        ''' </summary>
        Private ReadOnly Port As Integer
        Private ReadOnly Zertifikat As System.Security.Cryptography.X509Certificates.X509Certificate2

        Public Class ClientClass
            Public IPPort As String = ""
            Public Client As System.Net.Sockets.TcpClient
            Public Stream As System.Net.Security.SslStream
        End Class

        Public Sub New(ByVal Port As Integer, ByVal Zertifikat As System.Security.Cryptography.X509Certificates.X509Certificate2)
            Me.Port = Port
            Me.Zertifikat = Zertifikat
        End Sub

        ''' <summary>
        ''' Blocks forever on the calling thread. Any listener error, such as the port being in use,
        ''' is logged and ends the method.
        ''' </summary>
        Public Sub StartListening()
            Try
                Dim l As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, Port)
                l.Start()
                Do
                    Dim k As New ClientClass With {.Client = l.AcceptTcpClient()}
                    Dim t As New System.Threading.Thread(Sub() Bediene(k))
                    t.IsBackground = True
                    t.Start()
                Loop
            Catch ex As Exception
                ErrLogWrite("SecureTcpServer:" & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' TLS-Handshake, dann hält die Verbindung bis die Gegenseite schließt.
        ''' </summary>
        Private Sub Bediene(ByVal k As ClientClass)
            Try
                ' For an IPv4 peer, the endpoint's ToString gives "IP:Port", the same form that
                ' NetServer uses.
                k.IPPort = k.Client.Client.RemoteEndPoint.ToString
                k.Stream = New System.Net.Security.SslStream(k.Client.GetStream, False)
                ' If the handshake fails, the exception skips the event and the client is closed
                ' below.
                k.Stream.AuthenticateAsServer(Zertifikat)
                ' Raised on this connection's thread, not marshalled to any context.
                RaiseEvent ClientConnected(k.IPPort)
                Dim buf(4095) As Byte
                ' Incoming data is read and thrown away; the loop only keeps the connection open
                ' until Read returns 0 or throws.
                Do While k.Stream.Read(buf, 0, buf.Length) > 0
                Loop
            Catch ex As Exception
            End Try
            k.Client.Close()
        End Sub

    End Class

End Namespace
