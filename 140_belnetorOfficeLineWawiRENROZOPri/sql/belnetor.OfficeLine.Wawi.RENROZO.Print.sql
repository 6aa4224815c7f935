-- Print data of pallets, load carriers and batches (140): the temporary print tables the document print run's lists
-- fill, per print connection (ConnID), print line (ID) and info print (InfodruckId); t…VK for sales, t…EK for purchase
-- documents (PrintEngineBelegAbf.DataSourceNameEkVk).
-- AbaPrintPaletten: one row per pallet (head)
CREATE TABLE tAbaPrintPalettenVK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    BelID int NULL,
    BelPosID int NULL,
    BelPosStID int NULL,
    Versandeinheit bigint NULL,
    VersandeinheitFormatiert varchar(50) NULL,
    Belegjahr smallint NULL,
    PalID int NULL,
    PalIDFormatiert varchar(50) NULL,
    RFID varchar(50) NULL,
    Langtext varchar(max) NULL,
    Nettogewicht decimal(19,6) NULL,
    Bruttogewicht decimal(19,6) NULL,
    Taragewicht decimal(19,6) NULL,
    LagerplatzID int NULL,
    Lagerkennung varchar(20) NULL
)
GO
-- the same for purchase documents
CREATE TABLE tAbaPrintPalettenEK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    BelID int NULL,
    BelPosID int NULL,
    BelPosStID int NULL,
    Versandeinheit bigint NULL,
    VersandeinheitFormatiert varchar(50) NULL,
    Belegjahr smallint NULL,
    PalID int NULL,
    PalIDFormatiert varchar(50) NULL,
    RFID varchar(50) NULL,
    Langtext varchar(max) NULL,
    Nettogewicht decimal(19,6) NULL,
    Bruttogewicht decimal(19,6) NULL,
    Taragewicht decimal(19,6) NULL,
    LagerplatzID int NULL,
    Lagerkennung varchar(20) NULL
)
GO
-- AbaPrintPalettenFormatiert: the pallet lists of a document as text (plain and formatted)
CREATE TABLE tAbaPrintPalettenFormatiertVK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Versandeinheit varchar(max) NULL,
    VersandeinheitFormatiert varchar(max) NULL,
    PalID varchar(max) NULL,
    PalIDFormatiert varchar(max) NULL
)
GO
-- the same for purchase documents
CREATE TABLE tAbaPrintPalettenFormatiertEK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Versandeinheit varchar(max) NULL,
    VersandeinheitFormatiert varchar(max) NULL,
    PalID varchar(max) NULL,
    PalIDFormatiert varchar(max) NULL
)
GO
-- AbaPrintPalettenPos: the pallets' positions
CREATE TABLE tAbaPrintPalettenPosVK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID smallint NULL,
    ReferenzStID smallint NULL,
    Stuecklistentyp smallint NULL,
    StuecklistenAndruck smallint NULL,
    Artikelnummer varchar(50) NULL,
    AuspraegungID int NULL,
    Bezeichnung1 varchar(80) NULL,
    Bezeichnung2 varchar(80) NULL,
    Menge decimal(19,6) NULL,
    Mengeneinheit varchar(20) NULL,
    Langtext varchar(max) NULL
)
GO
-- the same for purchase documents
CREATE TABLE tAbaPrintPalettenPosEK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID smallint NULL,
    ReferenzStID smallint NULL,
    Stuecklistentyp smallint NULL,
    StuecklistenAndruck smallint NULL,
    Artikelnummer varchar(50) NULL,
    AuspraegungID int NULL,
    Bezeichnung1 varchar(80) NULL,
    Bezeichnung2 varchar(80) NULL,
    Menge decimal(19,6) NULL,
    Mengeneinheit varchar(20) NULL,
    Langtext varchar(max) NULL
)
GO
-- AbaPrintPalettenPosCh: the batches of a pallet position
CREATE TABLE tAbaPrintPalettenPosChVK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID smallint NULL,
    Charge varchar(50) NULL,
    Menge decimal(19,6) NULL
)
GO
-- the same for purchase documents
CREATE TABLE tAbaPrintPalettenPosChEK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID smallint NULL,
    Charge varchar(50) NULL,
    Menge decimal(19,6) NULL
)
GO
-- AbaPrintPalettenPosSn: the serial numbers of a pallet position
CREATE TABLE tAbaPrintPalettenPosSnVK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID smallint NULL,
    SerienNr varchar(50) NULL
)
GO
-- the same for purchase documents
CREATE TABLE tAbaPrintPalettenPosSnEK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID smallint NULL,
    SerienNr varchar(50) NULL
)
GO
-- AbaPrintPalettenPosCollis: the packages of a pallet position (GRAI) and their batches (Charge)
CREATE TABLE tAbaPrintPalettenPosCollisVK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID smallint NULL,
    ColliID int NULL,
    GRAI varchar(50) NULL,
    Charge varchar(50) NULL,
    Menge decimal(19,6) NULL
)
GO
-- the same for purchase documents
CREATE TABLE tAbaPrintPalettenPosCollisEK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID smallint NULL,
    ColliID int NULL,
    GRAI varchar(50) NULL,
    Charge varchar(50) NULL,
    Menge decimal(19,6) NULL
)
GO
-- AbaPrintPalettenPosCollisCh: the batches of the packages (cleared and handed on with the other print tables)
CREATE TABLE tAbaPrintPalettenPosCollisChVK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID smallint NULL,
    ColliID int NULL,
    Charge varchar(50) NULL,
    Menge decimal(19,6) NULL
)
GO
-- the same for purchase documents
CREATE TABLE tAbaPrintPalettenPosCollisChEK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID smallint NULL,
    ColliID int NULL,
    Charge varchar(50) NULL,
    Menge decimal(19,6) NULL
)
GO
-- AbaPrintLadungstraeger: the load carriers of a document
CREATE TABLE tAbaPrintLadungstraegerVK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    BelID int NULL,
    Ladungstraeger varchar(50) NULL,
    Verursacher int NULL,
    LadungstraegerBezeichnung varchar(80) NULL,
    VerursacherBezeichnung varchar(50) NULL,
    Anzahl smallint NULL,
    Breite decimal(19,6) NULL,
    Gewicht decimal(19,6) NULL,
    Hoehe decimal(19,6) NULL,
    Lademeter decimal(19,6) NULL,
    Laenge decimal(19,6) NULL,
    Artikelnummer varchar(50) NULL,
    Matchcode varchar(50) NULL
)
GO
-- the same for purchase documents
CREATE TABLE tAbaPrintLadungstraegerEK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    BelID int NULL,
    Ladungstraeger varchar(50) NULL,
    Verursacher int NULL,
    LadungstraegerBezeichnung varchar(80) NULL,
    VerursacherBezeichnung varchar(50) NULL,
    Anzahl smallint NULL,
    Breite decimal(19,6) NULL,
    Gewicht decimal(19,6) NULL,
    Hoehe decimal(19,6) NULL,
    Lademeter decimal(19,6) NULL,
    Laenge decimal(19,6) NULL,
    Artikelnummer varchar(50) NULL,
    Matchcode varchar(50) NULL
)
GO
-- AbaPrintChargenDetails: one row per batch and article of a print run
CREATE TABLE tAbaPrintChargenDetailsVK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Artikelnummer varchar(50) NULL,
    Charge varchar(50) NULL,
    Verfallsdatum datetime NULL,
    FABelID int NULL,
    BelID int NULL,
    BelPosIDs varchar(max) NULL,
    Positionsnummern varchar(max) NULL,
    Bezeichnung1 varchar(80) NULL,
    Bezeichnung2 varchar(80) NULL,
    Belegnummer varchar(50) NULL,
    ReferenzBelID int NULL,
    Referenznummer varchar(50) NULL,
    Referenzzeichen varchar(50) NULL,
    LiefermengeBasis decimal(19,6) NULL,
    LiefermengeBasisME varchar(20) NULL,
    Liefermenge decimal(19,6) NULL,
    LiefermengeNks smallint NULL,
    LiefermengeME varchar(20) NULL,
    Chargenmenge decimal(19,6) NULL,
    ChargenmengeME varchar(20) NULL,
    ChargenmengeBasis decimal(19,6) NULL,
    ChargenmengeBasisME varchar(20) NULL,
    ChargenmengeNks smallint NULL,
    PalettennummernKurz varchar(max) NULL,
    PalettennummernLang varchar(max) NULL
)
GO
-- the same for purchase documents
CREATE TABLE tAbaPrintChargenDetailsEK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Artikelnummer varchar(50) NULL,
    Charge varchar(50) NULL,
    Verfallsdatum datetime NULL,
    FABelID int NULL,
    BelID int NULL,
    BelPosIDs varchar(max) NULL,
    Positionsnummern varchar(max) NULL,
    Bezeichnung1 varchar(80) NULL,
    Bezeichnung2 varchar(80) NULL,
    Belegnummer varchar(50) NULL,
    ReferenzBelID int NULL,
    Referenznummer varchar(50) NULL,
    Referenzzeichen varchar(50) NULL,
    LiefermengeBasis decimal(19,6) NULL,
    LiefermengeBasisME varchar(20) NULL,
    Liefermenge decimal(19,6) NULL,
    LiefermengeNks smallint NULL,
    LiefermengeME varchar(20) NULL,
    Chargenmenge decimal(19,6) NULL,
    ChargenmengeME varchar(20) NULL,
    ChargenmengeBasis decimal(19,6) NULL,
    ChargenmengeBasisME varchar(20) NULL,
    ChargenmengeNks smallint NULL,
    PalettennummernKurz varchar(max) NULL,
    PalettennummernLang varchar(max) NULL
)
GO
-- AbaPrintChargenAnalysen: the analysis values of the printed batches
CREATE TABLE tAbaPrintChargenAnalysenVK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    BelID int NULL,
    BelPosID int NULL,
    BelPosStID int NULL,
    Positionsnummer varchar(20) NULL,
    Artikelnummer varchar(50) NULL,
    Charge varchar(50) NULL,
    AnalysenReferenz varchar(50) NULL,
    AnalysenID int NULL,
    MerkmalID int NULL,
    MerkmalBezeichnung varchar(80) NULL,
    MerkmalGruppe int NULL,
    MerkmalGruppeBezeichnung varchar(80) NULL,
    Istwert varchar(50) NULL,
    Sollwert varchar(50) NULL,
    ToleranzAbsolutMin varchar(50) NULL,
    ToleranzAbsolutMax varchar(50) NULL,
    IstAusserToleranz smallint NULL,
    Probendatum datetime NULL,
    Bemerkungen varchar(max) NULL,
    Nks smallint NULL,
    Typ smallint NULL,
    Size smallint NULL,
    IstwertOperator varchar(10) NULL
)
GO
-- the same for purchase documents
CREATE TABLE tAbaPrintChargenAnalysenEK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    BelID int NULL,
    BelPosID int NULL,
    BelPosStID int NULL,
    Positionsnummer varchar(20) NULL,
    Artikelnummer varchar(50) NULL,
    Charge varchar(50) NULL,
    AnalysenReferenz varchar(50) NULL,
    AnalysenID int NULL,
    MerkmalID int NULL,
    MerkmalBezeichnung varchar(80) NULL,
    MerkmalGruppe int NULL,
    MerkmalGruppeBezeichnung varchar(80) NULL,
    Istwert varchar(50) NULL,
    Sollwert varchar(50) NULL,
    ToleranzAbsolutMin varchar(50) NULL,
    ToleranzAbsolutMax varchar(50) NULL,
    IstAusserToleranz smallint NULL,
    Probendatum datetime NULL,
    Bemerkungen varchar(max) NULL,
    Nks smallint NULL,
    Typ smallint NULL,
    Size smallint NULL,
    IstwertOperator varchar(10) NULL
)
GO
