CREATE TABLE tblSettings (ID INTEGER PRIMARY KEY AUTOINCREMENT, SettingName TEXT(255), SettingValue MEMO);
CREATE TABLE tblUsers (ID INTEGER PRIMARY KEY AUTOINCREMENT, UserName TEXT(50), UserPassword TEXT(50), UserRole TEXT(50), UserEmail TEXT(100), UserPhone TEXT(50), LastLoginTime DATETIME, LastLogoutTime DATETIME);
INSERT INTO tblUsers (UserName, UserPassword, UserRole, UserEmail) VALUES ('admin', 'admin', 'Администратор', 'admin@localhost');
