-- Columns of the stock-place limits (abaLagerplatzBestandsgrenzen, created by 064) that 169 reads and writes.
ALTER TABLE abaLagerplatzBestandsgrenzen ADD Mindestbestand decimal(19,6) NULL
GO
ALTER TABLE abaLagerplatzBestandsgrenzen ADD MaximalMenge decimal(19,6) NULL
GO
ALTER TABLE abaLagerplatzBestandsgrenzen ADD Gebindefaktor decimal(19,6) NULL
GO
ALTER TABLE abaLagerplatzBestandsgrenzen ADD KommAusVorratAbMenge decimal(19,6) NULL
GO
