Imports System.IO
Imports Xunit

'Each test runs the built secVPN.exe under Mono as a user would, from a copy in a folder of its own,
'which also holds its settings (XDG_DATA_HOME), its event log and the rasdial stand-in's rasdial.log.
Public Class SecVPNTests
    Implements IDisposable

    ''' <summary>
    ''' Configuration is the name of the folder above the one the tests run from, e.g. Debug for
    ''' bin/Debug/net8.0, and picks the matching build of secVPN and of the rasdial program in
    ''' stubs.
    ''' </summary>
    Private Shared ReadOnly Configuration As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
    ''' <summary>
    ''' Root is four folders up from the test binaries, so from tests/bin/Debug/net8.0 it reaches
    ''' the folder holding src, tests and stubs.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own empty folder and no
    ''' plf.dat, settings or logs carry over.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateTempSubdirectory("secVPN").FullName
    ''' <summary>
    ''' Starts as the folder name so Dispose has a server name even when StartSetup never ran;
    ''' StartSetup replaces it.
    ''' </summary>
    Private tmuxName As String = Path.GetFileName(folder)

    Public Sub New()
        For Each name In {"secVPN.exe", "secVPN.exe.config"}
            ' secVPN runs from this copy, so the folder is its current folder for plf.dat and for
            ' rasdial.log.
            File.Copy(Path.Combine(Root, "src", "bin", Configuration, "net48", name), Path.Combine(folder, name))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Execute ignores exit codes, so killing a server that no longer exists does not stop the
        ' folder from being deleted.
        Execute("tmux", "-L", tmuxName, "kill-server")
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub WithoutAKnownSwitchPrintsTheSwitchList()
        ' Once with no switch and once with an unknown one.
        For Each args In {New String() {"secVPN.exe"}, New String() {"secVPN.exe", "/X"}}
            Dim output = Execute("mono", args)
            ' The three switch lines must appear together, in this order, separated by CR LF.
            Assert.Contains("secVPN.exe /S to enter setup" + vbCrLf + "secVPN.exe /C to connect" + vbCrLf + "secVPN.exe /D to disconnect", output)
            Assert.Contains("secVPN was created to enable the secure scheduled scripting", output)
        Next
    End Sub

    <Fact>
    Public Sub ConnectBeforeSetupFindsNoPasswordFile()
        Assert.Contains("secVPN was unable to find plf.dat", Execute("mono", "secVPN.exe", "/C"))
        ' No rasdial.log means secVPN never started rasdial.
        Assert.False(File.Exists(Path.Combine(folder, "rasdial.log")))
    End Sub

    <Fact>
    Public Sub SetupSavesWhatConnectHandsToRasdial()
        StartSetup()
        EnterEntryAndUser()
        ' BSpace removes the x, so the password is abc, which is why the screen shows three stars
        ' on a line of their own.
        SavePassword("a", "b", "x", "BSpace", "c", "Enter")
        Dim screen = Finish()
        ' The invalid answer is the x that EnterEntryAndUser gives to the first save question.
        Assert.Contains("Invalid entry, try again!", screen)
        Assert.Contains(vbLf + "***" + vbLf, screen)
        ' The password must not be stored as plain text.
        Assert.DoesNotContain("abc", File.ReadAllText(Path.Combine(folder, "plf.dat")))
        ' rasdial gets entry, user and password as separate arguments, joined by spaces in its
        ' log.
        Assert.Equal("Work VPN bob abc", Connect())
        Assert.Contains("secVPN connected to Work VPN.", EventLog())
    End Sub

    <Fact>
    Public Sub SecondSetupKeepsEntryAndUserAndChangesThePassword()
        StartSetup()
        EnterEntryAndUser()
        SavePassword("o", "l", "d", "Enter")
        Finish()
        Dim saved = File.ReadAllBytes(Path.Combine(folder, "plf.dat"))
        StartSetup()
        ' The three questions are about the entry, the user and the password, in that order.
        Answer("Do you want to change this?    Y/N", "n", "Enter")
        Answer("Do you want to change this?    Y/N", "n", "Enter")
        Answer("Do you want to change it?    Y/N", "n", "Enter")
        Assert.Contains("Done...", Finish())
        ' Declining every change must leave plf.dat unchanged byte for byte.
        Assert.Equal(saved, File.ReadAllBytes(Path.Combine(folder, "plf.dat")))
        StartSetup()
        Answer("Do you want to change this?    Y/N", "n", "Enter")
        Answer("Do you want to change this?    Y/N", "n", "Enter")
        Answer("Do you want to change it?    Y/N", "y", "Enter")
        SavePassword("n", "e", "x", "BSpace", "w", "Enter")
        Finish()
        Assert.Equal("Work VPN bob new", Connect())
    End Sub

    <Fact>
    Public Sub EscapeAtThePasswordPromptSavesNoPassword()
        StartSetup()
        EnterEntryAndUser()
        Answer("Press ESCAPE to quit:", "Escape")
        Assert.Contains("Done...", Finish())
        Assert.False(File.Exists(Path.Combine(folder, "plf.dat")))
    End Sub

    <Fact>
    Public Sub DisconnectHandsTheEntryToRasdial()
        StartSetup()
        EnterEntryAndUser()
        Answer("Press ESCAPE to quit:", "Escape")
        Finish()
        ' Disconnect needs only the entry, so it works here without a saved password.
        Execute("mono", "secVPN.exe", "/D")
        Assert.Equal("Work VPN /DISCONNECT", File.ReadAllText(Path.Combine(folder, "rasdial.log")).Trim())
        Assert.Contains("secVPN disconnected from Work VPN.", EventLog())
    End Sub

    <Fact>
    Public Sub ConnectReportsAPasswordFileItCannotDecrypt()
        ' Text that does not decrypt must be reported on the console and in the event log, and
        ' rasdial must not run.
        File.WriteAllText(Path.Combine(folder, "plf.dat"), "not a ciphertext")
        Assert.Contains("encontered an error while trying to connect", Execute("mono", "secVPN.exe", "/C"))
        Assert.Contains("encontered an error while trying to connect", EventLog())
        Assert.False(File.Exists(Path.Combine(folder, "rasdial.log")))
    End Sub

    'first setup up to the password prompt, with one invalid answer
    Private Sub EnterEntryAndUser()
        Answer("Enter an existing VPN dialup entry name.", "Work VPN", "Enter")
        Answer("Do you want to save this?    Y/N", "x", "Enter")
        Answer("Enter an existing VPN dialup entry name.", "Work VPN", "Enter")
        Answer("Do you want to save this?    Y/N", "y", "Enter")
        Answer("Enter the new username.", "bob", "Enter")
        Answer("Do you want to save this?    Y/N", "y", "Enter")
    End Sub

    Private Sub SavePassword(ParamArray keys As String())
        ' All keys go in one send-keys call.
        Answer("Press ESCAPE to quit:", keys)
        Answer("Save this password?    Y/N", "y", "Enter")
    End Sub

    'runs secVPN /C and returns what it handed to the rasdial stand-in
    Private Function Connect() As String
        Execute("mono", "secVPN.exe", "/C")
        ' Trim drops the newline that rasdial adds after its line.
        Return File.ReadAllText(Path.Combine(folder, "rasdial.log")).Trim()
    End Function

    Private Function EventLog() As String
        ' The event log is a set of files under log, as set by MONO_EVENTLOG_TYPE in Execute,
        ' joined in the order GetFiles returns them.
        Return String.Concat(Directory.GetFiles(Path.Combine(folder, "log"), "*.log", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
    End Function

    'runs secVPN /S in a terminal of its own: the password prompt reads keys
    Private Sub StartSetup()
        tmuxName = Path.GetRandomFileName() 'a new tmux server: one just killed may not be gone yet
        ' 120 by 50 keeps the prompts from wrapping; EXITED marks the end of secVPN, and the sleep
        ' keeps the pane open so Finish can still capture it.
        Execute("tmux", "-L", tmuxName, "new-session", "-d", "-x", "120", "-y", "50", "mono secVPN.exe /S; echo EXITED; sleep 600")
    End Sub

    'waits for the prompt on the last line, types the keys and waits for the screen to take them
    Private Sub Answer(ByVal prompt As String, ParamArray keys As String())
        ' The line count before typing lets the next wait see that the keys were taken, because a
        ' new line appears.
        Dim shown = WaitForScreen(Function(lines) lines.Last = prompt).Length
        ' Enter, BSpace and Escape are tmux key names; any other argument is typed as text.
        Execute("tmux", {"-L", tmuxName, "send-keys"}.Concat(keys).ToArray)
        WaitForScreen(Function(lines) lines.Length > shown)
    End Sub

    'waits for setup to end and returns all it showed
    Private Function Finish() As String
        ' With -S -, capture-pane includes the scrollback from its start, so the whole setup run
        ' is returned.
        Dim screen = String.Join(vbLf, WaitForScreen(Function(lines) lines.Last = "EXITED"))
        Execute("tmux", "-L", tmuxName, "kill-server")
        Return screen
    End Function

    'waits until the lines shown so far, blank ones left out, are done
    Private Function WaitForScreen(ByVal done As Func(Of String(), Boolean)) As String()
        Dim lines As String() = {}
        ' 300 tries, 100 ms apart, give about 30 seconds before giving up.
        For attempt = 1 To 300
            ' Trimming and dropping blank lines removes the empty rows of the 50-row pane and the
            ' padding, so the last line can equal a prompt exactly.
            lines = Execute("tmux", "-L", tmuxName, "capture-pane", "-p", "-S", "-").Split(vbLf).Select(Function(line) line.Trim()).Where(Function(line) line <> "").ToArray
            If lines.Length > 0 AndAlso done(lines) Then Return lines
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException("The terminal shows:" + vbLf + String.Join(vbLf, lines))
    End Function

    'runs a program in the test's folder with the environment of the README's start commands
    Private Function Execute(ByVal fileName As String, ParamArray args As String()) As String
        ' Only standard output is returned.
        Dim info As New ProcessStartInfo(fileName, args) With {.WorkingDirectory = folder, .RedirectStandardOutput = True, .RedirectStandardInput = True, .RedirectStandardError = True}
        ' MONO_IOMAP lets the Windows-style paths in secVPN resolve under Mono.
        info.Environment("MONO_IOMAP") = "all"
        info.Environment("MONO_EVENTLOG_TYPE") = "local:" + Path.Combine(folder, "log")
        ' Settings go under the test folder instead of the user's data folder.
        info.Environment("XDG_DATA_HOME") = Path.Combine(folder, "data")
        ' Putting the stubs build first makes it the rasdial that secVPN finds.
        info.Environment("PATH") = Path.Combine(Root, "stubs", "bin", Configuration, "net48") + ":" + info.Environment("PATH")
        Using program = Process.Start(info)
            ' Output is read to the end before waiting, so a full pipe cannot hold the program up.
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output
        End Using
    End Function
End Class
