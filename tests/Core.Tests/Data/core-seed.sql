-- Seed data for the core jobs (029/109): fiscal periods 2026, an employee, article, batch, properties, a country group.
INSERT INTO ELBELORMandantenPerioden (Mandant, PeriodeGesamt, Jahr, Periode, Beginn, Ende) VALUES
 (1, 2026001, 2026, 1, '2026-01-01', '2026-01-31 23:59:59'), (1, 2026002, 2026, 2, '2026-02-01', '2026-02-28 23:59:59'),
 (1, 2026003, 2026, 3, '2026-03-01', '2026-03-31 23:59:59'), (1, 2026004, 2026, 4, '2026-04-01', '2026-04-30 23:59:59')
GO
INSERT INTO USysSecurityUser (UserName, Name) VALUES ('hans', 'Hans Lager')
GO
INSERT INTO ELBELORMitarbeiter (Mandant, Nummer, UserName, Name) VALUES (1, 'M-0042', 'hans', 'Hans Lager')
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250203821, 0, '*', '12', 0)
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Basismengeneinheit) VALUES (1, 'A-100', 'Schrauben M8', 'Stk')
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Langtext, Verfallsdatum, abaFreigabeStatus) VALUES (1, 'A-100', 0, 'CH-1', 'erste', '2027-06-30', 3)
GO
INSERT INTO abaEigenschaften (Mandant, Typ, Eigenschaft, Bereich, Datentyp, Cache, Wert, Bezeichnung) VALUES
 (0, 2, 3901, '*', 0, 0, 'Drucker-Alle', 'Drucker'), (1, 2, 3901, 'TERMINAL07', 0, 0, 'Drucker-07', 'Drucker')
GO
INSERT INTO abaLaendergruppenLaender (Mandant, LandgruppeId, Land) VALUES (1, 1, 'AT')
GO
INSERT INTO abaFeiertage (Mandant, Datum, Adresse, Bezeichnung) VALUES (1, '2026-12-24', 0, 'Heiligabend'), (1, '2026-12-31', 4711, 'Betriebsruhe Kunde')
GO
