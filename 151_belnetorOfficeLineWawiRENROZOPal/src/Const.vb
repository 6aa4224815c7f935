' Holds the module-wide BasicFunctions and ChargenFunctions instances, the table names used by the
' pallet functions, an error number and the resource-string ids, which LoadResString turns into
' strings.
Imports Renlarex.OfficeLine.Engine

Friend Module [Const]
    ''' <summary>
    ''' Module-wide instance through which instance methods such as StandarddruckerBezeichnung can
    ''' be reached.
    ''' </summary>
    Public BasicFunctions As New BasicFunctions

    Public godalnoVia As New Chargen.ChargenFunctions


#Region "Errors und Messages"

    ''' <summary>
    ''' TableFertigungsauftraege returns this table for the BRARARIX production variant.
    ''' </summary>
    Public Const TABLE_FA_BELEGE_PPS As String = "ELBELORPpsFaBelege"
    ''' <summary>
    ''' Returned by TableFertigungsauftraege for every production variant other than BRARARIX,
    ''' including an empty one.
    ''' </summary>
    Public Const TABLE_FA_BELEGE_PPS_KEINE As String = "abaPalettenFertigungsAuftraege"

    Public Const ErrPalettenEtikettierung As Short = 5003

#End Region

#Region "Resource strings"

    ''' <summary>
    ''' Each resource id is a number that LoadResString turns into a key of the form "str" plus the
    ''' number.
    ''' </summary>
    Public Const RES_STANDEARTDRUCKERBEZEICHNUNG As Short = 101
    Public Const RES_ErrPALETTENETTIKETT_PRINTER_NOTDEFINED As Short = 1001
    Public Const RES_ErrPALETTENETTIKETT_REPORT_NOTDEFINED As Short = 1002
    Public Const RES_ErrPALETTENETTIKETT_ANZAHL_NOTDEFINED As Short = 1003
    Public Const RES_ErrInitFailed As Short = 1004
    Public Const RES_ErrPALETTENETTIKETT_Arbeitsplatz_BESETZT As Short = 1005
    Public Const RES_ErrPpsFABeendet As Short = 1006
    Public Const RES_ErrPpsFANichtEingelastet As Short = 1007

    Public Const RES_Verbrauchereinheit As Short = 2000

#End Region


    Public Const USERPROP_ADR_ILN As String = "USER_ILN"

    Public Const TABLE_PALETTEN_ETIKETTEN_JOBS As String = "abaPalettenEtikettenJobs"
    Public Const TABLE_PALETTEN_ETIKETTEN_JOBS_LADUNGSTRAEGER As String = "abaPalettenEtikettenJobsLadungstraeger"
    Public Const TABLE_PALETTEN As String = "abaPaletten"
    Public Const TABLE_PALETTEN_POS As String = "abaPalettenPos"
    Public Const TABLE_PALETTEN_POS_CHARGEN As String = "abaPalettenPosChargen"
    Public Const TABLE_PALETTEN_POS_SERIENR As String = "abaPalettenPosSerienNr"
    Public Const TABLE_PROTOKOLL_NTE_EXPORT As String = "abaPalettenExportProtokoll"
    Public Const TABLE_TRANSPORTEINHEITEN As String = "abaTransporteinheiten"

    ''' <summary>
    ''' Builds the key from the id; for example, 1004 gives "str1004". ResourceManager.GetString
    ''' returns Nothing for a key that is not in the resources.
    ''' </summary>
    Public Function LoadResString(ByRef id As Short) As String
        Return My.Resources.ResourceManager.GetString("str" & CStr(CInt(id)))
    End Function

End Module
