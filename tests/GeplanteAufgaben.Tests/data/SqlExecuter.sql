-- Seed for the task SqlExecuter: a procedure that records each call with its company.
CREATE TABLE abaTestAufruf (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    Zeitpunkt datetime NOT NULL
)
GO
CREATE PROCEDURE dbo.abaTestAufrufSchreiben @Mandant smallint
AS
BEGIN
    INSERT INTO abaTestAufruf (Mandant, Zeitpunkt) VALUES (@Mandant, GETDATE())
END
GO
