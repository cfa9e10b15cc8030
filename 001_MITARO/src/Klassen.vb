' Kleine Datenklassen und Hilfen, die nur der Client verwendet.

Public Class EDokuFunktionClass
    Public Name As String = ""
    Public Beschreibung As String = ""
    Public Fuehrung As Integer = 0
    ''' <summary>
    ''' Until a colour is assigned, the default is a near-white grey (250, 250, 250).
    ''' </summary>
    Public Farbe As Color = Color.FromArgb(250, 250, 250)
End Class

''' <summary>
''' Links a chat client ID to its user name and an EID; the constructor fills all three fields.
''' </summary>
Public Class EDokuChatClientListeClass
    Public ClientID As String
    Public ChatUser As String
    Public EID As String
    Public Sub New(ByVal ClID As String, ByVal ChatUser As String, ByVal EID As String)
        Me.ClientID = ClID
        Me.ChatUser = ChatUser
        Me.EID = EID
    End Sub
End Class

Public Class EDokuTimestampClass
    Public EID As String = ""
    ''' <summary>
    ''' Now is read when the instance is created, so TS starts as the creation time.
    ''' </summary>
    Public TS As Date = Now
End Class

Public Class OrtClass
    Public Ort As String = ""
    Public OrtLC As String = ""
    Public CoordN As Double
    Public CoordE As Double
End Class

Public Class OrtStrClass
    Public Ort As String = ""
    Public Strasse As String = ""
    Public Info As String = ""
    Public CoordN As Double
    Public CoordE As Double
End Class

Public Class GeoLocation
    Public CoordN As Double
    Public CoordE As Double
    Public Precision As Integer       ' 0 = Ort, 1 = Straße, 2 = genaue Adresse
    Public Ortsteil As String = ""
End Class

''' <summary>
''' Aktuelles Wetter an einem Punkt von openweathermap.org (WetterURL, WetterAPIKey), Antwort als XML.
''' </summary>
Public Class WeatherClass
    ''' <summary>
    ''' Set from lastupdate in the reply, converted to local time.
    ''' </summary>
    Public Zeit As Date
    Public Temperatur As Double         ' °C
    Public Beschreibung As String = ""
    Public Wind As Double               ' m/s
    Public WindRichtung As String = ""  ' z. B. "SW"
    Public Luftfeuchte As Integer       ' %
    Public Luftdruck As Integer         ' hPa

    ''' <summary>Fragt das Wetter bei N/E ab; False, wenn keine gültige Antwort kam.</summary>
    Public Function Abfragen(ByVal N As Double, ByVal E As Double) As Boolean
        Dim Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Try
            Dim webClient As New CGWebClient() With {.Timeout = 3000, .Proxy = HTTPProxy, .Encoding = System.Text.Encoding.UTF8}
            Dim Doc As New Xml.XmlDocument
            ' Coordinates use the invariant culture and four decimals, so 50.1 becomes "50.1000"
            ' and a German decimal comma never reaches the query.
            Doc.LoadXml(webClient.DownloadString(WetterURL & "?lat=" & N.ToString("0.0000", Inv) & "&lon=" & E.ToString("0.0000", Inv) & "&mode=xml&units=metric&lang=de&appid=" & WetterAPIKey))
            webClient.Dispose()
            Dim C As Xml.XmlNode = Doc.SelectSingleNode("/current")
            ' Double.Parse throws on a missing or non-numeric value, which ends the query as
            ' failed.
            Temperatur = Double.Parse(C.SelectSingleNode("temperature/@value").Value, Inv)
            Beschreibung = C.SelectSingleNode("weather/@value").Value
            Wind = Double.Parse(C.SelectSingleNode("wind/speed/@value").Value, Inv)
            ' Only the wind direction is optional: without the code attribute it becomes an empty
            ' string instead of failing.
            WindRichtung = If(C.SelectSingleNode("wind/direction/@code")?.Value, "")
            ' Val reads the leading number and yields 0 for text it cannot read, so a present but
            ' odd humidity or pressure value does not fail the query.
            Luftfeuchte = CInt(Val(C.SelectSingleNode("humidity/@value").Value))
            Luftdruck = CInt(Val(C.SelectSingleNode("pressure/@value").Value))
            ' A time without zone is taken as UTC and returned converted to local time.
            Zeit = Date.Parse(C.SelectSingleNode("lastupdate/@value").Value, Inv, Globalization.DateTimeStyles.AssumeUniversal)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Text für das Wetterfeld, z. B. "12,3 °C, Regen, Wind 4,1 m/s aus SW, 80 % Luftfeuchte, 1013 hPa (05.03.24 14:00)".</summary>
    Public Overrides Function ToString() As String
        ' Numbers use the current culture, so under German settings 12.3 shows as "12,3"; the "
        ' aus …" part is left out when no direction was read.
        Return Temperatur.ToString("0.0") & " °C, " & Beschreibung & ", Wind " & Wind.ToString("0.0") & " m/s" & If(WindRichtung <> "", " aus " & WindRichtung, "") &
               ", " & Luftfeuchte & " % Luftfeuchte, " & Luftdruck & " hPa (" & Zeit.ToString("dd.MM.yy HH:mm") & ")"
    End Function
End Class

Public Class ZeichnenClass
End Class

Public Class EDokuAuftragClass
End Class

Public Class edObjektClass
End Class

Public Class MapSourceClass
End Class

Public Class ObjektInfoClass
End Class

Public Class TCcallClass
End Class

<Flags>
Public Enum TCfeature
    ''' <summary>
    ''' Flags lets features be combined bitwise; None (0) means no feature.
    ''' </summary>
    None = 0
    TMO = 1
End Enum

' Datentypen der EDoku-Zeilen (Feld 3)
Public Enum eDataType
    ''' <summary>
    ''' The values are the numbers carried in a line's type field, e.g. 11 for the place and 18 for
    ''' the geocoded target's coordinates.
    ''' </summary>
    edOrt = 11
    Stichwort = 15
    Ziel = 18
End Enum

Public Class GISClass
    ''' <summary>Großkreis-Entfernung in km zwischen zwei Punkten (Grad).</summary>
    Public Shared Function Entfernung(ByVal N1 As Double, ByVal E1 As Double, ByVal N2 As Double, ByVal E2 As Double) As Double
        Dim r As Double = Math.PI / 180
        ' Haversine term: from (0, 0) to (0, 1) only the longitude part remains, cos 0 · cos 0 ·
        ' sin²(0.5°) ≈ 7.615e-5.
        Dim a As Double = Math.Sin((N2 - N1) * r / 2) ^ 2 + Math.Cos(N1 * r) * Math.Cos(N2 * r) * Math.Sin((E2 - E1) * r / 2) ^ 2
        ' Continuing the example, 2 · 6371 · asin(√7.615e-5) ≈ 111.2 km; Math.Min caps √a at 1 so
        ' rounding near antipodal points cannot push Asin out of its domain.
        Return 2 * 6371.0 * Math.Asin(Math.Min(1, Math.Sqrt(a)))
    End Function
End Class

Public Class MapAPIClass
    ''' <summary>
    ''' Liest die XML-Antwort des Geocoders (GeocodeResponse/result). Element 0 ist Nothing, wenn
    ''' kein Ergebnis vorliegt. Ortsteil ist sublocality, sonst locality.
    ''' </summary>
    Public Shared Function DecodeGeoLocResult(ByVal XmlText As String) As GeoLocation()
        ' Results are added as they are parsed, so a node that fails to parse ends the loop but
        ' keeps the entries read before it.
        Dim Liste As New List(Of GeoLocation)
        Try
            Dim Doc As New Xml.XmlDocument
            Doc.LoadXml(XmlText)
            For Each Res As Xml.XmlNode In Doc.SelectNodes("/GeocodeResponse/result")
                Dim G As New GeoLocation
                G.CoordN = Double.Parse(Res.SelectSingleNode("geometry/location/lat").InnerText, Globalization.CultureInfo.InvariantCulture)
                G.CoordE = Double.Parse(Res.SelectSingleNode("geometry/location/lng").InnerText, Globalization.CultureInfo.InvariantCulture)
                ' A missing location_type yields Nothing and falls into Case Else, precision 0.
                Select Case Res.SelectSingleNode("geometry/location_type")?.InnerText
                    Case "ROOFTOP", "RANGE_INTERPOLATED" : G.Precision = 2
                    Case "GEOMETRIC_CENTER" : G.Precision = 1
                    Case Else : G.Precision = 0
                End Select
                ' Matches a component where any of its type children is "sublocality"; locality is
                ' the fallback, and with neither Ortsteil stays empty.
                Dim Teil As Xml.XmlNode = Res.SelectSingleNode("address_component[type='sublocality']/long_name")
                If Teil Is Nothing Then Teil = Res.SelectSingleNode("address_component[type='locality']/long_name")
                If Teil IsNot Nothing Then G.Ortsteil = Teil.InnerText
                Liste.Add(G)
            Next
        Catch ex As Exception
        End Try
        ' Callers can always read element 0 without a bounds check, but must test it for Nothing.
        If Liste.Count = 0 Then Liste.Add(Nothing)
        Return Liste.ToArray
    End Function
End Class

Public Class Sound
    ''' <summary>Spielt eine WAV-Datei asynchron ab (Argumente wie winmm PlaySound).</summary>
    Public Shared Sub PlaySound(ByVal Datei As String, ByVal hModule As Integer, ByVal Flags As Integer)
        Dim Player As New System.Media.SoundPlayer(Datei)
        ' SoundPlayer.Play starts playback and returns without waiting for it to finish.
        Player.Play()
    End Sub
End Class
