-- Batch analyses macros (089, RNZ-25/26), on top of rnz-seed.sql: salt content (nullable, mandatory within tolerance 1.5-2.0)
-- on K-100; the pH of raw milk M-10 is inheritable and batch M1 was measured at 6.6; K-100/C1 was made from M-10/M1;
-- account D10000 asks for fat content 45 % (40-50) on K-100; K-100/C2 has a salt content of 2.3 (outside); repetition type NACH of the pH on K-100 is in rnzc-analysen-seed.sql.
INSERT INTO abaAnalysenMerkmale (Mandant, MerkmalID, Bezeichnung, MerkmalGruppe, Testmethode, Aktiv, Nks, Type, Nullable) VALUES (1, 3, 'Salzgehalt', 1, 'Titration', -1, 1, 7, -1)
GO
INSERT INTO abaArtikelAnalysenMerkmale (Mandant, Artikelnummer, AuspraegungID, MerkmalID, Testmethode, SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum, Aktiv, MitBelegdruck, PflichtwertModus, AnalyseIntervall)
VALUES (1, 'K-100', 0, 3, 'Titration', 1.8, 1.5, 2.0, -1, 0, 2, 0)
GO
INSERT INTO abaArtikelAnalysenMerkmale (Mandant, Artikelnummer, AuspraegungID, MerkmalID, Testmethode, SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum, Aktiv, Vererbbar)
VALUES (1, 'M-10', 0, 1, 'Elektrode', 6.7, 6.5, 6.8, -1, -1)
GO
INSERT INTO dalnoViaAnalysen (Mandant, Artikelnummer, AuspraegungID, Charge, AnalysenReferenz, MerkmalID, Bezeichnung, MerkmalGruppe, AnalysenID, IstwertNum, SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum)
VALUES (1, 'M-10', 0, 'M1', 'EMPTY', 1, 'pH-Wert', 1, 900001, 6.6, 6.7, 6.5, 6.8)
GO
INSERT INTO dalnoViaWareneinsatz (Artikelnummer, AuspraegungID, Charge, MachineID, Mandant, WareneinsatzID, WEArtikelnummer, WEAuspraegungID, WECharge) VALUES ('K-100', 0, 'C1', '07', 1, 1, 'M-10', 0, 'M1')
GO
INSERT INTO abaArtikelAnalysenMerkmaleKto (Mandant, Kto, Artikelnummer, AuspraegungID, MerkmalID, Testmethode, AnalyseIntervall, SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum)
VALUES (1, 'D10000', 'K-100', 0, 2, 'Gerber', 0, 45, 40, 50)
GO
INSERT INTO dalnoViaAnalysen (Mandant, Artikelnummer, AuspraegungID, Charge, AnalysenReferenz, MerkmalID, Bezeichnung, MerkmalGruppe, AnalysenID, IstwertNum, SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum)
VALUES (1, 'K-100', 0, 'C2', 'EMPTY', 3, 'Salzgehalt', 1, 900002, 2.3, 1.8, 1.5, 2.0)
GO
