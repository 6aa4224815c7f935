-- DISPO-05 (on top of dispo-053-seed.sql): the flour D-100 gets a framework procurement cycle of 90 days and the user
-- sa's row 2000 kg for a framework contract (2027-01-01 … 2027-12-31, first planned call-off 2027-02-01) at 0.45 per kg.
UPDATE abaDisArtikel SET BZRahmen = 90 WHERE Mandant = 1 AND Artikelnummer = 'D-100'
GO
UPDATE abaDisArtikelStatistikBenutzer SET Disponieren = 0, DisponierenRahmen = 2000, RahmenvertragBeginn = '2027-01-01', RahmenvertragEnde = '2027-12-31',
       RahmenvertragErsterPlantermin = '2027-02-01', RAVEinzelpreis = 0.45, RAVUeberbuchbar = 0 WHERE Mandant = 1 AND Artikelnummer = 'D-100'
GO
