' Shows and edits one incident whose key in EinsatzColl is held in the form's Tag. UpdateEinheiten
' splits each unit record of that incident and derives a status from the record's latest timestamp
' through StatusAktuell. Units with a status above 8 go into lvwEinheitenDispo and the rest into
' lvwEinheitenEinsatz. Dragging a unit onto either list calls the status setters, with DragDropID
' and DragDropActive telling the drop handlers where the drag started. A timer polls change stamps
' and reloads the incident data, units and messages, while the Leave and selection handlers write
' edited fields back into EinsatzColl and pass them on through FrmEDoku.SendeUpdate.
Partial Public Class FrmTEL_Einsatz
    Inherits System.Windows.Forms.Form

    Friend WithEvents cmbStrasse As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrt As System.Windows.Forms.ComboBox
    Friend WithEvents cmbStichwort As System.Windows.Forms.ComboBox
    Friend WithEvents tabEinsatzbericht As System.Windows.Forms.TabControl
    Friend WithEvents splEinheiten As System.Windows.Forms.SplitContainer
    Friend WithEvents lvwEinheitenDispo As System.Windows.Forms.ListView
    Friend WithEvents lvwEinheitenEinsatz As System.Windows.Forms.ListView
    Friend WithEvents grpLage As System.Windows.Forms.GroupBox
    Friend WithEvents cmbPrio As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Its Tag is kept at the Name of the single selected unit in either list, or "-" when none or
    ''' several are selected, by the click and selection handlers below.
    ''' </summary>
    Friend WithEvents mnuFzg As System.Windows.Forms.ContextMenuStrip

    ''' <summary>
    ''' Set on each left click; MouseMove starts a drag only when the pointer is more than 10 pixels
    ''' across or more than 8 pixels up or down from this point.
    ''' </summary>
    Dim MouseKlickPosL As Point  'Merker für Drag&Drop
    Dim DragImageKey As String   'Merker für Drag&Drop
    Dim DragCursor As Cursor     'Cursor des letzten GiveFeedback, beim nächsten freigegeben

    ''' <summary>
    ''' Times of the last refresh of incident data, units and messages; tmrUpdate_Tick hands each
    ''' one to CheckTimestamp with the matching change collection, and UpdateEinheiten stamps
    ''' tsUpdateEinheiten itself.
    ''' </summary>
    Dim tsUpdateEinsatz As Date
    Dim tsUpdateEinheiten As Date
    Dim tsUpdateMeldungen As Date

    ''' <summary>
    ''' Ort text for which cmbStrasse was last filled, so cmbStrasse_Enter rebuilds the street list
    ''' only when cmbOrt has changed since; it starts as Nothing, which VB's string comparison
    ''' treats as equal to an empty string.
    ''' </summary>
    Dim OrtLast As String

    ''' <summary>
    ''' Rebuilds both unit lists from scratch for incident EID; an EID missing from EinsatzColl
    ''' leaves the lists and tsUpdateEinheiten untouched.
    ''' </summary>
    Public Sub UpdateEinheiten(EID As String)
        If EinsatzColl.Contains(EID) Then
            Dim FMSX As FahrzeugClass
            Dim EDX As EDokuClass = EinsatzColl(EID)

            lvwEinheitenDispo.View = My.Settings.FrmTELEinhListstyle
            lvwEinheitenEinsatz.View = My.Settings.FrmTELEinhListstyle

            lvwEinheitenDispo.Items.Clear()
            lvwEinheitenEinsatz.Items.Clear()


            ' Each entry is one unit record of Delimiter2-separated fields; blank or Nothing
            ' entries are skipped.
            For i As Integer = LBound(EDX.Einheiten) To UBound(EDX.Einheiten)
                If EDX.Einheiten(i) IsNot Nothing AndAlso EDX.Einheiten(i).Trim() <> "" Then
                    Dim EinhArr() As String = EDX.Einheiten(i).Split(Delimiter2)
                    ' Needs at least six fields (UBound above 4) so that indices 0 to 4 exist; a
                    ' field 3 shorter than three characters also keeps the unit out of both lists.
                    If UBound(EinhArr) > 4 AndAlso EinhArr(3).Length >= 3 Then  'keine leeren Einheiten anzeigen (ZugCount mind 3 Zeichen)
                        Dim EinheitenItem As ListViewItem
                        EinheitenItem = New ListViewItem(EinhArr(0)) 'Rufname
                        Dim FMStelex As String = EinhArr(3)
                        ' The icon comes from the FMScoll entry keyed by field 3 when that entry
                        ' names an icon file, and that bitmap is added once to both image lists
                        ' under the file name as key; otherwise GetImageKey picks FW or SAN.
                        If FMScoll.Contains(FMStelex) Then
                            FMSX = FMScoll(FMStelex)
                            If FMSX.IconTZfile.Trim() <> "" Then
                                EinheitenItem.ImageKey = FMSX.IconTZfile
                                If Not iconListEinh.Images.ContainsKey(FMSX.IconTZfile) Then
                                    iconListEinh.Images.Add(FMSX.IconTZfile, FzgTZBitmap(FMSX.IconTZfile))
                                End If
                                If Not iconListEinhSmall.Images.ContainsKey(FMSX.IconTZfile) Then
                                    iconListEinhSmall.Images.Add(FMSX.IconTZfile, FzgTZBitmap(FMSX.IconTZfile))
                                End If
                            Else
                                EinheitenItem.ImageKey = GetImageKey(EinhArr(0), EinhArr(3))
                            End If
                        Else
                            EinheitenItem.ImageKey = GetImageKey(EinhArr(0), EinhArr(3))
                        End If
                        'nur für Touch Anpassungen
                        If TouchMode = 1 Then EinheitenItem.Font = New Font("Microsoft Sans Serif", 18, FontStyle.Regular, GraphicsUnit.Pixel)
                        If TouchMode >= 2 Then EinheitenItem.Font = New Font("Microsoft Sans Serif", 24, FontStyle.Regular, GraphicsUnit.Pixel)
                        EinheitenItem.Tag = EinhArr(0)
                        EinheitenItem.Name = EinhArr(0)
                        ' The sub-item order is relied on by the drop handlers: index 6 holds the
                        ' incident EID, which they read to tell which incident the dragged unit
                        ' came from.
                        EinheitenItem.SubItems.Add(EinheitenItem.ImageKey)
                        EinheitenItem.SubItems.Add(EinhArr(0)) 'Rufname
                        EinheitenItem.SubItems.Add(EinhArr(3)) 'Fahrzeug
                        EinheitenItem.SubItems.Add(EinhArr(4)) 'Besatzung
                        EinheitenItem.SubItems.Add(EinhArr(1)) 'MRD
                        EinheitenItem.SubItems.Add(EDX.EID)
                        ' The derived status sets the row colour here and, further down, decides
                        ' which of the two lists the row goes into.
                        Dim StatusA As Integer = StatusAktuell(EDX.Einheiten(i))
                        EinheitenItem.BackColor = ModGlobals.Statusfarbe(StatusA)
                        ' CInt widens the first Byte so the sum is an Integer and cannot overflow;
                        ' a colour such as 0,0,128 sums to 128, below 200, and so gets white text.
                        If CInt(Statusfarbe(StatusA).R) + Statusfarbe(StatusA).G + Statusfarbe(StatusA).B < 200 Then
                            EinheitenItem.ForeColor = Color.White
                        End If

                        ' Statuses 10, 11 and 12 (no time reached, or one of the last two
                        ' timestamp fields is latest) land in the Dispo list; 1 to 8 land in the
                        ' Einsatz list.
                        If StatusA > 8 Then
                            lvwEinheitenDispo.Items.Add(EinheitenItem)
                        Else
                            lvwEinheitenEinsatz.Items.Add(EinheitenItem)
                        End If
                    End If
                End If
            Next
            tsUpdateEinheiten = Now
        End If
    End Sub

    ''' <summary>
    ''' Returns the status of the first unit in Einsatz whose field 0 equals Rufname, or 0 when
    ''' there is no such unit; this differs from the 10 that the string overload returns for a unit
    ''' without times.
    ''' </summary>
    Private Function StatusAktuell(Einsatz As EDokuClass, Rufname As String) As Integer
        For i As Integer = LBound(Einsatz.Einheiten) To UBound(Einsatz.Einheiten)
            If Einsatz.Einheiten(i) IsNot Nothing AndAlso Einsatz.Einheiten(i).Trim() <> "" Then
                Dim EinhArr() As String = Einsatz.Einheiten(i).Split(Delimiter2)
                If UBound(EinhArr) > 4 Then
                    If EinhArr(0) = Rufname Then
                        Return StatusAktuell(Einsatz.Einheiten(i))
                    End If
                End If
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Derives a status from whichever of the timestamp fields 6 to 13 is latest, checking them in
    ''' that order; a record with fewer than 14 fields gives 10.
    ''' </summary>
    Private Function StatusAktuell(EDstr As String) As Integer
        'nur Status Fahrzeug-Aktivzeiten: W,A,AE,ZGK,ZGA,AA,AH,AF,TS,ZG,SB
        Dim StatusA As Integer = 10
        Dim EinhArr() As String = EDstr.Split(Delimiter2)
        If UBound(EinhArr) > 12 Then
            Dim maxdat As Date = "01.01.2000 00:00:00"
            ' Fields tested with >= win ties against earlier fields, and those tested with > lose
            ' them: if fields 6 and 7 both hold 10:00 the result is 4, but if fields 7 and 8 both
            ' hold 10:00 it stays 4 rather than 1.
            If XDate(EinhArr(6)) >= maxdat Then maxdat = XDate(EinhArr(6)) : StatusA = 3  'ZGK 
            If XDate(EinhArr(7)) >= maxdat Then maxdat = XDate(EinhArr(7)) : StatusA = 4  'ZGA 
            If XDate(EinhArr(8)) > maxdat Then maxdat = XDate(EinhArr(8)) : StatusA = 1  'AA 
            If XDate(EinhArr(9)) > maxdat Then maxdat = XDate(EinhArr(9)) : StatusA = 2  'AE 
            If XDate(EinhArr(10)) >= maxdat Then maxdat = XDate(EinhArr(10)) : StatusA = 7  'SB 
            If XDate(EinhArr(11)) >= maxdat Then maxdat = XDate(EinhArr(11)) : StatusA = 8  'TS 
            If XDate(EinhArr(12)) > maxdat Then maxdat = XDate(EinhArr(12)) : StatusA = 11  'ZG 
            If XDate(EinhArr(13)) > maxdat Then maxdat = XDate(EinhArr(13)) : StatusA = 12  'ZG 
            ' A field exactly equal to the base time can set 3, 4, 7 or 8 without moving maxdat,
            ' so this resets that case, and the case where no field reaches the base time, to 10.
            If maxdat = "01.01.2000 00:00:00" Then StatusA = 10
        End If
        Return StatusA
    End Function

    Private Sub splEinheiten_SizeChanged(sender As Object, e As EventArgs) Handles splEinheiten.SizeChanged
        ' Keeps both lists at equal height; the Double result is rounded to Integer, so a height
        ' of 301 gives 150.5 - 2 = 148.5, stored as 148. At heights of 50 or less the splitter is
        ' left alone.
        If splEinheiten.Height > 50 Then splEinheiten.SplitterDistance = splEinheiten.Height / 2 - 2
    End Sub

    ''' <summary>
    ''' Fallback icon key for units without an icon file: "SAN" when the Rufname starts with one of
    ''' the listed prefixes or the field 3 value starts with D or 9, otherwise "FW".
    ''' </summary>
    Function GetImageKey(Rufname As String, FMS As String) As String
        GetImageKey = "FW"
        If Rufname.StartsWith("DRK") Or Rufname.StartsWith("RD") Or Rufname.StartsWith("MHD") Or Rufname.StartsWith("ASB") Or Rufname.StartsWith("JUH") Then GetImageKey = "SAN"
        If FMS.StartsWith("D") Or FMS.StartsWith("9") Then GetImageKey = "SAN"
    End Function

    ''' <summary>
    ''' Slides grpLage down from above the top edge in 10-pixel steps, calling Sleep(1) between
    ''' steps; it animates only when the box starts above the edge.
    ''' </summary>
    Sub GrpLageSlideIn()
        If grpLage.Top < 0 Then
            grpLage.Visible = True
            For j As Integer = 0 - grpLage.Height To 6 Step 10
                grpLage.Top = j
                Sleep(1)
            Next
        End If
        ' The loop can stop short of 6 (a height of 95 gives steps -95, -85 … 5), so the final
        ' position is set here; this also shows the box when no animation ran.
        grpLage.Top = 6
        grpLage.Visible = True
    End Sub

    ''' <summary>
    ''' Moves grpLage up in 10-pixel steps towards -(Height + 30), but only when its Top is above 1;
    ''' the box is hidden afterwards either way.
    ''' </summary>
    Sub GrpLageSlideOut()
        If grpLage.Top > 1 Then
            Dim lastpos As Integer = grpLage.Top
            For j As Integer = lastpos To 0 - (grpLage.Height + 30) Step -10
                grpLage.Top = j
                Sleep(1)
            Next
        End If
        grpLage.Visible = False
    End Sub

    ''' <summary>
    ''' A drop here sets the unit to status 11 for this incident, which puts it into the Dispo list
    ''' on the next refresh; only drags marked 120, 121 or 122 are taken.
    ''' </summary>
    Private Sub lvwEinheitenDispo_DragDrop(sender As Object, e As DragEventArgs) Handles lvwEinheitenDispo.DragDrop
        If e.Data.GetDataPresent(GetType(ListViewItem)) And (DragDropID = 120 Or DragDropID = 121 Or DragDropID = 122) Then
            Dim EinhItem As ListViewItem = e.Data.GetData(GetType(ListViewItem))
            DragDropActive = False
            ' A 121 drag whose source incident in sub-item 6 is this form's own came from this
            ' same Dispo list, so nothing is changed.
            If DragDropID = 121 And EinhItem.SubItems(6).Text = Me.Tag.ToString() Then         'x-1-x - Lvw Dispo Einsatz selbst vorhanden - Ablehnen 
                DragDropID = -1
                Exit Sub
            End If
            ' Reset so that the next DragEnter and DragDrop do not see this drag's source mark.
            DragDropID = -1
            SetzeEinhStatus(Me.Tag.ToString, EinhItem.Name, 11) 'in Dispo EinheitenItem.Name = Rufname
        End If
    End Sub

    Private Sub lvwEinheitenDispo_DragEnter(sender As Object, e As DragEventArgs) Handles lvwEinheitenDispo.DragEnter
        e.Effect = DragDropEffects.All
        ' Effect All includes Copy, so GiveFeedback switches to the unit image cursor; the form
        ' comes to the front only while a drag from one of the unit lists is running.
        If DragDropActive And DragDropID >= 120 And DragDropID <= 122 Then BringToFront()
    End Sub

    ''' <summary>
    ''' While the effect includes Copy, the cursor is built from the dragged unit's icon, or from
    ''' the FzgFW resource when there is none. The previous cursor is disposed only after the new
    ''' one is current, so the cursor on screen is never one that was already freed.
    ''' </summary>
    Private Sub lvwEinheitenDispo_GiveFeedback(sender As Object, e As GiveFeedbackEventArgs) Handles lvwEinheitenDispo.GiveFeedback
        e.UseDefaultCursors = False
        If (e.Effect And DragDropEffects.Copy) = DragDropEffects.Copy Then
            Dim AltCursor As Cursor = DragCursor
            If DragImageKey <> "" AndAlso iconListEinh.Images.ContainsKey(DragImageKey) Then
                Using bmp As New Bitmap(iconListEinh.Images(DragImageKey))
                    'Fahrzeugbild als Dragmarker
                    DragCursor = New Cursor(bmp.GetHicon)
                End Using
            Else
                Using bmp As Bitmap = My.Resources.FzgFW
                    DragCursor = New Cursor(bmp.GetHicon)
                End Using
            End If
            Cursor.Current = DragCursor
            If AltCursor IsNot Nothing Then AltCursor.Dispose()
            DragDropActive = True
            ' GiveFeedback runs while the blocking DoDragDrop is still in progress, so this is
            ' where the drag is marked as coming from a Dispo list.
            DragDropID = 121
        Else
            Cursor.Current = Cursors.Default
            DragDropActive = False
        End If
    End Sub

    ''' <summary>
    ''' Stores the click point for the drag threshold and, for a left click, the image key and
    ''' Rufname used for the drag cursor; mnuFzg.Tag is set for any button so the context menu acts
    ''' on the selected unit.
    ''' </summary>
    Private Sub lvwEinheitenDispo_MouseClick(sender As Object, e As MouseEventArgs) Handles lvwEinheitenDispo.MouseClick
        If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
            MouseKlickPosL = e.Location
            If Me.lvwEinheitenDispo.SelectedItems.Count = 1 Then
                DragImageKey = Me.lvwEinheitenDispo.SelectedItems(0).ImageKey
                DragRufname = Me.lvwEinheitenDispo.SelectedItems(0).Text
            Else
                DragImageKey = ""
                DragRufname = ""
            End If
        End If
        If Me.lvwEinheitenDispo.SelectedItems.Count = 1 Then
            mnuFzg.Tag = Me.lvwEinheitenDispo.SelectedItems(0).Name
        Else
            mnuFzg.Tag = "-"
        End If
    End Sub

    Private Sub lvwEinheitenDispo_MouseMove(sender As Object, e As MouseEventArgs) Handles lvwEinheitenDispo.MouseMove
        ' DoDragDrop blocks until the item is dropped or the drag is cancelled, so the two flag
        ' assignments after it run only once the drag is over.
        If (e.Button And MouseButtons.Left) = MouseButtons.Left _
            And (Math.Abs(e.X - MouseKlickPosL.X) > 10 Or Math.Abs(e.Y - MouseKlickPosL.Y) > 8) Then
            If Me.lvwEinheitenDispo.SelectedItems.Count = 1 Then
                Me.lvwEinheitenDispo.DoDragDrop(Me.lvwEinheitenDispo.SelectedItems(0), DragDropEffects.Move Or DragDropEffects.Copy)
                DragDropActive = True
                DragDropID = 121 'Dispo_Einsatz
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing the other list's selection keeps at most one unit selected across both lists, so
    ''' mnuFzg.Tag and the drag data refer to the same unit.
    ''' </summary>
    Private Sub lvwEinheitenDispo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwEinheitenDispo.SelectedIndexChanged
        If Me.lvwEinheitenDispo.SelectedItems.Count = 1 Then
            Me.lvwEinheitenEinsatz.SelectedItems.Clear()
            DragImageKey = Me.lvwEinheitenDispo.SelectedItems(0).ImageKey
            DragRufname = Me.lvwEinheitenDispo.SelectedItems(0).Text
            mnuFzg.Tag = Me.lvwEinheitenDispo.SelectedItems(0).Name
        Else
            DragImageKey = ""
            DragRufname = ""
            mnuFzg.Tag = "-"
        End If
    End Sub

    ''' <summary>
    ''' A drop here sets the unit to status 3 for this incident and calls SetzeEinhStatusEDakt with
    ''' 3. A drag from another incident's Einsatz list also sets the unit to status 1 in that source
    ''' incident.
    ''' </summary>
    Private Sub lvwEinheitenEinsatz_DragDrop(sender As Object, e As DragEventArgs) Handles lvwEinheitenEinsatz.DragDrop
        If e.Data.GetDataPresent(GetType(ListViewItem)) And (DragDropID = 120 Or DragDropID = 121 Or DragDropID = 122) Then
            Dim EinhItem As ListViewItem = e.Data.GetData(GetType(ListViewItem))
            DragDropActive = False
            ' Rejects an item dragged within this incident's own Einsatz list.
            If DragDropID = 122 And EinhItem.SubItems(6).Text = Me.Tag.ToString() Then     'x-2-x - Lvw Einsatz Einsatz selbst vorhanden - Ablehnen 
                DragDropID = -1
                Exit Sub
            End If
            SetzeEinhStatus(Me.Tag.ToString, EinhItem.Name, 3) 'in Einsatz EinheitenItem.Name = ID
            ' Must run before DragDropID is reset below, because the mark tells an Einsatz-list
            ' source (122) from a Dispo one (121). Moving a unit from incident B's Einsatz list to
            ' incident A's sets status 3 in A and status 1 in B, dated 61 seconds back; a Dispo
            ' drag gets only the status 3 calls.
            If DragDropID = 122 And EinhItem.SubItems(6).Text <> Me.Tag.ToString() Then     'x-2-x - Lvw Einsatz Einsatz 
                SetzeEinhStatusAndere(EinhItem.SubItems(6).Text, EinhItem.Name, 1, Now.AddSeconds(-61), "$3$4$7$8$") 'um eine Minute zurück datieren
            End If
            SetzeEinhStatusEDakt(EinhItem.Name, 3)
            DragDropID = -1
        End If
    End Sub

    Private Sub lvwEinheitenEinsatz_DragEnter(sender As Object, e As DragEventArgs) Handles lvwEinheitenEinsatz.DragEnter
        e.Effect = DragDropEffects.All
        If DragDropActive And DragDropID >= 120 And DragDropID <= 122 Then BringToFront()
    End Sub

    ''' <summary>
    ''' Same cursor handling as the Dispo list, but the drag is marked 122.
    ''' </summary>
    Private Sub lvwEinheitenEinsatz_GiveFeedback(sender As Object, e As GiveFeedbackEventArgs) Handles lvwEinheitenEinsatz.GiveFeedback
        e.UseDefaultCursors = False
        If (e.Effect And DragDropEffects.Copy) = DragDropEffects.Copy Then
            Dim AltCursor As Cursor = DragCursor
            If DragImageKey <> "" AndAlso iconListEinh.Images.ContainsKey(DragImageKey) Then
                Using bmp As New Bitmap(iconListEinh.Images(DragImageKey))
                    'Fahrzeugbild als Dragmarker
                    DragCursor = New Cursor(bmp.GetHicon)
                End Using
            Else
                Using bmp As Bitmap = My.Resources.FzgFW
                    DragCursor = New Cursor(bmp.GetHicon)
                End Using
            End If
            Cursor.Current = DragCursor
            If AltCursor IsNot Nothing Then AltCursor.Dispose()
            DragDropActive = True
            DragDropID = 122
        Else
            Cursor.Current = Cursors.Default
            DragDropActive = False
        End If
    End Sub

    Private Sub lvwEinheitenEinsatz_MouseClick(sender As Object, e As MouseEventArgs) Handles lvwEinheitenEinsatz.MouseClick
        If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
            MouseKlickPosL = e.Location
            If Me.lvwEinheitenEinsatz.SelectedItems.Count = 1 Then
                DragImageKey = Me.lvwEinheitenEinsatz.SelectedItems(0).ImageKey
                DragRufname = Me.lvwEinheitenEinsatz.SelectedItems(0).Text
            Else
                DragImageKey = ""
                DragRufname = ""
            End If
        End If
        If Me.lvwEinheitenEinsatz.SelectedItems.Count = 1 Then
            mnuFzg.Tag = Me.lvwEinheitenEinsatz.SelectedItems(0).Name
        Else
            mnuFzg.Tag = "-"
        End If
    End Sub

    ''' <summary>
    ''' Same drag threshold as the Dispo list; GiveFeedback marks this drag with 122 while it runs.
    ''' </summary>
    Private Sub lvwEinheitenEinsatz_MouseMove(sender As Object, e As MouseEventArgs) Handles lvwEinheitenEinsatz.MouseMove
        If (e.Button And MouseButtons.Left) = MouseButtons.Left _
            And (Math.Abs(e.X - MouseKlickPosL.X) > 10 Or Math.Abs(e.Y - MouseKlickPosL.Y) > 8) Then
            If Me.lvwEinheitenEinsatz.SelectedItems.Count = 1 Then
                Me.lvwEinheitenEinsatz.DoDragDrop(Me.lvwEinheitenEinsatz.SelectedItems(0), DragDropEffects.Move Or DragDropEffects.Copy)
                DragDropActive = True
                DragDropID = 122 'Einsatz_Einsatz
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the Dispo selection so that only one unit stays selected across both lists.
    ''' </summary>
    Private Sub lvwEinheitenEinsatz_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwEinheitenEinsatz.SelectedIndexChanged
        If Me.lvwEinheitenEinsatz.SelectedItems.Count = 1 Then
            Me.lvwEinheitenDispo.SelectedItems.Clear()
            DragImageKey = Me.lvwEinheitenEinsatz.SelectedItems(0).ImageKey
            DragRufname = Me.lvwEinheitenEinsatz.SelectedItems(0).Text
            mnuFzg.Tag = Me.lvwEinheitenEinsatz.SelectedItems(0).Name
        Else
            DragImageKey = ""
            DragRufname = ""
            mnuFzg.Tag = "-"
        End If
    End Sub

#Region "Einsatzbericht"

    ''' <summary>
    ''' Opens FrmTEL_Meldung for a new message on this incident, after restoring this window from
    ''' maximised.
    ''' </summary>
    Private Sub btnMeldungEdit_Click(sender As Object, e As EventArgs) Handles btnMeldungEdit.Click
        If Me.WindowState = FormWindowState.Maximized Then Me.WindowState = FormWindowState.Normal
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim tmpED As EDokuClass = EinsatzColl(Me.Tag.ToString)
            ' The combo item is found by exact text match, so this string must be built the same
            ' way as the items in FrmTEL_Meldung.cmbEinsatz. StichwortText B1, Ort X, Strasse Y,
            ' Hausnummer 5 and a start on 3 April at 14:20 give "B1: X, Y 5 (03.04. 14:20)";
            ' without a match only the Text is set.
            Dim combtext As String = tmpED.StichwortText & ": " & tmpED.Ort & ", " & tmpED.Strasse & " " & tmpED.Hausnummer & " (" & tmpED.ZeitBeginn.ToString("dd.MM. HH:mm") & ")"
            FrmTEL_Meldung.cmbEinsatz.Text = combtext
            For Each ComboItem As Object In FrmTEL_Meldung.cmbEinsatz.Items
                If ComboItem.ToString = combtext Then FrmTEL_Meldung.cmbEinsatz.SelectedItem = ComboItem
            Next
            ' The message form receives the incident key through its Tag.
            FrmTEL_Meldung.Tag = Me.Tag
        End If
        ' Date and time are filled in with the current time and chkZeitAktuell is unchecked,
        ' whether or not the incident was found.
        FrmTEL_Meldung.txtZeit.Text = Now.ToString("HH:mm:ss")
        FrmTEL_Meldung.txtDatum.Text = Now.ToString("dd.MM.yy")
        FrmTEL_Meldung.chkZeitAktuell.Checked = False
        FrmTEL_Meldung.Show()
        FrmTEL_Meldung.BringToFront()
    End Sub

#End Region

    ''' <summary>
    ''' Each area is reloaded only when CheckTimestamp returns True for its change collection and
    ''' last stamp; nothing runs until Tag holds an incident key.
    ''' </summary>
    Private Sub tmrUpdate_Tick(sender As Object, e As EventArgs) Handles tmrUpdate.Tick
        If Me.Tag IsNot Nothing Then
            Dim EID As String = Me.Tag.ToString()
            If CheckTimestamp(EID, edChangedEinsColl, tsUpdateEinsatz) Then SetzeEinsatzDaten(EID)
            If CheckTimestamp(EID, edChangedEinhColl, tsUpdateEinheiten) Then UpdateEinheiten(EID)
            If CheckTimestamp(EID, edChangedMeldColl, tsUpdateMeldungen) Then MeldungenRefresh(EID)
        End If
    End Sub

    ''' <summary>
    ''' A Tag of "A" on the tab control pins the current tab; any other value, or Nothing, lets the
    ''' user switch tabs.
    ''' </summary>
    Private Sub tabEinsatzbericht_Deselecting(sender As Object, e As TabControlCancelEventArgs) Handles tabEinsatzbericht.Deselecting
        If tabEinsatzbericht.Tag Is Nothing Then
            e.Cancel = False
        Else
            If tabEinsatzbericht.Tag.ToString = "A" Then
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enter moves focus to the next tab stop, wrapping at the end and looking into nested
    ''' containers, so entries can be made field after field.
    ''' </summary>
    Private Sub cmbtxtEnterAsTab_KeyDown(sender As Object, e As KeyEventArgs) Handles cmbStichwort.KeyDown, cmbOrt.KeyDown, cmbStrasse.KeyDown, txtHausnr.KeyDown, cmbInfo.KeyDown, txtMeldenderName.KeyDown, txtMeldenderTelefon.KeyDown, txtZeitBeginn.KeyDown, txtZeitEnde.KeyDown, txtEntfernung.KeyDown, txtEigentümer.KeyDown, txtGeschädigter.KeyDown, txtKostenträger.KeyDown, txtName.KeyDown
        If e.KeyCode = Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
        End If
    End Sub

    ''' <summary>
    ''' The keyword is written back only when the text differs from both stored forms, Text and
    ''' Text*ID, so leaving the box unchanged sends nothing. The comparison uses the untrimmed text,
    ''' so trailing spaces count as a change.
    ''' </summary>
    Private Sub cmbStichwort_Leave(sender As Object, e As EventArgs) Handles cmbStichwort.Leave
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim tmpEdoku As EDokuClass = EinsatzColl(Me.Tag.ToString)
            If cmbStichwort.Text <> tmpEdoku.StichwortText And cmbStichwort.Text <> tmpEdoku.StichwortText & "*" & tmpEdoku.StichwortID Then
                If cmbStichwort.Text.Contains("*") Then
                    ' The text before the first * becomes StichwortText and the part after it
                    ' becomes StichwortID, so "B2*17" gives text B2 and ID 17; any further parts
                    ' are dropped.
                    Dim sarr() As String = Split(cmbStichwort.Text.Trim(), "*")
                    tmpEdoku.StichwortID = sarr(1)
                    tmpEdoku.StichwortText = sarr(0)
                    ' Removing and re-adding under the same EID key replaces the collection entry
                    ' and moves it to the end of EinsatzColl; edChangedTELeliste = 1 flags the
                    ' change.
                    EinsatzColl.Remove(tmpEdoku.EID)
                    EinsatzColl.Add(tmpEdoku, tmpEdoku.EID)
                    edChangedTELeliste = 1
                    FrmEDoku.SendeUpdate(tmpEdoku.EID, eDataType.Stichwort, tmpEdoku.StichwortText & "*" & tmpEdoku.StichwortID, "", "")
                Else
                    tmpEdoku.StichwortID = "" ' von Hand eingegebenen Text aus Stichwort entfernen, wenn Stichwort ersetzt wird und bereits von Hand eingegebener Text mit "*" enthalten ist
                    tmpEdoku.StichwortText = cmbStichwort.Text.Trim()
                    EinsatzColl.Remove(tmpEdoku.EID)
                    EinsatzColl.Add(tmpEdoku, tmpEdoku.EID)
                    edChangedTELeliste = 1
                    FrmEDoku.SendeUpdate(tmpEdoku.EID, eDataType.Stichwort, tmpEdoku.StichwortText, "", "")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the chosen priority, sets IsTELSubEinsatz to 1, and sends both as "1", Delimiter2 and
    ''' the priority under data type 29.
    ''' </summary>
    Private Sub cmbPrio_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cmbPrio.SelectionChangeCommitted
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim tmpEdoku As EDokuClass = EinsatzColl(Me.Tag.ToString)
            If cmbPrio.Text <> tmpEdoku.TELSubPrio Then
                tmpEdoku.TELSubPrio = cmbPrio.Text.Trim()
                tmpEdoku.IsTELSubEinsatz = 1
                EinsatzColl.Remove(tmpEdoku.EID)
                EinsatzColl.Add(tmpEdoku, tmpEdoku.EID)
                edChangedTELeliste = 1
                FrmEDoku.SendeUpdate(tmpEdoku.EID, 29, "1" & Delimiter2 & tmpEdoku.TELSubPrio, "", "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' An emptied box is refilled with the stored Ort, so a blank place is never saved. On a real
    ''' change the street list is rebuilt, the place is saved and sent, and a match in Orte sets the
    ''' incident target.
    ''' </summary>
    Private Sub cmbOrt_Leave(sender As Object, e As EventArgs) Handles cmbOrt.Leave
        If EinsatzColl.Contains(Me.Tag.ToString) Then
            Dim tmpEdoku As EDokuClass = EinsatzColl(Me.Tag.ToString)
            If cmbOrt.Text.Trim() = "" Then cmbOrt.Text = tmpEdoku.Ort
            If cmbOrt.Text <> tmpEdoku.Ort Then
                Cursor.Current = Cursors.WaitCursor
                cmbStrasse.Items.Clear()
                For i As Integer = LBound(OrteStr) To UBound(OrteStr)
                    ' The match ignores case, and each street is added only once.
                    If LCase(OrteStr(i).Ort) = LCase(cmbOrt.Text) Then
                        If Not cmbStrasse.Items.Contains(OrteStr(i).Strasse) Then cmbStrasse.Items.Add(OrteStr(i).Strasse)
                    End If
                Next
                tmpEdoku.Ort = cmbOrt.Text.Trim()
                EinsatzColl.Remove(tmpEdoku.EID)
                EinsatzColl.Add(tmpEdoku, tmpEdoku.EID)
                edChangedTELeliste = 1
                FrmEDoku.SendeUpdate(tmpEdoku.EID, eDataType.edOrt, tmpEdoku.Ort, "", "")

                For i As Integer = LBound(Orte) To UBound(Orte)
                    ' Orte is read only up to its first Nothing entry.
                    If Orte(i) Is Nothing Then Exit For
                    ' OrtLC is compared with the lowercased text; on a match the box shows the
                    ' spelling stored in Orte.
                    If LCase(cmbOrt.Text) = Orte(i).OrtLC Then
                        cmbOrt.Text = Orte(i).Ort
                        EinsatzTempZiel.X = Orte(i).CoordE
                        EinsatzTempZiel.Y = Orte(i).CoordN
                        EinsatzTempZielPrecision = 0
                        tmpEdoku.ZielN = EinsatzTempZiel.Y
                        tmpEdoku.ZielE = EinsatzTempZiel.X
                        tmpEdoku.ZielPrecision = EinsatzTempZielPrecision
                        ' The coordinates are multiplied by 1,000,000 and rounded by CInt, so a
                        ' ZielN of 50.1234567 is sent as 50123457, followed by the precision of 0.
                        FrmEDoku.SendeUpdate(tmpEdoku.EID, eDataType.Ziel, CInt(tmpEdoku.ZielN * 1000000).ToString & Delimiter2 & CInt(tmpEdoku.ZielE * 1000000) & Delimiter2 & tmpEdoku.ZielPrecision.ToString, "", "")
                        Exit For
                    End If
                Next
                Cursor.Current = Cursors.Default
            End If
        End If
    End Sub

    ''' <summary>
    ''' The street list is rebuilt only when cmbOrt differs from OrtLast; unlike the match in
    ''' cmbOrt_Leave, this one is case-sensitive.
    ''' </summary>
    Private Sub cmbStrasse_Enter(sender As Object, e As EventArgs) Handles cmbStrasse.Enter
        If cmbOrt.Text <> OrtLast Then
            cmbStrasse.SuspendLayout()
            cmbStrasse.Items.Clear()
            For i As Integer = LBound(OrteStr) To UBound(OrteStr)
                If OrteStr(i).Ort = cmbOrt.Text Then
                    If Not cmbStrasse.Items.Contains(OrteStr(i).Strasse) Then cmbStrasse.Items.Add(OrteStr(i).Strasse)
                End If
            Next
            cmbStrasse.ResumeLayout()
            OrtLast = cmbOrt.Text
        End If
    End Sub
End Class
