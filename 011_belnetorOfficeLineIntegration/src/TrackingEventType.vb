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
End Enum
