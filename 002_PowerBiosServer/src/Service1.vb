Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Management


Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.OutLog = New System.Diagnostics.EventLog
        Me.InLog = New System.Diagnostics.EventLog
        DirectCast(Me.OutLog, System.ComponentModel.ISupportInitialize).BeginInit()
        DirectCast(Me.InLog, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'InLog
        '
        Me.InLog.Log = "PowerBiosServerLog"
        Me.InLog.Source = "PowerBiosServerSource"
        '
        'Service1
        '
        Me.CanHandlePowerEvent = True
        Me.CanHandleSessionChangeEvent = True
        Me.CanPauseAndContinue = True
        Me.CanShutdown = True
        Me.CanStop = False
        Me.ServiceName = "PowerBiosServer"
        DirectCast(Me.OutLog, System.ComponentModel.ISupportInitialize).EndInit()
        DirectCast(Me.InLog, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    Public WithEvents OutLog As System.Diagnostics.EventLog
    Public WithEvents InLog As System.Diagnostics.EventLog
    Private Getevdata As WbemScripting.SWbemObject
    Private method As WbemScripting.SWbemMethod
    Private inParam As WbemScripting.SWbemObject
    Private data As String

    Dim query As New System.Management.EventQuery
    Dim NewScope As ManagementScope = New ManagementScope("root/wmi")
    Dim watcher As New System.Management.ManagementEventWatcher
    Dim StartWMI As Boolean

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Protected Overloads Overrides Sub OnStart(ByVal args() As String)

    End Sub

    Protected Overloads Overrides Sub OnStop()
    End Sub

    ' 128 starts the hotkey watch; every other code goes to the GARNELIA device, and its reply is
    ' logged for the panel as "Arg" + (code - 128) + "^" + Data, e.g. 130 -> "Arg002^1".
    Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
        If command = 128 Then
            WatchWMI()
            Return
        End If
        Try
            method = GarneliaOBJ.Methods_.Item("SetCommand")
            inParam = method.InParameters.SpawnInstance_()
            inParam.Properties_.Item("Command").Value = command
            ' 160 sets the G-sensor to the value the panel wrote to PowerBiosServerLog.
            If command = 160 Then
                inParam.Properties_.Item("Data").Value = data
            End If
            Dim reply As WbemScripting.SWbemObject = GarneliaOBJ.ExecMethod_("SetCommand", inParam)
            Me.OutLog.WriteEntry("Arg" + Format(command - 128, "000") + "^" + reply.Properties_.Item("Data").Value())
        Catch ex As Exception
            Me.OutLog.WriteEntry("Query WMI fail")
        End Try
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Me.AutoLog = True
        Try
            ' The source is created only when the log itself is missing. Creation errors are
            ' swallowed so construction continues.
            If EventLog.Exists("PowerBiosServerLog") = False Then
                EventLog.CreateEventSource("PowerBiosServerSource", "PowerBiosServerLog")
            End If
            If EventLog.SourceExists("PowerBIOSServer_Out") = False Then
                EventLog.CreateEventSource("PowerBIOSServer_Out", "OutLog")
            End If
        Catch
        End Try
        Me.OutLog.Source = "PowerBIOSServer_Out"
        Me.OutLog.Log = "OutLog"
        Me.InLog.Source = "PowerBiosServerSource"
        Me.InLog.Log = "PowerBiosServerLog"
        Try
            ' Both logs are cleared on every construction, and StartWMI False lets the next
            ' WatchWMI subscribe.
            Me.OutLog.Clear()
            Me.OutLog.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 0)
            Me.InLog.Clear()
            Me.InLog.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 0)

            StartWMI = False

        Catch
    
        End Try
    End Sub

    Private Sub HandleEvent(ByVal sender As Object, ByVal e As System.Management.EventArrivedEventArgs)

        ' This runs on the watcher's thread and needs GarneliaOBJ bound by WatchWMI first.
        Getevdata = GarneliaOBJ.ExecMethod_("GetEvent")
        value = Getevdata.Properties_.Item("Data").Value()

        ' The prefix tags the payload for the companion program. For example, Data "05" is logged
        ' as "Arg001^05".
        value = "Arg001" + "^" + value

        Me.OutLog.WriteEntry(value)
    End Sub

    Private Sub InLog_EntryWritten(ByVal sender As Object, ByVal e As System.Diagnostics.EntryWrittenEventArgs) Handles InLog.EntryWritten
        data = e.Entry.Message
    End Sub

    Private Sub WatchWMI()
        Try

            ' Only the first call that gets through subscribes, whatever the log already holds.
            ' Later calls go straight to setting StartWMI.
            If StartWMI = False Then

                GetWmi = GetObject("winmgmts:root/wmi")
                AcpiFunction = GetWmi.InstancesOf("GARNELIA_GET")

                ' Only the last instance's RelPath is kept, so with several instances the last one
                ' enumerated is used.
                For Each GarneliaOBJ In AcpiFunction
                    TempPath = GarneliaOBJ.Path_.RelPath
                Next

                GarneliaOBJ = GetWmi.Get(TempPath)
                query.QueryString = "select * from GARNELIA_EVENT"
                watcher = New Management.ManagementEventWatcher(NewScope, query)

                ' The handler is attached before Start so an event arriving right after
                ' subscription is not missed.
                AddHandler watcher.EventArrived, New Management.EventArrivedEventHandler(AddressOf HandleEvent)

                Me.InLog.WriteEntry("Start")
                Me.InLog.EnableRaisingEvents = True
                watcher.Start()

            End If
            StartWMI = True
        Catch ex As Exception
            Me.OutLog.WriteEntry("Query WMI fail")
            StartWMI = False
        End Try
    End Sub

End Class
