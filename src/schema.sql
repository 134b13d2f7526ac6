-- The tables and the procedure of an application database that the library's SQL reads.
-- Run it into each company's database and into oacs.
CREATE TABLE LedgerTypeMaster (LadgerID INT, LadgerType VARCHAR(50), ParentGrpType VARCHAR(50));
CREATE TABLE VATRATE (vatRate DECIMAL(5, 2));
CREATE TABLE FINMST (finmst_FinYearNoPk INT, finmst_StartFinYear VARCHAR(8), finmst_EndFinYear VARCHAR(8), finmst_ActivatFlag INT);
CREATE TABLE Country (CountryId INT, Country VARCHAR(50));
CREATE TABLE aSCountry (CountryId INT, Country VARCHAR(50));
CREATE TABLE OACS_ConcernType (ConcernId INT, ConcernType VARCHAR(50));
CREATE TABLE OACS_TypeIndustry (tmp_ID INT, tmp_Name VARCHAR(50));
CREATE TABLE Designation (DesignationId INT, Designation VARCHAR(50));
CREATE TABLE NILetter (NIId INT, NILetter VARCHAR(50));
CREATE TABLE AS_ResidentialStatus (ResStatusId INT, ResStatus VARCHAR(50));
CREATE TABLE UnitMaster (UnitId INT, unitName VARCHAR(50));
CREATE TABLE ACCMST (accmst_nAccNo INT, accmst_sAccName VARCHAR(100), accmst_cAccGrpFlg CHAR(1), accmst_cLdgType CHAR(1), accmst_nFinYearNoFk INT);
CREATE TABLE NARMST (narmst_sItemCode VARCHAR(20), narmst_sItemName VARCHAR(100), narmst_nFinYearNoFk INT);
CREATE TABLE aSClientsCustomer (CustomerId INT, CustomerName VARCHAR(100));
CREATE TABLE INVNUMBER (invFinYearNofk INT, invSuffix VARCHAR(20), invIncreamentNo INT);
CREATE TABLE SaleInvoiceLine (Cmp_Id INT, FinYearId INT, InvoiceNo VARCHAR(20), ItemName VARCHAR(100), Quantity DECIMAL(10, 2), Rate DECIMAL(10, 2), Amount DECIMAL(12, 2));
GO
-- The lines of one sale invoice, with the company's name as a column.
CREATE PROCEDURE SALEREPORT @choice VARCHAR(20), @_CompanyName VARCHAR(100), @PassInvoiceNo VARCHAR(20), @DocType VARCHAR(10), @_finYearId INT, @_Cmp_Id INT AS
SELECT @_CompanyName AS CompanyName, InvoiceNo, ItemName, Quantity, Rate, Amount FROM SaleInvoiceLine
WHERE InvoiceNo = @PassInvoiceNo AND FinYearId = @_finYearId AND Cmp_Id = @_Cmp_Id
GO
