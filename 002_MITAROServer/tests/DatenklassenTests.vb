Imports MITARO_Server

''' <summary>
''' Checks the data classes on their own, with no server running: each test turns an object into a
''' delimited line and back, or checks a pure rule (group rights, sort order, encryption).
''' </summary>
Public Class DatenklassenTests

    <Fact>
    Public Sub EinsatzZeileHinUndZurueck()
        Dim E As New EinsatzClass With {.Zeit = New Date(2024, 5, 17, 14, 3, 9), .StichwortID = "F2", .StichwortText = "Brand Wohnung", .Text = "Rauch aus Fenster",
            .Ort = "Neustadt", .Strasse = "Hauptstraße", .Hausnummer = "12a", .StrasseNummer = "Hauptstraße 12a", .ZielN = 50.123456, .ZielE = 8.654321, .ZielPrecision = 2,
            .MeldenderName = "Müller", .MeldenderTel = "0611 123", .SoSi = 2}
        Dim Zeile As String = E.EinsatzClass2String(E, "|"c)
        Assert.StartsWith(":EC:|", Zeile)
        ' Aktiv is set before parsing and is expected unchanged afterwards, so parsing into an
        ' existing object must keep a value that E's line does not overwrite.
        Dim Neu As New EinsatzClass With {.Aktiv = 1}
        ' The trailing line break mirrors a line as read from a stream, and the parser has to cope
        ' with it.
        Neu = Neu.String2EinsatzClass(Zeile & vbCrLf, "|"c)
        Assert.Equal(1, Neu.Aktiv)
        Assert.Equal(E.Zeit, Neu.Zeit)
        ' Serializing both objects again compares every written field in one assert.
        Assert.Equal(E.EinsatzClass2String(E, "|"c), Neu.EinsatzClass2String(Neu, "|"c))
        Assert.Equal("Hauptstraße 12a", Neu.StrasseNummer)
        Assert.Equal(8.654321, Neu.ZielE, 6)
    End Sub

    <Fact>
    Public Sub FahrzeugZeilenHinUndZurueck()
        Dim F As New FahrzeugClass With {.FMS = "61234567", .Status = 3, .ZeitStatus = New Date(2024, 5, 17, 14, 5, 0), .Status1Zeit = New Date(2024, 5, 17, 13, 0, 0),
            .Status3Zeit = New Date(2024, 5, 17, 14, 5, 0), .Status8Zeit = New Date(2024, 5, 17, 12, 0, 30), .ISSI1 = "2345678", .ZeitPosition = New Date(2024, 5, 17, 14, 6, 0)}
        ' PointF holds singles, so the position only survives to about four decimals, the
        ' precision used in the asserts below.
        F.Position = New System.Drawing.PointF(50.1234F, 8.5678F)
        Dim Neu As FahrzeugClass = New FahrzeugClass().String2FahrzeugClass(F.FahrzeugClass2String(F, "|"c) & vbCrLf, "|"c)
        Assert.Equal(F.FahrzeugClass2String(F, "|"c), Neu.FahrzeugClass2String(Neu, "|"c))
        Assert.Equal(F.ZeitStatus, Neu.ZeitStatus)
        Assert.Equal(F.Status1Zeit, Neu.Status1Zeit)
        Assert.Equal(F.Status8Zeit, Neu.Status8Zeit)
        Assert.Equal("2345678", Neu.ISSI1)
        ' :FP: so gelesen wie in Form1.AAFUndWebSocket/Form1.UpstreamUndXML
        Dim A() As String = Split(F.FahrzeugPos2String(F, "|"c), "|")
        ' The :FP: fields are the marker, the FMS number, latitude, longitude and the position
        ' time as the Int64 from Date.ToBinary. Val reads '.' as the decimal point whatever the
        ' culture.
        Assert.Equal(":FP:", A(0))
        Assert.Equal("61234567", A(1))
        Assert.Equal(50.1234, Val(A(2)), 4)
        Assert.Equal(8.5678, Val(A(3)), 4)
        Assert.Equal(F.ZeitPosition, Date.FromBinary(CLng(Val(A(4)))))
    End Sub

    <Fact>
    Public Sub BenutzerRechteFuerEinsatzGruppen()
        Dim U As New EDokuUserClass("anna|geheim|3|FW1|$FW2$|$KBI$")
        ' The cases below expect 2 when the group field is empty, or when the user's group or
        ' $FW2$ appears in the first two parts. They expect 1 when the only match is in the third
        ' part or is KBI, and 0 otherwise.
        Assert.Equal(2, U(""))
        Assert.Equal(2, U("FW1|$|$"))
        Assert.Equal(2, U("X|$FW2$|$"))
        Assert.Equal(1, U("X|$|$FW1$"))
        Assert.Equal(1, U("KBI|$|$"))
        Assert.Equal(0, U("X|$Y$|$Z$"))
        Assert.Equal(1, U("X|$Y|$FW2$"))
        Assert.Equal(2, U("X|$Y$FW2$|$FW2$"))
        Assert.Equal(2, U("X", "$FW2", "$FW2"))
        Assert.Equal(1, U("X", "$Y", "$FW1$"))
        ' IDs are compared whole, so FW does not match FW1.
        Assert.Equal(0, U("FW", "$", "$"))
    End Sub

    <Fact>
    Public Sub EinsatzListeNachBeginnSortiert()
        ' L(1) stays Nothing. The default comparer sorts Nothing first, so after Reverse it ends
        ' up last, behind the entries in descending ZeitBeginn order.
        Dim L(3) As EDokuListeClass
        L(0) = New EDokuListeClass With {.EID = "b", .ZeitBeginn = New Date(2024, 1, 2)}
        L(2) = New EDokuListeClass With {.EID = "c", .ZeitBeginn = New Date(2024, 1, 3)}
        L(3) = New EDokuListeClass With {.EID = "a", .ZeitBeginn = New Date(2024, 1, 1)}
        Array.Sort(L)
        Array.Reverse(L)
        Assert.Equal({"c", "b", "a"}, {L(0).EID, L(1).EID, L(2).EID})
        Assert.Null(L(3))
    End Sub

    <Fact>
    Public Sub VerschluesselungHinUndZurueck()
        Dim Text As String = ""
        ' Codes 28 to 126 cover all printable ASCII plus control characters 28 to 31, among them
        ' Chr(30), which the protocol payloads use as a separator.
        For A As Integer = 28 To 126
            Text &= Chr(A)
        Next
        Dim Zeile As String = Encrypt(Text, "Schluessel1")
        ' The first character of the encrypted line is left out of the comparison.
        Assert.NotEqual(Text, Zeile.Substring(1))
        Assert.Equal(Text, Decrypt(Zeile, "Schluessel1"))
    End Sub

End Class
