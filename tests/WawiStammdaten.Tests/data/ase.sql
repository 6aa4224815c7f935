-- Seed for the quick article entry (ASE-01, 02), on top of tests/Telrirel.Tests/data/telrirel-seed.sql: the user fields
-- of the document types that mark the history's source types (delivery notes, invoices) and its target types (order
-- confirmations); the documents are the seed's December documents of customer D100.
UPDATE ELBELORVKBelegarten SET USER_ArtikelschnellerfassungQuelle = -1 WHERE Kennzeichen IN ('VVL', 'VVR')
GO
UPDATE ELBELORVKBelegarten SET USER_ArtikelschnellerfassungZiel = -1 WHERE Kennzeichen = 'VVB'
GO
