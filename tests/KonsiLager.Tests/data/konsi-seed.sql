-- Seed for the KonsiLager jobs (KONSI-01, -02, -04); load after 163_belnetorSage100WawiKonsiLager/sql/KonsiLager.sql and
-- tests/Telrirel.Tests/data/telrirel-seed.sql (customer D100, article A-100, delivery note VK BelID 2, bin HL-01).
-- Konsi bin KONSI-BERGER; customer D100 books delivery notes (VVL) from the position's bin to the Konsi bin with movement type ZM.
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (2, 1, 'KL', 'KONSI-BERGER', 'Konsilager Berger', 0)
GO
INSERT INTO abaKonsiLagerAdresse (Mandant, Konto, Belegart, KonsiLagerplatzId, LagerBewegungsart, LagerUmbRichtung, Buchungsgrundlage, HandlePaletten)
VALUES (1, 'D100', 'VVL', 2, 'ZM', 2, 0, 0)
GO
-- the delivery note's position 1 (36 x A-100) is taken from bin HL-01
INSERT INTO ELBELORVKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis) VALUES (1, 201, 1, 36, 36)
GO
-- stock rows: the next number after the seeded row of HL-01
INSERT INTO USysTan (Name, Mandant, Wert) VALUES ('ELBELORLagerplatzbestaende', 1, 10)
GO
