''' <summary>
''' Runs PowerBiosServer in the service host, as ./start.sh service does, on fresh event-log,
''' service-control and device folders, and talks to it from this process.
''' </summary>
Public Class ServiceHostRun
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "PowerBiosServer.Tests", Guid.NewGuid().ToString())
    Public ReadOnly Controller As New ServiceController With {.ServiceName = "PowerBiosServer"}
    Private ReadOnly host As Process

    Public Sub New()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + Path.Combine(Folder, "eventlog"))
        Environment.SetEnvironmentVariable("SERVICE_CONTROL", Path.Combine(Folder, "servicecontrol"))
        Environment.SetEnvironmentVariable("GARNELIA_DEVICE", Path.Combine(Folder, "device"))
        Directory.CreateDirectory(Path.Combine(Folder, "device"))
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        host = Process.Start(New ProcessStartInfo("mono", "ServiceHost.exe PowerBiosServer.exe") With {.WorkingDirectory = here, .UseShellExecute = False})
        Dim started As DateTime = DateTime.Now
        Do While Controller.Status <> ServiceControllerStatus.Running
            Assert.True(DateTime.Now - started < TimeSpan.FromSeconds(20), "the service did not start")
            Threading.Thread.Sleep(100)
            Controller.Refresh()
        Loop
    End Sub

    Public Sub Press(ByVal hotkey As Integer)
        File.AppendAllText(Path.Combine(Folder, "device", "hotkeys"), hotkey & vbLf)
    End Sub

    ''' <summary>Sends the commands and waits until the log holds the expected entries.</summary>
    Public Sub Expect(ByVal log As String, ByVal expected As String(), ParamArray commands As Integer())
        For Each command As Integer In commands
            Controller.ExecuteCommand(command)
        Next
        Dim started As DateTime = DateTime.Now
        Do Until expected.All(Function(entry) Messages(log).Contains(entry)) OrElse DateTime.Now - started > TimeSpan.FromSeconds(10)
            Threading.Thread.Sleep(100)
        Loop
        Assert.Empty(expected.Except(Messages(log)))
    End Sub

    Public Function Messages(ByVal log As String) As List(Of String)
        ' Mono's local log reads each entry from its own file: one still being written reads as
        ' empty and throws, so read again.
        Do
            Try
                Return New EventLog(log).Entries.Cast(Of EventLogEntry)().Select(Function(entry) entry.Message).ToList()
            Catch ex As NullReferenceException
                Threading.Thread.Sleep(50)
            End Try
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        host.Kill()
        host.WaitForExit()
    End Sub
End Class
