-- Licences of the add-ons (read by belnetor.OfficeLine.Wawi.abaTools.abaLicense)
CREATE TABLE abaLizenzen (
    Mandant smallint NOT NULL,
    SoftwareId smallint NOT NULL,
    Lizenznehmer varchar(100) NULL,
    Lizenzschluessel varchar(500) NULL,
    GueltigBis datetime NULL,
    Anzahl int NULL,
    Version smallint NULL,
    PRIMARY KEY (Mandant, SoftwareId)
)
