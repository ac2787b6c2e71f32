' Stand-in for rstcli.exe, the command-line tool of Intel's RAID controller, a device that this
' machine lacks. It prints the device's report from the text file named by RSTCLI_REPORT, line by
' line with CR LF endings. RSTCLI_DELAY makes it wait that many seconds first, as a device that
' does not answer. Asked for anything but information (-I), it writes its arguments to standard
' error and prints no report.
Module rstcli

    Function Main(args As String()) As Integer
        If Not args.Contains("-I") Then
            Console.Error.WriteLine("rstcli: unsupported arguments: " & String.Join(" ", args))
            Return 1
        End If

        Dim delay As String = Environment.GetEnvironmentVariable("RSTCLI_DELAY")
        If Not String.IsNullOrEmpty(delay) Then
            Threading.Thread.Sleep(CInt(delay) * 1000)
        End If

        For Each line In IO.File.ReadAllLines(Environment.GetEnvironmentVariable("RSTCLI_REPORT"))
            Console.Write(line & vbCrLf)
        Next
        Return 0
    End Function

End Module
