-- Company data for the additional-cost jobs (108/136/184; ZK-01 … ZK-10): the framework contract's additional costs
-- (slot 1: cost type, amount, percentage; the columns are in stubs/RenlarexHost/ErpSchema.sql) as the ERP registers them
-- for the contract's class "Rahmenvertrag" (108's RahmenvertragItem reads them by it).
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode)
VALUES ('Rahmenvertrag', 'USER_Zk1Kostenart', 10, 'Zk1Kostenart', 20, -1, 0, 0, 0), ('Rahmenvertrag', 'USER_Zk1Betrag', 5, 'Zk1Betrag', 255, -1, 0, 0, 0), ('Rahmenvertrag', 'USER_Zk1Prozentsatz', 5, 'Zk1Prozentsatz', 255, -1, 0, 0, 0)
GO
