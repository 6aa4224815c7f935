-- User fields of the labelling (060/063) on document types, stock movement types and accounts, as the ERP defines them
-- (USysClassFields rows; the columns are in stubs/RenlarexHost/ErpSchema.sql): labels, RFID labels and postal labels per document type (ETI-09…13, 17), RFID labels per
-- stock movement type (ETI-17; its label flag is in ErpSchema.sql), postal labels per customer.
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('VKBelegart', 'USER_MitEtikettierung', 4, 'MitEtikettierung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('VKBelegart', 'USER_MitEtikettierungRFID', 4, 'MitEtikettierungRFID', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('VKBelegart', 'USER_MitPostetikett', 4, 'MitPostetikett', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('EKBelegart', 'USER_MitEtikettierung', 4, 'MitEtikettierung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('EKBelegart', 'USER_MitEtikettierungRFID', 4, 'MitEtikettierungRFID', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('EKBelegart', 'USER_MitPostetikett', 4, 'MitPostetikett', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Lagerbewegungsart', 'USER_MitEtikettierungRFID', 4, 'MitEtikettierungRFID', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Kontokorrent', 'USER_MitPostetikett', 4, 'MitPostetikett', 255, -1, 0, 0, 0)
GO
