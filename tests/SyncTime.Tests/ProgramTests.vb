''' <summary>
''' Runs the built program with help, version, malformed and relayed command lines. It checks the
''' exit codes, the printed text and the records that an elevated copy sends back through a named
''' pipe.
''' </summary>
Public Class ProgramTests
    <Fact>
    Public Sub HelpAndManualPrintTheirText()
        ' An empty command line prints the help as well.
        For Each help As String In {"--help", "-h", "/?", ""}
            Dim result = RunProgram(help)
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("Sync Time on Startup", result.Output)
            Assert.Contains("Slash and dash forms both work", result.Output)
        Next
        Dim manual = RunProgram("--manual")
        Assert.Equal(0, manual.ExitCode)
        Assert.Contains("WHAT HAPPENS AT STARTUP", manual.Output)
        Dim version = RunProgram("--version")
        ' The version text is compared in full, including its two trailing line feeds.
        Assert.Equal($"Sync Time on Startup 1.0.0 · Northwind Tools Ltd{vbLf}{vbLf}", version.Output)
        ' Redirected output carries no escape codes.
        Assert.False(manual.Output.Contains(ChrW(27)))
    End Sub

    <Fact>
    Public Sub SlashFormsWorkLikeDashForms()
        Dim result = RunProgram("/check")
        Assert.Equal(0, result.ExitCode)
        Assert.Contains("Clock comparison", result.Output)
    End Sub

    <Fact>
    Public Sub CommandLineNotUnderstoodExits3()
        ' An unknown option, --startup without an action or with an unknown one, and a trailing
        ' extra word must each exit with 3.
        For Each arguments As String In {"--bogus", "--startup", "--startup now", "--check extra"}
            Dim result = RunProgram(arguments)
            Assert.Equal(3, result.ExitCode)
            Assert.Contains("The command line was not understood. See SyncTime --help.", result.Output)
        Next
    End Sub

    <Fact>
    Public Sub ElevatedCopySendsItsReportBackAsRecords()
        ' A fresh name per run keeps concurrent runs from meeting on one pipe.
        Dim pipeName = $"SyncTime-{Guid.NewGuid():N}"
        Using pipe As New IO.Pipes.NamedPipeServerStream(pipeName, IO.Pipes.PipeDirection.In)
            ' The program connects to the pipe as a client, so it runs in the background while
            ' this thread reads.
            Dim relay = Task.Run(Function() RunProgram($"--elevated-relay {pipeName} --sync"))
            Assert.True(pipe.WaitForConnectionAsync().Wait(10000))
            Dim records As New List(Of OutputRecord)
            Using reader As New IO.BinaryReader(pipe)
                Try
                    While True
                        ' Each record is a kind byte and two length-prefixed strings, as
                        ' BinaryReader.ReadString expects. The loop ends when the program closes
                        ' the pipe and the reader throws EndOfStreamException.
                        records.Add(New OutputRecord With {.Kind = CType(reader.ReadByte(), OutputKind), .Label = reader.ReadString(), .Value = reader.ReadString()})
                    End While
                Catch ended As IO.EndOfStreamException
                End Try
            End Using
            Assert.Equal(0, relay.Result.ExitCode)
            ' Nothing goes to the elevated copy's own console, not even the banner.
            Assert.Equal("", relay.Result.Output)
            Assert.Equal("Looking for a time server", records(0).Value)
            Assert.Contains(records, Function(record) record.Kind = OutputKind.Row AndAlso record.Label = "Status" AndAlso record.Value.Contains("In sync"))
        End Using
    End Sub
End Class
