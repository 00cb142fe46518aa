' Runs as a Windows service that polls several System.Timers timers to find the console user, keep
' the companion monitor process alive in that user's session, and enforce schedules and time
' allowances read from a SQLite database into shared state (__DB_ScheduleControl, __DB_Users,
' __DB_SelSetting, __DB_ScheduleDefine). Control starts in OnStart, which calls SystemOpen to set
' paths and enable only the login timer. The login handler then opens the database once, loads
' settings and arms the trial, user-schedule and liveness timers. When a limit is reached, the
' user-schedule handler shows a message in the user's session, writes -1 as the active user id and
' arms the shutdown timer. The shutdown handler re-reads that row before calling WinShutDownNow.
' Every program the class launches goes through CreateProcess, which starts it in the active
' console session under that user's token.
Imports System
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.threading
Imports System.Management
Imports System.Data.OleDb
Imports System.Configuration.Install
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Most Elapsed handlers turn their own timer off first and back on at the end, so a slow pass full
''' of sleeps and database retries is not re-entered by the next tick of the same timer.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SVWinMonitor
    Inherits System.ServiceProcess.ServiceBase
    Private Shared _WTS_CURRENT_SERVER_HANDLE As IntPtr = IntPtr.Zero
    ' Win32 calls and structures that CreateProcess uses to start a program in the console session.
    Private Declare Function WTSGetActiveConsoleSessionId Lib "kernel32.dll" () As Int32
    Private Declare Function WTSQueryUserToken Lib "wtsapi32.dll" (ByVal SessionId As Int32, ByRef phToken As IntPtr) As Boolean
    Private Declare Function DuplicateTokenEx Lib "advapi32.dll" (ByVal hExistingToken As IntPtr, ByVal dwDesiredAccess As Int32, ByRef lpTokenAttributes As SECURITY_ATTRIBUTES, ByVal ImpersonationLevel As Int32, ByVal TokenType As Int32, ByRef phNewToken As IntPtr) As Boolean
    Private Declare Function CreateEnvironmentBlock Lib "userenv.dll" (ByRef lpEnvironment As IntPtr, ByVal hToken As IntPtr, ByVal bInherit As Boolean) As Boolean
    Private Declare Function CreateProcessAsUserA Lib "advapi32.dll" (ByVal hToken As IntPtr, ByVal lpApplicationName As String, ByVal lpCommandLine As String, ByRef lpProcessAttributes As SECURITY_ATTRIBUTES, ByRef lpThreadAttributes As SECURITY_ATTRIBUTES, ByVal bInheritHandles As Boolean, ByVal dwCreationFlags As Int32, ByVal lpEnvironment As IntPtr, ByVal lpCurrentDirectory As String, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Boolean
    Private Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As IntPtr) As Boolean
    Private Structure PROCESS_INFORMATION
        Public hProcess As IntPtr
        Public hThread As IntPtr
        Public dwProcessId As Int32
        Public dwThreadId As Int32
    End Structure
    Private Structure SECURITY_ATTRIBUTES
        Public Length As Int32
        Public lpSecurityDescriptor As IntPtr
        Public bInheritHandle As Boolean
    End Structure
    Private Structure STARTUPINFO
        Public cb As Int32
        Public lpReserved As String
        Public lpDesktop As String
        Public lpTitle As String
        Public dwX As Int32
        Public dwY As Int32
        Public dwXSize As Int32
        Public dwYSize As Int32
        Public dwXCountChars As Int32
        Public dwYCountChars As Int32
        Public dwFillAttribute As Int32
        Public dwFlags As Int32
        Public wShowWindow As Short
        Public cbReserved2 As Short
        Public lpReserved2 As IntPtr
        Public hStdInput As IntPtr
        Public hStdOutput As IntPtr
        Public hStdError As IntPtr
    End Structure
    ''' <summary>
    ''' Intervals used: login 5 s (2.5 s while nobody is signed in), user schedule 15 s, liveness 30
    ''' s for the first tick and then 2 s, trial check 2 s and then 10 s while expired, shutdown
    ''' message 60 s, and shutdown from 4 s up to ShowMsgTime minutes.
    ''' </summary>
    Private WithEvents _timerCheckWindowsLogIn As System.Timers.Timer
    Private WithEvents _timerWorkUserID As System.Timers.Timer
    Private WithEvents _timerCheckMyGoPaLife As System.Timers.Timer
    Private WithEvents _timerShutDown As System.Timers.Timer
    Private WithEvents _timerShutDownMsg As System.Timers.Timer
    Private WithEvents _timerCheckTrialOver As System.Timers.Timer
    ''' <summary>
    ''' Worker that shows the one-minute warning and arms the shutdown timer; the reference is kept
    ''' so the message timer can tell whether the previous run has finished.
    ''' </summary>
    Private _threadShutDownMsg As System.Threading.Thread
    Private _threadUpdateUseTime As System.Threading.Thread
    Private _bDeskTopIsRuned As Boolean
    ''' <summary>
    ''' Latch that makes the trial-expiry stop and its event log entry happen once, until the
    ''' settings stop reporting an expired trial.
    ''' </summary>
    Private _bIsShowTrialOver As Boolean

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun As System.ServiceProcess.ServiceBase()

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SVWinMonitor}

        ' Blocks until the service stops, dispatching the service control manager's start and stop
        ' requests to OnStart and OnStop.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    '將資源設定在Components中, 由設計工具管理維護  
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    Friend WithEvents EventLog1 As System.Diagnostics.EventLog
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'EventLog1
        '
        Me.EventLog1.Log = "Application"
        Me.EventLog1.Source = "MyGoPa"
        '
        'SVWinMonitor
        '
        Me.ServiceName = "MyGoPa"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ' Clean up any resources being used.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            ' Call MyBase.Dispose when you override Dispose. 
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Start this service.
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            Me.EventLog1.WriteEntry("版本號：" & My.Application.Info.Version.ToString, EventLogEntryType.Information)
            Me.EventLog1.WriteEntry("啟動服務", EventLogEntryType.Information)
            ' SystemOpen catches and logs its own exceptions under Err_SystemOpen, so its failures
            ' do not reach this Catch and do not stop the service.
            Call SystemOpen()
        Catch ex As Exception
            Me.EventLog1.WriteEntry("服務啟動失敗。" & ex.Message, EventLogEntryType.Error)
            Me.Stop()
        End Try
    End Sub
    ' Stop this service.
    Protected Overrides Sub OnStop()
        Try
            Me.EventLog1.WriteEntry("手動停止服務", EventLogEntryType.Information)
        Catch ex As Exception
            Me.EventLog1.WriteEntry(ex.Message, EventLogEntryType.Information)
        End Try

    End Sub

    ''' <summary>
    ''' Only the login timer is enabled here; the other timers are created with default settings and
    ''' armed later by the handlers, which all assume these objects exist.
    ''' </summary>
    Public Sub SystemOpen()
        Try
            modFunction.EventLog1 = Me.EventLog1
            ' CommonApplicationData is the machine-wide data folder shared by all users, so the
            ' service and the companion monitor find the same database file.
            __sProgramData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\MGP"
            __sProcessName = "WinSysMonitor.exe"
            __sDBFile = __sProgramData & "\MGPMonitor.db3"
            __sImageSnapFolder = __sProgramData
            ' Handed to __SQLite.DBConnect together with __sDBFile when the login handler opens
            ' the database.
            __sDBPassword = "<DB_PASSWORD>"
            _timerCheckWindowsLogIn = New System.Timers.Timer()
            _timerCheckWindowsLogIn.Interval = 5000
            _timerCheckWindowsLogIn.Enabled = True
            _timerCheckTrialOver = New System.Timers.Timer()
            _timerWorkUserID = New System.Timers.Timer()
            _timerCheckMyGoPaLife = New System.Timers.Timer()
            _timerShutDown = New System.Timers.Timer()
            _timerShutDownMsg = New System.Timers.Timer()
            ' The message timer gets its 60 s here but is enabled only by the user-schedule
            ' handler when the control row shows a negative user id.
            _timerShutDownMsg.Interval = 60000
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_SystemOpen:" & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Only drops the thread references; a warning thread that is already running is neither
    ''' aborted nor joined and keeps going.
    ''' </summary>
    Public Sub SysClose()
        Try
            _threadShutDownMsg = Nothing
            _threadUpdateUseTime = Nothing
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_SysClose:" & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Starts path\app in the active console session as that session's user, so windows appear on
    ''' the user's desktop although the caller is a service. The steps run in order (session id,
    ''' user token, duplicate token, environment block, CreateProcessAsUserA), and each failure
    ''' returns False with its reason in __App_Error. Exceptions are caught too, so callers always
    ''' get a Boolean.
    ''' </summary>
    Friend Shared Function CreateProcess(ByVal app As String, ByVal path As String, ByVal sCommandLine As String, Optional ByVal bHideWindow As Boolean = False) As Boolean
        ' Get process token
        Dim primaryToken As IntPtr = WindowsIdentity.GetCurrent.Token
        Dim hUserTokenDup As IntPtr = IntPtr.Zero
        Dim procInfo As New PROCESS_INFORMATION
        Dim sa As New SECURITY_ATTRIBUTES
        Dim success As Boolean
        Const GENERIC_ALL_ACCESS = &H10000000
        Const CREATE_UNICODE_ENVIRONMENT = &H400
        Try
            sa.Length = Marshal.SizeOf(sa)
            ' The same attributes are passed to DuplicateTokenEx and as the process and thread
            ' attributes of the new process.
            sa.bInheritHandle = True
            sa.lpSecurityDescriptor = 0
            Dim si As New STARTUPINFO
            si.cb = Marshal.SizeOf(si)
            ' dwFlags 1 makes Windows honour wShowWindow, and 0 hides the window; the cmd.exe
            ' helpers use this so no console window appears.
            If bHideWindow = True Then
                si.dwFlags = 1
                si.wShowWindow = 0
            End If

            ' The physical console session is targeted, so a user connected only through Remote
            ' Desktop is not. If no session is attached, the token query fails and the call
            ' returns False.
            Dim iID As Int32 = WTSGetActiveConsoleSessionId()
            success = WTSQueryUserToken(iID, primaryToken)
            If success = False Then
                __App_Error = "WTSQueryUserToken Failed"
                Return False
            End If
            ' Converts the session token into a duplicate with GENERIC_ALL access that
            ' CreateProcessAsUserA can use to start the child.
            success = DuplicateTokenEx(primaryToken, _
                                GENERIC_ALL_ACCESS, _
                                sa, _
                                1, _
                                1, _
                                hUserTokenDup)
            If success = False Then
                __App_Error = "DuplicateTokenEx Failed"
                Return False
            End If

            Dim hUserTokenEnv = IntPtr.Zero
            success = CreateEnvironmentBlock(hUserTokenEnv, _
                                                 hUserTokenDup, _
                                                 False)
            If success = False Then
                __App_Error = "CreateEnvironmentBlock Failed"
                Return False
            End If
            ' With arguments, the leading space leaves the program-name token empty, so the rest
            ' reaches the program as its arguments; for example cmd.exe gets "/c shutdown -s -f -t
            ' 0".
            If sCommandLine = "" Then
                success = CreateProcessAsUserA(hUserTokenDup, _
                                        path & "\" & app, _
                                        String.Empty, _
                                        sa, _
                                        sa, _
                                        False, _
                                        CREATE_UNICODE_ENVIRONMENT, _
                                        hUserTokenEnv, _
                                        path, _
                                        si, _
                                        procInfo)
            Else
                success = CreateProcessAsUserA(hUserTokenDup, _
                                        path & "\" & app, _
                                        " " & sCommandLine, _
                                        sa, _
                                        sa, _
                                        False, _
                                        CREATE_UNICODE_ENVIRONMENT, _
                                        hUserTokenEnv, _
                                        path, _
                                        si, _
                                        procInfo)
            End If
            If success = False Then
                ' The Win32 error number is appended to __App_Error so the caller's event log
                ' entry shows why the launch failed.
                Dim lastError As Integer = Marshal.GetLastWin32Error()
                Dim message As String = String.Format("啟動執行程序失敗: {0}", lastError)
                __App_Error = "CreateProcessAsUserA Failed" & " -- " & message
                Return False
            End If

            ' The child is never waited on, so its process and thread handles are closed at once;
            ' the child keeps running.
            If Not procInfo.hProcess = IntPtr.Zero Then
                CloseHandle(procInfo.hProcess)
            End If
            If Not procInfo.hThread = IntPtr.Zero Then
                CloseHandle(procInfo.hThread)
            End If
            If Not hUserTokenDup = IntPtr.Zero Then
                CloseHandle(hUserTokenDup)
            End If
            Return True
        Catch ex As Exception
            __App_Error = "Err_CreateProcess:" & ex.Message
            Return False
        End Try
    End Function
    ' Monitor One
    Private Sub _timerCheckWindowsLogIn_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timerCheckWindowsLogIn.Elapsed
        ' Each tick reads the console user name. While nobody is signed in, it cancels any pending
        ' shutdown and polls every 2.5 s. On a first sign-in or a change of user, it makes sure
        ' the monitor process runs, opens the database once, loads settings and arms the other
        ' timers.
        Try
            Dim iStartInstance As Short = 0
            Dim sLogInUser As String = ""
            _timerCheckWindowsLogIn.Enabled = False
            sLogInUser = fnCheckSystemLogInUser()
            ' Cancelling here keeps a countdown started for one user from firing after that user
            ' has signed out.
            If sLogInUser.Trim = "" Then
                If _timerShutDown.Enabled Then
                    _timerShutDown.Enabled = False
                End If
                _timerCheckWindowsLogIn.Interval = 2500
                _timerCheckWindowsLogIn.Enabled = True
                Exit Sub
            Else
                _timerCheckWindowsLogIn.Interval = 5000
            End If
            ' True for a first sign-in and for a switch; for example, old "" or "PC\a" with new
            ' "PC\b" passes, while the same name twice only re-arms this timer.
            If (__sOldLogInName = "" And sLogInUser.Trim <> "") Or (__sOldLogInName <> sLogInUser.Trim And sLogInUser.Trim <> "") Then
                ' Restarts the clock that the mUserId = 0 branch uses for its 30-second login
                ' grace period.
                __dOldLogInTime = Now()
                Dim vPs As Boolean
                iStartInstance = 0
                ' Up to four launch attempts. After attempts 1 to 3 it sleeps 5, 10 and 15 s, and
                ' the next pass rechecks by name before launching again. After the fourth attempt
                ' it leaves with vPs set to that launch's result.
                Do
                    vPs = False
                    ' The name check uses the executable name without ".exe", e.g.
                    ' "WinSysMonitor".
                    vPs = fnRunCheckProcessByName(Replace(__sProcessName, ".exe", ""))
                    If vPs = True Then
                        Exit Do
                    Else
                        iStartInstance += 1
                        vPs = CreateProcess(__sProcessName, Application.StartupPath, "", False)
                        If iStartInstance > 3 Then
                            Exit Do
                        Else
                            Thread.Sleep(5000 * iStartInstance)
                        End If
                    End If
                Loop
                ' __App_Error holds the reason recorded by the last CreateProcess attempt.
                If vPs = False Then
                    Me.EventLog1.WriteEntry("timerCheckWindowsLogIn:" & __App_Error, EventLogEntryType.Error)
                Else
                    ' __bIsDBOpen makes the connection open once for the service's lifetime rather
                    ' than on every user change.
                    If __bIsDBOpen = False Then
                        iStartInstance = 0
                        Do
                            If IO.File.Exists(__sDBFile) Then
                                ' A missing file is checked up to 10 times with 0.5 s, 1 s … 4.5 s
                                ' waits (22.5 s in all). A failing connect is retried with growing
                                ' delays (0, 2, 4 and 6 s before each of four tries, plus 0.5 to
                                ' 1.5 s after each failure) before logging.
                                Thread.Sleep(2000 * iStartInstance)
                                If __SQLite.DBConnect(__sDBFile, __sDBPassword) = False Then
                                    If iStartInstance < 3 Then
                                        iStartInstance += 1
                                        Thread.Sleep(500 * iStartInstance)
                                        ' Jumps to the end of the loop body so the Do repeats with
                                        ' the raised attempt count.
                                        GoTo DBFail
                                    Else
                                        Me.EventLog1.WriteEntry("Err_SystemOpen:" & __DB_Error, EventLogEntryType.Error)
                                        _timerCheckWindowsLogIn.Enabled = True
                                        Exit Sub
                                    End If
                                End If
                                Exit Do
                            Else
                                iStartInstance += 1
                                If iStartInstance >= 10 Then
                                    Me.EventLog1.WriteEntry("Err_SystemOpen:DB File Not Found(" & __sDBFile & ")", EventLogEntryType.Error)
                                    _timerCheckWindowsLogIn.Enabled = True
                                    Exit Sub
                                Else
                                    Thread.Sleep(500 * iStartInstance)
                                End If
                            End If
DBFail:
                        Loop
                        Me.EventLog1.WriteEntry("資料庫連線成功", EventLogEntryType.Information)
                        __bIsDBOpen = True
                    End If
                    ' Failure here is only logged as information and setup continues.
                    If fnIniScheduleControl(__enuLogInType.NotLogIn, 1) = False Then
                        Me.EventLog1.WriteEntry(__DB_Error, EventLogEntryType.Information)
                    End If
                    ' Later handlers read ShowMsgTime, ShutdownType, RegisterType and
                    ' IsTrialOverDay from __DB_SelSetting, so setup stops if the settings cannot
                    ' be loaded, and the next poll tries it again.
                    If fnGetSystemSetting() = False Then
                        Me.EventLog1.WriteEntry("Err_SystemOpen:" & __DB_Error, EventLogEntryType.Error)
                        _timerCheckWindowsLogIn.Enabled = True
                        Exit Sub
                    End If
                    ' Armed before the SystemName check, so the trial check runs even when setup
                    ' stops at the blank-name error.
                    _timerCheckTrialOver.Interval = 2000
                    _timerCheckTrialOver.Enabled = True
                    If __DB_SelSetting.SystemName = "" Then
                        Me.EventLog1.WriteEntry("Err_timerCheckForm:系統名稱不可空白", EventLogEntryType.Error)
                        Exit Sub
                    End If
                    ' Zero matches no real active id, so the next user-schedule pass treats
                    ' whatever the control row holds as a change.
                    __iOldUserId = 0
                    _timerWorkUserID.Interval = 15000
                    _timerWorkUserID.Enabled = True
                    _timerCheckMyGoPaLife.Interval = 30000
                    _timerCheckMyGoPaLife.Enabled = True
                End If
            End If
            ' Stored after setup, so later ticks with the same user skip the setup block.
            __sOldLogInName = sLogInUser.Trim
            _timerCheckWindowsLogIn.Enabled = True
        Catch ex As Exception
            ' Exceptions are swallowed but polling is re-enabled.
            _timerCheckWindowsLogIn.Enabled = True
        End Try
    End Sub
    ''' <summary>
    ''' When the product is unregistered (RegisterType &lt;= 0) and the trial flag is 1, it stops
    ''' the login, user-schedule, shutdown and message timers once, which also cancels a pending
    ''' shutdown. It then re-reads settings every 10 s, so a change in the database resumes
    ''' monitoring.
    ''' </summary>
    Private Sub _timerCheckTrialOver_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timerCheckTrialOver.Elapsed
        Try
            _timerCheckTrialOver.Enabled = False
            _timerCheckTrialOver.Interval = 30000
            If (__DB_SelSetting.RegisterType <= 0 And __DB_SelSetting.IsTrialOverDay = 1) Then
                If _bIsShowTrialOver = False Then
                    _timerCheckWindowsLogIn.Enabled = False
                    _timerWorkUserID.Enabled = False
                    _timerShutDown.Enabled = False
                    _timerShutDownMsg.Enabled = False
                    _bIsShowTrialOver = True
                    Me.EventLog1.WriteEntry("MyGaPa版本逾期使用，停止服務的相關監控功能。", EventLogEntryType.Warning)
                End If
                Call fnGetSystemSetting()
                _timerCheckTrialOver.Interval = 10000
                _timerCheckTrialOver.Enabled = True
            Else
                ' Once the trial is not expired, this timer stays off until the login handler's
                ' setup pass arms it again, and the login and (after a stop) user-schedule timers
                ' are switched back on.
                If _bIsShowTrialOver = True Then _timerWorkUserID.Enabled = True
                _bIsShowTrialOver = False
                _timerCheckTrialOver.Enabled = False
                If _timerCheckWindowsLogIn.Enabled = False Then
                    _timerCheckWindowsLogIn.Enabled = True
                End If
            End If
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_timerCheckTrialOver_Elapsed:" & ex.Message, EventLogEntryType.Error)
            _timerCheckTrialOver.Enabled = True
        End Try
    End Sub
    ''' <summary>
    ''' Every 15 s it reloads the users and the control row and branches on mUserId. Ids above 1 are
    ''' checked against their weekly schedule, 1 cancels any countdown, 0 starts a 30-second login
    ''' grace period, and negative ids start the one-minute warning.
    ''' </summary>
    Private Sub _timerWorkUserID_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timerWorkUserID.Elapsed
        Try
            Dim iNewHour As Short
            _timerWorkUserID.Enabled = False
            If fnGetUsers() = False Then
                Me.EventLog1.WriteEntry("t取得fnGetUsers失敗:" & __DB_Error, EventLogEntryType.Warning)
                _timerWorkUserID.Enabled = True
                Exit Sub
            End If
            If fnGetScheduleControl() = False Then
                Me.EventLog1.WriteEntry("取得fnGetScheduleControl失敗:" & __DB_Error, EventLogEntryType.Warning)
                _timerWorkUserID.Enabled = True
                Exit Sub
            End If
            If __DB_ScheduleControl.mUserId > 1 Then
                Dim iUser As Short
                Dim iWeekDayID As Byte
                Dim i As Short
                ' System mode 0 or the sleeping flag pauses enforcement. __bIsSystemStop is
                ' recorded so the first active pass afterwards reloads settings and is treated
                ' like a user change.
                If __DB_ScheduleControl.mSystemMode = __enuSystemMode.StopMode Or __DB_ScheduleControl.mIsSystemSleeping = __enuPowerSleeping.Sleeped Then
                    If __bIsSystemStop = False Then
                        __bIsSystemStop = True
                    End If
                    iNewHour = CInt(Format(Now(), "HH"))
                    __dOldLogInTime = Now()
                    GoTo ExitWorkUserID
                End If
                If fnGetSchedule() = False Then
                    Me.EventLog1.WriteEntry("t取得fnSchedule失敗:" & __DB_Error, EventLogEntryType.Warning)
                    _timerWorkUserID.Enabled = True
                    Exit Sub
                End If
                ' DayOfWeek gives Sunday as 0; remapping gives Monday..Sunday = 1..7, so index
                ' iWeekDayID - 1 is 0 for Monday and 6 for Sunday.
                iWeekDayID = DateTime.Today.DayOfWeek
                If iWeekDayID = 0 Then
                    iWeekDayID = 7
                End If
                ' Stops a queued negative-id warning while a scheduled user is being evaluated.
                _timerShutDownMsg.Enabled = False
                ' The matching user's UseType decides whether the schedule applies; UseType 1 or
                ' lower cancels any countdown.
                For iUser = 0 To __DB_Users.Length - 1
                    If __DB_Users(iUser).UserNo = __DB_ScheduleControl.mUserId Then
                        If __DB_Users(iUser).UseType > 1 Then
                            If fnGetScheduleDefine(__DB_Users(iUser).ScheduleNo) = False Then
                                Me.EventLog1.WriteEntry("t取得fnGetScheduleDefine失敗:" & __DB_Error, EventLogEntryType.Warning)
                                _timerWorkUserID.Enabled = True
                                Exit Sub
                            End If
                            iNewHour = CInt(Format(Now(), "HH"))
                            __dOldLogInTime = Now()
                            ' The loop only locates the current hour, so only iHour(iNewHour) of
                            ' today's row is examined.
                            For i = 0 To 23
                                If i = iNewHour Then
                                    ' A flag of 1 marks the current hour as allowed; any other
                                    ' value goes to the immediate warning below.
                                    If __DB_ScheduleDefine(iWeekDayID - 1).iHour(i) = 1 Then
                                        ' On a new user or after a pause, pending countdowns are
                                        ' cancelled and settings reloaded before the time check.
                                        If __iOldUserId <> __DB_ScheduleControl.mUserId Or __bIsSystemStop = True Then
                                            __bIsSystemStop = False
                                            __iOldUserId = __DB_ScheduleControl.mUserId
                                            _timerShutDown.Enabled = False
                                            _timerShutDownMsg.Enabled = False
                                            If fnGetSystemSetting() = False Then
                                                __DB_Error = "重新取得系統設定失敗！"
                                                Me.EventLog1.WriteEntry("Err_SystemOpen:" & __DB_Error, EventLogEntryType.Error)
                                                _timerWorkUserID.Enabled = True
                                                Exit Sub
                                            End If
                                        End If
                                        ' With a lead time, the countdown starts once UseOfTime +
                                        ' ShowMsgTime reaches the day's iUseTime. Example with
                                        ' iUseTime 120 and ShowMsgTime 5: UseOfTime 114 gives 119
                                        ' < 120 (no action); 115 gives 120, so the 5-minute
                                        ' warning shows and the timer is set to 300000 ms.
                                        If __DB_SelSetting.ShowMsgTime > 0 Then
                                            If __DB_Users(iUser).UseOfTime + __DB_SelSetting.ShowMsgTime < __DB_ScheduleDefine(iWeekDayID - 1).iUseTime Then
                                                ' Also cancels a countdown already running, for
                                                ' example after the allowance was raised in the
                                                ' database.
                                                _timerShutDown.Enabled = False
                                            Else
                                                ' The Enabled check shows the warning once per
                                                ' countdown instead of on every 15 s pass.
                                                If _timerShutDown.Enabled = False Then
                                                    OpenMsgBox("MyGoPa提示訊息|您今天的時間已經使用完畢，電腦將在" & __DB_SelSetting.ShowMsgTime & "分鐘後自動關機")
                                                    ' The shutdown handler acts only when the control
                                                    ' row reads -1. Once fnGetScheduleControl returns
                                                    ' that value, later passes take the negative-id
                                                    ' branch instead of this one.
                                                    fnUpdateScheduleControlmUserID(__enuLogInType.ShutDown)
                                                    If __DB_SelSetting.ShowMsgTime > 0 Then
                                                        _timerShutDown.Interval = __DB_SelSetting.ShowMsgTime * 60000
                                                    Else
                                                        _timerShutDown.Interval = 60000
                                                    End If
                                                    _timerShutDown.Enabled = True
                                                End If
                                            End If
                                        Else
                                            ' Without a lead time, the countdown starts when
                                            ' UseOfTime reaches the allowance, and the interval
                                            ' falls back to one minute.
                                            If __DB_Users(iUser).UseOfTime < __DB_ScheduleDefine(iWeekDayID - 1).iUseTime Then
                                                _timerShutDown.Enabled = False
                                            Else
                                                If _timerShutDown.Enabled = False Then
                                                    OpenMsgBox("MyGoPa提示訊息|您今天的時間已經使用完畢，電腦將在 1 分鐘後自動關機")
                                                    fnUpdateScheduleControlmUserID(__enuLogInType.ShutDown)
                                                    If __DB_SelSetting.ShowMsgTime > 0 Then
                                                        _timerShutDown.Interval = __DB_SelSetting.ShowMsgTime * 60000
                                                    Else
                                                        _timerShutDown.Interval = 60000
                                                    End If
                                                    _timerShutDown.Enabled = True
                                                End If

                                            End If
                                        End If
                                    Else
                                        ' Outside allowed hours the warning and countdown start
                                        ' right away, without the Enabled check used above.
                                        OpenMsgBox("MyGoPa提示訊息|目前時間為非開放使用時間，電腦將在 " & If(__DB_SelSetting.ShowMsgTime > 0, __DB_SelSetting.ShowMsgTime, 1) & " 分鐘後自動關機")
                                        fnUpdateScheduleControlmUserID(__enuLogInType.ShutDown)
                                        If __DB_SelSetting.ShowMsgTime > 0 Then
                                            _timerShutDown.Interval = __DB_SelSetting.ShowMsgTime * 60000
                                        Else
                                            _timerShutDown.Interval = 60000
                                        End If
                                        _timerShutDown.Enabled = True
                                        _timerWorkUserID.Enabled = True
                                    End If
                                    Exit For
                                End If
                            Next i
                        Else
                            _timerShutDown.Enabled = False
                            _timerShutDownMsg.Enabled = False
                        End If
                        Exit For
                    End If
                Next
            ElseIf __DB_ScheduleControl.mUserId = __enuLogInType.ManagerLogIn Then
                __dOldLogInTime = Now()
                If __iOldUserId <> __DB_ScheduleControl.mUserId Then
                    _timerShutDownMsg.Enabled = False
                    _timerShutDown.Enabled = False
                    __iOldUserId = __DB_ScheduleControl.mUserId
                End If
            ElseIf __DB_ScheduleControl.mUserId = __enuLogInType.NotLogIn Then
                ' The grace period applies only when the first user row has a password; with an
                ' empty one, id 0 is left alone.
                If __DB_Users(0).PassWord <> "" Then
                    ' Example: signed in at 10:00:00, a tick at 10:00:15 gives 15 < 30 and skips,
                    ' and the tick at 10:00:30 or later checks the login form flag.
                    If DateDiff(DateInterval.Second, __dOldLogInTime, Now) < 30 Then
                        GoTo ExitWorkUserID
                    End If
                    Call fnGetScheduleControl()
                    If __DB_ScheduleControl.mIsLogInFormShow = 0 Then
                        OpenMsgBox("MyGoPa提示訊息|在限定時間內未成功登入，電腦將在1分鐘後自動關機")
                        fnUpdateScheduleControlmUserID(__enuLogInType.ShutDown)
                        _timerShutDown.Interval = 60000
                        _timerShutDown.Enabled = True
                        _timerWorkUserID.Enabled = True
                        ' -1 matches no positive id, so a later successful login is seen as a
                        ' change.
                        __iOldUserId = -1
                    End If
                End If
            ElseIf __DB_ScheduleControl.mUserId < 0 Then
                __dOldLogInTime = Now()
                If __iOldUserId <> __DB_ScheduleControl.mUserId Then
                    __iOldUserId = __DB_ScheduleControl.mUserId
                    ' The message timer's 60 s interval from SystemOpen means the warning thread
                    ' starts a minute later and arms another minute before shutdown.
                    If _timerShutDownMsg.Enabled = False Then _timerShutDownMsg.Enabled = True
                End If
            End If
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_timerWorkuserId_Elapsed:" & ex.Message, EventLogEntryType.Error)
        End Try
' Reached by normal completion, by the GoTo jumps and after a caught exception, so the 15 s poll
' continues in each of those cases.
ExitWorkUserID:
        _timerWorkUserID.Enabled = True
    End Sub
    ' Monitor Three 
    Private Sub _timerCheckMyGoPaLife_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timerCheckMyGoPaLife.Elapsed
        'check mygopa
        Try
            ' The first tick comes 30 s after setup; afterwards the monitor process is checked
            ' every 2 s.
            _timerCheckMyGoPaLife.Enabled = False
            _timerCheckMyGoPaLife.Interval = 2000
            If fnISProcessRunByName(Replace(__sProcessName, ".exe", "")) = False Then
                If _timerShutDown.Enabled = False Then
                    ' Uses the sleeping flag from the last control row read by the user-schedule
                    ' handler; it is not re-read here.
                    If __DB_ScheduleControl.mIsSystemSleeping = __enuPowerSleeping.NonSleeping Then
                        OpenMsgBox("WinMonitor提示訊息|監控系統遭強制關閉，電腦將自動關機。")
                        fnUpdateScheduleControlmUserID(__enuLogInType.ShutDown)
                        ' Setting -1 and login-form flag 0 meets exactly the condition the
                        ' shutdown handler needs, so the 4 s countdown ends in WinShutDownNow.
                        fnUpdateScheduleControlFormShowType(0)
                        _timerShutDown.Interval = 4000
                        _timerShutDown.Enabled = True
                    End If
                End If
            End If
            _timerCheckMyGoPaLife.Enabled = True
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_timerCheckMyGoPaLife_Elapsed:" & ex.Message, EventLogEntryType.Error)
            _timerCheckMyGoPaLife.Enabled = True
        End Try
    End Sub
    ''' <summary>
    ''' One-shot. It hands the warning to a separate thread so this Elapsed call returns at once.
    ''' </summary>
    Private Sub _timerShutDownMsg_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timerShutDownMsg.Elapsed
        Try
            _timerShutDownMsg.Enabled = False
            If _threadShutDownMsg Is Nothing Then
                _threadShutDownMsg = New Threading.Thread(AddressOf ThreadShutDownMsg)
                _threadShutDownMsg.Start()
            Else
                ' A finished thread cannot be started again, so a new one is created.
                If _threadShutDownMsg.ThreadState = Threading.ThreadState.Stopped Then
                    _threadShutDownMsg = New Threading.Thread(AddressOf ThreadShutDownMsg)
                    _threadShutDownMsg.Start()
                Else
                    _threadShutDownMsg.Start()
                End If
            End If
        Catch ex As Exception
            Me.EventLog1.WriteEntry("timerShutDownMsg_Elapsed:" & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub
    Private Sub _timerShutDown_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timerShutDown.Elapsed
        Try
            _timerShutDown.Enabled = False
            ' Re-reads the control row so a countdown stops short when the row no longer reads -1
            ' or the login form is shown. In that case it polls every 10 s, and if the row cannot
            ' be read it shuts down anyway.
            If fnGetScheduleControl() = True Then
                If __DB_ScheduleControl.mUserId = __enuLogInType.ShutDown And __DB_ScheduleControl.mIsLogInFormShow = 0 Then
                    WinShutDownNow()
                Else
                    _timerShutDown.Interval = 10000
                    _timerShutDown.Enabled = True
                End If
            Else
                WinShutDownNow()
            End If
        Catch ex As Exception
            ' After an exception the timer resumes with its current interval.
            _timerShutDown.Enabled = True
            Me.EventLog1.WriteEntry("Err_timerShutDown_Elapsed: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs Win32Shutdown on each Win32_OperatingSystem instance with the action chosen by
    ''' ShutdownType. Any value other than Off or Restart means logoff. A non-zero
    ''' result falls back to the shutdown command in a hidden cmd.exe in the user's session.
    ''' </summary>
    Private Sub WinShutDownNow()
        Dim WinShutdown As String
        Try
            Dim objWMI, objProcess As Object
            Dim Returns As Single
            ' The moniker asks WMI to impersonate and enable the Debug and Shutdown privileges;
            ' objWMI is late-bound, so its calls resolve at run time.
            objWMI = GetObject("Winmgmts:" & _
            "{impersonationLevel=impersonate,(Debug,Shutdown)}")
            For Each objProcess In objWMI.InstancesOf("Win32_OperatingSystem")
                Select Case __DB_SelSetting.ShutdownType
                    Case enuShutdownType.Off
                        ' Win32Shutdown flags add up: 12 is power off (8) plus force (4), 6 is
                        ' reboot (2) plus force (4), and 0 is a plain logoff.
                        Returns = objProcess.Win32Shutdown(12, 0)
                    Case enuShutdownType.Restart
                        Returns = objProcess.Win32Shutdown(6, 0)
                    Case Else
                        Returns = objProcess.Win32Shutdown(0, 0)
                End Select

                If Not (Returns = 0) Then
                    Select Case __DB_SelSetting.ShutdownType
                        Case enuShutdownType.Off
                            ' -f forces running applications closed and -t 0 removes the delay,
                            ' matching the forced WMI flags above.
                            WinShutdown = "/c shutdown -s -f -t 0"
                        Case enuShutdownType.Restart
                            WinShutdown = "/c shutdown -r -f -t 0"
                        Case Else
                            WinShutdown = "/c shutdown -l -f -t 0"
                    End Select
                    CreateProcess("cmd.exe", Environment.SystemDirectory, WinShutdown, True)
                End If
            Next
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_WinShutDownNow:" & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Compares two images pixel by pixel over their shared area. It returns False when width or
    ''' height differ by more than 6 pixels, when more than 4 percent of the compared pixels differ,
    ''' or when loading fails.
    ''' </summary>
    Function fnCompareImage(ByVal sBefore As String, ByVal sAfter As String) As Boolean
        Dim bmpBefore As Bitmap = Nothing, bmpAfter As Bitmap = Nothing
        Try
            bmpBefore = CType(Image.FromFile(sBefore), Bitmap)
            bmpAfter = CType(Image.FromFile(sAfter), Bitmap)
            Dim MinWidth As Integer = Math.Min(bmpBefore.Width, bmpAfter.Width)
            Dim MinHeight As Integer = Math.Min(bmpBefore.Height, bmpAfter.Height)
            Dim i As Integer
            Dim diffCount As Long = 0, sameCount As Long = 0
            Dim resultpoint As Double
            For i = 0 To MinWidth - 1
                For j As Integer = 0 To MinHeight - 1
                    If bmpBefore.GetPixel(i, j).Equals(bmpAfter.GetPixel(i, j)) Then
                        sameCount = sameCount + 1
                    Else
                        diffCount = diffCount + 1
                    End If
                Next
            Next
            ' Example: a 1000x1000 overlap with 50000 differences gives 5 and fails; 30000
            ' differences gives 3 and passes.
            resultpoint = (diffCount * 100) / (sameCount + diffCount)
            If ((Math.Abs(bmpBefore.Width - bmpAfter.Width) > 6) Or (Math.Abs(bmpBefore.Height - bmpAfter.Height) > 6)) Then
                Return False
            End If
            If resultpoint > 4 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_fnCompareImage:" & ex.Message, EventLogEntryType.Error)
            Return False
        Finally
            If Not bmpBefore Is Nothing Then bmpBefore.Dispose()
            If Not bmpAfter Is Nothing Then bmpAfter.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Takes the name without ".exe". GetProcessesByName returns processes from all sessions, so an
    ''' instance in any session counts.
    ''' </summary>
    Friend Function fnRunCheckProcessByName(ByVal sProcessName As String) As Boolean
        Try
            Dim pro() As Process = Process.GetProcessesByName(sProcessName)
            If pro.Length > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_fnRuCheckProcessByName:" & ex.Message, EventLogEntryType.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Either file missing gives False before any image is loaded.
    ''' </summary>
    Friend Function fnImageCompare(ByVal sBeforeFile As String, ByVal sAfterFile As String) As Boolean
        Try
            If IO.File.Exists(sBeforeFile) And IO.File.Exists(sAfterFile) Then
                If fnCompareImage(sBeforeFile, sAfterFile) Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_fnImageCompare:" & ex.Message, EventLogEntryType.Error)
            Return False
        End Try
    End Function
    Friend Sub OpenMsgBox(ByVal sMsg As String)
        Try
            ' CreateProcess returns False instead of throwing, so launch failures land in
            ' __App_Error rather than this Catch. Every caller puts a "|" between a heading and
            ' the message text.
            CreateProcess("KIShowMsg.exe", Application.StartupPath, sMsg)
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_OpenMsgBox:" & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Starts the Windows time service, points it at the public Windows time server and resyncs,
    ''' each in a hidden cmd.exe. The 10, 20 and 10 s sleeps give each step time to finish, since
    ''' CreateProcess does not wait; the caller is blocked about 40 s.
    ''' </summary>
    Friend Sub UpdateSystemTime()
        Try
            Dim sCmd1 As String
            sCmd1 = "/c net start w32time"
            CreateProcess("cmd.exe", Environment.SystemDirectory, sCmd1, True)
            System.Threading.Thread.Sleep(10000)
            sCmd1 = "/c w32tm /config /update /manualpeerlist:time.windows.com"
            CreateProcess("cmd.exe", Environment.SystemDirectory, sCmd1, True)
            System.Threading.Thread.Sleep(20000)
            sCmd1 = "/c w32tm /resync"
            CreateProcess("cmd.exe", Environment.SystemDirectory, sCmd1, True)
            System.Threading.Thread.Sleep(10000)
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_UpdateSystemTime:" & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Private Sub ThreadShutDownMsg()
        Try
            Dim sMsg As String = "MyGoPa提示訊息|電腦將在1分後自動關機" & vbCrLf & "請結束相關開啟程式，以防止資料遺失！"
            OpenMsgBox(sMsg)
            fnUpdateScheduleControlmUserID(__enuLogInType.ShutDown)
            ' Setting Interval on a running System.Timers.Timer restarts its count, so it is set
            ' only when no countdown is running; an active countdown keeps its announced time.
            If _timerShutDown.Enabled = False Then
                _timerShutDown.Interval = 60000
                _timerShutDown.Enabled = True
            End If
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_ThreadShutDownMsg:" & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Win32_ComputerSystem.UserName gives the console user as DOMAIN\name and is null when nobody
    ''' is at the console; null and WMI errors both become "", which the login handler reads as no
    ''' one signed in.
    ''' </summary>
    Private Function fnCheckSystemLogInUser() As String
        Try
            Dim sLogInUser As String = ""
            Dim query As New ManagementObjectSearcher("SELECT UserName FROM Win32_ComputerSystem")
            Dim queryCollection As Management.ManagementObjectCollection = query.Get()
            Dim m As ManagementObject
            For Each m In queryCollection
                If Not m("UserName") Is Nothing Then
                    sLogInUser = m("UserName")
                Else
                    sLogInUser = ""
                End If
            Next
            queryCollection.Dispose()
            query.Dispose()
            Return sLogInUser
        Catch ex As Exception
            Me.EventLog1.WriteEntry("Err_fnCheckSystemLogInUser::" & ex.Message, EventLogEntryType.Error)
            Return ""
        End Try
    End Function

End Class
