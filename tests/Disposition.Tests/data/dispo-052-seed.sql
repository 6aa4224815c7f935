-- Seed for 052's build engines (on top of dispo-seed.sql): supplier L-100 of the flour D-100 (sacks of 25 kg, at least
-- 4 sacks, price 12.50 per sack) and the user sa's working row of D-100 marked changed with 130 kg to order.
DELETE FROM ELBELORKontokorrent WHERE Mandant = 1 AND Kto = 'L-100'
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, IstGesperrt, Aktiv) VALUES ('L-100', 'K', 1, 'Muehle Nord', 0, -1)
GO
DELETE FROM ELBELORArtikelLieferant WHERE Mandant = 1 AND Artikelnummer = 'D-100'
GO
INSERT INTO ELBELORArtikelLieferant (Mandant, Lieferant, AuspraegungID, Artikelnummer, Bestellnummer, Bezeichnung1, Mindestbestellmenge,
                                     Einkaufsmengeneinheit, DezimalstellenEK, UmrechnungsfaktorEK, UmrechnungsfaktorVPEK, PreiseinheitEK,
                                     Wiederbeschaffungszeit, Einzelpreis, Rabattsatz) VALUES
 (1, 'L-100', 0, 'D-100', 'MN-550', 'Mehl 550 Sack', 4, 'Sack', 0, 25, 2, 1, 5, 12.50, 0)
GO
DELETE FROM abaDisArtikelStatistikBenutzer WHERE Mandant = 1
GO
INSERT INTO abaDisArtikelStatistikBenutzer (ConnId, Mandant, Artikelnummer, AuspraegungID, Standort, Benutzer, Disponieren, DisponierenRahmen,
                                            Lieferant, Liefertermin, UmrechnungsfaktorEK, PreiseinheitEK, Rabatt, EinzelpreisBasisME, EinzelpreisEKME, IstGeaendert, Bearbeitet) VALUES
 (1, 1, 'D-100', 0, 'ohne', 'sa', 130, 0, 'L-100', '2027-01-20', 25, 1, 0, 0.5, 12.5, -1, 0)
GO
DELETE FROM abaStandorte WHERE Mandant = 1 AND Standort = 'ohne'
GO
INSERT INTO abaStandorte (Mandant, Standort, AdresseWarenempfaenger, DefaultKunde, ModusRetrogradBuchen) VALUES (1, 'ohne', NULL, NULL, 0)
GO
DELETE FROM ELBELOREKBelegarten WHERE Kennzeichen = 'EBB'
GO
INSERT INTO ELBELOREKBelegarten (Kennzeichen, Bezeichnung, Projekt, GG, GGBestellt, GGBestelltWirkung, GGGeliefert, GGGeliefertWirkung, Lagerbuchung, LagerbuchungWirkung, FibuUebergabe)
VALUES ('EBB', 'Bestellung', 0, 1, -1, 1, 0, 0, 0, 0, 0)
GO
