Imports Visibility_Portal_RG

Public Class ReaderHostTests
    <Fact>
    Public Sub TagsInTheFieldReachTheHostOnceAndNon128BitEpcsAreDropped()
        File.Delete(PortalRun.CountFile)
        ' There are four lines: Tag1, Tag2 with extra fields, Tag2 again, and an EPC of 12 hex
        ' digits instead of 32. Only Tag1 and Tag2 are expected, each once.
        Using Run As New PortalRun(PortalRun.Tag1 & " E2003412013AFF00" & vbLf &
                                   PortalRun.Tag2 & " E2003412013AFF01 1 -50" & vbLf &
                                   PortalRun.Tag2 & " E2003412013AFF01" & vbLf &
                                   "3034257BF400 E2003412013AFF02" & vbLf)
            Assert.True(PortalRun.WaitFor(Function() Run.EpcCount() >= 2))
            ' Six seconds gives time for any second report of Tag2 or of the short EPC to appear
            ' before the list is checked.
            Thread.Sleep(6000)
            Assert.Equal(SystemManager.RunState.Running, Run.LastState())
            ' The test does not fix the order in which tags are reported, so the list is sorted
            ' before it is compared.
            Run.Epcs.Sort()
            Assert.Equal(New String() {PortalRun.Tag1, PortalRun.Tag2}, Run.Epcs.ToArray())
            ' A stop is confirmed only once the reader thread has handled it, within the default wait.
            Assert.False(M5eControl.Create().StopReadTagWithWait(100))
            Assert.True(Run.Manager.M5eCtrl.StopReadTagWithWait())
            ' A second stop on the same running control is confirmed as well.
            Assert.True(Run.Manager.M5eCtrl.StopReadTagWithWait())
        End Using
    End Sub

    <Fact>
    Public Sub ShutDownAsExitDoesItEndsTheManagerAndTheReader()
        ' There is no Using block here, so IsRunning can be checked after ShutDown(0) and before
        ' Dispose. Both the manager and its reader are expected to have ended by the time ShutDown
        ' returns.
        Dim Run As New PortalRun(PortalRun.Tag1 & " E2003412013AFF00")
        Assert.True(PortalRun.WaitFor(Function() Run.EpcCount() = 1))
        Run.Manager.ShutDown(0)
        Assert.False(Run.Manager.IsRunning)
        Assert.False(Run.Manager.M5eCtrl.IsRunning)
        Run.Dispose()
    End Sub
End Class

Public Class ReaderDetectionTests
    <Fact>
    Public Sub ComPortAndUsbReadersAreDetectedOnlyWhileAttached()
        ' Leftover .usb device files in the data folder are removed, so no USB reader is found at
        ' the start.
        For Each Device As String In Directory.GetFiles(App.DataPath, "*.usb")
            File.Delete(Device)
        Next
        ' GetTempFileName creates the file, so the COM-port reader counts as attached until the
        ' file is deleted.
        Dim ReaderFile As String = Path.GetTempFileName()
        Assert.True(M5eControl.DetectReader(ReaderFile))
        File.Delete(ReaderFile)
        Assert.False(M5eControl.DetectReader(ReaderFile))
        Dim SerialNumber As String = "unchanged"
        Assert.False(M5eControl.DetectUSBReader(SerialNumber))
        ' When no USB reader is found, the ByRef serial number is left unchanged.
        Assert.Equal("unchanged", SerialNumber)
        Dim UsbReader As String = Path.Combine(App.DataPath, "FT0001.usb")
        ' The device file's name without ".usb" is the serial number expected below.
        File.WriteAllText(UsbReader, PortalRun.Tag1 & " E2003412013AFF00")
        Try
            Assert.True(M5eControl.DetectUSBReader(SerialNumber))
            Assert.Equal("FT0001", SerialNumber)
            ' The COM-port reader file is left empty. Tag1 can then only come from the USB reader
            ' named by USBMountPoint.
            Using Run As New PortalRun("", USBMountPoint:=SerialNumber)
                Assert.True(PortalRun.WaitFor(Function() Run.EpcCount() = 1))
                Assert.Equal(PortalRun.Tag1, Run.Epcs(0))
                Dim ReaderLost As Boolean = False
                ' An RFIDStatusChanged event whose data is False marks the reader as lost after
                ' its device file is deleted.
                AddHandler Run.Manager.EventProcessed,
                    Sub(Mgr, State, Ev)
                        If Ev.EventCode = SystemManager.SysEventCode.RFIDStatusChanged AndAlso Not CBool(Ev.Data) Then ReaderLost = True
                    End Sub
                File.Delete(UsbReader)
                Assert.True(PortalRun.WaitFor(Function() ReaderLost))
            End Using
        Finally
            ' This runs again in case an assert failed before the delete above. File.Delete does
            ' not throw when the file is already gone.
            File.Delete(UsbReader)
        End Try
    End Sub
End Class

Public Class ReaderHostFaultTests
    <Fact>
    Public Sub DeniedStationAndUnreachableHostReachFaultWithoutTags()
        ' This station IP is not among the entries PortalRun writes to the station table. The run
        ' must reach Fault and report no tag within six seconds.
        Using Denied As New PortalRun(PortalRun.Tag1 & " E2003412013AFF00", StationIP:="127.0.0.2")
            Assert.True(PortalRun.WaitFor(Function() Denied.LastState() = SystemManager.RunState.Fault))
            Thread.Sleep(6000)
            Assert.Equal(0, Denied.EpcCount())
        End Using
        ' This host address does not answer, which must also lead to Fault.
        Using Unreachable As New PortalRun(PortalRun.Tag1 & " E2003412013AFF00", HostIP:="203.0.113.9")
            Assert.True(PortalRun.WaitFor(Function() Unreachable.LastState() = SystemManager.RunState.Fault))
        End Using
    End Sub

    <Fact>
    Public Sub HostIPChangeMovesToFaultAndBackToRunning()
        Using Run As New PortalRun("")
            Assert.True(PortalRun.WaitFor(Function() Run.LastState() = SystemManager.RunState.Running))
            ' The configuration is changed first, then the manager is told. It is expected to
            ' reach Fault, then Running again once the host address is restored.
            App.Configuration.HostIP = "203.0.113.9"
            Run.Manager.SetHostIPAddressChanged()
            Assert.True(PortalRun.WaitFor(Function() Run.LastState() = SystemManager.RunState.Fault))
            App.Configuration.HostIP = "127.0.0.1"
            Run.Manager.SetHostIPAddressChanged()
            Assert.True(PortalRun.WaitFor(Function() Run.LastState() = SystemManager.RunState.Running))
        End Using
    End Sub

    <Fact>
    Public Sub ProductionClearRestartsTheCountFromZero()
        Using Run As New PortalRun("")
            Assert.True(PortalRun.WaitFor(Function() Run.LastState() = SystemManager.RunState.Running))
            Run.Manager.ProductionClear()
            ' The count file holds four bytes, most significant first. After a clear they are all
            ' zero, and one reported tag makes them 0,0,0,1.
            Assert.Equal(New Byte() {0, 0, 0, 0}, File.ReadAllBytes(PortalRun.CountFile))
            File.WriteAllText(Run.ReaderFile, PortalRun.Tag1 & " E2003412013AFF00")
            Assert.True(PortalRun.WaitFor(Function() Run.EpcCount() = 1))
            ' The manager gets time after the tag is reported before the run is disposed, and the
            ' count file is checked after disposal.
            Thread.Sleep(500)
        End Using
        Assert.Equal(New Byte() {0, 0, 0, 1}, File.ReadAllBytes(PortalRun.CountFile))
    End Sub

    <Fact>
    Public Sub ProductionCountCarriesOnAfterRestart()
        File.Delete(PortalRun.CountFile)
        Dim FirstCount As Integer
        Using First As New PortalRun(PortalRun.Tag1 & " E2003412013AFF00" & vbLf & PortalRun.Tag2 & " E2003412013AFF01")
            Assert.True(PortalRun.WaitFor(Function() First.EpcCount() = 2))
            FirstCount = First.EpcCount()
        End Using
        ' The first run saw two tags, so the file holds 2. The second run reads it back and adds
        ' its one tag, which gives 0,0,0,3.
        Assert.Equal(New Byte() {0, 0, 0, 2}, File.ReadAllBytes(PortalRun.CountFile))
        Using Second As New PortalRun(PortalRun.Tag1 & " E2003412013AFF00")
            Assert.True(PortalRun.WaitFor(Function() Second.EpcCount() = 1))
            Thread.Sleep(500)
        End Using
        Assert.Equal(New Byte() {0, 0, 0, 3}, File.ReadAllBytes(PortalRun.CountFile))
    End Sub

    <Fact>
    Public Sub ClearObservedTagsMakesATagStillInTheFieldNewAgain()
        Using Run As New PortalRun(PortalRun.Tag1 & " E2003412013AFF00")
            Assert.True(PortalRun.WaitFor(Function() Run.EpcCount() = 1))
            Thread.Sleep(6000)
            ' After six seconds the count is still 1: a tag that stays in the field is reported
            ' only once. After ClearObservedTags it must be reported again within 10 seconds.
            Assert.Equal(1, Run.EpcCount())
            Run.Manager.ClearObservedTags()
            Assert.True(PortalRun.WaitFor(Function() Run.EpcCount() = 2, 10))
        End Using
    End Sub
End Class
