-- Weighing log written by DBProtokollLogger (110); DruckEtikett and Gedruckt: -1 = yes, 0 = no.
CREATE TABLE abaWaageProtokoll (
    ProtokollId int NOT NULL,
    WaageId int NOT NULL,
    Benutzer varchar(50) NULL,
    Request varchar(255) NULL,
    Response varchar(1000) NULL,
    ReferenceId int NOT NULL DEFAULT 0,
    DruckEtikett smallint NOT NULL DEFAULT 0,
    Memo varchar(1000) NULL,
    MachineId varchar(100) NULL,
    MdeBelId bigint NOT NULL DEFAULT 0,
    MdeBelPosId int NOT NULL DEFAULT 0,
    Bruttogewicht decimal(18, 4) NOT NULL DEFAULT 0,
    Taragewicht decimal(18, 4) NOT NULL DEFAULT 0,
    Nettogewicht decimal(18, 4) NOT NULL DEFAULT 0,
    Einheit varchar(10) NULL,
    ReferenzGewicht decimal(18, 6) NOT NULL DEFAULT 0,
    ReferenzGewichtId varchar(50) NULL,
    Anzahl decimal(18, 4) NOT NULL DEFAULT 0,
    Gedruckt smallint NOT NULL DEFAULT 0,
    CONSTRAINT PK_abaWaageProtokoll PRIMARY KEY (ProtokollId)
);
