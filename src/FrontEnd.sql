-- The front end's tables, as a SQLite file for the OLE DB stand-in (stubs/OleDb), in the plainest
-- form that the processes need. Dates are kept as text 'yyyy-MM-dd HH:mm:ss'. Text that the
-- processes compare takes COLLATE NOCASE, as Jet compares text without case.
-- A Local front end:  sqlite3 fe.mdb < src/FrontEnd.sql
-- A Pro front end:    sqlite3 fe.mdb < src/FrontEnd.sql && sqlite3 fe.mdb < src/FrontEndPro.sql
CREATE TABLE saResult (Item TEXT, Description TEXT, [Action] TEXT);
CREATE TABLE [My Company Information] ([Base Currency] TEXT, [SBA Server Name] TEXT, [SBA Database Name] TEXT);
INSERT INTO [My Company Information] DEFAULT VALUES;
CREATE TABLE Products (ProductID TEXT PRIMARY KEY COLLATE NOCASE, qbFullName TEXT, ProductName TEXT, ProductDescription TEXT,
  ReorderLevel INTEGER, CustUnitPrice DOUBLE, StandardUnitPrice DOUBLE, UnitPrice DOUBLE, ItemType TEXT,
  UnitsOfMeasure TEXT, ItemFilter TEXT, Manufacturer TEXT COLLATE NOCASE, LeadTime DOUBLE, OverheadCost DOUBLE, Margin DOUBLE,
  TaxRate DOUBLE, TaxRatePurch DOUBLE, ControlCharacters TEXT, Released TEXT, PhysicalCount DOUBLE,
  DynamicCount DOUBLE, AvgUnitPrice DOUBLE, qbIsImported INTEGER, Acct TEXT, COGSAcct TEXT, AssetAcct TEXT,
  IncomeAcct TEXT, ExpenseAcct TEXT);
CREATE TABLE Customers (CustomerID INTEGER PRIMARY KEY, CustomerName TEXT COLLATE NOCASE, [ContactName(billto)] TEXT,
  [Address(billto)] TEXT, [City(billto)] TEXT, [StateOrProvince(billto)] TEXT, [Country(billto)] TEXT,
  [PostalCode(billto)] TEXT, [PhoneNumber(billto)] TEXT, [FaxNumber(billto)] TEXT, [Email(billto)] TEXT,
  ContactName TEXT, Address TEXT, City TEXT, StateOrProvince TEXT, Country TEXT, PostalCode TEXT,
  PhoneNumber TEXT, FaxNumber TEXT, Email TEXT, CurrencyUnit TEXT, qbIsImported INTEGER);
CREATE TABLE CustomersExtraShipTo (CustomerExtraID INTEGER PRIMARY KEY, CustomerID INTEGER, ContactName TEXT,
  Address TEXT, City TEXT, StateOrProvince TEXT, Country TEXT, PostalCode TEXT, PhoneNumber TEXT,
  FaxNumber TEXT, Email TEXT, [Default] INTEGER);
CREATE TABLE Suppliers (SupplierID INTEGER PRIMARY KEY, SupplierName TEXT COLLATE NOCASE, ContactName TEXT, Address TEXT,
  City TEXT, StateOrProvince TEXT, Country TEXT, PostalCode TEXT, PhoneNumber TEXT, FaxNumber TEXT,
  Email TEXT, CurrencyUnit TEXT, qbIsImported INTEGER);
CREATE TABLE SalesTaxCodes (TaxItemName TEXT COLLATE NOCASE, Members TEXT);
CREATE TABLE SalesTaxRates (TaxItemName TEXT COLLATE NOCASE, TaxItemDesc TEXT, TaxItemRate DOUBLE);
CREATE TABLE ChartOfAccounts (AccID TEXT COLLATE NOCASE, AccName TEXT, AccFullName TEXT, AccType TEXT, AccNmbr TEXT,
  AccDesc TEXT, qbIsImported INTEGER);
CREATE TABLE [Shipping Terms] (ShippingTermID INTEGER PRIMARY KEY, ShippingTerm TEXT COLLATE NOCASE);
CREATE TABLE [Purchase Orders] (PurchaseOrderID TEXT PRIMARY KEY COLLATE NOCASE,
  [UserDefinable 1] TEXT COLLATE NOCASE, SupplierID INTEGER,
  ShippingTermID INTEGER, StatusID INTEGER, AccountNumber TEXT);
CREATE TABLE [Sales Orders] (SalesOrderID TEXT PRIMARY KEY COLLATE NOCASE, SOAutoID INTEGER, CustomerID INTEGER,
  ShipToID INTEGER, ShippingTermID INTEGER, StatusID INTEGER);
CREATE TABLE [Inventory Transactions] (TransactionID INTEGER PRIMARY KEY, PurchaseOrderID TEXT COLLATE NOCASE,
  SalesOrderID TEXT COLLATE NOCASE, PackingOrderID TEXT COLLATE NOCASE, TransactionDate DATETIME,
  ProductID TEXT COLLATE NOCASE,
  TransactionDescription TEXT, UnitsShipped DOUBLE, UnitPrice DOUBLE, GLAccount TEXT, CustomerID INTEGER,
  TransferFromID INTEGER, Control INTEGER, IsExported INTEGER, qbExportedDate DATETIME);
