-- Seed for TASK-20 (172 BelegCreator): document types, account, article (from telrirel-seed.sql) and the view the task reads:
-- one row per article line; rows with the same Referenz make one document.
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
CREATE TABLE abaTestBelegVorlage (Mandant smallint, Referenz varchar(40), Belegkennzeichen varchar(3), Konto varchar(20), Belegdatum datetime, Artikelnummer varchar(40), Menge decimal(18,3), Einzelpreis decimal(18,4))
GO
INSERT INTO abaTestBelegVorlage VALUES (1, 'AUTO-1', 'VVB', 'D100', '2026-12-18', 'A-100', 24, 0.5), (1, 'AUTO-1', 'VVB', 'D100', '2026-12-18', 'A-100', 6, 0.5), (1, 'AUTO-2', 'VVA', 'D100', '2026-12-19', 'A-100', 100, 0.45)
GO
CREATE VIEW abavwBelegCreatorTest AS SELECT Mandant, Referenz, Belegkennzeichen, Konto, Belegdatum, Artikelnummer, Menge, Einzelpreis FROM abaTestBelegVorlage
GO
