-- Material usage per serial number (141 SeriennummernSql.SaveSeriennummernWareneinsatzCommand, read by 086
-- SerienNrWareneinsatzData): which component serial number (WE*) went into a serial number; key Mandant, MachineID,
-- WareneinsatzID (drawn from abaSeriennummernTan, key abaSeriennummernWareneinsatz).
CREATE TABLE abaSeriennummernWareneinsatz (
    Mandant smallint NOT NULL,
    MachineID varchar(255) NOT NULL,
    WareneinsatzID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Seriennummer varchar(255) NULL,
    WEArtikelnummer varchar(255) NULL,
    WEAuspraegungID int NULL,
    WESeriennummer varchar(255) NULL,
    Bemerkungen varchar(max) NULL,
    Datum datetime NULL,
    StatusBearbeiter varchar(255) NULL,
    StatusDatum datetime NULL,
    FABelID int NULL,
    Arbeitsplatznummer varchar(255) NULL,
    RueckmeldungId int NULL,
    MachineIdCharge varchar(255) NULL,
    WareneinsatzIdCharge int NULL,
    PRIMARY KEY (Mandant, MachineID, WareneinsatzID)
)
GO
