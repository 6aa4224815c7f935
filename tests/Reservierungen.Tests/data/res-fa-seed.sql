-- RES-05 (042's production-order events), with tests/RueckmeldungEngine.Tests/data/vpps10.sql: a reservation of the
-- material line 2001 of production order 1001 (type 80) and one of the sales order 4711 (type 3)
INSERT INTO abaReservierungen (Mandant, Type, BelID, BelPosID, BelPosStID, PlatzID, VorPosID, Artikelnummer, AuspraegungID, MengeLager, MengeBasis, ReservierungWirkung, Charge, IstGeloescht, IstTemporaer) VALUES (1, 80, 1001, 2001, 0, 10, 0, 'M-200', 0, 20, 20, 1, 'CH-1', 0, 0);
INSERT INTO abaReservierungen (Mandant, Type, BelID, BelPosID, BelPosStID, PlatzID, VorPosID, Artikelnummer, AuspraegungID, MengeLager, MengeBasis, ReservierungWirkung, Charge, IstGeloescht, IstTemporaer) VALUES (1, 3, 4711, 1, 0, 10, 1, 'M-200', 0, 4, 4, 1, 'CH-1', 0, 0);
