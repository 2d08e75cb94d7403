Imports System.IO.Ports
Imports System.Text
Imports NorthernApex.Logger

Namespace Visibility_Portal_RG
Public Class SerialPortControl
    Inherits NorthernApex.Threading.ThreadManager

#Region "Events and Delegates"
    Public Delegate Sub DataRxDelegate(ByVal Sender As SerialPortControl, ByVal Data() As Byte, ByVal Count As Integer)
    Public Event DataRx As DataRxDelegate

    Public Delegate Sub LineRxDelegate(ByVal Sender As SerialPortControl, ByVal Line As String)
    Public Event LineRx As LineRxDelegate

    Public Delegate Sub StatusChangedDelegate(ByVal sender As SerialPortControl, ByVal IsEnabled As Boolean, ByVal IsOpen As Boolean)
    Public Event StatusChanged As StatusChangedDelegate

#End Region

#Region "Member Declarations"
    'Member declarations
    Protected mSerialPort As SerialPort = Nothing
    Protected mIsEnabled As Boolean = False
    ''' <summary>
    ''' Manual-reset events stay set until the worker resets them, so repeated calls count as one
    ''' request. If both are pending, the request opposite to the current state wins, and the other
    ''' is reset unhandled.
    ''' </summary>
    Protected mEnablePort As New System.Threading.ManualResetEvent(False)
    Protected mDisablePort As New System.Threading.ManualResetEvent(False)

    'Encoding used to convert between bytes and characters
    Protected mEncoding As Encoding = Encoding.UTF8
    'Decoder of mEncoding; it keeps the first bytes of a character split between two reads
    Protected mDecoder As Decoder = mEncoding.GetDecoder()

    'Indicates what mode the port will process received data in
    Public Enum PortRxMode
        [Byte]
        Line
    End Enum
    ''' <summary>
    ''' Defaults to Byte, the first enum value, so LineRx is not raised until RxMode is set to Line.
    ''' </summary>
    Protected mRxMode As PortRxMode

    'Line delimiter, used by LineRx event
    Protected mLineDelimiter As String = Environment.NewLine
    Protected mPartialLine As String = ""
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The port is only created here. It opens after EnablePort once the worker thread runs.
    ''' </summary>
    Public Sub New(Optional ByVal PortName As String = "COM1", _
                   Optional ByVal BaudRate As Integer = 9600, _
                   Optional ByVal Parity As Parity = IO.Ports.Parity.None, _
                   Optional ByVal DataBits As Integer = 8, _
                   Optional ByVal StopBits As StopBits = IO.Ports.StopBits.One, _
                   Optional ByVal Handshake As Handshake = IO.Ports.Handshake.None)
        'Create the serial port
        mSerialPort = New SerialPort(PortName, BaudRate, Parity, DataBits, StopBits)
        mSerialPort.Handshake = Handshake

        'Hook up the DataReceived event handler
        AddHandler mSerialPort.DataReceived, AddressOf mSerialPort_DataReceived
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property IsEnabled() As Boolean
        Get
            Return mIsEnabled
        End Get
    End Property

    Public Property RxMode() As PortRxMode
        Get
            Return mRxMode
        End Get
        Set(ByVal Value As PortRxMode)
            mRxMode = Value
        End Set
    End Property

    Public Property PortName() As String
        Get
            Return mSerialPort.PortName
        End Get
        Set(ByVal Value As String)
            mSerialPort.PortName = Value
        End Set
    End Property

    Public Property BaudRate() As Integer
        Get
            Return mSerialPort.BaudRate
        End Get
        Set(ByVal Value As Integer)
            mSerialPort.BaudRate = Value
        End Set
    End Property

    Public Property Parity() As Parity
        Get
            Return mSerialPort.Parity
        End Get
        Set(ByVal Value As Parity)
            mSerialPort.Parity = Value
        End Set
    End Property

    Public Property DataBits() As Integer
        Get
            Return mSerialPort.DataBits
        End Get
        Set(ByVal Value As Integer)
            mSerialPort.DataBits = Value
        End Set
    End Property

    Public Property StopBits() As StopBits
        Get
            Return mSerialPort.StopBits
        End Get
        Set(ByVal Value As StopBits)
            mSerialPort.StopBits = Value
        End Set
    End Property

    Public Property Handshake() As Handshake
        Get
            Return mSerialPort.Handshake
        End Get
        Set(ByVal Value As Handshake)
            mSerialPort.Handshake = Value
        End Set
    End Property

    Public Property ReceivedBytesThreshold() As Integer
        Get
            Return mSerialPort.ReceivedBytesThreshold
        End Get
        Set(ByVal Value As Integer)
            mSerialPort.ReceivedBytesThreshold = Value
        End Set
    End Property

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return mSerialPort.IsOpen
        End Get
    End Property

    Public Property Encoding() As Encoding
        Get
            Return mEncoding
        End Get
        Set(ByVal Value As Encoding)
            ' Rejected because GetBytes and GetDecoder are called on it without a check.
            If Value Is Nothing Then Throw New ArgumentNullException("Encoding")
            mEncoding = Value
            mDecoder = Value.GetDecoder()
        End Set
    End Property

    Public Property LineDelimiter() As String
        Get
            Return mLineDelimiter
        End Get
        Set(ByVal Value As String)
            ' Nothing or "" makes String.Split split on whitespace. A new delimiter applies from
            ' the next read, including to text already kept in mPartialLine.
            mLineDelimiter = Value
        End Set
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "SerialPortControl"
        End Get
    End Property
#End Region

#Region "Serial Port Enable/Disable Methods"
    Public Sub EnablePort()
        'Flag request to enable the port
        mEnablePort.Set()
    End Sub

    Public Sub DisablePort()
        'Flag request to disable the port
        mDisablePort.Set()
    End Sub
#End Region

#Region "Transmit methods"
    Public Overridable Function Send(ByVal Text As String) As Boolean
        ' Text must not be Nothing, because GetBytes is called outside any Try.
        Dim Buffer As Byte() = mEncoding.GetBytes(Text)
        Return Send(Buffer, Buffer.Length)
    End Function

    Public Overridable Function Send(ByVal Buffer As Byte()) As Boolean
        Return Send(Buffer, Buffer.Length)
    End Function

    ''' <summary>
    ''' A closed port, or a Count larger than Buffer, makes Write throw; this is logged and False is
    ''' returned.
    ''' </summary>
    Public Overridable Function Send(ByVal Buffer As Byte(), ByVal Count As Integer) As Boolean
        Try
            'Clear in/out buffers
            mSerialPort.DiscardInBuffer()
            mSerialPort.DiscardOutBuffer()

            'Transmit data
            mSerialPort.Write(Buffer, 0, Count)
            Return True

            'Return True to indicate success
        Catch ex As Exception
            'Log errors
            log.Log(LogLevel.Warning, "Exception in Send(Byte(),Integer): {0}", ex)
            Return False
        End Try
    End Function
#End Region

#Region "Thread Execution - Where the interesting stuff happens"
    Protected Overrides Sub ThreadMain()
        Try
            Dim Events() As System.Threading.WaitHandle = { _
                StopSignal, _
                mEnablePort, _
                mDisablePort _
            }
            Dim Exiting As Boolean = False
            ' The first open attempt after enabling is due at once. Failed attempts push it 5000
            ' ms later.
            Dim NextTry As DateTime = Date.Now
            Dim PollTimeout As Integer
            Dim TimeWait As Double

            'Loop until signaled to exit
            Do
                Try
                    ' A zero timeout only polls. Stop is checked first, so it wins over pending
                    ' enable or disable requests.
                    If StopSignal.WaitOne(0, False) Then
                        'The StopSignal event was detected, time to exit
                        Exiting = True

                    ElseIf mIsEnabled Then
                        If mDisablePort.WaitOne(0, False) Then
                            'The mDisablePort event was detected, close port and change status
                            mDisablePort.Reset()
                            If mSerialPort.IsOpen Then mSerialPort.Close()
                            mIsEnabled = False
                            OnStatusChanged(mIsEnabled, mSerialPort.IsOpen)

                        ElseIf Not mSerialPort.IsOpen Then
                            'Port is enabled but not open, attempt to open at regular intervals
                            If DateTime.Now >= NextTry Then
                                If TryOpenPort() Then
                                    OnStatusChanged(mIsEnabled, mSerialPort.IsOpen)
                                Else
                                    NextTry = DateTime.Now.AddMilliseconds(5000)
                                End If
                            End If
                        End If

                        'Reset enable requests while already enabled
                        If mEnablePort.WaitOne(0, False) Then mEnablePort.Reset()

                    Else
                        If mEnablePort.WaitOne(0, False) Then
                            'The mEnablePort event was detected, enable port, change status and try to open
                            mEnablePort.Reset()
                            mIsEnabled = True
                            ' Enabled is reported before the open attempt, so listeners see it
                            ' even when the port cannot be opened yet.
                            OnStatusChanged(mIsEnabled, mSerialPort.IsOpen)
                            If TryOpenPort() Then
                                OnStatusChanged(mIsEnabled, mSerialPort.IsOpen)
                            Else
                                NextTry = DateTime.Now.AddMilliseconds(5000)
                            End If
                        End If

                        'Reset disable requests while already disabled
                        If mDisablePort.WaitOne(0, False) Then mDisablePort.Reset()
                    End If

                    'Wait for a signal, or until the next attempt to open the port is due
                    PollTimeout = 100
                    ' Shortens the wait when the next open attempt is due within 100 ms. For
                    ' example, an attempt due in 40 ms gives a 40 ms wait.
                    If mIsEnabled And mSerialPort.IsOpen = False Then
                        TimeWait = (NextTry - DateTime.Now).TotalMilliseconds
                        If (0 <= TimeWait) AndAlso (TimeWait < PollTimeout) Then
                            PollTimeout = CInt(TimeWait)
                        End If
                    End If

                    ' The returned index is ignored because every signal is checked again at the
                    ' top of the loop.
                    Threading.WaitHandle.WaitAny(Events, PollTimeout, True)

                Catch ex As Exception
                    'Log errors
                    log.Log(LogLevel.Warning, "Exception in thread: {0}", ex)
                End Try

                'Keep executing until signaled to exit
            Loop Until Exiting

            'Close the port before exiting
            CloseSerialPort()

        Catch ex As Exception
            'Log errors
            log.Log(LogLevel.Warning, "Exception in thread: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs once the loop exits. Afterwards mSerialPort is Nothing, the port properties throw, and
    ''' Send returns False.
    ''' </summary>
    Private Sub CloseSerialPort()
        If mSerialPort IsNot Nothing Then
            'Close the serial port
            mSerialPort.Close()

            'Dispose of the serial port
            mSerialPort.Dispose()
            mSerialPort = Nothing
        End If
    End Sub

    Protected Function TryOpenPort() As Boolean
        'Attempt to open the serial port
        If Not mSerialPort.IsOpen Then
            Try
                mSerialPort.Open()
            Catch ex As Exception
                'Log the error each time the error message changes
                Static LastError As String = ""
                If ex.Message <> LastError Then
                    log.Log(LogLevel.Warning, "Exception opening port: {0}", ex)
                    LastError = ex.Message
                End If
            End Try
        End If
        ' Also returns True when the port was already open.
        Return mSerialPort.IsOpen
    End Function

    ''' <summary>
    ''' Handler exceptions are logged, not rethrown, so a failing handler cannot end the worker
    ''' loop. Handlers after the failing one are not called.
    ''' </summary>
    Protected Overridable Sub OnStatusChanged(ByVal IsEnabled As Boolean, ByVal IsOpen As Boolean)
        Try
            RaiseEvent StatusChanged(Me, IsEnabled, IsOpen)
        Catch ex As Exception
            'Log errors
            log.Log(LogLevel.Warning, "Exception in OnStatusChanged: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' SerialPort raises this on a thread-pool thread, so DataRx and LineRx are raised there, not
    ''' on the worker thread.
    ''' </summary>
    Protected Sub mSerialPort_DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        Try
            Dim ByteCount As Integer = mSerialPort.BytesToRead

            ' The event can fire with no bytes waiting, and zero skips processing.
            If ByteCount > 0 Then
                'Copy the number of bytes specified by ByteCount to Data array
                Dim Data(ByteCount - 1) As Byte
                Dim NumBytesRead As Integer = mSerialPort.Read(Data, 0, ByteCount)

                'Process received data (default is to OnDataRx event to notify users)
                ProcessRxData(Data, NumBytesRead)
            End If

        Catch ex As Exception
            'Log errors
            log.Log(LogLevel.Warning, "Exception in mSerialPort_DataReceived: {0}", ex)
        End Try
    End Sub
#End Region

#Region "Receive methods"
    Protected Overridable Sub ProcessRxData(ByVal Data() As Byte, ByVal Count As Integer)
        If mRxMode = PortRxMode.Byte Then
            'Data is binary, send raw received data
            OnDataRx(Data, Count)
        Else
            'Data is text, break into lines before passing
            ProcessLines(Data, Count, mLineDelimiter)
        End If
    End Sub

    Protected Sub ProcessLines(ByVal Data() As Byte, ByVal Count As Integer, ByVal Delimiter As String)
        Try
            ' Text left after the last delimiter on an earlier read is put in front of the new
            ' data, so a line split across several DataReceived events is rebuilt before
            ' splitting. The decoder does the same for a character split between two reads.
            Dim Chars(mDecoder.GetCharCount(Data, 0, Count) - 1) As Char
            Dim Str As String = mPartialLine & New String(Chars, 0, mDecoder.GetChars(Data, 0, Count, Chars, 0))

            If Str IsNot Nothing Then
                'Return if empty string
                If Str.Length <= 0 Then Exit Sub

                'Split the string into lines
                Dim Split() As String = {Delimiter}
                ' StringSplitOptions.None keeps empty entries. With the delimiter CRLF, "A" CRLF
                ' "B" CRLF "C" gives A, B, C: A and B are raised and "C" is kept. Data ending in
                ' CRLF leaves "" as the kept part, and two delimiters in a row raise an empty
                ' line.
                Dim Lines() As String = Str.Split(Split, StringSplitOptions.None)

                'Return if nothing was split
                If Lines.Length <= 0 Then Exit Sub

                'If there is no complete line, save the partial data for later
                If Lines.Length = 1 Then
                    ' No delimiter was found, so the whole text is kept and keeps growing until a
                    ' delimiter arrives.
                    mPartialLine = Lines(0)
                    Exit Sub
                End If

                'Save last partial line and remove from array
                mPartialLine = Lines(Lines.Length - 1)
                ' Lines has at least two entries here, so removing the last one leaves at least
                ' one complete line.
                ReDim Preserve Lines(Lines.Length - 2)

                'Call OnLineRx() for each complete line
                Dim Line As String
                For Each Line In Lines
                    OnLineRx(Line)
                Next
            End If

        Catch ex As Exception
            'Log errors
            log.Log(LogLevel.Warning, "Exception in ProcessLines(): {0}", ex)
        End Try
    End Sub

    Protected Overridable Sub OnDataRx(ByVal Data() As Byte, ByVal Count As Integer)
        Try
            RaiseEvent DataRx(Me, Data, Count)
        Catch ex As Exception
            'Log errors
            log.Log(LogLevel.Warning, "Exception in OnDataRx: {0}", ex)
        End Try
    End Sub

    Protected Overridable Sub OnLineRx(ByVal Line As String)
        Try
            RaiseEvent LineRx(Me, Line)
        Catch ex As Exception
            'Log errors
            log.Log(LogLevel.Warning, "Exception in OnDataRx: {0}", ex)
        End Try
    End Sub
#End Region

End Class
End Namespace
