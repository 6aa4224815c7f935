-- DISPO-02 from a planning stack (on top of dispo-seed.sql + dispo-052-seed.sql): stack ST-8 of site 'ohne' with one line
-- of the flour D-100 from L-100: 8 sacks of 25 kg = 200 kg, 12.50 per sack.
DELETE FROM ELBELORDispoStapelPositionen WHERE Mandant = 1
GO
DELETE FROM ELBELORDispoStapel WHERE Mandant = 1
GO
INSERT INTO ELBELORDispoStapel (Mandant, Stapelkennung, Stapeltyp, Dispotermin, Bestelltermin, Gebindefaktor, Mindestbestellmenge, USER_Standort)
VALUES (1, 'ST-8', 0, '2027-01-13', '2027-01-13', -1, -1, 'ohne')
GO
INSERT INTO ELBELORDispoStapelPositionen (Mandant, ID, Stapelkennung, Artikelnummer, AuspraegungID, Lieferant, Bestellnummer, Bezeichnung1,
  Liefertermin, Menge, MengeBasis, MengeBasisEinheit, MengeEKEinheit, MengeEKUmrechnung, Einzelpreis, Preiseinheit, Rabatt, Gesamtpreis, WKz)
VALUES (1, 1, 'ST-8', 'D-100', 0, 'L-100', 'MN-550', 'Mehl 550 Sack', '2027-01-20', 8, 200, 'kg', 'Sack', 25, 12.5, 1, 0, 100, 'EUR')
GO
