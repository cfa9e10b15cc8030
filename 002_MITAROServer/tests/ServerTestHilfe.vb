Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Collections.Concurrent
Imports Server = MITARO_Server.ModGlobals

''' <summary>
''' Gemeinsame Hilfen der Servertests: Form1 in einem eigenen Ordner mit der Beispielkonfiguration
''' starten, Verbindungen hinter der Lizenzprüfung freischalten (mit den Aufrufen eines gewährten
''' Logins) und Zeilen verschlüsselt senden und lesen.
''' </summary>
Module ServerTestHilfe

    ''' <summary>Die Schlüssel der Beispielkonfiguration für Clients (KRYPT) und AAF-Verbindungen.</summary>
    Public Const EDKey As String = "BeispielSchluesselClients", AAFKey As String = "BeispielSchluesselAAF"

    ''' <summary>Startet Form1; jede Zeile "KEY=Wert" ersetzt den Schlüssel der Beispielkonfiguration.</summary>
    Public Function StarteServer(ParamArray Aenderungen() As String) As MITARO_Server.Form1
        Dim Beispiel As String = Projektpfad("002_MITAROServer", "beispiel")
        Dim Verz As String = Path.Combine(Path.GetTempPath(), "MITAROServerTest_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Verz)
        For Each Datei In Directory.GetFiles(Beispiel)
            File.Copy(Datei, Path.Combine(Verz, Path.GetFileName(Datei)))
        Next
        Dim Cfg As List(Of String) = File.ReadAllLines(Path.Combine(Verz, "Server.cfg")).ToList
        For Each A In Aenderungen
            Dim Key As String = A.Split("="c)(0).ToUpper & "="
            Cfg.RemoveAll(Function(z) z.ToUpper.StartsWith(Key))
            Cfg.Add(A)
        Next
        File.WriteAllLines(Path.Combine(Verz, "Server.cfg"), Cfg)
        Environment.CurrentDirectory = Verz
        Return StarteServerImOrdner()
    End Function

    ''' <summary>Startet Form1 im aktuellen Ordner (auch als Neustart) und schließt die Demo-Meldung.</summary>
    Public Function StarteServerImOrdner() As MITARO_Server.Form1
        Dim Frm As New MITARO_Server.Form1
        ' Command() liefert hier die Argumente des Testhosts; der Server soll wie ohne Argumente starten.
        Feld(Frm, "Command2").SetValue(Frm, "")
        ' Die Lizenz lehnt ab, daher erscheint die Demo-Meldung; der Test schließt sie.
        Dim T As New Timer With {.Interval = 300}
        AddHandler T.Tick, Sub()
                               For Each F As Form In Application.OpenForms.Cast(Of Form).ToList
                                   If F IsNot Frm Then F.Close()
                               Next
                           End Sub
        T.Start()
        Frm.Show()
        T.Stop()
        Return Frm
    End Function

    ''' <summary>
    ''' Schließt die Listener und die Verbindungen zu Master, TETRAcontrol und socket.io, gibt das
    ''' Fenster frei, ohne das Programm zu beenden, und setzt den Stand des Servers zurück.
    ''' </summary>
    Public Sub BeendeServer(Frm As MITARO_Server.Form1)
        For Each N In {"s", "sAAF"}
            Try
                CType(Wert(Frm, N), MITARO_Server.TCPsck.NetServer).Close()
            Catch ex As Exception
            End Try
        Next
        For Each Cl In {Frm.MasterCl, Frm.TCCl, Frm.SSLCl}
            Cl.Disconnect()
        Next
        Frm.Dispose()
        Warte(Function() False, 200)
        Zuruecksetzen()
    End Sub

    ''' <summary>
    ''' ModGlobals ist ein Modul je Testhost: leert die Listen und Einsätze und setzt die Werte
    ''' zurück, die LoadConfig ohne ihre Zeile stehen lässt.
    ''' </summary>
    Private Sub Zuruecksetzen()
        Server.ClColl.Clear() : Server.FMScoll.Clear() : Server.EIDRefColl.Clear() : Server.EinsatzAkt = New MITARO_Server.EinsatzClass
        Array.Clear(Server.Paket, 0, Server.Paket.Length) : Array.Clear(Server.EListe, 0, Server.EListe.Length) : Array.Clear(Server.FME, 0, Server.FME.Length)
        Server.GeloeschteEinsaetze = "$" : Server.AAFanALLE = 1 : Server.MailWaitTime = 1800 : Server.SMTPServer = "" : Server.SMTPUser = "" : Server.SMTPPass = ""
        Server.ServerAdr = "" : Server.ServerPort = 0 : Server.CruPW = "" : Server.HTTPServerPort = "" : Server.HTTPServerPW = ""
        Server.TCServerAdr = "" : Server.TCServerPort = 0 : Server.TCServerUserName = "" : Server.TCServerPasswort = ""
        Server.UpstreamAAFServerAddr = "" : Server.UpstreamAAFServerPort = 0 : Server.UpstreamAAFServerMode = 0 : Server.UpstreamAAFServerStatus = 0 : Server.AAFUpstreamUID = ""
        Server.MasterServerAdr = "" : Server.MasterServerPort = 0 : Server.MasterServerUserName = "" : Server.MasterServerPasswort = "" : Server.MasterServerGrPri = ""
        Server.SSLServerPort = 0 : Server.SSLServerCertFile = "" : Server.SSLServerCertPW = ""
        Server.eMonitorURL = "" : Server.eMonitorGrPri(1) = "" : Server.EinsatzExportFile = "" : Server.AktionURL1 = "" : Server.eDokuXMLDir = "" : Server.eDokuAutoFile = ""
        Server.DiveraURL = "https://www.divera247.com" : Server.GetDiveraAlarm = 0 : Server.GetDiveraData = 0 : Server.SendDiveraAlarm = 0 : Server.DiveraAlarmKey = ""
        Server.SSLCLURL = "" : Server.SSLCLJWTURL = "" : Server.SSLCLJWT = "" : Server.FeuerSoftwareKey = ""
        Server.FeuerSoftwareURL = "https://connectapi.feuersoftware.com/interfaces/public/operation"
    End Sub

    ''' <summary>Ein Pfad im Hauptordner des Projekts (über dem Ausgabeordner des Testprojekts).</summary>
    Public Function Projektpfad(ParamArray Teile() As String) As String
        Return Path.GetFullPath(Path.Combine({Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location), "..", "..", "..", "..", ".."}.Concat(Teile).ToArray))
    End Function

    ''' <summary>Startet den gebauten Stand-in stubs/Name mit den Argumenten; seine Ausgabe ist umgeleitet.</summary>
    Public Function StarteStandIn(Name As String, Argumente As String) As Process
        Return Process.Start(New ProcessStartInfo("mono", """" & Projektpfad("stubs", Name, "bin", "Debug", "net48", Name & ".exe") & """ " & Argumente) With {.UseShellExecute = False, .RedirectStandardOutput = True})
    End Function

    Public Function Feld(Frm As Object, Name As String) As FieldInfo
        Dim Fl = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
        Return If(Frm.GetType.GetField(Name, Fl), Frm.GetType.GetField("_" & Name, Fl))
    End Function

    Public Function Wert(Frm As Object, Name As String) As Object
        Return Feld(Frm, Name).GetValue(Frm)
    End Function

    ''' <summary>Pumpt die Nachrichten des UI-Threads, bis die Bedingung erfüllt ist oder die Zeit um ist.</summary>
    Public Function Warte(Bedingung As Func(Of Boolean), Optional Ms As Integer = 5000) As Boolean
        Dim Ende As Date = Now.AddMilliseconds(Ms)
        Do
            Application.DoEvents()
            If Bedingung() Then Return True
            Threading.Thread.Sleep(10)
        Loop While Now < Ende
        Return False
    End Function

    ''' <summary>Eine Testverbindung: sendet und liest Zeilen mit dem Schlüssel.</summary>
    Public Class TestClient
        Implements IDisposable
        Public Cl As New TcpClient
        Public Zeilen As New BlockingCollection(Of String)
        Public Key As String

        Public Sub New(Port As Integer, Key As String)
            Me.Key = Key
            Cl.Connect("127.0.0.1", Port)
            Dim Leser As New Threading.Thread(Sub()
                                                  Dim R As New StreamReader(Cl.GetStream, Text.Encoding.GetEncoding(28591))
                                                  Try
                                                      Do
                                                          Dim Z As String = R.ReadLine
                                                          If Z Is Nothing Then Exit Do
                                                          If Z <> "" Then Zeilen.Add(If(Me.Key = "", Z, Server.Decrypt(Z, Me.Key)))
                                                      Loop
                                                  Catch ex As Exception
                                                  End Try
                                              End Sub) With {.IsBackground = True}
            Leser.Start()
        End Sub

        Public ReadOnly Property IPPort As String
            Get
                Return Cl.Client.LocalEndPoint.ToString
            End Get
        End Property

        Public Sub Sende(Zeile As String)
            Dim B() As Byte = Text.Encoding.GetEncoding(28591).GetBytes(If(Key = "", Zeile, Server.Encrypt(Zeile, Key)) & vbCrLf)
            Cl.GetStream.Write(B, 0, B.Length)
        End Sub

        ''' <summary>Die nächste Zeile, die den Text enthält (Nothing nach Ablauf der Zeit).</summary>
        Public Function Lies(Enthaelt As String, Optional Ms As Integer = 5000) As String
            Dim Ergebnis As String = Nothing
            Warte(Function()
                      Dim Z As String = Nothing
                      Do While Zeilen.TryTake(Z)
                          If Z.Contains(Enthaelt) Then Ergebnis = Z : Return True
                      Loop
                      Return False
                  End Function, Ms)
            Return Ergebnis
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Cl.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Hinter der Lizenzprüfung: schaltet die Verbindung mit den Aufrufen frei, die ein gewährter
    ''' Login macht (s.AuthorizeClient und ClSetAuthorized), nie über einen Schlüssel.
    ''' </summary>
    Public Sub Freischalten(Frm As MITARO_Server.Form1, C As TestClient, UserPass As String)
        Warte(Function() Frm.ClListeIndex(C.IPPort) >= 0)
        Freischalten(Frm, C.IPPort, UserPass)
    End Sub

    ''' <summary>Dasselbe für die Verbindung IPPort, die der Server schon in seiner Liste hat.</summary>
    Public Sub Freischalten(Frm As MITARO_Server.Form1, IPPort As String, UserPass As String)
        Dim User As String = Server.SplitUserPassword(UserPass)
        CType(Wert(Frm, "s"), MITARO_Server.TCPsck.NetServer).AuthorizeClient(IPPort, User)
        Frm.ClSetAuthorized(IPPort, Server.CheckPassword(UserPass), User, Now.ToString("dd.MM.yy HH:mm:ss"))
    End Sub

    ''' <summary>Eine neue Verbindung mit dem Clientschlüssel, freigeschaltet (Standard: admin, Gruppe 1).</summary>
    Public Function Angemeldet(Frm As MITARO_Server.Form1, Port As Integer, Optional UserPass As String = "admin" & ChrW(30) & "geheim") As TestClient
        Dim C As New TestClient(Port, EDKey)
        Freischalten(Frm, C, UserPass)
        Return C
    End Function

    ''' <summary>Eine Zeile, wie ein Client sie sendet: EID|Zeit|Station|Typ|Op|Daten.</summary>
    Public Function Zeile(EID As String, Station As String, Typ As String, Daten As String, Optional Op As String = "+") As String
        Return EID & "|" & Now.ToString("dd.MM.yy HH:mm:ss") & "|" & Station & "|" & Typ & "|" & Op & "|" & Daten
    End Function

    Public Function NeueEID() As String
        Return Now.ToString("yyyyMMddHHmmssfff") & "T"
    End Function

    ''' <summary>Ruft eine (auch private) Methode des Objekts auf, etwa eine Ereignisbehandlung.</summary>
    Public Function Rufe(Obj As Object, Name As String, ParamArray Args() As Object) As Object
        Return Obj.GetType.GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(Obj, Args)
    End Function

    ''' <summary>Führt die Aktion im nächsten modalen Fenster aus (Meldung, Dateidialog, Passwort).</summary>
    Public Sub Antworte(Aktion As Action(Of Form))
        Dim T As New Timer With {.Interval = 200}
        AddHandler T.Tick, Sub()
                               Dim F = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal)
                               If F Is Nothing Then Return
                               T.Stop()
                               Aktion(F)
                           End Sub
        T.Start()
    End Sub

    Public Function Suche(Of T As Control)(C As Control, Passt As Func(Of T, Boolean)) As T
        For Each K As Control In C.Controls
            If TypeOf K Is T AndAlso Passt(CType(K, T)) Then Return CType(K, T)
            Dim U As T = Suche(K, Passt)
            If U IsNot Nothing Then Return U
        Next
        Return Nothing
    End Function

    Public Sub Klicke(F As Form, ParamArray Texte() As String)
        Suche(Of Button)(F, Function(b) Texte.Contains(b.Text.Replace("&", ""))).PerformClick()
    End Sub

End Module
