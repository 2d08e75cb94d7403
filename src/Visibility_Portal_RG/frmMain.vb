Option Explicit On
Option Strict On

Imports Westwind.Utilities.Configuration

Imports NorthernApex
Imports NorthernApex.CabineTRACK.Omega
Imports NorthernApex.RFID.ThingMagic

Namespace Visibility_Portal_RG
''' <summary>
''' Main station form: on load it builds the shared SystemManager, subscribes to its four events and
''' starts it. Events from worker threads are posted back to the UI thread, where they drive the tab
''' page, the status labels, the station label and the cart grid. A timer empties the grid and the
''' manager's observed-tag list on a fixed cycle.
''' </summary>
Public Class frmMain

#Region "Class Vars"

    ''' <summary>
    ''' Used for tracking how long it has been since a tag was observed
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly tsConstTimeToKeepTag As TimeSpan = TimeSpan.FromSeconds(3)

    ''' <summary>
    ''' System Manager instance for this station
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared mySysMgr As SystemManager

    ''' <summary>
    ''' This is the number of antennas in use at this station
    ''' </summary>
    ''' <remarks></remarks>
    Public Const MaxAntennas As Integer = 1

#End Region

#Region "UI Events"

    ''' <summary>
    ''' The base OnLoad runs first, so Init sees a form whose controls are already created.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Init()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)

        ' Closing proceeds only when neither flag below cancels it.
        Dim cancelClose As Boolean = False
        Dim allowClosedBasedOnPassword As Boolean = False

        Select Case e.CloseReason
            ' Every close the user or the application starts asks for the exit password.
            Case CloseReason.None, CloseReason.MdiFormClosing, CloseReason.UserClosing, CloseReason.FormOwnerClosing, CloseReason.ApplicationExitCall
                allowClosedBasedOnPassword = True
            ' Windows shutdown and Task Manager closes skip the prompt, so the station never
            ' blocks a shutdown.
            Case CloseReason.WindowsShutDown, CloseReason.TaskManagerClosing
                allowClosedBasedOnPassword = False
        End Select

        'check password if required
        If allowClosedBasedOnPassword Then
            Dim Cancelled As Boolean = False
            Dim Accepted As Boolean = CheckPasswordEntry(App.Configuration.OptionsExitPassword, Cancelled)
            ' Closing is cancelled both when the prompt is dismissed and when a wrong password is
            ' entered.
            cancelClose = Cancelled Or (Accepted = False)
        End If

        If cancelClose Then
            e.Cancel = True
        End If

    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' mySysMgr is Shared and stays Nothing until Init runs, so shutdown is guarded and happens
        ' before the base close handling.
        If (mySysMgr IsNot Nothing) Then
            mySysMgr.Shutdown(0)
        End If
        MyBase.OnFormClosed(e)
    End Sub
#End Region

#Region "Init and Screen init"

    ''' <summary>
    ''' Called from OnLoad to start the program
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Init()
        ' The UI logger is set up before anything else in Init can log.
        DebugComponents.ConsoleMgr.InitUILogger()

        'Hide pop ups
        LoadingPanel.Caption = "Please Wait"
        LoadingPanel.Visible = False

        UpdateClock()
        ' Existing loggers are removed so only the Debug-level UILogger receives output.
        Logger.ClearLoggers()
        Logger.AddLogger(New DebugComponents.UILogger(Logger.LogLevel.Debug))

        GoodTagsLabel.Text = ""
        StationNumberValueLabel.Text = ""

        ' The labels start in the offline state until the manager reports HostStatusChanged or
        ' RFIDStatusChanged.
        UIUpdateReaderState(False)
        UpdateCoreStatus(False)
        UIUpdateCounts()

        ClockUpdateTimer.Enabled = True

        'auto run RFID system
        mySysMgr = New SystemManager()
        ' All handlers are attached before Start, so events raised during startup are not missed.
        AddHandler mySysMgr.StateChanged, AddressOf SManager_StateChanged
        AddHandler mySysMgr.EventProcessed, AddressOf SManager_EventProcessed
        AddHandler mySysMgr.EventFailed, AddressOf SManager_EventFailed
        AddHandler mySysMgr.TagObserved, AddressOf SManager_TagObserved
        mySysMgr.Start()

        ' The clear cycle starts only after the manager exists, because each tick calls
        ' mySysMgr.ClearObservedTags.
        SetTimerForClearCount()
    End Sub

    Private Sub ClearCartContents()
        CartGrid.Rows.Clear()
    End Sub

    ''' <summary>
    ''' Open a dialog to enter password.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function CheckPasswordEntry(EncryptedValidPassword As String, Optional ByRef Cancelled As Boolean = False) As Boolean
        ' The result stays False unless the entry matches, so any path other than a match reports
        ' rejection.
        Dim result As Boolean = False

        Using frm As New frmEnterPassword
            If frm.ShowDialog() = DialogResult.OK Then
                ' The entry is put through the same CryptoHelper transform as the stored setting,
                ' so the two strings can be compared directly. The comparison is case-sensitive.
                Dim EncEntry As String = CryptoHelper.ObfuscateString(frm.Password)
                'if our obfuscated entry matches the obfuscated setting, then the password is good
                If (String.Compare(EncEntry, EncryptedValidPassword, False) = 0) Then
                    result = True
                Else
                    ' A wrong entry leaves Cancelled False, so callers can tell a rejection apart
                    ' from a dismissed dialog.
                    MessageBox.Show("Sorry, you have entered an invalid password.", "Invalid Password", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Else
                ' Any dialog result other than OK counts as cancelled.
                Cancelled = True
            End If
        End Using

        Return result
    End Function

#End Region

#Region "Clock"

    Private Sub ClockUpdateTimer_Tick(sender As Object, e As EventArgs) Handles ClockUpdateTimer.Tick
        UpdateClock()
    End Sub

    ''' <summary>
    ''' Update the clock
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateClock()

        Dim timeRightNow As DateTime = DateTime.Now

        ' "T" is the current culture's long time pattern, so 14:05:09 may show as "14:05:09" or
        ' "2:05:09 PM".
        ClockTimeLabel.Text = timeRightNow.ToString("T")

    End Sub

#End Region

#Region "False Positive Timer"

    Private Sub SetTimerForClearCount()
        Dim curdatetime As DateTime

        ' The interval in milliseconds that the clear timer will be armed with.
        Dim MS As Integer = 0

        'Don't let timer event impact GUI
        Dim NextTick As DateTime = DateTime.Now.ToLocalTime.Add(tsConstTimeToKeepTag)

        curdatetime = DateTime.Now

        'if time has already passed, then move the tick forward
        If (curdatetime >= NextTick) Then
            ' Pushes the target past the current time if the keep interval has somehow already
            ' elapsed.
            NextTick = NextTick.AddSeconds(5)
        End If

        ' With the 3-second keep time, the target is now plus 3 s, so this gap comes to about 3000
        ' ms.
        Dim TimeTillNextTick As TimeSpan = NextTick.Subtract(curdatetime)

        MS = CInt(TimeTillNextTick.TotalMilliseconds)

        'Short circuit
        If MS < 5000 Then
            ' Raises the interval to a 5000 ms floor; with the gap of about 3000 ms this gives an
            ' effective clear cycle of 5 s.
            MS = 5000
        End If

        'start the timer to clear...
        ClearCountTimer.Interval = MS
        ClearCountTimer.Enabled = True
    End Sub

    Private Sub ClearCountTimer_Tick(sender As Object, e As EventArgs) Handles ClearCountTimer.Tick

        'first thing we do is stop the timer NOW... prevents reentrant code
        ClearCountTimer.Enabled = False

        ' The manager's tag list and the grid are cleared together, so a tag seen again afterwards
        ' is treated and shown as new.
        mySysMgr.ClearObservedTags()
        CartGrid.Rows.Clear()

        'Repaint screen so that deleted tags are removed
        UIUpdateCounts()

        'start the timer again
        SetTimerForClearCount()

    End Sub

#End Region

#Region "Reader status events"

    Protected Sub UIUpdateReaderState(OnLine As Boolean)
        ReaderStatusLabel.Text = "READER:"

        ' The label text never changes; online or offline is shown only by black-on-green versus
        ' white-on-dark-red.
        ReaderStatusLabel.ForeColor = If(OnLine, Color.Black, Color.White)
        ReaderStatusLabel.BackColor = If(OnLine, Color.Green, Color.DarkRed)

    End Sub
#End Region

#Region "Update UI Fields"

    Private Sub UpdateCoreStatus(CoreOnline As Boolean)
        Dim MsgText As String
        Dim NumberOfTags As Integer = 0

        ' Produces "CORE: Online" or "CORE: Offline".
        MsgText = String.Format("CORE: {0}", If(CoreOnline, "Online", "Offline"))

        If (NumberOfTags > 0) Then
            MsgText = MsgText & String.Format(" - {0}", NumberOfTags)
        End If

        CoreStatusLabel.Text = MsgText

        ' Green if all is well, red otherwise
        CoreStatusLabel.ForeColor = If(CoreOnline, Color.Black, Color.White)
        CoreStatusLabel.BackColor = If(CoreOnline, Color.Green, Color.DarkRed)

    End Sub

    Protected Sub UIUpdateCounts()
        ' The count shown is the grid's row count, i.e. the tags added since the last timed clear.
        GoodTagsLabel.Text = CartGrid.Rows.Count.ToString("0")
    End Sub

#End Region

#Region "Update Scan UI"

    Private Sub HandleMenuButton(sender As System.Object, e As System.EventArgs) Handles MenuButton.Click
        ' PointToScreen(0,0) is the button's top-left corner on screen, so the menu opens upward
        ' and to the right from there.
        MainContextMenu.Show(MenuButton.PointToScreen(New Point(0, 0)), ToolStripDropDownDirection.AboveRight)
    End Sub

    Private Sub HandleStopScan(sender As Object, e As EventArgs) Handles StopScanButton.Click
        SetScanState(False)
        ' Returns to the first tab page, the same page used for the Startup state.
        MainTabs.SelectedTabPageIndex = 0
        StationNumberLabel.Text = Nothing
    End Sub

    Private Sub SetScanState(Scanning As Boolean)
    End Sub

    ''' <summary>
    ''' User wants options
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub HandleMenuOptions(sender As Object, e As EventArgs) Handles OptionsMenuItem.Click
        ' Only dismissing the prompt aborts; a wrong password still opens the options form, with
        ' Accepted False passed in.
        Dim Cancelled As Boolean = False
        Dim Accepted As Boolean = CheckPasswordEntry(App.Configuration.OptionsExitPassword, Cancelled)

        If Cancelled Then
            Return
        End If

        Dim optionsForm As frmOptions
        Dim friendlymountpointname As String
        Dim fullmountpointname As String
        Dim readerpower As Double
        Dim globalrfidtags As Boolean

        optionsForm = New frmOptions(Accepted, mySysMgr.M5eCtrl)

        Try
            ' The settings are recorded before the dialog so edits made in it can be detected
            ' afterwards.
            readerpower = App.Configuration.OptionsReaderPower
            globalrfidtags = App.Configuration.OptionsRFIDCAT1

            friendlymountpointname = App.Configuration.OptionsFriendlyMounPoint
            fullmountpointname = App.Configuration.OptionsUSBMountPoint

            optionsForm.ShowDialog()

            ' Mount-point names are compared case-insensitively, so a change in letter case alone
            ' does not flag the RFID configuration.
            If String.Compare(fullmountpointname, App.Configuration.OptionsUSBMountPoint, True) <> 0 Then
                mySysMgr.SetRFIDConfigurationChanged()
            End If

            ' A change in reader power or in the OptionsRFIDCAT1 flag also flags the
            ' configuration. More than one change can make several calls in one pass.
            If (readerpower <> App.Configuration.OptionsReaderPower) OrElse (globalrfidtags <> App.Configuration.OptionsRFIDCAT1) Then
                mySysMgr.SetRFIDConfigurationChanged()
            End If

            If String.Compare(friendlymountpointname, App.Configuration.OptionsFriendlyMounPoint, True) <> 0 Then
                mySysMgr.SetRFIDConfigurationChanged()
            End If

        Finally
            If (optionsForm IsNot Nothing) Then
                ' Finally disposes the options form even if a settings read or the dialog throws.
                optionsForm.Dispose()
            End If
        End Try

    End Sub

    Private Sub HandleMenuExit(sender As Object, e As EventArgs) Handles ExitMenuItem.Click
        ' Goes through OnFormClosing with UserClosing, so the exit password is asked for.
        Close()
    End Sub

#End Region

#Region "State Change Events"
    ''' <summary>
    ''' The RFID reader has changed state
    ''' </summary>
    ''' <param name="newState">The new state in the transaction</param>
    ''' <remarks></remarks>
    Private Sub SManager_StateChanged(sysmgr As SystemManager, oldState As SystemManager.RunState, newState As SystemManager.RunState)
        Try
            ' A call from a worker thread is posted to the UI thread, where this same method runs
            ' again and takes the Else branch.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New SystemManager.StateChangedDelegate(AddressOf SManager_StateChanged), sysmgr, oldState, newState)
            Else
                mySysMgr_StateChanged(oldState, newState)
            End If
        Catch ex As Exception
            ' Because the posted call re-enters this method, exceptions thrown on the UI thread
            ' are logged here too; the exception itself is not passed to the log.
            Logger.Log(Logger.LogLevel.Error, "frmGetCounts.SManager_StateChanged")
            Return
        End Try
    End Sub

    Private Sub SManager_EventProcessed(sysmgr As SystemManager, state As SystemManager.RunState, syse As SystemManager.SysEvent)
        Try
            If Me.InvokeRequired Then
                ' Same marshalling pattern: a bad cast of syse.Data in the UI-thread handler is
                ' caught and logged by this Try.
                Me.BeginInvoke(New SystemManager.EventProcessedDelegate(AddressOf SManager_EventProcessed), sysmgr, state, syse)
            Else
                mySysMgr_EventProcessed(state, syse)
            End If
        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Error, "frmGetCounts.EventProcessed")
            Return
        End Try
    End Sub

    Private Sub SManager_EventFailed(sysmgr As SystemManager, state As SystemManager.RunState, syse As SystemManager.SysEvent, err As String)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New SystemManager.EventFailedDelegate(AddressOf SManager_EventFailed), sysmgr, state, syse, err)
            Else
                mySysMgr_EventFailed(state, syse, err)
            End If
        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Error, "frmGetCounts.EventFailed")
            Return
        End Try
    End Sub

    Private Sub SManager_TagObserved(sysmgr As SystemManager, evt As TagObservation)
        Try
            If Me.InvokeRequired Then
                ' Grid rows come from the TagObserved code handled in mySysMgr_EventProcessed.
                ' This handler only posts itself to the UI thread and does no grid work.
                Me.BeginInvoke(New SystemManager.TagObservedDelegate(AddressOf SManager_TagObserved), sysmgr, evt)
            End If
        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Error, "frmGetCounts.TagObserved")
            Return
        End Try
    End Sub


    Private Sub mySysMgr_StateChanged(oldState As SystemManager.RunState, newState As SystemManager.RunState)
        'Perform tasks to prepare for next state
        'Make sure new state matches the state machine state after this update is complete
        Select Case oldState
            Case SystemManager.RunState.Startup
            Case SystemManager.RunState.Idle
            Case SystemManager.RunState.Running
            Case SystemManager.RunState.ReaderFault
            Case SystemManager.RunState.Fault
        End Select
        ' Tab 0 is used for Startup, tab 1 for Idle and Running, and tab 2 for Fault. ReaderFault
        ' leaves the current tab unchanged.
        Select Case newState
            Case SystemManager.RunState.Startup
                MainTabs.SelectedTabPageIndex = 0
            Case SystemManager.RunState.Idle
                MainTabs.SelectedTabPageIndex = 1
            Case SystemManager.RunState.Running
                MainTabs.SelectedTabPageIndex = 1
            Case SystemManager.RunState.Fault
                MainTabs.SelectedTabPageIndex = 2
        End Select
        UpdateGuiForState(newState)
    End Sub

    Private Sub mySysMgr_EventProcessed(state As SystemManager.RunState, syse As SystemManager.SysEvent)
        ' syse.Data is cast according to EventCode: an AuthenticationReply, a Station, a
        ' TagObservation or a Boolean. Unlisted codes are ignored.
        Select Case syse.EventCode
            Case SystemManager.SysEventCode.AuthenticationChanged
                HandleAuthChange(CType(syse.Data, AuthenticationReply))

            Case SystemManager.SysEventCode.StationLogOnChanged
                HandleStationLogOnChange(CType(syse.Data, Station))

            Case SystemManager.SysEventCode.TagObserved
                HandleTagObserved(CType(syse.Data, TagObservation))

            Case SystemManager.SysEventCode.HostStatusChanged
                UpdateCoreStatus(CBool(syse.Data))

            Case SystemManager.SysEventCode.RFIDStatusChanged
                UIUpdateReaderState(CBool(syse.Data))
        End Select
    End Sub

    Private Sub mySysMgr_EventFailed(state As SystemManager.RunState, syse As SystemManager.SysEvent, err As String)
    End Sub

    Private Sub UpdateGuiForState(state As SystemManager.RunState)
        Select Case state
            Case SystemManager.RunState.Startup
            Case SystemManager.RunState.Idle
            Case SystemManager.RunState.Running
            Case SystemManager.RunState.ReaderFault
        End Select
    End Sub

#End Region

#Region "Authentication and Station Change"

    ''' <summary>
    ''' Log on / Log off
    ''' </summary>
    ''' <param name="AuthReply"></param>
    ''' <remarks></remarks>
    Protected Sub HandleAuthChange(AuthReply As AuthenticationReply)
        ' An anonymous reply blanks the label, which ShowStationNumber then shows white on black.
        If (AuthReply.IsAnonymous) Then
            ShowStationNumber("")
        Else
            ShowStationNumber(CStr(AuthReply.AssignedStationNumber))
        End If
    End Sub

    Protected Sub HandleStationLogOnChange(StnReply As Station)
        ' An anonymous station leaves the label as it is. Otherwise number and name are joined,
        ' e.g. 7 and "Dock" become "7 - Dock".
        If (StnReply.IsAnonymous) Then
        Else
            ShowStationNumber(String.Format("{0} - {1}", StnReply.StationNum.ToString, StnReply.Name))
        End If
    End Sub

    Private Sub ShowStationNumber(StationNumber As String)
        StationNumberValueLabel.Text = StationNumber
        ' A non-empty number is shown white on dark green; an empty string or Nothing is shown
        ' white on black.
        If Not String.IsNullOrEmpty(StationNumber) Then
            StationNumberValueLabel.ForeColor = Color.FromName("White")
            StationNumberValueLabel.BackColor = Color.FromName("DarkGreen")
        Else
            StationNumberValueLabel.ForeColor = Color.White
            StationNumberValueLabel.BackColor = Color.Black
        End If
    End Sub
#End Region

#Region "Tag Observed"

    ''' <summary>
    ''' Handle tag observed events
    ''' </summary>
    ''' <param name="TagObserved"></param>
    Private Sub HandleTagObserved(TagObserved As TagObservation)
        ' A failure here is logged with its exception and does not reach the marshalling handler.
        Try

            'Add it to the grid
            CartGrid.Rows.Insert(0, TagObserved.Epc.ToString, TagObserved.Timestamp.ToString, "مرحبا")

            ' Insert at index 0 puts the newest tag at the top. The count is refreshed right after
            ' so the label matches the grid.
            UIUpdateCounts()
        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Error, "Handle tag observed failed.", ex)

        End Try
    End Sub

#End Region

End Class
End Namespace
