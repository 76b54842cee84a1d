Imports System.ComponentModel
Imports System.IO

''' <summary>Puts the Windows UAC prompt in front of a lack of rights and carries the result back.</summary>
Public Module Elevation

    ''' <summary>
    ''' This is set only by RunRelayed, and marks this process as the elevated copy.
    ''' </summary>
    Public Property IsRelayedElevation As Boolean

    ''' <summary>Puts the Windows UAC prompt in front of a lack of administrator rights.
    ''' The working copy runs the elevated process hidden, while everything it reports
    ''' moves through a pipe and shows up in the window the user is already looking at.
    ''' </summary>
    ''' <returns>The exit code of the working copy, so the top-level rules apply.</returns>
    Public Function RelaunchElevated(arguments As String) As Integer

        ' Without this guard, an elevated copy lacking rights would start yet another copy.
        If IsRelayedElevation Then
            ' The process is already the elevated copy; it does not ask a second time.
            Ui.Line($"{Ui.Bad}× Administrator rights are required.{Ui.Plain}")

            Return 2
        End If

        Ui.Line("Administrator rights are required. Please approve the Windows prompt.")
        Ui.Line("")

        ' A new GUID per launch keeps concurrent runs from sharing a pipe. The N format has no
        ' hyphens, so the name travels as a single command-line argument.
        Dim pipeName As String = $"SyncTime-{Guid.NewGuid():N}"

        ' One inbound instance is allowed, and the asynchronous option lets the connection wait
        ' run while the loop below watches the process.
        Using pipe As New IO.Pipes.NamedPipeServerStream(pipeName, IO.Pipes.PipeDirection.In,
            1, IO.Pipes.PipeTransmissionMode.Byte, IO.Pipes.PipeOptions.Asynchronous)
            Dim relayStartInfo As New ProcessStartInfo(Environment.ProcessPath,
                $"--elevated-relay {pipeName} {arguments}") With {
                    .UseShellExecute = True,
                    .Verb = "runas",
                    .WindowStyle = ProcessWindowStyle.Hidden
                }

            Try
                Using relay As Process = Process.Start(relayStartInfo)
                    ' UseShellExecute cannot redirect, so the elevated copy reports back
                    ' through the pipe instead. If it exits without ever connecting, the
                    ' wait ends here instead of hanging.
                    Dim connected As Task = pipe.WaitForConnectionAsync()

                    ' Polling every 50 ms stops the wait both when the copy connects and when it
                    ' exits without connecting, for example after failing to reach the pipe.
                    While Not connected.IsCompleted AndAlso Not relay.HasExited
                        Threading.Thread.Sleep(50)
                    End While

                    ' A faulted connection wait counts as no report.
                    Dim reportDelivered As Boolean = connected.IsCompleted AndAlso Not connected.IsFaulted

                    If reportDelivered Then ShowRelayedOutput(pipe)

                    ' ExitCode is only valid after the process has exited. The copy may still be
                    ' running after it closes the pipe.
                    relay.WaitForExit()

                    If Not reportDelivered Then
                        Ui.Line($"{Ui.Bad}× The administrator process did not report back. Nothing is known to have changed.{Ui.Plain}")
                    End If

                    Return relay.ExitCode
                End Using
            Catch failure As Win32Exception When failure.NativeErrorCode = 1223
                ' ERROR_CANCELLED: the user declined the UAC prompt.
                Ui.Line($"{Ui.Warn}The administrator prompt was declined. Nothing was changed.{Ui.Plain}")

                Return 2
            End Try
        End Using
    End Function

    ''' <summary>Replays what the elevated working copy reports through the pipe,
    ''' record by record, in the user's window.</summary>
    Private Sub ShowRelayedOutput(pipe As Stream)

        ' leaveOpen keeps the pipe alive for the caller, which owns and disposes it.
        Using reader As New BinaryReader(pipe, System.Text.Encoding.UTF8, leaveOpen:=True)

            Try
                While True
                    ' The record layout must match the writer in RunRelayed exactly: one kind
                    ' byte, then label and value as length-prefixed UTF-8 strings.
                    Dim kind As OutputKind = CType(reader.ReadByte(), OutputKind)
                    Dim label As String = reader.ReadString()
                    Dim value As String = reader.ReadString()

                    Ui.Emit(New OutputRecord() With {.Kind = kind, .Label = label, .Value = value})
                End While

            Catch failure As Exception When TypeOf failure Is EndOfStreamException OrElse
                TypeOf failure Is IOException
                ' Writer closed the pipe - all lines were delivered.
                Return
            End Try
        End Using
    End Sub

    ''' <summary>Runs as the elevated working copy: everything it reports is sent through the
    ''' pipe to the window of the original user process.</summary>
    ''' <returns>The result of the command, which becomes this process's exit code.</returns>
    Public Function RunRelayed(pipeName As String, command As Func(Of Integer)) As Integer

        ' This is set before anything runs, so the command neither holds output wrongly nor tries
        ' to elevate again.
        IsRelayedElevation = True

        Using pipe As New IO.Pipes.NamedPipeClientStream(".", pipeName, IO.Pipes.PipeDirection.Out)
            Using writer As New BinaryWriter(pipe, System.Text.Encoding.UTF8)

                Try
                    ' If no connection is made within 5 seconds, the copy ends with exit code 2
                    ' and no output. The user side then reports that nothing came back.
                    pipe.Connect(5000)
                Catch failure As Exception When TypeOf failure Is TimeoutException OrElse
                    TypeOf failure Is IO.IOException
                    Return 2
                End Try

                ' Everything the user needs to see is sent into the pipe as whole typed lines
                ' as soon as it is reported; on the other end each one is shown again.
                Ui.SetOutputSink(Sub(record)
                                     ' Flushing each record shows lines in the user's window as
                                     ' they happen, not at exit.
                                     Try
                                         writer.Write(CByte(record.Kind))
                                         writer.Write(record.Label)
                                         writer.Write(record.Value)
                                         writer.Flush()
                                     Catch failure As IOException
                                         ' The user side vanished (window closed) - output no longer matters.
                                     End Try
                                 End Sub)

                Try
                    Return command.Invoke()
                Finally
                    ' The sink is cleared before the writer and pipe are disposed, so later output
                    ' never reaches a closed writer.
                    Ui.SetOutputSink(Nothing)
                End Try
            End Using
        End Using
    End Function

End Module
