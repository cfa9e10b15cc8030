''' <summary>
''' Aktueller Alarm. Zwischen AAF Server und Clients als Zeile
''' :EC:|Zeit|StichwortID|StichwortText|Text|Ort|Strasse|Hausnummer|StrasseNummer|ZielN|ZielE|ZielPrecision|MeldenderName|MeldenderTel|SoSi|
''' </summary>
Public Class EinsatzClass
    Public Aktiv As Integer = 0
    Public Zeit As Date = Now
    Public StichwortID As String = "", StichwortText As String = "", Text As String = ""
    Public Ort As String = "", Strasse As String = "", Hausnummer As String = "", StrasseNummer As String = ""
    Public MeldenderName As String = "", MeldenderTel As String = ""
    Public ZielN As Double = 0, ZielE As Double = 0
    Public ZielPrecision As Integer = 0
    Public SoSi As Integer = 0

    ''' <summary>
    ''' Serializes the argument E, not Me. Time uses de-DE; coordinates use en-US with six decimals,
    ''' so 52.5 becomes "52.500000" with a point on any system. The trailing D gives 16 fields,
    ''' indexes 0 to 15. Values are not escaped, so no field may contain D.
    ''' </summary>
    Public Function EinsatzClass2String(ByVal E As EinsatzClass, ByVal D As Char) As String
        Dim US As New Globalization.CultureInfo("en-US")
        Return ":EC:" & D & E.Zeit.ToString(New Globalization.CultureInfo("de-DE")) & D & E.StichwortID & D & E.StichwortText & D & E.Text & D & E.Ort & D & E.Strasse & D & E.Hausnummer & D & E.StrasseNummer & D _
            & E.ZielN.ToString("0.000000", US) & D & E.ZielE.ToString("0.000000", US) & D & E.ZielPrecision.ToString & D & E.MeldenderName & D & E.MeldenderTel & D & E.SoSi.ToString & D
    End Function

    ''' <summary>
    ''' Übernimmt die Werte einer :EC: Zeile in diesen Einsatz (Aktiv bleibt, Zeit nur wenn lesbar).
    ''' </summary>
    Public Function String2EinsatzClass(ByVal S As String, ByVal D As Char) As EinsatzClass
        Dim A() As String = Split(S.Trim, D)
        ' With fewer than 15 fields (UBound below 14), nothing is taken over and the instance
        ' comes back unchanged.
        If UBound(A) < 14 Then Return Me
        ' An unparsable time keeps the previous Zeit while the other fields are still overwritten.
        Try : Zeit = Date.Parse(A(1), New Globalization.CultureInfo("de-DE")) : Catch ex As Exception : End Try
        StichwortID = A(2) : StichwortText = A(3) : Text = A(4)
        Ort = A(5) : Strasse = A(6) : Hausnummer = A(7) : StrasseNummer = A(8)
        ' Val reads the en-US form written above, with a point as decimal separator on any system,
        ' and stops at the first non-numeric character, so "abc" gives 0. CInt then rounds to the
        ' nearest even number on .5.
        ZielN = Val(A(9)) : ZielE = Val(A(10)) : ZielPrecision = CInt(Val(A(11)))
        MeldenderName = A(12) : MeldenderTel = A(13) : SoSi = CInt(Val(A(14)))
        Return Me
    End Function
End Class
