-- The Access print database of the print add-ins (DAO, VPRT-02) for connection 1: the host's main table with print line 21
-- (an article position, PrintPosType 21) and its article and batch rows (print line 22, batch PR-CH-1 without expiry
-- date); the pallet, load-carrier and batch tables the add-ins validate and fill are 140/sql's. Rows only, on a database
-- made by the host runner: RenlarexHost.exe --db print.db --seed vprt-print.sql open
INSERT INTO tblPrintMain (ConnId, ID, PrintPosType) VALUES (1, 21, 21), (1, 22, 22);
INSERT INTO tblPrintPositionArtikel (ConnId, ID, Artikelnummer) VALUES (1, 21, 'PR-100');
INSERT INTO tblPrintCharge (ConnId, ID, Charge) VALUES (1, 22, 'PR-CH-1');
