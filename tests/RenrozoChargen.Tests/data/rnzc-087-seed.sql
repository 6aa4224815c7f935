-- Recipient tracing (087, RNZ-22): the product's work table of the batches reached from a batch, per connection, that
-- 025's ChargenEmpfaengerData fills; its DDL belongs to 025/sql, which the first commit lacks (stands here until 025/sql has it).
CREATE TABLE IF NOT EXISTS tdalnoViaNachweis (
    ConId int NOT NULL,
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Charge varchar(255) NOT NULL
)
GO
