''' <summary>
''' Kennung (FME) mit Name und Prio.
''' </summary>
Public Class FMEClass
    Public FME As String = "", Text As String = ""
    Public Prio As Integer = 0
End Class
