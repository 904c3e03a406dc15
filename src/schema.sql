-- The tables that OrderProcessReport reads, with the columns it reads.

CREATE TABLE ProductGroup (
  ProductGroupID int NOT NULL PRIMARY KEY,
  ProductLevelID int NOT NULL,
  ProductGroupCode varchar(50) NOT NULL,
  ProductGroupName varchar(100) NOT NULL
);

CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL PRIMARY KEY,
  ProductGroupID int NOT NULL,
  ProductDeptCode varchar(50) NOT NULL,
  ProductDeptName varchar(100) NOT NULL
);

CREATE TABLE Products (
  ProductID int NOT NULL PRIMARY KEY,
  ProductDeptID int NOT NULL,
  ProductCode varchar(50) NOT NULL,
  ProductName varchar(50) NOT NULL
);

CREATE TABLE Staffs (
  StaffID int NOT NULL PRIMARY KEY,
  StaffCode varchar(50) NOT NULL,
  StaffFirstName varchar(50) NULL,
  StaffLastName varchar(50) NULL
);

-- FrontSystemType 0: receipt headers come from the ComputerID 0 rows of DocumentType;
-- 1: from the rows of the computer that closed the transaction.
CREATE TABLE Property (
  FrontSystemType int NOT NULL
);

CREATE TABLE DocumentType (
  DocumentTypeID int NOT NULL,
  LangID int NOT NULL,
  ComputerID int NOT NULL,
  DocumentTypeHeader varchar(50) NOT NULL,
  PRIMARY KEY (DocumentTypeID, LangID, ComputerID)
);

-- ReceiptYear, ReceiptMonth and ReceiptID are 0 while a transaction has no receipt.
CREATE TABLE OrderTransaction (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  CloseComputerID int NOT NULL,
  DocType int NOT NULL,
  ReceiptYear int NOT NULL,
  ReceiptMonth int NOT NULL,
  ReceiptID int NOT NULL,
  TransactionStatusID int NOT NULL,
  PRIMARY KEY (TransactionID, ComputerID)
);

-- One row an item sent to the kitchen. ProductID 0 is an item not in Products.
CREATE TABLE OrderProcessDetail (
  TransactionID int NOT NULL,
  ComputerID int NOT NULL,
  ProcessID int NOT NULL,
  SubProcessID int NOT NULL,
  ProductLevelID int NOT NULL,
  OrderDate date NOT NULL,
  ProductID int NOT NULL,
  ProductName varchar(50) NOT NULL,
  ProductAmount decimal(10,2) NOT NULL,
  ProductSetType int NOT NULL DEFAULT 0,
  SubmitOrderDateTime datetime NULL,
  FinishDateTime datetime NULL,
  PrinterID int NOT NULL DEFAULT 0,
  ProcessStatus int NOT NULL DEFAULT 0,
  SubmitOrderStaffID int NOT NULL,
  FinishStaffID int NOT NULL DEFAULT 0,
  TableID int NOT NULL,
  DisplayTableName varchar(200) NULL,
  PRIMARY KEY (TransactionID, ComputerID, ProcessID, SubProcessID)
);
