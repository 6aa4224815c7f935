-- RNZ-12/13/19/20/21 (where-used trees), after rnz-seed.sql and rnzc-seed.sql. Two-level chains:
-- batches: order 5001 (rnz-seed) makes K-100 C1/C2 from M-10 M1/M2; order 5003 makes W-200 W7 (12) from 6 of K-100 C1.
-- serial numbers: order 5004 makes ovens S-400 N-01/N-02 from parts P-A1/P-A2; order 5005 makes Z-01 from N-01.
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Artikelnummer, Sollmenge) VALUES (5003, 1, 'W-200', 12)
GO
INSERT INTO ELBELORPpsRueckmeldungen (RueckmeldungID, Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart, Meldung) VALUES (101, 1, 'K-100', 0, 5003, 2, 2, 6, '2026-12-18 07:00:00', 'C1 aufgeschnitten')
GO
INSERT INTO ELBELORPpsRueckmeldungenChargen (Mandant, RueckmeldungID, Charge, Menge) VALUES (1, 101, 'C1', 6)
GO
INSERT INTO ELBELORPpsRueckmeldungen (RueckmeldungID, Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart) VALUES (102, 1, 'W-200', 0, 5003, 1, 6, 12, '2026-12-18 10:00:00')
GO
INSERT INTO ELBELORPpsRueckmeldungenChargen (Mandant, RueckmeldungID, Charge, Menge) VALUES (1, 102, 'W7', 12)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus, USER_ErstelltDatum) VALUES (1, 'W-200', 0, 'W7', '2027-01-05', 3, '2026-12-18 10:00:00')
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Artikelnummer, Sollmenge) VALUES (5004, 1, 'S-400', 2)
GO
INSERT INTO ELBELORPpsRueckmeldungen (RueckmeldungID, Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart) VALUES (111, 1, 'S-400', 0, 5004, 2, 2, 2, '2026-12-18 08:00:00')
GO
INSERT INTO ELBELORPpsRueckmeldungenSerienNr (Mandant, RueckmeldungID, Seriennummer) VALUES (1, 111, 'P-A1'), (1, 111, 'P-A2')
GO
INSERT INTO ELBELORPpsRueckmeldungen (RueckmeldungID, Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart) VALUES (112, 1, 'S-400', 0, 5004, 1, 6, 2, '2026-12-18 09:00:00')
GO
INSERT INTO ELBELORPpsRueckmeldungenSerienNr (Mandant, RueckmeldungID, Seriennummer) VALUES (1, 112, 'N-01'), (1, 112, 'N-02')
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Artikelnummer, Sollmenge) VALUES (5005, 1, 'S-400', 1)
GO
INSERT INTO ELBELORPpsRueckmeldungen (RueckmeldungID, Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart) VALUES (121, 1, 'S-400', 0, 5005, 2, 2, 1, '2026-12-18 11:00:00')
GO
INSERT INTO ELBELORPpsRueckmeldungenSerienNr (Mandant, RueckmeldungID, Seriennummer) VALUES (1, 121, 'N-01')
GO
INSERT INTO ELBELORPpsRueckmeldungen (RueckmeldungID, Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart) VALUES (122, 1, 'S-400', 0, 5005, 1, 6, 1, '2026-12-18 12:00:00')
GO
INSERT INTO ELBELORPpsRueckmeldungenSerienNr (Mandant, RueckmeldungID, Seriennummer) VALUES (1, 122, 'Z-01')
GO
INSERT INTO abaSeriennummern (Mandant, Artikelnummer, AuspraegungId, Seriennummer, abaFreigabeStatus) VALUES (1, 'S-400', 0, 'P-A1', 3), (1, 'S-400', 0, 'P-A2', 1), (1, 'S-400', 0, 'N-01', 0), (1, 'S-400', 0, 'N-02', 0), (1, 'S-400', 0, 'Z-01', 0)
GO
