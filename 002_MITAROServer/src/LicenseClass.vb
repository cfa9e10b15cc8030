' Lizenzdaten. Es gibt hier kein Schlüsselformat: jeder LizenzKey wird abgelehnt und hinterlässt
' ProgramID 0, MaxConnections 0, Expired True, Name "" und TELModul False.
Public Class LicenseClass
    Public ProgramID As Integer = 0
    Public MaxConnections As Integer = 0
    Public Expired As Boolean = True
    Public Expiration As Date
    Public Name As String = ""
    Public TELModul As Boolean = False

    Public WriteOnly Property LizenzKey As String
        Set(ByVal value As String)
            ProgramID = 0
            MaxConnections = 0
            Expired = True
            Name = ""
            TELModul = False
        End Set
    End Property
End Class
