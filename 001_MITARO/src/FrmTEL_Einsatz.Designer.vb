Partial Public Class FrmTEL_Einsatz

    Friend WithEvents btnMeldungEdit As Button
    Friend WithEvents btnZeitEndeNow As Button
    Friend WithEvents btnDruck As Button
    Friend WithEvents btnGeoCode As Button
    Friend WithEvents tmrUpdate As System.Windows.Forms.Timer
    Friend WithEvents lvwMeldungen As ListView

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.Text = "TEL Einsatz"
        Me.Size = New Size(980, 620)

        cmbStichwort = New ComboBox With {.Width = 300}
        cmbPrio = New ComboBox With {.Width = 100, .DropDownStyle = ComboBoxStyle.DropDownList}
        cmbPrio.Items.AddRange({"1", "2", "3", "4", "5", "6", "7", "8", "9", "hoch", "mittel", "niedrig"})
        cmbOrt = New ComboBox With {.Width = 300}
        cmbStrasse = New ComboBox With {.Width = 300}
        txtHausnr = New TextBox With {.Width = 80}
        cmbInfo = New ComboBox With {.Width = 400}
        txtMeldenderName = New TextBox With {.Width = 250}
        txtMeldenderTelefon = New TextBox With {.Width = 150}
        txtZeitBeginn = New TextBox With {.Width = 120}
        txtZeitEnde = New TextBox With {.Width = 120}
        btnZeitEndeNow = New Button With {.Text = "Jetzt", .AutoSize = True}
        lblZiel = New Label With {.AutoSize = True, .Text = "Nicht vorhanden"}
        btnGeoCode = New Button With {.Text = "Geocodieren", .AutoSize = True}
        btnLageKarteAnzeigen = New Button With {.Text = "Karte", .AutoSize = True, .Visible = False}
        lblErrorGeocode = New Label With {.AutoSize = True, .ForeColor = Color.Red, .Text = "Adresse nicht gefunden", .Visible = False}
        btnDruck = New Button With {.Text = "Einsatzauftrag drucken", .AutoSize = True}
        txtLage = New TextBox With {.Width = 500, .Height = 120, .Multiline = True, .ScrollBars = ScrollBars.Vertical}
        txtMaßnahmen = New TextBox With {.Width = 500, .Height = 120, .Multiline = True, .ScrollBars = ScrollBars.Vertical}
        btnBild = New Button With {.Text = "Symbol", .AutoSize = True, .Tag = "0"}
        txtName = New TextBox With {.Width = 200}
        txtBemerkung = New TextBox With {.Width = 300}
        btnLageSpeichern = New Button With {.Text = "Auf Karte setzen", .AutoSize = True}
        grpLage = New GroupBox With {.Text = "Lagesymbol", .Height = 90, .Dock = DockStyle.Bottom}
        Dim pnlLage As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        pnlLage.Controls.AddRange({btnBild, txtName, txtBemerkung, btnLageSpeichern})
        grpLage.Controls.Add(pnlLage)
        txtEntfernung = New TextBox With {.Width = 100}
        txtEigentümer = New TextBox With {.Width = 400}
        txtGeschädigter = New TextBox With {.Width = 400}
        txtKostenträger = New TextBox With {.Width = 400}
        lvwMeldungen = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
        lvwMeldungen.Columns.AddRange({New ColumnHeader With {.Text = "Zeit"}, New ColumnHeader With {.Text = "Typ"}, New ColumnHeader With {.Text = "Von"}, New ColumnHeader With {.Text = "An"}, New ColumnHeader With {.Text = "Meldung"}})
        btnMeldungEdit = New Button With {.Text = "Neue Meldung", .AutoSize = True, .Dock = DockStyle.Bottom}

        tabEinsatzbericht = New TabControl With {.Dock = DockStyle.Fill}
        tabEinsatzbericht.TabPages.Add(Seite("Einsatz",
            "Stichwort", {cmbStichwort}, "Priorität", {cmbPrio}, "Ort", {cmbOrt}, "Straße / Nr.", {cmbStrasse, txtHausnr},
            "Info", {cmbInfo}, "Meldender / Tel.", {txtMeldenderName, txtMeldenderTelefon}, "Beginn", {txtZeitBeginn},
            "Ende", {txtZeitEnde, btnZeitEndeNow}, "Ziel", {lblZiel, btnGeoCode, btnLageKarteAnzeigen, lblErrorGeocode}, "", {btnDruck}))
        tabEinsatzbericht.TabPages.Add(Seite("Lage", "Lage", {txtLage}, "Maßnahmen", {txtMaßnahmen}))
        tabEinsatzbericht.TabPages(1).Controls.Add(grpLage)
        tabEinsatzbericht.TabPages.Add(Seite("Bericht", "Entfernung (km)", {txtEntfernung}, "Eigentümer", {txtEigentümer},
            "Geschädigter", {txtGeschädigter}, "Kostenträger", {txtKostenträger}))
        tabEinsatzbericht.TabPages.Add(New TabPage("Meldungen"))
        tabEinsatzbericht.TabPages(3).Controls.AddRange({lvwMeldungen, btnMeldungEdit})

        lvwEinheitenDispo = EinheitenListe()
        lvwEinheitenEinsatz = EinheitenListe()
        splEinheiten = New SplitContainer With {.Dock = DockStyle.Right, .Width = 320, .Orientation = Orientation.Horizontal}
        splEinheiten.Panel1.Controls.AddRange({lvwEinheitenDispo, New Label With {.Text = "Dispo", .Dock = DockStyle.Top}})
        splEinheiten.Panel2.Controls.AddRange({lvwEinheitenEinsatz, New Label With {.Text = "Im Einsatz", .Dock = DockStyle.Top}})
        mnuFzg = New ContextMenuStrip

        Me.Controls.AddRange({tabEinsatzbericht, splEinheiten})
        tmrUpdate = New System.Windows.Forms.Timer With {.Interval = 1000, .Enabled = True}
        AddHandler Me.FormClosed, Sub() tmrUpdate.Dispose()
    End Sub

    ' Registerseite mit je einer Zeile Beschriftung / Steuerelemente
    Private Function Seite(Titel As String, ParamArray Zeilen() As Object) As TabPage
        Dim tlp As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True}
        For i As Integer = 0 To UBound(Zeilen) Step 2
            Dim pnl As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
            For Each c As Control In CType(Zeilen(i + 1), IEnumerable)
                pnl.Controls.Add(c)
            Next
            tlp.Controls.Add(New Label With {.Text = Zeilen(i), .AutoSize = True, .Anchor = AnchorStyles.Left})
            tlp.Controls.Add(pnl)
        Next
        Dim tp As New TabPage(Titel)
        tp.Controls.Add(tlp)
        Return tp
    End Function

    Private Function EinheitenListe() As ListView
        Dim lvw As New ListView With {.Dock = DockStyle.Fill, .AllowDrop = True, .MultiSelect = False, .FullRowSelect = True,
                                      .LargeImageList = iconListEinh, .SmallImageList = iconListEinhSmall}
        lvw.Columns.AddRange({New ColumnHeader With {.Text = "Einheit"}, New ColumnHeader With {.Text = "Symbol", .Width = 0},
                              New ColumnHeader With {.Text = "Rufname"}, New ColumnHeader With {.Text = "Fahrzeug"},
                              New ColumnHeader With {.Text = "Besatzung"}, New ColumnHeader With {.Text = "MRD"}})
        Return lvw
    End Function
End Class
