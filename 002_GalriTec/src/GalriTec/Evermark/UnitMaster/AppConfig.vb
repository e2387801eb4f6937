Imports System.IO
Imports Westwind.Utilities.Configuration
Imports AppSupport

Namespace GalriTec.Evermark.UnitMaster
    ''' <summary>
    ''' Settings for one scanning station, read from and written to a file through the Westwind
    ''' configuration base class.
    ''' </summary>
    Public Class AppConfig
        Inherits AppConfiguration

        ''' <summary>
        ''' This also names the config file and prefixes any set-aside corrupt copy, so changing it
        ''' leaves existing files behind.
        ''' </summary>
        Friend Const NamespaceName As String = "GalriTec.Evermark.UnitMaster"

        Private ReadOnly DefaultBounds As Rectangle = New Rectangle(188, 1, 1159, 918)
        Private Const DefaultWindowState As FormWindowState = FormWindowState.Normal
        Private Const DefaultVerboseLoggingEnabled As Boolean = False
        Private Const DefaultEncryptionKey As String = "YOUR_ENCRYPTION_KEY"
        Private Const DefaultTimeoutSeconds As Integer = 10
        Private Const DefaultCoreEndPointName As String = "netTcp_CoreMain"
        Private Const DefaultStationName As String = "Scanning Station"
        Private Const DefaultMachineCenter As String = ""
        Private Const DefaultMachineID As String = ""
        Private Const DefaultCurrentProductionRun As Integer = 0
        Private Const DefaultPrinterIPAddress As String = "172.16.0.5"
        ''' <summary>
        ''' This literal holds only a time, so its date part is the minimum Date value; only the
        ''' time of day is meaningful.
        ''' </summary>
        Private Const DefaultPreviousTimeInterval As Date = #12:00:00 PM#
        Private Const DefaultMsgWarningInterval As Integer = 5
        Private Const DefaultBarcodeRepeaterComPort As String = "COM1"
        Private Const DefaultBarcodeRepeaterEnabled As Boolean = False

        Public Property Bounds As Rectangle

        Public Property WindowState As FormWindowState

        Public Property VerboseLoggingEnabled As Boolean

        Public Property InstalledResourceCode As String

        ''' <summary>
        ''' Name of the Core endpoint. By default set to netTcp_CoreMain
        ''' </summary>
        Public Property CoreEndPointName As String

        ''' <summary>
        ''' Name of the station. By default set
        ''' to 'Scanning Station'
        ''' </summary>
        Public Property StationName As String

        ''' <summary>
        ''' Center Number 
        ''' </summary>
        Public Property MachineCenter As String

        ''' <summary>
        ''' Machine ID Number 
        ''' </summary>
        Public Property MachineID As String

        ''' <summary>
        ''' Scheduled Production Run 
        ''' </summary>
        Public Property CurrentProductionRun As Int32

        ''' <summary>
        ''' COM port to open. Default is COM1
        ''' </summary>
        ''' 
        Public Property BarcodeRepeaterComPort As String

        ''' <summary>
        ''' Indiciated whether the Barcode Repater service is enabled. Defaults to False
        ''' </summary>
        ''' 
        Public Property BarcodeRepeaterEnabled As Boolean

        ''' <summary>
        ''' Current IP Address of the Thermal Transfer Printer
        ''' </summary>
        Public Property Printer_IP_Address As String

        ''' <summary>
        ''' Keeps track of the current time to help control communication errors to the Core.
        ''' </summary>
        Public Property Previous_Time_Interval As Date

        Public Property Msg_Warning_Interval As Int32

        ''' <summary>
        ''' The constructor calls this, so every instance starts with these values before any stored
        ''' settings are read.
        ''' </summary>
        Public Sub SetDefaults()
            Bounds = DefaultBounds
            WindowState = DefaultWindowState
            CoreEndPointName = DefaultCoreEndPointName
            StationName = DefaultStationName
            MachineCenter = DefaultMachineCenter
            MachineID = DefaultMachineID
            CurrentProductionRun = DefaultCurrentProductionRun
            InstalledResourceCode = "ZEBRATEC-S"
            VerboseLoggingEnabled = DefaultVerboseLoggingEnabled
            Printer_IP_Address = ""
            Previous_Time_Interval = DefaultPreviousTimeInterval
            Msg_Warning_Interval = DefaultMsgWarningInterval
            BarcodeRepeaterComPort = DefaultBarcodeRepeaterComPort
            BarcodeRepeaterEnabled = DefaultBarcodeRepeaterEnabled
        End Sub

        Public Sub New()
            SetDefaults()
        End Sub

        ''' <summary>
        ''' The base class calls this to get its storage. It points the provider at a file in the
        ''' shared data folder, under the given section name.
        ''' </summary>
        Protected Overrides Function OnCreateDefaultProvider(sectionName As String, configData As Object) As Westwind.Utilities.Configuration.IConfigurationProvider
            Dim provider As New ConfigurationFileConfigurationProvider(Of AppConfig)

            ' The folder may not exist on first run. CreateDirectory also makes any missing parent
            ' folders, so the provider can then write the file.
            If Not Directory.Exists(PathHelper.GetDataFolder()) Then
                Directory.CreateDirectory(PathHelper.GetDataFolder())
            End If

            provider.ConfigurationSection = sectionName
            ' For example, the file is the data folder plus "GalriTec.Evermark.UnitMaster.config".
            provider.ConfigurationFile = Path.Combine(PathHelper.GetDataFolder(), NamespaceName & ".config")
            provider.EncryptionKey = "YOUR_CONFIG_ENCRYPTION_KEY"
            provider.PropertiesToEncrypt = ""
            Return provider
        End Function

    End Class
End Namespace
