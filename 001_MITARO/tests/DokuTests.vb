Imports System.IO
Imports netDumbster.smtp

''' <summary>
''' Einsatzdokumentation des Clients gegen den echten Server im selben Testhost (C2-C5, C9, C13).
''' Die zweite Partei ist ein TestClient des Servers (Station TEST02), hinter der Lizenzprüfung
''' freigeschaltet.
''' </summary>
Public Class DokuTests

    Private Const Key As String = "BeispielSchluesselClients"

    Private Shared Function Zeile(EID As String, Typ As Integer, Daten As String, Optional Op As String = "+") As String
        Return EID & "|" & Now.ToString("dd.MM.yy HH:mm:ss") & "|TEST02|" & Typ & "|" & Op & "|" & Daten
    End Function

    ' Wie ein Benutzer: Text eingeben und das Feld verlassen
    Private Shared Sub Eingabe(C As Control, Text As String)
        C.Text = Text
        GetType(Control).GetMethod("OnLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(C, {EventArgs.Empty})
    End Sub

    Private Shared Function ZuSenden(F As MITARO.Form1) As Collection
        Return CType(Wert(F.FrmEDoku, "ZuSenden"), Collection)
    End Function

    ''' <summary>
    ''' Die zweite Partei (als User freigeschaltet) legt den Einsatz an (Beginn jetzt, Ort
    ''' Musterstadt, dann die weiteren Zeilen); FrmEDoku meldet sich hinter der Lizenzprüfung an,
    ''' bekommt die Einsatzliste (03) und öffnet den Einsatz daraus.
    ''' </summary>
    Private Shared Function EinsatzOeffnen(S As MITARO_Server.Form1, Port As Integer, T As TestClient, User As String, Pass As String, EID As String, ParamArray Weitere() As String) As MITARO.Form1
        Freischalten(S, T, User & Chr(30) & Pass)
        Dim Zeilen As String() = {Zeile(EID, 16, Now.ToString("dd.MM.yy HH:mm:ss")), Zeile(EID, 11, "Musterstadt")}.Concat(Weitere).ToArray
        For Each Z In Zeilen
            T.Sende(Z)
        Next
        Assert.NotNull(T.Lies(Zeilen.Last.Substring(Zeilen.Last.IndexOf("|TEST02|"))))
        Dim F = StarteClient(S, Port, User, Pass, True)
        ' Die Anmeldung, die sonst beim Verbinden geht: der Server antwortet mit Gruppen und Einsatzliste
        F.FrmEDoku.SendeUpdate(4)
        Dim L As ListView = MITARO.My.MyProject.Forms.FrmEDokuEListe.lvwEListe
        Assert.True(Warte(Function() L.Items.Cast(Of ListViewItem).Any(Function(i) i.Tag.ToString = EID)))
        L.Items.Cast(Of ListViewItem).First(Function(i) i.Tag.ToString = EID).Selected = True
        MITARO.My.MyProject.Forms.FrmEDokuEListe.btnOeffnen.PerformClick()
        Assert.True(Warte(Function() F.FrmEDoku.cmbOrt.Text = "Musterstadt"))
        Return F
    End Function

    Private Shared Sub Beenden(S As MITARO_Server.Form1, F As MITARO.Form1)
        If F IsNot Nothing Then BeendeClient(F)
        BeendeServer(S)
        Array.Clear(MITARO_Server.ModGlobals.Paket, 0, MITARO_Server.ModGlobals.Paket.Length)
        Array.Clear(MITARO_Server.ModGlobals.EListe, 0, MITARO_Server.ModGlobals.EListe.Length)
        MITARO_Server.ModGlobals.ClColl.Clear()
    End Sub

    <Fact>
    Public Sub C2_VerbindungZeigtOfflineOnlineUndLizenz()
        Dim S = StarteServer("SERVERPORT=13401", "AAFLOCALPORT=13402")
        Dim F As MITARO.Form1 = Nothing
        Try
            F = StarteClient(S, 13401, "admin", "geheim", False)
            Dim Folge As New List(Of String)
            AddHandler F.FrmEDoku.lblClientStatus.TextChanged, Sub(o, e) Folge.Add(F.FrmEDoku.lblClientStatus.Text)
            Assert.True(Warte(Function() Folge.Contains("Lizenz?"), 10000))
            Assert.Equal({"OFFLINE", "Online 1", "Lizenz?"}, Folge.Take(3))
        Finally
            Beenden(S, F)
        End Try
    End Sub

    <Fact>
    Public Sub C2_FalschesPasswortHinterDerLizenzZeigtPasswort()
        Dim S = StarteServer("SERVERPORT=13403", "AAFLOCALPORT=13404")
        Dim F As MITARO.Form1 = Nothing
        Try
            F = StarteClient(S, 13403, "admin", "falsch", True)
            ' Keep-alive (99) wie nach 120 s ohne Senden: die nicht angemeldete Verbindung bekommt UNAUTHORIZED
            EDLastDataSent = Now.AddSeconds(-121)
            Assert.True(Warte(Function() F.FrmEDoku.lblClientStatus.Text = "Passwort?"))
        Finally
            Beenden(S, F)
        End Try
    End Sub

    <Fact>
    Public Sub C3C4_EinsatzAusDerListeOeffnenUndBearbeiten()
        Dim S = StarteServer("SERVERPORT=13405", "AAFLOCALPORT=13406")
        Dim F As MITARO.Form1 = Nothing
        Try
            Using T As New TestClient(13405, Key)
                Dim EID As String = Now.ToString("yyyyMMddHHmmssfff") & "C"
                F = EinsatzOeffnen(S, 13405, T, "admin", "geheim", EID)
                Dim D = F.FrmEDoku
                Dim Beginn As String = Now.AddHours(-1).ToString("dd.MM.yy HH:mm")
                Eingabe(D.cmbOrt, "Beispieldorf")
                Eingabe(D.cmbStrasse, "Hauptstraße")
                Eingabe(D.cmbStichwort, "Brand 2")
                Eingabe(D.txtZeitBeginn, Beginn)
                D.btnAbschnitt.PerformClick()
                Dim A = MITARO.My.MyProject.Forms.FrmEDokuAbschnitte
                CType(Wert(A, "txtAbschnitt"), TextBox())(1).Text = "Nord"
                A.btnSpeichern.PerformClick()
                ' Berechtigungen: im Dialog Schreibrecht für Gruppe 2 eintragen
                Dim Dialog As New Timer With {.Interval = 200}
                AddHandler Dialog.Tick, Sub()
                                            For Each Dlg In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Text = "Berechtigungen").ToList
                                                Dlg.Controls(0).Controls.OfType(Of TextBox)()(1).Text = "2"
                                                Dlg.AcceptButton.PerformClick()
                                            Next
                                        End Sub
                Dialog.Start()
                D.mnuBerechtigungen.PerformClick()
                Dialog.Stop()
                For Each Teil In {"|11|+|Beispieldorf", "|12|+|Hauptstraße", "|15|+|Brand 2", "|16|+|" & Beginn, "|31|+|Nord", "|111|+|1" & Chr(30) & "2" & Chr(30)}
                    Assert.NotNull(T.Lies(Teil))
                Next
                ' Das Echo des Servers leert die Sendeschlange
                Assert.True(Warte(Function() ZuSenden(F).Count = 0))
                Dim EL = MITARO_Server.ModGlobals.EListe(MITARO_Server.ModGlobals.EListeNr(EID))
                Assert.Equal({"Beispieldorf", "Hauptstraße", "Brand 2", Beginn, "2"}, {EL.Ort, EL.Strasse, EL.StichwortText, EL.ZeitBeginn.ToString("dd.MM.yy HH:mm"), EL.GruppenRW})
                Dim EP As Integer = MITARO_Server.ModGlobals.PaketNr(EID)
                Assert.Contains(Enumerable.Range(0, 100).Select(Function(i) MITARO_Server.ModGlobals.Paket(EP, i)), Function(z) z IsNot Nothing AndAlso z.Contains("|31|+|Nord"))
            End Using
        Finally
            Beenden(S, F)
        End Try
    End Sub

    <Fact>
    Public Sub C4_LeserBekommtNowrite()
        ' Der Leser hat nur Leserecht in Gruppe 1; die zweite Partei gibt den Einsatz der Gruppe 1
        Dim S = StarteServer("SERVERPORT=13407", "AAFLOCALPORT=13408", "USER=leser|lesen|2|||1")
        Dim F As MITARO.Form1 = Nothing
        Try
            Using T As New TestClient(13407, Key)
                Dim EID As String = Now.ToString("yyyyMMddHHmmssfff") & "C"
                F = EinsatzOeffnen(S, 13407, T, "leser", "lesen", EID, Zeile(EID, 111, "1" & Chr(30) & Chr(30)))
                Eingabe(F.FrmEDoku.cmbOrt, "Beispieldorf")
                Assert.True(Warte(Function() F.FrmEDoku.lblStatus.Text = "Keine Schreiberechtigung!" And ZuSenden(F).Count = 0))
                Assert.Equal("Musterstadt", MITARO_Server.ModGlobals.EListe(MITARO_Server.ModGlobals.EListeNr(EID)).Ort)
            End Using
        Finally
            Beenden(S, F)
        End Try
    End Sub

    <Fact>
    Public Sub C5_ZeilenDerAnderenParteiErscheinenInFeldernListenUndLive()
        Dim S = StarteServer("SERVERPORT=13409", "AAFLOCALPORT=13410")
        Dim F As MITARO.Form1 = Nothing
        Try
            Using T As New TestClient(13409, Key)
                Dim EID As String = Now.ToString("yyyyMMddHHmmssfff") & "C"
                F = EinsatzOeffnen(S, 13409, T, "admin", "geheim", EID)
                Dim D = F.FrmEDoku
                D.mnuFenLive.PerformClick()
                ' Die ersten 10 s nach der Übernahme (der Einsatz wird eingespielt) bleiben aus der Live-Ansicht
                EDZeitUebernommen = Now.AddSeconds(-11)
                T.Sende(Zeile(EID, 1, EID & Chr(30) & "Partner"))
                Assert.NotNull(T.Lies("|90|+|Client 1"))
                T.Sende(Zeile(EID, 11, "Beispieldorf"))
                T.Sende(Zeile(EID, 51, "Funk" & Chr(30) & "0: " & Chr(30) & "ELW" & Chr(30) & "Leitstelle" & Chr(30) & "Feuer" & Chr(31) & "aus" & Chr(30)))
                Assert.True(Warte(Function() D.cmbOrt.Text = "Beispieldorf" AndAlso D.lvwMeldungen.Items.Cast(Of ListViewItem).Any(Function(i) i.SubItems(5).Text = "Feuer" & vbNewLine & "aus")))
                Dim Live = MITARO.My.MyProject.Forms.FrmLive
                Assert.True(Live.Visible)
                Assert.Contains("Partner", Live.lstChatUsers.Items.Cast(Of String))
                Assert.Contains(Live.lvwEinsatz.Items.Cast(Of ListViewItem), Function(i) i.SubItems(1).Text = "Partner" AndAlso i.SubItems(4).Text = "Beispieldorf")
            End Using
        Finally
            Beenden(S, F)
        End Try
    End Sub

    <Fact>
    Public Sub C13_SchliessenMeldetDenTeilnehmerAb()
        Dim S = StarteServer("SERVERPORT=13411", "AAFLOCALPORT=13412")
        Dim F As MITARO.Form1 = Nothing
        Try
            Using T As New TestClient(13411, Key)
                Dim EID As String = Now.ToString("yyyyMMddHHmmssfff") & "C"
                F = EinsatzOeffnen(S, 13411, T, "admin", "geheim", EID)
                ' Mit dem Keep-alive gehört die zweite Partei keinem Einsatz an: der Server meldet ihr
                ' das Trennen nicht, das "90 -" kommt nur von FrmEDoku selbst
                T.Sende(Now.ToString("yyyyMMddHHmmss") & "KA|" & Now.ToString("dd.MM.yy HH:mm:ss") & "|TEST02|99|+|KEEPALIVE")
                Warte(Function() False, 300)
                F.FrmEDoku.Close()
                Assert.NotNull(T.Lies("|90|-|Client 1" & Chr(30)))
                Assert.True(File.Exists("ZuSenden.mitaro"))
            End Using
        Finally
            Beenden(S, F)
        End Try
    End Sub

    <Fact>
    Public Sub Regeln_SendeschlangeBisZumEchoUndZeilenrahmen()
        Dim S = StarteServer("SERVERPORT=13415", "AAFLOCALPORT=13416")
        Dim F As MITARO.Form1 = Nothing
        Try
            Using T As New TestClient(13415, Key)
                Freischalten(S, T, "admin" & Chr(30) & "geheim")
                Dim EID As String = Now.ToString("yyyyMMddHHmmssfff") & "C"
                ' Aus der vorigen Sitzung ohne Echo geblieben: geladen und beim Verbinden wiederholt
                File.WriteAllLines("ZuSenden.mitaro", {EID & "|" & Now.ToString("dd.MM.yy HH:mm:ss") & "|" & EigeneID & "|11|+|Musterstadt"}, Text.Encoding.Default)
                F = StarteClient(S, 13415, "admin", "geheim", True)
                Assert.Equal(1, ZuSenden(F).Count)
                Assert.NotNull(T.Lies("|11|+|Musterstadt"))
                Assert.True(Warte(Function() ZuSenden(F).Count = 0))
                ' Zeilenumbrüche im Text gehen als Chr(31): die Zeile bleibt eine Zeile, ihr Echo leert die Schlange
                F.FrmEDoku.SendeUpdate(EID, 14, "Zeile 1" & vbCrLf & "Zeile 2", "+", "")
                Assert.NotNull(T.Lies("|14|+|Zeile 1" & Chr(31) & "Zeile 2"))
                Assert.True(Warte(Function() ZuSenden(F).Count = 0))
            End Using
            ' Empfang: erst CRLF schließt eine Zeile ab, auch über zwei Datenstücke hinweg
            Dim Empfang = GetType(MITARO.FrmEDoku).GetMethod("cl2_ReceivedData", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim Z = {"EINS", "ZWEI"}.Select(Function(E) Encrypt(E & "|" & Now.ToString("dd.MM.yy HH:mm:ss") & "|eSRV01|03|+|1" & Chr(30) & "Brand" & Chr(30) & "Musterstadt" & Chr(30) & Chr(30) & Chr(30) & Chr(30) & Now.ToString("dd.MM.yy HH:mm:ss") & Chr(30) & "01.01.00 00:00:00|2", Key)).ToArray
            Dim Da = Function(E As String) EListe.Any(Function(x) x IsNot Nothing AndAlso x.EID = E)
            Empfang.Invoke(F.FrmEDoku, {Z(0).Substring(0, 30)})
            Assert.False(Da("EINS"))
            Empfang.Invoke(F.FrmEDoku, {Z(0).Substring(30) & vbCrLf & Z(1) & vbCrLf})
            Assert.True(Da("EINS") And Da("ZWEI"))
        Finally
            Beenden(S, F)
        End Try
    End Sub

    <Fact>
    Public Sub C9_EinsatzmailGehtAlsTyp8AnDenServer()
        Using Smtp = SimpleSmtpServer.Start(13419)
            Dim S = StarteServer("SERVERPORT=13413", "AAFLOCALPORT=13414", "SMTPSERVER=127.0.0.1", "SMTPPORT=13419", "SMTPSSL=0", "SMTPFROM=server@example.org")
            Dim F As MITARO.Form1 = Nothing
            Try
                Using T As New TestClient(13413, Key)
                    Dim EID As String = Now.ToString("yyyyMMddHHmmssfff") & "C"
                    F = EinsatzOeffnen(S, 13413, T, "admin", "geheim", EID, Zeile(EID, 15, "Brand"))
                    ' MAIL1 bei der Anmeldung schaltet den Menüpunkt frei
                    Assert.True(F.FrmEDoku.mnuEinsatzMail.Enabled)
                    F.FrmEDoku.mnuEinsatzMail.PerformClick()
                    Dim M = MITARO.My.MyProject.Forms.FrmEDokuSendeMail
                    Assert.Equal(EID, M.MailEID)
                    Dim Betreff As String = M.txtBetreff.Text
                    M.txtEmpfaenger.Text = "leitung@example.org"
                    M.btnSenden.PerformClick()
                    Assert.True(Warte(Function() Smtp.ReceivedEmailCount = 1))
                    Assert.Equal(Betreff, Smtp.ReceivedEmail(0).Subject)
                    Assert.Equal("leitung@example.org", Smtp.ReceivedEmail(0).ToAddresses(0).ToString)
                End Using
            Finally
                Beenden(S, F)
                MITARO_Server.ModGlobals.SMTPServer = ""
            End Try
        End Using
    End Sub

End Class
