' Holds process-wide state as public module variables: database path, read and write connection
' strings, reference dates, license data for the main product and for applications, PDF permission
' flags and proxy settings. Nothing here assigns the connection strings, dates or license fields,
' so they stay Nothing or at their default until other code does so. SetConnectionString fills the
' connection strings.
Option Compare Text

Imports System
Imports System.Security
Imports System.Web.Services
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.IO.IsolatedStorage
Imports System.Data
Imports System.Reflection
Imports System.Management


Module modGlobals

    ''' <summary>
    ''' Kept as text, separate from the numeric dblSoftwareVersion below.
    ''' </summary>
    Public strSYSFSVLocalVersion As String = "4.5.00"

    Public strSYSDBPfad As String

    'Globale Variablen für Datenbankverbindungen
    Public strConnectionRead As String
    Public strConnectionIndexRead As String
    Public strConnectionSeitenIndexRead As String
    Public strConnectionWBRead As String
    Public strConnectionWrite As String
    Public strConnectionIndexWrite As String
    Public strConnectionSeitenIndexWrite As String
    Public strConnectionWBWrite As String


    Public datPUBStichtag As DateTime
    Public datPUBLetzterStichtag As DateTime
    Public datPUBLizenzStichtag As DateTime

    Public aktDrucker As String

    Public strSYSLizenzkeyZusatz As String = ""

    '//Lizenzdaten RENBEDOR
    Public strSYSKunde As String
    Public strSYSOrt As String
    Public strSYSLizenzkey As String
    Public strSYSRegistrierkey As String
    Public strSYSFreischaltkey As String
    Public intSYSLizenzart As Long
    Public strSYSIDProduktgruppe As String
    Public intSYSIDINTProduktgruppe As Long
    Public intSYSLizenznummer As Long
    Public strSYSMachineID As String
    Public strSYSIDLizenzen As String
    ''' <summary>
    ''' Starts as Nothing, so a table must be assigned before rows are read or added.
    ''' </summary>
    Public dtUpdateLizenzenListe As DataTable

    '//Lizenzdaten Applikationen


    Public strSYSAppKunde As String
    Public strSYSAppOrt As String
    Public strSYSAppLizenzkey As String
    Public strSYSAppRegistrierkey As String

    Public strSYSAppFreischaltkey As String
    Public intSYSAppLizenzart As Long
    Public intSYSAppIDINTApplication As Long
    Public intSYSAppLizenznummer As Long

    Public strSYSAppIDAppLizenzen As String

    Public strSYSPDFAuswertung As String
    ''' <summary>
    ''' The three PDF flags start False and stay so until other code sets them.
    ''' </summary>
    Public bolSYSPDFDrucken As Boolean = False
    Public bolSYSPDFSpeichern As Boolean = False
    Public bolSYSPDFTextKopieren As Boolean = False

    Public strSYSProxyServer As String
    Public strSYSProxyUser As String
    Public strSYSProxyPassword As String
    Public strSYSProxyDomain As String
    ''' <summary>
    ''' Declared Int16 here, while the license types above are 64-bit Long.
    ''' </summary>
    Public intSYSProxyAuthType As Int16 = 0


    'DB-Versionen
    Public dblSoftwareVersion As Double = 2

    Public bolMakeMD5Lokal As Boolean = True

    ''' <summary>
    ''' Both validity flags start True, so they read as valid until some code clears them.
    ''' </summary>
    Public bolSYSGueltigeAboLizenzVorhanden As Boolean = True
    Public bolSYSGueltigeEinzelLizenzVorhanden As Boolean = True


    Public strSYSUpdateDatei As String = "RENBEDORLocalServerUpdate.exe"
End Module
