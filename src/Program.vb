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
End Module
