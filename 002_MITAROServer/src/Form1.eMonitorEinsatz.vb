' Turns one incident message from an eMonitor source into an EDokuClass record and passes it on.
' The source's XML text E is read tag by tag: text fields, call words, time, address, coordinates,
' measures with their alarm codes, and messages. The parsed time decides whether the incident
' replaces the shared EinsatzAkt and starts the configured actions. It also decides whether an NBX
' request is sent for this source, tracked per EMoniIndex in NBXLast and NBXLastTS. The incident
' then goes out as a fixed sequence of delimited records (codes 111, 11–16, 18, 103, 104, 27, 51
' and 42). Each record goes to the log, the TCP clients of the incident's groups and the master
' connection, always under the same EID.
Imports System.Security.Cryptography
Imports MITARO_Server.ModGlobals
Imports System.Web.Script.Serialization

Partial Public Class Form1
    Inherits Form


    ''' <summary>
    ''' E is the XML text of one incident and EMoniIndex selects the per-source arrays (NBXURL,
    ''' NBXLast, NBXLastTS, eMonitorGr*). Nothing is returned; all results are side effects on
    ''' shared state and network sends.
    ''' </summary>
    Private Sub ProcXMLeMonitorEinsatz(ByVal E As String, ByVal EMoniIndex As Integer)
        Dim Einsatz As New EDokuClass
        ' The three coordinate pairs are read up front as raw strings; they are only converted and
        ' chosen between further down, once the reference check has passed.
        Dim XKoordinate = XtractFirstLeer(E, "<WGS_X>", "</WGS_X>")
        Dim YKoordinate = XtractFirstLeer(E, "<WGS_Y>", "</WGS_Y>")
        Dim FremdKoordX = XtractFirstLeer(E, "<FremdkoordinateX>", "</FremdkoordinateX>")
        Dim FremdKoordY = XtractFirstLeer(E, "<FremdkoordinateY>", "</FremdkoordinateY>")
        Dim AnfahrtsKoordX = XtractFirstLeer(E, "<AnfahrtskoordinateX>", "</AnfahrtskoordinateX>")
        Dim AnfahrtsKoordY = XtractFirstLeer(E, "<AnfahrtskoordinateY>", "</AnfahrtskoordinateY>")

        Einsatz.LstReferenz = XtractFirstLeer(E, "<Referenz>", "</Referenz>")
        ' A message without a Referenz is dropped before any state is touched or anything is sent.
        ' The reference is the key that ties repeated transmissions of one incident to the same
        ' EID.
        If Einsatz.LstReferenz = "" Then Exit Sub
        ' EIDRefGet is consulted first so that a reference already seen reuses its EID; only when
        ' this yields "" is a new EID built further down.
        Einsatz.EID = EIDRefGet(Einsatz.LstReferenz)

        Dim Bemerkung = HTMLtoText(XtractFirstLeer(E, "<Bemerkung>", "</Bemerkung>"))
        Dim AlarmInfo = HTMLtoText(XtractFirstLeer(E, "<Alarminfo>", "</Alarminfo>"))
        Dim Zusatzinfo = HTMLtoText(XtractFirstLeer(E, "<Zusatzinformationen>", "</Zusatzinformationen>"))
        Dim EOZusatzInfo = HTMLtoText(XtractFirstLeer(E, "<Einsatzort-Zusatzinformationen>", "</Einsatzort-Zusatzinformationen>")).Trim
        Dim Objekt = HTMLtoText(XtractFirstLeer(E, "<Objekt>", "</Objekt>"))
        ' Text is built as "Objekt / AlarmInfo / Zusatzinfo / " with a " / " after each non-empty
        ' part. The two optional parts below are only added while the text stays short.
        If Objekt <> "" Then Einsatz.Text += Objekt + " / "

        If AlarmInfo <> "" Then Einsatz.Text += AlarmInfo + " / "
        If Zusatzinfo <> "" Then Einsatz.Text += Zusatzinfo + " / "

        ' Bemerkung is only added if it and the text so far together stay under 99 characters. For
        ' example, 60 characters of text plus a 40-character remark gives 100, so the remark is
        ' left out.
        If Bemerkung <> "" AndAlso ((Bemerkung.Length + Einsatz.Text.Length) < 99) Then Einsatz.Text += Bemerkung + " / "
        ' The location note uses a limit of 110 and gets no trailing separator, so it can only
        ' ever be the last part.
        If EOZusatzInfo <> "" AndAlso ((EOZusatzInfo.Length + Einsatz.Text.Length) < 110) Then Einsatz.Text += EOZusatzInfo

        ' The trims strip the trailing " / " left by the last part. For example, "Brand / "
        ' becomes "Brand /" after Trim, then "Brand " after Trim("/"c) (if DelimX leaves it as
        ' is), and finally "Brand".
        Einsatz.Text = DelimX(Einsatz.Text.Trim)
        Einsatz.Text = Einsatz.Text.Trim("/"c).Trim

        Einsatz.MeldenderName = DelimX(HTMLtoText(XtractFirstLeer(E, "<Meldender>", "</Meldender>")))
        Einsatz.MeldenderTelefon = DelimX(HTMLtoText(XtractFirstLeer(E, "<Telefon>", "</Telefon>")))

        Einsatz.StichwortText = HTMLtoText(XtractFirstLeer(E, "<Stichwort>", "</Stichwort>"))
        Dim EKS As String = XtractFirstLeer(E, "<E-Key>", "</E-Key>")
        ' A "0-" or "1-" prefix is cut off with the 1-based Mid starting at the third character,
        ' so "1-B3" becomes "B3"; any other key is kept whole.
        If EKS.StartsWith("0-") Or EKS.StartsWith("1-") Then
            Einsatz.StichwortID = Mid(EKS, 3)
        Else
            Einsatz.StichwortID = EKS
        End If
        Dim EKS2 As String = XtractFirstLeer(E, "<E-Key2>", "</E-Key2>")
        ' For the second key, a value containing "null" is never stored, so StichwortID2 keeps
        ' whatever it had before.
        If EKS2.StartsWith("0-") Or EKS2.StartsWith("1-") Then
            If Not EKS2.Contains("null") Then Einsatz.StichwortID2 = Mid(EKS2, 3)
        Else
            If Not EKS2.Contains("null") Then Einsatz.StichwortID2 = EKS2
        End If

        Dim SText2 = HTMLtoText(XtractFirstLeer(E, "<Stichwort2>", "</Stichwort2>"))
        ' A second call word longer than 5 characters becomes the main one. The old main text and
        ' ID move to the second slot, so text and ID pairs stay matched after the swap.
        If SText2.Length > 5 Then
            Einsatz.StichwortText2 = Einsatz.StichwortText
            Einsatz.StichwortText = SText2
            Dim tmpSW As String = Einsatz.StichwortID
            Einsatz.StichwortID = Einsatz.StichwortID2
            Einsatz.StichwortID2 = tmpSW
        End If

        ' Now is the fallback if the tag cannot be converted by CDate. A time that parses but lies
        ' more than 30 days away from now, or outside the current year ±1, is replaced by now plus
        ' one minute. For example, a time 45 days old becomes Now+1 minute. Such a fallback time
        ' can never make NeueMeldung true below, because it is not earlier than Now+30 s.
        Einsatz.ZeitBeginn = Now
        Try
            Einsatz.ZeitBeginn = CDate(XtractFirstLeer(E, "<Zeit>", "</Zeit>"))
            If (Einsatz.ZeitBeginn.Year < Now.Year - 1) Or (Einsatz.ZeitBeginn.Year > Now.Year + 1) Or (Math.Abs(Now.Subtract(Einsatz.ZeitBeginn).TotalDays) > 30) Then
                Einsatz.ZeitBeginn = Now.AddMinutes(1)
            End If
        Catch ex As Exception
            Einsatz.ZeitBeginn = Now.AddMinutes(1)
        End Try

        Einsatz.Ort = HTMLtoText(XtractFirstLeer(E, "<Ortsteil>", "</Ortsteil>"))
        If Einsatz.Ort = "" Then Einsatz.Ort = HTMLtoText(XtractFirstLeer(E, "<Ort>", "</Ort>"))
        Einsatz.Strasse = HTMLtoText(XtractFirstLeer(E, "<Strasse>", "</Strasse>"))
        Dim Hausnummer As String = XtractFirstLeer(E, "<Strassenpunkt>", "</Strassenpunkt>")
        ' After spaces are removed, up to four leading zeros are stripped and ".000" is removed
        ' anywhere. For example, "0012.000" becomes "12" and "00 5" becomes "5".
        Hausnummer = Hausnummer.Replace(" ", "")
        If Hausnummer.StartsWith("0") Then Hausnummer = Hausnummer.Substring(1)
        If Hausnummer.StartsWith("0") Then Hausnummer = Hausnummer.Substring(1)
        If Hausnummer.StartsWith("0") Then Hausnummer = Hausnummer.Substring(1)
        If Hausnummer.StartsWith("0") Then Hausnummer = Hausnummer.Substring(1)
        Hausnummer = Hausnummer.Replace(".000", "")
        Einsatz.Hausnummer = Hausnummer

        ' The new EID is the start time as 14 digits (yyyyMMddHHmmss), then a 5-character hash of
        ' the reference, then a 2-character hash of EigeneID. EIDRefSet records it under the
        ' reference so the lookup at the top can find it next time.
        If Einsatz.EID = "" Then
            Einsatz.EID = Einsatz.ZeitBeginn.ToString("yyyyMMddHHmmss") + GetHash(Einsatz.LstReferenz, 5) + GetHash(EigeneID, 2)
            EIDRefSet(Einsatz.LstReferenz, Einsatz.EID, EigeneID)
        End If

        Dim KoordinatenRef = XtractFirstLeer(E, "<KoordinatenReihenfolge>", "</KoordinatenReihenfolge>")
        Dim KoordinatenX As Double = 0
        Dim KoordinatenY As Double = 0
        If (XKoordinate <> "") And (YKoordinate <> "") Then
            ' Val reads up to the first character it cannot use and gives 0 for an empty string,
            ' so the comma is turned into a dot first. For example, "8,123456" becomes 8.123456.
            KoordinatenX = Val(XKoordinate.Replace(",", "."))
            KoordinatenY = Val(YKoordinate.Replace(",", "."))
        End If
        ' The KoordinatenReihenfolge value chooses the source: "F" picks Fremdkoordinaten and "A"
        ' picks Anfahrtskoordinaten. This happens only if both values are present and Y is not
        ' "0"; otherwise the WGS values stay and the choice becomes "E".
        If (FremdKoordX <> "") And (FremdKoordY <> "") And (KoordinatenRef = "F") And (FremdKoordY <> "0") Then
            KoordinatenX = Val(FremdKoordX.Replace(",", "."))
            KoordinatenY = Val(FremdKoordY.Replace(",", "."))
        ElseIf KoordinatenRef = "F" Then
            KoordinatenRef = "E"
        End If
        If (AnfahrtsKoordX <> "") And (AnfahrtsKoordY <> "") And (KoordinatenRef = "A") And (AnfahrtsKoordY <> "0") Then
            KoordinatenX = Val(AnfahrtsKoordX.Replace(",", "."))
            KoordinatenY = Val(AnfahrtsKoordY.Replace(",", "."))
        ElseIf KoordinatenRef = "A" Then
            KoordinatenRef = "E"
        End If
        ' X is stored as east and Y as north. A target with precision 2 is only set when both
        ' values are non-zero; otherwise ZielN, ZielE and ZielPrecision keep their defaults, and
        ' record 18 and the NBX GPS part are skipped.
        If (KoordinatenY <> 0) And (KoordinatenX <> 0) Then
            Einsatz.ZielN = KoordinatenY
            Einsatz.ZielE = KoordinatenX
            Einsatz.ZielPrecision = 2
        End If

        Dim meldungen As New List(Of eMonitorMeldungClass)
        ' The call words become the first entries of the message list, sent as control-centre
        ' messages. The ID is added after "*", CR is dropped and LF becomes "/" so each message
        ' stays on one line.
        If Einsatz.StichwortText.Length > 5 Then
            Dim stmeldung As New eMonitorMeldungClass
            stmeldung.Meldung = Einsatz.StichwortText
            If Einsatz.StichwortID.Length > 0 Then stmeldung.Meldung += "*" + Einsatz.StichwortID
            stmeldung.Meldung = stmeldung.Meldung.Replace(vbCr, "").Replace(vbLf, "/")
            stmeldung.Einsatzmittel = "LeitSt"
            stmeldung.Empfaenger = "Stichwort 1"
            stmeldung.ZeitDT = Einsatz.ZeitBeginn
            meldungen.Add(stmeldung)
        End If
        If Einsatz.StichwortText2.Length > 5 Then
            Dim stmeldung As New eMonitorMeldungClass
            stmeldung.Meldung = Einsatz.StichwortText2
            If Einsatz.StichwortID2.Length > 0 Then stmeldung.Meldung += "*" + Einsatz.StichwortID2
            stmeldung.Meldung = stmeldung.Meldung.Replace(vbCr, "").Replace(vbLf, "/")
            stmeldung.Einsatzmittel = "LeitSt"
            stmeldung.Empfaenger = "Stichwort 2"
            stmeldung.ZeitDT = Einsatz.ZeitBeginn
            meldungen.Add(stmeldung)
        End If

        Dim mAlarms As New List(Of eMonitorMassAlarmClass)
        Dim Massnahmen As New Collection
        ' Measures are only read when both the measures and alarm sections are present. Both
        ' sections are matched through the measure time, which serves as the Collection key.
        If E.Contains("<Massnahmen>") And E.Contains("<Alarmierungen>") Then
            Dim Alarmxml = XtractFirstLeer(E, "<Massnahmen>", "</Massnahmen>")
            Dim MA = XtractXMLall(Alarmxml, "<Massnahme>", "</Massnahme>")
            For Each singleMA In MA
                Dim tMA As New eMonitorMassAlarmClass
                tMA.Massnahme = HTMLtoText(XtractFirstLeer(singleMA, "<Massnahmetext>", "</Massnahmetext>"))
                tMA.ZeitText = XtractFirstLeer(singleMA, "<Massnahmezeit>", "</Massnahmezeit>")
                ' Measures ending in " - Informationen" or containing " - Einsatzstelle" are
                ' blanked and so never stored.
                If tMA.Massnahme.EndsWith(" - Informationen") Then tMA.Massnahme = ""
                If tMA.Massnahme.Contains(" - Einsatzstelle") Then tMA.Massnahme = ""
                If tMA.Massnahme <> "" Then
                    ' Collection.Add throws on a key it already holds, so only the first measure
                    ' for a given time is kept and later ones with the same time are dropped.
                    If Not Massnahmen.Contains(tMA.ZeitText) Then
                        Massnahmen.Add(tMA, tMA.ZeitText)
                    End If
                End If
            Next

            Dim AlarmX = XtractFirstLeer(E, "<Alarmierungen>", "</Alarmierungen>")
            Dim Alarme = XtractXMLall(AlarmX, "<Alarmierung>", "</Alarmierung>")
            For Each Al In Alarme
                Dim alarmtext = XtractFirstLeer(Al, "<Alarmzeit>", "</Alarmzeit>")
                ' An alarm is joined to a measure only by equal time text. Its Codierung is
                ' appended comma-separated, so "" plus "A1" gives "A1", and then "B2" gives
                ' "A1,B2". Contains is a substring test, so a code found anywhere in the existing
                ' list is not added again. Nothing is appended while Codierung is Nothing.
                If Massnahmen.Contains(alarmtext) Then
                    If Al.Contains("<Codierung>") Then
                        Dim tMa1 As eMonitorMassAlarmClass = Massnahmen(alarmtext)
                        Dim Cod = XtractFirstLeer(Al, "<Codierung>", "</Codierung>")
                        If Not IsNothing(tMa1.Codierung) Then
                            If Not tMa1.Codierung.Contains(Cod) Then
                                If tMa1.Codierung.Trim = "" = False Then tMa1.Codierung += ","
                                tMa1.Codierung += Cod
                                ' Remove followed by Add stores the entry again under the same
                                ' key, which also moves it to the end of the Collection's order.
                                Massnahmen.Remove(tMa1.ZeitText)
                                Massnahmen.Add(tMa1, tMa1.ZeitText)
                            End If
                        End If
                    End If
                End If
            Next

            ' "&amp;" is decoded before the Tetra alarms are read. Their Geraetebezeichnung is
            ' added as a code, just as Codierung is.
            Dim TetraAlarmX = XtractFirstLeer(E, "<Tetra-Alarmierungen>", "</Tetra-Alarmierungen>").Replace("&amp;", "&")
            Dim TetraAlarms = XtractXMLall(TetraAlarmX, "<Tetra-Alarmierung>", "</Tetra-Alarmierung>")
            For Each Al In TetraAlarms
                Dim alarmtext = XtractFirstLeer(Al, "<Alarmzeit>", "</Alarmzeit>")
                If Massnahmen.Contains(alarmtext) Then
                    If Al.Contains("<Geraetebezeichnung>") Then
                        Dim tMa1 As eMonitorMassAlarmClass = Massnahmen(alarmtext)
                        Dim Cod = XtractFirstLeer(Al, "<Geraetebezeichnung>", "</Geraetebezeichnung>")
                        If Not IsNothing(tMa1.Codierung) Then
                            If Not tMa1.Codierung.Contains(Cod) Then
                                If tMa1.Codierung.Trim = "" = False Then tMa1.Codierung += ","
                                tMa1.Codierung += Cod
                                Massnahmen.Remove(tMa1.ZeitText)
                                Massnahmen.Add(tMa1, tMa1.ZeitText)
                            End If
                        End If
                    End If
                End If
            Next

            ' Each kept measure goes both to mAlarms, which feeds record 27, and to the message
            ' list as an "Alarmierung" entry, with its codes in brackets. mAlarms is ordered by
            ' the class's own comparison after the loop.
            For Each maEintrag In Massnahmen
                Dim tMa1 As eMonitorMassAlarmClass = maEintrag
                mAlarms.Add(tMa1)
                Dim tMeldung As New eMonitorMeldungClass
                tMeldung.Meldung = tMa1.Massnahme
                If tMa1.Codierung <> "" Then tMeldung.Meldung += " (" + tMa1.Codierung + ")"
                tMeldung.Meldung = tMeldung.Meldung.Replace(vbCr, "").Replace(vbLf, "/")
                tMeldung.Einsatzmittel = "LeitSt"
                tMeldung.Empfaenger = "Alarmierung"
                tMeldung.ZeitText = tMa1.ZeitText
                If tMeldung.Meldung <> "" Then
                    meldungen.Add(tMeldung)
                End If
            Next
            mAlarms.Sort()
        End If

        If E.Contains("<Meldungen>") And E.Contains("<Meldungtext>") Then
            Dim MxmlR = XtractFirstLeer(E, "<Meldungen>", "</Meldungen>")
            ' CRLF pairs are removed from the whole section before it is split into single
            ' messages. Line breaks left inside a text are then flattened as for the other
            ' messages.
            Dim MxmlR2 = MxmlR.Replace(vbCrLf, "")
            Dim MxmlRR = XtractXMLall(MxmlR2, "<Meldung>", "</Meldung>")
            For Each MxmlRa In MxmlRR
                Dim Meldung As New eMonitorMeldungClass
                Meldung.Meldung = HTMLtoText(DelimX(XtractFirstLeer(MxmlRa, "<Meldungtext>", "</Meldungtext>")))
                Meldung.Meldung = Meldung.Meldung.Replace(vbCr, "").Replace(vbLf, "/")
                ' The unit of each message is passed through DelimX, HTMLtoText and
                ' EMtoELIONnichtLeer in that order; messages with empty text are skipped.
                Meldung.Einsatzmittel = EMtoELIONnichtLeer(HTMLtoText(DelimX(XtractFirstLeer(MxmlRa, "<MeldungEM>", "</MeldungEM>"))))
                Meldung.ZeitText = XtractFirstLeer(MxmlRa, "<Meldungzeit>", "</Meldungzeit>")
                If Meldung.Meldung <> "" Then
                    meldungen.Add(Meldung)
                End If
            Next
            ' The list is only sorted when a Meldungen section exists. The call-word and alarm
            ' entries added earlier are then sorted together with these messages; otherwise they
            ' stay in the order they were added.
            meldungen.Sort()
        End If


        'Übermittlung seit letzter Meldung?
        Dim NeueMeldung As Boolean = False
        ' A new incident is accepted when none is active, its start time is at most 58 minutes old
        ' and less than 30 seconds in the future. For example, a start 10 minutes ago qualifies,
        ' but one 59 minutes ago does not.
        If (EinsatzAkt.Aktiv = 0) AndAlso ((Now.Subtract(Einsatz.ZeitBeginn).TotalMinutes <= 58)) Then
            NeueMeldung = True
        End If
        If (NeueMeldung) AndAlso (Einsatz.ZeitBeginn < Now.AddSeconds(30)) Then
            'OK, akzeptieren
        Else
            NeueMeldung = False
        End If

        'Neue Übermittlung nach alter Meldung?
        Dim EinsatzUebermittlung As Boolean = False
        ' While an incident is active, a later transmission counts as new only if it starts more
        ' than 2 minutes after the active one and is at most 60 minutes old. For example, with an
        ' active start of 12:00, a start of 12:01:30 is treated as the same incident, while 12:05
        ' is not.
        If (EinsatzAkt.Aktiv = 1) Then
            If (Einsatz.ZeitBeginn > EinsatzAkt.Zeit.AddMinutes(2)) Then
                If (Now.Subtract(Einsatz.ZeitBeginn).TotalMinutes <= 60) Then
                    EinsatzUebermittlung = True
                End If
            End If
        End If

        If NeueMeldung Or EinsatzUebermittlung Then
            ' EinsatzAkt is replaced by a fresh object rather than updated, and Aktiv = 1 blocks
            ' the first rule until something resets it.
            EinsatzAkt = New EinsatzClass
            EinsatzAkt.Zeit = Einsatz.ZeitBeginn
            EinsatzAkt.StichwortID = Einsatz.StichwortID
            EinsatzAkt.StichwortText = Einsatz.StichwortText
            EinsatzAkt.Text = Einsatz.Text
            EinsatzAkt.Ort = Einsatz.Ort
            EinsatzAkt.Strasse = Einsatz.Strasse
            EinsatzAkt.StrasseNummer = Trim(Einsatz.Strasse + " " + Einsatz.Hausnummer)
            EinsatzAkt.Hausnummer = Einsatz.Hausnummer
            EinsatzAkt.ZielPrecision = Einsatz.ZielPrecision
            EinsatzAkt.ZielN = Einsatz.ZielN
            EinsatzAkt.ZielE = Einsatz.ZielE
            EinsatzAkt.MeldenderName = Einsatz.MeldenderName
            EinsatzAkt.MeldenderTel = Einsatz.MeldenderTelefon
            EinsatzAkt.Aktiv = 1

            ' The AAF clients get the incident as one encrypted line, and the export file gets the
            ' raw XML with a "<!>" prefix. The reference is remembered and the file-check timer
            ' switches to its active interval before the actions run.
            If (sAAF.ClientCount > 0) And (AAFanALLE > 0) Then sAAF.SendToAllClients(Encrypt(EinsatzAkt.EinsatzClass2String(EinsatzAkt, Delimiter) + vbCrLf, AAFServerKey))
            If EinsatzExportFile <> "" Then eMonitorEinsatzExportToFile("<!>" + E)

            XMLAutoLetzterEinsatz = Einsatz.LstReferenz
            TimerAutoFileCheck.Interval = XMLIntervallAktiv
            AktionenAusfuehren(EinsatzAkt)
        End If


        ' The NBX request only runs when a URL longer than 10 characters is set for this source.
        If NBXURL(EMoniIndex).Length > 10 Then
            Dim NBX_GPS_Zielcode As String = ""
            Dim NBX_Einsatzcode As String = "$MSG"
            If Einsatz.ZielN <> 0 Then
                ' Coordinates become integers in millionths of a degree, padded to 8 digits. For
                ' example, 48.137154 becomes "48137154" and 8.5 becomes "08500000". CInt rounds
                ' half to even, and the whole code is cut to 140 characters.
                NBX_GPS_Zielcode = "$GPSN" + CInt(Einsatz.ZielN * 1000000).ToString("00000000") + "E" + CInt(Einsatz.ZielE * 1000000).ToString("00000000")
                NBX_GPS_Zielcode += Trim(Einsatz.Strasse + " " + Einsatz.Hausnummer) + "*"
                NBX_GPS_Zielcode += Einsatz.Ort.Trim
                If NBX_GPS_Zielcode.Length > 140 Then NBX_GPS_Zielcode = NBX_GPS_Zielcode.Substring(0, 140)
            End If

            ' The message part joins call word, place, street and text with "<BR>". One pass
            ' collapses doubled breaks, and the result is cut to 140 characters.
            If Einsatz.StichwortText <> "" Then NBX_Einsatzcode += Einsatz.StichwortText.Trim + "<BR>"
            If Einsatz.Ort <> "" Then NBX_Einsatzcode += Einsatz.Ort.Trim + "<BR>"
            If Einsatz.Strasse <> "" Then NBX_Einsatzcode += Trim(Einsatz.Strasse.Trim + " " + Einsatz.Hausnummer) + "<BR>"
            If Einsatz.Text <> "" Then NBX_Einsatzcode += Einsatz.Text.Trim
            NBX_Einsatzcode = NBX_Einsatzcode.Trim.Replace("<BR><BR>", "<BR>")
            If NBX_Einsatzcode.Length > 140 Then NBX_Einsatzcode = NBX_Einsatzcode.Substring(0, 140)

            If DebugMode Then DebugLogWrite("GetNBX: " + NBX_GPS_Zielcode + "/" + NBX_Einsatzcode)

            ' The request is sent only when the combined text differs from the last one sent for
            ' this source and the start time is not earlier than the last one sent. An older or
            ' unchanged transmission therefore triggers no second request.
            If (NBXLast(EMoniIndex) <> NBX_GPS_Zielcode + NBX_Einsatzcode) AndAlso (Einsatz.ZeitBeginn >= NBXLastTS(EMoniIndex)) Then
                GetNBXzielAsync(EMoniIndex, NBX_GPS_Zielcode, NBX_Einsatzcode)
                NBXLast(EMoniIndex) = NBX_GPS_Zielcode + NBX_Einsatzcode
                NBXLastTS(EMoniIndex) = Einsatz.ZeitBeginn
            End If
        End If


        Dim EM111 As String = ""
        Dim LstGruppen As String = ""

        ' Each record is EID, start time, EigeneID, record code, "+" and payload, separated by
        ' Delimiter; sub-fields use Delimiter2. Code 111 carries this source's three group
        ' settings. A record is logged and sent only when ProcDataEMon returns more than 1, and it
        ' is given a trailing CRLF before sending.
        EM111 = Einsatz.EID + Delimiter + Einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "111" + Delimiter + "+" + Delimiter + eMonitorGrPri(EMoniIndex) + Delimiter2 + eMonitorGrRW(EMoniIndex) + Delimiter2 + eMonitorGrRO(EMoniIndex)
        If ProcDataEMon(EM111, "") > 1 Then
            LogWrite(EM111, "")
            If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
            LstGruppen = EinsatzGruppen(Einsatz.EID)
            ' The TCP clients receive the record for the groups in LstGruppen under the record
            ' code; the master connection gets the same line encrypted with its own key, but only
            ' while connected.
            s.SendToAllClients(EM111, LstGruppen, edServerKey, 111, TCPsck.NetServer.MsgType.Data, "xxx")
            If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))
        End If

        ' The groups are read again after record 111 has been handled, whether or not it was sent.
        ' All later records use this lookup.
        LstGruppen = EinsatzGruppen(Einsatz.EID)

        If Einsatz.Ort <> "" Then
            EM111 = Einsatz.EID + Delimiter + Einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "11" + Delimiter + "+" + Delimiter + Einsatz.Ort
            If ProcDataEMon(EM111, "") > 1 Then
                LogWrite(EM111, "")
                If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
                s.SendToAllClients(EM111, LstGruppen, edServerKey, 11, TCPsck.NetServer.MsgType.Data, "xxx")
                If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))
            End If
        End If

        If Einsatz.Strasse <> "" Then
            EM111 = Einsatz.EID + Delimiter + Einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "12" + Delimiter + "+" + Delimiter + Einsatz.Strasse
            If ProcDataEMon(EM111, "") > 1 Then
                LogWrite(EM111, "")
                If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
                s.SendToAllClients(EM111, LstGruppen, edServerKey, 12, TCPsck.NetServer.MsgType.Data, "xxx")
                If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))
            End If
        End If

        If Einsatz.Hausnummer <> "" Then
            EM111 = Einsatz.EID + Delimiter + Einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "13" + Delimiter + "+" + Delimiter + Einsatz.Hausnummer
            If ProcDataEMon(EM111, "") > 1 Then
                LogWrite(EM111, "")
                If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
                s.SendToAllClients(EM111, LstGruppen, edServerKey, 13, TCPsck.NetServer.MsgType.Data, "xxx")
                If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))
            End If
        End If

        If Einsatz.Text <> "" Then
            EM111 = Einsatz.EID + Delimiter + Einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "14" + Delimiter + "+" + Delimiter + Einsatz.Text
            If ProcDataEMon(EM111, "") > 1 Then
                LogWrite(EM111, "")
                If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
                s.SendToAllClients(EM111, LstGruppen, edServerKey, 14, TCPsck.NetServer.MsgType.Data, "xxx")
                If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))
            End If
        End If

        If Einsatz.StichwortText <> "" Then
            ' The ID is always added after "*", so an empty ID leaves a trailing "*".
            EM111 = Einsatz.EID + Delimiter + Einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "15" + Delimiter + "+" + Delimiter + Einsatz.StichwortText + "*" + Einsatz.StichwortID
            If ProcDataEMon(EM111, "") > 1 Then
                LogWrite(EM111, "")
                If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
                s.SendToAllClients(EM111, LstGruppen, edServerKey, 15, TCPsck.NetServer.MsgType.Data, "xxx")
                If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))
            End If
        End If

        ' Record 16 is sent without any content check; its payload repeats the start time.
        EM111 = Einsatz.EID + Delimiter + Einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "16" + Delimiter + "+" + Delimiter + Einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss")
        If ProcDataEMon(EM111, "") > 1 Then
            LogWrite(EM111, "")
            If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
            s.SendToAllClients(EM111, LstGruppen, edServerKey, 16, TCPsck.NetServer.MsgType.Data, "xxx")
            If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))
        End If

        If Einsatz.ZielPrecision > 0 Then
            ' Coordinates go out as integers in millionths of a degree, followed by the precision.
            ' For example, 48.137154 becomes 48137154.
            EM111 = Einsatz.EID + Delimiter + Einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "18" + Delimiter + "+" + Delimiter + CInt(Einsatz.ZielN * 1000000).ToString + Delimiter2 + CInt(Einsatz.ZielE * 1000000).ToString + Delimiter2 + Einsatz.ZielPrecision.ToString
            If ProcDataEMon(EM111, "") > 1 Then
                LogWrite(EM111, "")
                If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
                s.SendToAllClients(EM111, LstGruppen, edServerKey, 18, TCPsck.NetServer.MsgType.Data, "xxx")
                If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))

                ' A note about the coordinates is only added when F or A coordinates were actually
                ' used. It is added after the list was sorted, stamped with Now, and so goes out
                ' after the other messages.
                If (KoordinatenRef = "F") Or (KoordinatenRef = "A") Then
                    Dim KoordMeldung As New eMonitorMeldungClass
                    KoordMeldung.Meldung = "Neue Koordinaten: " + Einsatz.ZielN.ToString("0.000000").Replace(",", ".") + "," + Einsatz.ZielE.ToString("0.000000").Replace(",", ".")
                    If KoordinatenRef = "E" Then KoordMeldung.Meldung += " (Einsatzkoordinaten)"
                    If KoordinatenRef = "F" Then KoordMeldung.Meldung += " (Fremdkoordinaten)"
                    If KoordinatenRef = "A" Then KoordMeldung.Meldung += " (Anfahrtskoordinaten)"
                    KoordMeldung.Einsatzmittel = "LeitSt"
                    KoordMeldung.Empfaenger = "Einsatz"
                    KoordMeldung.ZeitDT = Now
                    If KoordMeldung.Meldung <> "" Then meldungen.Add(KoordMeldung)
                End If
            End If
        End If

        If (Einsatz.MeldenderName.Trim <> "") Or (Einsatz.MeldenderTelefon.Trim <> "") Then
            ' The caller's name and phone go out as one record when either of them is not blank.
            EM111 = Einsatz.EID + Delimiter + Einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "103" + Delimiter + "+" + Delimiter + Einsatz.MeldenderName + Delimiter2 + Einsatz.MeldenderTelefon
            If ProcDataEMon(EM111, "") > 1 Then
                LogWrite(EM111, "")
                If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
                s.SendToAllClients(EM111, LstGruppen, edServerKey, 103, TCPsck.NetServer.MsgType.Data, "xxx")
                If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))
            End If
        End If

        ' The reference record 104 is built for every message that got this far.
        EM111 = Einsatz.EID + Delimiter + Einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "104" + Delimiter + "+" + Delimiter + Einsatz.LstReferenz
        If ProcDataEMon(EM111, "") > 1 Then
            LogWrite(EM111, "")
            If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
            s.SendToAllClients(EM111, LstGruppen, edServerKey, 104, TCPsck.NetServer.MsgType.Data, "xxx")
            If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))
        End If

        If mAlarms.Count > 0 Then
            Dim EmAlarm As String = ""
            Dim wb As Integer = 0
            ' Each measure adds "text @HH:mm:ss, " using its ZeitDT. Once the text is longer than
            ' 250 characters and more measures remain, the rest are only counted. For example,
            ' with 10 measures and the limit passed at the 6th, the text ends in "+ 4 Weitere".
            For i = 0 To mAlarms.Count - 1
                wb += 1
                Dim tMa1 = mAlarms(i)
                EmAlarm += tMa1.Massnahme + " "
                EmAlarm += "@" + tMa1.ZeitDT.ToString("HH:mm:ss") + ", "
                If EmAlarm.Length > 250 Then
                    If (wb < mAlarms.Count) Then
                        EmAlarm += "+ " + Format(mAlarms.Count - wb, "") + " Weitere"
                        Exit For
                    End If
                End If
            Next
            Einsatz.Alarmschleifen = DelimX(EmAlarm.Trim)
            ' After Trim, the trailing comma of the last entry is removed; a text ending in
            ' "Weitere" has no trailing comma to remove.
            If Einsatz.Alarmschleifen.EndsWith(",") Then Einsatz.Alarmschleifen = Einsatz.Alarmschleifen.Substring(0, Einsatz.Alarmschleifen.Length - 1)
            EM111 = Einsatz.EID + Delimiter + Einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "27" + Delimiter + "+" + Delimiter + Einsatz.Alarmschleifen
            If ProcDataEMon(EM111, "") > 1 Then
                LogWrite(EM111, "")
                If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
                s.SendToAllClients(EM111, LstGruppen, edServerKey, 27, TCPsck.NetServer.MsgType.Data, "xxx")
                If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))
            End If
        End If


        If meldungen.Count > 0 Then
            For Each Meldung In meldungen
                ' Each message becomes a code 51 record stamped with its ZeitDT. The fixed fields
                ' "LEIS" and "0: Gesamt" come first, then unit, receiver and text, and the record
                ' ends with a Delimiter2.
                EM111 = Einsatz.EID + Delimiter + Meldung.ZeitDT.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "51" + Delimiter + "+" + Delimiter + "LEIS" + Delimiter2 + "0: Gesamt" + Delimiter2 + Meldung.Einsatzmittel + Delimiter2 + Meldung.Empfaenger + Delimiter2 + Meldung.Meldung + Delimiter2
                If ProcDataEMon(EM111, "") > 1 Then
                    LogWrite(EM111, "")
                    If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
                    s.SendToAllClients(EM111, LstGruppen, edServerKey, 51, TCPsck.NetServer.MsgType.Data, "xxx")
                    If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))
                End If
            Next
        End If

        If E.Contains("<Einsatzmittelliste>") Then
            Dim LstE = XtractFirstLeer(E, "<Einsatzmittelliste>", "</Einsatzmittelliste>")
            If LstE.Contains("<Einsatzmittel>") Then
                Dim LstEm = XtractXMLall(LstE, "<Einsatzmittel>", "</Einsatzmittel>")
                For Each EM In LstEm
                    ' Each unit entry is formatted by ProcXMLeMonitorEinsatzEM with this EID. Only
                    ' a non-empty result is logged and sent as code 42; these records are not
                    ' passed through ProcDataEMon here.
                    EM111 = ProcXMLeMonitorEinsatzEM(EM, Einsatz.EID)
                    If EM111 <> "" Then
                        LogWrite(EM111, "")
                        If Not EM111.EndsWith(vbCrLf) Then EM111 += vbCrLf
                        s.SendToAllClients(EM111, LstGruppen, edServerKey, 42, TCPsck.NetServer.MsgType.Data, "xxx")
                        If MasterCl IsNot Nothing Then If MasterCl.IsConnected Then MasterCl.SendData(Encrypt(EM111, MasterServerKey))
                    End If
                Next
            End If
        End If

    End Sub


End Class
