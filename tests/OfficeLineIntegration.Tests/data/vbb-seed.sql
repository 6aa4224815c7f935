-- Seed for the jobs of 011 (VBB-01 … VBB-08) on company 1: two articles (A-100 in pieces / cartons of 12,
-- B-200 batch-managed), a picking store HL with a base bin and two bins, a blocked store SP, movement types
-- ZU (receipt), AB (issue), UM (transfer), stock of B-200 on HL-01 in two batches, the user's e-mail address.
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Bezeichnung2, Artikelgruppe, Lagerfuehrung, Lagerplatzzuordnung,
    Basismengeneinheit, DezimalstellenBasis, Lagermengeneinheit, UmrechnungsFaktorLME, DezimalstellenLager,
    Verkaufsmengeneinheit, UmrechnungsfaktorVK, DezimalstellenVK, VerpackungseinheitVK, UmrechnungsfaktorVPVK,
    IstBestellartikel, IstVerkaufsartikel, IstFertigungsartikel, Chargenpflicht, Nachweispflicht, Stuecklistentyp, PlatzID, Entnahmeverfahren)
VALUES (1, 'A-100', 'SCHRAUBE', 'Schraube M6', 'verzinkt', 'KLEIN', -1, -1, 'Stk', 0, 'Ktn', 12, 3, 'Pck', 6, 2, 'Kar', 4,
    -1, -1, 0, 0, 0, 0, 102, NULL)
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Artikelgruppe, Lagerfuehrung, Lagerplatzzuordnung,
    Basismengeneinheit, DezimalstellenBasis, Lagermengeneinheit, UmrechnungsFaktorLME, DezimalstellenLager,
    IstBestellartikel, IstVerkaufsartikel, IstFertigungsartikel, Chargenpflicht, Nachweispflicht, Stuecklistentyp, PlatzID, Entnahmeverfahren)
VALUES (1, 'B-200', 'KLEBER', 'Kleber 1 kg', 'CHEMIE', -1, -1, 'kg', 3, 'kg', 1, 3, -1, -1, -1, 2, 0, 0, 103, 'FIFO')
GO
INSERT INTO ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID, MittlererEK) VALUES (1, 'A-100', 0, 0.25)
GO
INSERT INTO ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID, MittlererEK) VALUES (1, 'B-200', 0, 4.8)
GO
INSERT INTO ELBELORLagerorte (Mandant, Lagerkennung, Bezeichnung, IstKommissionslager, Aktiv, IstSperrlager, USER_Standort) VALUES (1, 'HL', 'Hauptlager', -1, -1, 0, 'Nord')
GO
INSERT INTO ELBELORLagerorte (Mandant, Lagerkennung, Bezeichnung, IstKommissionslager, Aktiv, IstSperrlager, USER_Standort) VALUES (1, 'SP', 'Sperrlager', -1, -1, -1, 'Nord')
GO
INSERT INTO ELBELORLagerplaetze (Mandant, PlatzID, Lagerkennung, Dimension1, Dimension2, Dimension3, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (1, 101, 'HL', 0, 0, 0, 'HL', 'Hauptlager Basis', 0)
GO
INSERT INTO ELBELORLagerplaetze (Mandant, PlatzID, Lagerkennung, Dimension1, Dimension2, Dimension3, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (1, 102, 'HL', 1, 0, 0, 'HL-01', 'Regal 1', 0)
GO
INSERT INTO ELBELORLagerplaetze (Mandant, PlatzID, Lagerkennung, Dimension1, Dimension2, Dimension3, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (1, 103, 'HL', 2, 0, 0, 'HL-02', 'Regal 2', 0)
GO
INSERT INTO ELBELORLagerplaetze (Mandant, PlatzID, Lagerkennung, Dimension1, Dimension2, Dimension3, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (1, 201, 'SP', 0, 0, 0, 'SP', 'Sperrlager Basis', 0)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'ZU', 'Zugang', 1)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'AB', 'Abgang', -1)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'UM', 'Umbuchung', 0)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 900, 103, 'B-200', 0, 30)
GO
INSERT INTO ELBELORLagerplatzbestaendeChargen (Mandant, BestandsID, Charge, Menge) VALUES (1, 900, 'CH-01', 10)
GO
INSERT INTO ELBELORLagerplatzbestaendeChargen (Mandant, BestandsID, Charge, Menge) VALUES (1, 900, 'CH-02', 20)
GO
UPDATE USysSecurityUser SET EMail = 'lager@belnetor.test'
GO
