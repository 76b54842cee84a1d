Imports System.ComponentModel

''' <summary>The actual work: synchronize the clock, or toggle the program's startup task.</summary>
Public Module Commands

    ''' <summary>How far off the clock has to be before a correction is made.</summary>
    Private ReadOnly SyncThreshold As TimeSpan = TimeSpan.FromSeconds(0.5)

    ''' <summary>At startup, network and DNS are often not ready right after logon, so the time servers
    ''' are retried until this much time has gone by without a single usable answer.</summary>
    Private ReadOnly StartupRetryWindow As TimeSpan = TimeSpan.FromMinutes(3)

    ''' <summary>Pause between two rounds of asking the time servers.</summary>
    Private ReadOnly StartupRetryDelay As TimeSpan = TimeSpan.FromSeconds(15)

    ''' <summary>The servers asked, in order, until one gives a valid answer. SYNCTIME_SERVERS, a
    ''' comma-separated list, replaces them when it is set.</summary>
    Private ReadOnly Servers() As String =
       If(Environment.GetEnvironmentVariable("SYNCTIME_SERVERS")?.Split(","c),
       {"pool.ntp.org", "time.cloudflare.com", "time.google.com",
        "time.windows.com", "time.nist.gov", "time.apple.com",
        "162.159.200.1", "216.239.35.0", "129.6.15.28"})

    ''' <summary>The version number with three parts; the revision stays hidden.</summary>
    Public ReadOnly Property AppVersion() As String
        Get
            Return Reflection.Assembly.GetEntryAssembly().GetName().Version.ToString(3)
        End Get
    End Property

    ''' <summary>Synchronizes the Windows clock against an internet time server and reports each step
    ''' on screen while a time server is found, the clocks compared and the correction made.
    ''' </summary>
    ''' <param name="checkOnly">True to only check and never change the clock, False to correct it.</param>
    ''' <param name="atStartup">True for the scheduled run at logon, keeps trying the time servers
    ''' until the network and DNS are up.</param>
    ''' <returns>0 on success, 1 if no time server answered, 2 if the work failed, 4 if a large
    ''' difference could not be confirmed.</returns>
    Public Function SyncClock(checkOnly As Boolean, Optional atStartup As Boolean = False) As Integer
        ' In the elevated copy the lookup and comparison are run a second time. Their report is
        ' held back and dropped once the correction starts, because the user's window already
        ' shows the same report from the first run.
        If Elevation.IsRelayedElevation Then
            Ui.HoldOutput()
        End If

        ' Progress is finished in the Finally block, so every return path and every exception
        ' clears it.
        Progress.StartProgress(If(checkOnly, "Checking the clock", "Synchronizing"))

        Try
            Return RunSync(checkOnly, atStartup)
        Finally
            ' Held output is released here on paths that never reached the correction, such as no
            ' server, an unconfirmed difference or in sync, so the relayed copy still shows why it
            ' stopped.
            Ui.ReleaseHeldOutput()
            Progress.FinishProgress()
        End Try
    End Function

    Private Function RunSync(checkOnly As Boolean, atStartup As Boolean) As Integer

        Ui.Section("Looking for a time server")

        Dim lookup As NtpLookup = FindTimeAsync(atStartup).GetAwaiter().GetResult()
        Dim answer As NtpResponse = lookup.Accepted

        ' Both tests are needed, and in this order. No answers at all means no server could be
        ' reached (exit 1). Answers that were never accepted mean a large difference that no
        ' second server confirmed (exit 4).
        If answer Is Nothing AndAlso lookup.AnswerCount = 0 Then
            Ui.Note($"{Ui.Bad}× No time server could be reached. The clock was not changed.{Ui.Plain}")
            Ui.EndSection()
            Ui.Line("Check the network connection, and that the firewall allows outgoing UDP port 123.")

            Return 1
        End If

        If answer Is Nothing Then
            Ui.Note($"{Ui.Bad}× No two servers agreed on this large difference. The clock was not changed.{Ui.Plain}")
            Ui.EndSection()
            Ui.Line($"Try again later, or check the time by hand. See {Ui.Accent}SyncTime --manual{Ui.Plain} for details.")

            Return 4
        End If

        Dim confirmedNote As String = If(answer.ConfirmedBy Is Nothing, "", $", confirmed by {answer.ConfirmedBy}")

        Ui.Note($"{Ui.Good}√ {answer.Server} answered{confirmedNote}{Ui.Plain}")
        Ui.EndSection()
        Progress.SetProgress(70, "Comparing the clocks", 0)

        ' The difference is compared by size regardless of sign, and the bound is strict: -0.4 s
        ' is in sync, while 0.5 s or -0.5 s is corrected.
        Dim inSync As Boolean = answer.Offset.Duration() < SyncThreshold

        Ui.Section("Clock comparison")
        ' When the server entry is an IP literal, its name and address are the same text, so it is
        ' shown only once.
        Ui.Row("Server", If(answer.Server = answer.Address.ToString(), answer.Server, $"{answer.Server} ({answer.Address})"))

        If Not answer.ConfirmedBy Is Nothing Then
            Ui.Row("Confirmed by", answer.ConfirmedBy)
        End If

        Ui.Row("Stratum", $"{answer.Stratum} (steps away from a reference clock)")
        Ui.Row("Round trip", $"{answer.RoundTrip.TotalMilliseconds:F0} ms")

        ' One timestamp so the times compare with no drift in between.
        Dim now As DateTime = DateTime.Now
        Ui.Row("System time", FormatTime(now))
        ' Offset is server time minus local time. A local 12:00:00.000 with an offset of +2.120 s
        ' gives 12:00:02.120.
        Ui.Row("Server time", FormatTime(now + answer.Offset))
        Ui.Row("Difference", $"{DescribeOffset(answer.Offset)} (tolerance {SyncThreshold.TotalSeconds:F1} s)")

        If inSync Then
            Ui.Row("Status", $"{Ui.Good}√ In sync, no change needed{Ui.Plain}")
        Else
            Ui.Row("Status", $"{Ui.Warn}× Clock is off{Ui.Plain}")
        End If

        Ui.EndSection()

        ' An in-sync clock returns before the rights check, so checking never needs elevation.
        If inSync Then Return 0

        If checkOnly Then
            Ui.Line($"Nothing was changed. Run {Ui.Accent}SyncTime --sync{Ui.Plain} to correct the clock.")

            Return 0
        End If

        If Not Environment.IsPrivilegedProcess Then
            If atStartup Then
                ' A prompt at every logon is not welcome, so the startup run does not ask for rights.
                Ui.Line($"{Ui.Bad}× Cannot correct the clock: administrator rights are required.{Ui.Plain}")

                Return 2
            End If

            ' The progress display is ended before the elevated copy's lines are relayed into this
            ' window. The Finally block calls this again.
            Progress.FinishProgress()
            ' The elevated copy runs the whole --sync again with its own lookup, and its exit code
            ' becomes this run's result.
            Return RelaunchElevated("--sync")
        End If

        Progress.SetProgress(80, "Setting the clock", 0)
        ' From here on, the elevated copy's own output is new to the user, so the held repeat of
        ' the report is dropped rather than shown twice.
        Ui.DiscardHeldOutput()
        Ui.Section("Correction")
        Ui.Row("Previous time", FormatTime(DateTime.Now))

        Try
            ' The clock is shifted by the measured offset rather than set to a fixed time, and
            ' only a Win32Exception is turned into exit code 2.
            NativeMethods.AdjustSystemClock(answer.Offset)
        Catch failure As Win32Exception
            Ui.Note($"{Ui.Bad}× Could not set the clock: {failure.Message}{Ui.Plain}")
            Ui.EndSection()

            Return 2
        End Try

        Ui.Row("New time", $"{Ui.Good}{FormatTime(DateTime.Now)}{Ui.Plain}")
        Ui.Row("Picked server", answer.Server)

        Progress.SetProgress(90, "Verifying the new time", 0)
        ' The same server name is asked again, so the line reports what that server sees after the
        ' correction.
        ReportVerification(answer.Server)

        Ui.EndSection()

        Return 0
    End Function

    ''' <summary>After correcting the clock, a single fresh answer documents what the clock shows now.
    ''' This is only a report, so a hiccup just shows in the line and never changes the exit code.
    ''' </summary>
    Private Sub ReportVerification(server As String)

        Try
            Dim fresh As NtpResponse = NtpClient.QueryAsync(server).GetAwaiter().GetResult()

            Ui.Row("Verified", $"{Ui.Good}√{Ui.Plain} now {DescribeOffset(fresh.Offset)}")
        Catch failure As Exception
            Ui.Row("Verified", $"{Ui.Warn}could not re-check ({NtpClient.DescribeFailure(failure)}){Ui.Plain}")
        End Try
    End Sub

    ''' <summary>Enables the program to run at startup.</summary>
    ''' <returns>0 on success, 2 if it failed, or the result of the elevated re-launch.</returns>
    Public Function EnableStartup() As Integer

        ' The elevated copy gets the same command, so it repeats exactly this action.
        If Not Environment.IsPrivilegedProcess Then Return RelaunchElevated("--startup enable")

        ' The task is registered for the path of this running copy. Moving the executable
        ' afterwards leaves the task pointing at the old path.
        Dim programPath As String = Environment.ProcessPath

        Ui.Section("Enable at startup")

        Try
            StartupTask.Enable(programPath)
        Catch failure As InvalidOperationException
            Return ReportStartupFailure(failure)
        End Try

        Ui.Note($"{Ui.Good}√ Enabled{Ui.Plain}")
        Ui.Row("Program", programPath)
        Ui.Row("Runs", "minimized, at every logon of this user, without a UAC prompt")
        Ui.Row("Log", GetLogPath())
        Ui.EndSection()

        Return 0
    End Function

    ''' <summary>Disables the program's startup task.</summary>
    ''' <returns>0 on success, 2 if it failed, or the result of the elevated re-launch.</returns>
    Public Function DisableStartup() As Integer

        If Not Environment.IsPrivilegedProcess Then Return RelaunchElevated("--startup disable")

        Ui.Section("Disable at startup")

        Try
            StartupTask.Disable()
        Catch failure As InvalidOperationException
            Return ReportStartupFailure(failure)
        End Try

        Ui.Note($"{Ui.Good}√ Disabled. It will no longer run at logon.{Ui.Plain}")
        Ui.EndSection()

        Return 0
    End Function

    ''' <summary>Reports whether the startup task exists and which copy of the program it points to.</summary>
    ''' <returns>0; the status is only reported, never corrected.</returns>
    Public Function ShowStartupStatus() As Integer
        Dim programPath As String = Environment.ProcessPath

        Ui.Section("Startup status")

        ' There are three outcomes: no task, a task for this copy, or a task for another path.
        If Not StartupTask.IsEnabled() Then
            Ui.Note($"{Ui.Warn}Disabled{Ui.Plain}")
            Ui.Note($"Run {Ui.Accent}SyncTime --startup enable{Ui.Plain} to turn it on.")
        ElseIf StartupTask.PointsTo(programPath) Then
            Ui.Note($"{Ui.Good}√ Enabled{Ui.Plain}")
            Ui.Row("Program", programPath)
            Ui.Row("Log", GetLogPath())
        Else
            Ui.Note($"{Ui.Warn}Enabled, but for a different copy of this program.{Ui.Plain}")
            Ui.Note($"Run {Ui.Accent}SyncTime --startup enable{Ui.Plain} from this copy to switch to it.")
        End If

        Ui.EndSection()

        Return 0
    End Function

    Private Function ReportStartupFailure(failure As Exception) As Integer
        Ui.Note($"{Ui.Bad}× {failure.Message}{Ui.Plain}")
        Ui.EndSection()

        Return 2
    End Function

    ''' <summary>Formats a time with milliseconds and UTC offset.</summary>
    Public Function FormatTime(time As DateTime) As String

        ' The local time carries its UTC offset, for example "2024-01-01 12:00:00.000 (+02:00)".
        Return time.ToString("yyyy-MM-dd HH:mm:ss.fff (zzz)")
    End Function

    ''' <summary>Describes an offset in readable form: "2.120 s behind" or "1d 03h 20m 04s ahead".</summary>
    Private Function DescribeOffset(offset As TimeSpan) As String
        Dim magnitude As TimeSpan = offset.Duration()
        ' Below one minute the seconds keep three decimals. From one minute up, the sub-second
        ' part is dropped: 1 day 3 h 20 min 4.5 s prints as "1d 03h 20m 04s".
        Dim span As String = If(magnitude < TimeSpan.FromMinutes(1),
            $"{magnitude.TotalSeconds:F3} s",
            magnitude.ToString("d'd 'hh'h 'mm'm 'ss's'"))

        ' A positive offset means the server is later than the local clock, so the local clock is
        ' behind.
        Return $"{span} {If(offset > TimeSpan.Zero, "behind", "ahead")}"
    End Function

    ''' <summary>Where the outcome of the scheduled startup run is kept.</summary>
    Private Function GetLogPath() As String

        Return System.IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Wellatec", "Sync Time on Startup", "sync.log")
    End Function

    ''' <summary>Writes the coming run into the log file and has every report mirrored there.</summary>
    Public Sub OpenStartupLog()

        Try
            Dim logPath As String = GetLogPath()

            IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(logPath))

            ' Start over once the log gets too large; the newest run is all that is of interest.
            If IO.File.Exists(logPath) AndAlso New IO.FileInfo(logPath).Length > 256 * 1024 Then
                IO.File.Delete(logPath)
            End If

            ' The timestamp header separates one run from the next in the same file.
            IO.File.AppendAllText(logPath, $"--- {FormatTime(DateTime.Now)}{vbCrLf}")
            Ui.StartLog(logPath)
        Catch failure As Exception When TypeOf failure Is IO.IOException OrElse
            TypeOf failure Is UnauthorizedAccessException
            ' Logging is an extra, never a reason to fail the run.
        End Try
    End Sub

    ''' <summary>Asks one time server after the other until one gives an answer. A large correction
    ''' additionally needs a second server to agree before it is trusted. The correction itself is
    ''' made by the caller.</summary>
    Private Async Function FindTimeAsync(atStartup As Boolean) As Task(Of NtpLookup)
        ' The scheduled run at logon runs before a usable network and DNS are necessarily up, so
        ' it keeps asking for about three minutes instead of giving up at the first failed round.
        Dim deadline As DateTime = DateTime.UtcNow + If(atStartup, StartupRetryWindow, TimeSpan.Zero)

        Do
            ' The counter restarts each round, so the bar runs from 0 again on every retry.
            Dim progressIndex As Integer = 0

            Dim lookup As NtpLookup = Await NtpClient.FindTrustedTimeAsync(
                Servers,
                AddressOf NtpClient.QueryAsync,
                Sub(server)
                    ' The search takes the first 60 percent of the bar. With 9 servers each one
                    ' gets about 6.67 percent, and comparison then continues at 70.
                    Dim share As Double = 60 / Servers.Length
                    Progress.SetProgress(progressIndex * share, $"Asking {server}", (progressIndex + 1) * share)
                    progressIndex += 1
                    Ui.Note($"{Ui.Faint}· Asking {server}...{Ui.Plain}")
                End Sub,
                Sub(server, reason) Ui.Note($"{Ui.Warn}× {server}: {reason}, trying the next one{Ui.Plain}"),
                Sub(answer) Ui.Note($"{Ui.Warn}! {answer.Server} says the clock is {DescribeOffset(answer.Offset)}. A difference this large needs a second server to agree.{Ui.Plain}"))

            ' The deadline is checked only after a full round, so a round begun in time always
            ' finishes. The last lookup is returned even without an accepted answer, so its answer
            ' count still separates exit 1 from exit 4.
            If lookup.Accepted IsNot Nothing OrElse DateTime.UtcNow >= deadline Then Return lookup

            Ui.Note($"No usable answer yet, trying again in {StartupRetryDelay.TotalSeconds:F0} s...")
            Await Task.Delay(StartupRetryDelay)
        Loop
    End Function

End Module
