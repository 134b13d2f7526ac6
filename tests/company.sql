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
CREATE PROCEDURE SubAccounts @PassAccCode INT, @finYearId VARCHAR(10), @tempId VARCHAR(10) AS
SELECT accmst_sAccName AS t_GrpName, accmst_nAccNo AS t_grpCode FROM ACCMST WHERE accmst_cAccGrpFlg = 'G' AND accmst_nFinYearNoFk = @finYearId
GO
INSERT INTO LedgerTypeMaster VALUES (1, 'Sundry Debtors', 'ASSETS');
INSERT INTO LedgerTypeMaster VALUES (2, 'Bank', 'CURRENT ASSETS');
INSERT INTO LedgerTypeMaster VALUES (3, 'Capital', 'LIABILITIES');
INSERT INTO VATRATE VALUES (0);
INSERT INTO VATRATE VALUES (5);
INSERT INTO VATRATE VALUES (12.5);
INSERT INTO VATRATE VALUES (NULL);
INSERT INTO FINMST VALUES (1, '20220401', '20230331', 1);
INSERT INTO FINMST VALUES (2, '20230401', '20240331', 0);
INSERT INTO FINMST VALUES (3, '20240401', '20250331', NULL);
INSERT INTO Country VALUES (1, 'India');
INSERT INTO Country VALUES (2, 'Bhutan');
INSERT INTO aSCountry VALUES (7, 'Nepal');
INSERT INTO OACS_ConcernType VALUES (2, 'Partnership');
INSERT INTO OACS_ConcernType VALUES (1, 'Proprietor');
INSERT INTO OACS_TypeIndustry VALUES (2, 'Textiles');
INSERT INTO OACS_TypeIndustry VALUES (1, 'Dairy');
INSERT INTO Designation VALUES (1, 'Manager');
INSERT INTO Designation VALUES (2, 'Clerk');
INSERT INTO NILetter VALUES (1, 'A');
INSERT INTO NILetter VALUES (2, 'B');
INSERT INTO AS_ResidentialStatus VALUES (9, 'Company copy');
INSERT INTO UnitMaster VALUES (1, 'Kg');
INSERT INTO UnitMaster VALUES (2, 'Box');
INSERT INTO NARMST VALUES ('I1', 'Pencil', 2);
INSERT INTO NARMST VALUES ('I2', 'Eraser', 2);
INSERT INTO NARMST VALUES ('I3', 'Slate', 1);
INSERT INTO aSClientsCustomer VALUES (1, 'Zen Ltd');
INSERT INTO aSClientsCustomer VALUES (2, 'Alpha Co');
INSERT INTO ACCMST VALUES (5, 'Cash', 'A', 'M', 2);
INSERT INTO ACCMST VALUES (10, 'Sales', 'A', 'G', 2);
INSERT INTO ACCMST VALUES (11, 'HDFC Bank', 'A', 'B', 2);
INSERT INTO ACCMST VALUES (12, 'Petty Cash', 'A', 'M', 2);
INSERT INTO ACCMST VALUES (13, 'Ravi', 'A', 'C', 2);
INSERT INTO ACCMST VALUES (14, 'Supplier Co', 'A', 'S', 2);
INSERT INTO ACCMST VALUES (82, 'Rounding', 'A', 'G', 2);
INSERT INTO ACCMST VALUES (83, 'Discount', 'A', 'G', 2);
INSERT INTO ACCMST VALUES (20, 'Assets group', 'G', 'G', 2);
INSERT INTO ACCMST VALUES (15, 'Last year', 'A', 'G', 1);
INSERT INTO INVNUMBER VALUES (2, 'INV', 41);
INSERT INTO SaleInvoiceLine VALUES (1, 2, 'S-1', 'Pencil', 10, 5, 50);
INSERT INTO SaleInvoiceLine VALUES (1, 2, 'S-1', 'Eraser', 4, 2.5, 10);
INSERT INTO SaleInvoiceLine VALUES (1, 2, 'S-2', 'Pen', 1, 20, 20);
INSERT INTO SaleInvoiceLine VALUES (1, 1, 'S-1', 'Slate', 1, 8, 8);
