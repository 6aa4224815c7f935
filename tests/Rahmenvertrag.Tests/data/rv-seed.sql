-- Framework contracts (036, CORE-44): a customer and a supplier account, an article, the contract document kinds
-- VRV/ERV, a contract text block, and one stored sales contract for S-300 (500 pieces) whose line is done, 120 of it ordered in a linked order line.
DELETE FROM ELBELORKontokorrent WHERE Mandant = 1 AND Kto IN ('D10000', 'K70000')
GO
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer IN ('S-300', 'S-400')
GO
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen = 'VRV'
GO
DELETE FROM ELBELOREKBelegarten WHERE Kennzeichen = 'ERV'
GO
DELETE FROM ELBELORTextbausteine WHERE Textbaustein = 'RAHMEN'
GO
DELETE FROM ELBELORRahmenvertrag WHERE Mandant = 1
GO
DELETE FROM ELBELORRahmenvertragPositionen WHERE Mandant = 1
GO
DELETE FROM ELBELORRahmenvertragPosVorgaenge WHERE Mandant = 1
GO
DELETE FROM ELBELORVKVorgaengePositionen WHERE Mandant = 1 AND VorPosID = 7001
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Aktiv) VALUES ('D10000', 'D', 1, 'Baumarkt Nord', -1), ('K70000', 'K', 1, 'Schraubenwerk', -1)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Verkaufsmengeneinheit, UmrechnungsfaktorVK, Aktiv) VALUES
 ('S-300', 1, 'Schraube M10', 'SCHRAUBE M10', 'Stk', 'Stk', 1, -1), ('S-400', 1, 'Mutter M10', 'MUTTER M10', 'Stk', 'Stk', 1, -1)
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung) VALUES ('VRV', 'Rahmenauftragsbestätigung')
GO
INSERT INTO ELBELOREKBelegarten (Kennzeichen, Bezeichnung) VALUES ('ERV', 'Rahmenbestellung')
GO
INSERT INTO ELBELORTextbausteine (Textbaustein, Klasse, Sprache, [Text], TextHTML, TextRTF) VALUES
 ('RAHMEN', 2, 'D', 'RV [Rahmenvertrag - Id]: [Rahmenvertrag - Bezeichnung1], [Rahmenvertrag - Vertragsbeginn] - [Rahmenvertrag - Vertragsende], Menge [Rahmenvertrag - Rahmenmenge]', NULL, NULL)
GO
INSERT INTO ELBELORRahmenvertrag (Id, Mandant, Typ, Bezeichnung1, Artikelnummer, AuspraegungId, Kto, Rahmenmenge, Rahmenpreis, Wkz, Vertragsbeginn, Vertragsende,
                                  IstBeendet, Aktiv, UmrechnungsfaktorVKEK, UmrechnungsfaktorVPVKEK) VALUES
 (900, 1, 'VK', 'Jahresvertrag M10', 'S-300', 0, 'D10000', 500, 0.2, 'EUR', '2026-01-01', '2026-12-31', 0, -1, 1, 1)
GO
INSERT INTO ELBELORRahmenvertragPositionen (RavPosId, Mandant, RahmenId, PosType, Menge, IstErledigt) VALUES (901, 1, 900, 1, 500, -1)
GO
INSERT INTO ELBELORRahmenvertragPosVorgaenge (Mandant, RavPosId, VorPosId) VALUES (1, 901, 7001)
GO
INSERT INTO ELBELORVKVorgaengePositionen (Mandant, VorID, VorPosID, PosType, Artikelnummer, AuspraegungID, GGBestellt, GGGeliefert) VALUES (1, 70, 7001, 1, 'S-300', 0, 120, 80)
GO
