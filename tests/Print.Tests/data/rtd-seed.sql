-- Seed for the RealTimeData macros of 040 (CORE-47, CORE-48, CORE-50): a dictionary template with two expressions,
-- company property 40029, and a procedure that logs its two parameters (for a new database: run once).
DELETE FROM abaDictionaryTemplate
GO
DELETE FROM abaDictionaryTemplateLanguages
GO
INSERT INTO abaDictionaryTemplate (ID, Ausdruck) VALUES (1, 'Lieferschein')
GO
INSERT INTO abaDictionaryTemplate (ID, Ausdruck) VALUES (2, 'Rechnung')
GO
INSERT INTO abaDictionaryTemplateLanguages (AusdruckID, Sprache, Uebersetzung) VALUES (1, 'en', 'Delivery note')
GO
INSERT INTO abaDictionaryTemplateLanguages (AusdruckID, Sprache, Uebersetzung) VALUES (2, 'en', 'Invoice')
GO
INSERT INTO abaDictionaryTemplateLanguages (AusdruckID, Sprache, Uebersetzung) VALUES (2, 'fr', 'Facture')
GO
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft = 40029
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 40029, 0, '*', '4')
GO
CREATE TABLE abaRtdTestLog (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Meldung varchar(255) NULL,
    Benutzer varchar(255) NULL
)
GO
CREATE PROCEDURE abaspRtdTestLog @Text varchar(255), @Benutzer varchar(255)
AS
BEGIN
    INSERT INTO abaRtdTestLog (Meldung, Benutzer) VALUES (@Text, @Benutzer)
END
GO
