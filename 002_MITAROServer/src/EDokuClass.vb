''' <summary>
''' Daten eines Einsatzes der Einsatzdokumentation (Client: EDAkt, EinsatzColl; Server: Import). Nur öffentliche
''' Eigenschaften und ein parameterloser Konstruktor, damit der JavaScriptSerializer sie
''' verarbeiten kann. Datum 01.01.2000 = nicht gesetzt.
''' </summary>
Public Class EDokuClass
    ''' <summary>
    ''' Every string starts as empty text rather than Nothing, so a freshly built or deserialized
    ''' instance can be concatenated and compared without null checks.
    ''' </summary>
    Public Property EID As String = ""
    Public Property EinsatzNr As String = ""
    Public Property Ort As String = ""
    Public Property Strasse As String = ""
    Public Property Hausnummer As String = ""
    Public Property Text As String = ""
    Public Property StichwortText As String = ""
    Public Property StichwortID As String = ""
    Public Property StichwortText2 As String = ""
    Public Property StichwortID2 As String = ""
    Public Property Lage As String = ""
    Public Property Massnahmen As String = ""
    Public Property AdrEigentuemer As String = ""
    Public Property AdrGeschaedigter As String = ""
    Public Property AdrKostentraeger As String = ""
    Public Property Entfernung As String = ""
    Public Property KfzKostentraeger As String = ""
    Public Property Alarmschleifen As String = ""
    Public Property TELeinsaetze As String = ""
    Public Property TELSubPrio As String = ""
    Public Property Wetter As String = ""
    Public Property MeldenderName As String = ""
    Public Property MeldenderTelefon As String = ""
    Public Property LstReferenz As String = ""
    Public Property GruppePRI As String = ""
    Public Property GruppenRW As String = ""
    Public Property GruppenRO As String = ""

    Public Property Aktiv As Integer = 0
    Public Property Kostenpflichtig As Integer = 0
    Public Property IsTELEinsatz As Integer = 0
    Public Property IsTELSubEinsatz As Integer = 0
    Public Property SoSiFahrt As Integer = 0          ' 0 = k.A., 1 = Nein, 2 = Ja
    Public Property ZielPrecision As Integer = 0

    Public Property ZeitBeginn As Date = New Date(2000, 1, 1)
    Public Property ZeitEnde As Date = New Date(2000, 1, 1)
    Public Property ZielN As Double = 0
    Public Property ZielE As Double = 0

    ' Einheit: Name|Stärke|Abschnitt|FMS|Info|Km|S3|S4|S1|S2|S7|S8|Zugeteilt|Uebermittelt|AGT|S6 (Delimiter2)
    Public Property Einheiten As String() = New String(199) {}
    ' Abschnitt: Feld 0 = Name
    Public Property Abschnitte As String() = New String(9) {}
    ' Meldung: Zeit|ClientID|Typ|Abschnitt|Sender|Empf|Text[|Kreis]; "-" vor der Zeit = gelöscht
    Public Property Meldungen As String() = New String(999) {}
    ' Person: Name|Fahrzeug|Aufgabe|AS|LA|Info
    Public Property Personal As String() = New String(499) {}
    ' Material (44), Aufträge (45), Patienten (46), Kartensymbole (61), Zeichnungen (66): Feld 0 = Schlüssel
    Public Property Material As String() = New String(99) {}
    ''' <summary>
    ''' Each list is preallocated with Nothing slots; only Meldungen has code here that grows past
    ''' its starting size.
    ''' </summary>
    Public Property Auftraege As String() = New String(99) {}
    Public Property Patienten As String() = New String(99) {}
    Public Property Icons As String() = New String(99) {}
    Public Property Zeichnungen As String() = New String(99) {}

    ''' <summary>Index der Meldung Zeit|ClientID|Daten (auch gelöscht) in Meldungen, sonst -1.</summary>
    Default Public ReadOnly Property Item(ByVal Key As String) As Integer
        Get
            ' Linear scan that returns the first slot holding the key or its deleted form, e.g.
            ' Key "A|B|C" matches "-A|B|C". With an empty Key, VB's = treats a Nothing slot as
            ' equal to "", so the first unused slot's index comes back.
            For i As Integer = 0 To UBound(Meldungen)
                If Meldungen(i) = Key OrElse Meldungen(i) = "-" & Key Then Return i
            Next
            ' No match in any slot, including deleted ones.
            Return -1
        End Get
    End Property

    ''' <summary>Fügt eine Meldung im ersten freien Platz an, die Liste wächst bei Bedarf.</summary>
    Public WriteOnly Property MeldungNeu As String
        Set(ByVal value As String)
            ' Reuses the first slot that is Nothing or empty; deleted messages keep their text
            ' behind "-" and are never overwritten.
            For i As Integer = 0 To UBound(Meldungen)
                If Meldungen(i) Is Nothing OrElse Meldungen(i) = "" Then
                    Meldungen(i) = value
                    Exit Property
                End If
            Next
            ' The array is full, so it grows by 1000 slots: with length 1000, ReDim m(1999) gives
            ' length 2000 and the new message lands at index 1000. ReDim Preserve copies into a
            ' new array, so it must be written back through the property.
            Dim n As Integer = Meldungen.Length
            Dim m As String() = Meldungen
            ReDim Preserve m(n + 999)
            m(n) = value
            Meldungen = m
        End Set
    End Property

    ''' <summary>
    ''' Markiert die Meldung als gelöscht ("-" vor der Zeit). Ein Schlüssel mit angehängtem leerem
    ''' Kreis-Feld passt auch auf die gespeicherte Meldung ohne Kreis.
    ''' </summary>
    Public WriteOnly Property MeldungLoeschen As String
        Set(ByVal value As String)
            ' Callers may pass the key with or without the deletion mark; the comparison below
            ' needs the plain form.
            If value.StartsWith("-") Then value = value.Substring(1)
            For i As Integer = 0 To UBound(Meldungen)
                ' The second test matches a stored message that has no Kreis field when the key
                ' ends in an empty one. Every matching slot is marked, not only the first.
                If Meldungen(i) IsNot Nothing AndAlso (Meldungen(i) = value OrElse Meldungen(i) & Delimiter2 = value) Then
                    Meldungen(i) = "-" & Meldungen(i)
                End If
            Next
        End Set
    End Property
End Class

''' <summary>
''' Einheit im Einsatz (Datensatz 42); Zeiten 01.01.2000 = keine.
''' </summary>
Public Class EDokuFahrzeugClass
    Public Name As String = "", Staerke As String = "", Abschnitt As String = "", FMS As String = "", Info As String = "", Km As String = "", AGT As String = ""
    ''' <summary>
    ''' All status times start at 01.01.2000, so an untouched unit serializes every time as unset.
    ''' </summary>
    Public DateTimeS1 As Date = #1/1/2000#, DateTimeS2 As Date = #1/1/2000#, DateTimeS3 As Date = #1/1/2000#, DateTimeS4 As Date = #1/1/2000#
    Public DateTimeS6 As Date = #1/1/2000#, DateTimeS7 As Date = #1/1/2000#, DateTimeS8 As Date = #1/1/2000#
    Public DateTimeZugeteilt As Date = #1/1/2000#, DateTimeUebermittelt As Date = #1/1/2000#

    Public Overrides Function ToString() As String
        ' The field order follows the Einheiten layout in EDokuClass, with S3 and S4 ahead of S1
        ' and S2, and S6 last after AGT. Reordering here would shift fields for every reader of
        ' that layout.
        Return Name & Delimiter2 & Staerke & Delimiter2 & Abschnitt & Delimiter2 & FMS & Delimiter2 & Info & Delimiter2 & Km & Delimiter2 & XDate(DateTimeS3) & Delimiter2 & XDate(DateTimeS4) & Delimiter2 _
            & XDate(DateTimeS1) & Delimiter2 & XDate(DateTimeS2) & Delimiter2 & XDate(DateTimeS7) & Delimiter2 & XDate(DateTimeS8) & Delimiter2 & XDate(DateTimeZugeteilt) & Delimiter2 _
            & XDate(DateTimeUebermittelt) & Delimiter2 & AGT & Delimiter2 & XDate(DateTimeS6)
    End Function
End Class
