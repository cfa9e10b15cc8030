Imports System.IO
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    <Fact>
    Public Sub S1_StartMitBeispielKonfiguration()
        Dim Beispiel As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "beispiel")
        Dim Verz As String = Path.Combine(Path.GetTempPath(), "MITAROServerTest_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Verz)
        For Each Datei In Directory.GetFiles(Beispiel)
            File.Copy(Datei, Path.Combine(Verz, Path.GetFileName(Datei)))
        Next
        Dim Cfg() As String = File.ReadAllLines(Path.Combine(Verz, "Server.cfg"))
        Dim Port = Function(Key As String) CInt(Cfg.First(Function(z) z.ToUpper.StartsWith(Key & "=")).Split("="c)(1))
        Environment.CurrentDirectory = Verz

        Dim Frm As New MITARO_Server.Form1
        ' Command() liefert hier die Argumente des Testhosts; der Server soll wie ohne Argumente starten.
        GetType(MITARO_Server.Form1).GetField("Command2", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(Frm, "")
        ' Die Lizenz lehnt ab, daher erscheint die Demo-Meldung auch mit /nowarn; der Test schließt sie.
        Dim T As New Timer With {.Interval = 500}
        AddHandler T.Tick, Sub()
                               For Each F As Form In Application.OpenForms.Cast(Of Form).ToList
                                   If F IsNot Frm Then F.Close()
                               Next
                           End Sub
        T.Start()
        Frm.Show()
        T.Stop()

        Assert.EndsWith("[DEMO]", Frm.Text)
        For Each Key In {"SERVERPORT", "AAFLOCALPORT"}
            Using Cl As New TcpClient
                Cl.Connect("127.0.0.1", Port(Key))
                Assert.True(Cl.Connected)
            End Using
        Next
        Frm.Hide()
    End Sub

End Class
