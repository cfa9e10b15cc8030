' Sorts each incoming delimited record into the shared incident list or the open incident record,
' then updates the form's fields, lists, sound output and live view. ProcData first moves itself
' onto the UI thread and drops the matching entry from the ZuSenden queue. It then splits the text
' on Delimiter and reads field 0 as the incident ID, field 3 as a numeric record type, field 4 as
' a change marker where "-" means delete, and field 5 as the payload, which is often split again
' on Delimiter2. Records whose field 2 differs from EigeneID take the first branch; records
' carrying EigeneID take the second, which repeats most handlers with some differences. Per-field
' handlers act only while EDAkt is active and the incident ID equals EDAkt.EID, and most also copy
' values into EinsatzAkt and refresh Form1.
Imports System.Net.Mail
Imports System.Drawing.Printing


Imports SpeechLib


Partial Public Class FrmEDoku
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles one received record and returns nothing. It may be called from a background thread,
    ''' so all real work runs on the UI thread, and each record is dispatched by the type code in
    ''' Trenn(3).
    ''' </summary>
    Public Sub ProcData(ByVal T As String)
        ' Off the UI thread, Invoke runs ProcData again on the form's thread with the same text
        ' and waits until it finishes. The original call then does nothing more, because the whole
        ' body sits in the Else part.
        If Me.InvokeRequired Then
            ' ProcDataDelegate wraps this same method, and the record text is its single argument.
            Me.Invoke(New ProcDataDelegate(AddressOf ProcData), New Object() {T})
        Else

            ' Text without Delimiter is not treated as a record and is ignored entirely, including
            ' the ZuSenden clean-up below.
            If T.Contains(Delimiter) Then

                ' A received record equal to one still waiting in ZuSenden takes it off the queue.
                ' The check runs once on the raw text and again after DelimiterCR is turned back
                ' into line breaks, so an entry queued in either form is found.
                If ZuSenden.Contains(T) Then ZuSenden.Remove(T)
                ' From here on T holds real line breaks instead of DelimiterCR, and that converted
                ' text is what ProcDataAlle and the handlers below receive.
                T = T.Replace(DelimiterCR, vbNewLine)
                If ZuSenden.Contains(T) Then ZuSenden.Remove(T)

                ' Field layout used throughout: Trenn(0) is the incident ID, Trenn(1) and Trenn(2)
                ' go into message keys and client lists, Trenn(2) is also compared with EigeneID,
                ' Trenn(3) is the type code read with Val, Trenn(4) is the change marker, Trenn(5)
                ' is the payload and the optional Trenn(6) is a permission value.
                Dim Trenn() = T.Split(Delimiter)
                Dim E_ID As String

                ' Records with fewer than six fields (UBound below 5) are dropped, so Trenn(5)
                ' exists for every handler below; Trenn(6) is checked separately where it is used.
                If UBound(Trenn) >= 5 Then
                    ' E_ID is compared with EDAkt.EID throughout to decide whether a record
                    ' concerns the incident currently open in the form.
                    E_ID = Trenn(0)

                    ' Type codes from 10 to 98, and from 101 up, also go to ProcDataAlle whatever
                    ' the sender. Example: 42 passes, 99 and 100 fail the middle test, and 3 fails
                    ' the first test. The handlers below still run afterwards.
                    If Val(Trenn(3)) > 9 And (Val(Trenn(3)) < 99 Or Val(Trenn(3)) > 100) Then 'EDoku
                        ProcDataAlle(T)
                    End If

                    ' Only records whose sender field differs from EigeneID take this branch.
                    ' Records carrying this client's own ID go to the Else branch further down,
                    ' which handles a smaller set of codes.
                    If Trenn(2) <> EigeneID Then ' Meldungen an alle Clienten

                        'Einsatzliste

                        If Val(Trenn(3)) = 3 Then
                            ' Type 3 maintains the shared incident list. EListeNr maps the
                            ' incident ID to a slot in EListe, and later updates for the same
                            ' incident land in that slot.
                            Dim i As Integer = EListeNr(E_ID)
                            ' A "-" marker clears the slot instead of filling it. The change flag
                            ' and current time are then set so that readers of EDListeChanged and
                            ' edChangedEliste notice the removal.
                            If Trenn(4) = "-" Then
                                EListe(i) = Nothing

                                EDListeChanged = 1
                                edChangedEliste = Now
                            Else
                                ' The payload must have at least eight Delimiter2 subfields:
                                ' number, keyword text, place, street, house number, text, begin
                                ' time and end time, plus an optional ninth group ID. Shorter
                                ' payloads are ignored and leave the slot unchanged.
                                Dim Trenn2() = Trenn(5).Split(Delimiter2)

                                If UBound(Trenn2) > 6 Then
                                    ' Any exception inside, for example from an unparsable time,
                                    ' is swallowed. Properties set before the failure keep their
                                    ' new values, while the maximum tracking and change flags
                                    ' after it are skipped.
                                    Try
                                        ' An empty slot gets a new object, and an existing one is
                                        ' updated in place. Values whose optional fields are
                                        ' missing from this record (GruppePri, Berechtigung)
                                        ' therefore keep their earlier contents.
                                        If EListe(i) Is Nothing Then
                                            EListe(i) = New EDokuListeClass
                                        End If
                                        EListe(i).EID = E_ID
                                        EListe(i).EinsatzNr = Trenn2(0)
                                        EListe(i).StichwortText = Trenn2(1)
                                        EListe(i).Ort = Trenn2(2)
                                        EListe(i).Strasse = Trenn2(3)
                                        EListe(i).Hausnummer = Trenn2(4)
                                        EListe(i).Text = Trenn2(5)
                                        ' Both times are parsed with the de-DE culture, so
                                        ' day-first, dot-separated dates are read the same on any
                                        ' machine; only the begin string is trimmed before
                                        ' parsing.
                                        EListe(i).ZeitBeginn = DateTime.Parse(Trenn2(6).Trim, New Globalization.CultureInfo("de-DE"))
                                        EListe(i).ZeitEnde = DateTime.Parse(Trenn2(7), New Globalization.CultureInfo("de-DE"))
                                        ' The group ID is replaced by the matching group's name.
                                        ' With no match, the raw ID stays in GruppePri.
                                        If UBound(Trenn2) > 7 Then
                                            EListe(i).GruppePri = Trenn2(8)
                                            ' The loop scans GruppenListe in order, and the first
                                            ' group whose ID equals the stored value supplies the
                                            ' name; Exit For stops at that match.
                                            For Each g As EDokuGruppenListeClass In GruppenListe
                                                If g.ID = EListe(i).GruppePri Then
                                                    EListe(i).GruppePri = g.Name
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        ' Trenn(6) is optional. When it is absent, an existing
                                        ' slot keeps its earlier Berechtigung and a new object
                                        ' keeps its default.
                                        If UBound(Trenn) >= 6 Then EListe(i).Berechtigung = Val(Trenn(6))

                                        ' Only entries with a non-blank number take part. Among
                                        ' those, the one with the latest begin time seen so far
                                        ' supplies EDMaxENrVal and a summary text of day.month,
                                        ' keyword, place and street.
                                        If EListe(i).EinsatzNr.Trim <> "" Then

                                            If EListe(i).ZeitBeginn > EDMaxENrZeit Then
                                                EDMaxENrZeit = EListe(i).ZeitBeginn
                                                EDMaxENrVal = EListe(i).EinsatzNr
                                                EDMaxENrText = EListe(i).ZeitBeginn.ToString("dd.MM.") & " " & EListe(i).StichwortText & ": " & EListe(i).Ort & ", " & EListe(i).Strasse
                                            End If
                                        End If

                                        ' Automatic numbering works only when the pattern
                                        ' EDAutoEinsatzNr is non-blank. Its $JJJJ, $JJ and $MM
                                        ' tokens become parts of the current year and month, and
                                        ' every % is removed, which leaves the prefix Pre.
                                        If EDAutoEinsatzNr.Trim <> "" Then
                                            ' The count of % signs in the pattern drives the zero
                                            ' padding: StrFormat is built by StrMultiply from "0"
                                            ' and StrCount, and is later used as the Format mask
                                            ' for the proposed next number.
                                            Dim StrFormat As String = StrMultiply("0", StrCount(EDAutoEinsatzNr, "%"))
                                            ' $JJJJ must be replaced before $JJ, otherwise the
                                            ' four-letter token would be consumed as two
                                            ' two-letter tokens. Example: the pattern "E%%%" gives
                                            ' Pre = "E".
                                            Dim Pre As String = EDAutoEinsatzNr.Replace("$JJJJ", Now.ToString("yyyy")).Replace("$JJ", Now.ToString("yy")).Replace("$MM", Now.ToString("MM")).Replace("%", "")
                                            Dim NrNumeric As Integer = Val(EListe(i).EinsatzNr)
                                            ' With a prefix, the prefix text is stripped before
                                            ' Val; without one, Val reads only the leading digits
                                            ' of the whole number. Example: with Pre "E", "E041"
                                            ' gives 41; with no prefix, "E041" gives 0 because Val
                                            ' stops at the first non-numeric character.
                                            If Pre.Length > 0 Then NrNumeric = Val(EListe(i).EinsatzNr.Replace(Pre, ""))
                                            ' Only entries begun in the current year count, and
                                            ' only if their numeric part beats the stored maximum.
                                            ' Example continued: if StrFormat is "000" and 41
                                            ' wins, EDMaxAutoENrVal becomes "041",
                                            ' EDMaxAutoENrFull becomes "E041" and
                                            ' EDAutoEinsatzNrNaechste becomes "E042".
                                            If EListe(i).ZeitBeginn.Year = Now.Year And NrNumeric > Val(EDMaxAutoENrVal) Then
                                                EDMaxAutoENrVal = EListe(i).EinsatzNr
                                                If Pre.Length > 0 Then EDMaxAutoENrVal = EListe(i).EinsatzNr.Replace(Pre, "")
                                                EDMaxAutoENrFull = EListe(i).EinsatzNr
                                                EDAutoEinsatzNrNaechste = Pre & Format(NrNumeric + 1, StrFormat)
                                                EDMaxAutoENrText = EListe(i).ZeitBeginn.ToString("dd.MM.") & " " & EListe(i).StichwortText & ": " & EListe(i).Ort & ", " & EListe(i).Strasse
                                            End If
                                        End If

                                        ' These flags are set only when every assignment above
                                        ' succeeded; they mark the list as changed and record the
                                        ' time of the change.
                                        EDListeChanged = 1
                                        edChangedEliste = Now
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        End If

                        ' Type 4 carries server status keywords. Each keyword is tested with
                        ' Contains on its own, so one record can trigger several of the blocks
                        ' below.
                        If Val(Trenn(3)) = 4 Then
                            If T.Contains("UNAUTHORIZED") Then
                                ' On UNAUTHORIZED the connect timer is stopped, both connections
                                ' cl and cl2 are closed, and the timer is restarted with a 20000
                                ' ms interval, so its next tick comes about 20 seconds after this
                                ' point.
                                TimerCheckConnect.Enabled = False
                                StatusClient("Passwort?", Color.OrangeRed)

                                If cl.IsConnected Then cl.Disconnect()
                                If cl2.IsConnected Then cl2.Disconnect()
                                TimerCheckConnect.Interval = 20000
                                TimerCheckConnect.Enabled = True
                            End If
                            ' On NOWRITE every entry still queued in ZuSenden is discarded, and
                            ' the status bar reports the missing write permission.
                            If T.Contains("NOWRITE") Then
                                ZuSenden.Clear()
                                StatusClient("Berechtigt?", Color.OrangeRed)
                                StatusInfo("Keine Schreiberechtigung!")
                            End If
                            ' On NOACCESS a modal message is shown first. Only after it closes is
                            ' the open incident's data cleared, the sub-forms and any visible TEL
                            ' window closed, and the incident fields disabled.
                            If T.Contains("NOACCESS") Then
                                ZuSenden.Clear()
                                StatusClient("Kein Zugriff!", Color.OrangeRed)
                                MsgBox("Ihr Benutzer hat keine Zugriffsberechtigung auf diesen Einsatz!", MsgBoxStyle.Exclamation, "Kein Zugriff")
                                EinsatzDokuDatenLoeschen()
                                FrmEDokuEinheiten.Close()
                                FrmEDokuPersonal.Close()
                                FrmEDokuMat.Close()
                                FrmEDokuPersEinh.Close()
                                If FrmTEL_MDI.Visible Then FrmTEL_MDI.Close()
                                EinsatzDokuFelderAktiv(False)
                            End If

                            ' MAXCON is handled like UNAUTHORIZED but with a modal notice in
                            ' between. Because MsgBox blocks, the timer stays off until the user
                            ' closes it, and the 20-second countdown starts only then.
                            If T.Contains("MAXCON") Then
                                TimerCheckConnect.Enabled = False
                                StatusClient("Lizenz?", Color.OrangeRed)
                                If cl.IsConnected Then cl.Disconnect()
                                If cl2.IsConnected Then cl2.Disconnect()
                                MsgBox("Die Anzahl der lizensierten Server-Verbindungen wurde überschritten. Die Verbindung kann derzeit nicht hergestellt werden.", MsgBoxStyle.Exclamation, "Anzahl Benutzer überschritten")
                                TimerCheckConnect.Interval = 20000
                                TimerCheckConnect.Enabled = True
                            End If

                            ' MAIL1 and MAIL0 switch MailServerAvailable and the e-mail menu
                            ' entry. If both appear in one record, MAIL0 is tested last and wins.
                            If T.Contains("MAIL1") Then
                                MailServerAvailable = 1
                                mnuEinsatzMail.Enabled = True
                            End If
                            If T.Contains("MAIL0") Then
                                MailServerAvailable = 0
                                mnuEinsatzMail.Enabled = False
                            End If
                        End If

                        ' Type 7: every field from index 5 to the end is one group entry passed to
                        ' GruppenListeAdd. The inner bound check always holds after the earlier
                        ' six-field test.
                        If Val(Trenn(3)) = 7 Then
                            If UBound(Trenn) >= 5 Then
                                For i As Integer = 5 To UBound(Trenn)
                                    GruppenListeAdd(Trenn(i))
                                Next
                            End If
                        End If

                        ' Type 1 announces a client: the second Delimiter2 subfield of the payload
                        ' is its name, stored together with the sender and incident IDs. While an
                        ' incident is active, this client answers with a type 90 record carrying
                        ' ChatUserName, which the type 90 handler on the other side adds to its
                        ' chat list.
                        If Val(Trenn(3)) = 1 Then
                            If Trenn(5).Contains(Delimiter2) Then
                                Dim Trenn2() = Trenn(5).Split(Delimiter2)
                                ChatClientListeAdd(Trenn(2), Trenn2(1), Trenn(0))
                                FrmLive.UpdateClientListe()
                                If EDAkt.Aktiv > 0 Then
                                    SendeUpdate(90, ChatUserName & Delimiter2)
                                End If
                            End If
                        End If

                        'Ab hier Neuzugänge aktiver EDoku

                        If EDAkt.Aktiv Then

                            ' The handlers below each apply one field of the open incident, and
                            ' only when the record's incident ID equals EDAkt.EID; records for
                            ' other incidents fall through all of them. Type 10 sets the number,
                            ' and when EDEinsatzNrPflicht is above zero a blank number is shown on
                            ' orange.
                            If Val(Trenn(3)) = 10 And E_ID = EDAkt.EID Then
                                EDAkt.EinsatzNr = Trenn(5)
                                txtEinsatzNr.Text = EDAkt.EinsatzNr
                                If EDEinsatzNrPflicht > 0 Then
                                    If txtEinsatzNr.Text.Trim = "" Then
                                        txtEinsatzNr.BackColor = Color.Orange
                                    Else
                                        txtEinsatzNr.BackColor = Color.FromKnownColor(System.Drawing.KnownColor.Window)
                                    End If
                                Else
                                    txtEinsatzNr.BackColor = Color.FromKnownColor(System.Drawing.KnownColor.Window)
                                End If
                            End If

                            ' Type 11 sets the place and rebuilds the street list. Every OrteStr
                            ' entry whose place matches, ignoring case, adds its street once, and
                            ' the wait cursor covers this full pass over OrteStr.
                            If Val(Trenn(3)) = 11 And E_ID = EDAkt.EID Then
                                EDAkt.Ort = Trenn(5)
                                Cursor.Current = Cursors.WaitCursor
                                cmbStrasse.Items.Clear()

                                For i As Integer = LBound(OrteStr) To UBound(OrteStr)
                                    If LCase(OrteStr(i).Ort) = LCase(EDAkt.Ort) Then
                                        If Not cmbStrasse.Items.Contains(OrteStr(i).Strasse) Then
                                            cmbStrasse.Items.Add(OrteStr(i).Strasse)
                                        End If
                                    End If
                                Next

                                Cursor.Current = Cursors.Default
                                cmbOrt.Text = EDAkt.Ort
                                EinsatzAkt.Ort = EDAkt.Ort
                                ' Form1 receives place and street-with-number joined by "*" with a
                                ' trailing "*", and the map context menu is then rebuilt for the
                                ' new place.
                                Form1.SetObjektInfo(EinsatzAkt.Ort & "*" & EinsatzAkt.StrasseNummer & "*")
                                Form1.SetzeKontextMenuKarte()
                            End If

                            If Val(Trenn(3)) = 12 And E_ID = EDAkt.EID Then
                                ' Types 12 and 13 each rebuild StrasseNummer from the stored
                                ' street and house number, so the combined text stays consistent
                                ' whichever part changes. Form1 is told only when a place is
                                ' already known.
                                EDAkt.Strasse = Trenn(5)
                                cmbStrasse.Text = EDAkt.Strasse
                                EinsatzAkt.Strasse = EDAkt.Strasse
                                EinsatzAkt.StrasseNummer = EDAkt.Strasse & " " & EDAkt.Hausnummer
                                If EinsatzAkt.Ort.Trim <> "" Then
                                    Form1.SetObjektInfo(EinsatzAkt.Ort & "*" & EinsatzAkt.StrasseNummer & "*")
                                End If
                            End If

                            If Val(Trenn(3)) = 13 And E_ID = EDAkt.EID Then
                                ' Type 13 updates the house number; StrasseNummer is recomposed
                                ' the same way as for type 12.
                                EDAkt.Hausnummer = Trenn(5)
                                txtHausnr.Text = EDAkt.Hausnummer

                                EinsatzAkt.Hausnummer = EDAkt.Hausnummer
                                EinsatzAkt.StrasseNummer = EDAkt.Strasse & " " & EDAkt.Hausnummer
                                If EinsatzAkt.Ort.Trim <> "" Then
                                    Form1.SetObjektInfo(EinsatzAkt.Ort & "*" & EinsatzAkt.StrasseNummer & "*")
                                End If
                            End If

                            If Val(Trenn(3)) = 14 And E_ID = EDAkt.EID Then
                                ' Type 14 sets the free text and passes only that text, without
                                ' place or street, to Form1.SetObjektInfo.
                                EDAkt.Text = Trenn(5)
                                cmbInfo.Text = EDAkt.Text
                                EinsatzAkt.Text = EDAkt.Text
                                Form1.SetObjektInfo(EinsatzAkt.Text)
                            End If

                            ' Type 15 sets the keyword. A value containing "*" is split into text
                            ' and ID, so "ABC*7" gives StichwortText "ABC" and StichwortID "7";
                            ' without "*" the ID is cleared and the whole value becomes the text.
                            If Val(Trenn(3)) = 15 And E_ID = EDAkt.EID Then
                                EDAkt.StichwortText = Trenn(5)
                                cmbStichwort.Text = EDAkt.StichwortText

                                If cmbStichwort.Text.Contains("*") Then
                                    Dim Stichworte() = Split(cmbStichwort.Text, "*")
                                    EinsatzAkt.StichwortID = Stichworte(1)
                                    EinsatzAkt.StichwortText = Stichworte(0)
                                Else
                                    EinsatzAkt.StichwortID = ""
                                    EinsatzAkt.StichwortText = cmbStichwort.Text
                                End If

                                Form1.SetObjektInfo(EinsatzAkt.StichwortText)
                            End If

                            If Val(Trenn(3)) = 16 And E_ID = EDAkt.EID Then

                                ' Type 16 parses the begin time with de-DE rules. An unparsable
                                ' value is ignored, and the previous begin time and display stay
                                ' as they were.
                                Try
                                    EDAkt.ZeitBeginn = DateTime.Parse(Trenn(5), New Globalization.CultureInfo("de-DE"))
                                    txtZeitBeginn.Text = EDAkt.ZeitBeginn.ToString("dd.MM.yy HH:mm")
                                    EinsatzAkt.Zeit = EDAkt.ZeitBeginn
                                Catch ex As Exception
                                End Try
                            End If

                            If Val(Trenn(3)) = 17 And E_ID = EDAkt.EID Then
                                Try
                                    EDAkt.ZeitEnde = DateTime.Parse(Trenn(5), New Globalization.CultureInfo("de-DE"))
                                    ' Type 17 stores the end time but shows it only when it is
                                    ' later than the begin time; an equal or earlier value leaves
                                    ' the box empty.
                                    If EDAkt.ZeitEnde > EDAkt.ZeitBeginn Then
                                        txtZeitEnde.Text = EDAkt.ZeitEnde.ToString("dd.MM.yy HH:mm")
                                    Else
                                        txtZeitEnde.Text = ""
                                    End If
                                Catch ex As Exception
                                End Try
                            End If

                            ' Type 18 needs exactly three subfields: latitude and longitude as
                            ' integers scaled by 1000000, and a precision value. Example:
                            ' "52500000" becomes 52.5 and is shown as "52.5000° N". The target is
                            ' also passed to FrmGeo here.
                            If Val(Trenn(3)) = 18 And E_ID = EDAkt.EID And Trenn(5).Contains(Delimiter2) Then
                                Dim Trenn2() = Trenn(5).Split(Delimiter2)
                                If UBound(Trenn2) = 2 Then
                                    EDAkt.ZielN = Val(Trenn2(0)) / 1000000
                                    EDAkt.ZielE = Val(Trenn2(1)) / 1000000
                                    EDAkt.ZielPrecision = Val(Trenn2(2))
                                    EinsatzAkt.ZielN = EDAkt.ZielN
                                    EinsatzAkt.ZielE = EDAkt.ZielE
                                    EinsatzAkt.ZielPrecision = EDAkt.ZielPrecision

                                    FrmGeo.SetzeDEC(EinsatzAkt.ZielN, EinsatzAkt.ZielE, True)

                                    ' The map context menu is rebuilt only while the routing entry
                                    ' in Form1 is disabled; once that entry is enabled, later
                                    ' coordinate updates skip the rebuild.
                                    If Form1.mniKC_Routenplanung.Enabled = False Then
                                        Form1.SetzeKontextMenuKarte()
                                    End If

                                    lblZiel.Text = EDAkt.ZielN.ToString("00.0000") & "° N" & vbNewLine & EDAkt.ZielE.ToString("00.0000") & "° O"
                                End If
                            End If

                            ' Type 19 stores Val of the payload. Any non-zero value checks the
                            ' box, and zero or non-numeric text clears it.
                            If Val(Trenn(3)) = 19 And E_ID = EDAkt.EID Then
                                EDAkt.Kostenpflichtig = Val(Trenn(5))
                                If EDAkt.Kostenpflichtig Then
                                    chkKostenpfl.Checked = True
                                Else
                                    chkKostenpfl.Checked = False
                                End If
                            End If

                            ' Types 20 to 27 copy the payload unchanged into one EDAkt text field
                            ' and its text box, with no validation or trimming.
                            If Val(Trenn(3)) = 20 And E_ID = EDAkt.EID Then
                                EDAkt.Lage = Trenn(5)
                                txtLage.Text = EDAkt.Lage
                            End If

                            If Val(Trenn(3)) = 21 And E_ID = EDAkt.EID Then
                                EDAkt.Massnahmen = Trenn(5)
                                txtMaßnahmen.Text = EDAkt.Massnahmen
                            End If

                            If Val(Trenn(3)) = 22 And E_ID = EDAkt.EID Then
                                EDAkt.AdrEigentuemer = Trenn(5)
                                txtEigentümer.Text = EDAkt.AdrEigentuemer
                            End If

                            If Val(Trenn(3)) = 23 And E_ID = EDAkt.EID Then
                                EDAkt.AdrGeschaedigter = Trenn(5)
                                txtGeschädigter.Text = EDAkt.AdrGeschaedigter
                            End If

                            If Val(Trenn(3)) = 24 And E_ID = EDAkt.EID Then
                                EDAkt.AdrKostentraeger = Trenn(5)
                                txtKostenträger.Text = EDAkt.AdrKostentraeger
                            End If

                            If Val(Trenn(3)) = 25 And E_ID = EDAkt.EID Then
                                EDAkt.Entfernung = Trenn(5)
                                txtEntfernung.Text = EDAkt.Entfernung
                            End If

                            If Val(Trenn(3)) = 26 And E_ID = EDAkt.EID Then
                                EDAkt.KfzKostentraeger = Trenn(5)
                                txtKennzeichen.Text = EDAkt.KfzKostentraeger
                            End If

                            If Val(Trenn(3)) = 27 And E_ID = EDAkt.EID Then
                                EDAkt.Alarmschleifen = Trenn(5)
                                txtAlarmschleifen.Text = EDAkt.Alarmschleifen
                            End If

                            ' Type 28 needs exactly two subfields: a numeric flag and a trimmed
                            ' text. The TEL button is shown only when the flag is positive and the
                            ' licence includes the TEL module.
                            If Val(Trenn(3)) = 28 And E_ID = EDAkt.EID And Trenn(5).Contains(Delimiter2) Then
                                Dim Trenn2() = Trenn(5).Split(Delimiter2)
                                If UBound(Trenn2) = 1 Then
                                    EDAkt.IsTELEinsatz = Val(Trenn2(0))
                                    EDAkt.TELeinsaetze = Trenn2(1).Trim
                                    If EDAkt.IsTELEinsatz > 0 And Lic.TELModul Then
                                        btnTEL.Visible = True
                                    Else
                                        btnTEL.Visible = False
                                    End If
                                End If
                            End If

                            ' Type 29 stores the sub-incident flag and priority the same way, but
                            ' in this branch it does not touch the TEL button.
                            If Val(Trenn(3)) = 29 And E_ID = EDAkt.EID And Trenn(5).Contains(Delimiter2) Then
                                Dim Trenn2() = Trenn(5).Split(Delimiter2)
                                If UBound(Trenn2) = 1 Then
                                    EDAkt.IsTELSubEinsatz = Val(Trenn2(0))
                                    EDAkt.TELSubPrio = Trenn2(1).Trim
                                End If
                            End If
                            ' Type 30 stores section 0 and rebuilds the lists at once through
                            ' SetzeListen. Types 31 to 35 only restart TimerDelayRefresh.
                            If Val(Trenn(3)) = 30 And E_ID = EDAkt.EID Then
                                EDAkt.Abschnitte(0) = Trenn(5)
                                SetzeListen()
                            End If
                            If Val(Trenn(3)) = 31 And E_ID = EDAkt.EID Then
                                EDAkt.Abschnitte(1) = Trenn(5)
                                ' Turning the timer off and on again restarts its countdown, so a
                                ' burst of section updates produces one delayed refresh after the
                                ' last of them.
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If
                            If Val(Trenn(3)) = 32 And E_ID = EDAkt.EID Then
                                EDAkt.Abschnitte(2) = Trenn(5)
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If
                            If Val(Trenn(3)) = 33 And E_ID = EDAkt.EID Then
                                EDAkt.Abschnitte(3) = Trenn(5)
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If
                            If Val(Trenn(3)) = 34 And E_ID = EDAkt.EID Then
                                EDAkt.Abschnitte(4) = Trenn(5)
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If
                            If Val(Trenn(3)) = 35 And E_ID = EDAkt.EID Then
                                EDAkt.Abschnitte(5) = Trenn(5)
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If

                            ' Types 42 to 46 pass the payload and change marker to the matching
                            ' list update routine and then refresh that sub-form's list view;
                            ' units also restart the delayed refresh.
                            If Val(Trenn(3)) = 42 And E_ID = EDAkt.EID Then
                                EinheitenUpdate(Trenn(5), False, Trenn(4))
                                FrmEDokuEinheiten.UpdateListView()
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If
                            If Val(Trenn(3)) = 43 And E_ID = EDAkt.EID Then
                                PersonalUpdate(Trenn(5), False, Trenn(4))
                                FrmEDokuPersonal.UpdateListView()
                            End If
                            If Val(Trenn(3)) = 44 And E_ID = EDAkt.EID Then
                                MaterialUpdate(Trenn(5), False, Trenn(4))
                                FrmEDokuMat.UpdateListView()
                            End If
                            If Val(Trenn(3)) = 45 And E_ID = EDAkt.EID Then
                                AuftragUpdate(Trenn(5), False, Trenn(4))
                                FrmEDokuAuftraege.UpdateListView()
                            End If
                            If Val(Trenn(3)) = 46 And E_ID = EDAkt.EID Then
                                PatientenUpdate(Trenn(5), False, Trenn(4))
                                FrmEDokuPatienten.UpdateListView()
                            End If

                            ' Type 51 handles log messages. Each message is identified by a key
                            ' made of field 1, field 2 and the payload joined with Delimiter2, and
                            ' a "-" marker removes the message with that key.
                            If Val(Trenn(3)) = 51 And E_ID = EDAkt.EID Then
                                If Trenn(4) = "-" Then
                                    EDAkt.MeldungLoeschen = Trenn(1) & Delimiter2 & Trenn(2) & Delimiter2 & Trenn(5)
                                    MeldungenRefresh()
                                Else
                                    ' A negative result from the EDAkt lookup for this key is
                                    ' taken to mean the message is not stored yet. A repeat of a
                                    ' stored message is therefore ignored completely, with no
                                    ' sound and no timestamp.
                                    If EDAkt(Trenn(1) & Delimiter2 & Trenn(2) & Delimiter2 & Trenn(5)) < 0 Then

                                        ' Payload subfields 0, 2 and 3 feed the type, sender and
                                        ' recipient combo boxes, each value added once and blank
                                        ' ones skipped; this needs at least four subfields.
                                        Dim Trenn2() = Trenn(5).Split(Delimiter2)

                                        If Trenn2(0).Trim <> "" Then
                                            If Not cmbMeldungTyp.Items.Contains(Trenn2(0)) Then
                                                cmbMeldungTyp.Items.Add(Trenn2(0))
                                            End If
                                        End If
                                        If Trenn2(2).Trim <> "" Then
                                            If Not cmbMeldungSender.Items.Contains(Trenn2(2)) Then
                                                cmbMeldungSender.Items.Add(Trenn2(2))
                                            End If
                                        End If
                                        If Trenn2(3).Trim <> "" Then
                                            If Not cmbMeldungEmpf.Items.Contains(Trenn2(3)) Then
                                                cmbMeldungEmpf.Items.Add(Trenn2(3))
                                            End If
                                        End If

                                        EDAkt.MeldungNeu = Trenn(1) & Delimiter2 & Trenn(2) & Delimiter2 & Trenn(5)

                                        MeldungenRefresh()
                                        ' No sound plays within 60 seconds after EDZeitUebernommen
                                        ' or within 2800 ms of the last sound file, so a batch of
                                        ' messages does not produce a burst of sounds.
                                        If Now.Subtract(EDZeitUebernommen).TotalSeconds > 60 Then
                                            If Now.Subtract(TSMeldungSound).TotalMilliseconds > 2800 Then
                                                Try

                                                    ' With speech enabled, a short beep plays and,
                                                    ' unless the payload contains Delimiter2 followed by
                                                    ' "Alarmierung", the MeldungTTS text is spoken
                                                    ' asynchronously as German SSML at rate 0.9.
                                                    ' TSMeldungSound changes only on the sound-file
                                                    ' path, so the spacing is measured from the last
                                                    ' sound file. Errors from speech or sound are
                                                    ' swallowed.
                                                    If mniAnsichtTTS.Checked Then
                                                        Console.Beep(800, 100)
                                                        If Not Trenn(5).Contains(Delimiter2 & "Alarmierung") Then

                                                            tts.Speak("<speak version='1.0' xmlns='http://www.w3.org/2001/10/synthesis' xml:lang='de-DE' gender='female'><prosody rate='0.9'>" & MeldungTTS(Trenn(5)) & "</prosody></speak>", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
                                                        End If
                                                    Else
                                                        If EDMeldungSound <> "" Then
                                                            Sound.PlaySound(EDMeldungSound, 1, 131072)
                                                        End If
                                                        TSMeldungSound = Now
                                                    End If

                                                Catch ex As Exception
                                                End Try
                                            End If
                                        End If
                                        ' The change flag and timestamp are set for every newly
                                        ' stored message, even when no sound was played.
                                        edChangedMeldungen = 1
                                        UpdateTimestamp(EDAkt.EID, edChangedMeldColl)
                                    End If


                                End If
                            End If

                            ' Type 61 updates the map icons and rebuilds the map context menu so
                            ' it matches them; type 66 below updates drawings without a menu
                            ' rebuild.
                            If Val(Trenn(3)) = 61 And E_ID = EDAkt.EID Then
                                IconsUpdate(Trenn(5), False, Trenn(4))
                                Form1.SetzeKontextMenuKarte()
                            End If

                            If Val(Trenn(3)) = 66 And E_ID = EDAkt.EID Then
                                ZeichnungUpdate(Trenn(5), False, Trenn(4))
                            End If

                            ' Type 90 tracks chat presence, with the first payload subfield as the
                            ' user name. A "-" marker removes that client, and this client then
                            ' announces itself again with its own type 90 record; any other marker
                            ' adds the client. In both cases the live client list is redrawn.
                            If Val(Trenn(3)) = 90 And E_ID = EDAkt.EID Then
                                Dim Trenn2() = Trenn(5).Split(Delimiter2)
                                If Trenn(4) = "-" Then
                                    ChatClientListeRemoveEins(Trenn(2), Trenn2(0), Trenn(0))
                                    SendeUpdate(90, ChatUserName & Delimiter2)
                                Else
                                    ChatClientListeAdd(Trenn(2), Trenn2(0), Trenn(0))
                                End If
                                FrmLive.UpdateClientListe()
                            End If

                            ' Type 101 maps 0, 1 and 2 to the three radio buttons; any other value
                            ' is stored but leaves the current selection unchanged.
                            If Val(Trenn(3)) = 101 And E_ID = EDAkt.EID Then
                                EDAkt.SoSiFahrt = Val(Trenn(5))
                                If EDAkt.SoSiFahrt = 0 Then rbnSoSiKA.Checked = True
                                If EDAkt.SoSiFahrt = 1 Then rbnSoSiNein.Checked = True
                                If EDAkt.SoSiFahrt = 2 Then rbnSoSiJa.Checked = True
                            End If

                            ' Type 102 stores the weather text as received but shows it trimmed.
                            If Val(Trenn(3)) = 102 And E_ID = EDAkt.EID Then
                                EDAkt.Wetter = Trenn(5)
                                txtWetter.Text = EDAkt.Wetter.Trim
                            End If

                            ' Type 103 requires Delimiter2 and uses the first two subfields as
                            ' name and phone, both trimmed before storing.
                            If Val(Trenn(3)) = 103 And E_ID = EDAkt.EID Then
                                If Trenn(5).Contains(Delimiter2) Then
                                    Dim Trenn2() As String = Trenn(5).Split(Delimiter2)
                                    EDAkt.MeldenderName = Trenn2(0).Trim
                                    EDAkt.MeldenderTelefon = Trenn2(1).Trim
                                    txtMeldenderName.Text = EDAkt.MeldenderName.Trim
                                    txtMeldenderTelefon.Text = EDAkt.MeldenderTelefon.Trim
                                End If
                            End If

                            ' Type 104 only stores the reference value; no control in this method
                            ' shows it.
                            If Val(Trenn(3)) = 104 And E_ID = EDAkt.EID Then
                                EDAkt.LstReferenz = Trenn(5)
                            End If

                            ' Type 111 sets the primary and read-write groups. The read-only
                            ' groups change only when a third subfield exists; otherwise the
                            ' earlier value stays.
                            If Val(Trenn(3)) = 111 And E_ID = EDAkt.EID Then
                                If Trenn(5).Contains(Delimiter2) Then
                                    Dim Trenn2() As String = Trenn(5).Split(Delimiter2)
                                    EDAkt.GruppePRI = Trenn2(0).Trim
                                    EDAkt.GruppenRW = Trenn2(1).Trim
                                    If UBound(Trenn2) > 1 Then EDAkt.GruppenRO = Trenn2(2).Trim
                                End If
                            End If

                            ' Every record for the open incident goes to FrmLive once more than 10
                            ' seconds have passed since EDZeitUebernommen; chat presence records
                            ' (type 90) go there even before that. Return then ends processing of
                            ' this record.
                            If E_ID = EDAkt.EID Then
                                If Now.Subtract(EDZeitUebernommen).TotalSeconds > 10 Or Val(Trenn(3)) = 90 Then
                                    FrmLive.AddEinsatz(Trenn(1), Trenn(2), Val(Trenn(3)), Trenn(4), Trenn(5))
                                    Return
                                End If
                            End If
                        End If

                    Else

                        ' This Else branch handles records carrying this client's own ID. Type 3
                        ' fills the list slot as in the first branch, but with no delete-marker
                        ' check, no group name lookup and no Try, so an unparsable time raises an
                        ' exception out of ProcData.
                        If Val(Trenn(3)) = 3 Then
                            Dim i As Integer = EListeNr(E_ID)

                            Dim Trenn2() = Trenn(5).Split(Delimiter2)
                            If UBound(Trenn2) > 6 Then

                                If EListe(i) Is Nothing Then
                                    EListe(i) = New EDokuListeClass
                                End If
                                EListe(i).EID = E_ID
                                EListe(i).EinsatzNr = Trenn2(0)
                                EListe(i).StichwortText = Trenn2(1)

                                EListe(i).Ort = Trenn2(2)
                                EListe(i).Strasse = Trenn2(3)
                                EListe(i).Hausnummer = Trenn2(4)
                                EListe(i).Text = Trenn2(5)
                                ' The begin time is parsed here without trimming, and uses the
                                ' same de-DE culture as the first branch.
                                EListe(i).ZeitBeginn = DateTime.Parse(Trenn2(6), New Globalization.CultureInfo("de-DE"))
                                EListe(i).ZeitEnde = DateTime.Parse(Trenn2(7), New Globalization.CultureInfo("de-DE"))

                                If UBound(Trenn) >= 6 Then EListe(i).Berechtigung = Val(Trenn(6))

                                ' Here the maximum is picked by comparing the number itself with
                                ' EDMaxENrVal, not by begin time. The automatic-number proposal is
                                ' evaluated only when that comparison succeeds, and its prefix and
                                ' padding rules match the first branch.
                                If EListe(i).EinsatzNr > EDMaxENrVal Then
                                    EDMaxENrVal = EListe(i).EinsatzNr
                                    EDMaxENrText = EListe(i).ZeitBeginn.ToString("dd.MM.") & " " & EListe(i).StichwortText & ": " & EListe(i).Ort & ", " & EListe(i).Strasse

                                    If EDAutoEinsatzNr.Trim <> "" Then
                                        Dim StrFormat As String = StrMultiply("0", StrCount(EDAutoEinsatzNr, "%"))
                                        Dim Pre As String = EDAutoEinsatzNr.Replace("$JJJJ", Now.ToString("yyyy")).Replace("$JJ", Now.ToString("yy")).Replace("$MM", Now.ToString("MM")).Replace("%", "")
                                        Dim NrNumeric As Integer = Val(EListe(i).EinsatzNr)

                                        If Pre.Length > 0 Then NrNumeric = Val(EListe(i).EinsatzNr.Replace(Pre, ""))

                                        If EListe(i).ZeitBeginn.Year = Now.Year And NrNumeric > Val(EDMaxAutoENrVal) Then
                                            EDMaxAutoENrVal = EListe(i).EinsatzNr
                                            If Pre.Length > 0 Then EDMaxAutoENrVal = EListe(i).EinsatzNr.Replace(Pre, "")
                                            EDMaxAutoENrFull = EListe(i).EinsatzNr
                                            EDAutoEinsatzNrNaechste = Pre & Format(NrNumeric + 1, StrFormat)
                                            EDMaxAutoENrText = EListe(i).ZeitBeginn.ToString("dd.MM.") & " " & EListe(i).StichwortText & ": " & EListe(i).Ort & ", " & EListe(i).Strasse
                                        End If
                                    End If
                                End If

                                ' The change flags are set whenever the payload had enough
                                ' subfields, since nothing above is wrapped in a Try here.
                                EDListeChanged = 1
                                edChangedEliste = Now
                            End If
                        End If

                        ' The field handlers for the open incident repeat those of the first
                        ' branch; only the differences are described below.
                        If EDAkt.Aktiv Then
                            If Val(Trenn(3)) = 10 And E_ID = EDAkt.EID Then
                                EDAkt.EinsatzNr = Trenn(5)
                                txtEinsatzNr.Text = EDAkt.EinsatzNr
                                If EDEinsatzNrPflicht > 0 Then
                                    If txtEinsatzNr.Text.Trim = "" Then
                                        txtEinsatzNr.BackColor = Color.Orange
                                    Else
                                        txtEinsatzNr.BackColor = Color.FromKnownColor(System.Drawing.KnownColor.Window)
                                    End If
                                Else
                                    txtEinsatzNr.BackColor = Color.FromKnownColor(System.Drawing.KnownColor.Window)
                                End If
                            End If

                            If Val(Trenn(3)) = 11 And E_ID = EDAkt.EID Then
                                EDAkt.Ort = Trenn(5)
                                Cursor.Current = Cursors.WaitCursor
                                cmbStrasse.Items.Clear()

                                For i As Integer = LBound(OrteStr) To UBound(OrteStr)
                                    If LCase(OrteStr(i).Ort) = LCase(EDAkt.Ort) Then
                                        If Not cmbStrasse.Items.Contains(OrteStr(i).Strasse) Then
                                            cmbStrasse.Items.Add(OrteStr(i).Strasse)
                                        End If
                                    End If
                                Next

                                Cursor.Current = Cursors.Default
                                cmbOrt.Text = EDAkt.Ort
                                EinsatzAkt.Ort = EDAkt.Ort
                                Form1.SetObjektInfo(EinsatzAkt.Ort & "*" & EinsatzAkt.StrasseNummer & "*")
                                Form1.SetzeKontextMenuKarte()
                            End If

                            If Val(Trenn(3)) = 12 And E_ID = EDAkt.EID Then
                                EDAkt.Strasse = Trenn(5)
                                cmbStrasse.Text = EDAkt.Strasse
                                EinsatzAkt.Strasse = EDAkt.Strasse
                                EinsatzAkt.StrasseNummer = EDAkt.Strasse & " " & EDAkt.Hausnummer
                                If EinsatzAkt.Ort.Trim <> "" Then
                                    Form1.SetObjektInfo(EinsatzAkt.Ort & "*" & EinsatzAkt.StrasseNummer & "*")
                                End If
                            End If

                            If Val(Trenn(3)) = 13 And E_ID = EDAkt.EID Then
                                EDAkt.Hausnummer = Trenn(5)
                                txtHausnr.Text = EDAkt.Hausnummer
                                EinsatzAkt.Hausnummer = EDAkt.Hausnummer
                                EinsatzAkt.StrasseNummer = EDAkt.Strasse & " " & EDAkt.Hausnummer
                                If EinsatzAkt.Ort.Trim <> "" Then
                                    Form1.SetObjektInfo(EinsatzAkt.Ort & "*" & EinsatzAkt.StrasseNummer & "*")
                                End If
                            End If

                            If Val(Trenn(3)) = 14 And E_ID = EDAkt.EID Then
                                EDAkt.Text = Trenn(5)
                                cmbInfo.Text = EDAkt.Text
                                EinsatzAkt.Text = EDAkt.Text
                                Form1.SetObjektInfo(EinsatzAkt.Text)
                            End If

                            If Val(Trenn(3)) = 15 And E_ID = EDAkt.EID Then
                                EDAkt.StichwortText = Trenn(5)
                                cmbStichwort.Text = EDAkt.StichwortText

                                If cmbStichwort.Text.Contains("*") Then
                                    Dim Stichworte() = Split(cmbStichwort.Text, "*")
                                    EinsatzAkt.StichwortID = Stichworte(1)
                                    EinsatzAkt.StichwortText = Stichworte(0)
                                Else
                                    EinsatzAkt.StichwortID = ""
                                    EinsatzAkt.StichwortText = cmbStichwort.Text
                                End If
                                Form1.SetObjektInfo(EinsatzAkt.StichwortText)
                            End If

                            If Val(Trenn(3)) = 16 And E_ID = EDAkt.EID Then
                                Try
                                    EDAkt.ZeitBeginn = DateTime.Parse(Trenn(5), New Globalization.CultureInfo("de-DE"))
                                    txtZeitBeginn.Text = EDAkt.ZeitBeginn.ToString("dd.MM.yy HH:mm")
                                    EinsatzAkt.Zeit = EDAkt.ZeitBeginn
                                Catch ex As Exception
                                End Try
                            End If

                            If Val(Trenn(3)) = 17 And E_ID = EDAkt.EID Then
                                Try
                                    EDAkt.ZeitEnde = DateTime.Parse(Trenn(5), New Globalization.CultureInfo("de-DE"))
                                    If EDAkt.ZeitEnde > EDAkt.ZeitBeginn Then
                                        txtZeitEnde.Text = EDAkt.ZeitEnde.ToString("dd.MM.yy HH:mm")
                                    Else
                                        txtZeitEnde.Text = ""
                                    End If
                                Catch ex As Exception
                                End Try
                            End If

                            ' Unlike the first branch, type 18 here does not call FrmGeo.SetzeDEC,
                            ' and the label is updated before the context-menu check.
                            If Val(Trenn(3)) = 18 And E_ID = EDAkt.EID And Trenn(5).Contains(Delimiter2) Then
                                Dim Trenn2() = Trenn(5).Split(Delimiter2)
                                If UBound(Trenn2) = 2 Then

                                    EDAkt.ZielN = Val(Trenn2(0)) / 1000000
                                    EDAkt.ZielE = Val(Trenn2(1)) / 1000000
                                    EDAkt.ZielPrecision = Val(Trenn2(2))
                                    EinsatzAkt.ZielN = EDAkt.ZielN
                                    EinsatzAkt.ZielE = EDAkt.ZielE
                                    EinsatzAkt.ZielPrecision = EDAkt.ZielPrecision
                                    lblZiel.Text = EDAkt.ZielN.ToString("00.0000") & "° N" & vbNewLine & EDAkt.ZielE.ToString("00.0000") & "° O"
                                    If Form1.mniKC_Routenplanung.Enabled = False Then
                                        Form1.SetzeKontextMenuKarte()
                                    End If
                                End If
                            End If

                            If Val(Trenn(3)) = 19 And E_ID = EDAkt.EID Then
                                EDAkt.Kostenpflichtig = Val(Trenn(5))
                                If EDAkt.Kostenpflichtig Then
                                    chkKostenpfl.Checked = True
                                Else
                                    chkKostenpfl.Checked = False
                                End If
                            End If

                            If Val(Trenn(3)) = 20 And E_ID = EDAkt.EID Then
                                EDAkt.Lage = Trenn(5)
                                txtLage.Text = EDAkt.Lage
                            End If

                            If Val(Trenn(3)) = 21 And E_ID = EDAkt.EID Then
                                EDAkt.Massnahmen = Trenn(5)
                                txtMaßnahmen.Text = EDAkt.Massnahmen
                            End If

                            If Val(Trenn(3)) = 22 And E_ID = EDAkt.EID Then
                                EDAkt.AdrEigentuemer = Trenn(5)
                                txtEigentümer.Text = EDAkt.AdrEigentuemer
                            End If

                            If Val(Trenn(3)) = 23 And E_ID = EDAkt.EID Then
                                EDAkt.AdrGeschaedigter = Trenn(5)
                                txtGeschädigter.Text = EDAkt.AdrGeschaedigter
                            End If

                            If Val(Trenn(3)) = 24 And E_ID = EDAkt.EID Then
                                EDAkt.AdrKostentraeger = Trenn(5)
                                txtKostenträger.Text = EDAkt.AdrKostentraeger
                            End If

                            If Val(Trenn(3)) = 25 And E_ID = EDAkt.EID Then
                                EDAkt.Entfernung = Trenn(5)
                                txtEntfernung.Text = EDAkt.Entfernung
                            End If

                            If Val(Trenn(3)) = 26 And E_ID = EDAkt.EID Then
                                EDAkt.KfzKostentraeger = Trenn(5)
                                txtKennzeichen.Text = EDAkt.KfzKostentraeger
                            End If

                            If Val(Trenn(3)) = 27 And E_ID = EDAkt.EID Then
                                EDAkt.Alarmschleifen = Trenn(5)
                                txtAlarmschleifen.Text = EDAkt.Alarmschleifen
                            End If

                            ' Here type 28 stores the TEL flag and list without changing the
                            ' button. The button's visibility is decided in type 29 below, still
                            ' based on IsTELEinsatz and the licence.
                            If Val(Trenn(3)) = 28 And E_ID = EDAkt.EID And Trenn(5).Contains(Delimiter2) Then
                                Dim Trenn2() = Trenn(5).Split(Delimiter2)
                                If UBound(Trenn2) = 1 Then
                                    EDAkt.IsTELEinsatz = Val(Trenn2(0))
                                    EDAkt.TELeinsaetze = Trenn2(1).Trim
                                End If
                            End If

                            If Val(Trenn(3)) = 29 And E_ID = EDAkt.EID And Trenn(5).Contains(Delimiter2) Then
                                Dim Trenn2() = Trenn(5).Split(Delimiter2)
                                If UBound(Trenn2) = 1 Then
                                    EDAkt.IsTELSubEinsatz = Val(Trenn2(0))
                                    EDAkt.TELSubPrio = Trenn2(1).Trim
                                    If EDAkt.IsTELEinsatz > 0 And Lic.TELModul Then
                                        btnTEL.Visible = True
                                    Else
                                        btnTEL.Visible = False
                                    End If
                                End If
                            End If
                            ' Type 30 here only restarts the delayed refresh instead of calling
                            ' SetzeListen directly, just like types 31 to 35.
                            If Val(Trenn(3)) = 30 And E_ID = EDAkt.EID Then
                                EDAkt.Abschnitte(0) = Trenn(5)
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If
                            If Val(Trenn(3)) = 31 And E_ID = EDAkt.EID Then
                                EDAkt.Abschnitte(1) = Trenn(5)
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If
                            If Val(Trenn(3)) = 32 And E_ID = EDAkt.EID Then
                                EDAkt.Abschnitte(2) = Trenn(5)
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If
                            If Val(Trenn(3)) = 33 And E_ID = EDAkt.EID Then
                                EDAkt.Abschnitte(3) = Trenn(5)
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If
                            If Val(Trenn(3)) = 34 And E_ID = EDAkt.EID Then
                                EDAkt.Abschnitte(4) = Trenn(5)
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If
                            If Val(Trenn(3)) = 35 And E_ID = EDAkt.EID Then
                                EDAkt.Abschnitte(5) = Trenn(5)
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If

                            If Val(Trenn(3)) = 42 And E_ID = EDAkt.EID Then
                                EinheitenUpdate(Trenn(5), False, Trenn(4))
                                FrmEDokuEinheiten.UpdateListView()
                                TimerDelayRefresh.Enabled = False
                                TimerDelayRefresh.Enabled = True
                            End If
                            If Val(Trenn(3)) = 43 And E_ID = EDAkt.EID Then
                                PersonalUpdate(Trenn(5), False, Trenn(4))
                                FrmEDokuPersonal.UpdateListView()
                            End If
                            If Val(Trenn(3)) = 44 And E_ID = EDAkt.EID Then
                                MaterialUpdate(Trenn(5), False, Trenn(4))
                                FrmEDokuMat.UpdateListView()
                            End If
                            If Val(Trenn(3)) = 45 And E_ID = EDAkt.EID Then
                                AuftragUpdate(Trenn(5), False, Trenn(4))
                                FrmEDokuAuftraege.UpdateListView()
                            End If
                            If Val(Trenn(3)) = 46 And E_ID = EDAkt.EID Then
                                PatientenUpdate(Trenn(5), False, Trenn(4))
                                FrmEDokuPatienten.UpdateListView()
                            End If

                            ' Own messages are inserted straight into lvwMeldungen instead of
                            ' going through MeldungenRefresh, and no sound or speech is produced.
                            If Val(Trenn(3)) = 51 And E_ID = EDAkt.EID Then
                                If Trenn(4) = "-" Then
                                    EDAkt.MeldungLoeschen = Trenn(1) & Delimiter2 & Trenn(2) & Delimiter2 & Trenn(5)
                                    MeldungenRefresh()
                                Else
                                    If EDAkt(Trenn(1) & Delimiter2 & Trenn(2) & Delimiter2 & Trenn(5)) < 0 Then


                                        Dim Trenn2() = Trenn(5).Split(Delimiter2)

                                        If Trenn2(0).Trim <> "" Then
                                            If Not cmbMeldungTyp.Items.Contains(Trenn2(0)) Then cmbMeldungTyp.Items.Add(Trenn2(0))
                                        End If
                                        If Trenn2(2).Trim <> "" Then
                                            If Not cmbMeldungSender.Items.Contains(Trenn2(2)) Then cmbMeldungSender.Items.Add(Trenn2(2))
                                        End If
                                        If Trenn2(3).Trim <> "" Then
                                            If Not cmbMeldungEmpf.Items.Contains(Trenn2(3)) Then cmbMeldungEmpf.Items.Add(Trenn2(3))
                                        End If

                                        ' The new row shows field 1 as its first column and
                                        ' payload subfields 0 to 4 as further columns, on a light
                                        ' green background. Subfield 4 is read, so the payload
                                        ' needs at least five subfields here.
                                        Dim lviEDMeldungen As New ListViewItem(Trenn(1))
                                        With lviEDMeldungen
                                            .BackColor = Color.LightGreen
                                            With .SubItems
                                                .Add(Trenn2(0))
                                                .Add(Trenn2(1))
                                                .Add(Trenn2(2))
                                                .Add(Trenn2(3))
                                                .Add(Trenn2(4))
                                            End With
                                        End With

                                        ' The message is stored first so that the EDAkt lookup
                                        ' with the same key that follows finds it.
                                        EDAkt.MeldungNeu = Trenn(1) & Delimiter2 & Trenn(2) & Delimiter2 & Trenn(5)

                                        With lviEDMeldungen
                                            ' The Tag holds that lookup result as text, linking
                                            ' the row to the stored message.
                                            .Tag = EDAkt(Trenn(1) & Delimiter2 & Trenn(2) & Delimiter2 & Trenn(5)).ToString
                                        End With
                                        ' BeginUpdate and EndUpdate batch the insert at the top
                                        ' and the column resizing into one repaint; a width of -2
                                        ' asks the ListView to size each column automatically.
                                        lvwMeldungen.BeginUpdate()
                                        lvwMeldungen.Items.Insert(0, lviEDMeldungen)
                                        For Each c As ColumnHeader In lvwMeldungen.Columns
                                            c.Width = -2
                                        Next
                                        lvwMeldungen.EndUpdate()
                                        edChangedMeldungen = 1
                                        UpdateTimestamp(EDAkt.EID, edChangedMeldColl)
                                    End If


                                End If
                            End If

                            If Val(Trenn(3)) = 61 And E_ID = EDAkt.EID Then
                                IconsUpdate(Trenn(5), False, Trenn(4))
                                Form1.SetzeKontextMenuKarte()
                            End If

                            If Val(Trenn(3)) = 66 And E_ID = EDAkt.EID Then
                                ZeichnungUpdate(Trenn(5), False, Trenn(4))
                            End If

                            If Val(Trenn(3)) = 101 And E_ID = EDAkt.EID Then
                                EDAkt.SoSiFahrt = Val(Trenn(5))
                                If EDAkt.SoSiFahrt = 0 Then rbnSoSiKA.Checked = True
                                If EDAkt.SoSiFahrt = 1 Then rbnSoSiNein.Checked = True
                                If EDAkt.SoSiFahrt = 2 Then rbnSoSiJa.Checked = True
                            End If

                            If Val(Trenn(3)) = 102 And E_ID = EDAkt.EID Then
                                EDAkt.Wetter = Trenn(5)
                                txtWetter.Text = EDAkt.Wetter.Trim
                            End If

                            If Val(Trenn(3)) = 103 And E_ID = EDAkt.EID Then
                                If Trenn(5).Contains(Delimiter2) Then
                                    Dim Trenn2() As String = Trenn(5).Split(Delimiter2)
                                    EDAkt.MeldenderName = Trenn2(0).Trim
                                    EDAkt.MeldenderTelefon = Trenn2(1).Trim
                                    txtMeldenderName.Text = EDAkt.MeldenderName.Trim
                                    txtMeldenderTelefon.Text = EDAkt.MeldenderTelefon.Trim
                                End If
                            End If

                            If Val(Trenn(3)) = 104 And E_ID = EDAkt.EID Then
                                EDAkt.LstReferenz = Trenn(5)
                            End If

                            If Val(Trenn(3)) = 111 And E_ID = EDAkt.EID Then
                                If Trenn(5).Contains(Delimiter2) Then
                                    Dim Trenn2() As String = Trenn(5).Split(Delimiter2)
                                    EDAkt.GruppePRI = Trenn2(0).Trim
                                    EDAkt.GruppenRW = Trenn2(1).Trim
                                    If UBound(Trenn2) > 1 Then EDAkt.GruppenRO = Trenn2(2).Trim
                                End If
                            End If

                            ' Records are forwarded to FrmLive under the same rule as in the first
                            ' branch; no Return is needed because nothing follows.
                            If E_ID = EDAkt.EID Then
                                If Now.Subtract(EDZeitUebernommen).TotalSeconds > 10 Or Val(Trenn(3)) = 90 Then
                                    FrmLive.AddEinsatz(Trenn(1), Trenn(2), Val(Trenn(3)), Trenn(4), Trenn(5))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
End Class
