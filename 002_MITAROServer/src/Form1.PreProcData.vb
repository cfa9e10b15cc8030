' Handles incoming client packets on the form: each delimited packet is checked for sender
' authorization and group access, then handed to ProcData, and its result code decides whether the
' packet is echoed, broadcast, logged, forwarded to MasterCl or treated as a login. A successful
' login sends the client its group rights and every recent operation it may see. The group-string
' helpers read EListe, which PreProcData also scans. Closing the form always saves settings first
' and then either ends at once, asks for confirmation or requires the end password.
Imports MITARO_Server.TCPsck
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.Odbc
Imports System.Drawing.Printing
Imports System.Net.Mail
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' &H11 is WM_QUERYENDSESSION; the flag set here lets Form1_FormClosing skip its
        ' confirmation prompts when Windows is ending the session.
        If m.Msg = &H11 Then SystemShutdown = True
        MyBase.WndProc(m)
    End Sub
    ''' <summary>
    ''' Packets are split on Delimiter: field 0 is the operation ID, field 2 is handed on as a
    ''' client name, and field 3 is the access code zZugriff. Packets without Delimiter, or with
    ''' fewer than four fields, are ignored.
    ''' </summary>
    Private Sub PreProcData(ByVal lData As String, ByVal ClID As String)
        If lData.Trim = "" Then Exit Sub

        If lData.Contains(Delimiter) = True Then
            Dim lErgebnis As Integer
            Dim tEID As String = ""
            Dim tClientUser As String = ""
            Dim zZugriff As Integer = 0
            Dim xSlice() As String = Split(lData, Delimiter)
            tEID = xSlice(0)
            If UBound(xSlice) > 2 Then zZugriff = Val(xSlice(3))
            ' A missing or non-numeric field 3 gives 0, so such packets end here.
            If zZugriff <= 0 Then Exit Sub
            If ClID <> "" Then
                tClientUser = GetClientUsername(ClID)
                Dim tUser As EDokuUserClass = GetUser(tClientUser, True)
                If UBound(xSlice) > 3 Then
                    ' Field 2 goes into the client list unless the user is Typ 3 and the code is
                    ' 10 or higher; in that case an empty name is stored.
                    If tUser.Typ <> 3 Or zZugriff < 10 Then
                        ClListeUpdate(ClID, xSlice(2), xSlice(0))
                    Else
                        ClListeUpdate(ClID, "", xSlice(0))
                    End If
                    UpdateClientListView()
                End If
                ' Until ClIsAuthorized returns at least 1, only code 4 (login) passes. Code 99
                ' gets an UNAUTHORIZED-PLSAUTH reply; every other code is dropped silently.
                If CInt(Val(xSlice(3))) <> 4 And ClIsAuthorized(ClID) < 1 Then
                    If zZugriff = 99 Then
                        s.SendToClient_byIPPort(ClID, Encrypt("UNAUTHORIZED" & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "04" & Delimiter & "-" & Delimiter & "UNAUTHORIZED-PLSAUTH", edServerKey) & vbCrLf)
                    End If
                    Exit Sub
                End If
            End If
            Dim tUser2 As EDokuUserClass = GetUser(tClientUser, True)
            ' Deleted operation IDs are kept in GeloeschteEinsaetze wrapped as "$ID$". A packet
            ' for one of them is only echoed to its sender, and not at all for Typ 3 users.
            If tEID.Length > 5 AndAlso GeloeschteEinsaetze.Contains("$" & tEID & "$") Then
                If lData.EndsWith(vbCrLf) = False Then lData &= vbCrLf
                If tUser2.Typ <> 3 Then
                    s.SendToClient_byIPPort(ClID, Encrypt(lData, edServerKey))
                End If
                Exit Sub
            End If
            Dim EGruppen As String = EinsatzGruppen(tEID)
            ' The user's default indexer turns the operation's group string into a level. Below 1
            ' means no access unless the code is 4 or 5. Below 2 allows only codes 1, 2, 4 and 5.
            ' Example: a level-1 user sending code 3 receives NOWRITE.
            Dim tAccessLevel As Integer = tUser2(EGruppen)
            If tAccessLevel < 1 And zZugriff <> 4 And zZugriff <> 5 Then
                If zZugriff <> 0 Then s.SendToClient_byIPPort(ClID, Encrypt(tEID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "04" & Delimiter & "-" & Delimiter & "NOACCESS", edServerKey) & vbCrLf)
                ' Denials are written to the access log only if field 2 exists, at AccessLogLevel
                ' above 1 for no access and above 2 for no write.
                If AccessLogLevel > 1 AndAlso UBound(xSlice) > 1 Then Call AccessLogWrite(zZugriff.ToString, "NO ACCESS: " & tEID, tClientUser, xSlice(2), ClID)
            ElseIf tAccessLevel < 2 And zZugriff <> 1 And zZugriff <> 2 And zZugriff <> 4 And zZugriff <> 5 Then
                If zZugriff <> 0 Then s.SendToClient_byIPPort(ClID, Encrypt(tEID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "04" & Delimiter & "-" & Delimiter & "NOWRITE", edServerKey) & vbCrLf)
                If AccessLogLevel > 2 AndAlso UBound(xSlice) > 1 Then Call AccessLogWrite(zZugriff.ToString, "NO WRITE ACCESS: " & tEID, tClientUser, xSlice(2), ClID)
            Else
                ' Code 8 is a mail request. Field 5 holds the recipients, an optional field 6
                ' replaces the default subject and a positive field 4 selects the MailOptionen
                ' mode. Nothing is sent unless the recipients contain "@", and the packet never
                ' reaches ProcData.
                If zZugriff = 8 And tAccessLevel > 0 AndAlso UBound(xSlice) >= 5 Then
                    Dim tBetreff As String = AppVendor.Replace("dravaZa", "e:LION") & " Einsatzinfo"
                    Dim tRecMails As String = xSlice(5).Trim
                    If UBound(xSlice) > 5 Then tBetreff = xSlice(6).Trim
                    If tRecMails.Contains("@") Then
                        Dim zMailMode As MailOptionen = MailOptionen.Alle
                        If CInt(Val(xSlice(4))) > 0 Then zMailMode = CType(CInt(Val(xSlice(4))), MailOptionen)
                        SendeEinsatzMail(tEID, tRecMails, tBetreff, zMailMode)
                    End If
                    Exit Sub
                End If
                Dim limitAccess As Boolean = False
                If tUser2.Typ = 3 Then limitAccess = True
                ' Typ 3 users are processed with limitAccess set. The result code selects the
                ' branches below.
                lErgebnis = ProcData(lData, False, tUser2.GruppePri, tUser2.GruppenRW, tUser2.GruppenRO, limitAccess)
                If lErgebnis = -1 And ClID <> "" Then
                    ' -1 marks a duplicate: it is echoed only to the sender, and nothing is sent
                    ' when the packet has no client.
                    If DebugMode = True Then Call DebugLogWrite("Dupl:" & lData)
                    If lData.EndsWith(vbCrLf) = False Then lData &= vbCrLf
                    If tUser2.Typ <> 3 Then s.SendToClient_byIPPort(ClID, Encrypt(lData, edServerKey))
                ElseIf lErgebnis = -1 And ClID = "" Then
                Else
                    If lErgebnis = -2 Then
                        ' -2 deletes the operation, echoes the packet to the sender (except Typ 3)
                        ' and forwards it to MasterCl when connected.
                        Call EinsatzLoeschen(tEID)
                        If lData.EndsWith(vbCrLf) = False Then lData &= vbCrLf
                        If tUser2.Typ <> 3 Then s.SendToClient_byIPPort(ClID, Encrypt(lData, edServerKey))
                        If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(lData, MasterServerKey))
                    Else
                        ' For codes 10–20 and 111 the groups are read again, so the broadcast uses
                        ' the groups as they stand after ProcData.
                        If (lErgebnis > 9 And lErgebnis < 21) Or lErgebnis = 111 Then EGruppen = EinsatzGruppen(tEID)
                        ' Codes 10–89 and 101–899 are logged. The broadcast range is one wider
                        ' (10–90), so code 90 is broadcast but not logged.
                        If (lErgebnis > 9 And lErgebnis < 90) Or (lErgebnis > 100 And lErgebnis < 900) Then Call LogWrite(lData)
                        If lData.EndsWith(vbCrLf) = False Then lData &= vbCrLf
                        If (lErgebnis > 9 And lErgebnis < 91) Or (lErgebnis > 100 And lErgebnis < 900) Then
                            If lErgebnis = 90 Then
                                ' Only code 90 passes the sender's ClID as the last
                                ' SendToAllClients argument; every other code passes "xxx".
                                s.SendToAllClients(lData, EGruppen, edServerKey, lErgebnis, , ClID)
                            Else
                                s.SendToAllClients(lData, EGruppen, edServerKey, lErgebnis, , "xxx")
                            End If
                            If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(lData, MasterServerKey))
                        End If
                        ' For code 1, field 5 may hold "ID" + Delimiter2 + "chat name". With the
                        ' name present, the packet is broadcast and the name is stored for the
                        ' client. The ID is then sent to the requesting client either way.
                        If lErgebnis = 1 And ClID <> "" Then
                            Dim zEinsatzChat As String = ""
                            If lData.Contains(Delimiter) Then
                                Dim xSlice2() As String = Split(lData, Delimiter)
                                If UBound(xSlice2) >= 5 Then zEinsatzChat = xSlice2(5).Trim
                                If zEinsatzChat.Contains(Delimiter2) Then
                                    Dim xSlice3() As String = Split(zEinsatzChat, Delimiter2)
                                    zEinsatzChat = xSlice3(0)
                                    s.SendToAllClients(lData, EGruppen, edServerKey, lErgebnis, , "xxx")
                                    If ClListeUpdateChatName(ClID, xSlice(2), xSlice3(1)) = True Then UpdateClientListView()
                                End If
                            End If
                            If zEinsatzChat <> "" Then SendeEinsatzToClient(ClID, zEinsatzChat)
                            If AccessLogLevel > 2 Then Call AccessLogWrite("1", zEinsatzChat, tClientUser, xSlice(2), ClID)
                        End If
                        ' For code 90, the first Delimiter2 part of field 5 is stored as the
                        ' client's chat name.
                        If lErgebnis = 90 And ClID <> "" AndAlso lData.Contains(Delimiter) Then
                            Dim xSlice2() As String = Split(lData, Delimiter)
                            Dim zEinsatzChat As String = ""
                            If UBound(xSlice2) >= 5 Then zEinsatzChat = xSlice2(5).Trim
                            If zEinsatzChat.Contains(Delimiter2) Then
                                Dim xSlice3() As String = Split(zEinsatzChat, Delimiter2)
                                If ClListeUpdateChatName(ClID, xSlice(2), xSlice3(0)) = True Then UpdateClientListView()
                            End If
                        End If
                        If lErgebnis = 4 And ClID <> "" Then
                            ' A login needs field 5, a CheckPassword result above 0, and either a
                            ' free licensed connection or a name from field 2 already listed in
                            ' ConnectedClients as "#name#". An already-listed name can therefore
                            ' reconnect at the limit.
                            If UBound(xSlice) > 4 AndAlso CheckPassword(xSlice(5)) > 0 AndAlso (ConnectionCount < Lic.MaxConnections Or ConnectedClients.Contains("#" & xSlice(2) & "#")) Then
                                s.AuthorizeClient(ClID, SplitUserPassword(xSlice(5)))
                                ClSetAuthorized(ClID, CheckPassword(xSlice(5)), SplitUserPassword(xSlice(5)), xSlice(1))
                                Dim tBenutzer2 As EDokuUserClass = GetUser(SplitUserPassword(xSlice(5)), True)
                                ' Gruppenrechte senden
                                SendeGruppenToClient(ClID, tBenutzer2.GruppePri)
                                ' MAIL1 tells the client mail can be used, and is sent only when
                                ' SMTP server, port and sender are all set.
                                If SMTPServer <> "" AndAlso SMTPPort > 1 AndAlso SMTPFrom <> "" Then
                                    s.SendToClient_byIPPort(ClID, Encrypt("MAIL1" & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "04" & Delimiter & "-" & Delimiter & "MAIL1", edServerKey) & vbCrLf)
                                End If
                                ' Element 3 of field 5 gives the age limit in hours; values below
                                ' 2 fall back to MaxAlterPaket. Open operations get four times
                                ' that, but anything over 144 drops back to the plain limit. For
                                ' example, 24 gives 96 while 48 gives 48.
                                Dim MaxAlterStunden As Integer = Val(GetElem(xSlice(5), 3, Delimiter2))
                                If MaxAlterStunden < 2 Then MaxAlterStunden = MaxAlterPaket
                                Dim MaxAlterStundenOffen As Integer = MaxAlterStunden * 4
                                If MaxAlterStundenOffen > 144 Then MaxAlterStundenOffen = MaxAlterStunden
                                ClListeUpdateMaxAlter(ClID, MaxAlterStunden)
                                For i As Integer = LBound(EListe) To UBound(EListe)
                                    If Not EListe(i) Is Nothing Then
                                        ' Einsatzinformationen übertragen
                                        If (Now.Subtract(EListe(i).ZeitBeginn).TotalHours < MaxAlterStunden) OrElse ((EListe(i).ZeitEnde < EListe(i).ZeitBeginn) AndAlso (Now.Subtract(EListe(i).ZeitBeginn).TotalHours < MaxAlterStundenOffen)) Then
                                            Dim tRechte As Integer = tBenutzer2(EListe(i).GruppePri, "$" & EListe(i).GruppenRW, "$" & EListe(i).GruppenRO)
                                            ' Operations without a primary group are sent to
                                            ' everyone with level 2.
                                            If EListe(i).GruppePri = "" Then tRechte = 2
                                            If tRechte > 0 Then
                                                s.SendToClient_byIPPort(ClID, Encrypt(EListe(i).EID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "03" & Delimiter & "+" & Delimiter & EListe(i).EinsatzNr & Delimiter2 & EListe(i).StichwortText & Delimiter2 & EListe(i).Ort & Delimiter2 & EListe(i).Strasse & Delimiter2 & EListe(i).Hausnummer & Delimiter2 & EListe(i).Text & Delimiter2 & EListe(i).ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter2 & EListe(i).ZeitEnde.ToString("dd.MM.yy HH:mm:ss") & Delimiter2 & EListe(i).GruppePri & Delimiter & tRechte.ToString, edServerKey) & vbCrLf, True)
                                                ' DoEvents and a 1 ms sleep between sends keep the
                                                ' form responsive during a long list.
                                                My.Application.DoEvents()
                                                Call Sleep(1)
                                                ' Typ 3 users additionally receive the full
                                                ' operation for entries with MasterSlaveSync above
                                                ' 0.
                                                If tBenutzer2.Typ = 3 AndAlso EListe(i).MasterSlaveSync > 0 Then Call SendeEinsatzToClient(ClID, EListe(i).EID) ' MasterSlaveSync
                                            End If
                                        End If
                                    End If
                                Next
                                Call ClListeUpdate(ClID, xSlice(2), "Kein Einsatz", tBenutzer2.Username)
                                UpdateClientListView()
                                If AccessLogLevel > 1 Then Call AccessLogWrite("4", "Login SUCCESS", tBenutzer2.Username, xSlice(2), ClID)
                            Else
                                ' The MAXCONN reply takes precedence whenever the limit is
                                ' reached, even if the password was wrong; only otherwise is the
                                ' failure logged and UNAUTHORIZED sent. The client is kicked after
                                ' a short pause in both cases.
                                If ConnectionCount >= Lic.MaxConnections Then
                                    s.SendToClient_byIPPort(ClID, Encrypt("MAXCONN" & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "04" & Delimiter & "-" & Delimiter & "MAXCONN", edServerKey) & vbCrLf)
                                Else
                                    If AccessLogLevel > 0 AndAlso UBound(xSlice) > 4 Then Call AccessLogWrite("4", "Login FAIL", SplitUserPassword(xSlice(5)), xSlice(2), ClID)
                                    s.SendToClient_byIPPort(ClID, Encrypt("UNAUTHORIZED" & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "04" & Delimiter & "-" & Delimiter & "UNAUTHORIZED", edServerKey) & vbCrLf)
                                End If
                                Call Sleep(2)
                                s.KickClientIPPort(ClID)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns "$" + primary + "$" + read-write groups, or "" if the ID is empty or not found. It
    ''' also returns "" when both group fields are empty, with a read-write string of only "$"
    ''' counting as empty. Example: primary "A" and RW "B" give "$A$B".
    ''' </summary>
    Public Function EinsatzGruppenRW(ByVal lEID As String) As String
        If lEID = "" Then Return ""
        For i As Integer = LBound(EListe) To UBound(EListe)
            If EListe(i) IsNot Nothing Then
                If EListe(i).EID = lEID Then
                    If EListe(i).GruppePri = "" And EListe(i).GruppenRW.Replace("$", "") = "" Then Return ""
                    Return "$" & EListe(i).GruppePri & "$" & EListe(i).GruppenRW
                End If
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Joins primary, "$"+RW and "$"+RO with Delimiter, which is the string passed to the user's
    ''' default indexer. The emptiness test ignores GruppenRO, so an operation with only read-only
    ''' groups yields "".
    ''' </summary>
    Public Function EinsatzGruppen(ByVal lEID As String) As String
        If lEID = "" Then Return ""
        For i As Integer = LBound(EListe) To UBound(EListe)
            If EListe(i) IsNot Nothing Then
                If EListe(i).EID = lEID Then
                    If EListe(i).GruppePri = "" And EListe(i).GruppenRW.Replace("$", "") = "" Then Return ""
                    Return EListe(i).GruppePri & Delimiter & "$" & EListe(i).GruppenRW & Delimiter & "$" & EListe(i).GruppenRO
                End If
            End If
        Next
        Return ""
    End Function
#Region "Hauptprogramm ++++++++++++"
    Private Sub sclc() Handles s.ClientListChange

        For Each objItem As NetServer.ListClientsEntry In s.ListClients
            Dim xSlice As NetServer.ListClientsEntry = objItem
        Next

    End Sub
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Settings and status are saved before any decision, so they are written even when the
        ' close is later cancelled.
        Call SettingsSave()
        Call SaveFzgStatus()
        ' Demo mode or a Windows session end closes without asking. Errors from s.Close are
        ' ignored, and End stops the process at once.
        If DemoMode > 0 Or SystemShutdown = True Then
            Try
                s.Close()
            Catch ex As Exception
            End Try
            My.Application.DoEvents()

            End
        End If
        If EndPW = "" Then
            ' The question defaults to Cancel (Button2), so pressing Enter keeps the program
            ' running.
            If MessageBox.Show(AppName & " ist für die Einsatzdokumentation unbedingt notwendig. Wollen Sie das Programm wirklich beenden?", AppName & " Beenden", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.OK Then
                Try
                    s.Close()
                Catch ex As Exception
                End Try

                My.Application.DoEvents()
                My.Application.DoEvents()
                My.Application.DoEvents()
                End
            Else
                e.Cancel = True
            End If
            Exit Sub
        End If

        ' Closing proceeds only if the password dialog is not cancelled and EndPW is empty after
        ' it returns.
        If FrmEndePW.ShowDialog() = Windows.Forms.DialogResult.Cancel Or Not EndPW = "" Then
            e.Cancel = True
        Else
            s.Close()
            My.Application.DoEvents()
            My.Application.DoEvents()

            End
        End If
    End Sub
#End Region
End Class
