-- Company 1 for the print data of pallets, load carriers and batches (140, VPRT-01). Ids and document numbers 7000–7999,
-- articles 'PR-…'.
-- Customer D70000 (prints analysis certificates) and article PR-100 (Gouda 1 kg, base unit Stk, certificate flag 1).
INSERT INTO ELBELORAdressen (Adresse, Mandant, Name1) VALUES (7001, 1, 'Feinkost Muster')
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Adresse, USER_DruckAnalysezertifikat) VALUES ('D70000', 'D', 1, 'FEINKOST', 7001, -1)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, Lagerfuehrung, DezimalstellenBasis, USER_DruckAnalysezertifikat) VALUES ('PR-100', 1, 'Gouda 1 kg', 'PR-100', 'Stk', 'Stk', 'Stk', -1, 0, 1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID) VALUES ('PR-100', 1, 0)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, USER_FaBelID, USER_IstFreigegeben) VALUES (1, 'PR-100', 0, 'PR-CH-1', '2027-04-30', 7501, -1)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, Dimensionsebene, IstGesperrt) VALUES (7001, 1, 'PR', 'PR-01', 'Versand', 1, 0)
GO
-- Document type VPR (delivery note: stock issue; a return counts with effect 1 in the balance statistics).
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, Lagerbuchung, LagerbuchungWirkung, GGRetour, GGRetourWirkung, USER_MitLadungstraegerAuto) VALUES ('VPR', 'Lieferschein Druck', -1, -1, 0, 1, 0)
GO
-- Delivery note 7001 for D70000: PR-100 60 pieces of batch PR-CH-1 on one pallet (shipping unit 340123450000007013).
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, WKz) VALUES (1, 7001, 'VPR', 7001, '2026-12-18', 2026, 2026012, 'D70000', 'EUR')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis) VALUES (1, 7001, 7101, 1, 1, 'PR-100', 'Gouda 1 kg', 'Stk', 60, 60, 0, 0)
GO
INSERT INTO ELBELORVKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis) VALUES (1, 7101, 7001, 60, 60)
GO
INSERT INTO KHKVKBelegePositionenChargen (Mandant, BelPosID, BelPosStID, Charge, Menge) VALUES (1, 7101, 0, 'PR-CH-1', 60)
GO
-- The pallet on the position and on the document head (the invoice print reads the head's pallets).
INSERT INTO abaVKPaletten (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, PalID, IstFreigegeben, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht, Nettogewicht, Bruttogewicht, Taragewicht) VALUES (1, 7001, 7101, 0, 340123450000007013, 2026, 7001, -1, 0, 7001, 3, -1, 0, 60, 85, 25), (1, 7001, 0, 0, 340123450000007013, 2026, 7001, -1, 0, 7001, 3, -1, 0, 60, 85, 25)
GO
INSERT INTO abaVKPalettenPos (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, Mengeneinheit, StuecklistenTyp) VALUES (1, 7001, 7101, 0, 340123450000007013, 2026, 1, 'PR-100', 0, 'Gouda 1 kg', 60, 0, 60, 'Stk', 0)
GO
INSERT INTO abaVKPalettenPosChargen (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (1, 7001, 7101, 0, 340123450000007013, 2026, 1, 'PR-CH-1', 60)
GO
-- Load carriers: Euro pallet; on the delivery note 3 delivered (Verursacher 1), 1 taken back (2).
INSERT INTO abaLadungstraeger (Mandant, Ladungstraeger, Bezeichnung, Matchcode, Laenge, Breite, Hoehe, Gewicht, Lademeter, Artikelnummer, Aktiv, Typ, IstMDE) VALUES (1, 'PR-EURO', 'Europalette', 'EURO', 1200, 800, 144, 25, 0.4, '', -1, 0, 0)
GO
INSERT INTO abaVKLadungstraeger (Mandant, BelId, Ladungstraeger, Verursacher, Anzahl, Artikelnummer, Typ, AnzahlFaktor, Berechnungsart) VALUES (1, 7001, 'PR-EURO', 1, 3, '', 0, 1, 0), (1, 7001, 'PR-EURO', 2, 1, '', 0, 1, 0)
GO
-- Print process 70 of VPR prints the report "Analysezertifikat" (print document 70), so the batch print prepares its data.
INSERT INTO ELBELORDruckbelege (Druckbeleg, Typ, Report) VALUES (70, 4000, 'Analysezertifikat VK')
GO
INSERT INTO ELBELORDruckprozesseDruckbelege (Druckprozess, Typ, Druckbeleg) VALUES (70, 4000, 70)
GO
INSERT INTO ELBELORDruckprozesseBelegarten (Druckprozess, Typ, Belegkennzeichen, Formularvariante) VALUES (70, 4000, 'VPR', '*')
GO
-- Analysis of batch PR-CH-1: pH 5.3 (target 5.2, 5.0–5.4), printed on documents (MitBelegdruck).
INSERT INTO abaAnalysenMerkmale (Mandant, MerkmalID, Bezeichnung, MerkmalGruppe, Testmethode, Aktiv, Nks, Type) VALUES (1, 71, 'pH-Wert', 1, 'Elektrode', -1, 1, 7)
GO
INSERT INTO abaArtikelAnalysenMerkmale (Mandant, Artikelnummer, AuspraegungID, MerkmalID, Testmethode, SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum, Aktiv, MitBelegdruck) VALUES (1, 'PR-100', 0, 71, 'Elektrode', 5.2, 5.0, 5.4, -1, -1)
GO
INSERT INTO dalnoViaAnalysen (Mandant, Artikelnummer, AuspraegungID, Charge, AnalysenReferenz, MerkmalID, Bezeichnung, MerkmalGruppe, AnalysenID, IstwertNum, SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum, Bemerkungen, Datum, IstAusserToleranz) VALUES (1, 'PR-100', 0, 'PR-CH-1', 'EMPTY', 71, 'pH-Wert', 1, 970001, 5.3, 5.2, 5.0, 5.4, 'Probe aus Reifekeller 3, zweite Messung', '2026-12-10', 0)
GO
