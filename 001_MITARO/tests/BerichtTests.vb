Imports System.IO
Imports System.Drawing
Imports System.Drawing.Printing
Imports MITARO

''' <summary>
''' Meldungen, Einheiten/Personal/Material/Aufträge/Patienten, Export/Import, Druck, Geocodierung,
''' Entfernung und Wetter der Einsatzdokumentation. Die zweite Partei ist der
''' TestClient T der Umgebung (Station TESTB) am echten Server im selben Testhost.
''' </summary>
Public Class BerichtTests

    ''' <summary>
    ''' Field separator inside a line's payload; the lines themselves are pipe-separated as
    ''' EID|time|station|type|operation|payload, as built in FilterGeloeschteDoppelteSpracheUndTon.
    ''' </summary>
    Private Shared ReadOnly D2 As String = ChrW(30)

    ''' <summary>
    ''' Umgebung (Server ab Port > 0, sonst offline) mit den Auswahllisten des Beispielordners
    ''' (Material.txt, Personal.txt ...) und dem Client mit einem neuen offenen Einsatz U.EID.
    ''' </summary>
    Private Shared Function NeuerEinsatz(Port As Integer) As Umgebung
        Dim U As New Umgebung(Port)
        ' Every sample .txt list is copied into the working directory, overwriting older copies,
        ' before Starte, so the selection lists such as material come from the samples.
        For Each Datei In Directory.GetFiles(Projektpfad("001_MITARO", "beispiel"), "*.txt")
            File.Copy(Datei, Path.GetFileName(Datei), True)
        Next
        U.Starte()
        ' Clicking btnNeu in the incident list opens a new incident; its EID is then read back
        ' from EDAkt.
        MITARO.My.MyProject.Forms.FrmEDokuEListe.btnNeu.PerformClick()
        U.EID = EDAkt.EID
        ' Online, the setup only returns once U.T has read a line containing the new EID followed
        ' by "|".
        If U.T IsNot Nothing Then Assert.NotNull(U.T.Lies(U.EID & "|"))
        Return U
    End Function

    ''' <summary>Meldungstexte der Liste in Anzeigereihenfolge.</summary>
    Private Shared Function Liste(D As FrmEDoku) As String
        ' Column 5 holds the message text; the displayed order is kept, so it checks both sorting
        ' and which rows are visible.
        Return String.Join(",", D.lvwMeldungen.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(5).Text))
    End Function

    Private Shared Function Spalte(L As ListView, Nr As Integer) As String
        ' Sorted, so the result ignores display order: rows "Wasser marsch" and "Feuer aus" give
        ' "Feuer aus,Wasser marsch".
        Return String.Join(",", L.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(Nr).Text).OrderBy(Function(t) t))
    End Function

    ' Meldung im Client schreiben, eine von T empfangen, diese bearbeiten und die eigene löschen
    <Fact>
    Public Sub MeldungenSchreibenBearbeitenLoeschenUeberDenServer()
        Using U = NeuerEinsatz(13520)
            Dim D As FrmEDoku = U.F.FrmEDoku
            D.cmbMeldungTyp.Text = "Lage" : D.cmbMeldungAbschnitt.Text = "1: " : D.cmbMeldungSender.Text = "LeitSt" : D.cmbMeldungEmpf.Text = "EinsatzL"
            D.cmbMeldungText.Text = "Feuer aus"
            D.btnMeldungAdd.PerformClick()
            ' A new message goes out as type 51 with "+" and payload type, section, sender,
            ' receiver, text; the section arrives as "1:" without the combo's trailing blank.
            Assert.NotNull(U.T.Lies("|51|+|Lage" & D2 & "1:" & D2 & "LeitSt" & D2 & "EinsatzL" & D2 & "Feuer aus" & D2))
            U.T.Sende(Zeile(U.EID, "TESTB", 51, "Info" & D2 & "0:" & D2 & "EinsatzL" & D2 & "LeitSt" & D2 & "Wasser marsch"))
            ' Waits up to 6000 ms until both the own and the received message are listed.
            Assert.True(Warte(Function() Spalte(D.lvwMeldungen, 5) = "Feuer aus,Wasser marsch", 6000))

            D.lvwMeldungen.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(5).Text = "Wasser marsch").Selected = True
            D.mniBearbeiten.PerformClick()
            Dim E As FrmEDokuMeldungEdit = MITARO.My.MyProject.Forms.FrmEDokuMeldungEdit
            Assert.Equal("Wasser marsch", E.txtMeldungText.Text)
            E.txtMeldungText.Text = "Wasser halt"
            E.btnSpeichern.PerformClick()
            ' An edit is sent as a removal of the old content, still under the original station
            ' TESTB, followed by an addition with the new text.
            Assert.NotNull(U.T.Lies("|TESTB|51|-|Info" & D2 & "0:" & D2 & "EinsatzL" & D2 & "LeitSt" & D2 & "Wasser marsch" & D2))
            Assert.NotNull(U.T.Lies("|51|+|Info" & D2 & "0:" & D2 & "EinsatzL" & D2 & "LeitSt" & D2 & "Wasser halt"))
            Assert.True(Warte(Function() Spalte(D.lvwMeldungen, 5) = "Feuer aus,Wasser halt", 6000))

            D.lvwMeldungen.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(5).Text = "Feuer aus").Selected = True
            Rufe(D, "Loeschen", False)
            ' Deleting sends "-" with the deleted message's leading fields; afterwards only the
            ' edited message is listed.
            Assert.NotNull(U.T.Lies("|51|-|Lage" & D2 & "1:"))
            Assert.True(Warte(Function() Liste(D) = "Wasser halt", 6000))
        End Using
    End Sub

    ' Doppelte Zustellung, Löschschlüssel mit leerem Kreis-Feld, Abschnittsfilter, gelöschte
    ' Meldungen, Sprache (Stand-in SpeechLib) und Ton (Sound.PlaySound)
    <Fact>
    Public Sub FilterGeloeschteDoppelteSpracheUndTon()
        ' The sound path is a global, so it is saved here and put back at the end.
        Dim Ton As String = EDMeldungSound
        Using U = NeuerEinsatz(0)
            Dim D As FrmEDoku = U.F.FrmEDoku
            ' Builds a received type-51 line at 10:0<Zeit>:00 from TESTB; equal arguments give an
            ' identical line, which the next two calls use for a duplicate delivery.
            Dim M = Function(Zeit As String, Abschnitt As String, Text As String) U.EID & "|01.02.26 10:0" & Zeit & ":00|TESTB|51|+|Lage" & D2 & Abschnitt & D2 & "A/1" & D2 & "B" & D2 & Text
            D.ProcData(M("0", "0: EL", "Eins"))
            D.ProcData(M("0", "0: EL", "Eins"))
            D.ProcData(M("1", "1: Nord", "Zwei"))
            D.ProcData(M("2", "1: Nord", "Drei"))
            D.ProcData(M("2", "1: Nord", "Drei").Replace("|+|", "|-|") & D2)
            ' Three stored entries: the duplicate of "Eins" is dropped, and the deleted "Drei"
            ' stays in the array instead of being removed.
            Assert.Equal(3, EDAkt.Meldungen.Count(Function(x) x IsNot Nothing))
            ' Newest first, and the deleted "Drei" is hidden by default.
            Assert.True(Warte(Function() Liste(D) = "Zwei,Eins"))
            ' Unchecking chkAbschnitt1 hides messages of section "1: Nord", leaving only "Eins".
            D.chkAbschnitt1.Checked = False
            Assert.True(Warte(Function() Liste(D) = "Eins"))
            D.chkAbschnitt1.Checked = True
            ' With deleted messages shown, "Drei" returns at the top and is drawn gray.
            D.MnuGelöschteMeldungen.PerformClick()
            Assert.True(Warte(Function() Liste(D) = "Drei,Zwei,Eins"))
            Assert.Equal(Color.Gray, D.lvwMeldungen.Items(0).ForeColor)

            ' The spoken form drops the section, turns "/" into a space and joins type, "sender an
            ' receiver" and text with periods.
            Assert.Equal("Lage. A 1 an B. Vier", D.MeldungTTS("Lage" & D2 & "0: EL" & D2 & "A/1" & D2 & "B" & D2 & "Vier"))
            EDZeitUebernommen = Now.AddMinutes(-2)
            D.mniAnsichtTTS.Checked = True
            D.ProcData(M("3", "0: EL", "Vier"))
            D.mniAnsichtTTS.Checked = False
            ' A minimal PCM WAV (mono, 8-bit, 8000 Hz, 800 data bytes, i.e. 0.1 s) is written; the
            ' RIFF size 36 + 800 is the file length minus its 8-byte chunk header.
            EDMeldungSound = Path.GetFullPath("ton.wav")
            Dim Wav As New MemoryStream
            Using W As New BinaryWriter(Wav)
                W.Write(System.Text.Encoding.ASCII.GetBytes("RIFF")) : W.Write(36 + 800) : W.Write(System.Text.Encoding.ASCII.GetBytes("WAVEfmt ")) : W.Write(16) : W.Write(CShort(1)) : W.Write(CShort(1))
                W.Write(8000) : W.Write(8000) : W.Write(CShort(1)) : W.Write(CShort(8)) : W.Write(System.Text.Encoding.ASCII.GetBytes("data")) : W.Write(800) : W.Write(New Byte(799) {})
                File.WriteAllBytes(EDMeldungSound, Wav.ToArray)
            End Using
            D.ProcData(M("4", "0: EL", "Fünf"))
            ' TSMeldungSound within the last 10 s shows the new message triggered the sound.
            Assert.True(CDate(Wert(D, "TSMeldungSound")) > Now.AddSeconds(-10))
            ' "Vier" and "Fünf" bring the stored count to five.
            Assert.Equal(5, EDAkt.Meldungen.Count(Function(x) x IsNot Nothing))
        End Using
        EDMeldungSound = Ton
    End Sub

    ' Einheit, Person, Material und Auftrag aus ihren Fenstern zu T; Änderung, Löschung und
    ' Patient von T in die Fenster; Statuszeit einer Einheit und "Zeiten bei Einheiten"
    <Fact>
    Public Sub DatensaetzeAusDenFensternUeberDenServer()
        Using U = NeuerEinsatz(13530)
            Dim D As FrmEDoku = U.F.FrmEDoku
            Dim Fo = MITARO.My.MyProject.Forms
            D.btnEinheiten.PerformClick()
            Assert.True(Fo.FrmEDokuEinheiten.Visible)
            Fo.FrmEDokuEinheiten.txtName.Text = "HLF 20" : Fo.FrmEDokuEinheiten.txtStaerke.Text = "1/8"
            Fo.FrmEDokuEinheiten.btnUebernehmen.PerformClick()
            ' Units go out as type 42 with name, strength and section "0: ".
            Assert.NotNull(U.T.Lies("|42|+|HLF 20" & D2 & "1/8" & D2 & "0: "))

            D.btnPersonal.PerformClick()
            Assert.Contains("[101] Müller, Anna", Fo.FrmEDokuPersonal.cmbName.Items.Cast(Of String))
            Fo.FrmEDokuPersonal.cmbName.Text = "[101] Müller, Anna" : Fo.FrmEDokuPersonal.cmbFahrzeug.Text = "HLF 20" : Fo.FrmEDokuPersonal.cmbAufgabe.Text = "GF"
            Fo.FrmEDokuPersonal.btnUebernehmen.PerformClick()
            ' Personnel goes out as type 43 with name, vehicle and task.
            Assert.NotNull(U.T.Lies("|43|+|[101] Müller, Anna" & D2 & "HLF 20" & D2 & "GF"))

            D.btnMaterial.PerformClick()
            ' Entries from Material.txt keep their "name|category" text in the combo and lines
            ' starting with "#" are not offered; the type-44 line carries only the name and the
            ' count.
            Assert.Equal("B-Schlauch 20 m|Schläuche", Fo.FrmEDokuMat.cmbMaterial.Items(0))
            Assert.DoesNotContain(Fo.FrmEDokuMat.cmbMaterial.Items.Cast(Of String), Function(m) m.StartsWith("#"))
            Fo.FrmEDokuMat.cmbMaterial.SelectedIndex = 0 : Fo.FrmEDokuMat.txtAnzahl.Text = "4"
            Fo.FrmEDokuMat.btnUebernehmen.PerformClick()
            Assert.NotNull(U.T.Lies("|44|+|B-Schlauch 20 m" & D2 & "4" & D2))

            D.btnAuftraege.PerformClick()
            Fo.FrmEDokuAuftraege.btnNeu.PerformClick()
            Fo.FrmEDokuAuftraege.cmbAn.Text = "HLF 20" : Fo.FrmEDokuAuftraege.txtAuftrag.Text = "Wasserversorgung"
            Fo.FrmEDokuAuftraege.btnSpeichern.PerformClick()
            Assert.NotNull(U.T.Lies("HLF 20" & D2 & "Wasserversorgung"))

            ' "&" changes an existing unit, here strength 1/8 to 1/9; the payload is padded with
            ' 13 further separators.
            U.T.Sende(Zeile(U.EID, "TESTB", 42, "HLF 20" & D2 & "1/9" & D2 & "0: " & String.Concat(Enumerable.Repeat(D2, 13)), "&"))
            ' "-" removes the material, so its list ends empty.
            U.T.Sende(Zeile(U.EID, "TESTB", 44, "B-Schlauch 20 m" & D2 & "4" & D2, "-"))
            ' A patient arrives as type 46; the value 2 in its third field is shown as "Mittel" in
            ' column 2.
            U.T.Sende(Zeile(U.EID, "TESTB", 46, "1" & D2 & "Meier" & D2 & "2" & D2 & "HLF 20" & D2))
            D.mnuFenPatienten.PerformClick()
            ' All three received changes must be visible in their windows at the same check.
            Assert.True(Warte(Function() Spalte(Fo.FrmEDokuEinheiten.lvwEinheiten, 1) = "1/9" And Fo.FrmEDokuMat.lvwMaterial.Items.Count = 0 And Spalte(Fo.FrmEDokuPatienten.lvwPatienten, 1) = "Meier"))
            Assert.Equal("Mittel", Fo.FrmEDokuPatienten.lvwPatienten.Items(0).SubItems(2).Text)

            Dim T As Date = Now.AddMinutes(-3)
            ' Status 3 sends an "&" line for the unit with T in field 6, after name, strength,
            ' section and three empty fields.
            D.EinheitenSetzeStatus("HLF 20", 3, T)
            Assert.NotNull(U.T.Lies("|42|&|HLF 20" & D2 & "1/9" & D2 & "0: " & D2 & D2 & D2 & D2 & XDate(T) & D2))
            D.mnuZeitenBeiEinheiten.PerformClick()
            ' "Zeiten bei Einheiten" toggles column 6 between width 75, showing the status time as
            ' HH:mm, and width 0.
            Assert.Equal(75, Fo.FrmEDokuEinheiten.lvwEinheiten.Columns(6).Width)
            Assert.Equal(T.ToString("HH:mm"), Fo.FrmEDokuEinheiten.lvwEinheiten.Items(0).SubItems(6).Text)
            D.mnuZeitenBeiEinheiten.PerformClick()
            Assert.Equal(0, Fo.FrmEDokuEinheiten.lvwEinheiten.Columns(6).Width)

            ' Volle Liste wächst
            For i As Integer = 1 To 120
                ' Each "+" with a new name adds one entry, so 120 names must leave 120 non-empty
                ' slots.
                D.MaterialUpdate("M" & i & D2 & "1" & D2, False, "+")
            Next
            Assert.Equal(120, EDAkt.Material.Count(Function(m) m IsNot Nothing AndAlso m <> ""))
        End Using
    End Sub

    ' Status 3 eines Fahrzeugs von einer AAF-Gegenstelle des Servers kommt über die
    ' Statusverbindung von Form1 in FMScoll und setzt die S3-Zeit der Einheit im offenen Einsatz
    <Fact>
    Public Sub FahrzeugstatusUeberDieStatusverbindung()
        Using U = NeuerEinsatz(13540), A As New TestClient(13541, AAFKey)
            ' The unit carries the vehicle identifier 61110111 in field 3, which links it to the
            ' later status message.
            U.T.Sende(Zeile(U.EID, "TESTB", 42, "LF 1" & D2 & "1/8" & D2 & "0: " & D2 & "61110111" & String.Concat(Enumerable.Repeat(D2, 12))))
            ' Waits until ConnectedServer is 1 and the unit has arrived, so the status is not sent
            ' before both exist.
            Assert.True(Warte(Function() ConnectedServer = 1 AndAlso EDAkt.Einheiten.Any(Function(x) x IsNot Nothing AndAlso x.StartsWith("LF 1"))))
            Dim T As Date = Now.AddMinutes(-3)
            ' Status line: ":FZ:", vehicle identifier, status 3 and the time with a four-digit
            ' year, each closed by "|".
            A.Sende(":FZ:|61110111|3|" & T.ToString("dd.MM.yyyy HH:mm:ss") & "|")
            ' The client answers with an "&" change of the unit, status time in field 6 and the
            ' vehicle identifier still in field 3.
            Assert.NotNull(U.T.Lies("|42|&|LF 1" & D2 & "1/8" & D2 & "0: " & D2 & "61110111" & D2 & D2 & D2 & XDate(T) & D2))
            ' FMScoll is keyed by the vehicle identifier and now holds status 3.
            Assert.Equal(3, CType(FMScoll("61110111"), FahrzeugClass).Status)
        End Using
    End Sub

    ' JSON in die Zwischenablage und in den Exportdialog, XML- und CSV-Datei
    <Fact>
    Public Sub ExportJsonXmlCsv()
        Using U = NeuerEinsatz(0)
            Dim D As FrmEDoku = U.F.FrmEDoku
            EDAkt.EinsatzNr = "E-1" : EDAkt.Ort = "Musterstadt" : EDAkt.Strasse = "Hauptstraße" : EDAkt.Hausnummer = "3"
            ' Values with "<", "&", "*" and quotes check escaping and splitting in the exports.
            EDAkt.StichwortText = "Brand Wohnung*B3" : EDAkt.Lage = "Rauch <sichtbar>" : EDAkt.Massnahmen = "Lüften & Sichern"
            EDAkt.Einheiten(0) = Join({"HLF 20", "1/8", "0: ", "46123", "", "", XDate(Now.AddMinutes(-20)), "", "", ""}, D2)
            EDAkt.Personal(0) = Join({"[101] Müller, Anna", "HLF 20", "EL", "0", "0", ""}, D2)
            ' Message fields here: time, station, type, section, sender, receiver, text.
            EDAkt.Meldungen(0) = Join({"01.02.26 10:00:00", "TESTB", "Auftrag", "0: ", "A", "B", "Sag ""Hallo"""}, D2)
            ' A leading "-" on the time marks a deleted message; it must not appear in the XML
            ' diary or the CSV.
            EDAkt.Meldungen(1) = Join({"-01.02.26 10:01:00", "TESTB", "Info", "0: ", "A", "B", "weg"}, D2)

            Dim Json As String = Nothing
            ' When the export dialog appears, its text is captured and the dialog closed.
            Antworte(Sub(Ex)
                         Json = CType(Ex, FrmEDokuEinsExport).txtExport.Text
                         Ex.Close()
                     End Sub)
            D.mnuEinsatzExportieren.PerformClick()
            Assert.Equal(Clipboard.GetText(), Json)
            Assert.Contains("""EID"":""" & U.EID & """", Json)
            Assert.Contains("""Ort"":""Musterstadt""", Json)
            ' No ",null" means empty array slots are left out of the JSON.
            Assert.DoesNotContain(",null", Json)

            Rufe(D, "EinsatzExportXML", Path.GetFullPath("e.xml"))
            Dim X As New Xml.XmlDocument
            X.Load("e.xml")
            Dim N As New Xml.XmlNamespaceManager(X.NameTable)
            N.AddNamespace("e", "http://mpsoft4u.de/ns/2016/els-mpfeuer")
            Assert.Equal(U.EID, X.SelectSingleNode("/e:Einsaetze[@version='2016.3']/e:Einsatz/@id", N).Value)
            ' Only the part after "*" of StichwortText becomes Alarmstichwort.
            Assert.Equal("B3", X.SelectSingleNode("//e:Allgemein/e:Alarmstichwort", N).InnerText)
            Assert.Equal("Rauch <sichtbar>", X.SelectSingleNode("//e:Allgemein/e:Einsatz_Lage", N).InnerText)
            Assert.Equal("Lüften & Sichern", X.SelectSingleNode("//e:Allgemein/e:Einsatz_Verlauf", N).InnerText)
            Assert.Equal("Hauptstraße 3", X.SelectSingleNode("//e:Einsatzort/e:Strasse", N).InnerText)
            Assert.Equal(1, X.SelectNodes("//e:Tagebuch/e:Eintrag", N).Count)
            Assert.Equal("Auftrag", X.SelectSingleNode("//e:Eintrag/e:Kategorie", N).InnerText)
            ' Besatzung is the sum of strength "1/8", 1 + 8 = 9.
            Assert.Equal("9", X.SelectSingleNode("//e:Fahrzeug[e:Funkrufname='HLF 20']/e:Besatzung", N).InnerText)
            ' The person assigned to HLF 20 gets that unit's field 3, 46123, as vehicle ID.
            Assert.Equal("46123", X.SelectSingleNode("//e:Person/e:Fahrzeug_ID", N).InnerText)

            Rufe(D, "MeldungenExportCSV", Path.GetFullPath("m.csv"))
            ' The CSV splits date and time, quotes text fields and doubles inner quotes, so Sag
            ' "Hallo" becomes "Sag ""Hallo"""; the file is read back with Encoding.Default.
            Assert.Equal({"Datum;Uhrzeit;Typ;Abschnitt;Sender;Empfänger;Meldung", "01.02.26;10:00:00;""Auftrag"";""0: "";""A"";""B"";""Sag """"Hallo"""""""}, File.ReadAllLines("m.csv", System.Text.Encoding.Default))
        End Using
    End Sub

    ' Eine Datei im Leitungsformat (Einsatzexport des Servers) als neuer Einsatz und in den offenen
    <Fact>
    Public Sub ImportAlsNeuerEinsatzUndInDenOffenen()
        Using U = NeuerEinsatz(13540)
            Dim D As FrmEDoku = U.F.FrmEDoku
            ' The lines use the wire format under a foreign EID ALT1; "kurz" does not follow it.
            File.WriteAllLines("imp.mitaro", {"ALT1|01.02.26 10:00:00|X|11|+|Beispielstadt", "ALT1|01.02.26 10:00:00|X|15|+|Brand klein*B1",
                                              "ALT1|01.02.26 10:00:00|X|17|+|01.02.26 11:00:00", "ALT1|01.02.26 10:00:00|X|4|+|zu klein", "kurz"})
            Dim Stempel As New Date(2026, 2, 1, 9, 30, 0)
            ' Die neue EID ist Zeitstempel & EigeneID wie die des offenen Einsatzes: eine Sekunde später
            Warte(Function() Now.ToString("yyyyMMddHHmmss") & EigeneID <> U.EID, 1500)
            ' Mode 1 imports as a new incident and reports 3 for these five lines.
            Assert.Equal(3, D.EinsatzImport(Path.GetFullPath("imp.mitaro"), 1, Stempel))
            Dim Z As String = U.T.Lies("|11|+|Beispielstadt")
            ' The new EID is the first pipe field of the line that carried the imported place.
            Dim NeuEID As String = Z.Split("|"c)(0)
            Assert.NotEqual(U.EID, NeuEID)
            Assert.EndsWith(EigeneID, NeuEID)
            ' In mode 1 the stamp is sent as type 16 under the new EID.
            Assert.StartsWith(NeuEID & "|", U.T.Lies("|16|+|01.02.26 09:30:00"))
            ' The server's own incident list picks up the new incident with the imported place.
            Assert.True(Warte(Function() MITARO_Server.ModGlobals.EListeNr(NeuEID) >= 0 AndAlso MITARO_Server.ModGlobals.EListe(MITARO_Server.ModGlobals.EListeNr(NeuEID))?.Ort = "Beispielstadt"))

            ' Mode 2 merges into the open incident: the stamp goes out as type 17 under U.EID and
            ' becomes EDAkt.ZeitEnde.
            Assert.Equal(3, D.EinsatzImport(Path.GetFullPath("imp.mitaro"), 2, Stempel))
            Assert.StartsWith(U.EID & "|", U.T.Lies("|17|+|01.02.26 09:30:00"))
            Assert.True(Warte(Function() EDAkt.Ort = "Beispielstadt" And EDAkt.ZeitEnde = Stempel))
            ' A missing file yields -1.
            Assert.Equal(-1, D.EinsatzImport("fehlt.mitaro", 1, Stempel))
        End Using
    End Sub

    ' Der Bericht über PrintDocument1 (BeginPrint/PrintPage) auf Bitmaps: Kopf, Felder, Meldungen, mehrere Seiten
    <Fact>
    Public Sub DruckSeitenMitKopfFeldernUndMeldungen()
        Using U = NeuerEinsatz(0)
            Dim D As FrmEDoku = U.F.FrmEDoku
            EDAkt.StichwortText = "Brand Wohnung" : EDAkt.Ort = "Musterstadt" : EDAkt.Strasse = "Hauptstraße" : EDAkt.Hausnummer = "3" : EDAkt.Lage = "Rauch im 2. OG"
            ' 80 messages one minute apart, oldest first, plus a deleted one at index 80 that the
            ' print must skip.
            For i As Integer = 0 To 79
                EDAkt.Meldungen(i) = Join({Now.AddMinutes(i - 80).ToString("dd.MM.yy HH:mm:ss"), "TESTB", "Lage", "0: ", "A", "B", "Meldung " & i}, D2)
            Next
            EDAkt.Meldungen(80) = "-" & Join({Now.ToString("dd.MM.yy HH:mm:ss"), "TESTB", "Lage", "0: ", "A", "B", "gelöscht"}, D2)
            Dim PD As PrintDocument = D.PrintDocument1
            Rufe(PD, "OnBeginPrint", New PrintEventArgs)
            ' DruckZeilen holds font, label and text per printed line, prepared in OnBeginPrint.
            Dim Zeilen = CType(Wert(D, "DruckZeilen"), List(Of Tuple(Of Font, String, String)))
            Assert.Contains(Zeilen, Function(z) z.Item2 = "Einsatzort" And z.Item3 = "Hauptstraße 3, Musterstadt")
            Assert.Contains(Zeilen, Function(z) z.Item2 = "Lage" And z.Item3 = "Rauch im 2. OG")
            ' After the "Meldungen" heading exactly the 80 live messages follow in order,
            ' formatted "[type] sender an receiver: text".
            Assert.Equal(Enumerable.Range(0, 80).Select(Function(i) "[Lage] A an B: Meldung " & i), Zeilen.SkipWhile(Function(z) z.Item3 <> "Meldungen").Skip(1).Select(Function(z) z.Item3))
            Dim Seiten As New List(Of Bitmap)
            Dim Mehr As Boolean = True
            ' The cap of 10 pages ends the loop even if HasMorePages never turns False.
            Do While Mehr And Seiten.Count < 10
                ' 72 dpi wie die Druckfläche unter Mono, auf der libgdiplus Text in Geräteeinheiten (Punkten) setzt
                Dim Bild As New Bitmap(850, 1100)
                Bild.SetResolution(72, 72)
                Using G As Graphics = Graphics.FromImage(Bild)
                    G.Clear(Color.White)
                    ' Margin bounds start at 100,100 with 650×900 inside an 850×1100 page.
                    Dim E As New PrintPageEventArgs(G, New Rectangle(100, 100, 650, 900), New Rectangle(0, 0, 850, 1100), New PageSettings)
                    Rufe(PD, "OnPrintPage", E)
                    Mehr = E.HasMorePages
                End Using
                Bild.Save(Path.GetFullPath("seite" & Seiten.Count & ".png"))
                Seiten.Add(Bild)
            Loop
            ' The 80 messages must spread over at least two pages but stay below the cap.
            Assert.InRange(Seiten.Count, 2, 9)
            ' DruckPos ends at the line count, so every prepared line was consumed.
            Assert.Equal(Zeilen.Count, CInt(Wert(D, "DruckPos")))
            ' Kopf nur auf Seite 1 (Titel in FontSizeDruckHaupt), Text auf jeder Seite; der Rand oben liegt bei 72 px
            Dim Dunkel = Function(Bild As Bitmap, Y0 As Integer, Y1 As Integer) Enumerable.Range(Y0, Y1 - Y0).Sum(Function(y) Enumerable.Range(100, 650).Count(Function(x) Bild.GetPixel(x, y).R < 128))
            Assert.True(Dunkel(Seiten(0), 72, 100) > 200)
            Assert.True(Dunkel(Seiten(1), 72, 100) < Dunkel(Seiten(0), 72, 100))
            Assert.True(Dunkel(Seiten.Last, 72, 86) > 50)
        End Using
    End Sub

    ' Geocodierung, Entfernung und Wetter vom Stand-in stubs/Geodienst, Ende jetzt und die Felder
    ' ohne eigenen Sender: Einsatz-Nr., Lage, Kostenpflicht, Sondersignal, Meldender
    <Fact>
    Public Sub GeocodeEntfernungWetterEndeUndFelderUeberDenServer()
        ' The four globals are saved and restored in Finally so later tests keep their settings.
        Dim Alt = {GeoCodeURL, WetterURL, WetterAPIKey, AdrWache}
        Dim Dienst As Process = StarteStandIn("Geodienst", "13552")
        Try
            ' Blocks until the started process writes its first output line.
            Dienst.StandardOutput.ReadLine()
            Using U = NeuerEinsatz(13550)
                Dim D As FrmEDoku = U.F.FrmEDoku
                ' Points geocoding and weather at the local port and sets the station address used
                ' for the distance.
                File.WriteAllLines("geo.cfg", {"GEOCODEURL=http://127.0.0.1:13552/maps/api/geocode/xml", "WETTERURL=http://127.0.0.1:13552/data/2.5/weather", "WETTERAPIKEY=test", "ADRWACHE=Musterstraße 3, 12345 Musterstadt"})
                U.F.LoadConfig("geo.cfg")
                D.tabEinsatzbericht.SelectedTab = D.TabPage4
                D.btnGetWeather.PerformClick()
                ' Without target coordinates the weather button only sets a status text.
                Assert.Equal("Wetter: keine Koordinaten des Einsatzortes", D.lblStatus.Text)
                EDAkt.Ort = "Musterstadt" : EDAkt.Strasse = "Hauptstraße" : EDAkt.Hausnummer = "3"
                D.tabEinsatzbericht.SelectedTab = D.TabPage1

                D.btnGeoCode.PerformClick()
                ' The reply gives precision 2 and a latitude within 0.6 degrees of
                ' HeimatPosition.Y.
                Assert.Equal(2, EDAkt.ZielPrecision)
                Assert.InRange(EDAkt.ZielN, HeimatPosition.Y - 0.6, HeimatPosition.Y + 0.6)
                ' Type 18 carries the coordinates as integers in millionths of a degree, e.g. 52.5
                ' becomes 52500000, followed by the precision.
                Assert.NotNull(U.T.Lies("|18|+|" & CInt(EDAkt.ZielN * 1000000) & D2 & CInt(EDAkt.ZielE * 1000000) & D2 & "2"))
                Dim W = MapAPIClass.DecodeGeoLocResult(GeoCodev3(AdrWache, New PointF(0, 0)))(0)
                D.btnGetEntfernung.PerformClick()
                ' The distance runs from the station's geocode to the target rounded to 5
                ' decimals, is shown with one decimal and " km", and goes out as type 25.
                Assert.Equal(GISClass.Entfernung(W.CoordN, W.CoordE, Math.Round(EDAkt.ZielN, 5), Math.Round(EDAkt.ZielE, 5)).ToString("0.0") & " km", D.txtEntfernung.Text)
                Assert.NotNull(U.T.Lies("|25|+|" & D.txtEntfernung.Text))
                D.tabEinsatzbericht.SelectedTab = D.TabPage4
                D.btnGetWeather.PerformClick()
                ' The pattern expects decimal commas as produced by WeatherClass.ToString under
                ' the test's culture; the text goes out unchanged as type 102.
                Assert.Matches("^-?\d+,\d °C, .+, Wind \d+,\d m/s aus [NESW]+, \d+ % Luftfeuchte, \d+ hPa \(\d\d\.\d\d\.\d\d \d\d:\d\d\)$", D.txtWetter.Text)
                Assert.NotNull(U.T.Lies("|102|+|" & D.txtWetter.Text))
                D.tabEinsatzbericht.SelectedTab = D.TabPage1
                D.btnZeitEndeNow.PerformClick()
                ' The end time goes out as type 17 with ":00" seconds appended to the field's
                ' text.
                Assert.NotNull(U.T.Lies("|17|+|" & D.txtZeitEnde.Text & ":00"))

                Eingabe(D.txtEinsatzNr, "E-7")
                Assert.NotNull(U.T.Lies("|10|+|E-7"))
                Rufe(D.txtEinsatzNr, "OnLeave", EventArgs.Empty)
                Eingabe(D.txtLage, "Rauch" & vbCrLf & "2. OG")
                ' Line breaks in the situation text are sent as ChrW(31), type 20.
                Assert.NotNull(U.T.Lies("|20|+|Rauch" & ChrW(31) & "2. OG"))
                D.chkKostenpfl.Checked = True
                Rufe(D.chkKostenpfl, "OnLeave", EventArgs.Empty)
                ' A checked Kostenpflicht is sent as type 19 with "1"; Sondersignal yes follows as
                ' type 101 with "2".
                Assert.NotNull(U.T.Lies("|19|+|1"))
                D.rbnSoSiJa.Checked = True
                Rufe(D.rbnSoSiJa, "OnLeave", EventArgs.Empty)
                Assert.NotNull(U.T.Lies("|101|+|2"))
                D.txtMeldenderName.Text = "Paul|Meier"
                Eingabe(D.txtMeldenderTelefon, "0171")
                ' A "|" in the caller's name arrives as "/", since "|" separates line fields; name
                ' and phone share one type-103 line.
                Assert.NotNull(U.T.Lies("|103|+|Paul/Meier" & D2 & "0171"))
                ' Die unveränderte Einsatz-Nr. ging kein zweites Mal
                Assert.Null(U.T.Lies("|10|+|E-7", 1500))
            End Using
        Finally
            ' Stops the process and restores the globals even when an assertion failed.
            Dienst.Kill()
            GeoCodeURL = Alt(0) : WetterURL = Alt(1) : WetterAPIKey = Alt(2) : AdrWache = Alt(3)
        End Try
    End Sub

End Class
