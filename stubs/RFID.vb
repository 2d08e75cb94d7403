' Stand-in for the maker's shared library (NorthernApex.RFID): EPC memory and encoding types,
' Gen2 (C1G2) tag records and enums, and the ThingMagic reader types this program calls.
Namespace NorthernApex.RFID.EPCglobal.TDS
    ''' <summary>Raw EPC memory of a tag.</summary>
    Public Class EPCMemory
        Public Overridable Function Decode() As EPCEncoding
            Return Nothing
        End Function
    End Class

    ''' <summary>A decoded EPC; decoding it again gives itself.</summary>
    Public Class EPCEncoding
        Inherits EPCMemory

        Public Overrides Function Decode() As EPCEncoding
            Return Me
        End Function
    End Class
End Namespace

Namespace NorthernApex.RFID.ThingMagic
    Public Enum Antennas
        Antenna1 = 1
        Antenna2 = 2
        All = 3
    End Enum

    Public Enum AntennaSelection
        OneAntenna
        Antenna1Then2
        Antenna2Then1
    End Enum

    Public Enum RegionCodes
        NA = 1
    End Enum

    Public Enum ReaderConfigCode
        PowerAndPortCheck
        AntennaPortSwitchGPO
        GPIODebouncingInputs
        PulseWidthMicroSec
    End Enum

    Public Enum M5eHardwareVersions
        Standard
        IntegratedWithShortCables
    End Enum

    Public Enum ProtocolValue
        Gen2 = 5
    End Enum

    <Flags()> Public Enum MetaDataFlags
        All = &HFF
    End Enum

    Public Class ReaderInformation
        Public HardwareVersion As M5eHardwareVersions = M5eHardwareVersions.Standard
    End Class

    Public NotInheritable Class C1G2
        Public Enum Session
            S0
            S1
        End Enum

        Public Enum Target
            A
            B
        End Enum

        Public Enum Q
            DynamicQAlgorithm
        End Enum

        Public Enum MemoryBank
            Epc = 1
            Tid = 2
        End Enum

        ''' <summary>One tag seen by the reader: its EPC, TID words, antenna and signal strength.</summary>
        Public Class RFIDTag
            Public Epc As String
            Public TagData As UShort()
            Public Antenna As Integer
            Public RSSI As SByte

            Public Overrides Function ToString() As String
                Return Epc
            End Function
        End Class
    End Class
End Namespace

Namespace NorthernApex.RFID.ThingMagic.FTDI
    ''' <summary>FTDI USB serial access. An attached USB reader is a reader file named
    ''' "serial number.usb" in the program's folder, in the same line format as MercuryComm's
    ''' COM-port reader file.</summary>
    Public NotInheritable Class FTDI
        Public Enum Data_Bits
            BITS_8 = 8
        End Enum

        Public Enum Parity
            NONE
        End Enum

        Public Enum Stop_Bits
            STOP_BITS_1
        End Enum

        Public Class DeviceInfo
            Public SerialNumber As String
        End Class
    End Class

    Public Class FTDIUSBConnection
        Private Const DeviceExtension As String = ".usb"
        Public ReadOnly SerialNumber As String

        Private Sub New(ByVal SerialNumber As String)
            Me.SerialNumber = SerialNumber
        End Sub

        ''' <summary>The reader file that stands for this device.</summary>
        Friend ReadOnly Property DevicePath As String
            Get
                Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, SerialNumber & DeviceExtension)
            End Get
        End Property

        ''' <summary>The first attached device, in ordinal order of the file names.</summary>
        Public Shared Function GetFirstAvailableDevice(ByVal VendorId As UInteger, ByRef Device As FTDI.DeviceInfo) As Boolean
            Dim Files() As String = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*" & DeviceExtension)
            Array.Sort(Files, StringComparer.Ordinal)
            Device = If(Files.Length = 0, Nothing, New FTDI.DeviceInfo With {.SerialNumber = Path.GetFileNameWithoutExtension(Files(0))})
            Return Device IsNot Nothing
        End Function

        Public Shared Function GetUSBConnection(ByVal SerialNumber As String, ByVal BaudRate As Integer, ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, ByVal StopBits As FTDI.Stop_Bits) As FTDIUSBConnection
            Return New FTDIUSBConnection(SerialNumber)
        End Function
    End Class
End Namespace
