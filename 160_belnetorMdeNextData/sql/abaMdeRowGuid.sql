-- The row GUID of a captured MDE document, which the MDE processing task (076 VerarbeitungMdeBelegeJobData) selects.
ALTER TABLE abaMdeBelege ADD RowGuid uniqueidentifier NULL
GO
