Imports System.IO

' Ein UI-Thread und globale Zustände je Testhost: Tests nacheinander
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hilfen der Clienttests: Form1 mit der Einsatzdokumentation im Ordner des zuvor gestarteten
''' Servers (StarteServer) starten und beenden; Meldungsfenster werden geschlossen.
''' </summary>
Module ClientTestHilfe

    ''' <summary>Schließt alle 300 ms die Meldungsfenster (MsgBox), die modal den Test anhielten.</summary>
    Friend WithEvents Meldungen As New Timer With {.Interval = 300}

    ''' <summary>
    ''' Startet Form1 mit dravaZa.cfg (Server 127.0.0.1:Port, Statusverbindung Port + 1, Benutzer
    ''' und Passwort). Freigabe: hinter der Lizenzprüfung übernimmt FrmEDoku eine schon verbundene
    ''' Verbindung, die wie in Freischalten mit den Aufrufen eines gewährten Logins freigeschaltet
    ''' ist (ein falsches Passwort ergibt dabei AuthLevel 0). Cfg: weitere Zeilen der Konfiguration.
    ''' </summary>
    Public Function StarteClient(S As MITARO_Server.Form1, Port As Integer, User As String, Pass As String, Freigabe As Boolean, Optional Cfg() As String = Nothing) As MITARO.Form1
        File.WriteAllLines("dravaZa.cfg", {"EDSERVER1ADR=127.0.0.1", "EDSERVER1PORT=" & Port, "KRYPT=" & EDKey, "EDUSERNAME=" & User, "EDPASSWORT=" & Pass, "CHATUSERNAME=Client 1", "SERVER1ADR=127.0.0.1", "SERVER1PORT=" & Port + 1, "KRYPTSTATUS=" & AAFKey}.Concat(If(Cfg, {})))
        Dim C As New MITARO.TCPClientAHK
        If Freigabe Then
            C.Connect("127.0.0.1", Port)
            Warte(Function() C.IsConnected)
            Dim IPPort As String = CType(Wert(C, "Sock"), Net.Sockets.TcpClient).Client.LocalEndPoint.ToString
            Warte(Function() S.ClListeIndex(IPPort) >= 0)
            Freischalten(S, IPPort, User & Chr(30) & Pass)
        End If
        Meldungen.Start()
        Dim F As MITARO.Form1 = MITARO.My.MyProject.Forms.Form1
        F.Show()
        ' Vor dem ersten Tick von TimerCheckConnect, der sonst selbst verbindet
        If Freigabe Then F.FrmEDoku.cl = C
        Return F
    End Function

    ''' <summary>Schließt Form1 (und damit FrmEDoku) und leert die Einsatzliste und Teilnehmer.</summary>
    Public Sub BeendeClient(F As MITARO.Form1)
        F.Close()
        Warte(Function() False, 200)
        Meldungen.Stop()
        Array.Clear(MITARO.ModGlobals.EListe, 0, MITARO.ModGlobals.EListe.Length)
        MITARO.ModGlobals.ChatClientListe.Clear()
        MITARO.ModGlobals.EinsatzColl.Clear()
        MITARO.ModGlobals.FMScoll.Clear()
        MITARO.ModGlobals.MailServerAvailable = 0
        Array.Clear(MITARO.ModGlobals.Orte, 0, MITARO.ModGlobals.Orte.Length)
        MITARO.ModGlobals.OrteStr = {}
        MITARO.ModGlobals.URLOrte = "" : MITARO.ModGlobals.URLOrtsliste = ""
    End Sub

    Private Sub Meldungen_Tick(sender As Object, e As EventArgs) Handles Meldungen.Tick
        For Each F As Form In Application.OpenForms.Cast(Of Form).ToList
            If F.GetType.Name.Contains("MessageBox") Then F.Close()
        Next
    End Sub

    ''' <summary>Wie ein Benutzer: Text eingeben und das Feld verlassen.</summary>
    Public Sub Eingabe(C As Control, Text As String)
        C.Text = Text
        Rufe(C, "OnLeave", EventArgs.Empty)
    End Sub

End Module

''' <summary>
''' Server auf Port (AAFLOCALPORT Port + 1, dazu Cfg) mit der zweiten Partei T, als admin hinter der
''' Lizenzprüfung freigeschaltet; Starte öffnet den Client. Port 0: nur der Client, offline in einem
''' leeren Ordner. Dispose beendet alles.
''' </summary>
Friend Class Umgebung
    Implements IDisposable
    Public S As MITARO_Server.Form1, F As MITARO.Form1, T As TestClient, Port As Integer, Ordner As String, EID As String = NeueEID()

    Public Sub New(Port As Integer, ParamArray Cfg() As String)
        Me.Port = Port
        If Port = 0 Then
            Ordner = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "mitaro_client_" & Guid.NewGuid.ToString("N"))).FullName
            Environment.CurrentDirectory = Ordner
        Else
            S = StarteServer({"SERVERPORT=" & Port, "AAFLOCALPORT=" & Port + 1}.Concat(Cfg).ToArray)
            T = Angemeldet(S, Port)
        End If
    End Sub

    ''' <summary>Startet den Client; mit Server und Freigabe hinter der Lizenzprüfung freigeschaltet.</summary>
    Public Function Starte(Optional User As String = "admin", Optional Pass As String = "geheim", Optional Freigabe As Boolean = True, Optional Cfg() As String = Nothing) As MITARO.Form1
        F = StarteClient(S, If(Port = 0, 13599, Port), User, Pass, Freigabe And Port > 0, Cfg)
        Return F
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If F IsNot Nothing Then BeendeClient(F)
        If T IsNot Nothing Then T.Dispose()
        If S IsNot Nothing Then BeendeServer(S)
        If Ordner IsNot Nothing Then Directory.Delete(Ordner, True)
    End Sub
End Class
