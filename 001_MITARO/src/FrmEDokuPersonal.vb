''' <summary>
''' Maintains the operation's personnel in EDAkt.Personal. Each record holds name, vehicle, task,
''' the AS and LA flags and info, joined by Delimiter2. Load fills the task list once and calls
''' UpdateListView, which rebuilds the list and offers the unit names as vehicles. Accepting sends
''' the record with "+" or "&amp;" and removing sends it with "-", both to FrmEDoku.PersonalUpdate.
''' When the user closes the form it is only hidden.
''' </summary>
Public Class FrmEDokuPersonal
    Inherits System.Windows.Forms.Form

    Friend WithEvents lvwPersonal As ListView
    Friend WithEvents cmbName As ComboBox
    Friend WithEvents cmbFahrzeug As ComboBox
    Friend WithEvents cmbAufgabe As ComboBox
    Friend WithEvents chkAS As CheckBox
    Friend WithEvents chkLA As CheckBox
    Friend WithEvents txtInfo As TextBox
    Friend WithEvents btnUebernehmen As Button
    Friend WithEvents btnEntfernen As Button

    Public Sub New()
        Me.Text = "Personal"
        Me.Size = New Size(800, 450)
        lvwPersonal = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        For Each Spalte As String In {"Name", "Fahrzeug", "Aufgabe", "AS", "LA", "Info"}
            lvwPersonal.Columns.Add(Spalte, 110)
        Next
        cmbName = New ComboBox With {.Width = 180}
        cmbFahrzeug = New ComboBox With {.Width = 120}
        cmbAufgabe = New ComboBox With {.Width = 80}
        chkAS = New CheckBox With {.Text = "AS", .AutoSize = True}
        chkLA = New CheckBox With {.Text = "LA", .AutoSize = True}
        txtInfo = New TextBox With {.Width = 150}
        btnUebernehmen = New Button With {.Text = "Übernehmen", .AutoSize = True}
        btnEntfernen = New Button With {.Text = "Entfernen", .AutoSize = True}
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        pnl.Controls.AddRange({cmbName, cmbFahrzeug, cmbAufgabe, chkAS, chkLA, txtInfo, btnUebernehmen, btnEntfernen})
        Me.Controls.Add(lvwPersonal)
        Me.Controls.Add(pnl)
    End Sub

    Private Sub FrmEDokuPersonal_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Funktionen aus den Vorgaben und Funktionen.txt
        cmbAufgabe.Items.AddRange(Split(edVorgabenFunktionen, ";"))
        For Each Fkt As EDokuFunktionClass In edPersFunkt
            If Fkt IsNot Nothing AndAlso Not cmbAufgabe.Items.Contains(Fkt.Name) Then cmbAufgabe.Items.Add(Fkt.Name)
        Next
        UpdateListView()
    End Sub

    Private Sub FrmEDokuPersonal_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Nur verstecken: cmbName wird einmal beim Start aus Personal.txt gefüllt (PersonalLaden)
        If e.CloseReason = CloseReason.UserClosing Then e.Cancel = True : Me.Hide()
    End Sub

    ''' <summary>
    ''' Personal des Einsatzes: Name‖Fahrzeug‖Aufgabe‖AS‖LA‖Info (AS/LA: Wert > 0 = ja)
    ''' </summary>
    Public Sub UpdateListView()
        lvwPersonal.BeginUpdate()
        lvwPersonal.Items.Clear()
        For Each Pers As String In EDAkt.Personal
            ' A record needs all six fields, because sp(5) is read.
            If Pers Is Nothing OrElse Pers.Split(Delimiter2).Length < 6 Then Continue For
            Dim sp() As String = Pers.Split(Delimiter2)
            ' AS and LA show "X" when Val is above 0, so "1" shows X while "0" or an empty field
            ' shows nothing.
            Dim itm As New ListViewItem({sp(0), sp(1), sp(2), If(Val(sp(3)) > 0, "X", ""), If(Val(sp(4)) > 0, "X", ""), sp(5)})
            itm.Tag = Pers
            lvwPersonal.Items.Add(itm)
        Next
        lvwPersonal.EndUpdate()
        ' The vehicle text is saved before the list is refilled and set back afterwards, so input
        ' in progress is kept.
        Dim tmp As String = cmbFahrzeug.Text
        cmbFahrzeug.Items.Clear()
        For Each Einh As String In EDAkt.Einheiten
            If Einh IsNot Nothing AndAlso Einh.Contains(Delimiter2) Then cmbFahrzeug.Items.Add(Einh.Split(Delimiter2)(0))
        Next
        cmbFahrzeug.Text = tmp
    End Sub

    Private Sub lvwPersonal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwPersonal.SelectedIndexChanged
        If lvwPersonal.SelectedItems.Count <> 1 Then Exit Sub
        ' The fields are read from the raw record in the Tag, so AS and LA are taken from their
        ' stored values rather than from the "X" marks.
        Dim sp() As String = lvwPersonal.SelectedItems(0).Tag.ToString.Split(Delimiter2)
        cmbName.Text = sp(0)
        cmbFahrzeug.Text = sp(1)
        cmbAufgabe.Text = sp(2)
        chkAS.Checked = Val(sp(3)) > 0
        chkLA.Checked = Val(sp(4)) > 0
        txtInfo.Text = sp(5)
    End Sub

    Private Sub btnUebernehmen_Click(sender As Object, e As EventArgs) Handles btnUebernehmen.Click
        ' The name is the key: an empty name stops the handler, and a name that already exists
        ' makes the operation "&".
        Dim Name As String = DelimX(cmbName.Text.Trim)
        If Name = "" Then Exit Sub
        Dim Op As String = "+"
        For Each Pers As String In EDAkt.Personal
            If Pers IsNot Nothing AndAlso Pers.Split(Delimiter2)(0) = Name Then Op = "&"
        Next
        ' AS and LA are written as "1" or "0", which UpdateListView reads back with Val.
        FrmEDoku.PersonalUpdate(Name & Delimiter2 & DelimX(cmbFahrzeug.Text.Trim) & Delimiter2 & DelimX(cmbAufgabe.Text.Trim) & Delimiter2 & If(chkAS.Checked, "1", "0") & Delimiter2 & If(chkLA.Checked, "1", "0") & Delimiter2 & DelimX(txtInfo.Text.Trim), True, Op)
    End Sub

    Private Sub btnEntfernen_Click(sender As Object, e As EventArgs) Handles btnEntfernen.Click
        If lvwPersonal.SelectedItems.Count <> 1 Then Exit Sub
        ' Removal sends the Tag, the record as it was loaded.
        FrmEDoku.PersonalUpdate(lvwPersonal.SelectedItems(0).Tag.ToString, True, "-")
    End Sub
End Class
