''' <summary>
''' Maintains the operation's material list EDAkt.Material, where each record holds material, count
''' and info joined by Delimiter2. UpdateListView rebuilds the list, and selecting an entry loads it
''' into the edit row. Accepting and removing send a whole record with "+", "&amp;" or "-" to
''' FrmEDoku.MaterialUpdate instead of changing the list themselves. When the user closes the form
''' it is only hidden, so the instance and the contents of its combo box remain.
''' </summary>
Public Class FrmEDokuMat
    Inherits System.Windows.Forms.Form

    Friend WithEvents lvwMaterial As ListView
    Friend WithEvents cmbMaterial As ComboBox
    Friend WithEvents txtAnzahl As TextBox
    Friend WithEvents txtInfo As TextBox
    Friend WithEvents btnUebernehmen As Button
    Friend WithEvents btnEntfernen As Button

    Public Sub New()
        Me.Text = "Material"
        Me.Size = New Size(600, 400)
        lvwMaterial = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        lvwMaterial.Columns.Add("Material", 220)
        lvwMaterial.Columns.Add("Anzahl", 70)
        lvwMaterial.Columns.Add("Info", 250)
        cmbMaterial = New ComboBox With {.Width = 220}
        txtAnzahl = New TextBox With {.Width = 60}
        txtInfo = New TextBox With {.Width = 150}
        btnUebernehmen = New Button With {.Text = "Übernehmen", .AutoSize = True}
        btnEntfernen = New Button With {.Text = "Entfernen", .AutoSize = True}
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        pnl.Controls.AddRange({cmbMaterial, txtAnzahl, txtInfo, btnUebernehmen, btnEntfernen})
        Me.Controls.Add(lvwMaterial)
        Me.Controls.Add(pnl)
    End Sub

    Private Sub FrmEDokuMat_Load(sender As Object, e As EventArgs) Handles Me.Load
        UpdateListView()
    End Sub

    Private Sub FrmEDokuMat_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Nur verstecken: cmbMaterial wird einmal beim Start aus Material.txt gefüllt (MaterialLaden)
        If e.CloseReason = CloseReason.UserClosing Then e.Cancel = True : Me.Hide()
    End Sub

    ''' <summary>
    ''' Material des Einsatzes (Typ 44): Material‖Anzahl‖Info
    ''' </summary>
    Public Sub UpdateListView()
        lvwMaterial.BeginUpdate()
        lvwMaterial.Items.Clear()
        For Each Mat As String In EDAkt.Material
            ' Records with fewer than three fields are skipped. A record with more fields still
            ' shows, and its extra parts become subitems that have no column.
            If Mat Is Nothing OrElse Mat.Split(Delimiter2).Length < 3 Then Continue For
            ' The Tag keeps the raw record so that removal sends exactly the stored string.
            lvwMaterial.Items.Add(New ListViewItem(Mat.Split(Delimiter2)) With {.Tag = Mat})
        Next
        lvwMaterial.EndUpdate()
    End Sub

    Private Sub lvwMaterial_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwMaterial.SelectedIndexChanged
        If lvwMaterial.SelectedItems.Count <> 1 Then Exit Sub
        cmbMaterial.Text = lvwMaterial.SelectedItems(0).SubItems(0).Text
        txtAnzahl.Text = lvwMaterial.SelectedItems(0).SubItems(1).Text
        txtInfo.Text = lvwMaterial.SelectedItems(0).SubItems(2).Text
    End Sub

    Private Sub btnUebernehmen_Click(sender As Object, e As EventArgs) Handles btnUebernehmen.Click
        ' Einträge aus Material.txt sind "Bezeichnung|Gruppe": übernommen wird die Bezeichnung
        Dim Name As String = DelimX(Split(cmbMaterial.Text, Delimiter)(0).Trim)
        If Name = "" Then Exit Sub
        Dim Op As String = "+"
        For Each Mat As String In EDAkt.Material
            ' If any record already has this name, the operation becomes "&", so a second entry
            ' with the same name can't be added.
            If Mat IsNot Nothing AndAlso Mat.Split(Delimiter2)(0) = Name Then Op = "&"
        Next
        ' The count is stored as typed and is not checked to be a number.
        FrmEDoku.MaterialUpdate(Name & Delimiter2 & DelimX(txtAnzahl.Text.Trim) & Delimiter2 & DelimX(txtInfo.Text.Trim), True, Op)
    End Sub

    Private Sub btnEntfernen_Click(sender As Object, e As EventArgs) Handles btnEntfernen.Click
        If lvwMaterial.SelectedItems.Count <> 1 Then Exit Sub
        ' Removal sends the Tag, the record as it was loaded.
        FrmEDoku.MaterialUpdate(lvwMaterial.SelectedItems(0).Tag.ToString, True, "-")
    End Sub
End Class
