-- 015 (MDE print decisions, MdeBasicFunctions.DruckprozessOL/CheckDruckprozesse): the print process of an MDE document
-- type for a target document type (BelegkennzeichenOL, '*' any), its kind (TypBelegkennzeichenOL, 0 any) and form
-- variant ('*' any).
CREATE TABLE abaMdeBelegartenDruckprozesse (
    Kennzeichen varchar(255) NOT NULL,
    BelegkennzeichenOL varchar(255) NOT NULL,
    TypBelegkennzeichenOL smallint NOT NULL,
    Formularvariante varchar(255) NOT NULL,
    Druckprozess int NOT NULL,
    PRIMARY KEY (Kennzeichen, BelegkennzeichenOL, TypBelegkennzeichenOL, Formularvariante)
)
GO
