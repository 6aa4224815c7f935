-- RNZ-24: production order 5101 of K-100 variant 7 (red rind) with material line 51011 (raw milk M-10, batch
-- article); resource list of K-100 variant 7 with material position 61011 (M-10)
INSERT INTO ELBELORVariantenAuspraegungen (Mandant, AuspraegungID, Auspraegung1, Auspraegung2) VALUES (1, 7, 'Rotschmiere', '500 g')
GO
INSERT INTO ELBELORVariantenAnzeigeTexte (Mandant, AuspraegungID, AuspraegungText) VALUES (1, 7, 'Rotschmiere, 500 g')
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Artikelnummer, Variante, AuspraegungID, Matchcode, Sollmenge, IstEingelastet, IstBegonnen, IstBeendet, Aktiv)
VALUES (5101, 1, 'K-100', 'ROT', 7, 'BERGKAESE', 40, -1, 0, 0, -1)
GO
INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, Matchcode, AuspraegungID, Menge)
VALUES (51011, 5101, 1, 10, 'MA', 'M-10', 'ROHMILCH', 0, 400)
GO
INSERT INTO ELBELORPpsRessourcenKopf (Mandant, Artikelnummer, Variante, AuspraegungID, Status, Matchcode) VALUES (1, 'K-100', 'ROT', 7, 1, 'BERGKAESE')
GO
INSERT INTO ELBELORPpsRessourcenPositionen (Mandant, Artikelnummer, Variante, AuspraegungIDKopf, Position, RessourceTyp, RessourceNummer, AuspraegungID, Matchcode, BelPosID, PosVariante, Materialteileart, Auspraegungstyp)
VALUES (1, 'K-100', 'ROT', 7, 10, 'MA', 'M-10', 0, 'ROHMILCH', 61011, '', 0, 0)
GO
