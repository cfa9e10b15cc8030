''' <summary>
''' Benutzer. Konfigurationszeile USER=Name|Passwort|Typ|GruppePri|GruppenRW|GruppenRO
''' (Typ > 0 darf sich anmelden, 3 = Sync-Benutzer des Masters; Rechte nur aus den Gruppen, $-getrennt).
''' </summary>
Public Class EDokuUserClass
    Public Username As String = "", Password As String = ""
    Public Typ As Integer = 0
    Public GruppePri As String = "", GruppenRW As String = "", GruppenRO As String = ""

    Public Sub New(ByVal Username As String, ByVal Password As String, ByVal Typ As Integer, ByVal GruppePri As String)
        Me.Username = Username
        Me.Password = Password
        Me.Typ = Typ
        Me.GruppePri = GruppePri
    End Sub

    Public Sub New(ByVal Zeile As String)
        Me.New(GetElem(Zeile, 0, Delimiter).Trim, GetElem(Zeile, 1, Delimiter), CInt(Val(GetElem(Zeile, 2, Delimiter))), GetElem(Zeile, 3, Delimiter).Trim)
        GruppenRW = GetElem(Zeile, 4, Delimiter).Trim
        GruppenRO = GetElem(Zeile, 5, Delimiter).Trim
    End Sub

    ''' <summary>
    ''' Rechte für die Gruppen eines Einsatzes "Pri|$RW|$RO" (EinsatzGruppen): 0 keine, 1 lesen, 2 schreiben.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Gruppen As String) As Integer
        Get
            Return Me(GetElem(Gruppen, 0, Delimiter), GetElem(Gruppen, 1, Delimiter), GetElem(Gruppen, 2, Delimiter))
        End Get
    End Property

    ''' <summary>
    ''' Rechte für die Gruppen eines Einsatzes: ohne Pri- und RW-Gruppe 2; eigene Pri/RW-Gruppe in Pri/RW 2;
    ''' sonst irgendeine eigene Gruppe in Pri/RW/RO 1; sonst 0.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal GrPri As String, ByVal GrRW As String, ByVal GrRO As String) As Integer
        Get
            If (GrPri & GrRW).Replace("$", "").Trim = "" Then Return 2
            If Teilt(GruppePri & "$" & GruppenRW, GrPri & "$" & GrRW) Then Return 2
            If Teilt(GruppePri & "$" & GruppenRW & "$" & GruppenRO, GrPri & "$" & GrRW & "$" & GrRO) Then Return 1
            Return 0
        End Get
    End Property

    Private Shared Function Teilt(ByVal Eigene As String, ByVal Einsatz As String) As Boolean
        For Each G As String In Split(Eigene, "$")
            If G.Trim <> "" AndAlso ("$" & Einsatz & "$").Contains("$" & G.Trim & "$") Then Return True
        Next
        Return False
    End Function
End Class
