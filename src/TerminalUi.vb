' Full-screen console interface that lists the program's commands in a main window, offers
' drop-down menus, streams command output into scrollable windows, and shows an about box and a
' progress dialog. Every frame is redrawn from the module-level state by Render whenever a key
' arrives, the clock second changes or the console is resized. Run and RunStandalone both go
' through InFullScreen, which builds the command tables and enters the screen before any loop
' calls Render. Each key loop changes only that state and redraws. Alt-X or Ctrl-C sets
' exitRequested, which every loop checks, so nested loops unwind back to Run.
Imports System.Collections.Concurrent

Public Module TerminalUi
    Private scr As Screen
    Private mainItems As TuiCommand()
    Private menus As TuiMenu()
    ''' <summary>
    ''' Index into mainItems of the highlighted row; the arrow keys wrap it around and the digit
    ''' keys set it.
    ''' </summary>
    Private selected As Integer
    Private startupEnabled As Boolean
    ''' <summary>
    ''' Index into menus of the open drop-down, or -1 when none is open; DrawStatusBar and Render
    ''' test it to pick hints and to draw the menu.
    ''' </summary>
    Private openMenu As Integer = -1
    ''' <summary>
    ''' Highlighted entry in the open menu; reset to 0 whenever another menu is opened.
    ''' </summary>
    Private openMenuItem As Integer
    ''' <summary>
    ''' False only in standalone mode, where the command window is drawn alone and Enter on it ends
    ''' the program instead of going back.
    ''' </summary>
    Private showMainWindow As Boolean = True
    ''' <summary>
    ''' The one output or text window currently drawn, or Nothing; Render draws it over the main
    ''' window.
    ''' </summary>
    Private activeWindow As TextWindow
    Private showingAbout As Boolean
    ''' <summary>
    ''' Set by the exit keys, the Exit item, Escape and Q; every key loop checks it so that nested
    ''' loops unwind.
    ''' </summary>
    Private exitRequested As Boolean
    Private ReadOnly LogoRows As String() = {"█▀ █▄█ █▄ █ █▀▀   ▀█▀ █ █▀▄▀█ █▀▀",
                                             "▄█  █  █ ▀█ █▄▄    █  █ █ ▀ █ ██▄"}

    Public Sub Run()
        ' Read once here and again after each command, so the status box does not query on every
        ' frame.
        startupEnabled = StartupTask.IsEnabled()
        InFullScreen(Sub()
                         While Not exitRequested
                             Render()
                             HandleMainKey(WaitForKey())
                         End While
                     End Sub)
    End Sub

    ''' <summary>
    ''' Runs a single command full screen without the main window. The command's return value is
    ''' captured by the lambda and returned after the screen is left.
    ''' </summary>
    Public Function RunStandalone(title As String, command As Func(Of Integer), waitForClose As Boolean) As Integer
        Dim result = 0
        showMainWindow = False
        InFullScreen(Sub() ShowCommand(title, Sub() result = command(), waitForClose))
        Return result
    End Function

    Private Sub InFullScreen(body As Action)
        BuildCommands()
        Ui.SetWindowTitle()
        ' Makes Ctrl+C arrive as a key, which RequestExitIfExitKey turns into an orderly exit,
        ' instead of ending the process with the screen still entered; the Finally block restores
        ' it.
        Console.TreatControlCAsInput = True
        scr = New Screen
        scr.Enter()
        Try
            body()
        Finally
            scr.Leave()
            Console.TreatControlCAsInput = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds each command once and shares the same objects between the main list and the menus, so
    ''' a hint, shortcut or action defined here shows up in both places. The order of mainItems
    ''' fixes the digit keys 1 to 7 and the F1 index in HandleMainKey.
    ''' </summary>
    Private Sub BuildCommands()
        Dim sync As New TuiCommand With {.Label = "~S~ync now", .Command = "--sync",
            .Hint = "Check the clock and correct it if it is off."}
        sync.Run = Sub() ShowCommand("Sync now", Sub() Commands.SyncClock(False, False))

        Dim check As New TuiCommand With {.Label = "~C~heck only", .Command = "--check",
            .Hint = "Compare with a time server, change nothing."}
        check.Run = Sub() ShowCommand("Check only", Sub() Commands.SyncClock(True, False))

        Dim enable As New TuiCommand With {.Label = "~E~nable at startup", .Command = "--startup enable",
            .Hint = "Run minimized at every logon, from this file's location."}
        enable.Run = Sub() ShowCommand("Enable at startup", Sub() Commands.EnableStartup())

        Dim disable As New TuiCommand With {.Label = "~D~isable at startup", .Command = "--startup disable",
            .Hint = "Stop running at logon."}
        disable.Run = Sub() ShowCommand("Disable at startup", Sub() Commands.DisableStartup())

        Dim status As New TuiCommand With {.Label = "Startup s~t~atus", .Command = "--startup status",
            .Hint = "Show whether it runs at logon, and which copy."}
        status.Run = Sub() ShowCommand("Startup status", Sub() Commands.ShowStartupStatus())

        Dim manualItem As New TuiCommand With {.Label = "~M~anual", .Command = "--manual",
            .Hint = "The full guide: how and when to use this program.", .Shortcut = "F1"}
        manualItem.Run = Sub() ShowText("Manual", Manual.GetManualLines())

        Dim help As New TuiCommand With {.Label = "~Q~uick reference", .Command = "--help",
            .Hint = "All the commands at a glance."}
        help.Run = Sub() ShowText("Quick reference", Manual.GetHelpLines())

        Dim about As New TuiCommand With {.Label = "~A~bout", .Command = "",
            .Hint = "Version and copyright.", .Run = AddressOf ShowAbout}

        Dim exitItem As New TuiCommand With {.Label = "E~x~it", .Command = "",
            .Hint = "Close this program.", .Shortcut = "Alt-X"}
        exitItem.Run = Sub() exitRequested = True

        ' Position matters: manualItem must stay at index 5 for F1, and the count of seven matches
        ' the "1-7" status hint.
        mainItems = {sync, check, enable, disable, status, manualItem, exitItem}
        menus = {
            New TuiMenu With {.Title = "~F~ile", .Items = {exitItem}},
            New TuiMenu With {.Title = "~C~lock", .Items = {sync, check}},
            New TuiMenu With {.Title = "~S~tartup", .Items = {enable, disable, status}},
            New TuiMenu With {.Title = "~H~elp", .Items = {manualItem, help, about}}
        }
    End Sub

    ' Waits for the next key; re-renders at second boundaries (clock ticks) and
    ' whenever the console was resized, so the windows and the clock adapt live.
    Private Function WaitForKey() As ConsoleKeyInfo
        ' Polls every 40 ms instead of blocking in ReadKey so the menu-bar clock can tick and a
        ' resize can be redrawn while no key is pressed.
        Dim second = Date.Now.Second
        While Not Console.KeyAvailable
            If Date.Now.Second <> second OrElse scr.HasSizeChanged() Then
                second = Date.Now.Second
                Render()
            End If
            Threading.Thread.Sleep(40)
        End While
        Return Console.ReadKey(True)
    End Function

    Private Function RequestExitIfExitKey(key As ConsoleKeyInfo) As Boolean
        ' Alt-X and Ctrl-C are the exit keys in every state, including while a command is still
        ' running.
        Dim requested = (key.Key = ConsoleKey.X AndAlso key.Modifiers.HasFlag(ConsoleModifiers.Alt)) OrElse
            (key.Key = ConsoleKey.C AndAlso key.Modifiers.HasFlag(ConsoleModifiers.Control))
        If requested Then exitRequested = True
        Return requested
    End Function

    ''' <summary>
    ''' Dispatches a key pressed while only the main window is up. Alt plus a letter opens the menu
    ''' with that hot key; other Alt combinations are ignored.
    ''' </summary>
    Private Sub HandleMainKey(key As ConsoleKeyInfo)
        If RequestExitIfExitKey(key) Then Return
        If key.Modifiers.HasFlag(ConsoleModifiers.Alt) Then
            ' ConsoleKey values for letters equal their upper-case character codes, so Alt-C gives
            ' 'C' and opens the Clock menu.
            Dim menu = Array.FindIndex(menus, Function(m) m.Hotkey = Char.ToUpperInvariant(ChrW(key.Key)))
            If menu >= 0 Then RunMenu(menu)
            Return
        End If
        Select Case key.Key
            Case ConsoleKey.UpArrow
                ' Adding Length - 1 before Mod keeps the result non-negative: with 7 items, Up
                ' from row 0 gives (0 + 6) Mod 7 = 6, the last row.
                selected = (selected + mainItems.Length - 1) Mod mainItems.Length
            Case ConsoleKey.DownArrow
                selected = (selected + 1) Mod mainItems.Length
            Case ConsoleKey.Home
                selected = 0
            Case ConsoleKey.End
                selected = mainItems.Length - 1
            Case ConsoleKey.Enter
                Activate(mainItems(selected))
            Case ConsoleKey.F1
                Activate(mainItems(5))
            Case ConsoleKey.F10
                RunMenu(0)
            Case ConsoleKey.Escape, ConsoleKey.Q
                exitRequested = True
            Case Else
                ' Digit keys run items directly: "3" gives 2 and runs the third item. Keys without
                ' a digit character fall outside 0 to 6 and are ignored.
                Dim number = AscW(key.KeyChar) - AscW("1"c)
                If number >= 0 AndAlso number < mainItems.Length Then
                    selected = number
                    Activate(mainItems(number))
                End If
        End Select
    End Sub

    Private Sub Activate(item As TuiCommand)
        item.Run.Invoke()
        ' Enable and disable change the startup state, so it is re-read after every command unless
        ' the program is exiting.
        If Not exitRequested Then startupEnabled = StartupTask.IsEnabled()
    End Sub

    ''' <summary>
    ''' Runs an open drop-down until an item is picked, the menu is closed, or exit is requested.
    ''' Left and Right move to the neighbouring menu and wrap around.
    ''' </summary>
    Private Sub RunMenu(index As Integer)
        openMenu = index
        openMenuItem = 0
        Dim chosen As TuiCommand = Nothing
        While openMenu >= 0 AndAlso chosen Is Nothing
            Render()
            Dim key = WaitForKey()
            If RequestExitIfExitKey(key) Then Exit While
            Dim items = menus(openMenu).Items
            Select Case key.Key
                Case ConsoleKey.UpArrow
                    openMenuItem = (openMenuItem + items.Length - 1) Mod items.Length
                Case ConsoleKey.DownArrow
                    openMenuItem = (openMenuItem + 1) Mod items.Length
                Case ConsoleKey.LeftArrow
                    openMenu = (openMenu + menus.Length - 1) Mod menus.Length
                    openMenuItem = 0
                Case ConsoleKey.RightArrow
                    openMenu = (openMenu + 1) Mod menus.Length
                    openMenuItem = 0
                Case ConsoleKey.Enter
                    chosen = items(openMenuItem)
                Case ConsoleKey.Escape, ConsoleKey.F10
                    openMenu = -1
                Case Else
                    ' A letter picks the item whose hot key matches it: in the Clock menu, "c"
                    ' picks "~C~heck only". An unmatched key gives Nothing and the menu stays
                    ' open.
                    chosen = items.FirstOrDefault(Function(i) i.Hotkey = Char.ToUpperInvariant(key.KeyChar))
            End Select
        End While
        ' The menu is closed before the chosen command runs, so it is not drawn over that
        ' command's window.
        openMenu = -1
        If chosen IsNot Nothing Then Activate(chosen)
    End Sub

    ' ---- Window-based commands. ----

    ' Runs command in the background and streams what it writes into a window,
    ' which scrolls to the newest line while it works.  If waitForClose is set,
    ' the window stays open until the user closes it.
    Private Sub ShowCommand(title As String, command As Action, Optional waitForClose As Boolean = True)
        Dim window As New TextWindow With {.Title = title, .Running = True}
        activeWindow = window
        ' Concurrent because command runs on a pool thread while this loop drains the queue on the
        ' UI thread.
        Dim records As New ConcurrentQueue(Of OutputRecord)
        Ui.SetOutputSink(Sub(record) records.Enqueue(record))
        Try
            Dim work = Threading.Tasks.Task.Run(command)
            Do
                ' Read before draining: when the task has already finished, this pass also
                ' collects every record written before it finished, so no output is lost before
                ' the loop exits.
                Dim finished = work.IsCompleted
                Dim record As OutputRecord = Nothing
                Dim added = False
                While records.TryDequeue(record)
                    window.Add(record)
                    added = True
                End While
                If added Then
                    ' GetLines refreshes LineCount, which ScrollTo needs in order to clamp.
                    ' Scrolling to LineCount then lands on the last page, so the newest line stays
                    ' in view.
                    window.GetLines(TextWidth())
                    window.ScrollTo(window.LineCount)
                End If
                Render()
                If finished Then Exit Do
                ' While the command runs only the exit keys act; all other keys are read and
                ' discarded.
                While Console.KeyAvailable
                    If RequestExitIfExitKey(Console.ReadKey(True)) Then Return
                End While
                Threading.Thread.Sleep(40)
            Loop
            ' Rethrows any exception thrown by command after its output has been shown.
            work.GetAwaiter().GetResult()
        Finally
            If Not exitRequested Then Ui.SetOutputSink(Nothing)
        End Try
        window.Running = False
        If waitForClose Then
            ' Drops keys typed while the command was working so they cannot close the result
            ' window at once.
            While Console.KeyAvailable
                Console.ReadKey(True)
            End While
            RunTextWindow(window)
        End If
    End Sub

    ''' <summary>
    ''' Shows fixed text such as the manual in a scrollable window, treating each line as a plain
    ''' text record.
    ''' </summary>
    Private Sub ShowText(title As String, lines As String())
        Dim window As New TextWindow With {.Title = title}
        For Each line As String In lines
            window.Add(New OutputRecord With {.Kind = OutputKind.Text, .Value = line})
        Next
        activeWindow = window
        RunTextWindow(window)
    End Sub

    ' Lets the user scroll through an open window until Enter, Escape or Q
    ' closes it; Space pages down.
    Private Sub RunTextWindow(window As TextWindow)
        While True
            Render()
            Dim key = WaitForKey()
            If RequestExitIfExitKey(key) Then
                activeWindow = Nothing
                Return
            End If
            Select Case key.Key
                Case ConsoleKey.UpArrow
                    ' ScrollTo clamps, so Up at the top or Down past the last page leaves Top
                    ' unchanged.
                    window.ScrollTo(window.Top - 1)
                Case ConsoleKey.DownArrow
                    window.ScrollTo(window.Top + 1)
                Case ConsoleKey.PageUp
                    window.ScrollTo(window.Top - window.VisibleRows)
                Case ConsoleKey.PageDown, ConsoleKey.Spacebar
                    window.ScrollTo(window.Top + window.VisibleRows)
                Case ConsoleKey.Home
                    window.ScrollTo(0)
                Case ConsoleKey.End
                    window.ScrollTo(window.LineCount)
                Case ConsoleKey.Enter, ConsoleKey.Escape, ConsoleKey.Q
                    Exit While
            End Select
        End While
        activeWindow = Nothing
    End Sub

    ''' <summary>
    ''' Shows the about box until Enter, Escape, Space or an exit key; Render draws it while
    ''' showingAbout is set.
    ''' </summary>
    Private Sub ShowAbout()
        showingAbout = True
        Dim key As ConsoleKeyInfo
        Do
            Render()
            key = WaitForKey()
            If RequestExitIfExitKey(key) Then Exit Do
        Loop While key.Key <> ConsoleKey.Enter AndAlso key.Key <> ConsoleKey.Escape AndAlso key.Key <> ConsoleKey.Spacebar
        showingAbout = False
    End Sub

    ' ---- Composition and drawing. ----

    ' Composes the whole screen from scratch into the back buffer, then
    ' flushes at once; the caller never needs to clear the screen in between.
    Private Sub Render()
        ' Picks up a resize before anything is measured, since every Draw method sizes itself from
        ' scr.Width and scr.Height.
        scr.UpdateSize()
        ' Later draws overwrite earlier ones, so this order sets the layering: background, main
        ' window, text window, about box, progress dialog, then the bars and the open menu on top.
        scr.Fill(0, 0, scr.Width, scr.Height, "░"c, &H71)
        If showMainWindow Then DrawMainWindow()
        If activeWindow IsNot Nothing Then DrawTextWindow(activeWindow)
        If showingAbout Then DrawAbout()
        If Progress.IsProgressActive Then DrawProgressDialog()
        ' The menu bar and status bar stay on top of every window.
        DrawMenuBar()
        DrawStatusBar()
        If openMenu >= 0 Then DrawOpenMenu()
        scr.Flush()
    End Sub

    ' The status bar suggests the keys that work in the current state.
    Private Sub DrawStatusBar()
        ' Text between tildes is drawn in the highlight attribute by PutHotkeyLabel. The state
        ' checks run in priority order: open menu, about box, running command, then a finished
        ' window.
        Dim hint = "~F1~ Manual   ~F10~ Menu   ~1~-~7~ Run   ~Alt-X~ Exit"
        If openMenu >= 0 Then
            hint = "~←/→~ Menu   ~↑/↓~ Select   ~Enter~ Run   ~Esc~ Back   ~Alt-X~ Exit"
        ElseIf showingAbout Then
            hint = "~Enter~ Back   ~Alt-X~ Exit"
        ElseIf activeWindow IsNot Nothing Then
            If activeWindow.Running Then
                hint = "Working, please wait...   ~Alt-X~ Exit"
            ElseIf showMainWindow Then
                hint = "~↑/↓~ Scroll   ~PgUp/PgDn~ Page   ~Enter~ Back   ~Alt-X~ Exit"
            Else
                hint = "~↑/↓~ Scroll   ~PgUp/PgDn~ Page   ~Enter~ Exit"
            End If
        End If
        scr.Fill(0, scr.Height - 1, scr.Width, 1, " "c, &H70)
        scr.PutHotkeyLabel(1, scr.Height - 1, hint, &H70, &H74)
    End Sub

    ''' <summary>
    ''' Each title takes its Width (plain title plus one space on each side), starting at column 1.
    ''' DrawOpenMenu repeats this sum to place its drop-down.
    ''' </summary>
    Private Sub DrawMenuBar()
        scr.Fill(0, 0, scr.Width, 1, " "c, &H70)
        Dim x = 1
        Dim last = menus.Length - 1
        For menu = 0 To last
            Dim active = menu = openMenu
            If active Then scr.Fill(x, 0, menus(menu).Width, 1, " "c, &H20)
            scr.PutHotkeyLabel(x + 1, 0, menus(menu).Title, If(active, CByte(&H20), CByte(&H70)),
                               If(active, CByte(&H2E), CByte(&H74)))
            x += menus(menu).Width
        Next
        Dim clock = Date.Now.ToString("HH:mm:ss")
        ' The clock goes at the right edge only when it leaves at least a two-column gap after the
        ' last title; on narrow consoles it is left out.
        If x + clock.Length + 2 <= scr.Width Then scr.PutText(scr.Width - clock.Length - 1, 0, clock, &H70)
    End Sub

    Private Sub DrawOpenMenu()
        Dim menu = menus(openMenu)
        Dim x = 1
        For m = 0 To openMenu - 1
            x += menus(m).Width
        Next
        Dim labelWidth = menu.Items.Max(Function(item) item.PlainLabel.Length)
        Dim shortcutWidth = menu.Items.Max(Function(item) item.Shortcut.Length)
        ' Label width plus four for the borders and margins, plus the shortcut column and a
        ' three-space gap when any item has one. For Help: 15 + (2 + 3) + 4 = 24 columns.
        Dim width = labelWidth + (If(shortcutWidth > 0, shortcutWidth + 3, 0)) + 4
        Dim height = menu.Items.Length + 2
        ' Shifts the drop-down left so it and the two columns right of it stay on screen, but
        ' never past column 0.
        x = Math.Max(0, Math.Min(x, scr.Width - width - 2))
        scr.Frame(x, 1, width, height, &H70, False, "", 0)
        scr.Shadow(x, 1, width, height)
        For i = 0 To menu.Items.Length - 1
            Dim active = i = openMenuItem
            Dim attr = If(active, CByte(&H20), CByte(&H70))
            scr.Fill(x + 1, 2 + i, width - 2, 1, " "c, attr)
            scr.PutHotkeyLabel(x + 2, 2 + i, menu.Items(i).Label, attr, If(active, CByte(&H2E), CByte(&H74)))
            scr.PutText(x + width - 2 - menu.Items(i).Shortcut.Length, 2 + i, menu.Items(i).Shortcut, attr)
        Next
    End Sub

    ''' <summary>
    ''' Leaves three columns on each side of a window on consoles at least 30 wide, one otherwise,
    ''' never less than 1: at 80 columns a request for 66 stays 66, a full-width request gets 74.
    ''' </summary>
    Private Function FitWindowWidth(preferred As Integer) As Integer
        Dim inner = If(scr.Width >= 30, scr.Width - 6, scr.Width - 2)
        Return Math.Max(1, Math.Min(preferred, inner))
    End Function

    Private Sub DrawWindowFrame(x As Integer, y As Integer, width As Integer, height As Integer, title As String)
        scr.Frame(x, y, width, height, &H1F, True, title, &H1E)
        ' The close mark is drawn only when the frame is at least 14 columns wider than the title.
        If width >= title.Length + 14 Then scr.PutText(x + 2, y, "[■]", &H1F)
        scr.Shadow(x, y, width, height)
    End Sub

    ''' <summary>
    ''' Fits the main window to the console height by dropping parts as rows run out: hint area,
    ''' then status box, then logo. With 25 rows: menuRows 22, the 7 items need 21 rows with all
    ''' parts, so height is 21 and all 7 rows show.
    ''' </summary>
    Private Sub DrawMainWindow()
        Dim menuRows = scr.Height - 3
        Dim total = mainItems.Length
        ' hintRows counts the two borders and, when the hint is shown, a blank row, the divider
        ' and the hint line; the status box adds 5 rows and the logo 4.
        Dim showHint = total + 5 <= menuRows
        Dim hintRows = If(showHint, 5, 2)
        Dim showStatus = showHint AndAlso total + hintRows + 5 <= menuRows
        Dim width = FitWindowWidth(66)
        Dim showLogo = showStatus AndAlso total + hintRows + 5 + 4 <= menuRows AndAlso
            width >= LogoRows(0).Length + 4
        Dim height = Math.Max(3, Math.Min(scr.Height - 2, (total + hintRows) + (If(showStatus, 5, 0)) + (If(showLogo, 4, 0))))
        ' With a short console the list scrolls: 10 rows leave a height of 8 and 8 - 2 = 6 visible
        ' items.
        Dim visible = Math.Max(1, Math.Min(total,
            (height - hintRows) - (If(showStatus, 5, 0)) - (If(showLogo, 4, 0))))
        ' The two extra columns make room for the shadow when centring; y starts below the menu
        ' bar.
        Dim x = Math.Max(0, (scr.Width - width - 2) \ 2)
        Dim y = 1 + Math.Max(0, (menuRows - height) \ 2)
        ' Text's inner gap: the width minus two margins and two borders.
        Dim textWidth = width - 4
        DrawWindowFrame(x, y, width, height, "Sync Time on Startup")
        Dim row = y + 1
        If showLogo Then
            For Each line As String In LogoRows
                scr.PutText(x + (width - line.Length) \ 2, row, line, &H1B)
                row += 1
            Next
            ' The longer byline is used only when the text area has room for it; otherwise the
            ' shorter one, further cut by Fit.
            Dim byline = Fit(If(textWidth >= 52, $"Version {Commands.AppVersion} · Copyright (c) 1998-2026 Wellatec SRL",
                $"Version {Commands.AppVersion} · Wellatec SRL"), textWidth)
            scr.PutText(x + (width - byline.Length) \ 2, row, byline, &H17)
            row += 2
        End If
        If showStatus Then
            DrawStatusBox(x, row, width)
            row += 5
        End If
        If showHint Then row += 1
        ' Keeps the selected row on screen by making it the last visible row once it passes the
        ' window: with 6 visible and row 6 selected, rows 1 to 6 are drawn.
        Dim firstItem = Math.Max(0, selected - visible + 1)
        For i = 0 To visible - 1
            DrawMainItem(firstItem + i, x, row + i, width)
        Next
        row += visible
        If showHint Then
            scr.Divider(x, row, width, &H1F)
            scr.PutText(x + 2, row + 1, Fit(mainItems(selected).Hint, textWidth), &H1E)
        End If
    End Sub

    ''' <summary>
    ''' Labels start at x + 4 and values at x + 18; valueWidth = width - 22 makes values end four
    ''' columns before the right edge, inside the inner frame. The date format grows with the room
    ''' available.
    ''' </summary>
    Private Sub DrawStatusBox(x As Integer, y As Integer, width As Integer)
        Dim valueWidth = Math.Max(0, width - 22)
        Dim clockFormat = If(valueWidth >= 26, "yyyy-MM-dd HH:mm:ss (zzz)",
                          If(valueWidth >= 19, "yyyy-MM-dd HH:mm:ss", "HH:mm:ss"))
        scr.Frame(x + 2, y, width - 4, 5, &H17, False, "", 0)
        scr.PutText(x + 4, y, " Status ", &H1F)
        scr.PutText(x + 4, y + 1, "System time", &H17)
        scr.PutText(x + 18, y + 1, Fit(Date.Now.ToString(clockFormat), valueWidth), &H1F)
        scr.PutText(x + 4, y + 2, "At startup", &H17)
        If startupEnabled Then
            scr.PutText(x + 18, y + 2, Fit($"{ChrW(&H221A)} Enabled", valueWidth), &H1A)
        Else
            scr.PutText(x + 18, y + 2, Fit("Disabled", valueWidth), &H1F)
        End If
        scr.PutText(x + 4, y + 3, "Rights", &H17)
        Dim rights = If(Environment.IsPrivilegedProcess, "Administrator",
            If(valueWidth >= 27, "Standard (asks when needed)", "Standard"))
        scr.PutText(x + 18, y + 3, Fit(rights, valueWidth), &H1F)
    End Sub

    ''' <summary>
    ''' Draws one list row: number, label, and at x + 28 the command line when it fits in the width
    ''' - 31 columns left. It falls back to the bare switch, then to nothing.
    ''' </summary>
    Private Sub DrawMainItem(index As Integer, x As Integer, y As Integer, width As Integer)
        Dim item = mainItems(index)
        Dim selectedItem = index = selected
        Dim attr = If(selectedItem, CByte(&H30), CByte(&H1F))
        scr.Fill(x + 2, y, width - 4, 1, " "c, attr)
        scr.PutText(x + 3, y, $"{index + 1}", If(selectedItem, CByte(&H30), CByte(&H1E)))
        scr.PutText(x + 6, y, Fit(item.PlainLabel, width - 8), attr)
        If item.Command <> "" Then
            Dim available = width - 31
            Dim fullCommand = $"SyncTime {item.Command}"
            Dim shown = If(fullCommand.Length <= available, fullCommand,
                           If(item.Command.Length <= available, item.Command, ""))
            scr.PutText(x + 28, y, shown, If(selectedItem, CByte(&H30), CByte(&H17)))
        End If
    End Sub

    ' The width of the text inside a window that spans the screen.
    Private Function TextWidth() As Integer
        ' Same width DrawTextWindow draws text in, so ShowCommand wraps at the width used for
        ' display and the wrap cache in TextWindow is not rebuilt on the next frame.
        Return Math.Max(1, FitWindowWidth(scr.Width) - 4)
    End Function

    Private Sub DrawTextWindow(window As TextWindow)
        Dim width = FitWindowWidth(scr.Width)
        ' On consoles of at least 14 rows the window leaves a row between it and each bar; smaller
        ' consoles leave only the bars, at least 3 rows.
        Dim height = If(scr.Height >= 14, scr.Height - 4, Math.Max(3, scr.Height - 2))
        Dim showButton = height >= 9
        Dim x = Math.Max(0, (scr.Width - width - 2) \ 2)
        Dim y = 1 + Math.Max(0, ((scr.Height - 3) - height) \ 2)
        Dim lines = window.GetLines(TextWidth())
        ' The OK button area takes three rows below the text besides the two borders.
        ' ScrollTo(Top) then re-clamps Top after a resize or new lines, and must follow GetLines,
        ' which refreshes LineCount.
        window.VisibleRows = Math.Max(1, height - (If(showButton, 5, 2)))
        window.ScrollTo(window.Top)
        DrawWindowFrame(x, y, width, height, window.Title)
        For row As Integer = 0 To window.VisibleRows - 1
            If window.Top + row >= lines.Count Then Exit For
            scr.PutColoredText(x + 2, y + 1 + row, lines(window.Top + row), &H1F, width - 4)
        Next
        If lines.Count > window.VisibleRows Then
            DrawScrollBar(x + width - 1, y + 1, window.VisibleRows, window.Top, lines.Count)
            ' One-based range of shown lines: Top 10, 15 visible rows, 40 lines gives " 11-25/40
            ' ".
            Dim position = $" {window.Top + 1}-{Math.Min(window.Top + window.VisibleRows, lines.Count)}/{lines.Count} "
            scr.PutText(x + width - position.Length - 2, y + height - 1, position, &H1F)
        End If
        If showButton Then
            Dim buttonLabel = If(window.Running, " Working ", "   OK   ")
            scr.Button(x + (width - buttonLabel.Length) \ 2, y + height - 3, buttonLabel,
                       If(window.Running, CByte(&H78), CByte(&H20)), &H1F)
        End If
    End Sub

    ''' <summary>
    ''' Needs at least three rows, for the two arrows and one track cell.
    ''' </summary>
    Private Sub DrawScrollBar(x As Integer, y As Integer, rows As Integer, top As Integer, total As Integer)
        If rows < 3 Then Return
        scr.Fill(x, y, 1, rows, "░"c, &H1B)
        scr.Put(x, y, "▲"c, &H1B)
        scr.Put(x, y + rows - 1, "▼"c, &H1B)
        Dim track = rows - 2
        If track <= 0 Then Return
        ' Maps Top from 0 to total - rows onto track cells 0 to track - 1. With 10 rows, 40 lines
        ' and Top 15: 7 * 15 / 30 = 3.5, which CInt rounds to 4.
        Dim thumb = If(total <= rows, 0, CInt((track - 1) * top / (total - rows)))
        scr.Put(x, y + 1 + thumb, "■"c, &H1B)
    End Sub

    Private Sub DrawProgressDialog()
        Dim percentage As Double
        Dim [step] = ""
        Dim item = ""
        Dim elapsed As Double
        ' Fills the four locals by reference with the current progress state.
        Progress.GetProgressState(percentage, [step], item, elapsed)
        ' Below 12 console rows the dialog shrinks to 4 rows holding only the step and the bar.
        Dim compact = scr.Height < 12
        Dim height = If(compact, 4, 8)
        Dim width = FitWindowWidth(52)
        Dim inner = width - 4
        Dim x = Math.Max(0, (scr.Width - width - 2) \ 2)
        Dim y = 1 + Math.Max(0, ((scr.Height - 3) - height) \ 2)
        scr.Frame(x, y, width, height, &H7F, True, item, &H7F)
        scr.Fill(x + 1, y + 1, width - 2, height - 2, " "c, &H70)
        scr.Shadow(x, y, width, height)
        Dim row = y + 1
        If compact Then
            scr.PutText(x + 2, row, Fit([step], inner), &H70)
            row += 1
        Else
            row += 1
            scr.PutText(x + 3, row, "Step:", &H70)
            scr.PutText(x + 12, row, Fit([step], Math.Max(0, width - 15)), &H70)
            scr.PutText(x + 3, row + 1, "Elapsed:", &H70)
            scr.PutText(x + 12, row + 1, Fit($"{elapsed:F1} s", Math.Max(0, width - 15)), &H70)
            row += 3
        End If
        ' Percentage rounded and right-aligned in four characters: 42.6 gives "  43%".
        Dim percentText = $"{percentage,4:F0}%"
        Dim captionSeparately = inner >= percentText.Length + 6
        ' The caption gets its own column only when the bar keeps at least six cells. At width 52
        ' the bar has 48 - 5 - 1 = 42 cells, and 42.6% fills Floor(17.9) = 17 of them.
        Dim barWidth = If(captionSeparately, inner - percentText.Length - 1, inner)
        Dim filled = CInt(Math.Floor(barWidth * Math.Min(100, percentage) / 100))
        scr.Fill(x + 2, row, barWidth, 1, "░"c, &H78)
        scr.Fill(x + 2, row, filled, 1, "█"c, &H71)
        If captionSeparately Then scr.PutText(x + 2 + barWidth + 1, row, percentText, &H70)
    End Sub

    Private Sub DrawAbout()
        Dim width = FitWindowWidth(46)
        Dim x = Math.Max(0, (scr.Width - width - 2) \ 2)
        ' The box is 11 rows tall: text starts two rows in and the OK button sits three rows above
        ' the bottom border.
        Dim y = 1 + Math.Max(0, ((scr.Height - 3) - 11) \ 2)
        scr.Frame(x, y, width, 11, &H7F, True, "About", &H7F)
        scr.Fill(x + 1, y + 1, width - 2, 9, " "c, &H70)
        scr.Shadow(x, y, width, 11)
        Dim lines() As String = {"Sync Time on Startup", $"Version {Commands.AppVersion}", "",
            "Copyright (c) 1998-2026 Wellatec SRL", "Written in Visual Basic .NET"}
        For i = 0 To lines.Length - 1
            Dim line = Fit(lines(i), width - 4)
            scr.PutText(x + (width - line.Length) \ 2, y + 2 + i, line, &H70)
        Next
        scr.Button(x + (width - "   OK   ".Length) \ 2, y + 11 - 3, "   OK   ", &H20, &H70)
    End Sub

    ''' <summary>
    ''' Cuts text longer than width to width - 1 characters plus an ellipsis, so the result is
    ''' exactly width long: "Disabled" at 5 becomes "Disa…". A width of 0 or 1 gives an empty
    ''' string.
    ''' </summary>
    Private Function Fit(value As String, width As Integer) As String
        Return If(value.Length <= width, value,
            If(width <= 1, "", value.Substring(0, width - 1) & ChrW(&H2026)))
    End Function

    ''' <summary>
    ''' A command shown in the main list and in menus. Label marks its hot key with tildes, an empty
    ''' Command hides the command column, and Shortcut defaults to "" so menu widths can be
    ''' measured.
    ''' </summary>
    Private Class TuiCommand
        Public Property Label As String
        Public Property Command As String
        Public Property Hint As String
        Public Property Shortcut As String = ""
        Public Property Run As Action
        ''' <summary>Label without the hot key markers.</summary>
        Public ReadOnly Property PlainLabel As String
            Get
                Return Label.Replace("~", "")
            End Get
        End Property
        ''' <summary>The hot key, the character right after ~.</summary>
        Public ReadOnly Property Hotkey As Char
            Get
                ' Without a tilde IndexOf gives -1, so the first character of the label is used.
                Return Char.ToUpperInvariant(Label(Label.IndexOf("~"c) + 1))
            End Get
        End Property
    End Class

    Private Class TuiMenu
        Public Property Title As String
        Public Property Items As TuiCommand()
        ''' <summary>The hot key, the character right after ~.</summary>
        Public ReadOnly Property Hotkey As Char
            Get
                Return Char.ToUpperInvariant(Title(Title.IndexOf("~"c) + 1))
            End Get
        End Property
        Public ReadOnly Property Width As Integer
            Get
                ' Adds one space of padding on each side of the plain title: "~F~ile" takes 6
                ' columns.
                Return Title.Replace("~", "").Length + 2
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Output or text shown in a window: records are appended, wrapped on demand, and scrolled by
    ''' Top.
    ''' </summary>
    Private Class TextWindow
        ' Lines are wrapped with Ui.FormatRecord at the width in use; the wrap
        ' is redone only when records were added or the width changed.
        Private ReadOnly records As New List(Of OutputRecord)
        Private wrapped As New List(Of String)
        Private wrappedWidth As Integer = -1
        ''' <summary>
        ''' Both start at -1 so the first GetLines always wraps; counting records is enough as a
        ''' cache key because records are only ever appended.
        ''' </summary>
        Private wrappedRecords As Integer = -1
        Public Property Title As String
        Public Property Top As Integer
        Public Property Running As Boolean
        Public Property VisibleRows As Integer = 1
        ''' <summary>
        ''' Updated only by GetLines, so ScrollTo clamps against the count from the last wrap.
        ''' </summary>
        Public Property LineCount As Integer

        Public Sub Add(record As OutputRecord)
            records.Add(record)
        End Sub

        Public Function GetLines(width As Integer) As List(Of String)
            If width <> wrappedWidth OrElse records.Count <> wrappedRecords Then
                wrapped = records.SelectMany(Function(record) Ui.FormatRecord(record, width, False)).ToList()
                wrappedWidth = width
                wrappedRecords = records.Count
            End If
            LineCount = wrapped.Count
            Return wrapped
        End Function

        Public Sub ScrollTo(row As Integer)
            ' Min caps Top at the last full page and Max applied after it yields 0 when there are
            ' fewer lines than rows: 5 lines in 10 rows give Max(0, -5) = 0.
            Top = Math.Max(0, Math.Min(row, LineCount - VisibleRows))
        End Sub
    End Class
End Module
