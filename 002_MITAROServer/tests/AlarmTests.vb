Imports System.IO
Imports MITARO_Server
Imports MITARO_Server.ModGlobals

''' <summary>Alarme von außen: eMonitor, XML-Ablage und Auto-Datei, Divera, FeuerSoftware.</summary>
Public Class AlarmTests

    ''' <summary>
    ''' The same key appears in the GRUPPE setting and must appear in the alarm URL the server
    ''' calls.
    ''' </summary>
    Const DiveraKey As String = "abcdefghijklmnopqrstuvwxyz0123"

    ''' <summary>Der Stand-in stubs/WebDienste als eigener Prozess; seine Konsolenzeilen werden gesammelt.</summary>
    Private Class WebDienste
        Implements IDisposable
        ''' <summary>
        ''' A temporary file that Alarm appends to; its path goes to the process on the command
        ''' line.
        ''' </summary>
        Public ReadOnly Datei As String = Path.GetTempFileName
        Private ReadOnly P As Process
        Private ReadOnly Zeilen As New List(Of String)

        Public Sub New(Port As Integer, Optional SocketPort As Integer = 0)
            ' The arguments are the HTTP port, the quoted file path and, only when given, the
            ' socket port.
            P = StarteStandIn("WebDienste", Port & " """ & Datei & """ " & If(SocketPort > 0, SocketPort.ToString, ""))
            ' OutputDataReceived runs on another thread, so Zeilen is locked both here and in
            ' Anzahl.
            AddHandler P.OutputDataReceived, Sub(s, e)
                                                 SyncLock Zeilen
                                                     If e.Data IsNot Nothing Then Zeilen.Add(e.Data)
                                                 End SyncLock
                                             End Sub
            P.BeginOutputReadLine()
            ' Waits up to 10 s for a "bereit" output line before any test talks to the process.
            Assert.True(Warte(Function() Anzahl("bereit") = 1, 10000))
        End Sub

        Public Function Anzahl(Text As String) As Integer
            SyncLock Zeilen
                ' Counts the output lines containing Text; the tests use it to check which
                ' requests arrived and how often.
                Return Zeilen.Where(Function(z) z.Contains(Text)).Count
            End SyncLock
        End Function

        Public Sub Alarm(Zeile As String)
            ' Each alarm is one LF-terminated line; in these tests its fields are separated by
            ' ";".
            File.AppendAllText(Datei, Zeile & vbLf)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Killing the process and waiting for it to exit comes before deleting the file, which
            ' the process was given.
            P.Kill()
            P.WaitForExit()
            File.Delete(Datei)
        End Sub
    End Class

    ''' <summary>socket.io ohne TLS zum Stand-in (der Programmteil ist derselbe, nur ohne Zertifikat).</summary>
    Private Class KlartextClient
        Inherits TCPClientSSL
        ''' <summary>
        ''' Returns the plain stream instead of the TLS stream, so the rest of the TCPClientSSL path
        ''' runs without a handshake.
        ''' </summary>
        Protected Overrides Function OeffneStream(c As Net.Sockets.TcpClient, Host As String) As Stream
            Return c.GetStream
        End Function
    End Class

    Private Shared Function Liste(Frm As Form1) As String
        ' The texts of the incident list view joined with ";", for substring checks.
        Return String.Join(";", CType(Wert(Frm, "lvwEListe"), ListView).Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
    End Function

    Private Shared Function Eintrag(EID As String) As EDokuListeClass
        ' EListe contains Nothing slots, so they are skipped.
        Return EListe.FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.EID = EID)
    End Function

    <Fact>
    Public Sub eMonitorAlarmWirdEinsatzInListeLogClientUndAAF()
        Using W As New WebDienste(13310)
            ' $ORT$ in the action URL is filled with the place of the incident, as the later check
            ' on "/aktion?ort=Musterstadt" shows.
            Dim Frm = StarteServer("SERVERPORT=13301", "AAFLOCALPORT=13302", "EMONITOR=1|||http://127.0.0.1:13310/eMonitor/", "EINSATZEXPORTFILE=Export.xml",
                                   "NBXURL1=http://127.0.0.1:13310/nbx?box=1", "AKTIONURL1=http://127.0.0.1:13310/aktion?ort=$ORT$")
            Try
                Using C = Angemeldet(Frm, 13301), AAF As New TestClient(13302, AAFKey)
                    Assert.True(Warte(Function() CType(Wert(Frm, "sAAF"), TCPsck.NetServer).ClientCount = 1))
                    ' Der Alarm (Zeit in ganzen Sekunden) muss nach dem Laden der Konfiguration liegen, sonst kein NBX
                    Warte(Function() False, 1000)
                    W.Alarm("Brand Wohnung;Rauch aus Fenster;Hauptstrasse 5, Musterstadt;LF Musterstadt")
                    ' Calling the tick handler directly makes the file check run now instead of on
                    ' the timer.
                    Rufe(Frm, "TimerAutoFileCheck_Tick", Nothing, EventArgs.Empty)
                    ' The whole line is kept because its first field, the EID, names the log file
                    ' below.
                    Dim Stichwort As String = C.Lies("|15|+|Brand Wohnung")
                    ' Chr(30) separates the fields of a vehicle entry.
                    Assert.NotNull(C.Lies("|42|+|LF Musterstadt" & Chr(30)))
                    ' "Hauptstrasse 5, Musterstadt" is split into Ort, Strasse and Hausnummer.
                    Assert.Contains("|Brand Wohnung|Rauch aus Fenster|Musterstadt|Hauptstrasse|5|", AAF.Lies(":EC:"))
                    Assert.True(Warte(Function() Liste(Frm).Contains("Brand Wohnung"), 8000))
                    Assert.True(File.Exists(Path.Combine("Einsätze", Stichwort.Split("|"c)(0) & LogExtension)))
                    Assert.Contains("<Referenz>WD-1</Referenz>", File.ReadAllText("Export.xml"))
                    ' Polls until both URLs were requested exactly once.
                    Assert.True(Warte(Function() W.Anzahl("/aktion?ort=Musterstadt") = 1 And W.Anzahl("/nbx?box=1&gps=&msg=$MSGBrand+Wohnung") = 1))
                End Using
            Finally
                BeendeServer(Frm)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub XmlAblageUndAutoDateiWerdenEinsaetzeUndGeloescht()
        ' A unique temporary directory keeps parallel or repeated runs apart.
        Dim Verz As String = Path.Combine(Path.GetTempPath, "MITAROXml_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Verz)
        Dim Xml As String = Path.Combine(Verz, "e.xml"), Auto As String = Path.Combine(Verz, "AutoEinsatz.txt")
        ' The XML folder and the auto file each get their own primary group (2 and 1), which the
        ' asserts check per incident.
        Dim Frm = StarteServer("SERVERPORT=13331", "AAFLOCALPORT=13332", "EDOKUXMLDIR=" & Verz, "EDOKUXMLFILEGRPRI=2", "EDOKUAUTOFILE=" & Auto, "EDOKUAUTOFILEGRPRI=1")
        Try
            ' "Bahnhofstrasse 12a" is expected to split into street and "12a"; the XML entity in
            ' Ort_Zusatz ends up as "Baum & Ast" in Text; Einsatz_Art and Alarmstichwort are
            ' expected joined as "Baum auf Strasse*TH1".
            File.WriteAllText(Xml, "<?xml version=""1.0"" encoding=""utf-8""?><Einsaetze><Einsatz id=""20261215190000XmlTest""><Allgemein>" &
                "<Zeit_Von>2026-12-15T19:00:00</Zeit_Von><Leitstellen_Nr>4711</Leitstellen_Nr><Alarmstichwort>TH1</Alarmstichwort><Einsatzort><Strasse>Bahnhofstrasse 12a</Strasse>" &
                "<Ort>Beispieldorf</Ort><Ort_Zusatz>Baum &amp; Ast</Ort_Zusatz></Einsatzort><Einsatz_Art>Baum auf Strasse</Einsatz_Art></Allgemein><Tagebuch><Eintrag><Kategorie>Information</Kategorie>" &
                "<Zeit>2026-12-15T19:05:00</Zeit><Empfaenger>ELW</Empfaenger><Absender>HLF 1</Absender><Meldung>Strasse gesperrt</Meldung></Eintrag></Tagebuch></Einsatz></Einsaetze>")
            ' Zwei Fahrzeugzeilen desselben Fahrzeugs; die erste hat nur zehn Felder (ohne S7 und S8).
            Dim Fzg1 As String = String.Join(Chr(30), {"HLF 1", "1/8", "0: Gesamt", "F1", "", "", "12:00", "", "", ""})
            ' The second line of the same vehicle has twelve fields; 12:00 from the first line and
            ' 12:30 from the second must end up merged in the log.
            Dim Fzg2 As String = String.Join(Chr(30), {"HLF 1", "1/8", "0: Gesamt", "F1", "", "", "", "12:30", "", "", "", ""})
            File.WriteAllLines(Auto, {Zeile("AutoEinsatz17", "EXT", "15", "Auto*A1"), Zeile("AutoEinsatz17", "EXT", "11", "Autostadt"), Zeile("AutoEinsatz17", "EXT", "42", Fzg1), Zeile("AutoEinsatz17", "EXT", "42", Fzg2)})
            Rufe(Frm, "TimerAutoFileCheck_Tick", Nothing, EventArgs.Empty)
            ' Both input files are deleted once they have been read.
            Assert.False(File.Exists(Xml))
            Assert.False(File.Exists(Auto))
            Dim X = Eintrag("20261215190000XmlTest")
            Assert.Equal({"Beispieldorf", "Bahnhofstrasse", "12a", "Baum & Ast", "Baum auf Strasse*TH1", "2"}, {X.Ort, X.Strasse, X.Hausnummer, X.Text, X.StichwortText, X.GruppePri})
            ' Searches the first 20 packets of the incident for the diary line with code 51:
            ' category, "0: Gesamt", sender, receiver and message, in that order.
            Assert.Contains(Enumerable.Range(0, 20).Select(Function(i) Paket(PaketNr(X.EID), i)), Function(p) p IsNot Nothing AndAlso p.EndsWith("|51|+|Information" & Chr(30) & "0: Gesamt" & Chr(30) & "HLF 1" & Chr(30) & "ELW" & Chr(30) & "Strasse gesperrt" & Chr(30)))
            Assert.Equal({"Autostadt", "1"}, {Eintrag("AutoEinsatz17").Ort, Eintrag("AutoEinsatz17").GruppePri})
            ' Each log line is stored encrypted with LogKey and is decrypted here before the
            ' search.
            Dim AutoLog() As String = File.ReadAllLines(Path.Combine("Einsätze", "AutoEinsatz17" & LogExtension)).Select(Function(z) Decrypt(z, LogKey)).ToArray
            ' The expected "&" line shows both vehicle lines merged into one, with 12:00 and 12:30
            ' in adjacent fields.
            Assert.Contains(AutoLog, Function(z) z.Contains("|42|&|HLF 1" & Chr(30) & "1/8" & Chr(30) & "0: Gesamt" & Chr(30) & "F1" & Chr(30) & Chr(30) & Chr(30) & XDate(XDate("12:00")) & Chr(30) & XDate(XDate("12:30")) & Chr(30)))
            Assert.Contains("Baum auf Strasse*TH1", Liste(Frm))
        Finally
            BeendeServer(Frm)
            Directory.Delete(Verz, True)
        End Try
    End Sub

    <Fact>
    Public Sub DiveraAlarmWirdEinsatzUndNeuerEinsatzAlarmiertDiveraEinmal()
        Using W As New WebDienste(13320)
            W.Alarm("Brand Wohnung;Rauch;Hauptstrasse 5, Musterstadt;LF Musterstadt")
            Dim Frm = StarteServer("SERVERPORT=13321", "AAFLOCALPORT=13322", "DIVERAURL=http://127.0.0.1:13320", "GRUPPE=1|Feuerwehr Musterstadt|*|||" & DiveraKey,
                                   "GETDIVERAALARM=1", "GETDIVERADATA=1", "SENDDIVERAALARM=1")
            Try
                Rufe(Frm, "TimerAutoFileCheck_Tick", Nothing, EventArgs.Empty)
                ' The alarm fetched at startup must become an incident from that source, with
                ' address parts split and group 1.
                Assert.True(Warte(Function() EListe.Any(Function(x) x IsNot Nothing AndAlso x.SOURCE = "DIVERA" AndAlso x.Ort = "Musterstadt" AndAlso x.Strasse = "Hauptstrasse" AndAlso x.GruppePri = "1")))
                ' The group data request maps the identifier "101" to "LF Musterstadt".
                Assert.True(Warte(Function() GetKennungName("101") = "LF Musterstadt"))
                ' Both check timestamps must have been set during startup, within the last 10 s.
                Assert.True(Now.Subtract(CDate(Wert(Frm, "DiveraEinsatzCheckTS"))).TotalSeconds < 10 And Now.Subtract(CDate(Wert(Frm, "DiveraDataCheckTS"))).TotalSeconds < 10)
                ' Ein neuer vollständiger Einsatz der Gruppe 1 (von einem Client) alarmiert Divera genau einmal, mit seinen eigenen Daten
                Using C = Angemeldet(Frm, 13321)
                    ' Sends the keyword (15), place (11), house number (13) and street (12); the
                    ' expected URL drops the trailing "*" and URL-encodes the address
                    ' "Beispieldorf, Ringweg 3".
                    For Each Z In {"15|Baum auf Strasse*", "11|Beispieldorf", "13|3", "12|Ringweg"}
                        C.Sende(Zeile("DiveraAus18", "TEST01", Z.Split("|"c)(0), Z.Split("|"c)(1)))
                    Next
                    Assert.True(Warte(Function() W.Anzahl("/api/alarm?accesskey=" & DiveraKey & "&type=Baum%20auf%20Strasse&text=&address=Beispieldorf%2C%20Ringweg%203") = 1, 10000))
                    ' Rebuilding the list again must not produce a second alarm request, so the
                    ' count stays at 1.
                    Rufe(Frm, "UpdateListView")
                    Assert.Equal(1, W.Anzahl("/api/alarm?"))
                End Using
            Finally
                BeendeServer(Frm)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SocketIoMeldetSichMitJwtAnUndPingt()
        Using W As New WebDienste(13340, 13341)
            Dim Frm = StarteServer("SERVERPORT=13342", "AAFLOCALPORT=13343", "SSLCLURL=127.0.0.1", "SSLCLJWTURL=http://127.0.0.1:13340/jwt")
            Try
                Assert.Equal(1, W.Anzahl("GET /jwt"))
                ' The token has three dot-separated parts, and its expiry lies more than six days
                ' ahead.
                Assert.True(SSLCLJWT.Split("."c).Length = 3 And SSLCLJWTexp > Now.AddDays(6))
                ' Replacing the client lets the connection to the plain socket port use the same
                ' code path as the TLS client.
                Frm.SSLCl = New KlartextClient
                Frm.SSLCl.Connect("127.0.0.1", 13341)
                ' After connecting, the client must send the authenticate message with the token
                ' fetched at startup.
                Assert.True(Warte(Function() W.Anzahl("socket.io: 42[""authenticate"",{ ""jwt"": """ & SSLCLJWT & """ }]") = 1))
                Dim PingTimer = CType(Wert(Frm, "TimerSSLclient"), Timer)
                ' The ping timer gets enabled with 25000 ms once the connection is up.
                Assert.True(Warte(Function() PingTimer.Enabled And PingTimer.Interval = 25000))
                Rufe(Frm, "TimerSSLclient_Tick", Nothing, EventArgs.Empty)
                ' Each tick sends the ping "2".
                Assert.True(Warte(Function() W.Anzahl("socket.io: 2") = 1))
            Finally
                BeendeServer(Frm)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub FeuerSoftwareOperationWirdEinsatzInListeLogClientUndAAFUndNurEinmal()
        Using W As New WebDienste(13350)
            Dim Frm = StarteServer("SERVERPORT=13351", "AAFLOCALPORT=13352", "FEUERSOFTWAREKEY=fs-0123456789abcdefghij", "FEUERSOFTWAREURL=http://127.0.0.1:13350/interfaces/public/operation")
            Try
                ' The first poll happens at startup and carries the key as a Bearer token.
                Assert.True(Warte(Function() W.Anzahl("GET /interfaces/public/operation (Bearer fs-0123456789abcdefghij)") = 1))
                Using C = Angemeldet(Frm, 13351), AAF As New TestClient(13352, AAFKey)
                    Assert.True(Warte(Function() CType(Wert(Frm, "sAAF"), TCPsck.NetServer).ClientCount = 1))
                    W.Alarm("Brand PKW;PKW brennt;Ringweg 3, Beispieldorf")
                    Frm.GetFeuerSoftwareEinsatz()
                    Assert.NotNull(C.Lies("|15|+|Brand PKW"))
                    ' The line with code 104 carries the EID as its first field, which names the
                    ' log file.
                    Dim Log As String = Path.Combine("Einsätze", C.Lies("|104|+|").Split("|"c)(0) & LogExtension)
                    Dim EC As String = AAF.Lies(":EC:")
                    Assert.Contains("|Brand PKW|PKW brennt|Beispieldorf|Ringweg|3|", EC)
                    ' The incident time in :EC: is expected within 10 s of now.
                    Assert.True(Math.Abs(Now.Subtract(CDate(EC.Split("|"c)(1))).TotalSeconds) < 10)
                    Assert.True(Warte(Function() Liste(Frm).Contains("Brand PKW")))
                    Dim Zeilen As Integer = File.ReadAllLines(Log).Length
                    ' Die nächste Abfrage liefert dieselbe Operation: nichts kommt neu dazu
                    Frm.GetFeuerSoftwareEinsatz()
                    ' Three requests in all: the one at startup and the two explicit calls.
                    Assert.True(Warte(Function() W.Anzahl("GET /interfaces/public/operation") = 3))
                    ' The repeated operation must produce no client line, no :EC: line and no new
                    ' log lines.
                    Assert.Null(C.Lies("|+|", 1500))
                    Assert.Null(AAF.Lies(":EC:", 500))
                    Assert.Equal(Zeilen, File.ReadAllLines(Log).Length)
                End Using
            Finally
                BeendeServer(Frm)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Regel_eMonitorAntwortWirdInEinsaetzeZerlegtUndWiederholungenNichtErneutGesendet()
        Dim Frm = StarteServer("SERVERPORT=13361", "AAFLOCALPORT=13362")
        Try
            Using C = Angemeldet(Frm, 13361)
                Dim T As String = Now.ToString("dd.MM.yyyy HH:mm:ss")
                Dim XML As String = "<eMonitor><Wartung>false</Wartung><Einsatz><Referenz>R1</Referenz><Zeit>" & T & "</Zeit><Stichwort>Brand Gross</Stichwort><Einsatzmittelliste><Einsatzmittel><Name>LF 1</Name></Einsatzmittel></Einsatzmittelliste></Einsatz>" &
                                    "<Einsatz><Referenz>R2</Referenz><Zeit>" & T & "</Zeit><Stichwort>Hilfe Klein</Stichwort></Einsatz></eMonitor>"
                ' Calls the private handler with the XML and group 1, as if a poll had returned
                ' it.
                Rufe(Frm, "ProcXMLeMonitor", XML, 1)
                Assert.NotNull(C.Lies("|15|+|Brand Gross"))
                ' The unit "LF 1" from the first incident is expected as a code-42 line with these
                ' fields.
                Assert.NotNull(C.Lies("|42|+|Musterstadt 1-44-1" & Chr(30) & Chr(30) & Chr(30) & "61110111" & Chr(30)))
                Assert.NotNull(C.Lies("|15|+|Hilfe Klein"))
                Dim Einsaetze As Integer = EListe.Count(Function(x) x IsNot Nothing)
                ' Two Einsatz elements give two incidents; EinsatzAkt is the first one.
                Assert.Equal(2, Einsaetze)
                Assert.Equal("Brand Gross", EinsatzAkt.StichwortText)
                ' The same XML again, with the same references, must add nothing.
                Rufe(Frm, "ProcXMLeMonitor", XML, 1)
                Assert.Null(C.Lies("|15|+|", 1500))
                Assert.Null(C.Lies("|42|+|", 500))
                Assert.Equal(Einsaetze, EListe.Count(Function(x) x IsNot Nothing))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub Regel_AntwortenWerdenNachUrlVerteilt()
        Using W As New WebDienste(13370)
            W.Alarm("Brand Wohnung;Rauch;Hauptstrasse 5, Musterstadt;LF Musterstadt")
            Dim Frm = StarteServer("SERVERPORT=13371", "AAFLOCALPORT=13372")
            Try
                Dim Lbl = CType(Wert(Frm, "lblEMonitorStatus"), Label)
                ' Gruppendaten: nur Namen, kein Einsatz
                Frm.GetURLAsync("http://127.0.0.1:13370/api/v2/pull/all?accesskey=x")
                Assert.True(Warte(Function() GetKennungName("101") = "LF Musterstadt"))
                ' Antwort einer Aktions-URL wird nicht ausgewertet
                Frm.GetURLAsync("http://127.0.0.1:13370/aktion?x=1")
                Assert.True(Warte(Function() W.Anzahl("/aktion?x=1") = 1))
                ' Waits half a second so that a wrongly created incident would already be visible.
                Warte(Function() False, 500)
                Assert.True(EListe.All(Function(x) x Is Nothing))
                ' Alarme: Einsatz mit der Gruppe aus dem Aufruf
                Frm.GetURLAsync("http://127.0.0.1:13370/api/v2/alarms?accesskey=x", "2")
                Assert.True(Warte(Function() EListe.Any(Function(x) x IsNot Nothing AndAlso x.StichwortText = "Brand Wohnung" AndAlso x.GruppePri = "2")))
                ' Fehler einer Abfrage zeigt der Status
                Frm.GetURLAsync("http://127.0.0.1:13379/api/v2/alarms?accesskey=x")
                Assert.True(Warte(Function() Lbl.Text.EndsWith(" - Fehler!")))
            Finally
                BeendeServer(Frm)
            End Try
        End Using
    End Sub

End Class
