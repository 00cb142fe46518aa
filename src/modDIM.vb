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
    Friend __sImageSnapForder As String
    Friend __DB_Users() As stuUsers
    Friend __DB_Schedules() As stuSchedules
    Friend __DB_ScheduleControl As stuScheduleControl
    Friend __DB_ScheduleDefine() As stuScheduleDefine
    Friend __DB_Setting() As stuSetting
    Friend __DB_SelSetting As stuSelSysSetting
    Friend __SysKeyboard As stuKeyboard


End Module
