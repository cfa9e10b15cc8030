''' <summary>Einsatzdokumentation zwischen Clients und Server (S2, S3, S5, S6).</summary>
Public Class DokuTests

    <Fact>
    Public Sub S2_LoginWirdVonDerLizenzMitMaxconnBeantwortet()
        Dim Frm = StarteServer("SERVERPORT=13001", "AAFLOCALPORT=13002")
        Try
            Using C As New TestClient(13001, "BeispielSchluesselClients")
                C.Sende("LOGIN|" & Now.ToString("dd.MM.yy HH:mm:ss") & "|TEST01|4|+|admin" & Chr(30) & "geheim" & Chr(30) & Chr(30) & "24")
                Assert.NotNull(C.Lies("MAXCONN"))
            End Using
        Finally
            BeendeServer(Frm)
        End Try
    End Sub

End Class
