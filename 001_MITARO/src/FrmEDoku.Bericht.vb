Imports System.Drawing.Printing
Imports System.Globalization

Partial Public Class FrmEDoku
    Inherits System.Windows.Forms.Form

    ' Einsatzbericht: Zeilen (Schrift, Bezeichnung, Text), die PrintPage Seite für Seite ausgibt
    Private DruckZeilen As New List(Of Tuple(Of Font, String, String))
    ''' <summary>
    ''' Index of the next report row to print, carried from one PrintPage call to the next; reset in
    ''' BeginPrint.
    ''' </summary>
    Private DruckPos As Integer
    ''' <summary>
    ''' Counts PrintPage calls, so 1 marks the page that gets the header.
    ''' </summary>
    Private DruckSeite As Integer

#Region "Fenster"

    ''' <summary>
    ''' BringToFront also raises a window that is already open.
    ''' </summary>
    Private Sub Zeige(ByVal Frm As Form)
        Frm.Show()
        Frm.BringToFront()
    End Sub

    ''' <summary>
    ''' Each window has a button and a menu entry sharing one handler.
    ''' </summary>
    Private Sub btnEinheiten_Click(sender As Object, e As EventArgs) _
        Handles btnEinheiten.Click, mnuFenEinheiten.Click
        Zeige(FrmEDokuEinheiten)
    End Sub

    Private Sub btnPersonal_Click(sender As Object, e As EventArgs) _
        Handles btnPersonal.Click, mnuFenPersonal.Click
        Zeige(FrmEDokuPersonal)
    End Sub

    Private Sub btnMaterial_Click(sender As Object, e As EventArgs) _
        Handles btnMaterial.Click, mnuFenMaterial.Click
        Zeige(FrmEDokuMat)
    End Sub

    Private Sub btnAuftraege_Click(sender As Object, e As EventArgs) _
        Handles btnAuftraege.Click, mnuFenAufträge.Click
        Zeige(FrmEDokuAuftraege)
    End Sub

    Private Sub btnEinhPers_Click(sender As Object, e As EventArgs) _
        Handles btnEinhPers.Click, mnuFenPersEinh.Click
        Zeige(FrmEDokuPersEinh)
    End Sub

    Private Sub btnAbschnitt_Click(sender As Object, e As EventArgs) _
        Handles btnAbschnitt.Click, mnuFenAbschnitte.Click
        Zeige(FrmEDokuAbschnitte)
    End Sub

    Private Sub btnMeldungEdit_Click(sender As Object, e As EventArgs) _
        Handles btnMeldungEdit.Click, mnuFenMeldungEdit.Click
        Zeige(FrmEDokuMeldungEdit)
    End Sub

    Private Sub mnuFenLage_Click(sender As Object, e As EventArgs) _
        Handles mnuFenLage.Click
        Zeige(FrmEDokuLage)
    End Sub

    Private Sub mnuFenPatienten_Click(sender As Object, e As EventArgs) _
        Handles mnuFenPatienten.Click
        Zeige(FrmEDokuPatienten)
    End Sub

    Private Sub btnTEL_Click(sender As Object, e As EventArgs) _
        Handles btnTEL.Click, mnuFenTEL.Click
        FrmTEL_MDI.Show() : FrmTEL_MDI.BringToFront()
    End Sub

    Private Sub mnuZeitenBeiEinheiten_Click(sender As Object, e As EventArgs) _
        Handles mnuZeitenBeiEinheiten.Click
        ' Saved at once; the unit list is rebuilt only when that window is visible.
        My.Settings.ZeitenBeiEinheiten = mnuZeitenBeiEinheiten.Checked
        If FrmEDokuEinheiten.Visible Then FrmEDokuEinheiten.UpdateListView()
    End Sub

    Private Sub mnuSchliessen_Click(sender As Object, e As EventArgs) _
        Handles mnuSchliessen.Click
        ' Closing runs FrmEDoku_FormClosing, which sends the leave notice, saves settings and
        ' drops the connections.
        Me.Close()
    End Sub

#End Region

#Region "Einsatzfelder ohne Sender (10, 19-27, 101-103)"

    ''' <summary>
    ''' Textfelder des Einsatzberichts: geänderter Text geht in EDAkt und als Typ des Feldes an den Server.
    ''' </summary>
    Private Sub txtEinsatzFeld_Leave(sender As Object, e As EventArgs) _
        Handles txtEinsatzNr.Leave, txtLage.Leave, txtMaßnahmen.Leave, txtEigentümer.Leave, txtGeschädigter.Leave,
                txtKostenträger.Leave, txtEntfernung.Leave, txtKennzeichen.Leave, txtAlarmschleifen.Leave, txtWetter.Leave
        Dim T As TextBox = CType(sender, TextBox)
        Dim Typ As Integer, Feld As String
        ' Select Case True matches the sender by reference; the Else branch covers txtWetter, the
        ' only other handled box.
        Select Case True
            Case T Is txtEinsatzNr : Typ = 10 : Feld = "EinsatzNr"
            Case T Is txtLage : Typ = 20 : Feld = "Lage"
            Case T Is txtMaßnahmen : Typ = 21 : Feld = "Massnahmen"
            Case T Is txtEigentümer : Typ = 22 : Feld = "AdrEigentuemer"
            Case T Is txtGeschädigter : Typ = 23 : Feld = "AdrGeschaedigter"
            Case T Is txtKostenträger : Typ = 24 : Feld = "AdrKostentraeger"
            Case T Is txtEntfernung : Typ = 25 : Feld = "Entfernung"
            Case T Is txtKennzeichen : Typ = 26 : Feld = "KfzKostentraeger"
            Case T Is txtAlarmschleifen : Typ = 27 : Feld = "Alarmschleifen"
            Case Else : Typ = 102 : Feld = "Wetter"
        End Select
        ' CallByName reads the EDAkt property named in Feld; unchanged text sends nothing.
        ' Example: "abc " against stored "abc" counts as changed, so "abc" is stored and sent.
        If T.Text = CallByName(EDAkt, Feld, CallType.Get) Then Exit Sub
        ' The DelimX result is written back to the box and then stored and sent trimmed.
        T.Text = DelimX(T.Text)
        CallByName(EDAkt, Feld, CallType.Let, T.Text.Trim)
        SendeUpdate(Typ, T.Text.Trim)
        ' A typed distance removes the OrangeRed highlight that txtZeitEnde_Leave may have set.
        If T Is txtEntfernung Then txtEntfernung.BackColor = txtZeitEnde.BackColor
    End Sub

    Private Sub chkKostenpfl_Leave(sender As Object, e As EventArgs) _
        Handles chkKostenpfl.Leave
        ' The stored flag counts as set for any nonzero value; only a change is sent.
        If chkKostenpfl.Checked = (EDAkt.Kostenpflichtig <> 0) Then Exit Sub
        EDAkt.Kostenpflichtig = If(chkKostenpfl.Checked, 1, 0)
        SendeUpdate(19, EDAkt.Kostenpflichtig.ToString)
    End Sub

    ''' <summary>Sondersignalfahrt (101): 0 = keine Angabe, 1 = Nein, 2 = Ja.</summary>
    Private Sub rbnSoSi_Leave(sender As Object, e As EventArgs) _
        Handles rbnSoSiKA.Leave, rbnSoSiNein.Leave, rbnSoSiJa.Leave
        Dim SoSi As Integer = If(rbnSoSiJa.Checked, 2, If(rbnSoSiNein.Checked, 1, 0))
        ' Leave fires for each of the three buttons, so this check keeps one change from being
        ' sent repeatedly.
        If SoSi = EDAkt.SoSiFahrt Then Exit Sub
        EDAkt.SoSiFahrt = SoSi
        SendeUpdate(101, SoSi.ToString)
    End Sub

    ''' <summary>Name und Telefon des Meldenden gehen zusammen als Typ 103.</summary>
    Private Sub txtMeldender_Leave(sender As Object, e As EventArgs) _
        Handles txtMeldenderName.Leave, txtMeldenderTelefon.Leave
        ' A change in either field sends both, joined by Delimiter2.
        If txtMeldenderName.Text = EDAkt.MeldenderName And txtMeldenderTelefon.Text = EDAkt.MeldenderTelefon Then Exit Sub
        txtMeldenderName.Text = DelimX(txtMeldenderName.Text)
        txtMeldenderTelefon.Text = DelimX(txtMeldenderTelefon.Text)
        EDAkt.MeldenderName = txtMeldenderName.Text.Trim
        EDAkt.MeldenderTelefon = txtMeldenderTelefon.Text.Trim
        SendeUpdate(103, EDAkt.MeldenderName & Delimiter2 & EDAkt.MeldenderTelefon)
    End Sub

    Private Sub btnZeitEndeNow_Click(sender As Object, e As EventArgs) _
        Handles btnZeitEndeNow.Click
        ' Reusing the Leave handler parses and stores the time, sends type 17 and runs the
        ' distance prompt.
        txtZeitEnde.Text = Now.ToString("dd.MM.yy HH:mm")
        txtZeitEnde_Leave(sender, e)
    End Sub

#End Region

#Region "Geocodierung, Entfernung, Wetter"

    ''' <summary>Koordinaten der Einsatzadresse (Suche um die HeimatPosition) als Ziel (18).</summary>
    Private Sub btnGeoCode_Click(sender As Object, e As EventArgs) _
        Handles btnGeoCode.Click
        Cursor = Cursors.WaitCursor
        ' The address is built as "Strasse Hausnummer, Ort"; HeimatPosition is passed as the
        ' reference point for the search.
        Dim G As GeoLocation() = MapAPIClass.DecodeGeoLocResult(GeoCodev3(EDAkt.Strasse & " " & EDAkt.Hausnummer & ", " & EDAkt.Ort, HeimatPosition))
        Cursor = Cursors.Default
        ' Only the first result is used; Nothing there means the address was not found.
        If G(0) Is Nothing Then
            StatusInfo("Adresse nicht gefunden")
            Exit Sub
        End If
        EDAkt.ZielN = G(0).CoordN
        EDAkt.ZielE = G(0).CoordE
        EDAkt.ZielPrecision = G(0).Precision
        lblZiel.Text = EDAkt.ZielN.ToString("00.0000") & "° N" & vbNewLine & EDAkt.ZielE.ToString("00.0000") & "° O"
        SendeUpdate(eDataType.Ziel)
    End Sub

    ''' <summary>Entfernung von der Wache zum Ziel (Koordinaten, sonst Adresse) als Typ 25.</summary>
    Private Sub btnGetEntfernung_Click(sender As Object, e As EventArgs) _
        Handles btnGetEntfernung.Click
        Cursor = Cursors.WaitCursor
        Dim Ziel As String = EDAkt.Strasse & " " & EDAkt.Hausnummer & ", " & EDAkt.Ort
        ' Coordinates take priority when both are nonzero; invariant formatting gives "."
        ' decimals, e.g. "50.12345,8.67890", so the comma only separates the values.
        If EDAkt.ZielN <> 0 And EDAkt.ZielE <> 0 Then Ziel = EDAkt.ZielN.ToString("0.00000", CultureInfo.InvariantCulture) & "," & EDAkt.ZielE.ToString("0.00000", CultureInfo.InvariantCulture)
        Dim Entf As String = GetEntf(Ziel)
        Cursor = Cursors.Default
        ' GetEntf returns an empty string when no distance was found.
        If Entf = "" Then
            StatusInfo("Entfernung nicht ermittelt")
            Exit Sub
        End If
        txtEntfernung.Text = Entf
        txtEntfernung.BackColor = Color.FromKnownColor(KnownColor.Window)
        EDAkt.Entfernung = Entf
        ' Type 25 goes without an explicit text here, after EDAkt.Entfernung has been set.
        SendeUpdate(25)
    End Sub

    ''' <summary>Aktuelles Wetter am Ziel (WetterAktuell) in das Wetterfeld und als Typ 102.</summary>
    Private Sub btnGetWeather_Click(sender As Object, e As EventArgs) _
        Handles btnGetWeather.Click
        ' The weather query needs target coordinates.
        If EDAkt.ZielN = 0 And EDAkt.ZielE = 0 Then
            StatusInfo("Wetter: keine Koordinaten des Einsatzortes")
            Exit Sub
        End If
        Cursor = Cursors.WaitCursor
        Dim OK As Boolean = WetterAktuell.Abfragen(EDAkt.ZielN, EDAkt.ZielE)
        Cursor = Cursors.Default
        If Not OK Then
            StatusInfo("Wetter: keine Antwort")
            Exit Sub
        End If
        txtWetter.Text = WetterAktuell.ToString
        EDAkt.Wetter = txtWetter.Text
        SendeUpdate(102, EDAkt.Wetter)
    End Sub

#End Region

#Region "Import, Druck"

    ''' <summary>
    ''' Zeilen im Leitungsformat (z. B. Einsatzexport des Servers) einlesen: als neuer Einsatz (Vorlage 1)
    ''' oder, bei offenem Einsatz auf Wunsch, in diesen Einsatz (Vorlage 2).
    ''' </summary>
    Private Sub mnuEinsatzImportieren_Click(sender As Object, e As EventArgs) _
        Handles mnuEinsatzImportieren.Click
        Dim DLG As New OpenFileDialog With {.Filter = "MITARO Dateien (*.mitaro)|*.mitaro|Alle Dateien (*.*)|*.*", .RestoreDirectory = True}
        If DLG.ShowDialog <> DialogResult.OK Then Exit Sub
        Dim Vorlage As Integer = 1
        ' Template 1 (new operation) is the default; the question is only asked while an operation
        ' is open.
        If EDAkt.Aktiv > 0 AndAlso MessageBox.Show("Daten in den offenen Einsatz übernehmen? (Nein: als neuer Einsatz)", "Importieren", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then Vorlage = 2
        ' The count is passed on as reported; -1 means the file is missing, and other negative
        ' values show no message.
        Dim Anzahl As Integer = EinsatzImport(DLG.FileName, Vorlage, Now)
        If Anzahl >= 0 Then StatusInfo("Import: " & Anzahl & " Datensätze gesendet")
        If Anzahl = -1 Then StatusInfo("Import: Datei nicht gefunden")
    End Sub

    Private Sub MenuDrucken_Click(sender As Object, e As EventArgs) _
        Handles MenuDrucken.Click
        ' The dialog sets the printer on PrintDocument1; btnDrucken prints with the current
        ' settings without asking.
        Dim DLG As New PrintDialog With {.Document = PrintDocument1, .UseEXDialog = True}
        If DLG.ShowDialog = DialogResult.OK Then Drucken()
    End Sub

    Private Sub btnDrucken_Click(sender As Object, e As EventArgs) _
        Handles btnDrucken.Click
        Drucken()
    End Sub

    Private Sub Drucken()
        ' Printing needs an active operation.
        If EDAkt.Aktiv = 0 Then Exit Sub
        Try
            PrintDocument1.DocumentName = EDDruckTitel & " " & EDAkt.StichwortText
            ' Print raises BeginPrint once, then PrintPage once per page.
            PrintDocument1.Print()
        Catch ex As Exception
            StatusInfo("Drucken: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Stellt den Bericht zusammen: Einsatzdaten, Einheiten (bei DruckErweitert mit Statuszeiten),
    ''' Personal und die nicht gelöschten Meldungen nach der Zeit.
    ''' </summary>
    Private Sub PrintDocument1_BeginPrint(sender As Object, e As PrintEventArgs) _
        Handles PrintDocument1.BeginPrint
        ' Ueb is used for headings (rows without a label), Kl for labelled rows.
        Dim Ueb As New Font("Arial", FontSizeDruckMi, FontStyle.Bold), Kl As New Font("Arial", FontSizeDruckKl)
        ' Resetting rows, position and page lets the report be printed again from the start.
        DruckZeilen.Clear()
        DruckPos = 0
        DruckSeite = 0
        ' Rows with empty or blank text are skipped, so unfilled fields do not appear; an empty
        ' label selects the heading font.
        Dim Zeile = Sub(B As String, T As String) If T IsNot Nothing AndAlso T.Trim <> "" Then DruckZeilen.Add(Tuple.Create(If(B = "", Ueb, Kl), B, T.Trim))
        Zeile("", EDAkt.StichwortText)
        Zeile("Einsatz-Nr.", EDAkt.EinsatzNr)
        ' Trim removes the gap left by a missing house number; the extra info text goes on its own
        ' line.
        Zeile("Einsatzort", Trim(EDAkt.Strasse & " " & EDAkt.Hausnummer) & ", " & EDAkt.Ort & If(EDAkt.Text <> "", vbNewLine & EDAkt.Text, ""))
        If EDAkt.ZielN <> 0 Then Zeile("Koordinaten", EDAkt.ZielN.ToString("00.0000") & "° N, " & EDAkt.ZielE.ToString("00.0000") & "° O")
        Zeile("Beginn", EDAkt.ZeitBeginn.ToString("dd.MM.yy HH:mm"))
        ' An end time not after the start, such as the 01.01.2000 "no end" value, is left out.
        If EDAkt.ZeitEnde > EDAkt.ZeitBeginn Then Zeile("Ende", EDAkt.ZeitEnde.ToString("dd.MM.yy HH:mm"))
        Zeile("Entfernung", EDAkt.Entfernung)
        Zeile("Meldender", Trim(EDAkt.MeldenderName & " " & EDAkt.MeldenderTelefon))
        Zeile("Alarmschleifen", EDAkt.Alarmschleifen)
        If EDAkt.SoSiFahrt > 0 Then Zeile("Sondersignal", If(EDAkt.SoSiFahrt = 2, "Ja", "Nein"))
        If EDAkt.Kostenpflichtig <> 0 Then Zeile("Kostenpflichtig", "Ja")
        Zeile("Lage", EDAkt.Lage)
        Zeile("Maßnahmen", EDAkt.Massnahmen)
        Zeile("Eigentümer", EDAkt.AdrEigentuemer)
        Zeile("Geschädigter", EDAkt.AdrGeschaedigter)
        Zeile("Kostenträger", EDAkt.AdrKostentraeger)
        Zeile("Kennzeichen", EDAkt.KfzKostentraeger)
        Zeile("Wetter", EDAkt.Wetter)
        ' Units are Delimiter2-separated strings; only entries with at least 10 fields are used,
        ' because fields up to index 9 are read.
        Dim Einheiten = EDAkt.Einheiten.Where(Function(x) x IsNot Nothing AndAlso x.Split(Delimiter2).Length > 9).Select(Function(x) x.Split(Delimiter2)).ToList
        If Einheiten.Count > 0 Then Zeile("", "Einheiten")
        For Each sp As String() In Einheiten
            Dim T As String = Trim(sp(1) & " " & sp(2))
            ' With DruckErweitert set, fields 6 to 9 are added via XDateStr under the labels S3,
            ' S4, S1 and S2.
            If DruckErweitert <> 0 Then T &= "   S3 " & XDateStr(sp(6)) & "  S4 " & XDateStr(sp(7)) & "  S1 " & XDateStr(sp(8)) & "  S2 " & XDateStr(sp(9))
            ' Field 0 is the label; a blank name becomes "-" so the lambda does not drop the row.
            Zeile(sp(0), If(T.Trim = "", "-", T))
        Next
        ' Staff entries need at least 3 fields.
        Dim Personal = EDAkt.Personal.Where(Function(x) x IsNot Nothing AndAlso x.Split(Delimiter2).Length > 2).Select(Function(x) x.Split(Delimiter2)).ToList
        If Personal.Count > 0 Then Zeile("", "Personal")
        For Each sp As String() In Personal
            Zeile(sp(0), If(Trim(sp(1) & " " & sp(2)) = "", "-", Trim(sp(1) & " " & sp(2))))
        Next
        ' Entries starting with "-" are left out, at least 7 fields are required, and rows are
        ' sorted by MeldungZeit of field 0.
        Dim Meldungen = EDAkt.Meldungen.Where(Function(x) x IsNot Nothing AndAlso Not x.StartsWith("-") AndAlso x.Split(Delimiter2).Length > 6).Select(Function(x) x.Split(Delimiter2)).OrderBy(Function(sp) MeldungZeit(sp(0))).ToList
        If Meldungen.Count > 0 Then Zeile("", "Meldungen")
        For Each ML As String() In Meldungen
            ' Example: fields 2 "Lage", 4 "A", 5 "B", 6 "Text" give "[Lage] A an B: Text"; with
            ' fields 4 and 5 both empty the sender part is omitted.
            Zeile(ML(0), If(ML(2) <> "", "[" & ML(2) & "] ", "") & If(ML(4) & ML(5) <> "", ML(4) & " an " & ML(5) & ": ", "") & ML(6))
        Next
    End Sub

    ''' <summary>
    ''' Kopf (Logo, EDDruckTitel, EDDruckName, EDDruckAdresse) auf Seite 1, dann die Zeilen des Berichts
    ''' (Bezeichnung links, Text umbrochen daneben), Fußzeile mit Seitenzahl auf jeder Seite.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(sender As Object, e As PrintPageEventArgs) _
        Handles PrintDocument1.PrintPage
        ' In Punkten zeichnen (Ränder in 1/100 Zoll umgerechnet): libgdiplus setzt Text in Geräteeinheiten, auf
        ' der Druckfläche Punkte, Linien in der Seiteneinheit; so teilen beide eine Einheit
        Dim g As Graphics = e.Graphics
        g.PageUnit = GraphicsUnit.Point
        ' MarginBounds are in 1/100 inch and a point is 1/72 inch. Example: a left margin of 100
        ' becomes 72 pt.
        Dim Faktor As Single = 72 / 100
        Dim R As New RectangleF(e.MarginBounds.Left * Faktor, e.MarginBounds.Top * Faktor, e.MarginBounds.Width * Faktor, e.MarginBounds.Height * Faktor)
        Dim Kl As New Font("Arial", FontSizeDruckKl)
        Dim y As Single = R.Top
        DruckSeite += 1
        If DruckSeite = 1 Then
            ' The logo is printed on the first page only, and only when the file exists.
            If IO.File.Exists(ImageLogoFile) Then
                Dim Logo As Image = Image.FromFile(ImageLogoFile)
                ' The logo is 80 × Faktor = 57.6 pt high and right-aligned, with width keeping its
                ' aspect ratio. Example: a 400×200 image prints 115.2 pt wide.
                g.DrawImage(Logo, R.Right - CSng(Logo.Width * 80 * Faktor / Logo.Height), R.Top, CSng(Logo.Width * 80 * Faktor / Logo.Height), 80 * Faktor)
            End If
            ' Three header lines; only the title, in the FontSizeDruckHaupt size, is bold.
            For Each K As Tuple(Of Single, String) In {Tuple.Create(FontSizeDruckHaupt, EDDruckTitel), Tuple.Create(FontSizeDruckGr, EDDruckName), Tuple.Create(FontSizeDruckKl, EDDruckAdresse)}
                Dim F As New Font("Arial", K.Item1, If(K.Item1 = FontSizeDruckHaupt, FontStyle.Bold, FontStyle.Regular))
                g.DrawString(K.Item2, F, Brushes.Black, R.Left, y)
                y += F.GetHeight(g)
            Next
            ' The rule sits 2.88 pt below the header text, and y moves 8.64 pt past the header.
            g.DrawLine(Pens.Black, R.Left, y + 4 * Faktor, R.Right, y + 4 * Faktor)
            y += 12 * Faktor
        End If
        Do While DruckPos < DruckZeilen.Count
            Dim Z As Tuple(Of Font, String, String) = DruckZeilen(DruckPos)
            ' Labelled rows leave 160 × Faktor = 115.2 pt for the label, and their text is
            ' right-aligned in the rest; headings use the full width. Example: R.Width 468 gives
            ' 352.8, rounded to 353.
            Dim Breite As Integer = CInt(If(Z.Item2 = "", R.Width, R.Width - 160 * Faktor))
            ' Headings get 7.2 pt of space above them, other rows 1.44 pt.
            Dim Abstand As Single = If(Z.Item2 = "", 10, 2) * Faktor
            Dim h As Single = g.MeasureString(Z.Item3, Z.Item1, Breite).Height
            ' A row that would reach the footer zone (two small-font lines above the bottom) moves
            ' to the next page; when y is still at R.Top the row is printed anyway, so an
            ' oversized row cannot stall the loop.
            If y + Abstand + h > R.Bottom - 2 * Kl.GetHeight(g) And y > R.Top Then Exit Do
            y += Abstand
            If Z.Item2 <> "" Then g.DrawString(Z.Item2, Kl, Brushes.Black, R.Left, y)
            ' The rectangle reaches only to R.Bottom, so text taller than the remaining space is
            ' clipped.
            g.DrawString(Z.Item3, Z.Item1, Brushes.Black, New RectangleF(R.Right - Breite, y, Breite, R.Bottom - y))
            y += h
            ' The position advances only after a row is drawn, so the next page resumes with the
            ' row that did not fit.
            DruckPos += 1
        Loop
        ' With DruckErweitert set, the footer also shows the print time.
        Dim Fuss As String = EDDruckName & " - " & EDDruckTitel & If(DruckErweitert <> 0, " - gedruckt " & Now.ToString("dd.MM.yy HH:mm"), "")
        g.DrawString(Fuss, Kl, Brushes.Gray, R.Left, R.Bottom - Kl.GetHeight(g))
        g.DrawString("Seite " & DruckSeite, Kl, Brushes.Gray, R.Right - g.MeasureString("Seite " & DruckSeite, Kl).Width, R.Bottom - Kl.GetHeight(g))
        ' Setting HasMorePages makes the print system call PrintPage again, continuing from
        ' DruckPos.
        e.HasMorePages = DruckPos < DruckZeilen.Count
    End Sub

#End Region

End Class
