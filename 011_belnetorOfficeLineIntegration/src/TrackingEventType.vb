''' <summary>
''' The members are numbered implicitly from 1 after None. Inserting a member shifts every later
''' value.
''' </summary>
Public Enum TrackingEventType As Int16
    None = 0
    Lager
    Produktion
    InterneFA
    EKBeleg
    VKBeleg
    Inventur
    Custom
    ApplicatorImport
    Kommissionierung
    InterneKommissionierung
    Create
    Mde
    Konsi
    Manuell
    VerbundSetzen
    VerbundLoeschen
    CreateIntermandanten
    Import
    TransferPositionAsPalPos
    TransferReferenceAsPallet
    DummyManager
    ' names of the MDE release (015)
    tetMDE = Mde
    Rueckmeldung = Produktion
    Einlagerung = Lager
    MdeInventurZaehllistePalette = Inventur
    ' the name the pallet import (125) gives it
    ImportPalette = Import
    ' the name the document import (121) gives the MDE documents it creates
    MobileBeleg = Mde
    ' names of 019 (pallets): the document, stock, feedback and pallet events under the kind they belong to;
    ' ArbeitsbelegVK/EK, Lager/Packmittel and PPS stay distinct (BehaviourConfigurationDataProvider switches on them)
    ArbeitsbelegVK = VKBeleg
    ArbeitsbelegEK = EKBeleg
    AusgangsBeleg = VKBeleg
    EingangsBeleg = EKBeleg
    Wareneingang = EKBeleg
    VorkommissionierungErstellung = VKBeleg
    belnetorVerkaufBeleg = VKBeleg
    belnetorBeleg = EKBeleg
    Packmittel = Lager
    LgrGo = Lager
    Abg = Lager
    Lagerbuchung = Lager
    LagerplatzBuchung = Lager
    LagerbuchungArtikelsuche = Lager
    belnetorLagerbuchung = Lager
    PPS = Produktion
    Zeiterfassung = Produktion
    belnetorArbeitsgangRückmeldung = Produktion
    belnetorKoreserviering = Kommissionierung
    PalettenImport = Import
    Korrektur = Manuell
    Modify = Custom
    Intermandanten = CreateIntermandanten
    PalletteErstellt = Create
    PalletteAufgeloest = VerbundLoeschen
    ' names of 016 (MDE pallets): the pallets scanned on an MDE document (its callers pass the MDE document type, id
    ' and device), the MDE document
    Palletted = Mde
    MdeBeleg = Mde
    ' names of the PPS stock update and reservation (021)
    ComGARRITIXLagerAktualisieren = Produktion
    ComGARRITIXLagerbuchung = Lager
    IntraMovement = Lager
    Reservation = Kommissionierung
    ' the name the serial labels of a production order (141) give it
    Manufacturing = Produktion
    ' names of the pallet processing (151): the production order's total feedback, the stock booking of its pallets
    ProdAuftrag = Produktion
    LagerBew = Lager
End Enum
