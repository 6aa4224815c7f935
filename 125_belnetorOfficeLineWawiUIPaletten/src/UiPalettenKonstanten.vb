''' <summary>
''' Groups the palette import's constants: an error number, option names for the import definition,
''' Artikel user-field names, a storage-location mode, mapping class names, mapping option names and
''' NVE settings. The nested structures hold only constants and act as namespaces, as in
''' UiPalettenKonstanten.MappingOptionen.UiPalettenMappingOptionMenge.
''' </summary>
Public Class UiPalettenKonstanten
    ' Lizenzen
    Public Const Err_Lizenzpruefung As Short = 5201

    ' Default Options
    Public Shared ReadOnly Property ImportDefOptionMischpalettenZulaessig() As String
        Get
            ' Unlike the Const members, these option names are read at run time, so a change here
            ' takes effect without recompiling the code that uses them.
            Return "MischpalettenZulaessig"
        End Get
    End Property

    Public Shared ReadOnly Property ImportDefOptionAutoCreateNve() As String
        Get
            Return "AutoNVE"
        End Get
    End Property

    Public Shared ReadOnly Property ImportDefOptionSetVeInBestand() As String
        Get
            Return "VEInBestandSetzen"
        End Get
    End Property

    ''' <summary>
    ''' Konstanten für Benutzerfelder
    ''' </summary>
    Public Structure Benutzerfelder
        Public Structure Artikel
            ''' <summary>
            ''' Const strings are copied into callers at compile time, so renaming a user field here
            ''' also requires rebuilding those callers.
            ''' </summary>
            Public Const UserEanHandelseinheitIndustrie As String = "USER_EANPalette"
            Public Const UserEanHandelseinheit As String = "USER_EANHandelseinheit"
            Public Const UserEanVerbrauchereinheit As String = "USER_EANUnterVP"
            Public Const UserMengeartHandelseinheit As String = "USER_MengeartHandelseinheit"
        End Structure
    End Structure

    ''' <summary>
    ''' With no explicit values, Kommissionierlager is 0 and Hauptlagerplatz is 1, so an unset
    ''' variable of this type holds Kommissionierlager.
    ''' </summary>
    Public Enum ImportLagerplatzModus
        Kommissionierlager
        Hauptlagerplatz
    End Enum

    Public Structure MappingKlassen
        Public Const EntityPalette As String = "Palette"
        Public Const EntityPalettePos As String = "PalettePosition"
    End Structure

    Public Structure MappingOptionen
        ''' <summary>
        ''' The Vater options come as a pair, Versandeinheit plus Belegjahr, the same two arguments
        ''' PaletteExists takes.
        ''' </summary>
        Public Const UiPalettenMappingOptionVaterVersandeinheit As String = "VaterVersandeinheit"
        Public Const UiPalettenMappingOptionVaterBelegjahr As String = "VaterBelegjahr"

        ''' <summary>
        ''' This constant and NVE_VERSANDEINHEIT share the text "Versandeinheit", which is also the
        ''' column PaletteExists checks in abaPaletten.
        ''' </summary>
        Public Const UiPalettenMappingOptionVersandeinheit As String = "Versandeinheit"
        Public Const UiPalettenMappingOptionBelegjahr As String = "Belegjahr"
        Public Const UiPalettenMappingOptionPalId As String = "PalID"
        Public Const UiPalettenMappingOptionBruttogewicht As String = "Bruttogewicht"
        Public Const UiPalettenMappingOptionNettogewicht As String = "Nettogewicht"
        Public Const UiPalettenMappingOptionTaragewicht As String = "Taragewicht"
        Public Const UiPalettenMappingOptionLadungstraeger As String = "Ladungstraeger"
        Public Const UiPalettenMappingOptionLagerplatzId As String = "LagerplatzID"
        Public Const UiPalettenMappingOptionLagerplatzKurzbezeichnung As String = "LagerplatzKurzbezeichnung"
        Public Const UiPalettenMappingOptionLagerkennung As String = "Lagerkennung"
        Public Const UiPalettenMappingOptionLieferant As String = "Lieferant"
        Public Const UiPalettenMappingOptionKunde As String = "Kunde"

        Public Const UiPalettenMappingOptionArtikelnummer As String = "Artikelnummer"
        Public Const UiPalettenMappingOptionAuspraegungId As String = "AuspraegungID"
        Public Const UiPalettenMappingOptionEanNummer As String = "EANNummer"
        Public Const UiPalettenMappingOptionMenge As String = "Menge"
        Public Const UiPalettenMappingOptionMengeneinheit As String = "Mengeneinheit"
        Public Const UiPalettenMappingOptionMengeHandelseinheiten As String = "MengeHandelseinheiten"
        Public Const UiPalettenMappingOptionMengeVerbrauchereinheiten As String = "MengeVerbrauchereinheiten"

        Public Const UiPalettenMappingOptionCharge As String = "Charge"
        Public Const UiPalettenMappingOptionVerfallsdatum As String = "Verfallsdatum"
        Public Const UiPalettenMappingOptionSeriennummer As String = "Seriennummer"
    End Structure

    Public Const NVE_VERSANDEINHEIT As String = "Versandeinheit"
    Public Const NVE_LENGTH As Integer = 18
End Class
