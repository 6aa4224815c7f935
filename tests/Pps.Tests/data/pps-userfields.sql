-- User field of production (082/083) on articles, as the ERP registers it (USysClassFields; the column is
-- in stubs/RenlarexHost/ErpSchema.sql): a material whose
-- production-order lines take the withdrawal storage place set for the order (PPS-05).
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_PpsMaLagerplatzSetzen', 4, 'PpsMaLagerplatzSetzen', 255, -1, 0, 0, 0)
GO
