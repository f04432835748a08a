' Runs as a Windows service that checks once per timer tick whether the RSDBService1 service is
' registered and what state it is in. A stopped service is started, and a running one is stopped
' once a day during the 3 o'clock hour. The one-shot timer is re-armed only after each check,
' using whatever interval StartService last chose. When SQL Express is registered, it must be
' running before any start is tried.
Imports System.ServiceProcess
Imports System.Timers
Imports Microsoft.Win32

Public Class Service1
    ''' <summary>
    ''' This controller is reused across ticks and gets its service name again on each check.
    ''' </summary>
    Private dataService As New ServiceController
    Private sqlService As ServiceController
    Private lastStopDate As DateTime
    ''' <summary>
    ''' Counts ticks since the last successful start. It begins at 1, so the first tick makes it 2
    ''' and allows an immediate start.
    ''' </summary>
    Private timerEvents As Integer = 1
    Private timerInterval As Integer = 60000
    Private EventLog1 As System.Diagnostics.EventLog
    Private sqlExpressInstalled As Boolean = False

    Public Sub New()
        MyBase.New()
        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' A missing DisplayName value means SQL Express is not registered, so StartService skips
        ' its dependency check.
        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\MSSQL$SQLExpress", "DisplayName", Nothing) Is Nothing Then
            sqlExpressInstalled = False
        Else
            sqlExpressInstalled = True
            sqlService = New ServiceController
            sqlService.ServiceName = "MSSQL$SQLExpress"
        End If

        EventLog1 = New System.Diagnostics.EventLog()
        EventLog1.Source = "RSWatcher"
        lastStopDate = Date.Parse("1/1/2008")
        Timer1.Interval = 60000
        ' The timer fires once and is re-armed only at the end of Timer1_Elapsed, so checks never
        ' overlap.
        Timer1.AutoReset = False
        Timer1.Enabled = True
    End Sub

    Protected Overrides Sub OnStop()
    End Sub

    Private Sub RSDataStatus()
        Try
            ' If the service is not registered, nothing is checked or started.
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\RSDBService1", "DisplayName", Nothing) Is Nothing Then
                Exit Sub
            End If
        Catch ex As Exception
            EventLog1.WriteEntry(ex.ToString)
            Exit Sub
        End Try

        Try
            dataService.ServiceName = "RSDBService1"
            dataService.Refresh()

            Select Case dataService.Status
                Case ServiceControllerStatus.Running
                    CheckStopTime()

                Case ServiceControllerStatus.Stopped
                    StartService()

                ' Pending states are left alone until the next tick.
                Case ServiceControllerStatus.StartPending
                Case ServiceControllerStatus.StopPending

            End Select
        Catch ex As Exception
            EventLog1.WriteEntry(ex.ToString)
        End Try
    End Sub
    Private Sub Timer1_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        Try
            timerEvents += 1
            RSDataStatus()
            Timer1.Interval = timerInterval
            Timer1.Enabled = True
        Catch ex As Exception

        End Try

    End Sub
    Private Sub CheckStopTime()
        Try
            ' Comparing date parts makes the daily stop happen at most once per calendar day.
            If Date.Compare(lastStopDate.Date, Date.Today) = 0 Then
                Exit Sub
            End If
            If Date.Now.Hour = 3 Then
                dataService.Stop()
                dataService.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
                lastStopDate = Date.Now
                EventLog1.WriteEntry("Recruit Studio Data Service Scheduled Stop")
            End If
        Catch ex As Exception
            EventLog1.WriteEntry("CheckStopTime " & ex.ToString)
        End Try
    End Sub

    Private Sub StartService()
        Try
            If sqlExpressInstalled Then
                sqlService.Refresh()
                If sqlService.Status <> ServiceControllerStatus.Running Then
                    timerInterval = 60000
                    Exit Sub
                End If
            End If

            ' Right after a start, timerEvents is 0. If the service is found stopped on the next
            ' tick, the count is 1, so the next check waits ten minutes. On the tick after that,
            ' the count reaches 2 and the start is retried.
            If timerEvents > 1 Then
                dataService.Start()
                dataService.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
                timerInterval = 60000
                timerEvents = 0
                EventLog1.WriteEntry("Recruit Studio Data Service Started")
            Else
                timerInterval = 600000
            End If
        Catch ex As Exception
            EventLog1.WriteEntry("StartService " & ex.ToString)
        End Try
    End Sub

End Class
