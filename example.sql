-- Example data for a try of KIMonitor: run `sqlite3 /usr/share/MGP/MGPMonitor.db3 < example.sql`
-- on a database made by ./start from src/MGPMonitor.sql. One manager (id 1) and one user (id 2) on a
-- schedule that allows every hour with 120 minutes a day, and the settings that fnGetSystemSetting reads.
INSERT INTO WMUsers (mNo, cName, cPassWord, mUseType, mAccountType, mScheduleNo, cScheduleName, mUseOfTime) VALUES
    (1, 'Manager', 'secret', 1, 1, 0, '', 0),
    (2, 'Child', '', 2, 2, 1, 'Everyday', 0);
INSERT INTO WMSchedule (mNo, cName) VALUES (1, 'Everyday');
INSERT INTO WMScheduleDefine VALUES
    (1, 'Everyday', 1, 1, 8, 120, 1, 1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1),
    (1, 'Everyday', 2, 1, 8, 120, 1, 1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1),
    (1, 'Everyday', 3, 1, 8, 120, 1, 1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1),
    (1, 'Everyday', 4, 1, 8, 120, 1, 1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1),
    (1, 'Everyday', 5, 1, 8, 120, 1, 1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1),
    (1, 'Everyday', 6, 1, 8, 120, 1, 1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1),
    (1, 'Everyday', 7, 1, 8, 120, 1, 1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1,1);
INSERT INTO WMSystemSetting (mNo, cGroupName, cSettingName, cSettingValue) VALUES
    (1, 'System', 'SystemName', 'KIMonitor'),
    (2, 'System', 'MaxUser', '5'),
    (3, 'System', 'MaxSchedule', '5'),
    (4, 'System', 'IsTimeTamperCheck', '0'),
    (5, 'System', 'CutScreenTime', '5'),
    (6, 'System', 'IsUpdateSystemTime', '0'),
    (7, 'System', 'ShutdownType', '0'),
    (8, 'System', 'ShowMsgTime', '5'),
    (9, 'System', 'AutoWishdom', '0'),
    (10, 'System', 'RegisterType', '0'),
    (11, 'System', 'IsTrialOverDay', '0');
