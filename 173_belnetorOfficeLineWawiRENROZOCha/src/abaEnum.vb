''' <summary>
''' Diese Klasse dient der Kapslung der Enumerationen aus dem
''' OfficeLine-Namespace
''' </summary>
''' <remarks>
''' Aus einer modulfremden Assembly heraus dürfen keine Referenzen
''' auf eine Enumeration aufgebaut werden (Bug im Compiler).
''' </remarks>
Public Class abaEnum


#Region "Security-Strings für Charge-Funktionen"

    ''' <summary>
    ''' These strings are the only values GetChargenFunctionsSecurityPermissionName returns.
    ''' Editing one changes the permission name every caller receives.
    ''' </summary>
    Private Const SECURITY_FUNKTIONEN_CHARGE_SPERREN As String = "dalnoViaverwaltung.Funktionen.Charge.Sperren"
    Private Const SECURITY_FUNKTIONEN_CHARGE_FREIGEBEN As String = "dalnoViaverwaltung.Funktionen.Charge.Freigeben"
    Private Const SECURITY_FUNKTIONEN_CHARGE_SONDERFREIGABE As String = "dalnoViaverwaltung.Funktionen.Charge.Sonderfreig"
    Private Const SECURITY_FUNKTIONEN_CHARGE_INAKTIVSETZEN As String = "dalnoViaverwaltung.Funktionen.Charge.InaktivSetz"

#End Region

#Region "Security-Options für Charge-Funktionen"

    ''' <summary>
    ''' Returned by GetChargenFunctionsSecurityOptionName. Editing one changes the option name
    ''' every caller receives.
    ''' </summary>
    Private Const SECURITY_OPTION_CHARGE_SPERREN As String = "Sperren"
    Private Const SECURITY_OPTION_CHARGE_SONDERFREIGABE As String = "Sonderfreigabe"
    Private Const SECURITY_OPTION_CHARGE_FREIGEBEN As String = "Freigeben"
    Private Const SECURITY_OPTION_CHARGE_INAKTIVSETZEN As String = "InaktivSetzen"

#End Region

#Region "Enumerationen der Chargen-Analyse"

#Region "Enumeration für die Anzeigemethode der Combos in der Chargen-Analyse"

    ''' <summary>
    ''' Off is 0, so a variable of this type that was never assigned means the analysis is
    ''' switched off.
    ''' </summary>
    Public Enum AnalysenComboboxModes


        ''' <summary>
        ''' Die Chargen-Analyse ist nicht freigeschaltet
        ''' </summary>
        AnalysenComboboxModeOff = 0

        ''' <summary>
        ''' Die Combobox zeigt Werte an, die sie sich selber ausliest und sitzt ist für 
        ''' Wertelisten wie z.B. das Ja/Nein-Feld
        ''' </summary>
        AnalysenComboboxModeValueList = 1

        ''' <summary>
        ''' Der Combo-Inhalt ist durch einen Benutzer änderbar
        ''' </summary>
        AnalysenComboboxModeGroupKzUser = 2

        ''' <summary>
        ''' Nur Informationen welche aus WaWi kommen (Dies bedeutet, dass 
        ''' OfficeLine den Eintragungen vorgibt, z.B. qualitätsfreigabe,...)
        ''' </summary>
        AnalysenComboboxModeGroupKzOl = 3

    End Enum

#End Region

#Region "Enumeration für die Findung des Such-Bereiches von Charge-Analyse-Merkmalen"

    ''' <summary>
    ''' An unassigned value is 0 and therefore searches the master analysis characteristics.
    ''' </summary>
    Public Enum AnalysenMerkmaleAbfBereich

        ''' <summary>
        ''' Es soll im Bereich der Stamm-Analyse-Merkmale gesucht werden
        ''' </summary>
        AnaMerkmAbfBereichStamm = 0


        ''' <summary>
        ''' Es soll im Bereich der Einkaufs-Analyse-Merkmale gesucht werden
        ''' </summary>
        AnaMerkmAbfBereichEinkauf = 1

        ''' <summary>
        ''' Es soll im Bereich der Verkaufs-Analyse-Merkmale gesucht werden
        ''' </summary>
        AnaMerkmAbfBereichVerkauf = 2
    End Enum

#End Region

#Region "Enumeration des Übernahme-Modus beim Chargen-Analyse-Merkmals-Dialog"

    ''' <summary>
    ''' Only the first member has an explicit value; Charge is 1 and Konto is 2 by position.
    ''' Inserting a member above them shifts both numbers.
    ''' </summary>
    Public Enum AnalysenCopyModes
        ''' <summary>
        ''' Es wird für einen Artikel kopiert
        ''' </summary>
        AnalysenCopyModeArtikel = 0

        ''' <summary>
        ''' Es wird für eine Charge kopiert
        ''' </summary>
        AnalysenCopyModeCharge

        ''' <summary>
        ''' Es wird für ein Konto kopiert
        ''' </summary>
        AnalysenCopyModeKonto
    End Enum

#End Region

#Region "Enumeration Anzeigemodus der Verweildauer"

    ''' <summary>
    ''' An unassigned value is 0, so the dwell time cannot be opened in the display.
    ''' </summary>
    Public Enum VerweildauerModes


        ''' <summary>
        ''' Verweildauer in der Anzeige nicht aufrufbar
        ''' </summary>
        VerweildauerModeOff = 0

        ''' <summary>
        ''' ab Eintrag bis Zeitpunkt der Probennahme
        ''' </summary>
        VerweildauerMode = 1

        ''' <summary>
        ''' von Lagerdauer oder Probenalter bis Ende der Haltbarkeit
        ''' </summary>
        RestlaufzeitMode = 2

    End Enum

#End Region

#Region "Enumeration für die Chargen-Analyse-Abfrage"

    ''' <summary>
    ''' -1 and 0 are what CInt gives for True and False in Visual Basic. A Boolean converted to
    ''' Integer therefore lands on ImmerAnzeige or keineAnzeige, never on
    ''' ArtikelbezogeneAnzeige.
    ''' </summary>
    Public Enum ChargeAnalyseAbfrage
        ''' <summary>
        ''' Die Chargen-Analyse-Merkmale sollen immer angezeigt werden.
        ''' </summary>
        ImmerAnzeige = -1

        ''' <summary>
        ''' Die Chargen-Analyse-Merkmale sollen niemals angezeigt werden
        ''' </summary>
        keineAnzeige = 0

        ''' <summary>
        ''' Die Chargen-Analyse-Merkmale sollen nur angezeigt werden, wenn die
        ''' Merkmale über den Artikel aktiviert sind.
        ''' </summary>
        ArtikelbezogeneAnzeige = 1

    End Enum

#End Region

#Region "Enumeration für das Analyse-Intervall"

    ''' <summary>
    ''' Einheit des Analyse-Intervalls
    ''' </summary>
    Public Enum AnalyseIntervallModus

        ''' <summary>
        ''' Intervall nach Anzahl
        ''' </summary>
        Anzahl = 0

        ''' <summary>
        ''' Intervall in Tagen
        ''' </summary>
        Tage = 1

        ''' <summary>
        ''' Intervall in Stunden
        ''' </summary>
        Stunden = 2

        ' further names of 182 (COM face)
        Length = Anzahl
        modusAnzahl = Anzahl
        Timespan = Tage
        modusTage = Tage
        modusStunden = Stunden

    End Enum

#End Region

#End Region

#Region "Enumerationen Konfiguration"

    ''' <summary>
    ''' Modus "Pflichtwert"
    ''' </summary>
    Public Enum PflichtwertModus

        ''' <summary>
        ''' Kein Pflichtwert
        ''' </summary>
        KeinPflichtwert = 0

        ''' <summary>
        ''' Pflichtwert
        ''' </summary>
        Pflichtwert = 1

        ''' <summary>
        ''' Pflichtwert in Toleranzgrenzen
        ''' </summary>
        PflichtwertInToleranz = 2

        ' further names of 182 (COM face)
        NotSet = KeinPflichtwert
        modusKeinPflichtwert = KeinPflichtwert
        Mandatory = Pflichtwert
        modusPflichtwert = Pflichtwert
        InTolerance = PflichtwertInToleranz
        modusInToleranz = PflichtwertInToleranz
    End Enum

#Region "Enumeration für die Berechnung von Margen"

    ''' <summary>
    ''' An unassigned value is 0 and therefore uses the average purchase price.
    ''' </summary>
    Public Enum ChangenBerechnungPreis
        ''' <summary>
        ''' Mittlerer EK
        ''' </summary>
        MittlererEK = 0

        ''' <summary>
        ''' Kalkulatorischer EK
        ''' </summary>
        KalkulatorischerEK = 1

        ''' <summary>
        ''' Letzter EK
        ''' </summary>
        LetzterEK = 2
    End Enum

#End Region

#Region "Enumeration der Proben je Palette"

    ''' <summary>
    ''' Enumeration Chargen-Probe je Palette
    ''' </summary>
    Public Enum ChargenProbeJePalette
        ChargenProbeJePaletteNichtZulaessig = 0
        ChargenProbeJePaletteEinkauf = 1
        ChargenProbeJePaletteVerkauf = 2
        ''' <summary>
        ''' 3 equals Einkauf Or Verkauf (1 Or 2), so bit tests for 1 and 2 both hold for this
        ''' member. The enum has no Flags attribute, so no other combination has a name.
        ''' </summary>
        ChargenProbeJePaletteEinkaufVerkauf = 3

    End Enum

#End Region

#End Region

#Region "Optimierungen für Konformität"
    ''' <summary>
    ''' Platzhalter für Konto und Artikel ist der Stern (*)
    ''' </summary>
    ''' <remarks>
    ''' Als Konstante kann sie nie geändert werden!
    ''' </remarks>
    Public Const KontoArtikelPlatzhalterIstStern As Boolean = False

#End Region

#Region "Funktionen"

    ''' <summary>
    ''' Numbering starts at 1, so the default value 0 has no member. An unassigned variable of
    ''' this type reaches Case Else in GetChargenFunctionsSecurityPermissionName and throws.
    ''' </summary>
    Public Enum ChargenFunctionsSecurityPermissionsEnum
        ChargenFunctionsSecurityPermissionChargeSperren = 1
        ChargenFunctionsSecurityPermissionChargeFreigeben = 2
        ChargenFunctionsSecurityPermissionChargeSonderfreigabe = 3
        ChargenFunctionsSecurityPermissionChargeInaktivSetzen = 4
    End Enum

    ''' <summary>
    ''' Uses the same numbers 1 to 4 as the permission enum but is a separate type. Each lookup
    ''' function accepts only its own enum, so a value must be converted on purpose to move
    ''' between them.
    ''' </summary>
    Public Enum ChargenFunctionsSecurityOptionsEnum
        ChargenFunctionsSecurityOptionChargeSperren = 1
        ChargenFunctionsSecurityOptionChargeFreigeben = 2
        ChargenFunctionsSecurityOptionChargeSonderfreigabe = 3
        ChargenFunctionsSecurityOptionChargeInaktivSetzen = 4
    End Enum

    ''' <summary>
    ''' Maps each batch action to its permission string. An added enum member also needs a Case
    ''' here, or it throws NotSupportedException.
    ''' </summary>
    Public Shared Function GetChargenFunctionsSecurityPermissionName(ByVal SecurityPermissionID As ChargenFunctionsSecurityPermissionsEnum) As String
        Select Case SecurityPermissionID
            Case ChargenFunctionsSecurityPermissionsEnum.ChargenFunctionsSecurityPermissionChargeSperren
                Return SECURITY_FUNKTIONEN_CHARGE_SPERREN
            Case ChargenFunctionsSecurityPermissionsEnum.ChargenFunctionsSecurityPermissionChargeFreigeben
                Return SECURITY_FUNKTIONEN_CHARGE_FREIGEBEN
            Case ChargenFunctionsSecurityPermissionsEnum.ChargenFunctionsSecurityPermissionChargeSonderfreigabe
                Return SECURITY_FUNKTIONEN_CHARGE_SONDERFREIGABE
            Case ChargenFunctionsSecurityPermissionsEnum.ChargenFunctionsSecurityPermissionChargeInaktivSetzen
                Return SECURITY_FUNKTIONEN_CHARGE_INAKTIVSETZEN
            ' Reached for 0 or any integer cast to the enum without a matching member.
            ' ToString then gives the bare number, e.g. "0", in the message instead of a
            ' member name.
            Case Else
                Throw New NotSupportedException(String.Format("Berechtigung für {0} {1} nicht unterstützt.",
                                                          NameOf(SecurityPermissionID),
                                                          SecurityPermissionID.ToString))
        End Select
    End Function

    ''' <summary>
    ''' Maps each batch action to its option name. It needs the same upkeep as the permission
    ''' lookup when members are added.
    ''' </summary>
    Public Shared Function GetChargenFunctionsSecurityOptionName(ByVal SecurityOptionID As ChargenFunctionsSecurityOptionsEnum) As String
        Select Case SecurityOptionID
            Case ChargenFunctionsSecurityOptionsEnum.ChargenFunctionsSecurityOptionChargeSperren
                Return SECURITY_OPTION_CHARGE_SPERREN
            Case ChargenFunctionsSecurityOptionsEnum.ChargenFunctionsSecurityOptionChargeFreigeben
                Return SECURITY_OPTION_CHARGE_FREIGEBEN
            Case ChargenFunctionsSecurityOptionsEnum.ChargenFunctionsSecurityOptionChargeSonderfreigabe
                Return SECURITY_OPTION_CHARGE_SONDERFREIGABE
            Case ChargenFunctionsSecurityOptionsEnum.ChargenFunctionsSecurityOptionChargeInaktivSetzen
                Return SECURITY_OPTION_CHARGE_INAKTIVSETZEN
            ' Same as the permission lookup: 0 or an undefined cast value ends here, and the
            ' message shows the number.
            Case Else
                Throw New NotSupportedException(String.Format("Berechtigung für {0} {1} nicht unterstützt.",
                                                          NameOf(SecurityOptionID),
                                                          SecurityOptionID.ToString))
        End Select
    End Function

#End Region

End Class
