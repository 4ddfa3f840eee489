CREATE TABLE tblSettings (SettingName TEXT(255), SettingValue MEMO);
CREATE TABLE tblUsers (ID INTEGER PRIMARY KEY AUTOINCREMENT, UserName TEXT(50), UserPassword TEXT(50), UserRole TEXT(50), UserEmail TEXT(100), UserPhone TEXT(50), LastLoginTime DATETIME, LastLogoutTime DATETIME);
INSERT INTO tblUsers (UserName, UserPassword, UserRole, UserEmail) VALUES ('admin', 'admin', 'Администратор', 'admin@localhost');
-- data jobs B
CREATE TABLE tblOrders (ID INTEGER PRIMARY KEY AUTOINCREMENT, OrderName TEXT(255) NOT NULL DEFAULT '', Customer TEXT(255) NOT NULL DEFAULT '', Amount DOUBLE, OrderDate DATETIME, Ordinal INTEGER);
CREATE TABLE tblOrderItems (ID INTEGER PRIMARY KEY AUTOINCREMENT, OrderID INTEGER, ItemName TEXT(255) NOT NULL DEFAULT '', Qty INTEGER);
INSERT INTO tblOrders (OrderName, Customer, Amount, OrderDate, Ordinal) VALUES ('Заказ 1', 'Иванов', 100.5, '2024-01-10 00:00:00', 1);
INSERT INTO tblOrders (OrderName, Customer, Amount, OrderDate, Ordinal) VALUES ('Заказ 2', 'Петров', 250, '2024-02-15 00:00:00', 2);
INSERT INTO tblOrders (OrderName, Customer, Amount, OrderDate, Ordinal) VALUES ('Заказ 3', 'Иванов', 75, '2024-03-20 00:00:00', 3);
INSERT INTO tblOrderItems (OrderID, ItemName, Qty) VALUES (1, 'Бумага', 10);
INSERT INTO tblOrderItems (OrderID, ItemName, Qty) VALUES (1, 'Ручки', 5);
INSERT INTO tblOrderItems (OrderID, ItemName, Qty) VALUES (2, 'Папки', 3);
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblOrders.Caption', 'Заказы');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblOrderItems.Caption', 'Позиции заказа');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblOrders.OrderName.Caption', 'Наименование');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblOrders.Customer.Caption', 'Заказчик');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblOrders.Amount.Caption', 'Сумма');
INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('tblOrders.SubTables', 'tblOrderItems|OneToMany|OrderID||ID');
