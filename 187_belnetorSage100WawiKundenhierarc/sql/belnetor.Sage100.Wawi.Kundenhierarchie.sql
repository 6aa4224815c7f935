-- Tables of belnetor.Sage100.Wawi.Kundenhierarchie (187): the prepared customer-hierarchy statistics per connection
GO
CREATE TABLE tabaKundenhierarchieStatistik (
    Mandant smallint NOT NULL,
    ConnId int NOT NULL,
    Artikel varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    Matchcode varchar(255) NULL,
    ArtikelgruppeTempSelectKey varchar(255) NULL,
    Artikelgruppe varchar(255) NULL,
    Kunde varchar(255) NULL,
    Inlet varchar(255) NULL,
    Kontor varchar(255) NULL,
    Zentrale varchar(255) NULL,
    IntZentrale varchar(255) NULL,
    Menge2Umrechnung decimal(21,8) NULL,
    Menge2Einheit varchar(255) NULL,
    Menge2NKS int NULL,
    MengeUmrechnung decimal(21,8) NULL,
    MengeEinheit varchar(255) NULL,
    MengeNKS int NULL,
    Menge decimal(21,8) NULL,
    VergleichsMenge decimal(21,8) NULL,
    Umsatz decimal(21,8) NULL,
    VergleichsUmsatz decimal(21,8) NULL
)
GO
