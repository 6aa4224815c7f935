-- CORE-39 in location mode 2 (034 GesamtFmRetrograd, StandortArtikelbezogen), on top of vpps10.sql and pps-seed.sql:
-- order 1001 belongs to location W1 (ModusRetrogradBuchen 2) and gets a second material M-300 (1 per piece, bin 1,
-- 50 in stock); at W1 M-200 is marked to be booked retrogradely (-1), M-300 is not (0).
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, DezimalstellenBasis, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Lagerplatzzuordnung, Chargenpflicht, Nachweispflicht, PlatzID, Entnahmeverfahren, Aktiv, IstFertigungsartikel)
VALUES ('M-300', 1, 'Material 2', 'MATERIAL2', 'Stk', 2, 'Stk', 2, 1, -1, -1, 0, 0, 1, '', -1, 0);
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, MittlererEK, LetzterEK, KalkulatorischerEK) VALUES ('M-300', 1, 0, 2, 2, 2);
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 1002, 1, 'M-300', 0, '', 50);
INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, Matchcode, Menge, MengeNKS, Umrechnungsfaktor, IstEinmalmenge, Preis, Lagermengeneinheit, Sollmenge, Fertigungmenge, Istmenge, AuspraegungID, PlatzID, Materialteileart, Ruestzeittext, Stueckzeittext, Schwund, Schwundart, Leistungsgrad, Aktiv, Bedarfstermin)
VALUES (2003, 1001, 1, 3, 'MA', 'M-300', 'MATERIAL2', 1, 2, 1, 0, 2, 'Stk', 10, 10, 0, 0, 1, 'LA', '', '', 0, 'P', 100, -1, '2026-12-18');
UPDATE ELBELORPpsFaBelege SET USER_Standort = 'W1' WHERE Mandant = 1 AND BelID = 1001;
INSERT INTO abaStandorte (Mandant, Standort, ModusRetrogradBuchen) VALUES (1, 'W1', 2);
INSERT INTO abaStandorteArtikel (Mandant, Standort, Artikelnummer, AuspraegungID, PlatzID, IstRetrogradBuchen)
VALUES (1, 'W1', 'M-200', 0, 1, -1), (1, 'W1', 'M-300', 0, 1, 0);
