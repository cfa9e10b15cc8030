' Turns incoming messages into server state and forwards them. JSON events from a TETRA control
' connection are picked out by their "type" marker: radio events fill radio slots, status and
' position events update status and GPS, and SDS and call events are re-encoded as delimited,
' encrypted lines for AAF clients. Delimited ":TC:" lines from those clients travel the other way,
' as JSON SDS requests over whichever TETRA client is connected. ProcData files delimited mission
' records into the Paket row of their mission, rejects duplicates and stale records, keeps the
' EListe entry and the current mission EinsatzAkt in step, and reports the outcome through its
' return code.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text.Encoding
Imports System.Net.Sockets
Imports System.Math
Imports System.Web.Script.Serialization


Partial Public Class Form1
    Inherits Form


    ''' <summary>
    ''' Handles one JSON text holding a single object or an array. The type checks below are
    ''' independent, so a text with several type markers runs every matching block on the same
    ''' input. Any exception ends processing and is logged together with the raw text.
    ''' </summary>
    Private Sub ProcDataTETRAcontrol(T As String)


        Try


            T = T.Trim

            ' Wrapping a lone object in brackets lets every block deserialize into an array, e.g.
            ' {...} becomes [{...}].
            If Not T.StartsWith("[") Then T = "[" + T + "]"

            If T.Contains("""type"":""radio"",") Then
                Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer
                Dim result As WSdev() = ser.Deserialize(Of WSdev())(T)
                Dim I As Integer
                Dim ID1 As String = ""
                Dim ID2 As String = ""

                ' Idx values of slots 1 to 4 are captured before the update; comparing them with
                ' ID2 afterwards shows whether the set of radios changed. For example, Idx 1, 2,
                ' 0, 0 gives "1200".
                ID1 = TCgeraet(1).Idx.ToString + TCgeraet(2).Idx.ToString + TCgeraet(3).Idx.ToString + TCgeraet(4).Idx.ToString
                For I = LBound(result) To UBound(result)
                    Dim I2 As Integer = result(I).radioID
                    ' radioID doubles as the slot index, and entries outside the array bounds are
                    ' skipped.
                    If I2 >= 0 And I2 <= UBound(TCgeraet) Then
                        TCgeraet(I2).Idx = result(I).radioID
                        TCgeraet(I2).GSSI = result(I).GSSI
                        TCgeraet(I2).GSSIname = result(I).GSSIname

                        ' The boolean enable flags are stored on the slot as 1 or 0.
                        If result(I).enaHMD Then
                            TCgeraet(I2).HomeDisplay = 1
                        Else
                            TCgeraet(I2).HomeDisplay = 0
                        End If

                        If result(I).enaLIP Then
                            TCgeraet(I2).LIP = 1
                        Else
                            TCgeraet(I2).LIP = 0
                        End If

                        If result(I).enaSDSRC Then
                            TCgeraet(I2).RC = 1
                        Else
                            TCgeraet(I2).RC = 0
                        End If

                        If result(I).enaCallOut Then
                            TCgeraet(I2).CallOut = 1
                        Else
                            TCgeraet(I2).CallOut = 0
                        End If

                        TCgeraet(I2).Mode = result(I).mode
                        TCgeraet(I2).Name = result(I).radioName

                        ' An inactive radio gets a fresh object in its slot, so none of the values
                        ' just copied are kept.
                        If result(I).active < 1 Then
                            TCgeraet(I2) = New TETRAgeraetClass()
                        End If


                    End If
                Next
                ID2 = TCgeraet(1).Idx.ToString + TCgeraet(2).Idx.ToString + TCgeraet(3).Idx.ToString + TCgeraet(4).Idx.ToString

                ' The KA list is pushed only when the slot set changed and the AAF listener has
                ' clients. Send failures are swallowed, so UpdateTCstatus still runs.
                If ID1 <> ID2 AndAlso AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
                    Try
                        Dim A As String = ""
                        For I = 1 To 4
                            ' Only slots with a positive Idx are listed, each prefixed by
                            ' Delimiter.
                            If TCgeraet(I).Idx > 0 Then A += Delimiter + TCgeraet(I).ToString()
                        Next I
                        ' The timestamp is written in the de-DE culture, and the whole line, CR/LF
                        ' included, is encrypted with AAFServerKey.
                        sAAF.SendToAllClients(Encrypt(":KA:" + Delimiter + Now.ToString(New System.Globalization.CultureInfo("de-DE")) + A + vbCrLf, AAFServerKey))
                    Catch ex As Exception

                    End Try
                End If

                UpdateTCstatus()

            End If

            If T.Contains("""type"":""sds"",") Then
                Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer
                Dim result As WSsds() = ser.Deserialize(Of WSsds())(T)
                ' An empty array makes result(0) throw, which lands in the outer catch and skips
                ' the remaining type blocks.
                If Not IsNothing(result(0)) Then
                    Dim I As Integer
                    For I = LBound(result) To UBound(result)
                        If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
                            ' Line breaks are stripped from the SDS text because each forwarded
                            ' message ends with vbCrLf. DelimX is applied to the text field only.
                            sAAF.SendToAllClients(Encrypt(":TC:" + Delimiter + "SDSIN" + Delimiter & result(I).radioID & Delimiter + result(I).srcSSI + Delimiter + DelimX(result(I).text.Replace(vbCr, "").Replace(vbLf, "")) + vbCrLf, AAFServerKey))
                        End If
                    Next I
                End If
            End If

            If T.Contains("""type"":""call"",") Then
                Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer
                Dim result As WScall() = ser.Deserialize(Of WScall())(T)
                If Not IsNothing(result(0)) Then
                    Dim I As Integer
                    For I = LBound(result) To UBound(result)
                        If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
                            ' Start and end times travel as the Int64 from DateTime.ToBinary, so a
                            ' receiver can rebuild them, Kind included, with DateTime.FromBinary.
                            sAAF.SendToAllClients(Encrypt(":TC:" + Delimiter + "CALL" + Delimiter & result(I).radioID & Delimiter + result(I).ID + Delimiter + result(I).destSSI + Delimiter + result(I).destName + Delimiter + result(I).srcSSI + Delimiter + result(I).srcName + Delimiter + result(I).srcOPTA + Delimiter + result(I).radioName + Delimiter + result(I).tsStart.ToBinary.ToString + Delimiter + result(I).tsEnd.ToBinary.ToString + vbCrLf, AAFServerKey))
                        End If
                    Next I
                End If
            End If


            If T.Contains("""type"":""status"",") Then
                Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer
                Dim result As WSstatus() = ser.Deserialize(Of WSstatus())(T)
                If Not IsNothing(result(0)) Then
                    Dim I As Integer
                    For I = LBound(result) To UBound(result)
                        ' Val turns non-numeric text into 0. Only statuses 1 to 4 and 6 to 8 are
                        ' passed on, so 0, 5 and anything from 9 up are dropped.
                        If (CInt(Val(result(I).status)) > 0 And CInt(Val(result(I).status)) < 5) Or (CInt(Val(result(I).status)) > 5 And CInt(Val(result(I).status)) < 9) Then
                            ' The timestamp is shifted by the local UTC offset at that moment,
                            ' e.g. 10:00 with a +02:00 offset becomes 12:00.
                            result(I).ts = result(I).ts.Add(TimeZoneInfo.Local.GetUtcOffset(result(I).ts))
                            SetStatus(result(I).srcSSI, result(I).status, result(I).ts)
                        End If
                    Next I
                End If

            End If


            If T.Contains("""type"":""pos"",") Then

                Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer
                Dim result As WSpos() = ser.Deserialize(Of WSpos())(T)
                If Not IsNothing(result(0)) Then
                    Dim I As Integer
                    For I = LBound(result) To UBound(result)
                        ' PointF takes X before Y, so longitude becomes X and latitude becomes Y.
                        ProcGPSStatus(result(I).srcSSI, New PointF(result(I).Lon, result(I).Lat))
                    Next I
                End If

            End If

        Catch ex As Exception
            ErrLogWrite("ProcDataTETRAcontrol: " + T + " / " + ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Turns a delimited ":TC:" command from an AAF client into a JSON SDS request for the TETRA
    ''' control client. Nothing is sent when neither client exists or is connected.
    ''' </summary>
    Public Sub ProcDataAAFTC(T As String)
        Try
            Dim CID As Integer = 0

            If IsNothing(TCCl) And IsNothing(TCClS) Then Exit Sub
            If Not IsNothing(TCCl) AndAlso TCCl.IsConnected Then CID = 1
            ' When both clients are connected this later check wins, so TCClS is used.
            If Not IsNothing(TCClS) AndAlso TCClS.IsConnected Then CID = 2
            If CID = 0 Then Exit Sub

            If T.StartsWith(":TC:") AndAlso T.Contains(Delimiter) Then
                ' The line is trimmed before splitting so that a trailing CR/LF does not end up in
                ' the last field. Field 0 holds ":TC:" and field 1 the command.
                Dim GET1 As String() = Split(T.Trim, Delimiter)
                ' LIP needs at least four fields: the radio in field 2 and the destination SSI in
                ' field 3. It sends a fixed location request text with protocol 10.
                If UBound(GET1) > 2 AndAlso GET1(1) = "LIP" Then
                    Dim Ev As New WSsds
                    ' Val yields 0 for a non-numeric radio field instead of failing.
                    Ev.radioID = Val(GET1(2))
                    Ev.destSSI = GET1(3).Trim
                    Ev.text = "LOCATION REPORT REQUEST"
                    Ev.ProtocolID = 10

                    If CID = 1 Then TCCl.SendDataByte(WSSencodeMessage(ToJSON(Ev), 1))
                    If CID = 2 Then TCClS.SendDataByte(WSSencodeMessage(ToJSON(Ev), 1))
                End If
                ' SDS needs at least eight fields. Radio, destination SSI and protocol are in
                ' fields 2 to 4, the text is in field 7 and an optional remark is in field 8;
                ' fields 5 and 6 are not read. For example, fields :TC:, SDS, 2, 4711, 140, a, b,
                ' Hello send Hello to SSI 4711 via radio 2 with protocol 140.
                If UBound(GET1) > 6 AndAlso GET1(1) = "SDS" Then
                    Dim Ev As New WSsds
                    Ev.radioID = Val(GET1(2))
                    Ev.destSSI = GET1(3).Trim
                    Ev.ProtocolID = Val(GET1(4))
                    Ev.text = GET1(7).Trim
                    If UBound(GET1) > 7 Then Ev.remark = GET1(8)

                    If CID = 1 Then TCCl.SendDataByte(WSSencodeMessage(ToJSON(Ev), 1))
                    If CID = 2 Then TCClS.SendDataByte(WSSencodeMessage(ToJSON(Ev), 1))
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("ProcDataAAFTC: " + T + " / " + ex.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' Files one delimited record (field 0 mission ID, 1 timestamp, 3 numeric code, 5 payload) into
    ''' the Paket row of its mission. It returns the code on success, and the code itself without
    ''' storing for codes below 10 and for 90. It returns -2 for a LoeschCode deletion marker and -1
    ''' for other deletion markers, exact duplicates and stale records. It returns 0 on error, on a
    ''' blank primary group in a 111 record, or when the record has fewer than six fields.
    ''' </summary>
    Private Function ProcData(T As String, NoRefresh As Boolean, GruppePRI As String, GruppeRW As String, GruppeRO As String, Optional CheckTimeStamp As Boolean = False, Optional SOURCE As String = "") As Integer
        Dim STATUS2 As Integer = 0
        Dim EID1 As String = ""

        Dim GET1 As String() = Split(T, Delimiter)

        If Not IsNothing(GET1(0)) AndAlso UBound(GET1) >= 5 Then

            Try
                ' Val makes a non-numeric code 0, which the next check returns unchanged.
                Dim CID As Integer = Val(GET1(3))

                If CID < 10 Or CID = 90 Then
                    ProcData = CID
                    Exit Function
                End If

                STATUS2 = CID
                EID1 = GET1(0)

                ' A code-10 payload of "----" followed by LoeschCode means delete (-2). It must be
                ' tested before the plain "----" check below, which would otherwise return -1.
                If CID = 10 AndAlso LoeschCode <> "" AndAlso GET1(5).StartsWith("----" + LoeschCode) Then
                    ProcData = -2
                    Exit Function
                End If

                If CID = 10 AndAlso GET1(5).StartsWith("----") Then
                    ProcData = -1
                    Exit Function
                End If

                ' EP selects the Paket row and EL the EListe slot, both looked up by mission ID.
                Dim EP As Integer = PaketNr(EID1)
                Dim EL As Integer = EListeNr(EID1)

                Dim TS As Date = Now

                Try
                    ' Date.Parse checks the text, the implicit conversion on the next line sets
                    ' TS, and any failure leaves TS at the receive time.
                    TS = Date.Parse(GET1(1))
                    TS = GET1(1)
                Catch ex As Exception
                    TS = Now
                End Try

                'Alle außer Live-update-Codes
                If CID < 40 Or CID > 100 And CID < 200 Then
                    ' And binds tighter than Or, so this branch takes codes below 40 and 101 to
                    ' 199. Here a row keeps one slot per code: a slot with the same code is
                    ' replaced, otherwise the first free slot is filled. If the row is full and no
                    ' slot matches, nothing is stored and the code is still returned.
                    For I As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                        ' Slots that are Nothing or an empty string both count as free.
                        If Not IsNothing(Paket(EP, I)) AndAlso Paket(EP, I) <> "" Then
                            If Paket(EP, I) = T Then
                                ProcData = -1
                                Exit Function
                            End If

                            Dim GEP1 As String() = Split(Paket(EP, I), Delimiter)

                            If UBound(GEP1) > 2 AndAlso GEP1(3) = GET1(3) Then
                                ' With CheckTimeStamp, a record that is not strictly newer than
                                ' the stored record of the same code is rejected. An unreadable
                                ' stored timestamp counts as 01.01.2000, so almost any incoming
                                ' record wins.
                                If CheckTimeStamp = True Then
                                    Dim TS1 As Date
                                    Try
                                        TS1 = GEP1(1)
                                    Catch ex As Exception
                                        TS1 = "01.01.2000 00:00:00"
                                    End Try
                                    If TS <= TS1 Then
                                        ProcData = -1
                                        Exit Function
                                    End If
                                End If

                                ' A 111 record whose first Delimiter2 part, the primary group, is
                                ' blank returns 0 and leaves the stored permissions untouched.
                                If CID = 111 Then
                                    Dim ARR11 As String() = Split(GET1(5), Delimiter2)
                                    If ARR11(0).Trim = "" Then
                                        ProcData = 0
                                        Exit Function
                                    End If
                                End If

                                Paket(EP, I) = T
                                Exit For
                            End If
                        Else
                            ' When a mission's first record meets an empty row and a primary group
                            ' is given, a 111 permission record is built into slot 0. It is
                            ' logged, sent to group-filtered clients and sent encrypted to a
                            ' connected master, and the incoming record moves to slot 1. The built
                            ' record has the layout ID, time, EigeneID, 111, "+", then the three
                            ' groups joined by Delimiter2.
                            If I = 0 And CID <> 111 Then
                                If GruppePRI <> "" Then
                                    Paket(EP, 0) = EID1 + Delimiter + TS.ToString("dd.MM.yy HH:mm:ss") & Delimiter + EigeneID & Delimiter + "111" & Delimiter & "+" & Delimiter & GruppePRI & Delimiter2 & GruppeRW & Delimiter2 & GruppeRO
                                    LogWrite(Paket(EP, 0), "")
                                    s.SendToAllClients(Paket(EP, 0) + vbCrLf, GruppePRI, "$" + GruppeRW, "$" + GruppeRO, edServerKey, CID, TCPsck.NetServer.MsgType.Data)
                                    If IsNothing(MasterCl) = False AndAlso MasterCl.IsConnected = True Then MasterCl.SendData(Encrypt(Paket(EP, 0), MasterServerKey) + vbCrLf)
                                    ' Changing the loop variable does no harm because Exit For
                                    ' follows the store.
                                    I = 1
                                End If
                            End If
                            Paket(EP, I) = T
                            Exit For
                        End If

                    Next I

                    'EID Referenz für einsatzmittelbindungen ggf. updaten
                    If CID = 104 Then
                        ' Code 104 updates the mission ID reference from the payload, the mission
                        ' ID and field 2.
                        EIDRefSet(GET1(5), EID1, GET1(2))
                    End If

                    ' The list entry is marked for master/slave sync unless refreshing is
                    ' suppressed. This runs before a missing entry is created below, so a
                    ' brand-new mission is not stamped here.
                    If IsNothing(EListe(EL)) = False And Not NoRefresh Then
                        EListe(EL).ZeitUpdate = Now
                        EListe(EL).MasterSlaveSync = 1
                    End If

                    ' Codes 10 to 20 and 111 describe the mission itself. They create the EListe
                    ' entry on first use with the caller's groups, then copy the payload into the
                    ' field for the code; codes 18 to 20 set no EListe field.
                    If CID >= 10 And CID <= 20 Or CID = 111 Then
                        If EListe(EL) Is Nothing Then
                            EListe(EL) = New EDokuListeClass
                            EListe(EL).GruppePri = GruppePRI
                            EListe(EL).GruppenRW = GruppeRW
                            EListe(EL).GruppenRO = GruppeRO
                            If SOURCE <> "" Then EListe(EL).SOURCE = SOURCE
                            If SOURCE = "DIVERA" Then EListe(EL).DiveraAlarmSent = 1
                        End If
                        EListe(EL).EID = EID1
                        If CID = 10 Then EListe(EL).EinsatzNr = GET1(5)
                        If CID = 11 Then EListe(EL).Ort = GET1(5)
                        If CID = 12 Then EListe(EL).Strasse = GET1(5)
                        If CID = 13 Then EListe(EL).Hausnummer = GET1(5)
                        If CID = 14 Then EListe(EL).Text = GET1(5)
                        If CID = 15 Then EListe(EL).StichwortText = GET1(5)
                        ' Payload times are parsed as de-DE dates. A bad value goes to the outer
                        ' catch and returns 0, while the record remains in Paket.
                        If CID = 16 Then EListe(EL).ZeitBeginn = Date.Parse(GET1(5), New System.Globalization.CultureInfo("de-DE"))
                        If CID = 17 Then EListe(EL).ZeitEnde = Date.Parse(GET1(5), New System.Globalization.CultureInfo("de-DE"))
                        If CID = 111 And GET1(5).Contains(Delimiter2) Then

                            Dim ARR11 As String() = Split(GET1(5), Delimiter2)
                            ' A blank primary group falls back to the caller's GruppePRI; if that
                            ' is blank too, 0 is returned and the record remains in Paket. The
                            ' payload contains Delimiter2, so there are at least two parts, and
                            ' read-only groups change only when a third part is present.
                            If ARR11(0).Trim = "" Then ARR11(0) = GruppePRI
                            If ARR11(0).Trim = "" Then
                                ProcData = 0
                                Exit Function
                            End If
                            EListe(EL).GruppePri = ARR11(0)
                            EListe(EL).GruppenRW = ARR11(1)
                            If UBound(ARR11) > 1 Then EListe(EL).GruppenRO = ARR11(2)
                            EListe(EL).PermissionChanged = True

                            If SOURCE <> "" Then EListe(EL).SOURCE = SOURCE
                        End If

                        If SOURCE = "DIVERA" Then EListe(EL).DiveraAlarmSent = 1

                        ' Both flags signal that the mission list must be redrawn.
                        EinsatzListeAktualisiert = 1
                        UpdateListViewNeeded = 1

                        ' Failures in this block are logged without aborting, so the list refresh
                        ' below still runs.
                        Try
                            Dim TE As Date = Date.Parse(GET1(1))
                            ' The current mission is fed only while the record is under 330
                            ' seconds (5 minutes 30 seconds) old and eDokuAutoZeit was set within
                            ' the last 20 seconds.
                            If (Now.Subtract(TE).TotalSeconds < 60 * 5 + 30) And (Now.Subtract(eDokuAutoZeit).TotalSeconds < 20) Then

                                EinsatzAkt.Aktiv = 1
                                If CID = 11 Then EinsatzAkt.Ort = GET1(5)
                                If CID = 12 Then
                                    EinsatzAkt.Strasse = GET1(5)
                                    If EinsatzAkt.StrasseNummer.Trim = "" Then EinsatzAkt.StrasseNummer = GET1(5)
                                End If
                                ' StrasseNummer is seeded with the street when empty and gets the
                                ' house number appended once, e.g. "Hauptstrasse" and "5" give
                                ' "Hauptstrasse 5". A house number that arrives before the street
                                ' is not appended, because StrasseNummer is still blank at that
                                ' point.
                                If CID = 13 Then
                                    EinsatzAkt.Hausnummer = GET1(5)
                                    If Not EinsatzAkt.StrasseNummer.Contains(EinsatzAkt.Hausnummer) And EinsatzAkt.StrasseNummer.Trim <> "" Then EinsatzAkt.StrasseNummer += " " + EinsatzAkt.Hausnummer
                                End If
                                If CID = 14 Then EinsatzAkt.Text = GET1(5)
                                If CID = 15 Then EinsatzAkt.StichwortText = GET1(5)
                                If CID = 16 Then EinsatzAkt.Zeit = Date.Parse(GET1(5), New System.Globalization.CultureInfo("de-DE"))
                                If CID = 18 AndAlso GET1(5).Contains(Delimiter2) Then
                                    'Ziel-Koordinaten
                                    Dim ARR2 As String() = GET1(5).Split(Delimiter2)
                                    ' Target coordinates need exactly three parts: north and east
                                    ' in millionths of a degree, then a precision. For example,
                                    ' 48137154, 11575490 and 10 give 48.137154, 11.57549 and 10.
                                    If UBound(ARR2) = 2 Then
                                        EinsatzAkt.ZielN = Val(ARR2(0)) / 1000000
                                        EinsatzAkt.ZielE = Val(ARR2(1)) / 1000000
                                        EinsatzAkt.ZielPrecision = Val(ARR2(2))
                                    End If

                                End If

                            End If
                        Catch ex As Exception
                            ErrLogWrite("ProcDataAktuell: " + T + " / " + ex.ToString())
                        End Try

                        If Not NoRefresh Then
                            UpdateListView()
                        End If

                    End If
                ElseIf CID = 42 Or CID = 43 Or CID = 45 Or CID = 46 Or CID = 61 Or CID = 66 Or CID = 71 Then
                    ' These codes keep one slot per code and key, where the key is the payload's
                    ' first Delimiter2 part. A matching slot is replaced, otherwise the record
                    ' takes the first free slot. Payloads without Delimiter2 never match, so each
                    ' takes a free slot.
                    For I As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                        If Not IsNothing(Paket(EP, I)) AndAlso Paket(EP, I) <> "" Then
                            If Paket(EP, I) = T Then
                                ProcData = -1
                                Exit Function
                            End If

                            Dim GEP1 As String() = Split(Paket(EP, I), Delimiter)

                            'Neues Paket ersetzt Daten - aber nur wenn neuer als vorhandener Timestamp
                            If UBound(GEP1) > 4 And UBound(GET1) > 4 Then
                                If GEP1(3) = GET1(3) Then
                                    If GEP1(5).Contains(Delimiter2) AndAlso GET1(5).Contains(Delimiter2) Then
                                        Dim ARR5 As String() = Split(GET1(5), Delimiter2)
                                        Dim ARR6 As String() = Split(GEP1(5), Delimiter2)
                                        If IsNothing(ARR5(0)) OrElse IsNothing(ARR6(0)) OrElse ARR5(0) <> ARR6(0) Then
                                            Continue For
                                        End If


                                        If CheckTimeStamp = True Then
                                            Dim TS1 As Date
                                            Try
                                                TS1 = GEP1(1)
                                            Catch ex As Exception
                                                TS1 = "01.01.2000 00:00:00"
                                            End Try
                                            ' Unlike the branch above, an equal timestamp is
                                            ' accepted here; only strictly older records are
                                            ' rejected.
                                            If TS < TS1 Then
                                                ProcData = -1
                                                Exit Function
                                            End If
                                        End If
                                        Paket(EP, I) = T
                                        Exit For
                                    End If
                                End If
                            End If
                        Else
                            Paket(EP, I) = T
                            Exit For
                        End If
                    Next I
                    'Aktualisierungsdaten (eDokuListe) aktualisieren
                    If IsNothing(EListe(EL)) = False And Not NoRefresh Then
                        ' Only the update time is stamped here; MasterSlaveSync is left as it is.
                        EListe(EL).ZeitUpdate = Now
                    End If

                ElseIf CID < 90 Or CID > 200 And CID < 300 Then
                    ' Remaining codes below 90 and codes 201 to 299 go into the first Nothing slot
                    ' unless an identical record exists; an empty-string slot does not count as
                    ' free here. Codes 91 to 100, 200, and 300 and up are stored by no branch but
                    ' still return their code.
                    For I As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                        If Paket(EP, I) = T Then
                            ProcData = -1
                            Exit Function
                        Else
                            If IsNothing(Paket(EP, I)) Then
                                Paket(EP, I) = T
                                Exit For
                            End If
                        End If
                    Next I
                End If

            Catch ex As Exception
                ' Any failure returns 0, and changes already made stay in place.
                ErrLogWrite("ProcData: " + T + " / " + ex.ToString())
                ProcData = 0
                Exit Function
            End Try
            ProcData = STATUS2
        End If
    End Function
End Class
