-- Data source of the release board (153 Mde_Belegfreigabe, appsettings UserPreDefinedList:Datasource):
-- open target documents, grouped by document type, Feld1..Feld10 as shown on the cards/table.
CREATE VIEW abavwMdeBelegfreigabe AS
SELECT b.Mandant, b.MdeBelegart AS Gruppe, b.FarbeIdHex,
       b.Matchcode AS Feld1, b.Liefertermin AS Feld2, b.Referenznummer AS Feld3,
       (SELECT COUNT(*) FROM abaMdeBelegePositionen p WHERE p.Mandant = b.Mandant AND p.MachineID = b.MachineID
          AND p.SessionID = b.SessionID AND p.MdeBelID = b.MdeBelID) AS Feld4,
       b.MdeBelegkennzeichen AS Feld5, b.Bearbeiter AS Feld6, b.InBearbeitung AS Feld7,
       b.MachineID AS Feld8, b.SessionID AS Feld9, b.MdeBelID AS Feld10
FROM abaMdeBelege b
WHERE b.IstSollBeleg = -1 AND b.IstVerarbeitet = 0
GO
