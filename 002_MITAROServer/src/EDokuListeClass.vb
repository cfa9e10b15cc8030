''' <summary>
''' Eintrag der Einsatzliste (EListe). Sortiert nach ZeitBeginn; ZeitEnde vor ZeitBeginn = offen.
''' </summary>
Public Class EDokuListeClass
    Implements IComparable

    Public EID As String = "", EinsatzNr As String = "", StichwortText As String = "", Text As String = ""
    Public Ort As String = "", Strasse As String = "", Hausnummer As String = "", SOURCE As String = ""
    Public GruppePri As String = "", GruppenRW As String = "", GruppenRO As String = ""
    ''' <summary>
    ''' A new entry begins now and ends on 01.01.2000, which is before its start, so it counts as
    ''' open until ZeitEnde is set.
    ''' </summary>
    Public ZeitBeginn As Date = Now
    Public ZeitEnde As Date = #1/1/2000#
    Public ZeitUpdate As Date = Now
    Public ZeitMailSent As Date = #1/1/2000#
    Public MasterSlaveSync As Integer = 0, MailInfoSent As Integer = 0, DiveraAlarmSent As Integer = 0
    Public Berechtigung As Integer = 0
    Public PermissionChanged As Boolean = False

    ''' <summary>
    ''' Orders entries by start time only. Nothing sorts before any entry, and an argument of
    ''' another type makes CType throw InvalidCastException. Two entries with equal ZeitBeginn
    ''' compare as 0, so their relative order after a sort is not fixed.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        If obj Is Nothing Then Return 1
        Return ZeitBeginn.CompareTo(CType(obj, EDokuListeClass).ZeitBeginn)
    End Function
End Class
