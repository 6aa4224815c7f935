-- EKL-01 with a mail (on top of ekl.sql): the rule blocking A-100 for D100 also mails purchasing; subject and text come
-- from the text blocks of class 30042, their placeholders from ELBELORTextbausteinePlatzhalter
UPDATE abaKontoArtikel SET MeldungModus = 3, MeldungEmailAdresse = 'einkauf@example.org' WHERE Mandant = 1 AND Kto = 'D100' AND Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORTextbausteine (Mandant, Textbaustein, Sprache, Klasse, [Text]) VALUES
 (1, 'KtoArtikel - EmailBetreff', 'D', 30042, 'Sperre [RegelNr]: [Artikel] für [Kunde]'),
 (1, 'KtoArtikel - EmailText', 'D', 30042, 'Der Artikel [Artikel] ([Bez]) ist für [Kunde] gesperrt.')
GO
INSERT INTO ELBELORTextbausteinePlatzhalter (Klasse, Platzhalter, Wert) VALUES
 (30042, 'RegelNr', 'abaKontoArtikel_ID'), (30042, 'Artikel', 'BelegPosition_Artikelnummer'),
 (30042, 'Bez', 'BelegPosition_Bezeichnung1'), (30042, 'Kunde', 'Beleg_A0Empfaenger')
GO
