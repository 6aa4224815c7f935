-- KOND-03 on the host runner (after konditionen-seed.sql): invoice 4801 handed to accounting under transaction 812, its
-- bonus (condition 2, 7.20) posted under transaction 41: `garritix AfterPelriroUebergabe BelID=4801` takes it back
UPDATE ELBELORVKBelege SET FibuTan = 812 WHERE Mandant = 1 AND BelID = 4801
GO
UPDATE abaKondVKBelPos SET Tan = 41 WHERE Mandant = 1 AND BelId = 4801 AND KonditionID = 2
GO
INSERT INTO ELBELORBuchungserfassung (Mandant, Tan, SitzungsHandle, Journal, Periode, BelegDatum, BuchungsDatum, BelegNummer, BuchungsText, KontoSoll, KontoHaben, Betrag, BetragEW, Attribut)
VALUES (1, 41, 1, 1, 2026012, '2026-12-18', '2026-12-18', '300123', 'A-100  Jahresbonus', '4400', '3070', 7.2, 7.2, 4202761)
GO
INSERT INTO ELBELOROffenePosten (Mandant, Tan, OPNummer, Kto, KontoTyp, Betrag, Datum) VALUES (1, 41, '300123', 'D100', 1, 7.2, '2026-12-18')
GO
