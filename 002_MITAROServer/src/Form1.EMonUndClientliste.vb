' Turns delimited eMON packets into per-incident state and keeps the list of connected clients.
' ProcDataEMon and ProcDataEMonFzg share one 2-D Paket array, whose row is chosen by PaketNr of
' field 0; they store each new packet in the first free slot of that row and reject repeats.
' ProcDataEMon also writes incident fields into EListe and raises the EinsatzListeAktualisiert and
' UpdateListViewNeeded flags. LogRead and LogReadWrite replay log files line by line, and
' LogReadWrite also re-logs and forwards each line. The client methods all search ClColl by
' IPPort; ClSetAuthorized only changes entries that already exist, so ClListeUpdate must have
' added the client first.
Imports System.IO
Imports System.Text
Imports System.Media
Imports System.Linq

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "General Functions"
    ''' <summary>
    ''' Fields are field 0 = EID, field 3 = command and field 5 = value, so at least six fields are
    ''' needed. The result is 0 for a short or failing packet, the command itself for commands below
    ''' 10, -1 for a duplicate and otherwise the command. Commands 40 to 100 (except 51) and 200 or
    ''' more are returned but not stored. For example "E1;t;c;12;x;Main" gives 12 and sets Strasse
    ''' of E1, unless a packet with value "Main" is already stored for E1.
    ''' </summary>
    Private Function ProcDataEMon(T As String, Optional SOURCE As String = "") As Integer
        'Nur für eMON-Einsätze
        'Kontrollieren ob Paket bereits eingetragen ist, Paket in Liste eintragen, Einsatzliste updaten!!!
        Dim Antwort As Integer = 0
        Dim Cmd As Integer = 0
        Dim EID As String = ""
        Dim i As Integer
        Dim sChar() As String = Split(T, Delimiter)
        If sChar(0) Is Nothing OrElse UBound(sChar) < 5 Then Return Antwort
        Try
            EID = sChar(0)
            Dim PN As Integer = PaketNr(EID)
            Dim EN As Integer = EListeNr(EID)
            ' Val reads the leading number only, so "12abc" gives 12 and a non-numeric field gives
            ' 0, which returns at once below.
            Cmd = Val(sChar(3))
            If Cmd < 10 Then Return Cmd  '0 - 9 reserviert für Heartbeats
            Antwort = Cmd
            'Paket in die bekannte Paketliste eintragen
            If Cmd < 40 Or (Cmd > 100 And Cmd < 200) Then
                ' The scan stops at the first free slot, where Nothing or "" both count as free.
                ' If the row has no free slot, the packet is not stored, but the EListe update
                ' below still runs.
                For i = LBound(Paket, 2) To UBound(Paket, 2)
                    If Paket(PN, i) IsNot Nothing AndAlso Paket(PN, i) <> "" Then
                        'Paketeinträge prüfen, falls ein Paket gleich ist, verwerfen..
                        If Paket(PN, i) = T Then
                            Return -1
                        Else
                            'Paket ist neu, daher prüfen ob dieser Wert schon vorhanden ist!
                            Dim Ch() As String = Split(Paket(PN, i), Delimiter)
                            ' For commands 11 to 15 and 27, a stored packet blocks the new one
                            ' when its field 5 equals the new value, whatever command it holds.
                            ' For all other commands, any stored packet with the same command
                            ' blocks it, so for example command 10 is kept only once per EID.
                            If ((Cmd >= 11 And Cmd <= 15) Or Cmd = 27) And UBound(Ch) > 2 Then
                                If UBound(Ch) > 4 AndAlso Ch(5) = sChar(5) Then
                                    'Zusatzinfo unter gleichem Kommando kann nicht überschrieben werden..
                                    Return -1
                                End If
                            Else
                                If UBound(Ch) > 2 AndAlso Ch(3) = sChar(3) Then
                                    'Kommando ist gleich, verwerfen
                                    Return -1
                                End If
                            End If
                        End If
                    Else
                        Paket(PN, i) = T
                        Exit For
                    End If
                Next
                'Einsatz-Eigenschaft in Liste updaten.
                If Cmd >= 10 And Cmd <= 20 Or Cmd = 111 Then
                    If EListe(EN) Is Nothing Then
                        EListe(EN) = New EDokuListeClass
                    End If
                    EListe(EN).EID = EID
                    If Cmd = 10 Then EListe(EN).EinsatzNr = sChar(5)
                    If Cmd = 11 Then EListe(EN).Ort = sChar(5)
                    If Cmd = 12 Then EListe(EN).Strasse = sChar(5)
                    If Cmd = 13 Then EListe(EN).Hausnummer = sChar(5)
                    If Cmd = 14 Then EListe(EN).Text = sChar(5)
                    If Cmd = 15 Then EListe(EN).StichwortText = sChar(5)
                    ' A date that de-DE parsing rejects throws into the Catch, which returns 0. By
                    ' then the packet is already in Paket.
                    If Cmd = 16 Then EListe(EN).ZeitBeginn = DateTime.Parse(sChar(5), New System.Globalization.CultureInfo("de-DE"))
                    If Cmd = 17 Then EListe(EN).ZeitEnde = DateTime.Parse(sChar(5), New System.Globalization.CultureInfo("de-DE"))
                    ' The value for command 111 holds primary group, read-write groups and,
                    ' optionally, read-only groups, separated by Delimiter2. With only two parts,
                    ' GruppenRO keeps its old value.
                    If Cmd = 111 And sChar(5).Contains(Delimiter2) Then
                        Dim SC() As String = Split(sChar(5), Delimiter2)
                        EListe(EN).GruppePri = SC(0)
                        EListe(EN).GruppenRW = SC(1)
                        If UBound(SC) > 1 Then
                            EListe(EN).GruppenRO = SC(2)
                        End If
                    End If
                    ' An empty SOURCE leaves the stored source as it was. Only "DIVERA" sets
                    ' DiveraAlarmSent.
                    If SOURCE <> "" Then EListe(EN).SOURCE = SOURCE
                    If SOURCE = "DIVERA" Then EListe(EN).DiveraAlarmSent = 1
                    EinsatzListeAktualisiert = 1
                    UpdateListViewNeeded = 1
                    EListe(EN).ZeitUpdate = Now
                    EListe(EN).MasterSlaveSync = 1
                End If
            ElseIf Cmd = 51 Then
                For i = LBound(Paket, 2) To UBound(Paket, 2)
                    'Paketeinträge prüfen, falls ein Paket gleich ist, verwerfen..
                    If Paket(PN, i) = T Then
                        'Paket schon vorhanden
                        Return -1
                    ElseIf Paket(PN, i) Is Nothing Then
                        'Nichts vorhanden, daher ersten freien Eintrag verwenden..
                        Paket(PN, i) = T
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            'Ungültige Nachricht!
            Return 0
        End Try
        Return Antwort

    End Function
    ''' <summary>
    ''' Handles only command 42 (vehicle times). It returns "" for an invalid packet, another
    ''' command, an exact repeat or a full row. It returns T unchanged when T is stored in a free
    ''' slot. When a stored 42 packet names the same vehicle, it returns a merged packet built from
    ''' the stored one, with its gaps filled from T; that merged packet is not written back into
    ''' Paket.
    ''' </summary>
    Private Function ProcDataEMonFzg(T As String) As String
        'Für Fahrzeugzeiten von eMON, daher Kombinieren...
        Dim sChar() As String = Split(T, Delimiter)
        If sChar(0) Is Nothing Then Return ""
        If UBound(sChar) < 5 Then Return ""
        Try
            Dim PN As Integer = PaketNr(sChar(0))
            Dim Cmd As Integer = Val(sChar(3))
            If Not Cmd = 42 Then Return ""
            'Paket in die bekannte Paketliste eintragen
            If Cmd = 42 Then
                For i = LBound(Paket, 2) To UBound(Paket, 2)
                    If Paket(PN, i) IsNot Nothing AndAlso Paket(PN, i) <> "" Then
                        'Paketeinträge prüfen, falls ein Paket gleich ist, verwerfen..
                        If Paket(PN, i) = T Then
                            Return ""
                        Else
                            'Paket ist neu, daher prüfen ob dieser Wert schon vorhanden ist!
                            Dim Ch() As String = Split(Paket(PN, i), Delimiter)
                            If UBound(Ch) > 4 AndAlso Ch(3) = sChar(3) Then
                                'Fahrzeugname ist gleich 
                                Dim sCharN() As String = Split(sChar(5), Delimiter2)
                                Dim ChN() As String = Split(Ch(5), Delimiter2)
                                ' The new packet needs at least 12 subfields and the stored one at
                                ' least 10, or the scan moves on to the next slot. If none
                                ' matches, T ends up in the first free slot.
                                If sCharN(0) = ChN(0) And UBound(sCharN) > 10 And UBound(ChN) > 8 Then
                                    Dim F As New EDokuFahrzeugClass
                                    F.Name = ChN(0)
                                    F.Staerke = ChN(1)
                                    F.Abschnitt = ChN(2)
                                    F.FMS = ChN(3)
                                    F.Info = ChN(4)
                                    F.Km = ChN(5)
                                    F.DateTimeS1 = XDate(ChN(8))
                                    F.DateTimeS2 = XDate(ChN(9))
                                    F.DateTimeS3 = XDate(ChN(6))
                                    F.DateTimeS4 = XDate(ChN(7))
                                    If UBound(ChN) >= 10 Then F.DateTimeS7 = XDate(ChN(10))
                                    If UBound(ChN) >= 11 Then F.DateTimeS8 = XDate(ChN(11))
                                    ' Subfields 12 and 13 are read only together, and 14 and 15
                                    ' only when 12 and 13 exist, so a stored list of 13 subfields
                                    ' sets neither of them.
                                    If UBound(ChN) >= 13 Then
                                        F.DateTimeZugeteilt = XDate(ChN(12))
                                        F.DateTimeUebermittelt = XDate(ChN(13))
                                        If UBound(ChN) >= 14 Then F.AGT = ChN(14)
                                        If UBound(ChN) >= 15 Then F.DateTimeS6 = XDate(ChN(15))
                                    End If


                                    'Bestehenden Eintrag updaten, andere Zeiten übertragen...
                                    If sCharN(6) <> "" And ChN(6) = "" Then F.DateTimeS3 = XDate(sCharN(6))
                                    If sCharN(7) <> "" And ChN(7) = "" Then F.DateTimeS4 = XDate(sCharN(7))
                                    ' A new S1 (and, on the next line, S2) is taken only when the
                                    ' stored one is empty, it is later than both S3 and S4 as
                                    ' filled just above, and at least one of those two has a year
                                    ' after 2010.
                                    If sCharN(8) <> "" And ChN(8) = "" And XDate(sCharN(8)) > F.DateTimeS3 And XDate(sCharN(8)) > F.DateTimeS4 And (F.DateTimeS3.Year > 2010 Or F.DateTimeS4.Year > 2010) Then F.DateTimeS1 = XDate(sCharN(8))
                                    If sCharN(9) <> "" And ChN(9) = "" And XDate(sCharN(9)) > F.DateTimeS3 And XDate(sCharN(9)) > F.DateTimeS4 And (F.DateTimeS3.Year > 2010 Or F.DateTimeS4.Year > 2010) Then F.DateTimeS2 = XDate(sCharN(9))
                                    If F.Staerke = "" Then F.Staerke = sCharN(1)
                                    If F.Abschnitt = "" Then F.Abschnitt = sCharN(2)
                                    If F.FMS = "" Then F.FMS = sCharN(3)
                                    If F.Info = "" Then F.Info = sCharN(4)
                                    If F.Km = "" Then F.Km = sCharN(5)
                                    ' The rebuilt packet keeps fields 0 to 2 of the incoming
                                    ' packet, sets command 42 and "&" as field 4, and uses
                                    ' F.ToString as the value field.
                                    Return sChar(0) + Delimiter + sChar(1) + Delimiter + sChar(2) + Delimiter + "42" + Delimiter + "&" + Delimiter + F.ToString
                                End If
                            End If
                        End If
                    Else
                        Paket(PN, i) = T
                        Return T
                    End If
                Next
            End If
        Catch ex As Exception
            'Ungültige Nachricht!
            Return ""
        End Try
        Return ""

    End Function
    ''' <summary>
    ''' Every line longer than 8 characters that contains Delimiter is passed to ProcData with fixed
    ''' arguments. Lines are read with the system default encoding and are passed through Decrypt
    ''' with LogKey when the lower-cased file name contains LogExtension.
    ''' </summary>
    Public Sub LogRead(Filename As String, Optional DoUpdate As Boolean = True)
        Dim LReader As StreamReader
        Dim ActLine As String = ""
        Dim CryptLog As Boolean = False
        If Filename.ToLower.Contains(LogExtension) Then CryptLog = True
        Try
            ' If opening or decrypting throws, reading stops quietly; lines already processed stay
            ' applied, and UpdateListView is skipped.
            LReader = New StreamReader(Filename, System.Text.Encoding.Default)
            'Verschlüsseltes Log lesen
            Do While Not LReader.EndOfStream
                ActLine = LReader.ReadLine
                If CryptLog Then ActLine = Decrypt(ActLine, LogKey)
                If ActLine.Length > 8 And ActLine.Contains(Delimiter.ToString) Then ProcData(ActLine, True, "", "", "", False, "")
            Loop
            LReader.Close()
            If DoUpdate Then UpdateListView()
        Catch ex As Exception
            If LReader IsNot Nothing Then LReader.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Replays a log like LogRead, but each line that is accepted is also written with LogWrite,
    ''' sent to the master when it is connected, and sent to this server's clients using the
    ''' eDokuAutoFileGr groups. Unlike LogRead, errors are recorded through ErrLogWrite.
    ''' </summary>
    Public Sub LogReadWrite(Filename As String)
        Dim LReader As StreamReader
        Dim ActLine As String = ""
        Dim CryptLog As Boolean = False
        If Filename.ToLower.Contains(LogExtension) Then CryptLog = True
        Try
            LReader = New StreamReader(Filename, System.Text.Encoding.Default)
            'Verschlüsseltes Log lesen
            Do While Not LReader.EndOfStream
                ActLine = LReader.ReadLine
                If CryptLog Then ActLine = Decrypt(ActLine, LogKey)
                If ActLine.Length > 8 And ActLine.Contains(Delimiter.ToString) Then

                    Dim EN As Integer
                    ' Only "AutoEinsatz" files are checked for 42 as a whole field, and such lines
                    ' go through the vehicle merge. EN is then set to 42 by hand, because
                    ' ProcDataEMonFzg returns a packet rather than a command.
                    If Filename.Contains("AutoEinsatz") AndAlso ActLine.Contains(Delimiter + "42" + Delimiter) Then
                        ActLine = ProcDataEMonFzg(ActLine)
                        EN = 42
                    Else
                        EN = ProcData(ActLine, True, eDokuAutoFileGrPri, eDokuAutoFileGrRW, eDokuAutoFileGrRO, False, "")
                    End If
                    ' An empty result means ProcDataEMonFzg rejected the line, for example as a
                    ' repeat, so nothing is logged or sent.
                    If Not ActLine = "" Then
                        LogWrite(ActLine, "")

                        ' Results 51 and 42 are also broadcast through the other SendToAllClients
                        ' overload, with a line ending added if it is missing.
                        If EN = 51 Or EN = 42 Then
                            If Not ActLine.EndsWith(vbCrLf) Then ActLine = ActLine + vbCrLf
                            s.SendToAllClients(ActLine, True, edServerKey)
                        End If
                        If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then
                            MasterCl.SendData(Encrypt(ActLine, MasterServerKey))
                        End If
                        'Auch an eigene Clients senden!
                        s.SendToAllClients(ActLine + vbCrLf, eDokuAutoFileGrPri, eDokuAutoFileGrRW, eDokuAutoFileGrRO, edServerKey, 0, TCPsck.NetServer.MsgType.Data)
                    End If
                End If
            Loop
            LReader.Close()
            UpdateListView()
        Catch ex As Exception
            ErrLogWrite("LogReadWrite: " + ex.ToString)
            If LReader IsNot Nothing Then LReader.Close()
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Despite its name, CLID is compared with IPPort. The first match wins, and "" is returned for
    ''' an empty or unknown value.
    ''' </summary>
    Public Function GetClientUsername(CLID As String) As String
        If CLID = "" Then Return ""
        For Each CL In ClColl
            If CL.IPPort = CLID Then Return CL.Username
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Only entries where both IPPort and CLID match are changed. The result is True when at least
    ''' one chat name actually changed, so the caller can tell a rename from a repeat.
    ''' </summary>
    Public Function ClListeUpdateChatName(IPPort As String, CLID As String, ChatName As String) As Boolean
        Dim Updated As Boolean = False
        Try
            For i = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort AndAlso ClColl(i).CLID = CLID Then
                    'Exisiterender Client
                    If ClColl(i).ChatName <> ChatName Then Updated = True
                    ClColl(i).ChatName = ChatName
                    ClColl(i).TimeUpdate = Now
                End If
            Next
        Catch ex As Exception
        End Try
        Return Updated
    End Function
    ''' <summary>
    ''' A value of 1 or less is replaced by MaxAlterPaket before it is stored, for example 0 becomes
    ''' MaxAlterPaket.
    ''' </summary>
    Public Sub ClListeUpdateMaxAlter(IPPort As String, MaxAlter As Integer)
        Try
            For i = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort Then
                    'Exisiterender Client
                    If MaxAlter <= 1 Then MaxAlter = MaxAlterPaket
                    ClColl(i).MaxAlterED = MaxAlter
                    ClColl(i).TimeUpdate = Now
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' An EID of "-" logs the client out: its entry is removed, and a command-90 packet is sent to
    ''' every remaining client that has the old EID. Any other EID updates the existing entry; CLID
    ''' and Username change only when they are non-empty. If several entries share the IPPort, the
    ''' last one is removed and its data builds the message.
    ''' </summary>
    Public Sub ClListeUpdate(IPPort As String, CLID As String, EID As String, Optional Username As String = "")
        Try
            Dim RemIdx As Integer = -1
            Dim UserFound As Boolean = False
            Dim DelMsg As String = ""
            Dim SendDiskret As String = "xxx"

            For i = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort Then
                    'Exisiterender Client
                    RemIdx = i
                    UserFound = True
                    'SERVER_LOGOUT_USER
                    If EID = "-" Then
                        ' The logout packet follows the usual field layout: old EID, a timestamp
                        ' with a two-digit year, CLID, command 90, "-" and the chat name ended by
                        ' Delimiter2.
                        DelMsg = ClColl(i).EID + Delimiter + Now.ToString("dd.MM.yy HH:mm:ss") + Delimiter + ClColl(i).CLID + Delimiter + "90" + Delimiter + "-" + Delimiter + ClColl(i).ChatName + Delimiter2
                        ' SendDiskret starts as "xxx" and becomes the leaving client's EID only on
                        ' logout, so that only clients of the same incident are told.
                        SendDiskret = ClColl(i).EID
                    End If
                    ClColl(i).EID = EID
                    If Not CLID = "" Then ClColl(i).CLID = CLID
                    If Not Username = "" Then ClColl(i).Username = Username
                    ClColl(i).TimeUpdate = Now
                End If
            Next
            If EID = "-" AndAlso RemIdx > -1 Then
                ClColl.RemoveAt(RemIdx)
                'Senden wenn responsible
                If DelMsg <> "" And ClColl.Count > 0 Then
                    For i = 0 To ClColl.Count - 1
                        If ClColl(i).EID = SendDiskret Then
                            s.SendToClient_byIPPort(ClColl(i).IPPort, Encrypt(DelMsg, edServerKey) + vbCrLf, True)
                        End If
                    Next
                End If
            End If
            ' An unknown IPPort is added with AuthLevel 0, but not when it is leaving (EID "-").
            If Not UserFound And EID <> "-" Then
                'Neu eintragen!
                Dim C As New ClientClass
                C.IPPort = IPPort
                C.EID = EID
                C.CLID = CLID
                C.AuthLevel = 0
                C.Username = Username
                ClColl.Add(C)
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Only the first entry with the IPPort is changed. An unknown IPPort is ignored, not added.
    ''' </summary>
    Public Sub ClSetAuthorized(IPPort As String, AuthLevel As Integer)
        Try
            For i = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort Then
                    ClColl(i).AuthLevel = AuthLevel
                    Exit For
                End If
            Next
        Catch er As Exception
        End Try
    End Sub
    Public Sub ClSetAuthorized(IPPort As String, AuthLevel As Integer, Username As String)
        Try
            For i = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort Then
                    ClColl(i).AuthLevel = AuthLevel
                    ClColl(i).Username = Username
                    ' Groups are copied from the user record only when GetUser finds it; otherwise
                    ' the entry keeps its earlier groups.
                    Dim UC As EDokuUserClass = GetUser(Username, False)
                    If IsNothing(UC) Then Exit For
                    ClColl(i).GruppePri = UC.GruppePri
                    ClColl(i).GruppenRW = UC.GruppenRW
                    ClColl(i).GruppenRO = UC.GruppenRO
                    Exit For
                End If
            Next
        Catch er As Exception
        End Try
    End Sub
    Public Sub ClSetAuthorized(IPPort As String, AuthLevel As Integer, Username As String, TimeStamp As String)
        Try
            ' TimeStamp is the client's clock in de-DE format. If it does not parse, TA stays Now,
            ' so the offset becomes 0.
            Dim TA As Date = Now
            Try
                TA = DateTime.Parse(TimeStamp, New System.Globalization.CultureInfo("de-DE"))
            Catch ex As Exception
                TA = Now
            End Try
            For i = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort Then
                    ClColl(i).AuthLevel = AuthLevel
                    ClColl(i).Username = Username
                    ' The offset is server time minus client time in whole seconds. For example, a
                    ' client whose clock is 30 seconds behind gets 30.
                    ClColl(i).TimeOffset = CInt(Now.Subtract(TA).TotalSeconds)
                    Dim UC As EDokuUserClass = GetUser(Username, False)
                    If IsNothing(UC) Then Exit For
                    ClColl(i).GruppePri = UC.GruppePri
                    ClColl(i).GruppenRW = UC.GruppenRW
                    ClColl(i).GruppenRO = UC.GruppenRO
                    Exit For
                End If
            Next
        Catch er As Exception
        End Try
    End Sub
    ''' <summary>
    ''' An unknown IPPort also gives 0, so "not listed" and "not authorized" look the same to the
    ''' caller.
    ''' </summary>
    Public Function ClIsAuthorized(IPPort As String) As Integer
        Try
            For i = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort Then
                    Return ClColl(i).AuthLevel
                End If
            Next
        Catch er As Exception
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Returns the position of the first entry with this IPPort, or -1 when there is none, matching
    ''' how the other methods search.
    ''' </summary>
    Public Function ClListeIndex(IPPort As String) As Integer
        For i = 0 To ClColl.Count - 1
            If ClColl(i).IPPort = IPPort Then
                Return i
            End If
        Next
        Return -1
    End Function
    Private Sub SettingsSave()
        My.Settings.Form1Window = Me.WindowState
        ' The size is saved only in the normal state, so a maximized or minimized size never
        ' replaces the size that will be restored.
        If Me.WindowState = FormWindowState.Normal Then
            My.Settings.Form1Height = Me.Height
            My.Settings.Form1Width = Me.Width
        End If
        My.Settings.Form1LastPosition = Me.Location
        My.Settings.Save()
    End Sub
    ''' <summary>
    ''' The window state is set first, then height and width, each raised to at least MinimumSize.
    ''' </summary>
    Public Sub SettingsLoad()
        'Load settings
        Me.WindowState = My.Settings.Form1Window
        If My.Settings.Form1Height < Me.MinimumSize.Height Then My.Settings.Form1Height = Me.MinimumSize.Height
        Me.Height = My.Settings.Form1Height
        If My.Settings.Form1Width < Me.MinimumSize.Width Then My.Settings.Form1Width = Me.MinimumSize.Width
        Me.Width = My.Settings.Form1Width
        ' An X of -1 marks that no position has been saved yet, so the current location is stored
        ' instead of moving the form.
        If My.Settings.Form1LastPosition.X = -1 Then
            My.Settings.Form1LastPosition = Me.Location
        Else
            Me.Location = My.Settings.Form1LastPosition
        End If
    End Sub


End Class
