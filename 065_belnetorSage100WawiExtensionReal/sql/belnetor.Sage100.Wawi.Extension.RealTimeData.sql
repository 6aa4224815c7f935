-- Tables of belnetor.Sage100.Wawi.Extension.RealTimeData (065): the picking zones the print lists
GO
CREATE TABLE abaMdeKommissionierzonen (
    Mandant smallint NOT NULL,
    Kommissionierzone varchar(255) NOT NULL,
    Matchcode varchar(255) NULL,
    Aktiv smallint NULL,
    PRIMARY KEY (Mandant, Kommissionierzone)
)
GO
