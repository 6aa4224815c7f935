-- 015 (MDE target documents): the colour rules of target documents and their positions (ColorDefinitionHelper,
-- MdeBasicFunctions.GetSollBelegFarbe/Hex): a row's field (Eigenschaft) compared with Wert by Bedingung gives the colour.
CREATE TABLE abaMdeFarbenSollBelege (
    Mandant smallint NOT NULL,
    ObjectName varchar(255) NOT NULL,
    Eigenschaft varchar(255) NOT NULL,
    Bedingung int NULL,
    Wert varchar(255) NULL,
    Type smallint NULL,
    FarbeId int NULL,
    FarbeIdHex varchar(255) NULL
)
GO
