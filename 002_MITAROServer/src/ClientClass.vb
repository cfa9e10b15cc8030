''' <summary>
''' Verbundener eDoku Client (ClColl, Schlüssel IPPort).
''' </summary>
Public Class ClientClass
    Public IPPort As String = "", CLID As String = "", EID As String = "", Username As String = "", ChatName As String = ""
    Public GruppePri As String = "", GruppenRW As String = "", GruppenRO As String = ""
    Public AuthLevel As Integer = 0, TimeOffset As Integer = 0, MaxAlterED As Integer = 0
    ''' <summary>
    ''' Both times take the local clock at construction, so a new client counts as just connected
    ''' and just updated.
    ''' </summary>
    Public TimeConnect As Date = Now
    Public TimeUpdate As Date = Now
End Class
