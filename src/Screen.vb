''' <summary>
''' The off-screen buffer of the full-screen interface. Each cell holds a character and a VGA text
''' attribute: high nibble background, low nibble foreground. Every drawing call clips to the
''' screen, and Flush writes the whole frame at once.
''' </summary>
Public Class Screen
    Private Shared ReadOnly Esc As String = ChrW(27)
    ''' <summary>
    ''' VGA numbers red and blue the other way round from ANSI, and so cyan and brown. The table
    ''' maps either way.
    ''' </summary>
    Private Shared ReadOnly ColorSwap As Integer() = {0, 4, 2, 6, 1, 5, 3, 7}
    Private chars(,) As Char = New Char(-1, -1) {}
    Private attrs(,) As Byte = New Byte(-1, -1) {}

    Public ReadOnly Property Width As Integer
        Get
            Return chars.GetLength(0)
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return chars.GetLength(1)
        End Get
    End Property

    ''' <summary>Switches to the alternate screen and hides the cursor.</summary>
    Public Sub Enter()
        Console.Write(Esc & "[?1049h" & Esc & "[?25l")
        UpdateSize()
    End Sub

    ''' <summary>Gives the terminal back as it was: plain colours, cursor shown, main screen.</summary>
    Public Sub Leave()
        Console.Write(Esc & "[0m" & Esc & "[?25h" & Esc & "[?1049l")
    End Sub

    Public Function HasSizeChanged() As Boolean
        Return Console.WindowWidth <> Width OrElse Console.WindowHeight <> Height
    End Function

    ''' <summary>The buffer takes the console's size; its content is drawn anew by every frame.</summary>
    Public Sub UpdateSize()
        If Not HasSizeChanged() Then Return
        Dim columns = Math.Max(1, Console.WindowWidth)
        Dim rows = Math.Max(1, Console.WindowHeight)
        chars = New Char(columns - 1, rows - 1) {}
        attrs = New Byte(columns - 1, rows - 1) {}
    End Sub

    Private Function Inside(x As Integer, y As Integer) As Boolean
        Return x >= 0 AndAlso y >= 0 AndAlso x < Width AndAlso y < Height
    End Function

    Public Sub Put(x As Integer, y As Integer, ch As Char, attr As Byte)
        If Not Inside(x, y) Then Return
        chars(x, y) = ch
        attrs(x, y) = attr
    End Sub

    Public Sub PutText(x As Integer, y As Integer, text As String, attr As Byte)
        For i As Integer = 0 To text.Length - 1
            Put(x + i, y, text(i), attr)
        Next
    End Sub

    Public Sub Fill(x As Integer, y As Integer, width As Integer, height As Integer, ch As Char, attr As Byte)
        For row As Integer = y To y + height - 1
            For column As Integer = x To x + width - 1
                Put(column, row, ch, attr)
            Next
        Next
    End Sub

    ''' <summary>Each "~" switches between attr and hotAttr and takes no cell: "~F~ile".</summary>
    Public Sub PutHotkeyLabel(x As Integer, y As Integer, label As String, attr As Byte, hotAttr As Byte)
        Dim hot = False
        For Each ch As Char In label
            If ch = "~"c Then
                hot = Not hot
            Else
                Put(x, y, ch, If(hot, hotAttr, attr))
                x += 1
            End If
        Next
    End Sub

    ''' <summary>A line formatted by Ui, its colour codes drawn on attr's background, in at most width cells.</summary>
    Public Sub PutColoredText(x As Integer, y As Integer, text As String, attr As Byte, width As Integer)
        Dim cells = Decode(text, attr)
        For i As Integer = 0 To Math.Min(width, cells.Count) - 1
            Put(x + i, y, cells(i).Item1, cells(i).Item2)
        Next
    End Sub

    ''' <summary>A single or double border with its inside filled, and the title centred in the top border.</summary>
    Public Sub Frame(x As Integer, y As Integer, width As Integer, height As Integer, attr As Byte, doubleLine As Boolean, title As String, titleAttr As Byte)
        Dim parts = If(doubleLine, "╔═╗║╚╝", "┌─┐│└┘")
        Fill(x, y, width, height, " "c, attr)
        Fill(x + 1, y, width - 2, 1, parts(1), attr)
        Fill(x + 1, y + height - 1, width - 2, 1, parts(1), attr)
        Fill(x, y + 1, 1, height - 2, parts(3), attr)
        Fill(x + width - 1, y + 1, 1, height - 2, parts(3), attr)
        Put(x, y, parts(0), attr)
        Put(x + width - 1, y, parts(2), attr)
        Put(x, y + height - 1, parts(4), attr)
        Put(x + width - 1, y + height - 1, parts(5), attr)
        If title = "" OrElse width < 6 Then Return
        Dim shown = $" {If(title.Length > width - 6, title.Substring(0, width - 6), title)} "
        PutText(x + (width - shown.Length) \ 2, y, shown, titleAttr)
    End Sub

    ''' <summary>Darkens the two columns right of the box and the row below it, one cell further down and right.</summary>
    Public Sub Shadow(x As Integer, y As Integer, width As Integer, height As Integer)
        For row As Integer = y + 1 To y + height
            For column As Integer = If(row = y + height, x + 2, x + width) To x + width + 1
                If Inside(column, row) Then attrs(column, row) = &H8
            Next
        Next
    End Sub

    ''' <summary>A push button with its half-block shadow in black on backAttr's background.</summary>
    Public Sub Button(x As Integer, y As Integer, label As String, attr As Byte, backAttr As Byte)
        Dim shadowAttr = CByte(backAttr And &HF0)
        PutText(x, y, label, attr)
        Put(x + label.Length, y, "▄"c, shadowAttr)
        Fill(x + 1, y + 1, label.Length, 1, "▀"c, shadowAttr)
    End Sub

    ''' <summary>A rule across a double-framed window that joins both sides.</summary>
    Public Sub Divider(x As Integer, y As Integer, width As Integer, attr As Byte)
        Fill(x + 1, y, width - 2, 1, "─"c, attr)
        Put(x, y, "╟"c, attr)
        Put(x + width - 1, y, "╢"c, attr)
    End Sub

    ''' <summary>Writes the whole frame to the console in one write.</summary>
    Public Sub Flush()
        Dim output As New StringBuilder
        For row As Integer = 0 To Height - 1
            output.Append($"{Esc}[{row + 1};1H")
            Dim current = -1
            For column As Integer = 0 To Width - 1
                If attrs(column, row) <> current Then
                    current = attrs(column, row)
                    output.Append(GetSgr(CByte(current)))
                End If
                output.Append(If(chars(column, row) = ChrW(0), " "c, chars(column, row)))
            Next
        Next
        output.Append(Esc & "[0m")
        Console.Out.Write(output.ToString())
        Console.Out.Flush()
    End Sub

    ''' <summary>The ANSI SGR sequence for a VGA attribute; the bright colours use the 90 and 100 ranges.</summary>
    Public Shared Function GetSgr(attr As Byte) As String
        Dim foreground = attr And &HF
        Dim background = attr >> 4
        Return $"{Esc}[0;{If(foreground > 7, 90, 30) + ColorSwap(foreground And 7)};{If(background > 7, 100, 40) + ColorSwap(background And 7)}m"
    End Function

    ''' <summary>A line formatted by Ui with its ANSI codes turned into GetSgr codes on attr's colours.</summary>
    Public Shared Function ToVgaAnsi(text As String, attr As Byte) As String
        Dim output As New StringBuilder
        Dim current = -1
        For Each cell In Decode(text, attr)
            If cell.Item2 <> current Then
                current = cell.Item2
                output.Append(GetSgr(cell.Item2))
            End If
            output.Append(cell.Item1)
        Next
        Return output.ToString()
    End Function

    ''' <summary>
    ''' Splits a Ui-formatted line into visible characters, each with the VGA attribute its codes
    ''' give on attr's background: 0 returns to attr, 1 brightens, 30-37 and 90-97 set the
    ''' foreground.
    ''' </summary>
    Private Shared Function Decode(text As String, attr As Byte) As List(Of (Char, Byte))
        Dim cells As New List(Of (Char, Byte))
        Dim current = attr
        Dim index = 0
        While index < text.Length
            If text(index) <> Esc(0) Then
                cells.Add((text(index), current))
                index += 1
                Continue While
            End If
            Dim finish = index + 1
            While finish < text.Length AndAlso Not Char.IsLetter(text(finish))
                finish += 1
            End While
            If finish < text.Length AndAlso text(finish) = "m"c AndAlso text(index + 1) = "["c Then
                For Each part In text.Substring(index + 2, finish - index - 2).Split(";"c)
                    Dim code = If(part = "", 0, CInt(part))
                    If code = 0 Then
                        current = attr
                    ElseIf code = 1 Then
                        current = current Or CByte(8)
                    ElseIf code >= 30 AndAlso code <= 37 OrElse code >= 90 AndAlso code <= 97 Then
                        current = CByte((attr And &HF0) Or ColorSwap(code Mod 10) Or If(code >= 90, 8, 0))
                    End If
                Next
            End If
            index = finish + 1
        End While
        Return cells
    End Function
End Class
