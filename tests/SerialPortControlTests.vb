Imports System.Text
Imports Visibility_Portal_RG

Public Class SerialPortControlTests
    ''' <summary>Hands data to ProcessRxData as the port's DataReceived handler does.</summary>
    Private Class RxProbe
        Inherits SerialPortControl

        Public Sub New()
            ' No port with this name exists, so it never opens. Received data is fed straight to
            ' ProcessRxData instead.
            MyBase.New("/dev/ttyNoSuchPort0")
        End Sub

        Public Sub Receive(ByVal Text As String)
            Receive(Encoding.UTF8.GetBytes(Text))
        End Sub

        Public Sub Receive(ByVal Data() As Byte)
            ProcessRxData(Data, Data.Length)
        End Sub
    End Class

    <Fact>
    Public Sub MissingPortIsEnabledDisabledAndShutDownWithSendFailing()
        Dim Statuses As New List(Of String)
        Dim Port As New RxProbe()
        AddHandler Port.StatusChanged,
            Sub(Sender, IsEnabled, IsOpen)
                SyncLock Statuses
                    Statuses.Add(IsEnabled & "/" & IsOpen)
                End SyncLock
            End Sub
        ' Status changes arrive asynchronously after EnablePort and DisablePort, so each one is
        ' waited for rather than checked at once.
        Port.Start()
        Port.EnablePort()
        Assert.True(PortalRun.WaitFor(Function() Statuses.Count = 1, 5))
        Assert.True(Port.IsEnabled)
        ' Send fails because the port is enabled but was never opened.
        Assert.False(Port.Send("ping"))
        Port.DisablePort()
        Assert.True(PortalRun.WaitFor(Function() Statuses.Count = 2, 5))
        Assert.Equal(New String() {"True/False", "False/False"}, Statuses.ToArray())
        Port.ShutDown(2000)
        Assert.False(Port.IsRunning)
    End Sub

    <Fact>
    Public Sub ReceivedDataIsSplitIntoLinesAcrossReadsOrPassedOnAsBytes()
        Dim Lines As New List(Of String)
        Dim Received As New List(Of Byte)
        Dim Port As New RxProbe()
        AddHandler Port.LineRx, Sub(Sender, Line) Lines.Add(Line)
        AddHandler Port.DataRx, Sub(Sender, Data, Count) Received.AddRange(Data.Take(Count))
        Port.RxMode = SerialPortControl.PortRxMode.Line
        Port.LineDelimiter = ControlChars.CrLf
        ' "C" has no delimiter yet, so it is held back until the next read brings the CR LF that
        ' completes it.
        Port.Receive("A" & vbCrLf & "B" & vbCrLf & "C")
        Assert.Equal(New String() {"A", "B"}, Lines.ToArray())
        Port.Receive(vbCrLf)
        Assert.Equal(New String() {"A", "B", "C"}, Lines.ToArray())
        ' A character whose bytes arrive in two reads is rebuilt.
        Dim Accented() As Byte = Encoding.UTF8.GetBytes(ChrW(233) & vbCrLf)
        ' ChrW(233) is two bytes in UTF-8, and the whole input is four bytes with CR LF. The first
        ' read carries only the first byte, so no line can be made until the rest arrives.
        Port.Receive(Accented.Take(1).ToArray())
        Port.Receive(Accented.Skip(1).ToArray())
        Assert.Equal(New String() {"A", "B", "C", ChrW(233)}, Lines.ToArray())
        ' In Byte mode the data goes only to DataRx, so the line count stays at four.
        Port.RxMode = SerialPortControl.PortRxMode.Byte
        Port.Receive("xyz")
        Assert.Equal(Encoding.UTF8.GetBytes("xyz"), Received.ToArray())
        Assert.Equal(4, Lines.Count)
    End Sub
End Class
