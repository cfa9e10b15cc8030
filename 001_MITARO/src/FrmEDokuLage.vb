''' <summary>
''' Shows a read-only overview of the operation's units, grouped under the six sections and checked
''' every two seconds by a timer. Each tick joins sections and units into one snapshot string. The
''' list is cleared and rebuilt only when that snapshot differs from the last one drawn and the form
''' is visible.
''' </summary>
Public Class FrmEDokuLage
    Inherits System.Windows.Forms.Form

    Friend WithEvents lvwLage As ListView
    Friend WithEvents TimerRefresh As Timer
    ''' <summary>
    ''' Holds the snapshot that was last drawn. It starts as Nothing, so the first visible tick
    ''' always draws.
    ''' </summary>
    Private LetzterStand As String = Nothing

    Public Sub New()
        Me.Text = "Lageübersicht"
        Me.Size = New Size(600, 450)
        lvwLage = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
        For Each Spalte As String In {"Einheit", "Stärke", "FMS", "Alarm", "Ankunft", "Info"}
            lvwLage.Columns.Add(Spalte, 90)
        Next
        Me.Controls.Add(lvwLage)
        TimerRefresh = New Timer With {.Interval = 2000, .Enabled = True}
    End Sub

    ''' <summary>
    ''' Einheiten nach Abschnitt gruppiert (Feld 2 "n: Name"); neu gezeichnet nur bei Änderung.
    ''' </summary>
    Private Sub TimerRefresh_Tick(sender As Object, e As EventArgs) Handles TimerRefresh.Tick
        Dim Stand As String = Join(EDAkt.Abschnitte, Delimiter) & Join(EDAkt.Einheiten, Delimiter)
        ' While the form is hidden, LetzterStand isn't updated, so changes made in the meantime
        ' are drawn on the first tick after the form is shown again.
        If Stand = LetzterStand Or Not Me.Visible Then Exit Sub
        LetzterStand = Stand
        lvwLage.BeginUpdate()
        lvwLage.Items.Clear()
        lvwLage.Groups.Clear()
        For i As Integer = 0 To 5
            lvwLage.Groups.Add(i.ToString, i & ": " & GetElem(EDAkt.Abschnitte(i), 0, Delimiter2))
        Next
        For Each Einh As String In EDAkt.Einheiten
            If Einh Is Nothing OrElse Not Einh.Contains(Delimiter2) Then Continue For
            Dim sp() As String = Einh.Split(Delimiter2)
            ' At least eight fields are needed because sp(7), the arrival time, is read.
            If UBound(sp) < 7 Then Continue For
            Dim itm As New ListViewItem({sp(0), sp(1), sp(3), XDateStr(sp(6)), XDateStr(sp(7)), sp(4)})
            ' Val reads the leading number of the "n: name" text, so "3: ..." gives the group key
            ' "3". Text without a leading number gives group 0. A number outside 0 to 5 finds no
            ' group, and the item appears ungrouped.
            itm.Group = lvwLage.Groups(Val(sp(2)).ToString)
            lvwLage.Items.Add(itm)
        Next
        lvwLage.EndUpdate()
    End Sub
End Class
