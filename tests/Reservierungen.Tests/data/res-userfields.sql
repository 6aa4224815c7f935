-- User fields of the reservations (037/043) on accounts and articles, as the ERP registers them (USysClassFields; the columns are
-- in stubs/RenlarexHost/ErpSchema.sql):
-- the customer reserves in sales (document types of mode "per customer"), the article does (mode "per article").
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Kontokorrent', 'USER_MitReservierung', 4, 'MitReservierung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_MitReservierungVK', 4, 'MitReservierungVK', 255, -1, 0, 0, 0)
GO
