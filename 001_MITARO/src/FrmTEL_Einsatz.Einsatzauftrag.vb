' Geocodes an incident address, stores the resulting target coordinates on the incident, sends
' them out, centres the main map on them and prints a one-page incident order. The form's Tag
' holds the incident ID, and every handler looks that ID up in EinsatzColl and works on the stored
' EDokuClass entry. GeoCodeAsync only starts an asynchronous download, and wbCompletedGeoCode
' later writes the coordinates and sends the updates. SetzeKoordinaten sets coordinates directly
' instead. Both clear the cached MapImage, so the next printout fetches a fresh map for the new
' position.
Imports System.Drawing.Printing
Imports System.Net

Partial Public Class FrmTEL_Einsatz
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Designer controls used below; btnBild.Tag supplies the image identifier that
    ''' btnLageSpeichern_Click puts into its outgoing message.
    ''' </summary>
    Friend WithEvents btnBild As System.Windows.Forms.Button
    Friend WithEvents txtBemerkung As System.Windows.Forms.TextBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblZiel As System.Windows.Forms.Label
    Friend WithEvents btnLageSpeichern As System.Windows.Forms.Button
    Friend WithEvents lblErrorGeocode As System.Windows.Forms.Label
    Friend WithEvents btnLageKarteAnzeigen As System.Windows.Forms.Button

    ''' <summary>
    ''' Cached map picture for the printout, shared between handlers: the geocode handler and
    ''' SetzeKoordinaten dispose and clear it, and pdEinsatz_PrintPage calls GetMapImage while it is
    ''' Nothing and checks it again afterwards.
    ''' </summary>
    Private MapImage As Image

    '=== Geocoding der Einsatzadresse
    Public Sub GeoCodeAsync(EID As String, AddrNach As String)
        Dim tmpPos As PointF
        tmpPos = Form1.GetCenterLatLon
        ' Builds a bounds box that biases results toward the current map view. It extends 0.6 on Y
        ' and 0.7 on X around the centre; a centre of X=10.0, Y=50.0 gives roughly
        ' bounds=49.4,9.3|50.6,10.7. Commas are replaced with dots so a German number culture
        ' still yields valid URL decimals.
        Dim GeoCodeUrlBias As String = "&bounds=" & Format(tmpPos.Y - 0.6F, "").Replace(",", ".") & "," & Format(tmpPos.X - 0.7F, "").Replace(",", ".") & "|" & Format(tmpPos.Y + 0.6F, "").Replace(",", ".") & "," & Format(tmpPos.X + 0.7F, "").Replace(",", ".")
        ' The address is escaped by FixURL; the region and Accept-Language values ask for
        ' German-language results.
        Dim GeoURL As String = GeoCodeURL & "?address=" & FixURL(AddrNach) & "&region=de" & "&sensor=false" & GeoCodeUrlBias & "&key=" & GoogleGeoCodeAPIKey
        Try
            Dim wbf As New CGWebClient
            ' Tile carries the incident ID through the request, so the completion handler can find
            ' the incident again in EinsatzColl.
            wbf.Tile = EID
            wbf.Filename = ""
            wbf.URLorg = GeoURL
            wbf.OvlNum = 0
            wbf.RetryCnt = 0
            AddHandler wbf.DownloadDataCompleted, AddressOf wbCompletedGeoCode
            wbf.Timeout = 4500
            wbf.Proxy = HTTPProxy
            wbf.Encoding = System.Text.Encoding.UTF8
            wbf.Headers.Add("Accept-Language: de-de,en-us;q=0.7,en;q=0.3")
            ' Returns at once; the result arrives in wbCompletedGeoCode. Exceptions from setting
            ' up the request are discarded.
            wbf.DownloadDataAsync(New Uri(GeoURL))
        Catch ex As Exception

        End Try
        ' Lets pending window messages run after the download has started, so the UI stays
        ' responsive.
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Cancelled or failed downloads change nothing, and a 404 is recognised but not handled. Only
    ''' an XML reply with status OK, for an incident that still exists in EinsatzColl, updates the
    ''' incident. The web client is disposed on every path.
    ''' </summary>
    Private Sub wbCompletedGeoCode(sender As Object, e As DownloadDataCompletedEventArgs)
        Dim WebD As CGWebClient = CType(sender, CGWebClient)
        Dim ResStr As String
        If e.Cancelled Then
        Else
            If e.Error IsNot Nothing Then
                If e.Error.Message.Contains("(404)") Then

                End If
            Else
                Try
                    ResStr = System.Text.Encoding.UTF8.GetString(e.Result)
                    If ResStr.Contains("<status>OK</status>") Then
                        If EinsatzColl.Contains(WebD.Tile) Then
                            Dim tmpeinsatz As EDokuClass = CType(EinsatzColl.Item(WebD.Tile), EDokuClass)
                            Dim geol() As GeoLocation
                            Dim fi As Int32 = 0
                            geol = MapAPIClass.DecodeGeoLocResult(ResStr)
                            ' A first element of Nothing means the reply held no usable locations.
                            If geol(0) Is Nothing Then
                                'keine Daten
                            Else
                                ' The old map no longer matches the new coordinates, so the print
                                ' code has to fetch a new one.
                                If MapImage IsNot Nothing Then MapImage.Dispose() : MapImage = Nothing
                                ' Prefers the result whose Ortsteil equals the incident's Ort,
                                ' ignoring case; otherwise index 0 is kept. With results [Mitte,
                                ' Nord] and Ort "nord", fi becomes 1. If several match, the last
                                ' one wins.
                                For fj As Int32 = LBound(geol) To UBound(geol)
                                    If tmpeinsatz.Ort.ToLower = geol(fj).Ortsteil.ToLower Then fi = fj
                                Next
                                tmpeinsatz.ZielN = geol(fi).CoordN
                                tmpeinsatz.ZielE = geol(fi).CoordE
                                tmpeinsatz.ZielPrecision = geol(fi).Precision
                                ' Maps the sub-priority text to a code: "1".."9" become
                                ' "$1".."$9"; hoch, mittel and niedrig (any case) become "$11",
                                ' "$12" and "$13". Anything else stays "$0".
                                Dim Prio As String = "$0"
                                If tmpeinsatz.TELSubPrio = "1" Then Prio = "$1"
                                If tmpeinsatz.TELSubPrio = "2" Then Prio = "$2"
                                If tmpeinsatz.TELSubPrio = "3" Then Prio = "$3"
                                If tmpeinsatz.TELSubPrio = "4" Then Prio = "$4"
                                If tmpeinsatz.TELSubPrio = "5" Then Prio = "$5"
                                If tmpeinsatz.TELSubPrio = "6" Then Prio = "$6"
                                If tmpeinsatz.TELSubPrio = "7" Then Prio = "$7"
                                If tmpeinsatz.TELSubPrio = "8" Then Prio = "$8"
                                If tmpeinsatz.TELSubPrio = "9" Then Prio = "$9"
                                If tmpeinsatz.TELSubPrio.ToLower = "hoch" Then Prio = "$11"
                                If tmpeinsatz.TELSubPrio.ToLower = "mittel" Then Prio = "$12"
                                If tmpeinsatz.TELSubPrio.ToLower = "niedrig" Then Prio = "$13"
                                ' Coordinates go out as integer millionths of a degree, rounded by
                                ' CInt: 50.123456 becomes 50123456. The three fields are joined
                                ' with Delimiter2.
                                Form1.FrmEDoku.SendeUpdate(tmpeinsatz.EID, eDataType.Ziel, CInt(tmpeinsatz.ZielN * 1000000).ToString & Delimiter2 & CInt(tmpeinsatz.ZielE * 1000000) & Delimiter2 & tmpeinsatz.ZielPrecision.ToString, "", "")
                                ' Message 61 fields, each followed by Delimiter2: ID, both scaled
                                ' coordinates, priority code, the fixed values 100 and 0, the
                                ' trimmed keyword text, and "Ort, Strasse Hausnummer".
                                Dim ENSstr As String = tmpeinsatz.EID & Delimiter2 & CInt(tmpeinsatz.ZielN * 1000000).ToString & Delimiter2 & CInt(tmpeinsatz.ZielE * 1000000).ToString & Delimiter2 & Prio & Delimiter2 & "100" & Delimiter2 & "0" & Delimiter2 & tmpeinsatz.StichwortText.Trim & Delimiter2 & Format(tmpeinsatz.Ort & ", " & tmpeinsatz.Strasse.Trim & " " & tmpeinsatz.Hausnummer, "").Trim & Delimiter2
                                ' Message 61 is only sent while EDAkt.Aktiv is 1; the target
                                ' update above is always sent.
                                If EDAkt.Aktiv = 1 Then Form1.FrmEDoku.SendeUpdate(61, ENSstr)
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
        WebD.Dispose()
    End Sub
    ''' <summary>
    ''' Sets the target coordinates by hand for the incident whose ID is in the form's Tag,
    ''' refreshes the label and map button, and sends the same target update as the geocode handler.
    ''' Nothing happens if the ID is no longer in EinsatzColl.
    ''' </summary>
    Public Sub SetzeKoordinaten(CoordN As Double, CoordE As Double, Precision As Int32)
        Dim EID As String = Me.Tag.ToString
        If EinsatzColl.Contains(EID) Then
            Dim tmpeinsatz As EDokuClass
            tmpeinsatz = CType(EinsatzColl.Item(EID), EDokuClass)
            tmpeinsatz.ZielE = CoordE
            tmpeinsatz.ZielN = CoordN
            tmpeinsatz.ZielPrecision = Precision
            ' Removes the entry and re-adds it under the same key, so the collection holds the
            ' edited object.
            EinsatzColl.Remove(tmpeinsatz.EID)
            EinsatzColl.Add(tmpeinsatz, tmpeinsatz.EID)
            ' N uses two integer digits and E uses one minimum, each with four decimals; 8.5 N
            ' becomes "08.5000°N".
            lblZiel.Text = tmpeinsatz.ZielN.ToString("00.0000") & "°N " & tmpeinsatz.ZielE.ToString("0.0000") & "°O"
            ' A zero in either axis counts as "no coordinates": the label says so and the map
            ' button is hidden.
            If tmpeinsatz.ZielN = 0 Or tmpeinsatz.ZielE = 0 Then
                lblZiel.Text = "Nicht vorhanden"
                btnLageKarteAnzeigen.Visible = False
            Else
                btnLageKarteAnzeigen.Visible = True
            End If
            Form1.FrmEDoku.SendeUpdate(tmpeinsatz.EID, eDataType.Ziel, CInt(tmpeinsatz.ZielN * 1000000).ToString & Delimiter2 & CInt(tmpeinsatz.ZielE * 1000000) & Delimiter2 & tmpeinsatz.ZielPrecision.ToString, "", "")
            If MapImage IsNot Nothing Then MapImage.Dispose() : MapImage = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sends the drawn position, its picture, scale, rotation, name and remark as message 61, then
    ''' switches drawing display on in the main map. This requires both target coordinates to be
    ''' non-zero.
    ''' </summary>
    Private Sub btnLageSpeichern_Click(sender As Object, e As EventArgs) Handles btnLageSpeichern.Click
        lblErrorGeocode.Visible = False
        Dim EID As String = Me.Tag.ToString
        If EinsatzColl.Contains(EID) Then
            Dim tmpeinsatz As EDokuClass
            tmpeinsatz = CType(EinsatzColl.Item(EID), EDokuClass)
            ' Resets the button's colour to the normal control colour when the save starts.
            btnLageSpeichern.BackColor = Color.FromKnownColor(KnownColor.Control)

            If Not (tmpeinsatz.ZielN = 0) And Not (tmpeinsatz.ZielE = 0) Then
                ' Field order: ID, N and E in millionths of a degree, "$" plus btnBild.Tag,
                ' edTELImageScale, edTELImageRotate, trimmed name and remark. Each field ends with
                ' Delimiter2.
                Dim NACstr As String = tmpeinsatz.EID & Delimiter2 & CInt(tmpeinsatz.ZielN * 1000000).ToString & Delimiter2 & CInt(tmpeinsatz.ZielE * 1000000).ToString &
                    Delimiter2 & "$" & btnBild.Tag.ToString & Delimiter2 & edTELImageScale.ToString & Delimiter2 & edTELImageRotate.ToString &
                    Delimiter2 & txtName.Text.Trim & Delimiter2 & txtBemerkung.Text.Trim & Delimiter2
                If EDAkt.Aktiv = 1 Then Form1.FrmEDoku.SendeUpdate(61, NACstr)
                Form1.mniKC_ZeichenZeigen.Checked = True
                Form1.SetzeKontextMenuKarte()
                ' Counts the change in edChangedTELeliste.
                edChangedTELeliste += 1

            End If
        End If
    End Sub

    ''' <summary>
    ''' Centres the main map on the target and brings the main form forward. It does nothing while
    ''' either coordinate is zero.
    ''' </summary>
    Private Sub btnLageKarteAnzeigen_Click(sender As Object, e As EventArgs) Handles btnLageKarteAnzeigen.Click
        Dim EID As String = Me.Tag.ToString
        If EinsatzColl.Contains(EID) Then
            Dim tmpeinsatz As EDokuClass
            tmpeinsatz = CType(EinsatzColl.Item(EID), EDokuClass)
            If Not (tmpeinsatz.ZielN = 0) And Not (tmpeinsatz.ZielE = 0) Then
                ' Clears the CenterZiel flag and gives btnCenterZiel its normal style and colour
                ' before the map is centred.
                Form1.CenterZiel = False
                Form1.btnCenterZiel.FlatStyle = FlatStyle.Standard
                Form1.btnCenterZiel.BackColor = Color.FromKnownColor(KnownColor.Control)
                Form1.CenterMapLatLon(CSng(tmpeinsatz.ZielN), CSng(tmpeinsatz.ZielE), True)
                Form1.BringToFront()
                Form1.Focus()
            End If
        End If
    End Sub

    '=== Einsatzauftrag drucken
    Private WithEvents pdEinsatz As PrintDocument
    ''' <summary>
    ''' Warns before printing without coordinates, shows the printer dialog and starts printing.
    ''' Print raises PrintPage, which draws the page; any exception is shown to the user.
    ''' </summary>
    Private Sub btnDruck_Click(sender As Object, e As EventArgs) Handles btnDruck.Click
        Try
            Dim EID As String = Me.Tag.ToString
            If EinsatzColl.Contains(EID) Then
                Dim tmpeinsatz As EDokuClass
                tmpeinsatz = CType(EinsatzColl.Item(EID), EDokuClass)
                ' A northing of zero or below, or an easting of zero, counts as missing; choosing
                ' Cancel stops without printing.
                If tmpeinsatz.ZielN <= 0 Or tmpeinsatz.ZielE = 0 Then
                    If MessageBox.Show("Im aktuellen Einsatz sind keine Koordinaten hinterlegt. Der Ausdruck erfolgt daher ohne Karte.",
                                       "Einsatzauftrag Drucken",
                                       MessageBoxButtons.OKCancel,
                                       MessageBoxIcon.Warning,
                                       MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then Exit Sub
                End If
            End If
            Dim pridg As New PrintDialog
            pdEinsatz = New PrintDocument
            pdEinsatz.DefaultPageSettings.Landscape = False
            pridg.Document = pdEinsatz
            ' The dialog and the document share the same printer settings; portrait orientation is
            ' set first.
            pridg.PrinterSettings = pdEinsatz.PrinterSettings
            pridg.UseEXDialog = True
            If pridg.ShowDialog() = DialogResult.OK Then
                pdEinsatz.PrinterSettings = pridg.PrinterSettings
                ' The job name is "Einsatz" followed by a yyyyMMdd-HHmm timestamp.
                pdEinsatz.DocumentName = "Einsatz" & Now.ToString("yyyyMMdd-HHmm")
                pdEinsatz.Print()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Einsatzauftrag Drucken", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the whole incident order on one A4-width page. It always reads the current incident
    ''' data from EinsatzColl and loads the map on demand, and errors while drawing are discarded.
    ''' </summary>
    Private Sub pdEinsatz_PrintPage(sender As Object, e As PrintPageEventArgs) Handles pdEinsatz.PrintPage
        Try
            Dim EID As String = Me.Tag.ToString
            If EinsatzColl.Contains(EID) Then
                Dim tmpEinsatz As EDokuClass = CType(EinsatzColl.Item(EID), EDokuClass)
                Dim g As Graphics = e.Graphics
                ' All coordinates below are in millimetres. Content runs from x=10 to x=197 (X0
                ' plus W1); the left 60 percent holds the text and the right 40 percent holds the
                ' map.
                g.PageUnit = GraphicsUnit.Millimeter
                Dim X0 As Single = 10               'Startpunkt X (links)
                Dim Y0 As Single = 10               'Startpunkt Y (oben)
                Dim W1 As Single = 187              'Gesamtbreite
                Dim LW As Single = 1                'Linienbreite
                Dim txtd As String = ""
                ' Font sizes are in points, given by the second argument; the number in a variable
                ' name is not the size (fnt20B is 140 pt).
                Dim fnt20B As New Font(FontFamily.GenericSansSerif, 140, FontStyle.Bold)
                Dim fnt7B As New Font(FontFamily.GenericSansSerif, 26, FontStyle.Bold)
                Dim fnt20 As New Font(FontFamily.GenericSansSerif, 20, FontStyle.Bold)
                Dim fnt18 As New Font(FontFamily.GenericSansSerif, 18, FontStyle.Bold)
                Dim fnt16 As New Font(FontFamily.GenericSansSerif, 20, FontStyle.Regular)
                Dim fnt14 As New Font(FontFamily.GenericSansSerif, 16, FontStyle.Regular)
                Dim fnt12 As New Font(FontFamily.GenericSansSerif, 14, FontStyle.Bold)
                Dim fnt11 As New Font(FontFamily.GenericSansSerif, 12, FontStyle.Regular)
                Dim fnt10 As New Font(FontFamily.GenericSansSerif, 10, FontStyle.Regular)
                Dim fnt10u As New Font(FontFamily.GenericSansSerif, 10, FontStyle.Underline)
                Dim fnt08 As New Font(FontFamily.GenericSansSerif, 8, FontStyle.Regular)
                Dim fnt08u As New Font(FontFamily.GenericSansSerif, 8, FontStyle.Underline)
                Dim KLpen As New Pen(Color.Black, 0.25)
                ' Each format is a clone, so changing its alignment does not touch the shared
                ' GenericTypographic instance.
                Dim LMid As StringFormat = CType(StringFormat.GenericTypographic.Clone, StringFormat)
                Dim LLeft As StringFormat = CType(StringFormat.GenericTypographic.Clone, StringFormat)
                Dim LRight As StringFormat = CType(StringFormat.GenericTypographic.Clone, StringFormat)
                Dim LCenter As StringFormat = CType(StringFormat.GenericTypographic.Clone, StringFormat)
                Dim LVert As StringFormat = CType(StringFormat.GenericTypographic.Clone, StringFormat)
                LMid.LineAlignment = StringAlignment.Near
                LMid.Alignment = StringAlignment.Center
                LCenter.LineAlignment = StringAlignment.Center
                LCenter.Alignment = StringAlignment.Center
                LLeft.LineAlignment = StringAlignment.Near
                LLeft.Alignment = StringAlignment.Near
                LRight.LineAlignment = StringAlignment.Near
                LRight.Alignment = StringAlignment.Far
                LVert.LineAlignment = StringAlignment.Near
                LVert.Alignment = StringAlignment.Near
                LVert.FormatFlags = StringFormatFlags.DirectionVertical

                Dim TXTLage As String
                ' Requests an 800x620 map only when none is cached and both coordinates are
                ' non-zero. If it is still missing, the user may retry for as long as they answer
                ' Yes.
                If MapImage Is Nothing And Not (tmpEinsatz.ZielN = 0) And Not (tmpEinsatz.ZielE = 0) Then
                    GetMapImage(800, 620, tmpEinsatz.ZielE, tmpEinsatz.ZielN)
                    If MapImage Is Nothing Then
                        Dim RetVal As DialogResult = DialogResult.No
                        Do
                            RetVal = MessageBox.Show("Die Karte konnte nicht aus dem Internet geladen werden. Soll die Internet-Abfrage erneut versucht werden?",
                                       "Einsatzauftrag Drucken",
                                       MessageBoxButtons.YesNo,
                                       MessageBoxIcon.Warning,
                                       MessageBoxDefaultButton.Button1)
                            If RetVal = DialogResult.Cancel Then
                                e.Cancel = True
                                Exit Sub
                            End If
                            If RetVal = DialogResult.Yes Then
                                GetMapImage(800, 620, tmpEinsatz.ZielE, tmpEinsatz.ZielN)
                            End If
                        Loop While MapImage Is Nothing And RetVal = DialogResult.Yes
                    End If
                End If
                If Not MapImage Is Nothing Then
                    Dim img As Image = MapImage
                    ' The map goes into the right column: x = 10+1+112.2 = 123.2 mm and width =
                    ' 74.8-1 = 73.8 mm. Height follows the image's aspect ratio less 2 mm, so
                    ' 800x620 gives 73.8*0.775-2 ≈ 55.2 mm.
                    g.DrawImage(MapImage, New RectangleF(X0 + LW + (W1 * 0.6), Y0, (W1 * 0.4) - (1 * LW), (((W1 * 0.4) - (1 * LW)) * img.Height / img.Width) - 2))
                    img = Nothing
                End If
                ' The frame always uses the 620/800 ratio of the requested map, so it is drawn the
                ' same size with or without an image.
                g.DrawRectangle(KLpen, X0 + LW + (W1 * 0.6F), Y0, (W1 * 0.4F) - (1 * LW), (((W1 * 0.4F) - (1 * LW)) * 620 / 800) - 2)

                '=== Demo-Stempel
                If Lic.Name.Contains("DEMO") Or Lic.Name.Contains("Demo") Or Lic.Name.Contains("TEST") Then
                    ' Rotates the text 45 degrees upward for the stamp. ResetTransform afterwards
                    ' keeps all later drawing unrotated.
                    g.RotateTransform(-45)
                    g.DrawString("DEMO", fnt20B, Brushes.LightGray, New RectangleF(-75, 85, 190, 80), LMid)
                    ' The second line shows the licence name with "DEMO" removed.
                    g.DrawString(Trim(Lic.Name.Replace("DEMO", "")), fnt7B, Brushes.LightGray, New RectangleF(-65, 84 + 50, 190 + 20, 80 + 20), LMid)
                    g.ResetTransform()
                End If

                '=== Felder
                g.DrawString(tmpEinsatz.StichwortText, FontFit(g, tmpEinsatz.StichwortText, New SizeF((W1 * 0.6), 12), 20, FontStyle.Bold), Brushes.Black, New RectangleF(X0, Y0, W1 * 0.6, 32), LMid)
                ' Location line: "Ort, Strasse Hausnummer", with the street part trimmed.
                TXTLage = tmpEinsatz.Ort & ", " & Trim(tmpEinsatz.Strasse & " " & tmpEinsatz.Hausnummer)
                g.DrawString(TXTLage, FontFit(g, TXTLage, New SizeF((W1 * 0.6), 12), 20, FontStyle.Bold), Brushes.Black, New RectangleF(X0, Y0 + 12, W1 * 0.6, 32), LMid)
                ' With a caller name or phone, the text moves up to y+22 to make room for the
                ' caller line at y+30; otherwise it sits at y+24.
                If tmpEinsatz.MeldenderName.Trim <> "" Or tmpEinsatz.MeldenderTelefon <> "" Then
                    g.DrawString(tmpEinsatz.Text, FontFit(g, tmpEinsatz.Text, New SizeF((W1 * 0.6), 12), 18, FontStyle.Regular), Brushes.Black, New RectangleF(X0, Y0 + 22, W1 * 0.6, 32), LMid)
                    txtd = "Meldender: " & tmpEinsatz.MeldenderName.Trim & "  " & tmpEinsatz.MeldenderTelefon.Trim
                    g.DrawString(txtd, fnt10, Brushes.Black, New RectangleF(X0, Y0 + 30, W1 * 0.6, 32), LMid)
                Else
                    g.DrawString(tmpEinsatz.Text, FontFit(g, tmpEinsatz.Text, New SizeF((W1 * 0.6), 12), 18, FontStyle.Regular), Brushes.Black, New RectangleF(X0, Y0 + 24, W1 * 0.6, 32), LMid)
                End If
                '=== Kosten, Kilomter, Beginn
                g.DrawLine(KLpen, X0, Y0 + 35.5F, X0 + (W1 * 0.58F), Y0 + 35.5F)
                ' Cost, kilometre and end fields are blank lines to fill in by hand. Only the
                ' start time comes from the incident, in dd.MM.yy HH:mm format.
                txtd = "Kostenpfl.: JA / NEIN"
                g.DrawString(txtd, fnt12, Brushes.Black, New RectangleF(X0, Y0 + 38, W1 * 0.6, 32), LLeft)
                txtd = "Kilometer: ________"
                g.DrawString(txtd, fnt12, Brushes.Black, New RectangleF(X0, Y0 + 47, W1 * 0.6, 32), LLeft)

                txtd = "Beginn: " & tmpEinsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm")
                ' The second column starts at 30 percent of the width: 10 + 56.1 = 66.1 mm.
                g.DrawString(txtd, fnt12, Brushes.Black, New RectangleF(X0 + (W1 * 0.3), Y0 + 38, W1 * 0.3, 32), LLeft)
                txtd = "Ende: ____________"
                g.DrawString(txtd, fnt12, Brushes.Black, New RectangleF(X0 + (W1 * 0.3), Y0 + 47, W1 * 0.3, 32), LLeft)

                '=== Lage und Maßnahmen
                txtd = "Lage:"
                g.DrawString(txtd, fnt12, Brushes.Black, New RectangleF(X0 + 1.5, Y0 + 60, W1 * 0.5, 32), LLeft)
                ' The Lage and Maßnahmen boxes are each 14 mm tall and 74 percent (138.4 mm) wide,
                ' leaving room for the units box on the right.
                g.DrawRectangle(KLpen, X0, Y0 + 58, W1 * 0.74F, 14)
                txtd = "Maßnahmen:"
                g.DrawString(txtd, fnt12, Brushes.Black, New RectangleF(X0 + 1.5, Y0 + 75, W1 * 0.5, 32), LLeft)
                g.DrawRectangle(KLpen, X0, Y0 + 74, W1 * 0.74F, 14)

                '=== vertikal
                txtd = "Einheiten"
                ' After a -90 degree rotation a point (x, y) lands on the page at (y, -x). So a
                ' rectangle x of -Y0-87 = -97 puts the start of "Einheiten" at page y 97, and y =
                ' 190 puts it at page x 190. The text runs upward along the right edge of its box.
                g.RotateTransform(-90)
                g.DrawString(txtd, fnt18, Brushes.LightGray, New RectangleF(-Y0 - 87, X0 + W1 - 7, W1 * 0.535, 59), LLeft)
                txtd = "Personal"
                g.DrawString(txtd, fnt18, Brushes.LightGray, New RectangleF(-Y0 - 167, X0 + (W1 * 0.56) - 7, W1 * 0.535, 59), LLeft)
                txtd = "Material"
                g.DrawString(txtd, fnt18, Brushes.LightGray, New RectangleF(-Y0 - 167, X0 + W1 - 7, W1 * 0.535, 59), LLeft)
                txtd = "Meldungen"
                g.DrawString(txtd, fnt18, Brushes.LightGray, New RectangleF(-Y0 - 269, X0 + W1 - 8, W1 * 0.535, 59), LLeft)
                g.ResetTransform()
                '=== Einheiten
                txtd = ""
                ' Lists the first field, cut to 18 characters, of each non-empty unit entry that
                ' has at least six Delimiter2-separated fields, one per line.
                For fi As Integer = LBound(tmpEinsatz.Einheiten) To UBound(tmpEinsatz.Einheiten)
                    If Not tmpEinsatz.Einheiten(fi) Is Nothing Then
                        Dim LST() As String = tmpEinsatz.Einheiten(fi).Split(Delimiter2)
                        If UBound(LST) > 4 Then
                            txtd = txtd & vbCrLf & Strings.Left(LST(0), 18)
                        End If
                    End If
                Next
                ' Drops the two-character line break that the loop places before the first name.
                If txtd.StartsWith(vbCrLf) Then txtd = txtd.Substring(2).Trim
                g.DrawString(txtd, FontFit(g, txtd, New SizeF((W1 * 0.22), 28), 22, FontStyle.Regular), Brushes.Black, New RectangleF(X0 + (W1 * 0.76) + LW, Y0 + 59, W1 * 0.235, 29), LLeft)
                ' The units box runs from 152.1 mm across 44.9 mm and is 30 mm tall, covering both
                ' the Lage and Maßnahmen rows.
                g.DrawRectangle(KLpen, X0 + (W1 * 0.76F), Y0 + 58, W1 * 0.24F, 30)

                '=== Bihaltspflicht ...
                txtd = "Name und Anschrift von"
                g.DrawString(txtd, fnt10, Brushes.Black, New RectangleF(X0 + 1.5, Y0 + 91.2, W1 * 0.5, 32), LLeft)
                ' The spaces line the three labels up with the 3 mm tick boxes drawn at x 11.5,
                ' 33.7 and 53 mm.
                txtd = "     Geschädigter       Eigentümer       Kostenträger"
                g.DrawString(txtd, fnt08, Brushes.Black, New RectangleF(X0 + 1.5, Y0 + 96, W1 * 0.5, 32), LLeft)
                g.DrawRectangle(KLpen, X0 + 1.5F, Y0 + 96, 3, 3)
                g.DrawRectangle(KLpen, X0 + 23.7F, Y0 + 96, 3, 3)
                g.DrawRectangle(KLpen, X0 + 43, Y0 + 96, 3, 3)
                g.DrawRectangle(KLpen, X0, Y0 + 90, W1, 10)
                txtd = "Name, Vorname"
                g.DrawString(txtd, fnt10u, Brushes.Black, New RectangleF(X0 + 1.5, Y0 + 103.5, W1 * 0.8, 32), LLeft)
                txtd = "Einheit"
                g.DrawString(txtd, fnt10u, Brushes.Black, New RectangleF(X0 + 1.5 + (W1 * 0.32), Y0 + 103.5, W1 * 0.8, 32), LLeft)
                txtd = "Funktion"
                g.DrawString(txtd, fnt10u, Brushes.Black, New RectangleF(X0 + 1.5 + (W1 * 0.44), Y0 + 103.5, W1 * 0.8, 32), LLeft)
                txtd = vbCrLf & "________________      _____     ____"
                ' Nine copies, each starting with a line break, so the light-grey blanks start one
                ' line below the column headers.
                txtd = txtd & txtd & txtd & txtd & txtd & txtd & txtd & txtd & txtd
                g.DrawString(txtd, fnt14, Brushes.LightGray, New RectangleF(X0 + 1.5, Y0 + 103.5, W1 * 0.6, 70), LLeft)
                ' The personnel table is 66 mm tall across the left 56 percent of the width; the
                ' material table uses the right 42 percent starting at 58 percent.
                g.DrawRectangle(KLpen, X0, Y0 + 102, W1 * 0.56F, 66)


                txtd = "Material/Gerät"
                g.DrawString(txtd, fnt10u, Brushes.Black, New RectangleF(X0 + (W1 * 0.6), Y0 + 103.5, W1 * 0.4, 32), LLeft)
                txtd = "Menge"
                g.DrawString(txtd, fnt10u, Brushes.Black, New RectangleF(X0 + (W1 * 0.88), Y0 + 103.5, W1 * 0.42, 32), LLeft)
                txtd = vbCrLf & "______________     _____"
                txtd = txtd & txtd & txtd & txtd & txtd & txtd & txtd & txtd & txtd
                g.DrawString(txtd, fnt14, Brushes.LightGray, New RectangleF(X0 + (W1 * 0.6), Y0 + 103.5, W1 * 0.4, 70), LLeft)
                g.DrawRectangle(KLpen, X0 + (W1 * 0.58F), Y0 + 102, W1 * 0.42F, 66)

                txtd = "Zeit"
                g.DrawString(txtd, fnt10u, Brushes.Black, New RectangleF(X0 + 7.5, Y0 + 171.5, W1 * 0.8, 32), LLeft)
                txtd = "Meldung"
                g.DrawString(txtd, fnt10u, Brushes.Black, New RectangleF(X0 + (W1 * 0.4), Y0 + 171.5, W1 * 0.8, 32), LLeft)
                txtd = vbCrLf & "_____    _____________________________________"
                ' Eleven blank report lines fill the full-width 100 mm box, which ends at 280 mm
                ' on the page.
                txtd = txtd & txtd & txtd & txtd & txtd & txtd & txtd & txtd & txtd & txtd & txtd
                g.DrawString(txtd, fnt16, Brushes.LightGray, New RectangleF(X0 + 1.5, Y0 + 171.5, W1 * 0.96, 100), LLeft)
                g.DrawRectangle(KLpen, X0, Y0 + 170, W1, 100)
            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
