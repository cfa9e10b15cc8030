Imports System.IO

''' <summary>
''' Hauptfenster: liest beim Start die Konfiguration und öffnet die Einsatzdokumentation.
''' Zeigt Objektinfo, Karte mit Einsatzziel (Kontextmenü) und die Fahrzeugübersicht.
''' </summary>
Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents Menu1 As New MenuStrip
    Friend WithEvents mniEDoku As New ToolStripMenuItem("Einsatzdokumentation")
    Friend WithEvents mniFzgUebersicht1 As New ToolStripMenuItem(NameFzgUebersicht1) With {.Checked = True}
    Friend WithEvents mniFzgEinsatz1 As New ToolStripMenuItem("Einsatz 1") With {.Visible = False}
    Friend WithEvents mniFzgEinsatz2 As New ToolStripMenuItem("Einsatz 2") With {.Visible = False}
    Friend WithEvents mniFzgEinsatz3 As New ToolStripMenuItem("Einsatz 3") With {.Visible = False}
    Friend WithEvents mniFzgEinsatz4 As New ToolStripMenuItem("Einsatz 4") With {.Visible = False}
    Friend WithEvents mnuKarte As New ContextMenuStrip
    Friend WithEvents mniKC_Einsatz As New ToolStripMenuItem
    ''' <summary>
    ''' Stays disabled until SetzeKontextMenuKarte finds target coordinates; while checked,
    ''' PictureBox1_Paint draws the line and distance from home to the target.
    ''' </summary>
    Friend WithEvents mniKC_Routenplanung As New ToolStripMenuItem("Routenplanung") With {.CheckOnClick = True, .Enabled = False}
    ''' <summary>
    ''' Enabled only while an operation is active; its CheckedChanged handler shows or hides every
    ''' PictureBox in eObjColl.
    ''' </summary>
    Friend WithEvents mniKC_ZeichenZeigen As New ToolStripMenuItem("Zeichnungen zeigen") With {.CheckOnClick = True}
    Friend WithEvents btnCenterZiel As New Button With {.Text = "Ziel zentrieren", .Dock = DockStyle.Top}
    Friend WithEvents lblObjektInfo As New Label With {.Dock = DockStyle.Top, .Height = 40}
    Friend WithEvents lvwFzg As New ListView With {.Dock = DockStyle.Right, .Width = 260, .View = View.Details, .FullRowSelect = True}
    Friend WithEvents PictureBox1 As New PictureBox With {.Dock = DockStyle.Fill}

    Public eObjColl As New List(Of PictureBox)      ' Einsatzobjekte auf der Karte
    Public zObj As ZeichnenClass                    ' aktuelle Zeichnung
    Public CenterZiel As Boolean = False            ' Karte folgt dem Einsatzziel
    ''' <summary>
    ''' X holds longitude and Y latitude, the reverse of the (N, E) argument order used by
    ''' CenterMapLatLon and KartenPunkt; it starts at HeimatPosition.
    ''' </summary>
    Private MapCenter As PointF = HeimatPosition    ' Kartenmitte, X = Länge, Y = Breite

    ' Statusverbindung zum AAF-Port des Servers (Server1, Ausweichserver Server2)
    Public WithEvents clStatus As New TCPClientAHK
    ''' <summary>
    ''' The first tick comes after 1 s so the connection starts soon after loading; the tick handler
    ''' then switches to 5 s.
    ''' </summary>
    Friend WithEvents TimerStatus As New Timer With {.Interval = 1000}
    ''' <summary>
    ''' Holds the unfinished text after the last CRLF of a received chunk until the rest of that
    ''' line arrives.
    ''' </summary>
    Private RecDataOffenStatus As String = ""
    ''' <summary>
    ''' Server (1 or 2) of the pending connect attempt; clStatus_Connected copies it into
    ''' ConnectedServer.
    ''' </summary>
    Private VerbindeServer As Integer = 0

    Public Sub New()
        Text = AppName
        Size = New Size(1000, 650)
        Menu1.Items.Add(New ToolStripMenuItem("Datei", Nothing, mniEDoku))
        Menu1.Items.Add(New ToolStripMenuItem("Fahrzeuge", Nothing, mniFzgUebersicht1, mniFzgEinsatz1, mniFzgEinsatz2, mniFzgEinsatz3, mniFzgEinsatz4))
        mnuKarte.Items.AddRange({mniKC_Einsatz, mniKC_Routenplanung, mniKC_ZeichenZeigen})
        lvwFzg.Columns.Add("Fahrzeug", 160)
        lvwFzg.Columns.Add("Status", 80)
        PictureBox1.BackgroundImage = My.Resources.LeerKachel
        PictureBox1.ContextMenuStrip = mnuKarte
        ' WinForms docks controls from the end of the Controls collection backwards, so Menu1
        ' takes the top edge first, then lblObjektInfo and btnCenterZiel stack below it, lvwFzg
        ' takes the right edge, and PictureBox1 fills what is left; changing this order changes
        ' the layout.
        Controls.AddRange({PictureBox1, lvwFzg, btnCenterZiel, lblObjektInfo, Menu1})
        MainMenuStrip = Menu1
    End Sub

    ''' <summary>Dieselbe Standardinstanz, die die Dateien auch direkt als FrmEDoku ansprechen.</summary>
    Public ReadOnly Property FrmEDoku As FrmEDoku
        Get
            Return My.Forms.FrmEDoku
        End Get
    End Property

    ''' <summary>
    ''' Order matters: the configuration must be read before OrteLaden (URLs), the status timer
    ''' (server addresses) and EDokuZeigen, whose Show runs FrmEDoku's Load with these settings.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        LoadConfig(FileNameConfig)
        OrteLaden()
        TimerStatus.Start()
        FzgTagUpdate()
        SetzeKontextMenuKarte()
        EDokuZeigen()
    End Sub

    ''' <summary>
    ''' FrmEDoku is closed first so its own closing work runs while this form still exists; the
    ''' timer is stopped before disconnecting so no tick reconnects afterwards.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If FrmEDoku.Visible Then FrmEDoku.Close()
        TimerStatus.Stop()
        clStatus.Disconnect()
    End Sub

#Region "Statusverbindung"

    ''' <summary>
    ''' Baut die fehlende Statusverbindung auf: zu Server 1, nach zwei vergeblichen Versuchen einmal
    ''' zu Server 2. Ohne eingetragenen Server keine Verbindung.
    ''' </summary>
    Private Sub TimerStatus_Tick(sender As Object, e As EventArgs) Handles TimerStatus.Tick
        TimerStatus.Interval = 5000
        If clStatus.IsConnected Then Exit Sub
        ' DisconnectCount counts ticks without a connection and is reset on connect; starting from
        ' 0, ticks 1 and 2 try server 1, tick 3 (count 3) tries server 2 and resets to 0, then the
        ' cycle repeats.
        DisconnectCount += 1
        ' Server 2 is only used when both its address and port are set; otherwise every tick goes
        ' to server 1, and with neither configured nothing is attempted.
        If DisconnectCount > 2 And Server2Adr <> "" And Server2Port > 0 Then
            DisconnectCount = 0
            VerbindeServer = 2
            clStatus.Connect(Server2Adr, Server2Port)
        ElseIf Server1Adr <> "" And Server1Port > 0 Then
            VerbindeServer = 1
            clStatus.Connect(Server1Adr, Server1Port)
        End If
    End Sub

    Private Sub clStatus_Connected(IP As String, Port As Integer) Handles clStatus.Connected
        ' A leftover fragment from an earlier connection is dropped so it is not glued to the
        ' first line of the new one.
        RecDataOffenStatus = ""
        DisconnectCount = 0
        ' ConnectedServer is read by FrmEDoku_Load to decide which server its own connection tries
        ' first.
        ConnectedServer = VerbindeServer
    End Sub

    Private Sub clStatus_Disconnected(Why As String) Handles clStatus.Disconnected
        ConnectedServer = 0
    End Sub

    ''' <summary>Zerlegt an CRLF, entschlüsselt jede Zeile mit AAFServerKey; verarbeitet werden nur :FZ: Zeilen.</summary>
    Private Sub clStatus_ReceivedData(Data As String) Handles clStatus.ReceivedData
        ' Example: leftover "AB" plus data "C" & vbCrLf & "DE" splits into "ABC" and "DE"; "ABC"
        ' is processed and "DE" is kept; if the data ends with CRLF the kept piece is empty.
        Dim Zeilen() As String = Split(RecDataOffenStatus & Data, vbCrLf)
        RecDataOffenStatus = Zeilen(UBound(Zeilen))
        For i As Integer = 0 To UBound(Zeilen) - 1
            ' Lines are decrypted one by one, so a line split across chunks is only decrypted once
            ' it is complete.
            Dim Zeile As String = Decrypt(Zeilen(i), AAFServerKey)
            If Zeile.StartsWith(":FZ:") Then ProcDataStatus(Zeile)
        Next
    End Sub

    ''' <summary>
    ''' Eine :FZ: Zeile: führt das Fahrzeug in FMScoll nach (neu mit seinem Funkrufnamen) und setzt
    ''' seine Statuszeit im offenen Einsatz.
    ''' </summary>
    Public Sub ProcDataStatus(ByVal T As String)
        ' Received data may arrive off the UI thread; Invoke re-runs this method on the UI thread
        ' before any form or collection is touched.
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of String)(AddressOf ProcDataStatus), T)
            Exit Sub
        End If
        ' Field 1 of the line is the vehicle key; a line without it is ignored.
        Dim FMS As String = GetElem(T, 1, Delimiter).Trim
        If FMS = "" Then Exit Sub
        ' FMScoll is keyed by that value, so each vehicle is added once, with the name from
        ' FzgFunkrufName.
        If Not FMScoll.Contains(FMS) Then FMScoll.Add(New FahrzeugClass With {.Funkrufname = FzgFunkrufName(FMS)}, FMS)
        ' The stored entry's String2FahrzeugClass reads the whole line; the status and status time
        ' of its result are passed to the operation form.
        Dim Fz As FahrzeugClass = CType(FMScoll(FMS), FahrzeugClass).String2FahrzeugClass(T, Delimiter)
        FrmEDoku.EinheitenSetzeStatus(FMS, Fz.Status, Fz.ZeitStatus)
    End Sub

#End Region

    ''' <summary>
    ''' Liest die Konfiguration: Zeilen KEY=Wert, "#" am Zeilenanfang ist Kommentar. Der Wert ist der
    ''' ganze Rest nach dem ersten "=" (Schlüssel dürfen "=" enthalten).
    ''' </summary>
    Public Sub LoadConfig(filename As String)
        ' Any read error is logged and settings read before the failing line keep their values.
        Try
            FileNameConfigFULL = Path.GetFullPath(filename)
            For Each c As String In File.ReadAllLines(filename, System.Text.Encoding.Default)
                ' Lines of two characters or fewer, lines without "=", and lines whose first
                ' character is "#" are skipped; a "#" after leading spaces does not count as a
                ' comment.
                If c.Length > 2 And c.Contains("=") And c.StartsWith("#") = False Then
                    ' Example: "SERVER1PORT = 5000" gives key "SERVER1PORT" and value "5000"; the
                    ' key ends at the first "=", so any further "=" stays in the value.
                    Dim Wert As String = c.Substring(c.IndexOf("=") + 1).Trim
                    ' Keys are trimmed and upper-cased, so case does not matter; unknown keys are
                    ' ignored and a repeated key keeps its last value.
                    Select Case c.Substring(0, c.IndexOf("=")).Trim.ToUpper
                        Case "EDSERVER1ADR" : EDServer1Adr = Wert
                        ' Val reads the leading number and gives 0 for non-numeric text, and a
                        ' port of 0 keeps that server out of the reconnect logic.
                        Case "EDSERVER1PORT" : EDServer1Port = CInt(Val(Wert))
                        Case "EDSERVER2ADR" : EDServer2Adr = Wert
                        Case "EDSERVER2PORT" : EDServer2Port = CInt(Val(Wert))
                        Case "EDUSERNAME" : EDUserName = Wert
                        Case "EDPASSWORT" : EDPasswort = Wert
                        Case "KRYPT" : edServerKey = Wert
                        Case "CHATUSERNAME" : ChatUserName = Wert
                        Case "EIGENEKENNUNG" : EigeneKennung = Wert
                        Case "EDDRUCKTITEL" : EDDruckTitel = Wert
                        Case "EDDRUCKNAME" : EDDruckName = Wert
                        Case "EDDRUCKADRESSE" : EDDruckAdresse = Wert
                        Case "IMAGELOGOFILE" : ImageLogoFile = Wert
                        Case "DRUCKERWEITERT" : DruckErweitert = CInt(Val(Wert))
                        Case "EDMELDUNGSOUND" : EDMeldungSound = Wert
                        Case "EDTERMINSOUND" : EDTerminSound = Wert
                        Case "EDKMPFLICHT" : EDKMPflicht = CInt(Val(Wert))
                        Case "EDEINSATZNRPFLICHT" : EDEinsatzNrPflicht = CInt(Val(Wert))
                        Case "EDVORGABENMELDUNGSTYP" : edVorgabenMeldungsTyp = Wert
                        Case "TOUCHMODE" : TouchMode = CInt(Val(Wert))
                        Case "CSVSEP" : CSVsep = Wert
                        Case "GOOGLEGEOCODEAPIKEY" : GoogleGeoCodeAPIKey = Wert
                        Case "GEOCODEURL" : GeoCodeURL = Wert
                        Case "WETTERURL" : WetterURL = Wert
                        Case "WETTERAPIKEY" : WetterAPIKey = Wert
                        Case "ADRWACHE" : AdrWache = Wert
                        Case "SERVER1ADR" : Server1Adr = Wert
                        Case "SERVER1PORT" : Server1Port = CInt(Val(Wert))
                        Case "SERVER2ADR" : Server2Adr = Wert
                        Case "SERVER2PORT" : Server2Port = CInt(Val(Wert))
                        Case "KRYPTSTATUS" : AAFServerKey = Wert
                        Case "URLORTE" : URLOrte = Wert
                        Case "URLORTSLISTE" : URLOrtsliste = Wert
                    End Select
                End If
            Next
        Catch ex As Exception
            ErrLogWrite("LoadConfig " & filename & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Lädt einmal beim Start die Orte (URLOrte, Zeilen Ort;N;E) und die Straßen (URLOrtsliste,
    ''' Zeilen Ort;Straße;Info;N;E, Zahlen mit "."). Ohne Eintrag oder bei Fehler bleiben sie leer.
    ''' </summary>
    Private Sub OrteLaden()
        ' Places and streets load in separate Try blocks, so a failure in one list leaves the
        ' other unaffected.
        Try
            Dim Zeilen() As String = OrtslisteLaden(URLOrte)
            ' Orte is a fixed-size array filled from index 0; extra lines are dropped and unused
            ' slots stay Nothing, which the place search in FrmEDoku treats as the end of the
            ' list.
            For i As Integer = 0 To Math.Min(UBound(Zeilen), UBound(Orte))
                Dim f() As String = Zeilen(i).Split(";"c)
                ' Val always reads "." as the decimal point whatever the culture; a line with
                ' fewer than three fields throws and ends the loop, keeping earlier entries.
                Orte(i) = New OrtClass With {.Ort = f(0).Trim, .OrtLC = LCase(f(0).Trim), .CoordN = Val(f(1)), .CoordE = Val(f(2))}
            Next
        Catch ex As Exception
            ErrLogWrite("OrteLaden " & URLOrte & ": " & ex.Message)
        End Try
        Try
            ' OrteStr is assigned only after ToArray has built the whole array, so one line with
            ' fewer than five fields leaves the previous OrteStr unchanged.
            OrteStr = OrtslisteLaden(URLOrtsliste).Select(Function(z) z.Split(";"c)).Select(Function(f) New OrtStrClass With {.Ort = f(0).Trim, .Strasse = f(1).Trim, .Info = f(2).Trim, .CoordN = Val(f(3)), .CoordE = Val(f(4))}).ToArray
        Catch ex As Exception
            ErrLogWrite("OrteLaden " & URLOrtsliste & ": " & ex.Message)
        End Try
    End Sub

    Private Function OrtslisteLaden(URL As String) As String()
        ' No URL configured means an empty list, so the loading loops do nothing.
        If URL = "" Then Return {}
        Using webClient As New CGWebClient() With {.Timeout = 3000, .Proxy = HTTPProxy, .Encoding = System.Text.Encoding.UTF8}
            ' Handles both CRLF and LF line ends and drops empty lines.
            Return webClient.DownloadString(URL).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    ''' <summary>
    ''' The map context menu entry opens the same window; Opacity is reset to fully visible on every
    ''' show.
    ''' </summary>
    Private Sub EDokuZeigen() Handles mniEDoku.Click, mniKC_Einsatz.Click
        FrmEDoku.Show()
        FrmEDoku.Opacity = 1
    End Sub

    Public Sub SetObjektInfo(ByVal s As String)
        ' Example: "Schule*Nord*" becomes "Schule Nord".
        lblObjektInfo.Text = s.Replace("*", " ").Trim
    End Sub

    ''' <summary>Kontextmenü der Karte nach aktuellem Einsatz und Ziel setzen.</summary>
    Public Sub SetzeKontextMenuKarte()
        mniKC_Einsatz.Text = If(EDAkt.Aktiv > 0, "Einsatz: " & EinsatzAkt.StichwortText & " - " & EinsatzAkt.Ort, "Einsatzdokumentation")
        ' Both coordinates must be nonzero for route planning to be offered.
        mniKC_Routenplanung.Enabled = EinsatzAkt.ZielN <> 0 And EinsatzAkt.ZielE <> 0
        mniKC_ZeichenZeigen.Enabled = EDAkt.Aktiv > 0
        ' Refreshing also re-centres the map on the target when following is switched on.
        PbRefresh()
    End Sub

    Private Sub mniKC_ZeichenZeigen_CheckedChanged(sender As Object, e As EventArgs) Handles mniKC_ZeichenZeigen.CheckedChanged
        For Each objP As PictureBox In eObjColl
            objP.Visible = mniKC_ZeichenZeigen.Checked
        Next
    End Sub

    Private Sub mniKC_Routenplanung_Click(sender As Object, e As EventArgs) Handles mniKC_Routenplanung.Click
        PbRefresh()
    End Sub

    Private Sub FzgUebersicht_Click(sender As Object, e As EventArgs) Handles mniFzgUebersicht1.Click
        FzgOffset = 0
        FzgTagUpdate()
    End Sub

    ''' <summary>Fahrzeugübersicht ab FzgOffset neu aufbauen.</summary>
    Public Sub FzgTagUpdate()
        ' At most 24 rows are built, from FzgOffset to FzgOffset+23, capped at UBound(Fzg);
        ' Nothing entries are skipped. Example: offset 0 with UBound 10 shows indexes 0 to 10.
        lvwFzg.Items.Clear()
        For i As Integer = FzgOffset To Math.Min(FzgOffset + 23, UBound(Fzg))
            If Fzg(i) IsNot Nothing Then lvwFzg.Items.Add(Fzg(i).Funkrufname).SubItems.Add(Fzg(i).Status.ToString)
        Next
    End Sub

    Private Sub btnCenterZiel_Click(sender As Object, e As EventArgs) Handles btnCenterZiel.Click
        ' The button works as a toggle; flat style and green colour show that the map follows the
        ' target.
        CenterZiel = Not CenterZiel
        btnCenterZiel.FlatStyle = If(CenterZiel, FlatStyle.Flat, FlatStyle.Standard)
        btnCenterZiel.BackColor = If(CenterZiel, Color.LightGreen, Color.FromKnownColor(KnownColor.Control))
        PbRefresh()
    End Sub

    Public Function GetCenterLatLon() As PointF
        Return MapCenter
    End Function

    Public Sub CenterMapLatLon(ByVal N As Single, ByVal E As Single, ByVal Neuzeichnen As Boolean)
        ' Stored as (E, N) to match MapCenter's X = longitude layout.
        MapCenter = New PointF(E, N)
        If Neuzeichnen Then PbRefresh()
    End Sub

    Public Sub PbRefresh()
        ' Following needs only a nonzero target latitude; the target then overrides any centre set
        ' by CenterMapLatLon.
        If CenterZiel And EinsatzAkt.ZielN <> 0 Then MapCenter = New PointF(CSng(EinsatzAkt.ZielE), CSng(EinsatzAkt.ZielN))
        PictureBox1.Invalidate()
    End Sub

    ''' <summary>Punkt in Bildkoordinaten (Mercator um die Kartenmitte, Maßstab nach KarteZoom).</summary>
    Private Function KartenPunkt(ByVal N As Double, ByVal E As Double) As PointF
        ' k is pixels per degree of longitude: 2^zoom tiles of 256 px span 360°. Example: zoom 10
        ' gives 1024*256/360 ≈ 728.2 px per degree.
        Dim k As Double = 2 ^ Val(KarteZoom) * 256 / 360
        ' Longitude scales by k; latitude is scaled by k / cos(centre latitude) and subtracted
        ' because screen Y grows downwards. Example: at 50° N, cos ≈ 0.643, so one degree of
        ' latitude is about 1133 px at zoom 10.
        Return New PointF(CSng(PictureBox1.Width / 2 + (E - MapCenter.X) * k), CSng(PictureBox1.Height / 2 - (N - MapCenter.Y) * k / Math.Cos(MapCenter.Y * Math.PI / 180)))
    End Function

    Private Sub PictureBox1_Paint(sender As Object, e As PaintEventArgs) Handles PictureBox1.Paint
        Dim g As Graphics = e.Graphics
        Dim pH As PointF = KartenPunkt(HeimatPosition.Y, HeimatPosition.X)
        g.FillEllipse(Brushes.Blue, pH.X - 5, pH.Y - 5, 10, 10)
        g.DrawString(MapCenter.Y.ToString("00.0000") & "° N  " & MapCenter.X.ToString("00.0000") & "° O", Font, Brushes.Black, 4, 4)
        ' Without a target only the home point and the centre coordinates are drawn.
        If EinsatzAkt.ZielN = 0 And EinsatzAkt.ZielE = 0 Then Exit Sub
        Dim pZ As PointF = KartenPunkt(EinsatzAkt.ZielN, EinsatzAkt.ZielE)
        If mniKC_Routenplanung.Checked Then
            g.DrawLine(Pens.Blue, pH, pZ)
            ' The distance label sits at the midpoint of the home-to-target line.
            g.DrawString(GISClass.Entfernung(HeimatPosition.Y, HeimatPosition.X, EinsatzAkt.ZielN, EinsatzAkt.ZielE).ToString("0.0") & " km", Font, Brushes.Blue, (pH.X + pZ.X) / 2, (pH.Y + pZ.Y) / 2)
        End If
        ' The 16×16 pin is placed with its bottom edge centred on the target point.
        g.DrawImage(My.Resources.Pin_rot, pZ.X - 8, pZ.Y - 16, 16, 16)
        g.DrawString(EinsatzAkt.StichwortText, Font, Brushes.Red, pZ.X + 8, pZ.Y - 16)
    End Sub

End Class
