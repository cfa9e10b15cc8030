Partial Public Class FrmEDoku
    Inherits System.Windows.Forms.Form

    Public Delegate Sub ProcDataDelegate(ByVal T As String)

    ' Noch nicht mit CRLF abgeschlossene Empfangsdaten je Verbindung
    Private RecDataOffen1 As String = ""
    Private RecDataOffen2 As String = ""
    ' Sendepuffer bleibt bis zum Echo des Servers erhalten, auch über einen Neustart
    Private Const ZuSendenDatei As String = "ZuSenden.mitaro"

#Region "Senden"

    ''' <summary>
    ''' Sendet eine Zeile zum aktuellen Einsatz (EDAkt). Ohne Daten wird der Wert aus EDAkt
    ''' genommen: 4 Anmeldung, 10-18 und 25 die Einsatzfelder, 99 Keep-alive zum offenen Einsatz.
    ''' </summary>
    Public Sub SendeUpdate(ByVal Typ As Integer, Optional ByVal Daten As String = Nothing, Optional ByVal Op As String = "+")
        ' The EID is read from EDAkt just like the data, so this overload only ever describes the
        ' currently open Einsatz.
        Dim EID As String = EDAkt.EID
        If Daten Is Nothing Then
            Select Case Typ
                ' Anmeldung: Benutzer|Passwort||max. Alter der Einsätze in Stunden (Server: < 2 = Vorgabe)
                Case 4 : Daten = EDUserName & Delimiter2 & EDPasswort & Delimiter2 & Delimiter2 & edMaxAlter.ToString
                Case 10 : Daten = EDAkt.EinsatzNr
                Case 11 : Daten = EDAkt.Ort
                Case 12 : Daten = EDAkt.Strasse
                Case 13 : Daten = EDAkt.Hausnummer
                Case 14 : Daten = EDAkt.Text
                Case 15 : Daten = EDAkt.StichwortText
                Case 16 : Daten = EDAkt.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss")
                Case 17 : Daten = EDAkt.ZeitEnde.ToString("dd.MM.yy HH:mm:ss")
                ' Coordinates travel as integers in millionths: ZielN 50.1234567 gives
                ' CInt(50123456.7) = 50123457, and ProcDataAlle divides by 1000000 back to
                ' 50.123457, so digits beyond the sixth decimal are lost.
                Case 18 : Daten = CInt(EDAkt.ZielN * 1000000).ToString & Delimiter2 & CInt(EDAkt.ZielE * 1000000).ToString & Delimiter2 & EDAkt.ZielPrecision.ToString
                Case 25 : Daten = EDAkt.Entfernung
                Case 99 : Daten = "KEEPALIVE"
                ' Types without a case here and without explicit Daten go out with an empty data
                ' field.
                Case Else : Daten = ""
            End Select
        End If
        ' An empty Zusatz keeps the line at six fields.
        SendeUpdate(EID, Typ, Daten, Op, "")
    End Sub

    ''' <summary>
    ''' Sendet eine Zeile zu einem beliebigen Einsatz (TEL). Op "" = "+"; Zusatz wird, wenn
    ''' vorhanden, als Feld 6 angehängt.
    ''' </summary>
    Public Sub SendeUpdate(ByVal EID As String, ByVal Typ As Integer, ByVal Daten As String, ByVal Op As String, ByVal Zusatz As String)
        If Op = "" Then Op = "+"
        ' Field order is EID, send time, EigeneID, Typ, Op, Daten; ProcDataAlle reads the same
        ' positions Trenn(0) to Trenn(5), so both sides must agree. The send time has one-second
        ' resolution.
        Dim Zeile As String = EID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & Typ.ToString & Delimiter & Op & Delimiter & Daten
        If Zusatz <> "" Then Zeile &= Delimiter & Zusatz
        SendeUpdate(Zeile, Typ)
    End Sub

    ''' <summary>
    ''' Sendet eine fertige Zeile verschlüsselt an alle verbundenen Server. Zeilen, die der Server
    ''' an den Absender zurückschickt (10-89, 101-899), bleiben bis zu diesem Echo in ZuSenden und
    ''' werden vom TimerCheckConnect wiederholt.
    ''' </summary>
    Public Sub SendeUpdate(ByVal Zeile As String, ByVal Typ As Integer)
        ' The receiver splits the stream at CRLF, so line breaks inside field text become
        ' DelimiterCR; CRLF is replaced first so it turns into one DelimiterCR rather than two.
        Zeile = Zeile.Replace(vbCrLf, DelimiterCR).Replace(vbCr, DelimiterCR).Replace(vbLf, DelimiterCR)
        ' Types 1 to 9, 90 to 100 and 900 and above are sent once and not buffered, e.g. 4
        ' (login), 90 (chat) and 99 (keep-alive), while 111 (permissions) is buffered.
        If (Typ > 9 And Typ < 90) Or (Typ > 100 And Typ < 900) Then
            ' ZuSenden is keyed by the complete line, so an identical line is kept once; the
            ' Contains check avoids the error Add raises on a duplicate key. Since the line
            ' includes the send time, the same value sent a second later is a separate entry.
            If Not ZuSenden.Contains(Zeile) Then ZuSenden.Add(Zeile, Zeile)
        End If
        ' The chat time is taken even when no connection is up.
        If Typ = 90 Then EDLastChatSent = Now
        Try
            ' The line is encrypted and terminated with CRLF separately for each connection;
            ' EDLastDataSent changes only when a connection actually sent.
            If cl IsNot Nothing AndAlso cl.IsConnected Then cl.SendData(Encrypt(Zeile, edServerKey) & vbCrLf) : EDLastDataSent = Now
            If cl2 IsNot Nothing AndAlso cl2.IsConnected Then cl2.SendData(Encrypt(Zeile, edServerKey) & vbCrLf) : EDLastDataSent = Now
        Catch ex As Exception
            StatusInfo("SendeUpdate: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites the file with one ZuSenden entry per line; any error is swallowed.
    ''' </summary>
    Public Sub ZuSendenWrite()
        Try
            Dim sw As New IO.StreamWriter(ZuSendenDatei, False, System.Text.Encoding.Default)
            For Each Zeile As String In ZuSenden
                sw.WriteLine(Zeile)
            Next
            sw.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ZuSendenLoad()
        ' The collection is replaced before reading, so a missing or unreadable file leaves an
        ' empty buffer.
        ZuSenden = New Collection
        Try
            If IO.File.Exists(ZuSendenDatei) Then
                For Each Zeile As String In IO.File.ReadAllLines(ZuSendenDatei, System.Text.Encoding.Default)
                    ' Lines without Delimiter, such as blank ones, are skipped, and duplicates are
                    ' dropped as in SendeUpdate.
                    If Zeile.Contains(Delimiter) AndAlso Not ZuSenden.Contains(Zeile) Then ZuSenden.Add(Zeile, Zeile)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Verbindung"

    ' Ein Rest der vorigen Verbindung gehört nicht zur neuen (Disconnect meldet kein Disconnected).
    Private Sub cl_Connected() Handles cl.Connected
        RecDataOffen1 = ""
        Anmelden("Online 1")
    End Sub

    Private Sub cl2_Connected() Handles cl2.Connected
        RecDataOffen2 = ""
        Anmelden("Online 2")
    End Sub

    ''' <summary>Nach dem Verbindungsaufbau anmelden (4) und einem offenen Einsatz wieder beitreten (1).</summary>
    Private Sub Anmelden(ByVal Status As String)
        ' Connection events may arrive on a non-UI thread; BeginInvoke queues this call on the UI
        ' thread and returns at once.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String)(AddressOf Anmelden), Status)
        Else
            ' Only switches away from OFFLINE, so when both servers connect the label keeps the
            ' status that came first.
            If lblClientStatus.Text = "OFFLINE" Then StatusClient(Status, Color.FromArgb(&H3F, &HFF, &H3F))
            ' Counts the connect itself as received data, so the receive time starts fresh with
            ' the new connection.
            EDLastDataReceived = Now
            ' SendeUpdate writes to every connected server, so when the second connection comes up
            ' the login is repeated on the first as well.
            SendeUpdate(4)
            ' The rejoin line carries EID and chat name joined by Delimiter2; type 1 lies outside
            ' the buffered ranges, so it is not repeated if sending fails.
            If EDAkt.Aktiv > 0 Then SendeUpdate(1, EDAkt.EID & Delimiter2 & ChatUserName)
        End If
    End Sub

    Private Sub cl_ReceivedData(ByVal Data As String) Handles cl.ReceivedData
        ' The unfinished tail from the previous call is put in front of the new data, and the new
        ' tail is kept for the next call.
        RecDataOffen1 = ZeilenVerarbeiten(RecDataOffen1 & Data)
    End Sub

    Private Sub cl2_ReceivedData(ByVal Data As String) Handles cl2.ReceivedData
        RecDataOffen2 = ZeilenVerarbeiten(RecDataOffen2 & Data)
    End Sub

    ''' <summary>
    ''' Zerlegt die empfangenen Daten an CRLF, entschlüsselt jede vollständige Zeile und reicht sie an
    ''' ProcData weiter. Gibt den unvollständigen Rest zurück.
    ''' </summary>
    Private Function ZeilenVerarbeiten(ByVal Data As String) As String
        ' Example: "A" CRLF "B" CRLF "C" gives A, B, C; A and B are processed and C is returned.
        ' Data ending in CRLF returns "", data without CRLF is returned whole.
        Dim Zeilen() As String = Split(Data, vbCrLf)
        For i As Integer = 0 To UBound(Zeilen) - 1
            ' Empty lines are skipped and do not refresh the receive time.
            If Zeilen(i) <> "" Then
                EDLastDataReceived = Now
                ProcData(Decrypt(Zeilen(i), edServerKey))
            End If
        Next
        Return Zeilen(UBound(Zeilen))
    End Function

    ''' <summary>
    ''' Sets controls directly, so it has to run on the UI thread; Anmelden switches to it before
    ''' calling.
    ''' </summary>
    Public Sub StatusClient(ByVal Text As String, ByVal Farbe As Color)
        lblClientStatus.Text = Text
        lblClientStatus.BackColor = Farbe
    End Sub

    Public Sub StatusInfo(ByVal Text As String)
        lblStatus.Text = Text
    End Sub

#End Region

    ''' <summary>
    ''' One handler serves both the button and the window menu entry.
    ''' </summary>
    Private Sub btnEinsaetze_Click(sender As Object, e As EventArgs) Handles btnEinsaetze.Click, mnuFenEinsaetze.Click
        Zeige(FrmEDokuEListe)
    End Sub

    Private Sub mnuFenLive_Click(sender As Object, e As EventArgs) Handles mnuFenLive.Click
        Zeige(FrmLive)
    End Sub

    ''' <summary>
    ''' Berechtigungen des Einsatzes (111): Gruppe, Gruppen mit Schreib- und mit Leserecht als
    ''' Gruppen-IDs (mehrere mit "$" getrennt); darunter die Gruppen vom Server (07).
    ''' </summary>
    Private Sub mnuBerechtigungen_Click(sender As Object, e As EventArgs) Handles mnuBerechtigungen.Click
        Dim Dlg As New Form With {.Text = "Berechtigungen", .AutoSize = True, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent}
        Dim tlp As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Dock = DockStyle.Fill}
        ' The boxes are prefilled in the order GruppePRI, GruppenRW, GruppenRO, and Neu below is
        ' joined in that same order, so the indexes must stay aligned.
        Dim txt() As TextBox = {New TextBox With {.Text = EDAkt.GruppePRI, .Width = 200}, New TextBox With {.Text = EDAkt.GruppenRW, .Width = 200}, New TextBox With {.Text = EDAkt.GruppenRO, .Width = 200}}
        Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        For i As Integer = 0 To 2
            ' With two columns the panel fills row by row, giving label and box pairs; the OK
            ' button then lands in the first column with the group list beside it.
            tlp.Controls.Add(New Label With {.Text = {"Gruppe:", "Schreiben:", "Lesen:"}(i), .AutoSize = True})
            tlp.Controls.Add(txt(i))
        Next
        tlp.Controls.Add(btnOK)
        tlp.Controls.Add(New Label With {.Text = String.Join(vbNewLine, GruppenListe.Select(Function(g) g.ID & " = " & g.Name)), .AutoSize = True})
        Dlg.Controls.Add(tlp)
        Dlg.AcceptButton = btnOK
        ' Cancel or closing the window sends nothing.
        If Dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
        Dim Neu As String = DelimX(txt(0).Text.Trim) & Delimiter2 & DelimX(txt(1).Text.Trim) & Delimiter2 & DelimX(txt(2).Text.Trim)
        ' Only a real change is sent; type 111 is in the buffered range and is repeated until the
        ' server echoes it.
        If Neu <> EDAkt.GruppePRI & Delimiter2 & EDAkt.GruppenRW & Delimiter2 & EDAkt.GruppenRO Then SendeUpdate(111, Neu)
    End Sub

    ''' <summary>
    ''' Führt jede Einsatzzeile (auch anderer Einsätze als EDAkt) in EinsatzColl nach, damit alle
    ''' offenen Einsätze, z.B. im TEL-Modul, aktuell sind. Unbekannte EIDs werden angelegt.
    ''' </summary>
    Public Sub ProcDataAlle(ByVal T As String)
        ' Every error, e.g. an unparseable date for 16 or 17, is swallowed, so that line sets no
        ' change timestamp.
        Try
            Dim Trenn() As String = T.Split(Delimiter)
            Dim EID As String = Trenn(0).Trim
            ' At least six fields (indexes 0 to 5) are required; shorter lines and lines without
            ' EID are ignored.
            If EID = "" Or UBound(Trenn) < 5 Then Exit Sub
            Dim ED As EDokuClass
            If EinsatzColl.Contains(EID) Then
                ED = EinsatzColl(EID)
            Else
                ' An unknown EID is added before the type is checked, so even a line with an
                ' unhandled type leaves a new empty record in EinsatzColl.
                ED = New EDokuClass With {.EID = EID}
                EinsatzColl.Add(ED, EID)
            End If
            Dim D As String = Trenn(5)
            Dim D2() As String = D.Split(Delimiter2)
            ' Val reads the leading number of the type field; a non-numeric type gives 0 and falls
            ' to Case Else.
            Select Case CInt(Val(Trenn(3)))
                Case 10 : ED.EinsatzNr = D
                Case 11 : ED.Ort = D
                Case 12 : ED.Strasse = D
                Case 13 : ED.Hausnummer = D
                Case 14 : ED.Text = D
                Case 15
                    ' "X*Y" gives StichwortText "X" and StichwortID "Y"; without "*" the ID is
                    ' empty.
                    ED.StichwortText = Split(D, "*")(0)
                    ED.StichwortID = If(D.Contains("*"), Split(D, "*")(1), "")
                ' The de-DE culture reads the "dd.MM.yy HH:mm:ss" form that SendeUpdate writes.
                Case 16 : ED.ZeitBeginn = DateTime.Parse(D, New Globalization.CultureInfo("de-DE"))
                Case 17 : ED.ZeitEnde = DateTime.Parse(D, New Globalization.CultureInfo("de-DE"))
                Case 18
                    ' Exactly three parts are required; otherwise the line is dropped without
                    ' change.
                    If UBound(D2) <> 2 Then Exit Sub
                    ED.ZielN = Val(D2(0)) / 1000000
                    ED.ZielE = Val(D2(1)) / 1000000
                    ED.ZielPrecision = Val(D2(2))
                Case 19 : ED.Kostenpflichtig = Val(D)
                Case 20 : ED.Lage = D
                Case 21 : ED.Massnahmen = D
                Case 22 : ED.AdrEigentuemer = D
                Case 23 : ED.AdrGeschaedigter = D
                Case 24 : ED.AdrKostentraeger = D
                Case 25 : ED.Entfernung = D
                Case 26 : ED.KfzKostentraeger = D
                Case 27 : ED.Alarmschleifen = D
                Case 28
                    If UBound(D2) <> 1 Then Exit Sub
                    ED.IsTELEinsatz = Val(D2(0))
                    ED.TELeinsaetze = D2(1).Trim
                Case 29
                    If UBound(D2) <> 1 Then Exit Sub
                    ED.IsTELSubEinsatz = Val(D2(0))
                    ED.TELSubPrio = D2(1).Trim
                ' Types 30 to 35 map to Abschnitte(0) to (5), the same 30+i numbering
                ' FrmEDokuAbschnitte sends.
                Case 30 To 35 : ED.Abschnitte(CInt(Val(Trenn(3))) - 30) = D
                Case 42
                    ' The operation in Trenn(4) is passed through; units get their own change
                    ' timestamp and skip the general one and edChangedTELeliste below.
                    DatensatzUpdate(ED.Einheiten, D, Trenn(4))
                    UpdateTimestamp(EID, edChangedEinhColl)
                    Exit Sub
                Case 43 : DatensatzUpdate(ED.Personal, D, Trenn(4))
                Case 51
                    ' A report is identified by send time, sender ID and data together; "-"
                    ' removes it, otherwise it is added only when ED(Key) is negative.
                    Dim Key As String = Trenn(1) & Delimiter2 & Trenn(2) & Delimiter2 & D
                    If Trenn(4) = "-" Then
                        ED.MeldungLoeschen = Key
                    ElseIf ED(Key) < 0 Then
                        ED.MeldungNeu = Key
                    End If
                    UpdateTimestamp(EID, edChangedMeldColl)
                    Exit Sub
                Case 103
                    ' At least two parts are needed; further parts are ignored.
                    If UBound(D2) < 1 Then Exit Sub
                    ED.MeldenderName = D2(0).Trim
                    ED.MeldenderTelefon = D2(1).Trim
                Case 104 : ED.LstReferenz = D
                Case Else : Exit Sub
            End Select
            ' Reached only for the field types handled above; marks the Einsatz as changed and
            ' sets edChangedTELeliste.
            UpdateTimestamp(EID, edChangedEinsColl)
            edChangedTELeliste = 1
        Catch ex As Exception
        End Try
    End Sub
End Class
