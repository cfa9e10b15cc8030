' Loads the function, message and material lists from text files in the working directory, and
' drives the incident document's lifecycle: starting an incident from `EDAkt`, resetting all
' incident state, copying `EDAkt` into `EinsatzAkt`, and toggling the input controls.
' `EinsatzNeuAnlegen` clears the fields, fills them from `EDAkt` and then broadcasts each filled
' value through `SendeUpdate`. `EinsatzDokuDatenLoeschen` recreates `EDAkt` with the default
' sections before clearing the fields, so later edits start from a fresh record.
' `EinheitenSetzeStatus` writes status times into the `Delimiter2`-separated unit records in
' `EDAkt.Einheiten`, or on request appends a new record, and marks the unit data as changed.
Imports System.IO
Partial Public Class FrmEDoku
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills `edPersFunkt` from Funktionen.txt. Accepted lines go into consecutive slots starting
    ''' at 0, so the array holds no gaps. A file with more accepted lines than the array holds
    ''' raises an exception, which the outer Catch reports through `StatusInfo` with the prefix
    ''' "FktLaden: ".
    ''' </summary>
    Public Sub FunktionenLaden()
        Dim sr As StreamReader
        Dim i As Integer = 0
        Dim Eingabe As String = ""
        Try
            If My.Computer.FileSystem.FileExists("Funktionen.txt") = True Then
                ' Clears every slot first, so entries from an earlier load do not survive when the
                ' file now has fewer lines.
                For x = LBound(edPersFunkt) To UBound(edPersFunkt)
                    edPersFunkt(x) = Nothing
                Next
                sr = New StreamReader("Funktionen.txt", System.Text.Encoding.Default)
                Do While sr.EndOfStream = False
                    Eingabe = sr.ReadLine
                    ' A line is used only if it is longer than 8 characters, contains ";" and does
                    ' not start with "#". For example, "#GF;Führer;1" is skipped as a comment, and
                    ' "GF;x;1" is skipped as too short.
                    If Not (Eingabe.Length > 8 And Eingabe.Contains(";") And Not Eingabe.StartsWith("#")) Then
                        Continue Do
                    End If
                    Dim sp() As String = Split(Eingabe, ";")
                    ' At least four fields are required; a line with fewer is skipped and takes no
                    ' slot.
                    If UBound(sp) >= 3 Then
                        edPersFunkt(i) = New EDokuFunktionClass
                        edPersFunkt(i).Name = sp(0)
                        edPersFunkt(i).Beschreibung = sp(1)
                        ' `Val` turns non-numeric text into 0, so a malformed leadership field
                        ' silently becomes 0.
                        edPersFunkt(i).Fuehrung = Val(sp(2))
                        Try
                            ' The optional colour is "R,G,B", with exactly three parts; for
                            ' example, "255,0,0" gives red. Any other part count leaves `Farbe` at
                            ' its default. A value outside 0–255 makes `FromArgb` throw, and the
                            ' inner Catch swallows this so the entry is still kept.
                            If sp(3).Contains(",") Then
                                Dim sp2() As String = Split(sp(3), ",")
                                If UBound(sp2) = 2 Then
                                    edPersFunkt(i).Farbe = Color.FromArgb(Val(sp2(0)), Val(sp2(1)), Val(sp2(2)))
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        ' A positive fifth field names a slot in `edAutoFktListe` that receives
                        ' this function's name. It must be strictly below `UBound`: with `UBound`
                        ' 10, "3" fills slot 3, but "10" is ignored. Any accepted slot sets the
                        ' flag `edAutoFktSetzen` to 1.
                        If UBound(sp) >= 4 Then
                            If Val(sp(4)) > 0 Then
                                If CInt(Val(sp(4))) < UBound(edAutoFktListe) Then
                                    edAutoFktListe(Val(sp(4))) = edPersFunkt(i).Name
                                    edAutoFktSetzen = 1
                                End If
                            End If
                        End If
                        ' The slot counter advances only for lines that produced an entry.
                        i += 1
                    End If
                Loop
                sr.Close()
            End If
        Catch ex As Exception
            If sr IsNot Nothing Then sr.Close()
            StatusInfo("FktLaden: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Fills `cmbMeldungText` with preset messages from Meldungen.txt. Lines containing `Delimiter`
    ''' or `Delimiter2` are dropped, as are lines starting with "#" and lines of 2 characters or
    ''' fewer. The combo box is cleared only when the file exists, so a missing file keeps the
    ''' previous items.
    ''' </summary>
    Private Sub MeldungVorgabenLaden()
        Dim Sr As StreamReader
        Dim Eingabe As String = ""
        Try
            If My.Computer.FileSystem.FileExists("Meldungen.txt") = True Then
                cmbMeldungText.Items.Clear()
                Sr = New StreamReader("Meldungen.txt", System.Text.Encoding.Default)
                Do While Not Sr.EndOfStream
                    Eingabe = Sr.ReadLine
                    If (Not Eingabe.Contains(Delimiter.ToString)) And (Not Eingabe.Contains(Delimiter2.ToString)) Then
                        If Not Eingabe.StartsWith("#") Then
                            If Eingabe.Length > 2 Then
                                cmbMeldungText.Items.Add(Eingabe)
                            End If
                        End If
                    End If
                Loop
                Sr.Close()
            End If
        Catch ex As Exception
            StatusInfo("MeldungenLaden: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the material combo box on `FrmEDokuMat` from Material.txt. Unlike the message list, a
    ''' line here must contain `Delimiter`, be longer than 8 characters and not start with "#". The
    ''' whole line is stored unsplit as one item.
    ''' </summary>
    Public Sub MaterialLaden()
        Dim Sr As StreamReader
        Dim Eingabe As String = ""
        Try
            If My.Computer.FileSystem.FileExists("Material.txt") = True Then
                FrmEDokuMat.cmbMaterial.Items.Clear()
                Sr = New StreamReader("Material.txt", System.Text.Encoding.Default)
                Do While Not Sr.EndOfStream
                    Eingabe = Sr.ReadLine
                    If Eingabe.Length > 8 And Eingabe.Contains(Delimiter.ToString) And Not Eingabe.StartsWith("#") Then
                        FrmEDokuMat.cmbMaterial.Items.Add(Eingabe)
                    End If
                Loop
                Sr.Close()
            End If
        Catch ex As Exception
            StatusInfo("MatLaden: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts documenting the incident held in `EDAkt`; without a non-blank `EID` nothing happens.
    ''' The fields are cleared before being filled, and updates 4 and 1 (`EID`, `Delimiter2` and the
    ''' chat user name) go out before any field update.
    ''' </summary>
    Public Sub EinsatzNeuAnlegen()
        If EDAkt.EID.Trim = "" Then Exit Sub
        EDEinsatzNeu = 0
        EinsatzDokuFelderLoeschen()
        SendeUpdate(4)
        SendeUpdate(1, (EDAkt.EID & Delimiter2 & ChatUserName))
        ' A blank incident number is not copied, so the field keeps the empty value left by the
        ' clear.
        If EDAkt.EinsatzNr.Trim <> "" Then txtEinsatzNr.Text = EDAkt.EinsatzNr.Trim
        cmbOrt.Text = EDAkt.Ort
        cmbStrasse.Text = EDAkt.Strasse
        txtHausnr.Text = EDAkt.Hausnummer
        cmbInfo.Text = EDAkt.Text
        cmbStichwort.Text = EDAkt.StichwortText
        txtZeitBeginn.Text = EDAkt.ZeitBeginn.ToString("dd.MM.yy HH:mm")
        txtZeitEnde.Text = EDAkt.ZeitEnde.ToString("dd.MM.yy HH:mm")
        ' An end time earlier than the begin time, such as an unset default date, is shown as an
        ' empty field.
        If EDAkt.ZeitEnde < EDAkt.ZeitBeginn Then txtZeitEnde.Text = ""
        ' Each coordinate gets at least two integer digits and four decimals; for example, 8.4
        ' becomes "08.4000° N".
        lblZiel.Text = EDAkt.ZielN.ToString("00.0000") & "° N" & vbCrLf & EDAkt.ZielE.ToString("00.0000") & "° O"
        EinsatzDokuFelderAktiv(True)
        ' Only filled values are broadcast, one update per field. A begin year after 2007 counts
        ' as set. The target is sent only when both coordinates are non-zero.
        If EDAkt.EinsatzNr <> "" Then SendeUpdate(10)
        If EDAkt.Strasse <> "" Then SendeUpdate(12)
        If EDAkt.Hausnummer <> "" Then SendeUpdate(13)
        If EDAkt.Text <> "" Then SendeUpdate(14)
        If EDAkt.StichwortText <> "" Then SendeUpdate(eDataType.Stichwort)
        If EDAkt.ZeitBeginn.Year > 2007 Then SendeUpdate(16)
        If EDAkt.ZielN <> 0 And EDAkt.ZielE <> 0 Then SendeUpdate(eDataType.Ziel)
        If EDAkt.Ort <> "" Then SendeUpdate(eDataType.edOrt)
        ' The seven section defaults are copied into `EDAkt` before `SetzeListen` builds the lists
        ' from it.
        EDAkt.Abschnitte(0) = EDVorgabenAbschnitt(0)
        EDAkt.Abschnitte(1) = EDVorgabenAbschnitt(1)
        EDAkt.Abschnitte(2) = EDVorgabenAbschnitt(2)
        EDAkt.Abschnitte(3) = EDVorgabenAbschnitt(3)
        EDAkt.Abschnitte(4) = EDVorgabenAbschnitt(4)
        EDAkt.Abschnitte(5) = EDVorgabenAbschnitt(5)
        EDAkt.Abschnitte(6) = EDVorgabenAbschnitt(6)
        SetzeListen()
    End Sub

    ''' <summary>
    ''' Resets all incident-related state: unit and order collections, drawing objects on `Form1`,
    ''' temporary image settings, vehicle slots, open sub-windows, quick buttons and live lists. The
    ''' result is a fresh `EDAkt` with only the default sections filled in.
    ''' </summary>
    Public Sub EinsatzDokuDatenLoeschen()
        edAuftraegeTerminFaellig = False
        EinsatzAkt = New EinsatzClass
        For Each AC As EDokuAuftragClass In AuftrColl
        Next
        edEinhFMSColl.Clear()
        AuftrColl.Clear()
        For Each objP As PictureBox In Form1.eObjColl
            objP.Visible = False
        Next
        For Each obj As edObjektClass In edToDrawColl
        Next
        edToDrawColl.Clear()
        edZeichnenColl.Clear()
        Form1.zObj = New ZeichnenClass
        Form1.eObjColl.Clear()
        Form1.PictureBox1.Cursor = Cursors.Default
        edTempImageFile = ""
        edTempObj = ""
        edTempImageRotate = 0
        edTempImageScale = 100
        ' Slots 72 to 96 inclusive (25 vehicles) are replaced by new vehicles with status 2,
        ' timestamped now; lower slots are untouched.
        For i2 = 72 To 96
            Fzg(i2) = New FahrzeugClass
            Fzg(i2).Status = 2
            Fzg(i2).ZeitStatus = Now
        Next
        ' The TEL module belongs to the incident left here.
        If FrmTEL_MDI.Visible Then FrmTEL_MDI.Close()
        btnTEL.Visible = False
        ' `EDAkt` must be recreated and given its default sections before the fields are cleared,
        ' so that later input writes into the new record.
        EDAkt = New EDokuClass
        EDAkt.Abschnitte(0) = EDVorgabenAbschnitt(0)
        EDAkt.Abschnitte(1) = EDVorgabenAbschnitt(1)
        EDAkt.Abschnitte(2) = EDVorgabenAbschnitt(2)
        EDAkt.Abschnitte(3) = EDVorgabenAbschnitt(3)
        EDAkt.Abschnitte(4) = EDVorgabenAbschnitt(4)
        EDAkt.Abschnitte(5) = EDVorgabenAbschnitt(5)
        EDAkt.Abschnitte(6) = EDVorgabenAbschnitt(6)
        EinsatzDokuFelderLoeschen()
        FrmQuickButton.btnAufträge.Enabled = False
        FrmQuickButton.btnEinheiten.Enabled = False
        FrmQuickButton.btnLage.Enabled = False
        FrmQuickButton.btnMeldungen.Enabled = False
        FrmQuickButton.btnPatienten.Enabled = False
        FrmQuickButton.btnPersonal.Enabled = False
        Form1.mniFzgEinsatz1.Visible = False
        Form1.mniFzgEinsatz2.Visible = False
        Form1.mniFzgEinsatz3.Visible = False
        Form1.mniFzgEinsatz4.Visible = False
        ' If the vehicle overview offset is above 71, it returns to 0, the first overview menu
        ' entry is checked and the vehicle tags are redrawn.
        If FzgOffset > 71 Then FzgOffset = 0 : Form1.mniFzgUebersicht1.Checked = True : Form1.FzgTagUpdate()

        ' Setting the drawing change time to now, then rebuilding the map context menu and
        ' refreshing the picture, removes the cleared drawing objects from the map.
        edChangedZeichnen = Now
        Form1.SetzeKontextMenuKarte()
        Form1.PbRefresh()
        FrmLive.lvwEinsatz.Items.Clear()
        FrmLive.lstChatUsers.Items.Clear()
    End Sub

    ''' <summary>
    ''' Copies the location, text, target and keyword data from `EDAkt` into `EinsatzAkt`. It then
    ''' sets the geo target to the copied coordinates and disables the documentation fields.
    ''' </summary>
    Public Sub EDAkt2EinsatzAkt()
        EinsatzAkt.Aktiv = EDAkt.Aktiv
        EinsatzAkt.Zeit = EDAkt.ZeitBeginn
        EinsatzAkt.Ort = EDAkt.Ort
        EinsatzAkt.Strasse = EDAkt.Strasse
        EinsatzAkt.Hausnummer = EDAkt.Hausnummer
        ' The street and number are joined with one space; for example, "Hauptstr" and "5" give
        ' "Hauptstr 5". An empty house number leaves a trailing space.
        EinsatzAkt.StrasseNummer = EDAkt.Strasse & " " & EDAkt.Hausnummer
        EinsatzAkt.Text = EDAkt.Text
        EinsatzAkt.ZielN = EDAkt.ZielN
        EinsatzAkt.ZielE = EDAkt.ZielE
        EinsatzAkt.ZielPrecision = EDAkt.ZielPrecision
        EinsatzAkt.StichwortText = EDAkt.StichwortText
        EinsatzAkt.StichwortID = EDAkt.StichwortID
        FrmGeo.SetzeDEC(EinsatzAkt.ZielN, EinsatzAkt.ZielE, True)
        Form1.SetzeKontextMenuKarte()
        EinsatzDokuFelderAktiv(False)
    End Sub

    ''' <summary>
    ''' Clears only controls, on this form and its sub-forms (units, FMS, staff, material, orders);
    ''' `EDAkt` itself is not changed. The radio button `rbnSoSiKA` is reset as the default choice.
    ''' </summary>
    Public Sub EinsatzDokuFelderLoeschen()
        'Alle Eingabefelder für Einsätze leeren
        cmbStichwort.Text = ""
        cmbOrt.Text = ""
        cmbStrasse.Text = ""
        cmbInfo.Text = ""
        txtHausnr.Text = ""
        lblZiel.Text = "Keine" & vbCrLf & "Koordinaten"
        chkKostenpfl.Checked = False
        txtEinsatzNr.Text = ""
        txtEinsatzNr.BackColor = Color.FromKnownColor(KnownColor.Window)
        txtLage.Text = ""
        txtMaßnahmen.Text = ""
        txtZeitBeginn.Text = ""
        txtZeitEnde.Text = ""
        txtEigentümer.Text = ""
        txtKostenträger.Text = ""
        txtGeschädigter.Text = ""
        txtEntfernung.Text = ""
        txtEntfernung.BackColor = Color.FromKnownColor(KnownColor.Window)
        txtKennzeichen.Text = ""
        txtAlarmschleifen.Text = ""
        txtWetter.Text = ""
        txtMeldenderName.Text = ""
        txtMeldenderTelefon.Text = ""
        rbnSoSiKA.Checked = True
        lvwMeldungen.Items.Clear()

        FrmEDokuEinheiten.lvwEinheiten.Items.Clear()
        FrmEDokuEinheiten.lvwFMS.Items.Clear()
        FrmEDokuPersonal.lvwPersonal.Items.Clear()
        FrmEDokuMat.lvwMaterial.Items.Clear()
        FrmEDokuAuftraege.AuftragFelderLoeschen()
        FrmEDokuAuftraege.AuftragFelderAktiv(False)
        StatusInfo("")
    End Sub

    ''' <summary>
    ''' Most controls follow `JN`. There are two exceptions: the mail menu depends only on
    ''' `MailServerAvailable` being 1, and the SDS menu is visible only when the `TMO` bit is set in
    ''' `TC`, whatever `JN` is.
    ''' </summary>
    Public Sub EinsatzDokuFelderAktiv(ByVal JN As Boolean)
        'Menüpunkte und Buttons aktivieren / deaktivieren
        cmbStichwort.Enabled = JN
        cmbOrt.Enabled = JN
        cmbStrasse.Enabled = JN
        txtHausnr.Enabled = JN
        cmbInfo.Enabled = JN
        grpAbschnitte.Enabled = JN
        tabEinsatzbericht.Enabled = JN
        tlpMeldungNeu.Enabled = JN
        lvwMeldungen.Enabled = JN
        btnAbschnitt.Enabled = JN
        btnPersonal.Enabled = JN
        btnEinheiten.Enabled = JN
        btnEinhPers.Enabled = JN
        btnMaterial.Enabled = JN
        btnAuftraege.Enabled = JN
        mnuFenAbschnitte.Enabled = JN
        mnuFenEinheiten.Enabled = JN
        mnuFenPersEinh.Enabled = JN
        mnuFenLage.Enabled = JN
        mnuFenMaterial.Enabled = JN
        mnuFenAufträge.Enabled = JN
        mnuFenMeldungEdit.Enabled = JN
        mnuFenPersonal.Enabled = JN
        mnuFenPatienten.Enabled = JN
        mnuEinsatzExportieren.Enabled = JN
        mnuXMLExport.Enabled = JN
        If MailServerAvailable = 1 Then mnuEinsatzMail.Enabled = True Else mnuEinsatzMail.Enabled = False
        mnuMeldungenSpeichern.Enabled = JN
        mnuFenTEL.Enabled = JN
        mnuBerechtigungen.Enabled = JN
        mnuFenLive.Enabled = JN
        If (TC And TCfeature.TMO) = TCfeature.TMO Then mnuFenSDS.Visible = True Else mnuFenSDS.Visible = False
        Form1.SetzeKontextMenuKarte()
        FrmQuickButton.btnAufträge.Enabled = JN
        FrmQuickButton.btnEinheiten.Enabled = JN
        FrmQuickButton.btnLage.Enabled = JN
        FrmQuickButton.btnMeldungen.Enabled = JN
        FrmQuickButton.btnPatienten.Enabled = JN
        FrmQuickButton.btnPersonal.Enabled = JN
        ' The mandatory-number highlight is evaluated only when enabling: the field turns yellow
        ' if a number is required (`EDEinsatzNrPflicht` > 0) and the field is blank. Disabling
        ' only clears the status text and leaves the colour as it was.
        If JN Then
            If EDEinsatzNrPflicht > 0 Then
                If txtEinsatzNr.Text.Trim = "" Then
                    txtEinsatzNr.BackColor = Color.Yellow
                Else
                    txtEinsatzNr.BackColor = Color.FromKnownColor(KnownColor.Window)
                End If
            Else
                txtEinsatzNr.BackColor = Color.FromKnownColor(KnownColor.Window)
            End If
        Else
            StatusInfo("")
        End If
    End Sub

    ''' <summary>
    ''' Writes a status time for the unit with FMS id `FMS` into its record in `EDAkt.Einheiten`.
    ''' Records are `Delimiter2`-separated: field 0 is the radio name and field 3 is the FMS id.
    ''' Status to field: 3→6, 4→7, 1→8, 2→9, 7→10, 8→11, 6→15; any other status returns at once.
    ''' Nothing happens unless the incident is active.
    ''' </summary>
    Public Sub EinheitenSetzeStatus(ByVal FMS As String, ByVal St As Integer, ByVal sTime As DateTime, Optional ByVal ImmerAktualisieren As Boolean = False, Optional ByVal FzgHinzufuegen As Boolean = True)
        '24.01.2018 erweitert für S6, S7 und S8
        Dim found As Boolean = False
        Dim Pos As Integer = 0
        If St = 3 Then Pos = 6
        If St = 4 Then Pos = 7
        If St = 1 Then Pos = 8
        If St = 2 Then Pos = 9
        If St = 6 Then Pos = 15
        If St = 7 Then Pos = 10
        If St = 8 Then Pos = 11
        If Pos = 0 Then Exit Sub
        Dim rufname As String = FzgFunkrufName(FMS)
        If EDAkt.Aktiv > 0 Then
            Dim tmpFzg As New EDokuFahrzeugClass
            ' Every matching record is updated, since the loop does not stop at the first match.
            ' Records with fewer fields than the target position are skipped.
            For i = LBound(EDAkt.Einheiten) To UBound(EDAkt.Einheiten)
                If Not EDAkt.Einheiten(i) Is Nothing Then
                    If Not EDAkt.Einheiten(i).Trim = "" Then
                        Dim sp() As String = EDAkt.Einheiten(i).Split(Delimiter2)
                        If UBound(sp) >= Pos Then
                            ' A record matches either by trimmed FMS id or by the radio name
                            ' looked up for that FMS id.
                            If sp(3) = FMS.Trim Or sp(0) = rufname Then
                                found = True
                                Dim d = XDate(sp(Pos))
                                ' An existing time is overwritten only when `ImmerAktualisieren`
                                ' is set or its year is before 2008, which treats older dates as
                                ' unset.
                                If ImmerAktualisieren Or d.Year < 2008 Then
                                    sp(Pos) = XDate(sTime)
                                    EDAkt.Einheiten(i) = ""
                                    ' The fields are rejoined with a trailing `Delimiter2` after
                                    ' each one, and the last character is cut off again. For
                                    ' example, fields a, b, c give "a`Delimiter2`b`Delimiter2`c".
                                    For j = LBound(sp) To UBound(sp)
                                        EDAkt.Einheiten(i) &= sp(j) & Delimiter2
                                    Next
                                    EDAkt.Einheiten(i) = EDAkt.Einheiten(i).Substring(0, EDAkt.Einheiten(i).Length - 1)
                                    ' The changed record is sent with marker "&". The unit's name
                                    ' is then added, with `Delimiter`, to `edChangedPersEinhF`
                                    ' only if it is not already there.
                                    SendeUpdate(42, EDAkt.Einheiten(i), "&")
                                    UpdateTimestamp(EDAkt.EID, edChangedEinhColl)
                                    edChangedPersEinh = 1
                                    If Not edChangedPersEinhF.Contains(sp(0) & Delimiter) Then edChangedPersEinhF &= sp(0) & Delimiter
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Only status 3 or 4 for a unit without a record can add it to the incident. This also
            ' requires `FzgHinzufuegen`, an FMS id known in `FMScoll`, and a Yes answer from the
            ' user.
            If (St = 3 Or St = 4) And Not found Then
                If FzgHinzufuegen Then
                    If FMScoll.Contains(FMS) Then
                        Dim FMSFzg As New FahrzeugClass
                        FMSFzg = FMScoll.Item(FMS)
                        Dim fname As String = FMSFzg.Funkrufname
                        If MessageBox.Show("Das Fahrzeug " & fname & " ist noch nicht im aktuellen Einsatz angelegt. Möchten Sie es aufnehmen?", "Fahrzeug in Einsatz aufnehmen", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                            Dim tmpFzgNeu As New EDokuFahrzeugClass
                            If St = 1 Then tmpFzgNeu.DateTimeS1 = sTime
                            If St = 2 Then tmpFzgNeu.DateTimeS2 = sTime
                            If St = 3 Then tmpFzgNeu.DateTimeS3 = sTime
                            If St = 4 Then tmpFzgNeu.DateTimeS4 = sTime
                            If St = 6 Then tmpFzgNeu.DateTimeS6 = sTime
                            If St = 7 Then tmpFzgNeu.DateTimeS7 = sTime
                            If St = 8 Then tmpFzgNeu.DateTimeS8 = sTime
                            Dim Free As Integer = -1
                            Dim Freereserve As Integer = -1
                            ' A slot whose first field equals the radio name wins. Otherwise the
                            ' first null or blank slot is used. If neither exists, `Free` stays -1
                            ' and no record is stored or sent, though the change flags below are
                            ' still set.
                            For i = LBound(EDAkt.Einheiten) To UBound(EDAkt.Einheiten)
                                If EDAkt.Einheiten(i) IsNot Nothing Then
                                    If GetElem(EDAkt.Einheiten(i), 0, Delimiter2) = fname Then
                                        Free = i
                                        Exit For
                                    End If
                                End If
                                If (EDAkt.Einheiten(i) Is Nothing OrElse EDAkt.Einheiten(i).Trim = "") And (Freereserve < 0) Then Freereserve = i
                            Next
                            If Free < 0 And Freereserve >= 0 Then Free = Freereserve
                            ' The new record is assigned to section 0, written as "0: " followed
                            ' by the first field of the first default section.
                            tmpFzgNeu.Abschnitt = "0: " & GetElem(EDAkt.Abschnitte(0), 0, Delimiter2)
                            If Free >= 0 Then
                                Dim o As String = "+"
                                ' The new record uses the same 16-field layout that the status
                                ' mapping above relies on: name, empty, section, FMS, two empty
                                ' fields, S3, S4, S1, S2, S7, S8, assigned, transmitted, AGT, S6.
                                EDAkt.Einheiten(Free) = fname & Delimiter2 & Delimiter2 & tmpFzgNeu.Abschnitt & Delimiter2 & FMS & Delimiter2 & Delimiter2 & Delimiter2 & XDate(tmpFzgNeu.DateTimeS3) & Delimiter2 & XDate(tmpFzgNeu.DateTimeS4) & Delimiter2 & XDate(tmpFzgNeu.DateTimeS1) & Delimiter2 & XDate(tmpFzgNeu.DateTimeS2) & Delimiter2 & XDate(tmpFzgNeu.DateTimeS7) & Delimiter2 & XDate(tmpFzgNeu.DateTimeS8) & Delimiter2 & XDate(tmpFzgNeu.DateTimeZugeteilt) & Delimiter2 & XDate(tmpFzgNeu.DateTimeUebermittelt) & Delimiter2 & tmpFzgNeu.AGT & Delimiter2 & XDate(tmpFzgNeu.DateTimeS6)
                                ' "&" is sent when the slot came from a name match, "+" when it
                                ' is the first empty slot.
                                If Free <> Freereserve Then
                                    o = "&"
                                Else
                                    o = "+"
                                End If
                                SendeUpdate(42, EDAkt.Einheiten(Free), o)
                            End If
                            edChangedPersEinh = 1
                            If Not edChangedPersEinhF.Contains(fname & Delimiter) Then edChangedPersEinhF &= fname & Delimiter
                            UpdateTimestamp(EDAkt.EID, edChangedEinhColl)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

End Class
