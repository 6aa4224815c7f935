-- The Access print database of the print engine (DAO, VVLH-04): its main table with print job 17 of connection 1 and
-- the two rental temp tables that PrintAddIn.Validate asks for. Made with: sqlite3 print.db < vlh-print.sql
CREATE TABLE tblPrintMain (ID int, ConnId int);
INSERT INTO tblPrintMain (ID, ConnId) VALUES (17, 1);
CREATE TABLE abaTblPrintVerleihbestand (ID int, ConnId int, DruckIndex int, Artikelnummer varchar(255), Matchcode varchar(255),
    Ladungstraeger varchar(255), Bezeichnung varchar(255), Bestand decimal(21,8), letzteBewegung datetime);
CREATE TABLE abaTblPrintVerleihBelPosPartie (ID int, ConnId int, Partie varchar(255), Menge decimal(21,8), ME varchar(255), MengeNKS smallint);
