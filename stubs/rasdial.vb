'Stand-in for Windows' rasdial.exe, the RAS dialer that dials a VPN server; it dials nothing.
'It says what it was asked to do and appends its arguments as one line to rasdial.log in the
'current folder, so that a run can see what secVPN handed on.
Module Rasdial
    Sub Main(ByVal args As String())
        If args(1) = "/DISCONNECT" Then
            Console.WriteLine("Disconnected " + args(0) + ".")
        Else
            Console.WriteLine("Connected " + args(0) + " as " + args(1) + ".")
        End If
        IO.File.AppendAllText("rasdial.log", String.Join(" ", args) + vbNewLine)
    End Sub
End Module
