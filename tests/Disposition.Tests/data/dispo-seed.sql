-- Seed data for the disposition jobs (003/005): a purchase article with batches and a production article, the plan
-- (demand) and stock per location, open movements, the settings of the last run, a procurement rhythm.
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer IN ('D-100', 'D-200')
GO
DELETE FROM ELBELORArtikelVarianten WHERE Mandant = 1 AND Artikelnummer IN ('D-100', 'D-200')
GO
DELETE FROM ELBELORChargen WHERE Mandant = 1 AND Artikel IN ('D-100', 'D-200')
GO
DELETE FROM ELBELORDispoArtikel WHERE Mandant = 1
GO
DELETE FROM abaDisArtikel WHERE Mandant = 1
GO
DELETE FROM abaDisArtikelStatistik WHERE Mandant = 1
GO
DELETE FROM abaDisPlan WHERE Mandant = 1
GO
DELETE FROM abaDisLagerbestand WHERE Mandant = 1
GO
DELETE FROM abaDisLagerbestandChargen WHERE Mandant = 1
GO
DELETE FROM abaDisBeschaffungRhythmus WHERE Mandant = 1
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Artikelgruppe, Basismengeneinheit, DezimalstellenBasis, Lagerfuehrung,
                            IstBestellartikel, IstVerkaufsartikel, IstFertigungsartikel, Chargenpflicht, Aktiv, Memo) VALUES
 (1, 'D-100', 'Mehl Type 550', 'Weizenmehl Type 550 25 kg', 'ROH', 'kg', 2, -1, -1, 0, 0, 1, -1, 'Rohstoff'),
 (1, 'D-200', 'Brot 1 kg', 'Mischbrot 1 kg', 'FERT', 'Stk', 0, -1, 0, -1, -1, 0, -1, NULL)
GO
INSERT INTO ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID, Wiederbeschaffungszeit, Dispofaktor, GewichtLME) VALUES
 (1, 'D-100', 0, 5, 1, 25), (1, 'D-200', 0, 2, 1, 1)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, USER_ErstelltDatum) VALUES
 (1, 'D-100', 0, 'M-01', '2027-03-01', '2026-09-01'), (1, 'D-100', 0, 'M-02', '2027-05-01', '2026-11-01')
GO
-- the articles as the last run kept them (planning cycle 7 days, procurement cycle 14 days, QA time 1 day)
INSERT INTO abaDisArtikel (Mandant, Artikelnummer, AuspraegungID, Matchcode, Lagerfuehrung, Chargenpflicht, IstBestellartikel, IstFertigungsartikel,
                           UmrechnungsFaktorLME, Schwund, Wiederbeschaffungszeit, WiederbeschaffungszeitIntern, WiederbeschaffungszeitKomplett,
                           Planungszyklus, Beschaffungszyklus, Qualitaetssicherungszeit, WiederbeschaffungszeitKorrektur, Sicherheitsbestandberechnen,
                           RestlaufzeitGewoehlich, Produktgruppe) VALUES
 (1, 'D-100', 0, 'Mehl Type 550', -1, 1, -1, 0, 1, 0, 5, 8, 15, 7, 14, 1, 2, -1, 181, 'MEHL'),
 (1, 'D-200', 0, 'Brot 1 kg', -1, 0, 0, -1, 1, 0, 2, 2, 9, 7, 7, 0, 0, 0, 0, 'BROT')
GO
DELETE FROM ELBELORArtikelStueckliste WHERE Mandant = 1 AND Stueckliste = 'D-200'
GO
-- a loaf takes 0.6 kg of flour
INSERT INTO ELBELORArtikelStueckliste (Mandant, Stueckliste, Element, AuspraegungID, Menge, Sortierung) VALUES (1, 'D-200', 'D-100', 0, 0.6, 1)
GO
INSERT INTO abaDisArtikelStatistik (Mandant, Artikelnummer, AuspraegungID, Standort, SicherheitsMenge, PlanOffenVergangenheit, Prioritaet,
                                    RavMengeOffen, RahmenvertragBeginn) VALUES
 (1, 'D-100', 0, 'ohne', 50, 0, 1, 200, '2026-01-01'),
 (1, 'D-200', 0, 'ohne', 0, 0, 2, NULL, NULL)
GO
INSERT INTO abaDisPlan (Mandant, Artikelnummer, AuspraegungId, Standort, Termin, MengeBasis, MengeBasisAutoDispo, MengeBasisAufgeloest) VALUES
 (1, 'D-100', 0, 'ohne', '2027-01-11', 120, 0, 0), (1, 'D-100', 0, 'ohne', '2027-01-18', 80, 0, 0), (1, 'D-100', 0, 'ohne', '2027-02-01', 150, 0, 25),
 (1, 'D-200', 0, 'ohne', '2027-01-12', 300, 0, 0), (1, 'D-200', 0, 'ohne', '2027-01-19', 300, 0, 0)
GO
INSERT INTO abaDisLagerbestand (Mandant, Artikelnummer, AuspraegungID, Standort, BestandBasis, MengeGesperrtBasis) VALUES
 (1, 'D-100', 0, 'ohne', 175, 0), (1, 'D-200', 0, 'ohne', 40, 0)
GO
INSERT INTO abaDisLagerbestandChargen (Mandant, Artikelnummer, AuspraegungID, Standort, Charge, Verfallsdatum, BestandBasis, MengeGesperrtBasis) VALUES
 (1, 'D-100', 0, 'ohne', 'M-01', '2027-03-01', 100, 0), (1, 'D-100', 0, 'ohne', 'M-02', '2027-05-01', 75, 0)
GO
-- open purchase order line (receipt +100) and a sales order line (issue -30)
INSERT INTO ELBELORDispoArtikel (Mandant, Artikelnummer, AuspraegungID, BelPosID, Type, Liefertermin, Menge) VALUES
 (1, 'D-100', 0, 501, 1, '2027-01-15', 100), (1, 'D-200', 0, 601, 0, '2027-01-14', -30)
GO
INSERT INTO abaDisBeschaffungRhythmus (Mandant, DatumVon, DatumBis, ProduktGruppe) VALUES
 (1, '2027-01-04', '2027-01-17', 'MEHL'), (1, '2027-01-18', '2027-01-31', 'MEHL')
GO
