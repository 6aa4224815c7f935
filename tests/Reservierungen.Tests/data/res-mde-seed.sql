-- RES-11 (017's reservation-aware MDE release), with telrirel-seed.sql and res-gx-seed.sql: the MDE document type WAR
-- (sales, target batches kept: SollChargenModus 1) whose release reads the reservations of order 1 position 101
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstEKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, SollChargenModus, SollSeriennummernModus, SollVersandeinheitenModus) VALUES ('WAR', 'Warenausgang reserviert', 0, 0, -1, 1, 'VVL', 1, 0, 0);
-- the order position's stock place (the one its reservations name)
INSERT INTO ELBELORVKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis) VALUES (1, 101, 10, 10, 10);
