' Runs a background worker that connects to an RFID reader through MercuryComm, configures it, and
' reports the Gen2 tags it reads as tag observations. Public methods post CtrlEvent commands to
' mCommandQueue or change settings and signal mConfigurationChangeEvent. ThreadMain drains the
' queue, applies pending settings, and then waits on the stop, queue and poll handles. While
' mPollReaderEvent is set, each pass runs an inventory that reads the TID bank. HandleProductTags
' then uses the shared TagManager, keyed by each tag's TID string, so only the first sighting of a
' tag raises TagObserved. Build the control with Create before calling Connect, so the tag manager
' exists by the first inventory.
Imports System.Threading
Imports NorthernApex
Imports NorthernApex.Threading
Imports NorthernApex.RFID.EPCglobal.TDS
Imports NorthernApex.RFID.ThingMagic
Imports NorthernApex.CabineTRACK.Omega

Namespace Visibility_Portal_RG
    Public Class M5eControl
        Inherits ThreadManager
        ''' <summary>
        ''' States reported to StatusChange listeners, either through SetState or raised directly.
        ''' </summary>
        Public Enum CtrlState
            Idle
            Initializing
            ReadingTag
            WritingTag
            Gen2Inventory
            Gen2AutoInventory
            GetReaderStatus
            Gen2WriteEPC
            KillingTag
            MassTagClear
            Stopped
            Faulted
        End Enum
        ''' <summary>
        ''' Command and notification identifiers carried by CtrlEvent through the command queue to
        ''' ProcessPostedMessage.
        ''' </summary>
        Public Enum CtrlEventId
            ReadTagStart


            ReadTagStop
            ReadTag
            ReadTagWithTID
            TagRead


            WriteTagStart
            WriteTagStop
            ReWriteTagStart
            ReWriteTagStop


            KillTagStart
            KillTagStop
            TagKilled
            TagKillFailed
            TagWritten
            TagWriteFailed
            ProcessTimeout
            GetReaderStatus
            MassTagClearStart
            MassTagClearStop


        End Enum
        ''' <summary>
        ''' A queued command: an id plus an optional payload that ProcessPostedMessage can inspect.
        ''' </summary>
        Public Class CtrlEvent


            Public EventId As CtrlEventId
            Public Data As Object


            Public Sub New(ByVal EventId As CtrlEventId)
                Me.New(EventId, Nothing)
            End Sub
            Public Sub New(ByVal EventId As CtrlEventId, ByVal Data As Object)
                Me.EventId = EventId
                Me.Data = Data
            End Sub


            ''' <summary>
            ''' Gives just the id when there is no payload, for example "ReadTagStart", or the id
            ''' followed by ", Data=" and the payload's text.
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim sRet As String
                sRet = Me.EventId.ToString()


                If (Me.Data IsNot Nothing) Then sRet = sRet & ", Data=" & Me.Data.ToString()


                Return sRet


            End Function
        End Class
        ''' <summary>
        ''' One sighting of a tag: its decoded EPC, the antenna and RSSI it was seen with, and
        ''' optionally its TID words.
        ''' </summary>
        Public Class TagActivity
            Public EPCTag As EPCEncoding
            Public Antenna As Integer
            Public RSSI As SByte
            Public SerializedTID As List(Of UShort)


            Public Sub New(ByVal Tag As EPCEncoding, ByVal Ant As Integer, ByVal RSSI As SByte)
                Me.EPCTag = Tag
                Me.Antenna = Ant
                Me.RSSI = RSSI
            End Sub
            ''' <summary>
            ''' EPCMemory overloads decode the raw memory first, so EPCTag always holds the decoded
            ''' form.
            ''' </summary>
            Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte)
                Me.New(Tag.Decode(), Ant, RSSI)
            End Sub
            Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte, ByVal SerializedTID As List(Of UShort))
                Me.New(Tag, Ant, RSSI)


                ' The TID words are copied into a new list, so later changes to the caller's list
                ' do not alter this record; a Nothing TID leaves SerializedTID as Nothing.
                If (SerializedTID IsNot Nothing) Then
                    Me.SerializedTID = New List(Of UShort)
                    Me.SerializedTID.AddRange(SerializedTID)
                End If
            End Sub
            Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte, ByVal SerializedTID() As UShort)
                Me.New(Tag, Ant, RSSI)


                If (SerializedTID IsNot Nothing) Then
                    Me.SerializedTID = New List(Of UShort)
                    Me.SerializedTID.AddRange(SerializedTID)
                End If
            End Sub


            ''' <summary>
            ''' Returns Nothing when the decoded EPC is some other encoding.
            ''' </summary>
            Public Function Omega128Tag() As OMEGA128
                Return TryCast(Me.EPCTag, OMEGA128)
            End Function
            Public Function SerializedTIDAsBytes() As Byte()
                Dim bw As New Utility.ByteWriter()


                bw.Write(Me.SerializedTID)


                Return bw.ToBytes()


            End Function


            ''' <summary>
            ''' This string is the key the TagManager uses to match sightings. Both a missing and an
            ''' empty TID give Nothing.
            ''' </summary>
            Public ReadOnly Property SerializedTIDString() As String
                Get
                    If (Me.SerializedTID Is Nothing OrElse Me.SerializedTID.Count = 0) Then
                        Return Nothing
                    End If


                    Return Utility.ArrayEx.AsString(Me.SerializedTID.ToArray(), ", ", "")
                End Get
            End Property


            ''' <summary>
            ''' Any failure while formatting falls back to "Null", the same text used when there is
            ''' no EPC.
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim sRet As String = ""


                Try
                    If (Me.EPCTag IsNot Nothing) Then
                        sRet = String.Format("EPCTag:{0}, Ant#:{1}, RSSI:{2}", Me.EPCTag.ToString(), Me.Antenna.ToString(), Me.RSSI.ToString())


                        If (Me.SerializedTID IsNot Nothing) Then
                            sRet = sRet & ", SerializedTID: {" & Utility.ArrayEx.AsString(Me.SerializedTID.ToArray(), ", ", "") & "}"
                        End If


                    Else
                        sRet = "Null"
                    End If
                Catch ex As Exception
                    sRet = "Null"
                End Try
                Return sRet
            End Function
        End Class


        Public Delegate Sub ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
        Public Delegate Sub TagObservedDelegate(ByVal sender As Object, ByVal TagObs As NorthernApex.CabineTRACK.Omega.TagObservation)
        Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As M5eControl, ByVal TagList As List(Of C1G2.RFIDTag))
        Public Delegate Sub StatusChangeDelegate(ByVal sender As M5eControl, ByVal Status As CtrlState)
        Public Delegate Sub ReaderInformationChangeDelegate(ByVal sender As M5eControl, ByVal ReaderInfo As NorthernApex.RFID.ThingMagic.ReaderInformation, ByVal ReaderSerialNumber As String)

        ''' <summary>
        ''' These events are raised from inside the worker loop, so handlers run on the thread that
        ''' runs ThreadMain.
        ''' </summary>
        Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
        Public Event TagObserved As TagObservedDelegate
        Public Event RFIDTagsRead As RFIDTagsReadDelegate
        Public Event StatusChange As StatusChangeDelegate

        Public Event ReaderInformationChange As ReaderInformationChangeDelegate
        Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
        Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
        Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 60000
        ''' <summary>
        ''' How long, in milliseconds, an idle connected pass waits before probing the reader's
        ''' temperature as a health check.
        ''' </summary>
        Protected mWakeupInterval As Integer = DEFAULT_WAKEUP_INTERVAL_MS
        ''' <summary>
        ''' This one MercuryComm instance is disposed and reconnected in place by OpenReader and
        ''' OpenComPortReader; it is not replaced while it exists.
        ''' </summary>
        Protected mMercuryComm As New MercuryComm
        Protected mReaderSerialNumber As String
        Protected mComPort As String = ""
        Protected mSerialNumber As String = ""
        Protected mAntenna As Antennas = Antennas.All
        Protected mTempDegreesC As Byte
        Protected mUseMultiAntenna As Boolean = True
        Protected mTxPower_dBm As Double = 30.0
        Protected mGen2StartingQ As Byte = 4
        Protected mGen2Session As C1G2.Session = C1G2.Session.S1
        Protected mGen2Target As C1G2.Target = C1G2.Target.A
        Protected mCommandQueue As Utility.BlockingQueue(Of CtrlEvent)
        Protected mCurrentState As CtrlState = CtrlState.Idle
        ''' <summary>
        ''' Stays False until the first successful configuration after connecting, then follows
        ''' ReadTagStart and ReadTagStop.
        ''' </summary>
        Protected mIsIdle As Boolean = False
        Protected mTagMgr As TagManager
        Protected mProcessTimeOutTimer As New System.Threading.Timer(AddressOf ProcessTimeOutTimerCallback, Nothing, Timeout.Infinite, Timeout.Infinite)
        Protected mProcessTimeOut_ms As Integer = 1000
        ''' <summary>
        ''' Set means poll: WaitAny returns index 2 on every pass while it stays set, giving
        ''' continuous inventories.
        ''' </summary>
        Protected mPollReaderEvent As System.Threading.ManualResetEvent
        ''' <summary>
        ''' Set when TX power or multi-antenna mode changes. ReconfigureReader resets it before
        ''' sending settings, so a change made during those calls is seen on the next pass.
        ''' </summary>
        Protected mConfigurationChangeEvent As System.Threading.ManualResetEvent
        ''' <summary>
        ''' Signalled by the ReadTagStop handler so StopReadTagWithWait can block until the worker
        ''' has actually stopped polling.
        ''' </summary>
        Protected mReadTagStopped As System.Threading.AutoResetEvent
        Protected Const ThreadSleep As Integer = 250
        ''' <summary>
        ''' Tried in this ascending order when opening the reader. The first rate that connects is
        ''' used.
        ''' </summary>
        Protected BaudRateList As List(Of Integer) = New List(Of Integer)(New Integer() {9600, 19200, 57600, 115200, 230400, 460800, 921600})

        ''' <summary>
        ''' The configuration event starts set, but ConfigureReader's call to ReconfigureReader
        ''' resets it during the first successful connect.
        ''' </summary>
        Public Sub New()
            Me.mCommandQueue = New Utility.BlockingQueue(Of CtrlEvent)(100)
            Me.mReadTagStopped = New System.Threading.AutoResetEvent(True)
            Me.mPollReaderEvent = New System.Threading.ManualResetEvent(True)
            Me.mConfigurationChangeEvent = New System.Threading.ManualResetEvent(True)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "M5ec Ctrl"
            End Get
        End Property


        ''' <summary>
        ''' Setting a COM port clears the serial number, and SerialNumber clears the port, so only
        ''' one connection method is ever configured.
        ''' </summary>
        Public Property ComPort() As String
            Get
                Return Me.mComPort
            End Get
            Set(ByVal value As String)
                Me.mComPort = value
                Me.mSerialNumber = Nothing
            End Set
        End Property
        Public ReadOnly Property Id() As String
            Get
                Return Me.mReaderSerialNumber
            End Get
        End Property
        Public Property SerialNumber() As String
            Get
                Return Me.mSerialNumber
            End Get
            Set(ByVal value As String)
                Me.mSerialNumber = value
                Me.mComPort = Nothing
            End Set
        End Property
        ''' <summary>
        ''' True only when the MercuryComm instance exists and reports a live connection. ThreadMain
        ''' uses this to choose between serving commands and reconnecting.
        ''' </summary>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return Me.mMercuryComm IsNot Nothing AndAlso Me.mMercuryComm.IsConnected


            End Get
        End Property
        Public ReadOnly Property IsIdle() As Boolean
            Get
                Return Me.mIsIdle
            End Get
        End Property
        Public Property UseMultiAntenna() As Boolean
            Get
                Return Me.mUseMultiAntenna
            End Get
            Set(ByVal value As Boolean)
                ' Only a real change signals the worker, so assigning the same value does not
                ' trigger a reconfiguration.
                If (Me.mUseMultiAntenna <> value) Then
                    Me.mUseMultiAntenna = value


                    ' ThreadMain picks up the change on its next connected pass.
                    Me.mConfigurationChangeEvent.Set()


                End If


            End Set
        End Property
        Public Property TxPower() As Double
            Get
                Return Me.mTxPower_dBm
            End Get
            Set(ByVal value As Double)
                ' The value is clamped before the comparison. If the reader reports a maximum of
                ' 31.5, both 35 and 40 become 31.5, and the second assignment is then no change.
                Me.CheckTxPowerBounds(value)


                If (Me.mTxPower_dBm <> value) Then
                    Me.mTxPower_dBm = value


                    Me.mConfigurationChangeEvent.Set()


                End If
            End Set
        End Property
        ''' <summary>
        ''' Clamps the value in place, within the limits the connected MercuryComm reports.
        ''' </summary>
        Private Sub CheckTxPowerBounds(ByRef NewPower As Double)
            If (NewPower < Me.MinTxPower_dBm) Then
                NewPower = Me.MinTxPower_dBm
            ElseIf (NewPower > Me.MaxTxPower_dBm) Then
                NewPower = Me.MaxTxPower_dBm
            End If
        End Sub
        ''' <summary>
        ''' Unlike TxPower, this setter and the Gen2 ones below do not signal the worker. New values
        ''' reach the reader at the next ReconfigureReader, for example on ReadTagStart or on a TX
        ''' power change.
        ''' </summary>
        Public Property Antenna() As Antennas
            Get
                Return Me.mAntenna
            End Get
            Set(ByVal value As Antennas)
                Me.mAntenna = value
            End Set
        End Property
        Public ReadOnly Property MinTxPower_dBm() As Double
            Get
                Return Me.mMercuryComm.MinTxPower_dBm
            End Get
        End Property
        Public ReadOnly Property MaxTxPower_dBm() As Double
            Get
                Return Me.mMercuryComm.MaxTxPower_dBm
            End Get
        End Property
        Public Property Gen2Session() As C1G2.Session
            Get
                Return Me.mGen2Session
            End Get
            Set(ByVal value As C1G2.Session)
                Me.mGen2Session = value
            End Set
        End Property
        Public Property Gen2Target() As C1G2.Target
            Get
                Return Me.mGen2Target
            End Get
            Set(ByVal value As C1G2.Target)
                Me.mGen2Target = value
            End Set
        End Property
        Public Property Gen2StartingQ() As Byte
            Get
                Return Me.mGen2StartingQ
            End Get
            Set(ByVal value As Byte)
                ' A Byte is never negative, so only the upper limit matters. Setting 16 or more is
                ' ignored silently and the previous Q is kept.
                If (value >= 0 AndAlso value <= 15) Then
                    Me.mGen2StartingQ = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Combines the fixed Name with the reader's serial number. Before any connection Id is
        ''' Nothing, so the key is just "M5ec Ctrl-".
        ''' </summary>
        Public ReadOnly Property ActivationKey() As String
            Get
                Return Me.Name & "-" & Me.Id
            End Get


        End Property
        ''' <summary>
        ''' The request is only queued; the worker acts on it during its next connected pass.
        ''' </summary>
        Public Sub StartReadTag(ByVal TimeOut_ms As Integer)
            Me.mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStart))
        End Sub
        Public Sub StopReadTag()
            Me.mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStop), True)
        End Sub


        ''' <summary>
        ''' Returns True only if the worker signals the stop within the timeout. The queue is served
        ''' only while connected, so without a reader this times out and logs an error.
        ''' </summary>
        Public Function StopReadTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
            Dim bRet As Boolean = False
            ' A signal left by an earlier stop must not count for this one.
            Me.mReadTagStopped.Reset()
            Me.StopReadTag()


            If (Me.mReadTagStopped.WaitOne(Timeout_ms, True)) Then
                bRet = True
            Else
                Logger.WriteEntry(Logger.LogLevel.Error, "Timed out waiting for tag reading to stop", New Object() {})
            End If
            Return bRet


        End Function
        ''' <summary>
        ''' A control with its tag manager. The poll event starts set, so tags are read as soon as
        ''' the reader connects.
        ''' </summary>
        Public Shared Function Create() As M5eControl
            ' Object initializer syntax sets mTagMgr right after New runs; New itself leaves the
            ' tag manager unset.
            Return New M5eControl() With {.mTagMgr = TagManager.Create()}
        End Function

        ''' <summary>
        ''' The serial number wins when both it and the COM port are set.
        ''' </summary>
        Public Sub ApplyConfiguration(ByVal Config As App.RFIDConfiguration)
            ' Assigning SerialNumber clears the COM port, so a leftover port setting cannot be
            ' used later.
            If (Not String.IsNullOrEmpty(Config.SerialNumber)) Then
                Me.SerialNumber = Config.SerialNumber
            Else
                Me.ComPort = Config.ComPort
            End If
            ' Goes through the TxPower setter, so the value is clamped and the worker is signalled
            ' to reconfigure.
            Me.TxPower = Config.TxPower_dBm
        End Sub

        Public Sub Connect()
            Me.Start()
        End Sub

        Public Sub Disconnect()
            Me.ShutDown(5000)
        End Sub

        ''' <summary>
        ''' Drops the reader connection; the thread connects again with the settings applied after
        ''' this call.
        ''' </summary>
        Public Sub Reset()
            ' The thread sees IsConnected turn False and calls InitializeReader on a later pass,
            ' reusing this same MercuryComm instance.
            Me.mMercuryComm.Dispose()
        End Sub

        ''' <summary>
        ''' Forgets the tags seen so far, so tags still in the field are reported again.
        ''' </summary>
        Public Sub ClearObservedTags()
            ' Swaps in an empty manager, so HandleProductTags treats every TID as new again.
            Me.mTagMgr = TagManager.Create()
        End Sub

        Public Sub DoPowerOnRepeaterRd(ByVal TimeOut_ms As Integer)
            Me.StartReadTag(TimeOut_ms)
        End Sub

        Public Function DoPowerOffRepeaterRd(ByVal Timeout_ms As Integer) As Boolean
            Return Me.StopReadTagWithWait(Timeout_ms)
        End Function

        ''' <summary>
        ''' The last error of InitializeReader, Nothing once connected.
        ''' </summary>
        Public Property LastErrMsg As String
        Public Property PowerRampStartupDelay As Integer
        Public Property MaxAntCheckRetries As Integer

        ''' <summary>
        ''' One pass either serves a connected reader or tries to connect. Exceptions inside a pass
        ''' are logged and reported as Faulted, and the loop keeps going.
        ''' </summary>
        Protected Overrides Sub ThreadMain()
            Dim nWaitRet As Integer = WaitHandle.WaitTimeout
            ' The order of this array matters: WaitAny returns the lowest signalled index, so stop
            ' beats commands and commands beat polling.
            Dim aryWaitHandles() As WaitHandle = New WaitHandle() {Me.StopEvent, Me.mCommandQueue.WaitHandle, Me.mPollReaderEvent}
            Dim bStopped As Boolean = False


            Do
                Try


                    ' Each pass first checks StopEvent, waiting up to 5 seconds only while no
                    ' reader is connected. When it is set, polling is disabled and the loop ends
                    ' after this pass.
                    If (Me.StopEvent.WaitOne(If(Me.IsConnected, 0, 5000), False)) Then
                        bStopped = True
                        Me.mPollReaderEvent.Reset()
                        Continue Do
                    End If


                    If (Me.IsConnected) Then


                        Do While (Me.mCommandQueue.IsEmpty = False)
                            Me.ProcessPostedMessage(Me.mCommandQueue.Dequeue())
                        Loop


                        ' A short wait that also paces polling. When no change is pending, each
                        ' connected pass pauses here 500 ms before waiting on the other handles.
                        If (Me.mConfigurationChangeEvent.WaitOne(500, False)) Then
                            Me.ReconfigureReader()
                        End If


                        nWaitRet = WaitHandle.WaitAny(aryWaitHandles, Me.mWakeupInterval, False)


                        Select Case nWaitRet


                            ' For stop, the next pass's StopEvent check ends the loop. For
                            ' commands, the next pass drains the queue.
                            Case 0, 1
                                ' Just wake up and do it again.


                            Case 2
                                ' Passes CountOnly as 0 with a 500 ms read timeout.
                                Me.AutoProcessTagsWithTIDMemoryBank(0, 500)


                            Case WaitHandle.WaitTimeout
                                ' Reached only when nothing was signalled for mWakeupInterval ms.
                                ' A failed temperature read drops the connection, so the next pass
                                ' reconnects through InitializeReader.
                                If (Me.mMercuryComm.GetReaderTemperature(Me.mTempDegreesC) = False) Then


                                    RaiseEvent StatusChange(Me, CtrlState.Faulted)


                                    Me.StopReader()
                                End If


                        End Select
                    Else
                        ' While disconnected, the StopEvent wait above takes up to 5 seconds, so
                        ' reconnect attempts are spaced by that wait.
                        Me.InitializeReader()
                    End If


                Catch ex As Exception
                    RaiseEvent StatusChange(Me, CtrlState.Faulted)


                    Logger.WriteEntry(Logger.LogLevel.Catch_Errors, "Exception: {0}", ex.Message)
                End Try

            Loop Until bStopped = True

            ' Thread is terminating
            Me.StopReader()
            RaiseEvent StatusChange(Me, CtrlState.Stopped)
        End Sub


        ''' <summary>
        ''' Runs on the worker thread, one queued event at a time, while the reader is connected.
        ''' Ids without a handler here are accepted and dropped.
        ''' </summary>
        Private Sub ProcessPostedMessage(ByVal CmdEvent As CtrlEvent)
            Select Case CmdEvent.EventId


                Case CtrlEventId.ReadTagStart
                    ' Sends pending settings such as antenna, session, target and Q before polling
                    ' starts, because those setters do not signal the worker.
                    Me.ReconfigureReader()
                    ' A fresh TagManager means every tag in the field is reported again for this
                    ' read session.
                    Me.mTagMgr = TagManager.Create()
                    Me.mPollReaderEvent.Set()
                    Me.mIsIdle = False
                    Me.SetState(CtrlState.Gen2AutoInventory)

                Case CtrlEventId.TagRead


                Case CtrlEventId.ReadTagStop
                    Me.mPollReaderEvent.Reset()
                    Me.SetState(CtrlState.Idle)
                    Me.mIsIdle = True
                    ' Set last, so a waiter in StopReadTagWithWait resumes only after polling is
                    ' disabled and the state is Idle.
                    Me.mReadTagStopped.Set()


                Case CtrlEventId.WriteTagStart

                Case CtrlEventId.WriteTagStop

                Case CtrlEventId.ReWriteTagStart

                Case CtrlEventId.ReWriteTagStop

                Case CtrlEventId.KillTagStart

                Case CtrlEventId.KillTagStop

                Case CtrlEventId.TagKilled

                Case CtrlEventId.TagKillFailed

                Case CtrlEventId.TagWritten
                    'Nothing to do

                Case CtrlEventId.TagWriteFailed
                    'Nothing to do

                Case CtrlEventId.ProcessTimeout

                Case CtrlEventId.GetReaderStatus

            End Select
        End Sub
        ''' <summary>
        ''' Raises StatusChange only when the state actually changes, but always stores it.
        ''' </summary>
        Protected Sub SetState(ByVal NewState As CtrlState)
            If (Me.mCurrentState <> NewState) Then
                RaiseEvent StatusChange(Me, NewState)
            End If


            Me.mCurrentState = NewState


        End Sub
        ''' <summary>
        ''' Called on each disconnected pass. Any error is stored in LastErrMsg and reported as
        ''' Faulted, and the next pass tries again.
        ''' </summary>
        Private Sub InitializeReader()
            Dim nBaudRate As Integer
            Dim sErrMsg As String = Nothing


            ' A starting value only; the open methods overwrite it with the baud rate that
            ' actually connected.
            nBaudRate = 9600
            RaiseEvent StatusChange(Me, CtrlState.Initializing)


            ' The serial number is preferred, so a USB connection is tried even when a COM port is
            ' also set.
            If (Not String.IsNullOrEmpty(Me.mSerialNumber)) Then
                sErrMsg = Me.OpenReader(Me.mSerialNumber, nBaudRate)
            ElseIf (Not String.IsNullOrEmpty(Me.mComPort)) Then
                sErrMsg = Me.OpenComPortReader(Me.mComPort, nBaudRate)
            Else
                sErrMsg = "Missing ComPort or serial number. Please fix you application configuration. Exiting this thread."


            End If
            Me.LastErrMsg = sErrMsg
            If (Not String.IsNullOrEmpty(sErrMsg)) Then
                RaiseEvent StatusChange(Me, CtrlState.Faulted)


                ' A short pause before returning, so the next attempt is not made at once.
                System.Threading.Thread.Sleep(M5eControl.ThreadSleep)


                Return
            End If
            ' For example, a reader found at 115200 is asked to switch to 230400. A reader already
            ' found at 230400 is left as is.
            If (nBaudRate <> 230400) Then
                ' Try to update the baud rate of the reader
                Me.mMercuryComm.SetReaderBaudRate(230400)


            End If


            ' Now configure the reader
            If (Me.ConfigureReader()) Then


                ' The serial number is captured only after configuration succeeds, so Id stays at
                ' its previous value until a connect fully completes.
                Me.mReaderSerialNumber = Me.mMercuryComm.SerialNumber
                RaiseEvent ConnectionStatusChanged(True)
                Me.mIsIdle = True
            Else
                ' Failed configuration disconnects the reader, so the next pass starts a fresh
                ' connect and configure.
                Me.StopReader()


            End If


        End Sub
        ''' <summary>
        ''' Disposes and reconnects the existing instance rather than creating a new one. Baud rates
        ''' are tried in list order; if the reader answers at 115200, three attempts fail first and
        ''' BaudRate comes back as 115200.
        ''' </summary>
        Private Function OpenComPortReader(ComPort As String, ByRef BaudRate As UInt32) As String
            If (Me.mMercuryComm Is Nothing) Then
                Me.mMercuryComm = New MercuryComm()
            Else
                Me.mMercuryComm.Dispose()
            End If


            If (Not String.IsNullOrEmpty(ComPort)) Then
                For Each BaudRate1 As Integer In Me.BaudRateList
                    Me.mMercuryComm.Connect(ComPort, BaudRate1)
                    If (Me.mMercuryComm.IsConnected) Then


                        BaudRate = CType(BaudRate1, UInt32)
                        ' Leaves the loop at the first rate that connects, keeping that connection
                        ' open.
                        GoTo done


                    End If


                Next
done:
            End If


            ' This is raised with the result on both success and failure.
            RaiseEvent ConnectionStatusChanged(Me.mMercuryComm.IsConnected)


            If (Me.mMercuryComm.IsConnected = False) Then
                Return "Unable to connect to RFID Reader"


            End If


            Return Nothing


        End Function
        ''' <summary>
        ''' Works like OpenComPortReader, but goes through an FTDI USB device found by serial
        ''' number. A new 8-data-bit, no-parity, one-stop-bit connection is built for each rate
        ''' tried.
        ''' </summary>
        Private Function OpenReader(SerialNumber As String, ByRef BaudRate As Int32) As String
            If (Me.mMercuryComm Is Nothing) Then
                Me.mMercuryComm = New MercuryComm()
            Else
                Me.mMercuryComm.Dispose()
            End If


            If (Not String.IsNullOrEmpty(SerialNumber)) Then
                For Each BaudRate1 As Integer In Me.BaudRateList
                    Dim ftdiCon As FTDI.FTDIUSBConnection = FTDI.FTDIUSBConnection.GetUSBConnection(SerialNumber, BaudRate1, FTDI.FTDI.Data_Bits.BITS_8, FTDI.FTDI.Parity.NONE, FTDI.FTDI.Stop_Bits.STOP_BITS_1)


                    Me.mMercuryComm.Connect(ftdiCon)
                    If (Me.mMercuryComm.IsConnected) Then


                        BaudRate = BaudRate1
                        GoTo done
                    End If
                Next
            End If


done:

            RaiseEvent ConnectionStatusChanged(Me.mMercuryComm.IsConnected)

            If (Me.mMercuryComm.IsConnected = False) Then
                Return "Unable to connect to RFID Reader"


            End If


            Return Nothing


        End Function


        ''' <summary>
        ''' Disposes only a live connection, but always raises ConnectionStatusChanged(False). The
        ''' return value is always 0.
        ''' </summary>
        Private Function StopReader() As Integer
            If (Not Me.mMercuryComm Is Nothing) Then
                If (Me.mMercuryComm.IsConnected) Then
                    Me.mMercuryComm.Dispose()
                End If
            End If


            RaiseEvent ConnectionStatusChanged(False)


            Return 0
        End Function
        ''' <summary>
        ''' Each step runs only if every earlier step succeeded. The first failure skips the rest
        ''' and makes the result False, which makes InitializeReader disconnect.
        ''' </summary>
        Private Function ConfigureReader() As Boolean
            Dim bRet As Boolean = False
            ' Starts as NA, so NA is what SetRegion sends if GetRegion leaves the variable
            ' unchanged.
            Dim swReaderRegion As RegionCodes = RegionCodes.NA


            ' Reads the reader's current region so the same region can be written back after the
            ' protocol is set.
            Me.mMercuryComm.GetRegion(swReaderRegion)


            bRet = Me.mMercuryComm.SetProtocol(5)


            If (bRet) Then
                bRet = Me.mMercuryComm.SetRegion(swReaderRegion)
            End If


            If (bRet) Then
                bRet = Me.mMercuryComm.SetReaderConfiguration(ReaderConfigCode.PowerAndPortCheck, CType(0, Byte))
            End If
            If (bRet) Then
                bRet = Me.mMercuryComm.SetReaderConfiguration(ReaderConfigCode.AntennaPortSwitchGPO, CType(0, Byte))
            End If
            If (bRet) Then
                bRet = Me.mMercuryComm.SetReaderConfiguration(ReaderConfigCode.GPIODebouncingInputs, CType(0, Byte))
            End If


            ' And does not short-circuit, so ReaderInfo is read even after an earlier step failed.
            ' The result of the pulse-width call is not part of the return value.
            If (bRet And Me.mMercuryComm.ReaderInfo.HardwareVersion = M5eHardwareVersions.IntegratedWithShortCables) Then
                Me.mMercuryComm.SetReaderConfiguration(ReaderConfigCode.PulseWidthMicroSec, CType(100, Byte))


            End If
            If (bRet) Then
                ' Finishes by sending the adjustable settings, so a fresh connection gets the same
                ' TX power, antenna and Gen2 settings as a later reconfiguration.
                bRet = Me.ReconfigureReader()


            End If
            Return bRet


        End Function
        ''' <summary>
        ''' Sends the user-adjustable settings in a short-circuit chain. The first failed call skips
        ''' the rest and returns False.
        ''' </summary>
        Private Function ReconfigureReader() As Boolean
            Dim bRet As Boolean = True


            Me.mConfigurationChangeEvent.Reset()


            ' Clamps the stored field itself, so the value kept also respects the limits of the
            ' reader now connected.
            Me.CheckTxPowerBounds(Me.mTxPower_dBm)
            ' Power is sent in tenths of a dBm and rounded to the nearest whole unit, so the
            ' default 30.0 dBm goes out as 300.
            bRet = Me.mMercuryComm.SetReadTxPower(CType(Me.mTxPower_dBm * 10, UInt16))
            If (bRet) Then
                bRet = Me.mMercuryComm.SetWriteTxPower(CType(Me.mTxPower_dBm * 10, UInt16))
            End If


            If (bRet) Then
                ' The same antenna selection is passed for both arguments.
                bRet = Me.mMercuryComm.SetReadPlan(Me.mAntenna, Me.mAntenna)


            End If
            If (bRet) Then
                ' Sends the session, then the dynamic Q algorithm, then the target, and finally
                ' the starting Q under the same key as the algorithm.
                bRet = Me.mMercuryComm.SetProtocolConfiguration(ProtocolValue.Gen2, CType(&H0, Byte), Nothing, CType(Me.mGen2Session, Byte))
            End If
            If (bRet) Then
                bRet = Me.mMercuryComm.SetProtocolConfiguration(ProtocolValue.Gen2, CType(&H12, Byte), CType(C1G2.Q.DynamicQAlgorithm, Byte), Nothing)
            End If
            If (bRet) Then
                bRet = Me.mMercuryComm.SetProtocolConfiguration(ProtocolValue.Gen2, CType(&H1, Byte), CType(0, Byte), CType(Me.mGen2Target, Byte))
            End If


            If (bRet) Then


                bRet = Me.mMercuryComm.SetProtocolConfiguration(ProtocolValue.Gen2, CType(&H12, Byte), Nothing, Me.mGen2StartingQ)


            End If
            Return bRet
        End Function
        ''' <summary>
        ''' Reads a batch of tags, fetches the buffered ones only when the count is above zero, and
        ''' always raises RFIDTagsRead, with an empty list after an error.
        ''' </summary>
        Private Sub AutoProcessTags(Optional ByVal TimeOutMs As UInt16 = 500)
            Dim aryTags As New List(Of C1G2.RFIDTag)
            Dim MetaData As New List(Of C1G2.RFIDTag)
            Dim bRetVal As Boolean = False
            Dim nTagCount As Byte


            Try
                bRetVal = Me.mMercuryComm.IsConnected


                bRetVal = Me.mMercuryComm.Gen2ReadTags(nTagCount, TimeOutMs)


                If (bRetVal) Then
                    If (nTagCount > 0) Then
                        bRetVal = Me.mMercuryComm.GetBufferedTagsGen2(MetaDataFlags.All, aryTags)
                    End If
                End If


                ' Faulted is raised only when the call failed and the reader reported a nonzero
                ' response code; a failure with code 0 is treated as no tags.
                If (bRetVal) Then
                ElseIf (Me.mMercuryComm.LastResponseCode <> 0) Then
                    RaiseEvent StatusChange(Me, CtrlState.Faulted)


                End If


                MetaData.AddRange(aryTags)


            Catch ex As Exception
                Logger.WriteEntry(Logger.LogLevel.Catch_Errors, "Exception: {0}", ex.Message)


                RaiseEvent StatusChange(Me, CtrlState.Faulted)
            End Try


            ' Raise a RFID Tag Read event
            RaiseEvent RFIDTagsRead(Me, MetaData)


        End Sub
        ''' <summary>
        ''' Runs one inventory that also reads the TID bank. It collects every buffered record and
        ''' turns those with data and a valid OMEGA128 EPC into TagActivity entries for
        ''' HandleProductTags.
        ''' </summary>
        Private Sub AutoProcessTagsWithTIDMemoryBank(ByVal CountOnly As Byte, Optional ByVal TimeOutMs As UInt16 = 500)
            ' Static keeps this value across calls on the same instance. In multi-antenna mode the
            ' order alternates: Antenna1Then2, then Antenna2Then1, then Antenna1Then2 again.
            Static AntSelection As AntennaSelection = AntennaSelection.OneAntenna
            Dim nTagCount As Byte
            Dim aryProdTags As New List(Of TagActivity)
            Dim bRetVal As Boolean
            Dim MetaData As New List(Of C1G2.RFIDTag)
            Dim nBufferedCount As Integer
            Dim aryTags As New List(Of C1G2.RFIDTag)
            Dim nTotalTagRead As Integer = 0
            Dim tagOmega As OMEGA128


            bRetVal = False
            nBufferedCount = 0


            If (Not Me.UseMultiAntenna) Then
                ' Leaving multi-antenna mode resets the order, so re-enabling it starts again at
                ' Antenna1Then2.
                AntSelection = AntennaSelection.OneAntenna
            Else


                Select Case AntSelection
                    Case AntennaSelection.OneAntenna, AntennaSelection.Antenna2Then1


                        AntSelection = AntennaSelection.Antenna1Then2


                    Case AntennaSelection.Antenna1Then2


                        AntSelection = AntennaSelection.Antenna2Then1


                End Select
            End If


            Try
                bRetVal = Me.mMercuryComm.IsConnected


                bRetVal = Me.mMercuryComm.Gen2ReadTagsWithTid(AntSelection, C1G2.MemoryBank.Tid, 2, CountOnly, TimeOutMs, nTagCount)


                nTotalTagRead += nTagCount
                If (nTotalTagRead > 0) Then


                    ' Fetches a batch and then asks how many records remain, repeating until the
                    ' reader's buffer is empty, so large populations are collected in several
                    ' fetches.
                    Do


                        bRetVal = Me.mMercuryComm.GetBufferedTagsGen2(MetaDataFlags.All, aryTags)
                        bRetVal = Me.mMercuryComm.GetBufferedTagsGen2Count(nBufferedCount)


                        MetaData.AddRange(aryTags)


                    Loop While (nBufferedCount > 0)


                End If


                If (bRetVal) Then
                ElseIf (Me.mMercuryComm.LastResponseCode <> 0) Then
                    RaiseEvent StatusChange(Me, CtrlState.Faulted)


                End If


            Catch ex As Exception
                Logger.WriteEntry(Logger.LogLevel.Catch_Errors, "Exception: {0}", ex.Message)


                RaiseEvent StatusChange(Me, CtrlState.Faulted)
            End Try


            For Each TagRec As C1G2.RFIDTag In MetaData
                ' Records with no data are skipped.
                If (Utility.ByteArray.IsEmpty(TagRec.TagData) = True) Then


                Else


                    ' The EPC is parsed from the record's text; records that do not parse as
                    ' OMEGA128 are skipped rather than reported.
                    tagOmega = OMEGA128.Create(TagRec.ToString())
                    If (tagOmega Is Nothing) Then
                        Continue For
                    End If


                    ' The record's TagData becomes the serialized TID, which later serves as the
                    ' TagManager key.
                    aryProdTags.Add(New TagActivity(tagOmega, TagRec.Antenna, TagRec.RSSI, TagRec.TagData))


                End If
            Next


            ' Runs even after an exception above, using whatever records were collected before it.
            Me.HandleProductTags(aryProdTags)


        End Sub
        ''' <summary>
        ''' Known tags are not reported again: every status branch does nothing, and the found
        ''' record is inserted back into the tag manager.
        ''' </summary>
        Protected Sub HandleTagRecordRead(ByVal TagRec As TagRecord, ByVal TagAct As TagActivity)
            Select Case TagRec.Status
                Case TagRecord.TagStatus.Read


                    Exit Select
                Case TagRecord.TagStatus.Visibility


                    Exit Select
                Case TagRecord.TagStatus.Expired


                    Exit Select
                Case TagRecord.TagStatus.None


                    Exit Select
            End Select


            Me.mTagMgr.InsertTag(TagRec)


        End Sub
        ''' <summary>
        ''' A first sighting: the observation is raised before the record is stored, and the stored
        ''' record is marked Read.
        ''' </summary>
        Protected Sub HandleNewTagRecordRead(ByVal TagAct As TagActivity)
            Dim TagRec As TagRecord = Nothing


            TagRec = TagRecord.Create(TagAct)
            TagRec.Status = TagRecord.TagStatus.Read


            Me.OnTagRead(TagAct)


            If (Not TagRec Is Nothing) Then
                Me.mTagMgr.InsertTag(TagRec)


            End If
        End Sub
        ''' <summary>
        ''' Deduplicates by TID string. A tag seen in three consecutive polls raises TagObserved
        ''' once, until ReadTagStart or ClearObservedTags replaces the manager.
        ''' </summary>
        Protected Sub HandleProductTags(ByVal TagList As List(Of TagActivity))
            For Each TagAct As TagActivity In TagList
                If (Me.mTagMgr.Contains(TagAct.SerializedTIDString)) Then


                    Me.HandleTagRecordRead(Me.mTagMgr.FindTagRecord(TagAct.SerializedTIDString), TagAct)


                Else


                    Me.HandleNewTagRecordRead(TagAct)


                End If
            Next
        End Sub
        ''' <summary>
        ''' Builds the observation from the deployment setting, the decoded EPC, the TID string and
        ''' the antenna, marked as a Read observation.
        ''' </summary>
        Protected Sub OnTagRead(ByVal TagAct As TagActivity)
            Dim Observation As NorthernApex.CabineTRACK.Omega.TagObservation


            Observation = OmegaConfiguration.CreateOmegaTag(OmegaConfiguration.Deployment, TagAct.EPCTag,
             0, TagAct.SerializedTIDString, 0, TagAct.Antenna, NorthernApex.CabineTRACK.Omega.TagObservation.ObservationType.Read)


            Me.OnTagRead(Observation)
        End Sub
        Protected Sub OnTagRead(ByVal TagObs As NorthernApex.CabineTRACK.Omega.TagObservation)
            RaiseEvent TagObserved(Me, TagObs)
        End Sub
        ''' <summary>
        ''' With no connection this reports Faulted; otherwise it publishes the reader's information
        ''' together with the serial number captured at connect time.
        ''' </summary>
        Private Sub GetReaderStatus()
            If (Me.mMercuryComm.IsConnected = False) Then
                RaiseEvent StatusChange(Me, CtrlState.Faulted)
            Else
                RaiseEvent ReaderInformationChange(Me, Me.mMercuryComm.ReaderInfo, Me.mReaderSerialNumber)
            End If
        End Sub


        ''' <summary>
        ''' Runs on a timer thread; posting to the queue hands the timeout to the worker thread,
        ''' where ProcessPostedMessage receives it.
        ''' </summary>
        Private Sub ProcessTimeOutTimerCallback(ByVal state As Object)
            Me.mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.ProcessTimeout))
        End Sub


        ''' <summary>
        ''' Fills SerialNumber from the first matching FTDI device found. The result depends on
        ''' whether a device came back, not on the call's Boolean return.
        ''' </summary>
        Public Shared Function DetectUSBReader(ByRef SerialNumber As String) As Boolean
            Dim device As FTDI.FTDI.DeviceInfo = Nothing
            Dim bReaderDetected As Boolean


            bReaderDetected = FTDI.FTDIUSBConnection.GetFirstAvailableDevice(&H403UI, device)


            If (device IsNot Nothing) Then ' Update the serial Number (let the user know).
                SerialNumber = device.SerialNumber
            End If
            Return device IsNot Nothing
        End Function
        ''' <summary>
        ''' Opens a throwaway connection on the port, records whether it connected, and disposes it.
        ''' Any exception gives False.
        ''' </summary>
        Public Shared Function DetectReader(ByVal ComPort As String) As Boolean
            Dim bRet As Boolean = False


            Dim mercCmmHelper As MercuryComm = New MercuryComm()


            Try
                mercCmmHelper.Connect(ComPort)
                bRet = mercCmmHelper.IsConnected


                mercCmmHelper.Dispose()
                mercCmmHelper = Nothing


            Catch ex As Exception
                bRet = False
                If (mercCmmHelper IsNot Nothing) Then mercCmmHelper.Dispose()
            End Try
            Return bRet
        End Function
    End Class
End Namespace
