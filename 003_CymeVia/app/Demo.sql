-- system tables
CREATE TABLE tblSettings (SettingName TEXT(255), SettingValue MEMO);
CREATE TABLE tblUsers (ID INTEGER PRIMARY KEY AUTOINCREMENT, UserName TEXT(50), UserPassword TEXT(50), UserRole TEXT(50), UserEmail TEXT(100), UserPhone TEXT(50), LastLoginTime DATETIME, LastLogoutTime DATETIME);
CREATE TABLE tblProcedures (ID INTEGER PRIMARY KEY AUTOINCREMENT, ProcedureName TEXT(255), ProcedureType TEXT(50), ProcedureCode MEMO);
CREATE TABLE tblEmailsTemplates (ID INTEGER PRIMARY KEY AUTOINCREMENT, EmailSubject TEXT(255), EmailBody MEMO, EmailAttachement TEXT(255), EmailFrom TEXT(100));
CREATE TABLE tblWebRequests (ID INTEGER PRIMARY KEY AUTOINCREMENT, RequestName TEXT(100), Request MEMO, OutInFile BIT, ReturnResult TEXT(100));
CREATE TABLE tblWebRequestsResults (ID INTEGER PRIMARY KEY AUTOINCREMENT, RequestID INTEGER, FieldName TEXT(100), AfterText TEXT(255), FoundInfo TEXT(255));
INSERT INTO tblUsers (UserName, UserPassword, UserRole, UserEmail) VALUES ('admin', 'admin', 'Администратор', 'admin@localhost');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('Roles', 'Администратор~Пользователь');
-- demo data
CREATE TABLE tblClients (ID INTEGER PRIMARY KEY AUTOINCREMENT, ClientName TEXT(100), City TEXT(50), Phone TEXT(50), Email TEXT(100), Amount CURRENCY, FirstOrder DATETIME);
INSERT INTO tblClients (ClientName, City, Phone, Email, Amount, FirstOrder) VALUES ('ООО "Ромашка"', 'Москва', '+7 495 1234567', 'info@romashka.example', 15000.50, '2023-02-14');
INSERT INTO tblClients (ClientName, City, Phone, Email, Amount, FirstOrder) VALUES ('ИП Иванов И.И.', 'Казань', '+7 843 7654321', 'ivanov@mail.example', 4200, '2023-05-03');
INSERT INTO tblClients (ClientName, City, Phone, Email, Amount, FirstOrder) VALUES ('АО "Северный ветер"', 'Санкт-Петербург', '+7 812 5550101', 'office@sever.example', 98000, '2024-01-22');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblClients.Caption', 'Клиенты');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblClients.ClientName.Caption', 'Клиент');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblClients.City.Caption', 'Город');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblClients.Phone.Caption', 'Телефон');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblClients.Amount.Caption', 'Сумма');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblClients.FirstOrder.Caption', 'Первый заказ');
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
-- data jobs A
INSERT INTO tblClients (ClientName, City, Phone, Amount) VALUES ('ООО "Вектор"', 'Москва', '+7 495 1110001', 1200);
INSERT INTO tblClients (ClientName, City, Phone, Amount) VALUES ('ООО "Вектор"', 'Тула', '+7 487 1110002', 800);
INSERT INTO tblClients (ClientName, City, Phone, Amount) VALUES ('ООО "Вектор"', 'Москва', '+7 495 1110003', 300);
INSERT INTO tblClients (ClientName, City, Phone, Amount) VALUES ('ЗАО "Полюс"', 'Тула', '+7 487 2220001', 500);
