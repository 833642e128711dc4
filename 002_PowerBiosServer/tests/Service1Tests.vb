''' <summary>
''' Each test except the last starts the service through ServiceHostRun and waits for it to report
''' Running. It then sends numeric custom commands or appends hotkey codes to the device folder, and
''' waits for expected messages in the PowerBiosServerLog or OutLog event logs. Disposing the run
''' kills the host, so every test begins with empty logs. Command 128 must come first, because query
''' commands sent without it are expected to fail. The last test instead runs installutil on the
''' built executable.
''' </summary>
Public Class Service1Tests

    <Fact>
    Public Sub StartsRunningWithBothLogsAndAnEmptyOutLog()
        Using service As New ServiceHostRun()
            Assert.True(EventLog.Exists("PowerBiosServerLog"))
            Assert.True(EventLog.Exists("OutLog"))
            Assert.Empty(service.Messages("OutLog"))
        End Using
    End Sub

    <Fact>
    Public Sub CommandsBeforeTheWatchStartsFail()
        Using service As New ServiceHostRun()
            ' With no prior 128, command 130 must yield the failure entry instead of a reply.
            service.Expect("OutLog", {"Query WMI fail"}, 130)
        End Using
    End Sub

    <Fact>
    Public Sub WatchStartsOnceAndPassesEveryHotkeyOn()
        Using service As New ServiceHostRun()
            service.Expect("PowerBiosServerLog", {"Start"}, 128, 128)
            service.Press(253)
            service.Press(244)
            service.Expect("OutLog", {"Arg001^253", "Arg001^244"})
            Assert.Equal(1, service.Messages("PowerBiosServerLog").Count)
        End Using
    End Sub

    <Fact>
    Public Sub SwitchesAreReadBackAndAbsentDevicesRefuse()
        Using service As New ServiceHostRun()
            File.WriteAllText(Path.Combine(service.Folder, "device", "present"), "0x96")
            service.Expect("PowerBiosServerLog", {"Start"}, 128)
            service.Expect("OutLog", {"Arg002^1", "Arg012^1", "Arg005^130", "Arg006^150", "Arg010^0"}, 130, 140, 133, 134, 138)
            service.Expect("OutLog", {"Arg003^1", "Arg005^128"}, 131, 133)
        End Using
    End Sub

    <Fact>
    Public Sub GSensorTakesTheValueThePanelLogged()
        Using service As New ServiceHostRun()
            service.Expect("PowerBiosServerLog", {"Start"}, 128)
            service.Expect("OutLog", {"Arg018^1", "Arg080^100"}, 146, 208)
            Dim panel As New EventLog("PowerBiosServerLog") With {.Source = "PowerBiosServerSource"}
            ' Before this entry, 146 answered Arg018^1; after it, the same command must answer
            ' Arg018^8.
            panel.WriteEntry("4")
            ' The service sees the entry through its EntryWritten event, a moment later.
            Threading.Thread.Sleep(2000)
            service.Expect("OutLog", {"Arg032^1", "Arg018^8"}, 160, 146)
        End Using
    End Sub

    <Fact>
    Public Sub InstallUtilRunsProjectInstaller()
        Dim install As Process = Process.Start(New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe PowerBiosServer.exe") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output As String = install.StandardOutput.ReadToEnd()
        install.WaitForExit()
        ' The install counts as passing only if it exits with 0 and its output names OnCommitted.
        Assert.Equal(0, install.ExitCode)
        Assert.Contains("OnCommitted", output)
    End Sub
End Class
