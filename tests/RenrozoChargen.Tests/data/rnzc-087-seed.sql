-- QS inspection protocol (087, RNZ-23): delivery notes (VVL) ask for a protocol (document type user field), offers (VVA) do
-- not; K-100 is inspected (article user field); delivery note 7101 carries K-100 batch C1.
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen IN ('VVL', 'VVA')
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, USER_MitQSPruefProtokoll) VALUES ('VVL', 'Lieferschein', -1)
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, USER_MitQSPruefProtokoll) VALUES ('VVA', 'Angebot', 0)
GO
UPDATE ELBELORArtikel SET USER_MitQSPruefung = -1 WHERE Mandant = 1 AND Artikelnummer = 'K-100'
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegart, Belegjahr, Belegnummer, Belegdatum, A0Empfaenger, A0Matchcode, Bearbeiter)
VALUES (1, 7101, 'VVL', 1, 2026, 310001, '2026-12-18', 'D10000', 'KAESEHANDEL', 'sa')
GO
INSERT INTO ELBELORVKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 7101, 7101)
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, Mengeneinheit, MengeVKNKS, PosType)
VALUES (1, 7101, 71011, 'K-100', 0, 'Bergkäse 500 g', 12, 'Stk', 0, 1)
GO
INSERT INTO KHKVKBelegePositionenChargen (Mandant, BelPosID, BelPosStID, Charge, Menge) VALUES (1, 71011, 0, 'C1', 12)
GO
