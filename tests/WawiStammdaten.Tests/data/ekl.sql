-- Seed for the ErwKundLiefPflege jobs (EKL-01 … EKL-08), on top of tests/Telrirel.Tests/data/telrirel-seed.sql:
-- order confirmations (VVB) and purchase orders (EEB) are checked against the account-article rules; mode 1 blocks an
-- article for an account, mode 2 releases it; customer D100 may not buy A-100. Supplier K200 sells A-100 also in
-- cartons of 12 (order unit KAR, 5.40 a carton).
UPDATE ELBELORVKBelegarten SET USER_KundenLiefArtikelPruefen = -1 WHERE Kennzeichen = 'VVB'
GO
UPDATE ELBELOREKBelegarten SET USER_KundenLiefArtikelPruefen = -1 WHERE Kennzeichen = 'EEB'
GO
INSERT INTO abaKontoArtikelModus (Mandant, Modus, Bezeichnung, ErfassungZulaessig, ModusZulaessig, MitBerechtigungen, Aktiv)
VALUES (1, 1, 'gesperrt', 0, NULL, 0, -1), (1, 2, 'freigegeben', -1, NULL, 0, -1)
GO
INSERT INTO abaKontoArtikel (Mandant, KtoArt, Kto, Artikelnummer, AuspraegungId, Modus, MeldungModus, Unbefristet, Kommentar, Aktiv)
VALUES (1, 'D', 'D100', 'A-100', 0, 1, 0, -1, 'A-100 nicht an Berger', -1)
GO
INSERT INTO abaArtikelLieferantMengeneinheiten (Mandant, Lieferant, Artikelnummer, AuspraegungID, Einkaufsmengeneinheit, Bestellnummer, Bezeichnung1, DezimalstellenEK, UmrechnungsfaktorEK, PreiseinheitEK, Einzelpreis, IstStandard)
VALUES (1, 'K200', 'A-100', 0, 'KAR', 'M-8-KAR', 'Schraube M8 Karton', 0, 12, 1, 5.40, 0)
GO
-- account text blocks: a footer text (Art 2) for customer D100 on every document type
INSERT INTO ELBELORTextbausteine (Mandant, Textbaustein, Sprache, Klasse, [Text]) VALUES (1, 'LIEFERHINWEIS', 'D', 1, 'Lieferung frei Haus an [A0Konto]')
GO
INSERT INTO abaTextbausteineKto (Mandant, Textbaustein, Kto, Belegkennzeichen, Gruppe, Art, Prio) VALUES (1, 'LIEFERHINWEIS', 'D100', '*', '*', 2, 1)
GO
