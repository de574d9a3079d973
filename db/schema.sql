-- The tables and columns that LiveDBLayer and LiveUserValidation name.
CREATE TABLE Suppliers (
    SupplierID VARCHAR(50) NOT NULL PRIMARY KEY,
    UserConnection VARCHAR(255) NULL,
    CheckSupplier BIT NOT NULL,
    CheckActive BIT NOT NULL,
    AuthTableName VARCHAR(50) NULL,
    AuthSupplierName VARCHAR(50) NULL,
    AuthTypeName VARCHAR(50) NULL,
    AuthUserNameName VARCHAR(50) NULL,
    AuthPasswordName VARCHAR(50) NULL,
    AuthActiveName VARCHAR(50) NULL,
    AuthAdminValue VARCHAR(50) NULL
);

CREATE TABLE ServerLocks (
    SupplierID VARCHAR(50) NOT NULL,
    UserName VARCHAR(50) NOT NULL,
    InstallID VARCHAR(50) NOT NULL,
    LockTime DATETIME NOT NULL
);

CREATE TABLE DataLog (
    Message VARCHAR(1000) NULL,
    UserID VARCHAR(50) NULL,
    SupplierID VARCHAR(50) NULL,
    InstallID VARCHAR(50) NULL,
    EntryType VARCHAR(20) NULL
);

CREATE TABLE ProductOIDs (
    ProductOID INT IDENTITY(1,1) PRIMARY KEY,
    ProductGUID VARCHAR(50) NOT NULL
);

CREATE TABLE Users (
    UserName VARCHAR(50) NOT NULL,
    Password VARCHAR(50) NOT NULL,
    SupplierID VARCHAR(50) NULL,
    UserType VARCHAR(20) NULL,
    Active BIT NOT NULL
);

CREATE TABLE PRODUCT (
    GUID VARCHAR(50) NOT NULL,
    SupplierID VARCHAR(50) NOT NULL,
    LastUpdated VARCHAR(14) NULL,
    SERVER_OID INT NULL,
    OID INT NULL,
    ID VARCHAR(50) NULL
);

CREATE TABLE PRODUCTANNEX (
    GUID VARCHAR(50) NOT NULL,
    SupplierID VARCHAR(50) NOT NULL,
    LastUpdated VARCHAR(14) NULL,
    ProdGUID VARCHAR(50) NOT NULL,
    SKU VARCHAR(50) NULL
);

CREATE TABLE CUSTADDR (
    GUID VARCHAR(50) NOT NULL,
    SupplierID VARCHAR(50) NOT NULL,
    LastUpdated VARCHAR(14) NULL,
    CUSTOMER_ID VARCHAR(50) NULL
);
