Imports System.Net

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Einsatzbericht aus den gespeicherten Zeilen (Paket) per SMTP an MailTo (mehrere mit Komma
    ''' oder Semikolon getrennt). MailOptionen.Alle: alle Einsatzdaten. Ein führendes "$" im
    ''' Betreff wird entfernt. Gesendet wird im Hintergrund, Fehler gehen ins Fehlerlog.
    ''' </summary>
    Public Sub SendeEinsatzMail(EID As String, MailTo As String, MailSubj As String, MailOpt As MailOptionen)
        ' Calls from worker threads are run again on the UI thread through Invoke, which waits for
        ' that run to finish. The worker call then exits, so the body runs only once.
        If Me.InvokeRequired Then
            Me.Invoke(New SendeEinsatzMailDelegate(AddressOf SendeEinsatzMail), EID, MailTo, MailSubj, MailOpt)
            Exit Sub
        End If
        ' With no SMTP server configured, the method returns silently: nothing is sent and nothing
        ' is logged.
        If SMTPServer = "" Then Exit Sub
        Try
            Dim Nr As Integer = PaketNr(EID)
            Dim Bericht As New System.Text.StringBuilder
            ' Walks the stored lines of this incident's row in Paket. The first empty slot ends
            ' the row, so later slots are never read.
            For i As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                If Paket(Nr, i) Is Nothing Then Exit For
                Dim Cols() As String = Split(Paket(Nr, i), Delimiter)
                ' Lines with fewer than six fields, or with "-" in field 4, are left out of the
                ' report.
                If UBound(Cols) < 5 OrElse Cols(4) = "-" Then Continue For
                Dim Bez As String = ""
                ' Field 3 is the code. Val turns a non-numeric code into 0, which matches no case,
                ' so that line gets no label and is skipped below. Codes 42 to 51 add field 1 to
                ' the label, so code 42 with field 1 "3" gives "Einheit 3".
                Select Case Val(Cols(3))
                    Case 10 : Bez = "Einsatznummer"
                    Case 11 : Bez = "Ort"
                    Case 12 : Bez = "Straße"
                    Case 13 : Bez = "Hausnummer"
                    Case 14 : Bez = "Einsatztext"
                    Case 15 : Bez = "Stichwort"
                    Case 16 : Bez = "Beginn"
                    Case 17 : Bez = "Ende"
                    Case 20 : Bez = "Lage"
                    Case 21 : Bez = "Maßnahmen"
                    Case 103 : Bez = "Meldender"
                    Case 42 : Bez = "Einheit " & Cols(1)
                    Case 43 : Bez = "Personal " & Cols(1)
                    Case 44 : Bez = "Material " & Cols(1)
                    Case 45 : Bez = "Auftrag " & Cols(1)
                    Case 46 : Bez = "Patient " & Cols(1)
                    Case 51 : Bez = "Meldung " & Cols(1)
                End Select
                ' Delimiter2 separators become " / " and character 31 becomes a line break. For
                ' example, "A<Delimiter2>B" under code 11 gives "Ort: A / B".
                If Bez <> "" Then Bericht.AppendLine(Bez & ": " & Cols(5).Replace(Delimiter2, " / ").Replace(ChrW(31), vbCrLf))
            Next
            ' Semicolons become commas, which MailMessage accepts between several addresses.
            ' TrimStart removes every leading "$", so "$$Test" gives "Test".
            Dim Mail As New Mail.MailMessage(SMTPFrom, MailTo.Replace(";", ","), MailSubj.TrimStart("$"c), Bericht.ToString)
            Mail.BodyEncoding = System.Text.Encoding.UTF8
            Mail.SubjectEncoding = System.Text.Encoding.UTF8
            Dim Smtp As New Mail.SmtpClient(SMTPServer, SMTPPort) With {.EnableSsl = SMTPssl}
            ' Credentials are set only when a user name is configured; otherwise the client
            ' connects without authentication.
            If SMTPUser <> "" Then Smtp.Credentials = New NetworkCredential(SMTPUser, SMTPPass)
            ' Sending runs on a pool thread so the UI thread does not wait for the SMTP round
            ' trip. Errors there cannot reach the outer Catch, so they are logged here together
            ' with the incident ID.
            Task.Run(Sub()
                         Try
                             Smtp.Send(Mail)
                         Catch ex As Exception
                             ErrLogWrite("SendeEinsatzMail: " & EID & " / " & ex.Message)
                         End Try
                     End Sub)
        Catch ex As Exception
            ' Only errors raised while building the report, message or client land here, because
            ' they happen before the send starts.
            ErrLogWrite("SendeEinsatzMail: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Abfrage bei FeuerSoftware Connect (Bearer-Key); die Antwort kommt in wbCompletedURL an.
    ''' </summary>
    Public Sub GetFeuerSoftwareEinsatz()
        ' The timestamp is taken when the request starts, so it records the time of the query, not
        ' of the answer handled in wbCompletedURL.
        FeuerSoftwareCheckTS = Now
        GetURLAsyncFS(FeuerSoftwareURL, FeuerSoftwareKey)
    End Sub

    ''' <summary>
    ''' Divera-Alarme abfragen; die Gruppe reist im Tile des WebClients mit (wbCompletedURL).
    ''' </summary>
    Public Sub GetDiveraEinsatz(DiveraKey As String, GruppeID As String)
        DiveraEinsatzCheckTS = Now
        ' The group ID rides in the web client's Tile. wbCompletedURL routes URLs containing
        ' "/api/v2/alarms" to ProcDiveraEinsatzDataAll and passes the Tile along.
        GetURLAsync(DiveraURL & "/api/v2/alarms?accesskey=" & DiveraKey, GruppeID)
    End Sub

    Public Sub GetDiveraAllData(DiveraKey As String)
        ' wbCompletedURL recognises this answer by "/api/v2/pull/all" in the URL and hands it to
        ' ProcDiveraUnitData.
        DiveraDataCheckTS = Now
        GetURLAsync(DiveraURL & "/api/v2/pull/all?accesskey=" & DiveraKey)
    End Sub

    ''' <summary>
    ''' eMonitor-Antwort in ihre Einsätze (&lt;Einsatz&gt;) zerlegen und einzeln verarbeiten.
    ''' </summary>
    Private Sub ProcXMLeMonitor(XML As String, OvlNum As Integer)
        ' Each Einsatz element is processed on its own, so one answer can carry several incidents.
        For Each E In XtractXMLall(XML, "<Einsatz>", "</Einsatz>")
            ProcXMLeMonitorEinsatz(E, OvlNum)
        Next
        ' The OK status is set only when the answer explicitly reports Wartung as false. A missing
        ' tag or "true" leaves the status display unchanged.
        If XML.Contains("<Wartung>false</Wartung>") Then StatuseMonitor(Now.ToString("HH:mm:ss") & " - OK")
    End Sub

    ''' <summary>
    ''' Ein Einsatzmittel (&lt;Name&gt;, &lt;Alarmzeit&gt;) als Datensatz 42; "" wenn schon bekannt
    ''' (ProcDataEMonFzg prüft und führt Zeiten desselben Fahrzeugs zusammen).
    ''' </summary>
    Private Function ProcXMLeMonitorEinsatzEM(EMxml As String, EID As String) As String
        Dim EMName As String = HTMLtoText(XtractFirstLeer(EMxml, "<Name>", "</Name>"))
        Dim EN As Integer = EListeNr(EID)
        ' No line is built without a vehicle name or without a loaded incident for this ID.
        If EMName = "" Or EListe(EN) Is Nothing Then Return ""
        Dim F As New EDokuFahrzeugClass
        F.Name = DelimX(EMtoELIONnichtLeer(EMName))
        F.FMS = EMtoFMS(EMName)
        F.DateTimeZugeteilt = XDate(XtractFirstLeer(EMxml, "<Alarmzeit>", "</Alarmzeit>"))
        ' Builds a code-42 line stamped with the incident's start time and flagged "+", with the
        ' vehicle object as field 5. ProcDataEMonFzg then decides whether the line is new.
        Return ProcDataEMonFzg(EID & Delimiter & EListe(EN).ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "42" & Delimiter & "+" & Delimiter & F.ToString)
    End Function

    ''' <summary>
    ''' Einsatz-XML (Format des XML-Exports der Clients) als Einsatz mit den EDOKUXMLFILEGR*-Gruppen.
    ''' </summary>
    Private Sub ProcXML(Xml As String, Source As String)
        Dim W = Function(X As String, Tag As String) DelimX(HTMLtoText(XtractFirstLeer(X, "<" & Tag & ">", "</" & Tag & ">")))
        ' Zeit_Von must parse as a date. CDate throws otherwise, and with no Try here the error
        ' goes to the caller.
        Dim Beginn As Date = CDate(W(Xml, "Zeit_Von"))
        Dim EID As String = XtractFirstLeer(Xml, "<Einsatz id=""", """")
        ' Without an id attribute, the ID is built from the start time followed by hashes of the
        ' XML and of EigeneID.
        If EID = "" Then EID = Beginn.ToString("yyyyMMddHHmmss") & GetHash(Xml, 5) & GetHash(EigeneID, 2)
        ' Satz builds a line in the client field order: ID, time, EigeneID, code, "+", value.
        Dim Satz = Function(Zeit As Date, Code As String, Wert As String) EID & Delimiter & Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & Code & Delimiter & "+" & Delimiter & Wert
        Dim Strasse As String = W(Xml, "Strasse"), Hausnummer As String = ""
        ' A last word that starts with a digit is split off as the house number. "Hauptstr 12a"
        ' gives street "Hauptstr" and number "12a", while "Am Markt" stays as it is.
        If Strasse.Contains(" ") AndAlso IsNumeric(Strasse.Substring(Strasse.LastIndexOf(" ") + 1, 1)) Then
            Hausnummer = Strasse.Substring(Strasse.LastIndexOf(" ") + 1)
            Strasse = Strasse.Substring(0, Strasse.LastIndexOf(" "))
        End If
        ' When both type and keyword are empty the result is just "*", which the array below turns
        ' into "".
        Dim Stichwort As String = W(Xml, "Einsatz_Art") & "*" & W(Xml, "Alarmstichwort")
        Dim Ende As String = W(Xml, "Zeit_Bis")
        If Ende <> "" Then Ende = CDate(Ende).ToString("dd.MM.yy HH:mm:ss")
        Dim Alarmgeber As String = W(Xml, "Alarmgeber")
        If Alarmgeber <> "" Then Alarmgeber &= Delimiter2
        ' Code and value alternate; the loop steps by two and skips every pair whose value is
        ' empty.
        Dim Werte() As String = {"16", Beginn.ToString("dd.MM.yy HH:mm:ss"), "11", W(Xml, "Ort"), "12", Strasse, "13", Hausnummer, "14", W(Xml, "Ort_Zusatz"),
                                 "15", If(Stichwort = "*", "", Stichwort), "17", Ende, "103", Alarmgeber, "104", W(Xml, "Leitstellen_Nr")}
        Dim Zeilen As New List(Of String)
        For i As Integer = 0 To UBound(Werte) Step 2
            If Werte(i + 1) <> "" Then Zeilen.Add(Satz(Beginn, Werte(i), Werte(i + 1)))
        Next
        For Each Eintrag In XtractXMLall(Xml, "<Eintrag>", "</Eintrag>")
            ' Each Eintrag becomes a code-51 line stamped with its own Zeit, holding category, "0:
            ' Gesamt", sender, recipient and message, followed by a trailing Delimiter2.
            Zeilen.Add(Satz(CDate(W(Eintrag, "Zeit")), "51", W(Eintrag, "Kategorie") & Delimiter2 & "0: Gesamt" & Delimiter2 & W(Eintrag, "Absender") & Delimiter2 & W(Eintrag, "Empfaenger") & Delimiter2 & W(Eintrag, "Meldung") & Delimiter2))
        Next
        For Each Z In Zeilen
            ' Only results above 1 are logged and forwarded to the configured XML-file groups and
            ' to the master server.
            If ProcData(Z, True, eDokuXMLFileGrPri, eDokuXMLFileGrRW, eDokuXMLFileGrRO, False, Source) > 1 Then
                LogWrite(Z, "")
                s.SendToAllClients(Z & vbCrLf, eDokuXMLFileGrPri, eDokuXMLFileGrRW, eDokuXMLFileGrRO, edServerKey, 0, TCPsck.NetServer.MsgType.Data)
                If MasterCl IsNot Nothing AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Z & vbCrLf, MasterServerKey))
            End If
        Next
    End Sub

    Public Function GETHTTPstring(URL As String, Timeout As Integer) As String
        Try
            Using wb As New CGWebClient With {.Timeout = Timeout, .Proxy = HTTPProxy, .Encoding = System.Text.Encoding.UTF8}
                Return wb.DownloadString(URL)
            End Using
        Catch ex As Exception
            ' Any failure returns "", so callers cannot tell an error from an empty response.
            ErrLogWrite("GETHTTPstring: " & ex.Message & "/URL=" & URL)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Antworten von GetURLAsync/GetURLAsyncFS: Divera-Alarme und -Gruppen und FeuerSoftware-Operationen
    ''' verarbeiten; Antworten auf Aktions- und Alarm-URLs werden nicht ausgewertet.
    ''' </summary>
    Private Sub wbCompletedURL(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs)
        Dim wb As CGWebClient = sender
        ' Abfrage marks polling answers (Divera v2 URLs and the FeuerSoftware URL). Only these
        ' update the status display on error.
        Dim Abfrage As Boolean = wb.URLorg.Contains("/api/v2/") Or wb.URLorg = FeuerSoftwareURL
        Try
            ' e.Result is not read on this path, because reading it after a cancel or error
            ' throws.
            If e.Cancelled Or e.Error IsNot Nothing Then
                ErrLogWrite("wbCompletedURL: " & If(e.Error Is Nothing, "abgebrochen", e.Error.Message) & "/URL=" & wb.URLorg)
                If Abfrage Then StatuseMonitor(Now.ToString("HH:mm:ss") & " - Fehler!")
            ElseIf wb.URLorg.Contains("/api/v2/alarms") Then
                ProcDiveraEinsatzDataAll(e.Result, wb.URLorg, wb.Tile, "", "")
                StatuseMonitor(Now.ToString("HH:mm:ss") & " - OK")
            ElseIf wb.URLorg.Contains("/api/v2/pull/all") Then
                ProcDiveraUnitData(e.Result)
            ElseIf Abfrage Then
                ' FeuerSoftware: jede Operation wie ein Divera-Alarm; Referenz ist ihr Beginn (ms), bekannte kommen nicht neu
                For Each O In New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of FeuerSoftware_Einsatz())(e.Result)
                    ' The operation start in Unix milliseconds serves as the Divera id. ts_create
                    ' uses integer division, so 5,500 ms gives 5 s.
                    Dim T As Long = CLng((O.Start.ToUniversalTime - #1/1/1970#).TotalMilliseconds)
                    ProcDiveraEinsatz(New Divera_EinsatzV2 With {.id = T, .title = O.Keyword, .text = O.Facts, .address = O.Address, .ts_create = T \ 1000}, "", "", "")
                Next
                StatuseMonitor(Now.ToString("HH:mm:ss") & " - OK")
            End If
        Catch ex As Exception
            ErrLogWrite("wbCompletedURL: " & ex.ToString)
        End Try
        ' Runs after the Catch as well, so every web client is disposed once its answer is
        ' handled.
        wb.Dispose()
    End Sub

End Class
