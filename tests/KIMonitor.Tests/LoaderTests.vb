''' <summary>
''' Exercises the database loaders on a fresh schema database. fnGetUsers, fnGetScheduleControl,
''' fnGetSchedule and fnGetScheduleDefine are fed rows inserted out of key order, then run again on
''' emptied tables to check the failure messages they leave in __DB_Error. fnIniScheduleControl is
''' checked by reading back the control row it writes.
''' </summary>
Module LoaderTests
    Sub Loaders()
        ' Twenty-three zeros then a 1 fill the 24 hour columns, so only the last hour is flagged.
        Dim sHours As String = String.Join(",", Enumerable.Repeat("0", 23)) & ",1"
        OpenDatabase("UPDATE WMScheduleControl SET mUserId=2,mSystemMode=2;" &
                     "INSERT INTO WMUsers (mNo,cName,cPassWord,mUseType,mScheduleNo,mUseOfTime) VALUES (5,'b','',2,1,30),(2,'a','pw',2,1,90);" &
                     "INSERT INTO WMSchedule (mNo,cName) VALUES (1,'Weekdays');" &
                     "INSERT INTO WMScheduleDefine VALUES (1,'Weekdays',2,1,8,120,0," & sHours & "),(1,'Weekdays',1,1,8,60,0," & sHours & ")")
        Check(fnGetUsers(), "users load: " & __DB_Error)
        ' Users went in as number 5 then 2, so index 0 holding number 2 shows the loader orders by
        ' mNo.
        Check(__DB_Users.Length = 2 And __DB_Users(0).UserNo = 2 And __DB_Users(0).PassWord = "pw" And __DB_Users(1).UseOfTime = 30, "users in mNo order")
        Check(fnGetScheduleControl(), "control load: " & __DB_Error)
        Check(__DB_ScheduleControl.mUserId = 2 And __DB_ScheduleControl.mSystemMode = 2, "control row read")
        Check(fnGetSchedule() And __DB_Schedules(0).Name = "Weekdays", "schedule load: " & __DB_Error)
        Check(fnGetScheduleDefine(1), "schedule define load")
        ' Definitions went in as weekday 2 then 1, so index 0 must be weekday 1 with its 60.
        Check(__DB_ScheduleDefine(0).iWeekDay = 1 And __DB_ScheduleDefine(0).iUseTime = 60, "days in weekday order")
        Check(__DB_ScheduleDefine(1).iHour.Length = 24 And __DB_ScheduleDefine(1).iHour(23) = 1 And __DB_ScheduleDefine(1).iHour(0) = 0, "24 hour flags")

        Exec("DELETE FROM WMUsers; DELETE FROM WMScheduleControl; DELETE FROM WMSchedule; DELETE FROM WMScheduleDefine")
        Check(Not fnGetUsers() And __DB_Error = "系統找不到任何使用者設定", "empty users: " & __DB_Error)
        Check(Not fnGetScheduleControl() And __DB_Error = "系統找不到任何共用設定", "empty control: " & __DB_Error)
        ' Cleared because the message expected for empty schedules equals the one
        ' fnGetScheduleControl just set, and a stale value would pass the check.
        __DB_Error = ""
        Check(Not fnGetSchedule() And __DB_Error = "系統找不到任何共用設定", "empty schedules: " & __DB_Error)
        Check(Not fnGetScheduleDefine(1) And __DB_ScheduleDefine.Length = 2, "empty schedule define keeps the old rows")
    End Sub

    Sub ControlRowWritten()
        OpenDatabase("")
        Check(fnIniScheduleControl(3, 1), "control row write: " & __DB_Error)
        Dim sValue(,) As String = Nothing
        Check(__SQLite.SelectTable("SELECT mUserId,mIsLogInFormShow FROM WMScheduleControl", sValue), __SQLite.GetErrMsg())
        Check(sValue.GetLength(0) = 1 And sValue(0, 0) = "3" And sValue(0, 1) = "1", "row reads 3,1")
    End Sub
End Module
