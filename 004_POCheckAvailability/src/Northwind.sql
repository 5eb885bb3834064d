CREATE TABLE Products (ProductID INT PRIMARY KEY, ProductName TEXT, UnitsInStock SMALLINT);
INSERT INTO Products VALUES (1, 'Chai', 39), (2, 'Chang', 17), (3, 'Aniseed Syrup', 13), (4, 'Chef Anton''s Cajun Seasoning', 53), (5, 'Chef Anton''s Gumbo Mix', 0);
