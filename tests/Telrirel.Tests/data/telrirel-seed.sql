-- Seed for the 030 jobs (CORE-20 … CORE-29): document types, accounts, one article with packaging unit, a sales
-- process with an order confirmation (BelID 1) and a delivery note (BelID 2), a purchase order (EK BelID 1),
-- accounting open items of an invoice, a disposition stack supplier.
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
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, Hauptlieferant, Wiederbeschaffungszeit) VALUES ('A-100', 1, 0, 'K200', 5)
GO
INSERT INTO ELBELORArtikelLieferant (Mandant, Lieferant, AuspraegungID, Artikelnummer, Bestellnummer, Bezeichnung1, Mindestbestellmenge, Einkaufsmengeneinheit, DezimalstellenEK, UmrechnungsfaktorEK, UmrechnungsfaktorVPEK, PreiseinheitEK, Wiederbeschaffungszeit, Einzelpreis, Rabattsatz)
VALUES (1, 'K200', 0, 'A-100', 'M-8-100', 'Schraube M8 (Maier)', 50, 'Stk', 0, 1, 24, 1, 5, 0.25, 10)
GO
INSERT INTO ELBELORVKVorgaenge (Mandant, VorID, Matchcode, Empfaenger, GGErfuellt) VALUES (1, 1, 'Berger Schrauben', 'D100', 0)
GO
INSERT INTO ELBELORVKVorgaengePositionen (Mandant, VorID, VorPosID, GGErfuellt, PosType, Artikelnummer, AuspraegungID, GGBestellt, GGGeliefert) VALUES (1, 1, 11, 0, 1, 'A-100', 0, 36, 0), (1, 1, 12, 0, 1, 'A-100', 0, 10, 0)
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
INSERT INTO ELBELORMandantenPerioden (Mandant, PeriodeGesamt, Jahr, Periode, Beginn, Ende, Gesperrt) VALUES (1, 2026012, 2026, 12, '2026-12-01', '2026-12-31', 0)
GO
-- an invoice handed to accounting (FiBu handle 9001) with its open item
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, VorID, ReferenzBelID, Bearbeiter, WKz, SaveStatus, FibuTan)
VALUES (1, 3, 'VVR', 8001, '2026-12-12', 2026, 2026012, 'D100', 1, 2, 'sa', 'EUR', 2, 9001)
GO
INSERT INTO ELBELORVKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 3, 1)
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis)
VALUES (1, 3, 301, 11, '1', 1, 'A-100', 0, 'Schraube M8', 'Stk', 36, 36, 0.5, 18)
GO
INSERT INTO KHKOPHauptsatz (Mandant, TAN, Kto, Adresse, Belegnummer, Betrag) VALUES (1, 9001, 'D100', 100, '8001', 18)
GO
INSERT INTO KHKOPNebensatz (Mandant, Tan, Periode, Betrag) VALUES (1, 9001, 2026012, 18)
GO
-- a goods receipt (EK BelID 2) whose position books 48 pieces into bin HL-01, which holds 10; stock top-up switched on (property 250204306)
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (1, 1, 'HL', 'HL-01', 'Hauptlager 01', 0)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'ZM', 'Zugang manuell', 1)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 1, 1, 'A-100', 0, 10)
GO
INSERT INTO ELBELOREKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, VorID, ReferenzBelID, Bearbeiter, WKz, SaveStatus)
VALUES (1, 2, 'EEW', 7101, '2026-12-15', 2026, 2026012, 'K200', 7, 1, 'sa', 'EUR', 2)
GO
INSERT INTO ELBELOREKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis)
VALUES (1, 2, 401, 71, '1', 1, 'A-100', 0, 'Schraube M8', 'Stk', 48, 48, 0.25, 12)
GO
INSERT INTO ELBELOREKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis, LagerbuchungID) VALUES (1, 401, 1, 48, 48, 0)
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Wert, PartnerId) VALUES (250204306, 0, 1, '1', '*')
GO
