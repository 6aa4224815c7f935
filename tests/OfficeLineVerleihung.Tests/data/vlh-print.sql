-- The Access print database of the print engine (DAO, VVLH-04): its main table with print job 17 of connection 1 (the
-- rental temp tables that PrintAddIn.Validate asks for are 127/sql's). Rows only, on a database made by the host runner:
-- RenlarexHost.exe --db print.db --seed vlh-print.sql open
INSERT INTO tblPrintMain (ID, ConnId) VALUES (17, 1);
