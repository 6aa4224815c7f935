-- Seed for creating/filling a document from the quick-entry history (ASE-03, 139), on top of telrirel-seed.sql:
-- session (ConnID) 7 holds two history rows of customer D100's delivery note 6001; 12 pieces are entered
-- against the first, none against the second.
INSERT INTO abaArtikelschnellerfassungHistorie (Mandant, ConnID, ID, Erfassungsart, BelID, BelPosID, Belegkennzeichen, Belegnummer, A0Empfaenger,
    Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeBasis, Mengeneinheit, MengeBasiseinheit, Einzelpreis, MengeEingabe, MengeVPEingabe)
VALUES (1, 7, 1, 4000, 1, 101, 'VVL', 6001, 'D100', 'A-100', 0, 'Schraube M8', 36, 36, 'Stk', 'Stk', 0.5, 12, 0),
       (1, 7, 2, 4000, 1, 102, 'VVL', 6001, 'D100', 'A-100', 0, 'Schraube M8', 10, 10, 'Stk', 'Stk', 0.5, 0, 0)
GO
