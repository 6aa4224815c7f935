-- Seed for the stock-booking hooks of 040 (CORE-52): article A-100 has batch CH-1 with expiry date and long text.
DELETE FROM ELBELORChargen WHERE Mandant = 1 AND Artikel = 'A-100'
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Langtext, Verfallsdatum) VALUES (1, 'A-100', 0, 'CH-1', 'Ernte 2026', '2027-06-30')
GO
