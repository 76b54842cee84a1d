''' <summary>
''' Checks that the progress bar creeps toward the next step without reaching it, and stands still
''' when the next step is not higher. A sink is set, so only state is kept and nothing is drawn.
''' </summary>
Public Class ProgressTests
    <Fact>
    Public Sub BarMovesTowardTheNextStepWithoutReachingItAndHoldsWithout()
        Dim percentage As Double, [step] = "", item = "", elapsed As Double
        ' With a sink, as in the full-screen interface, only the state is kept.
        Ui.SetOutputSink(Sub(record) Return)
        Try
            Progress.StartProgress("Checking the clock")
            Progress.SetProgress(10, "Asking 127.0.0.2", 20)
            Threading.Thread.Sleep(1500)
            Progress.GetProgressState(percentage, [step], item, elapsed)
            ' About 15 ticks at 100 ms, each closing a tenth of the gap: 10 + 10 × (1 − 0.9^15) ≈
            ' 17.9. The range allows for slower timers, and the upper bound shows 20 is not
            ' reached.
            Assert.InRange(percentage, 10.5, 19.99)
            Assert.Equal("Asking 127.0.0.2", [step])
            ' A next value of 0 lies below 70, so each tick returns at once and the value stays
            ' exactly 70.
            Progress.SetProgress(70, "Comparing the clocks", 0)
            Threading.Thread.Sleep(500)
            Progress.GetProgressState(percentage, [step], item, elapsed)
            Assert.Equal(70, percentage)
        Finally
            ' Done in Finally so the timer stops and the sink is cleared for later tests even when
            ' an assertion fails.
            Progress.FinishProgress()
            Ui.SetOutputSink(Nothing)
        End Try
        Assert.False(Progress.IsProgressActive)
    End Sub
End Class
