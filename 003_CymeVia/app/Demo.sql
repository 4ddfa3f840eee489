CREATE TABLE tblSettings (ID INTEGER PRIMARY KEY AUTOINCREMENT, SettingName TEXT(255), SettingValue MEMO);
CREATE TABLE tblUsers (ID INTEGER PRIMARY KEY AUTOINCREMENT, UserName TEXT(50), UserPassword TEXT(50), UserRole TEXT(50), UserEmail TEXT(100), UserPhone TEXT(50), LastLoginTime DATETIME, LastLogoutTime DATETIME);
INSERT INTO tblUsers (UserName, UserPassword, UserRole, UserEmail) VALUES ('admin', 'admin', 'Администратор', 'admin@localhost');
-- import, export, reports
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('WebTemplatesFolder', '~/Templates');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('WebDocumentsFolder', '~/Documents');
CREATE TABLE tblDocuments (ID INTEGER PRIMARY KEY AUTOINCREMENT, FilePath TEXT(255), FileName TEXT(255), FileSize INTEGER, FileDate DATETIME);
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblDocuments.Caption', 'Документы');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblDocuments.FilePath.Caption', 'Файл');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblDocuments.FileName.Caption', 'Имя файла');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblDocuments.FileSize.Caption', 'Размер');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblDocuments.FileDate.Caption', 'Дата изменения');
