-- Seed for 015's converters (VMDE-01): MDE target document type C-SO, a delivery note to be picked on the device
-- (MengeArt 1: quantities in the document's unit), built from sales order 5501 (BelID 501, vmde-seed.sql).
DELETE FROM abaMdeBelegarten WHERE Kennzeichen = 'C-SO'
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, MengeArt)
VALUES ('C-SO', 'Lieferschein Soll', -1, -1, -1, 21, 'VVL', 0, 1)
GO
