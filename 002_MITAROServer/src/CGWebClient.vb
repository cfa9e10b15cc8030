''' <summary>
''' WebClient mit Timeout (ms), Cookies und Angaben zum Aufruf (Tile, Filename, URLorg, OvlNum, RetryCnt).
''' </summary>
Public Class CGWebClient
    Inherits System.Net.WebClient

    Public Timeout As Integer = 100000
    Public Tile As String = "", Filename As String = "", URLorg As String = ""
    Public OvlNum As Integer = 0, RetryCnt As Integer = 0
    Public CookieContainer As New System.Net.CookieContainer

    Protected Overrides Function GetWebRequest(ByVal address As Uri) As System.Net.WebRequest
        Dim R As System.Net.WebRequest = MyBase.GetWebRequest(address)
        R.Timeout = Timeout
        If TypeOf R Is System.Net.HttpWebRequest Then CType(R, System.Net.HttpWebRequest).CookieContainer = CookieContainer
        Return R
    End Function
End Class
