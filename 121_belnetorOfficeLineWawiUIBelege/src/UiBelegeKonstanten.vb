Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.Shared.Core

''' <summary>
''' Const values are copied into the calling assemblies at compile time, so a changed value only
''' reaches them after they are rebuilt.
''' </summary>
Public Class UiBelegeKonstanten

    ''' <summary>
    ''' Because this is a Short, the code has to stay between -32768 and 32767.
    ''' </summary>
    Public Const ErrLizenzpruefung As Short = 5201

    'Namen und Voreinstellungen für Belegreferenz
    Public Const UiBelegReferenceName As String = "UiBelegReferenz"
    Public Const UiBelegReferencePartImportid As String = "ImportID"
    Public Const UiBelegReferencePartId As String = "ID"

    ''' <summary>
    ''' Gibt an, welche MappingKlasse zur Validierung verwendet werden kann
    ''' </summary>
    Public Structure MappingKlassen

        ''' <summary>
        ''' This comma-separated list holds exactly the two names below, Mde first. Renaming
        ''' either one means changing this list too.
        ''' </summary>
        Public Const BelegkopfEntities As String = "MdeBeleg,Beleg"
        Public Const BelegkopfEntityBeleg As String = "Beleg"
        Public Const BelegkopfEntityMdebeleg As String = "MdeBeleg"

        ''' <summary>
        ''' This list names only MdeBelegPosition and BelegPosition. MdePositionReferenz below
        ''' is not part of it.
        ''' </summary>
        Public Const BelegposEntities As String = "MdeBelegPosition,BelegPosition"
        Public Const BelegposEntityBelegposition As String = "BelegPosition"
        Public Const BelegposEntityMdeBelegPosition As String = "MdeBelegPosition"
        Public Const BelegposEntityMdePositionReferenz As String = "MdePositionReferenz"

    End Structure

    ''' <summary>
    ''' Stellt alle verfügbaren Mapping Options für eine Belegschnittstelle als Konstanten zur Verfügung
    ''' </summary>
    Public Structure MappingOptionen

        Public Const UiBelegMappingOptionIlnNummer As String = "ILNNummer"
        Public Const UiBelegMappingOptionReferenznummer As String = "Referenznummer"
        Public Const UiBelegMappingOptionEmpfaengerExtern As String = "EmpfaengerExtern"
        Public Const UiBelegMappingOptionEmpfaengerBenutzerdefiniert As String = "EmpfaengerBenutzerdefiniert"
        Public Const UiBelegMappingOptionLieferEmpfaenger As String = "LieferEmpfaenger"
        Public Const UiBelegMappingOptionVorgangsMatchcode As String = "VorgangsMatchcode"

        ''' <summary>
        ''' Kann für die Suche des hinterlegten Aufträge innerhalb eines Faktura Avisos 
        ''' </summary>
        Public Const UiBelegMappingOptionVorgangsPosition As String = "VorgangsPosition"

        Public Const UiBelegMappingOptionArtikelnummer As String = "Artikelnummer"
        Public Const UiBelegMappingOptionAuspraegungId As String = "AuspraegungID"
        Public Const UiBelegMappingOptionEanNummer As String = "EANNummer"
        Public Const UiBelegMappingOptionArtikelnummerExtern As String = "ArtikelnummerExtern"
        Public Const UiBelegMappingOptionArtikelvarianteExtern As String = "ArtikelVarianteExtern"
        Public Const UiBelegMappingOptionArtikelnummerBenutzerdefiniert As String = "EmpfaengerBenutzerdefiniert"
        Public Const UiBelegMappingOptionCharge As String = "Charge"
        Public Const UiBelegMappingOptionVerfallsdatum As String = "Verfallsdatum"
        Public Const UiBelegMappingOptionSeriennummer As String = "Seriennummer"
        Public Const UiBelegMappingOptionMengeart As String = "Mengeart"
        Public Const UiBelegMappingOptionVersandeinheit As String = "Versandeinheit"
        Public Const UiBelegMappingOptionVaterVersandeinheit As String = "VaterVersandeinheit"

        ''' <summary>
        ''' Anzahl Ganzen Paletten, werden zuzüglich der Angaben der Mengeart bei der Erstellung berücksichtigt
        ''' </summary>
        Public Const UiBelegMappingOptionAnzahlGanzePaletten As String = "AnzahlGanzePaletten"
    End Structure

    'Länge der Nve 
    Public Const NVE_LENGTH As Integer = 18

    'Der 17-stellige fixe Teil der NVE-Nr. der mit "3" beginnt und die Nve-Code 3 kennzeichnet
    Public Const NVE_IDENT_CODE As String = "3"

End Class
