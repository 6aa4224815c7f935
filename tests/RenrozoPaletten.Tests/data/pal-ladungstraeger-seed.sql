-- RNZ-37 load-carrier lending: the document's carrier job id (user field), the rental article LT-EURO of load carrier EURO,
-- rental movement types issue/return, delivery note type VLS (rental movement 1) and delivery note 7001 of D10000 with
-- pallet 340123450000001014 (one EURO) on its line 7101.
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Basismengeneinheit, Chargenpflicht, USER_IstVerleihartikel) VALUES (1, 'LT-EURO', 'EURO', 'Europalette', 'Stk', 0, -1)
GO
INSERT INTO abaVerleihbewegungsarten (Mandant, Kennung, Bezeichnung, Wirkung, Optionen, Standardtext) VALUES (1, 1, 'Ausgabe', 1, 0, 'Ausgabe $1'), (1, 2, 'Rücknahme', 2, 0, 'Rücknahme $1')
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, USER_VerleihBewegungsartKennung) VALUES ('VLS', 1)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, WKz) VALUES (1, 7001, 'VLS', 4711, '2026-12-18', 2026, 2026012, 'D10000', 'EUR')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis) VALUES (1, 7001, 7101, 1, 0, 'K-100', 'Bergkäse 500 g', 'Stk', 40, 40, 0, 0)
GO
INSERT INTO abaVKPaletten (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht) VALUES (1, 7001, 7101, 0, 340123450000001014, 2026, 101, 0, 1, 3, -1, 0)
GO
INSERT INTO abaVKPalettenPos (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge, MengeArt, MengeBasis) VALUES (1, 7001, 7101, 0, 340123450000001014, 2026, 1, 'K-100', 0, 40, 0, 40)
GO
INSERT INTO abaVKPalettenLadungstraeger (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, BelegJahr, Ladungstraeger, Typ, Bezeichnung, Gewicht, Artikelnummer, Anzahl, AnzahlFaktor, Berechnungsart) VALUES (1, 7001, 7101, 0, 340123450000001014, 2026, 'EURO', 0, 'Europalette', 25, 'LT-EURO', 1, 1, 0)
GO
