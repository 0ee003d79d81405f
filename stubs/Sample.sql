-- Stand-in data: the own databases of the distributors (AlphaDist, BetaDist, GammaDist: stock and the
-- purchase orders they receive) and a small sample for IXVERA_Prod and IXVERA_Cust. Load after src/Schema.sql.

DROP DATABASE IF EXISTS AlphaDist;
DROP DATABASE IF EXISTS BetaDist;
DROP DATABASE IF EXISTS GammaDist;
CREATE DATABASE AlphaDist;
CREATE DATABASE BetaDist;
CREATE DATABASE GammaDist;
CREATE TABLE AlphaDist.Inventory (SKU VARCHAR(20) PRIMARY KEY, QuantityInStock INT NOT NULL);
CREATE TABLE AlphaDist.Orders (OrderID INT AUTO_INCREMENT PRIMARY KEY, PurchaseOrder TEXT NOT NULL);
CREATE TABLE BetaDist.Inventory LIKE AlphaDist.Inventory;
CREATE TABLE BetaDist.Orders LIKE AlphaDist.Orders;
CREATE TABLE GammaDist.Inventory LIKE AlphaDist.Inventory;
CREATE TABLE GammaDist.Orders LIKE AlphaDist.Orders;
INSERT INTO AlphaDist.Inventory VALUES ('OUT-300', 5);
INSERT INTO BetaDist.Inventory VALUES ('OUT-300', 12);
INSERT INTO GammaDist.Inventory VALUES ('OUT-400', 0);

USE IXVERA_Prod;
-- HS-100 has 10 in stock (2 of them committed to order 1001), HS-200 has 1, OUT-300 and OUT-400 are outsourced
INSERT INTO Products VALUES
    ('HS-100', 'HOME', 'HL-100', 'Desk lamp', 24.00, 2.00, 0, 10, 5, 3, 2, 12.00),
    ('HS-200', 'HOME', 'HL-200', 'Floor lamp', 80.00, 12.00, 0, 1, 0, 0, 0, 40.00),
    ('OUT-300', 'ACME', 'AC-300', 'Ceiling fan', 120.00, 18.00, 1, 0, 0, 0, 0, 70.00),
    ('OUT-400', 'ZETA', 'ZT-400', 'Wall fan', 60.00, 9.00, 1, 0, 0, 0, 0, 30.00);
INSERT INTO BrandDistributor VALUES ('ACME', 'ALPH'), ('ACME', 'BETA'), ('ZETA', 'GAMM');
INSERT INTO Distributors VALUES
    ('ALPH', '/AlphaDist/Inventory.asmx', 'localhost', 'AlphaDist', 'galdalio', 'galdalio', '/AlphaDist/Order.asmx'),
    ('BETA', '/BetaDist/Inventory.asmx', 'localhost', 'BetaDist', 'galdalio', 'galdalio', '/BetaDist/Order.asmx'),
    ('GAMM', '/GammaDist/Inventory.asmx', 'localhost', 'GammaDist', 'galdalio', 'galdalio', '/GammaDist/Order.asmx');

USE IXVERA_Cust;
INSERT INTO Customers VALUES (1, 'Ann', 'Baker', '12 Elm St.', 'Austin', 'TX', '73301', '555-555-0150');
INSERT INTO ShipAddresses VALUES (1, 1, 'Ann Baker', '34 Oak Ave.', 'Dallas', 'TX', '75201');
-- Order 1001: HS-100 committed (31), OUT-300 from BETA (31), HS-200 not committed (30)
INSERT INTO Orders VALUES (1001, 1, '12/1/2026 10:00:00 AM', 1, 31, NULL, NULL, 5550001, 1);
INSERT INTO LineItems VALUES
    (1001, 1, 2, 'HS-100', '', 24.00, 31, 0, ''),
    (1001, 2, 1, 'OUT-300', '', 120.00, 31, 1, 'BETA'),
    (1001, 3, 1, 'HS-200', '', 80.00, 30, 0, '');
