-- Run log of the scheduled tasks (belnetor.GeplanteAufgaben.Extensibility.TaskDBLogger)
CREATE TABLE abaGeplanteAufgabenLog (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LaufId varchar(36) NOT NULL,
    Mandant smallint NOT NULL,
    TaskKey varchar(100) NOT NULL,
    Parameter nvarchar(max) NULL,
    Zeitpunkt datetime NOT NULL,
    Status varchar(20) NOT NULL,
    Meldung nvarchar(max) NULL,
    Step int NOT NULL,
    Steps int NOT NULL
);
GO
