' Runs an external storage command-line tool, parses its text report into controllers, volumes and
' physical disks, and turns that into one status line and a process exit code for a monitoring
' plugin. Main reads ARG=VALUE arguments, starts the timeout timer, gets the tool's output from
' callRstCli, and walks it with section flags that route each field to one of three stacks.
' Popping the stacks builds the message, and each volume or disk state feeds ReturnCode, which
' only ever rises. Every exit, including timeout, help and errors, goes through ExitToNagios,
' which ends the process.
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Timers

Module check_intel_rst

    Const AUTHOR As String = "Contoso Software"
    Const EMAIL As String = "bugs@vendor.example"
    Const PROGRAMNAME As String = "check_intel_rst"
    Const VERSION As String = "1.2"

    ''' <summary>
    ''' Exit codes follow the plugin convention and their order matters: ReturnCode keeps the
    ''' highest value set, so OK 0 &lt; WARNING 1 &lt; CRITICAL 2 &lt; UNKNOWN 3 decides which state
    ''' wins.
    ''' </summary>
    Const WARNING As Integer = 1
    Const CRITICAL As Integer = 2
    Const UNKNOWN As Integer = 3

    Const OK As Integer = 0
    ''' <summary>
    ''' Starts at -1, below OK, so Main can tell "no volume or disk was evaluated" apart from a real
    ''' OK.
    ''' </summary>
    Private _returnCode As Integer = -1
    ''' <summary>
    ''' The setter ignores any value not above the current one. For example, setting OK (0), then
    ''' CRITICAL (2), then OK again leaves 2, so one failed item keeps the whole result CRITICAL.
    ''' </summary>
    Private Property ReturnCode As Integer
        Get
            Return _returnCode
        End Get
        Set(ByVal value As Integer)
            If value > _returnCode Then
                _returnCode = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The sentinel "notSet" is what Main checks to decide that the required path argument was
    ''' never given.
    ''' </summary>
    Private path As String = "notSet"
    ''' <summary>
    ''' Passed to the tool unchanged as one argument string unless an args= argument replaces it.
    ''' </summary>
    Private cmdArgs As String = "-I -c"
    Private debug As Boolean = False
    Private timeout As Integer = 15

    ''' <summary>
    ''' Elapsed is handled by pluginTimedout; this timer raises it on a thread-pool thread, so the
    ''' timeout can end the process while Main is still blocked reading the tool's output.
    ''' </summary>
    Private WithEvents timer As New Timers.Timer()

    Public Sub Main(args As String())

        Try
            ' Arguments match by case-insensitive prefix, and values are the piece after the first
            ' "=". An argument such as "path" with no "=" makes Split return one element, and
            ' indexing (1) throws, which the catch reports as UNKNOWN. version, usage and help
            ' exit at once, so any later arguments are not read.
            For Each s In args
                If s.ToLower.StartsWith("path") Then
                    path = s.Split("=")(1)
                End If
                If s.ToLower.StartsWith("args") Then
                    cmdArgs = s.Split("=")(1)
                End If

                If s.ToLower.StartsWith("debug") Then
                    debug = True
                End If
                If s.ToLower.StartsWith("version") Then
                    PrintVersion()
                End If
                If s.ToLower.StartsWith("usage") Then
                    PrintUsage()
                End If
                If s.ToLower.StartsWith("help") Then
                    PrintHelp()
                End If
                If s.ToLower.StartsWith("timeout=") Then
                    ' A non-numeric timeout makes CInt throw, which is reported as UNKNOWN through
                    ' the catch below.
                    timeout = CInt(s.Split("=")(1))
                End If
            Next

            If path = "notSet" Then
                PrintUsage()
                ExitToNagios(UNKNOWN, "Arguments not set correctly or missing. Please use ARG=VALUE")
            End If

            If debug Then
                Console.WriteLine("Path: " & path)
                Console.WriteLine("Args: " & cmdArgs)
                Console.WriteLine("Timeout: " & timeout)
            End If

            ' Seconds to milliseconds: the default 15 becomes 15000. The timer starts here, so the
            ' limit covers running the tool and parsing its output.
            timer.Interval = timeout * 1000
            timer.Enabled = True

            Dim result As String = callRstCli(path, cmdArgs)
            If debug Then
                Console.Write(vbCrLf & result & vbCrLf)

            End If

            ' Splitting on CR alone leaves a leading LF on each following line, which is why each
            ' piece is trimmed before use. Tab-separated parts of a line are then tested one by
            ' one.
            Dim resultS() As String = result.Split(vbCr)

            Dim controllers As New Stack(Of Controller)
            Dim controllerFound As Boolean = False

            Dim logDrives As New Stack(Of LogDrive)
            Dim deviceInfoFound As Boolean = False

            Dim physicalDisks As New Stack(Of PhyDisk)

            Dim physicFound As Boolean = False
            ' A small state machine: a section header sets which of the three flags is true and
            ' clears the others. The same "Name:", "State:" or "Size:" field then goes to a
            ' controller, a volume or a disk, depending on the active flag. Array information
            ' clears all flags, so its fields are skipped.
            For Each s As String In resultS
                s = s.Trim
                Dim lines() As String = s.Split(vbTab)

                For Each line As String In lines
                    If Regex.IsMatch(line, "--CONTROLLER INFORMATION--") Then
                        controllerFound = True
                        deviceInfoFound = False
                        physicFound = False
                    ElseIf Regex.IsMatch(line, "^Name:") And controllerFound Then
                        controllers.Push(New Controller)
                        controllers.Peek.Name = line.Split(":")(1).Trim

                    ElseIf Regex.IsMatch(line, "--ARRAY INFORMATION--") Then
                        controllerFound = False
                        deviceInfoFound = False
                        physicFound = False
                    ElseIf Regex.IsMatch(line, "--VOLUME INFORMATION--") Then
                        controllerFound = False
                        deviceInfoFound = True
                        physicFound = False
                    ElseIf Regex.IsMatch(line, "^Name:") And deviceInfoFound Then
                        logDrives.Push(New LogDrive)
                        logDrives.Peek.Name = line.Split(":")(1).Trim
                    ElseIf Regex.IsMatch(line, "^Raid Level:") And deviceInfoFound Then
                        ' Peek needs a record pushed by an earlier "Name:" in the same section.
                        ' Without one, the empty stack throws and the run ends as UNKNOWN.
                        logDrives.Peek.RAID_Level = line.Split(":")(1).Trim
                    ElseIf Regex.IsMatch(line, "^Size:") And deviceInfoFound Then
                        logDrives.Peek.Size = line.Split(":")(1).Trim
                    ElseIf Regex.IsMatch(line, "^Num Disks:") And deviceInfoFound Then
                        ' CInt throws on a non-numeric disk count, which also ends as UNKNOWN.
                        logDrives.Peek.NumDisks = CInt(line.Split(":")(1).Trim)
                    ElseIf Regex.IsMatch(line, "^State:") And deviceInfoFound Then
                        logDrives.Peek.State = line.Split(":")(1).Trim

                    ElseIf Regex.IsMatch(line, "--END DEVICE INFORMATION--") Then
                        controllerFound = False
                        deviceInfoFound = False

                        physicFound = True

                    ElseIf Regex.IsMatch(line, "^ID:") And physicFound Then
                        physicalDisks.Push(New PhyDisk)
                        physicalDisks.Peek.ID = line.Split(":")(1).Trim

                    ElseIf Regex.IsMatch(line, "^Type:") And physicFound Then
                        physicalDisks.Peek.Type = line.Split(":")(1).Trim
                    ElseIf Regex.IsMatch(line, "^Disk Type:") And physicFound Then
                        physicalDisks.Peek.DiskType = line.Split(":")(1).Trim
                    ElseIf Regex.IsMatch(line, "^State:") And physicFound Then
                        physicalDisks.Peek.State = line.Split(":")(1).Trim
                    ElseIf Regex.IsMatch(line, "^Size:") And physicFound Then
                        physicalDisks.Peek.Size = line.Split(":")(1).Trim
                    ElseIf Regex.IsMatch(line, "^Serial Number:") And physicFound Then
                        physicalDisks.Peek.SerialNumber = line.Split(":")(1).Trim
                    ElseIf Regex.IsMatch(line, "^Model:") And physicFound Then
                        physicalDisks.Peek.Model = line.Split(":")(1).Trim
                    End If

                Next
            Next



            ' Stacks pop the last-parsed item first, so controllers, volumes and disks each appear
            ' in reverse order of the tool's report. Every entry ends with " - ".
            Dim output As String = ""
            Dim c As Controller = Nothing
            Do Until controllers.Count = 0
                c = controllers.Pop
                output &= c.Name & " - "
            Loop

            Dim drive As LogDrive = Nothing
            Do Until logDrives.Count = 0
                drive = logDrives.Pop
                output &= "Volume: " & drive.Name & ", [RAID" & drive.RAID_Level & "], " & drive.Size & ", (" & drive.State & ") - "

                ' Only the exact, case-sensitive text "Normal" counts as healthy. Any other state,
                ' including the "notSet" default when a volume had no State: line, makes the
                ' result CRITICAL.
                If drive.State.Equals("Normal") Then
                    ReturnCode = OK
                Else
                    ReturnCode = CRITICAL
                End If
            Loop

            Dim physic As PhyDisk = Nothing
            Do Until physicalDisks.Count = 0
                physic = physicalDisks.Pop
                ' Only records whose Type is "Disk" are reported or affect the status. Type
                ' defaults to Nothing, so a disk record without a Type: line makes Equals throw,
                ' and the run ends as UNKNOWN.
                If Not physic.Type.Equals("Disk") Then
                    Continue Do
                End If

                If physic.State.Equals("Normal") Then
                    output &= "Disk: " & physic.ID & ", " & physic.Size & ", (" & physic.State & ") - "
                    ReturnCode = OK
                Else
                    ' A disk that is not Normal also lists its model and serial number, so the
                    ' failed drive can be identified.
                    output &= "Disk: " & physic.ID & ", " & physic.Size & ", (" & physic.State & ") - Model: " & physic.Model & " - SNR: " & physic.SerialNumber & " - "
                    ReturnCode = CRITICAL
                End If

            Loop

            ' Drops the trailing " - " left by the last entry. If nothing was parsed the output is
            ' empty, Substring gets length -3 and throws, and the catch reports UNKNOWN. With no
            ' volume and no disk read, no state was set and the code is still -1: that is UNKNOWN.
            If ReturnCode = -1 Then
                ExitToNagios(UNKNOWN, "UNKNOWN: No volume or disk found. " & output.Substring(0, output.Length - 3))
            End If
            ' This line is reached only when at least one volume or disk set a state. For example,
            ' one Normal volume (0) and one failed disk (2) give CRITICAL here.
            ExitToNagios(ReturnCode, output.Substring(0, output.Length - 3))

        Catch ex As Exception
            ' Any exception from parsing or output building ends here as UNKNOWN with its message.
            ' The stack trace is printed only in debug mode.
            If debug Then
                Console.WriteLine("Exception" & ex.StackTrace)
            End If
            ExitToNagios(UNKNOWN, "UNKNOWN: Internal Plugin Error. " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the tool's complete standard output as one string. Any failure exits the process as
    ''' UNKNOWN, so callers never receive the Nothing from the catch.
    ''' </summary>
    Function callRstCli(ByVal path As String, ByVal cmdArgs As String) As String
        Try
            ' The check is case-sensitive. A folder such as "C:\Tools" becomes
            ' "C:\Tools\rstcli.exe", while a path already ending in that name is used unchanged.
            If Not path.EndsWith("\rstcli.exe") Then
                path &= "\rstcli.exe"
            End If

            If Not File.Exists(path) Then
                ExitToNagios(check_intel_rst.UNKNOWN, "UNKNOWN: File not found (" & path & ")")
            End If

            Dim startInfo As New ProcessStartInfo(path, cmdArgs)
            ' Output can only be redirected when the shell is not used, and no window or error
            ' dialog appears in an unattended check.
            startInfo.UseShellExecute = False
            startInfo.ErrorDialog = False
            startInfo.CreateNoWindow = True
            startInfo.RedirectStandardOutput = True

            Dim pr As Diagnostics.Process = Diagnostics.Process.Start(startInfo)
            Dim sr As IO.StreamReader = pr.StandardOutput
            ' ReadToEnd blocks until the tool closes its output. Only the timer started in Main
            ' bounds this wait.
            Dim result As String = sr.ReadToEnd()
            sr.Close()

            Return result

        Catch ex As Exception
            If debug Then
                Console.WriteLine(ex.StackTrace)
            End If

            ExitToNagios(check_intel_rst.UNKNOWN, "UNKNOWN: Error calling rstcli.exe " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Disables the timer first, so an Elapsed event cannot start a second exit while this one
    ''' prints. OK, WARNING and CRITICAL get a status prefix. UNKNOWN messages are printed as given,
    ''' so callers include "UNKNOWN:" themselves. Any other code prints nothing. Environment.Exit
    ''' then ends the process with returnCode as its exit code.
    ''' </summary>
    Sub ExitToNagios(ByVal returnCode As Integer, ByVal message As String)
        timer.Enabled = False

        If (returnCode = OK) Then
            Console.WriteLine("RST RAID OK: " & message & vbCrLf)
        ElseIf (returnCode = WARNING) Then
            Console.WriteLine("RST RAID WARNING: " & message & vbCrLf)
        ElseIf (returnCode = CRITICAL) Then
            Console.WriteLine("RST RAID CRITICAL: " & message & vbCrLf)
        ElseIf (returnCode = UNKNOWN) Then
            Console.WriteLine(message & vbCrLf)
        End If
        Environment.Exit(returnCode)
    End Sub

    ''' <summary>
    ''' Runs on the timer's thread and ends the whole process as UNKNOWN, whatever Main is doing at
    ''' that moment.
    ''' </summary>
    Sub pluginTimedout(ByVal sender As Object, ByVal e As System.EventArgs) Handles timer.Elapsed
        ExitToNagios(UNKNOWN, "UNKNOWN: Plugin terminated. Timeout achieve (" & timeout & " sec)")
    End Sub

    ''' <summary>
    ''' Prints the argument list, then exits as UNKNOWN with an empty message, so asking for help
    ''' always ends the run with status 3.
    ''' </summary>
    Sub PrintHelp()

        Console.WriteLine()
        Console.WriteLine("check_intel_rst - " & VERSION)
        Console.WriteLine("Copyright (C) 2016 " & AUTHOR)
        Console.WriteLine("Report Bugs to:" & EMAIL)

        Console.WriteLine()
        Console.WriteLine("check_intel_rst plugin for Nagios. Monitors integrity of a INTEL Rapid Storage Technology with rstcli.exe")
        Console.WriteLine()

        Console.WriteLine("Usage:")
        Console.WriteLine("     path     - Full path to rstcli.exe (required)")
        Console.WriteLine("     args     - Arguments for rstcli.exe (default = '-I -c')")
        Console.WriteLine("     timeout  - Seconds before the plugin times out (default = 15)")
        Console.WriteLine("     version  - Plugin version")
        Console.WriteLine("     help     - Show this text")
        Console.WriteLine("     debug    - Print details. NOT for use with nagios")

        ExitToNagios(UNKNOWN, Nothing)
    End Sub

    ''' <summary>
    ''' Shows the one required argument and exits as UNKNOWN. Main also calls this when path was not
    ''' supplied, so the later ExitToNagios in that branch is never reached.
    ''' </summary>
    Sub PrintUsage()
        Console.WriteLine()
        Console.WriteLine(PROGRAMNAME & " path=<Path to rstcli.exe>" & vbCrLf)
        Console.WriteLine("Copyright (C) 2016 " & AUTHOR)
        Console.WriteLine("Report Bugs to:" & EMAIL)

        ExitToNagios(UNKNOWN, Nothing)
    End Sub

    ''' <summary>
    ''' Prints the version banner and exits as UNKNOWN, so no check runs after it.
    ''' </summary>
    Sub PrintVersion()
        Console.WriteLine()
        Console.WriteLine("check_intel_rst - " & VERSION)
        Console.WriteLine("Copyright (C) 2016 " & AUTHOR)
        Console.WriteLine("Report Bugs to:" & EMAIL)

        ExitToNagios(UNKNOWN, Nothing)
    End Sub

End Module

''' <summary>
''' One controller, built from a "Name:" line in the controller section. Only its name is used in
''' the output.
''' </summary>
Class Controller
    Private _name As String = "notSet"
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
End Class

''' <summary>
''' One volume from the volume section. String fields default to "notSet", so a missing field prints
''' as "notSet", and a missing State makes the volume count as CRITICAL.
''' </summary>
Class LogDrive
    Private _name As String = "notSet"
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
    Private _RAID_Level As String = "notSet"
    Public Property RAID_Level As String
        Get
            Return _RAID_Level
        End Get
        Set(ByVal value As String)
            _RAID_Level = value
        End Set
    End Property
    Private _size As String = "notSet"
    Public Property Size As String
        Get
            Return _size
        End Get
        Set(ByVal value As String)
            _size = value
        End Set
    End Property
    Private _numDisks As Integer = 0
    Public Property NumDisks As Integer
        Get
            Return _numDisks
        End Get
        Set(ByVal value As Integer)
            _numDisks = value
        End Set
    End Property
    Private _state As String = "notSet"
    Public Property State As String
        Get
            Return _state
        End Get
        Set(ByVal value As String)
            _state = value
        End Set
    End Property
End Class

''' <summary>
''' One physical disk, started by an "ID:" line after the end-of-device marker. Unlike LogDrive, its
''' fields default to Nothing, so any field the report does not supply stays Nothing.
''' </summary>
Class PhyDisk
    Private _id As String
    Public Property ID As String
        Get
            Return _id
        End Get
        Set(ByVal value As String)
            _id = value
        End Set
    End Property
    Private _type As String
    Public Property Type As String
        Get
            Return _type
        End Get
        Set(ByVal value As String)
            _type = value
        End Set
    End Property
    Private _diskType As String
    Public Property DiskType As String
        Get
            Return _diskType
        End Get
        Set(ByVal value As String)
            _diskType = value
        End Set
    End Property
    Private _state As String
    Public Property State As String
        Get
            Return _state
        End Get
        Set(ByVal value As String)
            _state = value
        End Set
    End Property
    Private _size As String
    Public Property Size As String
        Get
            Return _size
        End Get
        Set(ByVal value As String)
            _size = value
        End Set
    End Property
    Private _model As String
    Public Property Model As String
        Get
            Return _model
        End Get
        Set(ByVal value As String)
            _model = value
        End Set
    End Property
    Private _serial As String
    Public Property SerialNumber As String
        Get
            Return _serial
        End Get
        Set(ByVal value As String)
            _serial = value
        End Set
    End Property

End Class
