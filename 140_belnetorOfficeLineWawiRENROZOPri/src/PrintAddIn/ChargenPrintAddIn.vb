' Checks that the charge print tables and the Verfallsdatum field exist, caching only a successful
' result, and clears the charge detail and analysis print tables on request.
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten

Namespace PrintAddIn
    Public Class ChargenPrintAddIn
        Inherits PrintAddInBase

        Private _tablesValidated As Boolean

        Public Sub New(man As Mandant, dbTarget As DAO.Database)
            MyBase.New(man, dbTarget)
            _tablesValidated = False
        End Sub

        Public Overrides Property TablesValidated As Boolean
            Get
                Return _tablesValidated
            End Get
            Set(value As Boolean)
                _tablesValidated = value
            End Set
        End Property


        Public Overrides Function ValidateTables() As Boolean

            ' A cached success skips every check; a failed run is not cached, so the next call
            ' checks again.
            If _tablesValidated Then
                Return True
            End If

            ' Runs before the existence checks, whose results are read below through
            ' MissingPrintTables and MissingPrintTableFields.
            ClearMissingTablesAndFields()

            PrintTableExists("abaTblPrintChargenDetails")
            PrintTableExists("abaTblPrintChargenAnalysen")

            PrintTableFieldExists("tblPrintCharge", "Verfallsdatum")

            ' Any missing table or field name fails validation.
            If Not String.IsNullOrEmpty(MissingPrintTables) OrElse Not String.IsNullOrEmpty(MissingPrintTableFields) Then
                _tablesValidated = False
                Return False
            End If

            _tablesValidated = True
            Return _tablesValidated
        End Function

        Public Overrides Sub ClearAllPrintTableData()
            Try
                ClearPrintTableData("abaTblPrintChargenDetails")
                ClearPrintTableData("abaTblPrintChargenAnalysen")
            Catch ex As Exception
                TraceLog.LogException(ex)
                ' Rethrows after logging so callers still see the error; if clearing the details
                ' table fails, the analyses table is not cleared.
                Throw
            End Try
        End Sub
    End Class

End Namespace
