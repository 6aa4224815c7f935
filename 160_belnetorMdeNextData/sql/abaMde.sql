-- Tables of the MDE add-on (aba*) that 160 belnetor.MdeNext.Data reads and writes (MdeNext server).
-- Plainest form: the columns the entity classes and statements use; key columns as the [Key] properties.
-- T-SQL for SQL Server; statements separated by GO lines. Tables the app reads from its synced database (122) carry
-- the rowversion column [Timestamp] that the incremental sync (117) filters on.

CREATE TABLE abaAiSchema (
    AiSchemaID int NOT NULL,
    Bezeichnung varchar(255) NULL,
    IstStandard smallint NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (AiSchemaID)
)
GO

CREATE TABLE abaAiSchemaDetails (
    AiSchemaID int NOT NULL,
    AI varchar(255) NOT NULL,
    Bezeichnung varchar(255) NULL,
    Kurzbezeichnung varchar(255) NULL,
    BezeichnerLaenge int NULL,
    PlatzhalterLaenge int NULL,
    AnbruchLaenge int NULL,
    DatenLaenge int NULL,
    Typ int NULL,
    VariableDatenLaenge smallint NULL,
    HerkunftID int NULL,
    Pflichtfeld smallint NULL,
    Aenderbar smallint NULL,
    Cache smallint NULL,
    Format varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (AiSchemaID, AI)
)
GO

CREATE TABLE abaAiSchemaDetailsHerkunft (
    HerkunftID int NOT NULL,
    Typ int NULL,
    Wert varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (HerkunftID)
)
GO

CREATE TABLE abaAktiveChargen (
    Arbeitsplatz varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    BeginnBearbeiter varchar(255) NULL,
    Mandant smallint NULL,
    BeginnDatum datetime NULL,
    EndeDatum datetime NULL,
    EndeBearbeiter varchar(255) NULL,
    Charge varchar(255) NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    RowGuid uniqueidentifier NULL,
    FaBelID int NULL,
    AuspraegungID int NULL,
    RecordId int NOT NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (RecordId)
)
GO

CREATE TABLE abaAnalysenMerkmale (
    Mandant smallint NOT NULL,
    MerkmalID int NOT NULL,
    Bezeichnung varchar(255) NULL,
    MerkmalGruppe int NULL,
    Testmethode varchar(255) NULL,
    Aktiv smallint NULL,
    Nks smallint NULL,
    Type smallint NULL,
    Size int NULL,
    ComboBoxMode smallint NULL,
    ComboBoxSource varchar(255) NULL,
    ComboBoxLimitToList smallint NULL,
    Nullable smallint NULL,
    AnzeigeIndex int NULL,
    MitProbenPalette smallint NULL,
    MitProbenQuelle smallint NULL,
    IstBewertungRelativ smallint NULL,
    MDE smallint NULL,
    MitBelegdruck smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, MerkmalID)
)
GO

CREATE TABLE abaArtikelAnalysenMerkmale (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    MerkmalID int NOT NULL,
    Testmethode varchar(255) NULL,
    AnalyseIntervall smallint NULL,
    AnalyseIntervallCounter smallint NULL,
    SollwertNum decimal(21,8) NULL,
    ToleranzAbsolutMinNum decimal(21,8) NULL,
    ToleranzAbsolutMaxNum decimal(21,8) NULL,
    SollwertText varchar(255) NULL,
    ToleranzAbsolutMinText varchar(255) NULL,
    ToleranzAbsolutMaxText varchar(255) NULL,
    SollwertDate datetime NULL,
    ToleranzAbsolutMinDate datetime NULL,
    ToleranzAbsolutMaxDate datetime NULL,
    Vererbbar smallint NULL,
    MDE smallint NULL,
    MitBelegdruck smallint NULL,
    AuspraegungID int NOT NULL,
    ArtMerkmal varchar(255) NULL,
    Sollwert varchar(255) NULL,
    ToleranzAbsolutMin varchar(255) NULL,
    ToleranzAbsolutMax varchar(255) NULL,
    AnalyseIntervallModus smallint NULL,
    PflichtwertModus smallint NULL,
    AnzeigeIndex smallint NULL,
    Aktiv smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Artikelnummer, AuspraegungID, MerkmalID)
)
GO

CREATE TABLE abaArtikelEAN (
    Mandant smallint NOT NULL,
    Artikel varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    EANNummer varchar(255) NOT NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Artikel, AuspraegungID, EANNummer)
)
GO

CREATE TABLE abaArtikelKundenRestlaufzeiten (
    Artikelnummer varchar(255) NOT NULL,
    Kundengruppe varchar(255) NOT NULL,
    Kundennummer varchar(255) NOT NULL,
    Artikelgruppe varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    MinRestlaufzeit int NULL,
    RestlaufzeitModus smallint NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Artikelnummer, Kundengruppe, Kundennummer, Artikelgruppe, Mandant)
)
GO

CREATE TABLE abaArtikelLadungstraeger (
    Mandant smallint NOT NULL,
    AuspraegungID int NOT NULL,
    Typ smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    Ladungstraeger varchar(255) NOT NULL,
    AnzahlFaktor int NULL,
    Berechnungsart smallint NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, AuspraegungID, Typ, Artikelnummer, Ladungstraeger)
)
GO

CREATE TABLE abaAustauschArtikel (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    AustauschArtikelnummer varchar(255) NOT NULL,
    AustauschAuspraegungID int NOT NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Artikelnummer, AuspraegungID, AustauschArtikelnummer, AustauschAuspraegungID)
)
GO

CREATE TABLE abaDictionary (
    ID int NOT NULL,
    Ausdruck varchar(255) NOT NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (ID, Ausdruck)
)
GO

CREATE TABLE abaDictionaryLanguages (
    AusdruckID int NOT NULL,
    Sprache varchar(255) NOT NULL,
    Uebersetzung varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (AusdruckID, Sprache)
)
GO

CREATE TABLE abaEigenschaften (
    Mandant smallint NOT NULL,
    Typ smallint NOT NULL,
    Eigenschaft int NOT NULL,
    Bereich varchar(255) NOT NULL,
    Bezeichnung varchar(255) NULL,
    Wert varchar(255) NULL,
    Datentyp smallint NULL,
    Cache smallint NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Typ, Eigenschaft, Bereich)
)
GO

CREATE TABLE abaLadungstraeger (
    Mandant smallint NOT NULL,
    Ladungstraeger varchar(255) NOT NULL,
    Bezeichnung varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Laenge decimal(21,8) NULL,
    Breite decimal(21,8) NULL,
    Hoehe decimal(21,8) NULL,
    WandHoehe decimal(21,8) NULL,
    Gewicht decimal(21,8) NULL,
    Gewichtsfaktor decimal(21,8) NULL,
    Lademeter decimal(21,8) NULL,
    Artikelnummer varchar(255) NULL,
    Aktiv smallint NULL,
    Typ smallint NOT NULL,
    IstMDE smallint NULL,
    Volumen decimal(21,8) NULL,
    Raumgewicht decimal(21,8) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Ladungstraeger, Typ)
)
GO

CREATE TABLE abaMdeArbeitsplaetze (
    Mandant smallint NOT NULL,
    Arbeitsplatz varchar(255) NOT NULL,
    Matchcode varchar(255) NULL,
    Aktiv smallint NULL,
    DruckerEK varchar(255) NULL,
    DruckerVK varchar(255) NULL,
    DruckerLager varchar(255) NULL,
    DruckerPps varchar(255) NULL,
    DruckerKom varchar(255) NULL,
    EtikettKom varchar(255) NULL,
    DruckerMischpalette varchar(255) NULL,
    EtikettMischpalette varchar(255) NULL,
    DruckerVaterpalette varchar(255) NULL,
    EtikettVaterpalette varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Arbeitsplatz)
)
GO

CREATE TABLE abaMdeBelegarten (
    Kennzeichen varchar(255) NOT NULL,
    Bezeichnung varchar(255) NULL,
    Referenzfeld varchar(255) NULL,
    Standardtext varchar(255) NULL,
    IstEKBeleg smallint NULL,
    IstVKBeleg smallint NULL,
    IstBestellDispo smallint NULL,
    IstLagerbewegung smallint NULL,
    IstInventur smallint NULL,
    IstOhneEmpfaenger smallint NULL,
    ChargenpflichtModus smallint NULL,
    NachweispflichtModus smallint NULL,
    Bestandswirkung smallint NULL,
    StandardBelegartKennzeichen varchar(255) NULL,
    StandardBelegartBezeichnung varchar(255) NULL,
    IstAutoVerarbeiten smallint NULL,
    IstSammelbeleg smallint NULL,
    MitTransporteinheit smallint NULL,
    IstLagerumbuchung smallint NULL,
    Anzeigeindex smallint NULL,
    MehrfachePalettenInBelegZulaessig smallint NULL,
    MehrfachePalettenInBelegPosZulaessig smallint NULL,
    Aktiv smallint NULL,
    NichtVorhandenePalettenZulaessig smallint NULL,
    IstSonderBeleg smallint NULL,
    IstLagerplatzAenderbar smallint NULL,
    IstNeuePaletteAnlegenZulaessig smallint NULL,
    VorschlagLagerplatz smallint NULL,
    GrundlageID int NULL,
    IstKommissionierung smallint NULL,
    IstPalettenFreigabe smallint NULL,
    IstPPS smallint NULL,
    IstPpsRueckmeldung smallint NULL,
    IstPpsVerladungVK smallint NULL,
    MdeFolgeBelegart varchar(255) NULL,
    MitDialogUserFields smallint NULL,
    IstAktiveCharge smallint NULL,
    MaxMenge int NULL,
    abaMitLadungstraeger smallint NULL,
    IstChargenWareneinsatz smallint NULL,
    IstZeitErfassung smallint NULL,
    InfoLabel1 varchar(255) NULL,
    InfoField1 varchar(255) NULL,
    IstInfoField1Aenderbar smallint NULL,
    InfoLabel2 varchar(255) NULL,
    InfoField2 varchar(255) NULL,
    IstInfoField2Aenderbar smallint NULL,
    IstMDEBelegNichtSpeichern smallint NULL,
    IstLagerBestandAnzeigeDialog smallint NULL,
    IstLagerBestandAnzeigeInMengeFeld smallint NULL,
    MitPruefungAeltestesVerfallsdatum smallint NULL,
    MitMHDListeBeiArtikelEingabe smallint NULL,
    DefaultEmpfaenger varchar(255) NULL,
    PruefPalInBest int NULL,
    DefaultLadungstraeger varchar(255) NULL,
    MitPalettenPicken smallint NULL,
    PalInPalWirkung int NULL,
    MengeArt int NULL,
    IstLagerbestandPruefen int NULL,
    DefaultZiellagerplatzID int NULL,
    MitUnterschrift smallint NULL,
    MitPreis smallint NULL,
    MitChargenAnalysen smallint NULL,
    StammdatenAendern smallint NULL,
    OnlineEtikettierung smallint NULL,
    IstSollBeleg smallint NULL,
    SollBelegBrowserID int NULL,
    IstFalscheArtikelZulaessig smallint NULL,
    MitSollChargen int NULL,
    SelektionSollBelege int NULL,
    SelektionSollBelegPositionen int NULL,
    IstSollPositionenZusammenfassen smallint NULL,
    MaxAnzahlPositionen int NULL,
    MinAnzahlPositionen int NULL,
    GesperrteLagerplaetzeZulaessig smallint NULL,
    IstVersandVK smallint NULL,
    PpsLagerplatzFestlegen smallint NULL,
    ZielbelegFortsetzenModus smallint NULL,
    MitZielLagerAbfrage int NULL,
    SeriennummernWareneinsatzModus smallint NULL,
    OnlineKommissionierungModus smallint NULL,
    AnzeigeGruppe smallint NULL,
    ScanModus smallint NULL,
    VersandVKBrowserID int NULL,
    OnlineProduktionModus smallint NULL,
    SollVersandeinheitenModus smallint NULL,
    SollSeriennummernModus smallint NULL,
    ToleranzPruefung smallint NULL,
    ArtikelZuLagerplatzModus smallint NULL,
    SollbelegSperrModus smallint NULL,
    MengeAenderbarModus smallint NULL,
    IstPositionAutoBestaetigen smallint NULL,
    FreigabeStatusZulaessigModus smallint NULL,
    ChargenAnalysenModus smallint NULL,
    ZeiterfassungModus smallint NULL,
    MengenVorschlagModus smallint NULL,
    ZiellagerAbfrageModus smallint NULL,
    Collipflicht smallint NULL,
    DefaultEntnahmeLagerplatzID int NULL,
    LabelCaptionSearchField varchar(255) NULL,
    SollChargenModus smallint NULL,
    MultiBelegModus smallint NULL,
    LadungstraegerAbfrageModus smallint NULL,
    LadungstraegerAbfrageModusPosition smallint NULL,
    OnlineAbfBelegModus smallint NULL,
    OnlineAbfBelegModusTage smallint NULL,
    IstEmpfaengerAutoBestaetigen smallint NULL,
    PositionInfoDetailAnzeige varchar(255) NULL,
    BelegInfoDetailAnzeige varchar(255) NULL,
    OnlinekommissionierungMasterModus smallint NULL,
    DefaultLadungstraegerMaster varchar(255) NULL,
    SollbelegView varchar(255) NULL,
    IstMultibeleg smallint NULL,
    MitNachweispflicht smallint NULL,
    RowGuid uniqueidentifier NULL,
    GesperrtePalettenZulaessig smallint NULL,
    IstPalettenPositionAutoBestaetigen smallint NULL,
    IstDruckQuellPalettenetikett smallint NULL,
    IstDruckZielPalettenetikett smallint NULL,
    IstDruckPalettenProtokoll smallint NULL,
    MitDialogVerfallsdatum smallint NULL,
    MitUserFields smallint NULL,
    IstUnfertigenSollBelegFortsetzen smallint NULL,
    PalettenAendern int NULL,
    IstPalettenLagerplatzAktualisieren smallint NULL,
    IstVerteiltePalettenZusammenfassen smallint NULL,
    IstSeriennummernInPalettenEinfuegen smallint NULL,
    istVerarbeitenNOP smallint NULL,
    ExportDefinitionId int NULL,
    IstMengeArtikelAenderbar smallint NULL,
    MitPalettenSplit smallint NULL,
    Command varchar(255) NULL,
    PositionMitFarbe smallint NULL,
    StuecklistenModusPSL smallint NULL,
    StuecklistenModusHSL smallint NULL,
    StuecklistenModusRL smallint NULL,
    IstSollbelegNichtSperren smallint NULL,
    MitPositionsReferenzen smallint NULL,
    Reservierung smallint NULL,
    Beschreibung varchar(255) NULL,
    MengePalettenAenderbarModus smallint NULL,
    BerichtMdebeleg varchar(255) NULL,
    LosgroesseModus smallint NULL,
    ToleranzModus smallint NULL,
    BerichtMdeProtokoll varchar(255) NULL,
    BerichtMdeProtokollDruckModus smallint NULL,
    DruckZielPalettenetikettModus smallint NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Kennzeichen)
)
GO

CREATE TABLE abaMdeBelegartenAnzeigeGruppen (
    ID int NOT NULL,
    Mandant smallint NOT NULL,
    Matchcode varchar(255) NULL,
    FarbeIdHex varchar(255) NULL,
    SymbolTyp smallint NULL,
    AnzeigeIndex smallint NULL,
    Aktiv int NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (ID, Mandant)
)
GO

CREATE TABLE abaMdeBelegartenArtikel (
    Mandant smallint NULL,
    Kennzeichen varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    ID int NOT NULL,
    Mengenvorschlag decimal(21,8) NULL,
    Aktiv int NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (ID)
)
GO

CREATE TABLE abaMdeBelegartenEvents (
    EventId INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Kennzeichen varchar(255) NULL,
    Priority smallint NULL,
    Matchcode varchar(255) NULL,
    Event varchar(255) NULL,
    Parameter varchar(255) NULL,
    StoredProcedure varchar(255) NULL,
    Aktiv smallint NULL,
    [Timestamp] rowversion
)
GO

CREATE TABLE abaMdeBelegartenEventsSQL (
    EventID int NOT NULL,
    Matchcode varchar(255) NULL,
    Event varchar(255) NULL,
    Priority smallint NULL,
    SqlAbfrage varchar(255) NULL,
    SqlParameter varchar(255) NULL,
    SqlAbfrageTyp varchar(255) NULL,
    Meldung varchar(255) NULL,
    MeldungTyp smallint NULL,
    MeldungIcon smallint NULL,
    MeldungDefaultButton smallint NULL,
    MeldungProperty smallint NULL,
    Aktiv int NULL,
    MessageAudioDateiName varchar(255) NULL,
    Kennzeichen varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (EventID)
)
GO

CREATE TABLE abaMdeBelegartenMessages (
    ID int NOT NULL,
    Belegkennzeichen varchar(255) NOT NULL,
    Type smallint NULL,
    Icon smallint NULL,
    [Default] int NULL,
    Property int NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (ID, Belegkennzeichen)
)
GO

CREATE TABLE abaMdeBelegartenUser (
    Mandant smallint NOT NULL,
    Kennzeichen varchar(255) NOT NULL,
    UserName varchar(255) NOT NULL,
    Arbeitsplatz varchar(255) NOT NULL,
    Aktiv smallint NULL,
    SecurityLevel smallint NULL,
    RowGuid uniqueidentifier NULL,
    DruckerKom varchar(255) NULL,
    EtikettKom varchar(255) NULL,
    DruckerMischpalette varchar(255) NULL,
    EtikettMischpalette varchar(255) NULL,
    DruckerVaterpalette varchar(255) NULL,
    EtikettVaterpalette varchar(255) NULL,
    DruckerPps varchar(255) NULL,
    EtikettPps varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Kennzeichen, UserName, Arbeitsplatz)
)
GO

CREATE TABLE abaMdeBelegartenUserFavoriten (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Kennzeichen varchar(255) NULL,
    UserName varchar(255) NULL,
    Typ smallint NULL,
    SortierIndex smallint NULL,
    FarbeIdHex varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Wert varchar(255) NULL,
    [Timestamp] rowversion
)
GO

CREATE TABLE abaMdeBelegartenUserFields (
    Mandant smallint NOT NULL,
    Kennzeichen varchar(255) NOT NULL,
    Class varchar(255) NOT NULL,
    Field varchar(255) NOT NULL,
    Aktiv smallint NULL,
    Sortierung smallint NULL,
    AnzeigeModus smallint NOT NULL,
    AnzahlZeilen smallint NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Kennzeichen, Class, Field, AnzeigeModus)
)
GO

CREATE TABLE abaMdeBelege (
    MachineID varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    SessionID int NOT NULL,
    MdeBelID bigint NOT NULL,
    MdeBelegkennzeichen varchar(255) NULL,
    MdeBelegart varchar(255) NULL,
    Belegkennzeichen varchar(255) NULL,
    Belegart varchar(255) NULL,
    VorgangID int NULL,
    Empfaenger varchar(255) NULL,
    Belegdatum datetime NULL,
    MdeErfasser varchar(255) NULL,
    Bearbeiter varchar(255) NULL,
    Kostenstelle varchar(255) NULL,
    Kostentraeger varchar(255) NULL,
    AnzahlGesamtElemente int NULL,
    RowGuid uniqueidentifier NULL,
    Status smallint NULL,
    StatusBearbeiter varchar(255) NULL,
    StatusDatum datetime NULL,
    Referenznummer varchar(255) NULL,
    ReferenzBelID int NULL,
    ReferenzA0Empfaenger varchar(255) NULL,
    ReferenzA1AdressNr int NULL,
    A1Anrede varchar(255) NULL,
    A1Name1 varchar(255) NULL,
    A1Name2 varchar(255) NULL,
    A1Zusatz varchar(255) NULL,
    A1Strasse varchar(255) NULL,
    A1PLZ varchar(255) NULL,
    A1Ort varchar(255) NULL,
    A1Land varchar(255) NULL,
    Versandart varchar(255) NULL,
    Lieferbedingung varchar(255) NULL,
    BelIdELBELOR int NULL,
    IstSollBeleg smallint NULL,
    MdeFehler varchar(255) NULL,
    Memo varchar(max) NULL,
    Transporteinheit varchar(255) NULL,
    IstVerarbeitet smallint NULL,
    MdeWarnungen varchar(255) NULL,
    IstBearbeitet smallint NULL,
    EmpfaengerILN varchar(255) NULL,
    Bestellnummer varchar(255) NULL,
    TransporteinheitSchliessen smallint NULL,
    InBearbeitung varchar(255) NULL,
    Liefertermin datetime NULL,
    BelegnummerELBELOR varchar(255) NULL,
    FaBelID int NULL,
    Projektnummer varchar(255) NULL,
    ProjektMatchcode varchar(255) NULL,
    Endtermin datetime NULL,
    AnzahlPositionen int NULL,
    IstSammelbeleg smallint NULL,
    ReferenzTyp varchar(255) NULL,
    FarbeID int NULL,
    DefaultZiellagerplatzID int NULL,
    Matchcode varchar(255) NULL,
    Unterschrift varbinary(max) NULL,
    UnterschriftFormat varchar(255) NULL,
    Belegjahr smallint NULL,
    MdeErfassungDauer decimal(21,8) NULL,
    MdeErfassungBeginn datetime NULL,
    MdeErfassungEnde datetime NULL,
    ReferenzMachineId varchar(255) NULL,
    ReferenzSessionId int NULL,
    ReferenzMdeBelId bigint NULL,
    ZielbelegDrucken smallint NULL,
    LagerPlatzID int NULL,
    SperrStatus smallint NULL,
    ScanModus smallint NULL,
    FarbeIdHex varchar(255) NULL,
    Standort varchar(255) NULL,
    Arbeitsplatz varchar(255) NULL,
    MdeBelPosID int NULL,
    LagerjobID int NULL,
    IstAutoFreigabe smallint NULL,
    PalettenDruckJobId int NULL,
    VerarbeitetStartdatum datetime NULL,
    VerarbeitetEndedatum datetime NULL,
    GedrucktStartdatum datetime NULL,
    GedrucktEndedatum datetime NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (MachineID, Mandant, SessionID, MdeBelID)
)
GO

CREATE TABLE abaMdeBelegeBilder (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    SessionID int NULL,
    MdeBelID bigint NULL,
    MdeBelPosID int NULL,
    MachineID varchar(255) NULL,
    Bild varbinary(max) NULL,
    BildTyp smallint NULL,
    BildText varchar(max) NULL,
    [Timestamp] rowversion
)
GO

CREATE TABLE abaMdeBelegeLadungstraeger (
    Mandant smallint NOT NULL,
    SessionID int NOT NULL,
    MdeBelID bigint NOT NULL,
    MachineID varchar(255) NOT NULL,
    Ladungstraeger varchar(255) NOT NULL,
    Verursacher smallint NOT NULL,
    IstHauptLadungstraeger smallint NULL,
    Anzahl int NULL,
    Gewicht decimal(21,8) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, SessionID, MdeBelID, MachineID, Ladungstraeger, Verursacher)
)
GO

CREATE TABLE abaMdeBelegePositionen (
    Mandant smallint NOT NULL,
    MachineID varchar(255) NOT NULL,
    SessionID int NOT NULL,
    MdeBelID bigint NOT NULL,
    MdeBelPosID int NOT NULL,
    PosIndex int NULL,
    Artikelnummer varchar(255) NULL,
    EANNummer varchar(255) NULL,
    AuspraegungID int NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Liefertermin datetime NULL,
    Menge decimal(21,8) NULL,
    Mengeneinheit varchar(255) NULL,
    MengeArt smallint NULL,
    LagerPlatzID int NULL,
    Einzelpreis decimal(21,8) NULL,
    Rabatt decimal(21,8) NULL,
    Rabattbetrag decimal(21,8) NULL,
    Nachweispflicht smallint NULL,
    Chargenpflicht smallint NULL,
    Status smallint NULL,
    MdeFehler varchar(255) NULL,
    Memo varchar(max) NULL,
    Gesamtpreis decimal(21,8) NULL,
    HerkunftsLPKennung int NULL,
    ZielLPKennung int NULL,
    MengeBasis decimal(21,8) NULL,
    MengeVerarbeitet decimal(21,8) NULL,
    SollbelegBelPosId int NULL,
    PosType smallint NULL,
    RowGuid uniqueidentifier NULL,
    FarbeID int NULL,
    IstEinzelpreisManuell smallint NULL,
    StuecklistenTyp smallint NULL,
    MdeBelPosStID int NULL,
    MengeFaktor decimal(21,8) NULL,
    IstErsatzartikel smallint NULL,
    PalettenEtikettAnzahl int NULL,
    MitUebernameInArtikelstamm smallint NULL,
    SollmengeHandelseinheitJePalette decimal(21,8) NULL,
    MdeErfassungBeginn datetime NULL,
    MdeErfassungEnde datetime NULL,
    MdeErfassungDauer decimal(21,8) NULL,
    MdeErfassungPauseBeginn datetime NULL,
    MdeErfassungPauseEnde datetime NULL,
    MdeErfassungPauseDauer decimal(21,8) NULL,
    MengeBasisMin decimal(21,8) NULL,
    MengeBasisMax decimal(21,8) NULL,
    ZielSeriennummer varchar(255) NULL,
    MengeUmrechnung decimal(21,8) NULL,
    MengeNKS smallint NULL,
    MengeBasiseinheit varchar(255) NULL,
    MengeBasisNKS smallint NULL,
    InBearbeitung varchar(255) NULL,
    SperrStatus smallint NULL,
    BearbeitetVon varchar(255) NULL,
    FarbeIdHex varchar(255) NULL,
    ScanValue varchar(255) NULL,
    MdeWarnungen varchar(max) NULL,
    Ladungstraeger varchar(255) NULL,
    USER_ColliAnzahl int NULL,
    USER_KommissionierPrio int NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID)
)
GO

CREATE TABLE abaMdeBelegePositionenLadungstraeger (
    Mandant smallint NOT NULL,
    SessionID int NOT NULL,
    MdeBelID bigint NOT NULL,
    MdeBelPosID int NOT NULL,
    Ladungstraeger varchar(255) NOT NULL,
    Typ smallint NOT NULL,
    IstHauptLadungstraeger smallint NULL,
    Anzahl int NULL,
    Gewicht decimal(21,8) NULL,
    MachineID varchar(255) NOT NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, SessionID, MdeBelID, MdeBelPosID, Ladungstraeger, Typ, MachineID)
)
GO

CREATE TABLE abaMdeBelegePositionenReferenz (
    Mandant smallint NOT NULL,
    SessionID int NOT NULL,
    MdeBelID bigint NOT NULL,
    MdeBelPosID int NOT NULL,
    ReferenzBelPosID int NOT NULL,
    Menge decimal(21,8) NULL,
    MengeBasis decimal(21,8) NULL,
    MengeVerarbeitet decimal(21,8) NULL,
    VorPosID int NULL,
    RowGuid uniqueidentifier NULL,
    Liefertermin datetime NULL,
    Kostenstelle varchar(255) NULL,
    Kostentraeger varchar(255) NULL,
    MdeFehler varchar(255) NULL,
    BelPosIdELBELOR int NULL,
    ReferenzBelID int NULL,
    ReferenzA0Empfaenger varchar(255) NULL,
    ReferenzA1AdressNr int NULL,
    Referenznummer varchar(255) NULL,
    ReferenzTyp varchar(255) NULL,
    IstVerarbeitet smallint NULL,
    ReferenzBelPosStID int NOT NULL,
    MachineID varchar(255) NOT NULL,
    MdeWarnungen varchar(max) NULL,
    MengeBasisGescannt decimal(21,8) NULL,
    BelIdELBELOR int NULL,
    BelegnummerELBELOR varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID)
)
GO

CREATE TABLE abaMdeBelegePositionenReferenzCh (
    Mandant smallint NOT NULL,
    SessionID int NOT NULL,
    MdeBelID bigint NOT NULL,
    MdeBelPosID int NOT NULL,
    MdeBelPosChID int NOT NULL,
    ReferenzBelPosID int NOT NULL,
    Menge decimal(21,8) NULL,
    MdeFehler varchar(255) NULL,
    Verfallsdatum datetime NULL,
    ReferenzBelPosStID int NOT NULL,
    MachineID varchar(255) NOT NULL,
    Charge varchar(255) NULL,
    ChargeExtern varchar(255) NULL,
    MdeWarnungen varchar(max) NULL,
    RowGuid uniqueidentifier NULL DEFAULT (NEWID()),
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosChID, ReferenzBelPosID, ReferenzBelPosStID, MachineID)
)
GO

CREATE TABLE abaMdeBelegePositionenReferenzChAnalysen (
    Mandant smallint NOT NULL,
    SessionID int NOT NULL,
    MdeBelID bigint NOT NULL,
    MdeBelPosID int NOT NULL,
    MdeBelPosChID int NOT NULL,
    ReferenzBelPosID int NOT NULL,
    AnalyseID int NOT NULL,
    MerkmalID int NULL,
    Bemerkungen varchar(255) NULL,
    Bearbeiter varchar(255) NULL,
    Datum datetime NULL,
    ReferenzBelPosStID int NOT NULL,
    Type smallint NULL,
    SollwertNum decimal(21,8) NULL,
    ToleranzAbsolutMinNum decimal(21,8) NULL,
    ToleranzAbsolutMaxNum decimal(21,8) NULL,
    IstwertNum decimal(21,8) NULL,
    SollwertText varchar(255) NULL,
    ToleranzAbsolutMinText varchar(255) NULL,
    ToleranzAbsolutMaxText varchar(255) NULL,
    IstwertText varchar(255) NULL,
    SollwertDate datetime NULL,
    ToleranzAbsolutMinDate datetime NULL,
    ToleranzAbsolutMaxDate datetime NULL,
    IstwertDate datetime NULL,
    MachineID varchar(255) NOT NULL,
    MdeFehler varchar(max) NULL,
    MdeWarnungen varchar(max) NULL,
    Sollwert decimal(21,8) NULL,
    ToleranzAbsolutMin decimal(21,8) NULL,
    ToleranzAbsolutMax decimal(21,8) NULL,
    Istwert decimal(21,8) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosChID, ReferenzBelPosID, AnalyseID, ReferenzBelPosStID, MachineID)
)
GO

CREATE TABLE abaMdeBelegePositionenReferenzCollis (
    Mandant smallint NOT NULL,
    SessionID int NOT NULL,
    MdeBelID bigint NOT NULL,
    MdeBelPosID int NOT NULL,
    ReferenzBelPosID int NOT NULL,
    MachineID varchar(255) NOT NULL,
    ReferenzBelPosStID int NOT NULL,
    ReferenzColliID int NOT NULL,
    Charge varchar(255) NULL,
    Seriennummer varchar(255) NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID int NULL,
    GRAI varchar(255) NULL,
    Menge decimal(21,8) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, MachineID, ReferenzBelPosStID, ReferenzColliID)
)
GO

CREATE TABLE abaMdeBelegePositionenReferenzPal (
    Mandant smallint NOT NULL,
    SessionID int NOT NULL,
    MdeBelID bigint NOT NULL,
    MdeBelPosID int NOT NULL,
    MdeBelPosPalID int NOT NULL,
    ReferenzBelPosID int NOT NULL,
    ReferenzBelPosStID int NOT NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID int NULL,
    ReferenzStID int NULL,
    Menge decimal(21,8) NULL,
    MengeBasis decimal(21,8) NULL,
    GescanntMitVersandeinheit bigint NULL,
    GescanntMitBelegJahr smallint NULL,
    Bruttogewicht decimal(21,8) NULL,
    Nettogewicht decimal(21,8) NULL,
    Taragewicht decimal(21,8) NULL,
    Laenge decimal(21,8) NULL,
    Breite decimal(21,8) NULL,
    Hoehe decimal(21,8) NULL,
    AnzahlLagen int NULL,
    AnzahlIEKartonProLage int NULL,
    BatchId varchar(255) NULL,
    MachineID varchar(255) NOT NULL,
    MdeFehler varchar(max) NULL,
    MdeWarnungen varchar(max) NULL,
    RowGuid uniqueidentifier NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, MachineID)
)
GO

CREATE TABLE abaMdeBelegePositionenReferenzPalCollis (
    Mandant smallint NOT NULL,
    SessionID int NOT NULL,
    MdeBelID bigint NOT NULL,
    MdeBelPosID int NOT NULL,
    MdeBelPosPalID int NOT NULL,
    MdeBelPosPalColliID int NOT NULL,
    ReferenzBelPosID int NOT NULL,
    MachineID varchar(255) NOT NULL,
    ReferenzBelPosStID int NOT NULL,
    Menge decimal(21,8) NULL,
    GRAI varchar(255) NULL,
    RowGuid uniqueidentifier NULL DEFAULT (NEWID()),
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, MdeBelPosPalColliID, ReferenzBelPosID, MachineID, ReferenzBelPosStID)
)
GO

CREATE TABLE abaMdeBelegePositionenReferenzSn (
    Mandant smallint NOT NULL,
    SessionID int NOT NULL,
    MdeBelID bigint NOT NULL,
    MdeBelPosID int NOT NULL,
    MdeBelPosSnID int NOT NULL,
    ReferenzBelPosID int NOT NULL,
    MachineID varchar(255) NOT NULL,
    Seriennummer varchar(255) NULL,
    MdeFehler varchar(255) NULL,
    Verfallsdatum datetime NULL,
    Tag varchar(255) NULL,
    ReferenzBelPosStID int NOT NULL,
    MdeWarnungen varchar(max) NULL,
    SerienNrExtern varchar(255) NULL,
    Charge varchar(255) NULL,
    RowGuid uniqueidentifier NULL DEFAULT (NEWID()),
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosSnID, ReferenzBelPosID, MachineID, ReferenzBelPosStID)
)
GO

CREATE TABLE abaMdeBrowser (
    ID smallint NOT NULL,
    LISTID smallint NULL,
    Caption varchar(255) NULL,
    [Table] varchar(255) NULL,
    Clause varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (ID)
)
GO

CREATE TABLE abaMdeBrowserFields (
    ID smallint NOT NULL,
    LISTID smallint NULL,
    [INDEX] smallint NOT NULL,
    Caption varchar(255) NULL,
    FieldName varchar(255) NULL,
    ColumnWidth int NULL,
    Alignment int NULL,
    HotValid int NULL,
    Datatype smallint NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (ID, [INDEX])
)
GO

CREATE TABLE abaMdeFarben (
    ID int NOT NULL,
    FarbeId int NULL,
    Bezeichnung varchar(255) NULL,
    FarbeIdHex varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (ID)
)
GO

CREATE TABLE abaMDEGeraete (
    MachineID varchar(255) NOT NULL,
    AppName varchar(255) NOT NULL,
    AppVersion varchar(255) NULL,
    Bearbeiter varchar(255) NULL,
    DatumLetzteAnmeldung datetime NULL,
    MdeKennzeichenLetzteVerwendung varchar(255) NULL,
    IpAddress varchar(255) NULL,
    Schluessel varchar(255) NULL,
    Abonnement varchar(255) NULL,
    Hersteller varchar(255) NULL,
    Modell varchar(255) NULL,
    DefaultEmpfaenger varchar(255) NULL,
    CabMajor smallint NULL,
    CabMinor smallint NULL,
    CabBuild smallint NULL,
    CabRevision varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (MachineID, AppName)
)
GO

CREATE TABLE abaMdeGrundlagen (
    Eigenschaft int NOT NULL,
    Bezeichnung varchar(255) NULL,
    Wert varchar(255) NULL,
    Typ smallint NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Eigenschaft)
)
GO

CREATE TABLE abaMdeIVLagerplaetze (
    Mandant smallint NOT NULL,
    ZaehllisteID int NOT NULL,
    Jahr smallint NOT NULL,
    PlatzID int NOT NULL,
    Zaehlliste varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, ZaehllisteID, Jahr, PlatzID)
)
GO

CREATE TABLE abaMdePruefungen (
    PruefID int NOT NULL,
    PruefBezeichnung varchar(255) NULL,
    AnzeigeIndex int NULL,
    BelegKennzeichen varchar(255) NULL,
    IstEinkauf smallint NULL,
    IstVerkauf smallint NULL,
    IstWarnung smallint NULL,
    MeldungsText varchar(255) NULL,
    Aktiv smallint NULL,
    PruefungAufMdeGeraet smallint NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (PruefID)
)
GO

CREATE TABLE abaMdeRueckMeldungen (
    Mandant smallint NOT NULL,
    MdeRueckMeldungID bigint NOT NULL,
    ReferenzBelID int NOT NULL,
    ReferenzBelPosID int NOT NULL,
    MdeErfasserStart varchar(255) NULL,
    MdeErfasserEnde varchar(255) NULL,
    Typ smallint NULL,
    Arbeitsplatznummer varchar(255) NULL,
    Mitarbeiternummer varchar(255) NULL,
    IstRuesten smallint NULL,
    DatumZeitStart datetime NULL,
    DatumZeitEnde datetime NULL,
    PauseStart datetime NULL,
    PauseEnde datetime NULL,
    Menge decimal(21,8) NULL,
    MengeGut decimal(21,8) NULL,
    IstEnde smallint NULL,
    MachineID varchar(255) NOT NULL,
    Stillstandnummer varchar(255) NULL,
    FARueckMeldungID int NULL,
    ReferenzBelPosIdAG int NULL,
    MdeBelegkennzeichen varchar(255) NULL,
    BatchId varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungId int NULL,
    IstZeit int NULL,
    Status smallint NULL,
    StatusBearbeiter varchar(255) NULL,
    StatusDatum datetime NULL,
    MdeFehler varchar(255) NULL,
    MdeWarnungen varchar(255) NULL,
    Leistungsgrad decimal(21,8) NULL,
    RowGuid uniqueidentifier NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, MdeRueckMeldungID, ReferenzBelID, ReferenzBelPosID, MachineID)
)
GO

CREATE TABLE abaMdeTan (
    Tabelle varchar(255) NOT NULL,
    MachineID varchar(255) NOT NULL,
    Tan int NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Tabelle, MachineID)
)
GO

CREATE TABLE abaMdeUser (
    UserName varchar(255) NOT NULL,
    Description varchar(255) NULL,
    EMail varchar(255) NULL,
    Password varchar(255) NULL,
    Mitarbeiternummer varchar(255) NULL,
    IstWartung smallint NULL,
    Aktiv smallint NULL,
    Sprache varchar(255) NULL,
    Geschaeftsjahr smallint NULL,
    Kartennummer varchar(255) NULL,
    AutoAnmeldungModus smallint NULL,
    Handmodus smallint NULL,
    Standort varchar(255) NULL,
    AutoAbmeldungModus smallint NULL,
    AutoAbmeldungMinutes smallint NULL,
    IstBelegView varchar(255) NULL,
    Gruppe varchar(255) NULL,
    Passwort varchar(255) NULL,
    RowGuid uniqueidentifier NULL,
    DruckerEK varchar(255) NULL,
    DruckerVK varchar(255) NULL,
    DruckerLager varchar(255) NULL,
    DruckerPps varchar(255) NULL,
    DruckerKom varchar(255) NULL,
    EtikettKom varchar(255) NULL,
    DruckerMischpalette varchar(255) NULL,
    EtikettMischpalette varchar(255) NULL,
    DruckerVaterpalette varchar(255) NULL,
    EtikettVaterpalette varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (UserName)
)
GO

CREATE TABLE abaMengeneinheiten (
    ME varchar(255) NOT NULL,
    IstGewichtseinheit smallint NULL,
    Umrechungsfaktor decimal(21,8) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (ME)
)
GO

CREATE TABLE abaPaletten (
    Mandant smallint NOT NULL,
    Versandeinheit bigint NOT NULL,
    Belegjahr smallint NOT NULL,
    PalID int NULL,
    Herstellungsdatum datetime NULL,
    HergestelltVon varchar(255) NULL,
    IstFreigegeben smallint NULL,
    Freigabedatum datetime NULL,
    FreigegebenVon varchar(255) NULL,
    ProdAuftragNr int NULL,
    MaschinenNr varchar(255) NULL,
    ZielLagerplatzID int NULL,
    SchichtID int NULL,
    Schichtart smallint NULL,
    Schichtnummer smallint NULL,
    Nettogewicht decimal(21,8) NULL,
    Bruttogewicht decimal(21,8) NULL,
    Taragewicht decimal(21,8) NULL,
    GedrucktDatum datetime NULL,
    GescanntDatum datetime NULL,
    Transporteinheit varchar(255) NULL,
    Sperrgrund smallint NULL,
    IstAnbruchPalette smallint NULL,
    IstScanVerarbeitet smallint NULL,
    IstGeloescht smallint NULL,
    IstInBestand smallint NULL,
    LagerplatzID int NULL,
    LetzteInventurBelegID int NULL,
    Langtext varchar(255) NULL,
    StatusBearbeiter varchar(255) NULL,
    StatusDatum datetime NULL,
    Aktiv smallint NULL,
    GUID uniqueidentifier NULL,
    LfdNummerInFA int NULL,
    IstMDERequest smallint NULL,
    Bestellnummer varchar(255) NULL,
    AktuelleInventurBelegID int NULL,
    IstVerarbeitet2Fertigmeldung smallint NULL,
    PalettenEtikettenJob int NULL,
    VorIdEk int NULL,
    VorIdVk int NULL,
    Kunde varchar(255) NULL,
    KundeMatchcode varchar(255) NULL,
    KundeName1 varchar(255) NULL,
    KundeName2 varchar(255) NULL,
    KundeAdressNr int NULL,
    KundeAnrede varchar(255) NULL,
    KundeZusatz varchar(255) NULL,
    KundeStrasse varchar(255) NULL,
    KundeLand varchar(255) NULL,
    KundePLZ varchar(255) NULL,
    KundeOrt varchar(255) NULL,
    KundeILN varchar(255) NULL,
    Lieferant varchar(255) NULL,
    LieferantMatchcode varchar(255) NULL,
    LieferantName1 varchar(255) NULL,
    LieferantName2 varchar(255) NULL,
    LieferantAdressNr int NULL,
    LieferantAnrede varchar(255) NULL,
    LieferantZusatz varchar(255) NULL,
    LieferantStrasse varchar(255) NULL,
    LieferantLand varchar(255) NULL,
    LieferantPLZ varchar(255) NULL,
    LieferantOrt varchar(255) NULL,
    LieferantILN varchar(255) NULL,
    IstManuellGescannt smallint NULL,
    IstScanVerarbeitetFehler smallint NULL,
    ScanVerarbeitetMeldung varchar(255) NULL,
    IstVerarbeitet2FertigmeldungFehler smallint NULL,
    Verarbeitet2FertigmeldungMeldung varchar(255) NULL,
    RFID varchar(255) NULL,
    RFIDGeprueftDatum datetime NULL,
    VaterVersandeinheit bigint NULL,
    VaterBelegjahr smallint NULL,
    BelIDEK int NULL,
    BelegnummerEK varchar(255) NULL,
    BelIDVK int NULL,
    BelegnummerVK varchar(255) NULL,
    Hoehe decimal(21,8) NULL,
    BewegungsId int NULL,
    PpsVkVerursacherBelPosID int NULL,
    VaterPosIndex smallint NULL,
    AnzahlLagen int NULL,
    AnzahlIEKartonProLage int NULL,
    Laenge decimal(21,8) NULL,
    Breite decimal(21,8) NULL,
    Volumen decimal(21,8) NULL,
    Raumgewicht decimal(21,8) NULL,
    Lademeter decimal(21,8) NULL,
    IstAnzahlLagenManuell smallint NULL,
    IstAnzahlIEKartonProLageManuell smallint NULL,
    IstHoeheManuell smallint NULL,
    IstLaengeManuell smallint NULL,
    IstBreiteManuell smallint NULL,
    IstBruttogewichtManuell smallint NULL,
    IstNettogewichtManuell smallint NULL,
    IstTaragewichtManuell smallint NULL,
    VersandeinheitFormatiert varchar(255) NULL,
    PalIDFormatiert varchar(255) NULL,
    VaterVersandeinheitFormatiert varchar(255) NULL,
    BruttoGewichtDelta decimal(21,8) NULL,
    HergestelltVonBenutzer varchar(255) NULL,
    LfdNummerInAbfBeleg int NULL,
    Packfach varchar(255) NULL,
    FreigabeStatus int NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Versandeinheit, Belegjahr)
)
GO

CREATE TABLE abaPalettenLadungstraeger (
    Mandant smallint NOT NULL,
    Versandeinheit bigint NOT NULL,
    BelegJahr smallint NOT NULL,
    Bezeichnung varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Laenge decimal(21,8) NULL,
    Breite decimal(21,8) NULL,
    Hoehe decimal(21,8) NULL,
    Gewicht decimal(21,8) NULL,
    Lademeter decimal(21,8) NULL,
    GewichtsFaktor decimal(21,8) NULL,
    Artikelnummer varchar(255) NULL,
    GUID uniqueidentifier NULL,
    WandHoehe decimal(21,8) NULL,
    Typ smallint NOT NULL,
    Ladungstraeger varchar(255) NOT NULL,
    Anzahl int NULL,
    AnzahlFaktor int NULL,
    Berechnungsart smallint NULL,
    Volumen decimal(21,8) NULL,
    Raumgewicht decimal(21,8) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Versandeinheit, BelegJahr, Typ, Ladungstraeger)
)
GO

CREATE TABLE abaPalettenPos (
    Mandant smallint NOT NULL,
    Versandeinheit bigint NOT NULL,
    Belegjahr smallint NOT NULL,
    StID int NOT NULL,
    ReferenzStID int NULL,
    StuecklistenTyp smallint NULL,
    StuecklistenAndruck smallint NULL,
    AuspraegungID int NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Menge decimal(21,8) NULL,
    MengeHandelseinheiten decimal(21,8) NULL,
    MengeVerbrauchereinheiten decimal(21,8) NULL,
    Mengeneinheit varchar(255) NULL,
    MEHandelseinheit varchar(255) NULL,
    MEVerbrauchereinheit varchar(255) NULL,
    ReferenzArtikelnummer varchar(255) NULL,
    Nettogewicht decimal(21,8) NULL,
    Bruttogewicht decimal(21,8) NULL,
    Taragewicht decimal(21,8) NULL,
    EANHandelseinheitIndustrie varchar(255) NULL,
    EANHandelseinheit varchar(255) NULL,
    EANVerbrauchereinheit varchar(255) NULL,
    AnzahlIEKartonProLage int NULL,
    AnzahlLagen int NULL,
    Langtext varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    StatusBearbeiter varchar(255) NULL,
    StatusDatum datetime NULL,
    GUID uniqueidentifier NULL,
    UrsprungsMenge decimal(21,8) NULL,
    UrsprungsME varchar(255) NULL,
    UrsprungsVersandeinheit bigint NULL,
    UrsprungsBelegJahr smallint NULL,
    MengeArt smallint NULL,
    MengeBasis decimal(21,8) NULL,
    MengeBasisEinheit varchar(255) NULL,
    MengeBasisNKS smallint NULL,
    MengeVKUmrechnung decimal(21,8) NULL,
    MengeVKEinheit varchar(255) NULL,
    MengeVKNKS smallint NULL,
    MengeEKUmrechnung decimal(21,8) NULL,
    MengeEKEinheit varchar(255) NULL,
    MengeEKNKS smallint NULL,
    MengeLagerUmrechnung decimal(21,8) NULL,
    MengeLagerEinheit varchar(255) NULL,
    MengeLagerNKS smallint NULL,
    MengeVPUmrechnung decimal(21,8) NULL,
    MengeVPEinheit varchar(255) NULL,
    MengeVPNKS smallint NULL,
    MengeartHandelseinheit smallint NULL,
    MengeHandelseinheitUmrechnung decimal(21,8) NULL,
    MengeVerbrauchereinheitenJeHandelseinheit decimal(21,8) NULL,
    MengeartVerbrauchereinheit smallint NULL,
    MengeVerbrauchereinheitUmrechnung real NULL,
    GewichtBasisNetto decimal(21,8) NULL,
    GewichtBasisBrutto decimal(21,8) NULL,
    GewichtLMENetto decimal(21,8) NULL,
    GewichtLMEBrutto decimal(21,8) NULL,
    GewichtVKNetto decimal(21,8) NULL,
    GewichtVKBrutto decimal(21,8) NULL,
    GewichtVPNetto decimal(21,8) NULL,
    GewichtVPBrutto decimal(21,8) NULL,
    LageHoehe decimal(21,8) NULL,
    ReferenzBelPosStID int NULL,
    ZielFaBelID int NULL,
    ZielFaBelPosID int NULL,
    UrsprungsStId int NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Versandeinheit, Belegjahr, StID)
)
GO

CREATE TABLE abaPalettenPosChargen (
    Mandant smallint NOT NULL,
    Versandeinheit bigint NOT NULL,
    Belegjahr smallint NOT NULL,
    StID int NOT NULL,
    Charge varchar(255) NOT NULL,
    Menge decimal(21,8) NULL,
    GUID uniqueidentifier NULL,
    AnzeigeIndex int NULL,
    LfdNummerInCharge int NULL,
    LfdNummerInArtikelCharge int NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Versandeinheit, Belegjahr, StID, Charge)
)
GO

CREATE TABLE abaPalettenPosSerienNr (
    Mandant smallint NOT NULL,
    Versandeinheit bigint NOT NULL,
    Belegjahr smallint NOT NULL,
    Seriennummer varchar(255) NOT NULL,
    StID int NOT NULL,
    GUID uniqueidentifier NULL,
    Menge decimal(21,8) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Versandeinheit, Belegjahr, Seriennummer, StID)
)
GO

CREATE TABLE abaPalettenSperrgruende (
    Mandant smallint NOT NULL,
    Versandeinheit bigint NOT NULL,
    Belegjahr smallint NOT NULL,
    Sperrgrund int NOT NULL,
    Bezeichnung varchar(255) NULL,
    IstGesperrt smallint NULL,
    GesperrtBearbeiter varchar(255) NULL,
    GesperrtDatum datetime NULL,
    FreigabeBearbeiter varchar(255) NULL,
    FreigabeDatum datetime NULL,
    RowGuid uniqueidentifier NULL,
    Massnahme varchar(255) NULL,
    Kommentar varchar(255) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Versandeinheit, Belegjahr, Sperrgrund)
)
GO

CREATE TABLE abaReservierungen (
    ReservierungsID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Type smallint NULL,
    BelPosID int NULL,
    BelPosStID int NULL,
    PlatzID int NULL,
    VorPosID int NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    MengeLager decimal(21,8) NULL,
    MengeBasis decimal(21,8) NULL,
    ReservierungWirkung smallint NULL,
    BelID int NULL,
    StatusDatum datetime NULL,
    StatusBenutzer varchar(255) NULL,
    Ablaufdatum datetime NULL,
    Charge varchar(255) NULL,
    IstGeloescht smallint NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID int NULL,
    MdeBelID bigint NULL,
    MdeBelPosID int NULL,
    IstTemporaer smallint NULL,
    ErstelltDatum datetime NULL,
    ErfassungsID int NULL,
    ErfassungsIdSub int NULL,
    -- columns the reservations (037) keep
    ErfassungsKey varchar(255) NULL,
    Liefertermin datetime NULL,
    [Timestamp] rowversion
)
GO

CREATE TABLE abaSysMessages (
    app varchar(255) NOT NULL,
    ID int NOT NULL,
    Language varchar(255) NOT NULL,
    Message varchar(max) NULL,
    Type int NULL,
    Icon int NULL,
    [Default] int NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (app, ID, Language)
)
GO

CREATE TABLE abaSysStrings (
    app varchar(255) NOT NULL,
    id int NOT NULL,
    Language varchar(255) NOT NULL,
    resource varchar(255) NOT NULL,
    String varchar(max) NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (app, id, Language, resource)
)
GO

CREATE TABLE abaTmpMDEGescanntePositionen (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MachineID varchar(255) NULL,
    Mandant smallint NULL,
    MdeBelID bigint NULL,
    MdeBelPosID int NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungId int NULL,
    MengeBasis decimal(21,8) NULL,
    LagerPlatzId int NULL,
    SollBelegMachineId varchar(255) NULL,
    SollBelegMdeBelId bigint NULL,
    SollBelegMdeBelPosId int NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID int NULL,
    Charge varchar(255) NULL,
    MdeBelegKennzeichen varchar(255) NULL,
    Bestandswirkung smallint NULL,
    IstLagerUmbuchung smallint NULL,
    Seriennummer varchar(255) NULL,
    Empfaenger varchar(255) NULL,
    [Timestamp] rowversion
)
GO
CREATE TABLE abaTmpMDEIgnoreLagerBestand (
    Mandant smallint NOT NULL,
    MachineID varchar(255) NOT NULL,
    MdeBelID bigint NOT NULL,
    PRIMARY KEY (Mandant, MachineID, MdeBelID)
)
GO
CREATE TABLE abaSeriennummernSperrgruende (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Seriennummer varchar(255) NOT NULL,
    Sperrgrund int NOT NULL,
    Bezeichnung varchar(255) NULL,
    IstGesperrt smallint NULL,
    GesperrtBearbeiter varchar(255) NULL,
    GesperrtDatum datetime NULL,
    FreigabeBearbeiter varchar(255) NULL,
    FreigabeDatum datetime NULL,
    Massnahme varchar(255) NULL,
    Kommentar varchar(255) NULL
)
GO
