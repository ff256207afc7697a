Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports SimplyFactUpdater.InternetTime
Imports Xunit

Public Class SNTPClientTests

    <Fact>
    Public Sub ReferenceTimestamp_IsTheServersAsLocalTime()
        ' The chosen time is UTC and carries 123 ms, so the test checks both the whole seconds and
        ' the fraction of the server's answer.
        Dim chosen As New DateTime(2026, 12, 16, 10, 30, 45, 123, DateTimeKind.Utc)
        Dim since1900 As TimeSpan = chosen - New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim seconds As ULong = CULng(Math.Floor(since1900.TotalSeconds))
        ' 0.123 × 2^32 = 528280977.408 is rounded up to 528280978, so the 32-bit fraction read
        ' back is not below 123 ms.
        Dim fraction As ULong = CULng(Math.Ceiling(0.123 * 4294967296.0))
        ' Port 123 is the NTP port, and the client is given only a host, so the fake server must
        ' listen there.
        Using server As New UdpClient(New IPEndPoint(IPAddress.Loopback, 123))
            Dim answer As Task(Of Byte()) = Task.Run(
                Function()
                    Dim client As IPEndPoint = Nothing
                    Dim request() As Byte = server.Receive(client)
                    Dim reply(47) As Byte
                    reply(0) = &H1C ' version 3, mode 4 (server)
                    For i As Integer = 0 To 3
                        ' Bytes 16 to 23 carry the reference timestamp, big-endian: i = 0 shifts
                        ' by 24 to put the top byte of seconds at 16, and i = 3 shifts by 0 to put
                        ' the lowest at 19; the fraction fills 20 to 23.
                        reply(16 + i) = CByte((seconds >> (24 - 8 * i)) And &HFF)
                        reply(20 + i) = CByte((fraction >> (24 - 8 * i)) And &HFF)
                    Next
                    server.Send(reply, reply.Length, client)
                    Return request
                End Function)
            Dim time As New SNTPClient("127.0.0.1")
            ' The first argument bounds the wait in milliseconds, as the second test's timing
            ' shows; answer.Result below blocks until the server task has replied.
            time.Connect(5000, False)
            Assert.Equal(48, answer.Result.Length)
            Assert.Equal(&H1B, answer.Result(0)) ' version 3, mode 3 (client)
            Assert.Equal(chosen.ToLocalTime(), time.ReferenceTimestamp)
        End Using
    End Sub

    <Fact>
    Public Sub Connect_ThrowsWhenNobodyAnswersInTime()
        ' The socket is bound but never read, so the request on port 123 gets no answer and
        ' Connect must give up.
        Using silent As New UdpClient(New IPEndPoint(IPAddress.Loopback, 123))
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Assert.ThrowsAny(Of SocketException)(Sub() Call New SNTPClient("127.0.0.1").Connect(500, False))
            ' With a 500 ms limit, the range allows scheduling slack, yet it fails if Connect
            ' returns at once or waits far longer.
            Assert.InRange(watch.ElapsedMilliseconds, 400, 4000)
        End Using
    End Sub

End Class
