-- 015 (MDE release): the release protocol (MdeProtokollItem.Save, one row per document and run, JobID from the TAN
-- abaMdeProtokoll).
CREATE TABLE abaMdeProtokoll (
    Mandant smallint NOT NULL,
    JobID int NOT NULL,
    ID int NOT NULL,
    ProtokollTyp int NULL,
    MdeMachineID varchar(255) NULL,
    MdeSessionId int NULL,
    MdeBelID bigint NULL,
    MdeBelegKennzeichen varchar(3) NULL,
    MdeBelegart varchar(255) NULL,
    Belegnummer varchar(50) NULL,
    Belegdatum datetime NULL,
    Belegjahr smallint NULL,
    BelegKennzeichen varchar(3) NULL,
    Belegart varchar(255) NULL,
    Empfaenger varchar(20) NULL,
    Matchcode varchar(255) NULL,
    Wkz varchar(3) NULL,
    BelegID int NULL,
    Anzahl1 int NULL,
    Anzahl2 int NULL,
    Betrag1 decimal(18, 4) NULL,
    Betrag2 decimal(18, 4) NULL,
    Fehlertext varchar(max) NULL,
    PRIMARY KEY (Mandant, JobID, ID)
)
GO

-- 015 (MDE release): the signature captured on the device, copied onto the ERP document it became
-- (MdeBuildAbfBelege.SaveUnterschriftToAbfBeleg, MdeBuildAbf.saveUnterschrift).
CREATE TABLE abaMdeEKBelege (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Unterschrift varbinary(max) NULL,
    UnterschriftFormat varchar(255) NULL,
    PRIMARY KEY (Mandant, BelID)
)
GO

CREATE TABLE abaMdeVKBelege (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Unterschrift varbinary(max) NULL,
    UnterschriftFormat varchar(255) NULL,
    PRIMARY KEY (Mandant, BelID)
)
GO

