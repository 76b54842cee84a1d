''' <summary>
''' Starts the program full-screen in a detached 80×25 tmux session, sends it keys and reads the
''' pane's text until the expected screen appears. A second test checks the translation of colour
''' codes into VGA attributes directly.
''' </summary>
Public Class ScreenTests
    ''' <summary>
    ''' A unique session name per instance keeps concurrent tests apart.
    ''' </summary>
    Private ReadOnly session As String = $"synctime-{Guid.NewGuid():N}"

    Private Function Tmux(ParamArray arguments As String()) As (ExitCode As Integer, Output As String)
        Dim startInfo As New ProcessStartInfo("tmux") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        For Each argument As String In arguments
            startInfo.ArgumentList.Add(argument)
        Next
        Using running = Process.Start(startInfo)
            Dim output = running.StandardOutput.ReadToEnd()
            running.WaitForExit()
            Return (running.ExitCode, output)
        End Using
    End Function

    ''' <summary>The screen as the user sees it, once it shows text, or the last one after 10 s.</summary>
    Private Function WaitFor(text As String) As String
        Dim screen = ""
        ' 100 tries at 100 ms give 10 s. The last capture is asserted, so a failure shows the
        ' screen as it was.
        For attempt As Integer = 1 To 100
            screen = Tmux("capture-pane", "-p", "-t", session).Output
            If screen.Contains(text) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains(text, screen)
        Return screen
    End Function

    <Fact>
    Public Sub FullScreenInterfaceRunsAnItemAndExits()
        ' tmux gives its own PATH to the program, so env sets them all.
        Dim start As New List(Of String) From {"new-session", "-d", "-s", session, "-x", "80", "-y", "25", "env"}
        ' An empty task folder makes the startup line read "Disabled".
        For Each setting In Settings($"SCHTASKS_DIR={NewFolder()}")
            start.Add($"{setting.Key}={setting.Value}")
        Next
        start.Add(ProgramPath)
        Assert.Equal(0, Tmux(start.ToArray()).ExitCode)
        Try
            Dim main = WaitFor("2  Check only            SyncTime --check")
            Assert.Contains("File  Clock  Startup  Help", main)
            Assert.Contains("At startup    Disabled", main)
            Assert.Contains("F1 Manual   F10 Menu   1-7 Run   Alt-X Exit", main)
            ' Key "2" runs the check-only item. Its result window shows the report and an "Enter
            ' Back" hint.
            Tmux("send-keys", "-t", session, "2")
            Assert.Contains("Server         127.0.0.2", WaitFor("Enter Back"))
            Tmux("send-keys", "-t", session, "Enter")
            WaitFor("7  Exit")
            ' Every window runs past the edge of a screen this small, and is clipped there.
            Tmux("resize-window", "-t", session, "-x", "12", "-y", "5")
            Assert.Contains("╔═ Sync ═╗", WaitFor("  File  Cloc"))
            ' Alt-X exits the program. The session lives only as long as the program, its only
            ' command, so it ends within the 5 s of polling.
            Tmux("send-keys", "-t", session, "M-x")
            For attempt As Integer = 1 To 50
                If Tmux("has-session", "-t", session).ExitCode <> 0 Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.NotEqual(0, Tmux("has-session", "-t", session).ExitCode)
        Finally
            Tmux("kill-session", "-t", session)
        End Try
    End Sub

    <Fact>
    Public Sub ColourCodesBecomeVgaColoursOnTheWindowBackground()
        ' VGA 1 is blue and 4 red, the other way round from ANSI.
        Assert.Equal(ChrW(27) & "[0;97;44m", Screen.GetSgr(&H1F))
        ' Ui.Bad must give &H1C, bright red on the window's blue background, and Ui.Plain must
        ' return to &H1F, each run of cells opening with its own sequence.
        Assert.Equal($"{Screen.GetSgr(&H1F)}a{Screen.GetSgr(&H1C)}b{Screen.GetSgr(&H1F)}c",
                     Screen.ToVgaAnsi($"a{Ui.Bad}b{Ui.Plain}c", &H1F))
    End Sub
End Class
