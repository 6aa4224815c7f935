-- Per-user visibility of the disposition cockpit's detail panels (003 BenutzerEinstellungenUIData, read by 053's
-- DispositionPartModification).
CREATE TABLE abaDisBenutzerEinstellungenUI (
    Mandant smallint NOT NULL,
    Benutzer varchar(255) NOT NULL,
    MasterElement varchar(255) NOT NULL,
    DetailElement varchar(255) NOT NULL,
    Sichtbar smallint NULL,
    PRIMARY KEY (Mandant, Benutzer, MasterElement, DetailElement)
)
GO
