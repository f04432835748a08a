' Drives Service1 as the service control manager would: OnStart, then the timer's ticks.
' Mono's registry, the event log and the services' states (stubs/) live in a temporary folder.
Public Class WatchTests
    Implements IDisposable

    ''' <summary>
    ''' One root per test run: the registry folder under it is shared by all tests in the process,
    ''' and each test adds its own subfolder.
    ''' </summary>
    Private Shared ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "rswatcher-tests-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Service1's OnStart, Timer1 and Timer1_Elapsed are reached by reflection as non-public
    ''' instance members.
    ''' </summary>
    Private Const Flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
    Private ReadOnly service As New Service1

    Public Sub New()
        Dim folder = IO.Path.Combine(Root, Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Environment.CurrentDirectory = folder
        ' Mono reads its registry folder once a process; each test gets a new event log.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", IO.Path.Combine(Root, "registry"))
        ' A log folder per test, so Logged sees only the entries this test's service wrote.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & IO.Path.Combine(folder, "log"))
        ' The registry folder outlives each test, so installs from earlier tests are cleared;
        ' False means a missing key is no error.
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Services", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the timer that Start enabled before the service is disposed, so no real Elapsed
        ' event fires afterwards.
        Timer.Enabled = False
        service.Dispose()
    End Sub

    Private ReadOnly Property Timer As Timers.Timer
        Get
            Return GetType(Service1).GetProperty("Timer1", Flags).GetValue(service)
        End Get
    End Property

    Private Sub Start()
        ' OnStart takes the service's start arguments; an empty array is passed inside the
        ' argument list.
        GetType(Service1).GetMethod("OnStart", Flags).Invoke(service, {New String() {}})
    End Sub

    Private Sub Tick()
        ' Calls the Elapsed handler directly with no sender or event args, so a tick runs at once
        ' and on the calling thread.
        GetType(Service1).GetMethod("Timer1_Elapsed", Flags).Invoke(service, {Nothing, Nothing})
    End Sub

    Private Shared Sub Install(ByVal name As String, ByVal state As String)
        ' A key under Services with the service's name makes it count as installed;
        ' DataServiceNotInstalledNothingHappens has a state file but no key.
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\" & name, "DisplayName", name)
        SetState(name, state)
    End Sub

    Private Shared Sub SetState(ByVal name As String, ByVal state As String)
        IO.Directory.CreateDirectory("services")
        IO.File.WriteAllText(IO.Path.Combine("services", name), state)
    End Sub

    Private Shared Function State() As String
        ' Whatever the test wrote last, or what the service wrote through Start or Stop.
        Return IO.File.ReadAllText(IO.Path.Combine("services", "RSDBService1"))
    End Function

    Private Shared Function Logged() As EventLogEntry()
        ' Before anything has been logged the Application log does not exist, so an empty array is
        ' returned.
        If Not EventLog.Exists("Application") Then Return {}
        Return New EventLog("Application").Entries.Cast(Of EventLogEntry)().ToArray()
    End Function

    ' Moves Date.Now into the given hour through the time zone.
    Private Shared Sub SetHour(ByVal hour As Integer)
        ' VB Mod keeps the sign, hence the +24. At UTC hour 22 for hour 3: (3-22) Mod 24 = -19,
        ' +24 = 5, so offset 5.
        Dim offset = ((hour - Date.UtcNow.Hour) Mod 24 + 24) Mod 24
        ' Keeps the offset in -9..14, within the Etc/GMT zones. At UTC hour 10 for hour 3 the
        ' offset is 17, which becomes -7.
        If offset > 14 Then offset -= 24
        ' Etc/GMT signs are inverted: offset 5 gives Etc/GMT-5, five hours ahead, so 22 + 5 lands
        ' on hour 3.
        Environment.SetEnvironmentVariable("TZ", "Etc/GMT" & If(offset > 0, "-", "+") & Math.Abs(offset))
        ' Drops the cached local zone so Date.Now follows the new TZ.
        TimeZoneInfo.ClearCachedData()
    End Sub

    ' Starts the watcher and ticks once, on a thread of its own, against a data service played from
    ' another process behind the pipe services/RSDBService1: it answers the first read of its state
    ' with first, takes the request, then answers every read with after. The tick must end within a
    ' minute; returns the one entry it logged.
    Private Function LoggedByATickAgainstDataServiceStuckIn(ByVal first As String, ByVal after As String) As String
        Install("RSDBService1", first)
        Dim pipe = IO.Path.Combine("services", "RSDBService1")
        ' Install left a plain state file; it is replaced by the pipe.
        IO.File.Delete(pipe)
        Process.Start("mkfifo", pipe).WaitForExit()
        ' The shell echoes first, blocks until the service writes its Start or Stop request into
        ' the pipe, then keeps echoing after every 50 ms.
        Dim dataService = Process.Start("sh", String.Format("-c ""echo {1} > {0}; read r < {0}; while echo {2} > {0}; do sleep 0.05; done""", pipe, first, after))
        Start()
        Dim ticking As New Threading.Thread(AddressOf Tick)
        ' A background thread cannot keep the test process alive if the tick hangs on the pipe.
        ticking.IsBackground = True
        ticking.Start()
        Dim ended = ticking.Join(TimeSpan.FromMinutes(1))
        ' The shell is killed before asserting, so it does not outlive a failed test.
        dataService.Kill()
        Assert.True(ended)
        Return Logged().Single().Message
    End Function

    <Fact>
    Public Sub StartSetsTheMinuteTimerGoing()
        Start()
        Assert.True(Timer.Enabled)
        ' 60000 ms is one minute.
        Assert.Equal(60000.0, Timer.Interval)
    End Sub

    <Fact>
    Public Sub DataServiceNotInstalledNothingHappens()
        SetState("RSDBService1", "Stopped")
        Start()
        Tick()
        Assert.Equal("Stopped", State())
        Assert.Empty(Logged())
    End Sub

    <Fact>
    Public Sub StoppedDataServiceIsStartedAndLogged()
        Install("RSDBService1", "Stopped")
        Start()
        Tick()
        Assert.Equal("Running", State())
        Assert.Equal({"Recruit Studio Data Service Started"}, Logged().Select(Function(e) e.Message))
    End Sub

    <Fact>
    Public Sub DataServiceThatNeverRunsTimesTheStartOutAndLogsIt()
        ' The service's wait for Running must run out within the minute allowed.
        Assert.Contains("StartService System.ServiceProcess.TimeoutException", LoggedByATickAgainstDataServiceStuckIn("Stopped", "StartPending"))
    End Sub

    <Fact>
    Public Sub RunningDataServiceIsStoppedInThe3AMHourAndStartedOnTheNextTick()
        Install("RSDBService1", "Running")
        SetHour(3)
        Start()
        Tick()
        ' In the 3 AM hour the first tick stops a running service.
        Assert.Equal("Stopped", State())
        Tick()
        Assert.Equal("Running", State())
        Assert.Equal({"Recruit Studio Data Service Scheduled Stop", "Recruit Studio Data Service Started"}, Logged().Select(Function(e) e.Message))
    End Sub

    <Fact>
    Public Sub DataServiceThatNeverStopsTimesTheScheduledStopOutAndLogsIt()
        SetHour(3)
        Assert.Contains("CheckStopTime System.ServiceProcess.TimeoutException", LoggedByATickAgainstDataServiceStuckIn("Running", "StopPending"))
    End Sub

    <Fact>
    Public Sub FaultInATickIsLoggedUnderRSWatcherAndTheTimerGoesOn()
        Install("RSDBService1", "Unreadable")
        Start()
        Tick()
        Dim entry = Logged().Single()
        Assert.Equal("RSWatcher", entry.Source)
        Assert.Contains("Unreadable", entry.Message)
        Assert.True(Timer.Enabled)
    End Sub

    <Fact>
    Public Sub InstalledSqlExpressNotRunningHoldsTheStartBackUntilItRuns()
        Install("MSSQL$SQLExpress", "Stopped")
        Install("RSDBService1", "Stopped")
        Start()
        Tick()
        ' SQL Express is installed but stopped, so the data service is not started.
        Assert.Equal("Stopped", State())
        SetState("MSSQL$SQLExpress", "Running")
        Tick()
        Assert.Equal("Running", State())
    End Sub

    <Fact>
    Public Sub StopSeenRightAfterAStartWaitsTenMinutesThenStarts()
        Install("RSDBService1", "Stopped")
        Start()
        Tick()
        ' The service is seen stopped again on the tick right after it was started.
        SetState("RSDBService1", "Stopped")
        Tick()
        Assert.Equal("Stopped", State())
        ' 600000 ms is ten minutes.
        Assert.Equal(600000.0, Timer.Interval)
        Tick()
        Assert.Equal("Running", State())
        ' After the delayed start the timer is back to one minute.
        Assert.Equal(60000.0, Timer.Interval)
    End Sub

    <Fact>
    Public Sub ScheduledStopOnlyInThe3AMHourAndOnceADay()
        Install("RSDBService1", "Running")
        SetHour(2)
        Start()
        Tick()
        Assert.Equal("Running", State())
        SetHour(3)
        ' Three ticks in hour 3: the first stops the service, the second restarts it, and the
        ' third must not stop it again.
        Tick()
        Tick()
        Tick()
        Assert.Equal("Running", State())
        Assert.Single(Logged(), Function(e) e.Message = "Recruit Studio Data Service Scheduled Stop")
    End Sub
End Class
