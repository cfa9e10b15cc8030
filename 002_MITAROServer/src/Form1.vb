' Handles the events of two WebSocket-style client links to a TETRAcontrol source, the plain TCCl
' and the TLS TCClS, inside the server form. When TCCl connects it sends an HTTP upgrade request,
' and a reply containing Sec-WebSocket-Accept sets WebSocketStarted. After that, received chunks
' are joined with the leftover buffer, split into frames, and their text is passed to
' ProcDataTETRAcontrol. On disconnect, radio slots 1 to 4 are reset and an encrypted ":KA:" status
' line goes to every client of sAAF. Every handler first re-invokes itself on the UI thread, so
' the buffers and TCgeraet are touched from one thread only.
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Globalization
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Timers.Timer
Imports System.Web.Script.Serialization

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1

	Inherits System.Windows.Forms.Form


	Public WithEvents MasterCl As New TCPClientAHK
	Public WithEvents TCCl As New TCPClientAHK
	Public WithEvents TCClS As New TCPClientSSL
	Public WithEvents SSLCl As New TCPClientSSL
	Public WithEvents SSLs As SecureTcpServer
	Public SSLsrvthread As Thread
    Dim MasterClConnectionStart As Date = "01.01.2000 00:00:00"
    Dim TCClConnectionStart As Date = "01.01.2000 00:00:00"
    Dim TCl As TcpClient
	Dim UpstrTCl As TcpClient
	Private WithEvents s As New TCPsck.NetServer
	Private WithEvents sAAF As New TCPsck.NetServer
	Private WithEvents WSS as new TCPSck.NetServer
    ''' <summary>
    ''' Each RecDataOffen field holds the unparsed tail of one connection, such as a frame cut off
    ''' mid-chunk, and is put in front of the next received chunk.
    ''' </summary>
    Dim RecDataOffen As string = ""
	Dim RecDataOffenMasterCl As String = ""
    Dim RecDataOffenTCCl As String = ""
    Dim RecDataOffenTCClS As String = ""
    Dim RecDataOffenSSLCl As String = ""
	Dim TClReceive As String = ""
	Dim UpstrTClReceive As String = ""
	Dim DataCl() As Byte
	Dim UpstrDataCl() As Byte
	Dim Lic As New LicenseClass
	Dim TimeCheck As DateTime = Now
	Dim Command2 As String = Command()
	Dim HideDemoMessage As Boolean = False
	Dim CookieJar as New CookieCollection
	Dim UpstreamAAFcount as Integer = 0
    Dim MasterServerCount as Integer = 0
    Dim ConnectedClients As String = "#"
	Dim FeuerSoftwareCheckTS as Date = "01.01.2018"
	Dim DiveraEinsatzCheckTS as Date = "01.01.2018"
	Dim DiveraDataCheckTS as Date = "01.01.2018"
	#Region " SERVER Windows Form Designer generated code "

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

	End Sub

#End Region


    Private Sub RecDataTC(ByVal Data As String) Handles TCCl.ReceivedData

        ' Events can be raised off the UI thread; the handler then calls itself again through
        ' Invoke and does its work only on the UI thread.
        If Me.InvokeRequired Then
            Dim d As New delRecDataTC(AddressOf RecDataTC)
            Me.Invoke(d, New Object() {Data})
        Else
            ' The leftover is taken over and cleared, so a chunk that is not parsed below is
            ' dropped rather than kept.
            Data = RecDataOffenTCCl & Data
            RecDataOffenTCCl = ""
            If Data.Contains("Sec-WebSocket-Accept:") Then
                TCCl.WebSocketStarted = True
            Else
                ' Before the handshake reply has arrived, any other data is discarded.
                If TCCl.WebSocketStarted Then
					Dim WSSMsg As WSSMsgClass
					Dim Length as Integer = data.Length
                    ' Each pass parses one WebSocket frame from the front of the buffer. A frame
                    ' that is not type -1 is cut off, and unless it is type 2 its text is handed to
                    ' ProcDataTETRAcontrol. The loop stops once the parsed frame covers the whole
                    ' remaining buffer.
                    Do
                        WSSMsg = New WSSMsgClass(Data)
                        Length = Data.Length
                        If WSSMsg.Type <> -1 Then
                            Data = Data.Substring(WSSMsg.PacketLen)
                            If WSSMsg.Type <> 2 Then Call ProcDataTETRAcontrol(WSSMsg.Text)
                        End If
                    Loop Until WSSMsg.PacketLen >= Length
                    ' Whatever the loop could not consume waits here for the next chunk.
                    RecDataOffenTCCl = Data
                    ' For example, a 3300-character remainder is cleared and the next chunk is
                    ' parsed on its own.
                    If RecDataOffenTCCl.Length > 3200 Then RecDataOffenTCCl = ""
                End If
            End If
        End If
    End Sub

    Private Sub ClientDisConnectedTC(ByVal Why As String) Handles TCCl.Disconnected

        If Me.InvokeRequired Then
            Dim d As New delClientDisConnectedTC(AddressOf ClientDisConnectedTC)
            Me.Invoke(d, New Object() {Why})
        Else
            ' Losing the link invalidates all four radio slots.
            TCgeraet(1) = New TETRAgeraetClass
            TCgeraet(2) = New TETRAgeraetClass
            TCgeraet(3) = New TETRAgeraetClass
            TCgeraet(4) = New TETRAgeraetClass
            ' The status is broadcast only when an AAF port is configured and at least one client
            ' is connected.
            If (AAFLocalPort > 0) AndAlso (sAAF.ClientCount > 0) Then
                Try
                    Dim ClientList As String = ""
                    For Radio As Integer = 1 To 4
                        ' Only slots with Idx above zero are listed, each preceded by Delimiter.
                        If TCgeraet(radio).Idx > 0 Then ClientList &= Delimiter & TCgeraet(radio).ToString
                    Next
                    ' The line is ":KA:", Delimiter, the current time in German format (dd.MM.yyyy
                    ' HH:mm:ss), the slot list and CRLF, encrypted with AAFServerKey; send errors
                    ' are ignored.
                    sAAF.SendToAllClients(Encrypt(":KA:" & Delimiter & Now.ToString(New CultureInfo("de-DE")) & ClientList & vbCrLf, AAFServerKey))
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub


	Private Sub ClientConnectedTC(ByVal IP As String, ByVal Port As Integer) Handles TCCl.Connected

        If Me.InvokeRequired Then
            Dim d As New delClientConnectedTC(AddressOf ClientConnectedTC)
            Me.Invoke(d, New Object() {IP, Port})
        Else
            Try
                Dim Url As String = "/live.json"
                ' Credentials go into the query only if both are set and the key is shorter than
                ' 10 characters; with an empty key and user and password set, the URL becomes
                ' /live.json?user=...&pw=....
                If (TCServerUserName <> "") And (TCServerPasswort <> "") And (TCServerKey.Length < 10) Then
                    Url = "/live.json?user=" & TCServerUserName & "&pw=" & TCServerPasswort
                End If

                Dim connHost As String = "GET " & Url & " HTTP/1.1" & vbCrLf &
                                         "User-Agent: e:LION Server v" & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Build.ToString & vbCrLf
                ' A non-empty key is also sent as a UserKey cookie, so a key of 10 or more
                ' characters replaces the query credentials.
                If TCServerKey <> "" Then
                    connHost &= "Cookie: UserKey=" & TCServerKey & vbCrLf
                End If
                ' The upgrade headers ask for WebSocket version 13; the empty line ends the
                ' request and the server's reply then sets WebSocketStarted in RecDataTC.
                connHost &= "Sec-WebSocket-Version: 13" & vbCrLf &
                            "Sec-WebSocket-Key: 9NjxsMu8zUgv+vz8QjJXaQ==" & vbCrLf &
                            "Connection: keep-alive, Upgrade" & vbCrLf &
                            "Upgrade: websocket" & vbCrLf & vbCrLf
                ' The link can drop before this point; in that case nothing is sent.
                If TCCl.IsConnected Then TCCl.SendData(connHost)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub RecDataTCS(ByVal Data As string) Handles TCClS.ReceivedData
        if me.InvokeRequired then
            dim d as new delRecDataTCS(addressof RecDataTCS)
            ' Once the form is disposed, late events from the TLS client are dropped instead of
            ' invoked.
            if not Me.IsDisposed then
                me.Invoke(d,new object() {Data})
            End If
        Else
            Data = RecDataOffenTCClS & Data
            RecDataOffenTCClS = ""
            If Data.Contains("Sec-WebSocket-Accept:") Then
                TCClS.WebSocketStarted = True
            Else
                If TCClS.WebSocketStarted Then
					Dim WSSMsg As WSSMsgClass
					Dim Length as Integer = data.Length
                    Do
                        WSSMsg = New WSSMsgClass(Data)
                        Length = Data.Length
                        If WSSMsg.Type <> -1 Then
                            Data = Data.Substring(WSSMsg.PacketLen)
                            If WSSMsg.Type <> 2 Then Call ProcDataTETRAcontrol(WSSMsg.Text)
                        End If
                    Loop Until WSSMsg.PacketLen >= Length

                    RecDataOffenTCClS = Data
                    ' The TLS link allows a remainder ten times larger than the plain one, 32000
                    ' characters, before discarding it.
                    if RecDataOffenTCClS.Length > 32000 then RecDataOffenTCClS = ""
                End If
            End If
        End If
    End Sub
    
    Private Sub ClientDisConnectedTCS(ByVal Why As String) Handles TCClS.Disconnected

	    If Me.InvokeRequired Then
		    Dim d As New delClientDisConnectedTCS(AddressOf ClientDisConnectedTCS)
		    ' Same disposal guard as RecDataTCS.
		    If not Me.IsDisposed then me.Invoke(d, New Object() {Why})
	    Else
            ' The outer Try also catches failures in resetting the slots, which the plain-link
            ' handler does not guard.
            Try
                TCgeraet(1) = New TETRAgeraetClass
                TCgeraet(2) = New TETRAgeraetClass
                TCgeraet(3) = New TETRAgeraetClass
                TCgeraet(4) = New TETRAgeraetClass
                If (AAFLocalPort > 0) AndAlso (sAAF.ClientCount > 0) Then
                    Try
                        Dim ClientList As String = ""
                        For Radio As Integer = 1 To 4
                            If TCgeraet(radio).Idx > 0 Then ClientList &= Delimiter & TCgeraet(radio).ToString
                        Next
                        sAAF.SendToAllClients(Encrypt(":KA:" & Delimiter & Now.ToString(New CultureInfo("de-DE")) & ClientList & vbCrLf, AAFServerKey))
                    Catch ex As Exception

                    End Try
                End If
            Catch ex as Exception
            
            End Try
	    End If
    End Sub

End Class
