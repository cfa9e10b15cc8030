''' <summary>
''' Gruppe. Konfigurationszeile GRUPPE=ID|Name|Untergruppen ($ID$ID$ oder *)|MailTo|MailToInfo|DiveraKeyAlarm
''' </summary>
Public Class EDokuGruppenListeClass
    Public ID As String = "", Name As String = "", Untergruppen As String = ""
    Public MailTo As String = "", MailToInfo As String = "", DiveraKeyAlarm As String = ""

    ''' <summary>
    ''' Only ID and name are set; subgroups, mail targets and the alarm key stay empty.
    ''' </summary>
    Public Sub New(ByVal ID As String, ByVal Name As String)
        Me.ID = ID
        Me.Name = Name
    End Sub

    Public Sub New(ByVal Zeile As String)
        ' Positions 0 and 1 go through the two-argument constructor. Positions 2 to 5 follow the
        ' GRUPPE line layout, and each value is trimmed.
        Me.New(GetElem(Zeile, 0, Delimiter).Trim, GetElem(Zeile, 1, Delimiter).Trim)
        Untergruppen = GetElem(Zeile, 2, Delimiter).Trim
        MailTo = GetElem(Zeile, 3, Delimiter).Trim
        MailToInfo = GetElem(Zeile, 4, Delimiter).Trim
        DiveraKeyAlarm = GetElem(Zeile, 5, Delimiter).Trim
    End Sub
End Class
