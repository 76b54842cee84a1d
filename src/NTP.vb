' Asks NTP servers over UDP for the local clock's offset and decides which answer to trust.
' QueryAsync resolves a name and tries up to two addresses. For each address, ExchangeAsync sends
' a 48-byte request carrying random bytes that the reply must echo back. ParseReply then checks
' the reply and works out the offset and round trip from its timestamps. FindTrustedTimeAsync runs
' a caller-supplied query over the server list. It accepts a first answer that is under a minute
' off, or else two answers from different addresses that agree.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading

Public Class NtpResponse

    Public Property Server As String
    Public Property Address As IPAddress
    Public Property Stratum As Integer
    Public Property RoundTrip As TimeSpan
    Public Property Offset As TimeSpan
    Public Property ConfirmedBy As String
End Class

Public Class NtpLookup

    Public Property Accepted As NtpResponse
    Public Property AnswerCount As Integer
End Class

Public Module NtpClient

    ReadOnly DnsTimeout As TimeSpan = TimeSpan.FromSeconds(3)
    ReadOnly ExchangeTimeout As TimeSpan = TimeSpan.FromSeconds(2)

    ReadOnly NtpEra0 As DateTime = New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    ''' <summary>
    ''' The instant the 32-bit seconds count wraps (2^32 seconds after 1900); era-1 timestamps count
    ''' from here.
    ''' </summary>
    ReadOnly NtpEra1 As DateTime = New DateTime(2036, 2, 7, 6, 28, 16, DateTimeKind.Utc)

    ReadOnly LargeOffset As TimeSpan = TimeSpan.FromMinutes(1)
    ReadOnly AgreementTolerance As TimeSpan = TimeSpan.FromSeconds(2)

    Private Function Agree(first As NtpResponse, second As NtpResponse) As Boolean

        ' Two answers from the same address never agree, so one server cannot confirm itself;
        ' offsets of 5.0 s and 6.5 s differ by 1.5 s and agree.
        Return Not first.Address.Equals(second.Address) AndAlso (first.Offset - second.Offset).Duration <= AgreementTolerance
    End Function

    Public Function DescribeFailure(failure As Exception) As String

        If TypeOf failure Is OperationCanceledException Then Return "timed out"

        Return failure.Message
    End Function

    Private Function BuildRequest() As Byte()

        Dim packet(47) As Byte
        ' Leap indicator 0, version 4, mode 3 (client).
        packet(0) = &H23

        ' The random bytes fill the transmit timestamp field; a real reply copies them into its
        ' originate field at offset 24, which ParseReply checks.
        Array.Copy(RandomNumberGenerator.GetBytes(8), 0, packet, 40, 8)

        Return packet
    End Function

    Private Function ParseReply(request As Byte(), reply As Byte(), sentAt As DateTime, elapsed As TimeSpan) As NtpResponse

        If reply.Length < 48 Then Throw New InvalidDataException("reply too short")

        Dim leapIndicator As Byte = (reply(0) >> 6)
        Dim mode As Integer = reply(0) And &H7
        Dim stratum As Integer = reply(1)

        If Not mode = 4 Then Throw New InvalidDataException("not a server reply")
        If stratum = 0 Then Throw New InvalidDataException("server refused the request")
        If stratum > 15 OrElse leapIndicator = 3 Then Throw New InvalidDataException("server is not synchronized")

        For i As Integer = 0 To 7

            If Not reply(24 + i) = request(40 + i) Then Throw New InvalidDataException("reply does not match the request")
        Next i

        Dim serverReceive As DateTime = ReadTimestamp(reply, 32)
        Dim serverTransmit As DateTime = ReadTimestamp(reply, 40)
        Dim clientReceive As DateTime = sentAt + elapsed

        ' ((T2 − T1) + (T3 − T4)) / 2: sent at 10:00:00.000, server receive 10:00:05.010, server
        ' transmit 10:00:05.020, elapsed 40 ms gives (5.010 + 4.980) / 2 = 4.995 s.
        Dim offset As TimeSpan = TimeSpan.FromTicks(((serverReceive - sentAt).Ticks + (serverTransmit - clientReceive).Ticks) \ 2)

        ' The server's 10 ms of holding time is removed, so 40 ms elapsed gives 30 ms; a negative
        ' result is clamped to zero below.
        Dim roundTrip As TimeSpan = elapsed - (serverTransmit - serverReceive)

        ' Server and Address stay unset here; QueryAsync and ExchangeAsync fill them in.
        Return New NtpResponse With {.Stratum = stratum, .Offset = offset, .RoundTrip = If(roundTrip < TimeSpan.Zero, TimeSpan.Zero, roundTrip)}
    End Function

    Private Function ReadTimestamp(packet As Byte(), index As Integer) As DateTime

        Dim seconds As UInteger = ReadUInt32(packet, index)
        Dim fraction As UInteger = ReadUInt32(packet, index + 4)

        If seconds = 0 AndAlso fraction = 0 Then Throw New InvalidDataException("reply has an empty timestamp")

        ' A set top bit is read as era 0 (1968 to 2036), anything lower as era 1, which starts in
        ' 2036.
        Dim era As DateTime = If(seconds >= &H80000000UI, NtpEra0, NtpEra1)

        ' The 32-bit binary fraction is scaled to ticks, so 0x80000000 gives 5,000,000 ticks (0.5
        ' s); the product fits in a Long.
        Dim fractionTicks As Long = (fraction * TimeSpan.TicksPerSecond) >> 32
        Dim ticks As Long = (seconds * TimeSpan.TicksPerSecond) + fractionTicks

        Return era.AddTicks(ticks)
    End Function

    Private Function ReadUInt32(packet As Byte(), index As Integer) As UInteger

        Return CUInt(packet(index)) << 24 Or CUInt(packet(index + 1)) << 16 Or
            CUInt(packet(index + 2)) << 8 Or packet(index + 3)
    End Function

    Public Async Function FindTrustedTimeAsync(servers As IEnumerable(Of String), query As Func(Of String, Task(Of NtpResponse)), reportAttempt As Action(Of String), reportFailure As Action(Of String, String), reportUnconfirmed As Action(Of NtpResponse)) As Task(Of NtpLookup)

        Dim answers As New List(Of NtpResponse)

        For Each server In servers

            reportAttempt(server)

            Dim response As NtpResponse = Nothing

            Try

                response = Await query(server)
            Catch ex As Exception
                reportFailure(server, DescribeFailure(ex))
                Continue For
            End Try

            ' Only a first successful answer may stand alone, and only if it is off by less than a
            ' minute; a larger offset must be confirmed.
            If answers.Count = 0 AndAlso response.Offset.Duration < LargeOffset Then Return New NtpLookup With {.Accepted = response, .AnswerCount = 1}

            ' The new answer is compared with every earlier unconfirmed one, and the first that
            ' agrees confirms it.
            Dim confirmedBy = answers.FirstOrDefault(Function(other) Agree(other, response))

            If confirmedBy IsNot Nothing Then
                response.ConfirmedBy = confirmedBy.Server
                Return New NtpLookup With {.Accepted = response, .AnswerCount = answers.Count + 1}
            End If

            reportUnconfirmed(response)
            answers.Add(response)
        Next server

        ' Accepted stays Nothing when no answer stood alone and no two agreed.
        Return New NtpLookup With {.AnswerCount = answers.Count}
    End Function

    Public Async Function QueryAsync(server As String) As Task(Of NtpResponse)

        Dim addresses As IPAddress()

        Using dnsCts As New CancellationTokenSource(DnsTimeout)
            addresses = Await Dns.GetHostAddressesAsync(server, dnsCts.Token)
        End Using

        Dim failure As Exception = New InvalidDataException("no addresses found")

        ' A failure on the first address falls through to the second, and the last exception is
        ' rethrown.
        For Each address In addresses.Take(2)

            Try

                Dim attempt = Await ExchangeAsync(address)
                attempt.Server = server
                Return attempt
            Catch ex As Exception
                failure = ex
            End Try
        Next address

        Throw failure
    End Function

    Private Async Function ExchangeAsync(address As IPAddress) As Task(Of NtpResponse)

        ' Only ReceiveAsync gets the token, so the two seconds bound the wait for the reply; a
        ' timeout raises OperationCanceledException, which DescribeFailure reports as "timed out".
        Using cts As New CancellationTokenSource(ExchangeTimeout)
            Using client As New UdpClient(address.AddressFamily)

                client.Connect(address, 123)

                Dim request As Byte() = BuildRequest()

                ' The send time comes from the wall clock, but the elapsed time is measured with
                ' the Stopwatch.
                Dim requestTime As DateTime = DateTime.UtcNow
                Dim clock As Stopwatch = Stopwatch.StartNew

                Await client.SendAsync(request, request.Length)

                Dim reply = Await client.ReceiveAsync(cts.Token)

                Dim elapsed As TimeSpan = clock.Elapsed

                Dim measurement = ParseReply(request, reply.Buffer, requestTime, elapsed)
                measurement.Address = address

                Return measurement
            End Using
        End Using
    End Function
End Module
