-- Company data for the VB serial numbers (141), VRNZ-18 ... 20: serial-managed article SN-ART (Nachweispflicht 1) with
-- serial numbers SN1001 (machine M1, order 701) and SN1002 (machines M1,M2), both unchecked (2); SN1001 lies on pallet 5101.
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Bezeichnung1, Matchcode, Basismengeneinheit, DezimalstellenBasis, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Lagerplatzzuordnung, Nachweispflicht, PlatzID, Entnahmeverfahren, Aktiv, IstFertigungsartikel, USER_ProbenetikettDrucker) VALUES (1, 'SN-ART', 'Motor', 'MOTOR', 'Stk', 0, 'Stk', 0, 1, -1, -1, 1, 12, '', -1, -1, 'ZEBRA2')
GO
INSERT INTO abaSeriennummern (Mandant, Artikelnummer, AuspraegungId, Seriennummer, abaFreigabeStatus, USER_ErstelltDatum, USER_MaschinenNr, USER_FaBelID) VALUES (1, 'SN-ART', 0, 'SN1001', 2, '2026-12-17 08:00:00', 'M1', 701)
GO
INSERT INTO abaSeriennummern (Mandant, Artikelnummer, AuspraegungId, Seriennummer, abaFreigabeStatus, USER_ErstelltDatum, USER_MaschinenNr, USER_FaBelID) VALUES (1, 'SN-ART', 0, 'SN1002', 2, '2026-12-18 08:00:00', 'M1,M2', 701)
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, GUID, FreigabeStatus, Aktiv, IstInBestand, IstGeloescht, LagerplatzID) VALUES (1, 5101, 2026, '5E0C4C61-3D1B-4B0E-9E51-000000005101', 2, -1, -1, 0, 1)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge) VALUES (1, 5101, 2026, 1, 'SN-ART', 0, 1)
GO
INSERT INTO abaPalettenPosSerienNr (Mandant, Versandeinheit, Belegjahr, StID, Seriennummer, Menge) VALUES (1, 5101, 2026, 1, 'SN1001', 1)
GO
-- sample labels of serial numbers: printer, report and count of the company (250203801/02/03)
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Wert, PartnerId) VALUES (250203801, 0, 1, 'ZEBRA1', '*')
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Wert, PartnerId) VALUES (250203802, 0, 1, 'SNETI', '*')
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Wert, PartnerId) VALUES (250203803, 0, 1, '2', '*')
GO
-- VRNZ-20: the rotor ROTOR (serial-managed, Seriennummernpflicht) goes into the motors; its serial R-77 is not recorded yet
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Bezeichnung1, Matchcode, Basismengeneinheit, DezimalstellenBasis, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Lagerplatzzuordnung, Nachweispflicht, Seriennummernpflicht, PlatzID, Entnahmeverfahren, Aktiv) VALUES (1, 'ROTOR', 'Rotor', 'ROTOR', 'Stk', 0, 'Stk', 0, 1, -1, -1, 1, -1, 11, '', -1)
GO
-- VRNZ-19: production order 701 makes SN-ART (EAN 4012345678901, receipt on bin 12) from 1 x ROTOR per unit (bin 11, 5 in
-- stock); rotor R-77 lies on pallet 5102 on bin 11
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer, MittlererEK, LetzterEK, KalkulatorischerEK) VALUES ('SN-ART', 1, 0, '4012345678901', 0, 0, 0)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, MittlererEK, LetzterEK, KalkulatorischerEK) VALUES ('ROTOR', 1, 0, 12.5, 12.5, 12.5)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (11, 1, 'ML', 'ML-01', 'Materiallager 01', 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (12, 1, 'FL', 'FL-01', 'Fertiglager 01', 0)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 1101, 11, 'ROTOR', 0, '', 5)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'ZF', 'Zugang Fertigung', 1)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'EF', 'Entnahme Fertigung', -1)
GO
INSERT INTO ELBELORMandantenPerioden (Mandant, PeriodeGesamt, Jahr, Periode, Beginn, Ende, Gesperrt) VALUES (1, 2026012, 2026, 12, '2026-12-01', '2026-12-31 23:59:59', 0)
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Bezeichnung1, Matchcode, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, IstBegonnen, IstBeendet, AuspraegungID, PlatzID, Fertigungsart, Aktiv, IstEingelastet, Projekt) VALUES (701, 1, 0, 2026, 701, 'SN-ART', 'Motor', 'MOTOR', 2, 2, 0, '2026-12-18', '2026-12-22', 0, 0, 0, 12, 'EF', -1, 0, '')
GO
INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, Matchcode, Menge, MengeNKS, Umrechnungsfaktor, IstEinmalmenge, Preis, Lagermengeneinheit, Sollmenge, Fertigungmenge, Istmenge, AuspraegungID, PlatzID, Materialteileart, Ruestzeittext, Stueckzeittext, Schwund, Schwundart, Leistungsgrad, Aktiv, Bedarfstermin) VALUES (7011, 701, 1, 1, 'MA', 'ROTOR', 'ROTOR', 1, 0, 1, 0, 12.5, 'Stk', 2, 2, 0, 0, 11, 'LA', '', '', 0, 'P', 100, -1, '2026-12-18')
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, GUID, FreigabeStatus, Aktiv, IstInBestand, IstGeloescht, LagerplatzID) VALUES (1, 5102, 2026, '5E0C4C61-3D1B-4B0E-9E51-000000005102', 3, -1, -1, 0, 11)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge) VALUES (1, 5102, 2026, 1, 'ROTOR', 0, 1)
GO
INSERT INTO abaPalettenPosSerienNr (Mandant, Versandeinheit, Belegjahr, StID, Seriennummer, Menge) VALUES (1, 5102, 2026, 1, 'R-77', 1)
GO
