''' <summary>
''' The Windows scheduled task that starts this program at every logon of the current user, with
''' administrator rights so there is no prompt. Windows' own schtasks command does the work.
''' </summary>
Public Module StartupTask
    Private Const TaskName As String = "Wellatec\Sync Time on Startup"

    ''' <summary>Creates the task, or replaces it, so that it runs "programPath" --startup-run.</summary>
    Public Sub Enable(programPath As String)
        Dim definition =
            <Task version="1.2" xmlns="http://schemas.microsoft.com/windows/2004/02/mit/task">
                <Triggers>
                    <LogonTrigger>
                        <UserId><%= $"{Environment.UserDomainName}\{Environment.UserName}" %></UserId>
                    </LogonTrigger>
                </Triggers>
                <Principals>
                    <Principal id="Author">
                        <LogonType>InteractiveToken</LogonType>
                        <RunLevel>HighestAvailable</RunLevel>
                    </Principal>
                </Principals>
                <Settings>
                    <DisallowStartIfOnBatteries>false</DisallowStartIfOnBatteries>
                    <StopIfGoingOnBatteries>false</StopIfGoingOnBatteries>
                </Settings>
                <Actions Context="Author">
                    <Exec>
                        <Command><%= programPath %></Command>
                        <Arguments>--startup-run</Arguments>
                    </Exec>
                </Actions>
            </Task>
        Dim definitionPath = IO.Path.GetTempFileName()
        Try
            ' schtasks reads the task's XML as UTF-16.
            IO.File.WriteAllText(definitionPath, definition.ToString(), Text.Encoding.Unicode)
            RunSchtasks("/Create", "/TN", TaskName, "/XML", definitionPath, "/F")
        Finally
            IO.File.Delete(definitionPath)
        End Try
    End Sub

    Public Sub Disable()
        RunSchtasks("/Delete", "/TN", TaskName, "/F")
    End Sub

    Public Function IsEnabled() As Boolean
        Try
            RunSchtasks("/Query", "/TN", TaskName, "/XML")
            Return True
        Catch failure As InvalidOperationException
            Return False
        End Try
    End Function

    ''' <summary>True when the task's command is the given path.</summary>
    Public Function PointsTo(programPath As String) As Boolean
        Dim command = XElement.Parse(RunSchtasks("/Query", "/TN", TaskName, "/XML")).
            Descendants().FirstOrDefault(Function(element) element.Name.LocalName = "Command")
        Return command IsNot Nothing AndAlso String.Equals(command.Value, programPath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Runs schtasks and returns what it printed; a failure carries its message.</summary>
    Private Function RunSchtasks(ParamArray arguments As String()) As String
        Dim startInfo As New ProcessStartInfo("schtasks") With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        For Each argument As String In arguments
            startInfo.ArgumentList.Add(argument)
        Next
        Using schtasks As Process = Process.Start(startInfo)
            Dim errors = schtasks.StandardError.ReadToEndAsync()
            Dim output = schtasks.StandardOutput.ReadToEnd()
            schtasks.WaitForExit()
            If schtasks.ExitCode <> 0 Then
                Throw New InvalidOperationException(If(errors.Result.Trim() = "", output.Trim(), errors.Result.Trim()))
            End If
            Return output
        End Using
    End Function
End Module
