-- The server database (<CommonAppData>\PrintDocumentMonitor\pdmDatabase.pdm), as the programs'
-- SQL and the ServerData structures name its columns. setup.sh makes the empty database from it.
CREATE TABLE AccessInfo (
    dbDateTime DATETIME,
    DocumentName VARCHAR(255),
    TotalPage INTEGER,
    PagePrinted INTEGER,
    Copies INTEGER,
    DocumentBytes INTEGER,
    TotalBytes INTEGER,
    SheetOfPaper INTEGER,
    SideOfPaper INTEGER,
    UU VARCHAR(32),
    MM VARCHAR(32),
    PP VARCHAR(64),
    IR1 INTEGER,
    IR2 INTEGER,
    BR BOOLEAN,
    DR DATETIME,
    SR1 VARCHAR(255),
    SR2 VARCHAR(255)
);
CREATE INDEX AccessInfo_dbDateTime ON AccessInfo (dbDateTime);

CREATE TABLE UserInfo (
    UserID INTEGER PRIMARY KEY AUTOINCREMENT,
    UserName VARCHAR(32),
    SectionCode INTEGER,
    UserRealName VARCHAR(64),
    IR INTEGER,
    BR BOOLEAN,
    SR VARCHAR(255)
);

CREATE TABLE MachineInfo (
    MachineID INTEGER PRIMARY KEY AUTOINCREMENT,
    MachineName VARCHAR(32),
    SectionCode INTEGER,
    MachineRealName VARCHAR(64),
    IR INTEGER,
    BR BOOLEAN,
    SR VARCHAR(255)
);

CREATE TABLE PrinterInfo (
    PrinterID INTEGER PRIMARY KEY AUTOINCREMENT,
    PrinterName VARCHAR(64),
    ParentPrinterID INTEGER,
    GroupPrinterID INTEGER,
    CommonPrinterName VARCHAR(64),
    IR INTEGER,
    BR BOOLEAN,
    SR VARCHAR(255)
);

CREATE TABLE SectionInfo (
    SectionID INTEGER PRIMARY KEY AUTOINCREMENT,
    SectionName VARCHAR(64),
    ParentSectionID INTEGER,
    IR INTEGER,
    BR BOOLEAN,
    SR VARCHAR(255)
);
