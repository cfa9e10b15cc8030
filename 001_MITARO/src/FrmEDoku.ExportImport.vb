' Writes the active mission record EDAkt to disk, either as an XML document or as a CSV list of
' its messages. It also reads a line file and turns its lines into messages that are queued and
' sent encrypted to a server. Records in the EDAkt arrays are split on Delimiter2, while lines of
' the import file are split on Delimiter. The XML export builds the vehicle and crew sections in
' memory first and appends them after the diary. The import reports how many lines it actually
' sent, -1 when the file is missing, and -2 on an exception.
Imports System.IO
Imports System.Text

Partial Public Class FrmEDoku
    Inherits Form

    ''' <summary>
    ''' Vehicles and crew are collected into strings first. The crew loop needs FZBez to map
    ''' vehicles to FMS IDs, and it also finds the Einsatzleiter, which must be written inside
    ''' Allgemein. Any exception is shown in the status line, and the caller gets no error.
    ''' </summary>
    Private Sub EinsatzExportXML(Dateiname As String)
        ' A blank or whitespace-only file name writes nothing and reports nothing.
        If Dateiname.Trim <> "" Then
            Dim exportFile As StreamWriter
            Dim ExportStr2 As String = ""
            Dim ExportStr3 As String = "    <Fahrzeuge>"
            ' Maps a trimmed vehicle name (field 0) to its FMS ID (field 3). The first record with
            ' a given name wins, so a later duplicate cannot change the ID.
            Dim FZBez As New Dictionary(Of String, String)
            Try
                ' A unit record needs at least six fields (UBound > 4). Shorter records and
                ' Nothing entries produce no Fahrzeug element at all.
                For i As Integer = LBound(EDAkt.Einheiten) To UBound(EDAkt.Einheiten)
                    If Not EDAkt.Einheiten(i) Is Nothing Then
                        Dim XL As String() = EDAkt.Einheiten(i).Split(Delimiter2)
                        If UBound(XL) > 4 Then
                            ' Only records with both a name and an ID enter the map. A vehicle
                            ' without an ID is still written, with an empty FMS_ID.
                            If XL(0) <> "" And XL(3) <> "" Then
                                If FZBez.ContainsKey(XL(0).Trim) = False Then FZBez.Add(XL(0).Trim, XL(3))
                            End If
                            ExportStr3 = ExportStr3 & vbNewLine & "      <Fahrzeug>"
                            ExportStr3 = ExportStr3 & vbNewLine & "        <FMS_ID>" & XL(3) & "</FMS_ID>"
                            ' The & is replaced first so the ampersands added by &lt; and &gt; are
                            ' not escaped again. Double quotes become apostrophes, and the same
                            ' chain is used for every escaped field below.
                            ExportStr3 = ExportStr3 & vbNewLine & "        <Bezeichnung>" & XL(0).Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") & "</Bezeichnung>"
                            ExportStr3 = ExportStr3 & vbNewLine & "        <Funkrufname>" & XL(0).Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") & "</Funkrufname>"
                            If XL(1) <> "" Then
                                Dim FZBes As Integer = 0
                                ' A crew value such as "1/8" gives Val("1") + Val("8") = 9. For
                                ' "1/2/6" only the first two parts are summed, giving 3.
                                ' Non-numeric parts count as 0, and a plain "6" gives 6.
                                If XL(1).Contains("/") Then
                                    Dim FZBesL As String() = Split(XL(1), "/")
                                    FZBes = CInt(Val(FZBesL(0))) + CInt(Val(FZBesL(1)))
                                Else
                                    FZBes = CInt(Val(XL(1)))
                                End If
                                ExportStr3 = ExportStr3 & vbNewLine & "        <Besatzung>" & FZBes.ToString.Trim & "</Besatzung>"
                            End If
                            ' The four time elements need at least ten fields. Each non-empty one
                            ' is formatted by XDateStr with the "s" pattern.
                            If UBound(XL) > 8 Then
                                If XL(6) <> "" Then ExportStr3 = ExportStr3 & vbNewLine & "        <Zeit_AUS>" & XDateStr(XL(6), "s") & "</Zeit_AUS>"
                                If XL(7) <> "" Then ExportStr3 = ExportStr3 & vbNewLine & "        <Zeit_ADE>" & XDateStr(XL(7), "s") & "</Zeit_ADE>"
                                If XL(8) <> "" Then ExportStr3 = ExportStr3 & vbNewLine & "        <Zeit_VDE>" & XDateStr(XL(8), "s") & "</Zeit_VDE>"
                                If XL(9) <> "" Then ExportStr3 = ExportStr3 & vbNewLine & "        <Zeit_EIN>" & XDateStr(XL(9), "s") & "</Zeit_EIN>"
                            End If
                            ExportStr3 = ExportStr3 & vbNewLine & "      </Fahrzeug>"
                        End If
                    End If
                Next
                ExportStr3 = ExportStr3 & vbNewLine & "    </Fahrzeuge>"
                ' The file is opened only after the vehicle text is built. Passing False
                ' overwrites an existing file, and UTF-8 matches the declared encoding.
                exportFile = New StreamWriter(Dateiname, False, Encoding.UTF8)

                exportFile.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
                exportFile.WriteLine("<Einsaetze version=""2016.3"" xmlns=""http://mpsoft4u.de/ns/2016/els-mpfeuer"">")
                exportFile.WriteLine(" <Einsatz id=""" & EDAkt.EID & """>")
                exportFile.WriteLine("    <Allgemein>")
                Dim Stichwort As String = EDAkt.StichwortID.Trim
                Dim StichwortName As String = EDAkt.StichwortText.Trim
                ' When StichwortID is empty, a text such as "Brand klein*B1" yields the name
                ' "Brand klein" and the keyword "B1". Without "*", the whole text becomes the
                ' keyword and the name stays the full text.
                If Stichwort = "" Then
                    If EDAkt.StichwortText.Contains("*") Then
                        Dim SIElem As String() = Split(EDAkt.StichwortText, "*")
                        Stichwort = SIElem(1).Trim
                        StichwortName = SIElem(0).Trim
                    Else
                        Stichwort = EDAkt.StichwortText
                    End If
                End If
                ' The category depends only on the first letter of the keyword, and the letters do
                ' not overlap, so the order of the checks does not matter. The test is
                ' case-sensitive, so "THL1" gives Hilfeleistung while "b2" or "ABC" give
                ' Sonstiges.
                Dim Kategorie As String = "Sonstiges"
                If Stichwort.StartsWith("B") Or Stichwort.StartsWith("F") Then Kategorie = "Brand"
                If Stichwort.StartsWith("H") Or Stichwort.StartsWith("T") Then Kategorie = "Hilfeleistung"
                If Stichwort.StartsWith("S") Then Kategorie = "Sicherheitsdienst"
                If Stichwort.StartsWith("R") Then Kategorie = "Rettungsdienst"

                exportFile.WriteLine("      <Kategorie>" & Kategorie & "</Kategorie>")
                exportFile.WriteLine("      <Zeit_Von>" & EDAkt.ZeitBeginn.ToString("s") & "</Zeit_Von>")
                ' An end time that is unset or not later than the start leaves out Zeit_Bis.
                If EDAkt.ZeitEnde > EDAkt.ZeitBeginn Then exportFile.WriteLine("      <Zeit_Bis>" & EDAkt.ZeitEnde.ToString("s") & "</Zeit_Bis>")
                If EDAkt.LstReferenz <> "" Then exportFile.WriteLine("      <Leitstellen_Nr>" & EDAkt.LstReferenz & "</Leitstellen_Nr>")
                Dim EinsatzleiterName As String = ""
                ' The crew section is indented with tabs, unlike the space-indented lines written
                ' directly; this changes only the layout.
                ExportStr2 = ExportStr2 & vbTab & "<Personal>"
                For i As Integer = LBound(EDAkt.Personal) To UBound(EDAkt.Personal)
                    If Not EDAkt.Personal(i) Is Nothing Then
                        ' Crew entries without Delimiter2 are skipped and produce no Person
                        ' element.
                        If EDAkt.Personal(i).Contains(Delimiter2) Then
                            ExportStr2 = ExportStr2 & vbNewLine & vbTab & vbTab & "<Person>"
                            ' The name is escaped before it is split. Whatever XtractFirst returns
                            ' for a bracket pair becomes the Nummer and is removed together with
                            ' its brackets, so "Nach, Vor [12]" becomes "Nach, Vor" when it
                            ' returns 12.
                            Dim DPName As String = GetElem(EDAkt.Personal(i), 0, Delimiter2).Trim.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'")
                            Dim Nummer As String = ""
                            If DPName.Contains("[") And DPName.Contains("]") Then
                                Nummer = XtractFirst(DPName, "[", "]")
                                DPName = DPName.Replace("[" & Nummer & "]", "").Trim
                            End If
                            Dim Nachname As String = DPName
                            Dim Vorname As String = ""
                            ' "Nach, Vor" gives Nachname "Nach" and Vorname "Vor". "Vor Mitte
                            ' Nach" uses the first and last words and drops the middle. A single
                            ' word becomes the Nachname only, so no Vorname element is written.
                            If DPName.Contains(",") Then
                                Dim DPPart As String() = Split(DPName, ",")
                                Nachname = DPPart(0).Trim
                                Vorname = DPPart(1).Trim
                            ElseIf DPName.Contains(" ") Then
                                Dim DPPart2 As String() = Split(DPName, " ")
                                Vorname = DPPart2(0).Trim
                                Nachname = DPPart2(UBound(DPPart2)).Trim
                            End If
                            If Nummer <> "" Then ExportStr2 = ExportStr2 & vbNewLine & vbTab & vbTab & vbTab & "<Nummer>" & Nummer & "</Nummer>"
                            If Vorname <> "" Then ExportStr2 = ExportStr2 & vbNewLine & vbTab & vbTab & vbTab & "<Vorname>" & Vorname & "</Vorname>"
                            ExportStr2 = ExportStr2 & vbNewLine & vbTab & vbTab & vbTab & "<Nachname>" & Nachname & "</Nachname>"
                            ' Crew fields by index are 1 vehicle, 2 task, 3 and 4 the two MML
                            ' flags, and 5 the info text.
                            Dim Fahrzeug As String = GetElem(EDAkt.Personal(i), 1, Delimiter2).Trim
                            Dim Info As String = GetElem(EDAkt.Personal(i), 5, Delimiter2).Trim
                            ' Any value above zero writes 1. Empty or non-numeric text gives Val 0
                            ' and writes 0.
                            If Val(GetElem(EDAkt.Personal(i), 3, Delimiter2).Trim) > 0 Then
                                ExportStr2 = ExportStr2 & vbNewLine & vbTab & vbTab & vbTab & "<MML_AS>1</MML_AS>"
                            Else
                                ExportStr2 = ExportStr2 & vbNewLine & vbTab & vbTab & vbTab & "<MML_AS>0</MML_AS>"
                            End If
                            If Val(GetElem(EDAkt.Personal(i), 4, Delimiter2).Trim) > 0 Then
                                ExportStr2 = ExportStr2 & vbNewLine & vbTab & vbTab & vbTab & "<MML_LA>1</MML_LA>"
                            Else
                                ExportStr2 = ExportStr2 & vbNewLine & vbTab & vbTab & vbTab & "<MML_LA>0</MML_LA>"
                            End If
                            Dim Aufgabe As String = GetElem(EDAkt.Personal(i), 2, Delimiter2).Trim
                            If Aufgabe <> "" Then
                                ExportStr2 = ExportStr2 & vbNewLine & vbTab & vbTab & vbTab & "<Aufgabe>" & Aufgabe.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") & "</Aufgabe>"
                            End If
                            ' The task must equal "EL" exactly or contain "einsatzlei" in any
                            ' case. The last matching person wins, and the stored name is already
                            ' escaped and has its bracket number removed.
                            If Aufgabe = "EL" Or Aufgabe.ToLower.Contains("einsatzlei") Then EinsatzleiterName = DPName
                            If Info <> "" Then
                                ExportStr2 = ExportStr2 & vbNewLine & vbTab & vbTab & vbTab & "<Infotext>" & Info.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") & "</Infotext>"
                            End If
                            ' The vehicle name is translated to its FMS ID through FZBez. A name
                            ' not found in the map is written unchanged.
                            If Fahrzeug <> "" Then
                                Dim FZID As String = Fahrzeug.Trim
                                If FZBez.ContainsKey(FZID) Then FZID = FZBez(FZID)
                                ExportStr2 = ExportStr2 & vbNewLine & vbTab & vbTab & vbTab & "<Fahrzeug_ID>" & FZID & "</Fahrzeug_ID>"
                            End If
                            ExportStr2 = ExportStr2 & vbNewLine & vbTab & vbTab & "</Person>"
                        End If
                    End If
                Next
                ExportStr2 = ExportStr2 & vbNewLine & vbTab & "</Personal>"
                ' This write must follow the crew loop, because only that loop determines
                ' EinsatzleiterName.
                If EinsatzleiterName <> "" Then exportFile.WriteLine("      <Einsatzleiter>" & EinsatzleiterName & "</Einsatzleiter>")
                If EDAkt.MeldenderName <> "" Then exportFile.WriteLine("      <Alarmgeber>" & EDAkt.MeldenderName.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") & "</Alarmgeber>")
                exportFile.WriteLine("      <Alarmstichwort>" & Stichwort.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") & "</Alarmstichwort>")
                exportFile.WriteLine("      <Einsatzort>")
                ' Trim removes the joining space when street or house number is empty.
                exportFile.WriteLine("        <Strasse>" & Trim(EDAkt.Strasse & " " & EDAkt.Hausnummer).Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") & "</Strasse>")
                exportFile.WriteLine("        <Ort>" & EDAkt.Ort.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") & "</Ort>")
                exportFile.WriteLine("        <Ort_Zusatz>" & EDAkt.Text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") & "</Ort_Zusatz>")
                exportFile.WriteLine("      </Einsatzort>")
                exportFile.WriteLine("      <Einsatz_Art>" & StichwortName.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") & "</Einsatz_Art>")
                exportFile.WriteLine("      <Einsatz_Lage>" & EDAkt.Lage.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") & "</Einsatz_Lage>")
                exportFile.WriteLine("      <Einsatz_Verlauf>" & EDAkt.Massnahmen.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") & "</Einsatz_Verlauf>")
                'Meldungen
                exportFile.WriteLine("    </Allgemein>")
                exportFile.WriteLine("    <Tagebuch>")
                ' The whole message is escaped before it is split. Only entries with at least
                ' seven fields whose first field does not start with "-" and contains a space are
                ' written. Fields used are 0 timestamp, 2 type, 4 sender, 5 receiver and 6 text.
                For k As Integer = 0 To UBound(EDAkt.Meldungen)
                    If Not EDAkt.Meldungen(k) Is Nothing Then
                        If EDAkt.Meldungen(k).Trim <> "" Then
                            Dim ML As String() = Split(EDAkt.Meldungen(k).Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'"), Delimiter2)
                            If UBound(ML) > 5 AndAlso Not ML(0).StartsWith("-") And ML(0).Contains(" ") Then
                                exportFile.WriteLine("      <Eintrag>")
                                Dim Category As String = "Information"
                                ' Types are matched case-insensitively, and any other type becomes
                                ' Information.
                                If ML(2).ToLower = "auftrag" Then Category = "Auftrag"
                                If ML(2).ToLower = "anforderung" Then Category = "Anforderung"
                                If ML(2).ToLower = "alarm" Then Category = "Alarmierung"
                                exportFile.WriteLine("        <Kategorie>" & Category & "</Kategorie>")
                                ' An unparseable timestamp falls back to the current time, so the
                                ' entry is still written instead of aborting the export. CDate
                                ' parses with the current culture.
                                Dim XDt As DateTime = Now
                                Try
                                    XDt = CDate(ML(0))
                                Catch ex As Exception
                                    XDt = Now
                                End Try
                                exportFile.WriteLine("        <Zeit>" & XDt.ToString("s") & "</Zeit>")
                                exportFile.WriteLine("        <Empfaenger>" & ML(5) & "</Empfaenger>")
                                exportFile.WriteLine("        <Absender>" & ML(4) & "</Absender>")
                                exportFile.WriteLine("        <Meldung>" & ML(6) & "</Meldung>")
                                exportFile.WriteLine("      </Eintrag>")
                            End If
                        End If
                    End If
                Next
                'Tagebuch
                exportFile.WriteLine("    </Tagebuch>")
                ' The vehicle and crew sections built earlier go after the diary inside Einsatz.
                exportFile.WriteLine(ExportStr3)
                exportFile.WriteLine(ExportStr2)
                exportFile.WriteLine(vbTab & "</Einsatz>")
                exportFile.WriteLine("</Einsaetze>")
                exportFile.Close()
                exportFile.Dispose()
            Catch ex As Exception
                ' A failure leaves the partly written file in place.
                If exportFile IsNot Nothing Then exportFile.Close()
                StatusInfo("XMLExport: " & ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Acts only while a mission is active. The suggested name carries the mission start date as
    ''' yyyyMMdd, and cancelling the dialog does nothing.
    ''' </summary>
    Private Sub mnuMeldungenSpeichern_Click(sender As Object, e As EventArgs) Handles mnuMeldungenSpeichern.Click
        If EDAkt.Aktiv <> 0 Then
            Dim DLG As New SaveFileDialog
            DLG.FileName = "Meldungen" & EDAkt.ZeitBeginn.ToString("yyyyMMdd") & ".csv"
            DLG.Filter = "csv Dateien (*.csv)|*.csv"
            DLG.FilterIndex = 1
            DLG.RestoreDirectory = True
            DLG.OverwritePrompt = True
            If DLG.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                MeldungenExportCSV(DLG.FileName)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The file is written in the system ANSI code page, unlike the UTF-8 XML export. Errors are
    ''' shown in the status line.
    ''' </summary>
    Private Sub MeldungenExportCSV(Dateiname As String)
        ' Applies the same blank-name guard and message filter as the XML diary, but leaves the
        ' text unescaped.
        If Dateiname.Trim <> "" Then
            'Kopfdaten
            Try
                Dim exportFile As StreamWriter
                exportFile = New StreamWriter(Dateiname, False, Encoding.Default)
                ' The header names seven columns, joined with CSVsep.
                exportFile.WriteLine("Datum" & CSVsep & "Uhrzeit" & CSVsep & "Typ" & CSVsep & "Abschnitt" & CSVsep & "Sender" & CSVsep & "Empfänger" & CSVsep & "Meldung")
                'Meldungen
                For k As Integer = 0 To UBound(EDAkt.Meldungen)
                    If Not EDAkt.Meldungen(k) Is Nothing Then
                        If EDAkt.Meldungen(k).Trim <> "" Then
                            Dim ML As String() = Split(EDAkt.Meldungen(k), Delimiter2)
                            If UBound(ML) > 5 AndAlso Not ML(0).StartsWith("-") And ML(0).Contains(" ") Then
                                ' A timestamp "dd.MM.yy HH:mm:ss" splits into a date and a time
                                ' column; parts after the second are ignored. Date and time stay
                                ' unquoted while the other five fields are quoted.
                                Dim DT As String() = Split(ML(0), " ")
                                ' Quotes inside the message and the other quoted fields are
                                ' doubled so the quoted CSV fields stay intact.
                                exportFile.WriteLine(DT(0) & CSVsep & DT(1) & CSVsep & """" & ML(2).Replace("""", """""") & """" & CSVsep & """" & ML(3).Replace("""", """""") & """" & CSVsep & """" & ML(4).Replace("""", """""") & """" & CSVsep & """" & ML(5).Replace("""", """""") & """" & CSVsep & """" & ML(6).Replace("""", """""") & """")
                            End If
                        End If
                    End If
                Next
                exportFile.Close()
                exportFile.Dispose()
            Catch ex As Exception
                StatusInfo("CSVExport: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 if the file does not exist, the number of lines actually sent, or -2 after an
    ''' exception. Vorlage 1 starts a new mission ID, Vorlage 2 attaches lines to the active
    ''' mission, and any other value, or 2 without an active mission, queues each line as read.
    ''' </summary>
    Public Function EinsatzImport(Dateiname As String, Vorlage As Integer, ZeitStempel As DateTime) As Integer
        Dim Ret As Integer = -1
        ' Any timestamp before year 2005, such as an unset DateTime of year 1, is treated as
        ' missing and replaced with the current time.
        If ZeitStempel.Year < 2005 Then ZeitStempel = Now
        Dim importFile As StreamReader
        Dim Zeile As String = ""
        ' Computed once per call from the current time to the second plus EigeneID, so every line
        ' of one import carries the same new mission ID.
        Dim ID3 As String = Now.ToString("yyyyMMddHHmmss") & EigeneID
        Dim EndeMeldung As Boolean = False
        Try
            If My.Computer.FileSystem.FileExists(Dateiname) = True Then
                importFile = New StreamReader(Dateiname, Encoding.Default)
                Ret = 0
                With importFile
                    Do Until .EndOfStream
                        Zeile = .ReadLine
                        ' A line counts only if it is longer than 12 characters, contains
                        ' Delimiter, has at least six fields, and field 3 has a numeric value of
                        ' at least 10.
                        If Zeile.Length > 12 And Zeile.Contains(Delimiter.ToString) Then
                            Dim XL As String() = Split(Zeile, Delimiter)
                            If UBound(XL) > 4 AndAlso Val(XL(3)) >= 10 Then
                                If Vorlage = 1 Then
                                    ' Under Vorlage 1, a type 16 line gets ZeitStempel in field 5
                                    ' and marks the end message as present, and type 17 lines are
                                    ' dropped. Only fields 3 to 5 are kept; the ID, the current
                                    ' time and EigeneID replace fields 0 to 2.
                                    If Val(XL(3)) = 16 Then
                                        XL(5) = ZeitStempel.ToString("dd.MM.yy HH:mm:ss")
                                        EndeMeldung = True
                                    End If
                                    Zeile = ID3 & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & XL(3) & Delimiter & XL(4) & Delimiter & XL(5)
                                    If Val(XL(3)) = 17 Then Zeile = ""
                                End If
                                ' Under Vorlage 2, lines take the active mission's EID, both type
                                ' 16 and type 17 get ZeitStempel, and nothing is dropped.
                                If Vorlage = 2 And EDAkt.Aktiv > 0 Then
                                    If Val(XL(3)) = 16 Then XL(5) = ZeitStempel.ToString("dd.MM.yy HH:mm:ss")
                                    If Val(XL(3)) = 17 Then XL(5) = ZeitStempel.ToString("dd.MM.yy HH:mm:ss")
                                    Zeile = EDAkt.EID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & XL(3) & Delimiter & XL(4) & Delimiter & XL(5)
                                End If
                                If Zeile <> "" Then
                                    ' The queue is keyed by the line text, so an identical line is
                                    ' queued only once. A line is queued even when no connection
                                    ' is up.
                                    If ZuSenden.Contains(Zeile) = False Then ZuSenden.Add(Zeile, Zeile)
                                    ' Each line goes to cl if it is connected, otherwise to cl2,
                                    ' never to both. Ret counts only lines actually sent, with a
                                    ' short Sleep between sends.
                                    If cl.IsConnected Then
                                        cl.SendData(Encrypt(Zeile, edServerKey) & vbNewLine)
                                        EDLastDataSent = Now
                                        Sleep(2)
                                        Ret += 1
                                    ElseIf cl2.IsConnected Then
                                        cl2.SendData(Encrypt(Zeile, edServerKey) & vbNewLine)
                                        EDLastDataSent = Now
                                        Sleep(2)
                                        Ret += 1
                                    End If
                                End If
                            End If
                        End If
                    Loop
                    .Close()
                    ' If no type 16 line appeared under Vorlage 1, one is built with "+" in field
                    ' 4 and ZeitStempel in field 5. It is queued and sent the same way, so the new
                    ' mission always receives this end line.
                    If EndeMeldung = False And Vorlage = 1 Then
                        Zeile = ID3 & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "16" & Delimiter & "+" & Delimiter & ZeitStempel.ToString("dd.MM.yy HH:mm:ss")
                        If ZuSenden.Contains(Zeile) = False Then ZuSenden.Add(Zeile, Zeile)
                        If cl.IsConnected Then
                            cl.SendData(Encrypt(Zeile, edServerKey) & vbNewLine)
                            EDLastDataSent = Now
                            Sleep(2)
                            Ret += 1
                        ElseIf cl2.IsConnected Then
                            cl2.SendData(Encrypt(Zeile, edServerKey) & vbNewLine)
                            EDLastDataSent = Now
                            Sleep(2)
                            Ret += 1
                        End If
                    End If
                End With
            End If
        Catch ex As Exception
            ' The full exception text goes to the status line, and -2 is returned even if some
            ' lines were already sent.
            If importFile IsNot Nothing Then importFile.Close()
            StatusInfo("EinsatzImport: " & ex.ToString)
            Return -2
        End Try
        Return Ret
    End Function
End Class
