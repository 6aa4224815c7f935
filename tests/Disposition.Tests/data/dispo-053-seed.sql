-- Seed for 053's macros and screens (on top of dispo-seed.sql and dispo-052-seed.sql): the user sa's working row of the
-- loaf D-200 (a production article) marked changed with 100 pieces to make (or sell), due 2027-01-19.
DELETE FROM abaDisArtikelStatistikBenutzer WHERE Mandant = 1 AND Artikelnummer = 'D-200'
GO
INSERT INTO abaDisArtikelStatistikBenutzer (ConnId, Mandant, Artikelnummer, AuspraegungID, Standort, Benutzer, Disponieren, DisponierenRahmen,
                                            SollStart, SollEnde, Liefertermin, IstGeaendert, Bearbeitet) VALUES
 (1, 1, 'D-200', 0, 'ohne', 'sa', 100, 0, '2027-01-15', '2027-01-19', '2027-01-19', -1, 0)
GO
-- the loaf's bill of resources (variant 1, released): 0.6 kg flour D-100
DELETE FROM ELBELORPpsRessourcenKopf WHERE Mandant = 1 AND Artikelnummer = 'D-200'
GO
INSERT INTO ELBELORPpsRessourcenKopf (Mandant, Artikelnummer, Variante, AuspraegungID, [Status], Bezeichnung1, Bezeichnung2, Matchcode, DimText, Zeichnungsnummer, Memo, LosVon, LosBis)
VALUES (1, 'D-200', '1', 0, 'G', 'Mischbrot 1 kg', '', 'Brot 1 kg', '', '', '', 1, 10000)
GO
DELETE FROM ELBELORPpsRessourcenPositionen WHERE Mandant = 1 AND Artikelnummer = 'D-200'
GO
INSERT INTO ELBELORPpsRessourcenPositionen (Mandant, Artikelnummer, Variante, AuspraegungIDKopf, Position, RessourceTyp, RessourceNummer, AuspraegungID, Menge)
VALUES (1, 'D-200', '1', 0, 1, 'MA', 'D-100', 0, 0.6)
GO
-- DISPO-06: the location's default customer (the branch shop D-500) and the sales document kind "order confirmation"
DELETE FROM ELBELORKontokorrent WHERE Mandant = 1 AND Kto = 'D-500'
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, IstGesperrt, Aktiv) VALUES ('D-500', 'D', 1, 'Filiale Markt', 0, -1)
GO
UPDATE abaStandorte SET DefaultKunde = 'D-500' WHERE Mandant = 1 AND Standort = 'ohne'
GO
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen = 'VVA'
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung) VALUES ('VVA', 'Auftragsbestätigung')
GO
-- DISPO-07: monthly sales plan P-BROT of the loaf: January and February 2026 sold 200 and 180, January and February 2027
-- planned 50 and 60 (the calendar abaDisDatum numbers months yyyy0mm)
DELETE FROM ELBELORArtikelplanung WHERE Mandant = 1 AND PlanID = 71
GO
INSERT INTO ELBELORArtikelplanung (Mandant, PlanID, Plannummer, Planart, PlanungStart, PlanungEnde, Matchcode, Intervallart, Aktiv) VALUES
 (1, 71, 'P-BROT', 0, '2026-01-01', '2027-12-31', 'Brot', 3, -1)
GO
DELETE FROM ELBELORArtikelplanungPositionen WHERE Mandant = 1 AND PlanID = 71
GO
INSERT INTO ELBELORArtikelplanungPositionen (Mandant, PlanPosID, PlanID, Artikelnummer, AuspraegungID, Datum, MengeBasis0, MengeBasis1) VALUES
 (1, 7101, 71, 'D-200', 0, '2026-01-05', 200, 0), (1, 7102, 71, 'D-200', 0, '2026-02-02', 180, 0),
 (1, 7103, 71, 'D-200', 0, '2027-01-04', 50, 5), (1, 7104, 71, 'D-200', 0, '2027-02-01', 60, 6)
GO
DELETE FROM abaDisDatum WHERE Datum IN ('2026-01-05', '2026-02-02', '2027-01-04', '2027-02-01')
GO
INSERT INTO abaDisDatum (Datum, Monat, Week, Tagesnummer) VALUES
 ('2026-01-05', 2026001, 202602, 1), ('2026-02-02', 2026002, 202606, 1), ('2027-01-04', 2027001, 202701, 1), ('2027-02-01', 2027002, 202705, 1)
GO
-- DISPO-08: the user sa's totals row of the cockpit
DELETE FROM tabaDisArtikelStatistikBenutzer WHERE Mandant = 1
GO
INSERT INTO tabaDisArtikelStatistikBenutzer (Mandant, Standort, Benutzer, Gesamtpreis, GesamtGewicht, GesamtVolumen, IstGeaendert) VALUES (1, 'ohne', 'sa', 0, 0, 0, 0)
GO
UPDATE abaDisArtikelStatistikBenutzer SET Einkaufsmengeneinheit = 'Sack', Dispovorschlag = 160, NotMenge = 60, GebindeBasisME = 50 WHERE Mandant = 1 AND Artikelnummer = 'D-100'
GO
-- DISPO-09/13: planning settings of the company (consider locations: no; purchase document kind EBB)
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft IN (250200516, 250200527) AND PartnerId = '*'
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Bezeichnung, Wert) VALUES (1, 250200516, 0, '*', 'StandortBeruecksichtigen', '0'), (1, 250200527, 0, '*', 'EKBelegKennzeichen', 'EBB')
GO
-- DISPO-12: earlier sessions drew connection ids up to 100 (the planning rows above are of connection 1)
DELETE FROM USysTan WHERE Name = 'USysConnectionId'
GO
INSERT INTO USysTan (Name, Mandant, Wert) VALUES ('USysConnectionId', 0, 100)
GO
-- DISPO-14/15: the cockpit package DispoCockpit with a list and a form view as detail parts, and the user sa's
-- panel settings (the form shown, the stock documents list hidden)
DELETE FROM USysRtdParts WHERE Name IN ('DispoCockpit', 'lstBestandBelege', 'frmArtikelInfo')
GO
INSERT INTO USysRtdParts (Name, FullName, PartType, Title, KeyValue, PartnerId, PackageId, MasterName) VALUES
 ('DispoCockpit', 'belnetor.Dispo.DispoCockpit', 2, 'Dispositionscockpit', 'DispoCockpit', 'belnetor', 'Dispo', NULL),
 ('lstBestandBelege', 'belnetor.Dispo.lstBestandBelege', 0, 'Bestandsbelege', 'lstBestandBelege', 'belnetor', 'Dispo', 'DispoCockpit'),
 ('frmArtikelInfo', 'belnetor.Dispo.frmArtikelInfo', 1, 'Artikelinfo', 'frmArtikelInfo', 'belnetor', 'Dispo', 'DispoCockpit')
GO
DELETE FROM abaDisBenutzerEinstellungenUI WHERE Mandant = 1
GO
INSERT INTO abaDisBenutzerEinstellungenUI (Mandant, Benutzer, MasterElement, DetailElement, Sichtbar) VALUES
 (1, 'sa', 'DispoCockpit', 'frmArtikelInfo', -1), (1, 'sa', 'DispoCockpit', 'lstBestandBelege', 0)
GO
