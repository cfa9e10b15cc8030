Imports System.Collections.Concurrent
Imports System.Threading
Imports MITARO_Server
Imports MITARO_Server.TCPsck

' Allein laufen lassen: der Gruppentest ergänzt die gemeinsame UserList, die der Start des Formulars neu lädt
<CollectionDefinition("Netzwerk", DisableParallelization:=True)>
Public Class NetzwerkSammlung
End Class

''' <summary>
''' Tests the TCP server and WebSocket frame parsing over loopback sockets. StarteServer opens a
''' NetServer on a port the system picks and feeds its connect and data events into blocking queues.
''' Empfaenger collects whatever a TCPClientAHK receives, and Nimm takes one queued event or fails
''' after five seconds. Each socket test must read the new client's ID from the connect queue first,
''' because received lines and sends are addressed by that ID.
''' </summary>
<Collection("Netzwerk")>
Public Class NetzwerkTests

    ''' <summary>
    ''' Server auf einem freien Port; ohne SynchronizationContext kommen die Ereignisse direkt.
    ''' </summary>
    Private Shared Function StarteServer(Verbunden As BlockingCollection(Of String), Daten As BlockingCollection(Of String), ByRef Port As Integer) As NetServer
        SynchronizationContext.SetSynchronizationContext(Nothing)
        Dim Srv As New NetServer, P As Integer = 0
        AddHandler Srv.Listening, Sub(x) P = x
        AddHandler Srv.ClientConnected, Sub(m) Verbunden.Add(m)
        AddHandler Srv.ClientDataReceived, Sub(d) Daten.Add(d)
        ' Port 0 lets the system choose a free port, and the Listening handler stores it in P. P
        ' is read only after Listen returns, so the event must have fired by then.
        Srv.Listen(0)
        Assert.True(Srv.Open)
        Port = P
        Return Srv
    End Function

    Private Class Empfaenger
        Public WithEvents Cl As New TCPClientAHK
        Public Text As String = ""
        Public ReadOnly Fertig As New ManualResetEventSlim
        Public ReadOnly Verbunden As New ManualResetEventSlim
        Private Sub Rec(Data As String) Handles Cl.ReceivedData
            Text &= Data
            ' Data may arrive in pieces, so the text is accumulated. Completion is signalled only
            ' once the final ENDE line has arrived in full.
            If Text.EndsWith("ENDE" & vbCrLf) Then Fertig.Set()
        End Sub
        Private Sub Con(IP As String, Port As Integer) Handles Cl.Connected
            Verbunden.Set()
        End Sub
    End Class

    Private Shared Function Nimm(Q As BlockingCollection(Of String)) As String
        Dim S As String = Nothing
        Assert.True(Q.TryTake(S, 5000))
        Return S
    End Function

    <Fact>
    Public Sub ZeilenWerdenAusTeilstueckenZusammengesetztUndEinzelnGemeldet()
        Dim Verbunden As New BlockingCollection(Of String), Daten As New BlockingCollection(Of String)
        Dim Port As Integer, Srv As NetServer = StarteServer(Verbunden, Daten, Port)
        Dim E As New Empfaenger
        E.Cl.Connect("127.0.0.1", Port)
        Assert.True(E.Verbunden.Wait(5000))
        Dim ID As String = Nimm(Verbunden)
        E.Cl.SendData("ab")
        ' The pause makes "ab" likely to reach the server as a chunk of its own, which the server
        ' must join with the next send before it reports "abc".
        Thread.Sleep(200)
        E.Cl.SendData("c" & vbCrLf)
        ' Two lines in one send must come out as two events. Each event is prefixed by the client
        ' ID and ">" and keeps its CRLF.
        E.Cl.SendData("x" & vbCrLf & "y" & vbCrLf)
        Assert.Equal(ID & ">abc" & vbCrLf, Nimm(Daten))
        Assert.Equal(ID & ">x" & vbCrLf, Nimm(Daten))
        Assert.Equal(ID & ">y" & vbCrLf, Nimm(Daten))
        E.Cl.Disconnect()
        Srv.Close()
    End Sub

    <Fact>
    Public Sub GruppenSendungNurAnBerechtigteAngemeldeteClients()
        Dim Verbunden As New BlockingCollection(Of String), Daten As New BlockingCollection(Of String)
        Dim Port As Integer, Srv As NetServer = StarteServer(Verbunden, Daten, Port)
        ' The fourth argument is the user's group. These entries go into the shared UserList and
        ' are removed at the end.
        Dim Anna As New EDokuUserClass("anna", "pw", 2, "G1"), Bert As New EDokuUserClass("bert", "pw", 2, "G2")
        UserList.Add(Anna)
        UserList.Add(Bert)
        Dim Cl(2) As Empfaenger, ID(2) As String
        For i As Integer = 0 To 2
            Cl(i) = New Empfaenger
            Cl(i).Cl.Connect("127.0.0.1", Port)
            Assert.True(Cl(i).Verbunden.Wait(5000))
            ID(i) = Nimm(Verbunden)
        Next
        Srv.AuthorizeClient(ID(0), "anna")
        Srv.AuthorizeClient(ID(1), "bert")
        ' Schlüssel "" = unverschlüsselt
        Srv.SendToAllClients("L1", "G1|$|$", "", 10, , "xxx")
        ' The expected texts show how each send is routed. The group filter "G1|$|$" limits L1 to
        ' the G1 user, and L1 gets a CRLF added. The sends with extra arguments reach only
        ' authorized clients and skip the client whose ID is passed last, so L3 misses the first
        ' client. The plain ENDE send also reaches the unauthorized third client.
        Srv.SendToAllClients("L2" & vbCrLf, "", "", 10, NetServer.MsgType.Data, "xxx")
        Srv.SendToAllClients("L3", "", "", 90, , ID(0))
        Srv.SendToAllClients("ENDE" & vbCrLf)
        For i As Integer = 0 To 2
            ' ENDE is sent last on every connection, so each client's text is complete once it has
            ' arrived.
            Assert.True(Cl(i).Fertig.Wait(5000))
            Cl(i).Cl.Disconnect()
        Next
        Assert.Equal("L1" & vbCrLf & "L2" & vbCrLf & "ENDE" & vbCrLf, Cl(0).Text)
        Assert.Equal("L2" & vbCrLf & "L3" & vbCrLf & "ENDE" & vbCrLf, Cl(1).Text)
        Assert.Equal("ENDE" & vbCrLf, Cl(2).Text)
        UserList.Remove(Anna)
        UserList.Remove(Bert)
        Srv.Close()
    End Sub

    Private Shared Function Frame(ParamArray B() As Integer) As String
        Return String.Concat(B.Select(Function(x) ChrW(x)))
    End Function

    <Fact>
    Public Sub WebSocketFrameGanzUnvollstaendigUndMaskiert()
        ' 0x81 is a final text frame and 5 its length. The trailing empty ping is not counted, so
        ' PacketLen is 2 header bytes + 5 = 7.
        Dim Ganz As String = Frame(&H81, 5) & "Hallo"
        Dim M As New WSSMsgClass(Ganz & Frame(&H89, 0))
        Assert.Equal(1, M.Type)
        Assert.Equal(7, M.PacketLen)
        Assert.Equal("Hallo", M.Text)

        ' Marker 126 means a 16-bit length follows, here 1,0 = 256. Only 100 bytes are present, so
        ' the frame counts as incomplete with Type -1.
        Dim Teil As String = Frame(&H81, 126, 1, 0) & New String("a"c, 100)
        M = New WSSMsgClass(Teil)
        Assert.Equal(-1, M.Type)
        Assert.True(M.PacketLen >= Teil.Length)

        ' "Hä" in UTF-8 = 48 C3 A4, maskiert mit 1 2 3 4
        M = New WSSMsgClass(Frame(&H81, &H83, 1, 2, 3, 4, &H48 Xor 1, &HC3 Xor 2, &HA4 Xor 3))
        ' 0x83 sets the mask bit with length 3. The payload is XORed back with the four mask
        ' bytes, giving PacketLen 2 + 4 + 3 = 9.
        Assert.Equal(1, M.Type)
        Assert.Equal(9, M.PacketLen)
        Assert.Equal("Hä", M.Text)
    End Sub

End Class
