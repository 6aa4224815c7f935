-- 050 belnetor.Sage100.Wawi.Chargenkosten: the sales lines of a batch (BelegKostenData.UpdateChargenVerweiseVerkauf: the
-- lines whose mean purchase price and gross margin follow the batch's costs), one row per line and batch.
CREATE VIEW vwdalnoViaKostenVK AS
SELECT p.Mandant, p.BelPosID, p.Artikelnummer, p.AuspraegungID, pc.Charge
FROM KHKVKBelegePositionen p
INNER JOIN KHKVKBelegePositionenChargen pc ON pc.Mandant = p.Mandant AND pc.BelPosID = p.BelPosID
GO
