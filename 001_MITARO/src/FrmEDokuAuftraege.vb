''' <summary>
''' Shows EDAkt.Auftraege as five columns, split at Delimiter2; entries with fewer than five parts
''' are skipped, and unfinished orders whose Termin has passed turn red. The An list is refilled
''' from the first field of each EDAkt.Einheiten entry while keeping the typed text. Selecting a row
''' loads its key (field 0) and fields into the editor. Saving sends op "+" with a new key taken
''' from the current time, or "&amp;" for an existing key; it normalizes Termin and keeps an earlier
''' Erledigt time. Deleting sends the stored entry with "-". All edits go out through
''' FrmEDoku.AuftragUpdate.
''' </summary>
Public Class FrmEDokuAuftraege
    Inherits System.Windows.Forms.Form

    Friend WithEvents lvwAuftraege As ListView
    Friend WithEvents cmbAn As ComboBox
    Friend WithEvents txtAuftrag As TextBox
    Friend WithEvents txtTermin As TextBox
    Friend WithEvents chkErledigt As CheckBox
    Friend WithEvents btnNeu As Button
    Friend WithEvents btnSpeichern As Button
    Friend WithEvents btnLoeschen As Button
    Private AuftragKey As String = ""

    Public Sub New()
        Me.Text = "Aufträge"
        Me.Size = New Size(800, 400)
        lvwAuftraege = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        For Each Spalte As String In {"Erteilt", "An", "Auftrag", "Termin", "Erledigt"}
            lvwAuftraege.Columns.Add(Spalte, If(Spalte = "Auftrag", 280, 110))
        Next
        cmbAn = New ComboBox With {.Width = 120}
        txtAuftrag = New TextBox With {.Width = 250}
        txtTermin = New TextBox With {.Width = 100}
        chkErledigt = New CheckBox With {.Text = "Erledigt", .AutoSize = True}
        btnNeu = New Button With {.Text = "Neu", .AutoSize = True}
        btnSpeichern = New Button With {.Text = "Speichern", .AutoSize = True}
        btnLoeschen = New Button With {.Text = "Löschen", .AutoSize = True}
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        pnl.Controls.AddRange({btnNeu, New Label With {.Text = "An/Auftrag/Termin:", .AutoSize = True}, cmbAn, txtAuftrag, txtTermin, chkErledigt, btnSpeichern, btnLoeschen})
        Me.Controls.Add(lvwAuftraege)
        Me.Controls.Add(pnl)
        AuftragFelderAktiv(False)
    End Sub

    Private Sub FrmEDokuAuftraege_Load(sender As Object, e As EventArgs) Handles Me.Load
        UpdateListView()
    End Sub

    ''' <summary>
    ''' Aufträge des Einsatzes (Typ 45): Erteilt (Zeit, Schlüssel)‖An‖Auftrag‖Termin‖Erledigt (Zeit
    ''' oder leer); Termin und Zeiten "dd.MM.yy HH:mm". Fällige offene Aufträge rot.
    ''' </summary>
    Public Sub UpdateListView()
        lvwAuftraege.BeginUpdate()
        lvwAuftraege.Items.Clear()
        For Each Auftr As String In EDAkt.Auftraege
            If Auftr Is Nothing OrElse Auftr.Split(Delimiter2).Length < 5 Then Continue For
            Dim itm As New ListViewItem(Auftr.Split(Delimiter2)) With {.Tag = Auftr}
            Dim Termin As Date
            If itm.SubItems(4).Text = "" AndAlso Date.TryParse(itm.SubItems(3).Text, New Globalization.CultureInfo("de-DE"), Globalization.DateTimeStyles.None, Termin) AndAlso Termin < Now Then itm.ForeColor = Color.Red
            lvwAuftraege.Items.Add(itm)
        Next
        lvwAuftraege.EndUpdate()
        Dim tmp As String = cmbAn.Text
        cmbAn.Items.Clear()
        For Each Einh As String In EDAkt.Einheiten
            If Einh IsNot Nothing AndAlso Einh.Contains(Delimiter2) Then cmbAn.Items.Add(Einh.Split(Delimiter2)(0))
        Next
        cmbAn.Text = tmp
    End Sub

    Public Sub AuftragFelderLoeschen()
        AuftragKey = ""
        cmbAn.Text = ""
        txtAuftrag.Text = ""
        txtTermin.Text = ""
        chkErledigt.Checked = False
    End Sub

    Public Sub AuftragFelderAktiv(ByVal JN As Boolean)
        cmbAn.Enabled = JN
        txtAuftrag.Enabled = JN
        txtTermin.Enabled = JN
        chkErledigt.Enabled = JN
        btnSpeichern.Enabled = JN
        btnLoeschen.Enabled = JN And AuftragKey <> ""
    End Sub

    Private Sub btnNeu_Click(sender As Object, e As EventArgs) Handles btnNeu.Click
        If EDAkt.Aktiv = 0 Then Exit Sub
        AuftragFelderLoeschen()
        AuftragFelderAktiv(True)
        cmbAn.Focus()
    End Sub

    Private Sub lvwAuftraege_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwAuftraege.SelectedIndexChanged
        If lvwAuftraege.SelectedItems.Count <> 1 Then Exit Sub
        Dim sp() As String = lvwAuftraege.SelectedItems(0).Tag.ToString.Split(Delimiter2)
        AuftragKey = sp(0)
        cmbAn.Text = sp(1)
        txtAuftrag.Text = sp(2)
        txtTermin.Text = sp(3)
        chkErledigt.Checked = sp(4) <> ""
        AuftragFelderAktiv(True)
    End Sub

    Private Sub btnSpeichern_Click(sender As Object, e As EventArgs) Handles btnSpeichern.Click
        If txtAuftrag.Text.Trim = "" Then Exit Sub
        Dim Termin As String = ""
        If txtTermin.Text.Trim <> "" Then
            Try
                Termin = DateTime.Parse(txtTermin.Text.Trim, New Globalization.CultureInfo("de-DE")).ToString("dd.MM.yy HH:mm")
            Catch ex As Exception
                MsgBox("Termin ungültig (z.B. 05.03.24 14:30).", MsgBoxStyle.Exclamation, "Auftrag")
                Exit Sub
            End Try
        End If
        Dim Op As String = If(AuftragKey = "", "+", "&")
        If AuftragKey = "" Then AuftragKey = Now.ToString("dd.MM.yy HH:mm:ss")
        ' Erledigt-Zeit bleibt beim erneuten Speichern erhalten
        Dim Erledigt As String = ""
        If chkErledigt.Checked Then
            Erledigt = Now.ToString("dd.MM.yy HH:mm")
            For Each Auftr As String In EDAkt.Auftraege
                If Auftr IsNot Nothing AndAlso Auftr.Split(Delimiter2)(0) = AuftragKey AndAlso GetElem(Auftr, 4, Delimiter2) <> "" Then Erledigt = GetElem(Auftr, 4, Delimiter2)
            Next
        End If
        FrmEDoku.AuftragUpdate(AuftragKey & Delimiter2 & DelimX(cmbAn.Text.Trim) & Delimiter2 & DelimX(txtAuftrag.Text.Trim) & Delimiter2 & Termin & Delimiter2 & Erledigt, True, Op)
        AuftragFelderLoeschen()
        AuftragFelderAktiv(False)
    End Sub

    Private Sub btnLoeschen_Click(sender As Object, e As EventArgs) Handles btnLoeschen.Click
        If lvwAuftraege.SelectedItems.Count <> 1 Then Exit Sub
        FrmEDoku.AuftragUpdate(lvwAuftraege.SelectedItems(0).Tag.ToString, True, "-")
        AuftragFelderLoeschen()
        AuftragFelderAktiv(False)
    End Sub
End Class
