Public Module NativeMethods

    ''' <summary>
    ''' Field order and types follow the Win32 SYSTEMTIME layout that SetSystemTime expects.
    ''' SetSystemTime takes UTC.
    ''' </summary>
    Private Structure SYSTEMTIME

        Public Year As UShort
        Public Month As UShort
        Public DayOfWeek As UShort
        Public Day As UShort
        Public Hour As UShort
        Public Minute As UShort
        Public Second As UShort
        Public Milliseconds As UShort
    End Structure

    Private Declare Function SetSystemTime Lib "kernel32" (ByRef time As SYSTEMTIME) As Boolean

    Private Declare Function GetConsoleWindow Lib "kernel32" () As IntPtr

    Private Declare Function GetConsoleProcessList Lib "kernel32" (processes As UInteger(), count As UInteger) As UInteger

    Private Declare Function ShowWindow Lib "user32" (window As IntPtr, command As Integer) As Boolean

    Public Function OwnsConsole() As Boolean
        Dim processes(1) As UInteger
        ' A count of exactly 1 means no other process shares this console. A two-slot buffer
        ' is enough to tell one process from several.
        Return GetConsoleProcessList(processes, CUInt(processes.Length)) = 1
    End Function

    ''' <summary>Shifts the system clock by offset; a failure throws a Win32Exception with the last error.</summary>
    Public Sub AdjustSystemClock(offset As TimeSpan)
        Dim target As DateTime = DateTime.UtcNow + offset
        Dim time As New SYSTEMTIME With {
            .Year = CUShort(target.Year), .Month = CUShort(target.Month), .DayOfWeek = CUShort(target.DayOfWeek),
            .Day = CUShort(target.Day), .Hour = CUShort(target.Hour), .Minute = CUShort(target.Minute),
            .Second = CUShort(target.Second), .Milliseconds = CUShort(target.Millisecond)}
        If Not SetSystemTime(time) Then Throw New ComponentModel.Win32Exception(Runtime.InteropServices.Marshal.GetLastWin32Error())
    End Sub

    ''' <summary>Minimizes this program's console window, as the startup run does.</summary>
    Public Sub MinimizeConsoleWindow()
        ' 6 is SW_MINIMIZE.
        ShowWindow(GetConsoleWindow(), 6)
    End Sub
End Module

Public Module Program

    ''' <returns>The exit code: 0 success, 1 no time server, 2 failed, 3 command line not understood,
    ''' 4 large difference unconfirmed.</returns>
    Public Function Main(args As String()) As Integer
        Ui.Initialize()

        ' The elevated copy started by Elevation.RelaunchElevated: the user's window already shows
        ' the banner, and every record goes back through the pipe.
        If args.Length >= 2 AndAlso args(0) = "--elevated-relay" Then
            Return Elevation.RunRelayed(args(1), FindCommand(args.Skip(2).ToArray(), Nothing))
        End If

        If args.Length = 0 AndAlso Ui.IsInteractive Then
            TerminalUi.Run()
            Return 0
        End If

        Dim title As String = Nothing
        Dim command = FindCommand(args, title)
        Dim run = Function()
                      Ui.Banner(Commands.AppVersion)
                      Return command()
                  End Function

        ' Started in a console of its own, from a shortcut or by the scheduled task, the command
        ' gets a window that can be read before it closes; the startup run closes it by itself.
        If title IsNot Nothing AndAlso NativeMethods.OwnsConsole() AndAlso Ui.IsInteractive Then
            Return TerminalUi.RunStandalone(title, run, title <> "Startup run")
        End If

        Return run()
    End Function

    ''' <summary>The command that the arguments name; title is set to its window's title, or stays
    ''' Nothing when the command line was not understood.</summary>
    Private Function FindCommand(args As String(), ByRef title As String) As Func(Of Integer)
        ' Slash and dash forms both work: /check is the same as --check.
        Dim words = args.Select(Function(arg) If(arg.StartsWith("/") AndAlso arg <> "/?", "--" & arg.Substring(1), arg))

        Select Case String.Join(" ", words)
            Case "--sync"
                title = "Sync now"
                Return Function() Commands.SyncClock(False)
            Case "--check"
                title = "Check only"
                Return Function() Commands.SyncClock(True)
            Case "--startup enable"
                title = "Enable at startup"
                Return AddressOf Commands.EnableStartup
            Case "--startup disable"
                title = "Disable at startup"
                Return AddressOf Commands.DisableStartup
            Case "--startup status"
                title = "Startup status"
                Return AddressOf Commands.ShowStartupStatus
            Case "--startup-run"
                title = "Startup run"
                Return AddressOf StartupRun
            Case "--manual"
                title = "Manual"
                Return Function() Show(AddressOf Manual.PrintManual)
            Case "", "--help", "-h", "/?"
                title = "Quick reference"
                Return Function() Show(AddressOf Manual.PrintHelp)
            Case "--version"
                title = "Version"
                Return Function() 0
        End Select

        Return Function()
                   Ui.Line($"{Ui.Bad}× The command line was not understood.{Ui.Plain} See {Ui.Accent}SyncTime --help{Ui.Plain}.")
                   Return 3
               End Function
    End Function

    Private Function Show(print As Action) As Integer
        print()
        Return 0
    End Function

    ''' <summary>The run that the scheduled task starts at logon: minimized, logged, retrying, never asking for rights.</summary>
    Private Function StartupRun() As Integer
        NativeMethods.MinimizeConsoleWindow()
        Commands.OpenStartupLog()
        Return Commands.SyncClock(False, atStartup:=True)
    End Function
End Module
