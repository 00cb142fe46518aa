''' <summary>
''' Checks fnGetSystemSetting: values are read by setting name into __DB_SelSetting, CutScreenTime
''' is clamped into 1 to 15 (20 gives 15, 0 gives 1), and an empty table returns False with a
''' message in __DB_Error.
''' </summary>
Module SettingsTests
    Sub SettingsLoad()
        OpenDatabase("INSERT INTO WMSystemSetting VALUES (1,'System','SystemName','Home'),(2,'System','CutScreenTime','20'),(3,'System','ShowMsgTime','5')")
        Check(fnGetSystemSetting(), "settings load: " & __DB_Error)
        Check(__DB_SelSetting.SystemName = "Home" And __DB_SelSetting.ShowMsgTime = 5, "values read by name")
        Check(__DB_SelSetting.CutScreenTime = 15, "CutScreenTime 20 clamped to 15")
        Exec("UPDATE WMSystemSetting SET cSettingValue='0' WHERE cSettingName='CutScreenTime'")
        Check(fnGetSystemSetting() And __DB_SelSetting.CutScreenTime = 1, "CutScreenTime 0 clamped to 1")
        Exec("DELETE FROM WMSystemSetting")
        Check(Not fnGetSystemSetting(), "blank table gives False")
        Check(__DB_Error = "系統找不到任何系統設定", "blank table message: " & __DB_Error)
    End Sub
End Module
