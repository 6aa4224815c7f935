''' <summary>
''' Holds user-field name constants grouped by the ADR, BELPOS, ART and BELEGART prefixes of their
''' names. Being Const, each value is compiled into referencing assemblies, so a change needs those
''' callers rebuilt.
''' </summary>
Public Class UserFieldsPaletten

    Public Const USERFIELD_ADR_ILN As String = "USER_ILN"

    'Fremdschlüssel auf die orginale Belposition (Beleg der übergbeben wurde). Die lose gepackten Artikel aus der Palette sind Referenz auf die Palettenposition
    Public Const USERFIELD_BELPOS_REFERENZBELPOSID As String = "USER_ReferenzBelPosID"

    Public Const USERFIELD_ART_IST_PALETTENARTIKEL As String = "USER_IstPalettenArtikel"
    ''' <summary>
    ''' The value is USER_EANPalette although the constant ends in HANDELSEINHEIT_INDUSTRIE; search
    ''' by the value when tracing it.
    ''' </summary>
    Public Const USERFIELD_ART_EAN_HANDELSEINHEIT_INDUSTRIE As String = "USER_EANPalette"
    Public Const USERFIELD_ART_EAN_HANDELSEINHEIT As String = "USER_EANHandelseinheit"
    ''' <summary>
    ''' The value USER_EANUnterVP does not contain the constant's VERBRAUCHEREINHEIT.
    ''' </summary>
    Public Const USERFIELD_ART_EAN_VERBRAUCHEREINHEIT As String = "USER_EANUnterVP"
    Public Const USERFIELD_ART_MENGEART_HANDELSEINHEIT As String = "USER_MengeartHandelseinheit"
    Public Const USERFIELD_ART_ME_HANDELSEINHEIT As String = "USER_HandelseinheitME" 'Pfundgebinde, Deckel
    Public Const USERFIELD_ART_UMRECH_PAL_HANDELSEINHEIT As String = "USER_VPVKUmrechnung" 'Anzahl HE pro Palette
    Public Const USERFIELD_ART_UMRECH_PAL_HANDELSEINHEIT_BASISEINHEIT As String = "USER_UmrechnungHandelseinheit" 'Gewicht einer HE'
    ''' <summary>
    ''' The value USER_CUinVKME shares no word with the constant name.
    ''' </summary>
    Public Const USERFIELD_ART_UMRECH_PAL_VERBRAUCHEREINHEIT_HANDELSEINHEIT As String = "USER_CUinVKME"
    Public Const USERFIELD_ART_MENGEART_VERBRAUCHEREINHEIT As String = "USER_MengeartVerbrauchereinheit"
    Public Const USERFIELD_ART_ME_VERBRAUCHEREINHEIT As String = "USER_VerbraucherEinheitME"
    Public Const USERFIELD_ART_MENGE_DEFAULT_PAL_VERBRAUCHEREINHEIT As String = "USER_UmrechnungPaletteVerbraucherVP" 'Anzahl VE proPalette
    Public Const USERFIELD_ART_UMRECH_PAL_VERBRAUCHEREINHEIT_BASISEINHEIT As String = "USER_UmrechnungVerbrauchereinheit"
    Public Const USERFIELD_ART_ANZAHL_LAGEN As String = "USER_Lagen"
    Public Const USERFIELD_ART_ANZAHL_PRO_LAGE As String = "USER_StckLage"
    Public Const USERFIELD_ART_LAGEHOEHE As String = "USER_LageHoehe"

    Public Const USERFIELD_BELEGART_PALETTEN_EXPORT As String = "USER_PalettenExport"
    Public Const USERFIELD_BELEGART_TRANSPORTEINHEITEN_EXPORT As String = "USER_TransporteinheitenExport"
    Public Const USERFIELD_BELEGART_CHARGEN_EXPORT As String = "USER_ChargenExport"

End Class
