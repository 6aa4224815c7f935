-- Seed for the condition jobs (KOND-01 … KOND-04, KOND-07, KOND-14): customer D100 with condition list KL1, price list 1 and
-- discount list 2; article A-100 (group G1 under V1/H1) at 20.00 (10.00 from 10 pieces); sales invoice 4801 (VRE) for
-- D100 with 12 x A-100 at 20.00; two conditions of list KL1: 2 % invoice-effective (ID 1) and 3 % not invoice-effective
-- (ID 2, revenue reduction 4400 against provision 3070, posted to accounting); cost centre 100 as fixed account.
DELETE FROM ELBELORKontokorrent WHERE Mandant = 1 AND Kto = 'D100'
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Preisliste, Rabattliste, USER_Konditionsliste) VALUES ('D100', 'D', 1, 'Muster GmbH', 1, 2, 'KL1')
GO
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Artikelgruppe, Verkaufsmengeneinheit, UmrechnungsfaktorVK, DezimalstellenVK, Basismengeneinheit, DezimalstellenBasis)
VALUES ('A-100', 1, 'Schraube M8', 'G1', 'Stk', 1, 0, 'Stk', 0)
GO
DELETE FROM ELBELORArtikelgruppen WHERE Mandant = 1 AND Artikelgruppe = 'G1'
GO
INSERT INTO ELBELORArtikelgruppen (Mandant, Hauptartikelgruppe, VaterArtikelgruppe, Artikelgruppe, Bezeichnung) VALUES (1, 'H1', 'V1', 'G1', 'Schrauben')
GO
DELETE FROM ELBELORPreislisten WHERE Mandant = 1
GO
INSERT INTO ELBELORPreislisten (Mandant, ID, Bezeichnung, USER_KonditionUnterdruecken) VALUES (1, 1, 'Standardpreise', 0)
GO
DELETE FROM ELBELORRabattlisten WHERE Mandant = 1
GO
INSERT INTO ELBELORRabattlisten (Mandant, ID, Bezeichnung) VALUES (1, 2, 'Händlerrabatt')
GO
DELETE FROM ELBELORVKPreise WHERE Mandant = 1
GO
INSERT INTO ELBELORVKPreise (Mandant, Preisliste, Artikelnummer, AuspraegungID, AbMenge, Einzelpreis, Wkz) VALUES (1, 1, 'A-100', 0, 0, 20, 'EUR')
GO
INSERT INTO ELBELORVKPreise (Mandant, Preisliste, Artikelnummer, AuspraegungID, AbMenge, Einzelpreis, Wkz) VALUES (1, 1, 'A-100', 0, 10, 18, 'EUR')
GO
DELETE FROM ELBELORVKRabatte WHERE Mandant = 1
GO
INSERT INTO ELBELORVKRabatte (Mandant, Rabattliste, Artikelnummer, AbMenge, Rabattsatz) VALUES (1, 2, 'A-100', 0, 5)
GO
DELETE FROM ELBELORGruppen WHERE Mandant = 1 AND Typ IN (1250205401, 1250205402)
GO
INSERT INTO ELBELORGruppen (Typ, Gruppe, Mandant, Bezeichnung) VALUES (1250205401, 'KL1', 1, 'Konditionsliste Handel')
GO
INSERT INTO ELBELORGruppen (Typ, Gruppe, Mandant, Bezeichnung) VALUES (1250205402, 'SKONTO', 1, 'Sofortrabatt')
GO
INSERT INTO ELBELORGruppen (Typ, Gruppe, Mandant, Bezeichnung) VALUES (1250205402, 'BONUS', 1, 'Jahresbonus')
GO
DELETE FROM abaKonditionen WHERE Mandant = 1
GO
INSERT INTO abaKonditionen (Mandant, KonditionID, Ebene, KonditionListeID, KonditionGruppe, KonditionSatz, ErloesminderungsKonto, RueckstellungKonto, DezimalstellenPreis, DezimalstellenSatz, KonditionTyp, AlleArtikelBeruecksichtigen)
VALUES (1, 1, 1, 'KL1', 'SKONTO', 2, '4400', '3070', 2, 2, 0, 0)
GO
INSERT INTO abaKonditionen (Mandant, KonditionID, Ebene, KonditionListeID, KonditionGruppe, KonditionSatz, ErloesminderungsKonto, RueckstellungKonto, DezimalstellenPreis, DezimalstellenSatz, KonditionTyp, AlleArtikelBeruecksichtigen)
VALUES (1, 2, 2, 'KL1', 'BONUS', 3, '4400', '3070', 2, 2, 1, 0)
GO
DELETE FROM abaKonditionArtikel WHERE Mandant = 1
GO
INSERT INTO abaKonditionArtikel (Mandant, KonditionID, Artikelgruppe) VALUES (1, 1, 'G1')
GO
INSERT INTO abaKonditionArtikel (Mandant, KonditionID, Artikelnummer) VALUES (1, 2, 'A-100')
GO
DELETE FROM abaKondVKBelPos WHERE Mandant = 1
GO
-- the conditions stored on line 48011 of invoice 4801 (KOND-07 prints them): 2 % of 240.00 = 4.80 and the 3 % bonus
INSERT INTO abaKondVKBelPos (Mandant, BelId, BelPosID, KonditionID, BezeichnungGruppe, Ebene, KonditionListeID, KonditionGruppe, KonditionSatz, ErloesminderungsKonto, RueckstellungKonto, DezimalstellenPreis, DezimalstellenSatz, KonditionTyp, AlleArtikelBeruecksichtigen, Basis, BasisEW, Betrag, BetragEW)
VALUES (1, 4801, 48011, 1, 'Sofortrabatt', 1, 'KL1', 'SKONTO', 2, '4400', '3070', 2, 2, 0, 0, 240, 240, 4.8, 4.8),
       (1, 4801, 48011, 2, 'Jahresbonus', 2, 'KL1', 'BONUS', 3, '4400', '3070', 2, 2, 1, 0, 240, 240, 7.2, 7.2)
GO
DELETE FROM ELBELORSachkonten WHERE Mandant = 1
GO
INSERT INTO ELBELORSachkonten (Mandant, Kto, Bezeichnung, KtoArt, Preset) VALUES (1, '4400', 'Erlösminderungen', 'S', 'S')
GO
INSERT INTO ELBELORSachkonten (Mandant, Kto, Bezeichnung, KtoArt, Preset) VALUES (1, '3070', 'Rückstellung Boni', 'S', 'S')
GO
DELETE FROM ELBELORFestkonten WHERE Mandant = 1
GO
INSERT INTO ELBELORFestkonten (Mandant, Typ, AbPeriode, Kto) VALUES (1, 2, 0, '100')
GO
INSERT INTO ELBELORFestkonten (Mandant, Typ, AbPeriode, Kto) VALUES (1, 3, 0, '')
GO
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen = 'VRE'
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, StatistikUmsatzWirkung, USER_IstStaffelKonditionenAuto, USER_IstKonditionenDrucken) VALUES ('VRE', 'Rechnung', 1, 0, -1)
GO
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID = 4801
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegjahr, Belegdatum, Periode, A0Empfaenger, A1Name1, WKz, Liefertermin, USER_Konditionsliste)
VALUES (1, 4801, 'VRE', 300123, 2026, '2026-12-18', 2026012, 'D100', 'Muster GmbH', 'EUR', '2026-12-18', 'KL1')
GO
DELETE FROM ELBELORVKBelegePositionen WHERE Mandant = 1 AND BelID = 4801
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis, Liefertermin)
VALUES (1, 4801, 48011, 1, 1, 'A-100', 0, 'Schraube M8', 'Stk', 12, 12, 20, 240, '2026-12-18')
GO
