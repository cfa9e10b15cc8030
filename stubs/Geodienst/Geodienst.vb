' Platzhalter für die Web-Dienste des Clients, die hier nicht zu haben sind: den Geocoder
' (GEOCODEURL, .../geocode/xml?address=...&bounds=S,W|N,E) und das aktuelle Wetter von
' openweathermap.org (WETTERURL, .../weather?lat=..&lon=..&mode=xml&units=metric&appid=..).
' Lauscht auf http://127.0.0.1:<Port>/ und rechnet jede Antwort aus der Anfrage: die Koordinaten
' aus der Adresse (gleiche Adresse, gleicher Punkt; innerhalb von bounds, sonst in Deutschland),
' das Wetter aus Breite, Länge und Uhrzeit.
Imports System.Globalization
Imports System.Net

Module Geodienst

    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Sub Main(ByVal args() As String)
        Dim L As New HttpListener
        L.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        L.Start()
        Console.WriteLine("Geodienst an 127.0.0.1:" & args(0))
        Do
            Dim K As HttpListenerContext = L.GetContext()
            Dim Q As Specialized.NameValueCollection = Parameter(K.Request.Url.Query)
            Dim Antwort As String, Code As Integer = 200
            If K.Request.Url.AbsolutePath.EndsWith("/geocode/xml") Then
                Antwort = GeoCode(If(Q("address"), ""), If(Q("bounds"), ""))
            ElseIf K.Request.Url.AbsolutePath.EndsWith("/weather") AndAlso If(Q("appid"), "") <> "" Then
                Antwort = Wetter(Double.Parse(Q("lat"), Inv), Double.Parse(Q("lon"), Inv), Q("units") = "metric")
            Else
                Antwort = "<error>" & K.Request.Url.AbsolutePath & "</error>" : Code = If(K.Request.Url.AbsolutePath.EndsWith("/weather"), 401, 404)
            End If
            Console.WriteLine(K.Request.Url.PathAndQuery & " -> " & Code)
            Dim B() As Byte = Text.Encoding.UTF8.GetBytes(Antwort)
            K.Response.StatusCode = Code
            K.Response.ContentType = "text/xml; charset=UTF-8"
            K.Response.OutputStream.Write(B, 0, B.Length)
            K.Response.Close()
        Loop
    End Sub

    Private Function Parameter(ByVal Query As String) As Specialized.NameValueCollection
        Dim P As New Specialized.NameValueCollection
        For Each T As String In Query.TrimStart("?"c).Split("&"c)
            If T.Contains("=") Then P(T.Substring(0, T.IndexOf("="))) = Uri.UnescapeDataString(T.Substring(T.IndexOf("=") + 1).Replace("+", " "))
        Next
        Return P
    End Function

    ''' <summary>Antwort im Format des Geocoders: ein Ergebnis, Genauigkeit nach Hausnummer/Straße/Ort.</summary>
    Private Function GeoCode(ByVal Adresse As String, ByVal Bounds As String) As String
        Dim Teile() As String = Adresse.Split(","c).Select(Function(t) t.Trim).Where(Function(t) t <> "").ToArray
        If Teile.Length = 0 Then Return "<?xml version=""1.0"" encoding=""UTF-8""?><GeocodeResponse><status>ZERO_RESULTS</status></GeocodeResponse>"
        Dim S As Double = 47.3, W As Double = 5.9, N As Double = 55.0, E As Double = 15.0
        Dim B() As String = Bounds.Split({","c, "|"c})
        If B.Length = 4 Then S = Double.Parse(B(0), Inv) : W = Double.Parse(B(1), Inv) : N = Double.Parse(B(2), Inv) : E = Double.Parse(B(3), Inv)
        ' Coordinates come from a hash of the lowercased address, placed inside bounds or a fixed
        ' box, so any text gives a point; the real geocoder looks addresses up, answers
        ' ZERO_RESULTS for unknown ones and treats bounds only as a bias.
        Dim h As Long = 17
        For Each c As Char In String.Join(",", Teile).ToLower
            h = (h * 31 + AscW(c)) Mod 1000003
        Next
        Dim Art As String = "APPROXIMATE"
        If Teile.Length > 1 Then Art = If(Teile(0).Any(AddressOf Char.IsDigit), "ROOFTOP", "GEOMETRIC_CENTER")
        Dim Ort As String = Teile(Teile.Length - 1).TrimStart("0123456789 ".ToCharArray)
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<GeocodeResponse><status>OK</status><result>" &
               "<formatted_address>" & System.Security.SecurityElement.Escape(String.Join(", ", Teile)) & ", Deutschland</formatted_address>" &
               "<address_component><long_name>" & System.Security.SecurityElement.Escape(Ort) & "</long_name><type>locality</type><type>political</type></address_component>" &
               "<geometry><location><lat>" & (S + (h Mod 1000) / 1000 * (N - S)).ToString("0.0000000", Inv) & "</lat><lng>" & (W + (h \ 1000) / 1000 * (E - W)).ToString("0.0000000", Inv) & "</lng></location>" &
               "<location_type>" & Art & "</location_type></geometry></result></GeocodeResponse>"
    End Function

    ''' <summary>Antwort im XML-Format von openweathermap.org ("current"), aus Ort und Uhrzeit gerechnet.</summary>
    Private Function Wetter(ByVal Lat As Double, ByVal Lon As Double, ByVal Metrisch As Boolean) As String
        Dim Jetzt As Date = Date.UtcNow
        ' Temperature, humidity, pressure, wind and sky are computed from position and UTC hour,
        ' not measured; without units=metric this gives kelvin, while the real service answers
        ' units=imperial in Fahrenheit.
        Dim T As Double = 28 - 0.35 * Lat + 4 * Math.Sin((Jetzt.Hour + Lon / 15 - 9) * Math.PI / 12)
        If Not Metrisch Then T += 273.15
        Dim Richtung As Integer = CInt(Math.Abs(Lat * 100 + Lon * 37)) Mod 360
        Dim Codes() As String = {"N", "NE", "E", "SE", "S", "SW", "W", "NW"}
        Dim Himmel() As String = {"Klarer Himmel", "Mäßig bewölkt", "Bedeckt", "Leichter Regen", "Nebel"}
        Dim i As Integer = CInt(Math.Abs(Math.Floor(Lat * 3 + Lon * 5))) Mod Himmel.Length
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<current><city name=""" & Lat.ToString("0.00", Inv) & "/" & Lon.ToString("0.00", Inv) & """><coord lon=""" & Lon.ToString(Inv) & """ lat=""" & Lat.ToString(Inv) & """/></city>" &
               "<temperature value=""" & T.ToString("0.00", Inv) & """ unit=""" & If(Metrisch, "celsius", "kelvin") & """/>" &
               "<humidity value=""" & (50 + CInt(Math.Abs(Lat * 10)) Mod 45) & """ unit=""%""/>" &
               "<pressure value=""" & (995 + CInt(Math.Abs(Lon * 10)) Mod 35) & """ unit=""hPa""/>" &
               "<wind><speed value=""" & (0.5 + Math.Abs(Lat * 7 + Lon * 3) Mod 9).ToString("0.0", Inv) & """ unit=""m/s""/><direction value=""" & Richtung & """ code=""" & Codes(CInt(Richtung / 45) Mod 8) & """/></wind>" &
               "<weather number=""" & (800 + i) & """ value=""" & Himmel(i) & """/>" &
               "<lastupdate value=""" & Jetzt.ToString("yyyy-MM-ddTHH:mm:ss", Inv) & """/></current>"
    End Function

End Module
