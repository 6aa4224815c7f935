INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, Projekt, GG, GGBestellt, GGBestelltWirkung, GGGeliefert, GGGeliefertWirkung, GGBerechnet, GGBerechnetWirkung, Lagerbuchung, LagerbuchungWirkung, FibuUebergabe)
VALUES ('VVA', 'Angebot', 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0),
       ('VVB', 'Auftragsbestätigung', 0, 1, -1, 1, 0, 0, 0, 0, 0, 0, 0),
       ('VVL', 'Lieferschein', 0, 1, 0, 0, -1, 1, 0, 0, -1, -1, 0),
       ('VVR', 'Rechnung', 0, 1, 0, 0, 0, 0, -1, 1, 0, 0, -1)
GO
INSERT INTO ELBELOREKBelegarten (Kennzeichen, Bezeichnung, Projekt, GG, GGBestellt, GGBestelltWirkung, GGGeliefert, GGGeliefertWirkung, Lagerbuchung, LagerbuchungWirkung, FibuUebergabe)
VALUES ('EEB', 'Bestellung', 0, 1, -1, 1, 0, 0, 0, 0, 0),
       ('EEW', 'Wareneingang', 0, 1, 0, 0, -1, 1, -1, 1, 0)
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Adresse, IstGesperrt, Aktiv) VALUES ('D100', 'D', 1, 'Kunde Berger', 100, 0, -1), ('K200', 'K', 1, 'Lieferant Maier', 200, 0, -1)
GO
INSERT INTO ELBELORAdressen (Adresse, Mandant, Name1) VALUES (100, 1, 'Berger GmbH'), (200, 1, 'Maier AG')
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Basismengeneinheit, DezimalstellenBasis, Verkaufsmengeneinheit, DezimalstellenVK, UmrechnungsfaktorVK, VerpackungseinheitVK, UmrechnungsfaktorVPVK, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Aktiv)
VALUES ('A-100', 1, 'Schraube M8', 'Stk', 0, 'Stk', 0, 1, 'Karton', 12, 'Stk', 0, 1, -1, -1)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, VorID, Bearbeiter, Liefertermin, WKz, SaveStatus, Interessent, Kommissionierungsfreigabe)
VALUES (1, 1, 'VVB', 5001, '2026-12-01', 2026, 2026012, 'D100', 1, 'sa', '2026-12-20', 'EUR', 2, 0, -1),
       (1, 2, 'VVL', 6001, '2026-12-10', 2026, 2026012, 'D100', 1, 'sa', '2026-12-20', 'EUR', 2, 0, 0)
GO
INSERT INTO ELBELORVKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 1, 1), (1, 2, 1)
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis)
VALUES (1, 1, 101, 11, '1', 1, 'A-100', 0, 'Schraube M8', 'Stk', 36, 36, 0.5, 18),
       (1, 1, 102, 12, '2', 1, 'A-100', 0, 'Schraube M8', 'Stk', 10, 10, 0.5, 5),
       (1, 2, 201, 11, '1', 1, 'A-100', 0, 'Schraube M8', 'Stk', 36, 36, 0.5, 18)
GO
-- availability (101/102): the check for sales is on (property 250204119); VVB checks before save (mode 1: a warning)
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250204119, 0, '*', '1')
GO
UPDATE ELBELORVKBelegarten SET USER_PruefeVerfuegbarkeitBelegBeforeSave = 1, USER_PruefeVerfuegbarkeitBelegTransform = 1, USER_PruefeVerfuegbarkeitPosEingabe = 1, USER_PruefeAuslieferungAb = 0 WHERE Kennzeichen = 'VVB'
GO
INSERT INTO ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID) VALUES (1, 'A-100', 0)
GO
INSERT INTO tAbaVerfuegbarkeitArtikel (Mandant, Artikelnummer, AuspraegungID, Datum, Herkunft) VALUES (1, 'A-100', 0, '2026-12-18', 'Test')
