CREATE TABLE tblSettings (ID INTEGER PRIMARY KEY AUTOINCREMENT, SettingName TEXT(255), SettingValue MEMO);
CREATE TABLE tblUsers (ID INTEGER PRIMARY KEY AUTOINCREMENT, UserName TEXT(50), UserPassword TEXT(50), UserRole TEXT(50), UserEmail TEXT(100), UserPhone TEXT(50), LastLoginTime DATETIME, LastLogoutTime DATETIME);
INSERT INTO tblUsers (UserName, UserPassword, UserRole, UserEmail) VALUES ('admin', 'admin', 'Администратор', 'admin@localhost');
-- data jobs A
CREATE TABLE IF NOT EXISTS tblClients (ID INTEGER PRIMARY KEY AUTOINCREMENT, ClientName TEXT(100), City TEXT(50), Phone TEXT(50), Email TEXT(100), Amount CURRENCY, FirstOrder DATETIME);
INSERT INTO tblClients (ClientName, City, Phone, Amount) VALUES ('ООО "Вектор"', 'Москва', '+7 495 1110001', 1200);
INSERT INTO tblClients (ClientName, City, Phone, Amount) VALUES ('ООО "Вектор"', 'Тула', '+7 487 1110002', 800);
INSERT INTO tblClients (ClientName, City, Phone, Amount) VALUES ('ООО "Вектор"', 'Москва', '+7 495 1110003', 300);
INSERT INTO tblClients (ClientName, City, Phone, Amount) VALUES ('ЗАО "Полюс"', 'Тула', '+7 487 2220001', 500);
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblClients.ClientName.Caption', 'Клиент');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblClients.City.Caption', 'Город');
INSERT INTO tblUsers (UserName, UserPassword, UserRole, UserEmail) VALUES ('operator', 'operator', 'Пользователь', 'operator@localhost');
-- the code reads tblSettings' first two columns as SettingName and SettingValue (SELECT * into a dictionary, Item(0)): no ID column before them
CREATE TABLE tblSettingsByName (SettingName TEXT(255), SettingValue MEMO);
INSERT INTO tblSettingsByName SELECT SettingName, SettingValue FROM tblSettings;
DROP TABLE tblSettings;
ALTER TABLE tblSettingsByName RENAME TO tblSettings;
