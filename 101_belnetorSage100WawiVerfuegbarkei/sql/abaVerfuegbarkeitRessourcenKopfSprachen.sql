-- The resource-list variant of an article per customer language (101 PpsData.GetPpsVariante: the customer's
-- USER_SpracheRessListe; an empty Sprache or '*' serves every language, the exact language wins).
CREATE TABLE abaVerfuegbarkeitRessourcenKopfSprachen (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Variante varchar(255) NOT NULL,
    Sprache varchar(255) NULL
)
GO
