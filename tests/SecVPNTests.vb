Imports System.IO
Imports Xunit

'Each test runs the built secVPN.exe under Mono as a user would, from a copy in a folder of its own,
'which also holds its settings (XDG_DATA_HOME), its event log and the rasdial stand-in's rasdial.log.
Public Class SecVPNTests
    Implements IDisposable

    Private Shared ReadOnly Configuration As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Private ReadOnly folder As String = Directory.CreateTempSubdirectory("secVPN").FullName
    Private ReadOnly tmuxName As String = Path.GetFileName(folder)

    Public Sub New()
        For Each name In {"secVPN.exe", "secVPN.exe.config"}
            File.Copy(Path.Combine(Root, "src", "bin", Configuration, "net48", name), Path.Combine(folder, name))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Execute("tmux", "-L", tmuxName, "kill-server")
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub WithoutAKnownSwitchPrintsTheSwitchList()
        For Each args In {New String() {"secVPN.exe"}, New String() {"secVPN.exe", "/X"}}
            Dim output = Execute("mono", args)
            Assert.Contains("secVPN.exe /S to enter setup" + vbNewLine + "secVPN.exe /C to connect" + vbNewLine + "secVPN.exe /D to disconnect", output)
            Assert.Contains("secVPN was created to enable the secure scheduled scripting", output)
        Next
    End Sub

    <Fact>
    Public Sub ConnectBeforeSetupFindsNoPasswordFile()
        Assert.Contains("secVPN was unable to find plf.dat", Execute("mono", "secVPN.exe", "/C"))
        Assert.False(File.Exists(Path.Combine(folder, "rasdial.log")))
    End Sub

    'runs a program in the test's folder with the environment of the README's start commands
    Private Function Execute(ByVal fileName As String, ParamArray args As String()) As String
        Dim info As New ProcessStartInfo(fileName, args) With {.WorkingDirectory = folder, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        info.Environment("MONO_IOMAP") = "all"
        info.Environment("MONO_EVENTLOG_TYPE") = "local:" + Path.Combine(folder, "log")
        info.Environment("XDG_DATA_HOME") = Path.Combine(folder, "data")
        info.Environment("PATH") = Path.Combine(Root, "stubs", "bin", Configuration, "net48") + ":" + info.Environment("PATH")
        Using program = Process.Start(info)
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output
        End Using
    End Function
End Class
