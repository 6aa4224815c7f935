-- RNZ-13: the stock booking and the documents of K-100 batch C1: a stock receipt (booking 9001, 20 onto place 11), a
-- posted sales order 7301 with a direct line (4) and a macro kit 73012 whose part K-100 moves stock and carries the batch
-- (2), a posted purchase delivery 8301 (5)
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Kurzbezeichnung) VALUES (11, 1, 'A-01-01')
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung) VALUES (1, 'ZU', 'Zugang Produktion')
GO
INSERT INTO ELBELORLagerplatzbuchungen (Mandant, BuchungsID, Job, Bewegungsart, Artikelnummer, AuspraegungID, ZielLPKennung, HerkunftsLPKennung, MengeLager, MengeBasis, Bewegungsdatum, Status, Intern)
VALUES (1, 9001, 0, 'ZU', 'K-100', 0, 11, 0, 20, 20, '2026-12-17 13:00:00', 0, 0)
GO
INSERT INTO ELBELORLagerplatzbuchungenChargen (Mandant, BuchungsID, Charge, Menge) VALUES (1, 9001, 'C1', 20)
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung) VALUES ('VVA', 'Auftragsbestätigung')
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegjahr, Belegnummer, Belegdatum, Belegkennzeichen, A0Empfaenger, A0Matchcode, A0Name1, A0Ort)
VALUES (1, 7301, 2026, 301, '2026-12-18', 'VVA', 'D100', 'KAESEREI', 'Käserei Huber', 'Kempten')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelPosID, BelID, Artikelnummer, AuspraegungID, Bezeichnung1, MengeBasis, MengeBasiseinheit, MengeBasisNKS, PosType, SaveStatus, "Index")
VALUES (1, 73011, 7301, 'K-100', 0, 'Bergkäse 500 g', 4, 'Stk', 0, 1, 1, 1),
       (1, 73012, 7301, 'GP-1', 0, 'Geschenkpaket', 2, 'Stk', 0, 1, 1, 2)
GO
UPDATE ELBELORVKBelegePositionen SET Stuecklistentyp = 2 WHERE Mandant = 1 AND BelPosID = 73012
GO
INSERT INTO ELBELORVKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis, BelPosStID) VALUES (1, 73011, 11, 4, 4, 0)
GO
INSERT INTO KHKVKBelegePositionenChargen (Mandant, BelPosID, BelPosStID, Charge, Menge, PlatzID) VALUES (1, 73011, 0, 'C1', 4, 11)
GO
INSERT INTO KHKVKBelegeStuecklisten (Mandant, BelID, BelPosStID, BelPosID, Artikelnummer, AuspraegungID, Bezeichnung1, Bezeichnung2, MengeBasiseinheit, MengeBasisNKS, MengeBasis, MengeFaktor, StuecklistenTyp, Referenz)
VALUES (1, 7301, 730121, 73012, 'K-100', 0, 'Bergkäse 500 g', 'im Paket', 'Stk', 0, 2, 1, 0, 0)
GO
INSERT INTO ELBELORVKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis, BelPosStID) VALUES (1, 73012, 11, 2, 2, 730121)
GO
INSERT INTO KHKVKBelegePositionenChargen (Mandant, BelPosID, BelPosStID, Charge, Menge, PlatzID) VALUES (1, 73012, 730121, 'C1', 2, 11)
GO
INSERT INTO ELBELOREKBelege (Mandant, BelID, Belegjahr, Belegnummer, Belegdatum, Belegkennzeichen, A0Empfaenger, A0Matchcode, A0Name1)
VALUES (1, 8301, 2026, 41, '2026-12-16', 'EVL', 'L-100', 'MOLKEREI', 'Molkerei Alp')
GO
INSERT INTO ELBELOREKBelegePositionen (Mandant, BelPosID, BelID, Artikelnummer, AuspraegungID, Bezeichnung1, MengeBasis, MengeBasiseinheit, PosType, SaveStatus, "Index")
VALUES (1, 83011, 8301, 'K-100', 0, 'Bergkäse 500 g', 5, 'Stk', 1, 1, 1)
GO
INSERT INTO ELBELOREKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis, BelPosStID) VALUES (1, 83011, 11, 5, 5, 0)
GO
INSERT INTO KHKEKBelegePositionenChargen (Mandant, BelPosID, BelPosStID, Charge, Menge, PlatzID) VALUES (1, 83011, 0, 'C1', 5, 11)
GO
