-- VPAL-16 (151 ApplicatorJob.Import): whether an imported pallet counts as scanned is set per work place (property
-- 250203929 = 4, abaPalettenArbeitsplaetze): machine 07 marks its pallets scanned (USER_PalettenScannen 1), 08 does not.
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203929, 0, 1, 'Paletten sofort scannen', '4', '*')
GO
INSERT INTO abaPalettenArbeitsplaetze (Mandant, Arbeitsplatznummer, USER_PalettenScannen) VALUES (1, '07', 1), (1, '08', 0)
GO
