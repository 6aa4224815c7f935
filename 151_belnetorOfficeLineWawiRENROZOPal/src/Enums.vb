Imports Renlarex.OfficeLine.Engine

Public Class Enums
    ''' <summary>
    ''' The values are not consecutive: 2 has no member. An Integer 2 cast to this enum is
    ''' accepted but matches no named value.
    ''' </summary>
    Public Enum PAL_ETIKETT_SOFORT_SCANNEN_BUCHEN
        PAL_ETIKETT_NICHT_SCANNEN = 0
        PAL_ETIKETT_SOFORT_SCANNEN = 1
        PAL_ETIKETT_SOFORT_SCANNEN_UND_BUCHEN = 3
        PAL_ETIKETT_SOFORT_SCANNEN_AUS_ARBEITSPLATZ = 4
    End Enum

    ''' <summary>
    ''' Rule for an import when the pallet already exists: 0 leaves it unchanged, 1 overwrites
    ''' it.
    ''' </summary>
    Public Enum PALETTEN_LOGOPAKIMPORT_PALETTE_VORHANDEN
        PALETTEN_LOGOPAKIMPORT_PALETTE_VORHANDEN_NICHT_IMPORTIEREN = 0
        PALETTEN_LOGOPAKIMPORT_PALETTE_VORHANDEN_UEBERSCHREIBEN = 1
    End Enum

    Public Enum PALETTEN_VERARB_SERIALIZE
        PALETTEN_VERARB_SERIALIZE_NICHT_VERWENDEN = 0
        PALETTEN_VERARB_SERIALIZE_LAGER = 1
    End Enum

    ''' <summary>
    ''' These untyped constants take Integer from their literals. The value 1 is marked
    ''' deprecated, but it stays defined so existing numbers keep their meaning.
    ''' </summary>
    Public Const PROD_KEINE_RUECKMELDUNG = 0
    Public Const PROD_RUECKMELDUNG = 1 'deprecated
    Public Const PROD_RUECKMELDUNG_GESAMT_OHNE_UNTERBAUGR = 2
    Public Const PROD_RUECKMELDUNG_GESAMT_MIT_UNTERBAUGR = 3

    ''' <summary>
    ''' Gibt an, ob bei der Palettenherstellung das Scandatum oder Druckdatum als Herstellungsdatum gesetzt wird.
    ''' </summary>
    Public Const PALETTEN_HERSTELLUNGSDATUM_SCAN = "Scandatum"
    Public Const PALETTEN_HERSTELLUNGSDATUM_DRUCK = "Druckdatum"

    Public Const USERPROP_AP_PAL_SCANNEN = "USER_PalettenScannen"

    Public Const TABLE_AP_PPS As String = "ELBELORPpsArbeitsplaetze" 'deprecated
    Public Const TABLE_AP_PPS_KEINE = "abaPalettenArbeitsplaetze"
End Class

Public Class EtikettenEnum
    Public Enum PAL_ETI_ASSIST_MODES
        '''<summary>
        ''' Palette wurde manuell erfasst, Vorbelegung erfolgt durch das System anhand geschätzener Werte.
        '''</summary>
        PAL_ETI_ASSIST_MODE_MANUELL = 0
        '''<summary>
        ''' Palette hängt an einem Wareneingang
        '''</summary>
        PAL_ETI_ASSIST_MODE_EINKAUF = 1
        '''<summary>
        ''' Palette hängt an einem Lieferschein
        '''</summary>
        PAL_ETI_ASSIST_MODE_VERKAUF = 2
        '''<summary>
        ''' Palette hängt an einer Produktion
        '''</summary>
        PAL_ETI_ASSIST_MODE_PPS = 3
    End Enum
End Class
