''' <summary>
''' Runs the built program with --check and --sync against the local time servers and checks exit
''' codes and report lines. The clock is shifted through an offset file that libfaketime rereads, so
''' a test can see afterwards whether the program moved the clock. The exit codes seen are 0 for
''' success, 1 when no server answers, 2 when the clock cannot be set and 4 when a large difference
''' lacks a second server. The last two tests call NtpClient.FindTrustedTimeAsync directly with
''' canned answers.
''' </summary>
Public Class ClockTests
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own temporary folder and
    ''' offset file.
    ''' </summary>
    Private ReadOnly offsetFile As String = IO.Path.Combine(NewFolder(), "offset")

    Private Function OffsetNow() As Double
        ' Reads back what the file holds after the program ran, such as "+30"; the invariant
        ' culture parses the leading plus, giving 30.
        Return Double.Parse(IO.File.ReadAllText(offsetFile), Globalization.CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub CheckOnTrueClockIsInSync()
        Dim result = RunProgram("--check")
        Assert.Equal(0, result.ExitCode)
        Assert.Contains("Server         127.0.0.2", result.Output)
        Assert.Contains("Stratum", result.Output)
        Assert.Contains("Round trip", result.Output)
        Assert.Contains("√ In sync, no change needed", result.Output)
    End Sub

    <Fact>
    Public Sub CheckOnClockOffChangesNothing()
        IO.File.WriteAllText(offsetFile, "+30")
        Dim result = RunProgram("--check", OffClock(offsetFile))
        Assert.Equal(0, result.ExitCode)
        Assert.Contains("× Clock is off", result.Output)
        Assert.Contains("Nothing was changed.", result.Output)
        Assert.Equal(30, OffsetNow())
    End Sub

    <Fact>
    Public Sub SyncCorrectsTheClock()
        IO.File.WriteAllText(offsetFile, "+30")
        Dim result = RunProgram("--sync", OffClock(offsetFile))
        Assert.Equal(0, result.ExitCode)
        Assert.Contains("New time", result.Output)
        ' After setting the clock the program measures again and reports a difference of about
        ' zero.
        Assert.Contains("Verified       √ now 0.0", result.Output)
        Assert.InRange(OffsetNow(), -0.1, 0.1)
        Assert.Contains("√ In sync", RunProgram("--check", OffClock(offsetFile)).Output)
    End Sub

    <Fact>
    Public Sub SyncThatCannotSetTheClockExits2()
        ' A fixed FAKETIME offset with no timestamp file leaves the program no way to move the
        ' clock, so the sync has to fail with exit code 2.
        Dim result = RunProgram("--sync", $"LD_PRELOAD={FakeTimeLibrary}", "FAKETIME=+30", "FAKETIME_DONT_FAKE_MONOTONIC=1")
        Assert.Equal(2, result.ExitCode)
        Assert.Contains("× Could not set the clock", result.Output)
    End Sub

    <Fact>
    Public Sub NoAnswerExits1AndAnUnconfirmedAnswerExits4()
        ' Only an address where no server answers is listed, so the lookup finds nothing.
        Dim none = RunProgram("--check", "SYNCTIME_SERVERS=127.0.0.9")
        Assert.Equal(1, none.ExitCode)
        Assert.Contains("No time server could be reached", none.Output)
        IO.File.WriteAllText(offsetFile, "+180")
        ' 180 s off, with the second address silent, so no other server can confirm the first
        ' answer.
        Dim unconfirmed = RunProgram("--check", OffClock(offsetFile).Append("SYNCTIME_SERVERS=127.0.0.2,127.0.0.9").ToArray())
        Assert.Equal(4, unconfirmed.ExitCode)
        Assert.Contains("needs a second server to agree", unconfirmed.Output)
        Dim confirmed = RunProgram("--check", OffClock(offsetFile))
        Assert.Equal(0, confirmed.ExitCode)
        Assert.Contains("127.0.0.3 answered, confirmed by 127.0.0.2", confirmed.Output)
    End Sub

    Private Shared Function Answer(server As String, address As String, seconds As Double) As NtpResponse
        Return New NtpResponse With {.Server = server, .Address = IPAddress.Parse(address), .Offset = TimeSpan.FromSeconds(seconds)}
    End Function

    <Fact>
    Public Sub LargeDifferenceNeedsAnotherAddressWithin2Seconds()
        ' Trace: "a" and "a-again" share one address, so neither confirms the other. "far" is 2.5
        ' s from "a", beyond the 2 s limit. "near" is 1.5 s from "a" and has a different address,
        ' so it is accepted with "a" as confirmer.
        Dim answers = {Answer("a", "10.0.0.1", 180), Answer("a-again", "10.0.0.1", 180),
            Answer("far", "10.0.0.2", 182.5), Answer("near", "10.0.0.3", 181.5)}
        Dim unconfirmed As New List(Of String)
        ' The answer function returns the canned answer for each server name, a failure ends the
        ' test, and each answer that stays unconfirmed is collected in order.
        Dim lookup = NtpClient.FindTrustedTimeAsync(answers.Select(Function(a) a.Server), Function(server) Task.FromResult(answers.First(Function(a) a.Server = server)),
            Sub(server) Return, Sub(server, reason) Assert.Fail(reason), Sub(answer) unconfirmed.Add(answer.Server)).Result
        Assert.Equal("near", lookup.Accepted.Server)
        Assert.Equal("a", lookup.Accepted.ConfirmedBy)
        Assert.Equal(4, lookup.AnswerCount)
        Assert.Equal({"a", "a-again", "far"}, unconfirmed)
    End Sub

    <Fact>
    Public Sub FailingServerIsReportedAndSkipped()
        Dim failures As New List(Of String)
        ' A cancelled query counts as a timeout, and the 0.2 s answer is small enough to be
        ' accepted alone, so the unconfirmed callback must never run.
        Dim lookup = NtpClient.FindTrustedTimeAsync({"slow", "good"},
            Function(server) If(server = "slow", Task.FromException(Of NtpResponse)(New OperationCanceledException()), Task.FromResult(Answer("good", "10.0.0.1", 0.2))),
            Sub(server) Return, Sub(server, reason) failures.Add($"{server}: {reason}"), Sub(answer) Assert.Fail(answer.Server)).Result
        Assert.Equal({"slow: timed out"}, failures)
        Assert.Equal("good", lookup.Accepted.Server)
        Assert.Equal(1, lookup.AnswerCount)
    End Sub
End Class
