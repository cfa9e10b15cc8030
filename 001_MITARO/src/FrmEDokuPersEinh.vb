''' <summary>
''' Shows the operation's units as a tree with their personnel beneath them, checked every two
''' seconds by a timer. The tree is rebuilt only when the joined Einheiten and Personal text has
''' changed and the form is visible. Units become top-level nodes keyed by their name. Each
''' personnel record goes under the node whose key equals its field 1, or else under an "Ohne
''' Einheit" node that is created the first time it is needed.
''' </summary>
Public Class FrmEDokuPersEinh
    Inherits System.Windows.Forms.Form

    Friend WithEvents tvwPersEinh As TreeView
    Friend WithEvents TimerRefresh As Timer
    ''' <summary>
    ''' Holds the snapshot that was last drawn. It starts as Nothing, so the first visible tick
    ''' always draws.
    ''' </summary>
    Private LetzterStand As String = Nothing

    Public Sub New()
        Me.Text = "Einheiten+Personal"
        Me.Size = New Size(400, 500)
        tvwPersEinh = New TreeView With {.Dock = DockStyle.Fill}
        Me.Controls.Add(tvwPersEinh)
        TimerRefresh = New Timer With {.Interval = 2000, .Enabled = True}
    End Sub

    ''' <summary>
    ''' Einheiten (Feld 0 Name, 1 Stärke) mit dem Personal, dessen Feld 1 (Fahrzeug) dazu passt.
    ''' </summary>
    Private Sub TimerRefresh_Tick(sender As Object, e As EventArgs) Handles TimerRefresh.Tick
        Dim Stand As String = Join(EDAkt.Einheiten, Delimiter) & Join(EDAkt.Personal, Delimiter)
        If Stand = LetzterStand Or Not Me.Visible Then Exit Sub
        LetzterStand = Stand
        tvwPersEinh.BeginUpdate()
        tvwPersEinh.Nodes.Clear()
        For Each Einh As String In EDAkt.Einheiten
            If Einh Is Nothing OrElse Not Einh.Contains(Delimiter2) Then Continue For
            Dim sp() As String = Einh.Split(Delimiter2)
            ' The node key is the unit name alone, while the text adds the strength; if the
            ' strength is empty, Trim removes the trailing space.
            tvwPersEinh.Nodes.Add(sp(0), (sp(0) & " " & sp(1)).Trim)
        Next
        Dim ohne As TreeNode = Nothing
        For Each Pers As String In EDAkt.Personal
            If Pers Is Nothing OrElse Pers.Split(Delimiter2).Length < 3 Then Continue For
            Dim sp() As String = Pers.Split(Delimiter2)
            ' A non-empty field 2 is appended in parentheses, giving "name (field 2)".
            Dim Eintrag As String = sp(0) & If(sp(2) <> "", " (" & sp(2) & ")", "")
            ' Lookup by key uses field 1. If two units share a name, the person is added under the
            ' first one found.
            If tvwPersEinh.Nodes.ContainsKey(sp(1)) Then
                tvwPersEinh.Nodes(sp(1)).Nodes.Add(Eintrag)
            Else
                ' This node is created only when needed and is added after all the unit nodes.
                If ohne Is Nothing Then ohne = tvwPersEinh.Nodes.Add("Ohne Einheit")
                ohne.Nodes.Add(Eintrag)
            End If
        Next
        tvwPersEinh.ExpandAll()
        tvwPersEinh.EndUpdate()
    End Sub
End Class
