' Console runner: runs each test, prints PASS or FAIL per test and ends with "N passed, N failed".
Module Program
    ''' <summary>
    ''' Tallies that Run updates and Main reads for the summary line and the exit code.
    ''' </summary>
    Private _iPassed As Integer
    Private _iFailed As Integer

    Function Main() As Integer
        ' Removes the message log of an earlier run, because ServiceTests.MessageShown searches
        ' that file for text and would otherwise match old lines.
        IO.File.Delete(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "KIShowMsg.log"))
        Run("settings load", AddressOf SettingsTests.SettingsLoad)
        Run("users, control and schedule loaders", AddressOf LoaderTests.Loaders)
        Run("control row written", AddressOf LoaderTests.ControlRowWritten)
        Run("image compare", AddressOf ImageTests.ImageCompare)
        Run("service start and stop", AddressOf ServiceTests.StartStop)
        Run("login watch", AddressOf ServiceTests.LoginWatch)
        Run("trial check", AddressOf ServiceTests.TrialCheck)
        Run("schedule enforcement", AddressOf ServiceTests.ScheduleEnforcement)
        Run("liveness watch", AddressOf ServiceTests.LivenessWatch)
        Run("system commands cannot run here", AddressOf ServiceTests.SystemCommands)
        Run("soft key", AddressOf SoftKeyTests.SoftKey)
        Console.WriteLine(_iPassed & " passed, " & _iFailed & " failed")
        ' Exit code 0 only when no test failed, so a calling script can tell success from failure.
        Return If(_iFailed = 0, 0, 1)
    End Function

    ''' <summary>
    ''' A test passes when it returns without throwing; Check raises the exception that marks a
    ''' failure, and any other exception counts the same way.
    ''' </summary>
    Private Sub Run(ByVal sName As String, ByVal test As Action)
        Try
            test()
            _iPassed += 1
            Console.WriteLine("PASS " & sName)
        Catch ex As Exception
            _iFailed += 1
            Console.WriteLine("FAIL " & sName & ": " & ex.ToString())
        End Try
    End Sub

    Sub Check(ByVal bCondition As Boolean, ByVal sWhat As String)
        If Not bCondition Then Throw New Exception(sWhat)
    End Sub

    ''' <summary>
    ''' Makes a fresh SQLite file from the shipped schema, connects KIMonitor's shared __SQLite to it
    ''' and runs sSQL there.
    ''' </summary>
    Function OpenDatabase(ByVal sSQL As String) As String
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "KIMonitorTest" & Guid.NewGuid().ToString("N") & ".db3")
        ' An empty file is written first because DBConnect opens with FailIfMissing=True and
        ' refuses a path that does not exist.
        IO.File.WriteAllBytes(sFile, New Byte() {})
        Check(__SQLite.DBConnect(sFile, ""), "connect: " & __SQLite.GetErrMsg())
        ' Schema and sSQL run as one batch through UpdateTable, so sSQL can fill tables the schema
        ' just created.
        Exec(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MGPMonitor.sql")) & sSQL)
        Return sFile
    End Function

    Sub Exec(ByVal sSQL As String)
        Check(__SQLite.UpdateTable(sSQL), sSQL & ": " & __SQLite.GetErrMsg())
    End Sub
End Module
