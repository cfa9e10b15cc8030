''' <summary>
''' Maintains the operation's patients in EDAkt.Patienten as Delimiter2 records. The category field
''' is stored as an index into edPatKat and shown with that category's colours. UpdateListView
''' rebuilds the patient list and fills the unit choices from field 0 of EDAkt.Einheiten. Accepting
''' picks the next free number when none is given, then sends the record with "+" or "&amp;" to
''' FrmEDoku.PatientenUpdate; removing sends the stored record with "-".
''' </summary>
Public Class FrmEDokuPatienten
    Inherits System.Windows.Forms.Form

    Friend WithEvents lvwPatienten As ListView
    Friend WithEvents txtNr As TextBox
    Friend WithEvents txtName As TextBox
    Friend WithEvents cmbKategorie As ComboBox
    Friend WithEvents cmbEinheit As ComboBox
    Friend WithEvents txtInfo As TextBox
    Friend WithEvents btnUebernehmen As Button
    Friend WithEvents btnEntfernen As Button

    Public Sub New()
        Me.Text = "Patienten"
        Me.Size = New Size(750, 400)
        lvwPatienten = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        For Each Spalte As String In {"Nr", "Name", "Kategorie", "Einheit", "Info"}
            lvwPatienten.Columns.Add(Spalte, 130)
        Next
        txtNr = New TextBox With {.Width = 50}
        txtName = New TextBox With {.Width = 150}
        ' DropDownList allows only entries from edPatKat, so SelectedIndex is exactly the category
        ' number that gets stored.
        cmbKategorie = New ComboBox With {.Width = 100, .DropDownStyle = ComboBoxStyle.DropDownList}
        cmbKategorie.Items.AddRange(edPatKat)
        cmbEinheit = New ComboBox With {.Width = 120}
        txtInfo = New TextBox With {.Width = 150}
        btnUebernehmen = New Button With {.Text = "Übernehmen", .AutoSize = True}
        btnEntfernen = New Button With {.Text = "Entfernen", .AutoSize = True}
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        pnl.Controls.AddRange({txtNr, txtName, cmbKategorie, cmbEinheit, txtInfo, btnUebernehmen, btnEntfernen})
        Me.Controls.Add(lvwPatienten)
        Me.Controls.Add(pnl)
    End Sub

    Private Sub FrmEDokuPatienten_Load(sender As Object, e As EventArgs) Handles Me.Load
        UpdateListView()
    End Sub

    ''' <summary>
    ''' Patienten des Einsatzes (Typ 46): Nr‖Name‖Kategorie (Index in edPatKat)‖Einheit‖Info
    ''' </summary>
    Public Sub UpdateListView()
        lvwPatienten.BeginUpdate()
        lvwPatienten.Items.Clear()
        For Each Pat As String In EDAkt.Patienten
            If Pat Is Nothing OrElse Pat.Split(Delimiter2).Length < 5 Then Continue For
            Dim sp() As String = Pat.Split(Delimiter2)
            ' The category index is clamped to the range of edPatKat. For example, with four
            ' categories, "7" gives 3, while a negative or non-numeric value gives 0.
            Dim Kat As Integer = Math.Max(0, Math.Min(UBound(edPatKat), CInt(Val(sp(2)))))
            Dim itm As New ListViewItem({sp(0), sp(1), edPatKat(Kat), sp(3), sp(4)})
            ' Without this, the subitem colours set below would be overridden by the item's style.
            itm.UseItemStyleForSubItems = False
            itm.SubItems(2).BackColor = edFarbePatKat(Kat)
            itm.SubItems(2).ForeColor = edFarbeTextPatKat(Kat)
            itm.Tag = Pat
            lvwPatienten.Items.Add(itm)
        Next
        lvwPatienten.EndUpdate()
        ' The unit text is saved before the list is refilled and set back afterwards, so input in
        ' progress is kept.
        Dim tmp As String = cmbEinheit.Text
        cmbEinheit.Items.Clear()
        For Each Einh As String In EDAkt.Einheiten
            If Einh IsNot Nothing AndAlso Einh.Contains(Delimiter2) Then cmbEinheit.Items.Add(Einh.Split(Delimiter2)(0))
        Next
        cmbEinheit.Text = tmp
    End Sub

    Private Sub lvwPatienten_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwPatienten.SelectedIndexChanged
        If lvwPatienten.SelectedItems.Count <> 1 Then Exit Sub
        ' The fields are read from the raw record in the Tag, so the category comes back as a
        ' number rather than a display name.
        Dim sp() As String = lvwPatienten.SelectedItems(0).Tag.ToString.Split(Delimiter2)
        txtNr.Text = sp(0)
        txtName.Text = sp(1)
        ' The same clamp as in UpdateListView keeps SelectedIndex within the list.
        cmbKategorie.SelectedIndex = Math.Max(0, Math.Min(UBound(edPatKat), CInt(Val(sp(2)))))
        cmbEinheit.Text = sp(3)
        txtInfo.Text = sp(4)
    End Sub

    Private Sub btnUebernehmen_Click(sender As Object, e As EventArgs) Handles btnUebernehmen.Click
        ' Ohne Nr: nächste freie Nummer
        If txtNr.Text.Trim = "" Then txtNr.Text = (EDAkt.Patienten.Where(Function(p) p IsNot Nothing AndAlso p.Trim <> "").Select(Function(p) CInt(Val(p))).DefaultIfEmpty(0).Max + 1).ToString
        Dim Nr As String = DelimX(txtNr.Text.Trim)
        Dim Op As String = "+"
        For Each Pat As String In EDAkt.Patienten
            ' If a record with this number exists, it is replaced with "&" instead of being added.
            If Pat IsNot Nothing AndAlso Pat.Split(Delimiter2)(0) = Nr Then Op = "&"
        Next
        ' When no category is selected, SelectedIndex is -1, which is stored as 0.
        FrmEDoku.PatientenUpdate(Nr & Delimiter2 & DelimX(txtName.Text.Trim) & Delimiter2 & Math.Max(0, cmbKategorie.SelectedIndex).ToString & Delimiter2 & DelimX(cmbEinheit.Text.Trim) & Delimiter2 & DelimX(txtInfo.Text.Trim), True, Op)
        ' The number is cleared so that the next accept without a selection allocates a new number
        ' instead of overwriting this patient.
        txtNr.Text = ""
    End Sub

    Private Sub btnEntfernen_Click(sender As Object, e As EventArgs) Handles btnEntfernen.Click
        If lvwPatienten.SelectedItems.Count <> 1 Then Exit Sub
        ' Removal sends the Tag, the record as it was loaded.
        FrmEDoku.PatientenUpdate(lvwPatienten.SelectedItems(0).Tag.ToString, True, "-")
    End Sub
End Class
