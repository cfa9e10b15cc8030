''' <summary>
''' Maintains the units of the current operation in EDAkt.Einheiten, where each unit is one record
''' with its fields joined by Delimiter2, and shows them next to the vehicles in FMScoll.
''' UpdateListView rebuilds three things: the units list, the vehicle list and the six section
''' choices. Selecting a unit copies its fields into the edit row. Double-clicking a vehicle either
''' selects its existing unit or fills in the name and presses the accept button. Accepting and
''' removing never change the list directly; they pass a whole record with "+", "&amp;" or "-" to
''' FrmEDoku.EinheitenUpdate, and the list only changes when UpdateListView runs again.
''' </summary>
Public Class FrmEDokuEinheiten
    Inherits System.Windows.Forms.Form

    Friend WithEvents lvwEinheiten As ListView
    Friend WithEvents lvwFMS As ListView
    Friend WithEvents txtName As TextBox
    Friend WithEvents txtStaerke As TextBox
    Friend WithEvents cmbAbschnitt As ComboBox
    Friend WithEvents txtInfo As TextBox
    Friend WithEvents btnUebernehmen As Button
    Friend WithEvents btnEntfernen As Button

    Public Sub New()
        Me.Text = "Einheiten"
        Me.Size = New Size(900, 450)
        lvwEinheiten = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        ' The ten columns map to record fields 0 to 9 in order, and columns 6 to 9 are the status
        ' times that UpdateListView hides by index, so this order must stay in step with that
        ' code.
        For Each Spalte As String In {"Einheit", "Stärke", "Abschnitt", "FMS", "Info", "Km", "S3", "S4", "S1", "S2"}
            lvwEinheiten.Columns.Add(Spalte, 75)
        Next
        ' Fahrzeuge aus der FMS-Liste, Doppelklick nimmt sie in den Einsatz auf
        lvwFMS = New ListView With {.Dock = DockStyle.Right, .Width = 220, .View = View.Details, .FullRowSelect = True}
        lvwFMS.Columns.Add("Fahrzeug", 120)
        lvwFMS.Columns.Add("FMS", 80)
        txtName = New TextBox With {.Width = 140}
        txtStaerke = New TextBox With {.Width = 60}
        cmbAbschnitt = New ComboBox With {.Width = 140}
        txtInfo = New TextBox With {.Width = 200}
        btnUebernehmen = New Button With {.Text = "Übernehmen", .AutoSize = True}
        btnEntfernen = New Button With {.Text = "Entfernen", .AutoSize = True}
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        pnl.Controls.AddRange({New Label With {.Text = "Einheit/Stärke/Abschnitt/Info:", .AutoSize = True}, txtName, txtStaerke, cmbAbschnitt, txtInfo, btnUebernehmen, btnEntfernen})
        Me.Controls.Add(lvwEinheiten)
        Me.Controls.Add(lvwFMS)
        Me.Controls.Add(pnl)
    End Sub

    Private Sub FrmEDokuEinheiten_Load(sender As Object, e As EventArgs) Handles Me.Load
        UpdateListView()
    End Sub

    ''' <summary>
    ''' Einheiten des Einsatzes: Name‖Stärke‖Abschnitt‖FMS‖Info‖Km‖S3‖S4‖S1‖S2‖S7‖S8‖Zugeteilt‖Uebermittelt‖AGT‖S6
    ''' </summary>
    Public Sub UpdateListView()
        lvwEinheiten.BeginUpdate()
        lvwEinheiten.Items.Clear()
        For Each Einh As String In EDAkt.Einheiten
            ' Entries that are Nothing or contain no Delimiter2 are not treated as records and are
            ' skipped.
            If Einh Is Nothing OrElse Not Einh.Contains(Delimiter2) Then Continue For
            Dim sp() As String = Einh.Split(Delimiter2)
            ' A record needs at least ten fields (UBound 9) because sp(9) is read below; any
            ' fields after index 9 are kept in the Tag but not shown.
            If UBound(sp) < 9 Then Continue For
            Dim itm As New ListViewItem({sp(0), sp(1), sp(2), sp(3), sp(4), sp(5), XDateStr(sp(6)), XDateStr(sp(7)), XDateStr(sp(8)), XDateStr(sp(9))})
            ' The Tag holds the full stored record, so removing a unit sends exactly that string,
            ' including the fields the list doesn't show.
            itm.Tag = Einh
            lvwEinheiten.Items.Add(itm)
        Next
        ' Statuszeiten (S3, S4, S1, S2) nur mit "Zeiten bei Einheiten"
        For c As Integer = 6 To 9
            ' The time columns are hidden with a width of 0 rather than removed, so column and
            ' subitem indices stay fixed. The setting is read again on every refresh.
            lvwEinheiten.Columns(c).Width = If(My.Settings.ZeitenBeiEinheiten, 75, 0)
        Next
        lvwEinheiten.EndUpdate()
        lvwFMS.BeginUpdate()
        lvwFMS.Items.Clear()
        For Each Fz As FahrzeugClass In FMScoll
            lvwFMS.Items.Add(New ListViewItem({Fz.Funkrufname, Fz.FMS}))
        Next
        lvwFMS.EndUpdate()
        ' The typed or chosen section text is saved before Items.Clear and set back afterwards, so
        ' input that is in progress survives a refresh.
        Dim tmp As String = cmbAbschnitt.Text
        cmbAbschnitt.Items.Clear()
        For i As Integer = 0 To 5
            ' Six sections, indices 0 to 5, each shown as "n: " plus field 0 of
            ' EDAkt.Abschnitte(n). This is the same "n: name" form that ends up in record field 2.
            cmbAbschnitt.Items.Add(i & ": " & GetElem(EDAkt.Abschnitte(i), 0, Delimiter2))
        Next
        cmbAbschnitt.Text = tmp
    End Sub

    Private Sub lvwEinheiten_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwEinheiten.SelectedIndexChanged
        ' SelectedIndexChanged also fires when the selection is cleared (count 0); in that case
        ' the edit fields are left untouched.
        If lvwEinheiten.SelectedItems.Count <> 1 Then Exit Sub
        With lvwEinheiten.SelectedItems(0)
            txtName.Text = .SubItems(0).Text
            txtStaerke.Text = .SubItems(1).Text
            ' Field 2 already holds the "n: name" text, so it goes straight into the combo's text
            ' and doesn't need to match an item.
            cmbAbschnitt.Text = .SubItems(2).Text
            txtInfo.Text = .SubItems(4).Text
        End With
    End Sub

    Private Sub lvwFMS_DoubleClick(sender As Object, e As EventArgs) Handles lvwFMS.DoubleClick
        If lvwFMS.SelectedItems.Count <> 1 Then Exit Sub
        ' Schon im Einsatz: nur auswählen
        For Each itm As ListViewItem In lvwEinheiten.Items
            ' The vehicle's call name is compared with column 0 of each unit. On a match, the row
            ' is only selected, which loads it into the edit fields through SelectedIndexChanged,
            ' and nothing is sent.
            If itm.Text = lvwFMS.SelectedItems(0).Text Then itm.Selected = True : Exit Sub
        Next
        txtName.Text = lvwFMS.SelectedItems(0).Text
        ' The other fields are cleared so that values from a previously selected unit don't end up
        ' in the new record.
        txtStaerke.Text = ""
        cmbAbschnitt.Text = ""
        txtInfo.Text = ""
        ' PerformClick runs btnUebernehmen_Click, so the vehicle goes through the same path as a
        ' manual entry. Because no record has its name yet, it is sent as "+".
        btnUebernehmen.PerformClick()
    End Sub

    ''' <summary>
    ''' Neue Einheit anlegen ("+") oder Stärke, Abschnitt und Info einer vorhandenen ändern ("&amp;");
    ''' die übrigen Felder (FMS, Zeiten) bleiben.
    ''' </summary>
    Private Sub btnUebernehmen_Click(sender As Object, e As EventArgs) Handles btnUebernehmen.Click
        ' Every user text passes through DelimX before it is joined into the record. If the name
        ' is empty, nothing happens.
        Dim Name As String = DelimX(txtName.Text.Trim)
        If Name = "" Then Exit Sub
        Dim sp() As String = Nothing
        ' The loop doesn't stop at the first match, so if several records share the name, the last
        ' one supplies the kept fields.
        For Each Einh As String In EDAkt.Einheiten
            If Einh IsNot Nothing AndAlso Einh.Contains(Delimiter2) AndAlso Einh.Split(Delimiter2)(0) = Name Then sp = Einh.Split(Delimiter2)
        Next
        Dim Op As String = "&"
        If sp Is Nothing Then
            Op = "+"
            ' New String(15) creates 16 elements, indices 0 to 15, matching the sixteen fields in
            ' the summary. Fields that are never set stay Nothing and come out empty between the
            ' delimiters when joined.
            sp = New String(15) {}
            sp(0) = Name
            ' The FMS identifier is looked up only for new units; an existing unit keeps its
            ' stored field 3.
            sp(3) = FzgKennungAusFunkrufNameColl(Name)
        End If
        sp(1) = DelimX(txtStaerke.Text.Trim)
        sp(2) = DelimX(cmbAbschnitt.Text.Trim)
        ' Ohne Abschnitt: Abschnitt 0 wie bei neuen Einheiten aus dem Status
        If sp(2) = "" Then sp(2) = "0: " & GetElem(EDAkt.Abschnitte(0), 0, Delimiter2)
        sp(4) = DelimX(txtInfo.Text.Trim)
        ' For "&", the fields taken from the old record (FMS, times and everything after index 4)
        ' are passed on unchanged; only fields 1, 2 and 4 come from the edit row.
        FrmEDoku.EinheitenUpdate(Join(sp, Delimiter2), True, Op)
    End Sub

    Private Sub btnEntfernen_Click(sender As Object, e As EventArgs) Handles btnEntfernen.Click
        If lvwEinheiten.SelectedItems.Count <> 1 Then Exit Sub
        ' The record sent for removal is the Tag string exactly as loaded, not one rebuilt from
        ' the edit fields.
        FrmEDoku.EinheitenUpdate(lvwEinheiten.SelectedItems(0).Tag.ToString, True, "-")
    End Sub
End Class
