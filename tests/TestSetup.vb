Imports NorthernApex.CabineTRACK.Omega
Imports Visibility_Portal_RG

' The tests share the configuration, the data folder and one X display: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A SystemManager started as frmMain starts it, with a temporary reader file and host table,
''' recording the states it enters and the tags it hands on.
''' </summary>
Public Class PortalRun
    Implements IDisposable

    Public Const Tag1 As String = "3034257BF400B7C000000001AAAA0001"
    Public Const Tag2 As String = "3034257BF400B7C000000001AAAA0002"
    Public ReadOnly ReaderFile As String = Path.GetTempFileName()
    Public ReadOnly States As New List(Of SystemManager.RunState)
    Public ReadOnly Epcs As New List(Of String)
    Public ReadOnly Manager As New SystemManager()

    Public Sub New(ByVal TagLines As String, Optional ByVal StationIP As String = "127.0.0.1", Optional ByVal HostIP As String = "127.0.0.1", Optional ByVal USBMountPoint As String = "")
        File.WriteAllText(ReaderFile, TagLines)
        HostControl.StationTableFile = Path.GetTempFileName()
        File.WriteAllText(HostControl.StationTableFile, "127.0.0.1, 7, Test Door" & Environment.NewLine)
        App.Configuration.StationIP = StationIP
        App.Configuration.HostIP = HostIP
        App.Configuration.OptionsUSBMountPoint = USBMountPoint
        App.Configuration.OptionsFriendlyMounPoint = ReaderFile
        App.Configuration.OptionsReaderPower = 20
        AddHandler Manager.StateChanged,
            Sub(Mgr, OldState, NewState)
                SyncLock States
                    States.Add(NewState)
                End SyncLock
            End Sub
        AddHandler Manager.EventProcessed,
            Sub(Mgr, State, Ev)
                If Ev.EventCode <> SystemManager.SysEventCode.TagObserved Then Return
                SyncLock Epcs
                    Epcs.Add(CType(Ev.Data, TagObservation).Epc.ToString())
                End SyncLock
            End Sub
        Manager.Start()
    End Sub

    Public Shared ReadOnly Property CountFile As String
        Get
            Return Path.Combine(App.DataPath, "ProductionDataBackup.bin")
        End Get
    End Property

    ''' <summary>Waits up to Seconds for the condition; returns whether it came true.</summary>
    Public Shared Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 25) As Boolean
        Dim Deadline As DateTime = DateTime.Now.AddSeconds(Seconds)
        Do Until Condition()
            If DateTime.Now > Deadline Then Return False
            Application.DoEvents()
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Function LastState() As SystemManager.RunState
        SyncLock States
            Return If(States.Count = 0, SystemManager.RunState.Startup, States(States.Count - 1))
        End SyncLock
    End Function

    Public Function EpcCount() As Integer
        SyncLock Epcs
            Return Epcs.Count
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Manager.ShutDown(10000)
        File.Delete(ReaderFile)
    End Sub
End Class
