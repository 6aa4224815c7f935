-- RES-02 (on top of telrirel-seed.sql and res-gx-seed.sql), future stock: future receipts shown (250209329); the purchase
-- order EEB 7001 (EK BelID 1) orders 48 of the batch-tracked (3) A-100 for 2026-12-15, 12 are delivered; the order line
-- 101 (VK BelID 1) is due 2026-12-20.
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250209329, 0, '*', '-1')
GO
UPDATE ELBELOREKBelegePositionen SET Chargenpflicht = 3, Liefertermin = '2026-12-15' WHERE Mandant = 1 AND BelPosID = 301
GO
INSERT INTO ELBELOREKVorgaengePositionen (Mandant, VorID, VorPosID, GGErfuellt, PosType, Artikelnummer, AuspraegungID, GGBestellt, GGGeliefert) VALUES (1, 7, 71, 0, 1, 'A-100', 0, 48, 12)
GO
UPDATE ELBELORVKBelegePositionen SET Liefertermin = '2026-12-20' WHERE Mandant = 1 AND BelPosID = 101
GO
