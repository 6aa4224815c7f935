-- Seed for the batch-cost jobs (CHK-01 … CHK-08), on top of tests/Telrirel.Tests/data/telrirel-seed.sql (documents,
-- article A-100): the batches of the goods receipt (EK BelID 2, position 401: 48 pieces = 30 of CH-1 + 18 of CH-2)
-- and of the delivery note (VK BelID 2, position 201: 36 pieces of CH-1), freight 24.00 on the goods receipt split
-- fully onto position 401, customs 6.00 referenced, and one stored manual batch-cost record of CH-1.
INSERT INTO KHKEKBelegePositionenChargen (Mandant, BelPosID, BelPosStID, Charge, Menge, Einzelpreis) VALUES (1, 401, 0, 'CH-1', 30, 0.25), (1, 401, 0, 'CH-2', 18, 0.25)
GO
INSERT INTO KHKVKBelegePositionenChargen (Mandant, BelPosID, BelPosStID, Charge, Menge, Einzelpreis) VALUES (1, 201, 0, 'CH-1', 36, 0)
GO
INSERT INTO abaEKBelegeZusatzkosten (Mandant, BelID, ID, Kostenart, Bezeichnung, Wirkung, ReferenzBelID, ReferenzWirkung, BetragEW) VALUES (1, 2, 1, 'FRACHT', 'Fracht', 1, 0, 0, 24), (1, 2, 2, 'ZOLL', 'Zoll', 1, 1, 1, 6)
GO
INSERT INTO abaEKBelegeZusatzkostenSplit (Mandant, BelID, ID, BelPosID, BetragEW) VALUES (1, 2, 1, 401, 24), (1, 2, 2, 401, 6)
GO
INSERT INTO dalnoViaKosten (Mandant, Artikelnummer, AuspraegungID, Charge, Kostenart, Bezeichnung, Betrag, IstManuell, Zuordnungsart, Datum)
VALUES (1, 'A-100', 0, 'CH-1', 'PRUEF', 'Laborprüfung', 12.5, -1, 2, '2026-12-16')
GO
-- the batches of A-100 with their cost prices (user fields: ErpSchema.sql): CH-1 3.00 (sales cost price 3.20), CH-2 5.00 (5.40)
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, USER_EK, USER_PreisEK, USER_PreisVK, USER_PreisLager) VALUES (1, 'A-100', 0, 'CH-1', 3, 3, 3.2, 3), (1, 'A-100', 0, 'CH-2', 5, 5, 5.4, 5)
GO
-- company properties of the batch costs: sales gross margin and PPS prices calculated in full (-1)
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250201001, 0, '*', '-1'), (1, 250201002, 0, '*', '-1')
GO
-- the delivery note type sets the batch price on save (mode 1, basis: the position's own batches)
UPDATE ELBELORVKBelegarten SET USER_ChargenpreisModus = 1, USER_ChargenpreisBasisBelegart = 'AKT' WHERE Kennzeichen = 'VVL'
GO
-- the batches' key (article::variant::batch) the batch-cost recalculation joins on
UPDATE ELBELORChargen SET abaArtikelCharge = Artikel + '::' + CAST(AuspraegungId AS varchar(10)) + '::' + Charge WHERE Mandant = 1
GO
-- the internal total of the goods-receipt position (48 × 0.25) in the company's currency
UPDATE ELBELOREKBelegePositionen SET GesamtpreisInternEW = 12 WHERE Mandant = 1 AND BelPosID = 401
GO
-- the goods-receipt type counts as delivered (quantity and costs of its positions enter the batch price)
UPDATE ELBELOREKBelegarten SET GGGeliefert = -1, GGGeliefertWirkung = 1, GGBerechnet = 0, GGBerechnetWirkung = 0 WHERE Kennzeichen = 'EEW'
GO
