Imports System.IO
Imports netDumbster.smtp

''' <summary>
''' Einsatzdokumentation des Clients gegen den echten Server im selben Testhost.
''' Die zweite Partei ist ein TestClient des Servers (Station TEST02), hinter der Lizenzprüfung
''' freigeschaltet.
''' </summary>
Public Class DokuTests

    Private Shared Function ZuSenden(F As MITARO.Form1) As Collection
        Return CType(Wert(F.FrmEDoku, "ZuSenden"), Collection)
    End Function

    ''' <summary>
    ''' Die zweite Partei T legt den Einsatz U.EID an (Beginn jetzt, Ort Musterstadt, dann die
    ''' weiteren Zeilen); FrmEDoku meldet sich als User hinter der Lizenzprüfung an, bekommt die
    ''' Einsatzliste (03) und öffnet den Einsatz daraus.
    ''' </summary>
    Private Shared Function EinsatzOeffnen(U As Umgebung, User As String, Pass As String, ParamArray Weitere() As String) As MITARO.Form1
        Dim EID As String = U.EID
        Dim Zeilen As String() = {Zeile(EID, "TEST02", 16, Now.ToString("dd.MM.yy HH:mm:ss")), Zeile(EID, "TEST02", 11, "Musterstadt")}.Concat(Weitere).ToArray
        For Each Z In Zeilen
            U.T.Sende(Z)
        Next
        Assert.NotNull(U.T.Lies(Zeilen.Last.Substring(Zeilen.Last.IndexOf("|TEST02|"))))
        Dim F = U.Starte(User, Pass)
        ' Die Anmeldung, die sonst beim Verbinden geht: der Server antwortet mit Gruppen und Einsatzliste
        F.FrmEDoku.SendeUpdate(4)
        Dim L As ListView = MITARO.My.MyProject.Forms.FrmEDokuEListe.lvwEListe
        Assert.True(Warte(Function() L.Items.Cast(Of ListViewItem).Any(Function(i) i.Tag.ToString = EID)))
        L.Items.Cast(Of ListViewItem).First(Function(i) i.Tag.ToString = EID).Selected = True
        MITARO.My.MyProject.Forms.FrmEDokuEListe.btnOeffnen.PerformClick()
        Assert.True(Warte(Function() F.FrmEDoku.cmbOrt.Text = "Musterstadt"))
        Return F
    End Function

    <Fact>
    Public Sub VerbindungZeigtOfflineOnlineUndLizenz()
        Using U As New Umgebung(13401)
            Dim F = U.Starte(Freigabe:=False)
            Dim Folge As New List(Of String)
            AddHandler F.FrmEDoku.lblClientStatus.TextChanged, Sub(o, e) Folge.Add(F.FrmEDoku.lblClientStatus.Text)
            Assert.True(Warte(Function() Folge.Contains("Lizenz?"), 10000))
            Assert.Equal({"OFFLINE", "Online 1", "Lizenz?"}, Folge.Take(3))
        End Using
    End Sub

    <Fact>
    Public Sub FalschesPasswortHinterDerLizenzZeigtPasswort()
        Using U As New Umgebung(13403)
            Dim F = U.Starte(Pass:="falsch")
            ' Keep-alive (99) wie nach 120 s ohne Senden: die nicht angemeldete Verbindung bekommt UNAUTHORIZED
            EDLastDataSent = Now.AddSeconds(-121)
            Assert.True(Warte(Function() F.FrmEDoku.lblClientStatus.Text = "Passwort?"))
        End Using
    End Sub

    <Fact>
    Public Sub EinsatzAusDerListeOeffnenUndBearbeiten()
        Using U As New Umgebung(13405)
            Dim F = EinsatzOeffnen(U, "admin", "geheim")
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
            Antworte(Sub(Dlg)
                         Dlg.Controls(0).Controls.OfType(Of TextBox)()(1).Text = "2"
                         Dlg.AcceptButton.PerformClick()
                     End Sub)
            D.mnuBerechtigungen.PerformClick()
            For Each Teil In {"|11|+|Beispieldorf", "|12|+|Hauptstraße", "|15|+|Brand 2", "|16|+|" & Beginn, "|31|+|Nord", "|111|+|1" & Chr(30) & "2" & Chr(30)}
                Assert.NotNull(U.T.Lies(Teil))
            Next
            ' Das Echo des Servers leert die Sendeschlange
            Assert.True(Warte(Function() ZuSenden(F).Count = 0))
            Dim EL = MITARO_Server.ModGlobals.EListe(MITARO_Server.ModGlobals.EListeNr(U.EID))
            Assert.Equal({"Beispieldorf", "Hauptstraße", "Brand 2", Beginn, "2"}, {EL.Ort, EL.Strasse, EL.StichwortText, EL.ZeitBeginn.ToString("dd.MM.yy HH:mm"), EL.GruppenRW})
            Dim EP As Integer = MITARO_Server.ModGlobals.PaketNr(U.EID)
            Assert.Contains(Enumerable.Range(0, 100).Select(Function(i) MITARO_Server.ModGlobals.Paket(EP, i)), Function(z) z IsNot Nothing AndAlso z.Contains("|31|+|Nord"))
        End Using
    End Sub

    ' Orte und Straßen aus den Beispiellisten (file-URL): Ort und Straße in anderer Schreibung
    ' verlassen übernimmt ihre Schreibung, füllt die Straßen und sendet ihre Koordinaten als Ziel (18)
    <Fact>
    Public Sub OrteUndStrassenAusDenListenSetzenDasZiel()
        Using U As New Umgebung(13417)
            Dim Liste = Function(Name As String) New Uri(Projektpfad("001_MITARO", "beispiel", Name)).AbsoluteUri
            Dim F = U.Starte(Cfg:={"URLORTE=" & Liste("Orte.txt"), "URLORTSLISTE=" & Liste("Ortsliste.txt")})
            Dim D = F.FrmEDoku
            MITARO.My.MyProject.Forms.FrmEDokuEListe.btnNeu.PerformClick()
            Assert.Contains("Neudorf", D.cmbOrt.Items.Cast(Of String))
            ' Getippt wie vom Benutzer: ins Textfeld der Box, ohne dass sie den Listeneintrag wählt
            CType(Wert(D.cmbOrt, "textbox_ctrl"), TextBox).Text = "beispieldorf"
            Rufe(D.cmbOrt, "OnLeave", EventArgs.Empty)
            Assert.Equal("Beispieldorf", D.cmbOrt.Text)
            Assert.Equal({"Hauptstraße", "Schulweg"}, D.cmbStrasse.Items.Cast(Of String))
            Assert.NotNull(U.T.Lies("|18|+|50241100" & Chr(30) & "9233700" & Chr(30) & "0"))
            ' Das Echo der Zeilen (11 wie getippt) baut die Straßenliste neu auf
            Assert.True(Warte(Function() ZuSenden(F).Count = 0))
            Assert.Equal({"Hauptstraße", "Schulweg"}, D.cmbStrasse.Items.Cast(Of String))
            Eingabe(D.cmbStrasse, " schulweg ")
            Assert.NotNull(U.T.Lies("|18|+|50240200" & Chr(30) & "9235000" & Chr(30) & "1"))
        End Using
    End Sub

    <Fact>
    Public Sub LeserBekommtNowrite()
        ' Der Leser hat nur Leserecht in Gruppe 1; die zweite Partei gibt den Einsatz der Gruppe 1
        Using U As New Umgebung(13407, "USER=admin|geheim|4|1" & vbCrLf & "USER=leser|lesen|2|||1")
            Dim F = EinsatzOeffnen(U, "leser", "lesen", Zeile(U.EID, "TEST02", 111, "1" & Chr(30) & Chr(30)))
            Eingabe(F.FrmEDoku.cmbOrt, "Beispieldorf")
            Assert.True(Warte(Function() F.FrmEDoku.lblStatus.Text = "Keine Schreiberechtigung!" And ZuSenden(F).Count = 0))
            Assert.Equal("Musterstadt", MITARO_Server.ModGlobals.EListe(MITARO_Server.ModGlobals.EListeNr(U.EID)).Ort)
        End Using
    End Sub

    <Fact>
    Public Sub ZeilenDerAnderenParteiErscheinenInFeldernListenUndLive()
        Using U As New Umgebung(13409)
            Dim D = EinsatzOeffnen(U, "admin", "geheim").FrmEDoku
            D.mnuFenLive.PerformClick()
            ' Die ersten 10 s nach der Übernahme (der Einsatz wird eingespielt) bleiben aus der Live-Ansicht
            EDZeitUebernommen = Now.AddSeconds(-11)
            U.T.Sende(Zeile(U.EID, "TEST02", 1, U.EID & Chr(30) & "Partner"))
            Assert.NotNull(U.T.Lies("|90|+|Client 1"))
            U.T.Sende(Zeile(U.EID, "TEST02", 11, "Beispieldorf"))
            U.T.Sende(Zeile(U.EID, "TEST02", 51, "Funk" & Chr(30) & "0: " & Chr(30) & "ELW" & Chr(30) & "Leitstelle" & Chr(30) & "Feuer" & Chr(31) & "aus" & Chr(30)))
            Assert.True(Warte(Function() D.cmbOrt.Text = "Beispieldorf" AndAlso D.lvwMeldungen.Items.Cast(Of ListViewItem).Any(Function(i) i.SubItems(5).Text = "Feuer" & vbNewLine & "aus")))
            Dim Live = MITARO.My.MyProject.Forms.FrmLive
            Assert.True(Live.Visible)
            Assert.Contains("Partner", Live.lstChatUsers.Items.Cast(Of String))
            Assert.Contains(Live.lvwEinsatz.Items.Cast(Of ListViewItem), Function(i) i.SubItems(1).Text = "Partner" AndAlso i.SubItems(4).Text = "Beispieldorf")
        End Using
    End Sub

    <Fact>
    Public Sub SchliessenMeldetDenTeilnehmerAb()
        Using U As New Umgebung(13411)
            Dim F = EinsatzOeffnen(U, "admin", "geheim")
            ' Mit dem Keep-alive gehört die zweite Partei keinem Einsatz an: der Server meldet ihr
            ' das Trennen nicht, das "90 -" kommt nur von FrmEDoku selbst
            U.T.Sende(Zeile(Now.ToString("yyyyMMddHHmmss") & "KA", "TEST02", 99, "KEEPALIVE"))
            Warte(Function() False, 300)
            F.FrmEDoku.Close()
            Assert.NotNull(U.T.Lies("|90|-|Client 1" & Chr(30)))
            Assert.True(File.Exists("ZuSenden.mitaro"))
        End Using
    End Sub

    <Fact>
    Public Sub Regeln_SendeschlangeBisZumEchoUndZeilenrahmen()
        Using U As New Umgebung(13415)
            ' Aus der vorigen Sitzung ohne Echo geblieben: geladen und beim Verbinden wiederholt
            File.WriteAllLines("ZuSenden.mitaro", {Zeile(U.EID, EigeneID, 11, "Musterstadt")}, Text.Encoding.Default)
            Dim F = U.Starte()
            Assert.Equal(1, ZuSenden(F).Count)
            Assert.NotNull(U.T.Lies("|11|+|Musterstadt"))
            Assert.True(Warte(Function() ZuSenden(F).Count = 0))
            ' Zeilenumbrüche im Text gehen als Chr(31): die Zeile bleibt eine Zeile, ihr Echo leert die Schlange
            F.FrmEDoku.SendeUpdate(U.EID, 14, "Zeile 1" & vbCrLf & "Zeile 2", "+", "")
            Assert.NotNull(U.T.Lies("|14|+|Zeile 1" & Chr(31) & "Zeile 2"))
            Assert.True(Warte(Function() ZuSenden(F).Count = 0))
            ' Empfang: erst CRLF schließt eine Zeile ab, auch über zwei Datenstücke hinweg
            Dim Z = {"EINS", "ZWEI"}.Select(Function(E) Encrypt(Zeile(E, "eSRV01", "03", "1" & Chr(30) & "Brand" & Chr(30) & "Musterstadt" & Chr(30) & Chr(30) & Chr(30) & Chr(30) & Now.ToString("dd.MM.yy HH:mm:ss") & Chr(30) & "01.01.00 00:00:00|2"), EDKey)).ToArray
            Dim Da = Function(E As String) EListe.Any(Function(x) x IsNot Nothing AndAlso x.EID = E)
            Rufe(F.FrmEDoku, "cl2_ReceivedData", Z(0).Substring(0, 30))
            Assert.False(Da("EINS"))
            Rufe(F.FrmEDoku, "cl2_ReceivedData", Z(0).Substring(30) & vbCrLf & Z(1) & vbCrLf)
            Assert.True(Da("EINS") And Da("ZWEI"))
        End Using
    End Sub

    <Fact>
    Public Sub EinsatzmailGehtAlsTyp8AnDenServer()
        Using Smtp = SimpleSmtpServer.Start(13419), U As New Umgebung(13413, "SMTPSERVER=127.0.0.1", "SMTPPORT=13419", "SMTPSSL=0", "SMTPFROM=server@example.org")
            Dim F = EinsatzOeffnen(U, "admin", "geheim", Zeile(U.EID, "TEST02", 15, "Brand"))
            ' MAIL1 bei der Anmeldung schaltet den Menüpunkt frei
            Assert.True(F.FrmEDoku.mnuEinsatzMail.Enabled)
            F.FrmEDoku.mnuEinsatzMail.PerformClick()
            Dim M = MITARO.My.MyProject.Forms.FrmEDokuSendeMail
            Assert.Equal(U.EID, M.MailEID)
            Dim Betreff As String = M.txtBetreff.Text
            M.txtEmpfaenger.Text = "leitung@example.org"
            M.btnSenden.PerformClick()
            Assert.True(Warte(Function() Smtp.ReceivedEmailCount = 1))
            Assert.Equal(Betreff, Smtp.ReceivedEmail(0).Subject)
            Assert.Equal("leitung@example.org", Smtp.ReceivedEmail(0).ToAddresses(0).ToString)
        End Using
    End Sub

End Class
