-- Picking (086 KommissionierungData): two picking documents of customer D100 on 18.12.2026 take 5 and 3 of K-100 batch C1.
INSERT INTO abaKomBelege (Mandant, BelID, Belegjahr, Belegdatum, A0Empfaenger, A0Matchcode) VALUES (1, 801, 2026, '2026-12-18', 'D100', 'KAESEHAUS')
GO
INSERT INTO abaKomBelege (Mandant, BelID, Belegjahr, Belegdatum, A0Empfaenger, A0Matchcode) VALUES (1, 802, 2026, '2026-12-18', 'D100', 'KAESEHAUS')
GO
INSERT INTO abaKomBelegePositionen (Mandant, BelPosId, BelID, Artikelnummer, AuspraegungID, MengeBasiseinheit, MengeBasisNKS) VALUES (1, 8011, 801, 'K-100', 0, 5, 0)
GO
INSERT INTO abaKomBelegePositionen (Mandant, BelPosId, BelID, Artikelnummer, AuspraegungID, MengeBasiseinheit, MengeBasisNKS) VALUES (1, 8021, 802, 'K-100', 0, 3, 0)
GO
INSERT INTO abaKomBelegePositionenChargen (Mandant, BelPosId, Charge, Menge) VALUES (1, 8011, 'C1', 5)
GO
INSERT INTO abaKomBelegePositionenChargen (Mandant, BelPosId, Charge, Menge) VALUES (1, 8021, 'C1', 3)
GO
