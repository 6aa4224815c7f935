-- EDIFACT partners per account and message type (Protokollart): GLN, customer numbers at the partner, address line
-- (013 ILNKunde, KundenNummer1_1, Kundennr2, Anschrift*)
CREATE TABLE EDI2Partner (
    Mandant smallint NOT NULL,
    Partner varchar(20) NOT NULL,
    Protokollart varchar(10) NOT NULL,
    ILN varchar(20) NULL,
    KundenNr1 varchar(35) NULL,
    KundenNr2 varchar(35) NULL,
    Anschrift varchar(255) NULL,
    PRIMARY KEY (Mandant, Partner, Protokollart)
)
GO
