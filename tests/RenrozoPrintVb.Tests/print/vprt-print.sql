-- The Access print database of the print add-ins (DAO, VPRT-02) for connection 1: the host's main table with print line 21
-- (an article position, PrintPosType 21) and its article and batch rows (print line 22, batch PR-CH-1 without expiry
-- date), and the pallet, load-carrier and batch tables the add-ins validate and fill. Made with: sqlite3 print.db < vprt-print.sql
CREATE TABLE tblPrintMain (ConnId int, ID int, PrintPosType smallint);
INSERT INTO tblPrintMain (ConnId, ID, PrintPosType) VALUES (1, 21, 21), (1, 22, 22);
CREATE TABLE tblPrintPositionArtikel (ConnId int, ID int, Artikelnummer varchar(50));
INSERT INTO tblPrintPositionArtikel (ConnId, ID, Artikelnummer) VALUES (1, 21, 'PR-100');
CREATE TABLE tblPrintCharge (ConnId int, ID int, Charge varchar(50), Verfallsdatum datetime);
INSERT INTO tblPrintCharge (ConnId, ID, Charge) VALUES (1, 22, 'PR-CH-1');
CREATE TABLE abaTblPrintPositionPaletten (ID int, ConnId int, DruckIndex int, BelID int, BelPosID int, BelPosStID int,
    Versandeinheit varchar(50), BelegJahr smallint, Palette varchar(50), RFID varchar(50), Langtext varchar(255),
    Nettogewicht decimal(19,6), Bruttogewicht decimal(19,6), Taragewicht decimal(19,6), LagerplatzID int, Lagerkennung varchar(20));
CREATE TABLE abaTblPrintPositionPalettenPos (ID int, ConnId int, DruckIndex int, Versandeinheit varchar(50), BelegJahr smallint,
    StID smallint, ReferenzStID smallint, Stuecklistentyp smallint, StuecklistenAndruck smallint, Artikelnummer varchar(50),
    AuspraegungID int, Bezeichnung1 varchar(80), Bezeichnung2 varchar(80), Menge decimal(19,6), Mengeneinheit varchar(20), Langtext varchar(255));
CREATE TABLE abaTblPrintPositionPalettenPosChargen (ID int, ConnId int, DruckIndex int, Versandeinheit varchar(50), BelegJahr smallint,
    StID smallint, Charge varchar(50), Menge decimal(19,6));
CREATE TABLE abaTblPrintPositionPalettenPosSerienNr (ID int, ConnId int, DruckIndex int, Versandeinheit varchar(50), BelegJahr smallint,
    StID smallint, SerienNr varchar(50));
CREATE TABLE abaTblPrintPositionPalettenPosCollis (ID int, ConnId int, DruckIndex int, Versandeinheit varchar(50), BelegJahr smallint,
    StID smallint, ColliID int, GRAI varchar(50), Menge decimal(19,6));
CREATE TABLE abaTblPrintPositionPalettenPosCollisChargen (ID int, ConnId int, DruckIndex int, Versandeinheit varchar(50), BelegJahr smallint,
    StID smallint, ColliID int, Charge varchar(50), Menge decimal(19,6), ME varchar(20), Verfallsdatum datetime);
CREATE TABLE abaTblPrintLadungstraeger (ID int, ConnId int, DruckIndex int, BelID int, Ladungstraeger varchar(50), Verursacher int,
    LadungstraegerBezeichnung varchar(80), VerursacherBezeichnung varchar(50), Anzahl int, Breite decimal(19,6), Gewicht decimal(19,6),
    Hoehe decimal(19,6), Lademeter decimal(19,6), Laenge decimal(19,6), Artikelnummer varchar(50), Matchcode varchar(50));
CREATE TABLE abaTblPrintChargenDetails (ID int, ConnId int, DruckIndex int, BelID int, Artikelnummer varchar(50), Charge varchar(50),
    Verfallsdatum datetime, FABelID int, Bezeichnung1 varchar(80), Bezeichnung2 varchar(80), Belegnummer varchar(50), ReferenzBelID int,
    Referenznummer varchar(50), Referenzzeichen varchar(50), BelPosIDs varchar(255), Positionsnummern varchar(255),
    LiefermengeBasis decimal(19,6), LiefermengeBasisME varchar(20), Liefermenge decimal(19,6), LiefermengeNks smallint, LiefermengeME varchar(20),
    Chargenmenge decimal(19,6), ChargenmengeME varchar(20), ChargenmengeBasis decimal(19,6), ChargenmengeBasisME varchar(20), ChargenmengeNks smallint,
    PalettennummernKurz varchar(255), PalettennummernLang varchar(255));
CREATE TABLE abaTblPrintChargenAnalysen (ID int, ConnId int, Mandant smallint, DruckIndex int, BelID int, BelPosID int, BelPosStID int,
    Artikelnummer varchar(50), Charge varchar(50), AnalysenReferenz varchar(50), AnalysenID int, MerkmalID int, MerkmalBezeichnung varchar(80),
    MerkmalGruppe int, MerkmalGruppeBezeichnung varchar(80), Istwert varchar(50), Sollwert varchar(50), ToleranzAbsolutMin varchar(50),
    ToleranzAbsolutMax varchar(50), IstwertOperator varchar(10), IstAusserToleranz smallint, Probendatum varchar(50), Bemerkungen varchar(20),
    Nks smallint, Typ smallint, Size smallint);
