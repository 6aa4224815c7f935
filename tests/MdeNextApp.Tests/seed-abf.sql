-- Goods receipt ("Abfertigung", EK) against an ERP purchase process: supplier K-ABF1 ordered 8 x ABF-1 in
-- process 9601 (order document 96010); receipt bin ABF-01. Document type AEK captures goods receipts online
-- against the process's open quantities (OnlineAbfBelegModus 1). The Abf types stand in no tile group (mde1's list
-- stays as it is); the tests open them as a favourite tap does, by their Kennzeichen.
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, Chargenpflicht, Nachweispflicht, Aktiv, Artikelgruppe, Lagerfuehrung)
VALUES ('ABF-1', 1, 'Abf Mutter M6', 'ABF MUTTER', 'Stk', 'Stk', 'Stk', 0, 0, 0, -1, 'KLEIN', -1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('ABF-1', 1, 0, NULL)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (9601, 1, 'HL', 'ABF-01', 'Wareneingang Abf', 0)
GO
INSERT INTO ELBELORAdressen (Adresse, Mandant, Name1, LieferOrt) VALUES (9601, 1, 'Lieferant Abf', 'Husum')
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Adresse, Aktiv) VALUES ('K-ABF1', 'K', 1, 'Lieferant Abf', 9601, -1)
GO
INSERT INTO ELBELOREKBelegarten (Kennzeichen, GGBestellt, GGBestelltWirkung) VALUES ('ABB', -1, 1)
GO
INSERT INTO ELBELOREKBelege (Mandant, BelID, Belegkennzeichen, A1Name1, A1Ort) VALUES (1, 96010, 'ABB', 'Lieferant Abf', 'Husum')
GO
INSERT INTO ELBELOREKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 96010, 9601)
GO
INSERT INTO ELBELOREKVorgaenge (Mandant, VorID, Matchcode, Empfaenger, GGErfuellt) VALUES (1, 9601, 'Bestellung Abf', 'K-ABF1', 0)
GO
INSERT INTO ELBELOREKVorgaengePositionen (Mandant, VorID, VorPosID, GGErfuellt, PosType, Artikelnummer, AuspraegungID, GGBestellt, GGGeliefert, GGRetour)
VALUES (1, 9601, 96011, 0, 0, 'ABF-1', 0, 8, 0, 0)
GO
INSERT INTO ELBELOREKBelegePositionen (Mandant, BelID, BelPosID, VorPosID) VALUES (1, 96010, 960101, 96011)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstEKBeleg, Bestandswirkung, IstSollBeleg, Aktiv, MengeArt, MultiBelegModus, OnlineAbfBelegModus, OnlineAbfBelegModusTage, Referenzfeld)
VALUES ('AEK', 'Wareneingang Abf', -1, 1, -1, -1, 3, 0, 1, 0, 'EK')
GO
-- Server event of AEK on the quantity step (abaspAbfMengePruefen): more than the 8 pieces ordered are refused.
INSERT INTO abaMdeBelegartenEvents (Mandant, Kennzeichen, Priority, Event, StoredProcedure, Aktiv) VALUES (1, 'AEK', 1, 'SubmitMenge', 'abaspAbfMengePruefen', -1)
GO
-- Picking ("Kommissionierung", VK) of sales process 9602: customer D-ABF1 ordered 3 x ABF-1 (order 96020), picked
-- from bin ABF-01 (20 in stock; type AVK refuses more than the stock and reads the reservations, property 10008).
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 9601, 9601, 'ABF-1', 0, NULL, 20)
GO
INSERT INTO ELBELORAdressen (Adresse, Mandant, Name1, LieferOrt) VALUES (9602, 1, 'Kunde Abf', 'Flensburg')
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Adresse, Aktiv) VALUES ('D-ABF1', 'D', 1, 'Kunde Abf', 9602, -1)
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, GGBestellt, GGBestelltWirkung) VALUES ('AAB', -1, 1)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, A1Name1, A1Ort) VALUES (1, 96020, 'AAB', 'Kunde Abf', 'Flensburg')
GO
INSERT INTO ELBELORVKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 96020, 9602)
GO
INSERT INTO ELBELORVKVorgaenge (Mandant, VorID, Matchcode, Empfaenger, GGErfuellt) VALUES (1, 9602, 'Auftrag Abf', 'D-ABF1', 0)
GO
INSERT INTO ELBELORVKVorgaengePositionen (Mandant, VorID, VorPosID, GGErfuellt, PosType, Artikelnummer, AuspraegungID, GGBestellt, GGGeliefert, GGRetour)
VALUES (1, 9602, 96021, 0, 0, 'ABF-1', 0, 3, 0, 0)
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID) VALUES (1, 96020, 960201, 96021)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVKBeleg, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, OnlineAbfBelegModus, OnlineAbfBelegModusTage, Referenzfeld, IstKommissionierung, IstLagerbestandPruefen)
VALUES ('AVK', 'Kommissionierung', -1, -1, -1, -1, NULL, 3, 0, 1, 0, 'VK', -1, 2)
GO
INSERT INTO abaEigenschaften (Mandant, Typ, Eigenschaft, Bereich, Wert) VALUES (1, 0, 10008, 'AVK', '1')
GO
-- Goods receipt against a target document the ERP put into abaMdeBelege (local source, OnlineAbfBelegModus 0):
-- document 9603 of supplier K-ABF1 expects 6 x ABF-1 on ABF-01. Type AWE locks the document while it is worked
-- on and takes its next position from the server's route (property 10027).
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstEKBeleg, Bestandswirkung, IstSollBeleg, Aktiv, MengeArt, MultiBelegModus, OnlineAbfBelegModus, Referenzfeld, SollbelegView, SollbelegSperrModus)
VALUES ('AWE', 'Wareneingang Soll', -1, 1, -1, -1, 3, 0, 0, 'EK', 'abavwAbfSollBelege', 1)
GO
INSERT INTO abaEigenschaften (Mandant, Typ, Eigenschaft, Bereich, Wert) VALUES (1, 0, 10027, 'AWE', '1')
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Empfaenger, Belegdatum, Referenznummer, ReferenzBelID, IstSollBeleg, IstVerarbeitet, IstBearbeitet, Matchcode)
VALUES ('SERVER', 1, 1, 9603, 'AWE', 'Wareneingang Soll', 'K-ABF1', '2026-12-10', 'B-9603', 96030, -1, 0, 0, 'Lieferant Abf')
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeBasis, MengeVerarbeitet, Mengeneinheit, LagerPlatzID, PosType)
VALUES (1, 'SERVER', 1, 9603, 1, 1, 'ABF-1', 0, 'Abf Mutter M6', 6, 6, 0, 'Stk', 9601, 0)
GO
