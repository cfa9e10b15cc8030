Imports System.IO

' Ein UI-Thread und globale Zustände je Testhost: Tests nacheinander
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hilfen der Clienttests: Form1 mit der Einsatzdokumentation im Ordner des zuvor gestarteten
''' Servers (StarteServer) starten und beenden; Meldungsfenster werden geschlossen.
''' </summary>
Module ClientTestHilfe

    Private WithEvents Meldungen As New Timer With {.Interval = 300}

    ''' <summary>
    ''' Startet Form1 mit dravaZa.cfg (Server 127.0.0.1:Port, Benutzer und Passwort). Freigabe:
    ''' hinter der Lizenzprüfung übernimmt FrmEDoku eine schon verbundene Verbindung, die wie in
    ''' Freischalten mit den Aufrufen eines gewährten Logins freigeschaltet ist (ein falsches
    ''' Passwort ergibt dabei AuthLevel 0).
    ''' </summary>
    Public Function StarteClient(S As MITARO_Server.Form1, Port As Integer, User As String, Pass As String, Freigabe As Boolean) As MITARO.Form1
        File.WriteAllLines("dravaZa.cfg", {"EDSERVER1ADR=127.0.0.1", "EDSERVER1PORT=" & Port, "KRYPT=BeispielSchluesselClients", "EDUSERNAME=" & User, "EDPASSWORT=" & Pass, "CHATUSERNAME=Client 1"})
        Dim C As New MITARO.TCPClientAHK
        If Freigabe Then
            C.Connect("127.0.0.1", Port)
            Warte(Function() C.IsConnected)
            Dim IPPort As String = CType(Wert(C, "Sock"), Net.Sockets.TcpClient).Client.LocalEndPoint.ToString
            Warte(Function() S.ClListeIndex(IPPort) >= 0)
            CType(Wert(S, "s"), MITARO_Server.TCPsck.NetServer).AuthorizeClient(IPPort, User)
            S.ClSetAuthorized(IPPort, MITARO_Server.ModGlobals.CheckPassword(User & Chr(30) & Pass), User, Now.ToString("dd.MM.yy HH:mm:ss"))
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
        MITARO.ModGlobals.MailServerAvailable = 0
    End Sub

    ' Meldungsfenster (MsgBox) sind modal und hielten den Test an
    Private Sub Meldungen_Tick(sender As Object, e As EventArgs) Handles Meldungen.Tick
        For Each F As Form In Application.OpenForms.Cast(Of Form).ToList
            If F.GetType.Name.Contains("MessageBox") Then F.Close()
        Next
    End Sub

End Module
