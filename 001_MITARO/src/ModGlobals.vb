Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Every member here is shared, program-wide state or a helper. The field initializers, including
''' EigeneID, EigeneSID and edTempImage, run once when the module is first used, and their starting
''' values are fixed from then on.
''' </summary>
Module ModGlobals

    ''' <summary>
    ''' One shared Random instance serves ZufallText and Encrypt, so successive calls continue a
    ''' single sequence instead of each seeding its own generator.
    ''' </summary>
    Public Globalrandom As New Random
    ''' <summary>
    ''' Handed as the Proxy to each web client that GeoCodev3 creates.
    ''' </summary>
    Public HTTPProxy As Net.IWebProxy

    Public StartTime As Date
    Public LastDataReceived As Date

    Public AppVendor As String = "MITARO"                                ' Der Herausgeber
    Public AppName As String = "MITARO"                                  ' Die App.
    ''' <summary>
    ''' Ends in a backslash so that file names can be appended directly.
    ''' </summary>
    Public WorkDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\MITARO\"

    Public HTTPProxyAddr As String = ""                     ' Proxy-Server ('192.168.1.7, Port = 3128)
    Public HTTPProxyPort As Integer = 0                     ' Port, normalerweise 80
    Public HTTPProxyUser As String = ""                     ' Benutzer für Proxy-Server-Auth
    Public HTTPProxyPass As String = ""                     ' Pass für Proxy-Server-Auth
    Public HTTPProxyDomain As String = ""
    Public AutoUpdate As Integer = 1                        ' Flag: Automatisches Online-Suchen und Updaten (1)

    Public URLEinsatzStichworte As String = "" ' URL zum Abruf der Liste der Einsatzstichworte
    Public URLFahrzeuge As String = ""         ' URL zum Abruf der Liste der Funkrufnamen der Fahrzeuge
    Public URLFMS As String = ""               ' URL zum Abruf der Liste der Fahrzeugkopplung'
    Public URLFzg As String = ""               ' URL zum Abruf der Liste der Fahrzeugdaten'
    Public URLFunktionen As String = ""        ' URL zum Abruf der Liste der Funktionen'
    Public URLMaterial As String = ""          ' URL zum Abrug der Liste des Materials'
    Public URLMeldungen As String = ""         ' URL zum Abrug der Liste der Meldungen'
    Public URLObjekte As String = ""           ' URL zum Abruf der Liste der potenziellen Objekte'
    Public URLOrte As String = ""              ' URL zum Abruf der Liste der Orte'
    Public URLOrtsliste As String = ""         ' URL zum Abruf der Liste der Orte und Strassen'
    Public URLPersonal As String = ""          ' URL zum Abrug der Liste des Personals'
    Public URLConfig As String = ""            ' URL zum Abruf der Konfiguration - nur ein kleiner Text, der über das EXE-Verzeichnis (Config.xml) herausgegeben wird
    Public FilenamePersonal As String = "Personal.txt"   ' Dateiname der lokalen Personallogfile

    Public DownloadConfig As Integer = 0                   ' Flag: 1=Config-XML soll runtergeladen und ausgelesen werden
    Public DownloadConfigRequired As Boolean = False        ' Flag: WTT-Datei soll runtergeladen und ausgelesen werden (Server sendet Antwort TT1)

    Public NeverDownloadTiles As Boolean = False

    Public TouchMode As Integer = 0 '' Flag, ob im Touchmodus - kein Kartendrehen per Drag

    'Infos zu Wetter
    Public WetterAktuell As New WeatherClass
    Public WetterInterval As Integer = 15     ' Wetterlogs speichern im Minutenabstand

    Public StatusZuEDoku As Integer = 0

    'Einstellungen für Exportmodus am TN
    Public ChatUserName As String = ""

    'FzgClassn
    Public Fzg(200) As FahrzeugClass 'Objekte von Eiheiten und Fahrzeugen

    Public FMScoll As New Collection 'Alle FMS-Fahrzeugdeklarationen, ermöglicht auch Auswahl via 'Name' (AutoCollection)
    Public AuftrColl As New Collection 'Aufträge

    Public FMSchanged As Integer = 0
    ''' <summary>
    ''' 01.01.2000 serves as the "not yet set" date here and in the other edChanged and ED fields.
    ''' XDate(Date) turns any value in the year 2000 into an empty string.
    ''' </summary>
    Public edChangedEliste As Date = CDate("01.01.2000 00:00:00")
    Public edChangedZeichnen As Date = CDate("01.01.2000 00:00:00")
    Public edChangedAbschn As Integer = 0
    Public edChangedMeldungen As Integer = 0
    Public edChangedFzg As Integer = 0
    Public edChangedFzgAuftr As Integer = 0
    Public edChangedPersEinh As Integer = 0
    Public edChangedPersEinhP As String = ""
    Public edChangedPersEinhF As String = ""
    Public edChangedTELeliste As Integer = 0
    Public edChangedTELfzg As Integer = 0
    Public edEinsatzImportModus As Integer = 0
    Public edEinsatzImportZeitstempel As Date = CDate("01.01.2000 00:00:00")

    Public MailServerAvailable As Integer = 0 ' Flag: Mail-Server vorhanden

    Public AF(9) As FahrzeugClass      'AlarmAF/Auftragseinheiten
    Public ASText(1000) As String   ' Sortiertes Array der bearbeiten Auftragseinheiten


    Public FME(1000) As FMEClass                 ' FME'n
    Public DemoMode As Integer = 0         ' Flag für Demomodus
    Public LizenzKey As String = ""        ' Lizenzschlüssel
    Public DemoRunTime As Integer = 30     ' Laufzeit des Demomodus
    Public Lic As New LicenseClass           ' Lizenz-Info

#Region "Einh"

    Public IconNamensTyp As Integer = 0    ' 0: Icon-Namen mit Fahrzeug-Klartext, 3: Mit FMS-Nr

    ''' <summary>
    ''' NameFMS compares the second character of this identifier with a vehicle identifier's second
    ''' character and leaves out the region part when they match. It only does so when this string
    ''' has at least five characters.
    ''' </summary>
    Public EigeneKennung As String = "67000000"
    Public EigeneKennungStart As String = ""
    Public EigenerName As String = ""

    'Orte und Funkrufnamen
    Public Orte(200) As OrtClass
    Public OrteStr() As OrtStrClass = {}              ' ohne geladene Straßenliste leer: die Schleifen lesen jeden Eintrag
    Public ObjektInfo(200) As ObjektInfoClass

    Public EinsatzTempZiel As New PointF(0, 0)        ' Ziel-GK. des aktuellen Einsatzobjekts, falls noch nicht in Liste
    Public EinsatzTempZielPrecision As Integer = 0    ' Genauigkeit der Koordinaten des Zieles

#End Region 'Einheiten

#Region "Konfiguration"
    Public FileNameConfig As String = "dravaZa.cfg"
    Public FileNameConfig2 As String = "dravaZa_2.cfg"
    Public FileNameConfigFULL As String = ""

    Public SonderAlarm(3) As FMEClass

    'Aktueller Einsatz
    Public EinsatzAkt As New EinsatzClass
    Public EinsatzAlt As New EinsatzClass

    Public EinsatzMaxAlter As Integer = 7200   ' in sek, normalerweise 7200 sek (2std)

    'Status-Farben und -Texte
    Public Statusfarbe() As Color = {Color.Red, Color.LightSkyBlue, Color.LimeGreen, Color.Yellow, Color.OrangeRed, Color.Orange, Color.Gray, Color.Violet, Color.Plum, Color.Orange, Color.White, Color.LightSteelBlue, Color.PaleGreen, Color.White, Color.White, Color.White}
    Public StatusKlartext() As String = {"Notruf", "Einsatzbereit Funk", "Einsatzbereit Wache", "Einsatz übernommen", "Am Einsatzort", "Sprechwunsch", "Nicht einsatzbereit", "Patient aufgenommen", "Am Zielort", "Fremdanmeldung", "Kein Status", "Zugeteilt", "Übermittelt", "", "", ""}

    ' Fahrzeug-Typ-Farben:
    Public FarbeFeuer As Color = Color.Red
    Public FarbeTH As Color = Color.FromArgb(40, 40, 255)
    Public FarbeSonstige As Color = Color.Cyan

    Public TestMode As Integer = 0

    'Kartendarstellung
    Public KarteSource As Integer = 1 ' Standard: 1=OpenStreetMap
    Public KarteTyp As String = "h"
    Public KarteZoom As String = "17"
    Public KarteGoogle As Integer = 0
    Public MapSource(20) As MapSourceClass   ' Liste der Online-Karten-Services
    Public OverlaySource(50) As MapSourceClass   ' Liste der Online-Karten-Overlays
    Public KartePosShowAll As Integer = 0 ' Flag: alle Fahrzeug- und FME-Positionsmeldungen zeigen, unabhängig vom Zeitstempel
    Public KartePosMinDate As Date = CDate("01.01.2015")  ' ältestes Datum, ab dem Fahrzeug- und FME-Positionsmeldungen angezeigt werden (siehe KarteMaxAge)
    ''' <summary>
    ''' 8,640,000 equals 100 × 86,400, the number of seconds in the 100 days named in the comment.
    ''' </summary>
    Public KartePosMaxAge As Integer = 8640000 ' 100 Tage

    ' PPS / Alarmierungen
    Public ComDefaultTimeout As Integer = 12                           ' Standard-Timeout für Alarmierungs- und Kartenindikator-Aktualisierung

#End Region 'Konfiguration

    ' GPS
    Public ATComPortUse As String = ""
    Public ATComPortCfg As String = ""
    Public GPSComPort As String = ""
    Public GPSComPortBak As String = ""
    Public GPSPortSpeed As Integer = 4800
    Public GPSComError As Boolean = False
    Public GPSUDPPort As Integer = 0
    Public Server1Port As Integer = 0
    Public Server1Adr As String = ""
    Public Server2Port As Integer = 0
    Public Server2Adr As String = ""

    Public ServerUID As String = ""
    Public StartServer1Port As Integer = 0
    Public StartServer1Adr As String = ""
    Public StartServer2Port As Integer = 0
    Public StartServer2Adr As String = ""
    Public StartUserName As String = ""
    Public StartPasswort As String = ""
    Public StartServerKey As String = "YOUR_AAF_SERVER_KEY"

    Public DisconnectCount As Integer = 0                  'reconnect-Zähler, z.Z. Maximalanzahl 10
    Public ConnectedServer As Integer = 0                  ' Flag welcher Server Verbindung hat (1 od 2)

    Public ZeitLetzteAkt As Date
    Public ZeitLetzteAutoObjektAnz As Date

#Region "Font- und Bildgrößen Fullscreen"

    Public FzgOffset As Integer = 0

    Public FontSizeRuecktAus As Single = 28
    Public FontSizeAF As Single = 44
    Public FontSizeStichwort As Single = 54
    Public FontSizeOrt As Single = 48
    Public FontSizeStrasse As Single = 48
    Public FontSizeText As Single = 44
    Public FontSizeObjInfo As Single = 28
    Public FontSizeAlarmiert As Single = 18
    Public FontSizeAS As Single = 28
    Public FontSizeFzg As Single = 18
    Public FontSizeLetzter As Single = 24
    Public FontSizeTermin As Single = 20

#End Region 'Font- und Bildgrößen Fullscreen

#Region "Bilder"

    Public ImageEigen As Bitmap
    Public ImageF As Bitmap
    Public ImageL1 As Bitmap
    Public ImageL2 As Bitmap
    Public ImageZiel As Bitmap

    Public ImageLfile As String = ""
    Public ImageFfile As String = ""
    Public ImageL1file As String = ""
    Public ImageL2file As String = ""

    Public ImageObj(100) As Bitmap
    Public ImageObjFile(100) As String

    Public ImageZielFile As String = ""
    Public ImageHfile As String = ""

#End Region 'Bilder

#Region "Globale Globals"

    Public IdleKey As String = ""

    ''' <summary>
    ''' Records are split on Delimiter and subfields on Delimiter2. DelimX replaces both in free
    ''' text with DelimiterR and Delimiter2R, so text passed through it adds no extra split points.
    ''' </summary>
    Public Delimiter As Char = "|"
    Public Delimiter2 As Char = ChrW(30)   '30
    Public DelimiterCR As Char = ChrW(31)  ' Ascii 31
    Public DelimiterR As Char = "/"        'Sollte Delim in Text vorhanden sein
    Public Delimiter2R As Char = "2"       'Sollte Delim2 in Text vorhanden sein

    Public DragDropID As Integer = -1
    Public DragDropActive As Boolean = False
    Public DragRufname As String = ""

    Public ImgCache As String = "ImgCache"           ' Name des CacheVerzeichnisses für TetraIcons  im AppData-Verzeichnis (Work)
    Public IconDir As String = "Icons\"           ' Verzeichnis für die Icons für Posmeldungen-Zeichnungen
    Public emIconDir As String = "Icons_EM\"    ' Verzeichnis für die Icons für Einsatzmittel

    ''' <summary>
    ''' X holds the longitude and Y the latitude, which matches GeoCodev3 writing Y before X into
    ''' the bounds parameter.
    ''' </summary>
    Public HeimatPosition As New PointF(9.1845, 50.2036)

#End Region 'Globale Globals

#Region "Custom Images"

    ' Cache, Datei und Verzeichnis für individuelle Einsatzkarten-Fahrzeugsymbole

    Public CustomImageIndexFile As String = ""
    Public CustomImageDir As String = ""
#End Region 'Custom Images

#Region "Weitere Konfigurationsoptionen ..."

    Public UMTSKarteOffline As Integer = 0                  '1 = OnlineKarte nicht wählbar
    ' Normalerweise online


    Public InternetWaehlen As Integer = 1                  ' 0 = kein Autowählen via RAS,
    ' 1 = autom. Internet wählen bei Keine Verbindung
    Public AnAlleSendenAus As Integer = 0                   ' 0 (Standard): Symbol Nachricht an Alle senden wird mit angezeigt,
    ' 1: Nachricht an Alle senden ist nicht anwählbar

    ' Wenn gesetzt, wird die Karte gemäß den Cfg.-Vorgaben gezeichnet, immer unabhängig vom Netzwerk
    Public StartZoom As Integer = 0                ' -1 oder 0 = nicht gesetzt (abhängig vom Netzwerk und Karte),
    ' 1...x = fester Zoomwert, maximaler Wert abhängig von Maximalwert, z.B. 19, entspricht Streetview-Maßstab
    Public StartKarte As String = ""               ' h,r,s,t,w,c,f
    Public StartCenterFzg As Integer = -1          ' -1 (Standard) = keine Fzg-Kennung, 1...999 = Kennung, deren Fenster bei Anzeige immer zentriert sein soll
    Public StartCenterZiel As Integer = -1         ' -1 (Standard) = kein fixes Einsatzziel, 0..200 = Einsatzzielfixierung und Direktnavigation für dieses erste Fzg

    Public Tlp1Row0 As Integer = 100
    Public Tlp1Row2 As Integer = 48

    Public AutoZeigeObjektInfo As Integer = 0  ' 1 = Bei Auftrag automatisch MultiObjektInfo zeigen

    Public TimerUpdateStatus As Boolean = False

    Public GoogleLatIDs As String = ""

#End Region 'Weitere Konfigurationsoptionen ...'


#Region "EDoku"

    Public TCdev As New List(Of TETRAgeraetClass)         'Liste der Terminals im Netz
    Public TCcall As New List(Of TCcallClass)             'Liste der Calls in der Zentrale
    Public TC As TCfeature = TCfeature.None
    Public TETRAcontrolNBX As Integer = 0      ' AT-Control für NBX

    Public TETRAmode As Integer = 0

    'TETRA-Rohdaten, eingelesen von Teminals
    Public EDAkt As New EDokuClass              ' Aktuelle Meldung, soll vom Handbuch gefüllt und dann hier markiert werden

    Public EinsatzColl As New Collection                              'Offene Einsätze als Einsatz-EDokus (Eid, Edokuklasse)
    ''' <summary>
    ''' UpdateTimestamp and CheckTimestamp operate on keyed collections like this one, holding one
    ''' EDokuTimestampClass per EID key.
    ''' </summary>
    Public edChangedEinsColl As New Collection                        ' Einsatz-EDokus, deren Daten sich geändert haben (Eid, timestamp), werden immer nachträglich erst an die EinsatzColl angefügt, also nur Update, kein Datenempfang von Servern
    Public edChangedEinhColl As New Collection                        ' Timestamps, wenn Einheinten-Zeitstempel im Eliste sich geändert haben, aber noch nicht in eine EinsatzEDoku übertragen wurden
    Public edChangedPersColl As New Collection                        ' Einheit neu bei Pers Geändert
    Public edChangedAuftrColl As New Collection                       ' Auftrag neu bei Pers Geändert
    Public edChangedMeldColl As New Collection                        ' Meldung neu bei Pers Geändert
    Public edChangedPatColl As New Collection                         ' Patient neu bei Pers Geändert

    Public EDVorgabenAbschnitt(9) As String 'Wichtig für Export der Abschnittstexte
    Public EDUpdatesZuSenden As String = ""

    ''' <summary>
    ''' Combines the computer name, the Windows user name, the SID parts from ComputerSID and the
    ''' board serial, then condenses them with GetHash into six characters. A part that cannot be
    ''' read contributes an empty string. ChatClientName compares client IDs against this value to
    ''' recognise the own station.
    ''' </summary>
    Public EigeneID As String = GetHash(My.Computer.Name & Environment.UserName & ComputerSID() & GetMotherboardSerialNumber, 6)
    Public EigeneSID As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
    Public EDEigeneFkt As String = ""
    Public EDEigenesZeichen As String = ""

    Public EDokuStart As Integer = 0                        'Flag: eDoku-Server auch starten? 0 = nein (nur auf eigenes Einsatzchen festnageln)

    Public EDLastDataReceived As Date
    Public EDLastDataSent As Date
    Public EDtempZeit As Date
    Public EDZeitUebernommen As Date

    Public EDServer1Adr As String = ""
    Public EDServer1Port As Integer = 0
    Public EDServer2Adr As String = ""
    Public EDServer2Port As Integer = 0
    Public EDStartServer1Adr As String = ""
    Public EDStartServer1Port As Integer = 0
    Public EDStartServer2Adr As String = ""
    Public EDStartServer2Port As Integer = 0
    Public EDStartUserName As String = "FWUSER"
    Public EDStartPasswort As String = "YOUR_PASSWORD"
    Public EDStartServerKey As String = "YOUR_ED_SERVER_KEY"
    Public DefaultKey As String = "YOUR_DEFAULT_KEY"

    Public EDDisconnectCount As Integer = 0                  'reconnect-Zähler, z.Z. Maximalanzahl 10
    Public EDLastChatSent As Date = CDate("01.01.2000")
    Public EDEinsatzNeu As Integer = 0                      ' Flag: Neuer Einsatz angelegen, noch nicht committed 

    ''' <summary>
    ''' Holds 501 slots, indices 0 to 500. EListeNr finds an entry by EID or hands out the lowest
    ''' empty slot.
    ''' </summary>
    Public EListe(500) As EDokuListeClass
    Public GruppenListe As New List(Of EDokuGruppenListeClass)                ' Gruppenliste
    Public ChatClientListe As New List(Of EDokuChatClientListeClass)  ' Liste der Absender in Sitzung

    Public EDListeChanged As Integer = 1                    ' Flag: Einsatzliste wurde verändert, muss neu gezeichnet werden
    Public MaxAlterEBeginn As Integer = 2400                ' maximales Alter des Einsatzes beim Handbuchstart (in Minuten)
    Public MaxalterEEnde As Integer = 240                    ' maximales Alter nach Einsatzende (abgeschlossen), bis zu dem noch auf neuen Einsatz geprüft wird
    Public edServerKey As String = "YOUR_ED_SERVER_KEY"
    Public AAFServerKey As String = "YOUR_AAF_SERVER_KEY"

    Public EDUserName As String = "FWUSER"
    Public EDPasswort As String = "YOUR_PASSWORD"
    Public EDDruckTitel As String = "Einsatzbericht"
    Public EDDruckName As String = "Löschzug Musterstadt"
    Public EDDruckAdresse As String = "Musterstraße 1 - 12345 Musterstadt - 01234/567890"
    Public AdrWache As String = "Musterstraße 3, 12345 Musterstadt"
    Public ImageLogoFile As String = "Logo.gif"
    Public GoogleMapsKey As String = "YOUR_GOOGLE_MAPS_KEY"
    Public GoogleGeoCodeAPIKey As String = "YOUR_GOOGLE_GEOCODE_API_KEY"
    Public GeoCodeURL As String = "https://maps.googleapis.com/maps/api/geocode/xml"   ' Geocoder (XML)
    Public WetterURL As String = "https://api.openweathermap.org/data/2.5/weather"     ' aktuelles Wetter (openweathermap.org)
    Public WetterAPIKey As String = "YOUR_OPENWEATHERMAP_KEY"
    Public MapBoxKey As String = "YOUR_MAPBOX_KEY"

    Public EDtempStrOrt As String = ""                        ' temp Speicher des Ortes beim Handbucheintrag (vor der Namensfindung)

    Public EDMeldungSound As String = ""                     ' Sound-Datei bei Meldungseingang
    Public EDTerminSound As String = ""                      ' Sound-Datei bei Terminmeldung
    Public EDKMPflicht As Integer = 1                        ' Flag ob Kurzmeldeprefix vorhanden sein muss
    Public EDEinsatzNrPflicht As Integer = 1                 ' Flag ob Einsatznr, Typ, ORt und Stich vorhanden sein müssen
    Public EDMaxENrVal As String = ""                         ' alphanumerischer Zuhbehör für 2-char-Einsatznummern (1...9,0,A...Z)
    Public EDMaxENrText As String = ""                        ' Erste verfügbare / nächste 2-char-Einsatznummer
    Public EDMaxENrZeit As Date = CDate("01.01.2000 00:00:00")       ' Zeitpunkt , wann MaxENr zuletzt geändert wurde (all +31 tage)
    Public EDAutoEinsatzNr As String = ""                     ' Automatisch der nächste EinsatzNr, TT3 aktuell und übernehmen
    Public EDAutoEinsatzNrNaechste As String = ""
    Public EDMaxAutoENrVal As String = ""                     ' alphanumerischer Zubehör für 2-char-Einsatznummern (1...9,0,A...Z)
    Public EDMaxAutoENrFull As String = ""                    ' Volle automatische Einsatznummer fpür alle einsatzabhänigfen Meldungen
    Public EDMaxAutoENrText As String = ""                    ' Erste verfügbare / nächste 2-char-Einsatznummer (2-char-Kurzform)

    Public CSVsep As String = ";"                            ' Sep für CSV-Datei

#End Region 'EDoku

    'Eigene Fz-Übersichten, parallel zu den normalen automatischen Übersichten kann der Benutzer beliebige eigene in der Cfg hinzufügen, die hier definiert sind

    Public NameFzgUebersicht1 As String = "Übersicht 1"
    Public NameFzgUebersicht2 As String = "Übersicht 2"
    Public NameFzgUebersicht3 As String = "Übersicht 3"
    Public NameFzgUebersicht4 As String = "Übersicht 4"
    Public NameFzgUebersicht5 As String = "Übersicht 5"

    ' Abschnitte
    Public edFarbeAbschn(9) As Color
    Public edFarbeAbschn0 As Color = Color.White
    Public edFarbeAbschn1 As Color = Color.Orange
    Public edFarbeAbschn2 As Color = Color.LightBlue
    Public edFarbeAbschn3 As Color = Color.LavenderBlush
    Public edFarbeAbschn4 As Color = Color.FromArgb(240, 240, 30)
    Public edFarbeAbschn5 As Color = Color.FromArgb(10, 255, 10)
    Public edFarbeAbschn6 As Color = Color.White
    Public edFarbeAbschn7 As Color = Color.White
    Public edFarbeAbschn8 As Color = Color.White
    Public edFarbeAbschn9 As Color = Color.White

    ' Pat. Kategorien
    Public edFarbePatKat() As Color = {Color.White, Color.Lime, Color.Yellow, Color.Red, Color.Black, Color.Blue}
    Public edFarbeTextPatKat() As Color = {Color.Black, Color.Black, Color.Black, Color.Black, Color.White, Color.White}
    Public edPatKat() As String = {"Unverletzt", "Leicht", "Mittel", "Schwer", "Exitus", "ohne Üb."}

    ''' <summary>
    ''' PersFktFuehrung, PersFktFarbe and PersFktFarbeDef search these slots linearly by Name and
    ''' skip empty ones.
    ''' </summary>
    Public edPersFunkt(50) As EDokuFunktionClass
    Public edVorgabenFunktionen As String = "GF;EF;ZF;MA;EL;KBI;KBM;SBI" ' Vorgabe der Funktionen für Anmeldung
    Public edVorgabenMeldungsTyp As String = "Lage;Info;Auftrag;Frage"
    Public edVorgabenSenderEmpf As String = "LeitSt;EinsatzL"

    'Exportmodus: Einsatzberichtdruck
    Public FontSizeDruckHaupt As Single = 26
    Public FontSizeDruckGr As Single = 18
    Public FontSizeDruckMi As Single = 14
    Public FontSizeDruckKl As Single = 10

    Public DruckKarteTyp As String = "r"
    Public DruckKarteZoom As String = "17"
    Public DruckKarteMaxZoomOrte As String = ""         ' die Liste der Orte, bei denen der Zoom um 1 erhöht wird
    Public DruckErweitert As Integer = 0               ' Flag: erweiterter Ausdruck mit Zeitstempel und Einsatzfortschritt, falls 0: normaler Ausdruck

    ' AutoFunktionen
    Public edAutoFktListe(20) As String
    Public edAutoFktSetzen As Integer = 0

    'FullscreenDarstellung
    Public edTempImage As Image = My.Resources.Pin_rot   'Tempimage für Drag and Drop, z.Z. nur Image-Objekt
    Public edTempImageFile As String = ""
    Public edTempObj As String = ""     ' bei Drag&Drop Konkreter Object-Text wird hier übertragen
    Public edTempImageScale As Integer = 100 ' bei Drag&Drop Skalierungswert
    Public edTempImageRotate As Integer = 0 ' bei Drag&Drop Dreh
    Public edTELImageScale As Integer = 100 ' bei Drag&Drop Skalierungswert TEL
    Public edTELImageRotate As Integer = 0 ' bei Drag&Drop Dreh TEL
    Public edTELImageDropEID As String = ""

    Public edTELObj As String = ""     ' bei Drag&Drop TEl Konkreter ELem
    Public edTELTZName As String = ""
    Public edTELTZBemerkung As String = ""
    Public edTELMeldungErzeugen As Integer = 0
    Public edTELAbgeschlossseneAusblenden As Boolean = False

    'Icons und Images
    Public iconListEinh As New ImageList   'Einheitenliste
    Public iconListEinhSmall As New ImageList
    Public edToDrawColl As New Collection               ' Collection der Fahrzeuge auf der Karte anzuzeigen
    Public edEinhFMSColl As New Collection              ' Collection der Fahrzeugkopplungen auf der Karte anzuzeigen
    Public edZeichnenColl As New List(Of ZeichnenClass) ' Collection der Meldungen und Zeichnungen auf der Karte anzuzeigen

    ''' <summary>
    ''' Holds 17 images, indices 0 to 16. ImageScale selects entry n when it is given a file name of
    ''' the form "$n".
    ''' </summary>
    Public TELTZimg(16) As Image

#Region "Temp-Bereich"

    'Temp-Bereich
    Public edAuftraegeTerminFaellig As Boolean = False     ' Flag: ist Auftrag mit akt. Termin "Faellig" vorhanden? 

    ' Zwischenspeicher für die temp Patientenkats. beim Anzeigen im Auftragsbereich
    Public edPatAnzUnverl As Integer = 0
    Public edPatAnzLeicht As Integer = 0
    Public edPatAnzMittel As Integer = 0
    Public edPatAnzSchwer As Integer = 0
    Public edPatAnzEx As Integer = 0
    Public edPatAnzOÜ As Integer = 0

#End Region 'Temp-Bereich

    Public edMaxAlter As Integer = 0                        ' Maximales Alter für evt. letzte Einsätze,

    Public MapLastSaveFile As String = ""                     'Worauf lezte Karte gespeichert wurde

    ' Eigene Farben
    Public ClrBackDef As Color = Color.MidnightBlue
    Public ClrTextDef As Color = Color.White
    Public ClrTextSel As Color = Color.MidnightBlue
    Public ClrBtnDef As Color = Color.RoyalBlue
    Public ClrBtnMouseOVer As Color = Color.CornflowerBlue
    Public ClrBtnMouseDown As Color = Color.MediumBlue

    Public ClrBtnSel As Color = Color.AliceBlue

#Region "Allgemeine Funktionen"

    ''' <summary>
    ''' Condenses S into L characters from the fixed alphabet. Characters are dealt round-robin into
    ''' L buckets. Each addition adds the character code, the bucket index, L and the padded length,
    ''' then reduces the sum modulo the alphabet length. Each bucket becomes one output character,
    ''' so equal inputs always give equal results.
    ''' </summary>
    Public Function GetHash(ByVal S As String, ByVal L As Integer) As String
        Dim ListZahlen As String = "Wa8b9ocFdjkl4mn6rAiVstZuvw7xyzAhUB0gpGHTTI1JKqLMfENO3PQDR2SeCXYZ"
        Dim Zahl(L) As Integer, Ind As Integer
        Dim sHash As String = ""
        If S.Length = 0 Then S = "0000000000000000000"
        If L < 1 Then L = 4
        ' Doubling runs at most L+1 times, which is enough because each pass doubles the length.
        ' For example, "x" with L=6 becomes "xx", then "xxxx", then "xxxxxxxx", and stops growing
        ' at 8.
        For c As Integer = 0 To (L)
            If S.Length < L Then S = S & S
        Next
        For c = 0 To S.Length - 1
            Ind = c Mod L
            ' For "abc" with L=2, bucket 0 receives 97+0+2+3 for "a" and 99+0+2+3 for "c", and
            ' bucket 1 receives 98+1+2+3 for "b". Including S.Length makes equal leading
            ' characters hash differently for inputs of different lengths.
            Zahl(Ind) += Asc(S.Substring(c, 1)) + Ind + L + S.Length
            Zahl(Ind) = Zahl(Ind) Mod ListZahlen.Length
        Next
        For c = 0 To L - 1
            sHash += ListZahlen.Substring(Zahl(c), 1)
        Next
        Return sHash
    End Function

    ''' <summary>
    ''' Uses the same bucket scheme as GetHash but draws output characters from locWerte. A locWerte
    ''' shorter than two characters falls back to the sixteen hex digits, so L=8 then yields an
    ''' eight-character hex-style string.
    ''' </summary>
    Public Function GetHash2(ByVal S As String, ByVal L As Integer, ByVal locWerte As String) As String
        Dim ListZahlen As String = locWerte
        If locWerte.Length < 2 Then ListZahlen = "0123456789ABCDEF"
        Dim Zahl(L) As Integer, Ind As Integer
        Dim sHash As String = ""
        If S.Length = 0 Then S = "0000000000000000000"
        If L < 1 Then L = 4
        For c As Integer = 0 To (L)
            If S.Length < L Then S = S & S
        Next
        For c = 0 To S.Length - 1
            Ind = c Mod L
            Zahl(Ind) += Asc(S.Substring(c, 1)) + Ind + L + S.Length
            Zahl(Ind) = Zahl(Ind) Mod ListZahlen.Length
        Next
        For c = 0 To L - 1
            sHash += ListZahlen.Substring(Zahl(c), 1)
        Next
        Return sHash
    End Function

    ''' <summary>
    ''' Queries WMI Win32_BaseBoard and returns the SerialNumber of the first board found. Any
    ''' failure, such as missing WMI or a null property value, is swallowed and gives an empty
    ''' string, so callers must accept "".
    ''' </summary>
    Public Function GetMotherboardSerialNumber() As String
        Dim objMOS As System.Management.ManagementObjectSearcher, objMOC As System.Management.ManagementObjectCollection, objMO As System.Management.ManagementObject
        Try
            objMOS = New System.Management.ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BaseBoard")
            objMOC = objMOS.Get()
            For Each objMO In objMOC
                Return objMO.Properties("SerialNumber").Value.ToString
            Next
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Joins every dash-separated part of the current user's SID except the last one, without
    ''' separators. For example, S-1-5-21-111-222-333-1001 yields "S1521111222333". Errors leave the
    ''' result empty.
    ''' </summary>
    Public Function ComputerSID() As String
        Dim SID As String = ""
        Try
        Dim A As String() = Split(System.Security.Principal.WindowsIdentity.GetCurrent.User.Value.ToString, "-")
        For i As Integer = LBound(A) To UBound(A) - 1
            SID &= A(i)
        Next
        Catch ex As Exception
        End Try
        Return SID
    End Function

    ''' <summary>
    ''' Searches FMScoll in insertion order and returns the icon path of the first entry whose FMS
    ''' matches, or "" when none does. Each item is cast to FahrzeugClass by the For Each.
    ''' </summary>
    Public Function FzgTZFile(ByVal FMSKenn As String) As String
        For Each einh As FahrzeugClass In FMScoll
            If einh.FMS = FMSKenn Then Return einh.IconTZfile
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Reads the file on every call. On any failure, such as a missing path or unreadable image, it
    ''' returns the built-in FzgFW resource. Image.FromFile keeps the file open for as long as the
    ''' returned image lives.
    ''' </summary>
    Public Function FzgTZBitmap(ByVal TZfile As String) As Bitmap
        Try
            Return Image.FromFile(TZfile)
        Catch ex As Exception
            Return My.Resources.FzgFW
        End Try
    End Function

    ''' <summary>
    ''' Scans Fzg from index 0 and stops at the first empty slot, so vehicles must be stored
    ''' contiguously from the start of the array. An unknown identifier comes back unchanged, so
    ''' callers always get something to display.
    ''' </summary>
    Public Function FzgName(ByVal FMSKenn As String) As String
        For i As Integer = LBound(Fzg) To UBound(Fzg)
            If Fzg(i) Is Nothing Then Exit For
            If Fzg(i).FMS = FMSKenn Then Return Fzg(i).Name
        Next
        Return FMSKenn
    End Function

    ''' <summary>
    ''' Uses the same contiguous scan as FzgName but returns the Funkrufname, falling back to the
    ''' identifier itself.
    ''' </summary>
    Public Function FzgFunkrufName(ByVal FMSKenn As String) As String
        For i As Integer = LBound(Fzg) To UBound(Fzg)
            If Fzg(i) Is Nothing Then Exit For
            If Fzg(i).FMS = FMSKenn Then Return Fzg(i).Funkrufname
        Next
        Return FMSKenn
    End Function

    ''' <summary>
    ''' Reverse lookup. Within each slot a match on Funkrufname is checked before a match on Name,
    ''' and the first matching slot wins. Slots without an FMS value never match, and "" means
    ''' nothing was found.
    ''' </summary>
    Public Function FzgKennungAusFunkrufName(ByVal Funkrufname As String) As String
        For i As Integer = LBound(Fzg) To UBound(Fzg)
            If Fzg(i) Is Nothing Then Exit For
            If Fzg(i).Funkrufname = Funkrufname And Fzg(i).FMS IsNot Nothing Then Return Fzg(i).FMS
            If Fzg(i).Name = Funkrufname And Fzg(i).FMS IsNot Nothing Then Return Fzg(i).FMS
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same matching rules as FzgKennungAusFunkrufName but walks FMScoll in insertion
    ''' order instead of the Fzg array.
    ''' </summary>
    Public Function FzgKennungAusFunkrufNameColl(ByVal Funkrufname As String) As String
        For Each einh As FahrzeugClass In FMScoll
            If einh.Funkrufname = Funkrufname And einh.FMS IsNot Nothing Then Return einh.FMS
            If einh.Name = Funkrufname And einh.FMS IsNot Nothing Then Return einh.FMS
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns the index of the entry with this EID, otherwise the lowest empty slot, so the result
    ''' doubles as the insert position. For example, with slots 0 and 2 filled and neither matching,
    ''' the result is 1. The result is -1 only when nothing matches and all 501 slots are in use.
    ''' </summary>
    Public Function EListeNr(ByVal EIDx As String) As Integer
        Dim frei As Integer = -1
        For i As Integer = LBound(EListe) To UBound(EListe)
            If Not EListe(i) Is Nothing Then
                If EListe(i).EID = EIDx Then Return i
            Else
                If frei < 0 Then frei = i
            End If
        Next
        Return frei
    End Function

    ''' <summary>
    ''' Returns the zero-based field Ind of S split on Delim. It returns "" when S is Nothing, when
    ''' Ind is past the last field, or when Delim does not occur at all, so even field 0 of a
    ''' one-field string is "". For example, GetElem("a|b|c", 1, "|") returns "b".
    ''' </summary>
    Public Function GetElem(ByVal S As String, ByVal Ind As Integer, ByVal Delim As String) As String
        If S Is Nothing Then Return ""
        If S.Contains(Delim) = False Then Return ""
        Dim A() As String = Split(S, Delim)
        If UBound(A) < Ind Then Return ""
        Return A(Ind)
    End Function

#End Region 'Allgemeine Funktionen

#Region "Text-Funktionen"

    ''' <summary>
    ''' Encodes text for a URL query. "%" is replaced first so that escapes added later are not
    ''' encoded again. "+" is encoded before spaces become "+", so a literal plus survives. German
    ''' umlauts and ß become UTF-8 escapes, and "°" becomes "+", that is, a space. For example,
    ''' "Hauptstr. 5, Ort" becomes "Hauptstr.+5%2C+Ort".
    ''' </summary>
    Public Function FixURL(ByVal S As String) As String
        S = Replace(S, "%", "%25")
        S = Replace(S, "ß", "%C3%9F")
        S = Replace(S, "ä", "%C3%A4")
        S = Replace(S, "ö", "%C3%B6")
        S = Replace(S, "ü", "%C3%BC")
        S = Replace(S, "Ä", "%C3%84")
        S = Replace(S, "Ö", "%C3%96")
        S = Replace(S, "Ü", "%C3%9C")
        S = Replace(S, "+", "%2B")
        S = Replace(S, ",", "%2C")
        S = Replace(S, " ", "+")
        S = Replace(S, ":", "%3A")
        S = Replace(S, "/", "%2F")
        S = Replace(S, "#", "%23")
        S = Replace(S, "&", "%26")
        S = Replace(S, "<", "%3C")
        S = Replace(S, "=", "%3D")
        S = Replace(S, ">", "%3E")
        S = Replace(S, "?", "%3F")
        S = Replace(S, "@", "%40")
        S = Replace(S, "[", "%5B")
        S = Replace(S, "]", "%5D")
        S = Replace(S, "°", "+")
        S = Replace(S, Chr(34), "%22")
        Return S
    End Function

    ''' <summary>
    ''' Nothing gives "". Otherwise every Delimiter becomes DelimiterR and every Delimiter2 becomes
    ''' Delimiter2R, so the result can be embedded in a delimited record.
    ''' </summary>
    Public Function DelimX(ByVal Txt As String) As String
        If Txt Is Nothing Then Return ""
        Return Txt.Replace(Delimiter, DelimiterR).Replace(Delimiter2, Delimiter2R)
    End Function

    ''' <summary>
    ''' Random.Next excludes its upper bound, so the index runs from 0 to Length-3. The result is
    ''' one character drawn from the first 61 entries of the 63-character pool.
    ''' </summary>
    Public Function ZufallText() As String
        Dim ListZeichen As String = "0123456789abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ."
        Dim zZahl As Integer = Globalrandom.Next(0, ListZeichen.Length - 2)
        Return ListZeichen.Substring(zZahl, 1)
    End Function

    ''' <summary>
    ''' Draws Anz characters, each exactly as in the parameterless overload. An Anz below 1 returns
    ''' an empty string.
    ''' </summary>
    Public Function ZufallText(ByVal Anz As Integer) As String
        If Anz < 1 Then Return ""
        Dim ListZeichen As String = "0123456789abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ."
        Dim ret As String = ""
        For i As Integer = 1 To Anz
            Dim zZahl As Integer = Globalrandom.Next(0, ListZeichen.Length - 2)
            ret &= ListZeichen.Substring(zZahl, 1)
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Appends one line per call, with CR+LF pairs removed so an entry stays on one line; a lone CR
    ''' or LF is kept. The default name is relative, so it resolves against the current working
    ''' directory. I/O errors are discarded, but T must not be Nothing because the Replace runs
    ''' before the Try.
    ''' </summary>
    Public Sub XLogWrite(ByVal T As String, Optional ByVal Filename As String = "")
        If Filename = "" Then Filename = "Log.mitaro"
        T = T.Replace(vbCrLf, "")
        Try
            Dim LStream As New System.IO.StreamWriter(Filename, True, System.Text.Encoding.Default)
            LStream.WriteLine(T)
            LStream.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends to Error.log in the working directory. The timestamp pattern yyyy.dd.MM puts the day
    ''' before the month. Write failures are ignored.
    ''' </summary>
    Public Sub ErrLogWrite(ByVal T As String)
        Dim EStream As System.IO.StreamWriter
        Dim errDatei As String = "Error.log"
        Try
            EStream = New System.IO.StreamWriter(errDatei, True, System.Text.Encoding.Default)
            EStream.WriteLine(Now.ToString("yyyy.dd.MM HH:mm:ss") & " - " & T)
            EStream.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Blocks for roughly TenMS × 10 ms while pumping the message loop between 10 ms slices, so the
    ''' window keeps repainting. Clicks, timers and other handlers can therefore run inside the
    ''' wait, including ones that call Sleep again.
    ''' </summary>
    Public Sub Sleep(ByVal TenMS As Integer)
        My.Application.DoEvents()
        For i As Integer = 1 To TenMS
            System.Threading.Thread.Sleep(10)
            My.Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Lowers Opacity from 0.95 to 0 in twenty steps of about 40 ms each, roughly 0.8 seconds in
    ''' all. It then hides the form and sets Opacity back up so the next Show appears opaque.
    ''' </summary>
    Public Sub FadeOut(ByRef Frm As Form)
        For t As Integer = 19 To 0 Step -1
            Frm.Opacity = t * 5 / 100
            Sleep(4)
        Next
        Frm.Visible = False
        Frm.Opacity = 100
    End Sub

    ''' <summary>
    ''' A new PrinterSettings starts on the system default printer. A failure leaves the name empty,
    ''' and a name starting with "No " is also treated as no printer.
    ''' </summary>
    Public Function DefaultPrinterName() As String
        Dim S As String = ""
        Dim ps As New System.Drawing.Printing.PrinterSettings
        Try
            S = ps.PrinterName
        Catch ex As Exception
        Finally
            ps = Nothing
        End Try
        If S.StartsWith("No ") Then S = ""
        Return S
    End Function

    ''' <summary>
    ''' Calls the Google geocoding XML endpoint for AddrNach. The bounds are a box of ±0.6 in
    ''' latitude (Y) and ±0.7 in longitude (X) around BndCenter. For example, the centre (9.1845,
    ''' 50.2036) gives about 49.6036,8.4845|50.8036,9.8845. The method returns the response body or
    ''' a string beginning with "ERR:".
    ''' </summary>
    Public Function GeoCodev3(ByVal AddrNach As String, ByVal BndCenter As PointF) As String
        ' URL zu aktueller Karte aktuellen Zoom aufbauen

        Dim Bnds As String = "&bounds=" & Format(BndCenter.Y - 0.6F, "").Replace(",", ".") & "," & Format(BndCenter.X - 0.7F, "").Replace(",", ".") & "|" & Format(BndCenter.Y + 0.6F, "").Replace(",", ".") & "," & Format(BndCenter.X + 0.7F, "").Replace(",", ".")
        ' A centre of exactly (0,0) drops the bounds parameter entirely. Before that, Format with
        ' an empty pattern gives the culture's general number form, and replacing "," with "."
        ' keeps the decimal point under comma-decimal cultures.
        If BndCenter.X = 0 And BndCenter.Y = 0 Then Bnds = ""
        Dim GeoURL As String = GeoCodeURL & "?address=" & FixURL(AddrNach) & "&region=de&sensor=false" & Bnds & "&key=" & GoogleGeoCodeAPIKey
        Dim Buffer As String = "ERR: Keine Daten"
        ' The first attempt uses a 2-second timeout and a single retry uses 3 seconds. Only the
        ' retry's exception is reported, as "ERR: " followed by the full exception text.
        Try
            Dim webClient As New CGWebClient() With {.Timeout = 2000, .Proxy = HTTPProxy, .Encoding = System.Text.Encoding.UTF8}
            webClient.Headers.Add("Accept-Language: de-de,en-us;q=0.7,en;q=0.3")
            Buffer = webClient.DownloadString(GeoURL)
            webClient.Dispose()
        Catch e1 As Exception
            Try
                Dim webClient As New CGWebClient() With {.Timeout = 3000, .Proxy = HTTPProxy, .Encoding = System.Text.Encoding.UTF8}
                webClient.Headers.Add("Accept-Language: de-de,en-us;q=0.7,en;q=0.3")
                Buffer = webClient.DownloadString(GeoURL)
                webClient.Dispose()
            Catch e2 As Exception
                Return "ERR: " & e2.ToString
            End Try
        End Try
        Return Buffer
    End Function

    ''' <summary>
    ''' Makes the same request with the same 2 s and 3 s attempts as the other overload, but with
    ''' explicit corners: LL first and RR second, each written as Y,X.
    ''' </summary>
    Public Function GeoCodev3(ByVal AddrNach As String, ByVal LL As PointF, ByVal RR As PointF) As String
        ' URL zu aktueller Karte aktuellen Zoom aufbauen
        Dim Bnds As String = "&bounds=" & Format(LL.Y, "").Replace(",", ".") & "," & Format(LL.X, "").Replace(",", ".") & "|" & Format(RR.Y, "").Replace(",", ".") & "," & Format(RR.X, "").Replace(",", ".")  ' "18.62,47.06|19.04,47.30"
        Dim GeoURL As String = GeoCodeURL & "?address=" & FixURL(AddrNach) & "&region=de&sensor=false" & Bnds & "&key=" & GoogleGeoCodeAPIKey
        Dim Buffer As String = "ERR: Keine Daten"
        Try
            Dim webClient As New CGWebClient() With {.Timeout = 2000, .Proxy = HTTPProxy, .Encoding = System.Text.Encoding.UTF8}
            webClient.Headers.Add("Accept-Language: de-de,en-us;q=0.7,en;q=0.3")
            Buffer = webClient.DownloadString(GeoURL)
            webClient.Dispose()
        Catch e1 As Exception
            Try
                Dim webClient As New CGWebClient() With {.Timeout = 3000, .Proxy = HTTPProxy, .Encoding = System.Text.Encoding.UTF8}
                webClient.Headers.Add("Accept-Language: de-de,en-us;q=0.7,en;q=0.3")
                Buffer = webClient.DownloadString(GeoURL)
                webClient.Dispose()
            Catch e2 As Exception
                Return "ERR: " & e2.ToString
            End Try
        End Try
        Return Buffer
    End Function

    ''' <summary>
    ''' Ordering for sorts. Non-empty strings come first in CompareTo order, then empty strings,
    ''' then Nothing. For example, {"", Nothing, "b", "a"} sorts to "a", "b", "", Nothing. CompareTo
    ''' is culture-sensitive.
    ''' </summary>
    Public Function CompareSpecial(ByVal x As String, ByVal y As String) As Integer
        If x Is Nothing Then
            If y Is Nothing Then
                ' If x is null and y is null, they're 
                ' equal.  
                Return 0
            Else
                ' If x is null and y is not null, y 
                ' is greater.  
                Return 1
            End If
        Else
            ' If x is not null... 
            If y Is Nothing Then
                ' ...and y is null, x is greater.
                Return -1
            ElseIf x.Length = 0 And y.Length > 0 Then
                Return 1
            ElseIf y.Length = 0 And x.Length > 0 Then
                Return -1
            Else
                ' ...and y is not null, compare the strings.
                Return x.CompareTo(y)
            End If
        End If
    End Function

    ''' <summary>
    ''' Formats an 8-character identifier. The first character picks an organisation abbreviation
    ''' and the second a region abbreviation, which is dropped when it equals EigeneKennung's second
    ''' character. The remaining six characters follow in pairs. With EigeneKennung "67000000",
    ''' "67123456" gives "FW 12-34-56" and "62123456" gives "FW BW 12-34-56". Any other length is
    ''' returned unchanged.
    ''' </summary>
    Public Function NameFMS(ByVal FMSk As String) As String
        If FMSk.Length = 8 Then
            Dim LBL As String = FMSk.Substring(0, 1)
            Dim Bz As String = FMSk.Substring(1, 1)
            Dim LN As String = ""
            Select Case LBL
                Case "1" : LN = "POL"
                Case "2" : LN = "BP"
                Case "3" : LN = "BKA"
                Case "4" : LN = "KAT"
                Case "5" : LN = "ZOLL"
                Case "6" : LN = "FW"
                Case "7" : LN = "THW"
                Case "8" : LN = "ASB"
                Case "9" : LN = "RK"
                Case "A" : LN = "JUH"
                Case "B" : LN = "MHD"
                Case "C" : LN = "DLRG"
                Case "D" : LN = "RD"
                Case "E" : LN = "ZVS"
            End Select
            If Not EigeneKennung.Length < 5 Then
                If Bz = EigeneKennung.Substring(1, 1) Then
                    Bz = ""
                End If
            End If
            Select Case Bz
                Case "1" : LN &= " D"
                Case "2" : LN &= " BW"
                Case "3" : LN &= " BY"
                Case "4" : LN &= " BE"
                Case "5" : LN &= " HB"
                Case "6" : LN &= " HH"
                Case "7" : LN &= " HE"
                Case "8" : LN &= " NS"
                Case "9" : LN &= " NRW"
                Case "A" : LN &= " SN"
                Case "B" : LN &= " SH"
                Case "C" : LN &= " SL"
                Case "D" : LN &= " BY"
                Case "E"
                    ' For region characters E and F the third character decides. A value below 5,
                    ' including a non-digit, which Val reads as 0, selects the first abbreviation,
                    ' otherwise the second.
                    If Val(FMSk.Substring(2, 1)) < 5 Then
                        LN &= " MV"
                    Else
                        LN &= " SA"
                    End If
                Case "F"
                    If Val(FMSk.Substring(2, 1)) < 5 Then
                        LN &= " BB"
                    Else
                        LN &= " TH"
                    End If
            End Select
            LN &= " " & FMSk.Substring(2, 2) & "-" & FMSk.Substring(4, 2) & "-" & FMSk.Substring(6, 2)
            Return LN
        Else
            Return FMSk
        End If
    End Function

    ''' <summary>
    ''' Reads Objekte.txt from the working directory and keeps only rows with at least seven
    ''' semicolon fields. Field 0 is latitude, field 1 longitude, field 3 a type code and field 4 a
    ''' street text. A row qualifies when its type is "H" or its street text contains "ydrant" and
    ''' it lies within MaxEntf by GISClass.Entfernung. The nearest ones, at most 16, are
    ''' concatenated in ascending distance. Any exception ends the scan and returns what has been
    ''' built so far.
    ''' </summary>
    Public Function MSVEObjekte(ByVal Nord As Double, ByVal Ost As Double, ByVal MaxEntf As Single) As String
        Dim Antw As String = ""
        Dim ZNr As Integer = 0
        Dim S As String
        Dim WertY As Double, WertX As Double
        Dim NBZ As String, Strasse As String

        Dim FStream As StreamReader
        Dim ObjektDatei As String = "Objekte.txt"

        Dim zEntf As Double

        Dim Hydranten As New SortedList
        Try
            If My.Computer.FileSystem.FileExists(ObjektDatei) Then
                FStream = New StreamReader(ObjektDatei, System.Text.Encoding.Default)
                Do Until FStream.EndOfStream = True
                    S = FStream.ReadLine
                    If S.Length > 8 And S.Contains(";") Then
                        Dim TList() As String = Split(S, ";")
                        If UBound(TList) > 5 Then
                            WertY = 0 : WertX = 0 : Strasse = ""
                            WertY = Val(TList(0))
                            WertX = Val(TList(1))
                            NBZ = TList(3)
                            Strasse = TList(4)
                            If NBZ = "H" Or Strasse.Contains("ydrant") Then
                                zEntf = GISClass.Entfernung(Nord, Ost, WertY, WertX)
                                If zEntf <= MaxEntf Then
                                    ZNr += 1
                                    Try
                                        ' The key is the distance times 10,000, rounded, so the
                                        ' SortedList orders rows by distance. Two rows with the
                                        ' same rounded key make Add throw, and the swallowed
                                        ' exception keeps only the first. Coordinates are written
                                        ' with five decimals and a dot via en-US formatting.
                                        Hydranten.Add(CInt(zEntf * 10000), "_13,H," & WertY.ToString("0.00000", New Globalization.CultureInfo("en-US")) & "," & WertX.ToString("0.00000", New Globalization.CultureInfo("en-US")))
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        End If
                    End If

                Loop
                ' Capping Ends at 15 limits the loop to indices 0 to 15, at most 16 entries.
                Dim Ends As Integer = Hydranten.Count - 1
                If Ends > 15 Then Ends = 15
                For i As Integer = 0 To Ends
                    Antw &= Hydranten.GetValueList()(i).ToString
                Next
                FStream.Close()
            End If
        Catch ex As Exception
        End Try
        Return Antw
    End Function

#End Region 'Text-Funktionen

#Region "EDoku"


    ''' <summary>
    ''' Returns the Fuehrung value of the first function whose Name matches, or 0 for an unknown
    ''' name.
    ''' </summary>
    Public Function PersFktFuehrung(ByVal FktName As String) As Integer
        For c As Integer = LBound(edPersFunkt) To UBound(edPersFunkt)
            If edPersFunkt(c) Is Nothing = False Then
                If edPersFunkt(c).Name = FktName Then Return edPersFunkt(c).Fuehrung
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Returns the colour of the first matching function, or near-white (250,250,250) when the name
    ''' is unknown.
    ''' </summary>
    Public Function PersFktFarbe(ByVal FktName As String) As Color
        For c As Integer = LBound(edPersFunkt) To UBound(edPersFunkt)
            If edPersFunkt(c) Is Nothing = False Then
                If edPersFunkt(c).Name = FktName Then Return edPersFunkt(c).Farbe
            End If
        Next
        Return Color.FromArgb(250, 250, 250)
    End Function

    ''' <summary>
    ''' Returns the same colour lookup as PersFktFarbe, but an unknown name returns the caller's
    ''' DefaultColor.
    ''' </summary>
    Public Function PersFktFarbeDef(ByVal FktName As String, ByVal DefaultColor As Color) As Color
        For c As Integer = LBound(edPersFunkt) To UBound(edPersFunkt)
            If edPersFunkt(c) Is Nothing = False Then
                If edPersFunkt(c).Name = FktName Then Return edPersFunkt(c).Farbe
            End If
        Next
        Return DefaultColor
    End Function

    ''' <summary>
    ''' An index outside 0 to 5 returns near-white instead of throwing.
    ''' </summary>
    Public Function PatKatFarbe(ByVal KatNr As Integer) As Color
        If KatNr >= LBound(edFarbePatKat) And KatNr <= UBound(edFarbePatKat) Then
            Return edFarbePatKat(KatNr)
        Else
            Return Color.FromArgb(250, 250, 250)
        End If
    End Function

    ''' <summary>
    ''' An index outside 0 to 5 returns black text.
    ''' </summary>
    Public Function PatKatFarbeText(ByVal KatNr As Integer) As Color
        If KatNr >= LBound(edFarbeTextPatKat) And KatNr <= UBound(edFarbeTextPatKat) Then
            Return edFarbeTextPatKat(KatNr)
        Else
            Return Color.Black
        End If
    End Function

    ''' <summary>
    ''' An index outside 0 to 5 returns "Unbekannt".
    ''' </summary>
    Public Function PatKatName(ByVal KatNr As Integer) As String
        If KatNr >= LBound(edPatKat) And KatNr <= UBound(edPatKat) Then
            Return edPatKat(KatNr)
        Else
            Return "Unbekannt"
        End If
    End Function

    ''' <summary>
    ''' Adds the seconds to midnight on 01.01.1970 without any time-zone conversion, so a Unix time
    ''' gives UTC clock time. If the addition fails, the bare epoch is returned.
    ''' </summary>
    Public Function DateFromUnix(ByVal TimeStamp As Integer) As Date
        Try
            Return CDate("01.01.1970 00:00:00").AddSeconds(TimeStamp)
        Catch ex As Exception
        End Try
        Return CDate("01.01.1970 00:00:00")
    End Function

    ''' <summary>
    ''' Takes the text after the first Von and cuts it before the last Bis in that remainder. For
    ''' example, "a[b]c]d" with "[" and "]" gives "b]c". Without Von, S comes back whole; without
    ''' Bis, everything after Von is returned.
    ''' </summary>
    Public Function Xtract(ByVal S As String, ByVal Von As String, ByVal Bis As String) As String
        If S.Contains(Von) Then
            Dim zInd As Integer = InStr(S, Von)
            S = S.Substring(zInd + Len(Von) - 1)
            If S.Contains(Bis) Then
                zInd = InStrRev(S, Bis)
                S = S.Substring(0, zInd - 1)
            End If
            Return S
        Else
            Return S ' not found
        End If
    End Function

    ''' <summary>
    ''' Uses the first Bis after Von instead of the last, so "a[b]c]d" with "[" and "]" gives "b". A
    ''' missing Von returns S unchanged.
    ''' </summary>
    Public Function XtractFirst(ByVal S As String, ByVal Von As String, ByVal Bis As String) As String
        If S.Contains(Von) Then
            Dim zInd As Integer = InStr(S, Von)
            S = S.Substring(zInd + Len(Von) - 1)
            If S.Contains(Bis) Then
                zInd = InStr(S, Bis)
                S = S.Substring(0, zInd - 1)
            End If
            Return S
        Else
            Return S ' not found
        End If
    End Function

    ''' <summary>
    ''' Behaves like XtractFirst, except that a missing Von returns "" instead of S, which lets
    ''' callers tell "not found" from a hit.
    ''' </summary>
    Public Function XtractFirstLeer(ByVal S As String, ByVal Von As String, ByVal Bis As String) As String
        If S.Contains(Von) Then
            Dim zInd As Integer = InStr(S, Von)
            S = S.Substring(zInd + Len(Von) - 1)
            If S.Contains(Bis) Then
                zInd = InStr(S, Bis)
                S = S.Substring(0, zInd - 1)
            End If
            Return S
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Cuts at whichever of Bis and Bis2 occurs first after Von. For example, "k=12;x,y" with "k=",
    ''' ";" and "," gives "12". A missing Von returns "".
    ''' </summary>
    Public Function XtractFirstLeer2(ByVal S As String, ByVal Von As String, ByVal Bis As String, ByVal Bis2 As String) As String
        If S.Contains(Von) Then
            Dim zInd As Integer = InStr(S, Von)
            S = S.Substring(zInd + Len(Von) - 1)
            ' 999999999 marks "terminator not found". S is only shortened when at least one
            ' terminator was located.
            Dim zInd2 As Integer = 999999999
            Dim zInd3 As Integer = 999999999
            If S.Contains(Bis) Then
                zInd2 = InStr(S, Bis)
            End If
            If S.Contains(Bis2) Then
                zInd3 = InStr(S, Bis2)
            End If
            Dim zRef As Integer = zInd2
            If zInd3 < zInd2 Then zRef = zInd3
            If zRef < 999999999 Then S = S.Substring(0, zRef - 1)

            Return S
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Converts UTM input to an MGRS-style reference. zone needs at least three characters, such as
    ''' "32U". ew and nw need at least seven characters whose first two are the 100 km digits; both
    ''' must be numeric or CInt throws. For example, zone "32U", ew "0512345" and nw "5543210" give
    ''' "32UNA1234543210".
    ''' </summary>
    Public Function utm2mgr(ByVal zone As String, ByVal ew As String, ByVal nw As String) As String
        If zone.Length < 3 Or ew.Length < 7 Or nw.Length < 7 Then Return ""
        Dim lz As String = zone.Substring(0, 2)
        Dim lzl As String = zone.Substring(2, 1)
        Dim lew As Integer = CInt(ew.Substring(0, 2))
        Dim lnw As Integer = CInt(nw.Substring(0, 2))
        Dim lewx As String = ew.Substring(2, 5)
        Dim lnwx As String = nw.Substring(2, 5)
        Dim row1 As String = "ABCDEFGHJKLMNPQRSTUVWXYZ"
        Dim row2 As String = "ABCDEFGHJKLMNPQRSTUV"
        Dim ew2, nw2 As Integer
        Select Case CInt(lz) Mod 3
            Case 1 : ew2 = lew - 1
            Case 2 : ew2 = lew + 7
            Case 0 : ew2 = lew + 15
        End Select
        Dim start2 As Integer
        ' Odd zones start the row letters at index 0 and even zones at index 5.
        Select Case CInt(lz) Mod 2
            Case 1 : start2 = 0
            Case Else : start2 = 5
        End Select
        Dim tmp As Integer = lnw
        ' Reduces the 100 km northing digits modulo 20. In the example, 55 becomes 15; 5+15 = 20
        ' wraps to 0, "A".
        While (tmp - 20 >= 0)
            tmp -= 20
        End While
        start2 += tmp
        If start2 > 19 Then start2 -= 20
        nw2 = start2
        Return zone & row1.Substring(ew2, 1) & row2.Substring(nw2, 1) & lewx & lnwx
    End Function

    ''' <summary>
    ''' Converts back: raster is zone plus two letters, such as "32UNA", and the result is (easting,
    ''' northing). Any other raster length or an empty ew2 or nw2 returns (0,0). "32UNA" with
    ''' "12345" and "43210" gives (512345, 5543210).
    ''' </summary>
    Public Function mgr2utm(ByVal raster As String, ByVal ew2 As String, ByVal nw2 As String) As PointF
        If raster.Length <> 5 Or ew2 = "" Or nw2 = "" Then Return New PointF(0, 0)
        Dim row1 As String = "STUVWXYZ"
        Dim row2 As String = "ABCDEFGH"
        Dim row3 As String = "JKLMNPQR"
        Dim start2 As String = "FGHJKLMNPQRSTUVABCDE"
        Dim row4 As String = "ABCDEFGHJKLMNPQRSTUV"
        Dim tmp1 As Integer = 0
        Dim tmp2 As Integer = 0
        Dim zone As String = raster.Substring(0, 3)
        Dim z1, z2 As String
        z1 = raster.Substring(3, 1)
        z2 = raster.Substring(4, 1)
        ' Zone modulo 3 picks one of three 8-letter column sets, and the letter's position plus 1
        ' is the 100 km easting digit. In the example, "N" in the third set gives 5.
        Select Case CInt(Val(raster.Substring(0, 2)) Mod 3)
            Case 0 : tmp1 = row1.IndexOf(z1) + 1
            Case 1 : tmp1 = row2.IndexOf(z1) + 1
            Case 2 : tmp1 = row3.IndexOf(z1) + 1
        End Select
        Dim ew As String = tmp1.ToString("00") & ew2
        Select Case CInt(Val(raster.Substring(0, 2)) Mod 2)
            Case 0 : tmp2 = start2.IndexOf(z2)
            Case Else : tmp2 = row4.IndexOf(z2)
        End Select
        ' The band letter adds 20, that is 2,000 km of northing, one or more times so the 0–19 row
        ' value lands in the band's range. In the example, band U adds 20 for R and 20 for T,
        ' turning 15 into 55.
        Select Case raster.Substring(2, 1)
            Case Is >= "N"
                If raster.Substring(2, 1) = "Q" And tmp2 < 10 Then tmp2 += 20
                If raster.Substring(2, 1) >= "R" Then tmp2 += 20
                If raster.Substring(2, 1) = "S" And tmp2 < 30 Then tmp2 += 20
                If raster.Substring(2, 1) >= "T" Then tmp2 += 20
                If raster.Substring(2, 1) = "U" And tmp2 < 50 Then tmp2 += 20
            Case Else
                If raster.Substring(2, 1) = "C" And tmp2 < 10 Then tmp2 += 20
                If raster.Substring(2, 1) >= "D" Then tmp2 += 20
                If raster.Substring(2, 1) = "F" And tmp2 < 30 Then tmp2 += 20
                If raster.Substring(2, 1) >= "G" Then tmp2 += 20
                If raster.Substring(2, 1) = "H" And tmp2 < 50 Then tmp2 += 20
                If raster.Substring(2, 1) >= "J" Then tmp2 += 20
                If raster.Substring(2, 1) = "K" And tmp2 < 70 Then tmp2 += 20
                If raster.Substring(2, 1) >= "L" Then tmp2 += 20
        End Select
        Dim nw As String = tmp2.ToString("00") & nw2
        ' The concatenated digit strings are converted to Single, with easting in X and northing
        ' in Y.
        Return New PointF(CSng(ew), CSng(nw))
    End Function

    ''' <summary>
    ''' Same as the three-argument overload with no rotation.
    ''' </summary>
    Public Function ImageScale(ByVal SrcPic As Bitmap, ByVal Scale As Integer) As Image
        Return ImageScale(SrcPic, Scale, 0)
    End Function

    ''' <summary>
    ''' Scale is a percentage, and values below 1 mean 100. Only exactly 90, 180 or 270 rotate; any
    ''' other value leaves the image unrotated. A 64×48 source at 150 becomes a 96×72 bitmap with
    ''' the picture drawn into 95×71. A missing source returns the LeerKachel resource. The caller
    ''' owns the new bitmap.
    ''' </summary>
    Public Function ImageScale(ByVal SrcPic As Bitmap, ByVal Scale As Integer, ByVal Rotate As Integer) As Image
        If Scale < 1 Then Scale = 100
        Dim rot As System.Drawing.RotateFlipType = RotateFlipType.RotateNoneFlipNone
        If Rotate = 90 Then rot = RotateFlipType.Rotate90FlipNone
        If Rotate = 180 Then rot = RotateFlipType.Rotate180FlipNone
        If Rotate = 270 Then rot = RotateFlipType.Rotate270FlipNone

        If SrcPic IsNot Nothing Then
            ' Assigning the Double product to an Integer rounds half to even. For example, a width
            ' of 25 at 50% gives 12.
            Dim neuW As Integer = SrcPic.Width * Scale / 100
            Dim neuH As Integer = SrcPic.Height * Scale / 100
            Dim neuBMP As New Bitmap(neuW, neuH)
            Dim graph As Graphics = Graphics.FromImage(neuBMP)
            graph.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            graph.DrawImage(SrcPic, 0, 0, neuW - 1, neuH - 1)
            neuBMP.RotateFlip(rot)
            Return neuBMP
        Else
            Return My.Resources.LeerKachel
        End If
    End Function

    Public Function ImageScale(ByVal SrcFile As String, ByVal Scale As Integer) As Image
        Return ImageScale(SrcFile, Scale, 0)
    End Function

    Public Function ImageScale(ByVal SrcFile As String, ByVal Scale As Integer, ByVal Rotate As Integer) As Image
        ' A name like "$3" selects TELTZimg(3) instead of a file. Out-of-range numbers wrap: "$20"
        ' gives index 0 and "$-1" gives 16.
        If SrcFile.StartsWith("$") Then
            Dim nr As Integer = CInt(Val(SrcFile.Replace("$", "")))
            If nr > UBound(TELTZimg) Then nr = LBound(TELTZimg)
            If nr < LBound(TELTZimg) Then nr = UBound(TELTZimg)
            Return ImageScale(CType(TELTZimg(nr), Bitmap), Scale, Rotate)
        End If
        If Scale < 1 Then Scale = 100
        Dim rot As System.Drawing.RotateFlipType = RotateFlipType.RotateNoneFlipNone
        If Rotate = 90 Then rot = RotateFlipType.Rotate90FlipNone
        If Rotate = 180 Then rot = RotateFlipType.Rotate180FlipNone
        If Rotate = 270 Then rot = RotateFlipType.Rotate270FlipNone

        If My.Computer.FileSystem.FileExists(SrcFile) Then
            ' Copying into a new Bitmap and disposing the loaded image releases the file that
            ' Image.FromFile holds open.
            Dim Bild As Image = Image.FromFile(SrcFile)
            Dim Pic As New Bitmap(Bild)
            Bild.Dispose()
            Dim neuW As Integer = Pic.Width * Scale / 100
            Dim neuH As Integer = Pic.Height * Scale / 100
            Dim neuBMP As New Bitmap(neuW, neuH)
            Dim graph As Graphics = Graphics.FromImage(neuBMP)
            graph.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            graph.DrawImage(Pic, 0, 0, neuW - 1, neuH - 1)
            graph.Dispose()
            neuBMP.RotateFlip(rot)
            Return neuBMP
        Else
            ' When the file is missing, the FzgFW resource is scaled and rotated instead, so the
            ' caller always receives an image.
            Dim Pic As New Bitmap(My.Resources.FzgFW)
            Dim neuW As Integer = Pic.Width * Scale / 100
            Dim neuH As Integer = Pic.Height * Scale / 100
            Dim neuBMP As New Bitmap(neuW, neuH)
            Dim graph As Graphics = Graphics.FromImage(neuBMP)
            graph.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            graph.DrawImage(Pic, 0, 0, neuW - 1, neuH - 1)
            neuBMP.RotateFlip(rot)
            Return neuBMP
        End If
    End Function


    ''' <summary>
    ''' Counts overlapping occurrences, so "aaaa" contains "aa" three times. An empty FullStr or
    ''' SuchStr gives 0.
    ''' </summary>
    Public Function StrCount(ByVal FullStr As String, ByVal SuchStr As String) As Integer
        If FullStr.Length = 0 Or SuchStr.Length = 0 Then Return 0
        Dim RetI As Integer = 0
        For i As Integer = 0 To FullStr.Length - SuchStr.Length
            If FullStr.Substring(i, SuchStr.Length) = SuchStr Then RetI += 1
        Next
        Return RetI
    End Function

    ''' <summary>
    ''' A MultiCount of zero or less returns "".
    ''' </summary>
    Public Function StrMultiply(ByVal S As String, ByVal MultiCount As Integer) As String
        Dim RStr As String = ""
        For i As Integer = 1 To MultiCount
            RStr &= S
        Next
        Return RStr
    End Function

    ''' <summary>
    ''' Handles label prefixes "0: " through "6: ". Replace removes every occurrence of that prefix,
    ''' not just the leading one, so "2: A 2: B" becomes "A B". Prefixes 7 to 9 are left in place.
    ''' </summary>
    Public Function FixAbschnitte(ByVal sText As String) As String
        If sText.StartsWith("0: ") Then
            Return sText.Replace("0: ", "")
        ElseIf sText.StartsWith("1: ") Then
            Return sText.Replace("1: ", "")
        ElseIf sText.StartsWith("2: ") Then
            Return sText.Replace("2: ", "")
        ElseIf sText.StartsWith("3: ") Then
            Return sText.Replace("3: ", "")
        ElseIf sText.StartsWith("4: ") Then
            Return sText.Replace("4: ", "")
        ElseIf sText.StartsWith("5: ") Then
            Return sText.Replace("5: ", "")
        ElseIf sText.StartsWith("6: ") Then
            Return sText.Replace("6: ", "")
        Else
            Return sText
        End If
    End Function

    ''' <summary>
    ''' A position counts as visible when it lies within any screen, allowing 8 pixels beyond the
    ''' left and top edges, as with a maximized window at (-8,-8). Otherwise each out-of-range
    ''' coordinate is snapped to the primary screen's origin independently.
    ''' </summary>
    Public Function SetOnScreen(ByVal Pos As Point) As Point
        Dim isOnScreen As Boolean = False
        For Each sc As Screen In Screen.AllScreens
            If Pos.X >= sc.Bounds.X - 8 And Pos.X < sc.Bounds.X + sc.Bounds.Width Then
                If Pos.Y >= sc.Bounds.Y - 8 And Pos.Y < sc.Bounds.Y + sc.Bounds.Height Then
                    isOnScreen = True
                End If
            End If
        Next
        If isOnScreen Then
            Return Pos
        Else
            If Pos.X < Screen.PrimaryScreen.Bounds.X Or Pos.X >= Screen.PrimaryScreen.Bounds.X + Screen.PrimaryScreen.Bounds.Width Then
                Pos.X = Screen.PrimaryScreen.Bounds.X
            End If
            If Pos.Y < Screen.PrimaryScreen.Bounds.Y Or Pos.Y >= Screen.PrimaryScreen.Bounds.Y + Screen.PrimaryScreen.Bounds.Height Then
                Pos.Y = Screen.PrimaryScreen.Bounds.Y
            End If
            Return Pos
        End If
    End Function

    ''' <summary>
    ''' Stores six decimals as a scaled integer in the base-63 text of IntToString; 9.1845 becomes
    ''' 9184500 before encoding. CInt throws an overflow for magnitudes beyond about 2147.48.
    ''' </summary>
    Public Function DblToString6(ByVal Value As Double) As String
        Return IntToString(CInt(Value * 1000000.0), 1)
    End Function

    Public Function StringToDbl6(ByVal Value As String) As Double
        Return StringToInt(Value) / 1000000.0
    End Function

    ''' <summary>
    ''' Keeps two decimals: 3.14159 is stored as 314 and decodes to 3.14.
    ''' </summary>
    Public Function DblToString2(ByVal Value As Double) As String
        Return IntToString(CInt(Value * 100.0), 1)
    End Function

    Public Function StringToDbl2(ByVal Value As String) As Double
        Return StringToInt(Value) / 100.0
    End Function

    ''' <summary>
    ''' Writes value in base 63 with the least significant digit first, using digits, "-", lowercase
    ''' letters, then uppercase letters. For example, 100 gives 37 ("A") and then 1 ("1"), padded to
    ''' "A1_" for sLen 3.
    ''' </summary>
    Public Function IntToString(ByVal value As Integer, Optional sLen As Integer = 3) As String
        Dim strPool As String = "0123456789-abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim sig As String = ""
        Dim encodingArray() As Char = strPool.ToCharArray()
        Dim returnedString As String = String.Empty
        Dim encoderLength As Integer = encodingArray.Length
        ' A negative value is encoded as its magnitude with a leading "*".
        If value < 0 Then
            value = 0 - value
            sig = "*"
        End If
        Do
            returnedString = returnedString & encodingArray(value Mod encoderLength)
            value = value \ encoderLength
        Loop Until value <= 0
        ' Adds "_" until sLen is reached, at most six times. StringToInt strips these fillers.
        If returnedString.Length < sLen Then returnedString += "_"
        If returnedString.Length < sLen Then returnedString += "_"
        If returnedString.Length < sLen Then returnedString += "_"
        If returnedString.Length < sLen Then returnedString += "_"
        If returnedString.Length < sLen Then returnedString += "_"
        If returnedString.Length < sLen Then returnedString += "_"

        Return sig & returnedString
    End Function

    ''' <summary>
    ''' Inverse of IntToString: each character's pool position is weighted by 63 to the power of its
    ''' place, so "A1_" gives 37 + 1×63 = 100. A character outside the pool counts as -1.
    ''' </summary>
    Public Function StringToInt(ByVal value As String) As Integer
        Dim strPool As String = "0123456789-abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim encoderLength As Integer = strPool.Length
        Dim returnedInt As Integer = 0
        Dim IntCode As Integer = 0
        Dim Sig As Integer = 1
        If value.StartsWith("*") Then
            Sig = -1
            value = value.Substring(1)
        End If
        value = value.Replace("_", "")
        If value.Length = 0 Then Return 0
        For iter As Integer = 0 To Len(value) - 1
            IntCode = InStr(strPool, value.Substring(iter, 1)) - 1
            returnedInt += CInt(Math.Pow(encoderLength, iter) * IntCode)
        Next
        Return returnedInt * Sig
    End Function

    ''' <summary>
    ''' Accepts three forms. A text with ":" and "." is parsed as a full date-time. A text with ":"
    ''' but no "." is taken as a time on the parsed date, falling back to Now on errors. A
    ''' six-character compact code is decoded against the 2000 reference. Anything else, and blank
    ''' input, yields the reference date.
    ''' </summary>
    Public Function XDate(ByVal DateStr As String) As Date
        Dim RefTime As Date = CDate("01.01.2000 00:00:00")
        If DateStr.Trim = "" Then Return RefTime
        If DateStr.Contains(":") Then
            Dim T1 As Date = Now
            Try
                T1 = Date.Parse(DateStr)
            Catch e As Exception
                T1 = Now
            End Try
            If DateStr.Contains(".") Then
                Return T1
            Else
                RefTime = Now
                Try
                    RefTime = CDate(T1.ToString("dd.MM.yyyy") & " " & DateStr)
                Catch e As Exception
                    RefTime = Now
                End Try
                Return RefTime
            End If
        ElseIf DateStr.Length = 6 Then
            ' The first three characters count days and the last three seconds after the
            ' reference. "O5_IS-" decodes to 366 days and 43,200 seconds, noon one year after the
            ' 2000 reference.
            RefTime = RefTime.AddDays(StringToInt(DateStr.Substring(0, 3)))
            Return RefTime.AddSeconds(StringToInt(DateStr.Substring(3, 3)))
        Else
            Return CDate("01.01.2000 00:00:00")
        End If
    End Function

    ''' <summary>
    ''' Works like the one-argument XDate, but parse failures fall back to defaultTag instead of
    ''' Now.
    ''' </summary>
    Public Function XDate(ByVal DateStr As String, ByVal defaultTag As Date) As Date
        Dim RefTime As Date = CDate("01.01.2000 00:00:00")
        If DateStr.Trim = "" Then Return RefTime
        If DateStr.Contains(":") Then
            Dim T1 As Date = defaultTag
            Try
                T1 = Date.Parse(DateStr)
            Catch e As Exception
                T1 = defaultTag
            End Try
            If DateStr.Contains(".") Then
                Return T1
            Else
                RefTime = Now
                Try
                    RefTime = CDate(T1.ToString("dd.MM.yyyy") & " " & DateStr)
                Catch e As Exception
                    RefTime = defaultTag
                End Try
                Return RefTime
            End If
        ElseIf DateStr.Length = 6 Then
            RefTime = RefTime.AddDays(StringToInt(DateStr.Substring(0, 3)))
            Return RefTime.AddSeconds(StringToInt(DateStr.Substring(3, 3)))
        Else
            Return CDate("01.01.2000 00:00:00")
        End If
    End Function

    ''' <summary>
    ''' Encodes a date as three base-63 characters of days and three of seconds of the day since the
    ''' 2000 reference; fractions of a second are dropped. Any date in the year 2000 gives "",
    ''' matching the "unset" use of that year.
    ''' </summary>
    Public Function XDate(ByVal Value As Date) As String
        Dim S As String = ""
        If Value.Year = 2000 Then Return S

        Dim tt As Integer = Value.Subtract(CDate("01.01.2000 00:00:00")).Hours * 3600 + Value.Subtract(CDate("01.01.2000 00:00:00")).Minutes * 60 + Value.Subtract(CDate("01.01.2000 00:00:00")).Seconds
        S = IntToString(Value.Subtract(CDate("01.01.2000 00:00:00")).Days, 3) & IntToString(tt, 3)
        Return S
    End Function

    ''' <summary>
    ''' For display only. Texts containing ":" and unrecognised texts pass through unchanged, and a
    ''' six-character code is decoded and formatted with DateFormat.
    ''' </summary>
    Public Function XDateStr(ByVal DateStr As String, Optional ByVal DateFormat As String = "HH:mm") As String
        Dim RefTime As Date = CDate("01.01.2000 00:00:00")
        If DateStr.Trim = "" Then Return ""
        If DateStr.Contains(":") Then
            Return DateStr
        ElseIf DateStr.Length = 6 Then
            RefTime = RefTime.AddDays(StringToInt(DateStr.Substring(0, 3)))
            Return RefTime.AddSeconds(StringToInt(DateStr.Substring(3, 3))).ToString(DateFormat)
        Else
            Return DateStr
        End If
    End Function

    Public Function XDateStrUTC(ByVal DateStr As String, Optional ByVal DateFormat As String = "HH:mm") As String
        Dim RefTime As Date = CDate("01.01.2000 00:00:00")
        If DateStr.Trim = "" Then Return ""
        If DateStr.Contains(":") Then
            Return DateStr
        ElseIf DateStr.Length = 6 Then
            RefTime = RefTime.AddDays(StringToInt(DateStr.Substring(0, 3)))
            Dim res As Date = RefTime.AddSeconds(StringToInt(DateStr.Substring(3, 3)))
            ' The decoded value has no time-zone kind, so ToUniversalTime treats it as local time
            ' before converting.
            res = res.ToUniversalTime()
            Return res.ToString(DateFormat)
        Else
            Return DateStr
        End If
    End Function

    ''' <summary>
    ''' Sets TS to Now for an existing EID, then removes and re-adds the item, which moves it to the
    ''' end of the collection order. A new EID gets a fresh item whose TS is left as the class
    ''' initializes it.
    ''' </summary>
    Public Sub UpdateTimestamp(ByVal EID As String, ByRef Coll As Collection)
        If Coll.Contains(EID) Then
            Dim temp As EDokuTimestampClass = Coll(EID)
            temp.TS = Now
            Coll.Remove(EID)
            Coll.Add(Item:=temp, Key:=EID)
        Else
            Dim temp As New EDokuTimestampClass
            temp.EID = EID
            Coll.Add(Item:=temp, Key:=EID)
        End If
    End Sub

    ''' <summary>
    ''' True only when the EID is present and its stored TS is at or after RefTime; an unknown EID
    ''' gives False.
    ''' </summary>
    Public Function CheckTimestamp(ByVal EID As String, ByVal Coll As Collection, ByVal RefTime As Date) As Boolean
        Dim Org As Date
        If Coll.Contains(EID) Then
            Org = CType(Coll(EID), EDokuTimestampClass).TS
            If Date.Compare(Org, RefTime) >= 0 Then Return True
        End If
        Return False
    End Function

#End Region 'EDoku

    ''' <summary>
    ''' Tries sizes from MaxFntSize down to 4 in steps of 1 and returns the first font whose
    ''' measured text fits Sze. MaxFntSize is raised to at least 6 first. The caller owns and must
    ''' dispose the returned Font.
    ''' </summary>
    Public Function FontFit(ByRef g As Graphics, ByVal Txt As String, ByVal Sze As SizeF, ByVal MaxFntSize As Single, Optional ByVal FntStyle As FontStyle = FontStyle.Regular) As Font
        If MaxFntSize < 6 Then MaxFntSize = 6
        ' A fractional start keeps its fraction: 12.5 tries 12.5, 11.5, down to 4.5, and then the
        ' 4-point fallback applies.
        For t As Single = MaxFntSize To 4 Step -1
            Dim T1 As New Font(FontFamily.GenericSansSerif, t, FntStyle)
            Dim Req As SizeF = g.MeasureString(Txt, T1)
            If Req.Height <= Sze.Height And Req.Width <= Sze.Width Then Return T1
            T1.Dispose()
        Next
        Return New Font(FontFamily.GenericSansSerif, 4, FntStyle)
    End Function

#Region "Verschlüsselung"

    ''' <summary>
    ''' Returns the MD5 of the file's bytes as 32 lowercase hex characters, or "" when the file does
    ''' not exist. Errors while opening or reading propagate to the caller.
    ''' </summary>
    Public Function getFileMd5(ByVal theFile As String) As String
        Dim retVal As String
        If My.Computer.FileSystem.FileExists(theFile) Then
            Dim x As New MD5CryptoServiceProvider
            Dim fs As New FileStream(theFile, FileMode.Open, FileAccess.Read)

            Dim arrbytHashValue As Byte() = x.ComputeHash(fs)

            fs.Close()
            fs.Dispose()
            retVal = ByteArrayToString(arrbytHashValue)
        Else
            retVal = ""
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Each byte becomes two hex digits, then the whole string is lowercased, so {0x0A, 0xFF} gives
    ''' "0aff".
    ''' </summary>
    Public Function ByteArrayToString(ByVal arrInput As Byte()) As String
        Dim sb As New System.Text.StringBuilder(arrInput.Length * 2)
        For i As Integer = 0 To arrInput.Length - 1
            sb.Append(arrInput(i).ToString("X2"))
        Next
        Return sb.ToString().ToLower
    End Function

    ''' <summary>
    ''' Shifts each character in the range 28 to 125 by the key byte at its position plus a random
    ''' per-call offset, modulo 98. The offset itself becomes the first output character, so Decrypt
    ''' can read it back. An empty Key or Text is returned unchanged.
    ''' </summary>
    Public Function Encrypt(ByVal Text As String, ByVal Key As String) As String
        If Key.Length = 0 Or Text.Length = 0 Then Return Text
        Dim aKey As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(Key)
        Dim Bereich1 As Byte = 28, Bereich2 As Byte = 126
        Dim bBereich As Byte = Bereich2 - Bereich1
        ' The offset is drawn from 28 to 125. For example, "A" (65) with key "B" (66) and offset
        ' 30 gives (37+66+30) Mod 98 + 28 = 63, "?".
        Dim zKey As Integer = Globalrandom.Next(Bereich1, Bereich2)
        Dim Esc As String = Chr(zKey)
        For n As Integer = 0 To Text.Length - 1
            Dim Zeich As Integer = Asc(Text.Substring(n, 1))
            ' Characters below 28, "~" (126) and anything above pass through unchanged, so they
            ' are also returned as-is by Decrypt.
            If Zeich >= Bereich1 And Zeich < Bereich2 Then
                Zeich -= Bereich1
                Esc &= Chr(((Zeich) + aKey(n Mod aKey.Length) + zKey) Mod bBereich + Bereich1)
            Else
                Esc &= Text.Substring(n, 1)
            End If
        Next
        Return Esc
    End Function

    ''' <summary>
    ''' Reads the offset from the first character and removes it, then reverses Encrypt position by
    ''' position with the same Key.
    ''' </summary>
    Public Function Decrypt(ByVal Text As String, ByVal Key As String) As String
        If Key.Length = 0 Or Text.Length = 0 Then Return Text
        Dim aKey As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(Key)
        Dim Bereich1 As Byte = 28, Bereich2 As Byte = 126
        Dim bBereich As Byte = Bereich2 - Bereich1
        Dim zKey As Integer = Asc(Text.Substring(0, 1))
        Text = Text.Substring(1)
        Dim Esc As String = ""
        For n As Integer = 0 To Text.Length - 1
            Dim Zeich As Integer = Asc(Text.Substring(n, 1))
            If Zeich >= Bereich1 And Zeich < Bereich2 Then
                ' Adding 5 × 98 = 490 keeps the value non-negative before Mod, because the
                ' subtracted key byte plus offset can reach 127 + 125 = 252. In the example,
                ' 63-28+490-66-30 = 429, and 429 Mod 98 + 28 = 65, "A".
                Zeich = Zeich - Bereich1 + (5 * bBereich)
                Esc &= Chr(((Zeich) - aKey(n Mod aKey.Length) - zKey) Mod bBereich + Bereich1)
            Else
                Esc &= Text.Substring(n, 1)
            End If
        Next
        Return Esc
    End Function

#End Region 'Verschlüsselung

#Region "EDoku Koll"

    ''' <summary>
    ''' Accepts "ID|Name" or ID and Name joined by Delimiter2, and only their first two parts are
    ''' used. A plain text becomes both ID and Name, and an empty text is ignored.
    ''' </summary>
    Public Sub GruppenListeAdd(ByVal IDName As String)
        If IDName.Length = 0 Then Exit Sub
        If IDName.Contains(Delimiter) Then
            Dim locIDN() As String = Split(IDName, Delimiter)
            GruppenListeAdd(locIDN(0), locIDN(1))
            Exit Sub
        End If

        If IDName.Contains(Delimiter2) Then
            Dim locIDN() As String = Split(IDName, Delimiter2)
            GruppenListeAdd(locIDN(0), locIDN(1))
            Exit Sub
        End If

        GruppenListeAdd(IDName, IDName)
    End Sub

    ''' <summary>
    ''' Updates the name when the ID already exists and otherwise appends, so each ID appears at
    ''' most once. An empty Name falls back to the ID.
    ''' </summary>
    Public Sub GruppenListeAdd(ByVal ID As String, ByVal Name As String)
        If Name = "" Then Name = ID   ' nur ID, Name ist oder muss sein = ID
        Dim locGrp As New EDokuGruppenListeClass(ID, Name)
        If GruppenListe.Count = 0 Then
            GruppenListe.Add(locGrp) : Exit Sub
        End If
        For i As Integer = 0 To GruppenListe.Count - 1
            If GruppenListe(i).ID = ID Then
                GruppenListe(i).Name = Name
                Exit Sub
            End If
        Next
        GruppenListe.Add(locGrp)
    End Sub

    ''' <summary>
    ''' Returns the ID of the first group with this exact name, or "" when there is none.
    ''' </summary>
    Public Function GruppenIDfromName(ByVal Name As String) As String
        If Name = "" Then Return ""
        If GruppenListe.Count = 0 Then Return ""
        For Each locGr As EDokuGruppenListeClass In GruppenListe
            If locGr.Name = Name Then Return locGr.ID
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Only ClID is consulted. The first matching client keeps its entry but gets EID "x", which
    ''' detaches it from any operation.
    ''' </summary>
    Public Sub ChatClientListeRemoveEins(ByVal ClID As String, ByVal ChatUser As String, ByVal EID As String)
        If ChatClientListe.Count = 0 Then Exit Sub
        For i As Integer = 0 To ChatClientListe.Count - 1
            If ChatClientListe(i).ClientID = ClID Then
                ChatClientListe(i).EID = "x"
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Updates ChatUser and EID for a known ClID and otherwise appends, so each ClientID appears
    ''' once.
    ''' </summary>
    Public Sub ChatClientListeAdd(ByVal ClID As String, ByVal ChatUser As String, ByVal EID As String)
        Dim locGrp As New EDokuChatClientListeClass(ClID, ChatUser, EID)
        If ChatClientListe.Count = 0 Then
            ChatClientListe.Add(locGrp) : Exit Sub
        End If
        For i As Integer = 0 To ChatClientListe.Count - 1
            If ChatClientListe(i).ClientID = ClID Then
                ChatClientListe(i).ChatUser = ChatUser
                ChatClientListe(i).EID = EID
                Exit Sub
            End If
        Next
        ChatClientListe.Add(locGrp)
    End Sub

    ''' <summary>
    ''' The own EigeneID maps to ChatUserName. Other IDs use the first matching list entry, and
    ''' unknown IDs are shown as the raw ID.
    ''' </summary>
    Public Function ChatClientName(ByVal ClID As String) As String
        Dim ret As String = ClID
        If EigeneID = ClID Then Return ChatUserName
        If ChatClientListe.Count = 0 Then Return ret
        For Each locGr As EDokuChatClientListeClass In ChatClientListe
            If locGr.ClientID = ClID Then Return locGr.ChatUser
        Next
        Return ret
    End Function

#End Region 'EDoku Koll

    ''' <summary>
    ''' True when every character is one of 0 to 9, so signs and decimal points give False. An empty
    ''' string and Nothing give True because the loop never runs.
    ''' </summary>
    Public Function IsNumber(ByVal S As String) As Boolean
        Try
            Dim Zahlen As String = "0123456789"
            Dim IsNr As Boolean = True
            For i As Integer = 0 To Len(S) - 1
                If Not Zahlen.Contains(S.Substring(i, 1)) Then IsNr = False
            Next
            Return IsNr
        Catch ex As Exception
        End Try
    End Function

    Public Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Fits the RemoteCertificateValidationCallback signature. It returns True only when
        ' validation reported no policy errors, so any name or chain problem makes it return
        ' False.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

End Module
