CREATE TABLE Employees (EmployeeID INT PRIMARY KEY, FirstName TEXT, LastName TEXT);
INSERT INTO Employees VALUES (1, 'Nancy', 'Davolio'), (2, 'Andrew', 'Fuller'), (3, 'Janet', 'Leverling'), (4, 'Margaret', 'Peacock');
CREATE TABLE Customers (CustomerID TEXT PRIMARY KEY, CompanyName TEXT);
INSERT INTO Customers VALUES ('VINET', 'Vins et alcools Chevalier'), ('HANAR', 'Hanari Carnes'), ('SUPRD', 'Supremes delices');
CREATE TABLE Orders (OrderID INT PRIMARY KEY, CustomerID TEXT, EmployeeID INT, OrderDate DATETIME, ShippedDate DATETIME);
INSERT INTO Orders VALUES (10248, 'VINET', 1, '1996-07-04 00:00:00', '1996-07-16 00:00:00'), (10249, 'HANAR', 1, '1996-07-05 00:00:00', NULL),
	(10250, 'HANAR', 2, '1996-07-08 00:00:00', '1996-07-12 00:00:00'), (10251, 'SUPRD', 4, '1996-07-08 00:00:00', NULL), (10252, 'SUPRD', 4, '1996-07-09 00:00:00', '1996-07-11 00:00:00');
CREATE TABLE [Order Details] (OrderID INT, ProductID INT, UnitPrice MONEY, Quantity SMALLINT, Discount REAL, PRIMARY KEY (OrderID, ProductID));
INSERT INTO [Order Details] VALUES (10248, 11, 14.00, 12, 0), (10248, 42, 9.80, 10, 0), (10248, 72, 34.80, 5, 0),
	(10249, 14, 18.60, 9, 0.1), (10249, 51, 42.40, 40, 0.2), (10250, 41, 7.70, 10, 0), (10250, 51, 42.40, 35, 0.15),
	(10251, 22, 16.80, 6, 0.05), (10252, 20, 64.80, 40, 0.05);
