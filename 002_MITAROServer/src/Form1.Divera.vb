' Turns alarm JSON payloads into incident records and forwards them field by field to connected
' clients. ProcDiveraEinsatzDataAll and ProcDiveraData deserialize two payload shapes and pass
' each alarm to ProcDiveraEinsatz. ProcDiveraEinsatz maps the alarm and builds or reuses an EID.
' It may replace the shared EinsatzAkt state, sends one NBX message per change, and then emits
' numbered delimited records, each gated by ProcDataEMon. ProcDiveraUnitData splits the group list
' by hand and registers each group through AddFME. The timer handlers send a periodic frame over
' SSLCl and refresh the list view when UpdateListViewNeeded is set.
Imports System.ComponentModel
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports MITARO_Server.TCPsck
Imports System.Security.Principal

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.

#Region "Divera"

    ''' <summary>
    ''' Passes every value of data.items from the first array element to ProcDiveraEinsatz, with the
    ''' three group strings unchanged. The first exception stops the remaining items, and the Catch
    ''' logs it with the raw payload.
    ''' </summary>
    Private Sub ProcDiveraEinsatzDataAll(ByVal S As String, ByVal URL As String, ByVal GrPri As String, ByVal GrRW As String, ByVal GrRO As String)
        Try
            ' Wrapping a lone object in brackets lets one array deserialization handle both
            ' shapes. For example, {"id":1} becomes [{"id":1}].
            If S.StartsWith("[") = False Then S = "[" & S & "]"

            ' The payload is accepted either by URL path or by containing both an "id" and a
            ' "title" key. Any other payload is ignored without logging.
            If URL.Contains("api/v2/alarms") Or (S.Contains("""id""") And S.Contains("""title""")) Then
                '-- Einsatz
                Dim jss As New JavaScriptSerializer
                Dim rec_objArr() As Divera_EinsatzAll = jss.Deserialize(Of Divera_EinsatzAll())(S)
                ' Only element 0 is read. An empty array makes this index throw, and the Catch
                ' below logs it.
                For Each E In rec_objArr(0).data.items.Values
                    ProcDiveraEinsatz(E, GrPri, GrRW, GrRO)
                Next
            End If

        Catch ex As Exception
            ErrLogWrite("ProcDiveraEinsatzDataAll: " & ex.ToString & "=>" & S)
        End Try

    End Sub


    ''' <summary>
    ''' Reads the text that GetInnerData returns for the "group" key. That text is split on "},"
    ''' into pieces of the form key:{...}, and each piece is rebuilt into a standalone JSON object
    ''' that carries its key as id.
    ''' </summary>
    Private Sub ProcDiveraUnitData(ByVal S As String)

        Try
            If S.StartsWith("[") = False Then S = "[" & S & "]"

            Dim JP As String = GetInnerData(S, """group"":", "{", "}")

            Dim rec_objArr2 As Divera_Group
            Dim jss2 As New JavaScriptSerializer

            ' A group text of 10 characters or fewer is treated as having no groups. The status
            ' line is still updated.
            If JP.Length > 10 Then

                ' If the group text ends with a closing brace, the appended ",x" turns that brace
                ' into a "}," separator. The last group is then split like the others, and only
                ' the dummy "x" piece is left for the loop to skip by stopping at UBound - 1.
                JP = JP & ",x"

                If JP.Contains("},") Then
                    Dim AT() As String = Strings.Split(JP, "},")
                    For Ux = 0 To UBound(AT) - 1
                        ' Splits each piece at its first colon: the key text, quotes included,
                        ' goes to KK and the value goes to KX.
                        Dim iic As Integer = AT(Ux).IndexOf(":")
                        If iic > 0 Then
                            Dim KK As String = AT(Ux).Substring(0, iic)
                            Dim KX As String = AT(Ux).Substring(iic + 1)
                            ' Only values that start with "{" are deserialized. Other pieces are
                            ' skipped.
                            If KX.StartsWith("{") Then

                                ' Puts back the brace that the split removed and injects the key
                                ' as id. For example, "17":{"name":"Zug 1" becomes
                                ' {"id":"17","name":"Zug 1"}.
                                KX = "{""id"":" & KK & "," & KX.TrimStart("{") & "}"
                                rec_objArr2 = jss2.Deserialize(Of Divera_Group)(KX)
                                AddFME(rec_objArr2.id, rec_objArr2.name, 1)

                            End If
                        End If

                    Next
                End If


            End If

            ' Runs only when parsing finished without an exception. Otherwise the error log
            ' receives the payload instead.
            StatuseMonitor(Now.ToString("HH:mm:ss") & " - OK")
        Catch ex As Exception
            ErrLogWrite("ProcDiveraUnitData: " & ex.ToString & "=>" & S)

        End Try

    End Sub

    ''' <summary>
    ''' Uses the same wrapping and acceptance test as ProcDiveraEinsatzDataAll. Here, though, the
    ''' payload is a plain array of alarms, and the group strings come from lUser.
    ''' </summary>
    Private Sub ProcDiveraData(ByVal S As String, ByVal URL As String, ByVal lUser As EDokuUserClass)

        Try
            If S.StartsWith("[") = False Then S = "[" & S & "]"

            If URL.Contains("einsatz.json") Or (S.Contains("""id""") And S.Contains("""title""")) Then

                '-- Einsatz
                Dim jss As New JavaScriptSerializer
                Dim rec_objArr As Divera_EinsatzV2() = jss.Deserialize(Of Divera_EinsatzV2())(S)
                If rec_objArr.Length > 0 Then
                    ' Alarms are processed in array order. An exception in one skips the rest.
                    For Ux = LBound(rec_objArr) To UBound(rec_objArr)
                        ProcDiveraEinsatz(rec_objArr(Ux), lUser.GruppePri, lUser.GruppenRW, lUser.GruppenRO)
                    Next
                End If


            End If

        Catch ex As Exception
            ErrLogWrite("ProcDiveraData: " & ex.ToString & "=>" & S)

        End Try

    End Sub

    ''' <summary>
    ''' Has no Try of its own, so a failure propagates to the caller's Catch and is logged there.
    ''' The whole method does nothing when the id string is empty.
    ''' </summary>
    Private Sub ProcDiveraEinsatz(E As Divera_EinsatzV2, GrPri As String, GrRW As String, GrRO As String)

        Dim EM As New EDokuClass
        Dim tempStrasse As String = ""
        Dim tempS As String = ""
        Dim tempOrt As String = ""
        Dim tempHausnummer As String = ""


        EM.LstReferenz = E.id.ToString
        'Existiert der Einsatz schon?
        If EM.LstReferenz <> "" Then

            ' Looks up the reference. A blank EID means the alarm is new and gets an EID further
            ' below.
            EM.EID = EIDRefGet(EM.LstReferenz)

            If IsNothing(E.title) = False Then EM.StichwortText = E.title
            ' Each group id is mapped through GetKennungName and joined with commas, and the
            ' trailing comma is removed. For example, groups 5 and 7 give "name5,name7".
            If IsNothing(E.group) = False AndAlso E.group.Count > 0 Then
                For U As Integer = 0 To E.group.Count - 1
                    EM.Alarmschleifen &= GetKennungName(E.group(U).ToString) & ","
                Next
                EM.Alarmschleifen = EM.Alarmschleifen.TrimEnd(",")
            End If
            If IsNothing(E.text) = False Then EM.Text = E.text


            ' Replaces the literal two-character sequence \n, not a real line break, with "/". For
            ' example, "Brand\nKeller\n" becomes "Brand/Keller/", and the Trim("/") below drops
            ' the trailing slash.
            EM.Text = EM.Text.Replace("\n", "/")

            EM.Text = DelimX(EM.Text.Trim)
            EM.Text = EM.Text.Trim("/").Trim

            'Provisorisch!
            EM.ZeitBeginn = Now

            Try 'falls es nicht klappt die Zeit explizit zu parsen nehmen wir die lokale Zeit
                ' ts_create is read as Unix seconds, and only values above 1578100000 are used.
                ' The epoch value is created with unspecified kind, and ToLocalTime treats that as
                ' UTC.
                If E.ts_create > 1578100000 Then
                    EM.ZeitBeginn = New DateTime(1970, 1, 1, 0, 0, 0, 0)
                    EM.ZeitBeginn = EM.ZeitBeginn.AddSeconds(E.ts_create).ToLocalTime
                End If

                ' Sanity window: a start time outside the previous to next calendar year, or more
                ' than 30 days from now, is replaced with now plus one minute. The Catch uses the
                ' same fallback.
                If (EM.ZeitBeginn.Year < Now.Year - 1 Or EM.ZeitBeginn.Year > Now.Year + 1) OrElse Math.Abs(Date.Now.Subtract(EM.ZeitBeginn).TotalDays) > 30 Then
                    EM.ZeitBeginn = Now.AddMinutes(1)
                End If
            Catch ex As Exception
                EM.ZeitBeginn = Now.AddMinutes(1)

            End Try

            ' Without a comma the whole address goes to Ort. With a comma, "Hauptstr 12,
            ' Musterstadt" gives Ort "Musterstadt", Strasse "Hauptstr" and Hausnummer "12". Parts
            ' after the second comma are ignored. A first part with no space leaves both Strasse
            ' and Hausnummer empty.
            If IsNothing(E.address) = False Then
                EM.Ort = E.address
                tempS = E.address
                If E.address.Contains(",") Then
                    Dim AT() As String = Split(E.address, ",")
                    tempOrt = AT(1).Trim
                    tempS = AT(0).Trim
                    If tempS.Contains(" ") Then
                        tempStrasse = tempS.Substring(0, tempS.LastIndexOf(" ")).Trim
                        tempHausnummer = tempS.Substring(tempS.LastIndexOf(" ")).Trim
                    End If
                    EM.Ort = tempOrt
                    EM.Strasse = tempStrasse
                    EM.Hausnummer = tempHausnummer
                End If
            End If

            ' The new EID is the start time formatted yyyyMMddHHmmss, followed by GetHash of the
            ' reference and GetHash of EigeneID. EIDRefSet stores it so that a later update with
            ' the same id gets this EID back from EIDRefGet.
            If EM.EID = "" Then
                'Neuer Einsatz
                EM.EID = EM.ZeitBeginn.ToString("yyyyMMddHHmmss") & GetHash(EM.LstReferenz, 5) & GetHash(EigeneID, 2)
                EIDRefSet(EM.LstReferenz, EM.EID, EigeneID)
            Else
                'Alten EInsatz ersetzen
            End If

            ' foreign_id becomes EinsatzNr only if it is longer than one character.
            If IsNothing(E.foreign_id) = False AndAlso E.foreign_id.Length > 1 Then
                EM.EinsatzNr = E.foreign_id
            End If

            ' Only lat is tested. A zero latitude gives precision 0, which later suppresses the
            ' coordinate record 18.
            If IsNothing(E.lat) = False Then
                EM.ZielN = E.lat
                EM.ZielE = E.lng
                If E.lat <> 0 Then
                    EM.ZielPrecision = 2
                Else
                    EM.ZielPrecision = 0
                End If
            Else
                EM.ZielPrecision = 0

            End If


            'Alarmdepesche weitersenden?
            If (EinsatzAkt.Aktiv = 0 AndAlso (Now.Subtract(EM.ZeitBeginn).TotalMinutes <= 58) And EM.ZeitBeginn < Now.AddSeconds(30)) _
              Or (EinsatzAkt.Aktiv = 1 AndAlso EM.ZeitBeginn > EinsatzAkt.Zeit.AddMinutes(4) AndAlso Now.Subtract(EM.ZeitBeginn).TotalMinutes <= 60) _
             Then
                ' Reached when no alarm is active, and the start is at most 58 minutes ago and not
                ' more than 30 seconds ahead. It is also reached when an alarm is active, and this
                ' start is more than 4 minutes after it and at most 60 minutes ago. For example,
                ' with an alarm active from 10:00, a 10:03 alarm is not taken and a 10:05 alarm
                ' is.
                EinsatzAkt = New EinsatzClass

                EinsatzAkt.Zeit = EM.ZeitBeginn
                EinsatzAkt.StichwortID = EM.StichwortID
                EinsatzAkt.StichwortText = EM.StichwortText

                EinsatzAkt.Text = EM.Text
                EinsatzAkt.Ort = EM.Ort
                EinsatzAkt.Strasse = EM.Strasse
                ' StrasseNummer gets the unsplit street part, or the whole address if it has no
                ' comma.
                EinsatzAkt.StrasseNummer = tempS
                EinsatzAkt.Hausnummer = EM.Hausnummer

                EinsatzAkt.ZielPrecision = EM.ZielPrecision
                EinsatzAkt.ZielN = EM.ZielN
                EinsatzAkt.ZielE = EM.ZielE

                EinsatzAkt.MeldenderName = EM.MeldenderName
                EinsatzAkt.MeldenderTel = EM.MeldenderTelefon
                ' Setting Aktiv to 1 makes later alarms go through the 4-minute rule above.
                EinsatzAkt.Aktiv = 1

                ' The encrypted EinsatzAkt string goes to sAAF clients only when at least one is
                ' connected and AAFanALLE is positive.
                If sAAF.ClientCount > 0 And AAFanALLE > 0 Then sAAF.SendToAllClients(Encrypt(EinsatzAkt.EinsatzClass2String(EinsatzAkt, Delimiter) & vbCrLf, AAFServerKey))

                AktionenAusfuehren(EinsatzAkt)

            End If

            ' NBX slot 1 is used only when its URL is longer than 10 characters.
            If NBXURL(1).Length > 10 Then
                Dim NBXzielL As String = ""
                Dim NBXInhaltL As String = "$MSG"
                If EM.ZielN <> 0 Then
                    ' Coordinates become micro-degrees padded to 8 digits. For example, lat
                    ' 50.123456 gives 50123456 and lng 8.5 gives 08500000.
                    NBXzielL = "$GPSN" & CInt(EM.ZielN * 1000000).ToString("00000000") & "E" & CInt(EM.ZielE * 1000000).ToString("00000000")
                    NBXzielL &= Trim(EM.Strasse & " " & EM.Hausnummer) & "*"
                    NBXzielL &= EM.Ort.Trim
                    ' The target and, below, the body are both cut to 140 characters.
                    If NBXzielL.Length > 140 Then NBXzielL = NBXzielL.Substring(0, 140)
                End If

                If EM.StichwortText <> "" Then
                    NBXInhaltL &= EM.StichwortText.Trim & "<BR>"
                End If
                If EM.Ort <> "" Then
                    NBXInhaltL &= EM.Ort.Trim & "<BR>"
                End If

                If EM.Strasse <> "" Then
                    NBXInhaltL &= Trim(EM.Strasse.Trim & " " & EM.Hausnummer) & "<BR>"
                End If

                If EM.Text <> "" Then
                    NBXInhaltL &= EM.Text.Trim
                End If
                ' Joins keyword, place, street and text with <BR>, and collapses one level of
                ' doubled <BR>.
                NBXInhaltL = NBXInhaltL.Trim.Replace("<BR><BR>", "<BR>")
                If NBXInhaltL.Length > 140 Then NBXInhaltL = NBXInhaltL.Substring(0, 140)
                If DebugMode Then
                    DebugLogWrite("GetNBX: " & NBXzielL & "/" & NBXInhaltL)

                End If
                ' Sends only if the combined text differs from the last one sent for slot 1 and
                ' this start is newer than the last sent start. An unchanged or older alarm is
                ' therefore not resent.
                If NBXLast(1) <> NBXzielL & NBXInhaltL AndAlso EM.ZeitBeginn > NBXLastTS(1) Then
                    GetNBXzielAsync(1, NBXzielL, NBXInhaltL)
                    NBXLast(1) = NBXzielL & NBXInhaltL
                    NBXLastTS(1) = EM.ZeitBeginn
                End If
            End If

            Dim DiveraData As String = ""
            Dim DiveraTarget As String = ""
            ' Record layout: EID, start time, EigeneID, field code, "+", value. Record 111 carries
            ' the three group strings joined with Delimiter2.
            DiveraData = EM.EID & Delimiter & EM.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "111" & Delimiter & "+" & Delimiter & GrPri & Delimiter2 & GrRW & Delimiter2 & GrRO

            ' Each record is logged and forwarded only when ProcDataEMon returns more than 1. It
            ' then goes to the clients of EinsatzGruppen(EM.EID) and, encrypted, to MasterCl if
            ' that is connected.
            If ProcDataEMon(DiveraData, "DIVERA") > 1 Then
                LogWrite(DiveraData, "")
                If Not DiveraData.EndsWith(vbCrLf) Then DiveraData &= vbCrLf

                DiveraTarget = EinsatzGruppen(EM.EID)
                s.SendToAllClients(DiveraData, DiveraTarget, edServerKey, 111, TCPsck.NetServer.MsgType.Data, "xxx")

                If IsNothing(MasterCl) = False AndAlso MasterCl.IsConnected Then
                    MasterCl.SendData(Encrypt(DiveraData, MasterServerKey))
                End If
            End If

            ' The remaining records use the target that is read after record 111 has been
            ' processed.
            DiveraTarget = EinsatzGruppen(EM.EID)


            ' Records 11 to 15, 10, 18 and 27 are skipped when their value is empty. Records 16
            ' and 104 are always built.
            If EM.Ort <> "" Then
                DiveraData = EM.EID & Delimiter & EM.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "11" & Delimiter & "+" & Delimiter & EM.Ort
                If ProcDataEMon(DiveraData, "DIVERA") > 1 Then
                    LogWrite(DiveraData, "")
                    If Not DiveraData.EndsWith(vbCrLf) Then DiveraData &= vbCrLf
                    s.SendToAllClients(DiveraData, DiveraTarget, edServerKey, 11, TCPsck.NetServer.MsgType.Data, "xxx")

                    If IsNothing(MasterCl) = False AndAlso MasterCl.IsConnected Then
                        MasterCl.SendData(Encrypt(DiveraData, MasterServerKey))
                    End If
                End If
            End If
            If EM.Strasse <> "" Then
                DiveraData = EM.EID & Delimiter & EM.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "12" & Delimiter & "+" & Delimiter & EM.Strasse
                If ProcDataEMon(DiveraData, "DIVERA") > 1 Then
                    LogWrite(DiveraData, "")
                    If Not DiveraData.EndsWith(vbCrLf) Then DiveraData &= vbCrLf
                    s.SendToAllClients(DiveraData, DiveraTarget, edServerKey, 12, TCPsck.NetServer.MsgType.Data, "xxx")

                    If IsNothing(MasterCl) = False AndAlso MasterCl.IsConnected Then
                        MasterCl.SendData(Encrypt(DiveraData, MasterServerKey))
                    End If
                End If
            End If
            If EM.Hausnummer <> "" Then
                DiveraData = EM.EID & Delimiter & EM.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "13" & Delimiter & "+" & Delimiter & EM.Hausnummer
                ' From here on, ProcDataEMon receives an empty second argument instead of
                ' "DIVERA".
                If ProcDataEMon(DiveraData, "") > 1 Then
                    LogWrite(DiveraData, "")
                    If Not DiveraData.EndsWith(vbCrLf) Then DiveraData &= vbCrLf
                    s.SendToAllClients(DiveraData, DiveraTarget, edServerKey, 13, TCPsck.NetServer.MsgType.Data, "xxx")

                    If IsNothing(MasterCl) = False AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(DiveraData, MasterServerKey))
                End If
            End If
            'Zusatz

            If EM.Text <> "" Then
                DiveraData = EM.EID & Delimiter & EM.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "14" & Delimiter & "+" & Delimiter & EM.Text
                If ProcDataEMon(DiveraData, "") > 1 Then
                    LogWrite(DiveraData, "")
                    If Not DiveraData.EndsWith(vbCrLf) Then DiveraData &= vbCrLf
                    s.SendToAllClients(DiveraData, DiveraTarget, edServerKey, 14, TCPsck.NetServer.MsgType.Data, "xxx")
                    If IsNothing(MasterCl) = False AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(DiveraData, MasterServerKey))
                End If
            End If

            If EM.StichwortText <> "" Then
                DiveraData = EM.EID & Delimiter & EM.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "15" & Delimiter & "+" & Delimiter & EM.StichwortText
                ' A non-empty StichwortID is appended after "*". For example, "B2" with ID "7"
                ' gives "B2*7".
                If EM.StichwortID <> "" Then DiveraData = DiveraData & "*" & EM.StichwortID

                If ProcDataEMon(DiveraData, "") > 1 Then
                    LogWrite(DiveraData, "")
                    If Not DiveraData.EndsWith(vbCrLf) Then DiveraData &= vbCrLf
                    s.SendToAllClients(DiveraData, DiveraTarget, edServerKey, 15, TCPsck.NetServer.MsgType.Data, "xxx")
                    If IsNothing(MasterCl) = False AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(DiveraData, MasterServerKey))
                End If
            End If
            If EM.EinsatzNr <> "" Then
                DiveraData = EM.EID & Delimiter & EM.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "10" & Delimiter & "+" & Delimiter & EM.EinsatzNr
                If ProcDataEMon(DiveraData, "") > 1 Then
                    LogWrite(DiveraData, "")
                    If Not DiveraData.EndsWith(vbCrLf) Then DiveraData &= vbCrLf
                    s.SendToAllClients(DiveraData, DiveraTarget, edServerKey, 10, TCPsck.NetServer.MsgType.Data, "xxx")
                    If IsNothing(MasterCl) = False AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(DiveraData, MasterServerKey))
                End If
            End If

            ' Record 16 repeats the start time as its value.
            DiveraData = EM.EID & Delimiter & EM.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "16" & Delimiter & "+" & Delimiter & EM.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss")

            If ProcDataEMon(DiveraData, "") > 1 Then
                LogWrite(DiveraData, "")
                If Not DiveraData.EndsWith(vbCrLf) Then DiveraData &= vbCrLf
                s.SendToAllClients(DiveraData, DiveraTarget, edServerKey, 16, TCPsck.NetServer.MsgType.Data, "xxx")
                If IsNothing(MasterCl) = False AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(DiveraData, MasterServerKey))
            End If

            If EM.ZielPrecision > 0 Then
                ' Sends the coordinates as integer micro-degrees plus the precision. For example,
                ' 50.123456 and 8.654321 give 50123456, 8654321 and 2, joined with Delimiter2.
                DiveraData = EM.EID & Delimiter & EM.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "18" & Delimiter & "+" & Delimiter & CInt(EM.ZielN * 1000000).ToString & Delimiter2 & CInt(EM.ZielE * 1000000) & Delimiter2 & EM.ZielPrecision.ToString

                If ProcDataEMon(DiveraData, "") > 1 Then
                    LogWrite(DiveraData, "")
                    If Not DiveraData.EndsWith(vbCrLf) Then DiveraData &= vbCrLf
                    s.SendToAllClients(DiveraData, DiveraTarget, edServerKey, 18, TCPsck.NetServer.MsgType.Data, "xxx")
                    If IsNothing(MasterCl) = False AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(DiveraData, MasterServerKey))
                End If
            End If

            ' Record 104 carries the alarm id, so receivers get the reference on every update.
            DiveraData = EM.EID & Delimiter & EM.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "104" & Delimiter & "+" & Delimiter & EM.LstReferenz

            If ProcDataEMon(DiveraData, "") > 1 Then
                LogWrite(DiveraData, "")
                If Not DiveraData.EndsWith(vbCrLf) Then DiveraData &= vbCrLf
                s.SendToAllClients(DiveraData, DiveraTarget, edServerKey, 104, TCPsck.NetServer.MsgType.Data, "xxx")
                If IsNothing(MasterCl) = False AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(DiveraData, MasterServerKey))
            End If

            If EM.Alarmschleifen <> "" Then
                DiveraData = EM.EID & Delimiter & EM.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "27" & Delimiter & "+" & Delimiter & EM.Alarmschleifen
                If ProcDataEMon(DiveraData, "") > 1 Then
                    LogWrite(DiveraData, "")
                    If Not DiveraData.EndsWith(vbCrLf) Then DiveraData &= vbCrLf
                    s.SendToAllClients(DiveraData, DiveraTarget, edServerKey, 27, TCPsck.NetServer.MsgType.Data, "xxx")
                    If IsNothing(MasterCl) = False AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(DiveraData, MasterServerKey))
                End If
            End If

        End If


    End Sub
#End Region

    ''' <summary>
    ''' Sends WSSencodeMessage("2", 1) on each tick, but only while SSLCl exists, is connected and
    ''' has started its websocket. Any exception is swallowed so the timer keeps running.
    ''' </summary>
    Private Sub TimerSSLclient_Tick(sender As Object, e As EventArgs) Handles TimerSSLclient.Tick
        Try
            If IsNothing(SSLCl) = False AndAlso SSLCl.IsConnected AndAlso SSLCl.WebSocketStarted = True Then SSLCl.SendDataByte(WSSencodeMessage("2", 1))
        Catch ex As Exception
        End Try
    End Sub


    Private Sub lblFMSServer_Click(sender As Object, e As EventArgs) Handles lblFMSServer.Click
        ' A click refreshes at once, regardless of the UpdateListViewNeeded flag.
        UpdateListView()
    End Sub

    Private Sub TimerUpdateListView_Tick(sender As Object, e As EventArgs) Handles TimerUpdateListView.Tick
        ' Coalesces requests: any number of flag sets between ticks cause one refresh. The flag is
        ' cleared before the refresh, so a request raised during the refresh is handled on the
        ' next tick.
        If UpdateListViewNeeded > 0 Then
            UpdateListViewNeeded = 0
            UpdateListView()
        End If
    End Sub
    Private Sub lblFehler_Click(sender As Object, e As EventArgs) Handles lblFehler.Click
        lblFehler.Visible = False
    End Sub

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
