-- Seed for the additional-cost jobs (ZK-01 … ZK-10), on top of tests/Telrirel.Tests/data/telrirel-seed.sql and
-- tests/Chargenkosten.Tests/data/ (the goods receipt EK BelID 2, position 401, freight 24.00 and customs 6.00):
-- the goods-receipt type carries additional costs (field visible, no dialog before save; positive effect, no accruals).
UPDATE ELBELOREKBelegarten SET USER_ZusatzkostenModus = 1, USER_ZusatzkostenRueckstellungenModus = 0, USER_ZusatzkostenWirkung = 1 WHERE Kennzeichen = 'EEW'
GO
