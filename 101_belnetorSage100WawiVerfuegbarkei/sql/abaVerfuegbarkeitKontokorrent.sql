-- Delivery priority of open orders per account, customer group or document type (101 BelegData.GetBelegeBeauftragendOffen:
-- an empty column matches every value, the lowest Prioritaet of the most specific row wins, no row gives 999)
CREATE TABLE abaVerfuegbarkeitKontokorrent (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    Kto varchar(255) NULL,
    Kundengruppe varchar(255) NULL,
    Kennzeichen varchar(255) NULL,
    Prioritaet int NULL
)
GO
