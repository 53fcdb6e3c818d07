-- Tables of the KDS sale mode setting page
CREATE TABLE productlevel (
  ProductLevelID INT NOT NULL PRIMARY KEY,
  ProductLevelCode VARCHAR(20) NOT NULL,
  ProductLevelName VARCHAR(100) NOT NULL
) ENGINE=InnoDB;

CREATE TABLE salemode (
  SaleModeID INT NOT NULL PRIMARY KEY,
  SaleModeName VARCHAR(100) NOT NULL
) ENGINE=InnoDB;

CREATE TABLE printers (
  PrinterID INT NOT NULL PRIMARY KEY,
  PrinterName VARCHAR(100) NOT NULL
) ENGINE=InnoDB;

CREATE TABLE kdssalemodesetting (
  ProductLevelID INT NOT NULL,
  SaleModeID INT NOT NULL,
  KDSHeaderWarningTime INT NOT NULL,
  KDSHeaderCriticalTime INT NOT NULL,
  DisplayTimeInScreenAfterFinish INT NOT NULL,
  IsPrintToPrinter INT NOT NULL,
  IsPrintSummaryToPrinter INT NOT NULL,
  SummaryPrinterID INT NOT NULL,
  InsertDataToKDSTransactionAfterPaid INT NOT NULL,
  KDSSummaryType INT NOT NULL,
  KDSPrintForm INT NOT NULL,
  IsPrintKDSOrderNo INT NOT NULL,
  InsertKDSWhenAddOrder INT NOT NULL,
  PRIMARY KEY (ProductLevelID, SaleModeID)
) ENGINE=InnoDB;
