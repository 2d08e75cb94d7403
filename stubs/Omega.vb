' Stand-in for the maker's shared library (NorthernApex.CabineTRACK.Omega): the OMEGA128 tag
' encoding, tag observations and the station/authentication records exchanged with the Core host.
Imports NorthernApex.RFID.EPCglobal.TDS

Namespace NorthernApex.CabineTRACK.Omega
    ''' <summary>A 128-bit EPC, written as 32 hex digits.</summary>
    Public Class OMEGA128
        Inherits EPCEncoding

        Private ReadOnly mHex As String

        Private Sub New(ByVal Hex As String)
            mHex = Hex
        End Sub

        ''' <summary>Nothing unless Text is exactly 32 hex digits.</summary>
        Public Shared Function Create(ByVal Text As String) As OMEGA128
            If Text Is Nothing OrElse Text.Length <> 32 Then Return Nothing
            For Each Ch As Char In Text
                If Not Uri.IsHexDigit(Ch) Then Return Nothing
            Next
            Return New OMEGA128(Text)
        End Function

        Public Overrides Function ToString() As String
            Return mHex
        End Function
    End Class

    Public Class TagObservation
        Public Enum ObservationType
            Read
        End Enum

        Public Property Epc As EPCEncoding
        Public Property Tag As EPCEncoding
        Public Property Tid As String
        Public Property Timestamp As DateTime
        Public Property StationNumber As Integer
    End Class

    Public NotInheritable Class OmegaConfiguration
        ''' <summary>The deployment the observations are made for.</summary>
        Public Shared Property Deployment As String = "Portal"

        Public Shared Function CreateOmegaTag(ByVal Deployment As String, ByVal Tag As EPCEncoding, ByVal Location As Integer, ByVal Tid As String, ByVal Zone As Integer, ByVal Antenna As Integer, ByVal Type As TagObservation.ObservationType) As TagObservation
            Return New TagObservation With {.Epc = Tag, .Tag = Tag, .Tid = Tid, .Timestamp = DateTime.Now}
        End Function
    End Class

    Public Class AuthenticationReply
        Public Property IsDenied As Boolean
        Public Property IsAnonymous As Boolean
        Public Property AssignedStationNumber As Integer
    End Class

    Public Interface ISTSHostConnection
        Enum ConnectionState
            Disconnected
            Connected
        End Enum
    End Interface

    Public Class Station
        Private ReadOnly mHost As HostControl

        Friend Sub New(ByVal Host As HostControl, ByVal StationNum As Integer, ByVal Name As String)
            mHost = Host
            Me.StationNum = StationNum
            Me.Name = Name
        End Sub

        Public ReadOnly Property StationNum As Integer
        Public ReadOnly Property Name As String

        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return StationNum = 0
            End Get
        End Property

        ''' <summary>Logs this station on at the host, which reports it through StationLogOnChanged.</summary>
        Public Function LogOn() As Boolean
            Return mHost.LogOn(Me)
        End Function
    End Class
End Namespace
