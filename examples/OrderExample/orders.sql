-- The example's order tables and one order (run after src/db/schema.sql, which holds the counters).
CREATE TABLE ExOrder (ID int IDENTITY(1,1) PRIMARY KEY, OrderNo varchar(20) NULL, Customer varchar(50) NULL)
CREATE TABLE ExOrderLine (ID int IDENTITY(1,1) PRIMARY KEY, OrderID int NOT NULL, LineNo int NULL, Item varchar(50) NULL,
    Qty float NULL, Price float NULL, Amount float NULL)
INSERT INTO ExOrder (OrderNo, Customer) VALUES ('SO-1', 'Acme Ltd')
INSERT INTO ExOrderLine (OrderID, LineNo, Item, Qty, Price, Amount) VALUES (1, 1, 'Bolt', 10, 0.5, 5)
INSERT INTO TableCounters (txtOwnerTable, txtCounterName, intCurrentValue) VALUES ('ExOrderLine', 'LineNo', 1)
GO
