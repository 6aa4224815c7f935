-- 015 (MDE stock tolerance, LagerToleranzEngine/MdeBelegartToleranzData): the under/over delivery tolerances of an MDE
-- document type by account (group), article (group), variant (-1 any) and unit; wildcards allowed.
CREATE TABLE abaMdeBelegartenToleranzen (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Kennzeichen varchar(255) NULL,
    Mandant smallint NULL,
    KtoGruppe varchar(255) NULL,
    Kto varchar(255) NULL,
    Artikelgruppe varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungId int NULL,
    Mengeneinheit varchar(255) NULL,
    UnterlieferungProzent decimal(21,8) NULL,
    UeberlieferungProzent decimal(21,8) NULL,
    Aktiv smallint NULL,
    AbweichenderModus smallint NULL,
    Kommentar varchar(255) NULL
)
GO
