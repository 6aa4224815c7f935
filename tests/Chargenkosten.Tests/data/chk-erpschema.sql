-- Issue 52.2 (helper chk, CHK-03): columns for stubs/RenlarexHost/ErpSchema.sql (owner: helper "schema").
-- 050 DataAccess/BelegKostenData.cs l.42-70 (UpdateChargenVerweiseVerkauf) sets a sales line's mean purchase price from its
-- batches and its gross margin (GesamtpreisInternEW - MittlererEK * MengeBasis), only where MittlererEK differs from the new
-- value: a line saved without it must compare, so MittlererEK is NOT NULL DEFAULT 0; Roherloes is NULL where the line's
-- GesamtpreisInternEW is (a NULL column of ErpSchema.sql). Fold into CREATE TABLE ELBELORVKBelegePositionen as
--     MittlererEK decimal(21,8) NOT NULL DEFAULT 0,
--     Roherloes decimal(21,8) NULL,
-- and then delete tests/Chargenkosten.Tests/data/chk-erpschema.sql (a copy of this file) and its name in
-- tests/Chargenkosten.Tests/ChargenkostenJobTests.cs (NewSalesDatabase).
ALTER TABLE ELBELORVKBelegePositionen ADD MittlererEK decimal(21,8) NOT NULL DEFAULT 0
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Roherloes decimal(21,8) NULL
GO
