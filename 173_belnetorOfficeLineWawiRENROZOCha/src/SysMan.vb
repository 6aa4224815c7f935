' Declares module-level constants and private state (two Int16 values and a Date) for the SysMan
' module, with no procedures of its own to read or write them. The three string constants serve as
' fixed key names, kept in one place so the same spelling is used wherever they are looked up.
Imports System.Windows.Forms
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.DateTimeHelper
Imports Renlarex.OfficeLine.basNLSConst
Imports Renlarex.OfficeLine.Wawi.Basic.bfct
Imports Renlarex.OfficeLine.Wawi.Basic.bMain
Imports belnetor.OfficeLine.Wawi.abaTools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Security
Imports Renlarex.OfficeLine.basDefaultFormat
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.abaTools.basSysMan
Imports Renlarex.OfficeLine.Wawi.abaTools.basSysStart
Imports Renlarex.OfficeLine.Wawi.Tools.bMain
Imports Renlarex.OfficeLine.Wawi.Tools.basTagTools
Imports Renlarex.OfficeLine.Wawi.Basic.frmSysMessage
Imports Renlarex.OfficeLine.Wawi.BelegBasic.basSteuercodes
Imports Renlarex.OfficeLine.Wawi.BelegBasic.basArtikelSteuer
Imports Renlarex.OfficeLine.Wawi.BelegBasic.frmAPPArtikelSteuer
Imports Renlarex.OfficeLine.Data.Entities.Main

Module SysMan

    Private Const _modulname As String = "basSysMan"

    Private Const _appId As String = "Abf"

    Private Const _manPropertyID As String = "ELBELORManID"
    Private Const _manPropertyJahr As String = "ELBELORManJahr"
    Private Const _appPropertyDate As String = "ELBELORDate"

    ''' <summary>
    ''' Both values start at 0 and _date at the default Date until code elsewhere in the module
    ''' assigns them.
    ''' </summary>
    Private _manId, _manJahr As Int16
    Private _date As Date

End Module
