-- Tables the RENROZO batch handlers (086) read: the packaging-scale orders and their statistics of a batch (written by
-- the scale upload, 154), with the columns the item classes read.
GO
CREATE TABLE dalnoViaVerpackVOrder (
    VOrderID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    OrderNo varchar(50) NULL,
    MachineNo int NULL,
    ChargeNo varchar(50) NULL,
    Product_No varchar(50) NULL,
    Product_Name varchar(255) NULL,
    Product_Target decimal(18,4) NULL,
    Gross decimal(18,4) NULL,
    Tare decimal(18,4) NULL,
    Net decimal(18,4) NULL,
    Dev decimal(18,4) NULL,
    Decimals int NULL,
    Unit varchar(20) NULL,
    Zone varchar(50) NULL,
    Zeitpunkt varchar(50) NULL,
    AlibiNr int NULL
)
GO
CREATE TABLE dalnoViaVerpackVStatistic (
    VOrderID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    OrderNo varchar(50) NULL,
    ChargeNo varchar(50) NULL,
    MachineNo int NULL,
    Product_No varchar(50) NULL,
    Product_Name varchar(255) NULL,
    Product_Target decimal(18,4) NULL,
    Tare decimal(18,4) NULL,
    Taremode smallint NULL,
    TU2 decimal(18,4) NULL,
    TU1 decimal(18,4) NULL,
    TO1 decimal(18,4) NULL,
    TO2 decimal(18,4) NULL,
    Decimals int NULL,
    Unit varchar(20) NULL,
    TU1P decimal(18,4) NULL,
    TU2P decimal(18,4) NULL,
    TU2Cnt int NULL,
    TU1Cnt int NULL,
    OkCnt int NULL,
    TO1Cnt int NULL,
    TO2Cnt int NULL,
    TotCnt int NULL,
    NVCnt int NULL,
    TotWgt decimal(18,4) NULL,
    Average decimal(18,4) NULL,
    Sigma decimal(18,4) NULL,
    MaxWgt decimal(18,4) NULL,
    MinWgt decimal(18,4) NULL,
    Result varchar(50) NULL
)
GO
