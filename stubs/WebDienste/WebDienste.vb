' Stand-in für die Web-Dienste, die der Server abfragt oder aufruft (hier nicht erreichbar):
'  - eMonitor/LEIS (EMONITOR=http://127.0.0.1:<port>/eMonitor/): die Alarmdepesche als XML,
'  - Divera 24/7 (DIVERAURL=http://127.0.0.1:<port>): /api/alarm (Alarm auslösen), /api/v2/alarms,
'    /api/v2/pull/all (Gruppen), /jwt (SSLCLJWTURL) und socket.io (SSLCLURL, eigener Port),
'  - FeuerSoftware Connect (FEUERSOFTWAREURL=http://127.0.0.1:<port>/interfaces/public/operation).
' Die Alarme kommen aus der Alarmdatei (je Zeile "Stichwort;Text;Straße Nr, Ort;Einheit,Einheit",
' bei jedem Abruf neu gelesen, Zeit = erstes Lesen) und aus /api/alarm (nur in den Divera-Abfragen).
' Jeder Aufruf wird auf der Konsole protokolliert.
' Aufruf: WebDienste <port> <alarmdatei> [<socket.io-port> [<zertifikat.pfx> <passwort>]]
' (ohne Zertifikat spricht socket.io ohne TLS)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Serves canned answers on loopback: before each HTTP request is answered, the alarm file is
''' reread and only lines not seen before are appended to one shared alarm list, and the request
''' path then picks the eMonitor XML, Divera JSON or FeuerSoftware JSON view of that list. An
''' optional second listener runs minimal WebSocket framing for socket.io, one background thread per
''' connection.
''' </summary>
Module WebDienste

    Private Class Alarm
        Public Zeit As Date = Now, Stichwort As String = "", Text As String = "", Adresse As String = ""
        Public Einheiten As String() = {}, Divera As Boolean = False
    End Class

    Private ReadOnly Alarme As New List(Of Alarm)
    Private ReadOnly Gelesen As New HashSet(Of String)
    Private ReadOnly Einheiten As New List(Of String)
    Private ReadOnly JSS As New JavaScriptSerializer
    Private AlarmDatei As String
    Private Zert As System.Security.Cryptography.X509Certificates.X509Certificate2

    Sub Main(Args() As String)
        AlarmDatei = Args(1)
        If Args.Length > 4 Then Zert = New System.Security.Cryptography.X509Certificates.X509Certificate2(Args(3), Args(4))
        If Args.Length > 2 Then
            Dim L As New TcpListener(IPAddress.Loopback, CInt(Args(2)))
            L.Start()
            Dim T As New Threading.Thread(Sub()
                                              Do
                                                  Dim C As TcpClient = L.AcceptTcpClient()
                                                  Dim T2 As New Threading.Thread(Sub() SocketIO(C)) With {.IsBackground = True}
                                                  T2.Start()
                                              Loop
                                          End Sub) With {.IsBackground = True}
            T.Start()
        End If
        Dim H As New HttpListener
        H.Prefixes.Add("http://127.0.0.1:" & Args(0) & "/")
        H.Start()
        Log("bereit auf Port " & Args(0))
        Do
            Dim K As HttpListenerContext = H.GetContext
            Dim Antwort As String = Nothing
            Try
                Antwort = Beantworte(K.Request)
            Catch ex As Exception
                Log("Fehler: " & ex.Message)
            End Try
            K.Response.StatusCode = If(Antwort Is Nothing, 404, 200)
            Dim B As Byte() = Encoding.UTF8.GetBytes(If(Antwort, "nicht gefunden"))
            K.Response.ContentType = If(Antwort IsNot Nothing AndAlso Antwort.StartsWith("<"), "text/xml; charset=utf-8", "application/json; charset=utf-8")
            K.Response.OutputStream.Write(B, 0, B.Length)
            K.Response.Close()
        Loop
    End Sub

    Private Sub Log(T As String)
        Console.WriteLine(Now.ToString("HH:mm:ss") & " " & T)
    End Sub

    Private Function Beantworte(R As HttpListenerRequest) As String
        ' The Authorization header is only logged and never checked, so any key or none is
        ' accepted, unlike the real services, which refuse requests without valid credentials.
        Log(R.HttpMethod & " " & R.RawUrl & If(R.Headers("Authorization") Is Nothing, "", " (" & R.Headers("Authorization") & ")"))
        If File.Exists(AlarmDatei) Then
            For Each Z In File.ReadAllLines(AlarmDatei)
                Dim F As String() = (Z & ";;;").Split(";"c)
                If Z.Trim <> "" AndAlso Gelesen.Add(Z) Then Alarme.Add(New Alarm With {.Stichwort = F(0), .Text = F(1), .Adresse = F(2), .Einheiten = F(3).Split({","c}, StringSplitOptions.RemoveEmptyEntries)})
            Next
        End If
        For Each A In Alarme
            For Each N In A.Einheiten
                If Not Einheiten.Contains(N.Trim) Then Einheiten.Add(N.Trim)
            Next
        Next
        Dim Pfad As String = R.Url.AbsolutePath.ToLower
        If Pfad.EndsWith("/api/alarm") Then
            Alarme.Add(New Alarm With {.Stichwort = R.QueryString("type"), .Text = R.QueryString("text"), .Adresse = R.QueryString("address"), .Divera = True})
            Return JSS.Serialize(New With {.success = True, .data = New With {.id = Alarme.Count}})
        ElseIf Pfad.Contains("emonitor") Then
            Dim X As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<eMonitor><Wartung>false</Wartung>")
            For i As Integer = 0 To Alarme.Count - 1
                If Alarme(i).Divera Then Continue For
                Dim A As Alarm = Alarme(i), Zeit As String = A.Zeit.ToString("dd.MM.yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                Dim Ort As String = A.Adresse, Strasse As String = "", Nr As String = ""
                If Ort.Contains(",") Then Strasse = Ort.Substring(0, Ort.IndexOf(",")).Trim : Ort = Ort.Substring(Ort.IndexOf(",") + 1).Trim
                If Strasse.Contains(" ") AndAlso Char.IsDigit(Strasse(Strasse.LastIndexOf(" ") + 1)) Then Nr = Strasse.Substring(Strasse.LastIndexOf(" ") + 1) : Strasse = Strasse.Substring(0, Strasse.LastIndexOf(" "))
                X.Append(vbCrLf & "<Einsatz><Referenz>WD-" & (i + 1) & "</Referenz><Zeit>" & Zeit & "</Zeit><Stichwort>" & XmlText(A.Stichwort) & "</Stichwort><Alarminfo>" & XmlText(A.Text) & "</Alarminfo>")
                X.Append("<Adresse><Ort>" & XmlText(Ort) & "</Ort><Strasse>" & XmlText(Strasse) & "</Strasse><Strassenpunkt>" & Nr & "</Strassenpunkt></Adresse><Einsatzmittelliste>")
                For Each N In A.Einheiten
                    X.Append("<Einsatzmittel><Name>" & XmlText(N.Trim) & "</Name><Alarmzeit>" & Zeit & "</Alarmzeit></Einsatzmittel>")
                Next
                X.Append("</Einsatzmittelliste></Einsatz>")
            Next
            Return X.Append(vbCrLf & "</eMonitor>").ToString
        ElseIf Pfad.EndsWith("/api/v2/alarms") Then
            Dim Items As New Dictionary(Of String, Object)
            For i As Integer = 0 To Alarme.Count - 1
                Items.Add(CStr(i + 1), New With {.id = i + 1, .title = Alarme(i).Stichwort, .text = Alarme(i).Text, .address = Alarme(i).Adresse,
                          .group = Alarme(i).Einheiten.Select(Function(N) 101 + Einheiten.IndexOf(N.Trim)), .ts_create = CLng((Alarme(i).Zeit.ToUniversalTime - #1/1/1970#).TotalSeconds)})
            Next
            Return JSS.Serialize(New With {.success = True, .data = New With {.items = Items, .sorting = Items.Keys.Select(Function(k) CInt(k))}, .ucr = 1})
        ElseIf Pfad.EndsWith("/api/v2/pull/all") Then
            Dim Gruppen As New Dictionary(Of String, Object)
            For i As Integer = 0 To Einheiten.Count - 1
                Gruppen.Add(CStr(101 + i), New With {.name = Einheiten(i)})
            Next
            Return JSS.Serialize(New With {.success = True, .data = New With {.cluster = New With {.group = Gruppen}}})
        ElseIf Pfad.Contains("jwt") Then
            Dim B64 = Function(S As String) Convert.ToBase64String(Encoding.UTF8.GetBytes(S)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
            Dim Ablauf As Long = CLng((Now.ToUniversalTime.AddDays(7) - #1/1/1970#).TotalSeconds)
            ' The token carries "alg":"none" and an empty signature part, unlike a signed token
            ' from a real issuer; only its expiry, seven days ahead, carries information.
            Return JSS.Serialize(New With {.success = True, .data = New With {.jwt = B64("{""alg"":""none""}") & "." & B64("{""exp"":" & Ablauf & "}") & "."}})
        ElseIf Pfad.EndsWith("/interfaces/public/operation") Then
            Return JSS.Serialize(Alarme.Select(Function(A) New With {.Start = A.Zeit, .Keyword = A.Stichwort, .Facts = A.Text, .Address = A.Adresse}))
        End If
        ' Sonstige Aufrufe (NBX, Aktions-URLs) werden nur quittiert
        Return JSS.Serialize(New With {.success = True, .path = R.Url.AbsolutePath})
    End Function

    Private Function XmlText(S As String) As String
        Return S.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    ''' <summary>
    ''' socket.io (EIO=3) über WebSocket: Upgrade beantworten, dann "0{sid…}" in eigener Sendung;
    ''' empfangene Frames (auch unmaskierte) protokollieren, "2" (Ping) mit "3" beantworten.
    ''' </summary>
    Private Sub SocketIO(C As TcpClient)
        Try
            Dim S As Stream = C.GetStream
            If Zert IsNot Nothing Then
                Dim Ssl As New System.Net.Security.SslStream(S)
                Ssl.AuthenticateAsServer(Zert)
                S = Ssl
            End If
            Dim Puffer As New List(Of Byte), B(8191) As Byte, N As Integer
            Do Until Encoding.ASCII.GetString(Puffer.ToArray).Contains(vbCrLf & vbCrLf)
                N = S.Read(B, 0, B.Length)
                If N <= 0 Then Exit Sub
                Puffer.AddRange(B.Take(N))
            Loop
            Dim Kopf As String = Encoding.ASCII.GetString(Puffer.ToArray)
            Puffer.RemoveRange(0, Kopf.IndexOf(vbCrLf & vbCrLf) + 4)
            Log("socket.io: " & Kopf.Substring(0, Kopf.IndexOf(vbCrLf)))
            Dim Key As String = Text.RegularExpressions.Regex.Match(Kopf, "Sec-WebSocket-Key: *(\S+)").Groups(1).Value
            Dim Accept As String = Convert.ToBase64String(System.Security.Cryptography.SHA1.Create.ComputeHash(Encoding.ASCII.GetBytes(Key & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
            Dim Antwort As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & Accept & vbCrLf & vbCrLf)
            S.Write(Antwort, 0, Antwort.Length)
            Threading.Thread.Sleep(300)
            SendeFrame(S, "0{""sid"":""" & Guid.NewGuid.ToString("N") & """,""pingInterval"":25000,""pingTimeout"":60000}")
            Do
                Do While Puffer.Count >= 2
                    ' Only the 7-bit and 16-bit length forms are read. The FIN bit is ignored,
                    ' unlike RFC 6455. A frame announcing the 64-bit form (127) is taken as 127
                    ' payload bytes.
                    Dim Laenge As Integer = Puffer(1) And 127, Pos As Integer = 2
                    If Laenge = 126 Then
                        If Puffer.Count < 4 Then Exit Do
                        Laenge = Puffer(2) * 256 + Puffer(3) : Pos = 4
                    End If
                    ' Unmasked client frames are accepted here, whereas RFC 6455 requires a server
                    ' to close the connection when a client frame arrives unmasked.
                    Dim Maske As Integer = If((Puffer(1) And 128) <> 0, 4, 0)
                    If Puffer.Count < Pos + Maske + Laenge Then Exit Do
                    Dim Daten As Byte() = Puffer.Skip(Pos + Maske).Take(Laenge).ToArray
                    For i As Integer = 0 To Laenge - 1
                        If Maske > 0 Then Daten(i) = Daten(i) Xor Puffer(Pos + (i Mod 4))
                    Next
                    Dim Opcode As Integer = Puffer(0) And 15
                    Puffer.RemoveRange(0, Pos + Maske + Laenge)
                    If Opcode = 8 Then Exit Sub
                    Dim T As String = Encoding.UTF8.GetString(Daten)
                    Log("socket.io: " & T)
                    If T = "2" Then SendeFrame(S, "3")
                Loop
                N = S.Read(B, 0, B.Length)
                If N <= 0 Then Exit Do
                Puffer.AddRange(B.Take(N))
            Loop
        Catch ex As Exception
            Log("socket.io: " & ex.Message)
        Finally
            C.Close()
        End Try
    End Sub

    Private Sub SendeFrame(S As Stream, T As String)
        Dim D As Byte() = Encoding.UTF8.GetBytes(T)
        Dim F As New List(Of Byte) From {&H81}
        ' Only the 7-bit and 16-bit length forms are written, so a frame can carry at most 65535
        ' bytes, unlike the standard's 64-bit length form.
        If D.Length < 126 Then F.Add(CByte(D.Length)) Else F.AddRange({CByte(126), CByte(D.Length \ 256), CByte(D.Length Mod 256)})
        F.AddRange(D)
        S.Write(F.ToArray, 0, F.Count)
    End Sub

End Module
