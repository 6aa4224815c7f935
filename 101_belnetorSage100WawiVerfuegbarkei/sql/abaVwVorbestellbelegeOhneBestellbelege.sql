-- Open pre-order documents (sales document types with USER_VerfuegbarkeitVorbestellt = -1) that no follow-up document
-- references yet (the same test as 101 ArtikelbestandData.GetDispoVerlauf), with the sales order type
-- (GGBestellt = -1, GGBestelltWirkung = 1, no pre-order type) they become: 101 VorbestellbelegData, 103 VerarbeitungVorbestellbelegeJob.
CREATE VIEW abaVwVorbestellbelegeOhneBestellbelege AS
SELECT b.Mandant, b.BelID, b.Bearbeiter,
       (SELECT MIN(z.Kennzeichen) FROM KHKVKBelegarten z WHERE z.GGBestellt = -1 AND z.GGBestelltWirkung = 1 AND ISNULL(z.USER_VerfuegbarkeitVorbestellt, 0) = 0) AS Zielbelegart
FROM KHKVKBelege b
INNER JOIN KHKVKBelegarten ba ON ba.Kennzeichen = b.Belegkennzeichen
INNER JOIN KHKVKVorgaenge v ON v.Mandant = b.Mandant AND v.VorID = b.VorID
WHERE ba.USER_VerfuegbarkeitVorbestellt = -1 AND v.GGErfuellt = 0
  AND NOT EXISTS (SELECT 1 FROM KHKVKBelege ref WHERE ref.Mandant = b.Mandant AND ref.ReferenzBelID = b.BelID)
GO
