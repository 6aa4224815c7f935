-- ETI-17 (on top of eti-seed.sql): purchase and sales document types with their label flags, RFID
-- labels for the movement type ZU
INSERT INTO ELBELOREKBelegarten (Kennzeichen, Bezeichnung, USER_MitEtikettierung, USER_MitEtikettierungRFID, USER_MitPostetikett) VALUES ('EWE', 'Wareneingang', -1, -1, 0), ('EBE', 'Bestellung', 0, 0, 0)
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, USER_MitEtikettierung, USER_MitEtikettierungRFID, USER_MitPostetikett) VALUES ('VLS', 'Lieferschein', -1, 0, -1)
GO
UPDATE ELBELORLagerbewegungsarten SET USER_MitEtikettierungRFID = -1 WHERE Bewegungsart = 'ZU'
GO
