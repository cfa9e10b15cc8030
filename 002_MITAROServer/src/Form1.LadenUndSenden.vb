' Starts the server window: it picks a working directory and configuration file, loads
' configuration and status data, applies license and demo limits, opens the client listeners and
' enables the timers for upstream and external connections. Stored incident files are reloaded
' from a folder at startup. The send routines push group lists and stored incident packets either
' to one client or to all clients filtered by groups. Incident packets come from the shared Paket
' array: PaketNr maps an incident ID to a row, and each row ends at its first Nothing entry. The
' load handler depends on order: the current directory is switched before the config is read, and
' the config must be loaded before ports, keys and timers are evaluated.
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Web.Script.Serialization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' The whole startup runs inside one Try, so an unexpected exception is logged through
    ''' ErrLogWrite and the form stays open with whatever was set up by then. Only a missing config
    ''' file or an unusable log folder end the process.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            StartTime = Now
            '5 Decoder vorbereiten
            TCgeraet(0) = New TETRAgeraetClass
            ' TCgeraet is filled at indexes 0 to 4, so it must be sized for at least five entries.
            TCgeraet(1) = New TETRAgeraetClass
            TCgeraet(2) = New TETRAgeraetClass
            TCgeraet(3) = New TETRAgeraetClass
            TCgeraet(4) = New TETRAgeraetClass

            'TLS1.1 und TLS1.2 aktivieren
            System.Net.ServicePointManager.SecurityProtocol = CType(0, SecurityProtocolType) Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

            ' The vendor is inferred from the lower-cased executable path. If both substrings
            ' appear, the second test wins. If neither appears, AppVendor keeps its prior value
            ' and no config name or AppName is set here.
            If Application.ExecutablePath.ToLower.Contains("v100") Then AppVendor = "MelveMex"
            If Application.ExecutablePath.ToLower.Contains("dravaza") Then AppVendor = "dravaZa"

            If AppVendor = "MelveMex" Then
                FileNameConfig = "MelveMex-Server.cfg"
                AppName = "MelveMex-Server"
                LogExtension = ".v100"
            End If
            If AppVendor = "dravaZa" Then
                FileNameConfig = "Server.cfg"
                AppName = "e:LION-Server"
            End If

            ' The window title shows major.minor.build; the revision number is left out.
            Me.Text = AppName & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build

            Dim cfgFile As String = ""

            Dim appdataDir As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Dim appdataDirFull As String = appdataDir & "\" & AppVendor & "\" 'ProgramData
            ' The default working directory is the current directory with a trailing separator;
            ' the checks below may replace it.
            WorkDir = My.Computer.FileSystem.CurrentDirectory & Path.DirectorySeparatorChar

            ' A marker file in the current directory moves WorkDir to the vendor folder under
            ' ProgramData.
            If My.Computer.FileSystem.FileExists("-USB.txt") Then
                WorkDir = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & Path.DirectorySeparatorChar & AppVendor & Path.DirectorySeparatorChar
            End If

            ' The other marker file, together with a config in the current directory, keeps the
            ' program directory. Otherwise ProgramData is used only if one of the config names
            ' exists there.
            If My.Computer.FileSystem.FileExists("_USB.txt") And My.Computer.FileSystem.FileExists(FileNameConfig) Then
                'Standalone gestartet. Immer Programm-Verzeichnis verwenden
                WorkDir = My.Computer.FileSystem.CurrentDirectory & Path.DirectorySeparatorChar
            Else
                If My.Computer.FileSystem.FileExists(appdataDirFull & "MITARO-Server.cfg") Then WorkDir = appdataDirFull
                If My.Computer.FileSystem.FileExists(appdataDirFull & "Server.cfg") Then WorkDir = appdataDirFull
                ' The checks run in order and the last match wins, so a vendor-specific config in
                ' ProgramData outranks "Server.cfg", which outranks "MITARO-Server.cfg".
                If My.Computer.FileSystem.FileExists(appdataDirFull & FileNameConfig) Then WorkDir = appdataDirFull
            End If

            ' Falls back to the current directory when the chosen folder does not exist, for
            ' example a vendor folder under ProgramData that was never created.
            If Not My.Computer.FileSystem.DirectoryExists(WorkDir) Then WorkDir = My.Computer.FileSystem.CurrentDirectory & Path.DirectorySeparatorChar

            ' The switch is removed from the lower-cased command line and the rest becomes
            ' Command2. Command2 is assigned only when the switch is present.
            If Command.ToLower.Contains("/nowarn") Then
                Command2 = Command.ToLower.Replace("/nowarn", "").Trim
                HideDemoMessage = True
            End If

            ' A non-empty remainder is taken as the config file name and resolved relative to
            ' WorkDir, because the current directory is switched first. Example: "/nowarn
            ' Test.cfg" gives "test.cfg" in lower case.
            If Command2.Trim <> "" Then
                FileNameConfig = Command2.Trim
                My.Computer.FileSystem.CurrentDirectory = WorkDir
                If My.Computer.FileSystem.FileExists(FileNameConfig) Then cfgFile = FileNameConfig
            Else

                'Workdir abstimmen
                If Not My.Computer.FileSystem.FileExists(WorkDir & FileNameConfig) Then
                    ' When the expected file is missing in WorkDir, generic names are tried, and
                    ' "Server.cfg" wins over "MITARO-Server.cfg" if both exist.
                    If My.Computer.FileSystem.FileExists(WorkDir & "MITARO-Server.cfg") Then FileNameConfig = "MITARO-Server.cfg"
                    If My.Computer.FileSystem.FileExists(WorkDir & "Server.cfg") Then FileNameConfig = "Server.cfg"
                End If

                ' The current directory moves to WorkDir only when the config is found there.
                ' Otherwise the name is looked up relative to the unchanged current directory.
                If My.Computer.FileSystem.FileExists(WorkDir & FileNameConfig) Then
                    cfgFile = FileNameConfig
                    My.Computer.FileSystem.CurrentDirectory = WorkDir
                Else
                    If My.Computer.FileSystem.FileExists(FileNameConfig) Then cfgFile = FileNameConfig
                End If
            End If

            ' cfgFile is still empty when no candidate was found, so the error is shown and End
            ' terminates the process.
            If Not My.Computer.FileSystem.FileExists(cfgFile) Or cfgFile = "" Then
                MessageBox.Show("Die Datei " & FileNameConfig & " konnte nicht gefunden werden. Bitte prüfen Sie die Konfiguration.", "Fehlende Datei", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

            FileNameConfigFull = cfgFile
            LoadConfig(cfgFile)

            If My.Computer.FileSystem.FileExists("FMS.csv") Then FileNameFMS = "FMS.csv"
            LoadFMS(FileNameFMS)

            ' A first-start date on the 31st in 1999 is treated as unset and replaced by the
            ' current time. Within 15 days of the first start, the demo runtime becomes 120
            ' minutes.
            If My.Settings.ProgrammErsterStart.Year = 1999 And My.Settings.ProgrammErsterStart.Day = 31 Then My.Settings.ProgrammErsterStart = Now
            If Math.Abs(Now.Subtract(My.Settings.ProgrammErsterStart).TotalDays) < 15 Then DemoRunTime = 120

            If LizenzKey = "<OLD_LICENSE_KEY>" Then LizenzKey = "<NEW_LICENSE_KEY>"
            ' An empty or blank key leaves Lic unchanged.
            If LizenzKey.Trim <> "" Then Lic.LizenzKey = LizenzKey

            ' Demo mode applies when ProgramID is outside 5 to 6 or the license is expired.
            ' MaxConnections below 1 also forces demo mode with a 10-minute runtime; this
            ' overrides the 120 minutes and the /nowarn flag set above.
            If Lic.ProgramID < 5 Or Lic.ProgramID > 6 Or Lic.Expired Then DemoMode = 1
            If Lic.MaxConnections < 1 Then
                Lic.Expired = True
                DemoMode = 1
                HideDemoMessage = False
                DemoRunTime = 10
            End If

            If DemoMode = 1 Then
                Me.Text = AppName & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & " [DEMO]"
                CheckLizenzUpdate()
            Else
                Me.Text = AppName & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & " [" & Lic.Name & "]"
                ' The update check also runs once the license is already past expiry, because the
                ' day difference is then negative and below 90.
                If Lic.Expiration.Subtract(Now).TotalDays < 90 Then CheckLizenzUpdate()
            End If

            If DemoMode = 1 And Not HideDemoMessage Then MessageBox.Show("Diese Test-Version von " & AppName & " beendet sich nach " & DemoRunTime.ToString & " Minuten automatisch.", AppName & " DEMO", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)

            'Netzwerkserver starten für Clients
            If AAFLocalPort > 0 AndAlso sAAF.Open = False Then sAAF.Listen(AAFLocalPort)
            ' Each listener opens only for a positive port and only if it is not already open.
            If LocalPort > 0 AndAlso s.Open = False Then s.Listen(LocalPort)

            ' The flag is cleared right after the upgrade, so the upgrade runs only once.
            If My.Settings.CallSettingsUpgrade Then
                My.Settings.Upgrade()
                My.Settings.CallSettingsUpgrade = False
            End If

            ' Settings are loaded first, then stored incidents from disk, then the list view is
            ' refreshed, then vehicle status is loaded.
            SettingsLoad()
            LadeEMSdaten()
            UpdateListView()
            LoadFzgStatus()

            ' TimerUpstreamConn serves three kinds of upstream connection, and any one configured
            ' target enables it.
            If UpstreamAAFServerMode > 0 And UpstreamAAFServerAddr.Trim <> "" Then
                TimerUpstreamConn.Enabled = True
                lblUpstream.Visible = True
                lblStatusUpstreamAAF.Visible = True
            End If
            If MasterServerAdr <> "" And MasterServerPort > 0 And MasterServerUserName <> "" Then
                TimerUpstreamConn.Enabled = True
                lblMaster.Visible = True
                lblMasterStatus.Visible = True
            End If
            If TCServerAdr <> "" And TCServerPort > 0 Then TimerUpstreamConn.Enabled = True

            If eDokuAutoFile.Trim <> "" Then TimerAutoFileCheck.Enabled = True
            If eDokuXMLDir.Trim <> "" Then TimerAutoFileCheck.Enabled = True
            If eMonitorURL.Trim <> "" Then
                TimerAutoFileCheck.Enabled = True
                lblEMonitor.Visible = True
                lblEMonitorStatus.Visible = True
            End If

            ' Keys longer than 20 characters enable polling and relabel the status field. When
            ' several sources apply, the last matching block sets the label.
            If FeuerSoftwareKey.Length > 20 Then
                TimerAutoFileCheck.Enabled = True
                lblEMonitor.Visible = True
                lblEMonitorStatus.Visible = True
                lblEMonitor.Text = "FSconct:"
            End If
            If DiveraAlarmKey.Length > 20 And (GetDiveraAlarm > 0 Or GetDiveraData > 0) Then
                TimerAutoFileCheck.Enabled = True
                lblEMonitor.Visible = True
                lblEMonitorStatus.Visible = True
                lblEMonitor.Text = "Divera:"
            End If
            ' An interval of zero or less disables polling, regardless of the sources enabled
            ' above.
            If XMLIntervall <= 0 Then TimerAutoFileCheck.Enabled = False

            'Prüfen ob Verzeichnis Logs vorhanden ist, falls nicht erstellen
            LogDirFull = My.Computer.FileSystem.CurrentDirectory & Path.DirectorySeparatorChar & LogDir & Path.DirectorySeparatorChar
            Try
                If Not My.Computer.FileSystem.DirectoryExists(LogDirFull) Then My.Computer.FileSystem.CreateDirectory(LogDirFull)
            Catch ex As Exception
                ErrLogWrite("Err: Konnte Verzeichnis für Logs nicht erstellen.")
                End
            End Try

            If HTTPServerPort.Trim <> "" Then StartHTTPServer(HTTPServerPort)
            If SSLServerPort > 0 Then StartSSLServer()

            ' The threshold here is 10 characters, not 20, so a key of 11 to 20 characters
            ' triggers this one startup fetch without enabling the timer.
            If FeuerSoftwareKey.Length > 10 Then GetFeuerSoftwareEinsatz()

            If SSLCLURL <> "" And SSLCLJWTURL <> "" Then
                ' The token is refreshed when it is empty or expires within the next day. The
                ' response is deserialized only if it contains both a "data" key and a "jwt" key.
                If SSLCLJWT = "" Or Now.AddDays(1) > SSLCLJWTexp Then 'refresh JWT
                    Dim ResultStr = GETHTTPstring(SSLCLJWTURL, 3000)
                    If ResultStr.Contains(Chr(34) & "data" & Chr(34)) And ResultStr.Contains(Chr(34) & "jwt" & Chr(34)) Then
                        Dim jss = New JavaScriptSerializer
                        Dim result = jss.Deserialize(Of Divera_result_JWT)(ResultStr)
                        If result.success Then UpdateJWTSSLcl(result.data.jwt)
                    End If
                End If

                ' A new TLS client is created and connected on port 443 when none exists or the
                ' existing one is disconnected.
                If SSLCl Is Nothing Or (SSLCl IsNot Nothing AndAlso Not SSLCl.IsConnected) Then
                    SSLCl = New TCPClientSSL
                    SSLCl.Connect(ModGlobals.SSLCLURL, 443)
                End If
            End If

        Catch ex As Exception
            ErrLogWrite("Form1_Load: " & ex.ToString)
        End Try

    End Sub

#Region "EMSdaten"

    ''' <summary>
    ''' Without an argument, the folder is "Einsätze" under the current directory, created if
    ''' missing. Only files whose names start with "20" are read, and only those modified within
    ''' MaxAlterPaket hours. newEinsatz is set for every matching file, including skipped old ones,
    ''' so the list refreshes whenever any match exists.
    ''' </summary>
    Private Sub LadeEMSdaten(Optional Verz As String = "")
        If Verz = "" Then Verz = My.Computer.FileSystem.CurrentDirectory & "\Einsätze\"
        If Not Verz.EndsWith("\") Then Verz = Verz & "\"
        If Not My.Computer.FileSystem.DirectoryExists(Verz) Then My.Computer.FileSystem.CreateDirectory(Verz)

        Dim di As New IO.DirectoryInfo(Verz)
        Dim aryFi As IO.FileInfo() = di.GetFiles("20*.mitaro")
        Dim fi As IO.FileInfo
        Dim newEinsatz As Boolean = False

        For Each fi In aryFi
            If Now.Subtract(fi.LastWriteTime).TotalHours < MaxAlterPaket Then LogRead(fi.FullName)
            ' DoEvents keeps the window responsive while many files are read.
            My.Application.DoEvents()
            newEinsatz = True
        Next

        ' The second pass reads files with the vendor-specific LogExtension using the same age
        ' limit.
        aryFi = di.GetFiles("20*" & LogExtension)
        For Each fi In aryFi
            If Now.Subtract(fi.LastWriteTime).TotalHours < MaxAlterPaket Then LogRead(fi.FullName)
            My.Application.DoEvents()
            newEinsatz = True
        Next

        If newEinsatz Then UpdateListView()
    End Sub

#End Region

#Region "Senden"

    ''' <summary>
    ''' For the group whose ID equals PriGr, builds one GRUPPEN message: timestamp, own ID, code
    ''' "07", "+", the group as ID and name, then every group listed in its Untergruppen. An empty
    ''' GruppenListe sends nothing.
    ''' </summary>
    Private Sub SendeGruppenToClient(ClID As String, PriGr As String)
        'Gruppenübertragen an Client
        Dim msg As String
        If GruppenListe.Count >= 1 Then
            msg = ""
            For Each GR As EDokuGruppenListeClass In GruppenListe
                If PriGr = GR.ID Then
                    msg = "GRUPPEN" & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "07" & Delimiter & "+" & Delimiter & GR.ID & Delimiter2 & GR.Name
                    ' Wrapping in "$" makes matches exact. Example: Untergruppen "A$B" becomes
                    ' "$A$B$", which matches A and B but not "AB". A "*" entry adds every group,
                    ' including the primary group itself.
                    Dim UntergruppenString As String = "$" & GR.Untergruppen & "$"
                    For i As Integer = 0 To GruppenListe.Count - 1
                        If UntergruppenString.Contains("$" & GruppenListe(i).ID & "$") Or UntergruppenString.Contains("$*$") Then msg = msg & Delimiter & GruppenListe(i).ID & Delimiter2 & GruppenListe(i).Name
                    Next

                    ' The message is encrypted with edServerKey and terminated by CR LF, as with
                    ' every single-client send here.
                    s.SendToClient_byIPPort(ClID, Encrypt(msg, edServerKey) & vbCrLf, True)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' EID is the text before the first Delimiter. The client receives code "90" lines with a fixed
    ''' timestamp, one for each other named client on the same incident, then the stored packets,
    ''' then the same "90" lines again.
    ''' </summary>
    Private Sub SendeEinsatzToClient(ClID As String, TT As String)
        'Komplette Einsatzdaten an Clients übertragen

        Dim EID As String = TT.Trim

        If TT.Contains(Delimiter) Then EID = TT.Split(Delimiter)(0)

        For Each CL As ClientClass In ClColl
            If CL.IPPort <> "" AndAlso CL.CLID <> ClID AndAlso CL.ChatName <> "" Then
                If EID = CL.EID Then
                    Dim msg As String = EID & Delimiter & "01.01.15 00:00:00" & Delimiter & CL.CLID & Delimiter & "90" & Delimiter & "+" & Delimiter & CL.ChatName & Delimiter2
                    s.SendToClient_byIPPort(ClID, Encrypt(msg, edServerKey) & vbCrLf, True)
                    Sleep(1)
                End If
            End If
        Next

        ' Packets are sent in row order and stop at the first Nothing entry. Sleep(1) spaces the
        ' sends out.
        Dim PKNr As Integer = PaketNr(EID)

        If Paket(PKNr, 0) IsNot Nothing Then
            For i As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                If Paket(PKNr, i) Is Nothing Then Exit For
                s.SendToClient_byIPPort(ClID, Encrypt(Paket(PKNr, i), edServerKey) & vbCrLf, True)
                My.Application.DoEvents()
                Sleep(1)
            Next
        End If

        For Each CL As ClientClass In ClColl
            If CL.IPPort <> "" AndAlso CL.CLID <> ClID AndAlso CL.ChatName <> "" Then
                If EID = CL.EID Then
                    Dim msg As String = EID & Delimiter & "01.01.15 00:00:00" & Delimiter & CL.CLID & Delimiter & "90" & Delimiter & "+" & Delimiter & CL.ChatName & Delimiter2
                    s.SendToClient_byIPPort(ClID, Encrypt(msg, edServerKey) & vbCrLf, True)
                    Sleep(1)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Broadcasts the stored packets of one incident through SendToAllClients as Sync messages,
    ''' filtered by the three group lists. The key is passed to SendToAllClients instead of calling
    ''' Encrypt here. Any exception is swallowed.
    ''' </summary>
    Private Sub SendeEinsatzToMasterClients(EIDx As String, GrPRI As String, GrRW As String, GrRO As String)
        Try
            Dim PKNr As Integer = PaketNr(EIDx)

            If Paket(PKNr, 0) IsNot Nothing Then
                For i As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                    If Paket(PKNr, i) IsNot Nothing Then
                        s.SendToAllClients(Paket(PKNr, i) & vbCrLf, GrPRI, GrRW, GrRO, edServerKey, 0, TCPsck.NetServer.MsgType.Sync)
                        Sleep(1)
                    Else
                        Exit For
                    End If

                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
