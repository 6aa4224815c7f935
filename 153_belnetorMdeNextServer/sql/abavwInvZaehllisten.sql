-- Data source of the count lists (abaMdeBelegarten.SollbelegView of an inventory document type): the open count lists
-- of the ERP with the number of their MDE storage places.
CREATE VIEW abavwInvZaehllisten AS
SELECT b.Mandant, b.ZaehllisteID AS ReferenzBelID, 0 AS ReferenzVorID, b.Zaehlliste AS Feld1, NULL AS Standort,
       (SELECT COUNT(*) FROM abaMdeIVLagerplaetze ml WHERE ml.Mandant = b.Mandant AND ml.ZaehllisteID = b.ZaehllisteID) AS Feld2
FROM KHKIVBelege b WHERE b.IstVerbucht = 0
GO
