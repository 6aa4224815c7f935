-- Test data of the misc app jobs (tests/MdeNextApp.Tests/MiscJobTests.cs): a weighed article MSC-1 (kg, three
-- decimals) and a bin MSC-01 for the scale command from the capture page, and scale 918 (Mettler Toledo on TCP;
-- the test starts the scale stand-in and sets its port in the connection string).
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, DezimalstellenLager, DezimalstellenVK, Chargenpflicht, Nachweispflicht, Aktiv, Artikelgruppe, Lagerfuehrung)
VALUES ('MSC-1', 1, 'Granulat lose', 'GRANULAT', 'kg', 'kg', 'kg', 3, 3, 3, 0, 0, -1, 'KLEIN', -1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('MSC-1', 1, 0, '4000000009188')
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (9181, 1, 'HL', 'MSC-01', 'Waagenplatz', 0)
GO
INSERT INTO abaWaage (Mandant, WaageId, Waage, ProviderName, ConnectionString, MaxGewicht, Masseeinheit, Decimalstellen, Aktiv)
VALUES (1, 918, 'Waage MSC', 'belnetor.Waage.MettlerToledo, belnetor.Waage.MettlerToledo.ICSS4__ICS6__TCPIPProvider', 'IPAddress=127.0.0.1;Port=1;Timeout=3000;WaageNummer=1', 60, 'kg', 3, -1)
GO
-- A document of mde1 (device MSC-DEV) that the server could not book: it carries an error (my captured
-- documents, clear error).
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Empfaenger, Belegdatum, Referenznummer, MdeErfasser, IstSollBeleg, IstVerarbeitet, Status, MdeFehler)
VALUES ('MSC-DEV', 1, 918, 918001, 'UM', 'Einlagerung', 'MSC-Lager', '2026-12-17', 'MSC-R1', 'mde1', 0, 0, 3, 'Lagerplatz MSC-01 gesperrt')
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeBasis, Mengeneinheit, LagerPlatzID, PosType, Status, MdeFehler)
VALUES (1, 'MSC-DEV', 918, 918001, 1, 1, 'MSC-1', 0, 'Granulat lose', 1.5, 1.5, 'kg', 9181, 0, 3, 'Lagerplatz MSC-01 gesperrt')
GO
