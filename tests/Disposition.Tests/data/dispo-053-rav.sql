-- DISPO-08 framework contracts (on top of dispo-053-seed.sql): the flour D-100's open demand in the disposition
-- hierarchy (100 kg due 2027-01-20, 20 from stock, 10 covered; 500 kg due in June) and its framework contracts: an
-- active purchase contract of 2 sacks (25 kg) with 20 kg called off (30 kg open), an ended purchase contract and a
-- sales contract, which do not count.
DELETE FROM abaDisAutoDispoHierarchie WHERE Mandant = 1 AND Artikelnummer = 'D-100'
GO
INSERT INTO abaDisAutoDispoHierarchie (Mandant, Standort, Artikelnummer, AuspraegungID, Sollmenge, MengeFromBestand, MengeGedeckt, Sollendetermin) VALUES
 (1, 'ohne', 'D-100', 0, 100, 20, 10, '2027-01-20'),
 (1, 'ohne', 'D-100', 0, 500, 0, 0, '2027-06-01')
GO
DELETE FROM ELBELORRahmenvertrag WHERE Mandant = 1 AND Artikelnummer = 'D-100'
GO
INSERT INTO ELBELORRahmenvertrag (Id, Mandant, Typ, Artikelnummer, AuspraegungId, Kto, Rahmenmenge, UmrechnungsfaktorVKEK, MengeBasisAbgerufen,
                                  Vertragsbeginn, Vertragsende, IstBeendet, Aktiv, USER_Standort) VALUES
 (801, 1, 'EK', 'D-100', 0, 'L-100', 2, 25, 20, '2027-01-01', '2027-12-31', 0, -1, 'ohne'),
 (802, 1, 'EK', 'D-100', 0, 'L-100', 40, 25, 0, '2026-01-01', '2026-12-31', -1, -1, 'ohne'),
 (803, 1, 'VK', 'D-100', 0, 'D-500', 10, 25, 0, '2027-01-01', '2027-12-31', 0, -1, 'ohne')
GO
