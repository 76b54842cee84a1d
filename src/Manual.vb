''' <summary>The tutorial and the help overview.</summary>
Public Module Manual

    ''' <summary>Prints the command overview for reminders.</summary>
    Public Sub PrintHelp()

        ' Passes the quick-reference lines to Ui.PrintDocument under a title; the heading and
        ' example markers have already been turned into color codes by FormatLine.
        Ui.PrintDocument("Quick reference", GetHelpLines())
    End Sub

    ''' <summary>Prints the full manual, every option laid out with its effect.</summary>
    Public Sub PrintManual()

        ' Same path as PrintHelp, but with the full manual's lines and a different title.
        Ui.PrintDocument("Manual", GetManualLines())
    End Sub

    ''' <summary>
    ''' Public, so other code can get the formatted quick-reference lines without printing them.
    ''' </summary>
    Public Function GetHelpLines() As String()

        ' The multiline literal begins and ends with a line break right after and before the
        ' quotes; FormatLines trims these, so the first entry is the description line. Lines such
        ' as "  --sync" are indented by spaces and carry no marker, so they come out unchanged.
        Return FormatLines("
Keeps the Windows clock accurate using internet time servers (NTP).

# Usage
  SyncTime                    Open the full-screen interface
  SyncTime <command>          Run one command and exit

# Commands
  --sync                      Check the clock, correct it if it is off
  --check                     Check the clock, change nothing
  --startup enable            Run minimized at every logon
  --startup disable           Stop running at logon
  --startup status            Show whether it runs at logon
  --manual                    Read the full guide
  --help, -h, /?              Show this quick reference
  --version                   Show the version

  Slash and dash forms both work: /check is the same as --check.

# Examples
$ SyncTime --check
$ SyncTime --startup enable
")
    End Function

    ''' <summary>
    ''' Numbers in this text are written out by hand rather than taken from code: the 0.5 s
    ''' tolerance and 3-minute retry window match SyncThreshold and StartupRetryWindow, the server
    ''' list matches the default Servers, and exit codes 0, 1, 2 and 4 match what SyncClock and the
    ''' startup commands return. Changing any of those values needs a matching edit here. A
    ''' SYNCTIME_SERVERS setting replaces the servers actually asked, while this text still lists
    ''' the defaults.
    ''' </summary>
    Public Function GetManualLines() As String()

        ' The "$ " line under GETTING STARTED becomes an indented example line, and the log path
        ' line starts with spaces, so it stays plain text.
        Return FormatLines("
# WHAT IT DOES
  Asks an internet time server for the exact time, compares it with
  the Windows clock, and corrects the clock if the two differ by 0.5
  seconds or more. It reports the server it picked, the difference,
  and the new time.

# WHEN TO USE IT
  - Your clock drifts, or is wrong after every restart. A worn CMOS
    battery or dual-booting another system are the usual causes.
  - Websites report certificate errors, or sign-ins fail, because of
    the time.
  - You want to see how accurate your clock is. Use --check, which
    changes nothing.

  Avoid enabling it on a company PC joined to a domain. Those take
  their time from the domain controller, and fighting that can break
  network sign-ins.

# GETTING STARTED
  1. Put SyncTime.exe in its permanent folder, such as C:\Tools.
     Startup remembers this location, so choose it first.
  2. Run this once, and accept the administrator prompt:
$ SyncTime --startup enable
  3. Done. The clock is now checked each time you sign in to Windows.

# COMMANDS
  SyncTime
     Opens the full-screen interface. Use the arrow keys and Enter,
     or just press a number. F10 or Alt plus a letter opens the menu
     bar, F1 opens this manual, and Alt-X exits. Each entry shows the
     command it runs, so you can script it later.

  SyncTime --sync
     Checks the clock and corrects it if needed. Use this when you
     want the clock fixed right now. Needs administrator rights only
     if the clock is off.

  SyncTime --check
     Same report as --sync, but never changes anything. Never needs
     administrator rights. Use this to look, or to monitor from a
     script.

  SyncTime --startup enable
     Registers the program to run at every logon of the current user.
     Run it again after moving the program to a new folder.

  SyncTime --startup disable
     Removes it from startup. Run this before deleting the program.
     Nothing else is left behind, apart from the log file.

  SyncTime --startup status
     Shows whether startup is on, and which copy of the program it
     runs.

# WHAT HAPPENS AT STARTUP
  A Windows scheduled task named Wellatec\Sync Time on Startup starts
  the program minimized when you sign in. The task has administrator
  rights, so you get no prompt. The window closes by itself once the
  work is done.

  The network is often not ready right after sign-in, so a startup
  run keeps trying for up to 3 minutes. The outcome is saved here:
     %LOCALAPPDATA%\Wellatec\Sync Time on Startup\sync.log

# IF A SERVER FAILS
  Servers are tried in this order until one gives a valid answer:
     pool.ntp.org, time.cloudflare.com, time.google.com,
     time.windows.com, time.nist.gov, time.apple.com
  Then three fixed addresses, which still work if DNS is not
  resolving:
     162.159.200.1, 216.239.35.0, 129.6.15.28
  An unreachable, slow or invalid server is reported and skipped. If
  none of them answers, the clock is left untouched.

# LARGE CORRECTIONS
  A difference of 1 minute or more could mean a wrong answer from a
  server rather than a wrong clock. So the next servers are asked as
  well, until two different addresses agree to within 2 seconds. That
  answer is then used. If no two agree, or only one server answers,
  the clock is left untouched.

# ADMINISTRATOR RIGHTS
  Windows only lets administrators set the clock. When rights are
  needed, Windows shows its usual prompt, and the result appears in
  the window you are already using. Your account must be able to
  approve that prompt.

# EXIT CODES
  0   Success: the clock is in sync, was corrected, or the command
      worked
  1   No time server could be reached
  2   The action failed, or the administrator prompt was declined
  3   The command line was not understood
  4   A large difference could not be confirmed by a second server

  With --check, exit code 0 does not mean the clock is correct, only
  that the check worked. Read the Status line to see the result.

# TROUBLESHOOTING
  No server can be reached
     Check the connection. Firewalls must allow outgoing UDP port
     123, which some company and guest networks block.

  No two servers agreed on a large difference
     Usually only one server could be reached, so try again once the
     network is stable. If it keeps happening, set the time once by
     hand in Windows Settings, since something on the network may be
     altering time replies.

  The time is wrong by whole hours, yet reported as in sync
     The clock is right, but the time zone is not. Change it in
     Windows Settings under Time & language. This program does not
     change time zones.

  Startup does nothing after moving the program
     Run --startup status from the new location, then
     --startup enable.

  What happened during the last startup?
     Read the log file named above.
")
    End Function

    ''' <summary>Splits a document into lines and colors its heading and example markers.</summary>
    Private Function FormatLines(source As String) As String()

        ' Splitting on vbCrLf as well as vbLf gives the same lines whichever line endings the
        ' source was saved with. Because vbCrLf is listed first, a CR LF pair counts as one
        ' separator and leaves no stray CR at the end of a line. None keeps empty entries, so
        ' blank lines survive as paragraph breaks. Example: a CR LF, then "# Usage", CR LF, "
        ' SyncTime", CR LF is trimmed and split into "# Usage" and "  SyncTime".
        Return source.Trim().Split({vbCrLf, vbLf}, StringSplitOptions.None).
               Select(AddressOf FormatLine).ToArray()
    End Function

    ''' <summary>
    ''' A marker counts only at the very start of the line and only when a space follows it, so
    ''' "#Usage" or an indented "  # x" is returned unchanged.
    ''' </summary>
    Private Function FormatLine(entry As String) As String

        If entry.StartsWith("# ") Then
            ' Substring(2) drops the marker and its space, turning "# Usage" into "Usage". The
            ' closing Ui.Plain ends the style so it does not carry into the next line.
            Return $"{Ui.Accent}{Ui.Strong}{entry.Substring(2)}{Ui.Plain}"
        End If

        If entry.StartsWith("$ ") Then
            ' The "$" prompt is not shown; "$ SyncTime --check" becomes five spaces followed by
            ' "SyncTime --check" in the Good color.
            Return $"     {Ui.Good}{entry.Substring(2)}{Ui.Plain}"
        End If

        ' Any other line, blank lines included, keeps its own leading spaces.
        Return entry
    End Function

End Module
