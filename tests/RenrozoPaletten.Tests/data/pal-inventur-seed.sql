-- RNZ-36 inventory: count list 5 (2026, method 1, pallets synchronised) with position 1 = K-100 on bin 1 (book stock 40).
INSERT INTO KHKIVBelege (Zaehlliste, Jahr, Mandant, Zaehldatum, IstVerbucht, ZaehllisteID, Inventurmethode, USER_MDEInventurmethode, USER_OhneNVEBehandlung) VALUES ('Z-2026-5', 2026, 1, '2026-12-18', 0, 5, 1, 1, -1)
GO
INSERT INTO KHKIVBelegePositionen (Mandant, ZaehllisteID, Position, PlatzId, Artikelnummer, AuspraegungID, Buchbestand, Istbestand, Chargenpflichtig, Seriennrpflichtig) VALUES (1, 5, 1, 1, 'K-100', 0, 40, NULL, 0, 0)
GO
