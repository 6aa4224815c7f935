-- belnetor.Sage100.Wawi.AbsatzplanKI: the tables its export, forecast import and sales-plan import read and write through
-- 001's data classes (article selection of an export, forecast imports and their lines) and the calendar abaDisDatum
-- (003's) that the monthly forecast joins, in their plainest form: the columns the code uses.
CREATE TABLE tabaAbsatzplanungKIExport (
    Mandant smallint NOT NULL,
    ConnId int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungId int NOT NULL
)
GO
CREATE TABLE abaArtikelPlanVorhersagenImport (
    Mandant smallint NOT NULL,
    ImportId int NOT NULL,
    ImportDatum datetime NULL,
    ImportBenutzer varchar(255) NULL,
    ImportTyp varchar(10) NULL,
    PRIMARY KEY (Mandant, ImportId)
)
GO
CREATE TABLE abaArtikelPlanVorhersagen (
    Mandant smallint NOT NULL,
    ImportId int NOT NULL,
    ID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungsID int NULL,
    Date datetime NULL,
    Vorhersage decimal(19,4) NULL,
    EnsembleMean decimal(19,4) NULL,
    ARIMA decimal(19,4) NULL,
    SARIMAX decimal(19,4) NULL,
    HWES decimal(19,4) NULL,
    RF decimal(19,4) NULL,
    XGB decimal(19,4) NULL,
    DeepLearning decimal(19,4) NULL,
    BestesModell varchar(255) NULL,
    GAM decimal(19,4) NULL
)
GO
CREATE TABLE abaDisDatum (
    Datum datetime NOT NULL PRIMARY KEY,
    Jahr smallint NULL,
    Monat int NULL,
    Woche int NULL
)
GO
