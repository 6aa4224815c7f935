-- Seed for VBB-04 (PPS helpers), after vbb-seed.sql: released production variants of A-100 and B-200, the production
-- order 500 for 10 A-100 on HL-01 whose material position 1 (2 kg B-200 per piece) is made by the sub-order 501,
-- the production movement types ZF (receipt) and EF (withdrawal).
INSERT INTO ELBELORPpsRessourcenKopf (Mandant, Artikelnummer, Variante, AuspraegungID, [Status], Bezeichnung1, Matchcode, DimText, Zeichnungsnummer, LosVon, LosBis)
VALUES (1, 'A-100', '1', 0, 'G', 'Schraube M6 (gefertigt)', 'SCHRAUBE', '6 x 20', 'Z-100', 0, 0)
GO
INSERT INTO ELBELORPpsRessourcenKopf (Mandant, Artikelnummer, Variante, AuspraegungID, [Status], Bezeichnung1, Matchcode, LosVon, LosBis)
VALUES (1, 'B-200', '1', 0, 'G', 'Kleber 1 kg', 'KLEBER', 0, 100)
GO
INSERT INTO ELBELORPpsRessourcenKopf (Mandant, Artikelnummer, Variante, AuspraegungID, [Status], Bezeichnung1, Matchcode, LosVon, LosBis)
VALUES (1, 'B-200', '2', 0, 'G', 'Kleber 1 kg Grossansatz', 'KLEBER', 100, 0)
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Variante, AuspraegungID, PlatzID, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, Aktiv, IstBeendet)
VALUES (500, 1, 500, 2026, 500, 'A-100', '1', 0, 102, 10, 10, 0, '2026-12-18', '2026-12-19', -1, 0)
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Variante, AuspraegungID, PlatzID, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, Aktiv, IstBeendet)
VALUES (501, 1, 500, 2026, 501, 'B-200', '1', 0, 103, 20, 20, 0, '2026-12-17', '2026-12-18', -1, 0)
GO
INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, BelIDNachfolger, RessourceTyp, RessourceNummer, AuspraegungID, Menge, Umrechnungsfaktor, Sollmenge, Fertigungmenge, Istmenge)
VALUES (1, 500, 1, 1, 501, 'MA', 'B-200', 0, 2, 1, 20, 20, 0)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'ZF', 'Zugang Fertigung', 1)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'EF', 'Entnahme Fertigung', -1)
GO
