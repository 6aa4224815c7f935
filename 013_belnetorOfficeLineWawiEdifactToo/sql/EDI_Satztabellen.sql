-- EDIFACT mapping tables of the outgoing records (013 clsMain.AusgabeSatzEDI1 reads EDI1<type>SA, AusgabeSatzEDI2 [EDI2<type>SA]):
-- one row a field of record sa in table version Version, in FeldID order; EingabeSatzEDI1/2 read incoming records
-- (ZA, IO, IV, SR, IL, BE) by the same tables.
CREATE TABLE EDI1RGSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feld varchar(50) NULL,
    Pos int NULL,
    Lang int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2RGSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI1LSSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feld varchar(50) NULL,
    Pos int NULL,
    Lang int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2LSSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI1AUSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feld varchar(50) NULL,
    Pos int NULL,
    Lang int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2AUSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI1ORSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feld varchar(50) NULL,
    Pos int NULL,
    Lang int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2ORSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI1PRSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feld varchar(50) NULL,
    Pos int NULL,
    Lang int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2PRSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI1ARSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feld varchar(50) NULL,
    Pos int NULL,
    Lang int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2ARSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI1WESA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feld varchar(50) NULL,
    Pos int NULL,
    Lang int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2WESA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI1BSSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feld varchar(50) NULL,
    Pos int NULL,
    Lang int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2BSSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2ZASA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2IOSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2IVSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2SRSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2ILSA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
CREATE TABLE EDI2BESA (
    sa varchar(20) NOT NULL,
    Version smallint NOT NULL,
    FeldID int NOT NULL,
    Feldname varchar(50) NULL,
    Von int NULL,
    Laenge int NULL,
    ELBELORTabelle varchar(50) NULL,
    khkfeldname varchar(50) NULL,
    Konvertierung int NULL,
    Konstante varchar(255) NULL,
    Uebersetzung varchar(50) NULL,
    Typ varchar(10) NULL,
    PRIMARY KEY (sa, Version, FeldID)
)
GO
