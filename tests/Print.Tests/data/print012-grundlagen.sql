-- CORE-54 export settings (on top of print012-seed.sql): invoice 4802 of customer D-1 (group G1) becomes a document
-- of kind VFX whose export mode is "always" (1); the extended print settings hold a row for every sales document, one
-- for kind VFX, one for the customer D-1, and one for purchase documents.
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen = 'VFX'
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, USER_ExportModus) VALUES ('VFX', 'Rechnung Export', 1)
GO
UPDATE ELBELORVKBelege SET Belegkennzeichen = 'VFX', A0Empfaenger = 'D-1' WHERE Mandant = 1 AND BelID = 4802
GO
DELETE FROM ELBELORKontokorrent WHERE Mandant = 1 AND Kto = 'D-1'
GO
INSERT INTO ELBELORKontokorrent (Mandant, Kto, Gruppe) VALUES (1, 'D-1', 'G1')
GO
DELETE FROM abaErwDrucksteuerungGrundlagen WHERE Mandant = 1
GO
INSERT INTO abaErwDrucksteuerungGrundlagen (Mandant, Typ, Kto, Kundengruppe, Belegkennzeichen, Versandart, Druckbeleg, AnzahlKopien, AnzahlOriginale, Drucker, Dateiname, ExportPfad, ExportDateiformat) VALUES
 (1, 4000, '*', '*', '*', '*', -1, 0, 1, 'Allgemein', 'Beleg', '/tmp/belnetor-export', 'pdf'),
 (1, 4000, '*', '*', 'VFX', '*', 1, 1, 1, 'Rechnungen', 'Rechnung', '/tmp/belnetor-export', 'pdf'),
 (1, 4000, 'D-1', 'G1', '*', '*', -1, 2, 1, 'Kunde', 'Kunde', '/tmp/belnetor-export', 'pdf'),
 (1, 4100, '*', '*', '*', '*', -1, 0, 1, 'Einkauf', 'Bestellung', '/tmp/belnetor-export', 'pdf')
GO
