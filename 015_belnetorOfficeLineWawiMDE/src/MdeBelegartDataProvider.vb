' 015's own reader of the MDE document types (abaMdeBelegarten) that MdeBelegarten caches; MdeBelegart.Init reads the columns.
Imports Renlarex.OfficeLine.Data

Public Class MdeBelegartDataProvider

    Public Shared Function getMdeBelegartRecordset(ByVal man As Renlarex.OfficeLine.Engine.Mandant) As IGenericRecordset
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT * FROM abaMdeBelegarten ORDER BY Kennzeichen")
        Return man.MainDevice.GenericConnection.OpenRecordset(cmd.DynamicSql, True)
    End Function

End Class
