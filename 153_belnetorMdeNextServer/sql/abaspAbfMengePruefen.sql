-- Server event of a goods receipt on the quantity step (abaMdeBelegartenEvents.StoredProcedure): a quantity above the
-- open ordered quantity of the article in the open purchase processes is refused.
CREATE PROCEDURE abaspAbfMengePruefen @Artikelnummer varchar(255), @Input varchar(50)
AS
SELECT 2 AS Type, 'Menge ' + @Input + ' zu groß für ' + @Artikelnummer AS Message
WHERE CAST(@Input AS decimal(18,3)) > (SELECT ISNULL(SUM(p.GGBestellt - p.GGGeliefert), 0) FROM ELBELOREKVorgaengePositionen p
                                         WHERE p.Artikelnummer = @Artikelnummer AND p.GGErfuellt = 0)
GO
