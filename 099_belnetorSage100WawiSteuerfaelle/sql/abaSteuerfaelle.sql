-- Tax cases of the extended tax cases (099/100): per company, shipping origin, invoice-recipient country and delivery
-- country the taxation (Besteuerung) and the tax-free text printed on the document.
CREATE TABLE abaSteuerfaelle (
    Mandant smallint NOT NULL,
    Abgangsort varchar(50) NOT NULL,
    RELand varchar(10) NOT NULL,
    LiefLand varchar(10) NOT NULL,
    Besteuerung int NOT NULL,
    IGSteuerfreiText varchar(2000) NULL,
    PRIMARY KEY (Mandant, Abgangsort, RELand, LiefLand)
)
GO
