-- 060 belnetor.Sage100.Wawi.Etikettierung: the label print queue (labels, their details, batch analyses and nutrition
-- values; IstGedruckt marks a printed label), the report/printer per article and account,
-- nutrition values and ingredients of articles, and the SGTIN serial counter of RFID tags (spAbaSGTIN).
CREATE TABLE abaDruckEtiketten (
    ID int NULL,
    DruckJobId int NULL,
    ConnID int NULL,
    Mandant smallint NULL,
    Artikelnummer varchar(255) NULL,
    ArtikelnummerBarcode varchar(255) NULL,
    ArtikelnummerBarcodeFormatiert varchar(255) NULL,
    ArtikelnummerBarcodeFNC1 varchar(255) NULL,
    AuspraegungId int NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Matchcode varchar(255) NULL,
    VariantenText varchar(255) NULL,
    Einzelpreis decimal(21,8) NULL,
    Wkz varchar(255) NULL,
    EinzelpreisEW decimal(21,8) NULL,
    WkzEW varchar(255) NULL,
    UmrechnungsfaktorVK decimal(21,8) NULL,
    UmrechnungsFaktorLME decimal(21,8) NULL,
    UmrechnungsfaktorVPVK decimal(21,8) NULL,
    Basismengeneinheit varchar(255) NULL,
    Lagermengeneinheit varchar(255) NULL,
    Verkaufsmengeneinheit varchar(255) NULL,
    VerpackungseinheitVK varchar(255) NULL,
    DezimalstellenBasis smallint NULL,
    DezimalstellenLager smallint NULL,
    DezimalstellenVK smallint NULL,
    DezimalstellenPreis smallint NULL,
    EANNummer varchar(255) NULL,
    EANNummerFormatiert varchar(255) NULL,
    EANNummerBarcode varchar(255) NULL,
    EANNummerBarcodeFormatiert varchar(255) NULL,
    Mandantenadresse varchar(255) NULL,
    ChargeSeriennummerModus smallint NULL,
    ChargeSeriennummer varchar(255) NULL,
    ChargeSeriennummerBarcode varchar(255) NULL,
    ChargeSeriennummerBarcodeFormatiert varchar(255) NULL,
    ChargeSeriennummerBarcodeFNC1 varchar(255) NULL,
    Verfallsdatum datetime NULL,
    VerfallsdatumFormatiert varchar(255) NULL,
    VerfallsdatumBarcode varchar(255) NULL,
    VerfallsdatumBarcodeFormatiert varchar(255) NULL,
    Dimensionstext varchar(255) NULL,
    Langtext varchar(255) NULL,
    Kto varchar(255) NULL,
    KtoArtikelnummer varchar(255) NULL,
    KtoBezeichnung1 varchar(255) NULL,
    KtoBezeichnung2 varchar(255) NULL,
    KtoVKPreis varchar(255) NULL,
    MitPreisDrucken smallint NULL,
    Lagerplatz int NULL,
    Lagerkennung varchar(255) NULL,
    Kurzbezeichnung varchar(255) NULL,
    Hersteller varchar(255) NULL,
    HArtikelnummer varchar(255) NULL,
    EtikettModus smallint NULL,
    Benutzername varchar(255) NULL,
    AnzahlEtiketten int NULL,
    Faktor decimal(21,8) NULL,
    Standardanzahl int NULL,
    DruckMitVorschau smallint NULL,
    BerichtName varchar(255) NULL,
    DruckerName varchar(255) NULL,
    NaehrwertHinweis varchar(255) NULL,
    NaehrwertZutaten varchar(255) NULL,
    NaehrwertZutatenRTF varchar(255) NULL,
    NaehrwertZutatenIsRichtext smallint NULL,
    NaehrwertMEProHundert varchar(255) NULL,
    NaehrwertMEProPortion varchar(255) NULL,
    NaehrwertPortionMenge decimal(21,8) NULL,
    NaehrwertPortionMengeNks int NULL,
    IstGedruckt smallint NULL,
    IstTemporaer smallint NULL
)
GO
CREATE TABLE abaDruckEtikettenDetails (
    ID int NULL,
    DruckJobId int NULL,
    ConnID int NULL,
    Mandant smallint NULL,
    Erfassungsart smallint NULL,
    BelID int NULL,
    BelPosID int NULL,
    BelPosStID int NULL,
    ReferenzBelPosStID int NULL,
    Belegart varchar(255) NULL,
    Belegjahr int NULL,
    Belegnummer int NULL,
    BelegnummerFormatiert varchar(255) NULL,
    Periode int NULL,
    A0Empfaenger varchar(255) NULL,
    A0Matchcode varchar(255) NULL,
    A0Adresse int NULL,
    A1Adresse int NULL,
    Referenznummer varchar(255) NULL,
    Referenzzeichen varchar(255) NULL,
    Lieferschein varchar(255) NULL,
    Menge decimal(21,8) NULL,
    Mengeneinheit varchar(255) NULL,
    Mengenart int NULL,
    Position varchar(255) NULL
)
GO
CREATE TABLE abaDruckEtikettenChargenAnalysen (
    ID int NULL,
    DruckJobId int NULL,
    ConnID int NULL,
    Mandant smallint NULL,
    MerkmalID int NULL,
    Bezeichnung varchar(255) NULL,
    Type smallint NULL,
    Nks smallint NULL,
    SollwertNum decimal(21,8) NULL,
    IstwertNum decimal(21,8) NULL,
    ToleranzAbsolutMinNum decimal(21,8) NULL,
    ToleranzAbsolutMaxNum decimal(21,8) NULL,
    SollwertText varchar(255) NULL,
    IstwertText varchar(255) NULL,
    ToleranzAbsolutMinText varchar(255) NULL,
    ToleranzAbsolutMaxText varchar(255) NULL,
    SollwertDate datetime NULL,
    IstwertDate datetime NULL,
    ToleranzAbsolutMinDate datetime NULL,
    ToleranzAbsolutMaxDate datetime NULL
)
GO
CREATE TABLE abaDruckEtikettenNaehrwerte (
    ID int NULL,
    DruckJobId int NULL,
    ConnID int NULL,
    Mandant smallint NULL,
    NaehrwertId int NULL,
    NaehrwertParentId int NULL,
    Bezeichnung varchar(255) NULL,
    IstFettSchrift smallint NULL,
    IstKursivSchrift smallint NULL,
    Nks int NULL,
    SortierIndex int NULL,
    WertProHundert decimal(21,8) NULL,
    WertProPortion decimal(21,8) NULL,
    Mengeneinheit varchar(255) NULL,
    Tagesbedarf decimal(21,8) NULL,
    ReferenzmengePortionProzent decimal(21,8) NULL,
    WertOperator varchar(255) NULL
)
GO
CREATE TABLE abaArtikelEtikettenBerichtDrucker (
    Mandant smallint NULL,
    Id int NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungId int NULL,
    Kto varchar(255) NULL,
    Bericht varchar(255) NULL,
    Drucker varchar(255) NULL,
    Faktor decimal(21,8) NULL,
    FaktorEK decimal(21,8) NULL,
    FaktorVK decimal(21,8) NULL,
    FaktorPPS decimal(21,8) NULL,
    Standardanzahl int NULL
)
GO
CREATE TABLE abaNaehrwerte (
    Mandant smallint NULL,
    Id int NULL,
    ParentId int NULL,
    Bezeichnung varchar(255) NULL,
    Mengeneinheit varchar(255) NULL,
    Nks int NULL,
    SortierIndex int NULL,
    Tagesbedarf decimal(21,8) NULL,
    IstFettSchrift smallint NULL,
    IstKursivSchrift smallint NULL,
    IstPflichtfeld smallint NULL,
    IstDruck smallint NULL,
    WertOperator varchar(255) NULL
)
GO
CREATE TABLE abaNaehrwerteArtikel (
    Mandant smallint NULL,
    NaehrwertId int NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungId int NULL,
    IstFettSchrift smallint NULL,
    IstKursivSchrift smallint NULL,
    WertProHundert decimal(21,8) NULL,
    WertProPortion decimal(21,8) NULL,
    IstDruck smallint NULL,
    WertOperator varchar(255) NULL
)
GO
CREATE TABLE abaZutatenArtikel (
    Mandant smallint NULL,
    Id int NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungId int NULL,
    Zutaten varchar(255) NULL,
    ZutatenRTF varchar(255) NULL,
    ZutatenIstRichtext smallint NULL
)
GO
CREATE TABLE abaSGTINSerial (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    Serial int NOT NULL,
    PRIMARY KEY (Mandant, Artikelnummer)
)
GO
CREATE PROCEDURE spAbaSGTIN @Mandant smallint, @Artikel varchar(255), @Serial int OUTPUT
AS
BEGIN
    IF NOT EXISTS (SELECT 1 FROM abaSGTINSerial WHERE Mandant = @Mandant AND Artikelnummer = @Artikel)
        INSERT INTO abaSGTINSerial (Mandant, Artikelnummer, Serial) VALUES (@Mandant, @Artikel, 0)
    UPDATE abaSGTINSerial SET Serial = Serial + 1 WHERE Mandant = @Mandant AND Artikelnummer = @Artikel
    SELECT @Serial = Serial FROM abaSGTINSerial WHERE Mandant = @Mandant AND Artikelnummer = @Artikel
END
GO
