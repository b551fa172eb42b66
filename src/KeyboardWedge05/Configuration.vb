' Defines the stored settings for the keyboard wedge service and a shared holder that loads them
' once. AppConfig's constructor fills its properties with hard-coded defaults. Initialize on the
' base class then asks OnCreateDefaultProvider for an XML file provider in the shared data folder.
' App's shared constructor creates and initializes that instance the first time any App member is
' touched. If the file cannot be read, it renames the file aside and starts over, then copies the
' verbose-logging flag into the logger.
Imports Westwind.Utilities.Configuration
Imports NorthernApex
Imports NorthernApex.Logger
Imports Northern = NorthernApex.Logger.AppLogger

Namespace KeyboardWedge05
Public Class AppConfig
    Inherits AppConfiguration

    ''' <summary>
    ''' Also forms the settings file name: ServiceName &amp; ".xml" inside the data folder.
    ''' </summary>
    Friend Const ServiceName As String = "PelnoNiaService"

    Const DFLT_VRBSLOG_ENABLED As Boolean = False

    Const DFLT_STATION_IPADRS As String = "172.16.0.1"
    Const DFLT_CIDR As Byte = 24
    Const DFLT_GATEWAY As String = "172.16.0.10"
    Const DFLT_G400_IP As String = "172.16.0.10"
    Const DFLT_DNS_IP As String = "0.0.0.0"
    Const DFLT_HOST_IP As String = "203.0.113.176"
    Const DFLT_HOST_PORT As Integer = 14221

    ''' <summary>
    ''' Held in milliseconds; SetDefaults converts it to whole seconds.
    ''' </summary>
    Const DFLT_XFR_SCAN_TIMEOUT_MS As Integer = 60000

    Const DFLT_READER_ADRS As String = "172.16.0.02"

    Const DFLT_READER_MODE As String = "AutoSet"
    Const DFLT_READER_SEARCH_MODE As String = "Dual_Target"
    Const DFLT_READER_SESSION As String = "Session1"

    Const DFLT_ANT_TX_PWR As Double = 22.0#
    Const DFLT_ANT_RX_SENS As Integer = -70

    Const DFLT_COM_PORT As String = "COM1"

    Const DFLT_G400_ACCESS As Boolean = False

    Const DFLT_IPADRS As String = "172.16.0.3"

    Const DFLT_IPPORT As Integer = 14220

    Const DFLT_USE_AUDIO As Boolean = True

    Public Property VerboseLoggingEnabled As Boolean

    Public Property AssemblyVersionPublic As String

    Public Property HostServerIPAdrs As String

    Public Property HostServerPort As Integer

    Public Property TransferScanTimeout_sec As Integer

    Public Property Impinj_Reader_Address As String


    Public Property RFID_ReaderMode As String

    Public Property RFID_SearchMode As String

    Public Property RFID_Session As String


    Public Property Ant1TxPower_dBm As Double

    Public Property Ant1RxSens_dBm As Integer

    Public Property Ant1Enabled As Boolean

    Public Property Ant2TxPower_dBm As Double

    Public Property Ant2RxSens_dBm As Integer

    Public Property Ant2Enabled As Boolean

    Public Property Ant3TxPower_dBm As Double

    Public Property Ant3RxSens_dBm As Integer

    Public Property Ant3Enabled As Boolean

    Public Property Ant4TxPower_dBm As Double

    Public Property Ant4RxSens_dBm As Integer

    Public Property Ant4Enabled As Boolean


    Public Property StationIPAdrs As String

    Public Property StationCIDR As Byte

    Public Property StationGateway As String


    Public Property UserG400 As Boolean

    Public Property G400IPAddress As String

    Public Property G400IPPort As Integer


    Public Property DNS_1 As String

    Public Property DNS_2 As String


    Public Property UseAudio As Boolean

    ''' <summary>
    ''' In TEST_MODE none of the defaults below are assigned, so the properties are left as they
    ''' are.
    ''' </summary>
    Public Sub SetDefaults()
        If TEST_MODE Then Exit Sub

        VerboseLoggingEnabled = DFLT_VRBSLOG_ENABLED
        StationIPAdrs = DFLT_STATION_IPADRS
        StationCIDR = DFLT_CIDR
        StationGateway = DFLT_GATEWAY
        UserG400 = DFLT_G400_ACCESS
        G400IPAddress = DFLT_IPADRS
        G400IPPort = DFLT_IPPORT
        DNS_1 = DFLT_GATEWAY
        DNS_2 = DFLT_DNS_IP
        HostServerIPAdrs = DFLT_HOST_IP
        HostServerPort = DFLT_HOST_PORT
        ' Integer division: 60000 \ 1000 gives 60 seconds, while a value such as 1500 would
        ' truncate to 1.
        TransferScanTimeout_sec = DFLT_XFR_SCAN_TIMEOUT_MS \ 1000
        Impinj_Reader_Address = DFLT_READER_ADRS
        RFID_ReaderMode = DFLT_READER_MODE
        RFID_SearchMode = DFLT_READER_SEARCH_MODE
        RFID_Session = DFLT_READER_SESSION
        UseAudio = DFLT_USE_AUDIO
        Ant1TxPower_dBm = DFLT_ANT_TX_PWR
        Ant1RxSens_dBm = DFLT_ANT_RX_SENS
        Ant1Enabled = True
        Ant2TxPower_dBm = DFLT_ANT_TX_PWR
        Ant2RxSens_dBm = DFLT_ANT_RX_SENS
        Ant2Enabled = True
        Ant3TxPower_dBm = DFLT_ANT_TX_PWR
        Ant3RxSens_dBm = DFLT_ANT_RX_SENS
        Ant3Enabled = True
        Ant4TxPower_dBm = DFLT_ANT_TX_PWR
        Ant4RxSens_dBm = DFLT_ANT_RX_SENS
        Ant4Enabled = True
    End Sub

    ''' <summary>
    ''' Defaults are assigned here, so a newly created instance already carries them before
    ''' Initialize reads anything.
    ''' </summary>
    Public Sub New()
        SetDefaults()
    End Sub


    Protected Overrides Function OnCreateDefaultProvider(ByVal sectionName As String, ByVal configData As Object) As IConfigurationProvider
        ' The provider writes into this folder, so it is created on demand; CreateDirectory also
        ' builds any missing parent folders.
        If Not System.IO.Directory.Exists(ApplicationStorage.AppPathHelper.DataFolderPath()) Then
            System.IO.Directory.CreateDirectory(ApplicationStorage.AppPathHelper.DataFolderPath())
        End If

        Dim provider = New ConfigurationFileConfigurationProvider(Of AppConfig)()
        provider.ConfigurationSection = sectionName
        ' For example, the file becomes <data folder>\PelnoNiaService.xml, and that is the path
        ' App's recovery code later reads back.
        provider.ConfigurationFile = System.IO.Path.Combine(
            ApplicationStorage.AppPathHelper.DataFolderPath(), ServiceName & ".xml")

        provider.EncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER"

        provider.PropertiesToEncrypt = ""

        Return provider
    End Function

End Class

Public Class App
    ''' <summary>
    ''' Set by the shared constructor; it stays Nothing when TEST_MODE is on.
    ''' </summary>
    Public Shared Property Configuration As AppConfig

    ''' <summary>True only while a debugger is attached; then frmMain creates no reader.</summary>
    Public Shared ReadOnly Property IsDebugMode As Boolean
        Get
            Return System.Diagnostics.Debugger.IsAttached
        End Get
    End Property

    Public Shared ReadOnly Property CommonAppDataPath As String
        Get
            Return ApplicationStorage.AppPathHelper.DataFolderPath()
        End Get
    End Property

    Shared Sub New()
        ' In TEST_MODE no configuration is loaded and the logger flag is left untouched.
        If TEST_MODE Then Exit Sub

        Configuration = New AppConfig()
        Try
            Configuration.Initialize()
        Catch ex As Exception
            ' The cast assumes the provider is the file-based type that OnCreateDefaultProvider
            ' returns.
            Dim sFileNm As String = CType(Configuration.Provider,
                                          Westwind.Utilities.Configuration.ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile

            ' The unreadable file is renamed to a timestamped name in the same folder instead of
            ' being removed, so its contents stay available for inspection.
            Dim sRnmFileNm As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sFileNm),
                                                              $"{GlobalStrings.C05SHRT2}_{Now.ToString(GlobalStrings.DT_MS_FMT)}")
            System.IO.File.Move(sFileNm, sRnmFileNm)

            ' A fresh instance is used because the failed one may hold partly loaded values, and
            ' with the old file moved away Initialize no longer finds it.
            Configuration = New AppConfig()
            Configuration.Initialize()
            Northern.LogMsgUncond(LogLevel.CRITICAL, "The Application Config was Corrupt! ({Exception}) It was deleted and new one created.", ex)
        End Try
        ' Runs after both the normal and the recovery path, so the logger follows whichever
        ' configuration was finally loaded.
        Northern.VerboseLoggingEnabled = Configuration.VerboseLoggingEnabled
    End Sub

End Class
End Namespace
