-- Test data for the stand-in, loaded after db/schema.sql: a table whose fields an update may
-- change, another user table for the Auth* overrides, suppliers and users.
CREATE TABLE TestItem (GUID VARCHAR(50) NOT NULL, SupplierID VARCHAR(50) NOT NULL, LastUpdated VARCHAR(14) NULL,
    Code VARCHAR(20) NULL, Part VARCHAR(20) NULL, Name VARCHAR(50) NULL);
CREATE TABLE Staff (Login VARCHAR(50) NOT NULL, Secret VARCHAR(50) NOT NULL, Vendor VARCHAR(50) NULL,
    Kind VARCHAR(20) NULL, Enabled BIT NOT NULL);
INSERT INTO Suppliers (SupplierID, UserConnection, CheckSupplier, CheckActive) VALUES ('OPEN', NULL, 0, 0);
INSERT INTO Suppliers (SupplierID, UserConnection, CheckSupplier, CheckActive, AuthAdminValue) VALUES ('STRICT', '', 1, 1, 'boss');
INSERT INTO Suppliers (SupplierID, UserConnection, CheckSupplier, CheckActive, AuthTableName, AuthSupplierName, AuthTypeName,
    AuthUserNameName, AuthPasswordName, AuthActiveName)
    VALUES ('CUSTOM', 'Provider=SQLOLEDB.1; Data Source=localhost; Initial Catalog=LiveServer', 1, 1, 'Staff', 'Vendor', 'Kind',
    'Login', 'Secret', 'Enabled');
INSERT INTO Suppliers (SupplierID, UserConnection, CheckSupplier, CheckActive, AuthTableName) VALUES ('BROKEN', 'Data Source=localhost', 0, 0, 'NoSuchTable');
INSERT INTO Users (UserName, Password, SupplierID, UserType, Active) VALUES ('ann', 'pw', 'STRICT', 'Boss', 1);
INSERT INTO Users (UserName, Password, SupplierID, UserType, Active) VALUES ('bob', 'pw', 'OTHER', 'User', 1);
INSERT INTO Users (UserName, Password, SupplierID, UserType, Active) VALUES ('cat', 'pw', 'STRICT', 'User', 0);
INSERT INTO Users (UserName, Password, SupplierID, UserType, Active) VALUES ('dan', 'pw', 'STRICT', 'admin', 1);
INSERT INTO Staff (Login, Secret, Vendor, Kind, Enabled) VALUES ('eve', 'pw2', 'CUSTOM', 'Admin', 1);
