' Declares the enumerations and the module-wide shared state for the monitor. This state covers
' one shared SQLite tool instance, the previous login and clock snapshots, and the database paths.
' It also holds the in-memory copies of users, schedules, schedule control and settings, which the
' loaders in modFunction fill and the rest of the program reads.
Module modDIM
    Enum enuTrialOverDay
        NonTrialOver = 0
        TrialOver = 1
    End Enum
    Enum __enuLogInType
        ShutDown = -1
        NotLogIn = 0
        ManagerLogIn = 1
    End Enum
    Enum __enuSystemMode
        LogInMode = 1
        UserMode = 2
        StopMode = 0
    End Enum
    Enum __enuISWork
        No = 0
        Yes = 1
    End Enum
    Enum __enuPowerSleeping
        NonSleeping = 0
        Sleeped = 1
    End Enum

    Enum enuShutdownType
        Off = 0
        Restart = 1
        Logout = 2
    End Enum
    Enum enuRegisterMode
        NonRegister = 0
        Register = 1
    End Enum

    ' Records filled by the loaders in modFunction, one field per selected column.
    Structure stuUsers
        Dim UserNo As Short
        Dim UserName As String
        Dim PassWord As String
        Dim UseType As Short
        Dim AccountType As Short
        Dim ScheduleNo As Short
        Dim ScheduleName As String
        Dim ErrCount As Short
        Dim UseOfTime As Integer
        Dim LastUseDate As String
        Dim AccountUseDate As String
        Dim CreateTime As String
    End Structure
    Structure stuSchedules
        Dim No As Short
        Dim Name As String
        Dim CreateTime As String
    End Structure
    Structure stuScheduleControl
        Dim mUserId As Short
        Dim mIsLogInFormShow As Short
        Dim mIsSystemSleeping As Short
        Dim mSystemMode As Short
    End Structure
    Structure stuScheduleDefine
        Dim iScheduleNo As Short
        Dim sSheduleName As String
        Dim iWeekDay As Short
        Dim iIsWork As Short
        Dim iWorkHour As Short
        Dim iUseTime As Integer
        Dim iUseInterNet As Short
        ' One flag per hour, 0 to 23.
        Dim iHour() As Short
    End Structure
    Structure stuSetting
        Dim sGroupName As String
        Dim sName As String
        Dim sValue As String
    End Structure
    Structure stuSelSysSetting
        Dim SystemName As String
        Dim MaxUser As Short
        Dim MaxSchedule As Short
        Dim IsTimeTamperCheck As Short
        Dim CutScreenTime As Short
        Dim IsUpdateSystemTime As Short
        Dim ShutdownType As Short
        Dim ShowMsgTime As Integer
        Dim AutoWishdom As Short
        Dim RegisterType As Short
        Dim IsTrialOverDay As Short
    End Structure
    ' Nothing reads a member; VB needs one for a structure.
    Structure stuKeyboard
        Dim KeyCode As Integer
    End Structure

    ''' <summary>
    ''' Single helper shared by every query and update in modFunction; when a query fails the
    ''' loaders copy its error text into __DB_Error, except fnGetScheduleDefine, which sends it to
    ''' the event log.
    ''' </summary>
    Friend __SQLite As New SSSqliteTools.SQLiteTools
    Friend __sOldLogInName As String = ""
    Friend __dOldLogInTime As Date = Now
    Friend __iOldUserId As Short = 0
    Friend __dOldComputerTime As Date = Now
    Friend __sDBFile As String = ""
    Friend __sDBPassword As String = ""
    Friend __sProgramFile As String
    Friend __sProgramData As String
    Friend __sProcessName As String
    Friend __bIsDBOpen As Boolean
    Friend __DB_Error As String
    Friend __App_Error As String

    Friend __bIsSystemStop As Boolean
    Friend __sImageSnapFolder As String
    Friend __DB_Users() As stuUsers
    Friend __DB_Schedules() As stuSchedules
    Friend __DB_ScheduleControl As stuScheduleControl
    Friend __DB_ScheduleDefine() As stuScheduleDefine
    Friend __DB_Setting() As stuSetting
    Friend __DB_SelSetting As stuSelSysSetting
    Friend __SysKeyboard As stuKeyboard


End Module
