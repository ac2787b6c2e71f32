Imports System.Diagnostics
Imports System.IO
Imports Xunit

' Each test starts the built check_intel_rst.exe under mono as Nagios would, against the rstcli.exe
' stand-in, which prints a report that the test writes.
Public Class PluginTests

    ''' <summary>
    ''' Four folders above the test assembly's folder; the paths combined with it below expect that
    ''' folder to hold src and stubs.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' A folder, not the exe, because the plugin appends rstcli.exe to the path it is given, as in
    ''' "/nonexistent\rstcli.exe" further down.
    ''' </summary>
    Private Shared ReadOnly StandIn As String = Path.Combine(Root, "stubs/rstcli/bin/Debug/net48")

    ''' <summary>
    ''' Report text uses LF endings, but rstcli re-emits each line with CR LF because it reads the
    ''' file with ReadAllLines.
    ''' </summary>
    Private Const Controller As String = "--CONTROLLER INFORMATION--" & vbLf & "Name:   SATA" & vbLf
    ''' <summary>
    ''' DegradedVolume_IsCritical swaps the exact text "State:   Normal" (three spaces), so that
    ''' line must keep this spelling.
    ''' </summary>
    Private Const Volume As String = "--VOLUME INFORMATION--" & vbLf & "Name:   Volume0" & vbLf & "Raid Level:   1" & vbLf &
        "Size:   476 GB" & vbLf & "Num Disks:   2" & vbLf & "State:   Normal" & vbLf & "--END DEVICE INFORMATION--" & vbLf

    ''' <summary>
    ''' Builds one device entry, with "Disk" as the default type. The serial is "SN-" plus the id,
    ''' so disk 0-1-0-0 shows as "SNR: SN-0-1-0-0".
    ''' </summary>
    Private Shared Function Disk(id As String, state As String, Optional type As String = "Disk") As String
        Return "ID:   " & id & vbLf & "Type:   " & type & vbLf & "Disk Type:   SATA" & vbLf & "State:   " & state & vbLf &
            "Size:   477 GB" & vbLf & "Serial Number:   SN-" & id & vbLf & "Model:   WDC WD5000" & vbLf
    End Function

    ''' <summary>
    ''' Writes the report to a temp file and runs the plugin under mono with the given arguments.
    ''' RSTCLI_REPORT and RSTCLI_DELAY pass the file and the delay to rstcli, and the exit code and
    ''' both output streams come back.
    ''' </summary>
    Private Shared Function Run(report As String, args As String(), Optional delay As String = "") As (Code As Integer, Out As String, Err As String)
        Dim reportFile As String = Path.GetTempFileName()
        File.WriteAllText(reportFile, report)
        Dim start As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        start.ArgumentList.Add(Path.Combine(Root, "src/bin/Debug/net48/check_intel_rst.exe"))
        For Each a In args
            start.ArgumentList.Add(a)
        Next
        ' Lets mono resolve the Windows-style path with a backslash that the plugin builds.
        start.Environment("MONO_IOMAP") = "all"
        start.Environment("RSTCLI_REPORT") = reportFile
        ' The default empty string makes rstcli skip its sleep, because it ignores a null or empty
        ' delay.
        start.Environment("RSTCLI_DELAY") = delay
        Using p As Process = Process.Start(start)
            ' The stand-in can outlive the plugin and hold its standard error, so that stream is
            ' read only when the plugin has ended and the stand-in with it.
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out As String = p.StandardOutput.ReadToEnd()
            ' Bounds the run at 20 seconds, so a hung plugin fails the test rather than stalling
            ' it.
            Assert.True(p.WaitForExit(20000))
            ' Waits at most 2 more seconds for standard error, and returns "" for Err if it is
            ' still open.
            Return (p.ExitCode, out, If(err.Wait(2000), err.Result, ""))
        End Using
    End Function

    <Fact>
    Public Sub AllNormal_IsOk()
        Dim r = Run(Controller & Volume & Disk("0-0-0-0", "Normal") & Disk("0-1-0-0", "Normal"), {"path=" & StandIn})
        ' Disks come out in reverse order, and Raid Level 1 shows as [RAID1]. Exit code 0 is OK.
        Assert.Equal("RST RAID OK: SATA - Volume: Volume0, [RAID1], 476 GB, (Normal) - Disk: 0-1-0-0, 477 GB, (Normal) - Disk: 0-0-0-0, 477 GB, (Normal)", r.Out.Trim())
        Assert.Equal(0, r.Code)
    End Sub

    <Fact>
    Public Sub FailedDisk_IsCritical_AndANormalDiskAfterItKeepsCritical()
        ' Disks are read back last first, so the Normal disk 0-0-0-0 comes after the failed one.
        Dim r = Run(Controller & Volume & Disk("0-0-0-0", "Normal") & Disk("0-1-0-0", "Failed"), {"path=" & StandIn})
        Assert.StartsWith("RST RAID CRITICAL: SATA - Volume: Volume0", r.Out)
        ' Only the failed disk gets Model and SNR fields. Exit code 2 is CRITICAL.
        Assert.Contains("Disk: 0-1-0-0, 477 GB, (Failed) - Model: WDC WD5000 - SNR: SN-0-1-0-0 - Disk: 0-0-0-0, 477 GB, (Normal)", r.Out)
        Assert.Equal(2, r.Code)
    End Sub

    <Fact>
    Public Sub DegradedVolume_IsCritical()
        ' Replace touches only the volume's state, because disk entries are appended after Volume.
        Dim r = Run(Controller & Volume.Replace("State:   Normal", "State:   Degraded") & Disk("0-0-0-0", "Normal"), {"path=" & StandIn})
        Assert.StartsWith("RST RAID CRITICAL: SATA - Volume: Volume0, [RAID1], 476 GB, (Degraded)", r.Out)
        Assert.Equal(2, r.Code)
    End Sub

    <Fact>
    Public Sub EntriesThatAreNotDisks_AreLeftOut()
        ' A failed entry of type Port would turn the result critical if it were counted, so exit
        ' code 0 shows it is skipped.
        Dim r = Run(Controller & Volume & Disk("0-0-0-0", "Normal") & Disk("0-2-0-0", "Failed", "Port"), {"path=" & StandIn})
        Assert.DoesNotContain("0-2-0-0", r.Out)
        Assert.Equal(0, r.Code)
    End Sub

    <Fact>
    Public Sub Args_AreHandedToRstcli()
        ' args=-V replaces the default "-I -c", so rstcli writes to standard error, prints no
        ' report and the plugin exits 3.
        Dim r = Run(Controller & Volume & Disk("0-0-0-0", "Normal"), {"path=" & StandIn, "args=-V"})
        Assert.Contains("rstcli: unsupported arguments: -V", r.Err)
        Assert.StartsWith("UNKNOWN: Internal Plugin Error.", r.Out)
        Assert.Equal(3, r.Code)
    End Sub

    <Fact>
    Public Sub Timeout_EndsARunThatRstcliDoesNotAnswer()
        ' rstcli sleeps 5 seconds against a 1-second plugin timeout.
        Dim r = Run(Controller & Volume & Disk("0-0-0-0", "Normal"), {"path=" & StandIn, "timeout=1"}, "5")
        Assert.Equal("UNKNOWN: Plugin terminated. Timeout achieve (1 sec)", r.Out.Trim())
        Assert.Equal(3, r.Code)
    End Sub

    <Fact>
    Public Sub Debug_PrintsSettingsAndTheRawReport()
        Dim r = Run(Controller & Volume & Disk("0-0-0-0", "Normal"), {"path=" & StandIn, "debug"})
        ' CR characters are dropped so the check holds whether lines end in LF or CR LF.
        Assert.StartsWith("Path: " & StandIn & vbLf & "Args: -I -c" & vbLf & "Timeout: 15", r.Out.Replace(vbCr, ""))
        Assert.Contains("Serial Number:   SN-0-0-0-0", r.Out)
        Assert.Contains("RST RAID OK: SATA", r.Out)
        Assert.Equal(0, r.Code)
    End Sub

    <Theory>
    <InlineData("version", "check_intel_rst - 1.2")>
    <InlineData("help", "debug    - Print details")>
    <InlineData("usage", "check_intel_rst path=<Path to rstcli.exe>")>
    <InlineData("timeout=5", "check_intel_rst path=<Path to rstcli.exe>")>
    Public Sub InfoTexts_AndMissingPath_ExitUnknown(arg As String, text As String)
        ' The report is empty because none of these runs a check; timeout=5 with no path prints
        ' the usage text.
        Dim r = Run("", {arg})
        Assert.Contains(text, r.Out)
        Assert.Equal(3, r.Code)
    End Sub

    <Theory>
    <InlineData("path=/nonexistent", "UNKNOWN: File not found (/nonexistent\rstcli.exe)", "")>
    <InlineData("path", "UNKNOWN: Internal Plugin Error.", "")>
    <InlineData("path={0}", "UNKNOWN: Internal Plugin Error.", "nothing here" & vbLf)>
    <InlineData("path={0}", "UNKNOWN: No volume or disk found. SATA", Controller)>
    Public Sub ErrorPaths_AreUnknown(arg As String, status As String, report As String)
        ' "{0}" becomes the rstcli folder; arguments without it pass through unchanged.
        Dim r = Run(report, {String.Format(arg, StandIn)})
        Assert.StartsWith(status, r.Out)
        Assert.Equal(3, r.Code)
    End Sub

End Class
