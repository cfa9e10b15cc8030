Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Web integration"
    Public Function PersonalJSONToEinsatz(EID As String, T As String, ClID As String, GruppePri As String, Action As String) As String
        T = T.Trim
        ' A single object without brackets is wrapped so that it deserializes as a one-element
        ' array. Example: {"Name":"A","Einheit":"B"} becomes [{"Name":"A","Einheit":"B"}].
        If Not T.StartsWith("[") Then T = "[" & T & "]"
        Dim Result As String = "{""result"": false}"
        Dim EGrp As String = EinsatzGruppen(EID)
        Try
            ' This is only a substring test: both keys must appear somewhere in the text.
            ' Otherwise nothing is deserialized and the result stays false.
            If T.Contains("""Name"":") And T.Contains("""Einheit"":") Then
                Dim Json As New System.Web.Script.Serialization.JavaScriptSerializer
                Dim LArr() As PersonalWSclass
                LArr = Json.Deserialize(Of PersonalWSclass())(T)
                ' An empty array makes LArr(0) throw. The Catch below swallows every exception, so
                ' the caller gets the result reached so far.
                If Not IsNothing(LArr(0)) Then
                    Dim ss As String
                    Dim res As Integer
                    For i = LBound(LArr) To UBound(LArr)
                        ' Text fields go through DelimX before they are joined with Delimiter2.
                        ' PAmin and VA are inserted as they are.
                        ss = DelimX(LArr(i).Name) & Delimiter2 & DelimX(LArr(i).Einheit) & Delimiter2 & DelimX(LArr(i).Funktion) & Delimiter2 & LArr(i).PAmin & Delimiter2 & LArr(i).VA.ToString & Delimiter2 & DelimX(LArr(i).Bemerkung)
                        Dim ssn As String
                        ' The record layout is EID, the current time, the client ID, type code 43,
                        ' the action, then the payload.
                        ssn = EID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & ClID & Delimiter & "43" & Delimiter & Action & Delimiter & ss
                        res = ProcData(ssn, False, GruppePri, "", "", False, "")
                        ' ProcData's return counts as accepted only in 10 to 89 or 101 to 899.
                        ' Rejected entries are not logged, sent or forwarded.
                        If (res > 9 And res < 90) Or (res > 100 And res < 900) Then
                            If Not ssn.EndsWith(vbNewLine) Then ssn = ssn & vbNewLine
                            LogWrite(ssn.Trim, "")
                            ' EGrp is read once before the loop, so every entry goes to the same
                            ' groups.
                            s.SendToAllClients(ssn, EGrp, edServerKey, res, TCPsck.NetServer.MsgType.Data, "xxx")
                            If Not IsNothing(MasterCl) Then
                                If MasterCl.IsConnected Then
                                    MasterCl.SendData(Encrypt(ssn, MasterServerKey))
                                End If
                            End If
                            ' One accepted entry is enough for true. Later rejected entries do not
                            ' reset it.
                            Result = "{""result"": true}"
                        End If
                    Next
                End If
            Else
                Result = "{""result"": false}"
            End If
        Catch ex As Exception
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' The steps are the same as in PersonalJSONToEinsatz, but for resource entries, which become
    ''' type 42 records.
    ''' </summary>
    Public Function EinheitenJSONToEinsatz(EID As String, T As String, ClID As String, GruppePri As String, Action As String) As String
        T = T.Trim
        If Not T.StartsWith("[") Then T = "[" & T & "]"
        Dim Result As String = "{""result"": false}"
        Dim EGrp As String = EinsatzGruppen(EID)
        Try
            If T.Contains("""Name"":") And T.Contains("""Abschnitt"":") Then
                Dim Json As New System.Web.Script.Serialization.JavaScriptSerializer
                Dim LArr() As EinheitWSclass
                LArr = Json.Deserialize(Of EinheitWSclass())(T)
                If Not IsNothing(LArr(0)) Then
                    Dim ss As String
                    Dim res As Integer
                    For i = LBound(LArr) To UBound(LArr)
                        ' An empty Abschnitt falls back to "0: Gesamt".
                        If LArr(i).Abschnitt.Trim = "" Then LArr(i).Abschnitt = "0: Gesamt"
                        If LArr(i).FMS.Trim = "" Then
                            Dim FM As String
                            ' A missing FMS is looked up with EMtoFMS by name. If that gives
                            ' nothing, it becomes "F" plus a 7-character GetHash2 of the name over
                            ' the given alphabet.
                            FM = EMtoFMS(LArr(i).Name.Trim)
                            If FM = "" Then FM = "F" & GetHash2(LArr(i).Name.Trim, 7, "ABCDEF1234567890")
                            LArr(i).FMS = FM
                        End If
                        ' The payload has 16 fields. Every time field passes through XDate.
                        ss = LArr(i).Name & Delimiter2 & LArr(i).Staerke & Delimiter2 & LArr(i).Abschnitt & Delimiter2 & LArr(i).FMS & Delimiter2 & LArr(i).Info & Delimiter2 & LArr(i).Km & Delimiter2 & XDate(LArr(i).DT_S3) & Delimiter2 & XDate(LArr(i).DT_S4) & Delimiter2 & XDate(LArr(i).DT_S1) & Delimiter2 & XDate(LArr(i).DT_S2) & Delimiter2 & XDate(LArr(i).DT_S7) & Delimiter2 & XDate(LArr(i).DT_S8) & Delimiter2 & XDate(LArr(i).DT_Zugeteilt) & Delimiter2 & XDate(LArr(i).DT_Uebermittelt) & Delimiter2 & LArr(i).AGT & Delimiter2 & XDate(LArr(i).DT_S6)
                        Dim ssn As String
                        ssn = EID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & ClID & Delimiter & "42" & Delimiter & Action & Delimiter & ss
                        res = ProcData(ssn, False, GruppePri, "", "", False, "")
                        If (res > 9 And res < 90) Or (res > 100 And res < 900) Then
                            If Not ssn.EndsWith(vbNewLine) Then ssn = ssn & vbNewLine
                            LogWrite(ssn.Trim, "")
                            s.SendToAllClients(ssn, EGrp, edServerKey, res, TCPsck.NetServer.MsgType.Data, "xxx")
                            If Not IsNothing(MasterCl) Then
                                If MasterCl.IsConnected Then
                                    MasterCl.SendData(Encrypt(ssn, MasterServerKey))
                                End If
                            End If
                            Result = "{""result"": true}"
                        End If
                    Next
                End If
            Else
                Result = "{""result"": false}"
            End If
        Catch ex As Exception
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Builds and processes a single typed record from one or two values. Unlike the JSON methods,
    ''' type and result 90 are accepted here.
    ''' </summary>
    Public Function PreProcDataWeb(EID As String, Typ As Integer, Wert1 As String, Wert2 As String, ClID As String, GruppePri As String, Optional Aktion As String = "+") As String
        Dim ss As String
        Dim res As Integer
        Dim Result As String = "{""result"": false}"

        ' By default the payload is Wert1, with Delimiter replaced by DelimiterR so that it cannot
        ' split the record.
        Dim st As String = Wert1.Replace(Delimiter, DelimiterR)

        res = 0
        If (Typ > 9 And Typ < 91) Or (Typ > 100 And Typ < 900) Then
            If Typ = 18 Then
                ' Type 18 turns coordinates into integers scaled by 1,000,000, followed by
                ' precision 2. Example: Wert1 "48.5" gives 48500000. Val reads only a decimal
                ' point.
                st = CInt(Val(Wert1) * 1000000).ToString & Delimiter2 & CInt(Val(Wert2) * 1000000).ToString & Delimiter2 & "2"
            End If
            If Typ = 103 Then
                ' Type 103 carries two DelimX-cleaned fields.
                st = DelimX(Wert1) & Delimiter2 & DelimX(Wert2)
            End If
            Dim EGrp As String = EinsatzGruppen(EID)
            Dim CTyp As String = Typ.ToString.Trim
            ss = EID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & ClID & Delimiter & CTyp & Delimiter & Aktion & Delimiter & st
            res = ProcData(ss, False, GruppePri, "", "", False, "")
            If (res > 9 And res < 91) Or (res > 100 And res < 900) Then
                If Not ss.EndsWith(vbNewLine) Then ss = ss & vbNewLine
                ' Result 90 is sent without logging, and ClID is passed in place of "xxx".
                If res = 90 Then
                    s.SendToAllClients(ss, EGrp, edServerKey, res, TCPsck.NetServer.MsgType.Data, ClID)
                Else
                    LogWrite(ss.Trim, "")
                    s.SendToAllClients(ss, EGrp, edServerKey, res, TCPsck.NetServer.MsgType.Data, "xxx")
                End If
                If Not IsNothing(MasterCl) Then
                    If MasterCl.IsConnected Then
                        MasterCl.SendData(Encrypt(ss, MasterServerKey))
                    End If
                End If
                Result = "{""result"": true}"
            End If
        End If
        Return Result
    End Function
#End Region

#Region "ConnectionStuff"
    ''' <summary>
    ''' The Listening and Closed events are handled with no action.
    ''' </summary>
    Private Sub slis(port As Integer) Handles s.Listening
    End Sub
    Private Sub sclo() Handles s.Closed
    End Sub
    ''' <summary>
    ''' On connect, the client list and its view are refreshed, and the connection is logged when
    ''' AccessLogLevel is above 3. A FeuerSoftwareKey longer than 50 characters also triggers
    ''' GetFeuerSoftwareEinsatz.
    ''' </summary>
    Private Sub scon(mess As String) Handles s.ClientConnected
        If DebugMode Then DebugLogWrite("Client conn: " & mess)
        ClListeUpdate(mess, "", "", "")
        UpdateClientListView()
        If AccessLogLevel > 3 Then AccessLogWrite("0", "Connected", "", "", mess)
        If FeuerSoftwareKey.Length > 50 Then
            GetFeuerSoftwareEinsatz()
        End If
    End Sub
    Private Sub sdis(Mess As String) Handles s.ClientDisconnected
        If DebugMode Then DebugLogWrite("Client disconn: " & Mess)
        ' The "-" passed here is the only difference from the connect update.
        ClListeUpdate(Mess, "", "-", "")
        UpdateClientListView()
        If AccessLogLevel > 3 Then AccessLogWrite("0", "Disconnected", "", "", Mess)
    End Sub
    ''' <summary>
    ''' Data arrives as "client&gt;payload". Lines can be split across calls, so a partial line
    ''' waits in RecDataOffen until its newline arrives. Example: "c&gt;AB" stores "AB"; a later
    ''' "c&gt;C" + newline + "D" processes "ABC" and keeps "D". That one buffer is shared by all
    ''' clients.
    ''' </summary>
    Private Sub sdata(Data As String) Handles s.ClientDataReceived
        If DebugMode Then DebugLogWrite("SrvRec: " & Data & ":RS")
        If Data.Contains(">") Then
            ' InStr is 1-based, so Substring(InStr) starts right after ">". Example: "7>xyz" gives
            ' st "xyz" and cl "7".
            Dim st As String = Data.Substring(InStr(Data, ">"))
            Dim cl As String = Data.Substring(0, InStr(Data, ">") - 1)
            st = RecDataOffen & st
            RecDataOffen = ""
            If st.EndsWith(vbNewLine) Then
                ' With a trailing newline, Split leaves an empty last element, which also goes
                ' through Decrypt and PreProcData.
                Dim std() As String = Split(st, vbNewLine)
                For i = LBound(std) To UBound(std)
                    PreProcData(Decrypt(std(i), edServerKey), cl)
                Next
            Else
                If st.Contains(vbNewLine) Then
                    Dim std() As String = Split(st, vbNewLine)
                    For i = LBound(std) To UBound(std) - 1
                        PreProcData(Decrypt(std(i), edServerKey), cl)
                    Next
                    ' The last piece has no newline yet, so it is kept and put in front of the
                    ' next chunk.
                    RecDataOffen = std(UBound(std))
                Else
                    RecDataOffen = st
                End If
            End If
        End If
    End Sub
#End Region
End Class
