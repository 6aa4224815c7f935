-- Export definitions of documents (149 ExportDefinitionData, ExportTrigger)
CREATE TABLE abaExportDefinition (
    Mandant smallint NOT NULL,
    ExportDefinitionId int NOT NULL,
    Caption varchar(100) NULL,
    DataSourceName varchar(255) NULL,
    FileName varchar(255) NULL,
    HasHeader smallint NULL,
    Separator varchar(5) NULL,
    Dezimaltrennzeichen varchar(5) NULL,
    Textbegrenzung varchar(5) NULL,
    Ansprechpartner varchar(100) NULL,
    EMailversand smallint NULL,
    EMailText varchar(4000) NULL,
    EMailKonfig varchar(255) NULL,
    CONSTRAINT PK_abaExportDefinition PRIMARY KEY (Mandant, ExportDefinitionId)
)
GO
CREATE TABLE abaExportDefinitionFields (
    Mandant smallint NOT NULL,
    ExportDefinitionId int NOT NULL,
    PositionIndex smallint NOT NULL,
    Caption varchar(100) NULL,
    Datatype smallint NULL,
    FieldName varchar(100) NULL,
    Format varchar(50) NULL,
    CONSTRAINT PK_abaExportDefinitionFields PRIMARY KEY (Mandant, ExportDefinitionId, PositionIndex)
)
GO
CREATE TABLE abaExportDefinitionTrigger (
    Mandant smallint NOT NULL,
    TriggerType varchar(10) NOT NULL,
    A0Konto varchar(20) NOT NULL,
    ExportDefinitionId int NOT NULL,
    CONSTRAINT PK_abaExportDefinitionTrigger PRIMARY KEY (Mandant, TriggerType, A0Konto)
)
GO
