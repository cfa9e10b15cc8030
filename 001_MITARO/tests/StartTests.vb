Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public Class StartTests

    ' Start: Hauptfenster liest die Konfiguration aus dem Arbeitsordner und öffnet die
    ' Einsatzdokumentation mit Einsatzliste; ohne Server zeigt der Status OFFLINE.
    <Fact>
    Public Sub HauptfensterOeffnetEinsatzdokumentationOffline()
        ' Binding to port 0 lets the system pick a free loopback port; stopping the listener at
        ' once leaves that port with nothing listening, so the client finds no server there.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim Port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim Ordner As String = Path.Combine(Path.GetTempPath(), "mitaro_start_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Ordner)
        File.WriteAllLines(Path.Combine(Ordner, "dravaZa.cfg"), {"EDSERVER1ADR=127.0.0.1", "EDSERVER1PORT=" & Port, "KRYPT=TestSchluessel", "EDDRUCKNAME=Testwache"})
        ' Form1 reads dravaZa.cfg from the working directory, so it is switched to the new folder
        ' here and restored in Finally.
        Dim AlterOrdner As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Ordner
        Dim f As New MITARO.Form1
        Try
            f.Show()
            Dim Status As Control = f.FrmEDoku.Controls.Find("lblClientStatus", True)(0)
            ' Waits up to 20000 ms for the status label to reach OFFLINE.
            Assert.True(Warte(Function() Status.Text = "OFFLINE", 20000))
            Assert.True(f.FrmEDoku.Visible)
            Assert.Equal(1.0, f.FrmEDoku.Opacity)
            ' The expected title suffix is the EDDRUCKNAME value written to the config above.
            Assert.Equal("Einsatzdokumentation - Testwache", f.FrmEDoku.Text)
            Assert.Contains(Application.OpenForms.Cast(Of Form), Function(x) TypeOf x Is MITARO.FrmEDokuEListe AndAlso x.Visible)
        Finally
            f.Close()
            Environment.CurrentDirectory = AlterOrdner
            ' Errors while deleting the folder are ignored, so cleanup cannot replace the test's
            ' own outcome.
            Try : Directory.Delete(Ordner, True) : Catch : End Try
        End Try
    End Sub

End Class
