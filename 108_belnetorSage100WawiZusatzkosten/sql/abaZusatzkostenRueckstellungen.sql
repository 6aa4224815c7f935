-- Additional costs (108): accruals and their postings (and the t-tables of the postings in progress: the same columns and the capture's own)
CREATE TABLE abaZusatzkostenRueckstellungen (
    ID int IDENTITY(1,1) NOT NULL,
    Mandant smallint NULL,
    Kreditor varchar(255) NULL,
    RueckstellungsOP varchar(255) NULL,
    SRueckstellungsbetrag decimal(21,8) NULL,
    SAufloesungsbetrag decimal(21,8) NULL,
    IstAusgebucht smallint NULL,
    Aenderungsdatum datetime NULL
)
GO
CREATE TABLE tAbaZusatzkostenRueckstellungen (
    ID int IDENTITY(1,1) NOT NULL,
    Mandant smallint NULL,
    Kreditor varchar(255) NULL,
    RueckstellungsOP varchar(255) NULL,
    SRueckstellungsbetrag decimal(21,8) NULL,
    SAufloesungsbetrag decimal(21,8) NULL,
    IstAusgebucht smallint NULL,
    Aenderungsdatum datetime NULL,
    RueckstellungsID int NULL,
    ConnID int NULL,
    ZusatzkostenErfassungID int NULL,
    BuchungserfassungTan int NULL
)
GO
CREATE TABLE abaZusatzkostenRueckstellungsBuchungen (
    ID int IDENTITY(1,1) NOT NULL,
    Mandant smallint NULL,
    Kreditor varchar(255) NULL,
    RueckstellungsOpID int NULL,
    Konto varchar(255) NULL,
    Gegenkonto varchar(255) NULL,
    FibuTan int NULL,
    ReferenzID int NULL,
    IstRueckstellung smallint NULL,
    IstAufloesung smallint NULL,
    IstStorniert smallint NULL,
    IstOpAusbuchung smallint NULL,
    Buchungsbetrag decimal(21,8) NULL,
    Buchungsdatum datetime NULL,
    Buchungstext varchar(255) NULL,
    Buchungsmemo varchar(255) NULL,
    Belegtyp smallint NULL,
    BelID int NULL,
    Belegnummer varchar(255) NULL,
    Belegmatchcode varchar(255) NULL,
    BelegA0Empfaenger varchar(255) NULL
)
GO
CREATE TABLE tAbaZusatzkostenRueckstellungsBuchungen (
    ID int IDENTITY(1,1) NOT NULL,
    Mandant smallint NULL,
    Kreditor varchar(255) NULL,
    RueckstellungsOpID int NULL,
    Konto varchar(255) NULL,
    Gegenkonto varchar(255) NULL,
    FibuTan int NULL,
    ReferenzID int NULL,
    IstRueckstellung smallint NULL,
    IstAufloesung smallint NULL,
    IstStorniert smallint NULL,
    IstOpAusbuchung smallint NULL,
    Buchungsbetrag decimal(21,8) NULL,
    Buchungsdatum datetime NULL,
    Buchungstext varchar(255) NULL,
    Buchungsmemo varchar(255) NULL,
    Belegtyp smallint NULL,
    BelID int NULL,
    Belegnummer varchar(255) NULL,
    Belegmatchcode varchar(255) NULL,
    BelegA0Empfaenger varchar(255) NULL,
    RueckstellungsBuchungsID int NULL,
    ConnID int NULL,
    ZusatzkostenErfassungID int NULL,
    BuchungserfassungTan int NULL
)
GO
