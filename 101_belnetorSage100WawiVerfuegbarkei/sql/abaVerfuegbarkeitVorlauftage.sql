-- Lead days by postal code and shipping type (101 VorlauftagData.Get, when the customer has no USER_AnlieferungTage):
-- Plz and Versand may hold '*' wildcards, the most specific row wins.
CREATE TABLE abaVerfuegbarkeitVorlauftage (
    Mandant smallint NOT NULL,
    Plz varchar(255) NOT NULL,
    Versand varchar(255) NOT NULL,
    Vorlauftage smallint NULL,
    PRIMARY KEY (Mandant, Plz, Versand)
)
GO
