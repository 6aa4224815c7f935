-- Analysis characteristics of K-100 (RNZ-24): a rating and a repetition of the pH value; M-10 gets a variant row so it can receive copies.
INSERT INTO abaArtikelAnalysenMerkmaleBew (Mandant, Artikelnummer, AuspraegungID, MerkmalID, Operator, WertNum, Bewertung) VALUES (1, 'K-100', 0, 1, '<=', 5.3, 1)
GO
INSERT INTO abaArtikelAnalysenMerkmaleWdh (Mandant, Artikelnummer, AuspraegungID, MerkmalID, WiederholungsTyp) VALUES (1, 'K-100', 0, 1, 'NACH')
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID) VALUES ('M-10', 1, 0)
GO
