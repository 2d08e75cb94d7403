' Device stand-in for the ThingMagic M5e reader (NorthernApex.RFID.ThingMagic.MercuryComm).
' The COM port names a text file that stands for the reader (a USB reader is "serial.usb" in the
' program's folder, see FTDIUSBConnection): it is connected while that file exists, and each
' read returns the tags listed in it at that moment, one a line:
'   EPC-hex TID-hex [antenna [rssi]]
' (TID as hex words, 4 digits each, optionally comma-separated).
Imports NorthernApex.RFID.ThingMagic.FTDI

Namespace NorthernApex.RFID.ThingMagic
    Public Class MercuryComm
        Implements IDisposable

        Private Const BatchSize As Integer = 4
        Private Const ErrNoReader As Integer = &H101
        Private mPath As String
        Private mConnected As Boolean
        Private ReadOnly mBuffer As New List(Of C1G2.RFIDTag)
        Private mRegion As RegionCodes = RegionCodes.NA

        Public ReadOnly ReaderInfo As New ReaderInformation()
        Public Property LastResponseCode As Integer
        Public Property ReadTxPower As UShort
        Public Property WriteTxPower As UShort

        Public ReadOnly Property MinTxPower_dBm As Double
            Get
                Return 5.0
            End Get
        End Property

        Public ReadOnly Property MaxTxPower_dBm As Double
            Get
                Return 30.0
            End Get
        End Property

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mConnected AndAlso File.Exists(mPath)
            End Get
        End Property

        Public ReadOnly Property SerialNumber As String
            Get
                Return If(mPath Is Nothing, Nothing, Path.GetFileNameWithoutExtension(mPath))
            End Get
        End Property

        Public Sub Connect(ByVal ComPort As String)
            Connect(ComPort, 9600)
        End Sub

        ''' <summary>
        ''' BaudRate is ignored and no port is opened: in this stub, Connect only records the path
        ''' and checks that the file exists, where the reader library opens the serial port at that
        ''' rate.
        ''' </summary>
        Public Sub Connect(ByVal ComPort As String, ByVal BaudRate As Integer)
            mPath = ComPort
            mConnected = File.Exists(ComPort)
            LastResponseCode = If(mConnected, 0, ErrNoReader)
        End Sub

        Public Sub Connect(ByVal Connection As FTDIUSBConnection)
            Connect(Connection.DevicePath)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mConnected = False
            mBuffer.Clear()
        End Sub

        ''' <summary>Setters succeed while connected, and fail with a response code otherwise.</summary>
        Private Function Succeeds() As Boolean
            LastResponseCode = If(IsConnected, 0, ErrNoReader)
            Return LastResponseCode = 0
        End Function

        ''' <summary>
        ''' Like the setters below, this sends nothing and ignores its arguments in this stub: it
        ''' succeeds whenever the file exists, where a reader applies the setting and can reject it.
        ''' </summary>
        Public Function SetReaderBaudRate(ByVal BaudRate As Integer) As Boolean
            Return Succeeds()
        End Function

        Public Function GetRegion(ByRef Region As RegionCodes) As Boolean
            Region = mRegion
            Return Succeeds()
        End Function

        Public Function SetRegion(ByVal Region As RegionCodes) As Boolean
            mRegion = Region
            Return Succeeds()
        End Function

        Public Function SetProtocol(ByVal Protocol As Byte) As Boolean
            Return Succeeds()
        End Function

        Public Function SetReaderConfiguration(ByVal Code As ReaderConfigCode, ByVal Value As Byte) As Boolean
            Return Succeeds()
        End Function

        Public Function SetReadTxPower(ByVal Power_cdBm As UShort) As Boolean
            ReadTxPower = Power_cdBm
            Return Succeeds()
        End Function

        Public Function SetWriteTxPower(ByVal Power_cdBm As UShort) As Boolean
            WriteTxPower = Power_cdBm
            Return Succeeds()
        End Function

        Public Function SetReadPlan(ByVal ReadAntennas As Antennas, ByVal WriteAntennas As Antennas) As Boolean
            Return Succeeds()
        End Function

        Public Function SetProtocolConfiguration(ByVal Protocol As ProtocolValue, ByVal Parameter As Byte, ByVal Option1 As Byte?, ByVal Option2 As Byte?) As Boolean
            Return Succeeds()
        End Function

        Public Function GetReaderTemperature(ByRef DegreesC As Byte) As Boolean
            ' Always reports 25 °C in this stub instead of reading the reader's sensor.
            DegreesC = 25
            Return Succeeds()
        End Function

        ''' <summary>Reads the tags now in the field into the reader's buffer.</summary>
        Public Function Gen2ReadTags(ByRef TagCount As Byte, ByVal TimeOut_ms As UShort) As Boolean
            ' TimeOut_ms is ignored in this stub; the read returns the file's contents at once.
            TagCount = 0
            If Not Succeeds() Then Return False
            Dim Lines() As String
            Try
                Lines = File.ReadAllLines(mPath)
            Catch ex As IOException
                LastResponseCode = ErrNoReader
                Return False
            End Try
            mBuffer.Clear()
            For Each Line As String In Lines
                Dim Tag As C1G2.RFIDTag = ParseTag(Line)
                If Tag IsNot Nothing Then mBuffer.Add(Tag)
            Next
            TagCount = CByte(Math.Min(mBuffer.Count, 255))
            Return True
        End Function

        ''' <summary>
        ''' Selection, Bank, WordAddress and CountOnly are ignored in this stub: the TID comes from
        ''' the file line, not from a memory read.
        ''' </summary>
        Public Function Gen2ReadTagsWithTid(ByVal Selection As AntennaSelection, ByVal Bank As C1G2.MemoryBank, ByVal WordAddress As Integer, ByVal CountOnly As Byte, ByVal TimeOut_ms As UShort, ByRef TagCount As Byte) As Boolean
            Return Gen2ReadTags(TagCount, TimeOut_ms)
        End Function

        ''' <summary>Hands over the next batch of buffered tags.</summary>
        Public Function GetBufferedTagsGen2(ByVal Flags As MetaDataFlags, ByRef Tags As List(Of C1G2.RFIDTag)) As Boolean
            Dim Count As Integer = Math.Min(BatchSize, mBuffer.Count)
            Tags = mBuffer.GetRange(0, Count)
            mBuffer.RemoveRange(0, Count)
            Return Succeeds()
        End Function

        Public Function GetBufferedTagsGen2Count(ByRef Count As Integer) As Boolean
            Count = mBuffer.Count
            Return Succeeds()
        End Function

        Private Shared Function ParseTag(ByVal Line As String) As C1G2.RFIDTag
            Dim Fields() As String = Line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If Fields.Length < 2 Then Return Nothing
            Dim Tid As String = Fields(1).Replace(",", "")
            Dim Words As New List(Of UShort)
            Try
                For i As Integer = 0 To Tid.Length - 4 Step 4
                    Words.Add(Convert.ToUInt16(Tid.Substring(i, 4), 16))
                Next
            Catch ex As FormatException
                Return Nothing
            End Try
            Dim Tag As New C1G2.RFIDTag With {.Epc = Fields(0), .TagData = Words.ToArray(), .Antenna = 1}
            If Fields.Length > 2 Then Integer.TryParse(Fields(2), Tag.Antenna)
            If Fields.Length > 3 Then SByte.TryParse(Fields(3), Tag.RSSI)
            Return Tag
        End Function
    End Class
End Namespace
