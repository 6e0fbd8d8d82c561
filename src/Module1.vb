Imports System
Imports System.IO
Imports System.IO.Path
Imports Microsoft.VisualBasic
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Text
Imports System.Diagnostics

''' <summary>
''' Runs a console tool that stores a VPN dial-up entry name, a user name and an encrypted password,
''' then runs rasdial.exe to connect or disconnect. Main first adds the program folder to the
''' machine PATH, registers the secVPN event log source and configures the shared SampleCrypto
''' instance. It then picks a branch from the command-line switch and moves between labels with
''' GoTo. Setup keeps the names in My.Settings and writes the password to plf.dat before calling
''' EncryptFile. Connecting calls DecryptFile, reads plf.dat, calls EncryptFile again and passes all
''' three values through QuoteArgument to rasdial. Every branch ends at the terminate label, which
''' restores the console colour.
''' </summary>
Module Module1             
    Private currentDirectory As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' Shared by setup and the connect branch, so both use the same SaltIVFile and Password and
    ''' work on the same plf.dat.
    ''' </summary>
    Private crpSample As SampleCrypto
    Dim strRijndaelSaltIVFile As String
    ''' <summary>
    ''' Mirrors the characters typed at the password prompt. Its Length drives the cursor arithmetic
    ''' and the 15-character cap, while tmpStr2 holds the text that is actually written to plf.dat.
    ''' </summary>
    Dim password As New SecureString
    Dim cryptoFileContent As String
    Dim strTripleDESSaltIVFile As String
    Dim strCurrentKeyFile As String
    Dim tmpStr As String
    Dim tmpStr2 As String
    Dim Notice As String
    Dim Exists As Boolean
    Dim strSourcePath As String
    Dim readLineVal As String
    Dim MySource As String
    Dim MyLog As String
    ''' <summary>
    ''' Row and column where password entry starts. Each asterisk is drawn at an offset from these.
    ''' </summary>
    Dim top As Integer
    Dim left As Integer
    Dim cki As ConsoleKeyInfo
    Sub Main()
        MySource = "secVPN"
        MyLog = "Application"
        ' Appending an empty string turns a missing PATH value into "" so that Contains does not
        ' fail on Nothing.
        Dim pathVar As String = System.Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Machine) + ""
        Dim appPath As String = My.Application.Info.DirectoryPath
        ' Contains is a substring test, so the folder is appended only when its path text appears
        ' nowhere in PATH. This keeps repeated runs from adding it twice.
        If pathVar.Contains(appPath) Then
        Else
            System.Environment.SetEnvironmentVariable("PATH", pathVar + ";" + appPath, EnvironmentVariableTarget.Machine)
        End If
        'Check if eventlog source exists and create it if it doesn't
        If EventLog.SourceExists(MySource) = False Then
            EventLog.CreateEventSource(MySource, MyLog)
        End If
        'set some variables containing information about the files the program
        crpSample = New SampleCrypto("Rijndael")
        strRijndaelSaltIVFile = currentDirectory + "\secVPN.exe"
        strTripleDESSaltIVFile = currentDirectory + "\secVPN.exe"
        strCurrentKeyFile = strRijndaelSaltIVFile
        With crpSample
            .SaltIVFile = strCurrentKeyFile
            .Password = My.Application.Info.Version.ToString + My.Computer.Info.OSFullName
        End With
        strSourcePath = currentDirectory + "\plf.dat"

        'check the command line switch 
        'and set console for setup
        'or try to connect
        For Each commandArg As String In My.Application.CommandLineArgs
            ' Each test checks the whole argument collection, not commandArg. The first pass
            ' therefore decides: /S beats /C, and /C beats /D, whatever order they were typed in.
            ' With no arguments, or none of these switches, the loop ends and control falls to
            ' welcome.
            If My.Application.CommandLineArgs.Contains("/S") = True Or My.Application.CommandLineArgs.Contains("/s") = True Then
                EventLog.WriteEntry("secVPN", "secVPN entered setup mode.")
                GoTo setup
            ElseIf My.Application.CommandLineArgs.Contains("/C") = True Or My.Application.CommandLineArgs.Contains("/c") = True Then
                EventLog.WriteEntry("secVPN", "secVPN is attempting a connection!")
                GoTo makeConnection
            ElseIf My.Application.CommandLineArgs.Contains("/D") = True Or My.Application.CommandLineArgs.Contains("/d") = True Then
                EventLog.WriteEntry("secVPN", "secVPN is attempting to disconnect.")
                GoTo disconnect
            End If
        Next
        GoTo welcome
setup:
        Try
            Do While True
                Console.ForegroundColor = ConsoleColor.White
                tmpStr = My.Settings.EntryName
                ' An unset or empty entry name skips the change question and goes straight to
                ' asking for a new name.
                If tmpStr = Nothing Or tmpStr = "" Then
                    Console.WriteLine(vbNewLine + "Current dialup Entry is empty!")
                    Exit Do
                Else
                    Console.WriteLine(vbNewLine + "Current dialup Entry name: " + My.Settings.EntryName)
                    Console.WriteLine("Do you want to change this?    Y/N")
                    tmpStr = Console.ReadLine
                    If tmpStr = "Y" Or tmpStr = "y" Then
                        Exit Do
                    ElseIf tmpStr = "N" Or tmpStr = "n" Then
                        ' Answering N keeps the stored entry name and moves on to the user name
                        ' step.
                        GoTo set_Username
                    Else
                        Console.WriteLine(vbNewLine + "Invalid entry, try again!" + vbNewLine)
                    End If
                End If
            Loop
            Do While True
                Console.WriteLine(vbNewLine + "Enter an existing VPN dialup entry name." + vbNewLine)
                tmpStr2 = Console.ReadLine
                Console.WriteLine(vbNewLine + "You entered: " + tmpStr2)
                Console.WriteLine("Do you want to save this?    Y/N")
                tmpStr = Console.ReadLine
                ' Only Y saves the name and leaves the loop. N or any other answer repeats the
                ' prompt for a new name.
                If tmpStr = "Y" Or tmpStr = "y" Then
                    My.Settings.EntryName = tmpStr2
                    My.Settings.Save()
                    tmpStr2 = Nothing
                    Exit Do
                ElseIf tmpStr = "N" Or tmpStr = "n" Then
                Else
                    Console.WriteLine(vbNewLine + "Invalid entry, try again!" + vbNewLine)
                End If
            Loop
set_Username:
            Do While True
                tmpStr = My.Settings.Username
                If tmpStr = Nothing Or tmpStr = "" Then
                    Console.WriteLine(vbNewLine + "Current username is empty!")
                    Exit Do
                Else
                    Console.WriteLine(vbNewLine + "Current username: " + My.Settings.Username)
                    Console.WriteLine("Do you want to change this?    Y/N")
                    tmpStr = Console.ReadLine
                    If tmpStr = "Y" Or tmpStr = "y" Then
                        Exit Do
                    ElseIf tmpStr = "N" Or tmpStr = "n" Then
                        ' Answering N keeps the stored user name and goes to the password step.
                        GoTo new_Password
                    Else
                        Console.WriteLine(vbNewLine + "Invalid entry, try again!" + vbNewLine)
                    End If
                End If
            Loop
            Do While True
                Console.WriteLine(vbNewLine + "Enter the new username.")
                tmpStr2 = Console.ReadLine
                Console.WriteLine(vbNewLine + "You entered: " + tmpStr2)
                Console.WriteLine("Do you want to save this?    Y/N")
                tmpStr = Console.ReadLine
                If tmpStr = "Y" Or tmpStr = "y" Then
                    My.Settings.Username = tmpStr2
                    My.Settings.Save()
                    tmpStr2 = Nothing
                    Exit Do
                ElseIf tmpStr = "N" Or tmpStr = "n" Then
                Else
                    Console.WriteLine(vbNewLine + "Invalid entry, try again!" + vbNewLine)
                End If
            Loop
new_Password:
            Console.WriteLine(vbNewLine + "Checking for password file." + vbNewLine)
            ' A missing plf.dat means no password has been saved yet, so the user is asked for one
            ' without a change question.
            If File.Exists(strSourcePath) = False Then
                Console.WriteLine(vbNewLine + "Password file does not exist." + vbNewLine)
                Do While True
                    Console.WriteLine(vbNewLine + "Enter your password (up to 15 characters)" + vbNewLine + "Press BACKSPACE to delete the last character entered. " + vbNewLine + "Press ESCAPE to quit:")
                    tmpStr2 = Nothing
                    password.Clear() 'erases the input from any previous attempt
                    ' Ctrl+C is read as an ordinary key here instead of ending the process. The
                    ' next branch then appends it like any other character.
                    System.Console.TreatControlCAsInput = True
                    top = Console.CursorTop 'gets the cursor's current row
                    left = Console.CursorLeft 'gets the cursor's current column
                    Do While True
                        ' Passing True stops the key from being echoed, so only the asterisk drawn
                        ' below shows on screen.
                        cki = Console.ReadKey(True)
                        If cki.Key = ConsoleKey.Escape Then
                            tmpStr2 = "Escape"
                            Exit Do
                        ElseIf cki.Key = ConsoleKey.Enter Then
                            Exit Do
                        ElseIf cki.Key = ConsoleKey.Backspace Then
                            If password.Length > 0 Then
                                ' The last asterisk sits at column left + Length - 1. For example,
                                ' with left = 0 and three characters, the asterisks are at columns
                                ' 0 to 2. Backspace moves to column 2, blanks it, moves back, and
                                ' the length drops to 2.
                                Console.SetCursorPosition(left + password.Length - 1, top)
                                Console.Write(" "c)
                                Console.SetCursorPosition(left + password.Length - 1, top)
                                password.RemoveAt(password.Length - 1) 'deletes the last character input from the console variable
                                tmpStr2 = tmpStr2.Remove(tmpStr2.Length - 1)
                            End If
                        Else
                            ' Any key other than Escape, Enter and Backspace is appended using its
                            ' KeyChar, up to 15 characters. Beyond that the key is dropped and the
                            ' console beeps twice.
                            If password.Length < 15 Then
                                password.AppendChar(cki.KeyChar)
                                Console.SetCursorPosition(left + password.Length - 1, top)
                                Console.Write("*"c)
                                tmpStr2 = tmpStr2 + cki.KeyChar.ToString
                            ElseIf password.Length >= 15 Then
                                Console.Beep()
                                Console.Beep()
                            End If
                        End If
                    Loop
                    Console.TreatControlCAsInput = False
                    ' Escape is detected through the sentinel text in tmpStr2, which leaves setup
                    ' without saving.
                    If tmpStr2 = "Escape" Then
                        GoTo finish
                    End If
                    Console.WriteLine(vbNewLine + "Save this password?    Y/N")
                    tmpStr = Console.ReadLine
                    If tmpStr = "Y" Or tmpStr = "y" Then
                        ' The typed text is written as plain text first, and then EncryptFile is
                        ' called with plf.dat as the source file.
                        File.WriteAllText(strSourcePath, tmpStr2)
                        crpSample.SourceFileName = strSourcePath
                        crpSample.EncryptFile()
                        Console.TreatControlCAsInput = False
                        ' The SecureString becomes read-only and cannot be cleared or appended to
                        ' again. The jump straight to terminate means it is not touched
                        ' afterwards.
                        password.MakeReadOnly()
                        EventLog.WriteEntry("secVPN", "secVPN exited and saved setup information!")
                        GoTo terminate
                    ElseIf tmpStr = "N" Or tmpStr = "n" Then
                        ' Returning to new_Password re-runs the existence check. The file is still
                        ' missing, so the user is asked for a password again.
                        GoTo new_Password
                    Else
                        Console.WriteLine(vbNewLine + "Invalid entry, try again!" + vbNewLine)
                        ' An invalid answer clears both copies of the input, and the Do loop
                        ' prompts for the password again.
                        password.Clear()
                        tmpStr2 = Nothing
                    End If
                Loop
            End If
            ' From here on plf.dat exists, and it is the file that DecryptFile and EncryptFile
            ' work on.
            crpSample.SourceFileName = strSourcePath
            Console.WriteLine(vbNewLine + "A password is currently saved in the program.")
            Console.WriteLine("Do you want to change it?    Y/N")
            tmpStr = Console.ReadLine
            If tmpStr = "Y" Or tmpStr = "y" Then
new_Password_prompt:
                tmpStr2 = Nothing
                password.Clear() 'erases the input from any previous attempt
                Console.WriteLine(vbNewLine + "Enter your password (up to 15 characters)" + vbNewLine + "Press BACKSPACE to delete the last character entered. " + vbNewLine + "Press ESCAPE to quit:")
                System.Console.TreatControlCAsInput = True
                top = Console.CursorTop 'gets the cursor's current row
                left = Console.CursorLeft 'gets the cursor's current column
                ' The same key handling as the first-time password loop above, with the same
                ' 15-character cap and cursor arithmetic.
                Do While True
                    cki = Console.ReadKey(True)
                    If cki.Key = ConsoleKey.Escape Then
                        tmpStr2 = "Escape"
                        Exit Do
                    ElseIf cki.Key = ConsoleKey.Enter Then
                        Exit Do
                    ElseIf cki.Key = ConsoleKey.Backspace Then
                        If password.Length > 0 Then
                            Console.SetCursorPosition(left + password.Length - 1, top)
                            Console.Write(" "c)
                            Console.SetCursorPosition(left + password.Length - 1, top)
                            password.RemoveAt(password.Length - 1) 'deletes the last character input from the console variable
                            tmpStr2 = tmpStr2.Remove(tmpStr2.Length - 1)
                        End If
                    Else
                        If password.Length < 15 Then
                            password.AppendChar(cki.KeyChar)
                            Console.SetCursorPosition(left + password.Length - 1, top)
                            Console.Write("*"c)
                            tmpStr2 = tmpStr2 + cki.KeyChar.ToString
                        ElseIf password.Length >= 15 Then
                            Console.Beep()
                            Console.Beep()
                        End If
                    End If
                Loop
                If tmpStr2 = "Escape" Then
                    GoTo finish
                End If
                Console.TreatControlCAsInput = False
                Console.WriteLine(vbNewLine + "Save this password?    Y/N")
                tmpStr = Console.ReadLine
                If tmpStr = "Y" Or tmpStr = "y" Then
                    password.MakeReadOnly()
                    ' DecryptFile runs before the new plain text overwrites plf.dat, and
                    ' EncryptFile is called after it.
                    crpSample.DecryptFile()
                    File.WriteAllText(strSourcePath, tmpStr2)
                    crpSample.EncryptFile()
                    EventLog.WriteEntry("secVPN", "secVPN exited and saved setup information!")
                    tmpStr2 = Nothing
                    GoTo terminate
                ElseIf tmpStr = "N" Or tmpStr = "n" Then
                    tmpStr = Nothing
                    tmpStr2 = Nothing
                    password.Clear()
                    ' Going back to new_Password finds the file present and asks again whether to
                    ' change the stored password.
                    GoTo new_Password
                Else
                    Console.WriteLine(vbNewLine + "Invalid entry, try again!" + vbNewLine)
                    GoTo new_Password
                End If
            ElseIf tmpStr = "N" Or tmpStr = "n" Then
                EventLog.WriteEntry("secVPN", "User exited secVPN without saving setup information!")
                GoTo finish
            Else
                Console.WriteLine(vbNewLine + "Invalid entry, try again!" + vbNewLine)
                GoTo new_Password
            End If
        Catch ex As Exception
            Console.WriteLine("secVPN encontered an error during setup!" + vbNewLine + "Error Message: " + ex.Message)
            EventLog.WriteEntry("secVPN", "secVPN encontered an error during setup!" + vbNewLine + "Error Message: " + ex.Message)
            GoTo terminate
        End Try
        GoTo terminate
welcome:
        Notice = "            secVPN was created to enable the secure scheduled scripting of" + vbNewLine + _
                 "VPN connections on a PC to any given server while encrypting the VPN user" + vbNewLine + _
                 "account password as opposed to saving the password in a plain text file. There" + vbNewLine + _
                 "are a few procedures that must be followed to accomplish this. secVPN needs to" + vbNewLine + _
                 "know the VPN connection name, the user name and password to use when making" + vbNewLine + _
                 "the connection. Start by creating a VPN connection in Windows as you normally" + vbNewLine + _
                 "would. (Note: This must be done while logged in as the user account that will be" + vbNewLine + _
                 "used in the Scheduled Tasks.) It is not necessary to save the credentials for" + vbNewLine + _
                 "the VPN connection; they will be passed to the connection via secVPN. After you" + vbNewLine + _
                 "have created and saved the VPN connection, run secVPN with ‘ /S’ and enter the" + vbNewLine + _
                 "requested information accordingly. Now you can schedule secVPN or run it via a" + vbNewLine + _
                 "third party application if applicable using ‘ /C’ to establish the VPN connection." + vbNewLine + vbNewLine + _
                 "NOTE: If the Scheduled Task is set to run 'At System Startup' the connection will" + vbNewLine + _
                 "be established before the user logon is displayed. This will allow a remote user to" + vbNewLine + _
                 "authenticate to a remote domain." + vbNewLine
        Console.ForegroundColor = ConsoleColor.DarkYellow
        ' Shown when no recognised switch was given: the usage lines, then the longer notice.
        Console.WriteLine(vbNewLine + "secVPN must be started with a switch:" + vbNewLine + vbNewLine + "secVPN.exe /S to enter setup" + vbNewLine + "secVPN.exe /C to connect" + vbNewLine + "secVPN.exe /D to disconnect")
        Console.WriteLine(vbNewLine + vbNewLine + Notice + vbNewLine)
        Console.ForegroundColor = ConsoleColor.Gray
        GoTo terminate
finish:
        Console.WriteLine("Done...")
        GoTo terminate
makeConnection:
        Try
            ' If plf.dat is missing, setup has not saved a password yet, so nothing is dialled.
            If File.Exists(strSourcePath) = True Then
                Console.ForegroundColor = ConsoleColor.Green
                Console.WriteLine("Connecting...")
                crpSample.SourceFileName = strSourcePath
                ' The text is read from plf.dat between DecryptFile and EncryptFile, so this order
                ' must stay. EncryptFile is called before rasdial starts.
                crpSample.DecryptFile()
                Dim objReader As New StreamReader(strSourcePath)
                Dim Text As String = objReader.ReadToEnd
                objReader.Close()
                crpSample.EncryptFile()
                ' QuoteArgument makes each value a single rasdial argument even when it contains
                ' spaces or quotes. Wait is True, so the log entry is written only after rasdial
                ' has exited.
                Shell("""rasdial.exe"" " + _
                 QuoteArgument(My.Settings.EntryName) + " " + QuoteArgument(My.Settings.Username) + " " + QuoteArgument(Text), AppWinStyle.NormalFocus, True)
                EventLog.WriteEntry("secVPN", "secVPN connected to " + My.Settings.EntryName + ".")
                ' Exit Try skips to the code after End Try, which jumps to terminate.
                Exit Try
            Else
                Console.WriteLine(vbNewLine + "secVPN was unable to find plf.dat," + vbNewLine + "you need to run secVPN /s to setup secVPN properly.")
            End If
        Catch ex As Exception
            EventLog.WriteEntry("secVPN", "secVPN encontered an error while trying to connect" +
                                "to " + My.Settings.EntryName + " with the user name of " + My.Settings.Username +
                                vbNewLine + "Error Message: " + ex.Message)
            Console.WriteLine("secVPN encontered an error while trying to connect to '" _
                                + My.Settings.EntryName + "' with the user name of '" + My.Settings.Username +
                                vbNewLine + "'." + vbNewLine + "Error Message: " + ex.Message)
        End Try
        GoTo terminate
disconnect:
        Try
            Console.ForegroundColor = ConsoleColor.DarkRed
            Console.WriteLine("Disconnecting...")
            ' A disconnect needs only the entry name, so the user name and password are neither
            ' read nor decrypted.
            Shell("""rasdial.exe"" " + QuoteArgument(My.Settings.EntryName) + " /DISCONNECT", AppWinStyle.NormalFocus, True)
            EventLog.WriteEntry("secVPN", "secVPN disconnected from " + My.Settings.EntryName + ".")

        Catch ex As Exception
            EventLog.WriteEntry("secVPN", "secVPN encontered an error while trying to dis-connect" +
                                "from " + My.Settings.EntryName + vbNewLine + "Error Message: " + ex.Message)
            Console.WriteLine("secVPN encontered an error while trying to dis-connect" +
                              "from " + My.Settings.EntryName + vbNewLine + "Error Message: " + ex.Message)
        End Try

' Every branch ends here, and the console colour is reset to gray.
terminate:
        Console.ForegroundColor = ConsoleColor.Gray
        Console.WriteLine(vbNewLine)
    End Sub

    'wraps a value in quotes so it is passed to rasdial as a single argument
    Private Function QuoteArgument(ByVal value As String) As String
        ' An unset setting becomes "", so rasdial still gets an argument in that position: an
        ' empty quoted one.
        If value Is Nothing Then value = ""
        ' Follows the usual Windows argument-parsing rule. Backslashes just before a quote are
        ' doubled and the quote is escaped, so a\"b becomes a\\\"b.
        value = System.Text.RegularExpressions.Regex.Replace(value, "(\\*)""", "$1$1\""")
        ' Trailing backslashes are doubled so that they do not escape the closing quote. For
        ' example, pa"ss\ becomes pa\"ss\ after the first step, then pa\"ss\\ after this one, and
        ' is returned as "pa\"ss\\".
        value = System.Text.RegularExpressions.Regex.Replace(value, "(\\+)$", "$1$1")
        Return """" + value + """"
    End Function

End Module
