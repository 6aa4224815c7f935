-- Batch costs (050, ChargeData.Save/Get/DeleteTempPpsData): per connection the unit price of a material or finished-goods
-- feedback while it is deleted and entered again (AuftragKostenManager.HandlePpsDelete, CalcPreisePpsMaterial).
CREATE TABLE abatmpChargenPreisPPS (
    ConnectionId int NOT NULL,
    Mandant smallint NOT NULL,
    RueckmeldungId int NOT NULL,
    IstEinzelpreis decimal(19,6) NULL
)
GO
