-- 074 (MdeBelegartHelper.ImportMdeBelegart, 077's template import): the templates of MDE document types, read as
-- abaMdeBelegarten rows (select *) and saved into abaMdeBelegarten; the settings a template carries.
CREATE TABLE abaMdeBelegartenTemplate (
    Kennzeichen varchar(255) NOT NULL,
    Bezeichnung varchar(255) NULL,
    Beschreibung varchar(255) NULL,
    Referenzfeld varchar(255) NULL,
    Standardtext varchar(255) NULL,
    StandardBelegartKennzeichen varchar(255) NULL,
    Aktiv smallint NULL,
    IstEKBeleg smallint NULL,
    IstVKBeleg smallint NULL,
    IstPPS smallint NULL,
    IstLagerbewegung smallint NULL,
    IstLagerumbuchung smallint NULL,
    IstInventur smallint NULL,
    IstSollBeleg smallint NULL,
    MengeArt int NULL,
    Command varchar(255) NULL,
    PRIMARY KEY (Kennzeichen)
)
GO
