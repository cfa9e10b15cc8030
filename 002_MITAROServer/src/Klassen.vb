''' <summary>
''' AAF Client Kennung mit RegEx-Filter. Konfigurationszeile UIDAAF=ID;RegX
''' </summary>
Public Class AAFUIDListeClass
    Public ID As String = "", RegX As String = ""

    ''' <summary>
    ''' Splits the configuration value at its first semicolon and trims both parts, so any later
    ''' semicolons stay inside RegX; for example "12 ; ^A.*;B" gives ID "12" and RegX "^A.*;B". The
    ''' line must contain a semicolon, because IndexOf would return -1 and Substring(0, -1) raises
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub New(ByVal Zeile As String)
        Dim P As Integer = Zeile.IndexOf(";")
        ID = Zeile.Substring(0, P).Trim
        RegX = Zeile.Substring(P + 1).Trim
    End Sub
End Class

''' <summary>
''' Einsatzmittel aus der FMS Datei (FMS;Name2;Name;...;ISSI1;ISSI2;ISSI3;ISSI4).
''' </summary>
Public Class EMClass
    ''' <summary>
    ''' Unlike the other classes here, these fields have no initializer, so each one stays Nothing
    ''' until it is assigned.
    ''' </summary>
    Public FMS, Name2, Name3, NameDRAVAZA, NameLEIS, ISSI1, ISSI2, ISSI3, ISSI4 As String
End Class

Public Class DMEClass
    Public DME As String = "", Text As String = ""
End Class

Public Enum MailOptionen
    ''' <summary>
    ''' Alle has the value 0, so it is also the value of any MailOptionen variable that is never
    ''' assigned.
    ''' </summary>
    Alle = 0
End Enum

''' <summary>
''' Zuordnung Leitstellen-Referenz zu Einsatz-ID (EIDRefColl).
''' </summary>
Public Class eMonitorRefClass
    Public Ref As String = "", EID As String = "", SrvID As String = ""
End Class



''' <summary>
''' eMonitor-Eintrag mit Zeit; ZeitText setzt ZeitDT. Sortiert nach ZeitDT.
''' </summary>
Public Class eMonitorZeitClass
    Implements IComparable
    ''' <summary>
    ''' Starts at the creation time, so an entry whose ZeitText is never set sorts by when it was
    ''' constructed.
    ''' </summary>
    Public ZeitDT As Date = Now
    Private mZeitText As String = ""

    Public Property ZeitText As String
        Get
            Return mZeitText
        End Get
        Set(ByVal value As String)
            mZeitText = value
            ' Assigning ZeitText re-derives ZeitDT through XDate. Assigning ZeitDT directly leaves
            ' mZeitText unchanged, so the two can differ.
            ZeitDT = XDate(value)
        End Set
    End Property

    ''' <summary>
    ''' Orders entries by ZeitDT alone. Both eMonitorMeldungClass and eMonitorMassAlarmClass inherit
    ''' this, so a mixed list of them sorts chronologically. An argument of any other type makes
    ''' CType raise InvalidCastException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Nothing ranks below every instance, so it sorts first in an ascending sort.
        If obj Is Nothing Then Return 1
        Return ZeitDT.CompareTo(CType(obj, eMonitorZeitClass).ZeitDT)
    End Function
End Class

''' <summary>eMonitor Meldung.</summary>
Public Class eMonitorMeldungClass
    Inherits eMonitorZeitClass
    Public Meldung As String = "", Einsatzmittel As String = "", Empfaenger As String = ""
End Class

''' <summary>eMonitor Maßnahme mit Alarmierungs-Codierungen.</summary>
Public Class eMonitorMassAlarmClass
    Inherits eMonitorZeitClass
    Public Massnahme As String = "", Codierung As String = ""
End Class

' JSON von TETRAcontrol (live.json)
Public Class WSdev
    Public Property radioID As Integer
    Public Property GSSI As String = ""
    Public Property GSSIname As String = ""
    Public Property radioName As String = ""
    Public Property enaHMD As Boolean
    Public Property enaLIP As Boolean
    Public Property enaSDSRC As Boolean
    Public Property enaCallOut As Boolean
    Public Property mode As Integer
    Public Property active As Integer
End Class

Public Class WSsds
    ''' <summary>
    ''' A new instance already carries "sds" in type, so nothing needs to set it before it is
    ''' serialized.
    ''' </summary>
    Public Property type As String = "sds"
    Public Property radioID As Integer
    Public Property srcSSI As String = ""
    Public Property destSSI As String = ""
    Public Property text As String = ""
    Public Property remark As String = ""
    Public Property ProtocolID As Integer
End Class

Public Class WScall
    Public Property radioID As Integer
    Public Property ID As String = ""
    Public Property destSSI As String = ""
    Public Property destName As String = ""
    Public Property srcSSI As String = ""
    Public Property srcName As String = ""
    Public Property srcOPTA As String = ""
    Public Property radioName As String = ""
    ''' <summary>
    ''' Neither timestamp has an initializer, so until one is assigned it holds Date's default
    ''' value.
    ''' </summary>
    Public Property tsStart As Date
    Public Property tsEnd As Date
End Class

Public Class WSstatus
    Public Property srcSSI As String = ""
    Public Property status As String = ""
    Public Property ts As Date
End Class

Public Class WSpos
    Public Property srcSSI As String = ""
    Public Property Lat As Double
    Public Property Lon As Double
End Class

' JSON von Divera 24/7
Public Class Divera_EinsatzV2
    Public Property id As Long
    Public Property title As String
    Public Property text As String
    Public Property address As String
    Public Property foreign_id As String
    Public Property group As List(Of Long)
    ''' <summary>
    ''' These are nullable, so a missing coordinate stays Nothing and can be told apart from a real
    ''' 0.
    ''' </summary>
    Public Property lat As Double?
    Public Property lng As Double?
    Public Property ts_create As Long
End Class

Public Class Divera_EinsatzAll
    Public Property success As Boolean
    Public Property data As Divera_EinsatzAllData
    Public Property ucr As Long
End Class

Public Class Divera_EinsatzAllData
    ''' <summary>
    ''' The dictionary is keyed by String, while sorting and each item's id are Long values, so
    ''' comparing them needs a conversion.
    ''' </summary>
    Public Property items As Dictionary(Of String, Divera_EinsatzV2)
    Public Property sorting As List(Of Long)
End Class

Public Class Divera_Group
    Public Property id As String = ""
    Public Property name As String = ""
End Class

Public Class Divera_SID
    Public Property pingInterval As Integer
End Class

Public Class Divera_result_JWT
    Public Property success As Boolean
    Public Property data As Divera_JWT_Data
End Class

Public Class Divera_JWT_Data
    Public Property jwt As String = ""
End Class

Public Class Divera_JWT_Payload
    ''' <summary>
    ''' This is the standard JWT expiry claim, counted in seconds since the Unix epoch, so it must
    ''' be converted before it is compared with a Date.
    ''' </summary>
    Public Property exp As Long
End Class

' JSON von FeuerSoftware Connect (eine Operation)
Public Class FeuerSoftware_Einsatz
    Public Property Start As Date
    Public Property Keyword As String
    Public Property Facts As String
    Public Property Address As String
End Class

' JSON der Web-Schnittstelle (PersonalJSONToEinsatz, EinheitenJSONToEinsatz)
Public Class PersonalWSclass
    Public Property Name As String = ""
    Public Property Einheit As String = ""
    Public Property Funktion As String = ""
    Public Property PAmin As String = ""
    ''' <summary>
    ''' VA is the only numeric member here. All the other members are strings that default to empty.
    ''' </summary>
    Public Property VA As Integer
    Public Property Bemerkung As String = ""
End Class

Public Class EinheitWSclass
    Public Property Name As String = ""
    Public Property Staerke As String = ""
    Public Property Abschnitt As String = ""
    Public Property FMS As String = ""
    Public Property Info As String = ""
    Public Property Km As String = ""
    Public Property AGT As String = ""
    ''' <summary>
    ''' All status and assignment times share one fixed default instead of Date's own default. A
    ''' value that still equals that default has not been assigned since the object was constructed.
    ''' </summary>
    Public Property DT_S1 As Date = #1/1/2000#
    Public Property DT_S2 As Date = #1/1/2000#
    Public Property DT_S3 As Date = #1/1/2000#
    Public Property DT_S4 As Date = #1/1/2000#
    Public Property DT_S6 As Date = #1/1/2000#
    Public Property DT_S7 As Date = #1/1/2000#
    Public Property DT_S8 As Date = #1/1/2000#
    Public Property DT_Zugeteilt As Date = #1/1/2000#
    Public Property DT_Uebermittelt As Date = #1/1/2000#
End Class
