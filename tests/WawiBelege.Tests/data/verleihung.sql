-- Seed for VLH-01 (120 macro ValidateBelegartVerleihung): a sales document type with rental effect (user field
-- USER_VerleihBewegungsartKennung = 1, Verleihung), one without, and a rental article with batch duty.
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, USER_VerleihBewegungsartKennung) VALUES ('VVM', 'Mietschein', 1), ('VVL', 'Lieferschein', 0)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Basismengeneinheit, Verkaufsmengeneinheit, UmrechnungsfaktorVK, Aktiv, USER_IstVerleihartikel, USER_VerleihungPartiepflicht)
VALUES ('PAL-1', 1, 'Europalette', 'Stk', 'Stk', 1, -1, -1, -1), ('A-100', 1, 'Schraube M8', 'Stk', 'Stk', 1, -1, 0, 0)
GO
