''' <summary>
''' The progress of the running operation: a row at the bottom of the console, or, where an output
''' sink is set, only the state that the progress dialog reads.
''' </summary>
Public Module Progress
    ''' <summary>Ui.Emit takes the same lock, so a record never interleaves with a redraw.</summary>
    Public ReadOnly ProgressGate As New Object
    Private active As Boolean
    Private currentItem As String = ""
    Private currentStep As String = ""
    Private currentPercent As Double
    Private targetPercent As Double
    Private clock As Stopwatch
    Private ticker As Threading.Timer

    Public ReadOnly Property IsProgressActive As Boolean
        Get
            Return active
        End Get
    End Property

    Sub StartProgress(item As String)
        If Not Ui.CanShowProgress() Then Return
        SyncLock ProgressGate
            active = True
            currentItem = item
            currentStep = ""
            currentPercent = 0
            targetPercent = 0
            clock = Stopwatch.StartNew()
            ' The bar moves on its own ten times a second while a step runs.
            ticker = New Threading.Timer(AddressOf Advance, Nothing, 100, 100)
            Draw()
        End SyncLock
    End Sub

    ''' <summary>
    ''' While the step runs, the bar closes a tenth of the gap to nextPercent on every tick, so it
    ''' moves without ever reaching it. A nextPercent at or below percent holds it still.
    ''' </summary>
    Sub SetProgress(percent As Double, [step] As String, nextPercent As Double)
        SyncLock ProgressGate
            If Not active Then Return
            currentPercent = percent
            currentStep = [step]
            targetPercent = nextPercent
            Draw()
        End SyncLock
    End Sub

    ''' <summary>Ends progress and clears its row; a second call does nothing.</summary>
    Sub FinishProgress()
        SyncLock ProgressGate
            If Not active Then Return
            active = False
            ticker.Dispose()
            Ui.ClearProgressRow()
        End SyncLock
    End Sub

    Sub GetProgressState(ByRef percentage As Double, ByRef [step] As String, ByRef item As String, ByRef elapsed As Double)
        SyncLock ProgressGate
            percentage = currentPercent
            [step] = currentStep
            item = currentItem
            elapsed = If(clock Is Nothing, 0, clock.Elapsed.TotalSeconds)
        End SyncLock
    End Sub

    Private Sub Advance(state As Object)
        SyncLock ProgressGate
            If Not active OrElse targetPercent <= currentPercent Then Return
            currentPercent += (targetPercent - currentPercent) / 10
            Draw()
        End SyncLock
    End Sub

    Private Sub Draw()
        ' A sink shows progress in its own way, so nothing is drawn on the console.
        If Ui.HasOutputSink() Then Return
        Ui.DrawProgressRow(currentPercent, If(currentStep = "", currentItem, currentStep))
    End Sub
End Module
