''' <summary>
''' Shows one coordinate pair in a small read-only window, both as decimal degrees and as degrees,
''' minutes and seconds. The constructor stacks a caption label and two text boxes top-down in a
''' panel. SetzeDEC fills all three fields and uses GMS to split each value into parts.
''' </summary>
Public Class FrmGeo
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblTitel As Label
    Friend WithEvents txtDEC As TextBox
    Friend WithEvents txtGMS As TextBox

    Public Sub New()
        Me.Text = "Koordinaten"
        Me.Size = New Size(320, 140)
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        lblTitel = New Label With {.AutoSize = True}
        txtDEC = New TextBox With {.Width = 280, .ReadOnly = True}
        txtGMS = New TextBox With {.Width = 280, .ReadOnly = True}
        pnl.Controls.AddRange({lblTitel, txtDEC, txtGMS})
        Me.Controls.Add(pnl)
    End Sub

    ''' <summary>
    ''' Zeigt die Koordinaten dezimal und in Grad/Minuten/Sekunden. Ziel = True: Einsatzziel.
    ''' </summary>
    Public Sub SetzeDEC(ByVal N As Double, ByVal E As Double, ByVal Ziel As Boolean)
        lblTitel.Text = If(Ziel, "Einsatzziel", "Position")
        ' Invariant culture keeps the decimal point a dot whatever the user's locale.
        txtDEC.Text = N.ToString("0.000000", Globalization.CultureInfo.InvariantCulture) & ", " & E.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
        txtGMS.Text = GMS(N) & " N  " & GMS(E) & " O"
    End Sub

    Private Function GMS(ByVal Wert As Double) As String
        ' The sign is dropped here and put back in front; e.g. 51.2345 gives 51°, 0.2345*60 =
        ' 14.07 so 14', and 0.07*60 = 4.2 shown as 04.2".
        Dim G As Integer = Math.Floor(Math.Abs(Wert))
        Dim M As Double = (Math.Abs(Wert) - G) * 60
        Return If(Wert < 0, "-", "") & G & "° " & Math.Floor(M) & "' " & ((M - Math.Floor(M)) * 60).ToString("00.0") & """"
    End Function
End Class
