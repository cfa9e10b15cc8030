Option Explicit On
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Drawing.Text
Imports System.IO.Ports
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' ByRef lets the target replace the caller's client reference. Each delegate's parameters must
    ''' stay identical to those of the method it wraps.
    ''' </summary>
    Delegate Sub SSLClRecDelegate(ByRef Client As SecureTcpServer.ClientClass, xData As String)
    ''' <summary>
    ''' Every parameter here is passed ByVal, so unlike SSLClRecDelegate the target cannot replace
    ''' the caller's values.
    ''' </summary>
    Delegate Sub SendeEinsatzMailDelegate(EID As String, MailTo As String, MailSubj As String, MailOpt As MailOptionen)
    ''' <summary>
    ''' Wraps only a Sub with no parameters; UpdateListView is called that way elsewhere in this
    ''' class.
    ''' </summary>
    Delegate Sub UpdateClientListViewDelegate()
    Delegate Sub UpdateListViewDelegate()
    ''' <summary>
    ''' These four types share one signature but are distinct, so an instance of one cannot be
    ''' assigned to another.
    ''' </summary>
    Delegate Sub delClientConnected(IP As String, Port As Integer)
    Delegate Sub delClientConnectedSSLCl(IP As String, Port As Integer)
    Delegate Sub delClientConnectedTC(IP As String, Port As Integer)
    Delegate Sub delClientConnectedTCS(IP As String, Port As Integer)
    ''' <summary>
    ''' Disconnect delegates carry only the reason text, with no address or port.
    ''' </summary>
    Delegate Sub delClientDisConnectedSSLCl(Why As String)
    Delegate Sub delClientDisConnectedTC(Why As String)
    Delegate Sub delClientDisConnectedTCS(Why As String)
    ''' <summary>
    ''' Received data arrives as a String.
    ''' </summary>
    Delegate Sub delRecData(Data As String)
    Delegate Sub delRecDataSSLCl(Data As String)
    Delegate Sub delRecDataTC(Data As String)
    Delegate Sub delRecDataTCS(Data As String)
    Delegate Sub delUpdateHistory(str As String)
    Delegate Sub delUpstreamAAFUpdateHistory(str As String)
    ''' <summary>
    ''' Takes no arguments.
    ''' </summary>
    Delegate Sub UpdateTCstatusDelegate()

End Class
