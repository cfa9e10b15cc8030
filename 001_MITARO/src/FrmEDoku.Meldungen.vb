Imports System.IO
Imports System.Globalization

Partial Public Class FrmEDoku
    Inherits System.Windows.Forms.Form

    Private tts As New SpeechLib.SpVoice
    Private TSMeldungSound As Date
    ''' <summary>
    ''' Holds the due-orders text from the previous TimerTerminCheck tick. It is compared with each
    ''' new result to spot entries that have just become due and to decide when to clear the status
    ''' line.
    ''' </summary>
    Private TermineFaellig As String = ""

#Region "Meldungen"

    ''' <summary>
    ''' Neue Meldung aus den Eingabefeldern mit der aktuellen Zeit senden; das Textfeld wird geleert.
    ''' </summary>
    Public Sub MeldungAdd()
        ' Blank or whitespace-only text sends nothing, and all input fields keep their values.
        If cmbMeldungText.Text.Trim = "" Then Exit Sub
        MeldungAdd(Now.ToString("dd.MM.yy HH:mm:ss"), cmbMeldungTyp.Text, cmbMeldungSender.Text, cmbMeldungEmpf.Text, cmbMeldungAbschnitt.Text, cmbMeldungText.Text)
        ' The fields are cleared only after sending. Type, sender, recipient and section stay set,
        ' so the next entry reuses them.
        cmbMeldungText.Text = ""
        cmbMeldungText.Focus()
    End Sub

    ''' <summary>
    ''' Sendet Typ 51 mit der Zeit Zeit ("dd.MM.yy HH:mm:ss"). Nutzdaten: Typ‖Abschnitt‖Sender‖Empf‖Text‖Kreis
    ''' (Kreis leer, wie ihn Loeschen beim Löschen anhängt).
    ''' </summary>
    Public Sub MeldungAdd(ByVal Zeit As String, ByVal Typ As String, ByVal Sender As String, ByVal Empf As String, ByVal Abschnitt As String, ByVal Text As String)
        ' The header fields are joined by Delimiter: EID, time, EigeneID, code 51 and "+". The
        ' payload fields are trimmed, passed through DelimX and joined by Delimiter2. The trailing
        ' Delimiter2 leaves an empty sixth field, so the record has the same field count as the
        ' "-" update that Loeschen sends.
        SendeUpdate(EDAkt.EID & Delimiter & Zeit & Delimiter & EigeneID & Delimiter & "51" & Delimiter & "+" & Delimiter & DelimX(Typ.Trim) & Delimiter2 & DelimX(Abschnitt.Trim) & Delimiter2 & DelimX(Sender.Trim) & Delimiter2 & DelimX(Empf.Trim) & Delimiter2 & DelimX(Text.Trim) & Delimiter2, 51)
    End Sub

    ''' <summary>
    ''' Baut die Meldungsliste aus EDAkt.Meldungen neu auf, neueste oben. Gefilterte Abschnitte
    ''' (chkAbschnitt0-4) fehlen, gelöschte ("-" vor der Zeit) erscheinen grau nur bei
    ''' "Gelöschte Meldungen". Höchstens alle 2,5 s, sonst holt TimerMeldungRefresh es nach.
    ''' </summary>
    Public Sub MeldungenRefresh()
        ' This throttles rebuilds. A call within 2.5 s of the last rebuild only arms
        ' TimerMeldungRefresh, whose tick repeats the call. The timestamps that Loeschen (-5 s),
        ' MeldungBearbeiten (-8 s) and the tick (-5 s) set all pass this check at once.
        If Now.Subtract(TSMeldungRefresh).TotalSeconds < 2.5 Then
            TimerMeldungRefresh.Enabled = True
            Exit Sub
        End If
        TSMeldungRefresh = Now
        Dim chk() As CheckBox = {chkAbschnitt0, chkAbschnitt1, chkAbschnitt2, chkAbschnitt3, chkAbschnitt4}
        Dim Liste As New List(Of ListViewItem)
        ' As a Static local, the font is built once, from the list font at the first call. Later
        ' changes to lvwMeldungen.Font do not reach it.
        Static FontGeloescht As New Font(lvwMeldungen.Font, FontStyle.Strikeout)
        ' The loop walks down from the last index. Each item's Tag stores the array index k, which
        ' Loeschen and MeldungBearbeiten read back with Val to find the record.
        For k As Integer = UBound(EDAkt.Meldungen) To 0 Step -1
            If EDAkt.Meldungen(k) Is Nothing OrElse EDAkt.Meldungen(k).Trim = "" Then Continue For
            Dim ML As String() = Split(EDAkt.Meldungen(k), Delimiter2)
            ' Records with fewer than seven fields are skipped. This matches the UBound > 5 rule
            ' that Loeschen and MeldungBearbeiten apply.
            If UBound(ML) < 6 Then Continue For
            Dim Geloescht As Boolean = ML(0).StartsWith("-")
            If Geloescht And Not MnuGelöschteMeldungen.Checked Then Continue For
            ' Val reads the leading digits, so "2: Nord" gives 2. Non-numeric text gives 0 and is
            ' then filtered by chkAbschnitt0. Numbers outside 0-4 are never filtered out.
            Dim Nr As Integer = CInt(Val(ML(3)))
            If Nr >= 0 And Nr <= 4 AndAlso Not chk(Nr).Checked Then Continue For
            ' TrimStart removes every leading "-", not just one.
            Dim lvi As New ListViewItem(ML(0).TrimStart("-"c))
            ' The item text is the time and subitems 1-5 are fields 2-6, so field 1 is not shown.
            ' Subitem 5 is the message text that the Loeschen prompt displays.
            lvi.SubItems.AddRange({ML(2), ML(3), ML(4), ML(5), ML(6)})
            lvi.Tag = k.ToString
            If Geloescht Then lvi.ForeColor = Color.Gray : lvi.Font = FontGeloescht
            Liste.Add(lvi)
        Next
        lvwMeldungen.BeginUpdate()
        lvwMeldungen.Items.Clear()
        ' Items are sorted newest first by their parsed time. Unparseable times become
        ' Date.MinValue and sink to the bottom. Equal times keep their reverse-index order.
        lvwMeldungen.Items.AddRange(Liste.OrderByDescending(Function(l) MeldungZeit(l.Text)).ToArray)
        For Each c As ColumnHeader In lvwMeldungen.Columns
            ' A width of -2 sizes each column to the larger of its header and its content.
            c.Width = -2
        Next
        lvwMeldungen.EndUpdate()
    End Sub

    Private Function MeldungZeit(ByVal Zeit As String) As Date
        Dim d As Date = Date.MinValue
        ' The German culture reads the "dd.MM.yy HH:mm:ss" form that MeldungAdd writes. A failed
        ' parse leaves Date.MinValue.
        Date.TryParse(Zeit, New CultureInfo("de-DE"), DateTimeStyles.None, d)
        Return d
    End Function

    ''' <summary>
    ''' Text einer Meldung (Nutzdaten Typ 51) für die Sprachausgabe im SSML: "Typ. Sender an Empfänger. Text".
    ''' </summary>
    Public Function MeldungTTS(ByVal Daten As String) As String
        Dim M As String() = Daten.Split(Delimiter2)
        Dim T As String = Daten
        ' At least five fields are needed (type, section, sender, recipient, text). Otherwise the
        ' raw string is spoken. For example, "Lage‖1: Nord‖A‖B‖Text" gives "Lage. A an B. Text". A
        ' blank sender drops the "an" part. Line breaks become ". " and the result is escaped for
        ' SSML.
        If UBound(M) > 3 Then T = M(0) & ". " & If(M(2).Trim <> "", M(2) & " an " & M(3) & ". ", "") & M(4)
        ' "120/44" wird als Rufname gesprochen, nicht als Bruch
        Return Security.SecurityElement.Escape(T.Replace("/", " ").Replace(vbNewLine, ". "))
    End Function

    ''' <summary>
    ''' Auswahllisten nach Änderung der Abschnitte oder Einheiten: Abschnittsfilter und -liste
    ''' ("n: Name"), Sender/Empfänger um Einheiten, Vorgaben und "AL-Abschnitt" ergänzen.
    ''' </summary>
    Public Sub SetzeListen()
        Dim chk() As CheckBox = {chkAbschnitt0, chkAbschnitt1, chkAbschnitt2, chkAbschnitt3, chkAbschnitt4}
        ' The name list starts with the semicolon-separated presets.
        Dim Namen As New List(Of String)(Split(edVorgabenSenderEmpf, ";"))
        Dim tmp As String = cmbMeldungAbschnitt.Text
        cmbMeldungAbschnitt.Items.Clear()
        For i As Integer = 0 To 4
            ' Appending "" turns a Nothing entry into an empty string before Split. For example,
            ' Abschnitte(2) = "Nord‖..." gives "2: Nord" and "AL-Nord", the forms the Leave
            ' handlers compare against.
            Dim A As String = Split(EDAkt.Abschnitte(i) & "", Delimiter2)(0).Trim
            chk(i).Text = i.ToString & ": " & A
            cmbMeldungAbschnitt.Items.Add(i.ToString & ": " & A)
            ' Section 0 gets no "AL-" name, matching the Leave handlers, which check only sections
            ' 1-4.
            If i > 0 And A <> "" Then Namen.Add("AL-" & A)
        Next
        cmbMeldungAbschnitt.Text = tmp
        For Each E As String In EDAkt.Einheiten
            If E IsNot Nothing AndAlso E.Trim <> "" Then Namen.Add(Split(E, Delimiter2)(0).Trim)
        Next
        ' Names are only ever added. Names already in a combo box stay there, and Contains
        ' prevents duplicates.
        For Each N As String In Namen
            If N.Trim = "" Then Continue For
            If Not cmbMeldungSender.Items.Contains(N) Then cmbMeldungSender.Items.Add(N)
            If Not cmbMeldungEmpf.Items.Contains(N) Then cmbMeldungEmpf.Items.Add(N)
        Next
    End Sub

    Private Sub mniClipboard_Click(sender As Object, e As EventArgs) _
        Handles mniClipboard.Click
        If lvwMeldungen.Items.Count = 0 Then Exit Sub
        ' The first line holds the column headers. Each row follows, tab-separated, with line
        ' breaks inside cells replaced by a space.
        Dim Zeilen As New List(Of String) From {String.Join(vbTab, lvwMeldungen.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Text.Trim))}
        For Each lvi As ListViewItem In lvwMeldungen.Items
            Zeilen.Add(String.Join(vbTab, lvi.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text.Replace(vbNewLine, " "))))
        Next
        Try
            ' Clipboard failures are ignored.
            Clipboard.SetText(String.Join(vbNewLine, Zeilen))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnSEtauschen_Click(sender As Object, e As EventArgs) _
        Handles btnSEtauschen.Click
        Dim tmp As String = cmbMeldungSender.Text
        cmbMeldungSender.Text = cmbMeldungEmpf.Text
        cmbMeldungEmpf.Text = tmp
    End Sub

    Private Sub TimerMeldungRefresh_Tick(sender As Object, e As EventArgs) _
        Handles TimerMeldungRefresh.Tick
        ' The timer is disabled first, so each throttled call gives a single deferred rebuild.
        ' Setting the stamp 5 s back lets that rebuild pass the 2.5 s check.
        TimerMeldungRefresh.Enabled = False
        TSMeldungRefresh = Now.AddSeconds(-5)
        MeldungenRefresh()
    End Sub

#End Region

#Region "Listen laden"

    ''' <summary>
    ''' Stichworte.txt, eine Zeile je Stichwort "Text*ID"; fehlt die Datei, bleibt die Liste.
    ''' </summary>
    Private Sub EinsatzStichworteLaden()
        Try
            ' The relative path resolves against the current working directory.
            If My.Computer.FileSystem.FileExists("Stichworte.txt") Then
                cmbStichwort.Items.Clear()
                For Each Eingabe As String In File.ReadAllLines("Stichworte.txt", System.Text.Encoding.Default)
                    ' A line is kept only if its trimmed length exceeds 2, it has no Delimiter,
                    ' and it does not start with "#". That test runs on the untrimmed line, so an
                    ' indented "#" line is kept.
                    If Eingabe.Trim.Length > 2 And Not Eingabe.StartsWith("#") And Not Eingabe.Contains(Delimiter) Then cmbStichwort.Items.Add(Eingabe.Trim)
                Next
            End If
        Catch ex As Exception
            StatusInfo("StichworteLaden: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' FilenamePersonal (Personal.txt), eine Zeile je Person "[Nr] Nachname, Vorname", als
    ''' Namensauswahl des Personalfensters; fehlt die Datei, bleibt die Liste.
    ''' </summary>
    Private Sub PersonalLaden()
        Try
            If My.Computer.FileSystem.FileExists(FilenamePersonal) Then
                FrmEDokuPersonal.cmbName.Items.Clear()
                For Each Eingabe As String In File.ReadAllLines(FilenamePersonal, System.Text.Encoding.Default)
                    ' Same rules as for keywords, except that Delimiter2 is also rejected.
                    If Eingabe.Trim.Length > 2 And Not Eingabe.StartsWith("#") And Not Eingabe.Contains(Delimiter) And Not Eingabe.Contains(Delimiter2) Then FrmEDokuPersonal.cmbName.Items.Add(Eingabe.Trim)
                Next
            End If
        Catch ex As Exception
            StatusInfo("PersonalLaden: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Datensätze 42-46, 61, 66"

    ''' <summary>
    ''' Legt den Datensatz (Feld 0 = Schlüssel, wie beim Server) in Liste an oder ersetzt ihn;
    ''' Op "-" löscht ihn. Bei vollem Feld wächst die Liste.
    ''' </summary>
    Private Sub DatensatzUpdate(ByRef Liste() As String, ByVal Daten As String, ByVal Op As String)
        Dim Key As String = Split(Daten, Delimiter2)(0)
        Dim Frei As Integer = -1
        ' A Nothing array starts with 50 slots.
        If Liste Is Nothing Then ReDim Liste(49)
        For i As Integer = 0 To UBound(Liste)
            ' The first empty slot is remembered for a possible insert. Blanked slots count as
            ' empty, so deleted records free their slot for reuse.
            If Liste(i) Is Nothing OrElse Liste(i).Trim = "" Then
                If Frei < 0 Then Frei = i
            ElseIf Split(Liste(i), Delimiter2)(0) = Key Then
                If Op = "-" Then Liste(i) = "" Else Liste(i) = Daten
                Exit Sub
            End If
        Next
        ' Deleting a key that is not present changes nothing.
        If Op = "-" Then Exit Sub
        ' With no free slot the array grows by 50. For example, a full array with indexes 0-49
        ' gives Frei = 50, is resized to 0-99, and the record goes to index 50.
        If Frei < 0 Then
            Frei = UBound(Liste) + 1
            ReDim Preserve Liste(Frei + 49)
        End If
        Liste(Frei) = Daten
    End Sub

    ''' <summary>Einheit (42) übernehmen; Senden = True schickt sie auch an den Server.</summary>
    Public Sub EinheitenUpdate(ByVal Daten As String, ByVal Senden As Boolean, ByVal Op As String)
        DatensatzUpdate(EDAkt.Einheiten, Daten, Op)
        UpdateTimestamp(EDAkt.EID, edChangedEinhColl)
        edChangedPersEinh = 1
        Dim Name As String = Split(Daten, Delimiter2)(0)
        ' Each name is recorded once in edChangedPersEinhF, terminated by Delimiter.
        If Not edChangedPersEinhF.Contains(Name & Delimiter) Then edChangedPersEinhF &= Name & Delimiter
        ' The colon keeps both statements inside the single-line If. The list view is refreshed
        ' only when the update is also sent.
        If Senden Then SendeUpdate(42, Daten, Op) : FrmEDokuEinheiten.UpdateListView()
    End Sub

    Public Sub PersonalUpdate(ByVal Daten As String, ByVal Senden As Boolean, ByVal Op As String)
        DatensatzUpdate(EDAkt.Personal, Daten, Op)
        UpdateTimestamp(EDAkt.EID, edChangedPersColl)
        edChangedPersEinh = 1
        Dim Name As String = Split(Daten, Delimiter2)(0)
        If Not edChangedPersEinhP.Contains(Name & Delimiter) Then edChangedPersEinhP &= Name & Delimiter
        If Senden Then SendeUpdate(43, Daten, Op) : FrmEDokuPersonal.UpdateListView()
    End Sub

    Public Sub MaterialUpdate(ByVal Daten As String, ByVal Senden As Boolean, ByVal Op As String)
        DatensatzUpdate(EDAkt.Material, Daten, Op)
        ' Unlike units, staff, orders and patients, material updates set no collection timestamp
        ' or change flag.
        If Senden Then SendeUpdate(44, Daten, Op) : FrmEDokuMat.UpdateListView()
    End Sub

    Public Sub AuftragUpdate(ByVal Daten As String, ByVal Senden As Boolean, ByVal Op As String)
        DatensatzUpdate(EDAkt.Auftraege, Daten, Op)
        UpdateTimestamp(EDAkt.EID, edChangedAuftrColl)
        If Senden Then SendeUpdate(45, Daten, Op) : FrmEDokuAuftraege.UpdateListView()
    End Sub

    Public Sub PatientenUpdate(ByVal Daten As String, ByVal Senden As Boolean, ByVal Op As String)
        DatensatzUpdate(EDAkt.Patienten, Daten, Op)
        UpdateTimestamp(EDAkt.EID, edChangedPatColl)
        If Senden Then SendeUpdate(46, Daten, Op) : FrmEDokuPatienten.UpdateListView()
    End Sub

    ''' <summary>Kartensymbol (61); edChangedZeichnen lässt die Karte neu zeichnen.</summary>
    Public Sub IconsUpdate(ByVal Daten As String, ByVal Senden As Boolean, ByVal Op As String)
        DatensatzUpdate(EDAkt.Icons, Daten, Op)
        ' Setting the timestamp to Now marks the map drawing as changed.
        edChangedZeichnen = Now
        If Senden Then SendeUpdate(61, Daten, Op)
    End Sub

    ''' <summary>Zeichnung (66).</summary>
    Public Sub ZeichnungUpdate(ByVal Daten As String, ByVal Senden As Boolean, ByVal Op As String)
        DatensatzUpdate(EDAkt.Zeichnungen, Daten, Op)
        edChangedZeichnen = Now
        If Senden Then SendeUpdate(66, Daten, Op)
    End Sub

#End Region

#Region "Entfernung, Ansicht, Termine"

    ''' <summary>
    ''' Luftlinie von der Wache (AdrWache) zum Ziel in km, z. B. "12,3 km". Ziel ist "Breite,Länge"
    ''' (Punkt als Dezimalzeichen) oder eine Adresse, die mit GeoCodev3 aufgelöst wird; "" wenn unbekannt.
    ''' </summary>
    Public Function GetEntf(ByVal Ziel As String) As String
        Try
            ' The station is geocoded on every call with a zero point as hint. Its coordinates,
            ' east first, then serve as the hint for geocoding the target.
            Dim W As GeoLocation() = MapAPIClass.DecodeGeoLocResult(GeoCodev3(AdrWache, New PointF(0, 0)))
            If W(0) Is Nothing Then Return ""
            Dim N As Double, E As Double
            Dim T As String() = Ziel.Split(","c)
            ' The target counts as coordinates only if exactly one comma splits it into two
            ' invariant-culture numbers. For example, "50.1,8.6" gives N = 50.1 and E = 8.6. Any
            ' other target is geocoded.
            If Not (UBound(T) = 1 AndAlso Double.TryParse(T(0), NumberStyles.Float, CultureInfo.InvariantCulture, N) AndAlso Double.TryParse(T(1), NumberStyles.Float, CultureInfo.InvariantCulture, E)) Then
                Dim Z As GeoLocation() = MapAPIClass.DecodeGeoLocResult(GeoCodev3(Ziel, New PointF(CSng(W(0).CoordE), CSng(W(0).CoordN))))
                If Z(0) Is Nothing Then Return ""
                N = Z(0).CoordN
                E = Z(0).CoordE
            End If
            ' The distance is formatted with one decimal in the current culture.
            Return GISClass.Entfernung(W(0).CoordN, W(0).CoordE, N, E).ToString("0.0") & " km"
        Catch ex As Exception
            ' Any failure gives "", including an empty geocode result, where W(0) or Z(0) throws.
            Return ""
        End Try
    End Function

    Private Sub mniAnsichtNavigationsleiste_Click(sender As Object, e As EventArgs) _
        Handles mniAnsichtNavigationsleiste.Click
        If FrmQuickButton.Visible Then FrmQuickButton.Hide() Else FrmQuickButton.Show()
        ' The check mark follows the window's visibility after the toggle.
        mniAnsichtNavigationsleiste.Checked = FrmQuickButton.Visible
    End Sub

    Private Sub mnuTermineUeberwachen_Click(sender As Object, e As EventArgs) _
        Handles mnuTermineUeberwachen.Click
        TimerTerminCheck.Enabled = mnuTermineUeberwachen.Checked
        ' Turning monitoring off also clears the due flag. Turning it on leaves the flag until the
        ' next tick.
        If Not mnuTermineUeberwachen.Checked Then edAuftraegeTerminFaellig = False
    End Sub

    ''' <summary>
    ''' Offene Aufträge (Erteilt‖An‖Auftrag‖Termin‖Erledigt, Erledigt leer) mit Termin vor jetzt
    ''' sind fällig: Statuszeile, Auftragsliste (rot) und EDTerminSound, sobald einer neu fällig wird.
    ''' </summary>
    Private Sub TimerTerminCheck_Tick(sender As Object, e As EventArgs) _
        Handles TimerTerminCheck.Tick
        Dim Faellig As String = ""
        Dim Neu As Boolean = False
        Dim Termin As Date
        For Each A As String In EDAkt.Auftraege
            If A Is Nothing OrElse A.Split(Delimiter2).Length < 5 Then Continue For
            Dim sp() As String = A.Split(Delimiter2)
            ' An order is due when field 4 is empty and field 3 parses, in German culture, to a
            ' time before now. Unparseable deadlines are never due.
            If sp(4) = "" AndAlso Date.TryParse(sp(3), New CultureInfo("de-DE"), DateTimeStyles.None, Termin) AndAlso Termin < Now Then
                Dim T As String = sp(1) & ": " & sp(2) & " (" & sp(3) & ")"
                ' The substring test against the previous tick's text marks an entry as new only
                ' on its first due tick.
                If Not TermineFaellig.Contains(T) Then Neu = True
                Faellig &= T & "  "
            End If
        Next
        ' The status line is cleared only when the previous tick had due entries, so other status
        ' messages are not overwritten on every tick.
        If Faellig <> "" Then StatusInfo("Termin fällig: " & Faellig) Else If TermineFaellig <> "" Then StatusInfo("")
        ' The orders list is redrawn only when the due set has changed and the window is visible.
        If Faellig <> TermineFaellig And FrmEDokuAuftraege.Visible Then FrmEDokuAuftraege.UpdateListView()
        TermineFaellig = Faellig
        edAuftraegeTerminFaellig = Faellig <> ""
        Try
            ' The sound plays only when an entry has newly become due. Playback errors are
            ' ignored.
            If Neu And EDTerminSound <> "" Then Sound.PlaySound(EDTerminSound, 1, 131072)
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
