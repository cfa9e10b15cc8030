''' <summary>
''' Fahrzeug mit Status, Statuszeiten und Position (FMScoll, FzgStatus.mitaro).
''' :FZ:|FMS|Status|ZeitStatus|S1Zeit|S2Zeit|S3Zeit|S4Zeit|S7Zeit|S8Zeit|ISSI|  (Zeiten de-DE)
''' :FP:|FMS|X|Y|ZeitPosition.ToBinary|  (X/Y en-US "0.000000")
''' </summary>
<Serializable>
Public Class FahrzeugClass
    Public FMS As String = "", Name As String = "", Funkrufname As String = "", IconTZfile As String = ""
    Public ISSI1 As String = "", ISSI2 As String = "", ISSI3 As String = ""
    Public Status As Integer = 0
    Public ZeitStatus As Date
    ''' <summary>
    ''' Status6Zeit is neither written to nor read from the :FZ: line.
    ''' </summary>
    Public Status1Zeit, Status2Zeit, Status3Zeit, Status4Zeit, Status6Zeit, Status7Zeit, Status8Zeit As Date
    Public Position As PointF
    Public ZeitPosition As Date

    ''' <summary>
    ''' Serializes the argument F, not Me. Name, ISSI2, ISSI3 and the position are left out; the
    ''' position travels separately in the :FP: line.
    ''' </summary>
    Public Function FahrzeugClass2String(ByVal F As FahrzeugClass, ByVal D As Char) As String
        Dim DE As New Globalization.CultureInfo("de-DE")
        Return ":FZ:" & D & F.FMS & D & F.Status.ToString & D & F.ZeitStatus.ToString(DE) & D & F.Status1Zeit.ToString(DE) & D & F.Status2Zeit.ToString(DE) & D & F.Status3Zeit.ToString(DE) & D _
            & F.Status4Zeit.ToString(DE) & D & F.Status7Zeit.ToString(DE) & D & F.Status8Zeit.ToString(DE) & D & F.ISSI1 & D
    End Function

    ''' <summary>
    ''' Übernimmt die Werte einer :FZ: Zeile in dieses Fahrzeug; unlesbare Zeiten bleiben.
    ''' </summary>
    Public Function String2FahrzeugClass(ByVal S As String, ByVal D As Char) As FahrzeugClass
        Dim A() As String = Split(S.Trim, D)
        ' FMS and Status (indexes 1 and 2) are required; a shorter line leaves the vehicle
        ' unchanged.
        If UBound(A) < 2 Then Return Me
        FMS = A(1).Trim
        ' Val takes the leading number, so "3a" gives 3 and an empty field gives 0.
        Status = CInt(Val(A(2)))
        ' Each time falls back to its current value, so a short line updates only the times it
        ' carries.
        ZeitStatus = LeseZeit(A, 3, ZeitStatus)
        Status1Zeit = LeseZeit(A, 4, Status1Zeit)
        Status2Zeit = LeseZeit(A, 5, Status2Zeit)
        Status3Zeit = LeseZeit(A, 6, Status3Zeit)
        Status4Zeit = LeseZeit(A, 7, Status4Zeit)
        Status7Zeit = LeseZeit(A, 8, Status7Zeit)
        Status8Zeit = LeseZeit(A, 9, Status8Zeit)
        ' ISSI1 changes only when the 11th field is present; otherwise the old value stays.
        If UBound(A) >= 10 Then ISSI1 = A(10).Trim
        Return Me
    End Function

    Private Shared Function LeseZeit(ByVal A() As String, ByVal I As Integer, ByVal Alt As Date) As Date
        If UBound(A) < I Then Return Alt
        Try
            Return Date.Parse(A(I), New Globalization.CultureInfo("de-DE"))
        Catch ex As Exception
            Return Alt
        End Try
    End Function

    Public Function FahrzeugPos2String(ByVal F As FahrzeugClass, ByVal D As Char) As String
        Dim US As New Globalization.CultureInfo("en-US")
        ' ToBinary packs ticks and DateTimeKind into one Long, so Date.FromBinary restores the
        ' exact instant regardless of culture, unlike the text times in :FZ:.
        Return ":FP:" & D & F.FMS & D & F.Position.X.ToString("0.000000", US) & D & F.Position.Y.ToString("0.000000", US) & D & F.ZeitPosition.ToBinary.ToString & D
    End Function
End Class
