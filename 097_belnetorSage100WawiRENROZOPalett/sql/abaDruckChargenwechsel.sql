-- 097 (VersandeinheitenStammChargenwechselEtikettMacro, also 019's batch-change print): one row per batch change of a
-- shipping unit for the batch-change label, per connection (ConnID); ID is filled by the database.

CREATE TABLE abaDruckChargenwechsel (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConnID int NOT NULL,
    Charge1 varchar(255) NULL,
    Charge1Menge decimal(19,6) NULL,
    Charge1Extern varchar(255) NULL,
    Charge2 varchar(255) NULL,
    Charge2Menge decimal(19,6) NULL,
    Charge2Extern varchar(255) NULL,
    Versandeinheit bigint NOT NULL,
    Belegjahr smallint NOT NULL
)
GO
