Imports System.Reflection

' Runs the service's own timer handlers on a real SVWinMonitor, reached by reflection.
Module ServiceTests
    ''' <summary>
    ''' A service after SystemOpen, pointed at a fresh database from the schema and example data.
    ''' </summary>
    Function NewService(ByVal sData As String) As SVWinMonitor
        Dim service As New SVWinMonitor
        service.SystemOpen()
        StopTimers(service)
        __sDBFile = OpenDatabase(IO.File.ReadAllText(IO.Path.Combine(RepositoryRoot(), "example.sql")) & sData)
        __bIsDBOpen = False
        __sOldLogInName = ""
        Return service
    End Function

    Function RepositoryRoot() As String
        Return IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
    End Function

    Sub Elapse(ByVal service As SVWinMonitor, ByVal sTimer As String)
        GetType(SVWinMonitor).GetMethod(sTimer & "_Elapsed", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, New Object() {Nothing, EventArgs.Empty})
    End Sub

    Function TimerOf(ByVal service As SVWinMonitor, ByVal sTimer As String) As Timers.Timer
        Return GetType(SVWinMonitor).GetProperty(sTimer, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(service)
    End Function

    Sub StopTimers(ByVal service As SVWinMonitor)
        For Each sTimer As String In {"_timerCheckWindowsLogIn", "_timerWorkUserID", "_timerCheckMyGoPaLife", "_timerShutDown", "_timerShutDownMsg", "_timerCheckTrialOver"}
            TimerOf(service, sTimer).Enabled = False
        Next
    End Sub

    ''' <summary>Every event log entry written so far, from the files of MONO_EVENTLOG_TYPE=local:dir.</summary>
    Function EventLogText() As String
        Dim sDir As String = IO.Path.Combine(Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring(6), "Application")
        If Not IO.Directory.Exists(sDir) Then Return ""
        Return String.Join(vbLf, IO.Directory.GetFiles(sDir, "*.log").Select(Function(f) IO.File.ReadAllText(f)))
    End Function

    Sub LoginWatch()
        Environment.SetEnvironmentVariable("USER", "tester")
        Dim monitor As Process = Process.Start(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WinSysMonitor.exe"))
        Try
            Dim service As SVWinMonitor = NewService("UPDATE WMScheduleControl SET mUserId=5,mIsLogInFormShow=0")
            Elapse(service, "_timerCheckWindowsLogIn")
            Dim bArmed As Boolean = TimerOf(service, "_timerWorkUserID").Enabled And TimerOf(service, "_timerCheckMyGoPaLife").Enabled
            StopTimers(service)
            Check(EventLogText().Contains("資料庫連線成功"), "database opened and logged")
            Check(fnGetScheduleControl() And __DB_ScheduleControl.mUserId = 0 And __DB_ScheduleControl.mIsLogInFormShow = 1, "control row reset to 0,1")
            Check(__DB_SelSetting.SystemName = "KIMonitor" And __DB_SelSetting.ShowMsgTime = 5, "settings loaded")
            Check(bArmed, "schedule and liveness timers armed")
        Finally
            monitor.Kill()
        End Try
    End Sub
End Module
