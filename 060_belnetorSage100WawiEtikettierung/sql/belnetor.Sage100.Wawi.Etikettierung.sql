-- 060 belnetor.Sage100.Wawi.Etikettierung: the label print queue (labels, their details, batch analyses and nutrition
-- values; IstGedruckt marks a printed label), the report/printer per article and account,
-- nutrition values and ingredients of articles, and the SGTIN serial counter of RFID tags (spAbaSGTIN).
CREATE TABLE abaDruckEtiketten (
    ID int NULL,
    DruckJobId int NULL,
    ConnID int NULL,
    Mandant smallint NULL,
    Artikelnummer varchar(max) NULL,
    ArtikelnummerBarcode varchar(max) NULL,
    ArtikelnummerBarcodeFormatiert varchar(max) NULL,
    ArtikelnummerBarcodeFNC1 varchar(max) NULL,
    AuspraegungId int NULL,
    Bezeichnung1 varchar(max) NULL,
    Bezeichnung2 varchar(max) NULL,
    Matchcode varchar(max) NULL,
    VariantenText varchar(max) NULL,
    Einzelpreis decimal(21,8) NULL,
    Wkz varchar(max) NULL,
    EinzelpreisEW decimal(21,8) NULL,
    WkzEW varchar(max) NULL,
    UmrechnungsfaktorVK decimal(21,8) NULL,
    UmrechnungsFaktorLME decimal(21,8) NULL,
    UmrechnungsfaktorVPVK decimal(21,8) NULL,
    Basismengeneinheit varchar(max) NULL,
    Lagermengeneinheit varchar(max) NULL,
    Verkaufsmengeneinheit varchar(max) NULL,
    VerpackungseinheitVK varchar(max) NULL,
    DezimalstellenBasis smallint NULL,
    DezimalstellenLager smallint NULL,
    DezimalstellenVK smallint NULL,
    DezimalstellenPreis smallint NULL,
    EANNummer varchar(max) NULL,
    EANNummerFormatiert varchar(max) NULL,
    EANNummerBarcode varchar(max) NULL,
    EANNummerBarcodeFormatiert varchar(max) NULL,
    Mandantenadresse varchar(max) NULL,
    ChargeSeriennummerModus smallint NULL,
    ChargeSeriennummer varchar(max) NULL,
    ChargeSeriennummerBarcode varchar(max) NULL,
    ChargeSeriennummerBarcodeFormatiert varchar(max) NULL,
    ChargeSeriennummerBarcodeFNC1 varchar(max) NULL,
    Verfallsdatum datetime NULL,
    VerfallsdatumFormatiert varchar(max) NULL,
    VerfallsdatumBarcode varchar(max) NULL,
    VerfallsdatumBarcodeFormatiert varchar(max) NULL,
    Dimensionstext varchar(max) NULL,
    Langtext varchar(max) NULL,
    Kto varchar(max) NULL,
    KtoArtikelnummer varchar(max) NULL,
    KtoBezeichnung1 varchar(max) NULL,
    KtoBezeichnung2 varchar(max) NULL,
    KtoVKPreis varchar(max) NULL,
    MitPreisDrucken smallint NULL,
    Lagerplatz int NULL,
    Lagerkennung varchar(max) NULL,
    Kurzbezeichnung varchar(max) NULL,
    Hersteller varchar(max) NULL,
    HArtikelnummer varchar(max) NULL,
    EtikettModus smallint NULL,
    Benutzername varchar(max) NULL,
    AnzahlEtiketten int NULL,
    Faktor decimal(21,8) NULL,
    Standardanzahl int NULL,
    DruckMitVorschau smallint NULL,
    BerichtName varchar(max) NULL,
    DruckerName varchar(max) NULL,
    NaehrwertHinweis varchar(max) NULL,
    NaehrwertZutaten varchar(max) NULL,
    NaehrwertZutatenRTF varchar(max) NULL,
    NaehrwertZutatenIsRichtext smallint NULL,
    NaehrwertMEProHundert varchar(max) NULL,
    NaehrwertMEProPortion varchar(max) NULL,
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
    Belegart varchar(max) NULL,
    Belegjahr int NULL,
    Belegnummer int NULL,
    BelegnummerFormatiert varchar(max) NULL,
    Belegdatum datetime NULL,
    Periode int NULL,
    A0Empfaenger varchar(max) NULL,
    A0Matchcode varchar(max) NULL,
    A0Adresse int NULL,
    A1Adresse int NULL,
    Referenznummer varchar(max) NULL,
    Referenzzeichen varchar(max) NULL,
    Lieferschein varchar(max) NULL,
    Menge decimal(21,8) NULL,
    Mengeneinheit varchar(max) NULL,
    Mengenart int NULL,
    Position varchar(max) NULL
)
GO
CREATE TABLE abaDruckEtikettenChargenAnalysen (
    ID int NULL,
    DruckJobId int NULL,
    ConnID int NULL,
    Mandant smallint NULL,
    MerkmalID int NULL,
    Bezeichnung varchar(max) NULL,
    Type smallint NULL,
    Nks smallint NULL,
    SollwertNum decimal(21,8) NULL,
    IstwertNum decimal(21,8) NULL,
    ToleranzAbsolutMinNum decimal(21,8) NULL,
    ToleranzAbsolutMaxNum decimal(21,8) NULL,
    SollwertText varchar(max) NULL,
    IstwertText varchar(max) NULL,
    ToleranzAbsolutMinText varchar(max) NULL,
    ToleranzAbsolutMaxText varchar(max) NULL,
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
    Bezeichnung varchar(max) NULL,
    IstFettSchrift smallint NULL,
    IstKursivSchrift smallint NULL,
    Nks int NULL,
    SortierIndex int NULL,
    WertProHundert decimal(21,8) NULL,
    WertProPortion decimal(21,8) NULL,
    Mengeneinheit varchar(max) NULL,
    Tagesbedarf decimal(21,8) NULL,
    ReferenzmengePortionProzent decimal(21,8) NULL,
    WertOperator varchar(max) NULL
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
    Zutaten varchar(max) NULL,
    ZutatenRTF varchar(max) NULL,
    ZutatenIstRichtext smallint NULL,
    Sprache varchar(255) NULL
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
