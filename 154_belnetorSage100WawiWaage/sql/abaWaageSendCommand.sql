-- Commands to the checkweigher (start/pause/ende of a production order), read and marked by 154 WaageCommandData.
CREATE TABLE abaWaageSendCommand (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    BelId int NULL,
    WaageId int NULL,
    WaageCommand varchar(20) NULL,
    VerarbeitetAm datetime NULL
)
GO
