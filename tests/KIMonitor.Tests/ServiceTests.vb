' Drives SVWinMonitor through its private timer handlers, invoked by reflection, and checks what
' they leave behind: event log entries, the control row in the database, timer Enabled and
' Interval values, message log lines and WinSysMonitor processes. NewService gives each scenario a
' service after SystemOpen with all six timers stopped and a fresh database of schema, example
' data and the scenario's SQL, so handlers run only when a test calls Elapse. Timer states are
' copied into locals before StopTimers, because StopTimers disables every timer and would hide
' what a handler armed.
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
        ' Points the service at the new file; the next two lines clear the open flag and last
        ' login name so state from an earlier scenario does not carry over.
        __sDBFile = OpenDatabase(IO.File.ReadAllText(IO.Path.Combine(RepositoryRoot(), "example.sql")) & sData)
        __bIsDBOpen = False
        __sOldLogInName = ""
        Return service
    End Function

    Function RepositoryRoot() As String
        ' Five levels up from the test binary's folder, where example.sql is read from.
        Return IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
    End Function

    Sub Elapse(ByVal service As SVWinMonitor, ByVal sTimer As String)
        ' Runs the handler named sTimer plus _Elapsed with a Nothing sender and empty event args,
        ' synchronously on the test thread instead of waiting for a tick.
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
        ' The variable has the form local:dir; Substring(6) drops the six-character "local:"
        ' prefix to get the folder, and entries sit in its Application subfolder.
        Dim sDir As String = IO.Path.Combine(Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring(6), "Application")
        If Not IO.Directory.Exists(sDir) Then Return ""
        Return String.Join(vbLf, IO.Directory.GetFiles(sDir, "*.log").Select(Function(f) IO.File.ReadAllText(f)))
    End Function

    ''' <summary>Waits up to 5 s for a line in KIShowMsg.log beside the program that holds sText.</summary>
    Function MessageShown(ByVal sText As String) As Boolean
        Dim sLog As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "KIShowMsg.log")
        ' 50 tries 100 ms apart make the 5 s limit, allowing for a message written after the
        ' handler returns.
        For i As Integer = 1 To 50
            If IO.File.Exists(sLog) AndAlso IO.File.ReadAllText(sLog).Contains(sText) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Function ControlRow() As String
        Dim sValue(,) As String = Nothing
        Check(__SQLite.SelectTable("SELECT mUserId,mIsLogInFormShow FROM WMScheduleControl", sValue), __SQLite.GetErrMsg())
        ' Formats the first row as mUserId,mIsLogInFormShow for comparison, for example "-1,0".
        Return sValue(0, 0) & "," & sValue(0, 1)
    End Function

    Sub EndMonitors()
        ' Kills every WinSysMonitor process and waits for each, so a later count sees only
        ' processes the test itself caused.
        For Each monitor As Process In Process.GetProcessesByName("WinSysMonitor")
            monitor.Kill()
            monitor.WaitForExit()
        Next
    End Sub

    Sub StartStop()
        Dim service As New SVWinMonitor
        ' OnStart gets an empty argument array; the login timer state is saved before StopTimers
        ' clears it.
        GetType(SVWinMonitor).GetMethod("OnStart", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, New Object() {New String() {}})
        Dim bLoginWatch As Boolean = TimerOf(service, "_timerCheckWindowsLogIn").Enabled
        StopTimers(service)
        GetType(SVWinMonitor).GetMethod("OnStop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, Nothing)
        Check(bLoginWatch, "login timer armed")
        Check(EventLogText().Contains("版本號：1.0.0.0") And EventLogText().Contains("啟動服務"), "version and start logged")
        Check(EventLogText().Contains("手動停止服務"), "stop logged")
    End Sub

    Sub LoginWatch()
        Environment.SetEnvironmentVariable("USER", "tester")
        EndMonitors()
        Try
            ' Starts from mUserId 5 with the form flag 0; after one tick the row must read 0,1.
            Dim service As SVWinMonitor = NewService("UPDATE WMScheduleControl SET mUserId=5,mIsLogInFormShow=0")
            Elapse(service, "_timerCheckWindowsLogIn")
            Dim bArmed As Boolean = TimerOf(service, "_timerWorkUserID").Enabled And TimerOf(service, "_timerCheckMyGoPaLife").Enabled
            StopTimers(service)
            Check(Process.GetProcessesByName("WinSysMonitor").Length = 1, "WinSysMonitor started once")
            Check(EventLogText().Contains("資料庫連線成功"), "database opened and logged")
            Check(ControlRow() = "0,1", "control row reset to 0,1")
            Check(__DB_SelSetting.SystemName = "KIMonitor" And __DB_SelSetting.ShowMsgTime = 5, "settings loaded")
            Check(bArmed, "schedule and liveness timers armed")

            service = NewService("UPDATE WMSystemSetting SET cSettingValue='' WHERE cSettingName='SystemName'")
            Elapse(service, "_timerCheckWindowsLogIn")
            StopTimers(service)
            Check(EventLogText().Contains("Err_timerCheckForm:系統名稱不可空白"), "blank SystemName logged")

            service = NewService("")
            ' A file that does not exist; login polling must carry on with its timer still
            ' enabled.
            __sDBFile &= ".missing"
            Elapse(service, "_timerCheckWindowsLogIn")
            bArmed = TimerOf(service, "_timerCheckWindowsLogIn").Enabled
            StopTimers(service)
            Check(EventLogText().Contains("DB File Not Found(" & __sDBFile & ")"), "missing database logged")
            Check(bArmed, "login polling goes on after the missing database")
        Finally
            EndMonitors()
        End Try
    End Sub

    Sub TrialCheck()
        ' IsTrialOverDay=1 must stop monitoring; the trial check is elapsed twice to show the
        ' warning is logged only once.
        Dim service As SVWinMonitor = NewService("UPDATE WMSystemSetting SET cSettingValue='1' WHERE cSettingName='IsTrialOverDay'")
        Check(fnGetSystemSetting(), __DB_Error)
        ' Enabled by hand so the test can see the trial check turn it off.
        TimerOf(service, "_timerCheckWindowsLogIn").Enabled = True
        Elapse(service, "_timerCheckTrialOver")
        Elapse(service, "_timerCheckTrialOver")
        Dim bLoginWatch As Boolean = TimerOf(service, "_timerCheckWindowsLogIn").Enabled
        StopTimers(service)
        Check(Not bLoginWatch, "monitoring stopped")
        Dim sWarning As String = "MyGaPa版本逾期使用，停止服務的相關監控功能。"
        ' Splitting on the warning yields exactly two pieces only when it occurs once in the log.
        Check(EventLogText().Split(New String() {sWarning}, StringSplitOptions.None).Length = 2, "warning logged once")

        ' Back to 0: two more ticks must re-enable the login and schedule timers.
        Exec("UPDATE WMSystemSetting SET cSettingValue='0' WHERE cSettingName='IsTrialOverDay'")
        Elapse(service, "_timerCheckTrialOver")
        Elapse(service, "_timerCheckTrialOver")
        bLoginWatch = TimerOf(service, "_timerCheckWindowsLogIn").Enabled
        Dim bSchedule As Boolean = TimerOf(service, "_timerWorkUserID").Enabled
        StopTimers(service)
        Check(bLoginWatch And bSchedule, "valid again: login and schedule timers resume")
    End Sub

    Sub ScheduleEnforcement()
        ' Builds mHour0=0 through mHour23=0, closing all 24 hours.
        Dim sNoHours As String = String.Join(",", Enumerable.Range(0, 24).Select(Function(h) "mHour" & h & "=0"))
        Dim service As SVWinMonitor = NewService("UPDATE WMScheduleDefine SET " & sNoHours & ";UPDATE WMScheduleControl SET mUserId=2")
        Check(fnGetSystemSetting(), __DB_Error)
        Elapse(service, "_timerWorkUserID")
        Dim shutDown As Timers.Timer = TimerOf(service, "_timerShutDown")
        ' 300000 ms is the 5 minute countdown the message announces.
        Dim bCountdown As Boolean = shutDown.Enabled And shutDown.Interval = 300000
        StopTimers(service)
        Check(MessageShown("MyGoPa提示訊息|目前時間為非開放使用時間，電腦將在 5 分鐘後自動關機"), "outside hours message")
        Check(ControlRow().StartsWith("-1,") And bCountdown, "outside hours: -1 and 5 minute countdown")

        ' Hours all open again, the user's use of time set to 200, and mUserId put back to 2
        ' because the previous tick left -1.
        Exec("UPDATE WMScheduleDefine SET " & sNoHours.Replace("=0", "=1") & ";UPDATE WMUsers SET mUseOfTime=200 WHERE mNo=2;UPDATE WMScheduleControl SET mUserId=2")
        Elapse(service, "_timerWorkUserID")
        bCountdown = shutDown.Enabled
        ' ThreadShutDownMsg, the one-minute warning, is invoked directly and must leave the 5
        ' minute countdown armed.
        GetType(SVWinMonitor).GetMethod("ThreadShutDownMsg", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, Nothing)
        Dim bKept As Boolean = shutDown.Enabled And shutDown.Interval = 300000
        StopTimers(service)
        Check(MessageShown("MyGoPa提示訊息|您今天的時間已經使用完畢，電腦將在5分鐘後自動關機"), "allowance used message")
        Check(ControlRow().StartsWith("-1,") And bCountdown, "allowance used: -1 and countdown")
        Check(bKept, "the one-minute warning keeps the announced 5 minute countdown")

        Exec("UPDATE WMScheduleControl SET mUserId=1")
        shutDown.Enabled = True
        Elapse(service, "_timerWorkUserID")
        bCountdown = shutDown.Enabled
        StopTimers(service)
        Check(Not bCountdown, "id 1 cancels the countdown")

        Exec("UPDATE WMScheduleControl SET mUserId=0,mIsLogInFormShow=0")
        ' Backdates the last login by 31 s so the no-login case is reached; its countdown is 60000
        ' ms, one minute.
        __dOldLogInTime = Now.AddSeconds(-31)
        Elapse(service, "_timerWorkUserID")
        bCountdown = shutDown.Enabled And shutDown.Interval = 60000
        StopTimers(service)
        Check(MessageShown("MyGoPa提示訊息|在限定時間內未成功登入，電腦將在1分鐘後自動關機"), "no login message")
        Check(ControlRow() = "-1,0" And bCountdown, "no login: -1 and 1 minute countdown")

        ' With the remembered id reset to 0 and the row still at -1, the next tick must start
        ' _timerShutDownMsg.
        __iOldUserId = 0
        Elapse(service, "_timerWorkUserID")
        Dim bWarning As Boolean = TimerOf(service, "_timerShutDownMsg").Enabled
        StopTimers(service)
        Check(bWarning, "negative id starts the one-minute warning")

        ' Dropping the settings table makes the settings reload fail; the schedule timer must stay
        ' enabled.
        Exec("UPDATE WMScheduleControl SET mUserId=2;DROP TABLE WMSystemSetting")
        Elapse(service, "_timerWorkUserID")
        Dim bSchedule As Boolean = TimerOf(service, "_timerWorkUserID").Enabled
        StopTimers(service)
        Check(EventLogText().Contains("重新取得系統設定失敗！") And bSchedule, "failed settings reload: schedule timer goes on")
    End Sub

    Sub LivenessWatch()
        EndMonitors()
        ' Form flag 1 with no WinSysMonitor running: the liveness check must show its message, set
        ' the row to -1,0 and start a 4000 ms countdown.
        Dim service As SVWinMonitor = NewService("UPDATE WMScheduleControl SET mUserId=2,mIsLogInFormShow=1")
        Check(fnGetScheduleControl(), __DB_Error)
        Elapse(service, "_timerCheckMyGoPaLife")
        Dim shutDown As Timers.Timer = TimerOf(service, "_timerShutDown")
        Dim bCountdown As Boolean = shutDown.Enabled And shutDown.Interval = 4000
        StopTimers(service)
        Check(MessageShown("WinMonitor提示訊息|監控系統遭強制關閉，電腦將自動關機。"), "monitor ended message")
        Check(ControlRow() = "-1,0" And bCountdown, "-1, form flag 0 and 4 s countdown")
        ' Firing the countdown reaches WinShutDownNow, which the test expects to log an error
        ' here.
        Elapse(service, "_timerShutDown")
        StopTimers(service)
        Check(EventLogText().Contains("Err_WinShutDownNow:"), "countdown ends in WinShutDownNow's logged error")
    End Sub

    Sub SystemCommands()
        ' CreateProcess must return False for cmd.exe and leave the reason in __App_Error.
        Check(Not SVWinMonitor.CreateProcess("cmd.exe", Environment.SystemDirectory, "/c w32tm /resync", True), "cmd.exe cannot start")
        Check(__App_Error.StartsWith("CreateProcessAsUserA Failed"), "reason kept: " & __App_Error)
    End Sub
End Module
