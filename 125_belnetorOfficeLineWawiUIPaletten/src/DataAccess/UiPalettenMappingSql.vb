' Builds, but does not execute, the command that selects all columns of a Mandant's
' abaUIPalettenMapping rows, ordered by ImportSpalte.
Imports System.Text
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Namespace DataAccess
Public Class UiPalettenMappingSql
    Friend Shared Function UiMappingSelectCommand(man As Mandant) As IGenericCommand
        Dim whereClause As New StringBuilder()
        whereClause.AppendFormat(" (Mandant={0})", man.Id)

        Dim sql As New StringBuilder()
        sql.Append("SELECT *")
        ' READUNCOMMITTED reads without shared locks, so rows from uncommitted transactions can
        ' appear.
        sql.AppendFormat(" FROM {0} WITH (READUNCOMMITTED)", "abaUIPalettenMapping")
        sql.AppendFormat(" WHERE {0}", whereClause.ToString())
        sql.AppendFormat(" ORDER BY {0}", "ImportSpalte")

        Dim cmd As IGenericCommand

        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString())

        Return cmd
    End Function
End Class
End Namespace
