CREATE TABLE tblSettings (ID INTEGER PRIMARY KEY AUTOINCREMENT, SettingName TEXT(255), SettingValue MEMO);
CREATE TABLE tblUsers (ID INTEGER PRIMARY KEY AUTOINCREMENT, UserName TEXT(50), UserPassword TEXT(50), UserRole TEXT(50), UserEmail TEXT(100), UserPhone TEXT(50), LastLoginTime DATETIME, LastLogoutTime DATETIME);
INSERT INTO tblUsers (UserName, UserPassword, UserRole, UserEmail) VALUES ('admin', 'admin', 'Администратор', 'admin@localhost');
-- mail and sms
CREATE TABLE tblEmailAccounts (ID INTEGER PRIMARY KEY AUTOINCREMENT, AccountName TEXT(100), SmtpServer TEXT(255), SmtpUserName TEXT(255), SmtpPassword TEXT(255), SmtpPort INTEGER, UseSSL BIT);
INSERT INTO tblEmailAccounts (AccountName, SmtpServer, SmtpUserName, SmtpPassword, SmtpPort, UseSSL) VALUES ('Local SMTP server', '127.0.0.1', 'service@localhost', '', 2525, 0);
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('SmtpServer', '127.0.0.1');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('SmtpServerPort', '2525');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('SmtpServerSSL', '0');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('SmsProvider', 'prostor-sms.ru');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('SmsWay', 'HTTP GET');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('SmsUrl', 'http://127.0.0.1:2526/send/?user=[Login]&pass=[Password]&phone=[Phone]&sender=[Sender]&text=[Text]');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('SmsPostUrl', 'http://127.0.0.1:2526/xml/');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('SmsLogin', 'demo');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('SmsPassword', 'demo');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('SmsFrom', 'ProstorSMS');
UPDATE tblUsers SET UserPhone = '79990000001' WHERE UserName = 'admin';
