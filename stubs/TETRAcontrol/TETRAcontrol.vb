' Platzhalter für den TETRAcontrol-Server (WebSocket live.json), der hier nicht zu haben ist: lauscht
' auf 127.0.0.1:<Port>, beantwortet "GET /live.json" mit dem WebSocket-Upgrade, gibt empfangene
' Frames (SDS/LIP des Servers) aus, beantwortet Pings mit Pongs und sendet je Eingabezeile einen
' JSON-Textframe:
'   radio <radioID> <GSSI> <GSSIname> <radioName> [0 = inaktiv]
'   sds <radioID> <srcSSI> <Text>          call <radioID> <srcSSI> <destSSI>
'   status <srcSSI> <Status>               pos <srcSSI> <Breite> <Länge>
Imports System.Net
Imports System.Net.Sockets

Module TETRAcontrol

    Private Verbindung As NetworkStream

    Sub Main(ByVal args() As String)
        Dim L As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        L.Start()
        Console.WriteLine("TETRAcontrol an 127.0.0.1:" & args(0))
        Dim T As New Threading.Thread(Sub() Annehmen(L)) With {.IsBackground = True}
        T.Start()
        Dim US As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Do
            Dim Z As String = Console.ReadLine()
            If Z Is Nothing Then Exit Do
            Dim A() As String = Z.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If A.Length < 3 OrElse Verbindung Is Nothing Then Continue Do
            Dim J As New Dictionary(Of String, Object) From {{"type", A(0)}}
            Select Case A(0)
                Case "radio"
                    J("radioID") = CInt(A(1)) : J("GSSI") = A(2) : J("GSSIname") = A.ElementAtOrDefault(3) : J("radioName") = A.ElementAtOrDefault(4)
                    J("enaHMD") = True : J("enaLIP") = True : J("enaSDSRC") = False : J("enaCallOut") = False : J("mode") = 0
                    J("active") = If(A.ElementAtOrDefault(5) = "0", 0, 1)
                Case "sds"
                    J("radioID") = CInt(A(1)) : J("srcSSI") = A(2) : J("text") = String.Join(" ", A.Skip(3))
                Case "call"
                    J("radioID") = CInt(A(1)) : J("ID") = Now.Ticks.ToString : J("srcSSI") = A(2) : J("destSSI") = A.ElementAtOrDefault(3)
                    J("tsStart") = Now.ToUniversalTime : J("tsEnd") = Now.ToUniversalTime
                Case "status"
                    J("srcSSI") = A(1) : J("status") = A(2) : J("ts") = Now.ToUniversalTime
                Case "pos"
                    J("srcSSI") = A(1) : J("Lat") = Double.Parse(A(2), US) : J("Lon") = Double.Parse(A(3), US)
            End Select
            Dim Json As String = New Web.Script.Serialization.JavaScriptSerializer().Serialize(J)
            Sende(1, Text.Encoding.UTF8.GetBytes(Json))
            Console.WriteLine("> " & Json)
        Loop
    End Sub

    ''' <summary>Unmaskierter Frame (Server an Client), Länge bis 65535.</summary>
    Private Sub Sende(ByVal Opcode As Integer, ByVal Daten() As Byte)
        Dim K As New List(Of Byte) From {CByte(128 + Opcode)}
        ' Only the 7-bit and 16-bit length forms are written; WebSocket needs the 8-byte form from
        ' 65536 bytes on.
        If Daten.Length < 126 Then K.Add(CByte(Daten.Length)) Else K.AddRange({126, CByte(Daten.Length >> 8), CByte(Daten.Length And 255)})
        K.AddRange(Daten)
        SyncLock Verbindung
            Verbindung.Write(K.ToArray, 0, K.Count)
        End SyncLock
    End Sub

    Private Sub Annehmen(ByVal L As TcpListener)
        Do
            Dim C As TcpClient = L.AcceptTcpClient()
            Dim S As NetworkStream = C.GetStream
            Try
                Dim Anfrage As String = ""
                Do Until Anfrage.Contains(vbCrLf & vbCrLf)
                    Anfrage &= Chr(S.ReadByte())
                Loop
                Console.WriteLine(Anfrage.TrimEnd)
                Dim Key As String = Text.RegularExpressions.Regex.Match(Anfrage, "Sec-WebSocket-Key: *(\S+)").Groups(1).Value
                Dim Accept As String = Convert.ToBase64String(System.Security.Cryptography.SHA1.Create().ComputeHash(Text.Encoding.ASCII.GetBytes(Key & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
                Dim B() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & Accept & vbCrLf & vbCrLf)
                S.Write(B, 0, B.Length)
                Verbindung = S
                Do
                    Dim Kopf As Integer = S.ReadByte(), L7 As Integer = S.ReadByte()
                    If L7 < 0 Then Exit Do
                    Dim Laenge As Integer = L7 And 127
                    ' A length code of 127 is taken as a literal length here, not as the 8-byte
                    ' extended length WebSocket defines, and fragmented messages are printed piece
                    ' by piece rather than joined.
                    If Laenge = 126 Then Laenge = S.ReadByte() * 256 + S.ReadByte()
                    Dim Maske(3) As Byte
                    If (L7 And 128) <> 0 Then S.Read(Maske, 0, 4)
                    Dim D(Laenge - 1) As Byte, n As Integer = 0
                    Do While n < Laenge : n += S.Read(D, n, Laenge - n) : Loop
                    For i As Integer = 0 To Laenge - 1 : D(i) = D(i) Xor Maske(i Mod 4) : Next
                    Select Case Kopf And 15
                        Case 9 : Sende(10, D) : Console.WriteLine("< Ping " & Text.Encoding.UTF8.GetString(D))
                        Case 8 : Exit Do
                        Case Else : Console.WriteLine("< " & Text.Encoding.UTF8.GetString(D))
                    End Select
                Loop
            Catch ex As Exception
            End Try
            Verbindung = Nothing
            C.Close()
            Console.WriteLine("Server getrennt")
        Loop
    End Sub

End Module
