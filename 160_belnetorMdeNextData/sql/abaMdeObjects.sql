-- Views, procedures and functions of the MDE add-on that 160 belnetor.MdeNext.Data calls (MdeNext server).
-- Plainest form, T-SQL for SQL Server; statements separated by GO lines. Needs abaMde.sql and the ERP tables.

-- Stock per bin, batch and serial number (ArtikelBestandData, ChargeBestandData): one row per stock row, or per
-- serial number (quantity 1) where the stock row carries serial numbers.
CREATE VIEW abavwMdeArtikelBestand AS
SELECT b.Mandant, b.PlatzID AS LagerPlatzId, b.Artikelnummer, b.AuspraegungID, b.Charge, s.Seriennummer,
       CASE WHEN s.Seriennummer IS NULL THEN b.Bestand ELSE 1 END AS MengeBasis,
       c.Verfallsdatum, c.abaFreigabeStatus AS FreigabeStatus
FROM ELBELORLagerplatzbestaende b
LEFT JOIN ELBELORLagerplatzbestaendeSerienNr s ON s.Mandant = b.Mandant AND s.BestandsID = b.BestandsID
LEFT JOIN ELBELORChargen c ON c.Mandant = b.Mandant AND c.Artikel = b.Artikelnummer AND c.Charge = b.Charge
    AND c.AuspraegungID = b.AuspraegungID
GO

-- Stock on pallets (PalettenBestandData, ArtikelBestandData with paletten): pallets in stock, one row per pallet
-- position, split by batch and serial number where the position carries them.
CREATE VIEW abavwMdePalettenBestand AS
SELECT p.Mandant, p.Versandeinheit, p.Belegjahr AS BelegJahr, pp.StID AS StId, p.LagerplatzID,
       pp.Artikelnummer, pp.AuspraegungID, pc.Charge, ps.Seriennummer,
       CASE WHEN ps.Seriennummer IS NOT NULL THEN 1 WHEN pc.Charge IS NOT NULL THEN pc.Menge ELSE pp.MengeBasis END AS MengeBasis,
       c.Verfallsdatum, p.FreigabeStatus
FROM abaPaletten p
INNER JOIN abaPalettenPos pp ON pp.Mandant = p.Mandant AND pp.Versandeinheit = p.Versandeinheit AND pp.Belegjahr = p.Belegjahr
LEFT JOIN abaPalettenPosChargen pc ON pc.Mandant = pp.Mandant AND pc.Versandeinheit = pp.Versandeinheit
    AND pc.Belegjahr = pp.Belegjahr AND pc.StID = pp.StID
LEFT JOIN abaPalettenPosSerienNr ps ON ps.Mandant = pp.Mandant AND ps.Versandeinheit = pp.Versandeinheit
    AND ps.Belegjahr = pp.Belegjahr AND ps.StID = pp.StID
LEFT JOIN ELBELORChargen c ON c.Mandant = pp.Mandant AND c.Artikel = pp.Artikelnummer AND c.Charge = pc.Charge
    AND c.AuspraegungID = pp.AuspraegungID
WHERE p.IstInBestand = -1 AND ISNULL(p.IstGeloescht, 0) = 0
GO

-- Next open position of a target document (NextSollPositionData): the first position, by bin, whose quantity is
-- not yet covered by the scanned positions; with IgnorePos the position just scanned is skipped.
CREATE PROCEDURE abaspMDEGetNextPosition
    @Mandant smallint, @MdeBelID bigint, @MdeBelPosID int, @Artikelnummer varchar(255), @AuspraegungID int,
    @MengeBasis decimal(21,8), @LagerPlatzId int, @SollBelegMachineId varchar(255), @SollBelegMdeBelId bigint,
    @SollBelegMdeBelPosId int, @Versandeinheit bigint, @Belegjahr smallint, @Charge varchar(255),
    @MachineID varchar(255), @IgnorePos smallint, @IgnoreArtikelLager smallint, @MdeBelPosStId int,
    @MdeErfasser varchar(255), @MdeKennzeichen varchar(255), @MultiPosVorschlag smallint
AS
SELECT TOP 1 p.Artikelnummer, p.LagerPlatzID AS LagerplatzID, lp.Kurzbezeichnung, p.MachineID, p.MdeBelID, p.MdeBelPosID
FROM abaMdeBelegePositionen p
LEFT JOIN ELBELORLagerplaetze lp ON lp.Mandant = p.Mandant AND lp.PlatzID = p.LagerPlatzID
WHERE p.Mandant = @Mandant AND p.MachineID = @SollBelegMachineId AND p.MdeBelID = @SollBelegMdeBelId
  AND (ISNULL(@IgnorePos, 0) = 0 OR p.MdeBelPosID <> @SollBelegMdeBelPosId)
  AND ISNULL(p.MengeBasis, 0) > ISNULL((SELECT SUM(g.MengeBasis) FROM abaTmpMDEGescanntePositionen g
        WHERE g.Mandant = p.Mandant AND g.SollBelegMachineId = p.MachineID AND g.SollBelegMdeBelId = p.MdeBelID
          AND g.SollBelegMdeBelPosId = p.MdeBelPosID), 0)
ORDER BY lp.Kurzbezeichnung, p.MdeBelPosID
GO

-- One pallet with its sub-pallets (PaletteData.Get): six result sets in this order: pallets, load carriers,
-- positions, batches, serial numbers, scanned positions (same as the SQLite script in PaletteData).
CREATE PROCEDURE abaProcMdeGetPalette
    @Mandant smallint, @Versandeinheit bigint, @Belegjahr smallint
AS
WITH pal (Mandant, Versandeinheit, Belegjahr) AS (
    SELECT Mandant, Versandeinheit, Belegjahr FROM abaPaletten
    WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND (Belegjahr = @Belegjahr OR ISNULL(@Belegjahr, 0) = 0)
    UNION ALL
    SELECT p.Mandant, p.Versandeinheit, p.Belegjahr FROM abaPaletten p
    INNER JOIN pal ON p.Mandant = pal.Mandant AND p.VaterVersandeinheit = pal.Versandeinheit AND p.VaterBelegjahr = pal.Belegjahr)
SELECT p.* FROM abaPaletten p INNER JOIN pal ON p.Mandant = pal.Mandant AND p.Versandeinheit = pal.Versandeinheit AND p.Belegjahr = pal.Belegjahr;
WITH pal (Mandant, Versandeinheit, Belegjahr) AS (
    SELECT Mandant, Versandeinheit, Belegjahr FROM abaPaletten
    WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND (Belegjahr = @Belegjahr OR ISNULL(@Belegjahr, 0) = 0)
    UNION ALL
    SELECT p.Mandant, p.Versandeinheit, p.Belegjahr FROM abaPaletten p
    INNER JOIN pal ON p.Mandant = pal.Mandant AND p.VaterVersandeinheit = pal.Versandeinheit AND p.VaterBelegjahr = pal.Belegjahr)
SELECT p.* FROM abaPalettenLadungstraeger p INNER JOIN pal ON p.Mandant = pal.Mandant AND p.Versandeinheit = pal.Versandeinheit AND p.Belegjahr = pal.Belegjahr;
WITH pal (Mandant, Versandeinheit, Belegjahr) AS (
    SELECT Mandant, Versandeinheit, Belegjahr FROM abaPaletten
    WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND (Belegjahr = @Belegjahr OR ISNULL(@Belegjahr, 0) = 0)
    UNION ALL
    SELECT p.Mandant, p.Versandeinheit, p.Belegjahr FROM abaPaletten p
    INNER JOIN pal ON p.Mandant = pal.Mandant AND p.VaterVersandeinheit = pal.Versandeinheit AND p.VaterBelegjahr = pal.Belegjahr)
SELECT p.* FROM abaPalettenPos p INNER JOIN pal ON p.Mandant = pal.Mandant AND p.Versandeinheit = pal.Versandeinheit AND p.Belegjahr = pal.Belegjahr;
WITH pal (Mandant, Versandeinheit, Belegjahr) AS (
    SELECT Mandant, Versandeinheit, Belegjahr FROM abaPaletten
    WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND (Belegjahr = @Belegjahr OR ISNULL(@Belegjahr, 0) = 0)
    UNION ALL
    SELECT p.Mandant, p.Versandeinheit, p.Belegjahr FROM abaPaletten p
    INNER JOIN pal ON p.Mandant = pal.Mandant AND p.VaterVersandeinheit = pal.Versandeinheit AND p.VaterBelegjahr = pal.Belegjahr)
SELECT p.* FROM abaPalettenPosChargen p INNER JOIN pal ON p.Mandant = pal.Mandant AND p.Versandeinheit = pal.Versandeinheit AND p.Belegjahr = pal.Belegjahr;
WITH pal (Mandant, Versandeinheit, Belegjahr) AS (
    SELECT Mandant, Versandeinheit, Belegjahr FROM abaPaletten
    WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND (Belegjahr = @Belegjahr OR ISNULL(@Belegjahr, 0) = 0)
    UNION ALL
    SELECT p.Mandant, p.Versandeinheit, p.Belegjahr FROM abaPaletten p
    INNER JOIN pal ON p.Mandant = pal.Mandant AND p.VaterVersandeinheit = pal.Versandeinheit AND p.VaterBelegjahr = pal.Belegjahr)
SELECT p.* FROM abaPalettenPosSerienNr p INNER JOIN pal ON p.Mandant = pal.Mandant AND p.Versandeinheit = pal.Versandeinheit AND p.Belegjahr = pal.Belegjahr;
WITH pal (Mandant, Versandeinheit, Belegjahr) AS (
    SELECT Mandant, Versandeinheit, Belegjahr FROM abaPaletten
    WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND (Belegjahr = @Belegjahr OR ISNULL(@Belegjahr, 0) = 0)
    UNION ALL
    SELECT p.Mandant, p.Versandeinheit, p.Belegjahr FROM abaPaletten p
    INNER JOIN pal ON p.Mandant = pal.Mandant AND p.VaterVersandeinheit = pal.Versandeinheit AND p.VaterBelegjahr = pal.Belegjahr)
SELECT p.* FROM abaTmpMDEGescanntePositionen p INNER JOIN pal ON p.Mandant = pal.Mandant AND p.Versandeinheit = pal.Versandeinheit AND p.Belegjahr = pal.Belegjahr
GO

-- Resource list of an article (PpsStuecklistenData.GenerateSollBeleg): the components of the article's bill of
-- materials (ELBELORArtikelStueckliste), one level.
CREATE FUNCTION abaMdeGetRessourcenliste
    (@Mandant smallint, @Artikelnummer varchar(255), @AuspraegungID int, @MaxEbene int, @Belegkennzeichen varchar(255))
RETURNS TABLE
AS
RETURN
SELECT s.Mandant, s.Stueckliste AS ArtikelnummerRoot, @AuspraegungID AS AuspraegungIDRoot, s.Element AS Artikelnummer,
       s.AuspraegungID, CAST(NULL AS varchar(255)) AS Variante, 'A' AS Status, s.Element AS Ressourcenummer,
       s.AuspraegungID AS AuspraegungIDRessource, a.Matchcode, CAST(NULL AS varchar(255)) AS Dimensionstext,
       CAST(s.Menge AS float) AS MengePro1Dbl, CAST(s.Menge AS float) AS MengePro1RootDbl, s.Menge,
       ISNULL(a.UmrechnungsFaktorLME, 1) AS Umrechnungsfaktor, a.Lagermengeneinheit, a.DezimalstellenLager AS MengeNKS,
       0 AS PlatzID, s.Sortierung AS BelPosID, 0 AS IstFertigungsartikelPos, 0 AS IstUnterbaugruppePos,
       0 AS USER_IstPackstueck, 0 AS MdeStuecklistenModusRL
FROM ELBELORArtikelStueckliste s
INNER JOIN ELBELORArtikel a ON a.Mandant = s.Mandant AND a.Artikelnummer = s.Element
WHERE s.Mandant = @Mandant AND s.Stueckliste = @Artikelnummer
GO

-- Captured documents of a user (MdeBelegeListData.GetErfassteBelegeHeaders reads the view named in
-- abaMdeUser.IstBelegView): one row per document with the list columns of the app.
CREATE VIEW abavwMdeErfassteBelege AS
SELECT b.Mandant, b.SessionID, b.MachineID, b.MdeBelID, b.MdeErfasser,
       b.MdeBelegart AS Feld1, CONVERT(varchar(10), b.Belegdatum, 104) AS Feld2, b.Empfaenger AS Feld3,
       b.Referenznummer AS Feld4, b.MdeBelegkennzeichen AS Feld5,
       ISNULL(b.ReferenzBelID, 0) AS ReferenzBelID, ISNULL(b.VorgangID, 0) AS ReferenzVorID,
       (SELECT COUNT(*) FROM abaMdeBelegePositionen p WHERE p.Mandant = b.Mandant AND p.SessionID = b.SessionID
          AND p.MachineID = b.MachineID AND p.MdeBelID = b.MdeBelID) AS AnzahlPositionen,
       b.InBearbeitung,
       CASE WHEN ISNULL(b.MdeFehler, '') <> '' THEN 3 WHEN b.IstVerarbeitet = -1 THEN 2 ELSE 1 END AS BelegStatus,
       b.MdeFehler AS Meldung, b.FarbeIdHex
FROM abaMdeBelege b
WHERE ISNULL(b.IstSollBeleg, 0) = 0
GO
