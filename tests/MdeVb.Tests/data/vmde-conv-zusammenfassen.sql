-- Seed for 015's converters (VMDE-01) merging target positions: type C-SZ, as C-SO of vmde-conv-seed.sql, merges the
-- positions of one article on one storage place.
-- Runs on every start of the host runner: each block first removes its rows.
DELETE FROM abaMdeBelegarten WHERE Kennzeichen = 'C-SZ'
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, MengeArt, IstSollPositionenZusammenfassen)
VALUES ('C-SZ', 'Lieferschein Soll zusammengefasst', -1, -1, -1, 22, 'VVL', 0, 1, -1)
GO
DELETE FROM abaMdeBelegartenFreigabeEinstellungenPositionen WHERE Mandant = 1 AND Kennzeichen = 'C-SZ'
GO
INSERT INTO abaMdeBelegartenFreigabeEinstellungenPositionen (Mandant, Kennzeichen, Artikelnummer, AuspraegungID, Bezeichnung1, Bezeichnung2, Liefertermin, Mengeneinheit, Einzelpreis, Rabatt, Stueckliste, Standort, Lager, LagerplatzID, Farbe, Charge, Seriennummer, Versandeinheit)
VALUES (1, 'C-SZ', -1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, -1, 0, 0, 0, 0)
GO
