-- What a Pro front end adds to FrontEnd.sql: the tables and columns that only the Pro model uses.
CREATE TABLE UnitsOfMeasure (UofMID INTEGER PRIMARY KEY, UnitOfMeasure TEXT COLLATE NOCASE);
CREATE TABLE UofMConversion (ConversionID INTEGER PRIMARY KEY, ConversionFactor DOUBLE, UofMFromID INTEGER,
  UofMToID INTEGER);
CREATE TABLE DefaultValues (FormName TEXT COLLATE NOCASE, ControlName TEXT COLLATE NOCASE, LongID INTEGER);
CREATE TABLE Classes (ClassID INTEGER PRIMARY KEY, ClassFullName TEXT);
CREATE TABLE Employees (EmployeeID INTEGER PRIMARY KEY, Initials TEXT);
ALTER TABLE Products ADD COLUMN POConversionID INTEGER;
ALTER TABLE Products ADD COLUMN SerialLotTypeDefault INTEGER;
ALTER TABLE Products ADD COLUMN LotQuantityDefault DOUBLE;
ALTER TABLE [Sales Orders] ADD COLUMN ClassID INTEGER;
ALTER TABLE [Sales Orders] ADD COLUMN SalesRepID INTEGER;
ALTER TABLE [Inventory Transactions] ADD COLUMN ClassID INTEGER;
ALTER TABLE [Inventory Transactions] ADD COLUMN UnitsShippedConv DOUBLE;
ALTER TABLE [Inventory Transactions] ADD COLUMN UnitPriceConv DOUBLE;
