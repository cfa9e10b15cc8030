Partial Public Class FrmTEL_Einsatz

    Private Sub FrmTEL_Einsatz_Load(sender As Object, e As EventArgs) Handles Me.Load
        For Each o As OrtClass In Orte
            If o Is Nothing Then Exit For
            cmbOrt.Items.Add(o.Ort)
        Next
        SetzeEinsatzDaten(Me.Tag.ToString)
        UpdateEinheiten(Me.Tag.ToString)
        MeldungenRefresh(Me.Tag.ToString)
    End Sub

    ''' <summary>
    ''' Füllt die Felder aus EinsatzColl(EID); ein Feld, in dem gerade geschrieben wird, bleibt.
    ''' </summary>
    Public Sub SetzeEinsatzDaten(EID As String)
        If Not EinsatzColl.Contains(EID) Then Exit Sub
        Dim EDL As EDokuClass = EinsatzColl(EID)
        Me.Text = EDL.StichwortText & ": " & EDL.Ort & ", " & Trim(EDL.Strasse & " " & EDL.Hausnummer)
        Feld(cmbStichwort, EDL.StichwortText) : Feld(cmbPrio, EDL.TELSubPrio) : Feld(cmbOrt, EDL.Ort)
        Feld(cmbStrasse, EDL.Strasse) : Feld(txtHausnr, EDL.Hausnummer) : Feld(cmbInfo, EDL.Text)
        Feld(txtMeldenderName, EDL.MeldenderName) : Feld(txtMeldenderTelefon, EDL.MeldenderTelefon)
        Feld(txtZeitBeginn, EDL.ZeitBeginn.ToString("dd.MM.yy HH:mm"))
        Feld(txtZeitEnde, If(EDL.ZeitEnde > EDL.ZeitBeginn, EDL.ZeitEnde.ToString("dd.MM.yy HH:mm"), ""))
        Feld(txtLage, EDL.Lage) : Feld(txtMaßnahmen, EDL.Massnahmen) : Feld(txtEntfernung, EDL.Entfernung)
        Feld(txtEigentümer, EDL.AdrEigentuemer) : Feld(txtGeschädigter, EDL.AdrGeschaedigter) : Feld(txtKostenträger, EDL.AdrKostentraeger)
        Dim Ziel As Boolean = EDL.ZielN <> 0 And EDL.ZielE <> 0
        btnLageKarteAnzeigen.Visible = Ziel
        lblZiel.Text = If(Ziel, EDL.ZielN.ToString("00.0000") & "°N " & EDL.ZielE.ToString("0.0000") & "°O", "Nicht vorhanden")
        ' Das Ziel kann sich geändert haben: Kartenausschnitt beim Druck neu holen
        If MapImage IsNot Nothing Then MapImage.Dispose() : MapImage = Nothing
        tsUpdateEinsatz = Now
    End Sub

    Private Sub Feld(c As Control, Wert As String)
        If Not c.Focused Then c.Text = Wert
    End Sub

    ''' <summary>
    ''' Meldungen des Teileinsatzes (EinsatzColl(EID).Meldungen), neueste oben, ohne gelöschte.
    ''' </summary>
    Public Sub MeldungenRefresh(EID As String)
        If Not EinsatzColl.Contains(EID) Then Exit Sub
        Dim EDL As EDokuClass = EinsatzColl(EID)
        lvwMeldungen.BeginUpdate()
        lvwMeldungen.Items.Clear()
        For k As Integer = UBound(EDL.Meldungen) To 0 Step -1
            If EDL.Meldungen(k) Is Nothing Then Continue For
            Dim ML As String() = Split(EDL.Meldungen(k), Delimiter2)
            If UBound(ML) < 6 OrElse ML(0).StartsWith("-") Then Continue For
            lvwMeldungen.Items.Add(New ListViewItem({ML(0), ML(2), ML(4), ML(5), ML(6)}))
        Next
        lvwMeldungen.EndUpdate()
        tsUpdateMeldungen = Now
    End Sub

    ''' <summary>
    ''' Setzt die Einheit Rufname im Teileinsatz EID auf Status St (Zeit, sonst jetzt) und sendet
    ''' sie (42). Fehlt sie dort, wird sie mit den Stammdaten aus EDAkt und leeren Zeiten angelegt.
    ''' </summary>
    Public Sub SetzeEinhStatus(EID As String, Rufname As String, St As Integer, Optional Zeit As Date = Nothing)
        If Not EinsatzColl.Contains(EID) Then Exit Sub
        If Zeit = Nothing Then Zeit = Now
        Dim EDX As EDokuClass = EinsatzColl(EID)
        Dim Op As String = "&"
        Dim Rec As String = EinhStatusSetzen(EDX.Einheiten, Rufname, St, Zeit, "")
        If Rec = "" Then
            Dim Frei As Integer = Array.FindIndex(EDX.Einheiten, Function(s) s Is Nothing OrElse s.Trim = "")
            Dim Quelle As String = Array.Find(EDAkt.Einheiten, Function(s) s IsNot Nothing AndAlso GetElem(s, 0, Delimiter2) = Rufname)
            If Frei < 0 Or Quelle Is Nothing Then Exit Sub
            Dim sp() As String = Quelle.Split(Delimiter2)
            For j As Integer = 6 To UBound(sp)
                If j <> 14 Then sp(j) = ""  'Zeiten leeren, AGT bleibt
            Next
            EDX.Einheiten(Frei) = Join(sp, Delimiter2)
            Rec = EinhStatusSetzen(EDX.Einheiten, Rufname, St, Zeit, "")
            Op = "+"
        End If
        If Rec = "" Then Exit Sub
        UpdateTimestamp(EID, edChangedEinhColl)
        FrmEDoku.SendeUpdate(EID, 42, Rec, Op, "")
    End Sub

    ''' <summary>
    ''' Gibt die Einheit im anderen Einsatz EID frei: Status St nur, wenn ihr Status dort in
    ''' Filter steht (z.B. "$3$4$7$8$").
    ''' </summary>
    Public Sub SetzeEinhStatusAndere(EID As String, Rufname As String, St As Integer, Zeit As Date, Filter As String)
        If Not EinsatzColl.Contains(EID) Then Exit Sub
        Dim Rec As String = EinhStatusSetzen(CType(EinsatzColl(EID), EDokuClass).Einheiten, Rufname, St, Zeit, Filter)
        If Rec = "" Then Exit Sub
        UpdateTimestamp(EID, edChangedEinhColl)
        FrmEDoku.SendeUpdate(EID, 42, Rec, "&", "")
    End Sub

    ''' <summary>
    ''' Setzt die Einheit Rufname im offenen Einsatz EDAkt auf Status St und sendet sie (42).
    ''' </summary>
    Public Sub SetzeEinhStatusEDakt(Rufname As String, St As Integer, Optional Zeit As Date = Nothing)
        If Zeit = Nothing Then Zeit = Now
        Dim Rec As String = EinhStatusSetzen(EDAkt.Einheiten, Rufname, St, Zeit, "")
        If Rec = "" Then Exit Sub
        UpdateTimestamp(EDAkt.EID, edChangedEinhColl)
        edChangedPersEinh = 1
        FrmEDoku.SendeUpdate(42, Rec, "&")
    End Sub

    ' Trägt Zeit im Statusfeld von St ein (Reihenfolge wie StatusAktuell: S3 S4 S1 S2 S7 S8 ZG UE ab
    ' Feld 6); gibt den geänderten Datensatz zurück, "" wenn die Einheit fehlt oder nicht im Filter ist.
    Private Function EinhStatusSetzen(Einheiten() As String, Rufname As String, St As Integer, Zeit As Date, Filter As String) As String
        Dim Pos As Integer = Array.IndexOf(New Integer() {3, 4, 1, 2, 7, 8, 11, 12}, St) + 6
        If Pos < 6 Then Return ""
        For i As Integer = LBound(Einheiten) To UBound(Einheiten)
            If Einheiten(i) Is Nothing OrElse GetElem(Einheiten(i), 0, Delimiter2) <> Rufname Then Continue For
            Dim sp() As String = Einheiten(i).Split(Delimiter2)
            If UBound(sp) < Pos Then Continue For
            If Filter <> "" And Not Filter.Contains("$" & StatusAktuell(Einheiten(i)) & "$") Then Return ""
            sp(Pos) = XDate(Zeit)
            Einheiten(i) = Join(sp, Delimiter2)
            Return Einheiten(i)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Kartenausschnitt W×H um E/N für den Einsatzauftrag. Ohne Kartendienst: leeres Bild mit
    ''' markiertem Ziel in der Mitte.
    ''' </summary>
    Public Sub GetMapImage(W As Integer, H As Integer, E As Double, N As Double)
        Dim bmp As New Bitmap(W, H)
        Using g As Graphics = Graphics.FromImage(bmp), p As New Pen(Color.Red, 4)
            g.Clear(Color.White)
            g.DrawEllipse(p, W \ 2 - 15, H \ 2 - 15, 30, 30)
            g.DrawLine(p, W \ 2 - 30, H \ 2, W \ 2 + 30, H \ 2)
            g.DrawLine(p, W \ 2, H \ 2 - 30, W \ 2, H \ 2 + 30)
            g.DrawString(N.ToString("00.0000") & "°N " & E.ToString("0.0000") & "°O", New Font(FontFamily.GenericSansSerif, 16), Brushes.Black, 10, 10)
        End Using
        MapImage = bmp
    End Sub

    Private Sub btnGeoCode_Click(sender As Object, e As EventArgs) Handles btnGeoCode.Click
        If Not EinsatzColl.Contains(Me.Tag.ToString) Then Exit Sub
        Dim EDL As EDokuClass = EinsatzColl(Me.Tag.ToString)
        lblErrorGeocode.Visible = False
        ' Ohne Straße kein Geocoding: Ziel von Hand auf die Kartenmitte setzen
        If EDL.Strasse.Trim = "" Then
            Dim M As PointF = Form1.GetCenterLatLon
            SetzeKoordinaten(M.Y, M.X, 0)
        Else
            GeoCodeAsync(EDL.EID, EDL.Strasse & " " & EDL.Hausnummer & ", " & EDL.Ort)
        End If
    End Sub

    Private Sub txtEntfernung_Leave(sender As Object, e As EventArgs) Handles txtEntfernung.Leave
        If Not EinsatzColl.Contains(Me.Tag.ToString) Then Exit Sub
        Dim EDL As EDokuClass = EinsatzColl(Me.Tag.ToString)
        If txtEntfernung.Text <> EDL.Entfernung Then
            txtEntfernung.Text = DelimX(txtEntfernung.Text)
            EDL.Entfernung = txtEntfernung.Text.Trim
            FrmEDoku.SendeUpdate(EDL.EID, 25, EDL.Entfernung, "", "")
        End If
        If txtEntfernung.Text <> "" Then txtEntfernung.BackColor = txtEigentümer.BackColor
    End Sub
End Class
