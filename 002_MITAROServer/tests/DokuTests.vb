Imports System.IO
Imports MITARO_Server.ModGlobals

''' <summary>Einsatzdokumentation zwischen Clients und Server.</summary>
Public Class DokuTests

    ''' <summary>
    ''' Reads the assignment's log from the Einsätze folder and decrypts each line with LogKey. A
    ''' missing file gives an empty array, so Assert.Empty holds both for a deleted log and for one
    ''' never written.
    ''' </summary>
    Private Shared Function LogZeilen(EID As String) As String()
        Dim Datei As String = Path.Combine("Einsätze", EID & LogExtension)
        If Not File.Exists(Datei) Then Return {}
        Return File.ReadAllLines(Datei).Select(Function(z) Decrypt(z, LogKey)).ToArray
    End Function

    <Fact>
    Public Sub LoginWirdVonDerLizenzMitMaxconnBeantwortet()
        ' Each test gets its own SERVERPORT/AAFLOCALPORT pair and stops the server in Finally, so
        ' a failed assert still frees the ports for later tests.
        Dim Frm = StarteServer("SERVERPORT=13001", "AAFLOCALPORT=13002")
        Try
            Using C As New TestClient(13001, EDKey)
                ' A type 4 line is a login whose payload parts are joined with Chr(30). Even this
                ' first login is expected to get a reply containing MAXCONN.
                C.Sende(Zeile("LOGIN", "TEST01", "4", "admin" & Chr(30) & "geheim" & Chr(30) & Chr(30) & "24"))
                Assert.NotNull(C.Lies("MAXCONN"))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub GewaehrterLoginSendetGruppenMail1UndEinsatzliste()
        Dim Frm = StarteServer("SERVERPORT=13003", "AAFLOCALPORT=13004", "SMTPSERVER=127.0.0.1")
        Try
            Using A = Angemeldet(Frm, 13003)
                Dim EID = NeueEID()
                A.Sende(Zeile(EID, "TEST01", "15", "Brand"))
                Assert.NotNull(A.Lies("Brand"))
                ' Die schon gezählte Station meldet sich neu an (wie der Client beim Öffnen eines Einsatzes).
                A.Sende(Zeile(EID, "TEST01", "4", "admin" & Chr(30) & "geheim" & Chr(30) & Chr(30) & "24"))
                ' The GRUPPEN reply is expected to start its payload with |07|+| and list groups
                ' as ID & Chr(30) & name, joined with |.
                Dim Gruppen As String = A.Lies("GRUPPEN")
                Assert.Contains("|07|+|1" & Chr(30) & "Feuerwehr Musterstadt|1" & Chr(30) & "Feuerwehr Musterstadt|2" & Chr(30) & "Feuerwehr Beispieldorf", Gruppen)
                Assert.NotNull(A.Lies("MAIL1"))
                ' After GRUPPEN and MAIL1 comes the assignment list (|03|+|). Its entry starts
                ' with the EID, carries the keyword between Chr(30) separators and ends in |2.
                Dim Liste As String = A.Lies("|03|+|")
                Assert.StartsWith(EID & "|", Liste)
                Assert.Contains(Chr(30) & "Brand" & Chr(30), Liste)
                Assert.EndsWith("|2", Liste)
                ' Untergruppen werden nach ganzer ID verglichen: "$12$" nennt weder 1 noch 2.
                GruppenListe(0).Untergruppen = "$12$"
                ' GruppenListe belongs to the server running in this process, so the test changes
                ' the groups directly, with no config reload.
                GruppenListe.Add(New EDokuGruppenListeClass("12", "Zug 12"))
                A.Sende(Zeile(EID, "TEST01", "4", "admin" & Chr(30) & "geheim" & Chr(30) & Chr(30) & "24"))
                ' Group 2 drops out of the reply and group 12 appears, because group 1's subgroup
                ' list now names only 12.
                Assert.EndsWith("|07|+|1" & Chr(30) & "Feuerwehr Musterstadt|12" & Chr(30) & "Zug 12", A.Lies("GRUPPEN"))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub VorDemLoginPlsauthUndStationNurGanzGezaehlt()
        Dim Frm = StarteServer("SERVERPORT=13005", "AAFLOCALPORT=13006")
        Try
            Using C As New TestClient(13005, EDKey), A = Angemeldet(Frm, 13005)
                ' Verschlüsselt wie jede Antwort, sonst kann der Client es nicht lesen.
                C.Sende(Zeile(Now.ToString("yyyyMMddHHmmss") & "KA", "TEST09", "99", "KEEPALIVE"))
                Assert.NotNull(C.Lies("|04|-|UNAUTHORIZED-PLSAUTH"))
                Dim EID = NeueEID()
                A.Sende(Zeile(EID, "TEST01", "15", "Brand"))
                Assert.NotNull(A.Lies("Brand"))
                ' "TEST0" ist nicht die gezählte Station "TEST01": die Lizenz lehnt ab.
                C.Sende(Zeile(EID, "TEST0", "4", "admin" & Chr(30) & "geheim"))
                Assert.NotNull(C.Lies("MAXCONN"))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub ZeileWirdGespeichertProtokolliertUndVerteilt()
        Dim Frm = StarteServer("SERVERPORT=13007", "AAFLOCALPORT=13008")
        Try
            Using A = Angemeldet(Frm, 13007), B = Angemeldet(Frm, 13007)
                Dim EID = NeueEID()
                Dim Z As String = Zeile(EID, "TEST01", "11", "Musterstadt")
                A.Sende(Z)
                ' A single line is expected in five places: the echo to the sender, the copy to B,
                ' the EListe entry (type 11 sets Ort), row 1 of the assignment's Paket, and the
                ' decrypted log.
                Assert.Equal(Z, A.Lies("Musterstadt"))
                Assert.Equal(Z, B.Lies("Musterstadt"))
                Assert.Equal("Musterstadt", EListe(EListeNr(EID)).Ort)
                ' The new assignment takes group 1 as its primary group.
                Assert.Equal("1", EListe(EListeNr(EID)).GruppePri)
                Assert.Equal(Z, Paket(PaketNr(EID), 1))
                Assert.Contains(Z, LogZeilen(EID))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub BeitrittSendetEinsatzAnwesenheitUndAbmeldung()
        Dim Frm = StarteServer("SERVERPORT=13009", "AAFLOCALPORT=13010")
        Try
            Using A = Angemeldet(Frm, 13009)
                Dim EID = NeueEID()
                A.Sende(Zeile(EID, "TEST01", "11", "Musterstadt"))
                Assert.NotNull(A.Lies("Musterstadt"))
                Using B = Angemeldet(Frm, 13009)
                    ' Type 1 with EID & Chr(30) & name joins an assignment. The joiner gets |111|
                    ' and a replay of the earlier lines, and A is told of the join with |1|+|.
                    B.Sende(Zeile(EID, "TEST02", "1", EID & Chr(30) & "Bert"))
                    Assert.NotNull(B.Lies("|111|"))
                    Assert.NotNull(B.Lies("Musterstadt"))
                    Assert.NotNull(A.Lies("|1|+|" & EID & Chr(30) & "Bert"))
                    ' A type 90 presence line from A is passed on to B.
                    A.Sende(Zeile(EID, "TEST01", "90", "Anna" & Chr(30)))
                    Assert.NotNull(B.Lies("|90|+|Anna"))
                End Using
                ' When B is disposed, its connection closes and A is expected to receive a type 90
                ' "-" line for TEST02, naming the client that left.
                Assert.NotNull(A.Lies("|TEST02|90|-|Bert"))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub RechteNurLesenUndKeinZugriff()
        ' Ein Wert mit Zeilenumbruch ergibt mehrere USER-Zeilen in der Konfiguration.
        Dim Frm = StarteServer("SERVERPORT=13011", "AAFLOCALPORT=13012", "USER=admin|geheim|4|1" & vbCrLf & "USER=leser|lesen|2|||1" & vbCrLf & "USER=gast|gast|2|2")
        Try
            Using A = Angemeldet(Frm, 13011), R = Angemeldet(Frm, 13011, "leser" & Chr(30) & "lesen"), G = Angemeldet(Frm, 13011, "gast" & Chr(30) & "gast")
                Dim EID = NeueEID()
                A.Sende(Zeile(EID, "TEST01", "11", "Musterstadt"))
                Assert.NotNull(R.Lies("Musterstadt"))
                ' Warte with a condition that is never true serves as a fixed pause, so any stray
                ' line to G would have arrived before the negative check.
                Warte(Function() False, 200)
                Assert.DoesNotContain(G.Zeilen, Function(z) z.Contains("Musterstadt"))
                R.Sende(Zeile(EID, "TEST02", "12", "Hauptstrasse"))
                ' The read-only user may not change data: type 12 is refused with NOWRITE, while
                ' joining with type 1 still replays the lines.
                Assert.NotNull(R.Lies("|04|-|NOWRITE"))
                R.Sende(Zeile(EID, "TEST02", "1", EID & Chr(30) & "Leser"))
                Assert.NotNull(R.Lies("Musterstadt"))
                G.Sende(Zeile(EID, "TEST03", "12", "Hauptstrasse"))
                Assert.NotNull(G.Lies("|04|-|NOACCESS"))
                ' Strasse stays empty, which proves that neither refused type 12 line was applied.
                Assert.Equal("", EListe(EListeNr(EID)).Strasse)
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub DoppelteZeileNurAlsEchoAnDenAbsender()
        Dim Frm = StarteServer("SERVERPORT=13013", "AAFLOCALPORT=13014")
        Try
            Using A = Angemeldet(Frm, 13013), B = Angemeldet(Frm, 13013)
                Dim EID = NeueEID()
                Dim Z As String = Zeile(EID, "TEST01", "11", "Musterstadt")
                A.Sende(Z)
                Assert.NotNull(B.Lies("Musterstadt"))
                Assert.NotNull(A.Lies("Musterstadt"))
                ' The same line is sent again, then a new line follows it as a marker. B receives
                ' lines in order, so once the marker arrives any copy of the repeat would already
                ' be there.
                A.Sende(Z)
                A.Sende(Zeile(EID, "TEST01", "12", "Hauptstrasse"))
                ' This second Musterstadt read on A is the echo of the repeat; B gets no copy and
                ' the log keeps the line once.
                Assert.Equal(Z, A.Lies("Musterstadt"))
                Assert.NotNull(A.Lies("Hauptstrasse"))
                Assert.True(Warte(Function() B.Zeilen.Any(Function(x) x.Contains("Hauptstrasse"))))
                Assert.DoesNotContain(Z, B.Zeilen)
                Assert.Single(LogZeilen(EID), Z)
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub LoeschenNurMitLoeschcode()
        Dim Frm = StarteServer("SERVERPORT=13015", "AAFLOCALPORT=13016")
        Try
            Using A = Angemeldet(Frm, 13015)
                Dim EID = NeueEID()
                A.Sende(Zeile(EID, "TEST01", "11", "Musterstadt"))
                Assert.NotNull(A.Lies("Musterstadt"))
                ' A type 10 payload that is not the delete code is handled as an ordinary line: it
                ' is echoed and the assignment stays.
                A.Sende(Zeile(EID, "TEST01", "10", "----falsch"))
                Assert.NotNull(A.Lies("----falsch"))
                Assert.NotNull(EListe(EListeNr(EID)))
                A.Sende(Zeile(EID, "TEST01", "10", "----loeschen"))
                ' The delete code makes the server send |03|-| before the echo, and it removes
                ' both the EListe entry and the log file.
                Assert.NotNull(A.Lies("|03|-|"))
                Assert.NotNull(A.Lies("----loeschen"))
                Assert.Null(EListe(EListeNr(EID)))
                Assert.Empty(LogZeilen(EID))
                ' Spätere Zeilen des gelöschten Einsatzes gehen nur als Echo zurück.
                A.Sende(Zeile(EID, "TEST01", "12", "Hauptstrasse"))
                Assert.NotNull(A.Lies("Hauptstrasse"))
                Assert.Null(EListe(EListeNr(EID)))
                Assert.Empty(LogZeilen(EID))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub ClientlisteUndKeepalive()
        Dim Frm = StarteServer("SERVERPORT=13017", "AAFLOCALPORT=13018")
        Try
            Using A = Angemeldet(Frm, 13017), U As New TestClient(13017, EDKey)
                Dim EID = NeueEID()
                ' The anonymous client U only shows in ClListe once the server has accepted it, so
                ' the lookups below wait for that first.
                Warte(Function() Frm.ClListeIndex(U.IPPort) >= 0)
                ' Die Liste wird mit jeder Zeile neu aufgebaut; die zweite zeigt das Stichwort der ersten.
                A.Sende(Zeile(EID, "TEST01", "15", "Brand"))
                A.Sende(Zeile(EID, "TEST01", "11", "Musterstadt"))
                Assert.NotNull(A.Lies("Musterstadt"))
                Dim Lvw = CType(Wert(Frm, "lvwClients"), ListView)
                Dim Eintrag = Function(C As TestClient) Lvw.Items.Cast(Of ListViewItem).FirstOrDefault(Function(i) CStr(i.Tag) = C.IPPort)
                Assert.Equal("Brand", Eintrag(A).SubItems(1).Text)
                ' Client list rows are matched by Tag = IP:port. An anonymous connection is shown
                ' as NICHT AUTHORISIERT instead of a keyword.
                Assert.Equal("NICHT AUTHORISIERT", Eintrag(U).SubItems(1).Text)
                Assert.Equal("1/0", CType(Wert(Frm, "lblConnectionCount"), Label).Text)
                ' Shortening the keepalive interval triggers the timer within the test. Both
                ' logged-in and anonymous clients are expected to receive the |99|+| status line.
                CType(Wert(Frm, "TimerKeepalive"), Timer).Interval = 200
                Assert.NotNull(A.Lies("|99|+|Status 3 IT"))
                Assert.NotNull(U.Lies("|99|+|Status 3 IT"))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub ZeitUeberschreitungUndNeuLadenVonKonfigurationUndFMS()
        Dim Frm = StarteServer("SERVERPORT=13019", "AAFLOCALPORT=13020")
        Try
            Using A = Angemeldet(Frm, 13019), U As New TestClient(13019, EDKey)
                Warte(Function() Frm.ClListeIndex(U.IPPort) >= 0)
                ' Nicht angemeldet: nach 180 s ohne Zeile, angemeldet erst nach 900 s.
                ClColl(Frm.ClListeIndex(U.IPPort)).TimeUpdate = Now.AddSeconds(-200)
                ClColl(Frm.ClListeIndex(A.IPPort)).TimeUpdate = Now.AddSeconds(-200)
                Dim FMSAnzahl As Integer = EMColl.Count
                ' Both files are appended before the timer is shortened. The next timer runs are
                ' expected to load the new user (CheckPassword gives 4) and one more FMS entry.
                File.AppendAllLines("Server.cfg", {"USER=neu|neu|4|1"})
                File.AppendAllLines("FMS.csv", {"61110113;TLF 1;Musterstadt 1-23-1"})
                CType(Wert(Frm, "TimerKeepalive"), Timer).Interval = 200
                Assert.True(Warte(Function() Frm.ClListeIndex(U.IPPort) < 0))
                Assert.True(Warte(Function() CheckPassword("neu" & Chr(30) & "neu") = 4 AndAlso EMColl.Count = FMSAnzahl + 1))
                ' The extra pause makes sure a later timer run still keeps A: its list row remains
                ' the only one.
                Warte(Function() False, 500)
                Assert.True(Frm.ClListeIndex(U.IPPort) < 0)
                Assert.True(Frm.ClListeIndex(A.IPPort) >= 0)
                Assert.Equal(1, CType(Wert(Frm, "lvwClients"), ListView).Items.Count)
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

    <Fact>
    Public Sub EinsatzNachNeustartAusDemLog()
        Dim Frm = StarteServer("SERVERPORT=13021", "AAFLOCALPORT=13022")
        Dim EID = NeueEID()
        Try
            Using A = Angemeldet(Frm, 13021)
                A.Sende(Zeile(EID, "TEST01", "11", "Musterstadt"))
                A.Sende(Zeile(EID, "TEST01", "15", "Brand"))
                Assert.NotNull(A.Lies("Brand"))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
        ' Neustart im selben Ordner: Form1_Load liest Einsätze\ über LadeEMSdaten und LogRead.
        Frm = StarteServerImOrdner()
        Try
            Assert.Equal("Musterstadt", EListe(EListeNr(EID)).Ort)
            Assert.Equal("1", EListe(EListeNr(EID)).GruppePri)
            Using B = Angemeldet(Frm, 13021)
                ' A client that joins after the restart gets both logged lines replayed.
                B.Sende(Zeile(EID, "TEST02", "1", EID & Chr(30) & "Bert"))
                Assert.NotNull(B.Lies("Musterstadt"))
                Assert.NotNull(B.Lies("Brand"))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

End Class
