''' <summary>Runs the built program as its users do, with the stand-ins of stubs/ and the time servers here.</summary>
Public Module Helpers
    ''' <summary>
    ''' The built program sits beside the test assembly, named without an extension.
    ''' </summary>
    Public ReadOnly ProgramPath As String = IO.Path.Combine(AppContext.BaseDirectory, "SyncTime")
    Public ReadOnly StubsFolder As String = FindStubs()
    ''' <summary>libfaketime, in the folder of this machine's architecture (Debian's multiarch).</summary>
    Public ReadOnly FakeTimeLibrary As String = (From folder In IO.Directory.GetDirectories("/usr/lib", "*-linux-gnu")
                                                 Let library = IO.Path.Combine(folder, "faketime", "libfaketime.so.1")
                                                 Where IO.File.Exists(library) Select library).First()

    ''' <summary>
    ''' Walks up one parent folder at a time from the test output folder until one holds a "stubs"
    ''' folder.
    ''' </summary>
    Private Function FindStubs() As String
        Dim folder = AppContext.BaseDirectory
        While Not IO.Directory.Exists(IO.Path.Combine(folder, "stubs"))
            folder = IO.Path.GetDirectoryName(folder.TrimEnd("/"c))
        End While
        Return IO.Path.Combine(folder, "stubs")
    End Function

    Public Function NewFolder() As String
        Return IO.Directory.CreateTempSubdirectory("synctime-").FullName
    End Function

    ''' <summary>The settings that the program needs here, each "NAME=value"; later ones win.</summary>
    Public Function Settings(ParamArray extra As String()) As Dictionary(Of String, String)
        ' The libraries and commands in stubs come first, ahead of the system's, and two local
        ' addresses serve as time servers.
        Dim result As New Dictionary(Of String, String) From {
            {"LD_LIBRARY_PATH", IO.Path.Combine(StubsFolder, "lib")},
            {"PATH", StubsFolder & ":" & Environment.GetEnvironmentVariable("PATH")},
            {"SYNCTIME_SERVERS", "127.0.0.2,127.0.0.3"}
        }
        For Each setting As String In extra
            ' Splitting into at most two parts keeps any further "=" in the value.
            Dim parts = setting.Split("="c, 2)
            ' Assignment replaces an earlier entry, so an extra setting overrides the defaults
            ' above.
            result(parts(0)) = parts(1)
        Next
        Return result
    End Function

    ''' <summary>The settings of a clock that is off by what offsetFile holds (libfaketime).</summary>
    Public Function OffClock(offsetFile As String) As String()
        ' FAKETIME_NO_CACHE makes libfaketime reread the file on every call, so a change written
        ' during a run takes effect. The monotonic clock stays real, so timeouts and elapsed times
        ' are unaffected.
        Return {$"LD_PRELOAD={FakeTimeLibrary}", $"FAKETIME_TIMESTAMP_FILE={offsetFile}", "FAKETIME_NO_CACHE=1", "FAKETIME_DONT_FAKE_MONOTONIC=1"}
    End Function

    Public Function RunProgram(arguments As String, ParamArray extra As String()) As (ExitCode As Integer, Output As String)
        Return RunAt(ProgramPath, arguments, extra)
    End Function

    Public Function RunAt(program As String, arguments As String, ParamArray extra As String()) As (ExitCode As Integer, Output As String)
        Dim startInfo As New ProcessStartInfo(program, arguments) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        For Each setting In Settings(extra)
            startInfo.Environment(setting.Key) = setting.Value
        Next
        Using running = Process.Start(startInfo)
            ' Stderr is drained asynchronously while stdout is read, so neither pipe can fill and
            ' stall the program. Both are joined into one text for the assertions.
            Dim errors = running.StandardError.ReadToEndAsync()
            Dim output = running.StandardOutput.ReadToEnd()
            running.WaitForExit()
            Return (running.ExitCode, output & errors.Result)
        End Using
    End Function
End Module
