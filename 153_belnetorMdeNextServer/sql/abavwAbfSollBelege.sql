-- Data source of the goods-receipt target documents (abaMdeBelegarten.SollbelegView): the open target documents in
-- abaMdeBelege of the document types that name this view.
CREATE VIEW abavwAbfSollBelege AS
SELECT b.Mandant, b.MachineID, b.SessionID, b.MdeBelID, b.MdeBelegkennzeichen, b.InBearbeitung, b.Standort, b.Liefertermin,
       b.ReferenzBelID, b.FarbeIdHex, b.Matchcode AS Feld1, b.Referenznummer AS Feld2, b.Empfaenger AS Feld3
FROM abaMdeBelege b WHERE b.IstSollBeleg = -1 AND b.IstVerarbeitet = 0
  AND b.MdeBelegkennzeichen IN (SELECT a.Kennzeichen FROM abaMdeBelegarten a WHERE a.SollbelegView = 'abavwAbfSollBelege')
GO
