''' <summary>
''' Offers a small tool window with one button per documentation area, and each click shows the
''' matching form. The window sizes itself to the single column of buttons built by NeuerButton.
''' Each button reads its enabled state from EDAkt.Aktiv only once, when the window is constructed,
''' so later changes to that value do not reach the buttons. All click handlers pass their form to
''' Zeige.
''' </summary>
Public Class FrmQuickButton
    Inherits System.Windows.Forms.Form

    Friend WithEvents btnAufträge As Button
    Friend WithEvents btnEinheiten As Button
    Friend WithEvents btnLage As Button
    Friend WithEvents btnMeldungen As Button
    Friend WithEvents btnPatienten As Button
    Friend WithEvents btnPersonal As Button

    Public Sub New()
        Me.Text = "Navigation"
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.AutoSize = True
        ' GrowAndShrink lets the fixed tool window fit the button column exactly.
        Me.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .AutoSize = True}
        btnEinheiten = NeuerButton("Einheiten")
        btnPersonal = NeuerButton("Personal")
        btnAufträge = NeuerButton("Aufträge")
        btnMeldungen = NeuerButton("Meldungen")
        btnLage = NeuerButton("Lage")
        btnPatienten = NeuerButton("Patienten")
        ' The order of this array sets the top-to-bottom order of the buttons.
        pnl.Controls.AddRange({btnEinheiten, btnPersonal, btnAufträge, btnMeldungen, btnLage, btnPatienten})
        Me.Controls.Add(pnl)
    End Sub

    ''' <summary>
    ''' The fixed width of 110 gives the auto-sized window one even column.
    ''' </summary>
    Private Function NeuerButton(ByVal Beschriftung As String) As Button
        ' Aktiv nur bei geöffnetem Einsatz (siehe FrmEDoku.EinsatzDokuFelderAktiv)
        Return New Button With {.Text = Beschriftung, .Width = 110, .Enabled = EDAkt.Aktiv > 0}
    End Function

    ''' <summary>
    ''' BringToFront after Show brings back on top a form that is already open but covered.
    ''' </summary>
    Private Sub Zeige(ByVal Frm As Form)
        Frm.Show()
        Frm.BringToFront()
    End Sub

    Private Sub btnAufträge_Click(sender As Object, e As EventArgs) Handles btnAufträge.Click
        Zeige(FrmEDokuAuftraege)
    End Sub
    Private Sub btnEinheiten_Click(sender As Object, e As EventArgs) Handles btnEinheiten.Click
        Zeige(FrmEDokuEinheiten)
    End Sub
    Private Sub btnLage_Click(sender As Object, e As EventArgs) Handles btnLage.Click
        Zeige(FrmEDokuLage)
    End Sub
    Private Sub btnMeldungen_Click(sender As Object, e As EventArgs) Handles btnMeldungen.Click
        Zeige(FrmEDokuMeldungEdit)
    End Sub
    Private Sub btnPatienten_Click(sender As Object, e As EventArgs) Handles btnPatienten.Click
        Zeige(FrmEDokuPatienten)
    End Sub
    Private Sub btnPersonal_Click(sender As Object, e As EventArgs) Handles btnPersonal.Click
        Zeige(FrmEDokuPersonal)
    End Sub
End Class
