-- The tables and procedures that the bill print reads, for MariaDB.
CREATE TABLE Stores (
  StoreCode INT PRIMARY KEY,
  StoreBrandName VARCHAR(100) NOT NULL DEFAULT '',
  Address1 VARCHAR(200) NOT NULL DEFAULT '',
  City INT NOT NULL DEFAULT 0,
  CityName VARCHAR(100) NOT NULL DEFAULT '',
  Pincode VARCHAR(10) NOT NULL DEFAULT '',
  LandLine VARCHAR(30) NOT NULL DEFAULT '',
  TINNumber VARCHAR(30) NOT NULL DEFAULT '',
  CSTNumber VARCHAR(30) NOT NULL DEFAULT '',
  DLNumber VARCHAR(30) NOT NULL DEFAULT '',
  ItemHeader VARCHAR(400) NOT NULL DEFAULT '',
  ItemFooter VARCHAR(400) NOT NULL DEFAULT ''
);

CREATE TABLE Setup (ClientName VARCHAR(100) NOT NULL);

CREATE TABLE OptionValues (
  ModuleCode INT NOT NULL,
  OptionCode INT NOT NULL,
  StoreCode INT NOT NULL,
  OptionValue VARCHAR(100) NOT NULL,
  PRIMARY KEY (ModuleCode, OptionCode, StoreCode)
);

CREATE TABLE BillHeaders (
  StoreCode INT NOT NULL,
  BillDate DATE NOT NULL,
  BillSeries VARCHAR(10) NOT NULL,
  BillNumber INT NOT NULL,
  TotalVAT DECIMAL(12,2) NOT NULL,
  ROD DECIMAL(12,2) NOT NULL,
  BalancePaid DECIMAL(12,2) NOT NULL,
  CustomerName VARCHAR(100) NOT NULL DEFAULT '',
  UserName VARCHAR(50) NOT NULL,
  PRIMARY KEY (StoreCode, BillDate, BillSeries, BillNumber)
);

CREATE TABLE BillLines (
  StoreCode INT NOT NULL,
  BillDate DATE NOT NULL,
  BillSeries VARCHAR(10) NOT NULL,
  BillNumber INT NOT NULL,
  LineNumber INT NOT NULL,
  ProductCode VARCHAR(20) NOT NULL,
  ProductName VARCHAR(100) NOT NULL,
  Quantity INT NOT NULL,
  Rate DECIMAL(12,2) NOT NULL,
  Amount DECIMAL(12,2) NOT NULL,
  ExpiryDate DATE NULL,
  TaxSymbol VARCHAR(5) NOT NULL DEFAULT '',
  Tax DECIMAL(5,2) NOT NULL DEFAULT 0,
  PDiscountAmt DECIMAL(12,2) NOT NULL DEFAULT 0,
  MRP DECIMAL(12,2) NOT NULL,
  TransactionAmount DECIMAL(12,2) NOT NULL,
  PRIMARY KEY (StoreCode, BillDate, BillSeries, BillNumber, LineNumber)
);

CREATE TABLE BillPayments (
  StoreCode INT NOT NULL,
  BillDate DATE NOT NULL,
  BillSeries VARCHAR(10) NOT NULL,
  BillNumber INT NOT NULL,
  LineNumber INT NOT NULL,
  PaymentMode VARCHAR(30) NOT NULL,
  Amount DECIMAL(12,2) NOT NULL,
  PRIMARY KEY (StoreCode, BillDate, BillSeries, BillNumber, LineNumber)
);

DELIMITER //

-- One XML attribute, its value escaped.
CREATE FUNCTION XmlAttribute(AttributeName VARCHAR(30), AttributeValue VARCHAR(400)) RETURNS TEXT DETERMINISTIC
  RETURN CONCAT(' ', AttributeName, '="',
    REPLACE(REPLACE(REPLACE(AttributeValue, '&', '&amp;'), '<', '&lt;'), '"', '&quot;'), '"')//

CREATE PROCEDURE ssp_GetStoreDetails4PrintOut(IN SCode INT)
  SELECT CONCAT('<StoreDetails><Store',
    XmlAttribute('StoreBrandName', StoreBrandName), XmlAttribute('Address1', Address1),
    XmlAttribute('City', City), XmlAttribute('CityName', CityName), XmlAttribute('Pincode', Pincode),
    XmlAttribute('LandLine', LandLine), XmlAttribute('TINNumber', TINNumber),
    XmlAttribute('CSTNumber', CSTNumber), XmlAttribute('DLNumber', DLNumber), '/></StoreDetails>')
  FROM Stores WHERE StoreCode = SCode//

CREATE PROCEDURE ssp_BillPayments4Print(IN BDate DATE, IN BSeries VARCHAR(10), IN BNumber INT, IN SCode INT)
  SELECT PaymentMode, Amount FROM BillPayments
  WHERE BillDate = BDate AND BillSeries = BSeries AND BillNumber = BNumber AND StoreCode = SCode
  ORDER BY LineNumber//

DELIMITER ;
