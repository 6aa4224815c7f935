' The traceability suite's enumerations and constants (belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum, named by 131 and
' wrapped by 170's draroRel.abaEnum), which no folder defines. The release status and the other enums of 011's
' Integration.abaEnum are inherited. Licence ids as 170's draroRel.SECURITY_APPS numbers them; FR_* are older names.
Public Class abaEnum
    Inherits belnetor.OfficeLine.Integration.abaEnum

    Public Enum SECURITY_APPS
        SECURITY_APP_UNKNOWN = 0
        SECURITY_APP_VERLEIHUNG = 8
        SECURITY_APP_PPS_ERWEITERUNGEN = 24
        SECURITY_APP_PALETTEN = 37
        SECURITY_APP_CHARGEN = 38
        SECURITY_APP_PALETTEN_ETIKETTIERUNG = 39
        SECURITY_APP_LADUNGSTRAEGER = 66
        SECURITY_APP_SERIENNUMMERN = 92
        FR_PPS_PALETTE = SECURITY_APP_PALETTEN
        FR_PPS_CHARGE = SECURITY_APP_CHARGEN
        FR_PPS_PALETTE_ETIK = SECURITY_APP_PALETTEN_ETIKETTIERUNG
        FR_SERIENNUMMER_ERF_ABSCHLUSS = SECURITY_APP_SERIENNUMMERN
        ' names of 173
        CHARGEN = SECURITY_APP_CHARGEN
        OL_CHARGE = SECURITY_APP_CHARGEN
        wawiChargen = SECURITY_APP_CHARGEN
        Paletten = SECURITY_APP_PALETTEN
        ChargenFreigaben = SECURITY_APP_CHARGEN
        ' names of 141
        RVB5_Seriennummern = SECURITY_APP_SERIENNUMMERN
        RVB5_SeriennummernFreigabe = SECURITY_APP_SERIENNUMMERN
        RVB5_Paletten = SECURITY_APP_PALETTEN
    End Enum

    Public Enum abaETIKETT_TYPEN As Short
        PalettenEti = 0
        ChargenEti = 1
    End Enum


    ' production variants (property) and the production-order table of each
    Public Const VAR_PROD_KEINE_PPS As String = "KEINE"
    Public Const VAR_PROD_BAUKNECHT As String = "BAUKNECHT"
    Public Const VAR_PROD_INTERNE_FA As String = "INTERNE_FA"
    Public Const VAR_PROD_BRARARIX As String = "BRARARIX"
    Public Const TABLE_FA_BELEGE_PPS As String = "ELBELORPpsBelege"
    Public Const TABLE_FA_BELEGE_PPS_KEINE As String = "abaPalettenFertigungsAuftraege"

    ' label types of the print spooler
    Public Const ETIKETTENTYP_SPOOLER_PALETTENETIKETT As String = "PAL"
    Public Const ETIKETTENTYP_SPOOLER_PALETTENETIKETT_BEZEICHNUNG As String = "Palettenetikett"
    Public Const ETIKETTENTYP_SPOOLER_CHARGENENETIKETT_LABOR As String = "CHL"
    Public Const ETIKETTENTYP_SPOOLER_CHARGENENETIKETT_LABOR_BEZEICHNUNG As String = "Chargenetikett Labor"

End Class
