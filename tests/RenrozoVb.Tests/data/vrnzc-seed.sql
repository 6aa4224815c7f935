-- Company data for the VB batch engine (173) and its GARRITIX handlers (018), VRNZ-01 ... 05 and 21 ... 25.
-- Batch-managed article CH-ART (bin 1 holds 40), supplier L70000 whose open items are flagged by the batch release state.
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Bezeichnung1, Matchcode, Basismengeneinheit, Lagerfuehrung, Chargenpflicht, Aktiv) VALUES (1, 'CH-ART', 'Hackfleisch', 'HACK', 'kg', -1, 1, -1)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 1, 1, 'CH-ART', 0, 'B1', 40)
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Aktiv, USER_CheckFreigabeStatusChFuerStatusOP) VALUES ('L70000', 'L', 1, 'SCHLACHTHOF', -1, -1)
GO
-- batches: B1 released (3), B2 locked (1)
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus) VALUES (1, 'CH-ART', 0, 'B1', '2027-01-31', 3)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus) VALUES (1, 'CH-ART', 0, 'B2', '2027-02-28', 1)
GO
-- purchase invoice 501 (accounting transaction 900) with one position of batch B1; its open item
INSERT INTO ELBELOREKBelegarten (Kennzeichen, Bezeichnung, MitNachweisPflicht) VALUES ('ERE', 'Rechnung', -1)
GO
INSERT INTO ELBELOREKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, A0Empfaenger, FibuTAN) VALUES (1, 501, 'ERE', 1, '2026-12-18', 2026, 'L70000', 900)
GO
INSERT INTO ELBELOREKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis) VALUES (1, 501, 5011, '1', 1, 'CH-ART', 0, 'Hackfleisch', 'kg', 10, 10)
GO
INSERT INTO KHKEKBelegePositionenChargen (Mandant, BelPosID, BelPosStID, Charge, Menge) VALUES (1, 5011, 0, 'B1', 10)
GO
INSERT INTO ELBELOROpHauptsatz (Mandant, Tan, Kto, Klaerung, IstAusgebucht, Memo) VALUES (1, 900, 'L70000', 0, 0, 'Rechnung 1')
GO
-- settings: flag the open item when a batch is released (option 1), clear it when all batches are Automatik (option 1); memo
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Wert, PartnerId) VALUES (250203896, 0, 1, '1', '*')
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Wert, PartnerId) VALUES (250203897, 0, 1, '1', '*')
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Wert, PartnerId) VALUES (250203898, 0, 1, 'QS-Klaerung', '*')
GO
UPDATE ELBELOREKBelegarten SET USER_MitChargenAnalysenKto = -1 WHERE Kennzeichen = 'ERE'
GO
UPDATE ELBELORArtikel SET USER_MitQSPruefung = -1, USER_QSPruefungSperrgrund = '5' WHERE Artikelnummer = 'CH-ART'
GO
ALTER TABLE ELBELORChargen ADD USER_Herkunft varchar(255) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_Herkunft', 10, 'Herkunft', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELOREKBelegePositionen ADD USER_Herkunft varchar(255) NULL
GO
UPDATE ELBELOREKBelegePositionen SET USER_Herkunft = 'DE' WHERE BelPosID = 5011
GO
-- VRNZ-04: production order 601 with material position 6011 (CH-ART)
INSERT INTO ELBELORPpsFaBelege (Mandant, BelID) VALUES (1, 601)
GO
INSERT INTO ELBELORPpsFaBelegePositionen (Mandant, BelID, BelPosID, Position, RessourceTyp, RessourceNummer, Menge) VALUES (1, 601, 6011, 1, 'MA', 'CH-ART', 5)
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Bezeichnung1, Matchcode, Basismengeneinheit, Lagerfuehrung, Chargenpflicht, Aktiv, USER_MHDSonderregel) VALUES (1, 'FW-ART', 'Bratwurst', 'WURST', 'kg', -1, 1, -1, 'Verfallsdatum (ältestes MHD aus Materialentnahmen)')
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, abaFreigabeStatus) VALUES (1, 'FW-ART', 0, 'F1', 0)
GO
INSERT INTO ELBELORPpsRueckmeldungen (RueckmeldungID, Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge) VALUES (71, 1, 'CH-ART', 0, 601, 6011, 2, 3)
GO
INSERT INTO ELBELORPpsRueckmeldungen (RueckmeldungID, Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge) VALUES (72, 1, 'CH-ART', 0, 601, 6011, 2, 2)
GO
INSERT INTO ELBELORPpsRueckmeldungenChargen (Mandant, RueckmeldungID, Charge, Menge) VALUES (1, 71, 'B2', 3)
GO
INSERT INTO ELBELORPpsRueckmeldungenChargen (Mandant, RueckmeldungID, Charge, Menge) VALUES (1, 72, 'B1', 2)
GO
UPDATE ELBELORArtikel SET USER_MHD = 10, USER_MHDME = 'd' WHERE Artikelnummer = 'CH-ART'
GO
-- VRNZ-22: pallets 5001 (released, 3) and 5002 (locked, 1) hold batch B1 of CH-ART; pallet 5003 holds B2
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, FreigabeStatus) VALUES (1, 5001, 2026, 3)
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, FreigabeStatus) VALUES (1, 5002, 2026, 1)
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, FreigabeStatus) VALUES (1, 5003, 2026, 3)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge) VALUES (1, 5001, 2026, 1, 'CH-ART', 0, 10)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge) VALUES (1, 5002, 2026, 1, 'CH-ART', 0, 10)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge) VALUES (1, 5003, 2026, 1, 'CH-ART', 0, 10)
GO
INSERT INTO abaPalettenPosChargen (Mandant, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (1, 5001, 2026, 1, 'B1', 10)
GO
INSERT INTO abaPalettenPosChargen (Mandant, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (1, 5002, 2026, 1, 'B1', 10)
GO
INSERT INTO abaPalettenPosChargen (Mandant, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (1, 5003, 2026, 1, 'B2', 10)
GO
-- VRNZ-24: numeric characteristic 1 (pH) of CH-ART rated: below 5 -> 1, up to 10 -> 2
INSERT INTO abaAnalysenMerkmale (Mandant, MerkmalID, Bezeichnung, Aktiv, Nks, Type, Size) VALUES (1, 1, 'pH-Wert', -1, 2, 5, 0)
GO
INSERT INTO abaArtikelAnalysenMerkmaleBew (Mandant, Artikelnummer, AuspraegungID, MerkmalID, Operator, WertNum, Bewertung) VALUES (1, 'CH-ART', 0, 1, '<', 5, 1)
GO
INSERT INTO abaArtikelAnalysenMerkmaleBew (Mandant, Artikelnummer, AuspraegungID, MerkmalID, Operator, WertNum, Bewertung) VALUES (1, 'CH-ART', 0, 1, '<=', 10, 2)
GO
