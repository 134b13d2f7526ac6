-- The tests' own tables and procedures in the database Company.
CREATE TABLE Customer (CustomerId INT, Name VARCHAR(50), City VARCHAR(50));
INSERT INTO Customer VALUES (1, 'Asha Traders', 'Pune');
INSERT INTO Customer VALUES (2, 'Bala Stores', 'Chennai');
INSERT INTO Customer VALUES (3, 'Chand Mills', 'Pune');
CREATE TABLE Visit (Note VARCHAR(50));
GO
CREATE PROCEDURE AllCustomers AS
SELECT CustomerId, Name FROM Customer ORDER BY CustomerId
GO
CREATE PROCEDURE CustomersIn @City VARCHAR(50) AS
SELECT CustomerId, Name FROM Customer WHERE City = @City ORDER BY CustomerId
GO
CREATE PROCEDURE LogVisit AS
INSERT INTO Visit (Note) VALUES ('visit')
GO
CREATE PROCEDURE LogVisitBy @Note VARCHAR(50) AS
INSERT INTO Visit (Note) VALUES (@Note)
GO
CREATE PROCEDURE CountCustomersIn @City VARCHAR(50) AS
SELECT @Success = COUNT(*) FROM Customer WHERE City = @City
GO
CREATE PROCEDURE CustomerName @CustomerId INT AS
SELECT @Success = Name FROM Customer WHERE CustomerId = @CustomerId
GO
