-- Demo database of the SQL Server stand-in
CREATE TABLE Customers (ID int PRIMARY KEY, NAME nvarchar(40) NOT NULL, CITY nvarchar(40), BALANCE float);
INSERT INTO Customers VALUES (1, 'Novak', 'Bratislava', 120.5);
INSERT INTO Customers VALUES (2, 'Horvath', 'Kosice', 0);
INSERT INTO Customers VALUES (3, 'Kral', NULL, 42.25);
CREATE TABLE Notes (TXT nvarchar(100));
INSERT INTO Notes VALUES ('a table without a primary key');
CREATE TABLE Files (ID INTEGER PRIMARY KEY AUTOINCREMENT, NAME nvarchar(40), DATA varbinary(100));
