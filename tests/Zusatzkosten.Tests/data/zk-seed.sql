-- Seed for the additional-cost jobs (ZK-01 … ZK-10), on top of tests/Telrirel.Tests/data/telrirel-seed.sql and
-- tests/Chargenkosten.Tests/data/ (the goods receipt EK BelID 2, position 401, freight 24.00 and customs 6.00):
-- the goods-receipt type carries additional costs (field visible, no dialog before save; positive effect, no accruals).
UPDATE ELBELOREKBelegarten SET USER_ZusatzkostenModus = 1, USER_ZusatzkostenRueckstellungenModus = 0, USER_ZusatzkostenWirkung = 1 WHERE Kennzeichen = 'EEW'
GO
-- one area for every document type, delivery term and shipping method, with the cost types freight and customs
-- (shared by value onto the positions, no price finding, no assignment: calculated costs)
INSERT INTO abaZusatzkostenBereiche (ID, Mandant, Bereich, Bezeichnung, Aktiv) VALUES (1, 1, 'ALLE', 'Alle Belege', -1)
GO
INSERT INTO abaZusatzkostenBereicheBelegarten (ID, Mandant, Belegkennzeichen, ZusatzkostenBereichID) VALUES (1, 1, '*', 1)
GO
INSERT INTO abaZusatzkostenBereicheLieferbedingungen (ID, Mandant, Lieferbedingung, ZusatzkostenBereichID) VALUES (1, 1, '*', 1)
GO
INSERT INTO abaZusatzkostenBereicheVersandarten (ID, Mandant, Versandart, ZusatzkostenBereichID) VALUES (1, 1, '*', 1)
GO
INSERT INTO abaZusatzkostenArten (Mandant, Kostenart, Bezeichnung, Umlageverfahren, Preisfindung, Zuordnungsart, Prioritaet, MindestgewichtVE, Sachkonto, Gegenkonto, MitRueckstellung, ZusatzkostenBereichID, Aktiv)
VALUES (1, 'FRACHT', 'Fracht', 1, 0, 0, 1, 0, '3800', '1600', 0, 1, -1), (1, 'ZOLL', 'Zoll', 1, 0, 0, 2, 0, '3850', '1600', 0, 1, -1)
GO
-- the goods receipt's costs as 108 keeps them: totals entered by hand (no price finding: marked manual, or a recalculation
-- clears them), split by value, the cost types' accounts
UPDATE abaEKBelegeZusatzkosten SET GesamtBetragEW = BetragEW, IstGesamtBetragManuell = -1, Betrag = BetragEW, Umlageverfahren = 1, Preisfindung = 0, Zuordnungsart = 0, Sachkonto = '3800', Gegenkonto = '1600', AenderungsNr = 0 WHERE Mandant = 1 AND BelID = 2
GO
UPDATE abaEKBelegeZusatzkostenSplit SET SplitID = ID, AenderungsNr = 0 WHERE Mandant = 1 AND BelID = 2
GO
-- the customs refer to the purchase order EK 1 (a reference names its document's kind)
UPDATE abaEKBelegeZusatzkosten SET ReferenzTyp = 'EK' WHERE Mandant = 1 AND BelID = 2 AND ReferenzBelID = 1
GO
-- framework contract 9 of supplier K200 for A-100 with freight 0.50 in slot 1
INSERT INTO ELBELORRahmenvertrag (Id, Mandant, Typ, Matchcode, Artikelnummer, AuspraegungId, Kto, Rahmenmenge, Rahmenpreis, Wkz, USER_Zk1Kostenart, USER_Zk1Betrag, USER_Zk1Prozentsatz)
VALUES (9, 1, 'EK', 'RV A-100', 'A-100', 0, 'K200', 1000, 0.25, 'EUR', 'FRACHT', 0.5, 0)
GO
-- the purchase invoice type EER: additional costs, taken over from the previous document on a transform (ZK-02)
INSERT INTO ELBELOREKBelegarten (Kennzeichen, Bezeichnung, Projekt, GG, GGBestellt, GGBestelltWirkung, GGGeliefert, GGGeliefertWirkung, Lagerbuchung, LagerbuchungWirkung, FibuUebergabe, USER_ZusatzkostenModus, USER_ZusatzkostenRueckstellungenModus, USER_ZusatzkostenWirkung, USER_UebernahmeZusatzkostenVorbeleg)
VALUES ('EER', 'Rechnung', 0, 1, 0, 0, 0, 0, 0, 0, -1, 1, 0, 1, -1)
GO
