Imports System.Net
Imports MITARO_Server
Imports MITARO_Server.ModGlobals

''' <summary>AAF-Server, FMS-Decoder, Upstream-AAF und HTTP-Positionen.</summary>
Public Class AAFTests

    ''' <summary>
    ''' Formats the current time plus Sek seconds in the way the protocol lines expect; Jetzt(-60)
    ''' is one minute ago.
    ''' </summary>
    Private Shared Function Jetzt(Optional Sek As Integer = 0) As String
        Return Now.AddSeconds(Sek).ToString("dd.MM.yyyy HH:mm:ss")
    End Function

    <Fact>
    Public Sub AAFClientsMeldungenUndStandBeimVerbinden()
        Dim Frm = StarteServer("SERVERPORT=0", "AAFLOCALPORT=13221") ' ohne ED-Port: AAF-Meldungen hängen nur an AAFLOCALPORT
        Try
            ' Lies is used as a wait for a line containing the given text; the tests treat Nothing
            ' as "no such line arrived".
            Using A As New TestClient(13221, AAFKey)
                A.Sende(":FZ:|12345678|3|" & Jetzt())
                Assert.NotNull(A.Lies(":FZ:|12345678|3|"))
                A.Sende(":FP:|12345678|8.5|50.5")
                ' The server sends coordinates back with six decimals: "8.5" arrives as
                ' "8.500000".
                Assert.NotNull(A.Lies(":FP:|12345678|8.500000|50.500000|"))
                A.Sende(":EC:|" & Jetzt() & "|B3|Brand 3|Dachstuhl|Musterstadt|Hauptstr.|1|Hauptstr. 1|50.1|8.7|1|Meier|0123|1|")
                Assert.NotNull(A.Lies(":EC:|"))
                ' The fifth field of the :EC: line ("Dachstuhl") becomes EinsatzAkt.Text.
                Assert.Equal("Dachstuhl", EinsatzAkt.Text)
                ' A client that connects later first receives the stored state: the incident, the
                ' vehicle status and the position.
                Using B As New TestClient(13221, AAFKey)
                    Assert.NotNull(B.Lies(":EC:|"))
                    Assert.NotNull(B.Lies(":FZ:|12345678|3|"))
                    Assert.NotNull(B.Lies(":FP:|12345678|8.500000|"))
                    B.Sende(":FP:|??|600|0")
                    Assert.NotNull(B.Lies(":FP:|12345678|"))
                    ' Triggering the keepalive directly makes the :KA: line appear without waiting
                    ' for the timer.
                    Keepalive(Frm)
                    Assert.NotNull(B.Lies(":KA:|"))
                End Using
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub FilterNachUIDAAFUndStatuszeiten()
        ' The identity "leit" is limited to IDs matching "^1"; the client that sends an unknown
        ' identity gets lines for other IDs too, as the test shows with 92345678.
        Dim Frm = StarteServer("SERVERPORT=13222", "AAFLOCALPORT=13223", "UIDAAF=leit;^1")
        Try
            Using Leit As New TestClient(13223, AAFKey), Fremd As New TestClient(13223, AAFKey), Alle As New TestClient(13223, AAFKey)
                Leit.Sende(":ID:|leit")
                Fremd.Sende(":ID:|unbekannt")
                ' Waits until both :ID: lines have been processed, which shows up as two entries
                ' with a Username.
                Assert.True(Warte(Function() CType(Wert(Frm, "sAAF"), TCPsck.NetServer).ListClients.Cast(Of TCPsck.NetServer.ListClientsEntry).Count(Function(v) v.Username <> "") = 2))
                ' Älter als der gespeicherte Status und Status 5 bleiben ohne Meldung
                Dim T0 As String = Jetzt(), T1 As String = Jetzt(-60)
                ' The sequence: another vehicle; status 3 at T1; status 4 with an older time (no
                ' line); status 5 at T0 (no line); status 2 at T0.
                For Each Z In {"92345678|2|" & T1, "12345678|3|" & T1, "12345678|4|" & Jetzt(-120), "12345678|5|" & T0, "12345678|2|" & T0}
                    Alle.Sende(":FZ:|" & Z)
                Next
                ' Leit's first :FZ: line is the status 3 for 12345678; the line for 92345678 was
                ' filtered out for Leit.
                Assert.StartsWith(":FZ:|12345678|3|" & T1, Leit.Lies(":FZ:|"))
                Dim S2 As String() = Leit.Lies(":FZ:|").Split("|"c)
                ' In the status-2 line, fields 3 and 5 carry T0 and field 6 carries T1, the time
                ' of the earlier status 3.
                Assert.Equal({"12345678", "2", T0, T0, T1}, {S2(1), S2(2), S2(3), S2(5), S2(6)})
                Assert.NotNull(Fremd.Lies(":FZ:|92345678|2|"))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub FMSDecoderStatusUndGPSZumAAFClientUndInDieDatei()
        ' A listener on 13230 plays the decoder; the server is the side that connects to it.
        Using Dec As New Gegenstelle(13230)
            Dim Frm = StarteServer("SERVERPORT=13231", "AAFLOCALPORT=13232", "FMSSERVERADR=127.0.0.1", "FMSSERVERPORT=13230", "CRUPW=fmspw")
            Try
                Dim T As Timer = CType(Wert(Frm, "TimerCheckConnect"), Timer)
                ' A short reconnect interval makes the server connect to the decoder within the
                ' test.
                T.Interval = 100
                ' The first thing the server sends to the decoder is the CRUPW password.
                Assert.NotNull(Dec.Lies("PASS:fmspw"))
                Using A As New TestClient(13232, AAFKey)
                    Assert.True(Warte(Function() CType(Wert(Frm, "sAAF"), TCPsck.NetServer).ClientCount = 1))
                    ' In the tab-separated FMSTlg line, field 1 is the vehicle ID and field 6 the
                    ' status.
                    Dec.Sende("FMSTlg" & vbTab & "12345678" & vbTab & vbTab & vbTab & vbTab & vbTab & "3" & vbTab & vbTab & "0" & vbCrLf)
                    Assert.NotNull(A.Lies(":FZ:|12345678|3|"))
                    ' Status field "10" plus the hexadecimal last field yield the position that
                    ' the FP line below must carry.
                    Dec.Sende(String.Join(vbTab, {"FMSTlg", "12345678", "", "", "", "", "10", "", "0", "", "", "", "", "1301C773"}) & vbCrLf)
                    Assert.NotNull(A.Lies(":FP:|12345678|8.699904|50.099970|"))
                    ' A second line format, with "#![]!#" separators: ID in the third field,
                    ' status in the fourth.
                    Dec.Sende("x#![]!#y#![]!#92345678#![]!#4#![]!#z#![]!#false#![]!#a" & vbCrLf)
                    Assert.NotNull(A.Lies(":FZ:|92345678|4|"))
                    ' Der Decoder schließt die Verbindung: der Server verbindet sich neu und empfängt weiter
                    CType(Wert(Dec, "Cl"), Net.Sockets.TcpClient).Close()
                    Dim L As Net.Sockets.TcpListener = CType(Wert(Dec, "L"), Net.Sockets.TcpListener)
                    ' After the decoder side closes, a pending connection on L shows that the
                    ' server is reconnecting.
                    Assert.True(Warte(Function() L.Pending))
                    Using Neu As Net.Sockets.TcpClient = L.AcceptTcpClient()
                        Dim B() As Byte = Text.Encoding.ASCII.GetBytes("FMSTlg" & vbTab & "12345679" & vbTab & vbTab & vbTab & vbTab & vbTab & "3" & vbTab & vbTab & "0" & vbCrLf)
                        Neu.GetStream.Write(B, 0, B.Length)
                        Assert.NotNull(A.Lies(":FZ:|12345679|3|"))
                    End Using
                End Using
            Finally
                BeendeServer(Frm)
            End Try
            ' Neustart: der Stand kommt aus FzgStatus.mitaro
            LoadFzgStatus()
            Assert.Equal(3, CType(FMScoll("12345678"), FahrzeugClass).Status)
            Assert.Equal(4, CType(FMScoll("92345678"), FahrzeugClass).Status)
            FMScoll.Clear()
        End Using
    End Sub

    <Fact>
    Public Sub UpstreamBekommtIDUndStatusUndPositionenLaufenDurch()
        ' A second server instance acts as the upstream; its UIDAAF accepts the identity "unten"
        ' for IDs starting with 1 or 9.
        Dim Oben = ZweiterServer.Starte("SERVERPORT=13240", "AAFLOCALPORT=13241", "UIDAAF=unten;^[19]")
        Dim Frm = StarteServer("SERVERPORT=0", "AAFLOCALPORT=13243", "UPSTREAMAAFSERVERADDR=127.0.0.1", "UPSTREAMAAFSERVERPORT=13241",
                               "UPSTREAMAAFSERVERMODE=2", "UPSTREAMAAFSERVERKRYPT=" & AAFKey, "UPSTREAMAAFUID=unten")
        Try
            ' A shorter timer makes the connection to the upstream server come up quickly.
            CType(Wert(Frm, "TimerUpstreamConn"), Timer).Interval = 100
            ' AAFKennungen becomes "unten" once the lower server's identification has arrived
            ' upstream.
            Assert.True(Warte(Function() Oben.AAFKennungen = "unten", 10000))
            Using U As New TestClient(13241, AAFKey), D As New TestClient(13243, AAFKey)
                Assert.True(Warte(Function() CType(Wert(Frm, "sAAF"), TCPsck.NetServer).ClientCount = 1))
                ' Status travels up from the lower client, and positions travel down from the
                ' upstream client.
                D.Sende(":FZ:|92345678|3|" & Jetzt())
                Assert.NotNull(U.Lies(":FZ:|92345678|3|"))
                U.Sende(":FP:|12345678|8.5|50.5")
                Assert.NotNull(D.Lies(":FP:|12345678|8.500000|50.500000|"))
            End Using
            ' Der obere Server startet neu und trennt dabei: die Verbindung nach oben wird neu aufgebaut
            ZweiterServer.Beende(Oben)
            Oben = ZweiterServer.Starte("SERVERPORT=13240", "AAFLOCALPORT=13241", "UIDAAF=unten;^[19]")
            Assert.True(Warte(Function() Oben.AAFKennungen = "unten", 10000))
        Finally
            BeendeServer(Frm)
            ZweiterServer.Beende(Oben)
        End Try
    End Sub

    <Fact>
    Public Sub HTTPPositionAlsFPUndFahrzeugposition()
        Dim Frm = StarteServer("SERVERPORT=13250", "AAFLOCALPORT=13251", "HTTPSERVERPORT=13252", "HTTPSERVERPW=pw")
        Try
            Using A As New TestClient(13251, AAFKey), W As New WebClient
                Assert.True(Warte(Function() CType(Wert(Frm, "sAAF"), TCPsck.NetServer).ClientCount = 1))
                ' loc is "lat,lon", while FP and PointF put the longitude first: loc=50.1,8.7
                ' gives 8.700000|50.100000 and PointF(8.7, 50.1).
                Assert.Contains("OK", W.DownloadString("http://127.0.0.1:13252/POS?fms=12345678&loc=50.1,8.7&pw=pw"))
                Assert.StartsWith(":FP:|12345678|8.700000|50.100000|", A.Lies(":FP:|"))
                Assert.Equal(New Drawing.PointF(8.7, 50.1), CType(FMScoll("12345678"), FahrzeugClass).Position)
                ' With a wrong pw the next FP that A reads is the one for Handy1, so this request
                ' produced none.
                W.DownloadString("http://127.0.0.1:13252/POS?fms=92345678&loc=50.1,8.7&pw=falsch")
                W.DownloadString("http://127.0.0.1:13252/?lat=50.2&lon=8.8&user=Handy1&pw=pw&age=120")
                Dim FP() As String = A.Lies(":FP:|").Split("|"c)
                Assert.Equal({":FP:", "Handy1", "8.800000", "50.200000"}, FP.Take(4))
                ' Die Zeit des Fixes (age=120) reist im FP mit.
                Assert.InRange(Date.FromBinary(CLng(FP(4))), Now.AddSeconds(-125), Now.AddSeconds(-115))
                Assert.InRange(CType(FMScoll("Handy1"), FahrzeugClass).ZeitPosition, Now.AddSeconds(-125), Now.AddSeconds(-115))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

End Class
