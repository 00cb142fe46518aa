' Loads the monitor's database tables into the shared arrays and records declared in modDIM,
' writes current-user and login-form state back to the schedule-control table, and checks whether
' a named process is running. Each loader runs one query through __SQLite, gets back a
' two-dimensional string array read as row then column, and copies each column into a field by its
' position in the SELECT list. Column order and field mapping must therefore change together.
' Loaders return True on success and fall through to the Boolean default False on query failure,
' empty results or exceptions, reporting through __DB_Error or through Addlog.
Imports System.Management
Module modFunction
    ''' <summary>
    ''' Event log target for Addlog; SystemOpen hands it the service's EventLog1, and until then every
    ''' Addlog write fails and is silently discarded.
    ''' </summary>
    Friend WithEvents EventLog1 As System.Diagnostics.EventLog

    ''' <summary>
    ''' Reads at most one row (LIMIT 0,1 means offset 0, count 1) into __DB_ScheduleControl, so the
    ''' outer loop runs at most once; an empty table sets __DB_Error and returns False while the
    ''' previous values stay in place.
    ''' </summary>
    Friend Function fnGetScheduleControl() As Boolean
        Dim sSQL As String = ""
        Dim sValue(,) As String = New String(0, 0) {}
        Dim i, ii As Short

        Try

            sSQL = "Select mUserId,mIsLogInFormShow,mIsSystemSleeping,mSystemMode from WMScheduleControl limit 0,1"
            If (__SQLite.SelectTable(sSQL, sValue) = False) Then
                __DB_Error = __SQLite.GetErrMsg()
                Exit Function
            End If
            If (sValue.GetLength(0) > 0) Then
                For i = 0 To sValue.GetLength(0) - 1
                    For ii = 0 To sValue.GetLength(1) - 1
                        Select Case ii
                            Case 0
                                __DB_ScheduleControl.mUserId = sValue(i, ii)
                            Case 1
                                __DB_ScheduleControl.mIsLogInFormShow = sValue(i, ii)
                            Case 2
                                __DB_ScheduleControl.mIsSystemSleeping = sValue(i, ii)
                            Case 3
                                __DB_ScheduleControl.mSystemMode = sValue(i, ii)
                        End Select
                    Next
                Next
            Else
                __DB_Error = "系統找不到任何共用設定"
                Exit Function
            End If
            Return True
        Catch ex As Exception
            ' Exceptions are only logged here, so __DB_Error may still hold an older message while
            ' the function returns False.
            Addlog("Err_fnGetScheduleControl:" & ex.Message, EventLogEntryType.Error)
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds __DB_Users from WMUsers ordered by mNo, so an array index is a position, not the
    ''' user number; users numbered 2, 5 and 9 land at indexes 0, 1 and 2.
    ''' </summary>
    Friend Function fnGetUsers() As Boolean
        Dim sSQL As String = ""
        Dim sValue(,) As String = New String(0, 0) {}
        Dim i, ii As Short

        Try

            sSQL = "Select mNo,cName,cPassWord,mUseType,mAccountType,mScheduleNo,cScheduleName,mErrCount"
            sSQL &= ",mUseOfTime,cLastUseDate,cAccountUseDate,cCreateTime from WMUsers order by mNo"
            If (__SQLite.SelectTable(sSQL, sValue) = False) Then
                __DB_Error = __SQLite.GetErrMsg()
                Exit Function
            End If
            ' Resetting before the emptiness check means an empty table leaves one default element
            ' instead of the previous list, while the function returns False with __DB_Error set.
            ReDim __DB_Users(0)
            If (sValue.GetLength(0) > 0) Then
                For i = 0 To sValue.GetLength(0) - 1
                    ' ReDim Preserve grows the array by one element per row and keeps the users
                    ' already copied.
                    ReDim Preserve __DB_Users(i)
                    For ii = 0 To sValue.GetLength(1) - 1
                        Select Case ii
                            Case 0
                                __DB_Users(i).UserNo = sValue(i, ii)
                            Case 1
                                __DB_Users(i).UserName = sValue(i, ii)
                            Case 2
                                __DB_Users(i).PassWord = sValue(i, ii)
                            Case 3
                                __DB_Users(i).UseType = sValue(i, ii)
                            Case 4
                                __DB_Users(i).AccountType = sValue(i, ii)
                            Case 5
                                __DB_Users(i).ScheduleNo = sValue(i, ii)
                            Case 6
                                __DB_Users(i).ScheduleName = sValue(i, ii)
                            Case 7
                                __DB_Users(i).ErrCount = sValue(i, ii)
                            Case 8
                                __DB_Users(i).UseOfTime = sValue(i, ii)
                            Case 9
                                __DB_Users(i).LastUseDate = sValue(i, ii)
                            Case 10
                                __DB_Users(i).AccountUseDate = sValue(i, ii)
                            Case 11
                                __DB_Users(i).CreateTime = sValue(i, ii)
                        End Select
                    Next
                Next
            Else
                __DB_Error = "系統找不到任何使用者設定"
                Exit Function
            End If
            Return True
        Catch ex As Exception
            Addlog("Err_fnGetUser:" & ex.Message, EventLogEntryType.Error)
        End Try
    End Function
    ''' <summary>
    ''' Writes the current user and the login-form flag in one statement; with no WHERE clause it
    ''' updates every row, matching fnGetScheduleControl, which reads the table as a single row.
    ''' Example: iUserId 3 and flag 1 give Update WMScheduleControl Set
    ''' mUserId=3,mIsLogInFormShow=1.
    ''' </summary>
    Friend Function fnIniScheduleControl(ByVal iUserId As Short, ByVal iIsLogInFormShow As Short) As Boolean
        Try

            Dim sSql As String = "Update WMScheduleControl Set mUserId=" & iUserId & _
            ",mIsLogInFormShow=" & iIsLogInFormShow
            If (__SQLite.UpdateTable(sSql) = False) Then
                __DB_Error = __SQLite.GetErrMsg()
                Return False
            End If
            Return True
        Catch ex As Exception
            Addlog("Err_fnIniScheduleControl:" & ex.Message, EventLogEntryType.Error)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Changes only the login-form flag and leaves mUserId as stored; like fnIniScheduleControl it
    ''' applies to every row of the table.
    ''' </summary>
    Friend Function fnUpdateScheduleControlFormShowType(ByVal iIsLogInFormShow As Short) As Boolean
        Try

            Dim sSql As String = "Update WMScheduleControl Set mIsLogInFormShow=" & iIsLogInFormShow
            If (__SQLite.UpdateTable(sSql) = False) Then
                __DB_Error = __SQLite.GetErrMsg()
                Return False
            End If
            Return True
        Catch ex As Exception
            Addlog("Err_fnIniScheduleControl:" & ex.Message, EventLogEntryType.Error)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Changes only mUserId; on an exception it logs and then falls off the end, returning the
    ''' Boolean default False.
    ''' </summary>
    Friend Function fnUpdateScheduleControlmUserID(ByVal iUserID As Short) As Boolean
        Try

            Dim sSql As String = "Update WMScheduleControl Set mUserId=" & iUserID
            If (__SQLite.UpdateTable(sSql) = False) Then
                __DB_Error = __SQLite.GetErrMsg()
                Return False
            End If
            Return True
        Catch ex As Exception
            Addlog("Err_ fnUpdateScheduleControlmUserID:" & ex.Message, EventLogEntryType.Error)
        End Try
    End Function

    ''' <summary>
    ''' Writes one event log entry, and callers pass EventLogEntryType values for iType. Every
    ''' exception from the write is swallowed, so the catch blocks that call this cannot throw a
    ''' second time.
    ''' </summary>
    Friend Sub Addlog(ByVal sLog As String, ByVal iType As [Enum])
        Try
            EventLog1.WriteEntry(sLog, iType)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Loads the schedule day definitions, either all of them when iScheduleID is 0 (the default)
    ''' or only the rows of that schedule number, ordered by schedule then weekday. Failures go to
    ''' the event log rather than __DB_Error, and an empty result leaves __DB_ScheduleDefine
    ''' unchanged.
    ''' </summary>
    Friend Function fnGetScheduleDefine(Optional ByVal iScheduleID As Short = 0) As Boolean
        Dim sSQL As String = ""
        Dim sValue(,) As String = New String(0, 0) {}
        Dim i, ii As Short
        Dim iHourIndex As Short = 0
        Try
            If (iScheduleID = 0) Then

                sSQL = "Select mScheduleNo,cScheduleName,mWeekDay,mIsWork,mWorkHour,mUseTime,mUseInterNet,"
                sSQL &= "mHour0,mHour1,mHour2,mHour3,mHour4,mHour5,mHour6,mHour7,mHour8,mHour9,mHour10,mHour11,"
                sSQL &= "mHour12, mHour13,mHour14,mHour15,mHour16,mHour17,mHour18,mHour19,mHour20,mHour21,mHour22,mHour23"
                sSQL &= " from WMScheduleDefine order by mScheduleNo,mWeekDay"
            Else

                sSQL = "Select mScheduleNo,cScheduleName,mWeekDay,mIsWork,mWorkHour,mUseTime,mUseInterNet,"
                sSQL &= "mHour0,mHour1,mHour2,mHour3,mHour4,mHour5,mHour6,mHour7,mHour8,mHour9,mHour10,mHour11,"
                sSQL &= "mHour12, mHour13,mHour14,mHour15,mHour16,mHour17,mHour18,mHour19,mHour20,mHour21,mHour22,mHour23"
                sSQL &= " from WMScheduleDefine "
                sSQL &= " where mScheduleNo = " & iScheduleID
                sSQL &= " order by mScheduleNo,mWeekDay"
            End If
            If (__SQLite.SelectTable(sSQL, sValue) = False) Then
                Addlog("Err_fnGetScheduleDefine:" & __SQLite.GetErrMsg(), EventLogEntryType.Error)
                Exit Function
            End If
            If (sValue.GetLength(0) > 0) Then
                ' The array is reset only once rows are known to exist, then grown by one element
                ' per row.
                ReDim __DB_ScheduleDefine(0)
                For i = 0 To sValue.GetLength(0) - 1
                    ' The hour slot counter restarts for each row, so every row's iHour array
                    ' starts at index 0.
                    iHourIndex = 0
                    ReDim Preserve __DB_ScheduleDefine(i)
                    For ii = 0 To sValue.GetLength(1) - 1
                        Select Case ii
                            Case 0
                                __DB_ScheduleDefine(i).iScheduleNo = sValue(i, ii)
                            Case 1
                                __DB_ScheduleDefine(i).sSheduleName = sValue(i, ii)
                            Case 2
                                __DB_ScheduleDefine(i).iWeekDay = sValue(i, ii)
                            Case 3
                                __DB_ScheduleDefine(i).iIsWork = sValue(i, ii)
                            Case 4
                                __DB_ScheduleDefine(i).iWorkHour = sValue(i, ii)
                            Case 5
                                __DB_ScheduleDefine(i).iUseTime = sValue(i, ii)
                            Case 6
                                __DB_ScheduleDefine(i).iUseInterNet = sValue(i, ii)
                        End Select
                        ' Columns after index 6 are mHour0 through mHour23, and each one grows
                        ' iHour by one. Column 7 fills iHour(0) and column 30 fills iHour(23),
                        ' leaving 24 entries per row.
                        If (ii > 6) Then
                            ReDim Preserve __DB_ScheduleDefine(i).iHour(iHourIndex)
                            __DB_ScheduleDefine(i).iHour(iHourIndex) = sValue(i, ii)
                            iHourIndex += 1
                        End If
                    Next
                Next
            Else
                Addlog("Err_fnGetScheduleDefine:系統找不到任何日期排程設定", EventLogEntryType.Error)
                Exit Function
            End If
            Return True
        Catch ex As Exception
            Addlog("Err_fnGetScheduleDefine:" & ex.Message, EventLogEntryType.Error)
        End Try
    End Function
    ''' <summary>
    ''' Loads the schedule list ordered by mNo into __DB_Schedules. An empty table returns False and
    ''' keeps the previous array, because the reset happens only inside the non-empty branch.
    ''' Exceptions are stored in __DB_Error with a function-name prefix rather than logged.
    ''' </summary>
    Friend Function fnGetSchedule() As Boolean
        Dim sSQL As String = ""
        Dim sValue(,) As String = New String(0, 0) {}
        Dim i, ii As Short

        Try

            sSQL = "Select mNo,cName,cCreateTime from WMSchedule order by mNo"
            If (__SQLite.SelectTable(sSQL, sValue) = False) Then
                __DB_Error = __SQLite.GetErrMsg()
                Exit Function
            End If
            If (sValue.GetLength(0) > 0) Then
                ReDim __DB_Schedules(0)
                For i = 0 To sValue.GetLength(0) - 1
                    ReDim Preserve __DB_Schedules(i)
                    For ii = 0 To sValue.GetLength(1) - 1
                        Select Case ii
                            Case 0
                                __DB_Schedules(i).No = sValue(i, ii)
                            Case 1
                                __DB_Schedules(i).Name = sValue(i, ii)
                            Case 2
                                __DB_Schedules(i).CreateTime = sValue(i, ii)
                        End Select
                    Next
                Next
            Else
                __DB_Error = "系統找不到任何共用設定"
                Exit Function
            End If
            Return True
        Catch ex As Exception
            __DB_Error = "fnGetSchedule:" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Copies every name/value row of WMSystemSetting into __DB_Setting, then scans those rows to
    ''' fill the typed fields of __DB_SelSetting. Names match case-insensitively through ToLower and
    ''' unknown names are ignored. Because rows come ordered by mNo, a name that appears twice takes
    ''' the value of the later row.
    ''' </summary>
    Friend Function fnGetSystemSetting() As Boolean
        Try
            Dim sSQL As String = ""
            Dim sValue(,) As String = New String(0, 0) {}
            Dim i, ii As Short

            sSQL = "Select cGroupName,cSettingName,cSettingValue from WMSystemSetting order by mNo"
            If (__SQLite.SelectTable(sSQL, sValue) = False) Then
                __DB_Error = __SQLite.GetErrMsg()
                Exit Function
            End If

            ReDim __DB_Setting(0)
            If (sValue.GetLength(0) > 0) Then
                For i = 0 To sValue.GetLength(0) - 1
                    ReDim Preserve __DB_Setting(i)
                    With __DB_Setting(i)
                        For ii = 0 To sValue.GetLength(1) - 1
                            Select Case ii
                                Case 0
                                    .sGroupName = sValue(i, ii)
                                Case 1
                                    .sName = sValue(i, ii)
                                Case 2
                                    .sValue = sValue(i, ii)
                            End Select
                        Next
                    End With
                Next
                ' systemname , maxuser , maxschedule ,istimetampercheck
                __DB_SelSetting.SystemName = ""
                ' SystemName and these four fields are reset before the scan. CutScreenTime,
                ' ShutdownType, ShowMsgTime, AutoWishdom, RegisterType and IsTrialOverDay are not
                ' reset, so they keep an earlier call's value when their row is missing.
                __DB_SelSetting.MaxUser = 0
                __DB_SelSetting.MaxSchedule = 0
                __DB_SelSetting.IsTimeTamperCheck = 0
                __DB_SelSetting.IsUpdateSystemTime = 0
                For i = 0 To __DB_Setting.Length - 1
                    Select Case __DB_Setting(i).sName.ToLower
                        Case "systemname"
                            __DB_SelSetting.SystemName = __DB_Setting(i).sValue
                        Case "maxuser"
                            __DB_SelSetting.MaxUser = __DB_Setting(i).sValue
                        Case "maxschedule"
                            ' Val reads the leading number and gives 0 for text it cannot parse,
                            ' so 12abc gives 12 and an empty value gives 0.
                            __DB_SelSetting.MaxSchedule = Val(__DB_Setting(i).sValue)
                        Case "istimetampercheck"
                            __DB_SelSetting.IsTimeTamperCheck = Val(__DB_Setting(i).sValue)
                        Case "cutscreentime"
                            __DB_SelSetting.CutScreenTime = Val(__DB_Setting(i).sValue)
                            ' Clamped to the range 1 to 15: 0 or -3 becomes 1, 20 becomes 15, and
                            ' 7 stays 7.
                            If (__DB_SelSetting.CutScreenTime <= 0) Then
                                __DB_SelSetting.CutScreenTime = 1
                            ElseIf (__DB_SelSetting.CutScreenTime >= 15) Then
                                __DB_SelSetting.CutScreenTime = 15
                            End If
                        Case "isupdatesystemtime"
                            __DB_SelSetting.IsUpdateSystemTime = Val(__DB_Setting(i).sValue)
                        Case "shutdowntype"
                            __DB_SelSetting.ShutdownType = Val(__DB_Setting(i).sValue)
                        Case "showmsgtime"
                            __DB_SelSetting.ShowMsgTime = Val(__DB_Setting(i).sValue)
                        Case "autowishdom"
                            __DB_SelSetting.AutoWishdom = Val(__DB_Setting(i).sValue)
                        Case "registertype"
                            __DB_SelSetting.RegisterType = Val(__DB_Setting(i).sValue)
                        Case "istrialoverday"
                            __DB_SelSetting.IsTrialOverDay = Val(__DB_Setting(i).sValue)
                    End Select
                Next
            Else
                __DB_Error = "系統找不到任何系統設定"
                Exit Function
            End If
            Return True
        Catch ex As Exception
            ' Exceptions replace __DB_Error with the bare message, and the function returns False.
            __DB_Error = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Reports whether any process with this name exists; GetProcessesByName expects the name
    ''' without the .exe extension. The match count is written as an Information event on every
    ''' call, and any exception returns False, the same result as no match.
    ''' </summary>
    Friend Function fnISProcessRunByName(ByVal sProcessName As String) As Boolean
        Try
            Dim pro() As Process = Process.GetProcessesByName(sProcessName)
            Addlog("ProcessByNameLength=" & pro.Length, EventLogEntryType.Information)
            If (pro.Length > 0) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Addlog("Err_fnCheckProcessByName:" & ex.Message, EventLogEntryType.Error)
            Return False
        End Try
    End Function
End Module
