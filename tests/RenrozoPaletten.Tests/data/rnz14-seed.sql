-- RNZ-14 (macro WareneinsatzChargeRebuild; RenrozoMacroTests): order 6001 makes Q-77 batch Q40 (40) from R-5 batch R6 (6): Faktor 6/40 = 0.15
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Chargenpflicht) VALUES ('Q-77', 1, 'Quark 40', 'QUARK', 2)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Chargenpflicht) VALUES ('R-5', 1, 'Rahm', 'RAHM', 2)
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Artikelnummer, Sollmenge) VALUES (6001, 1, 'Q-77', 40)
GO
INSERT INTO ELBELORPpsRueckmeldungen (Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart) VALUES (1, 'R-5', 0, 6001, 2, 2, 6, '2026-11-03 07:15:00')
GO
INSERT INTO ELBELORPpsRueckmeldungenChargen (Mandant, RueckmeldungID, Charge, Menge) SELECT 1, MAX(RueckmeldungID), 'R6', 6 FROM ELBELORPpsRueckmeldungen
GO
INSERT INTO ELBELORPpsRueckmeldungen (Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart) VALUES (1, 'Q-77', 0, 6001, 1, 6, 40, '2026-11-03 11:40:00')
GO
INSERT INTO ELBELORPpsRueckmeldungenChargen (Mandant, RueckmeldungID, Charge, Menge) SELECT 1, MAX(RueckmeldungID), 'Q40', 40 FROM ELBELORPpsRueckmeldungen
GO
