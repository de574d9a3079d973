-- The example's data for the stand-in, loaded after db/schema.sql: one supplier, one user.
INSERT INTO Suppliers (SupplierID, UserConnection, CheckSupplier, CheckActive) VALUES ('SUP1', NULL, 1, 1);
INSERT INTO Users (UserName, Password, SupplierID, UserType, Active) VALUES ('alice', 'secret', 'SUP1', 'User', 1);
