-- Results of the planning runs of 052's build engines (DisponierenResultData): one row per saved document or planning batch.
CREATE TABLE abaDisDisponierenResult (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    SessionId int NOT NULL,
    DispoTyp smallint NOT NULL,
    HauptId varchar(255) NULL,
    Benutzer varchar(255) NULL,
    Datum datetime NULL
)
GO
