-- SCALE-16…22 / TASK-17, TASK-18: checkweigher (VerpackV) of scale 3 for production order FA 2001 (article 4711).
-- Scale 3: Mettler stand-in on 127.0.0.1:4713, transfer folder and FTP folder set below (tests point them at their own
-- folder and FTP stand-in port with UPDATE abaWaage).
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer IN ('4711', 'X-1')
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, DezimalstellenBasis, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Lagerplatzzuordnung, Chargenpflicht, Nachweispflicht, PlatzID, Entnahmeverfahren, Aktiv, IstFertigungsartikel)
VALUES ('4711', 1, 'Kaffee 500 g', 'KAFFEE 500G VAKUUMPACKUNG', 'Stk', 0, 'Stk', 0, 1, -1, 0, 0, 0, 0, '', -1, -1),
       ('X-1', 1, 'Kaffee lose', 'KAFFEE LOSE', 'Stk', 0, 'Stk', 0, 1, -1, 0, 0, 0, 0, '', -1, -1)
GO
DELETE FROM ELBELORArtikelVarianten WHERE Mandant = 1 AND Artikelnummer IN ('4711', 'X-1')
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, MittlererEK, LetzterEK, KalkulatorischerEK, USER_GewichtVKNetto, USER_GewichtVKBrutto)
VALUES ('4711', 1, 0, 0, 0, 0, 0.5, 0.55), ('X-1', 1, 0, 0, 0, 0, 1, 1)
GO
DELETE FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID IN (2001, 2002)
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Bezeichnung1, Matchcode, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, IstBegonnen, IstBeendet, AuspraegungID, PlatzID, Fertigungsart, Aktiv, IstEingelastet, Projekt, USER_ChargePalVorlage)
VALUES (2001, 1, 0, 2026, 2001, '4711', 'Kaffee 500 g', 'KAFFEE 500G VAKUUMPACKUNG GEMAHLEN', 200, 200, 40, '2026-12-18', '2026-12-19', -1, 0, 0, 0, 'EF', -1, 0, '', 'CH-2001'),
       (2002, 1, 0, 2026, 2002, 'X-1', 'Kaffee lose', 'KAFFEE LOSE', 10, 10, 0, '2026-12-18', '2026-12-19', 0, 0, 0, 0, 'EF', -1, 0, '', 'CH-2002')
GO
DELETE FROM abaWaage WHERE Mandant = 1 AND WaageId = 3
GO
INSERT INTO abaWaage (Mandant, WaageId, Waage, ProviderName, ConnectionString, MaxGewicht, MitMemo, MitEtikett, Masseeinheit, Decimalstellen, TransferPath, Aktiv)
VALUES (1, 3, 'Kontrollwaage Linie 1', 'belnetor.Waage.MettlerToledo, belnetor.Waage.MettlerToledo.ICSS4__ICS6__TCPIPProvider',
        'IPAddress=127.0.0.1;Port=4713;Timeout=3000;WaageNummer=3;FtpPath=ftp://127.0.0.1:2121/linie1;FtpUser=waage;FtpPass=waage', 30, 0, 0, 'kg', 3, '/tmp/belnetor-waage/transfer', -1)
GO
DELETE FROM abaWaageSendCommand WHERE Mandant = 1
GO
INSERT INTO abaWaageSendCommand (Mandant, BelId, WaageId, WaageCommand) VALUES (1, 2001, 3, 'Start'), (1, 2001, 3, 'pause'), (1, 2001, 3, 'ENDE'), (1, 2001, 1, 'start')
GO
