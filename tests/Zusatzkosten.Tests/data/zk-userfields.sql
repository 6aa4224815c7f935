-- Company data for the additional-cost jobs (108/136/184; ZK-01 … ZK-10): the user fields of the document types that
-- switch additional costs on (mode, accruals, effect), as the ERP defines them (USysClassFields + column).
ALTER TABLE ELBELOREKBelegarten ADD USER_ZusatzkostenModus smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD USER_ZusatzkostenRueckstellungenModus smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD USER_ZusatzkostenWirkung smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD USER_ZusatzkostenModus smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD USER_ZusatzkostenRueckstellungenModus smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD USER_ZusatzkostenWirkung smallint NULL
GO
-- the position fields of the additional costs: total of the costs split onto the position, internal total for accounting
ALTER TABLE ELBELOREKBelegePositionen ADD USER_ZusatzKostenGesamtEW decimal(19,6) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD USER_GesamtpreisInternEwFibu decimal(19,6) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_ZusatzKostenGesamtEW decimal(19,6) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_GesamtpreisInternEwFibu decimal(19,6) NULL
GO
-- the framework contract's additional costs (slot 1: cost type, amount, percentage)
ALTER TABLE ELBELORRahmenvertrag ADD USER_Zk1Kostenart varchar(20) NULL
GO
ALTER TABLE ELBELORRahmenvertrag ADD USER_Zk1Betrag decimal(19,6) NULL
GO
ALTER TABLE ELBELORRahmenvertrag ADD USER_Zk1Prozentsatz decimal(19,6) NULL
GO
-- the same fields as the ERP registers them for the contract's class "Rahmenvertrag" (108's RahmenvertragItem reads them by it)
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode)
VALUES ('Rahmenvertrag', 'USER_Zk1Kostenart', 10, 'Zk1Kostenart', 20, -1, 0, 0, 0), ('Rahmenvertrag', 'USER_Zk1Betrag', 5, 'Zk1Betrag', 255, -1, 0, 0, 0), ('Rahmenvertrag', 'USER_Zk1Prozentsatz', 5, 'Zk1Prozentsatz', 255, -1, 0, 0, 0)
GO
-- the document type's switch to take the costs over from the previous document on a transform (184)
ALTER TABLE ELBELOREKBelegarten ADD USER_UebernahmeZusatzkostenVorbeleg smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD USER_UebernahmeZusatzkostenVorbeleg smallint NULL
GO
-- the booking's user field that links it to its accrual dissolutions in the booking entry (ZK-04)
ALTER TABLE ELBELORBuchungserfassung ADD USER_ZusatzkostenErfassungID int NULL
GO
ALTER TABLE ELBELORBuchungserfassungBG ADD USER_ZusatzkostenErfassungID int NULL
GO
