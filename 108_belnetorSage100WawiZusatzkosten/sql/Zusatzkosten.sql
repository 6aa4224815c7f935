-- 108 belnetor.Sage100.Wawi.Zusatzkosten: additional costs of documents (freight, customs ...) and their split onto
-- positions; read by 161 (ChargenkostenData.GetBelegeChargenkosten). Plainest form: the columns the code uses.
CREATE TABLE abaEKBelegeZusatzkosten (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    ID int NOT NULL,
    Kostenart varchar(50) NULL,
    Bezeichnung varchar(255) NULL,
    Wirkung smallint NULL,
    ReferenzBelID int NULL,
    ReferenzWirkung smallint NULL,
    BetragEW decimal(19,6) NULL,
    PRIMARY KEY (Mandant, BelID, ID)
)
GO
CREATE TABLE abaEKBelegeZusatzkostenSplit (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    ID int NOT NULL,
    BelPosID int NOT NULL,
    BetragEW decimal(19,6) NULL,
    PRIMARY KEY (Mandant, BelID, ID, BelPosID)
)
GO
CREATE TABLE abaArchivEKBelegeZusatzkosten (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    ID int NOT NULL,
    Kostenart varchar(50) NULL,
    Bezeichnung varchar(255) NULL,
    Wirkung smallint NULL,
    ReferenzBelID int NULL,
    ReferenzWirkung smallint NULL,
    BetragEW decimal(19,6) NULL,
    PRIMARY KEY (Mandant, BelID, ID)
)
GO
CREATE TABLE abaArchivEKBelegeZusatzkostenSplit (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    ID int NOT NULL,
    BelPosID int NOT NULL,
    BetragEW decimal(19,6) NULL,
    PRIMARY KEY (Mandant, BelID, ID, BelPosID)
)
GO
CREATE TABLE abaVKBelegeZusatzkosten (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    ID int NOT NULL,
    Kostenart varchar(50) NULL,
    Bezeichnung varchar(255) NULL,
    Wirkung smallint NULL,
    ReferenzBelID int NULL,
    ReferenzWirkung smallint NULL,
    BetragEW decimal(19,6) NULL,
    PRIMARY KEY (Mandant, BelID, ID)
)
GO
CREATE TABLE abaVKBelegeZusatzkostenSplit (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    ID int NOT NULL,
    BelPosID int NOT NULL,
    BetragEW decimal(19,6) NULL,
    PRIMARY KEY (Mandant, BelID, ID, BelPosID)
)
GO
CREATE TABLE abaArchivVKBelegeZusatzkosten (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    ID int NOT NULL,
    Kostenart varchar(50) NULL,
    Bezeichnung varchar(255) NULL,
    Wirkung smallint NULL,
    ReferenzBelID int NULL,
    ReferenzWirkung smallint NULL,
    BetragEW decimal(19,6) NULL,
    PRIMARY KEY (Mandant, BelID, ID)
)
GO
CREATE TABLE abaArchivVKBelegeZusatzkostenSplit (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    ID int NOT NULL,
    BelPosID int NOT NULL,
    BetragEW decimal(19,6) NULL,
    PRIMARY KEY (Mandant, BelID, ID, BelPosID)
)
GO
