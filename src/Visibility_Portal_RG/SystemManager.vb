' Runs a worker thread that drives an RFID portal through a small state machine. Callbacks from
' the reader and host controls only enqueue SysEvent objects. ThreadMain drains that queue, and
' ProcessEvent dispatches each event to a Handle method chosen by the current RunState and the
' event code. Handlers never change state directly: they record a request, and ProcessEvent
' applies it only after raising EventProcessed or EventFailed, running exit tasks for the old
' state and entry tasks for the new one. The host connection is created the first time the reader
' reports connected, and every tag report the host accepts increments a production count that is
' mirrored to a four-byte file.
Imports System.Security.Cryptography
Imports System.IO

Imports System.Threading

Imports NorthernApex.Threading
Imports NorthernApex.Utility
Imports NorthernApex.Logger

Imports RFID = NorthernApex.RFID.ThingMagic
Imports Omega = NorthernApex.CabineTRACK.Omega
Imports NorthernApex.RFID.ThingMagic
Imports NorthernApex.RFID.EPCglobal.TDS

Namespace Visibility_Portal_RG
''' <summary>
''' ThreadMain overrides the base-class entry point; the ShutDown wait handle it polls comes from
''' ThreadManager.
''' </summary>
Public Class SystemManager
	Inherits ThreadManager

    Public Sub New()
    End Sub

    Protected Const DISPLAY_STATUS_TIME As Integer = 1000
    Protected Const ConfigFileName As String = "VisibilityPortalConfig.xml"

    ''' <summary>
    ''' Upper bound on each wait in ThreadMain; after every wait the loop drains the queue and
    ''' rechecks ShutDown again.
    ''' </summary>
    Protected Const WakeUpInterval_ms As Integer = 500
    ''' <summary>
    ''' Passed to the BlockingQueue constructor when Initialize builds the event queue.
    ''' </summary>
    Protected Const MaxMsgHistoryCount As Integer = 100

    ''' <summary>
    ''' Startup lasts until the reader connects (Idle); a host connection requests Running; a host
    ''' disconnect, a denied authentication or a failed report while disconnected requests Fault;
    ''' ReaderFault is requested only while mReaderCanError is True.
    ''' </summary>
    Public Enum RunState
        Startup = 0
        Idle
        Running
        ReaderFault
        Fault
    End Enum


    Protected Class NetworkInfo
        Public IPAdrs As String
        Public CIDR As Byte

        Public Sub New(ByVal IPAdrs As String, ByVal CIDR As Byte)
            Me.IPAdrs = IPAdrs
            Me.CIDR = CIDR
        End Sub
    End Class

    Protected Class RFIDConfig
        Public TxPower_dBm As Double
        Public RxSens_dBm As Integer
        Public AntennaMask As Integer

        Public Sub New(ByVal TxPower_dBm As Double, ByVal RxSens_dBm As Integer, ByVal AntennaMask As Integer)
            Me.TxPower_dBm = TxPower_dBm
            Me.RxSens_dBm = RxSens_dBm
            Me.AntennaMask = AntennaMask
        End Sub
    End Class

#Region "Events"
    ''' <summary>
    ''' Data per code as posted here: RFIDStatusChanged and HostStatusChanged carry a Boolean,
    ''' AuthenticationChanged an AuthenticationReply, TagObserved a TagObservation,
    ''' StationLogOnChanged a Station; the rest are posted with Nothing.
    ''' </summary>
    Public Enum SysEventCode
        Initialize = 0

        ReInitialize
        ReaderStartupTimerExpired

        AuthenticationChanged
        StationLogOnChanged
        TagObserved
        TagVerified
        AntennaAlert

        StopSystem

        RFIDStatusChanged
        RFIDConnectionChanged

        HostStatusChanged
        HostIPAddressChanged
        NetworkSettingsChanged

        ReaderSettingsChanged
        ResetFault

    End Enum

    Public Class SysEvent
        Private mEventCode As SysEventCode
        Public ReadOnly Property EventCode As SysEventCode
            Get
                Return mEventCode
            End Get
        End Property

        Private mData As Object
        Public ReadOnly Property Data As Object
            Get
                Return mData
            End Get
        End Property

        ''' <summary>
        ''' With no data the text is just the code, e.g. "EvtCode =&gt; [ReaderSettingsChanged]".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim Ret As String

            If mData Is Nothing Then
                Ret = String.Format("EvtCode => [{0}]", mEventCode)
            Else
                Ret = String.Format("EvtCode => [{0}]; Data => [{1}]", mEventCode, mData)
            End If

            Return Ret
        End Function

        Public Sub New(ByVal EventCode As SysEventCode, ByVal Data As Object)
            mEventCode = EventCode
            mData = Data
        End Sub
    End Class
#End Region

#Region "States"
    ''' <summary>
    ''' At most one request is pending at a time; a second request during the same event replaces
    ''' the first.
    ''' </summary>
    Public Class StateChangeRequest
        Private mNewState As RunState
        Public ReadOnly Property NewState As RunState
            Get
                Return mNewState
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return mNewState.ToString()
        End Function

        Public Sub New(ByVal NewState As RunState)
            mNewState = NewState
        End Sub
    End Class

    Public Class EventError
        Private mMsg As String
        Public ReadOnly Property Msg As String
            Get
                Return mMsg
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return mMsg
        End Function

        ''' <summary>
        ''' The message is formatted immediately, so a format string with more placeholders than
        ''' Params throws here, in the caller.
        ''' </summary>
        Public Sub New(ByVal Format As String, ByVal ParamArray Params() As Object)
            mMsg = String.Format(Format, Params)
        End Sub
    End Class

    Public Delegate Sub StateChangedDelegate(ByVal SysMgr As SystemManager, ByVal OldState As RunState, ByVal NewState As RunState)
    Public Delegate Sub EventProcessedDelegate(ByVal SysMgr As SystemManager, ByVal CurState As RunState, ByVal Ev As SysEvent)
    Public Delegate Sub EventFailedDelegate(ByVal SysMgr As SystemManager, ByVal CurState As RunState, ByVal Ev As SysEvent, ByVal ErrMsg As String)
    Public Delegate Sub TagObservedDelegate(ByVal SysMgr As SystemManager, ByVal TagObs As Omega.TagObservation)
    Public Delegate Sub TagWriteDelegate(ByVal SysMgr As SystemManager, ByVal TagData As Omega.OMEGA128)
    Public Delegate Sub PlacardTagReadDelegate(ByVal SysMgr As SystemManager, ByVal Status As Integer, ByVal TagList As List(Of EPCEncoding))

    Public Event StateChanged As StateChangedDelegate
	Public Event EventProcessed As EventProcessedDelegate
	Public Event EventFailed As EventFailedDelegate
	Public Event TagObserved As TagObservedDelegate
	Public Event TagWrite As TagWriteDelegate
	Public Event PlacardTagRead As PlacardTagReadDelegate

	Public Overrides ReadOnly Property Name As String
		Get
			Return "CPS-02-Rev1 Visibility Portal"
		End Get
	End Property

	''' <summary>
	''' Shared by every instance and built once on first use from App.DataPath.
	''' </summary>
	Private Shared mProdCountFilePath As String = Nothing
	Protected Shared ReadOnly Property ProdCountFilePath As String
		Get
			If mProdCountFilePath Is Nothing Then
				mProdCountFilePath = Path.Combine(App.DataPath, "ProductionDataBackup.bin")
			End If
			Return mProdCountFilePath
		End Get
	End Property

    Protected mCurState As RunState = RunState.Startup
    Protected mPrevState As RunState = RunState.Startup
    ''' <summary>
    ''' Set by RequestStateChange during dispatch and cleared by ProcessEvent once ChangeState has
    ''' run.
    ''' </summary>
    Protected mStateChangeReq As StateChangeRequest = Nothing

    ''' <summary>
    ''' Cleared before each dispatch; when set afterwards, ProcessEvent raises EventFailed instead
    ''' of EventProcessed.
    ''' </summary>
    Protected mEventError As EventError = Nothing
    ''' <summary>
    ''' HandleRFIDStatusChange requests ReaderFault on a lost reader only while this is True; a
    ''' reader connect and the startup timer callback both clear it.
    ''' </summary>
    Protected mReaderCanError As Boolean = False

    Protected mSysEventQueue As BlockingQueue(Of SysEvent)

    Protected mReaderStartupTimer As System.Threading.Timer
    Protected mDisplayProductionCountTimer As System.Threading.Timer

    ''' <summary>
    ''' Loaded from the backup file in Initialize and incremented once per tag report the host
    ''' accepts.
    ''' </summary>
    Protected mCurProdCount As UInt32
    ''' <summary>
    ''' Filled by GetStation in HandleAuthChange; HandleTagRead stamps its station number on
    ''' observations.
    ''' </summary>
    Protected mStation As Omega.Station

    ''' <summary>
    ''' Stays Nothing until the reader first reports connected, which is why TermThread checks it.
    ''' </summary>
    Protected mHostCtrl As Omega.HostControl
    Protected mReaderCtrl As M5eControl

    ''' <summary>
    ''' One shared four-byte buffer reused by every WriteProductionCount call.
    ''' </summary>
    Private Shared mProdCountData(3) As Byte
#End Region

#Region "Public Interface"
    Public ReadOnly Property M5eCtrl As M5eControl
        Get
            Return mReaderCtrl
        End Get
    End Property

    ''' <summary>
    ''' Queues the work so the reader is reconfigured on the worker thread, in order with other
    ''' events.
    ''' </summary>
    Public Sub SetRFIDConfigurationChanged()
        PostSysEvent(SysEventCode.ReaderSettingsChanged)
    End Sub

    Public Sub SetHostIPAddressChanged()
        PostSysEvent(SysEventCode.HostIPAddressChanged)
    End Sub

    ''' <summary>
    ''' The reader forgets the tags it has seen, so tags still in the field are observed again.
    ''' </summary>
    Public Sub ClearObservedTags()
        mReaderCtrl.ClearObservedTags()
    End Sub

    ''' <summary>
    ''' Runs on the caller's thread rather than through the queue, resetting both the in-memory
    ''' count and the file.
    ''' </summary>
    Public Sub ProductionClear()
        mCurProdCount = 0
        WriteProductionCount(0)
    End Sub
#End Region

    Protected Overrides Sub ThreadMain()
		' Must come before the first PostSysEvent, because Initialize creates the queue that
		' PostSysEvent writes to.
		Initialize()

		' No state has a Case for Initialize, so this event is only passed on to EventProcessed.
		PostSysEvent(SysEventCode.Initialize)

		Dim Done As Boolean
		Dim EventWaitHndls() As WaitHandle = New WaitHandle() _
			{
			ShutDown,
			mSysEventQueue.NotEmptyEvent
			}

		Done = False
		Do
			Try
				' Every queued event is handled before ShutDown is checked, so events posted
				' before shutdown are not lost.
				Do Until mSysEventQueue.IsEmpty
					ProcessEvent(mSysEventQueue.Dequeue)
				Loop

				' A zero timeout polls the handle without blocking.
				If ShutDown.WaitOne(0, False) Then
					Done = True
					Continue Do
				End If

				' Wakes on shutdown, on a non-empty queue or on the timeout; the result is ignored
				' because the loop rechecks both conditions.
				WaitHandle.WaitAny(EventWaitHndls, WakeUpInterval_ms, False)

			Catch ex As Exception
				' An exception in one pass is logged and the loop continues with the next pass.
				Log(LogLevel.Error, My.Resources.fmtStr_ThreadLoopErr, ex)
				UTracer.Break()
			End Try
		Loop Until Done = True

		TermThread()
	End Sub

    Private Sub Initialize()
        Log(LogLevel.Info, My.Resources.fmtStr_ThreadProgress)

        ' Created before any reader handler is attached, since every callback posts to this queue.
        mSysEventQueue = New BlockingQueue(Of SysEvent)(MaxMsgHistoryCount)

        ReadProductionCount(mCurProdCount)

        mReaderCtrl = M5eControl.Create()
        mReaderCtrl.ApplyConfiguration(App.Configuration.RFID)
        DoReaderStartup()

        ' Handlers are attached before Connect so the first connection callback is not missed.
        AddHandler mReaderCtrl.ConnectionStatusChanged, AddressOf mReaderCtrl_ConnectionStatusChanged
        AddHandler mReaderCtrl.TagObserved, AddressOf mReaderCtrl_TagObserved
        mReaderCtrl.Connect()
    End Sub

    Private Sub TermThread()
        If mHostCtrl IsNot Nothing Then
            ' The host gets a final status push before the link is closed.
            mHostCtrl.UpdateStatus(True, True, True)

			mHostCtrl.Disconnect(1000)

			RemoveHandler mHostCtrl.ConnectionStatusChanged, AddressOf mHostCtrl_ConnectionStatusChanged
		End If

        If mReaderCtrl IsNot Nothing Then
            ' The tag handler is detached before the reader disconnects, so no further
            ' observations are queued during shutdown.
            RemoveHandler mReaderCtrl.TagObserved, AddressOf mReaderCtrl_TagObserved
            mReaderCtrl.Disconnect()

            RemoveHandler mReaderCtrl.ConnectionStatusChanged, AddressOf mReaderCtrl_ConnectionStatusChanged
        End If

        Log(LogLevel.Info, My.Resources.fmtStr_ThreadProgress)
    End Sub

	Protected Sub ProcessEvent(ByVal Ev As SysEvent)
		' A Static local in an instance method gives each SystemManager its own lock object; only
		' the dispatch is held under it, and listeners are notified outside it.
		Static StaticLock As New Object()

		Try
			' If a request is already pending, the event is not dispatched and neither
			' EventProcessed nor EventFailed is raised; the request is still applied below.
			If mStateChangeReq Is Nothing Then
				mEventError = Nothing

				SyncLock StaticLock

					' Codes listed in empty Case clauses are accepted but do nothing; codes not
					' listed at all also fall through without action.
					Select Case mCurState
						Case RunState.Startup
							Select Case Ev.EventCode
								Case SysEventCode.AuthenticationChanged
									HandleAuthChange(DirectCast(Ev.Data, Omega.AuthenticationReply))

								Case SysEventCode.RFIDStatusChanged
									HandleRFIDStatusChange(CBool(Ev.Data))

								Case SysEventCode.HostStatusChanged
									HandleHostStatusChange(CBool(Ev.Data))

								Case SysEventCode.ReaderSettingsChanged
									HandleReaderSettingsChanged()

								Case SysEventCode.HostIPAddressChanged
									HandleHostIPAddressChanged()

								Case SysEventCode.StationLogOnChanged, SysEventCode.TagObserved, _
									SysEventCode.TagVerified, SysEventCode.AntennaAlert, _
									SysEventCode.StopSystem, SysEventCode.RFIDConnectionChanged, _
									SysEventCode.NetworkSettingsChanged
							End Select

						Case RunState.Idle
							Select Case Ev.EventCode
								Case SysEventCode.ReInitialize

								Case SysEventCode.RFIDStatusChanged
									HandleRFIDStatusChange(CBool(Ev.Data))

								Case SysEventCode.HostStatusChanged
									HandleHostStatusChange(CBool(Ev.Data))

								Case SysEventCode.AuthenticationChanged
									HandleAuthChange(DirectCast(Ev.Data, Omega.AuthenticationReply))

								Case SysEventCode.ReaderSettingsChanged
									HandleReaderSettingsChanged()

								Case SysEventCode.HostIPAddressChanged
									HandleHostIPAddressChanged()

								Case SysEventCode.ReaderStartupTimerExpired, _
									SysEventCode.StationLogOnChanged, SysEventCode.TagObserved, _
									SysEventCode.TagVerified, SysEventCode.AntennaAlert, _
									SysEventCode.StopSystem, SysEventCode.RFIDConnectionChanged, _
									SysEventCode.NetworkSettingsChanged
							End Select

						Case RunState.Running
							Select Case Ev.EventCode
								Case SysEventCode.TagObserved
									HandleTagRead(DirectCast(Ev.Data, Omega.TagObservation))

								Case SysEventCode.StopSystem

								Case SysEventCode.RFIDStatusChanged
									HandleRFIDStatusChange(CBool(Ev.Data))

								Case SysEventCode.HostStatusChanged
									HandleHostStatusChange(CBool(Ev.Data))

								Case SysEventCode.ReaderSettingsChanged
									HandleReaderSettingsChanged()

								Case SysEventCode.HostIPAddressChanged
									HandleHostIPAddressChanged()

								Case SysEventCode.TagVerified, SysEventCode.AntennaAlert, _
									SysEventCode.RFIDConnectionChanged, SysEventCode.NetworkSettingsChanged
							End Select

						Case RunState.Fault
							Select Case Ev.EventCode
								Case SysEventCode.TagObserved
									HandleTagRead(DirectCast(Ev.Data, Omega.TagObservation))

								Case SysEventCode.RFIDStatusChanged
									HandleRFIDStatusChange(CBool(Ev.Data))

								Case SysEventCode.HostStatusChanged
									HandleHostStatusChange(CBool(Ev.Data))

								Case SysEventCode.ReaderSettingsChanged
									HandleReaderSettingsChanged()

								Case SysEventCode.HostIPAddressChanged
									HandleHostIPAddressChanged()
							End Select

						' No event is dispatched in ReaderFault, so no handler in this class can
						' request a way out of it.
						Case RunState.ReaderFault
					End Select

				End SyncLock

				If mEventError Is Nothing Then
					RaiseEvent EventProcessed(Me, mCurState, Ev)
				Else
					RaiseEvent EventFailed(Me, mCurState, Ev, mEventError.Msg)
				End If
			End If

			' The change is applied after notification, so listeners see the state the event was
			' handled in. Example: in Idle, HostStatusChanged True raises EventProcessed with
			' Idle, then ChangeState moves to Running.
			If mStateChangeReq IsNot Nothing Then
				ChangeState(mStateChangeReq.NewState)
				mStateChangeReq = Nothing
			End If

		Catch ex As Exception
			Log(LogLevel.Error, My.Resources.fmtStr_ThreadLoopErr, ex)
			UTracer.Break()
		End Try
	End Sub

    Private Sub RequestStateChange(ByVal newState As RunState)
        mStateChangeReq = New StateChangeRequest(newState)
    End Sub

    Private Sub SetEventError(ByVal Format As String, ByVal ParamArray Params() As Object)
        mEventError = New SystemManager.EventError(Format, Params)
    End Sub

    ''' <summary>
    ''' Runs exit tasks for the old state, swaps the state, runs entry tasks, then raises
    ''' StateChanged. A request for the current state still runs both sets of tasks; Running to
    ''' Running powers the repeater read off and then on again.
    ''' </summary>
    Private Sub ChangeState(ByVal newState As RunState)
		Try
			ExecStateChgTasks()

			mPrevState = mCurState
			mCurState = newState

			ExecStateTasks()

			RaiseEvent StateChanged(Me, mPrevState, mCurState)

		Catch ex As Exception
			Log(LogLevel.Error, My.Resources.fmtStr_ThreadLoopErr, ex)
			UTracer.Break()
		End Try
	End Sub

	Private Sub ExecStateTasks()
		Try
			' Runs before the per-state entry tasks, so the host sees the new state's running and
			' reader-connected flags first.
			mHostCtrl.UpdateStatus(True, IsRunning, mReaderCtrl.IsConnected)

			Select Case mCurState
				Case RunState.Startup
				Case RunState.Idle
					mReaderCtrl.DoPowerOffRepeaterRd(0)

				Case RunState.Running
					mHostCtrl.UpdateStatus(False, False, False)
					mReaderCtrl.DoPowerOnRepeaterRd(0)

				Case RunState.Fault
					mHostCtrl.UpdateStatus(False, False, False)

				Case RunState.ReaderFault
			End Select

		Catch ex As Exception
			Log(LogLevel.Error, My.Resources.fmtStr_ThreadLoopErr, ex)
			UTracer.Break()
		End Try
	End Sub

    Private Sub ExecStateChgTasks()
		Try
			' mCurState still holds the state being left here; only leaving Running powers off the
			' repeater read, matching the power-on in the Running entry task.
			Select Case mCurState
				Case RunState.Startup
				Case RunState.Idle

				Case RunState.Running
					mReaderCtrl.DoPowerOffRepeaterRd(0)

				Case RunState.ReaderFault, RunState.Fault
			End Select

		Catch ex As Exception
			Log(LogLevel.Error, My.Resources.fmtStr_ThreadLoopErr, ex)
			UTracer.Break()
		End Try
	End Sub

#Region "Post Sys Events"
    ''' <summary>
    ''' Data defaults to Nothing for codes that carry no payload.
    ''' </summary>
    Private Overloads Sub PostSysEvent(ByVal EventCode As SysEventCode, Optional ByVal Data As Object = Nothing)
        mSysEventQueue.Enqueue(New SysEvent(EventCode, Data))
    End Sub

    Private Overloads Sub PostSysEvent(ByVal [Event] As SysEvent)
        mSysEventQueue.Enqueue([Event])
    End Sub
#End Region

#Region "Host Callbacks"
    ''' <summary>
    ''' Callbacks only enqueue; all handling happens later on the worker thread.
    ''' </summary>
    Protected Sub mHostCtrl_ConnectionStatusChanged(ByVal sender As Object, ByVal IsConnected As Boolean)
		PostSysEvent(SysEventCode.HostStatusChanged, IsConnected)
	End Sub

	Public Sub mHostCtrl_AuthenticationChanged(ByVal sender As Object, ByVal AuthReply As Omega.AuthenticationReply)
		PostSysEvent(SysEventCode.AuthenticationChanged, AuthReply)
	End Sub

	Private Sub mHostCtrl_StationLogOnChanged(ByVal sender As Object, ByVal LoggedOnStation As Omega.Station)
		PostSysEvent(SysEventCode.StationLogOnChanged, LoggedOnStation)
	End Sub

#End Region

#Region "Reader Callbacks"
    Protected Sub mReaderCtrl_ConnectionStatusChanged(ByVal IsConnected As Boolean)
		PostSysEvent(SysEventCode.RFIDStatusChanged, IsConnected)
	End Sub

	Public Sub mReaderCtrl_TagObserved(ByVal sender As Object, ByVal TagObs As Omega.TagObservation)
		PostSysEvent(SysEventCode.TagObserved, TagObs)
	End Sub

#End Region

#Region "Event Handlers"
	Protected Sub HandleHostStatusChange(ByVal IsConnected As Boolean)
		If (IsConnected) Then
			RequestStateChange(RunState.Running)
			' The request is not applied yet, so mCurState is still the old state; in Idle this
			' passes True as the second flag.
			mHostCtrl.UpdateStatus(True, (mCurState = RunState.Idle), mReaderCtrl.IsConnected)
		Else
			RequestStateChange(RunState.Fault)
		End If
    End Sub

	''' <summary>
	''' Runs in Startup, Idle, Running and Fault, and always ends with the repeater read powered on,
	''' whatever the state.
	''' </summary>
	Protected Sub HandleReaderSettingsChanged()
		mReaderCtrl.Reset()

		mReaderCtrl.ApplyConfiguration(App.Configuration.RFID)
		DoReaderStartup()

		mReaderCtrl.DoPowerOnRepeaterRd(0)
	End Sub

    Protected Sub HandleHostIPAddressChanged()
        mHostCtrl.ApplyConfiguration(App.Configuration.StationIP, App.Configuration.HostIP)
    End Sub

    Protected Sub HandleRFIDStatusChange(ByVal IsConnected As Boolean)
		' Decides from the reader's live IsConnected rather than the event argument, which is only
		' forwarded to UpdateStatus.
		If (mReaderCtrl.IsConnected) Then

			' The first reader connect creates the host link, passing the reader's last error
			' message as its reason.
			If (mHostCtrl Is Nothing) Then InitializeHostComm(mReaderCtrl.LastErrMsg)
			mHostCtrl.UpdateStatus(False, False, IsConnected)

            mReaderCanError = False

            RequestStateChange(RunState.Idle)

        ElseIf (mReaderCanError) Then

            RequestStateChange(RunState.ReaderFault)
        End If
    End Sub

    Private Sub InitializeHostComm(ByVal reason As String)
        mHostCtrl = New Omega.HostControl(App.Configuration.StationIP, _
                                          App.Configuration.HostIP, _
                                          reason)


        ' All three host handlers are attached below before Connect, so early host callbacks reach
        ' the queue.
        mHostCtrl.ApplyConfiguration(True)

        AddHandler mHostCtrl.ConnectionStatusChanged, AddressOf mHostCtrl_ConnectionStatusChanged
        AddHandler mHostCtrl.AuthenticationChanged, AddressOf mHostCtrl_AuthenticationChanged
        AddHandler mHostCtrl.StationLogOnChanged, AddressOf mHostCtrl_StationLogOnChanged
        mHostCtrl.Connect()
    End Sub

    Protected Sub HandleAuthChange(ByVal AuthReply As Omega.AuthenticationReply)
        ' A denial requests Fault. Otherwise, because of AndAlso, LogOn is called only when
        ' GetStation finds the assigned station and fills mStation.
        If (AuthReply.IsDenied) Then
            RequestStateChange(RunState.Fault)

        ElseIf (mHostCtrl.GetStation(AuthReply.AssignedStationNumber, mStation)) AndAlso (mStation.LogOn()) Then
        End If
    End Sub

    Protected Sub HandleTagRead(ByVal TagObs As Omega.TagObservation)
		' mStation is assigned by HandleAuthChange when the station logs on; until then the
		' observation keeps its own station number.
		If mStation IsNot Nothing Then TagObs.StationNumber = mStation.StationNum
		' An accepted report moves Fault back to Running and persists the new count at once. At
		' UInt32.MaxValue the increment overflows and throws, and ProcessEvent catches the
		' exception.
		If (mHostCtrl.ReportTagObservation(TagObs)) Then
			If mCurState = RunState.Fault Then RequestStateChange(RunState.Running)

			mCurProdCount += 1
			WriteProductionCount(mCurProdCount)
		Else
			' A rejected report on a host that is still connected changes neither the state nor
			' the count.
			If (mHostCtrl.ConnectionStatus <> Omega.ISTSHostConnection.ConnectionState.Connected) Then
				RequestStateChange(RunState.Fault)
			End If
		End If
	End Sub

	''' <summary>
	''' Copies two configuration values onto the reader; Initialize and HandleReaderSettingsChanged
	''' both call it after ApplyConfiguration.
	''' </summary>
	Private Sub DoReaderStartup()
		mReaderCtrl.PowerRampStartupDelay = App.Configuration.PowerRampStartupDelay
		mReaderCtrl.MaxAntCheckRetries = App.Configuration.UntestedAntennaRetries
	End Sub

	''' <summary>
	''' The signature matches a System.Threading.Timer callback; the posted code is acted on in no
	''' state.
	''' </summary>
	Private Sub mReaderStartupTmr_Elapsed(ByVal Notused As Object)
		mReaderCanError = False
		PostSysEvent(SysEventCode.ReaderStartupTimerExpired)
	End Sub
#End Region

#Region "Verification"
    ''' <summary>
    ''' The count is 0 and the result is False when the file is absent or reading fails; otherwise
    ''' the first four bytes are read through ByteReader.
    ''' </summary>
    Protected Function ReadProductionCount(ByRef ProductionCount As UInt32) As Boolean
        ProductionCount = 0
        Try
            If File.Exists(ProdCountFilePath) Then
                Dim BackupReader As ByteReader
                Dim FileData() As Byte = File.ReadAllBytes(ProdCountFilePath)

                BackupReader = New ByteReader(FileData)
                ProductionCount = BackupReader.ReadUInt32

                Return True
            End If

        Catch ex As Exception
            Log(ProdCountFilePath)
            UTracer.Break()
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Writes big-endian, most significant byte first. Example: 300 = &amp;H12C gives bytes 00 00
    ''' 01 2C.
    ''' </summary>
    Protected Function WriteProductionCount(ByVal ProductionCount As UInt32) As Boolean
        Try
            ' A UInt32 shifted right by 24 is already at most 255, so this byte needs no mask.
            mProdCountData(0) = CByte(ProductionCount >> 24)
            mProdCountData(1) = CByte((ProductionCount >> 16) And &HFF)
            mProdCountData(2) = CByte((ProductionCount >> 8) And &HFF)
            mProdCountData(3) = CByte(ProductionCount And &HFF)

            ' WriteAllBytes replaces the whole file on every call.
            File.WriteAllBytes(ProdCountFilePath, mProdCountData)

            Return True

        Catch ex As Exception
            Log(ProdCountFilePath)
            UTracer.Break()
        End Try

        Return False
    End Function

#End Region

End Class
End Namespace
