' Loads and saves the serial-number rows attached to an MDE position reference, choosing the table
' by save mode. Loading empties the reference's serial list and counts matching rows. Only when
' rows exist does it read them, adding one entry per row, filling it through data2Object and
' marking it clean. Saving assigns an id if none exists, runs the save command, then reads back
' the row's RowGuid.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Imports belnetor.OfficeLine.Integration


Public Class MdeBelegPositionReferenzSnDataProvider

	''' <summary>
	''' Lädt alle Seriennummern einer MDE-Belegposition-Referenz
	''' </summary>
	''' <param name="man"></param>
	''' <param name="mdePosRef"></param>
	''' <param name="saveMode"></param>
	''' <remarks></remarks>
	Public Shared Sub LoadMdeBelPosRefSeriennummern(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer)

		Dim reader As IGenericReader = Nothing

		Try
			' Removing from the end keeps RemoveAt from shifting entries not yet visited, and the
			' list is left empty even when no rows are found.
			For i As Integer = mdePosRef.MdePosRefSeriennummern.Count - 1 To 0 Step -1
				mdePosRef.MdePosRefSeriennummern.RemoveAt(i)
			Next

			Dim rowC As Integer = 0
			rowC = man.MainDevice.GenericConnection.Lookup.RowCount(SqlMdeBelegPositionReferenzSn.getTableName(saveMode), SqlMdeBelegPositionReferenz.getClauseMdePosRefSeriennummern(man, mdePosRef, saveMode).ToString)

			' A count of zero returns before any reader is opened, so reader stays Nothing for the
			' Finally block.
			If rowC <= 0 Then
				Return
			End If

			reader = man.MainDevice.GenericConnection.ExecuteReader(SqlMdeBelegPositionReferenzSn.MdeBelPosRefSeriennummernSelect(man, mdePosRef, saveMode, aenderungsNummer))

			Do While reader.Read
				Dim mdePosRefSn As MdePositionRefSn = mdePosRef.AddMdePositionSeriennummer(reader.GetString("Seriennummer"))
				data2Object(man, mdePosRefSn, saveMode, reader)

				' Cleared after filling so freshly loaded entries do not count as changed.
				mdePosRefSn.Dirty = False
			Loop
		Catch Ex As Exception
			Throw
		Finally
			ToolsErrors.DisposeReader(reader)
		End Try

	End Sub

	Public Shared Sub Save(ByVal man As Mandant, ByVal mdePosRefSn As MdePositionRefSn, ByVal saveMode As MdeEnum.MDE_SAVE_MODE)

		' An id of zero or less counts as unassigned, and one new value is requested before the
		' save command runs.
		Try
			'falls noch kein Tan vergeben wurde, neuen Tan vergeben
			If mdePosRefSn.mdeBelPosSnId <= 0 Then
				'tan besorgen
				mdePosRefSn.mdeBelPosSnId = belnetor.OfficeLine.Integration.BasicFunctions.GetBelnetorTan(man, "abaMdeBelegePositionenReferenzSn", 1)
			End If

			'Seriennummer speichern
			SqlMdeBelegPositionReferenzSn.SaveCommand(man, mdePosRefSn, saveMode).ExecuteNonQuery()

			'RowGuid laden
			mdePosRefSn.RowGuid = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("RowGuid", SqlMdeBelegPositionReferenzSn.getTableName(saveMode), SqlMdeBelegPositionReferenzSn.getClause(man, mdePosRefSn, saveMode).ToString, DBNull.Value))

			' Reached only after both the save and the RowGuid lookup succeed, because exceptions
			' are rethrown and leave Dirty set.
			mdePosRefSn.Dirty = False
		Catch Ex As Exception
			Throw
		Finally
		End Try

	End Sub

#Region " private "

	''' <summary>
	''' Daten in das Objekt übertragen
	''' </summary>
	''' <param name="reader"></param>
	''' <remarks></remarks>
	Private Shared Sub data2Object(ByVal man As Mandant, ByVal mdeposRefSn As MdePositionRefSn, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal reader As IGenericReader)

		mdeposRefSn.ReadKeys(reader, saveMode)
		mdeposRefSn.Seriennummer = reader.GetString("Seriennummer")

		' Non-empty error and warning texts are both appended under code 5400, while null or empty
		' text adds nothing.
		Dim errors As String = reader.GetString("MdeFehler")
		If Not String.IsNullOrEmpty(errors) Then
			mdeposRefSn.Errors.AppendError(5400, errors)
		End If

		Dim warnings As String = reader.GetString("MdeWarnungen")
		If Not String.IsNullOrEmpty(warnings) Then
			mdeposRefSn.Errors.AppendWarning(5400, warnings)
		End If

		mdeposRefSn.RowGuid = reader.GetValue("RowGuid").ToString
	End Sub
#End Region

End Class
