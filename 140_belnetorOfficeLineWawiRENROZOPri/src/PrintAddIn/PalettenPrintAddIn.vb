' Print add-in for pallet data that checks the pallet and load-carrier print tables exist and
' empties them on request, for the pallet and load-carrier print helpers.
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten

Namespace PrintAddIn

	Public Class PalettenPrintAddIn

		Inherits PrintAddInBase

#Region " Constructors "

		Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal dbTarget As DAO.Database)
			MyBase.New(man, dbTarget)

		End Sub

#End Region

#Region " Properties "

		Dim _tablesValidated As Boolean = False
		Public Overrides Property TablesValidated() As Boolean
			Get
				Return _tablesValidated
			End Get
			Set(ByVal value As Boolean)
				_tablesValidated = value
			End Set
		End Property

#End Region

#Region " Public Methods "

		''' <summary>
		''' A passed check is cached in _tablesValidated and returns at once on later calls; a
		''' failed check is not cached, so every call repeats it. Failure means MissingPrintTables
		''' is non-empty after the PrintTableExists calls.
		''' </summary>
		Public Overrides Function ValidateTables() As Boolean

			If _tablesValidated Then
				Return True
			End If

			ClearMissingTablesAndFields()

			Me.PrintTableExists("abaTblPrintPositionPaletten")
			Me.PrintTableExists("abaTblPrintPositionPalettenPos")
			Me.PrintTableExists("abaTblPrintPositionPalettenPosChargen")
			Me.PrintTableExists("abaTblPrintPositionPalettenPosCollis")
			Me.PrintTableExists("abaTblPrintPositionPalettenPosCollisChargen")
			Me.PrintTableExists("abaTblPrintPositionPalettenPosSerienNr")

			Me.PrintTableExists("abaTblPrintLadungstraeger")

			If Not String.IsNullOrEmpty(MissingPrintTables) Then
				_tablesValidated = False
				Return False
			End If

			_tablesValidated = True
			Return _tablesValidated

		End Function

		''' <summary>
		''' Errors are logged and raised again. The first failure leaves the remaining tables uncleared.
		''' </summary>
		Public Overrides Sub ClearAllPrintTableData()

			Try

				ClearPrintTableData("abaTblPrintPositionPaletten")
				ClearPrintTableData("abaTblPrintPositionPalettenPos")
				ClearPrintTableData("abaTblPrintPositionPalettenPosChargen")
				ClearPrintTableData("abaTblPrintPositionPalettenPosCollis")
				ClearPrintTableData("abaTblPrintPositionPalettenPosCollisChargen")
				ClearPrintTableData("abaTblPrintPositionPalettenPosSerienNr")

				ClearPrintTableData("abaTblPrintLadungstraeger")

			Catch ex As Exception
				TraceLog.LogException(ex)
				Throw
			End Try

		End Sub

#End Region


	End Class

End Namespace
