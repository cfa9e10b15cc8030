Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Collections.Concurrent

''' <summary>
''' Gemeinsame Hilfen der Servertests: Form1 in einem eigenen Ordner mit der Beispielkonfiguration
''' starten, Verbindungen hinter der Lizenzprüfung freischalten (mit den Aufrufen eines gewährten
''' Logins) und Zeilen verschlüsselt senden und lesen.
''' </summary>
Module ServerTestHilfe

    ''' <summary>Startet Form1; jede Zeile "KEY=Wert" ersetzt den Schlüssel der Beispielkonfiguration.</summary>
    Public Function StarteServer(ParamArray Aenderungen() As String) As MITARO_Server.Form1
        Dim Beispiel As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "002_MITAROServer", "beispiel")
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

    ''' <summary>Schließt die Listener und gibt das Fenster frei, ohne das Programm zu beenden.</summary>
    Public Sub BeendeServer(Frm As MITARO_Server.Form1)
        For Each N In {"s", "sAAF"}
            Try
                CType(Wert(Frm, N), MITARO_Server.TCPsck.NetServer).Close()
            Catch ex As Exception
            End Try
        Next
        Frm.Dispose()
        Warte(Function() False, 200)
    End Sub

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
                                                          If Z <> "" Then Zeilen.Add(If(Me.Key = "", Z, MITARO_Server.ModGlobals.Decrypt(Z, Me.Key)))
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
            Dim B() As Byte = Text.Encoding.GetEncoding(28591).GetBytes(If(Key = "", Zeile, MITARO_Server.ModGlobals.Encrypt(Zeile, Key)) & vbCrLf)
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
        Dim User As String = MITARO_Server.ModGlobals.SplitUserPassword(UserPass)
        CType(Wert(Frm, "s"), MITARO_Server.TCPsck.NetServer).AuthorizeClient(C.IPPort, User)
        Frm.ClSetAuthorized(C.IPPort, MITARO_Server.ModGlobals.CheckPassword(UserPass), User, Now.ToString("dd.MM.yy HH:mm:ss"))
    End Sub

End Module
