-- The sales process (VorID) of the sales document position that caused a production pallet, or 0; written with each
-- printed pallet by 019 SqlPaletten.PaletteSaveCommand (abaDruckPaletten.PpsVkVerursacherVorID).
CREATE FUNCTION abaGetPpsVkVerursacherVorID (@Mandant smallint, @BelPosID int)
RETURNS int
AS
BEGIN
    RETURN ISNULL((SELECT b.VorID FROM ELBELORVKBelegePositionen p INNER JOIN ELBELORVKBelege b ON b.Mandant = p.Mandant AND b.BelID = p.BelID
                   WHERE p.Mandant = @Mandant AND p.BelPosID = @BelPosID), 0)
END
GO
