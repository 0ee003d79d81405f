-- The databases GaldaLio reads and writes: IXVERA_Prod (products, distributors, purchase orders)
-- and IXVERA_Cust (orders, customers, invoices). Columns stand in the order the code reads them
-- by position; the dates that the code writes as text are text.

DROP DATABASE IF EXISTS IXVERA_Prod;
CREATE DATABASE IXVERA_Prod;
USE IXVERA_Prod;

CREATE TABLE Products (
    SKU VARCHAR(20) PRIMARY KEY,
    BrandID VARCHAR(10) NOT NULL,
    Model VARCHAR(40) NOT NULL,
    Description VARCHAR(200) NOT NULL,
    NetPrice DECIMAL(10,2) NOT NULL,
    ShipWeight DECIMAL(8,2) NOT NULL,
    Outsourced BOOLEAN NOT NULL DEFAULT 0,
    BeginningInventory INT NOT NULL DEFAULT 0,
    ReceivedInPeriod INT NOT NULL DEFAULT 0,
    ShippedInPeriod INT NOT NULL DEFAULT 0,
    CommittedNow INT NOT NULL DEFAULT 0,
    Cost DECIMAL(10,2) NOT NULL
);

CREATE TABLE BrandDistributor (
    BrandID VARCHAR(10) NOT NULL,
    DistID VARCHAR(4) NOT NULL,
    PRIMARY KEY (BrandID, DistID)
);

CREATE TABLE Distributors (
    DistID VARCHAR(4) PRIMARY KEY,
    InventoryWS VARCHAR(200) NOT NULL,
    ServerName VARCHAR(60) NOT NULL,
    `Database` VARCHAR(60) NOT NULL,
    UserName VARCHAR(60) NOT NULL,
    Password VARCHAR(60) NOT NULL,
    OrderWS VARCHAR(200) NOT NULL
);

CREATE TABLE PurchaseOrders (
    PurchID INT AUTO_INCREMENT PRIMARY KEY,
    OrderDate VARCHAR(30) NOT NULL,
    DistID VARCHAR(4) NOT NULL,
    ReferenceID INT NOT NULL,
    ShipToCustomer BOOLEAN NOT NULL,
    RequiredShipDate VARCHAR(30) NOT NULL,
    ShipName VARCHAR(60) NOT NULL,
    ShipAddress VARCHAR(100) NOT NULL,
    ShipCity VARCHAR(40) NOT NULL,
    ShipState VARCHAR(2) NOT NULL,
    ShipZIPCode VARCHAR(10) NOT NULL,
    ShipPhone VARCHAR(20) NOT NULL,
    ShipByID INT NOT NULL,
    PartialShipOK BOOLEAN NOT NULL,
    CustInvoice TEXT
);

CREATE TABLE POLineItems (
    PurchID INT NOT NULL,
    LineNumber INT NOT NULL,
    Quantity INT NOT NULL,
    SKU VARCHAR(20) NOT NULL,
    UnitCost DECIMAL(10,2) NOT NULL,
    QuantityShipped INT NOT NULL,
    QuantityBackOrdered INT NOT NULL,
    QuantityCanceled INT NOT NULL,
    QuantityReceived INT NOT NULL,
    StatusID INT NOT NULL,
    PRIMARY KEY (PurchID, LineNumber)
);

DROP DATABASE IF EXISTS IXVERA_Cust;
CREATE DATABASE IXVERA_Cust;
USE IXVERA_Cust;

CREATE TABLE Customers (
    CustID INT PRIMARY KEY,
    FirstName VARCHAR(40) NOT NULL,
    LastName VARCHAR(40) NOT NULL,
    Address VARCHAR(100) NOT NULL,
    City VARCHAR(40) NOT NULL,
    State VARCHAR(2) NOT NULL,
    ZIPCode VARCHAR(10) NOT NULL,
    Phone VARCHAR(20) NOT NULL
);

CREATE TABLE ShipAddresses (
    CustID INT NOT NULL,
    ShipToID INT NOT NULL,
    Name VARCHAR(60) NOT NULL,
    Address VARCHAR(100) NOT NULL,
    City VARCHAR(40) NOT NULL,
    State VARCHAR(2) NOT NULL,
    ZIPCode VARCHAR(10) NOT NULL,
    PRIMARY KEY (CustID, ShipToID)
);

CREATE TABLE Orders (
    OrderID INT PRIMARY KEY,
    CustID INT NOT NULL,
    OrderDate VARCHAR(30) NOT NULL,
    ShipToID INT NOT NULL,
    StatusID INT NOT NULL,
    LastStatusUpdate VARCHAR(30),
    LastStatusMessage VARCHAR(200),
    CCTransactionID INT,
    SalesTaxApplies BOOLEAN NOT NULL
);

CREATE TABLE LineItems (
    OrderID INT NOT NULL,
    ItemID INT NOT NULL,
    Quantity INT NOT NULL,
    SKU VARCHAR(20) NOT NULL,
    Notes VARCHAR(200) NOT NULL DEFAULT '',
    UnitPrice DECIMAL(10,2) NOT NULL,
    StatusID INT NOT NULL,
    Outsourced BOOLEAN NOT NULL,
    OrderFrom VARCHAR(4) NOT NULL DEFAULT '',
    PRIMARY KEY (OrderID, ItemID)
);

CREATE TABLE Invoices (
    InvoiceID INT AUTO_INCREMENT PRIMARY KEY,
    OrderID INT NOT NULL,
    CustID INT NOT NULL,
    OrderDate VARCHAR(30) NOT NULL,
    ShipDate VARCHAR(30) NOT NULL,
    ShipTypeID INT NOT NULL,
    TrackingID VARCHAR(200) NOT NULL,
    ShippingCharge DECIMAL(10,2) NOT NULL,
    SalesTax DECIMAL(10,2) NOT NULL,
    PartialShipment BOOLEAN NOT NULL,
    CardDigits VARCHAR(4) NOT NULL,
    ShipToID INT NOT NULL,
    StatusID INT NOT NULL,
    CCTransactionID INT NOT NULL
);

CREATE TABLE OrdersInvoices (
    OrderID INT NOT NULL,
    InvoiceID INT NOT NULL,
    PRIMARY KEY (OrderID, InvoiceID)
);
