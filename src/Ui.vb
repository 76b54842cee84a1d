' Every output call builds an OutputRecord and goes through Emit. While output is held, Emit
' queues the record. Otherwise it appends the record to an optional log file as plain wrapped
' text, then either passes it to a registered sink or renders it on the console. The console uses
' a framed windowed layout when ANSI is enabled and the width is at least 24. Below that, it uses
' boxed lines with escapes stripped when ANSI is off. A one-line progress bar shares the console
' row, tracked by progressRowShown. Initialize sets ansiEnabled, which decides colour, layout and
' progress.
Imports System.Console
Imports System.IO
Imports System.Text

Public Module Ui
	''' <summary>
	''' These Win32 console calls are used only by Initialize, to turn on virtual terminal
	''' processing for standard output.
	''' </summary>
	Private Declare Function GetStdHandle Lib "kernel32" (handle As Integer) As IntPtr
	Private Declare Function GetConsoleMode Lib "kernel32" (console As IntPtr, ByRef mode As UInteger) As Boolean
	Private Declare Function SetConsoleMode Lib "kernel32" (console As IntPtr, mode As UInteger) As Boolean
	''' <summary>
	''' This flag is ORed into the current console mode so that escape sequences are interpreted
	''' rather than printed.
	''' </summary>
	Private Const EnableVirtualTerminalProcessing As UInteger = 4UI
	Private ReadOnly Esc As String = ChrW(27)
	''' <summary>
	''' This stays False when output is redirected or either console-mode call fails, which disables
	''' colour, the windowed layout and the progress bar.
	''' </summary>
	Private ansiEnabled As Boolean
	''' <summary>
	''' These are ANSI SGR sequences embedded in text; Wrap treats Plain as a reset that clears the
	''' style it carries across line breaks.
	''' </summary>
	Public ReadOnly Plain As String = Esc & "[0m"
	Public ReadOnly Strong As String = Esc & "[1m"
	Public ReadOnly Faint As String = Esc & "[90m"
	Public ReadOnly Accent As String = Esc & "[96m"
	Public ReadOnly Good As String = Esc & "[92m"
	Public ReadOnly Bad As String = Esc & "[91m"
	Public ReadOnly Warn As String = Esc & "[93m"
	''' <summary>
	''' Nothing means no logging; WriteToLog also sets it back to Nothing after the first IO or
	''' access failure.
	''' </summary>
	Private logPath As String
	Private outputSink As Action(Of OutputRecord)
	Private progressRowShown As Boolean
	''' <summary>
	''' When this is not Nothing, Emit appends records here instead of writing them.
	''' </summary>
	Private heldOutput As List(Of OutputRecord)

	Public ReadOnly Property IsInteractive As Boolean
		Get
			Return ansiEnabled AndAlso Not IsInputRedirected
		End Get
	End Property

	Sub Initialize()
		Dim consoleHandle As IntPtr
		Dim mode As UInteger
		Try
			' The encoder is UTF-8 without a byte order mark so the box and shade glyphs print
			' correctly; an IOException from the setter is ignored.
			OutputEncoding = New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False)
		Catch exception As IOException
		End Try
		If Not IsOutputRedirected Then
			' -11 is the standard output handle; AndAlso ensures the mode is rewritten only after
			' it was read successfully.
			consoleHandle = GetStdHandle(-11)
			ansiEnabled = GetConsoleMode(consoleHandle, mode) AndAlso SetConsoleMode(consoleHandle, mode Or EnableVirtualTerminalProcessing)
		End If
	End Sub

	Sub StartLog(path As String)
		logPath = path
	End Sub

	Sub SetOutputSink(sink As Action(Of OutputRecord))
		outputSink = sink
	End Sub

	Sub Line(Optional text As String = "")
		Emit(New OutputRecord With {
			.Kind = OutputKind.Text,
			.Value = text
		})
	End Sub

	Sub Section(title As String)
		Emit(New OutputRecord With {
			.Kind = OutputKind.SectionStart,
			.Value = title
		})
	End Sub

	Sub Row(label As String, value As String)
		Emit(New OutputRecord With {
			.Kind = OutputKind.Row,
			.Label = label,
			.Value = value
		})
	End Sub

	Sub Note(text As String)
		Emit(New OutputRecord With {
			.Kind = OutputKind.Note,
			.Value = text
		})
	End Sub

	Sub EndSection()
		Emit(New OutputRecord With {.Kind = OutputKind.SectionEnd})
	End Sub

	Sub Banner(version As String)
		Line($"{Accent}Sync Time on Startup{Plain} {version} · Northwind Tools Ltd")
		Line("")
	End Sub

	Sub SetWindowTitle()
		Title = "Sync Time on Startup"
	End Sub

	Sub PrintDocument(title As String, lines() As String)
		' The frame is drawn only on an ANSI console with no sink; a sink receives plain Text
		' records instead.
		Dim framed = ansiEnabled AndAlso outputSink Is Nothing
		If framed Then
			Section(title)
		End If
		For Each text As String In lines
			If framed Then
				Note(text)
			Else
				Line(text)
			End If
		Next
		If framed Then
			EndSection()
		End If
	End Sub

	Function HasOutputSink() As Boolean
		Return outputSink IsNot Nothing
	End Function

	Function CanShowProgress() As Boolean
		' A sink can always show progress; the console needs ANSI and the same 24-column minimum
		' that Emit uses for the windowed layout.
		Return HasOutputSink() OrElse (ansiEnabled AndAlso Not ConsoleWidth() < 24)
	End Function

	Sub HoldOutput()
		heldOutput = New List(Of OutputRecord)
	End Sub

	Sub DiscardHeldOutput()
		' Queued records are dropped without reaching the log or the sink.
		heldOutput = Nothing
	End Sub

	Sub ReleaseHeldOutput()
		Dim held = heldOutput
		' The field is cleared before the replay, so Emit writes each record instead of queuing it
		' again into the list being enumerated.
		heldOutput = Nothing
		If held IsNot Nothing Then
			For Each record In held
				Emit(record)
			Next
		End If
	End Sub

	Sub Emit(record As OutputRecord)
		If heldOutput IsNot Nothing Then
			heldOutput.Add(record)
			Return
		End If
		WriteToLog(record)
		If outputSink IsNot Nothing Then
			outputSink(record)
			Return
		End If
		' The log is written before the sink, so logging happens whichever destination is used.
		' The progress lock is taken only for console writes.
		SyncLock Progress.ProgressGate
			If progressRowShown Then
				' The carriage return moves the cursor back to column 0, so the record starts on
				' the row the bar occupied.
				Write(vbCr)
				progressRowShown = False
			End If
			If ansiEnabled AndAlso ConsoleWidth() >= 24 Then
				WriteWindowed(record)
				Return
			End If
			For Each formatted In FormatRecord(record, ConsoleWidth(), False)
				WriteLine(If(ansiEnabled, formatted, StripAnsi(formatted)))
			Next
		End SyncLock
	End Sub

	''' <summary>
	''' The 8 spare columns are the two spaces around the label plus the six-character percentage.
	''' For example, at width 80: labelWidth = min(34, 26) = 26, barWidth = 80 - 26 - 8 = 46, and 50
	''' percent fills floor(46 * 50 / 100) = 23 cells.
	''' </summary>
	Sub DrawProgressRow(percent As Double, label As String)
		Dim width = ConsoleWidth()
		If Not width >= 24 Then Return
		Dim labelWidth = Math.Min(34, width \ 3)
		Dim shownLabel = If(label.Length > labelWidth, label.Substring(0, labelWidth), label.PadRight(labelWidth))
		Dim barWidth = width - labelWidth - 8
		Dim filled = CInt(Math.Floor(barWidth * Math.Min(100, percent) / 100))
		Dim output As New StringBuilder(vbCr)
		output.Append(Screen.GetSgr(&H70)).Append(" "c).Append(shownLabel).Append(" "c)
		output.Append(Screen.GetSgr(&H71)).Append("█"c, filled)
		output.Append(Screen.GetSgr(&H78)).Append("░"c, barWidth - filled)
		output.Append(Screen.GetSgr(&H70)).Append(String.Format("{0,4:F0}% ", percent)).Append(Plain)
		Write(output.ToString())
		progressRowShown = True
	End Sub

	Sub ClearProgressRow()
		If Not progressRowShown Then Return
		' Resets the style, then ESC[K erases from column 0 to the end of the line.
		Write(vbCr & Plain & Esc & "[K")
		progressRowShown = False
	End Sub

	Private Sub WriteToLog(record As OutputRecord)
		If logPath Is Nothing Then Return
		Try
			' Log lines always use the unwindowed layout at width 78 with escapes removed,
			' whatever the console shows.
			File.AppendAllLines(logPath, FormatRecord(record, 78, False).Select(AddressOf StripAnsi))
		Catch exception As Exception When TypeOf exception Is IOException OrElse TypeOf exception Is UnauthorizedAccessException
			logPath = Nothing
		End Try
	End Sub

	''' <summary>
	''' At width 80, contentWidth is 76 and rightSpace is 1. Section rows are 1 + 76 + 3 = 80 cells,
	''' body rows are 1 + 76 + 2 darkened + 1 = 80, and blank rows are 3 + 76 darkened + 1 = 80.
	''' Every row therefore fills the width, with the darkened cells offset to one side.
	''' </summary>
	Private Sub WriteWindowed(record As OutputRecord)
		Dim width = ConsoleWidth()
		Dim contentWidth = width - 2 - 2
		Dim rightSpace = width - 1 - contentWidth - 2
		If record.Kind = OutputKind.Text Then
			If record.Value = "" Then
				WriteCells(Desktop(width))
				Return
			End If
			' Each piece gets a leading space and is padded to width - 1 visible characters, so
			' the row is exactly width cells.
			For Each piece In Wrap(record.Value, width - 2, 0)
				WriteCells(Screen.ToVgaAnsi($" {piece}{New String(" "c, Math.Max(0, width - 1 - VisibleLength(piece)))}", &H70))
			Next
			Return
		End If
		For Each line As String In FormatRecord(record, contentWidth, True)
			Dim vga = Screen.ToVgaAnsi(line, &H1F)
			If record.Kind = OutputKind.SectionStart Then
				WriteCells(Desktop(1) & vga & Desktop(2 + rightSpace))
			ElseIf line = "" Then
				WriteCells(Desktop(3) & Darkened(contentWidth) & Desktop(rightSpace))
			Else
				WriteCells(Desktop(1) & vga & Darkened(2) & Desktop(rightSpace))
			End If
		Next
	End Sub

	Private Function Desktop(count As Integer) As String
		Return Screen.GetSgr(&H71) & New String("░"c, Math.Max(0, count))
	End Function

	Private Function Darkened(count As Integer) As String
		Return Screen.GetSgr(&H8) & New String("░"c, Math.Max(0, count))
	End Function

	Private Sub WriteCells(cells As String)
		WriteLine(cells & Plain)
	End Sub

	Private Function ConsoleWidth() As Integer
		If IsOutputRedirected Then Return 78
		' When the output is not redirected, the width is one less than the window and never below
		' 20.
		Return Math.Max(20, WindowWidth - 1)
	End Function

	''' <summary>
	''' The box is at least 20 wide, and contentWidth leaves 4 columns for the border and the spaces
	''' inside it.
	''' </summary>
	Function FormatRecord(record As OutputRecord, width As Integer, Optional windowed As Boolean = False) As List(Of String)
		Dim boxWidth = Math.Max(20, width)
		Dim contentWidth = boxWidth - 4
		Dim lines As New List(Of String)
		Select Case record.Kind
			Case OutputKind.Text
				If record.Value = "" Then
					lines.Add("")
				Else
					Dim visible = StripAnsi(record.Value)
					' Continuation lines are indented by the text's own count of leading visible
					' spaces.
					lines.AddRange(Wrap(record.Value, Math.Max(1, width), visible.Length - visible.TrimStart().Length))
				End If
			Case OutputKind.SectionStart
				Dim title = If(record.Value.Length > boxWidth - 6, record.Value.Substring(0, boxWidth - 6), record.Value)
				If windowed Then
					' With boxWidth 76 and a 6-character title, left = right = 33, and 1 + 33 + 1
					' + 6 + 1 + 33 + 1 = 76.
					Dim left = (boxWidth - title.Length - 4) \ 2
					Dim right = boxWidth - title.Length - 4 - left
					lines.Add($"╔{New String("═"c, left)} {Warn}{title}{Plain} {New String("═"c, right)}╗")
				Else
					lines.Add($"{Faint}┌─{Plain} {Strong}{title}{Plain} {Faint}{New String("─"c, boxWidth - title.Length - 5)}┐{Plain}")
				End If
			Case OutputKind.SectionEnd
				lines.Add(If(windowed, $"╚{New String("═"c, boxWidth - 2)}╝", $"{Faint}└{New String("─"c, boxWidth - 2)}┘{Plain}"))
				' A blank line always follows a section's bottom border.
				lines.Add("")
			Case OutputKind.Note
				Dim visible = StripAnsi(record.Value)
				For Each line As String In Wrap(record.Value, contentWidth, visible.Length - visible.TrimStart().Length)
					lines.Add(BoxLine(line, contentWidth, windowed))
				Next
			Case OutputKind.Row
				Dim labelWidth = 15
				' The value is wrapped behind 15 spaces so continuation lines start under the
				' value column. The first line then swaps those spaces for the label padded to 14
				' plus one space.
				Dim rowText = Wrap($"{New String(" "c, labelWidth)}{record.Value}", contentWidth, labelWidth)
				For rowIndex = 0 To rowText.Count - 1
					Dim rowLine = rowText(rowIndex)
					If rowIndex = 0 AndAlso rowLine.Length >= labelWidth Then
						rowLine = $"{Faint}{record.Label.PadRight(14)}{Plain} {rowLine.Substring(labelWidth)}"
					End If
					lines.Add(BoxLine(rowLine, contentWidth, windowed))
				Next
		End Select
		Return lines
	End Function

	Private Function BoxLine(content As String, inner As Integer, windowed As Boolean) As String
		' Padding is based on visible length so embedded escapes do not shorten the box.
		Dim padding = New String(" "c, Math.Max(0, inner - VisibleLength(content)))
		Return If(windowed, $"║ {content}{Plain}{padding} ║", $"{Faint}│{Plain} {content}{padding} {Faint}│{Plain}")
	End Function

	''' <summary>
	''' Wrapping is greedy and counts only visible characters. Escape sequences are copied at zero
	''' width, and the active style is closed with Plain at a break and reapplied after the indent.
	''' For example, "aaaa bbbbbbb" at width 10 reaches column 10 with a break after "aaaa ". It
	''' emits "aaaa", continues "bbbbb" at column 10 - 5 = 5, and ends with "bbbbbbb". A line with
	''' no space is cut hard at width.
	''' </summary>
	Private Function Wrap(text As String, width As Integer, indent As Integer) As List(Of String)
		Dim lines As New List(Of String)
		If VisibleLength(text) <= width Then
			lines.Add(text)
			Return lines
		End If
		' An indent of half the width or more would leave no room, so it is dropped; the
		' text's own leading padding still holds no break point.
		Dim leading = indent
		If indent * 2 >= width Then indent = 0
		Dim current As New StringBuilder
		Dim column = 0
		Dim active = ""
		Dim breakIndex = -1
		Dim breakWidth = 0
		Dim activeBreak = ""
		Dim index = 0
		While index < text.Length
			If text(index) = Esc(0) Then
				Dim nextIndex = SkipEscape(text, index)
				Dim sequence = text.Substring(index, nextIndex - index)
				current.Append(sequence)
				active = If(sequence = Plain, "", active & sequence)
				index = nextIndex
			Else
				If column >= width Then
					If breakIndex > 0 Then
						Dim head = current.ToString(0, breakIndex).TrimEnd()
						Dim tail = current.ToString(breakIndex, current.Length - breakIndex)
						lines.Add(If(activeBreak = "", head, head & Plain))
						current.Clear().Append(" "c, indent).Append(activeBreak).Append(tail)
						column = indent + column - breakWidth
					Else
						lines.Add(If(active = "", current.ToString(), current.ToString() & Plain))
						current.Clear().Append(" "c, indent).Append(active)
						column = indent
					End If
					breakIndex = -1
				End If
				current.Append(text(index))
				column += 1
				' A space becomes a break point only past the leading indentation: leading on the
				' first line, indent afterwards. This prevents padding from being split off.
				If text(index) = " "c AndAlso column > If(lines.Count = 0, leading, indent) Then
					breakIndex = current.Length
					breakWidth = column
					activeBreak = active
				End If
				index += 1
			End If
		End While
		lines.Add(current.ToString())
		Return lines
	End Function

	Private Function VisibleLength(text As String) As Integer
		Return StripAnsi(text).Length
	End Function

	Private Function StripAnsi(text As String) As String
		' When there is no escape character, the same string is returned without copying.
		If Not text.Contains(Esc) Then Return text
		Dim builder As New StringBuilder(text.Length)
		Dim index = 0
		While index < text.Length
			If text(index) = Esc(0) Then
				index = SkipEscape(text, index)
			Else
				builder.Append(text(index))
				index += 1
			End If
		End While
		Return builder.ToString()
	End Function

	Private Function SkipEscape(text As String, start As Integer) As Integer
		' The sequence ends at the first letter after ESC, and that letter is included. For
		' ESC[96m the result points just past 'm'; an unterminated sequence consumes the rest of
		' the text.
		Dim index = start + 1
		While index < text.Length AndAlso Not Char.IsLetter(text(index))
			index += 1
		End While
		Return Math.Min(index + 1, text.Length)
	End Function
End Module
