Imports Visibility_Portal_RG

Public Class ReaderHostTests
    <Fact>
    Public Sub TagsInTheFieldReachTheHostOnceAndNon128BitEpcsAreDropped()
        File.Delete(PortalRun.CountFile)
        Using Run As New PortalRun(PortalRun.Tag1 & " E2003412013AFF00" & vbLf &
                                   PortalRun.Tag2 & " E2003412013AFF01 1 -50" & vbLf &
                                   PortalRun.Tag2 & " E2003412013AFF01" & vbLf &
                                   "3034257BF400 E2003412013AFF02" & vbLf)
            Assert.True(PortalRun.WaitFor(Function() Run.EpcCount() >= 2))
            Thread.Sleep(6000)
            Assert.Equal(SystemManager.RunState.Running, Run.LastState())
            Run.Epcs.Sort()
            Assert.Equal(New String() {PortalRun.Tag1, PortalRun.Tag2}, Run.Epcs.ToArray())
        End Using
    End Sub
End Class

Public Class ReaderHostFaultTests
    <Fact>
    Public Sub DeniedStationAndUnreachableHostReachFaultWithoutTags()
        Using Denied As New PortalRun(PortalRun.Tag1 & " E2003412013AFF00", StationIP:="127.0.0.2")
            Assert.True(PortalRun.WaitFor(Function() Denied.LastState() = SystemManager.RunState.Fault))
            Thread.Sleep(6000)
            Assert.Equal(0, Denied.EpcCount())
        End Using
        Using Unreachable As New PortalRun(PortalRun.Tag1 & " E2003412013AFF00", HostIP:="203.0.113.9")
            Assert.True(PortalRun.WaitFor(Function() Unreachable.LastState() = SystemManager.RunState.Fault))
        End Using
    End Sub

    <Fact>
    Public Sub ProductionCountCarriesOnAfterRestart()
        File.Delete(PortalRun.CountFile)
        Dim FirstCount As Integer
        Using First As New PortalRun(PortalRun.Tag1 & " E2003412013AFF00" & vbLf & PortalRun.Tag2 & " E2003412013AFF01")
            Assert.True(PortalRun.WaitFor(Function() First.EpcCount() = 2))
            FirstCount = First.EpcCount()
        End Using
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
            Assert.Equal(1, Run.EpcCount())
            Run.Manager.ClearObservedTags()
            Assert.True(PortalRun.WaitFor(Function() Run.EpcCount() = 2, 10))
        End Using
    End Sub
End Class
