-- Tables and procedures of belnetor.OfficeLine.Integration (011)
GO
-- Number counters of the add-ons, one per company and key (BasicFunctions.GetBelnetorTan).
CREATE TABLE obvetorTan (
    Mandant smallint NOT NULL,
    Schluessel varchar(255) NOT NULL,
    Wert int NOT NULL,
    PRIMARY KEY (Mandant, Schluessel)
)
GO
-- Reserves @Increment numbers of counter @Key of company @Mandant and returns the first of them in @Tan.
CREATE PROCEDURE obvetorGetTan
    @Mandant smallint, @Key varchar(255), @Increment int, @Tan int OUTPUT
AS
BEGIN
    UPDATE obvetorTan SET Wert = Wert + @Increment WHERE Mandant = @Mandant AND Schluessel = @Key
    IF (@@ROWCOUNT = 0)
    BEGIN
        INSERT INTO obvetorTan (Mandant, Schluessel, Wert) VALUES (@Mandant, @Key, @Increment)
    END
    SET @Tan = (SELECT Wert - @Increment + 1 FROM obvetorTan WHERE Mandant = @Mandant AND Schluessel = @Key)
END
GO
-- Date of the last automatic run per originator (BasicFunctions.Get/SetDatumAutomatischeVerarbeitung).
CREATE TABLE obvetorAutoVerarbeitenStatus (
    Mandant smallint NOT NULL,
    Verursacher varchar(255) NOT NULL,
    letzteVerarbeitung datetime NULL,
    PRIMARY KEY (Mandant, Verursacher)
)
GO
