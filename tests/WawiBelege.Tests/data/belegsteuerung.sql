-- Seed for BST-01/BST-04 (048/049 GARRITIX handler): document types with the user fields that switch on the take-over of
-- delivery date and currency from the source document, an order confirmation in USD (BelID 1, delivery 2026-12-20) and a
-- delivery note (BelID 2) made from it; the FiBu hand-over mode (MandantProperties 250207301) is 'Monatsende' (4).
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
UPDATE ELBELORVKBelege SET ReferenzBelID = 1 WHERE Mandant = 1 AND BelID = 2
GO
INSERT INTO ELBELORVKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 1, 1), (1, 2, 1)
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis)
VALUES (1, 1, 101, 11, '1', 1, 'A-100', 0, 'Schraube M8', 'Stk', 36, 36, 0.5, 18),
       (1, 1, 102, 12, '2', 1, 'A-100', 0, 'Schraube M8', 'Stk', 10, 10, 0.5, 5),
       (1, 2, 201, 11, '1', 1, 'A-100', 0, 'Schraube M8', 'Stk', 36, 36, 0.5, 18)
GO
UPDATE ELBELORVKBelege SET WKz = 'USD', Liefertermin = '2026-12-24' WHERE Mandant = 1 AND BelID = 1
GO
UPDATE ELBELORVKBelege SET Liefertermin = NULL WHERE Mandant = 1 AND BelID = 2
GO
UPDATE ELBELORVKBelegarten SET USER_UebernahmeLieferterminAusVorbeleg = -1, USER_UebernahmeWkzAusVorbeleg = -1 WHERE Kennzeichen = 'VVL'
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250207301, 0, '*', '4')
GO
UPDATE ELBELORVKBelegarten SET USER_UebernahmeZuschlagVorbeleg = 0
GO
-- BST-02: a purchase order (EK BelID 1, A-100 x 48) whose article heads an accessory group (user field USER_ZubehoerKennung
-- 1024) with one automatic accessory: K-1 (carton), one per started 12 pieces (factor 1/12, rounded up), manual price 0.40.
INSERT INTO ELBELOREKVorgaenge (Mandant, VorID, Matchcode, Empfaenger, GGErfuellt) VALUES (1, 7, 'Maier Schrauben', 'K200', 0)
GO
INSERT INTO ELBELOREKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, VorID, Bearbeiter, WKz, SaveStatus)
VALUES (1, 1, 'EEB', 7001, '2026-12-02', 2026, 2026012, 'K200', 7, 'sa', 'EUR', 2)
GO
INSERT INTO ELBELOREKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 1, 7)
GO
INSERT INTO ELBELOREKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis)
VALUES (1, 1, 301, 71, '1', 1, 'A-100', 0, 'Schraube M8', 'Stk', 48, 48, 0.25, 12)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Basismengeneinheit, DezimalstellenBasis, Verkaufsmengeneinheit, DezimalstellenVK, UmrechnungsfaktorVK, Lagermengeneinheit, UmrechnungsFaktorLME, Aktiv)
VALUES ('K-1', 1, 'Karton 12er', 'Stk', 0, 'Stk', 0, 1, 'Stk', 1, -1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, HatZubehoer) VALUES ('K-1', 1, 0, 0)
GO
UPDATE ELBELORArtikelVarianten SET HatZubehoer = -1 WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORArtikelZubehoer (ZubehoerID, Mandant, UrsprungsArt, Ursprungsnummer, UrsprungsAuspraegungID, ZubehoerArt, Zubehoernummer, ZubehoerAuspraegungID, Automatisch, Mengenberechnung, MengenFaktor, Basismengeneinheit, Preisgrundlagen, ManuellerPreis, PreislisteID)
VALUES (1, 1, 0, 'A-100', 0, 0, 'K-1', 0, -1, 2, 0.0833333, 'Stk', 1, 0.40, 0)
GO
UPDATE ELBELOREKBelegarten SET USER_AutoZubehoer = -1 WHERE Kennzeichen = 'EEB'
GO
UPDATE ELBELOREKBelegePositionen SET USER_UrsprungsID = 301, USER_ZubehoerID = 0, USER_ZubehoerKennung = 1024, USER_ZubehoerText = '', USER_ZubehoerTextHTML = '', USER_ZubehoerTextRTF = '' WHERE Mandant = 1 AND BelPosID = 301
GO
-- BST-03: the display text of "no variant" that the trade-kit form lists with each element
INSERT INTO ELBELORVariantenAnzeigeTexte (Mandant, AuspraegungID, AuspraegungText) VALUES (1, 0, '')
GO
-- BST-03: position 2 of the order confirmation (10 pieces) is a trade kit of two cartons K-1 per piece
UPDATE ELBELORVKBelegePositionen SET Stuecklistentyp = 1 WHERE Mandant = 1 AND BelPosID = 102
GO
INSERT INTO KHKVKBelegeStuecklisten (Mandant, BelID, BelPosStID, BelPosID, Artikelnummer, AuspraegungID, MengeBasis, MengeFaktor) VALUES (1, 1, 1021, 102, 'K-1', 0, 20, 2)
GO
