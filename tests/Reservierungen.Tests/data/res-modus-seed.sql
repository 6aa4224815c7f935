-- RES-06 (on top of res-seed.sql): sales document types reserving per customer (2), per article
-- (3), per article and customer (4); customer K-RES reserves, K-OHNE not; stock article L-RES reserves in sales, L-OHNE not.
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, USER_ReservierungWirkung, USER_ReservierungModus, USER_ReservierungModusErfassung) VALUES ('VKU', 'Auftrag je Kunde', -1, 2, 1), ('VAR', 'Auftrag je Artikel', -1, 3, 1), ('VAK', 'Auftrag je Artikel und Kunde', -1, 4, 1)
GO
INSERT INTO ELBELORKontokorrent (Mandant, Kto, KtoArt, Matchcode, Aktiv, USER_MitReservierung) VALUES (1, 'K-RES', 'D', 'Reserviert', -1, -1), (1, 'K-OHNE', 'D', 'Ohne', -1, 0)
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Lagerfuehrung, Stuecklistentyp, Aktiv, USER_MitReservierungVK) VALUES (1, 'L-RES', 'LRES', 'Lagerartikel reserviert', -1, 0, -1, -1), (1, 'L-OHNE', 'LOHNE', 'Lagerartikel', -1, 0, -1, 0)
GO
