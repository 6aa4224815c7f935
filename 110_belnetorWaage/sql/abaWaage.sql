-- Scales of the weighing module, one row per scale and Mandant (read by WaageProviderFactory).
-- ProviderName: "AssemblyName, Namespace.Class" of the driver, e.g.
--   belnetor.Waage.Kern, belnetor.Waage.Kern.KernTcpIpKxsTmProvider
-- ConnectionString: IPAddress=127.0.0.1;Port=4001;Timeout=5000;WaageNummer=1[;FtpPath=..;FtpUser=..;FtpPass=..]
-- MitMemo, MitEtikett, Aktiv: -1 = yes, 0 = no.
CREATE TABLE abaWaage (
    Mandant smallint NOT NULL,
    WaageId int NOT NULL,
    Waage varchar(100) NULL,
    ProviderName varchar(255) NULL,
    ConnectionString varchar(500) NULL,
    MaxGewicht decimal(18, 3) NULL,
    MitMemo smallint NOT NULL DEFAULT 0,
    MitEtikett smallint NOT NULL DEFAULT 0,
    Masseeinheit varchar(10) NULL,
    Decimalstellen smallint NOT NULL DEFAULT 3,
    TransferPath varchar(255) NULL,
    Aktiv smallint NOT NULL DEFAULT -1,
    CONSTRAINT PK_abaWaage PRIMARY KEY (Mandant, WaageId)
);
