-- VPV-01: account D10000, article VPV-100 and a sales document 9001 (period 2026001) with one article position
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer = 'VPV-100'
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Basismengeneinheit) VALUES (1, 'VPV-100', 'VPV', 'Artikel im Versandkarton', 'Stk')
GO
DELETE FROM ELBELORKontokorrent WHERE Mandant = 1 AND Kto = 'D10000'
GO
INSERT INTO ELBELORKontokorrent (Mandant, Kto, KtoArt) VALUES (1, 'D10000', 'D')
GO
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID = 9001
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, A0Land, WKz)
VALUES (1, 9001, 'VRE', 9001, '2026-01-15', 2026, 2026001, 'D10000', 'DE', 'EUR')
GO
DELETE FROM ELBELORVKBelegePositionen WHERE Mandant = 1 AND BelID = 9001
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis, GesamtpreisInternEW)
VALUES (1, 9001, 9101, 1, 1, 'VPV-100', 0, 'Artikel im Versandkarton', 'Stk', 10, 10, 2.5, 25, 25)
GO
-- document type VRE counts as delivered (GGGeliefert, effect +1)
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen = 'VRE'
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, GGGeliefert, GGGeliefertWirkung) VALUES ('VRE', -1, 1)
GO
-- VPV-02: the company setting "document types of the packaging regulation, sales" (property 250207104) names VRE
DELETE FROM KHKMandanten WHERE Mandant = 1 AND Eigenschaft = 250207104
GO
INSERT INTO KHKMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250207104, 0, '*', 'VRE')
GO
