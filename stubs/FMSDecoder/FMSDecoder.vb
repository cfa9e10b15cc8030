' Platzhalter für den FMS-Decoder-Rechner (FMS32/Crusader), der hier nicht zu haben ist: lauscht auf
' 127.0.0.1:<Port>, nimmt die Verbindung des Servers an (FMSSERVERADR/FMSSERVERPORT), gibt dessen
' PASS-Anmeldung und Keepalives aus und sendet je Eingabezeile eine FMSTlg-Zeile (tab-getrennt:
' [1] Kennung, [6] Status, [8] "0", [13] GPS als 8 Hex-Zeichen bei Status 10).
' Eingabe: "<Kennung> <Status>" oder "<Kennung> <Breite> <Länge>" (Position, Standard-GPSOffset).
Imports System.Net
Imports System.Net.Sockets

Module FMSDecoder

    Private Verbindung As NetworkStream

    Sub Main(ByVal args() As String)
        Dim L As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        L.Start()
        Console.WriteLine("FMS-Decoder an 127.0.0.1:" & args(0))
        Dim T As New Threading.Thread(Sub() Annehmen(L)) With {.IsBackground = True}
        T.Start()
        Do
            Dim Z As String = Console.ReadLine()
            If Z Is Nothing Then Exit Do
            Dim A() As String = Z.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If A.Length < 2 OrElse Verbindung Is Nothing Then Continue Do
            Dim F(13) As String
            For i As Integer = 0 To 13 : F(i) = "" : Next
            F(0) = "FMSTlg" : F(1) = A(0) : F(6) = A(1) : F(8) = "0"
            If A.Length > 2 Then
                F(6) = "10"
                F(13) = GPSHex(Double.Parse(A(1), Globalization.CultureInfo.InvariantCulture), Double.Parse(A(2), Globalization.CultureInfo.InvariantCulture))
            End If
            Dim B() As Byte = Text.Encoding.Default.GetBytes(String.Join(vbTab, F) & vbCrLf)
            Verbindung.Write(B, 0, B.Length)
            Console.WriteLine("> " & String.Join(" ", F))
        Loop
    End Sub

    ''' <summary>Umkehrung von Hex2GradN mit GPSOffsetL1/L2 = 2/1 und GPSOffsetB1/B2 = 24/23.</summary>
    Private Function GPSHex(ByVal Breite As Double, ByVal Laenge As Double) As String
        Dim LU As Long = CLng(Laenge * 1000000), BU As Long = CLng(Breite * 1000000)
        LU -= If(LU >= 2 * 4194304, 2 * 4194304, 4194304)
        BU -= If(BU >= 24 * 2097152, 24 * 2097152, 23 * 2097152)
        Return (((LU \ 64) And &HFFFE) << 16 Or ((BU \ 16) And &H1FFFC) Or 3).ToString("X8")
    End Function

    Private Sub Annehmen(ByVal L As TcpListener)
        Do
            Dim C As TcpClient = L.AcceptTcpClient()
            Verbindung = C.GetStream
            Console.WriteLine("Server verbunden: " & C.Client.RemoteEndPoint.ToString)
            Dim Buf(4095) As Byte, N As Integer
            Try
                Do
                    N = Verbindung.Read(Buf, 0, Buf.Length)
                    If N <= 0 Then Exit Do
                    Console.WriteLine("< " & Text.Encoding.Default.GetString(Buf, 0, N).Replace(vbCrLf, "\r\n"))
                Loop
            Catch ex As Exception
            End Try
            C.Close()
            Console.WriteLine("Server getrennt")
        Loop
    End Sub

End Module
