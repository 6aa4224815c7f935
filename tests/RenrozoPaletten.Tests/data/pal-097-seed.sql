-- 096/097 jobs (RNZ-42, 47). Load after pal-seed.sql and pal-inventur-seed.sql.
-- RNZ-42: pallet 340123450000001014 counted on list 5 (exists) and on list 9 (no count list any more).
INSERT INTO abaIVPaletten (Mandant, ZaehllisteID, Position, Versandeinheit, Belegjahr, PalID) VALUES (1, 5, 1, 340123450000001014, 2026, 101)
GO
INSERT INTO abaIVPaletten (Mandant, ZaehllisteID, Position, Versandeinheit, Belegjahr, PalID) VALUES (1, 9, 1, 340123450000001014, 2026, 101)
GO
-- RNZ-47: the pallet's scan was processed with a fault.
UPDATE abaPaletten SET IstScanVerarbeitetFehler = -1, ScanVerarbeitetMeldung = 'Lagerplatz 7 gesperrt' WHERE Mandant = 1 AND Versandeinheit = 340123450000001014 AND Belegjahr = 2026
GO
-- RNZ-40: delivery note 7001 (pal-ladungstraeger-seed.sql) delivers 2 EURO (cause 1 = delivery).
INSERT INTO abaVKLadungstraeger (Mandant, BelId, Ladungstraeger, Verursacher, Anzahl, Artikelnummer, Typ, AnzahlFaktor, Berechnungsart) VALUES (1, 7001, 'EURO', 1, 2, 'LT-EURO', 0, 1, 0)
GO
UPDATE ELBELORVKBelegarten SET USER_MitLadungstraeger = -1 WHERE Kennzeichen = 'VLS'
GO
-- RNZ-40 service call: line 7101 of delivery note 7001 is an article line taken from bin 1.
UPDATE ELBELORVKBelegePositionen SET Positionstyp = 1 WHERE Mandant = 1 AND BelPosID = 7101
GO
INSERT INTO ELBELORVKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis) VALUES (1, 7101, 1, 40, 40)
GO
-- RNZ-43: the names of the stock tracking events.
INSERT INTO abaTrackingEventTyp (TrackingEventTyp, Bezeichnung, EventHauptIdBezeichnung, EventDetailiertIdBezeichnung) VALUES (1, 'Lager', 'Lagerjob', 'Lagerbuchung')
GO
UPDATE ELBELORVKBelegarten SET USER_MitVersandeinheitenErfassung = -1 WHERE Kennzeichen = 'VLS'
GO
