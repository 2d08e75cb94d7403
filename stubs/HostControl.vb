' Stand-in for the Core host (NorthernApex.CabineTRACK.Omega.HostControl), run in process.
' The host's station table is CoreStations.txt beside the program (StationIP, station number,
' name a line). The host is reachable only when HostIP is an address of this machine; reported
' tags are appended to CoreReports.log beside the program.
Imports System.Net
Imports System.Net.NetworkInformation

Namespace NorthernApex.CabineTRACK.Omega
    Public Class HostControl
        Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As Object, ByVal IsConnected As Boolean)
        Public Delegate Sub AuthenticationChangedDelegate(ByVal sender As Object, ByVal AuthReply As AuthenticationReply)
        Public Delegate Sub StationLogOnChangedDelegate(ByVal sender As Object, ByVal LoggedOnStation As Station)

        Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
        Public Event AuthenticationChanged As AuthenticationChangedDelegate
        Public Event StationLogOnChanged As StationLogOnChangedDelegate

        ''' <summary>The host's station table.</summary>
        Public Shared Property StationTableFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CoreStations.txt")
        ''' <summary>Where the host keeps the reported tags.</summary>
        Public Shared Property ReportLogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CoreReports.log")

        Private mStationIP As String
        Private mHostIP As String
        Private mConnected As Boolean
        Private mStationNumber As Integer

        ''' <summary>The last status the station sent.</summary>
        Public Property LastStatus As Boolean()

        Public Sub New(ByVal StationIP As String, ByVal HostIP As String, ByVal Reason As String)
            mStationIP = StationIP
            mHostIP = HostIP
        End Sub

        Public ReadOnly Property ConnectionStatus As ISTSHostConnection.ConnectionState
            Get
                Return If(mConnected, ISTSHostConnection.ConnectionState.Connected, ISTSHostConnection.ConnectionState.Disconnected)
            End Get
        End Property

        ''' <summary>Reconnect: when connected, connect again with the current addresses.</summary>
        Public Sub ApplyConfiguration(ByVal Reconnect As Boolean)
            If Reconnect AndAlso mConnected Then
                Disconnect(0)
                Connect()
            End If
        End Sub

        Public Sub ApplyConfiguration(ByVal StationIP As String, ByVal HostIP As String)
            mStationIP = StationIP
            mHostIP = HostIP
            If mConnected Then Disconnect(0)
            Connect()
        End Sub

        ''' <summary>Reaches the host and authenticates this station by its address.</summary>
        Public Sub Connect()
            If Not IsLocalAddress(mHostIP) Then
                RaiseEvent ConnectionStatusChanged(Me, False)
                Return
            End If
            Dim Entry() As String = FindStation(Function(Fields) Fields(0) = mStationIP)
            If Entry Is Nothing Then
                RaiseEvent AuthenticationChanged(Me, New AuthenticationReply With {.IsDenied = True, .IsAnonymous = True})
                Return
            End If
            mStationNumber = CInt(Entry(1))
            RaiseEvent AuthenticationChanged(Me, New AuthenticationReply With {.AssignedStationNumber = mStationNumber})
            mConnected = True
            RaiseEvent ConnectionStatusChanged(Me, True)
        End Sub

        Public Function Disconnect(ByVal Timeout_ms As Integer) As Boolean
            mConnected = False
            RaiseEvent ConnectionStatusChanged(Me, False)
            Return True
        End Function

        ''' <summary>Records the station's status. A report of the reader alone (StationStatus
        ''' False) saying it is connected again is answered, while the link is up, by the host
        ''' confirming the link, so a station that went back to Idle resumes.</summary>
        Public Sub UpdateStatus(ByVal StationStatus As Boolean, ByVal Running As Boolean, ByVal ReaderConnected As Boolean)
            LastStatus = New Boolean() {StationStatus, Running, ReaderConnected}
            If mConnected AndAlso Not StationStatus AndAlso ReaderConnected Then RaiseEvent ConnectionStatusChanged(Me, True)
        End Sub

        Public Function GetStation(ByVal StationNumber As Integer, ByRef Found As Station) As Boolean
            Dim Entry() As String = FindStation(Function(Fields) CInt(Fields(1)) = StationNumber)
            Found = If(Entry Is Nothing, Nothing, New Station(Me, StationNumber, Entry(2)))
            Return Found IsNot Nothing
        End Function

        Friend Function LogOn(ByVal LoggedOn As Station) As Boolean
            If Not mConnected Then Return False
            RaiseEvent StationLogOnChanged(Me, LoggedOn)
            Return True
        End Function

        ''' <summary>Appends the observation to the host's report log; False when not connected.</summary>
        Public Function ReportTagObservation(ByVal Observation As TagObservation) As Boolean
            If Not mConnected Then Return False
            File.AppendAllText(ReportLogFile, String.Format("{0:o}" & ControlChars.Tab & "{1}" & ControlChars.Tab & "{2}" & ControlChars.Tab & "{3}" & Environment.NewLine,
                                                            Observation.Timestamp, Observation.StationNumber, Observation.Epc, Observation.Tid))
            Return True
        End Function

        Private Shared Function FindStation(ByVal Matches As Func(Of String(), Boolean)) As String()
            If Not File.Exists(StationTableFile) Then Return Nothing
            For Each Line As String In File.ReadAllLines(StationTableFile)
                Dim Fields() As String = Array.ConvertAll(Line.Split(","c), Function(F) F.Trim())
                If Fields.Length >= 3 AndAlso Not Line.StartsWith("#") AndAlso IsNumeric(Fields(1)) AndAlso Matches(Fields) Then Return Fields
            Next
            Return Nothing
        End Function

        Private Shared Function IsLocalAddress(ByVal HostIP As String) As Boolean
            Dim Address As IPAddress = Nothing
            If Not IPAddress.TryParse(HostIP, Address) Then Return False
            If IPAddress.IsLoopback(Address) Then Return True
            For Each Nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                For Each Unicast As UnicastIPAddressInformation In Nic.GetIPProperties().UnicastAddresses
                    If Unicast.Address.Equals(Address) Then Return True
                Next
            Next
            Return False
        End Function
    End Class
End Namespace
