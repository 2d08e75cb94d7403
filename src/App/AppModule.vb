Imports System.IO
Imports System.Xml.Serialization
Imports Westwind.Utilities.Configuration

Namespace App
    ''' <summary>
    ''' Program-wide state: where the data lives and the station's configuration.
    ''' </summary>
    Public Module AppModule
        ''' <summary>1 marks the first run of the program (ApplicationHost.IsInitialRun): set when
        ''' Configuration finds no configuration file, else 0.</summary>
        Public DesignMode As Integer = 0

        Private ReadOnly mLock As New Object()
        Private mConfiguration As PortalConfiguration

        ''' <summary>The folder for the configuration, the production count backup and logs.</summary>
        Public ReadOnly Property DataPath As String
            Get
                Return AppDomain.CurrentDomain.BaseDirectory
            End Get
        End Property

        ''' <summary>Read from the configuration file on first use; a missing file marks the first
        ''' run, and Initialize writes it with the defaults.</summary>
        Public ReadOnly Property Configuration As PortalConfiguration
            Get
                SyncLock mLock
                    If mConfiguration Is Nothing Then
                        If Not File.Exists(PortalConfiguration.FilePath) Then DesignMode = 1
                        Dim Config As New PortalConfiguration()
                        Config.Initialize()
                        mConfiguration = Config
                    End If
                    Return mConfiguration
                End SyncLock
            End Get
        End Property
    End Module

    ''' <summary>The reader settings handed to M5eControl.ApplyConfiguration.</summary>
    Public Class RFIDConfiguration
        Public SerialNumber As String
        Public ComPort As String
        Public TxPower_dBm As Double
    End Class

    Public Class PortalConfiguration
        Inherits AppConfiguration

        Private Const ConfigFileName As String = "VisibilityPortalConfig.xml"

        Public Shared ReadOnly Property FilePath As String
            Get
                Return Path.Combine(DataPath, ConfigFileName)
            End Get
        End Property

        Public Property StationIP As String = "127.0.0.1"
        Public Property HostIP As String = "127.0.0.1"
        Public Property PowerRampStartupDelay As Integer = 0
        Public Property UntestedAntennaRetries As Integer = 3
        ''' <summary>CryptoHelper.ObfuscateString of the Options/Exit password.</summary>
        Public Property OptionsExitPassword As String = "d0960501f8971be812f2e5494426e08cdbb2cbc3b3190ba60075f14b8da7178a"
        Public Property OptionsReaderPower As Double = 30.0
        Public Property OptionsRFIDCAT1 As Boolean = False
        ''' <summary>The reader's COM port.</summary>
        Public Property OptionsFriendlyMounPoint As String = ""
        ''' <summary>The reader's USB serial number; it wins over the COM port when set.</summary>
        Public Property OptionsUSBMountPoint As String = ""

        <XmlIgnore()> _
        Public ReadOnly Property RFID As RFIDConfiguration
            Get
                Return New RFIDConfiguration With {.SerialNumber = OptionsUSBMountPoint, .ComPort = OptionsFriendlyMounPoint, .TxPower_dBm = OptionsReaderPower}
            End Get
        End Property

        Protected Overrides Function OnCreateDefaultProvider(ByVal sectionName As String, ByVal configData As Object) As IConfigurationProvider
            Return New XmlFileConfigurationProvider(Of PortalConfiguration)() With {.XmlConfigurationFile = FilePath}
        End Function
    End Class
End Namespace
