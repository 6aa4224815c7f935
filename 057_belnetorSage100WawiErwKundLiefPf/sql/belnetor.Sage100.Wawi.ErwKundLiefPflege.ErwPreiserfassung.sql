-- 057 extended price entry: special prices and discounts per account and article
CREATE TABLE abaErwPreiserfassungSonderpreise (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    Kto varchar(20) NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL DEFAULT 0,
    PreislisteID int NOT NULL DEFAULT 0,
    DatumVon datetime NULL,
    DatumBis datetime NULL,
    KalenderwocheVon int NULL,
    KalenderwocheBis int NULL,
    AbMengeBasis decimal(19,6) NULL,
    Einzelpreis decimal(19,6) NULL,
    EinzelpreisListe decimal(19,6) NULL,
    MengeArt smallint NOT NULL DEFAULT 0,
    Referenz varchar(255) NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
CREATE TABLE abaErwPreiserfassungSonderrabatte (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    Kto varchar(20) NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL DEFAULT 0,
    PreislisteID int NOT NULL DEFAULT 0,
    DatumVon datetime NULL,
    DatumBis datetime NULL,
    KalenderwocheVon int NULL,
    KalenderwocheBis int NULL,
    AbMengeBasis decimal(19,6) NULL,
    Rabatt decimal(19,6) NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
