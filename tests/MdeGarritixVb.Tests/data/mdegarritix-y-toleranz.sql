-- Tolerances of MDE document type KOS (booking on a quantity difference, mode 1): any article in Stk 5 % / 10 %, article
-- A-100 in Stk 2 % / 3 %.
UPDATE abaMdeBelegarten SET ToleranzModus = 1, ToleranzPruefung = 1 WHERE Kennzeichen = 'KOS'
GO
DELETE FROM abaMdeBelegartenToleranzen WHERE Kennzeichen = 'KOS'
GO
INSERT INTO abaMdeBelegartenToleranzen (Kennzeichen, Mandant, KtoGruppe, Kto, Artikelgruppe, Artikelnummer, AuspraegungId, Mengeneinheit, UnterlieferungProzent, UeberlieferungProzent, Aktiv, AbweichenderModus, Kommentar) VALUES ('KOS', 1, '*', '*', '*', '*', -1, 'Stk', 5, 10, -1, -1, 'alle')
GO
INSERT INTO abaMdeBelegartenToleranzen (Kennzeichen, Mandant, KtoGruppe, Kto, Artikelgruppe, Artikelnummer, AuspraegungId, Mengeneinheit, UnterlieferungProzent, UeberlieferungProzent, Aktiv, AbweichenderModus, Kommentar) VALUES ('KOS', 1, '*', '*', '*', 'A-100', -1, 'Stk', 2, 3, -1, -1, 'Schrank')
GO
