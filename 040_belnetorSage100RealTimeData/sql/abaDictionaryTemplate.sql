-- 040 (macro ImportDictionary): the dictionary template that is copied into abaDictionary/abaDictionaryLanguages.
CREATE TABLE abaDictionaryTemplate (
    ID int NOT NULL,
    Ausdruck varchar(255) NOT NULL,
    PRIMARY KEY (ID)
)
GO
CREATE TABLE abaDictionaryTemplateLanguages (
    AusdruckID int NOT NULL,
    Sprache varchar(255) NOT NULL,
    Uebersetzung varchar(255) NULL,
    PRIMARY KEY (AusdruckID, Sprache)
)
GO
