-- 015 (MDE release): the release protocol (MdeProtokollItem.Save, one row per document and run, JobID from the TAN
-- abaMdeProtokoll).
CREATE TABLE abaMdeProtokoll (
    Mandant smallint NOT NULL,
    JobID int NOT NULL,
    ID int NOT NULL,
    ProtokollTyp int NULL,
    MdeMachineID varchar(255) NULL,
    MdeSessionId int NULL,
    MdeBelID bigint NULL,
    MdeBelegKennzeichen varchar(3) NULL,
    MdeBelegart varchar(255) NULL,
    Belegnummer varchar(50) NULL,
    Belegdatum datetime NULL,
    Belegjahr smallint NULL,
    BelegKennzeichen varchar(3) NULL,
    Belegart varchar(255) NULL,
    Empfaenger varchar(20) NULL,
    Matchcode varchar(255) NULL,
    Wkz varchar(3) NULL,
    BelegID int NULL,
    Anzahl1 int NULL,
    Anzahl2 int NULL,
    Betrag1 decimal(18, 4) NULL,
    Betrag2 decimal(18, 4) NULL,
    Fehlertext varchar(max) NULL,
    PRIMARY KEY (Mandant, JobID, ID)
)
GO

-- 015 (MDE release): the signature captured on the device, copied onto the ERP document it became
-- (MdeBuildAbfBelege.SaveUnterschriftToAbfBeleg, MdeBuildAbf.saveUnterschrift).
CREATE TABLE abaMdeEKBelege (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Unterschrift varbinary(max) NULL,
    UnterschriftFormat varchar(255) NULL,
    PRIMARY KEY (Mandant, BelID)
)
GO

CREATE TABLE abaMdeVKBelege (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Unterschrift varbinary(max) NULL,
    UnterschriftFormat varchar(255) NULL,
    PRIMARY KEY (Mandant, BelID)
)
GO

-- 015 (MDE target documents, MdeBelegConverterBaseAbf.GetMengenBelegfreigabe): base quantities that MDE documents hold
-- of one ERP process position (@VorPosID) through their position references of type @EkVk ('EK'/'VK'), not yet
-- processed: released = on target documents (IstSollBeleg), captured = on documents captured on a device; processed =
-- the quantity processed of all of them. @BelID, @Artikelnummer, @AuspraegungID, @AF are passed by the caller as well.
CREATE FUNCTION abaMdeGetMdeBelegMengeBasisFreigegeben (@Mandant smallint, @BelID int, @VorPosID int, @Artikelnummer varchar(255), @AuspraegungID int, @EkVk varchar(3), @AF smallint)
RETURNS decimal(21,8)
AS
BEGIN
    RETURN ISNULL((SELECT SUM(r.MengeBasis) FROM abaMdeBelegePositionenReferenz r INNER JOIN abaMdeBelege b
                     ON b.Mandant = r.Mandant AND b.MachineID = r.MachineID AND b.SessionID = r.SessionID AND b.MdeBelID = r.MdeBelID
                   WHERE r.Mandant = @Mandant AND r.VorPosID = @VorPosID AND r.ReferenzTyp = @EkVk
                     AND ISNULL(b.IstSollBeleg, 0) <> 0 AND ISNULL(b.IstVerarbeitet, 0) = 0 AND ISNULL(r.IstVerarbeitet, 0) = 0), 0)
END
GO

CREATE FUNCTION abaMdeGetMdeBelegMengeBasisErfasst (@Mandant smallint, @BelID int, @VorPosID int, @Artikelnummer varchar(255), @AuspraegungID int, @EkVk varchar(3), @AF smallint)
RETURNS decimal(21,8)
AS
BEGIN
    RETURN ISNULL((SELECT SUM(r.MengeBasis) FROM abaMdeBelegePositionenReferenz r INNER JOIN abaMdeBelege b
                     ON b.Mandant = r.Mandant AND b.MachineID = r.MachineID AND b.SessionID = r.SessionID AND b.MdeBelID = r.MdeBelID
                   WHERE r.Mandant = @Mandant AND r.VorPosID = @VorPosID AND r.ReferenzTyp = @EkVk
                     AND ISNULL(b.IstSollBeleg, 0) = 0 AND ISNULL(b.IstVerarbeitet, 0) = 0 AND ISNULL(r.IstVerarbeitet, 0) = 0), 0)
END
GO

CREATE FUNCTION abaMdeGetMdeBelegMengeBasisVerarbeitet (@Mandant smallint, @BelID int, @VorPosID int, @Artikelnummer varchar(255), @AuspraegungID int, @EkVk varchar(3), @AF smallint)
RETURNS decimal(21,8)
AS
BEGIN
    RETURN ISNULL((SELECT SUM(r.MengeVerarbeitet) FROM abaMdeBelegePositionenReferenz r
                   WHERE r.Mandant = @Mandant AND r.VorPosID = @VorPosID AND r.ReferenzTyp = @EkVk), 0)
END
GO

-- 015 (MdeBelegConverterBaseAbf.GetMengenBelegfreigabe, VK): the article's stock in its base unit over all storage
-- places.
CREATE FUNCTION abaMdeGetArtikelLagerbestanBME (@Mandant smallint, @Artikelnummer varchar(255), @AuspraegungID int)
RETURNS decimal(21,8)
AS
BEGIN
    RETURN ISNULL((SELECT SUM(Bestand) FROM ELBELORLagerplatzbestaende
                   WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND ISNULL(AuspraegungID, 0) = ISNULL(@AuspraegungID, 0)), 0)
END
GO

-- 015 (VK release): the stock left for releasing the article on sales document @BelID: its stock less what open MDE
-- documents of other sales documents hold of it.
CREATE FUNCTION abaMdeGetFreigabeVkBelegPosRestmenge (@Mandant smallint, @BelID int, @Artikelnummer varchar(255), @AuspraegungID int)
RETURNS decimal(21,8)
AS
BEGIN
    RETURN dbo.abaMdeGetArtikelLagerbestanBME(@Mandant, @Artikelnummer, @AuspraegungID)
         - ISNULL((SELECT SUM(r.MengeBasis) FROM abaMdeBelegePositionenReferenz r INNER JOIN abaMdeBelegePositionen p
                     ON p.Mandant = r.Mandant AND p.MachineID = r.MachineID AND p.SessionID = r.SessionID AND p.MdeBelID = r.MdeBelID AND p.MdeBelPosID = r.MdeBelPosID
                   INNER JOIN abaMdeBelege b
                     ON b.Mandant = r.Mandant AND b.MachineID = r.MachineID AND b.SessionID = r.SessionID AND b.MdeBelID = r.MdeBelID
                   WHERE r.Mandant = @Mandant AND r.ReferenzTyp = 'VK' AND r.ReferenzBelID <> @BelID
                     AND p.Artikelnummer = @Artikelnummer AND ISNULL(p.AuspraegungID, 0) = ISNULL(@AuspraegungID, 0)
                     AND ISNULL(b.IstVerarbeitet, 0) = 0 AND ISNULL(r.IstVerarbeitet, 0) = 0), 0)
END
GO

-- 015 (VK release, MdeBelegConverterAbfBelege stock check): -1 when the article may be released on sales document
-- @BelID (no stock keeping, or stock left for it), 0 when not.
CREATE FUNCTION abaMdeGetIstFreigabeVkBelegPosZulaessig (@Mandant smallint, @BelID int, @Artikelnummer varchar(255), @AuspraegungID int)
RETURNS smallint
AS
BEGIN
    RETURN CASE WHEN ISNULL((SELECT Lagerfuehrung FROM ELBELORArtikel WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer), 0) = 0 THEN -1
                WHEN dbo.abaMdeGetFreigabeVkBelegPosRestmenge(@Mandant, @BelID, @Artikelnummer, @AuspraegungID) > 0 THEN -1
                ELSE 0 END
END
GO

-- 015 (fill the picking store, MdeKommLagerFuellen / SqlMdeKommLagerFuellen): work rows per connection (ConnID) of the
-- stock found in the target store (per bin and article) and of its batches; cleared with the demand rows of
-- abaTmpMdeKommissionierlagerFuellen (010/sql).
CREATE TABLE abaTmpMdeKommissionierlagerFuellenBestand (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConnID int NULL,
    Mandant smallint NULL,
    PlatzID int NULL,
    Lagerkennung varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    BestandLager decimal(21,8) NULL,
    BestandBasis decimal(21,8) NULL,
    GesamtBestandLager decimal(21,8) NULL,
    GesamtBestandBasis decimal(21,8) NULL,
    UmrechnungsFaktorLME decimal(21,8) NULL,
    Basismengeneinheit varchar(255) NULL,
    Lagermengeneinheit varchar(255) NULL,
    DezimalstellenBasis smallint NULL,
    DezimalstellenLager smallint NULL
)
GO

CREATE TABLE abaTmpMdeKommissionierlagerFuellenBestandChargen (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConnID int NULL,
    Mandant smallint NULL,
    PlatzID int NULL,
    Lagerkennung varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Charge varchar(255) NULL,
    Verfallsdatum datetime NULL,
    BestandLager decimal(21,8) NULL,
    BestandBasis decimal(21,8) NULL
)
GO

-- 015 (MDE target documents, ColorDefinitionHelper / MdeBasicFunctions): colour of a target document or position
-- by a condition (Bedingung) on one of its properties (ObjectName: abaMdeBelege, …).
CREATE TABLE abaMdeFarbenSollBelege (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    ObjectName varchar(255) NULL,
    Eigenschaft varchar(255) NULL,
    Bedingung int NULL,
    Wert varchar(255) NULL,
    Type smallint NULL,
    FarbeId int NULL,
    FarbeIdHex varchar(255) NULL
)
GO

-- 015 (picking area transfers, MdeKommLagerUmlagerungsBelege): work rows per connection (ConnID) of the demand per
-- article against the stock of the source and target area, and of the quantities to move per source store.
CREATE TABLE abaTmpMdeKommissionierlagerFuellenUmlagerungBedarf (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConnID int NULL,
    Mandant smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    UmrechnungsFaktorLME decimal(21,8) NULL,
    Basismengeneinheit varchar(255) NULL,
    Lagermengeneinheit varchar(255) NULL,
    DezimalstellenBasis smallint NULL,
    DezimalstellenLager smallint NULL,
    SumDispoMenge decimal(21,8) NULL,
    SumBestandQuellbereichBME decimal(21,8) NULL,
    SumBestandZielbereichBME decimal(21,8) NULL
)
GO

CREATE TABLE abaTmpMdeKommissionierlagerFuellenUmlagerungLager (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConnID int NULL,
    Mandant smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    UmrechnungsFaktorLME decimal(21,8) NULL,
    Basismengeneinheit varchar(255) NULL,
    Lagermengeneinheit varchar(255) NULL,
    DezimalstellenBasis smallint NULL,
    DezimalstellenLager smallint NULL,
    MengeBasis decimal(21,8) NULL,
    MengeLager decimal(21,8) NULL,
    BelegMatchcode varchar(255) NULL,
    HerkunftslagerplatzID int NULL,
    ZiellagerplatzID int NULL
)
GO
