Namespace InternetTime

#Region " Structures "

''-----------------------------------------------------------------------------
'' Leap indicator field values
''-----------------------------------------------------------------------------
Public Enum _LeapIndicator As Integer
    ''' <summary>
    ''' The leap indicator is a two-bit field, so these four values cover every possible reading.
    ''' </summary>
    NoWarning = 0
    ''' <summary>
    ''' The day's last minute gains a second.
    ''' </summary>
    LastMinute61 = 1
    LastMinute59 = 2
    ''' <summary>
    ''' Alarm means the server's clock is unsynchronised.
    ''' </summary>
    Alarm = 3
End Enum

''-----------------------------------------------------------------------------
'' Mode field values
''-----------------------------------------------------------------------------
Public Enum _Mode As Integer
    SymmetricActive = 0
    SymmetricPassive = 1
    Client = 2
    Server = 3
    Broadcast = 4
    Unknown = 5
End Enum

''-----------------------------------------------------------------------------
'' Stratum field values
''-----------------------------------------------------------------------------
Public Enum _Stratum As Integer
    Unspecified = 0
    PrimaryReference = 1
    SecondaryReference = 2
    Reserved = 3
End Enum

#End Region

''-----------------------------------------------------------------------------
'' SNTP client (RFC 4330): asks a time server for its time over UDP port 123
''-----------------------------------------------------------------------------
Public Class SNTPClient

    Private Const SNTPDataLength As Integer = 48
    Private ReadOnly TimeServer As String
    Private SNTPData(SNTPDataLength - 1) As Byte

    Public Sub New(ByVal host As String)
        TimeServer = host
    End Sub

    ''' <summary>
    ''' Sends one client request and keeps the server's answer; throws when none comes within timeout milliseconds.
    ''' </summary>
    Public Sub Connect(ByVal timeout As Integer, ByVal updateSystemTime As Boolean)
        Using timeSocket As New System.Net.Sockets.UdpClient()
            timeSocket.Client.ReceiveTimeout = timeout
            timeSocket.Connect(TimeServer, 123)
            Dim request(SNTPDataLength - 1) As Byte
            request(0) = &H1B ' leap indicator 0, version 3, mode 3 (client)
            timeSocket.Send(request, request.Length)
            Dim remote As System.Net.IPEndPoint = Nothing
            Dim answer() As Byte = timeSocket.Receive(remote)
            If answer.Length < SNTPDataLength Then
                Throw New System.IO.InvalidDataException("Short SNTP answer from " & TimeServer)
            End If
            SNTPData = answer
        End Using
    End Sub

    ''' <summary>
    ''' The time at which the server's clock was last set, as local time.
    ''' </summary>
    Public ReadOnly Property ReferenceTimestamp() As DateTime
        Get
            Dim seconds As ULong = 0
            Dim fraction As ULong = 0
            For i As Integer = 0 To 3
                seconds = (seconds << 8) Or SNTPData(16 + i)
                fraction = (fraction << 8) Or SNTPData(20 + i)
            Next
            Dim ticks As ULong = seconds * TimeSpan.TicksPerSecond + ((fraction * TimeSpan.TicksPerSecond) >> 32)
            Return New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddTicks(CLng(ticks)).ToLocalTime()
        End Get
    End Property

End Class

End Namespace
