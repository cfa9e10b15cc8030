Imports System.Drawing
Imports System.IO
Imports MITARO_Server
Imports MITARO_Server.ModGlobals

''' <summary>
''' Einsatzliste, Schließen, Lizenzprüfung, Geheimnisse in der Konfiguration und Web-Aufrufe.
''' Ports 13100-13199.
''' </summary>
Public Class ServerFensterTests

    ''' <summary>
    ''' Selects the item whose Tag holds the EID. First throws when no such item exists, which fails
    ''' the test.
    ''' </summary>
    Private Shared Sub Waehle(Liste As ListView, EID As String)
        Liste.Items.Cast(Of ListViewItem).First(Function(i) i.Tag.ToString = EID).Selected = True
    End Sub

    <Fact>
    Public Sub EinsatzlisteFarbenNeuSendenUndExport()
        Dim Frm = StarteServer("SERVERPORT=13101", "AAFLOCALPORT=13102")
        Dim EID As String = "20S4NEU", Alt As String = "20S4ALT"
        Try
            Using C = Angemeldet(Frm, 13101)
                C.Sende(Zeile(EID, "T1", "15", "Brand"))
                ' This operation has no keyword, only a type-16 value dated three days back.
                C.Sende(Zeile(Alt, "T1", "16", Now.AddDays(-3).ToString("dd.MM.yy HH:mm:ss")))
                Dim Liste = CType(Wert(Frm, "lvwEListe"), ListView)
                Assert.True(Warte(Function() Liste.Items.Count = 2))
                ' The order is checked too: the operation with keyword "Brand" comes first and
                ' shows it, and the older one shows empty text.
                Assert.Equal({"Brand", ""}, Liste.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                ' Yellow marks the current operation, light gray the one dated three days back.
                Assert.Equal({Color.Yellow, Color.LightGray}, Liste.Items.Cast(Of ListViewItem).Select(Function(i) i.BackColor))

                ' Timer1 schickt geänderte Einsätze erneut als 03 an die Clients.
                CType(Wert(Frm, "Timer1"), Timer).Interval = 300
                ' The shorter interval lets the resend arrive within Lies' five-second wait. The
                ' line must carry the keyword between two character-30 separators.
                Assert.NotNull(C.Lies("|03|+|" & Chr(30) & "Brand" & Chr(30)))

                Dim Datei As String = Path.Combine(Environment.CurrentDirectory, "export.mitaro")
                Waehle(Liste, EID)
                ' Antworte must be armed before the menu click. The save dialog blocks in
                ' ShowDialog, and only the timer running inside its message loop can fill in the
                ' file name and press Save.
                Antworte(Sub(F)
                             Suche(Of ComboBox)(F, Function(x) x.Text.EndsWith("_export.mitaro")).Text = Datei
                             Klicke(F, "Save", "Speichern")
                         End Sub)
                CType(Wert(Frm, "mniEinsatzExport"), ToolStripMenuItem).PerformClick()
                Dim Export() As String = File.ReadAllLines(Datei)
                ' The export must hold the operation's Paket row in order, with its empty slots
                ' left out, so any change to how Paket is filled changes the export.
                Assert.Equal(Enumerable.Range(0, UBound(Paket, 2) + 1).Select(Function(i) Paket(PaketNr(EID), i)).Where(Function(z) z <> ""), Export)
                Assert.Contains(Export, Function(z) z.EndsWith("|15|+|Brand"))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub EinsatzLoeschen_NachRueckfrageDateienWegUnd03MinusAnClients()
        Dim Frm = StarteServer("SERVERPORT=13111", "AAFLOCALPORT=13112")
        Dim EID As String = "20S4LOESCH"
        Try
            Using C = Angemeldet(Frm, 13111)
                C.Sende(Zeile(EID, "T1", "15", "Loeschen"))
                Dim Liste = CType(Wert(Frm, "lvwEListe"), ListView)
                Assert.True(Warte(Function() Liste.Items.Count = 1))
                Dim Log As String = Path.Combine(Environment.CurrentDirectory, "Einsätze", EID & LogExtension)
                Assert.True(File.Exists(Log))
                Dim Nr As Integer = PaketNr(EID)
                ' Filling the last slot shows whether deleting clears the whole row up to its
                ' final column.
                Paket(Nr, UBound(Paket, 2)) = "alt"
                Dim Menue = CType(Wert(Frm, "mniLoeschen"), ToolStripMenuItem)

                ' "Nein" läßt den Einsatz stehen.
                Waehle(Liste, EID)
                Antworte(Sub(F) Klicke(F, "No", "Nein"))
                Menue.PerformClick()
                Assert.Equal(1, Liste.Items.Count)

                ' After "Ja" the deletion must reach every place: a 03 line with operator "-" to
                ' the client, the list item, the log file, EListe, the Paket row and the
                ' $-delimited list of deleted EIDs.
                Antworte(Sub(F) Klicke(F, "Yes", "Ja"))
                Menue.PerformClick()
                Assert.StartsWith(EID & "|", C.Lies("|03|-|"))
                Assert.Equal(0, Liste.Items.Count)
                Assert.False(File.Exists(Log))
                Assert.DoesNotContain(EListe, Function(x) x IsNot Nothing AndAlso x.EID = EID)
                Assert.True(Enumerable.Range(0, UBound(Paket, 2) + 1).All(Function(i) Paket(Nr, i) Is Nothing))
                Assert.Contains("$" & EID & "$", GeloeschteEinsaetze)
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub SchliessenFragtUndFalschesPasswortLaesstServerLaufen()
        Dim Frm = StarteServer("SERVERPORT=13121", "AAFLOCALPORT=13122")
        Try
            ' Hinter der Lizenz (DemoMode 0) fragt der Server nach dem ENDEPW.
            DemoMode = 0
            Assert.Equal("ende", EndPW)
            Antworte(Sub(F)
                         CType(Wert(F, "txtPasswort"), TextBox).Text = "falsch"
                         Klicke(F, "Beenden")
                     End Sub)
            ' A wrong password refuses the close and leaves EndPW as loaded from the
            ' configuration.
            Frm.Close()
            Assert.Equal("ende", EndPW)
            ' Ohne ENDEPW fragt er nur; Abbrechen läßt ihn laufen.
            EndPW = ""
            Antworte(Sub(F) Klicke(F, "Cancel", "Abbrechen"))
            Frm.Close()
            ' The form stays visible and still takes connections: a new client shows up in its
            ' client list.
            Assert.True(Frm.Visible)
            Using C As New TestClient(13121, EDKey)
                Assert.True(Warte(Function() Frm.ClListeIndex(C.IPPort) >= 0))
            End Using

            ' Das richtige Passwort mit der Eingabetaste leert EndPW; dann schlösse Form1 (End).
            EndPW = "ende"
            Using P As New FrmEndePW
                Antworte(Sub(F)
                             CType(Wert(F, "txtPasswort"), TextBox).Text = "ende"
                             ' Rufe invokes the private KeyDown handler with Enter, the same path
                             ' a real keypress in the box takes.
                             Rufe(F, "txtPasswort_KeyDown", F, New KeyEventArgs(Keys.Enter))
                         End Sub)
                Assert.Equal(DialogResult.OK, P.ShowDialog())
                Assert.Equal("", EndPW)
            End Using
        Finally
            ' Zuruecksetzen in BeendeServer resets neither DemoMode nor EndPW, so they are
            ' restored here for the tests that follow.
            DemoMode = 1
            EndPW = "ende"
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub LizenzserverNichtErreichbarStehtImFenster()
        Dim Frm = StarteServer("SERVERPORT=13131", "AAFLOCALPORT=13132")
        Try
            Dim L = CType(Wert(Frm, "lblFehler"), Label)
            Assert.True(L.Visible)
            Assert.Equal("Fehler: Lizenzserver nicht erreichbar!", L.Text)
            ' With the license server unreachable, the form shows the error and stays in demo mode
            ' 1.
            Assert.Equal(1, DemoMode)
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub KlartextGeheimnisseWerdenVerschluesseltUndWiederGelesen()
        ' The three secrets are given in plain text, so the start has to move them into encrypted
        ' lines.
        Dim Frm = StarteServer("SERVERPORT=13141", "AAFLOCALPORT=13142", "SMTPUSER=mailer", "SMTPPASS=pass wort", "DIVERAALARMKEY=diverakey1")
        Try
            Dim Cfg() As String = File.ReadAllLines(FileNameConfigFull)
            Dim Beispiel() As String = File.ReadAllLines(Projektpfad("002_MITAROServer", "beispiel", "Server.cfg"), System.Text.Encoding.Default)
            For Each K In {"SMTPUser=", "SMTPPass=", "DiveraAlarmKey="}
                Assert.Contains(K, Cfg)
            Next
            For Each K In {"SMTPUserKrypt=", "SMTPPassKrypt=", "DiveraAlarmKeyKrypt="}
                ' Each plain key is kept with an empty value. Exactly one matching Krypt line
                ' carries more than eight characters of value.
                Assert.Single(Cfg, Function(z) z.StartsWith(K) And z.Length > K.Length + 8)
            Next
            Assert.DoesNotContain(Cfg, Function(z) z.Contains("mailer") Or z.Contains("pass wort") Or z.Contains("diverakey1"))
            ' Die übrigen Zeilen bleiben in ihrer Reihenfolge stehen.
            Assert.Equal(Beispiel.Where(Function(z) Not z.ToUpper.StartsWith("SERVERPORT=") And Not z.ToUpper.StartsWith("AAFLOCALPORT=")), Cfg.Where(Function(z) Beispiel.Contains(z)))

            SMTPUser = "" : SMTPPass = "" : DiveraAlarmKey = ""
            ' Loading again with the globals cleared must decrypt the Krypt lines and leave the
            ' file exactly as it was.
            Frm.LoadConfig(FileNameConfigFull)
            Assert.Equal({"mailer", "pass wort", "diverakey1"}, {SMTPUser, SMTPPass, DiveraAlarmKey})
            Assert.Equal(Cfg, File.ReadAllLines(FileNameConfigFull))
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub WebAufrufeSpeichernProtokollierenUndSenden()
        Dim Frm = StarteServer("SERVERPORT=13151", "AAFLOCALPORT=13152")
        Dim EID As String = "20S22WEB"
        Try
            Using C = Angemeldet(Frm, 13151)
                ' Wie eine Web-Schnittstelle: aus einem eigenen Thread.
                Dim Antwort As New List(Of String)
                Dim Aufruf = Threading.Tasks.Task.Run(
                    Sub()
                        Antwort.Add(Frm.PreProcDataWeb(EID, 15, "Web|Brand", "", "WEB1", "1"))
                        Antwort.Add(Frm.PersonalJSONToEinsatz(EID, "{""Name"":""Meier"",""Einheit"":""HLF 1"",""Funktion"":""GF"",""VA"":1}", "WEB1", "1", "+"))
                        Antwort.Add(Frm.EinheitenJSONToEinsatz(EID, "[{""Name"":""HLF 1"",""Abschnitt"":"""",""Staerke"":""1/8""}]", "WEB1", "1", "+"))
                        Antwort.Add(Frm.PersonalJSONToEinsatz(EID, "[{""Vorname"":""Meier""}]", "WEB1", "1", "+"))
                        Antwort.Add(Frm.PreProcDataWeb(EID, 5, "x", "", "WEB1", "1"))
                        Antwort.Add(Frm.PreProcDataWeb(EID, 90, "Web", "", "WEB1", "1"))
                    End Sub)
                ' Warte keeps pumping the UI thread's messages while the task runs, instead of
                ' blocking that thread.
                Assert.True(Warte(Function() Aufruf.IsCompleted))
                Dim Ja As String = "{""result"": true}", Nein As String = "{""result"": false}"
                ' The fourth call, whose personnel entry has only Vorname, returns false. So does
                ' the fifth, with type 5; the others succeed.
                Assert.Equal({Ja, Ja, Ja, Nein, Nein, Ja}, Antwort)

                ' The pipe in the web keyword is stored as DelimiterR and personnel fields are
                ' joined by character 30. A unit with an empty Abschnitt gets the section "0:
                ' Gesamt".
                Dim Erwartet() As String = {"|WEB1|15|+|Web" & DelimiterR & "Brand", "|WEB1|43|+|Meier" & Chr(30) & "HLF 1" & Chr(30) & "GF", "|WEB1|42|+|HLF 1" & Chr(30) & "1/8" & Chr(30) & "0: Gesamt"}
                ' The log file holds encrypted lines, decrypted here with LogKey.
                Dim Log() As String = File.ReadAllLines(Path.Combine(Environment.CurrentDirectory, "Einsätze", EID & LogExtension)).Select(Function(z) Decrypt(z, LogKey)).ToArray
                For Each E In Erwartet
                    Assert.StartsWith(EID & "|", C.Lies(E))
                    Assert.Single(Log, Function(z) z.Contains(E))
                    ' Each accepted line must reach the client, appear exactly once in the log and
                    ' sit in one of the first ten Paket slots of the operation.
                    Assert.Contains(Enumerable.Range(0, 10).Select(Function(i) Paket(PaketNr(EID), i)), Function(z) z IsNot Nothing AndAlso z.Contains(E))
                Next
                ' Die Anwesenheit (90) geht an die anderen Clients des Einsatzes.
                Assert.StartsWith(EID & "|", C.Lies("|WEB1|90|+|Web"))
                ' The stored keyword keeps DelimiterR in place of the pipe.
                Assert.Equal("Web" & DelimiterR & "Brand", EListe(EListeNr(EID)).StichwortText)
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

End Class
