-- Seed for the KonsiLager jobs (KONSI-01, -02, -04); load after 163_belnetorSage100WawiKonsiLager/sql/KonsiLager.sql and
-- tests/Telrirel.Tests/data/telrirel-seed.sql (customer D100, article A-100, delivery note VK BelID 2, bin HL-01).
-- Konsi bin KONSI-BERGER; customer D100 books delivery notes (VVL) from the position's bin to the Konsi bin with movement type ZM.
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (2, 1, 'KL', 'KONSI-BERGER', 'Konsilager Berger', 0)
GO
INSERT INTO abaKonsiLagerAdresse (Mandant, Konto, Belegart, KonsiLagerplatzId, LagerBewegungsart, LagerUmbRichtung, Buchungsgrundlage, HandlePaletten)
VALUES (1, 'D100', 'VVL', 2, 'ZM', 2, 0, 0)
GO
