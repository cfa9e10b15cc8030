''' <summary>
''' Lists EListe newest Beginn first and redraws only when edChangedEliste differs from the value
''' seen at the last draw, which a timer checks every second. Opening a row by double-click or
''' button looks up the selected EID with EListeNr. It clears the current documentation with
''' FrmEDoku.EinsatzDokuDatenLoeschen and copies the list fields into EDAkt. "Neuer Einsatz" instead
''' builds an EID from the current time plus EigeneID and sets Beginn, adding the next automatic
''' number if one is configured. Both paths then mark EDAkt active, record the takeover time, call
''' EinsatzNeuAnlegen and switch to FrmEDoku. Closing disposes the timer.
''' </summary>
Public Class FrmEDokuEListe
    Inherits System.Windows.Forms.Form

    Friend WithEvents lvwEListe As ListView
    Friend WithEvents btnOeffnen As Button
    Friend WithEvents btnNeu As Button
    Friend WithEvents TimerRefresh As Timer
    Private LetzteAnzeige As Date = CDate("01.01.2000")

    Public Sub New()
        Me.Text = "Einsätze"
        Me.Size = New Size(800, 400)
        lvwEListe = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        For Each Spalte As String In {"Nr", "Beginn", "Ende", "Stichwort", "Ort", "Adresse", "Info", "Gruppe"}
            lvwEListe.Columns.Add(Spalte, 100)
        Next
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        btnOeffnen = New Button With {.Text = "Einsatz öffnen", .AutoSize = True}
        btnNeu = New Button With {.Text = "Neuer Einsatz", .AutoSize = True}
        pnl.Controls.AddRange({btnOeffnen, btnNeu})
        Me.Controls.Add(lvwEListe)
        Me.Controls.Add(pnl)
        TimerRefresh = New Timer With {.Interval = 1000, .Enabled = True}
    End Sub

    Private Sub TimerRefresh_Tick(sender As Object, e As EventArgs) Handles TimerRefresh.Tick
        If edChangedEliste <> LetzteAnzeige Then UpdateListView()
    End Sub

    ' Der Timer gehört zu keinem Container und liefe nach dem Schließen weiter
    Private Sub FrmEDokuEListe_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        TimerRefresh.Dispose()
    End Sub

    Public Sub UpdateListView()
        LetzteAnzeige = edChangedEliste
        lvwEListe.BeginUpdate()
        lvwEListe.Items.Clear()
        ' Neueste Einsätze oben
        For Each EL As EDokuListeClass In EListe.Where(Function(x) x IsNot Nothing).OrderByDescending(Function(x) x.ZeitBeginn)
            Dim itm As New ListViewItem(EL.EinsatzNr)
            itm.SubItems.Add(EL.ZeitBeginn.ToString("dd.MM.yy HH:mm"))
            ' Ende vor Beginn gilt als offen
            itm.SubItems.Add(If(EL.ZeitEnde > EL.ZeitBeginn, EL.ZeitEnde.ToString("dd.MM.yy HH:mm"), ""))
            itm.SubItems.Add(EL.StichwortText)
            itm.SubItems.Add(EL.Ort)
            itm.SubItems.Add((EL.Strasse & " " & EL.Hausnummer).Trim)
            itm.SubItems.Add(EL.Text)
            itm.SubItems.Add(EL.GruppePri)
            itm.Tag = EL.EID
            ' Nur Leserecht: grau
            If EL.Berechtigung < 2 Then itm.ForeColor = Color.Gray
            lvwEListe.Items.Add(itm)
        Next
        lvwEListe.EndUpdate()
    End Sub

    Private Sub EinsatzOeffnen()
        If lvwEListe.SelectedItems.Count <> 1 Then Exit Sub
        Dim i As Integer = EListeNr(lvwEListe.SelectedItems(0).Tag.ToString)
        If i < 0 OrElse EListe(i) Is Nothing Then Exit Sub
        FrmEDoku.EinsatzDokuDatenLoeschen()
        EDAkt.EID = EListe(i).EID
        EDAkt.EinsatzNr = EListe(i).EinsatzNr
        EDAkt.StichwortText = EListe(i).StichwortText
        EDAkt.Ort = EListe(i).Ort
        EDAkt.Strasse = EListe(i).Strasse
        EDAkt.Hausnummer = EListe(i).Hausnummer
        EDAkt.Text = EListe(i).Text
        EDAkt.ZeitBeginn = EListe(i).ZeitBeginn
        EDAkt.ZeitEnde = EListe(i).ZeitEnde
        EinsatzUebernehmen()
    End Sub

    Private Sub EinsatzUebernehmen()
        EDAkt.Aktiv = 1
        EDZeitUebernommen = Now
        FrmEDoku.EinsatzNeuAnlegen()
        Me.Hide()
        FrmEDoku.Show()
        FrmEDoku.BringToFront()
    End Sub

    Private Sub lvwEListe_DoubleClick(sender As Object, e As EventArgs) Handles lvwEListe.DoubleClick
        EinsatzOeffnen()
    End Sub

    Private Sub btnOeffnen_Click(sender As Object, e As EventArgs) Handles btnOeffnen.Click
        EinsatzOeffnen()
    End Sub

    Private Sub btnNeu_Click(sender As Object, e As EventArgs) Handles btnNeu.Click
        FrmEDoku.EinsatzDokuDatenLoeschen()
        ' Neue EID wie beim Import: Zeitstempel & EigeneID
        EDAkt.EID = Now.ToString("yyyyMMddHHmmss") & EigeneID
        EDAkt.ZeitBeginn = Now
        If EDAutoEinsatzNr.Trim <> "" Then EDAkt.EinsatzNr = EDAutoEinsatzNrNaechste
        EinsatzUebernehmen()
    End Sub
End Class
