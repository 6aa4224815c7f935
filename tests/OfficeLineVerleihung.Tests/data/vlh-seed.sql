-- Rental (135/127, VVLH-01…05): a rental article with lots, movement types issue/return, the delivery note type VLS
-- with rental movement type 1, a delivery note 7001 with one position and two lots, lot accounts and prices,
-- ledger accounts and the fixed cost centre / cost unit, and an open rental job 500 with one pending movement.
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer IN ('LT-EURO')
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Basismengeneinheit, DezimalstellenLager, DezimalstellenBasis,
    Nachweispflicht, Chargenpflicht, USER_IstVerleihartikel, USER_VerleihungPartiepflicht)
VALUES (1, 'LT-EURO', 'EURO', 'Europalette', 'Stk', 0, 0, 0, 0, -1, 0)
GO
DELETE FROM abaVerleihbewegungsarten WHERE Mandant = 1
GO
INSERT INTO abaVerleihbewegungsarten (Mandant, Kennung, Bezeichnung, Wirkung, Optionen, Standardtext) VALUES
    (1, 1, 'Ausgabe', 1, 0, 'Ausgabe $1'), (1, 2, 'Rücknahme', 2, 0, 'Rücknahme $1')
GO
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen = 'VLS'
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, USER_VerleihBewegungsartKennung) VALUES ('VLS', 1)
GO
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID = 7001
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, WKz)
VALUES (1, 7001, 'VLS', 4711, '2026-12-18', 2026, 2026012, 'D10000', 'EUR')
GO
DELETE FROM ELBELORVKBelegePositionen WHERE Mandant = 1 AND BelPosID = 7101
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis)
VALUES (1, 7001, 7101, 1, 0, 'LT-EURO', 'Europalette', 'Stk', 5, 5, 0, 0)
GO
DELETE FROM abaVerleihBelegPositionenPartie WHERE Mandant = 1
GO
INSERT INTO abaVerleihBelegPositionenPartie (Mandant, Erfassungsart, BelID, BelPosID, Artikelnummer, Partie, Menge, FibuTanGP, FibuTanFraht) VALUES
    (1, 4000, 7001, 7101, 'LT-EURO', 'P-2612-01', 3, 0, 0), (1, 4000, 7001, 7101, 'LT-EURO', 'P-2612-02', 2, 0, 0)
GO
DELETE FROM abaVerleihPartie WHERE Mandant = 1
GO
INSERT INTO abaVerleihPartie (Mandant, Artikelnummer, Partie, KontoGP, GegenKontoGP, EinzelpreisGP, KontoFraht, GegenKontoFraht, EinzelpreisFraht) VALUES
    (1, 'LT-EURO', 'P-2612-01', '1590', '3070', 12.346, '1591', '3071', 1.5),
    (1, 'LT-EURO', 'P-2612-02', '1590', '3070', 12.346, NULL, NULL, 0)
GO
DELETE FROM ELBELORSachkonten WHERE Mandant = 1
GO
INSERT INTO ELBELORSachkonten (Mandant, Kto, Bezeichnung, KtoArt) VALUES
    (1, '1590', 'Pfandforderungen', 'S'), (1, '3070', 'Rückstellung Leihgut', 'S'), (1, '1591', 'Frachtforderungen', 'S'), (1, '3071', 'Rückstellung Fracht', 'S')
GO
DELETE FROM ELBELORFestkonten WHERE Mandant = 1
GO
INSERT INTO ELBELORFestkonten (Mandant, Typ, AbPeriode, Kto) VALUES (1, 2, 0, 'KST-100'), (1, 3, 0, 'KTR-100')
GO
DELETE FROM abaVerleihbuchungenJobs WHERE Mandant = 1 AND Job = 500
GO
INSERT INTO abaVerleihbuchungenJobs (Mandant, Job, Erfassungsdatum, Bewegungsdatum, BewegungsartKennung, Memo, Benutzer, Referenz, JobKomplement, IstIntern)
VALUES (1, 500, '2026-12-18', '2026-12-18', 1, 'Ausgabe LS 4711', 'sa', 'LS 4711', 0, 0)
GO
-- rental stock of D10000 and the load carrier of the article (print preparation)
DELETE FROM abaVerleihbestaende WHERE Mandant = 1 AND Empfaenger = 'D10000'
GO
INSERT INTO abaVerleihbestaende (Mandant, Empfaenger, Artikelnummer, Bestand, LetzteBewegung, Seriennummern, Chargen, Partie)
VALUES (1, 'D10000', 'LT-EURO', 12, '2026-12-01', 0, 0, 0)
GO
DELETE FROM abaLadungstraeger WHERE Mandant = 1 AND Ladungstraeger = 'EURO'
GO
INSERT INTO abaLadungstraeger (Mandant, Ladungstraeger, Bezeichnung, Artikelnummer, Typ) VALUES (1, 'EURO', 'Europalette 1200x800', 'LT-EURO', 0)
GO
-- delivery note 7002 whose rental job 501 was booked (one movement of 4 in D10000's rental stock)
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID = 7002
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, WKz, USER_VerleihJobID)
VALUES (1, 7002, 'VLS', 4712, '2026-12-18', 2026, 2026012, 'D10000', 'EUR', 501)
GO
DELETE FROM abaVerleihbuchungenJobs WHERE Mandant = 1 AND Job = 501
GO
INSERT INTO abaVerleihbuchungenJobs (Mandant, Job, Erfassungsdatum, Bewegungsdatum, BewegungsartKennung, Memo, Benutzer, Referenz, JobKomplement, IstIntern)
VALUES (1, 501, '2026-12-18', '2026-12-18', 1, 'Ausgabe LS 4712', 'sa', '4712', 0, 0)
GO
DELETE FROM abaVerleihbuchungen WHERE Mandant = 1 AND ID = 9001
GO
INSERT INTO abaVerleihbuchungen (Mandant, ID, Job, Artikelnummer, Empfaenger, MengeBasis, BestandBasis, Seriennummern, Chargen, Partie, Meldung, Wirkung, Status, MittlererEK)
VALUES (1, 9001, 501, 'LT-EURO', 'D10000', 4, 8, 0, 0, 0, '', 1, 0, 0)
GO
