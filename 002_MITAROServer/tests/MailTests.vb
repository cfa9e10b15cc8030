Imports netDumbster.smtp

''' <summary>Einsatzmail über SMTP; netDumbster nimmt die Mails an.</summary>
Public Class MailTests

    ''' <summary>
    ''' Returns the body of the first message part, which the asserts search for the assignment
    ''' fields.
    ''' </summary>
    Private Shared Function Text(M As SmtpMessage) As String
        Return M.MessageParts(0).BodyData
    End Function

    <Fact>
    Public Sub Typ8ZeileSendetEinsatzmail()
        ' Each test runs its own SMTP receiver on a separate port. The server is stopped in
        ' Finally inside the Using, before the receiver is disposed.
        Using Smtp = SimpleSmtpServer.Start(13059)
            Dim Frm = StarteServer("SERVERPORT=13051", "AAFLOCALPORT=13052", "SMTPSERVER=127.0.0.1", "SMTPPORT=13059", "SMTPSSL=0", "SMTPFROM=server@example.org")
            Try
                Using A = Angemeldet(Frm, 13051)
                    Dim EID = NeueEID()
                    A.Sende(Zeile(EID, "TEST01", "11", "Musterstadt"))
                    A.Sende(Zeile(EID, "TEST01", "15", "Brand"))
                    Assert.NotNull(A.Lies("Brand"))
                    ' A type 8 payload holds comma-separated recipients, then | and the subject.
                    ' The two addresses are expected as separate, trimmed recipients, and the body
                    ' carries Ort and keyword from the earlier lines.
                    A.Sende(Zeile(EID, "TEST01", "8", "a@example.org, b@example.org|Bericht Brand", "0"))
                    Assert.True(Warte(Function() Smtp.ReceivedEmailCount = 1))
                    Dim M = Smtp.ReceivedEmail(0)
                    Assert.Equal("Bericht Brand", M.Subject)
                    Assert.Equal({"a@example.org", "b@example.org"}, M.ToAddresses.Select(Function(x) x.ToString))
                    Assert.Contains("Ort: Musterstadt", Text(M))
                    Assert.Contains("Stichwort: Brand", Text(M))
                End Using
            Finally
                BeendeServer(Frm)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub OhneAdresseKeineMail()
        Using Smtp = SimpleSmtpServer.Start(13069)
            Dim Frm = StarteServer("SERVERPORT=13061", "AAFLOCALPORT=13062", "SMTPSERVER=127.0.0.1", "SMTPPORT=13069", "SMTPSSL=0")
            Try
                Using A = Angemeldet(Frm, 13061)
                    Dim EID = NeueEID()
                    A.Sende(Zeile(EID, "TEST01", "15", "Brand"))
                    Assert.NotNull(A.Lies("Brand"))
                    ' The first type 8 line has no usable address and must produce no mail. The
                    ' second one gives the mail that ends the wait.
                    A.Sende(Zeile(EID, "TEST01", "8", "keine Adresse|Ohne", "0"))
                    A.Sende(Zeile(EID, "TEST01", "8", "c@example.org|Mit", "0"))
                    Assert.True(Warte(Function() Smtp.ReceivedEmailCount > 0))
                    ' The pause leaves time for a late mail from the first line, which would make
                    ' Single fail.
                    Warte(Function() False, 500)
                    Assert.Equal("Mit", Smtp.ReceivedEmail.Single.Subject)
                End Using
            Finally
                BeendeServer(Frm)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub BerichtEinmalNachEndeUndUpdateNurNachAenderung()
        Using Smtp = SimpleSmtpServer.Start(13079)
            ' SMTPWAIT=1 and a group with a report address make ending an assignment send a
            ' report.
            Dim Frm = StarteServer("SERVERPORT=13071", "AAFLOCALPORT=13072", "SMTPSERVER=127.0.0.1", "SMTPPORT=13079", "SMTPSSL=0", "SMTPWAIT=1",
                                   "GRUPPE=1|Feuerwehr Musterstadt|*|bericht@example.org")
            Try
                ' Die Wartezeit des Berichts läuft im 10-Minuten-Takt ab; hier schneller.
                CType(Wert(Frm, "TimerMaintenance10min"), Timer).Interval = 200
                Using A = Angemeldet(Frm, 13071)
                    Dim EID = NeueEID()
                    Warte(Function() False, 1000)
                    ' Type 16 and 17 set start and end as dd.MM.yy HH:mm:ss text. Start lies one
                    ' hour back, end is now, so the assignment is finished.
                    A.Sende(Zeile(EID, "TEST01", "16", Now.AddHours(-1).ToString("dd.MM.yy HH:mm:ss")))
                    A.Sende(Zeile(EID, "TEST01", "15", "Brand"))
                    A.Sende(Zeile(EID, "TEST01", "17", Now.ToString("dd.MM.yy HH:mm:ss")))
                    Assert.NotNull(A.Lies("|17|"))
                    Assert.True(Warte(Function() Smtp.ReceivedEmailCount = 1))
                    Assert.EndsWith(" Einsatzbericht", Smtp.ReceivedEmail(0).Subject)
                    Assert.Contains("Stichwort: Brand", Text(Smtp.ReceivedEmail(0)))
                    ' Warte returning False here means no second mail came within 2.5 s: the
                    ' report is sent only once.
                    Assert.False(Warte(Function() Smtp.ReceivedEmailCount > 1, 2500))
                    ' Changing the text with type 14 after the report is expected to send one mail
                    ' with the [UPDATE] prefix carrying the new text, and no further mail while
                    ' nothing changes.
                    A.Sende(Zeile(EID, "TEST01", "14", "Nachtrag"))
                    Assert.True(Warte(Function() Smtp.ReceivedEmailCount = 2))
                    Dim Update = Smtp.ReceivedEmail.Single(Function(m) m.Subject.StartsWith("[UPDATE] "))
                    Assert.Contains("Einsatztext: Nachtrag", Text(Update))
                    Assert.False(Warte(Function() Smtp.ReceivedEmailCount > 2, 2500))
                End Using
            Finally
                BeendeServer(Frm)
            End Try
        End Using
    End Sub

End Class
