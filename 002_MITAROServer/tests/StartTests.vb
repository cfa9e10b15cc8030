Imports System.IO
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the server from the example configuration and checks the demo title. Then it restarts in
''' the same folder with an invalid port.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartMitBeispielKonfiguration()
        Dim Frm = StarteServer()
        Try
            Dim Cfg() As String = File.ReadAllLines("Server.cfg")
            ' Takes the number after "=" in the first line starting with the key, ignoring case.
            Dim Port = Function(Key As String) CInt(Cfg.First(Function(z) z.ToUpper.StartsWith(Key & "=")).Split("="c)(1))
            Assert.EndsWith("[DEMO]", Frm.Text)
            For Each Key In {"SERVERPORT", "AAFLOCALPORT"}
                Using Cl As New TcpClient
                    Cl.Connect("127.0.0.1", Port(Key))
                    Assert.True(Cl.Connected)
                End Using
            Next
        Finally
            BeendeServer(Frm)
        End Try
        ' Neustart mit einem AAF-Port außerhalb des Bereichs: der Fehler beim Start steht im Fehlerlog.
        File.WriteAllLines("Server.cfg", File.ReadAllLines("Server.cfg").Select(Function(z) If(z.ToUpper.StartsWith("AAFLOCALPORT="), "AAFLOCALPORT=70000", z)))
        Frm = StarteServerImOrdner()
        Try
            Assert.Contains(Directory.GetFiles("Logs", "ErrorSrv_*.log"), Function(f) File.ReadAllText(f).Contains("Form1_Load: System.ArgumentOutOfRangeException"))
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

End Class
