-- Tables of the sales-plan forecast interface (belnetor.AbsatzplanKI): the columns the code reads and writes.
GO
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
    ImportTyp varchar(1) NULL,
    PRIMARY KEY (Mandant, ImportId)
)
GO
CREATE TABLE abaArtikelPlanVorhersagen (
    Mandant smallint NOT NULL,
    ImportId int NOT NULL,
    ID int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungsID int NOT NULL,
    Date datetime NOT NULL,
    Vorhersage decimal(19,6) NULL,
    EnsembleMean decimal(19,6) NULL,
    ARIMA decimal(19,6) NULL,
    SARIMAX decimal(19,6) NULL,
    HWES decimal(19,6) NULL,
    XGB decimal(19,6) NULL,
    RF decimal(19,6) NULL,
    DeepLearning decimal(19,6) NULL,
    GAM decimal(19,6) NULL,
    BestesModell varchar(255) NULL
)
GO
