-- 015 (MDE document types): the article release rules of the document types. MdeBelegart.InitSollbelegDetails reads them
-- under this name; the table is 010's abaMdeBelegartenFreigabeEinstellungenArtikel (010/sql), which 074 reads.
CREATE VIEW quateLixBelegartenFreigabeEinstellungenArtikel AS
SELECT Kennzeichen, Mandant, Artikelgruppe, Artikelnummer, AuspraegungId, Modus, Aktiv, Kommentar, ID
FROM abaMdeBelegartenFreigabeEinstellungenArtikel
GO
