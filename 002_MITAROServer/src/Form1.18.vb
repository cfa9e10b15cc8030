Imports System.Net

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub SendeEinsatzMail(EID As String, MailTo As String, MailSubj As String, MailOpt As MailOptionen)
    End Sub

    Public Sub GetFeuerSoftwareEinsatz()
    End Sub

    Public Sub GetDiveraEinsatz(DiveraKey As String, GruppeID As String)
    End Sub

    Public Sub GetDiveraAllData(DiveraKey As String)
    End Sub

    Private Sub ProcXMLeMonitor(XML As String, OvlNum As Integer)
    End Sub

    Private Function ProcXMLeMonitorEinsatzEM(EMxml As String, EID As String) As String
        Return ""
    End Function

    Private Sub ProcXML(Xml As String, Source As String)
    End Sub

    Public Function GETHTTPstring(URL As String, Timeout As Integer) As String
        Return ""
    End Function

    Private Sub wbCompletedURL(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs)
    End Sub

End Class
