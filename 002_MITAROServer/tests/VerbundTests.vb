Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports MITARO_Server
Imports MITARO_Server.ModGlobals

''' <summary>
''' Integration tests that run the server against loopback peers. Gegenstelle acts as the endpoint
''' the server dials out to, either TETRAcontrol or a master, and TestClient connects as an ordinary
''' client. ZweiterServer hosts a full second server as master in its own AppDomain, so its
''' ModGlobals stay apart from those of the server under test. Gegenstelle collects raw bytes on a
''' background thread, and the tests pull lines or WebSocket frames from that shared buffer with
''' Lies and LiesFrame. VerbundHilfe builds hand-made frames and fires the keepalive handler
''' directly. Each test starts its servers, shortens TimerUpstreamConn where it needs the outbound
''' connection soon, and stops everything in Finally blocks.
''' </summary>
Module VerbundHilfe

    ''' <summary>Ein Takt des 55-s-Timers (:KA: an AAF, KEEPALIVE an den Master, Ping an TETRAcontrol).</summary>
    Public Sub Keepalive(Frm As Form1)
        ' Rufe gets the handler name with a Nothing sender and empty event arguments, so a test
        ' fires one tick at once instead of waiting for the timer; callers then read the resulting
        ' KEEPALIVE line or ping frame.
        Rufe(Frm, "TimerKeepalive_Tick", Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Ein unmaskierter WebSocket-Textframe (bis 125 Zeichen, ein Zeichen = ein Byte).</summary>
    Public Function Frame(Text As String) As String
        ' &H81 sets the final-fragment bit plus text opcode 1; the second char is the payload
        ' length with the mask bit clear, which only fits up to 125 chars. "Hallo" gives
        ' ChrW(&H81), ChrW(5), "Hallo", and Gegenstelle.Sende turns each char into one Latin-1
        ' byte.
        Return ChrW(&H81) & ChrW(Text.Length) & Text
    End Function

End Module

''' <summary>
''' Gegenstelle, zu der sich der Server verbindet (FMS-Decoder, TETRAcontrol, Master): nimmt eine
''' Verbindung an und sammelt, was ankommt (ein Zeichen = ein Byte); mit Key verschlüsselte Zeilen.
''' </summary>
Public Class Gegenstelle
    Implements IDisposable
    Private ReadOnly L As TcpListener
    ''' <summary>
    ''' Code page 28591 maps chars 0 to 255 one-to-one onto bytes, so frame headers and length bytes
    ''' survive the trip through strings.
    ''' </summary>
    Private ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
    ''' <summary>
    ''' Set by the accept thread once the server connects; Nothing until then.
    ''' </summary>
    Private Cl As TcpClient
    ''' <summary>
    ''' Received data not yet consumed, shared by the reader thread and Lies/LiesFrame, and only
    ''' touched under SyncLock Me.
    ''' </summary>
    Private Puffer As String = ""
    ''' <summary>
    ''' Non-empty means the encrypted line protocol: Lies decrypts each line before matching, and
    ''' Sende encrypts and appends CRLF.
    ''' </summary>
    Private ReadOnly Key As String

    Public Sub New(Port As Integer, Optional Key As String = "")
        Me.Key = Key
        L = New TcpListener(IPAddress.Loopback, Port)
        ' The listener runs before the test starts the server, so the server's first connect
        ' attempt finds it listening.
        L.Start()
        Dim T As New Threading.Thread(Sub()
                                          Dim B(8191) As Byte, N As Integer
                                          Try
                                              ' Only one connection is accepted. Stopping the
                                              ' listener or closing the client in Dispose ends
                                              ' this thread through the empty Catch.
                                              Cl = L.AcceptTcpClient()
                                              Do
                                                  N = Cl.GetStream.Read(B, 0, B.Length)
                                                  ' Read gives 0 when the server closes the
                                                  ' connection.
                                                  If N <= 0 Then Exit Do
                                                  SyncLock Me
                                                      Puffer &= Latin1.GetString(B, 0, N)
                                                  End SyncLock
                                              Loop
                                          Catch ex As Exception
                                          End Try
                                      End Sub) With {.IsBackground = True}
        T.Start()
    End Sub

    ''' <summary>Die nächste Zeile, die den Text enthält (davor gelesene Zeilen fallen weg); Nothing nach Ablauf.</summary>
    Public Function Lies(Enthaelt As String, Optional Ms As Integer = 5000) As String
        Dim E As String = Nothing
        Warte(Function()
                  SyncLock Me
                      ' Complete CRLF-terminated lines are taken from the front of the buffer; a
                      ' trailing partial line stays until more data arrives.
                      Dim P As Integer = Puffer.IndexOf(vbCrLf)
                      Do While P >= 0
                          Dim Z As String = Puffer.Substring(0, P)
                          Puffer = Puffer.Substring(P + 2)
                          If Key <> "" Then Z = Decrypt(Z, Key)
                          ' A non-matching line is dropped for good; on a match the rest of the
                          ' buffer is kept for the next call. An empty Enthaelt matches any line,
                          ' so Lies("") returns the very next line, empty ones included.
                          If Z.Contains(Enthaelt) Then E = Z : Return True
                          P = Puffer.IndexOf(vbCrLf)
                      Loop
                  End SyncLock
                  Return False
              End Function, Ms)
        ' Nothing when Ms ran out without a matching line.
        Return E
    End Function

    ''' <summary>Der nächste vollständige WebSocket-Frame.</summary>
    Public Function LiesFrame() As WSSMsgClass
        Dim M As WSSMsgClass = Nothing
        Warte(Function()
                  SyncLock Me
                      ' Each attempt parses from the start of the buffer; Type -1 marks an
                      ' incomplete frame, for example a 150-char SDS only partly received, so the
                      ' wait continues.
                      M = New WSSMsgClass(Puffer)
                      If M.Type = -1 Then Return False
                      ' PacketLen chars are cut off so the next call starts at the following
                      ' frame.
                      Puffer = Puffer.Substring(M.PacketLen)
                  End SyncLock
                  Return True
              End Function)
        Return M
    End Function

    Public Sub Sende(Text As String)
        ' With a key each call becomes one encrypted CRLF-terminated line; without one the text
        ' goes out unchanged, so the caller supplies line ends, as the HTTP 101 reply does.
        Dim B() As Byte = Latin1.GetBytes(If(Key = "", Text, Encrypt(Text, Key) & vbCrLf))
        ' Cl exists only after the server connected, so Sende has to follow a Lies or LiesFrame
        ' that saw the connection.
        Cl.GetStream.Write(B, 0, B.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Cl IsNot Nothing Then Cl.Close()
        ' Stopping the listener also ends a still pending accept, whose exception the reader
        ' thread swallows.
        L.Stop()
    End Sub
End Class

''' <summary>
''' Zweite Serverinstanz in einer eigenen AppDomain (eigene ModGlobals) auf dem Testthread; ein Timer
''' des Testthreads pumpt ihre Nachrichten, solange der Test mit Warte wartet.
''' </summary>
Public Class ZweiterServer
    Inherits MarshalByRefObject
    ''' <summary>
    ''' Shared, so only one second server exists at a time; these fields live in the test's domain,
    ''' where Starte and Beende run.
    ''' </summary>
    Private Shared Domaene As AppDomain, Pumpe As Timer
    Private Frm As Form1, Naechster As String = ""

    Public Shared Function Starte(ParamArray Cfg() As String) As ZweiterServer
        Dim Ort As String = GetType(ZweiterServer).Assembly.Location
        ' ApplicationBase is the test assembly's folder so the new domain loads the same
        ' assemblies, with that assembly's .config as its configuration.
        Domaene = AppDomain.CreateDomain("Zweiter", Nothing, New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(Ort), .ConfigurationFile = Ort & ".config"})
        ' Because ZweiterServer is a MarshalByRefObject, Z is a proxy: every later call on it runs
        ' inside the second domain against that domain's ModGlobals.
        Dim Z As ZweiterServer = CType(Domaene.CreateInstanceAndUnwrap(GetType(ZweiterServer).Assembly.FullName, GetType(ZweiterServer).FullName), ZweiterServer)
        Z.Lade(Cfg)
        ' The timer ticks on the test thread only while that thread handles messages; each tick
        ' lets the second server process its pending messages through Pumpen.
        Pumpe = New Timer With {.Interval = 20}
        AddHandler Pumpe.Tick, Sub() Z.Pumpen()
        Pumpe.Start()
        Return Z
    End Function

    Public Shared Sub Beende(Z As ZweiterServer)
        Pumpe.Dispose()
        Z.Schliesse()
        ' Schliesse runs first so the server is shut down inside the domain before the domain and
        ' its globals are discarded.
        AppDomain.Unload(Domaene)
    End Sub

    Public Sub Lade(Cfg() As String)
        Frm = StarteServer(Cfg)
        ' Verbunden is attached to ClientConnected of the NetServer stored under that name, so
        ' FreischaltenNaechste can act on the next connection.
        AddHandler CType(Wert(Frm, "s"), TCPsck.NetServer).ClientConnected, AddressOf Verbunden
    End Sub

    Public Sub Pumpen()
        Application.DoEvents()
    End Sub

    Public Sub Schliesse()
        BeendeServer(Frm)
    End Sub

    ''' <summary>Hinter der Lizenzprüfung: die nächste Verbindung wird wie mit Freischalten angemeldet.</summary>
    Public Sub FreischaltenNaechste(UserPass As String)
        Naechster = UserPass
    End Sub

    Private Sub Verbunden(IPPort As String)
        If Naechster = "" Then Exit Sub
        Freischalten(Frm, IPPort, Naechster)
        ' Naechster is used once: only the next connecting client is unlocked with it, and later
        ' ones go through the normal check.
        Naechster = ""
    End Sub

    ''' <summary>Ein weiterer Benutzer wie aus einer USER-Zeile (StarteServer ersetzt alle USER-Zeilen).</summary>
    Public Sub NeuerBenutzer(Zeile As String)
        ' Runs in the second domain, so only the master's UserList gains the user, not that of the
        ' server under test.
        UserList.Add(New EDokuUserClass(Zeile))
    End Sub

    Public Function Angemeldet() As Integer
        ' Counts clients with AuthLevel above 0 in the second domain's ClColl.
        Return ClColl.Where(Function(c) c.AuthLevel > 0).Count
    End Function

    Public Function HatPaket(Enthaelt As String) As Boolean
        ' Nothing entries are skipped; a single entry must contain the whole text.
        Return Paket.Cast(Of String).Any(Function(z) z IsNot Nothing AndAlso z.Contains(Enthaelt))
    End Function

    Public Function AAFKennungen() As String
        Return String.Join(",", CType(Wert(Frm, "sAAF"), TCPsck.NetServer).ListClients.Cast(Of TCPsck.NetServer.ListClientsEntry).Select(Function(v) v.Username))
    End Function
End Class

''' <summary>TETRAcontrol, Masterserver und TLS-Listener.</summary>
Public Class VerbundTests

    ''' <summary>
    ''' Server mit TETRAcontrol an der Gegenstelle Port (ED-Port Port + 1) nach dem WebSocket-Upgrade
    ''' und ein AAF-Client an Port + 2.
    ''' </summary>
    Private Shared Sub MitTETRAcontrol(Port As Integer, Test As Action(Of Form1, Gegenstelle, TestClient))
        ' TC listens before the server starts, so the server's first dial-out reaches it.
        Using TC As New Gegenstelle(Port)
            Dim Frm = StarteServer("SERVERPORT=" & Port + 1, "AAFLOCALPORT=" & Port + 2, "TETRACONTROLSERVERADDR=127.0.0.1", "TETRACONTROLSERVERPORT=" & Port,
                                   "TETRACONTROLSERVERUSER=u", "TETRACONTROLSERVERPASSWORT=p")
            Try
                ' Makes the server attempt its connection to TC after about 100 ms.
                CType(Wert(Frm, "TimerUpstreamConn"), Timer).Interval = 100
                ' The AAF client connects before the handshake so it receives everything the
                ' server forwards from TETRAcontrol.
                Using A As New TestClient(Port + 2, AAFKey)
                    Assert.NotNull(TC.Lies("GET /live.json?user=u&pw=p HTTP/1.1"))
                    Assert.NotNull(TC.Lies("Upgrade: websocket"))
                    ' Lies("") returns whatever line comes next, so equality with "" proves the
                    ' blank line follows directly after the Upgrade header.
                    Assert.Equal("", TC.Lies("")) ' Leerzeile am Ende der Anfrage
                    ' The placeholder accept value x suffices: the test then only requires
                    ' WebSocketStarted.
                    TC.Sende("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Sec-WebSocket-Accept: x" & vbCrLf & vbCrLf)
                    Assert.True(Warte(Function() Frm.TCCl.WebSocketStarted))
                    Test(Frm, TC, A)
                End Using
            Finally
                BeendeServer(Frm)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TETRAcontrolFunkgeraetSDSHinUndZurueckUndPing()
        MitTETRAcontrol(13260,
            Sub(Frm, TC, A)
                ' Both frames go out in one write, so the server must split two frames out of one
                ' receive.
                TC.Sende(Frame("{""type"":""radio"",""radioID"":1,""GSSI"":""4711"",""GSSIname"":""TMO"",""radioName"":""HLF"",""enaLIP"":true,""mode"":0,""active"":1}") &
                         Frame("{""type"":""sds"",""radioID"":1,""srcSSI"":""1234567"",""text"":""Hallo""}"))
                ' The radio fields arrive joined by ChrW(30) at the end of the :KA: line.
                Assert.EndsWith("|" & String.Join(ChrW(30), {"1", "4711", "TMO", "HLF", "0", "1", "0", "0", "0"}), A.Lies(":KA:|"))
                Assert.Equal(":TC:|SDSIN|1|1234567|Hallo", A.Lies(":TC:|"))
                A.Sende(":TC:|SDS|1|2345678|0|-|-|Antwort")
                Dim F As WSSMsgClass = TC.LiesFrame()
                ' Type 1 is the WebSocket text opcode.
                Assert.Equal(1, F.Type)
                Assert.Contains("""destSSI"":""2345678"",""text"":""Antwort""", F.Text)
                Keepalive(Frm)
                F = TC.LiesFrame()
                ' Type 9 is the WebSocket ping opcode, so the keepalive tick pings TETRAcontrol.
                Assert.Equal(9, F.Type)
            End Sub)
    End Sub

    <Fact>
    Public Sub FramesStatusPositionGespraechGeteiltUndLangeSDSundLIP()
        MitTETRAcontrol(13263,
            Sub(Frm, TC, A)
                ' Zeit als UTC von TETRAcontrol; der Server rechnet sie in Ortszeit um
                Dim T As Date = Now.AddSeconds(-30)
                ' Drops the sub-second part so the expected text with whole seconds matches; for
                ' example 12:00:05.734 becomes 12:00:05.
                T = T.AddTicks(-(T.Ticks Mod TimeSpan.TicksPerSecond))
                ' JSON date form \/Date(n)\/ with n milliseconds since the Unix epoch in UTC.
                Dim Ts As String = """ts"":""\/Date(" & CLng(T.ToUniversalTime.Subtract(New Date(1970, 1, 1)).TotalMilliseconds) & ")\/""}"
                TC.Sende(Frame("{""type"":""status"",""srcSSI"":""3456789"",""status"":""5""," & Ts))
                Dim F As String = Frame("{""type"":""status"",""srcSSI"":""2345678"",""status"":""3""," & Ts)
                ' The frame arrives in two pieces 300 ms apart (Warte with an always-false
                ' condition only waits out the limit), so the server must buffer the first 20
                ' chars.
                TC.Sende(F.Substring(0, 20))
                Warte(Function() False, 300)
                TC.Sende(F.Substring(20))
                Assert.StartsWith(":FZ:|2345678|3|" & T.ToString("dd.MM.yyyy HH:mm:ss") & "|", A.Lies(":FZ:|"))
                ' Ein Binärframe wird übergangen; der Frame danach im selben Paket kommt an.
                TC.Sende(ChrW(&H82) & ChrW(2) & "xy" & Frame("{""type"":""pos"",""srcSSI"":""2345678"",""Lat"":50.2,""Lon"":8.8}"))
                ' Longitude comes before latitude, six decimals each.
                Assert.StartsWith(":FP:|2345678|8.800000|50.200000|", A.Lies(":FP:|"))
                TC.Sende(Frame("{""type"":""call"",""radioID"":2,""ID"":""c1"",""destSSI"":""4711"",""destName"":""TMO"",""srcSSI"":""2345678"",""srcName"":""HLF""}"))
                Assert.StartsWith(":TC:|CALL|2|c1|4711|TMO|2345678|HLF|", A.Lies(":TC:|"))
                ' 150 chars exceed the 125 that fit the 7-bit length, so the server has to use the
                ' extended length field.
                A.Sende(":TC:|SDS|1|2345678|0|-|-|" & New String("x"c, 150))
                Assert.Contains(New String("x"c, 150), TC.LiesFrame().Text)
                A.Sende(":TC:|LIP|1|2345678")
                Assert.Contains("""text"":""LOCATION REPORT REQUEST"",""remark"":"""",""ProtocolID"":10", TC.LiesFrame().Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub MasterSlaveSyncHinterDerLizenzInBeideRichtungen()
        ' The master runs in its own domain so its ModGlobals do not collide with the slave's in
        ' this domain.
        Dim Master = ZweiterServer.Starte("SERVERPORT=13270", "AAFLOCALPORT=13271")
        ' The account the slave's MASTERSERVERUSER and MASTERSERVERPASSWORT settings log in with.
        Master.NeuerBenutzer("slave|slavepw|3|1")
        Dim Frm = StarteServer("SERVERPORT=13272", "AAFLOCALPORT=13273", "MASTERSERVERADDR=127.0.0.1", "MASTERSERVERPORT=13270",
                               "MASTERSERVERKRYPT=" & EDKey, "MASTERSERVERUSER=slave", "MASTERSERVERPASSWORT=slavepw", "MASTERSERVERGRPRI=1")
        Try
            ' The next connection to the master is CM, which becomes admin.
            Master.FreischaltenNaechste("admin" & ChrW(30) & "geheim")
            Using CM As New TestClient(13270, EDKey), CS = Angemeldet(Frm, 13272)
                ' CM is the only logged-in client; the slave has not been unlocked yet.
                Assert.True(Warte(Function() Master.Angemeldet = 1))
                ' Vor der Verbindung angelegt: wird nach der Anmeldung beim Master nachgeschoben
                CS.Sende(Zeile("MS1", "SLAVE1", "11", "Musterstadt"))
                Assert.NotNull(CS.Lies("|11|+|Musterstadt"))
                ' Set before the upstream timer is shortened, so the slave's coming connection is
                ' the one unlocked.
                Master.FreischaltenNaechste("slave" & ChrW(30) & "slavepw")
                CType(Wert(Frm, "TimerUpstreamConn"), Timer).Interval = 100
                ' Ten seconds allow for the connection and for the queued line being passed on.
                Assert.True(Warte(Function() Master.HatPaket("MS1|") AndAlso Master.HatPaket("|11|+|Musterstadt"), 10000))
                Assert.NotNull(CM.Lies("|11|+|Musterstadt"))
                CS.Sende(Zeile("MS1", "SLAVE1", "12", "Hauptstr."))
                Assert.NotNull(CM.Lies("|12|+|Hauptstr."))
                CM.Sende(Zeile("MS1", "MASTER1", "14", "Vom Master"))
                Assert.NotNull(CS.Lies("|14|+|Vom Master"))
            End Using
        Finally
            BeendeServer(Frm)
            ZweiterServer.Beende(Master)
        End Try
    End Sub

    <Fact>
    Public Sub AnmeldungNeuNachPLSAUTHWeiterleitenUndKeepalive()
        ' M plays the master with EDKey line encryption, so its Lies sees plaintext.
        Using M As New Gegenstelle(13280, EDKey)
            Dim Frm = StarteServer("SERVERPORT=13281", "AAFLOCALPORT=13282", "MASTERSERVERADDR=127.0.0.1", "MASTERSERVERPORT=13280",
                                   "MASTERSERVERKRYPT=" & EDKey, "MASTERSERVERUSER=slave", "MASTERSERVERPASSWORT=slavepw", "MASTERSERVERGRPRI=1")
            Try
                CType(Wert(Frm, "TimerUpstreamConn"), Timer).Interval = 100
                Using CS = Angemeldet(Frm, 13281), Fremd As New TestClient(13281, EDKey)
                    ' Type 4 login line with user and password separated by ChrW(30).
                    Assert.EndsWith("|4|+|slave" & ChrW(30) & "slavepw", M.Lies("|4|+|"))
                    M.Sende(Zeile("UNAUTHORIZED", "MASTER", "04", "UNAUTHORIZED-PLSAUTH", "-"))
                    ' After UNAUTHORIZED-PLSAUTH the slave must send the same login again.
                    Assert.EndsWith("|4|+|slave" & ChrW(30) & "slavepw", M.Lies("|4|+|"))
                    ' Vom Master: Zeilen der Typen 10..90 und 3 gehen an die eigenen Clients, MAXCONN nicht
                    M.Sende(Zeile("MS2", "MASTER", "11", "Beispieldorf"))
                    M.Sende(Zeile("MAXCONN", "MASTER", "04", "MAXCONN", "-"))
                    M.Sende(Zeile("MS2", "MASTER", "03", "Liste|2"))
                    Assert.NotNull(CS.Lies("|11|+|Beispieldorf"))
                    ' CS.Lies("") takes the next line as is, so finding the 03 line here shows the
                    ' MAXCONN line was not passed on in between.
                    Assert.Contains("|03|+|Liste", CS.Lies(""))
                    ' Nur angenommene Zeilen gehen an den Master
                    Fremd.Sende(Zeile("MS3", "FREMD", "11", "Nicht angemeldet"))
                    CS.Sende(Zeile("MS4", "SLAVE1", "11", "Angenommen"))
                    ' M.Lies returns the first type-11 line, so ending in Angenommen shows the
                    ' line from the unauthenticated Fremd never reached the master.
                    Assert.EndsWith("|11|+|Angenommen", M.Lies("|11|+|"))
                    Keepalive(Frm)
                    Assert.EndsWith("|99|+|KEEPALIVE", M.Lies("KEEPALIVE"))
                End Using
            Finally
                BeendeServer(Frm)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TLSListenerMitEigenemZertifikatOhneDateiFehlerImLog()
        ' Eigenes Zertifikat (Mono liest PKCS#12 mit 3DES)
        Dim Verz As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "MITAROTest_" & Guid.NewGuid.ToString("N"))).FullName
        For Each A In {"req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -subj /CN=localhost -days 2",
                       "pkcs12 -export -out t.pfx -inkey k.pem -in c.pem -passout pass:pw -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1"}
            ' Waiting matters: the pkcs12 step reads k.pem and c.pem written by the first command.
            Process.Start(New ProcessStartInfo("openssl", A) With {.WorkingDirectory = Verz, .UseShellExecute = False, .RedirectStandardError = True}).WaitForExit()
        Next
        Dim Pfx As String = Path.Combine(Verz, "t.pfx")
        Dim Frm = StarteServer("SERVERPORT=13290", "AAFLOCALPORT=13291", "SSLSERVERPORT=13292", "SSLSERVERCERTFILE=" & Pfx, "SSLSERVERCERTPW=pw")
        Try
            ' A background thread does not keep the test process alive if the listener thread is
            ' still blocked.
            Frm.SSLsrvthread.IsBackground = True
            Dim Verbunden As String = ""
            AddHandler Frm.SSLs.ClientConnected, Sub(m) Verbunden = m
            ' The callback accepts every certificate, since the self-signed one would fail
            ' validation.
            Using Cl As New TcpClient("127.0.0.1", 13292), Ssl As New Net.Security.SslStream(Cl.GetStream, False, Function(a, b, c, d) True)
                Ssl.AuthenticateAsClient("localhost")
                ' ClientConnected reports the client side as IP:port, so Cl's local port
                ' identifies this connection.
                Assert.True(Warte(Function() Verbunden = "127.0.0.1:" & CType(Cl.Client.LocalEndPoint, IPEndPoint).Port))
            End Using
        Finally
            BeendeServer(Frm)
            Directory.Delete(Verz, True)
        End Try
        ' Ohne Zertifikatsdatei: die Ressource CERT fehlt, der Start meldet den Fehler im Log
        Frm = StarteServer("SERVERPORT=13293", "AAFLOCALPORT=13294", "SSLSERVERPORT=13295")
        Try
            ' The first ErrorSrv_ file under the current directory's Logs folder must hold the
            ' StartSSLServer: entry.
            Assert.Contains("StartSSLServer:", File.ReadAllText(Directory.GetFiles("Logs", "ErrorSrv_*")(0)))
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

End Class
