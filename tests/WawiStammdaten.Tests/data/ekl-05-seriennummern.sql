-- EKL-05 with serial numbers (on top of ekl-05.sql): A-100 needs proof of its serials; the invoice line 301 carries two serials
UPDATE ELBELORArtikel SET Nachweispflicht = 1 WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
INSERT INTO KHKVKBelegePositionenSerienNr (Mandant, BelPosID, Seriennummer) VALUES (1, 301, 'SN-4711'), (1, 301, 'SN-4712')
GO
