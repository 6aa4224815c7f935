-- RES-03/04 (042's document handlers), with tests/Telrirel.Tests/data/telrirel-seed.sql: the order confirmation VVB
-- reserves (effect -1, mode 1), two reservations of its position 101 (BelID 1) in batches CH-1/CH-2, the change log on
UPDATE ELBELORVKBelegarten SET USER_ReservierungWirkung = -1, USER_ReservierungModus = 1, USER_ReservierungModusErfassung = 1 WHERE Kennzeichen = 'VVB';
INSERT INTO abaReservierungen (Mandant, Type, BelID, BelPosID, BelPosStID, PlatzID, VorPosID, Artikelnummer, AuspraegungID, MengeLager, MengeBasis, ReservierungWirkung, Charge, IstGeloescht, IstTemporaer) VALUES (1, 3, 1, 101, 0, 10, 11, 'A-100', 0, 6, 6, 1, 'CH-1', 0, 0);
INSERT INTO abaReservierungen (Mandant, Type, BelID, BelPosID, BelPosStID, PlatzID, VorPosID, Artikelnummer, AuspraegungID, MengeLager, MengeBasis, ReservierungWirkung, Charge, IstGeloescht, IstTemporaer) VALUES (1, 3, 1, 101, 0, 10, 11, 'A-100', 0, 4, 4, 1, 'CH-2', 0, 0);
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250209330, 0, '*', '-1');
