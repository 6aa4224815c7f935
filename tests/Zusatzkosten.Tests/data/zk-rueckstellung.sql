-- ZK-04 (accruals), on top of zk-seed.sql: the goods-receipt type EEW forms accruals with their FiBu bookings (mode 2),
-- freight is a cost type with accruals, and the goods receipt's freight is owed to the carrier K200.
UPDATE ELBELOREKBelegarten SET USER_ZusatzkostenRueckstellungenModus = 2 WHERE Kennzeichen = 'EEW'
GO
UPDATE abaZusatzkostenArten SET MitRueckstellung = -1 WHERE Mandant = 1 AND Kostenart = 'FRACHT'
GO
UPDATE abaEKBelegeZusatzkosten SET Kreditor = 'K200', MitRueckstellung = -1 WHERE Mandant = 1 AND BelID = 2 AND Kostenart = 'FRACHT'
GO
-- the freight's accounts (expense 3800, accrual 1600)
INSERT INTO ELBELORSachkonten (Mandant, Kto, Bezeichnung, KtoArt, Preset) VALUES (1, '3800', 'Bezugsnebenkosten', 'S', 'S'), (1, '1600', 'Rückstellungen Zusatzkosten', 'S', 'S')
GO
