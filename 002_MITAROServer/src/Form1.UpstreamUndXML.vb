' Reads text lines from an upstream AAF server, decrypts each one and applies vehicle status
' records (":FZ:") and position records (":FP:") to the shared FMScoll collection and the Fzg
' array; position records are also relayed to local downstream clients. SetStatusAll is the common
' path for status changes. It keeps only timestamps that are not older than the stored ones, then
' sends the merged record downstream and, optionally, back upstream. Records that arrive from
' upstream pass False so they are not echoed back. A second part loads every *.xml file from a
' folder, hands it to ProcXML, deletes it and refreshes the list view.
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.OleDb
Imports MITARO_Server.TCPsck
Imports System.Xml
Imports System.Xml.XPath
Imports System.Web.Script.Serialization
Imports System.Net.Sockets

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Data arrives in arbitrary chunks, so UpstrTClReceive holds any incomplete line between
    ''' calls. Example: buffer "A" &amp; vbCrLf &amp; "B" splits into {"A","B"}; "B" is kept for the
    ''' next call and only "A" is handled. When the chunk ends with vbCrLf, the split yields a
    ''' trailing empty element and the buffer is cleared.
    ''' </summary>
    Sub UpstreamAAFUpdateHistory(ByVal str As String)
        Try
            UpstrTClReceive &= str
            Dim tA() As String

            ' Counts received chunks, not lines, for the status display.
            UpstreamAAFcount += 1
            tA = Split(UpstrTClReceive, vbCrLf)
            If Not UpstrTClReceive.EndsWith(vbCrLf) Then
                ' The last element is an unfinished line and must not be decrypted yet.
                UpstrTClReceive = tA(UBound(tA))
                For ii = LBound(tA) To UBound(tA) - 1
                    ' Each line is encrypted on its own with the upstream key.
                    tA(ii) = Decrypt(tA(ii), AAFUpstreamServerKey)
#Region "AAF (akt.Einsatz):FZ:..."
                    If tA(ii).StartsWith(":FZ:") Then
                        Dim Fzg As New FahrzeugClass
                        Fzg = Fzg.String2FahrzeugClass(tA(ii), Delimiter)
                        ' False keeps SetStatusAll from sending this upstream status back to the
                        ' upstream server.
                        SetStatusAll(Fzg.FMS, Fzg.Status, Fzg.ZeitStatus, Fzg.Status1Zeit, Fzg.Status2Zeit, Fzg.Status3Zeit, Fzg.Status4Zeit, Fzg.Status7Zeit, Fzg.Status8Zeit, False)
                    End If 'AAF (akt.Einsatz):FZ:..."
#End Region

#Region "AAF (akt.Einsatz):FP:..."
                    If tA(ii).StartsWith(":FP:") Then
                        'Relaying to own Downstream AAF
                        If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
                            ' The line is re-encrypted with the local server key before any
                            ' checks, so downstream clients also receive records that are rejected
                            ' below.
                            sAAF.SendToAllClients(Encrypt(tA(ii) & vbCrLf, AAFServerKey))
                        End If

                        Dim stFms As String = ""
                        Dim lat As Single = 0
                        Dim lon As Single = 0
                        ' Index 1 is taken as the FMS, indexes 2 and 3 as coordinates, and
                        ' optional index 4 as a DateTime.ToBinary timestamp.
                        Dim sA() As String = Split(tA(ii), Delimiter)
                        If UBound(sA) >= 3 Then
                            stFms = sA(1)
#Disable Warning BC42016 ' Implizite Konvertierung von "String" in "Single".
                            ' Val only accepts "." as the decimal separator, so "48,13" becomes
                            ' "48.13" and then 48.13. Unparseable text yields 0.
                            lat = Val(sA(2).Replace(",", "."))
#Enable Warning BC42016 ' Implizite Konvertierung von "String" in "Single".
#Disable Warning BC42016 ' Implizite Konvertierung von "String" in "Single".
                            lon = Val(sA(3).Replace(",", "."))
#Enable Warning BC42016 ' Implizite Konvertierung von "String" in "Single".
                            ' A zero coordinate or a blank FMS drops the record, so positions that
                            ' failed to parse are never stored.
                            If lat <> 0 And lon <> 0 And stFms.Trim <> "" Then
                                Dim Fzg As New FahrzeugClass
                                Fzg.FMS = stFms

                                ' A keyed Collection item cannot be replaced in place, so the
                                ' existing vehicle is taken out, updated and added again under the
                                ' same key.
                                If FMScoll.Contains(stFms) And lat <> 0 And lon <> 0 Then
                                    Fzg = FMScoll(stFms)
                                    FMScoll.Remove(stFms)
                                End If

                                Fzg.Position.X = lat
                                Fzg.Position.Y = lon
                                Fzg.ZeitPosition = Now

                                If UBound(sA) >= 4 Then
                                    ' A nonzero field 4 replaces the local receive time with the
                                    ' sender's timestamp.
                                    If Val(sA(4)) <> 0 Then Fzg.ZeitPosition = DateTime.FromBinary(Val(sA(4)))
                                End If

                                FMScoll.Add(Fzg, stFms)
                            End If
                        End If
                    End If 'AAF (akt.Einsatz):FP:..."
#End Region
                Next
            Else
                ' The chunk ended on a line break, so every element is complete and the same
                ' handling as above applies to all of them.
                UpstrTClReceive = ""
                For ii = LBound(tA) To UBound(tA)
                    tA(ii) = Decrypt(tA(ii), AAFUpstreamServerKey)

#Region "AAF (akt.Einsatz):FZ:..."
                    If tA(ii).StartsWith(":FZ:") Then
                        Dim Fzg As New FahrzeugClass
                        Fzg = Fzg.String2FahrzeugClass(tA(ii), Delimiter)
                        SetStatusAll(Fzg.FMS, Fzg.Status, Fzg.ZeitStatus, Fzg.Status1Zeit, Fzg.Status2Zeit, Fzg.Status3Zeit, Fzg.Status4Zeit, Fzg.Status7Zeit, Fzg.Status8Zeit, False)
                    End If 'AAF (akt.Einsatz):FZ:..."
#End Region

#Region "AAF (akt.Einsatz):FP:..."
                    If tA(ii).StartsWith(":FP:") Then

                        'Relaying to own Downstream AAF
                        If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
                            sAAF.SendToAllClients(Encrypt(tA(ii) & vbCrLf, AAFServerKey))
                        End If

                        Dim stFms As String = ""
                        Dim lat As Single = 0
                        Dim lon As Single = 0
                        Dim sA() As String = Split(tA(ii), Delimiter)
                        If UBound(sA) >= 3 Then
                            stFms = sA(1)
#Disable Warning BC42016 ' Implizite Konvertierung von "String" in "Single".
                            lat = Val(sA(2).Replace(",", "."))
#Enable Warning BC42016 ' Implizite Konvertierung von "String" in "Single".
#Disable Warning BC42016 ' Implizite Konvertierung von "String" in "Single".
                            lon = Val(sA(3).Replace(",", "."))
#Enable Warning BC42016 ' Implizite Konvertierung von "String" in "Single".
                            If lat <> 0 And lon <> 0 And stFms.Trim <> "" Then
                                Dim Fzg As New FahrzeugClass
                                Fzg.FMS = stFms

                                If FMScoll.Contains(stFms) And lat <> 0 And lon <> 0 Then
                                    Fzg = FMScoll(stFms)
                                    FMScoll.Remove(stFms)
                                End If

                                Fzg.Position.X = lat
                                Fzg.Position.Y = lon
                                Fzg.ZeitPosition = Now

                                If UBound(sA) >= 4 Then
                                    If Val(sA(4)) <> 0 Then Fzg.ZeitPosition = DateTime.FromBinary(Val(sA(4)))
                                End If

                                FMScoll.Add(Fzg, stFms)
                            End If
                        End If
                    End If 'AAF (akt.Einsatz):FP:..."
#End Region

                Next
            End If

            ' Keeps the form responsive and then shows the server address, chunk count and connect
            ' time.
            My.Application.DoEvents()
            StatusUpstrAAF(UpstreamAAFServerAddr & ":" & UpstreamAAFServerPort.ToString & " [" & UpstreamAAFcount.ToString & " seit " & UpstreamAAFServerConnectTime.ToString("dd.MM. HH:mm") & "]")
        Catch ex As Exception
            ErrLogWrite("UpstrTClReceive:" & ex.ToString)
        End Try

    End Sub

    Private Sub UpstreamAAFDisconnectFromServer()
        Try
            ' The client is closed and the field cleared whether or not it is still connected.
            If UpstrTCl IsNot Nothing Then
                ' If Close throws, the field is not cleared, because the exception is swallowed
                ' below.
                UpstrTCl.Close()
                UpstrTCl = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    Sub SetStatusAll(FMS As String, Status As Integer, Zeit As Date, S1Zeit As Date, S2Zeit As Date, S3Zeit As Date, S4Zeit As Date, S7Zeit As Date, S8Zeit As Date, Optional SendeZuUpstreamAAF As Boolean = True)
        ' Only status values 1 to 4 and 6 to 8 are processed; 5 and out-of-range values are
        ' ignored.
        If Status < 1 Then Exit Sub
        If Status = 5 Then Exit Sub
        If Status > 8 Then Exit Sub

        'akt.Einsatz.FZ FMS Aktualisierung... :FZ:FMS:STATUS:SSIstatus:S1Zeit:S2Zeit:S3Zeit:S4Zeit:S7Zeit:S8Zeit:ISSI:Gruppe:WACHE:Kanal:FunkMode
        Try
            StatusLetzterTimestamp = Now

            ' A seven-digit number between 2000000 and 9000000 that is not itself a key is treated
            ' as a radio ID. It is mapped to the FMS of the first vehicle whose ISSI1, ISSI2 or
            ' ISSI3 matches; without a match it stays unchanged.
            If (FMS.Length = 7 AndAlso Val(FMS) > 2000000) And Val(FMS) < 9000000 AndAlso FMScoll.Contains(FMS) = False Then
                'FMS with TETRAnum suchen...
                For Each F As FahrzeugClass In FMScoll
                    If F.ISSI1 = FMS Or F.ISSI2 = FMS Or F.ISSI3 = FMS Then
                        FMS = F.FMS
                        Exit For
                    End If
                Next
            End If

            Dim Fz As New FahrzeugClass
            ' Every Fzg array entry with this FMS is updated. The status changes only if Zeit is
            ' not older than the stored status time. Each StatusNZeit is taken only if it lies
            ' within the last 24 hours and is not older than the stored value.
            For ii = LBound(Fzg) To UBound(Fzg)
                If Fzg(ii) IsNot Nothing AndAlso Fzg(ii).FMS = FMS Then
                    If Zeit.Subtract(Fzg(ii).ZeitStatus).TotalSeconds >= 0 Then
                        Fzg(ii).Status = Status
                        Fzg(ii).ZeitStatus = Zeit
                    End If

                    If Now.Subtract(S1Zeit).TotalHours < 24 And S1Zeit.Subtract(Fzg(ii).Status1Zeit).TotalSeconds >= 0 Then Fzg(ii).Status1Zeit = S1Zeit
                    If Now.Subtract(S2Zeit).TotalHours < 24 And S2Zeit.Subtract(Fzg(ii).Status2Zeit).TotalSeconds >= 0 Then Fzg(ii).Status2Zeit = S2Zeit
                    If Now.Subtract(S3Zeit).TotalHours < 24 And S3Zeit.Subtract(Fzg(ii).Status3Zeit).TotalSeconds >= 0 Then Fzg(ii).Status3Zeit = S3Zeit
                    If Now.Subtract(S4Zeit).TotalHours < 24 And S4Zeit.Subtract(Fzg(ii).Status4Zeit).TotalSeconds >= 0 Then Fzg(ii).Status4Zeit = S4Zeit
                    If Now.Subtract(S7Zeit).TotalHours < 24 And S7Zeit.Subtract(Fzg(ii).Status7Zeit).TotalSeconds >= 0 Then Fzg(ii).Status7Zeit = S7Zeit
                    If Now.Subtract(S8Zeit).TotalHours < 24 And S8Zeit.Subtract(Fzg(ii).Status8Zeit).TotalSeconds >= 0 Then Fzg(ii).Status8Zeit = S8Zeit

                End If
            Next

            ' The collection entry follows the same not-older rule but without the 24-hour limit.
            ' It is then removed and re-added to replace it under its key.
            If FMScoll.Contains(FMS) Then
                Fz = FMScoll(FMS)
                If Zeit.Subtract(Fz.ZeitStatus).TotalSeconds >= 0 Then
                    Fz.Status = Status
                    Fz.ZeitStatus = Zeit
                End If

                If S1Zeit.Subtract(Fz.Status1Zeit).TotalSeconds >= 0 Then Fz.Status1Zeit = S1Zeit
                If S2Zeit.Subtract(Fz.Status2Zeit).TotalSeconds >= 0 Then Fz.Status2Zeit = S2Zeit
                If S3Zeit.Subtract(Fz.Status3Zeit).TotalSeconds >= 0 Then Fz.Status3Zeit = S3Zeit
                If S4Zeit.Subtract(Fz.Status4Zeit).TotalSeconds >= 0 Then Fz.Status4Zeit = S4Zeit
                If S7Zeit.Subtract(Fz.Status7Zeit).TotalSeconds >= 0 Then Fz.Status7Zeit = S7Zeit
                If S8Zeit.Subtract(Fz.Status8Zeit).TotalSeconds >= 0 Then Fz.Status8Zeit = S8Zeit

                FMScoll.Remove(FMS)
                FMScoll.Add(Fz, FMS)
            Else
                ' An unknown FMS gets a new entry with all times taken as given.
                Fz.FMS = FMS
                Fz.Status = Status
                Fz.ZeitStatus = Zeit
                Fz.Status1Zeit = S1Zeit
                Fz.Status2Zeit = S2Zeit
                Fz.Status3Zeit = S3Zeit
                Fz.Status4Zeit = S4Zeit
                Fz.Status7Zeit = S7Zeit
                Fz.Status8Zeit = S8Zeit

                FMScoll.Add(Fz, FMS)
            End If

            ' The merged record is sent whenever SendeFMS is positive, even if no field changed.
            ' The filtered send receives the FMS as its extra argument.
            If SendeFMS > 0 Then
                If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then sAAF.SendToAllClientsFiltered(Encrypt(Fz.FahrzeugClass2String(Fz, Delimiter) & vbCrLf, AAFServerKey), Fz.FMS)
            End If

            ' Upstream sending needs both SendeFMS and the flag, and the flag is False when the
            ' call comes from upstream data.
            If SendeFMS > 0 And SendeZuUpstreamAAF Then
                UpstreamAAFSendData(Encrypt(Fz.FahrzeugClass2String(Fz, Delimiter) & vbCrLf, AAFUpstreamServerKey))
            End If

        Catch ex As Exception
            ErrLogWrite("SetStatusAll:" & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' With no argument, the XML folder under the current directory is used. A missing folder
    ''' returns without any action.
    ''' </summary>
    Private Sub LadeXMLdaten(Optional Verz As String = "")
        If Verz = "" Then Verz = My.Computer.FileSystem.CurrentDirectory & "\XML\"
        If Not Verz.EndsWith("\") Then Verz &= "\"
        If My.Computer.FileSystem.DirectoryExists(Verz) = False Then Exit Sub

        Dim di As New IO.DirectoryInfo(Verz)
        Dim fiArr As IO.FileInfo() = di.GetFiles("*.xml")

        Dim bFound As Boolean = False
        For Each XmlFile As IO.FileInfo In fiArr
            ProcXMLFromFile(XmlFile.FullName)
            My.Application.DoEvents()
            bFound = True
        Next

        ' The list view is refreshed only when at least one file was processed.
        If bFound Then UpdateListView()
    End Sub

    Private Sub ProcXMLFromFile(FileName As String, Optional dSource As String = "ftp")
        Try
            ' The bytes are decoded with the system default encoding unless a byte-order mark
            ' names another one.
            Dim sr As New IO.StreamReader(FileName, System.Text.Encoding.Default, True)
            Dim Xml As String = sr.ReadToEnd()
            sr.Close()

            ' Content of 50 characters or fewer, or content without an XML declaration, is not
            ' parsed but is still deleted below.
            If Xml.Length > 50 AndAlso Xml.Contains("<?xml") Then ProcXML(Xml, dSource)
            My.Application.DoEvents()
            ' The file is removed after processing so the next folder scan does not handle it
            ' again. If an exception occurs first, the file stays in place.
            My.Computer.FileSystem.DeleteFile(FileName)
        Catch Ex As IO.FileNotFoundException
        Catch ex As Exception
            ' A FileNotFoundException, for a file that vanished after the listing, is ignored; all
            ' other errors are logged.
            ErrLogWrite("ProcXMLFromFile:" & ex.ToString)
        End Try

    End Sub


End Class
