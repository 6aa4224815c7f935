Public Class UIEnum
    ''' <summary>
    ''' The numeric values are stored as ProgrammID in saved import definitions. Changing one
    ''' orphans existing rows.
    ''' </summary>
    Public Enum SECURITY_APPS As Integer
        SECURITY_APP_UNKNOWN = 0

        SECURITY_APP_UI_ARTIKEL = 32
        SECURITY_APP_UI_BELEGE = 52
        SECURITY_APP_UI_PALETTEN = 53
        SECURITY_APP_UI_ADRESSEN = 79
        SECURITY_APP_UI_PELRIRO = 7
        SECURITY_APP_UI_ABSATZ = 40
        ' the name 142 gives the booking import of the accounting (Pelriro)
        GWSTASKJ = SECURITY_APP_UI_PELRIRO
        ' the names 124 and 171 give the address and sales-plan imports
        UIAdressen = SECURITY_APP_UI_ADRESSEN
        Absatzplanung = SECURITY_APP_UI_ABSATZ
        ' the name 125 gives the pallet import
        IC_FIBU_WARENWIRTSCHAFT_WAWI_GUI_DLS_11_UI_PALETTEN = SECURITY_APP_UI_PALETTEN
        ' the names 121 gives the document import (licence, its import definitions, the definition read back on release)
        UI_BELEGE = SECURITY_APP_UI_BELEGE
        ERFASSUNG = SECURITY_APP_UI_BELEGE
        UIKassenbuch = SECURITY_APP_UI_BELEGE

        SECURITY_APP_UI_CUSTOM = 99
    End Enum

	Public Enum UIProtokollTypen
		UIProtokollTypNone = 0
		UIProtokollTypAdressen = 1
		UIProtokollTypBelege = 2
		UIProtokollTypAbsatz = 3
        UIProtokollTypPaletten = 4
        UIProtokollTypPelriro = 5
        ' the names 124 and 171 give the address and sales-plan protocols
        Adressen = UIProtokollTypAdressen
        Absatzplanung = UIProtokollTypAbsatz
	End Enum

    ''' <summary>
    ''' Err_Default equals errUIDefault in ToolsErrors.
    ''' </summary>
    Public Enum UI_ERROR_CODES As Integer
        Err_Default = 25020
        Err_EingabeMaximalZeichen = 250203210
    End Enum

    ''' <summary>
    ''' The values follow the Visual Basic VarType codes. Array (8192) is combined with the element
    ''' type, for example 8192 + 8 for a string array.
    ''' </summary>
    Public Enum VisualBasicType
        Array = 8192
        [Boolean] = 11
        [Byte] = 17
        Currency = 6
        DataObject = 13
        [Date] = 7
        [Decimal] = 14
        [Double] = 5
        Empty = 0
        [Error] = 10
        [Integer] = 2
        [Long] = 3
        Null = 1
        [Object] = 9
        [Single] = 4
        [String] = 8
        UserDefinedType = 36
        [Variant] = 12
    End Enum


	Public Enum abaManPropUiAdressen
		MAN_PROP_UI_ADR_KUNDEN_VORLAGE = 250207901
		MAN_PROP_UI_ADR_LIEFERANTEN_VORLAGE = 250207902
    End Enum

    Public Enum abaManPropUiPaletten
        MAN_PROP_UI_PAL_STANDARD_AP = 250205301
    End Enum

End Class
