''' <summary>
''' Runs the --startup actions with SCHTASKS_DIR set, under which the task ends up as an XML file.
''' The tests check what the program reports, and run the stored command the way the scheduler
''' would.
''' </summary>
Public Class StartupTaskTests
    ''' <summary>
    ''' A folder per test instance keeps one test's task from showing in another.
    ''' </summary>
    Private ReadOnly tasks As String = NewFolder()

    Private Function Startup(action As String) As (ExitCode As Integer, Output As String)
        Return RunProgram($"--startup {action}", $"SCHTASKS_DIR={tasks}")
    End Function

    <Fact>
    Public Sub EnableThenStatusNameThisCopy()
        Dim enabled = Startup("enable")
        Assert.Equal(0, enabled.ExitCode)
        Assert.Contains("√ Enabled", enabled.Output)
        ' The program path is reported as an absolute path.
        Assert.Contains("Program        /", enabled.Output)
        Assert.Contains("sync.log", enabled.Output)
        ' Enabled for this copy, not for a different one.
        Assert.Contains("√ Enabled", Startup("status").Output)
    End Sub

    <Fact>
    Public Sub DisableThenStatusSayDisabled()
        Startup("enable")
        Dim disabled = Startup("disable")
        Assert.Equal(0, disabled.ExitCode)
        Assert.Contains("√ Disabled. It will no longer run at logon.", disabled.Output)
        Assert.Contains("│ Disabled", Startup("status").Output)
        ' With no task left, schtasks's own message is reported and the command fails.
        Dim again = Startup("disable")
        ' The second disable finds no task, so the message that schtasks printed becomes the
        ' program's error, with exit code 2.
        Assert.Equal(2, again.ExitCode)
        Assert.Contains("× ERROR: The system cannot find the file specified.", again.Output)
    End Sub

    <Fact>
    Public Sub StatusFromAnotherCopySaysSo()
        Startup("enable")
        Dim copy = NewFolder()
        ' Copies the files the program needs to run from another folder, so the task's command
        ' names a different path than this copy's.
        For Each name As String In {"SyncTime", "SyncTime.dll", "SyncTime.runtimeconfig.json", "SyncTime.deps.json"}
            IO.File.Copy(IO.Path.Combine(AppContext.BaseDirectory, name), IO.Path.Combine(copy, name))
        Next
        Dim status = RunAt(IO.Path.Combine(copy, "SyncTime"), "--startup status", $"SCHTASKS_DIR={tasks}")
        Assert.Contains("Enabled, but for a different copy of this program.", status.Output)
    End Sub

    <Fact>
    Public Sub StartupRunWritesItsReportToTheLog()
        Startup("enable")
        ' The task is run as the task scheduler runs it: its command with its arguments.
        Dim task = XElement.Load(IO.Path.Combine(tasks, "Wellatec", "Sync Time on Startup.xml"))
        Dim field = Function(name As String) task.Descendants().First(Function(element) element.Name.LocalName = name).Value
        Dim data = NewFolder()
        ' XDG_DATA_HOME points to a fresh folder, so the log is written there and read back below.
        Dim result = RunAt(field("Command"), field("Arguments"), $"XDG_DATA_HOME={data}")
        Assert.Equal(0, result.ExitCode)
        Dim log = IO.File.ReadAllText(IO.Path.Combine(data, "Wellatec", "Sync Time on Startup", "sync.log"))
        ' Each run's entry in the log begins with a "--- " heading line.
        Assert.StartsWith("--- ", log)
        Assert.Contains("√ In sync, no change needed", log)
    End Sub
End Class
