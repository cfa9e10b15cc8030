Imports System.IO
Imports System.Drawing
Imports System.Drawing.Printing

''' <summary>
''' TEL-Modul hinter der Lizenzprüfung: FrmTEL_MDI wird direkt geöffnet. Der offene Einsatz
''' TEL1 ist ein TEL-Einsatz; seine Teileinsätze kommen von der zweiten Partei T (TestClient am
''' echten Server im selben Testhost), die auch jede Änderung des Clients empfängt.
''' </summary>
Public Class TELTests

    Private Shared ReadOnly D2 As String = ChrW(30)
    Private U As Umgebung, C As MITARO.Form1, T As TestClient, MDI As FrmTEL_MDI

    ' Einheit Name|Stärke|Abschnitt|FMS|Info|Km|S3|S4|S1|S2|S7|S8|ZG|UE|AGT|S6 mit Status St seit Zeit
    Private Shared Function Einheit(Name As String, St As Integer, Zeit As Date, Optional FMS As String = "4711") As String
        Dim F(15) As String
        F(0) = Name : F(3) = FMS
        Dim Pos As Integer = Array.IndexOf({3, 4, 1, 2, 7, 8, 11, 12}, St)
        If Pos >= 0 Then F(Pos + 6) = XDate(Zeit)
        Return Join(F, D2)
    End Function

    Private Shared Function Rec(EID As String, Name As String) As String
        Return Array.Find(CType(EinsatzColl(EID), EDokuClass).Einheiten, Function(z) z IsNot Nothing AndAlso z.StartsWith(Name & D2))
    End Function

    Private Shared Function Namen(L As ListView) As String
        Return String.Join(",", L.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).OrderBy(Function(n) n))
    End Function

    ' Ziehen aus der Quellliste (GiveFeedback setzt die Kennung der Liste) und Ablegen auf dem Ziel
    Private Shared Sub Ziehe(Quelle As ListView, Name As String, Ziel As ListView)
        Rufe(Quelle, "OnGiveFeedback", New GiveFeedbackEventArgs(DragDropEffects.Copy, False))
        Dim e As New DragEventArgs(New DataObject(Quelle.Items(Name)), 0, 0, 0, DragDropEffects.All, DragDropEffects.Copy)
        Rufe(Ziel, "OnDragEnter", e)
        Rufe(Ziel, "OnDragDrop", e)
    End Sub

    ''' <summary>
    ''' Server, Client (hinter der Lizenzprüfung angemeldet) mit offenem Einsatz TEL1 und T. T sendet
    ''' die Zeilen der Teileinsätze, zuletzt TEL1 als TEL-Einsatz mit den Teileinsätzen Teile
    ''' ("SUB1$SUB2"). Mit MDI öffnet sich FrmTEL_MDI; das Ergebnis ist das Fenster von SUB1.
    ''' </summary>
    Private Function Oeffne(Port As Integer, Teile As String, MitMDI As Boolean, ParamArray Zeilen() As String) As FrmTEL_Einsatz
        U = New Umgebung(Port)
        T = U.T
        C = U.Starte()
        EDAkt = New EDokuClass With {.EID = "TEL1", .Aktiv = 1}
        EDAkt.Abschnitte(0) = "EL" & D2
        For Each Z In Zeilen.Concat({Zeile("TEL1", "TEST02", 28, "1" & D2 & Teile)})
            T.Sende(Z)
        Next
        Assert.True(Warte(Function() EDAkt.TELeinsaetze = Teile))
        If Not MitMDI Then Return Nothing
        MDI = New FrmTEL_MDI
        MDI.Show()
        Assert.True(Warte(Function() MDI.MdiChildren.Length = Split(Teile, "$").Length))
        Return MDI.MdiChildren.First(Function(f) f.Tag.ToString = "SUB1")
    End Function

    ' Teileinsatz SUB1: TH1, Musterstadt, Hauptstraße 3, Ziel, Priorität 2, Einheiten
    Private Shared Function Sub1(ParamArray Einheiten() As String) As String()
        Dim Z = Function(Typ As Integer, Daten As String) Zeile("SUB1", "TEST02", Typ, Daten)
        Return {Z(16, Now.AddMinutes(-30).ToString("dd.MM.yy HH:mm:ss")), Z(15, "TH1"), Z(11, "Musterstadt"), Z(12, "Hauptstraße"), Z(13, "3"),
                Z(18, "50100000" & D2 & "8600000" & D2 & "1"), Z(29, "1" & D2 & "2")}.Concat(Einheiten.Select(Function(E) Z(42, E))).ToArray
    End Function

    Private Sub Beende()
        If MDI IsNot Nothing Then MDI.Close()
        For Each F In Application.OpenForms.OfType(Of FrmTEL_Meldung).ToList : F.Close() : Next
        If U IsNot Nothing Then U.Dispose()
        EDAkt = New EDokuClass
    End Sub

    ' FrmTEL_MDI zeigt je Teileinsatz ein Fenster mit Feldern und Einheiten nach Status; ohne
    ' Daten wie nach einem Neustart holt es die Teileinsätze mit 1 im offenen Einsatz TEL1, auch SUB2,
    ' zu dem vorher schon eine Zeile kam. Spätere Zeilen von T verschieben die Einheit und bringen
    ' eine Meldung des Teileinsatzes; ein anderer Einsatz aus der Einsatzliste schließt FrmTEL_MDI
    ' und verbirgt btnTEL
    <Fact>
    Public Sub MDIZeigtTeileinsaetzeMitEinheitenNachStatus()
        Try
            Dim Alt = Now.AddMinutes(-5)
            Oeffne(13601, "SUB1$SUB2", False, Sub1(Einheit("A3", 3, Alt), Einheit("G11", 11, Alt)).Concat({Zeile("SUB2", "TEST02", 15, "B2"), Zeile("SUB2", "TEST02", 42, Einheit("B5", 3, Alt))}).ToArray)
            EinsatzColl.Clear()
            T.Sende(Zeile("SUB2", "TEST02", 14, "Keller unter Wasser"))
            Assert.True(Warte(Function() EinsatzColl.Contains("SUB2")))
            C.FrmEDoku.btnTEL.Visible = True ' wie mit dem TEL-Modul in der Lizenz
            C.FrmEDoku.btnTEL.PerformClick()
            MDI = MITARO.My.MyProject.Forms.FrmTEL_MDI
            Assert.True(Warte(Function() MDI.MdiChildren.Length = 2))
            Assert.StartsWith("TEL1|", T.Lies("|1|+|SUB2" & D2 & "Client 1"))
            Dim F2 As FrmTEL_Einsatz = MDI.MdiChildren.First(Function(x) x.Tag.ToString = "SUB2")
            Assert.True(Warte(Function() F2.Text.StartsWith("B2: ") And Namen(F2.lvwEinheitenEinsatz) = "B5"))
            Dim F As FrmTEL_Einsatz = MDI.MdiChildren.First(Function(x) x.Tag.ToString = "SUB1")
            Assert.True(Warte(Function() F.Text = "TH1: Musterstadt, Hauptstraße 3"))
            Assert.Equal("50,1000°N 8,6000°O", F.lblZiel.Text)
            Assert.Equal("A3", Namen(F.lvwEinheitenEinsatz))
            Assert.Equal("G11", Namen(F.lvwEinheitenDispo))
            T.Sende(Zeile("SUB1", "TEST02", 42, Einheit("A3", 11, Now), "&"))
            T.Sende(Zeile("SUB1", "TEST02", 51, "Lage" & D2 & "0" & D2 & "HLF" & D2 & "TEL" & D2 & "Wasser marsch" & D2))
            Assert.True(Warte(Function() Namen(F.lvwEinheitenDispo) = "A3,G11" And F.lvwEinheitenEinsatz.Items.Count = 0 And F.lvwMeldungen.Items.Count = 1))
            Assert.Equal({"Lage", "HLF", "TEL", "Wasser marsch"}, F.lvwMeldungen.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Skip(1).Select(Function(x) x.Text))
            C.FrmEDoku.SendeUpdate(4)
            Dim L As ListView = MITARO.My.MyProject.Forms.FrmEDokuEListe.lvwEListe
            Assert.True(Warte(Function() L.Items.Cast(Of ListViewItem).Any(Function(i) i.Tag.ToString = "SUB1")))
            L.Items.Cast(Of ListViewItem).First(Function(i) i.Tag.ToString = "SUB1").Selected = True
            MITARO.My.MyProject.Forms.FrmEDokuEListe.btnOeffnen.PerformClick()
            Assert.True(MDI.IsDisposed)
            Assert.False(C.FrmEDoku.btnTEL.Visible)
        Finally
            Beende()
        End Try
    End Sub

    ' Ziehen Einsatz -> Dispo setzt 11 (zugeteilt), Dispo -> Einsatz setzt 3 im Teileinsatz und
    ' im offenen Einsatz; jede Änderung erreicht T
    <Fact>
    Public Sub ZiehenZwischenDenListenSetztStatusUndSendet()
        Try
            Dim Alt = Now.AddMinutes(-5)
            Dim F = Oeffne(13603, "SUB1", True, Sub1(Einheit("A3", 3, Alt), Einheit("G11", 11, Alt)))
            EDAkt.Einheiten(0) = Einheit("G11", 11, Alt)
            Ziehe(F.lvwEinheitenEinsatz, "A3", F.lvwEinheitenDispo)
            Ziehe(F.lvwEinheitenDispo, "G11", F.lvwEinheitenEinsatz)
            Assert.True(Warte(Function() Namen(F.lvwEinheitenEinsatz) = "G11" And Namen(F.lvwEinheitenDispo) = "A3"))
            Assert.NotNull(T.Lies("|42|&|" & Rec("SUB1", "A3")))
            Assert.NotNull(T.Lies("|42|&|" & Rec("SUB1", "G11")))
            Assert.StartsWith("TEL1|", T.Lies("|42|&|" & EDAkt.Einheiten(0)))
            Assert.Equal(Rec("SUB1", "G11").Split(D2)(6), EDAkt.Einheiten(0).Split(D2)(6))
        Finally
            Beende()
        End Try
    End Sub

    ' Stichwort, Ort, Straße, Beginn, Ende (mit Meldung BEENDET), Lage und Maßnahmen erreichen T
    <Fact>
    Public Sub FelderErreichenDieZweitePartei()
        Try
            Dim F = Oeffne(13605, "SUB1", True, Sub1())
            Eingabe(F.cmbStichwort, "B2*17")
            Assert.NotNull(T.Lies("|15|+|B2*17"))
            Eingabe(F.cmbOrt, "Beispieldorf")
            Assert.NotNull(T.Lies("|11|+|Beispieldorf"))
            Eingabe(F.cmbStrasse, "Nebenweg")
            Assert.NotNull(T.Lies("|12|+|Nebenweg"))
            Eingabe(F.txtZeitBeginn, "01.02.25 10:15")
            Assert.NotNull(T.Lies("|16|+|01.02.25 10:15:00"))
            Eingabe(F.txtZeitEnde, "01.02.25 11:45")
            Assert.StartsWith("SUB1|", T.Lies("|17|+|01.02.25 11:45:00"))
            Assert.StartsWith("TEL1|", T.Lies("|61|+|SUB1" & D2 & "50100000" & D2 & "8600000" & D2 & "$16"))
            Assert.StartsWith("TEL1|", T.Lies("|51|+|Info" & D2 & "0: EL" & D2 & "TEL" & D2 & "EinsatzL" & D2 & "Einsatz: B2 - Beispieldorf, Nebenweg 3 BEENDET am 01.02.25 um 11:45"))
            Eingabe(F.txtLage, "Rauch" & vbCrLf & "2. OG")
            Assert.NotNull(T.Lies("|20|+|Rauch" & ChrW(31) & "2. OG"))
            Eingabe(F.txtMaßnahmen, "Riegel")
            Assert.NotNull(T.Lies("|21|+|Riegel"))
            Dim E As EDokuClass = EinsatzColl("SUB1")
            Assert.Equal({"B2", "17", "Beispieldorf", "Nebenweg", "Rauch" & vbCrLf & "2. OG"}, {E.StichwortText, E.StichwortID, E.Ort, E.Strasse, E.Lage})
        Finally
            Beende()
        End Try
    End Sub

    ' Ende jetzt: 17, Lagesymbol 61, Meldung BEENDET; die noch aktive Einheit geht nach "Ja" im
    ' Teileinsatz und im offenen Einsatz auf Status 1 zur Endezeit
    <Fact>
    Public Sub EndeJetztMeldetUndGibtAktiveEinheitenFrei()
        Try
            Dim F = Oeffne(13607, "SUB1", True, Sub1(Einheit("HLF", 3, Now.AddMinutes(-5), "40123456")))
            EDAkt.Einheiten(0) = Einheit("HLF", 3, Now.AddMinutes(-5), "40123456")
            Meldungen.Stop()
            Antworte(Sub(M) Klicke(M, "Yes"))
            F.btnZeitEndeNow.PerformClick()
            Dim Ende As Date = CType(EinsatzColl("SUB1"), EDokuClass).ZeitEnde
            Assert.StartsWith("SUB1|", T.Lies("|17|+|" & Ende.ToString("dd.MM.yy HH:mm:ss")))
            Assert.StartsWith("TEL1|", T.Lies("|51|+|Info" & D2 & "0: EL" & D2 & "TEL" & D2 & "EinsatzL" & D2 & "Einsatz: TH1 - Musterstadt, Hauptstraße 3 BEENDET am " & Ende.ToString("dd.MM.yy") & " um "))
            Assert.Equal(XDate(Ende), Rec("SUB1", "HLF").Split(D2)(8))
            Assert.StartsWith("SUB1|", T.Lies("|42|&|" & Rec("SUB1", "HLF")))
            Assert.StartsWith("TEL1|", T.Lies("|42|&|" & EDAkt.Einheiten(0)))
            Assert.Equal(XDate(Ende), EDAkt.Einheiten(0).Split(D2)(8))
        Finally
            Meldungen.Start()
            Beende()
        End Try
    End Sub

    ' Neue Meldung: FrmTEL_Meldung öffnet mit Teileinsatz und Zeit, Speichern sendet 51 in TEL1
    <Fact>
    Public Sub NeueMeldungZumTeileinsatz()
        Try
            Dim F = Oeffne(13609, "SUB1", True, Sub1())
            F.tabEinsatzbericht.SelectedIndex = 3
            F.btnMeldungEdit.PerformClick()
            Dim M = Application.OpenForms.OfType(Of FrmTEL_Meldung).Single
            Dim Titel As String = "TH1: Musterstadt, Hauptstraße 3 (" & CType(EinsatzColl("SUB1"), EDokuClass).ZeitBeginn.ToString("dd.MM. HH:mm") & ")"
            Assert.True(M.Visible)
            Assert.Equal(Titel, M.cmbEinsatz.Text)
            Assert.Equal("SUB1", M.Tag)
            M.txtZeit.Text = "10:20:30" : M.txtDatum.Text = "01.02.25"
            M.txtMeldung.Text = "Wasser marsch"
            M.btnSpeichern.PerformClick()
            Assert.StartsWith("TEL1|01.02.25 10:20:30|", T.Lies("|51|+|Info" & D2 & "0: EL" & D2 & "TEL" & D2 & "EinsatzL" & D2 & "Einsatz: " & Titel & " - Wasser marsch"))
            Assert.False(M.Visible)
        Finally
            Beende()
        End Try
    End Sub

    ' Geocodieren über den Stand-in stubs/Geodienst: Ziel 18 und Lagesymbol 61 mit der Priorität;
    ' ohne Straße setzt der Knopf das Ziel von Hand auf die Kartenmitte
    <Fact>
    Public Sub GeocodierenUndZielVonHand()
        Dim Alt As String = GeoCodeURL
        Dim Dienst As Process = StarteStandIn("Geodienst", "13699")
        Try
            Dienst.StandardOutput.ReadLine()
            GeoCodeURL = "http://127.0.0.1:13699/maps/api/geocode/xml"
            Dim F = Oeffne(13611, "SUB1$SUB2", True, Sub1().Concat({Zeile("SUB2", "TEST02", 11, "Beispieldorf")}).ToArray)
            F.btnGeoCode.PerformClick()
            Dim E As EDokuClass = EinsatzColl("SUB1")
            Assert.True(Warte(Function() E.ZielPrecision = 2))
            Dim Ziel As String = CInt(E.ZielN * 1000000) & D2 & CInt(E.ZielE * 1000000)
            Assert.StartsWith("SUB1|", T.Lies("|18|+|" & Ziel & D2 & "2"))
            Assert.StartsWith("TEL1|", T.Lies("|61|+|SUB1" & D2 & Ziel & D2 & "$2" & D2 & "100" & D2 & "0" & D2 & "TH1" & D2 & "Musterstadt, Hauptstraße 3"))
            Dim F2 As FrmTEL_Einsatz = MDI.MdiChildren.First(Function(x) x.Tag.ToString = "SUB2")
            F2.Activate()
            F2.btnGeoCode.PerformClick()
            Dim N As Double = C.GetCenterLatLon.Y, O As Double = C.GetCenterLatLon.X
            Assert.StartsWith("SUB2|", T.Lies("|18|+|" & CInt(N * 1000000) & D2 & CInt(O * 1000000) & D2 & "0"))
            Assert.Equal(N.ToString("00.0000") & "°N " & O.ToString("0.0000") & "°O", F2.lblZiel.Text)
        Finally
            Dienst.Kill()
            GeoCodeURL = Alt
            Beende()
        End Try
    End Sub

    ' Lagesymbol am Ziel (61 mit Symbol, Größe, Drehung, Name, Bemerkung) und Ziel auf der Karte
    <Fact>
    Public Sub LagesymbolUndZielAufDerKarte()
        Try
            Dim F = Oeffne(13619, "SUB1", True, Sub1())
            F.tabEinsatzbericht.SelectedIndex = 1
            F.btnBild.Tag = "5" : F.txtName.Text = "Einsatzleitung" : F.txtBemerkung.Text = "Hof"
            F.btnLageSpeichern.PerformClick()
            Assert.StartsWith("TEL1|", T.Lies("|61|+|SUB1" & D2 & "50100000" & D2 & "8600000" & D2 & "$5" & D2 & "100" & D2 & "0" & D2 & "Einsatzleitung" & D2 & "Hof" & D2))
            Assert.True(C.mniKC_ZeichenZeigen.Checked)
            F.tabEinsatzbericht.SelectedIndex = 0
            F.btnLageKarteAnzeigen.PerformClick()
            Assert.Equal(New PointF(8.6F, 50.1F), C.GetCenterLatLon)
        Finally
            Beende()
        End Try
    End Sub

    ' Einsatzauftrag: der Knopf öffnet den Druckdialog (hier abgebrochen) mit dem Dokument, dessen
    ' Seite hier auf ein A4-Bild (100 dpi) geht: Kartenausschnitt mit Ziel im Kartenrahmen oben rechts
    <Fact>
    Public Sub EinsatzauftragMitKartenausschnitt()
        Dim Abbruch As New Timer With {.Interval = 1000}
        AddHandler Abbruch.Tick, Sub()
                                     For Each B In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal And x.Text = "Print").SelectMany(Function(x) x.Controls.OfType(Of Button)).ToList
                                         If B.Text = "Cancel" Then B.PerformClick()
                                     Next
                                 End Sub
        Try
            Dim F = Oeffne(13613, "SUB1", True, Sub1(Einheit("HLF", 3, Now)))
            Abbruch.Start()
            F.btnDruck.PerformClick()
            Abbruch.Stop()
            Dim PD As PrintDocument = Wert(F, "pdEinsatz")
            Dim Seite As New Bitmap(827, 1169)
            Seite.SetResolution(100, 100)
            Using G As Graphics = Graphics.FromImage(Seite)
                G.Clear(Color.White)
                Rufe(PD, "OnPrintPage", New PrintPageEventArgs(G, New Rectangle(39, 39, 748, 1091), New Rectangle(0, 0, 827, 1169), Nothing))
            End Using
            Seite.Save(Path.Combine(Path.GetTempPath(), "TEL_Einsatzauftrag.png"))
            ' Kartenrahmen 122-197 mm x 10-65 mm, Ziel in der Mitte rot markiert
            Dim Rot = Function(x0 As Integer, x1 As Integer, y0 As Integer, y1 As Integer) Enumerable.Range(x0, x1 - x0).Any(Function(x) Enumerable.Range(y0, y1 - y0).Any(Function(y) Seite.GetPixel(x, y).R > 200 And Seite.GetPixel(x, y).G < 80))
            Assert.True(Rot(580, 630, 120, 170))
        Finally
            Abbruch.Stop()
            Beende()
        End Try
    End Sub

    ' Regel: Status über 8 (10, 11, 12) in Dispo, alle anderen im Einsatz
    <Fact>
    Public Sub StatusBestimmtDieListe()
        Try
            Dim Z = Now.AddMinutes(-5)
            EDAkt = New EDokuClass With {.EID = "TEL1", .Aktiv = 1, .TELeinsaetze = "SUB1"}
            Dim E As New EDokuClass With {.EID = "SUB1", .Ort = "Musterstadt"}
            Dim i As Integer = 0
            For Each St In {1, 2, 3, 4, 7, 8, 10, 11, 12}
                E.Einheiten(i) = Einheit("E" & St, St, Z) : i += 1
            Next
            EinsatzColl.Add(E, "SUB1")
            MDI = New FrmTEL_MDI
            MDI.Show()
            Assert.True(Warte(Function() MDI.MdiChildren.Length = 1))
            Dim F As FrmTEL_Einsatz = MDI.MdiChildren(0)
            Assert.Equal("E1,E2,E3,E4,E7,E8", Namen(F.lvwEinheitenEinsatz))
            Assert.Equal("E10,E11,E12", Namen(F.lvwEinheitenDispo))
        Finally
            MDI.Close()
            EinsatzColl.Clear()
            EDAkt = New EDokuClass
        End Try
    End Sub

    ' Regel: ins Einsatz-Fenster aus einem anderen Teileinsatz gezogen, wird die Einheit dort
    ' 61 s zurückdatiert auf Status 1 gesetzt, aber nur aus Status 3, 4, 7 oder 8
    <Fact>
    Public Sub FreigabeImAltenTeileinsatz61SekundenZurueck()
        Try
            Dim Z = Now.AddMinutes(-5)
            Dim F = Oeffne(13615, "SUB1$SUB2", True, Sub1().Concat({Zeile("SUB2", "TEST02", 42, Einheit("X", 3, Z)), Zeile("SUB2", "TEST02", 42, Einheit("Y", 1, Z))}).ToArray)
            EDAkt.Einheiten(0) = Einheit("X", 3, Z) : EDAkt.Einheiten(1) = Einheit("Y", 1, Z)
            Dim F2 As FrmTEL_Einsatz = MDI.MdiChildren.First(Function(x) x.Tag.ToString = "SUB2")
            Dim Y2 As String = Rec("SUB2", "Y")
            Dim Jetzt As Date = Now
            Ziehe(F2.lvwEinheitenEinsatz, "X", F.lvwEinheitenEinsatz)
            Ziehe(F2.lvwEinheitenEinsatz, "Y", F.lvwEinheitenEinsatz)
            Assert.InRange(XDate(Rec("SUB2", "X").Split(D2)(8)), Jetzt.AddSeconds(-62), Now.AddSeconds(-61))
            Assert.StartsWith("SUB2|", T.Lies("|42|&|" & Rec("SUB2", "X")))
            Assert.Equal(Y2, Rec("SUB2", "Y"))
            Assert.True(Warte(Function() Namen(F.lvwEinheitenEinsatz) = "X,Y"))
        Finally
            Beende()
        End Try
    End Sub

    ' Regel: mit der Lizenz, wie sie ist (TELModul False), bleiben Knopf und Menü des TEL-Moduls
    ' verborgen, auch wenn der offene Einsatz ein TEL-Einsatz ist
    <Fact>
    Public Sub LizenzVerbirgtTELKnopfUndMenue()
        Try
            Oeffne(13617, "SUB1", False, Sub1())
            Assert.Equal(1, EDAkt.IsTELEinsatz)
            Assert.False(Lic.TELModul)
            Assert.False(C.FrmEDoku.btnTEL.Visible)
            Assert.False(C.FrmEDoku.mnuFenTEL.Available)
        Finally
            Beende()
        End Try
    End Sub

End Class
