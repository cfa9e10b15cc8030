''' <summary>
''' TLS-Client mit derselben Schnittstelle wie TCPClientAHK (Servername = Host für SNI).
''' </summary>
Public Class TCPClientSSL
    Inherits TCPClientAHK

    Protected Overrides Function OeffneStream(ByVal c As System.Net.Sockets.TcpClient, ByVal Host As String) As System.IO.Stream
        Dim ssl As New System.Net.Security.SslStream(c.GetStream, False, AddressOf AcceptAllCertifications)
        ssl.AuthenticateAsClient(Host)
        Return ssl
    End Function

End Class
