Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' All members are process-wide shared state: the fields hold configuration and runtime tables that
''' any part of the server reads and writes, and nothing in this module locks them.
''' </summary>
Module ModGlobals

    ''' <summary>
    ''' One shared instance; Encrypt draws each message's random offset character from it.
    ''' </summary>
    Public Globalrandom As New Random
    Public AppVendor As String = "dravaZa"

    Public AppName As String = "dravaZa-Server"

    Public LocalPort As Integer = 12001

    ''' <summary>
    ''' Field separator for delimited records. LogWrite takes the log file name from the first
    ''' field, and DelimX replaces it with DelimiterR so free text cannot add fields.
    ''' </summary>
    Public Delimiter As Char = Chr(&H7C)
    ''' <summary>
    ''' Separates user name from password in the credential strings handled by SplitUserPassword and
    ''' CheckPassword; DelimX replaces it with Delimiter2R.
    ''' </summary>
    Public Delimiter2 As Char = Chr(&H1E)
    Public DelimiterR As Char = Chr(&H2F)
    Public Delimiter2R As Char = Chr(&H32)

    Public LogKey As String = "<LOG_KEY>"
    Public SMTPKey As String = "<SMTP_KEY>"
    ''' <summary>
    ''' When True, LogWrite encrypts each entry with LogKey and uses LogExtension; when False, it
    ''' writes plain text to files ending in .mitaro.
    ''' </summary>
    Public LogEncrypt As Boolean = True
    Public LogExtension As String = ".dravaza"

    ''' <summary>
    ''' Evaluated when the module is initialised. GetHash(ComputerSID(), 4) yields four characters,
    ''' so the ID is the fixed prefix plus a code that stays the same as long as the machine name
    ''' does.
    ''' </summary>
    Public EigeneID As String = "eSRV" & GetHash(ComputerSID(), 4)

    'Schlüssel mit Server und untereinander, wird in einer Einsatzdokumentation zugewiesen
    Public edServerKey As String = "<ED_SERVER_KEY>"

    'Key und Zugangsdaten für dravaZa in der Cloud Server
    Public MasterServerKey As String = "<MASTER_SERVER_KEY>"
    Public MasterServerUserName As String = ""
    Public MasterServerPasswort As String = ""
    Public MasterServerAdr As String = ""
    Public MasterServerPort As Integer = 0

    'Divera-Key und Zugangsdaten für dravaZa in der Cloud Server
    Public TCServerUserName As String = ""
    Public TCServerPasswort As String = ""
    Public TCServerKey As String = ""
    Public TCServerAdr As String = ""
    Public TCServerPort As Integer = 0
    Public TCServerSSL As Boolean = False
    ''' <summary>
    ''' An upper bound of 4 gives five slots, all Nothing until filled elsewhere.
    ''' </summary>
    Public TCgeraet As TETRAgeraetClass() = New TETRAgeraetClass(4) {}

    'Key und Zugangsdaten für eSammlerSSL Server
    Public SSLCLURL As String = ""
    Public SSLCLJWTURL As String = ""
    Public SSLCLJWT As String = ""
    ''' <summary>
    ''' The string is converted to a Date using the current culture. 01.01.2000 serves throughout as
    ''' the "no value" date, and XDate(Date) turns any year-2000 value into an empty string.
    ''' </summary>
    Public SSLCLJWTexp As Date = "01.01.2000 00:00:00"

    'Aufbewahrung von Löschcodes
    Public LoeschCode As String = ""
    Public GeloeschteEinsaetze As String = "$"

    Public AAFServerKey As String = "<AAF_SERVER_KEY>"
    Public AAFUpstreamServerKey As String = "<AAF_UPSTREAM_SERVER_KEY>"
    Public AAFUpstreamUID As String = ""

    ''' <summary>
    ''' Rows 0 to 999 by columns 0 to 3000. PaketNr locates a row by the text in column 0 starting
    ''' with an Einsatz ID, or hands out the first row whose column 0 is Nothing.
    ''' </summary>
    Public Paket(999, 3000) As String
    ''' <summary>
    ''' 1000 slots addressed through EListeNr, which matches on EID or returns the first Nothing
    ''' slot.
    ''' </summary>
    Public EListe(999) As EDokuListeClass
    Public EinsatzListeAktualisiert As Integer = 0
    Public UpdateListViewNeeded As Integer = 0
    Public MaxAlterPaket As Integer = 240
    Public AAFanALLE As Integer = 1

    Public EIDRefColl As New Collection
    ''' <summary>
    ''' Lookup table behind EMtoFMS, EMtoFMS2, EMtoDRAVAZA, EMtoELIONnichtLeer and FMStoEMELION.
    ''' Each scans it in insertion order, and the first matching entry wins.
    ''' </summary>
    Public EMColl As New System.Collections.ObjectModel.Collection(Of EMClass)
    Public DefaultRegEx As String = ".*"

    ''' <summary>
    ''' Read by CheckPassword and GetUser. While the list is empty, CheckPassword grants level 2 to
    ''' any credentials.
    ''' </summary>
    Public UserList As New List(Of EDokuUserClass)

    Public GruppenListe As New List(Of EDokuGruppenListeClass)
    Public ClColl As New List(Of ClientClass)

    Public dictRegEx As New Generic.Dictionary(Of String, String) 'Einsatz, RegEX
    Public dictMailto As New Generic.Dictionary(Of String, String) 'Einsatz, Email
    Public dictMailtoInfo As New Generic.Dictionary(Of String, String) 'Einsatz, Email
    Public dictDiveraAlarm As New Generic.Dictionary(Of String, String) 'Einsatz, EL
    Public MailWaitTime As Integer = 1800
    Public SMTPServer As String = ""
    Public SMTPPort As Integer = 25
    Public SMTPUser As String = ""
    Public SMTPPass As String = ""
    Public SMTPFrom As String = "bitteabsenderkonfigurieren@kein3doma1n.de"
    Public SMTPssl As Boolean = True
    Public MailBetreffInfo As String = ""
    Public MailBetreffBericht As String = ""
    Public AktionFile1 As String = ""
    Public AktionFile2 As String = ""
    Public AktionURL1 As String = ""
    Public AktionURL2 As String = ""

    Public eDokuAutoFile As String = ""
    Public eDokuAutoZeit As Date = "01.01.2000 00:00:00"
    Public eDokuXMLDir As String = ""
    Public EinsatzExportFile As String = ""

    Public XMLAutoLetzterEinsatz As String = ""
    Public HTTPProxy As IWebProxy = WebRequest.DefaultWebProxy
    Public eMonitorURL As String = ""

    Public eMonitorURL2 As String = ""
    Public eMonitorURL3 As String = ""
    Public eMonitorURL4 As String = ""

    Public eMonitorGrPri As String() = New String(4) {"", "", "", "", ""}
    Public eMonitorGrRW As String() = New String(4) {"", "", "", "", ""}
    Public eMonitorGrRO As String() = New String(4) {"", "", "", "", ""}

    Public eMonitor1GrPri As String = ""
    Public eMonitor2GrPri As String = ""
    Public eMonitor3GrPri As String = ""
    Public eMonitor4GrPri As String = ""

    Public eMonitor1GrRW As String = ""
    Public eMonitor2GrRW As String = ""
    Public eMonitor3GrRW As String = ""
    Public eMonitor4GrRW As String = ""

    Public eMonitor1GrRO As String = ""
    Public eMonitor2GrRO As String = ""
    Public eMonitor3GrRO As String = ""
    Public eMonitor4GrRO As String = ""

    Public NBXURL(10) As String
    Public NBXLast(10) As String
    Public NBXLastTS(10) As Date
    Public UBXURL(10) As String

    Public UBXLast(10) As String
    Public UBXLastTS(10) As Date

    Public eDokuXMLFileGrPri As String = ""
    Public eDokuXMLFileGrRW As String = ""
    Public eDokuXMLFileGrRO As String = ""
    Public eDokuAutoFileGrPri As String = ""
    Public eDokuAutoFileGrRW As String = ""
    Public eDokuAutoFileGrRO As String = ""

    Public MasterServerGrPri As String = ""
    Public MasterServerGrRW As String = ""
    Public MasterServerGrRO As String = ""

    Public XMLIntervall As Integer = 61321
    Public XMLIntervallAktiv As Integer = 21123

    Public DemoMode As Integer = 0 'Status der DemoMode aufhebbar
    Public DebugMode As Boolean = False

    Public LizenzKey As String = ""
    Public DemoRunTime As Integer = 30

    Public EndPW As String = ""

    ''' <summary>
    ''' Built at module initialisation from the machine-wide application data folder. It ends with a
    ''' separator so file names can be appended directly.
    ''' </summary>
    Public WorkDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\dravaZa\"
    Public FileNameConfig As String = "Server.cfg"
    Public FileNameConfigFull As String = "Server.cfg"
    Public FileNameFMS As String = "FMS.txt"

    Public FileConfigTime As Date = "01.01.2000 00:00:00"
    Public FileFMSTime As Date = "01.01.2000 00:00:00"

    Public LogDir As String = "Logs"
    ''' <summary>
    ''' A relative path, so AccessLogWrite, ErrLogWrite and DebugLogWrite write below the current
    ''' directory unless it is replaced with an absolute path. It must keep the trailing separator
    ''' because file names are appended to it directly.
    ''' </summary>
    Public LogDirFull As String = "Logs" & System.IO.Path.DirectorySeparatorChar
    Public AccessLogLevel As Integer = 1

    Public ConnectionCount As Integer = 0
    Public SystemShutdown As Boolean = False

    ''' <summary>
    ''' Vehicle status objects keyed by their FMS string. LoadFzgStatus fills it from
    ''' FzgStatus.mitaro and SaveFzgStatus writes it back.
    ''' </summary>
    Public FMScoll As New Collection
    Public ServerPort As Integer = 0
    Public ServerAdr As String = ""

    Public CruPW As String = ""

    Public AAFLocalPort As Integer = 0

    ''' <summary>
    ''' The upper bounds give 201 FME, 11 DME and 21 vehicle slots. Empty slots are Nothing; AddFME
    ''' and GetKennungName skip them.
    ''' </summary>
    Public FME(200) As FMEClass
    Public DME(10) As DMEClass
    Public Fzg(20) As FahrzeugClass

    Public EinsatzAkt As New EinsatzClass()

    Public GPSOffsetL1 As Integer = 2
    Public GPSOffsetL2 As Integer = 1

    Public GPSOffsetB1 As Integer = 24
    Public GPSOffsetB2 As Integer = 23

    Public SendeFMS As Integer = 1
    Public StatusMaxAlter As Integer = 43200
    Public StatusLetzterTimestamp As Date = Now
    Public PosMaxAlter As Integer = 30 * 60

    Public FMSFilterLand As String = "0123456789ABCDEF"
    Public FMSFilterOrg As String = "0123456789ABCDEF"

    Public UpstreamAAFServerAddr As String = ""
    Public UpstreamAAFServerPort As Integer = 0
    Public UpstreamAAFServerMode As Integer = 0
    Public UpstreamAAFServerStatus As Integer = 0 '0 = nicht verbunden, 1 = verbindungsaufbau, 2 = verbunden
    Public UpstreamAAFServerConnectTime As Date = "01.01.2000 00:00:00"

    Public HTTPServerPort As String = ""
    Public HTTPServerPW As String = ""

    Public SSLServerPort As Integer = 0
    Public SSLServerCertFile As String = ""
    Public SSLServerCertPW As String = ""

    Public DiveraAlarmKey As String = ""
    Public SendDiveraAlarm As Integer = 0
    Public GetDiveraAlarm As Integer = 0
    Public GetDiveraData As Integer = 0
    Public DIVERAKey As String = "<DIVERA_KEY>"
    Public DiveraURL As String = "https://www.divera247.com"

    Public FeuerSoftwareKey As String = ""
    Public FeuerSoftwareURL As String = "https://connectapi.feuersoftware.com/interfaces/public/operation"
    Public FSNRMeldung As Integer = 1

    Public SettingLogHTTP As Integer = 0

    ''' <summary>
    ''' Liefert das eindeutige Geräteprofil des Computers.
    ''' </summary>
    Public Function ComputerSID() As String

        ' Concatenates the machine name with itself. Two computers with the same name therefore
        ' produce the same value and the same EigeneID.
        Dim result As String = My.Computer.Name & My.Computer.Name
        Return result

    End Function

    Public StartTime As Date

    ''' <summary>
    ''' Logeinträge schreiben.
    ''' </summary>
    Public Sub LogWrite(ByVal T As String, Optional Verz As String = "")
        Dim FileName As String = "Log.mitaro"
        Dim LogF As System.IO.StreamWriter
        ' An empty folder falls back to Einsätze under the current directory. The folder is
        ' created on demand, and a trailing separator is added so the file name can be appended.
        If Verz = "" Then
            Verz = My.Computer.FileSystem.CurrentDirectory & System.IO.Path.DirectorySeparatorChar & "Einsätze" & System.IO.Path.DirectorySeparatorChar
        End If
        If Verz.EndsWith(System.IO.Path.DirectorySeparatorChar) = False Then
            Verz = Verz & System.IO.Path.DirectorySeparatorChar
        End If
        'Log Verzeichnis überprüfen
        If My.Computer.FileSystem.DirectoryExists(Verz) = False Then
            My.Computer.FileSystem.CreateDirectory(Verz)
        End If
        ' Line breaks are removed only for this split; the entry written below keeps them. The
        ' text before the first Delimiter names the file: an entry starting with field E123 is
        ' appended to E123 plus LogExtension when encryption is on, or to E123.mitaro otherwise.
        Dim Split As String() = T.Replace(vbCrLf, "").Split(Delimiter)
        If LogEncrypt = True Then
            If Split(0) IsNot Nothing Then
                FileName = Split(0) & LogExtension
            Else
                FileName = "Log" & Format(Now, "yyyyMMdd") & LogExtension
            End If
        Else
            If Split(0) IsNot Nothing Then
                FileName = Split(0) & ".mitaro"
            Else
                FileName = "Log" & Format(Now, "yyyyMMdd") & ".mitaro"
            End If
        End If

        Try
            ' Opens in append mode with the system's default ANSI encoding. Any exception, for
            ' example from a first field that is not a valid file name, is swallowed and the entry
            ' is lost without notice.
            LogF = New System.IO.StreamWriter(Verz & FileName, True, System.Text.Encoding.Default)
            If LogEncrypt = True Then
                ' Each line is encrypted separately with its own random offset, so the file is
                ' read back line by line with Decrypt and the same LogKey.
                LogF.WriteLine(Encrypt(T, LogKey))
            Else
                LogF.WriteLine(T)
            End If
            LogF.Close()
        Catch ex As Exception
        End Try


    End Sub

#Region "Debug"

    ''' <summary>
    ''' Netzwerk Datenvekr aufzeichnen.
    ''' </summary>
    Public Sub AccessLogWrite(ByVal xTyp As String, ByVal Text As String, ByVal Username As String, ByVal ClID As String, ByVal IPPort As String)
        ' One file per day, named by yyMMdd, in LogDirFull. Each line joins the timestamp and the
        ' five arguments with semicolons, without escaping semicolons inside the values.
        Dim FileName As String = "Access_" & Now.ToString("yyMMdd") & ".log"
        Dim LogF As System.IO.StreamWriter
        ' Exceptions, including a missing LogDirFull folder, are swallowed, so callers never see
        ' an error from logging.
        Try
            LogF = New System.IO.StreamWriter(LogDirFull & FileName, True, System.Text.Encoding.Default)
            LogF.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & ";" & xTyp & ";" & Text & ";" & Username & ";" & ClID & ";" & IPPort)
            LogF.Close()
            LogF.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Errors aufzeichnen.
    ''' </summary>
    Public Sub ErrLogWrite(ByVal T As String)
        ' Same daily-file pattern as AccessLogWrite, but with a timestamp and a dash in front of
        ' the message text.
        Dim FileName As String = "ErrorSrv_" & Now.ToString("yyMMdd") & ".log"
        Dim LogF As System.IO.StreamWriter
        Try
            LogF = New System.IO.StreamWriter(LogDirFull & FileName, True, System.Text.Encoding.Default)
            LogF.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & T)
            LogF.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Debug Einträge schreiben.
    ''' </summary>
    Public Sub DebugLogWrite(ByVal T As String)
        ' Writes unconditionally; DebugMode is not checked here.
        Dim FileName As String = "Debug_" & Now.ToString("yyMMdd") & ".log"
        Dim LogF As System.IO.StreamWriter
        Try
            LogF = New System.IO.StreamWriter(LogDirFull & FileName, True, System.Text.Encoding.Default)
            LogF.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & T)
            LogF.Close()
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Berechnet die Position einer Einsatz-ID in der Paket Collection aufgrund des ID Strings.
    ''' </summary>
    ''' <returns>Indexnummer oder -1 als Fehler .</returns>
    Public Function PaketNr(ByVal EIDx As String) As Integer

        'index als Long Integer-Nr. berechnen
        Dim PI As Integer = -1
        ' Scans every row. A row matches when column 0 starts with EIDx, so a shorter ID also
        ' matches rows of longer IDs that begin with it. The first Nothing row is remembered as a
        ' fallback. Because the scan continues past empty rows, a match anywhere beats a free row:
        ' with row 0 holding another ID, row 1 empty and row 2 matching, the result is 2; without
        ' row 2 it would be 1. Callers tell a hit from a free row by checking Paket(i, 0), and -1
        ' means every row is taken and none matches.
        For i As Integer = LBound(Paket, 1) To UBound(Paket, 1)
            If Paket(i, 0) IsNot Nothing Then
                If Paket(i, 0).StartsWith(EIDx) Then
                    Return i
                End If
            Else
                If PI < 0 Then PI = i
            End If
        Next i

        Return PI
    End Function

    Function EListeNr(ByVal EIDx As String) As Integer

        'index als Long Integer-Nr. berechnen
        Dim PI As Integer = -1
        ' Same scheme as PaketNr, but with an exact comparison on EID. It returns the matching
        ' index, else the first Nothing slot, else -1 when all 1000 slots hold other IDs.
        For i = LBound(EListe, 1) To UBound(EListe, 1)
            If EListe(i) IsNot Nothing Then
                If EListe(i).EID = EIDx Then

                    Return i
                End If
            Else
                If PI < 0 Then PI = i

            End If
        Next

        Return PI

    End Function

    ''' <summary>
    ''' Übersetzung des LEIS Namens in den FMS Funktionsnamen
    ''' </summary>
    Public Function EMtoFMS(ByVal EMname As String) As String

        Try

            ' Only entries with NameLEIS, NameDRAVAZA and FMS all set are considered. A match on
            ' either of the first two names, or on Name2, returns that entry's FMS. If nothing
            ' matches or an exception is logged, the result is an empty string.
            For Each E As EMClass In EMColl
                If Not IsNothing(E.NameLEIS) AndAlso Not IsNothing(E.NameDRAVAZA) AndAlso Not IsNothing(E.FMS) Then
                    If E.NameLEIS = EMname Or E.NameDRAVAZA = EMname Then
                        Return E.FMS
                    ElseIf Not IsNothing(E.Name2) AndAlso E.Name2 = EMname Then
                        Return E.FMS
                    End If
                End If
            Next
        Catch ex As Exception
            ErrLogWrite("EMtoFMS Name=" & EMname & " EX=" & ex.ToString)
        End Try
        Return ""
    End Function

    Public Function EMtoFMS2(ByVal EMname As String) As String

        Try

            For Each E As EMClass In EMColl
                ' Matches on the FMS code itself, on any of the four ISSI numbers, or on Name2. VB
                ' string "=" treats Nothing as empty, so unset fields match only an empty EMname.
                ' Unknown names are returned unchanged.
                If (EMname = E.FMS Or EMname = E.ISSI1 Or EMname = E.ISSI2 Or EMname = E.ISSI3 Or EMname = E.ISSI4 Or EMname = E.Name2) Then
                    Return E.FMS
                End If
            Next
        Catch ex As Exception
            ErrLogWrite("EMtoFMS2 Name=" & EMname & " EX=" & ex.ToString)
        End Try
        Return EMname
    End Function

    Public Function EMtoDRAVAZA(ByVal EMname As String) As String

        For Each E As EMClass In EMColl
            ' Resolves any of the four name fields to NameDRAVAZA and returns an empty string when
            ' nothing matches. EMtoELIONnichtLeer below is identical except that it returns the
            ' input in that case.
            If E.NameLEIS = EMname Or E.NameDRAVAZA = EMname Or E.Name2 = EMname Or E.Name3 = EMname Then
                Return E.NameDRAVAZA
            End If
        Next
        Return ""
    End Function

    Public Function EMtoELIONnichtLeer(ByVal EMname As String) As String

        For Each E As EMClass In EMColl
            ' Falls back to the original name, so callers always get a non-empty result for
            ' non-empty input.
            If E.NameLEIS = EMname Or E.NameDRAVAZA = EMname Or E.Name2 = EMname Or E.Name3 = EMname Then
                Return E.NameDRAVAZA
            End If
        Next
        Return EMname
    End Function

    ''' <summary>
    ''' Übersetzung des FMS Funktionsnamen in den LEIS Namen
    ''' </summary>
    Public Function FMStoEMELION(ByVal FMS As String) As String

        Try

            For Each E As EMClass In EMColl
                ' Reverse direction of EMtoFMS: the first entry whose FMS equals the argument
                ' supplies NameDRAVAZA. Unknown codes and errors return the input unchanged.
                If Not IsNothing(E.FMS) AndAlso Not IsNothing(E.NameDRAVAZA) Then
                    If E.FMS = FMS Then
                        Return E.NameDRAVAZA
                    End If
                End If
            Next
        Catch ex As Exception
            ErrLogWrite("FMStoDRAVAZA FMS=" & FMS & " EX=" & ex.ToString)
        End Try
        Return FMS
    End Function

    ''' <summary>
    ''' Split UserPassword.
    ''' </summary>
    Public Function SplitUserPassword(ByVal UserPass As String) As String

        ' Returns the text before the first Delimiter2 of the trimmed input, which is the user
        ' name. Input without Delimiter2 gives an empty string.
        If UserPass.Contains(Delimiter2) Then
            Return Strings.Split(UserPass.Trim, Delimiter2)(0)
        Else
            Return ""

        End If
    End Function

    ''' <summary>
    ''' Passwort prüfen und Leserechte Stufe zurückgeben.
    ''' </summary>
    ''' <returns>Leserechte Stufe: 4 = Admin, 3 = Schreiben, 2 = Lesen, alles andre 1 = Passwörter</returns>
    Public Function CheckPassword(ByVal UserPass As String) As Integer

        ' Splits on Delimiter2 and checks the first two parts; any further parts are ignored.
        ' Input without the separator is rejected with level 0.
        If UserPass.Contains(Delimiter2) Then
            Dim X As String() = Strings.Split(UserPass.Trim, Delimiter2)
            Return CheckPassword(X(0), X(1))
        Else
            Return 0

        End If
    End Function

    ''' <summary>
    ''' Passwort prüfen und Leserechte Stufe zurückgeben.
    ''' </summary>
    Public Function CheckPassword(ByVal User As String, ByVal Pass As String) As Integer

        Dim Typ As Integer = 0

        ' With no users configured, every caller gets read level 2 whatever the credentials.
        If UserList.Count = 0 Then
            Return 2
        End If
        ' The user name comparison ignores case but the password comparison does not. The loop
        ' does not stop at a hit, so with duplicate user names the last matching entry's Typ wins.
        ' No match leaves 0.
        For Each EU As EDokuUserClass In UserList
            If EU.Username.ToLower = User.ToLower AndAlso EU.Password = Pass Then
                Typ = EU.Typ
            End If
        Next
        Return Typ
    End Function

    Public Function GetUser(ByVal Username As String, Optional NoEmpty As Boolean = False) As EDokuUserClass

        ' Returns the first user whose name matches, ignoring case. Without a match, NoEmpty
        ' selects between Nothing and a new EDokuUserClass built from fixed placeholder values,
        ' which lets callers skip a null check.
        For Each eu As EDokuUserClass In UserList
            If eu.Username.ToLower = Username.ToLower Then Return eu
        Next
        If NoEmpty Then
            GetUser = New EDokuUserClass("$$$$$", "$$$$$", 1, "XXX$$$$")
        Else
            GetUser = Nothing
        End If
    End Function

    ''' <summary>
    ''' Liefert Rückwärtswert 0
    ''' </summary>
    ''' <returns>String</returns>
    Public Function GetElem(ByVal S As String, ByVal Ind As Integer, ByVal Delim As String) As String

        ' Returns field Ind of S split at Delim. The result is an empty string when S is Nothing,
        ' when Delim does not occur (even for Ind 0), or when Ind is past the last field. Example:
        ' GetElem("a;b;c", 1, ";") gives "b", and GetElem("abc", 0, ";") gives "".
        If S IsNot Nothing AndAlso S.Contains(Delim) Then
            Dim T As String() = Strings.Split(S, Delim)
            If UBound(T, 1) >= Ind Then
                Return T(Ind)
            End If
        End If
        Return ""

    End Function

    ''' <summary>
    ''' ASCII Zeichnen in % umwandeln.
    ''' </summary>
    ''' <returns>String</returns>
    Public Function FixURL(ByVal S As String) As String

        ' "%" is escaped first so the escapes added later are not escaped again. "+" is escaped
        ' before spaces become "+", so a literal plus survives: "a b+c" becomes "a+b%2Bc". Umlauts
        ' and ß become their UTF-8 percent sequences.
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
        S = Replace(S, "°", "+") 'Leerzeichen in °?
        S = Replace(S, """", "%22")
        Return S

    End Function

    ''' <summary>
    ''' Verzögert in 10 ms Schritten
    ''' </summary>
    Public Sub Sleep(ByVal TenMS As Integer)
        ' Waits TenMS times 10 ms and processes pending window messages between slices, so
        ' Sleep(50) takes about 500 ms. Zero or negative values return at once.
        For i = 1 To TenMS
            System.Threading.Thread.Sleep(10) '10ms warten 
            My.Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Fahrzeug Status in FzgStatus.mitaro Datei Speichern
    ''' </summary>
    Public Sub SaveFzgStatus()

        Dim Stream As FileStream
        Dim SerializationFormatter As BinaryFormatter

        Try
            ' FileMode.Create truncates FzgStatus.mitaro in the current directory. The objects are
            ' then serialised back to back into the same stream, which LoadFzgStatus reads until
            ' the end.
            Stream = New FileStream("FzgStatus.mitaro", FileMode.Create)
            SerializationFormatter = New BinaryFormatter()
            Dim PO As FahrzeugClass
            For Each PO In FMScoll
                ' Only vehicles whose status is younger than 200 hours are written. Exceptions are
                ' swallowed, and the file may then be partial.
                If Now.Subtract(PO.ZeitStatus).TotalHours < 200 Then
                    SerializationFormatter.Serialize(Stream, PO)
                End If
            Next
            Stream.Close()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Fahrzeug Status von FzgStatus.mitaro Datei laden
    ''' </summary>
    Public Sub LoadFzgStatus()

        Try
            ' OpenOrCreate leaves an empty file when none exists, so the loop below does not run
            ' and FMScoll is unchanged.
            Dim Stream As New FileStream("FzgStatus.mitaro", FileMode.OpenOrCreate)
            Try
                Dim SerializationFormatter = New BinaryFormatter()
                While Stream.Position < Stream.Length
                    Dim Paket As Object = SerializationFormatter.Deserialize(Stream)
                    'Nach dem Deserialisieren aus FzgStatus.mitaro ggf. in die Collection übertragen
                    If Paket IsNot Nothing Then
                        Dim PO As FahrzeugClass = CType(Paket, FahrzeugClass)
                        ' Loading uses a stricter limit than saving: 96 hours instead of 200.
                        ' Entries are keyed by FMS, and Collection.Add throws when that key is
                        ' already present.
                        If Now.Subtract(PO.ZeitStatus).TotalHours < 96 Then
                            FMScoll.Add(PO, PO.FMS)
                        End If
                    End If
                End While
                Stream.Close()
            Catch ex As Exception       'Durch eine Lücke des Lese-/Schreibmechanismus kommt es zum Einem Fehler in der Deserialisierungs]
                ' Any exception while reading closes and deletes the file, so a broken or
                ' unreadable file is discarded. Objects added before the error stay in FMScoll.
                Try
                    Stream.Close()
                    My.Computer.FileSystem.DeleteFile("FzgStatus.mitaro")
                Catch ex2 As Exception
                End Try
            End Try
        Catch ex As Exception
        End Try
    End Sub

    Public Function DelimX(ByVal Txt As String) As String

        If Txt Is Nothing Then Return ""
        ' Replaces both separators with their substitutes so the text can sit inside a delimited
        ' record without creating extra fields. Nothing becomes an empty string.
        Return Txt.Replace(Delimiter, DelimiterR).Replace(Delimiter2, Delimiter2R)

    End Function

    ''' <summary>
    ''' Liefert als Ergebnis das erste Resultat eines XML Syntax Tags.
    ''' </summary>
    ''' <param name="S">String zu Zerlegen.</param>
    ''' <param name="Von">Start-Befehl.</param>
    ''' <param name="Bis">End-Befehl.</param>
    ''' <returns>String</returns>
    ''' <remarks>Splittet die Daten von der Startpositionn des Befehls ab bis zum Endbefehl.</remarks>
    Public Function XtractXML(ByVal S As String, ByVal Von As String, ByVal Bis As String) As String

        Try
            ' InStr is 1-based, so Pos1 + Len(Von) - 1 is the 0-based index just after the first
            ' Von.
            If S.Contains(Von) Then
                Dim Pos1 As Integer = InStr(S, Von)
                S = S.Substring(Pos1 + Len(Von) - 1)
                If S.Contains(Bis) Then
                    ' InStrRev finds the last Bis, so repeated tags are spanned. With Von "<a>"
                    ' and Bis "</a>", the text "<a>1</a><a>2</a>" yields "1</a><a>2". Use
                    ' XtractFirst for the first pair only.
                    Dim Pos2 As Integer = InStrRev(S, Bis)
                    S = S.Substring(0, Pos2 - 1)
                    Return S
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Public Function XtractXMLall(ByVal S As String, ByVal Von As String, ByVal Bis As String) As List(Of String)

        Dim TList As New List(Of String)
        If S.Contains(Von) And S.Contains(Bis) Then
            ' Cuts out each Von...Bis pair in turn, trims it, and continues after that Bis.
            ' Example: "<a> 1 </a><a>2</a>" gives the list "1", "2". Without both markers the list
            ' is empty.
            Do While S.Contains(Von) And S.Contains(Bis)
                Dim Pos1 As Integer = InStr(S, Von)
                S = S.Substring(Pos1 + Len(Von) - 1)
                Dim Pos2 As Integer = InStr(S, Bis)
                Dim Wert = S.Substring(0, Pos2 - 1)
                TList.Add(Wert.Trim)
                S = S.Substring(Pos2 + Bis.Length - 1)
            Loop
        End If
        Return TList
    End Function

    ''' <summary>
    ''' Liefert als Ergebnis das erste Resultat eines XML Syntax Tags.
    ''' </summary>
    ''' <param name="S">String zu Zerlegen.</param>
    ''' <param name="Von">Start-Befehl.</param>
    ''' <param name="Bis">End-Befehl.</param>
    ''' <returns>String</returns>
    ''' <remarks>Splittet die Daten von der Startpositionn des Befehls ab bis zum Endbefehl.</remarks>
    Public Function XtractFirst(ByVal S As String, ByVal Von As String, ByVal Bis As String) As String
        ' Returns the text between the first Von and the first Bis after it. If Bis is missing,
        ' everything after Von is returned; if Von is missing, S comes back unchanged.
        If S.Contains(Von) Then
            Dim Pos1 As Integer = InStr(S, Von)
            S = S.Substring(Pos1 + Len(Von) - 1)
            If S.Contains(Bis) Then
                Dim Pos2 As Integer = InStr(S, Bis)
                S = S.Substring(0, Pos2 - 1)
            End If
            Return S
        End If
        Return S
    End Function

    ''' <summary>
    ''' Liefert als Ergebnis das erste Resultat eines XML Syntax Tags.
    ''' </summary>
    ''' <param name="S">String zu Zerlegen.</param>
    ''' <param name="Von">Start-Befehl.</param>
    ''' <param name="Bis">End-Befehl.</param>
    ''' <returns>String</returns>
    ''' <remarks>Splittet die Daten von der Startpositionn des Befehls ab bis zum Endbefehl.</remarks>
    Public Function XtractFirstLeer(ByVal S As String, ByVal Von As String, ByVal Bis As String) As String
        Dim Res As String = ""
        ' Like XtractFirst, except that a missing Von yields an empty string instead of the whole
        ' input.
        If S.Contains(Von) Then
            Dim Pos1 As Integer = InStr(S, Von)
            S = S.Substring(Pos1 + Len(Von) - 1)
            If S.Contains(Bis) Then
                Dim Pos2 As Integer = InStr(S, Bis)
                S = S.Substring(0, Pos2 - 1)
            End If
            Return Res & S
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The signature fits the session-ended event arguments from Microsoft.Win32. Any end of
    ''' session sets SystemShutdown, except a logoff while EndPW is non-blank. OnShuttingdown below
    ''' applies the same rule to the session-ending event.
    ''' </summary>
    Public Sub OnShutdown(ByVal sender As Object, ByVal e As SessionEndedEventArgs)
        SystemShutdown = True
        If e.Reason = SessionEndReasons.Logoff And EndPW.Trim <> "" Then
            SystemShutdown = False
        End If
    End Sub

    Public Sub OnShuttingdown(ByVal sender As Object, ByVal e As SessionEndingEventArgs)
        SystemShutdown = True
        If e.Reason = SessionEndReasons.Logoff And EndPW.Trim <> "" Then
            SystemShutdown = False
        End If
    End Sub

    Public Function getFileMd5(ByVal theFile As String) As String
        ' Returns the 32-character lowercase hex MD5 of the file contents, or an empty string when
        ' the file does not exist.
        If My.Computer.FileSystem.FileExists(theFile) Then
            Dim md5Hasher As New MD5CryptoServiceProvider()
            Dim inStream As New FileStream(theFile, FileMode.Open, FileAccess.Read) 'stream the file 
            Dim hash As Byte() = md5Hasher.ComputeHash(inStream) 'let the hasher do its magic 
            inStream.Close() 'free file-handle 
            inStream.Dispose()

            ' the hash byte array is converted 
            ' to an array of hexadecimal (base16) digits for ease 
            ' of passing around in string form.
            Return ByteArrayToString(hash)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Converts a byte array to its string representation.
    ''' </summary>
    ''' <param name="arrInput">The byte array to convert.</param>
    ''' <returns>The hex string representing the byte array.</returns>
    Public Function ByteArrayToString(ByVal arrInput As Byte()) As String
        ' - builds a string of hex digits from left to right
        ' - there are two base16 digits for every byte
        Dim sb As New StringBuilder(arrInput.Length * 2)
        ' Each byte becomes two uppercase hex digits, and the whole string is lowercased at the
        ' end. For example, bytes 10 and 255 give "0aff".
        For i As Integer = 0 To arrInput.Length - 1
            ' "x2" format specifer extends to two digits. 
            ' for example, the number 10 is converted to "a", 
            'not "0a" like we want here.
            sb.Append(arrInput(i).ToString("X2"))
        Next
        Return sb.ToString.ToLower()
    End Function

    ''' <summary>
    ''' Ersetze HTML Symbole in String.
    ''' </summary>
    Public Function HTMLtoText(ByVal S As String) As String
        ' Only these five entities are decoded, and &quot; becomes a single quote. &amp; is
        ' handled after &lt; and &gt;, so "&amp;lt;" ends up as "&lt;" rather than "<". The result
        ' is trimmed at both ends.
        S = Replace(S, "&gt;", ">")
        S = Replace(S, "&lt;", "<")
        S = Replace(S, "&quot;", "'")
        S = Replace(S, "&amp;", "&")
        S = Replace(S, "&#039;", "'")
        Return Trim(S & " ")
    End Function

    Public Function GetHash(ByVal S As String, ByVal L As Integer) As String
        Dim LocWerte = "Wa8b9ocFdjkl4mn6rAiVstZuvw7xyzAhUB0gpGHTTI1JKqLMfENO3PQDR2SeCXYZ"
        ' HashLen has one bucket per output character. An empty S is replaced by a fixed digit
        ' string, then S is doubled until it is at least L characters long. Every character adds
        ' its code, its bucket index, L and the length of S to bucket i Mod L, reduced modulo the
        ' alphabet length. Each bucket then picks one alphabet character, so equal inputs always
        ' give equal codes.
        Dim HashLen = New Integer(L) {}
        Dim SC As Integer
        Dim Output As String = ""

        If S.Length = 0 Then S = "0000000000000000000"
        If L < 1 Then L = 4

        For i = 0 To L
            If S.Length < L Then S = S & S
        Next

        For i = 0 To S.Length - 1
            SC = i Mod L
            HashLen(SC) += Asc(S.Substring(i, 1)) + SC + L + S.Length
            HashLen(SC) = HashLen(SC) Mod LocWerte.Length
        Next

        For i = 0 To L - 1
            Output = Output & LocWerte.Substring(HashLen(i), 1)
        Next
        Return Output

    End Function

    Public Function GetHash2(ByVal S As String, ByVal L As Integer, ByVal locWerte As String) As String
        ' Same algorithm as GetHash with a caller-supplied alphabet; anything shorter than two
        ' characters falls back to hex digits. Example with the hex alphabet, S "AB" and L 2:
        ' bucket 0 gets 65+0+2+2 = 69, and 69 mod 16 = 5; bucket 1 gets 66+1+2+2 = 71, and 71 mod
        ' 16 = 7; the result is "57".
        If locWerte.Length < 2 Then locWerte = "0123456789ABCDEF"

        Dim HashLen = New Integer(L) {}
        Dim SC As Integer
        Dim Output As String = ""

        If S.Length = 0 Then S = "0000000000000000000"
        If L < 1 Then L = 4

        For i = 0 To L
            If S.Length < L Then S = S & S
        Next

        For i = 0 To S.Length - 1
            SC = i Mod L
            HashLen(SC) += Asc(S.Substring(i, 1)) + SC + L + S.Length
            HashLen(SC) = HashLen(SC) Mod locWerte.Length
        Next

        For i = 0 To L - 1
            Output = Output & locWerte.Substring(HashLen(i), 1)
        Next
        Return Output

    End Function

    ''' <summary>
    ''' Objekt als JSON String Output
    ''' </summary>
    Public Function ToJSON(ByVal S As Object) As String
        ' Uses the System.Web JavaScriptSerializer with its default settings, so public properties
        ' become JSON members.
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        Return js.Serialize(S)
    End Function

    Public Function IntToString(ByVal value As Integer, Optional ByVal sLen As Integer = 3) As String
        ' Base-63 encoding with digits written least significant first, padded with "_" up to sLen
        ' (at most six pad characters). Example: 64 = 1 + 1×63 gives "11", padded to "11_".
        Dim chars As Char() = "0123456789-abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ".ToCharArray()
        Dim result As String = String.Empty
        Dim targetBase As Integer = chars.Length
        Do
            result &= chars(value Mod targetBase)
            value = value \ targetBase
        Loop While value > 0
        If result.Length < sLen Then result &= "_"
        If result.Length < sLen Then result &= "_"
        If result.Length < sLen Then result &= "_"
        If result.Length < sLen Then result &= "_"
        If result.Length < sLen Then result &= "_"
        If result.Length < sLen Then result &= "_"
        Return result
    End Function

    Public Function StringToInt(ByVal value As String) As Integer
        Dim chars As String = "0123456789-abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim targetBase As Integer = chars.Length
        Dim Res As Integer = 0
        Dim TW As Integer = 0
        ' Inverse of IntToString: the padding is dropped, and character i counts 63^i times its
        ' alphabet index. "11_" gives 1 + 63 = 64, and an all-padding string gives 0.
        value = value.Replace("_", "")
        If value.Length = 0 Then Return 0
        For i As Integer = 0 To Len(value) - 1
            TW = InStr(chars, value.Substring(i, 1)) - 1
            Res += CInt(targetBase ^ i * TW)
        Next
        Return Res
    End Function

    ''' <summary>
    ''' Konvertieren Datum Format für XML Dateien intern zu extern. (Punkt 01.01.2000, Datum 2000 wird als "" (Leer) zurück gegeben)
    ''' </summary>
    ''' <param name="DateStr">Datum Interal als String.</param>
    ''' <returns>String</returns>
    Public Function XDate(ByVal DateStr As String) As Date
        Dim XDatum As Date = "01.01.2000 00:00:00"
        ' Three accepted forms. Blank input gives the 01.01.2000 base date. Text with ":" is
        ' parsed as a date and time. A 6-character compact string holds 3 base-63 characters of
        ' days and 3 of seconds, both counted from the base date. Anything else also gives the
        ' base date.
        If DateStr.Trim = "" Then
            Return XDatum

        ElseIf DateStr.Contains(":") Then 'Datum als Zeit oder Datum hinterlegt
            Dim X As Date = Now
            Try
                X = Date.Parse(DateStr)
            Catch ex As Exception
                X = Now
            End Try
            ' Without a "." the text is taken as a time only. It is combined with the date part of
            ' the parsed value, which for a time-only string is today, and Now is used if that
            ' fails.
            If DateStr.Contains(".") Then 'Wahrscheinliches Datum
                Return X
            Else
                XDatum = Now
                Try
                    XDatum = CDate(X.ToString("dd.MM.yyyy") & " " & DateStr)
                Catch ex As Exception
                    XDatum = Now
                End Try
                Return XDatum
            End If

        ElseIf DateStr.Length = 6 Then
            ' Example: "11_9U_" decodes to 64 days and 3600 seconds, which is 05.03.2000 01:00:00.
            XDatum = XDatum.AddDays(StringToInt(DateStr.Substring(0, 3)))
            XDatum = XDatum.AddSeconds(StringToInt(DateStr.Substring(3, 3)))
            Return XDatum
        End If

        Return "01.01.2000 00:00:00"
    End Function

    Public Function XDate(ByVal DateStr As String, ByVal defaultTag As Date) As Date
        Dim XDatum As Date = "01.01.2000 00:00:00"
        If DateStr.Trim = "" Then
            Return XDatum

        ElseIf DateStr.Contains(":") Then 'Datum als Zeit oder Datum hinterlegt
            ' Same as the first overload, but failed parses fall back to defaultTag instead of
            ' Now.
            Dim X As Date = defaultTag
            Try
                X = Date.Parse(DateStr)
            Catch ex As Exception
                X = defaultTag
            End Try
            If DateStr.Contains(".") Then 'Wahrscheinliches Datum
                Return X
            Else
                XDatum = Now
                Try
                    XDatum = CDate(X.ToString("dd.MM.yyyy") & " " & DateStr)
                Catch ex As Exception
                    XDatum = defaultTag
                End Try
                Return XDatum
            End If

        ElseIf DateStr.Length = 6 Then
            XDatum = XDatum.AddDays(StringToInt(DateStr.Substring(0, 3)))
            XDatum = XDatum.AddSeconds(StringToInt(DateStr.Substring(3, 3)))
            Return XDatum
        End If

        Return "01.01.2000 00:00:00"
    End Function

    ''' <summary>
    ''' Konvertieren Datum Format für XML Dateien intern zu extern. (Punkt 01.01.2000, Datum 2000 wird als "" (Leer) zurück gegeben)
    ''' </summary>
    ''' <param name="Value">Datum Zeit Date Format.</param>
    ''' <returns>String</returns>
    Public Function XDate(ByVal Value As Date) As String
        Dim XStr As String = ""
        ' Any date in the year 2000, not only the base date, gives an empty string. Otherwise the
        ' days and the time-of-day seconds since 01.01.2000 are each encoded in 3 base-63
        ' characters. Example: 05.03.2000 01:00 would be 64 days and 3600 seconds, giving "11_"
        ' and "9U_". Three characters hold up to 250046, which covers the seconds of a day.
        If Value.Year = 2000 Then
            Return XStr
        Else
            Dim SEK = (Value.Subtract(CDate("01.01.2000 00:00:00")).Hours * 3600) + (Value.Subtract(CDate("01.01.2000 00:00:00")).Minutes * 60) + (Value.Subtract(CDate("01.01.2000 00:00:00")).Seconds)
            XStr = IntToString((Value.Subtract(CDate("01.01.2000 00:00:00")).Days), 3) & IntToString(SEK, 3)
            Return XStr
        End If

    End Function

    ''' <summary>
    ''' Konvertieren Datum Format für XML Dateien intern zu extern. (Punkt 01.01.2000, Datum 2000 wird als "" (Leer) zurück gegeben)
    ''' </summary>
    ''' <param name="DateStr">Datum Interal als String.</param>
    ''' <returns>String</returns>
    Public Function XDateStr(ByVal DateStr As String, Optional ByVal DateFormat As String = "HH:mm") As String
        Dim XDatum As Date = "01.01.2000 00:00:00"
        ' Blank input gives an empty string, and text with ":" is returned as it is. Only the
        ' 6-character compact form is decoded and formatted with DateFormat, by default hours and
        ' minutes. Any other text passes through unchanged.
        If DateStr.Trim = "" Then
            Return ""
        ElseIf DateStr.Contains(":") Then 'Datum als Zeit oder Datum hinterlegt
            Return DateStr
        ElseIf DateStr.Length = 6 Then
            XDatum = XDatum.AddDays(StringToInt(DateStr.Substring(0, 3)))
            XDatum = XDatum.AddSeconds(StringToInt(DateStr.Substring(3, 3)))
            Return XDatum.ToString(DateFormat)
        End If
        Return DateStr
    End Function

    ''' <summary>
    ''' Random verschlüsseln
    ''' </summary>
    Function Encrypt(ByVal Text As String, ByVal Key As String) As String

        ' An empty key or text is returned unchanged. The output starts with one random character
        ' R between 28 and 125, which Decrypt reads back as the offset.
        If Key.Length = 0 Or Text.Length = 0 Then Return Text

        Dim KBytes As Byte() = Encoding.ASCII.GetBytes(Key)
        Dim bMin As Byte = 28
        Dim bMax As Byte = Asc("~")
        Dim bMod As Byte = bMax - bMin
        Dim R As Integer = Globalrandom.Next(bMin, bMax)
        Dim C As String = Chr(R)
        For i As Integer = 0 To Text.Length - 1
            Dim A As Integer = Asc(Text.Substring(i, 1))
            If A >= bMin And A < bMax Then
                A -= bMin
                ' Only characters with codes from 28 to 125 are shifted: their offset from 28,
                ' plus key byte i Mod key length, plus R, wrapped modulo 98. Other characters are
                ' copied unchanged. Example with key "B" and R 30: "A" gives 37+66+30 = 133, 133
                ' mod 98 = 35, plus 28 = 63, which is "?".
                C += Chr(((A + KBytes(i Mod KBytes.Length) + R) Mod bMod) + bMin)
            Else
                C += Text.Substring(i, 1)
            End If
        Next
        Return C

    End Function

    ''' <summary>
    ''' Entschlüsseln
    ''' </summary>
    Function Decrypt(ByVal Text As String, ByVal Key As String) As String

        If Key.Length = 0 Or Text.Length = 0 Then Return Text

        Dim KBytes As Byte() = Encoding.ASCII.GetBytes(Key)
        Dim bMin As Byte = 28
        Dim bMax As Byte = Asc("~")
        Dim bMod As Byte = bMax - bMin
        ' The first character restores R, and the remaining text is aligned with the key bytes
        ' exactly as in Encrypt.
        Dim R As Integer = Asc(Text.Substring(0, 1))
        Text = Text.Substring(1)
        Dim C As String = ""
        For i As Integer = 0 To Text.Length - 1
            Dim A As Integer = Asc(Text.Substring(i, 1))
            If A >= bMin And A < bMax Then
                A -= bMin
                ' Adding five times 98 keeps the value positive before Mod, because VB's Mod keeps
                ' the sign of a negative operand. Continuing the Encrypt example: 35+490-66-30 =
                ' 429, 429 mod 98 = 37, plus 28 = 65, which is "A" again.
                A += 5 * bMod 'Error when A < KBytes(i Mod KBytes.Length)+R
                C += Chr(((A - KBytes(i Mod KBytes.Length) - R) Mod bMod) + bMin)
            Else
                C += Text.Substring(i, 1)
            End If
        Next
        Return C

    End Function

    ''' <summary>
    ''' Sortvergleich mit Leerstrings > 0 und Text Nummer Sortierung
    ''' </summary>
    Public Function CompareSpecial(ByVal x As String, ByVal y As String) As Integer
        ' Nothing sorts after everything and empty strings after non-empty ones. Two Nothing
        ' values or two empty strings are equal. All other pairs use String.CompareTo, which
        ' compares according to the current culture.
        If x Is Nothing Then
            If y Is Nothing Then
                Return 0
            Else
                Return 1
            End If
        Else
            If y Is Nothing Then
                Return -1
            ElseIf x.Length = 0 And y.Length > 0 Then
                Return 1
            ElseIf y.Length = 0 And x.Length > 0 Then
                Return -1
            Else
                Return x.CompareTo(y)
            End If
        End If
    End Function

    ''' <summary>
    ''' Prüfen ob ein String eine Ganzzahl ist.
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function IsNumber(ByVal S As String) As Boolean
        Try
            Dim NZ As Boolean = True
            Dim Numbers = "0123456789"
            ' True only when every character is a decimal digit. An empty string or Nothing skips
            ' the loop and also returns True, and a sign or decimal point gives False.
            For A As Integer = 0 To Len(S) - 1
                If Numbers.Contains(S.Substring(A, 1)) = False Then
                    NZ = False
                End If
            Next
            Return NZ

        Catch ex As Exception
        End Try

    End Function

    Public Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Fits the certificate validation callback signature and accepts a server certificate only
        ' when the platform reported no policy errors at all.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Public Function JWTdata() As String
        ' Builds a Socket.IO event frame ("42" followed by a JSON array) that sends the current
        ' SSLCLJWT under the event name "authenticate". The token is inserted without JSON
        ' escaping.
        Return "42[""authenticate"",{ ""jwt"": """ & SSLCLJWT & """ }]"
    End Function



    Public Sub UpdateJWTSSLcl(ByVal T As String)
        Try
            ' A token with at least one dot is stored at once. The expiry is updated only when the
            ' payload, the second dot-separated part, can be decoded and contains "exp". A token
            ' without a dot, or any exception, clears the token and resets the expiry to the base
            ' date.
            If T.Contains(".") Then
                SSLCLJWT = T
                Dim Xt As String() = Strings.Split(T, ".")
                If UBound(Xt) > 1 Then
                    ' Converts base64url to standard base64 and pads it to a multiple of four: a
                    ' 10-character payload gets (4 - 2) mod 4 = 2 "=" characters, while a
                    ' 12-character one gets none.
                    Dim B64 As String = Xt(1).Replace("-"c, "+"c).Replace("_"c, "/"c)
                    B64 = B64.PadRight(B64.Length + (4 - B64.Length Mod 4) Mod 4, "="c)
                    Dim XX As String = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(B64))
                    If XX.Contains("""exp""") Then

                        Dim PD As New System.Web.Script.Serialization.JavaScriptSerializer
                        Dim D = PD.Deserialize(Of Divera_JWT_Payload)(XX)

                        Dim systemTime = New System.DateTime(1970, 1, 1, 0, 0, 0, 0)
                        systemTime = systemTime.AddSeconds(D.exp)
                        ' exp counts seconds since 1970-01-01 UTC. The current local UTC offset is
                        ' added so the expiry can be compared with Now.
                        SSLCLJWTexp = systemTime.Add(System.DateTimeOffset.Now.Offset)
                    End If

                End If
            Else
                SSLCLJWT = ""
                SSLCLJWTexp = "01.01.2000"
            End If
        Catch ex As Exception
            SSLCLJWT = ""
            SSLCLJWTexp = "01.01.2000"
        End Try
    End Sub

    ''' <summary>
    ''' Ermitteln des Kennung Textes aufgrund des DME oder FME Types
    ''' </summary>
    ''' <param name="Kennung">FME oder DME (Länge > 6)</param>
    Public Function GetKennungName(ByVal Kennung As String) As String

        'DME?
        If Kennung.Length > 6 Then
            ' Identifiers longer than 6 characters are first looked up in DME by their DME value.
            ' Every identifier is then looked up in FME. The first matching Text wins, and unknown
            ' identifiers are returned as they are.
            For i = LBound(DME, 1) To UBound(DME, 1)
                If DME(i) IsNot Nothing Then
                    If DME(i).DME = Kennung Then
                        Return DME(i).Text
                    End If
                End If
            Next
        End If
        'FME?
        For i = LBound(FME, 1) To UBound(FME, 1)
            If FME(i) IsNot Nothing Then
                If FME(i).FME = Kennung Then
                    Return FME(i).Text
                End If
            End If
        Next
        Return Kennung
    End Function

    ''' <summary>
    ''' Hinzufügen der Prio Dringlichkeitsstufe im Feuerwehr-Stil:
    ''' 1 = N = Einsätze mit Menschenleben in Gefahr
    ''' 2 = NF = Gebäudebrände
    ''' 3 = NW = Kleinbrände, Zimmerbrände
    ''' 4 = S = Einsätze für Rettungsfahrzeuge ohne Menschenleben in Gefahr
    ''' 5 = KD/K = Einsätze für Krankentransport und Dienstfahrten
    ''' </summary>
    Public Sub AddFME(ByVal Kennung As String, ByVal Name As String, Optional ByVal Prio As Integer = 1)
        Dim Pi As Integer = -1
        Dim FoundF As Boolean = False
        'Prüfen ob die komplette Kennung bereits in FMS ist.
        For i = LBound(FME, 1) To UBound(FME, 1)
            ' Every existing entry with the same identifier gets the new text and priority,
            ' duplicates included. The first Nothing slot is remembered for a possible insert.
            If FME(i) IsNot Nothing Then
                If FME(i).FME = Kennung Then
                    FoundF = True
                    FME(i).Text = Name
                    FME(i).Prio = Prio
                End If
            Else
                If Pi < 0 Then Pi = i
            End If
        Next
        ' A new entry goes into the first free slot only when none matched. When all 201 slots are
        ' taken, the call changes nothing and reports nothing.
        If FoundF = False And Pi > -1 Then
            FME(Pi) = New FMEClass
            FME(Pi).FME = Kennung
            FME(Pi).Text = Name
            FME(Pi).Prio = Prio
        End If
    End Sub

    Public Function GetInnerData(ByVal S As String, ByVal Start As String, ByVal Op As String, ByVal Cl As String) As String

        GetInnerData = S
        ' If Start does not occur, S is returned unchanged. Otherwise scanning begins right after
        ' Start.
        Dim Pos1 As Integer = S.IndexOf(Start)
        Dim Op1 As Integer = 0
        Dim Cl1 As Integer = 0
        If Pos1 < 0 Then Exit Function
        S = S.Substring(Pos1 + Start.Length)
        GetInnerData = ""

        ' Counts openers and closers at each position and copies characters from the first opener
        ' on until both counts are equal. With Start "x", Op "{" and Cl "}", the text "x{a{b}c}y"
        ' copies "{a{b}c}" and stops.
        For I As Integer = 0 To S.Length - 1
            If S.Substring(I, Op.Length) = Op Then
                Op1 += 1
            End If
            If S.Substring(I, Cl.Length) = Cl Then
                Cl1 += 1
            End If
            If Op1 > 0 Then
                GetInnerData += S.Substring(I, 1)
                If Op1 = Cl1 Then Exit For ' Ende
            End If

        Next
        ' Drops the final character and the leading opener, so the example returns "a{b}c", the
        ' content inside the outermost pair.
        GetInnerData = GetInnerData.Substring(0, GetInnerData.Length - 1)
        GetInnerData = GetInnerData.Substring(Op.Length)
    End Function

End Module
