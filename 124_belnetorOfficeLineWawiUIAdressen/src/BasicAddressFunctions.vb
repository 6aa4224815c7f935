' Helpers of the address import (the twin of 171's BasicAbsatzFunctions): its logger, the staging table of an import mode
' and the collective accounts (Sammelkonten) of customers (KtoArt D) and suppliers (K) by tax code, general ledger accounts
' of ELBELORSachkonten. The folder used them but did not define them.
Imports log4net
Imports Renlarex.OfficeLine.Engine

Public Class BasicAddressFunctions

    Public Shared Function GetLogger() As ILog
        Dim name As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Dim logger As log4net.ILog = LogManager.GetLogger(name)
        log4net.Config.XmlConfigurator.ConfigureAndWatch(New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location & ".config"))
        Return logger
    End Function

    ''' <summary>The staging table the rows of <paramref name="mode"/> are imported into.</summary>
    Public Shared Function GetUiTableName(ByVal mode As UiAdressenEnum.UiAdressImportModes) As String
        Select Case mode
            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeAdressen
                Return Basic.UiBasicKonstanten.Tabellen.TableUiAdressen
            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeBankverbindungen
                Return Basic.UiBasicKonstanten.Tabellen.TableUiBankVerbD
            Case Else
                Return Basic.UiBasicKonstanten.Tabellen.TableUiKtoKorrent
        End Select
    End Function

    ''' <summary>The collective account of customers (<paramref name="debitor"/>) or suppliers with tax code <paramref name="steuercode"/>; "" when there is none.</summary>
    Public Shared Function SammelkontoBySteuercode(ByVal man As Mandant, ByVal steuercode As Integer, ByVal debitor As Boolean) As String
        Return Renlarex.Core.Tools.ConversionHelper.ToString(Sammelkonto(man, "Kto", "Steuercode = @Wert", steuercode, debitor))
    End Function

    Public Shared Function SammelkontoExists(ByVal man As Mandant, ByVal kto As String, ByVal debitor As Boolean) As Boolean
        Return Sammelkonto(man, "Kto", "Kto = @Wert", kto, debitor) IsNot Nothing
    End Function

    ''' <summary>The tax code of collective account <paramref name="kto"/>.</summary>
    Public Shared Function SammelkontoGetSteuercode(ByVal man As Mandant, ByVal kto As String, ByVal debitor As Boolean) As Integer
        Return Renlarex.Core.Tools.ConversionHelper.ToInt32(Sammelkonto(man, "Steuercode", "Kto = @Wert", kto, debitor))
    End Function

    Private Shared Function Sammelkonto(ByVal man As Mandant, ByVal field As String, ByVal filter As String, ByVal wert As Object, ByVal debitor As Boolean) As Object
        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT " & field & " FROM ELBELORSachkonten WHERE Mandant = @Mandant AND KtoArt = @KtoArt AND " & filter)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("KtoArt", GetType(String), If(debitor, "D", "K"))
        cmd.AppendInParameter("Wert", wert.GetType(), wert)
        Using reader = cmd.ExecuteReader()
            If reader.Read() Then Return reader.GetValue(field)
        End Using
        Return Nothing
    End Function

End Class
