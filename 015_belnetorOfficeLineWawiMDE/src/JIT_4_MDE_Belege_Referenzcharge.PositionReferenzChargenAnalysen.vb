' Loads and saves the analysis rows that belong to an MDE position reference batch. Loading
' empties the batch's analysis collection and counts the matching rows in the table chosen by
' saveMode. Only if rows exist does it read them and fill one entry per row through data2Object,
' marking each as unchanged. Save gives a new analysis an ID, writes it with the generated save
' command, reads its RowGuid back and clears its Dirty flag. saveMode selects the table name,
' clauses and key reading in every step.
Option Explicit On
Option Strict On
Imports Renlarex.OfficeLine.Data
Imports System.Text
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration

Public Class MdeBelegPositionReferenzChAnalyseDataProvider



    ''' <summary>
    ''' Lädt alle Analysen einer Mde-Referenzcharge
    ''' </summary>
    Public Shared Sub LoadMdeBelPosRefChargenAnalysen(ByVal man As Mandant, ByVal mdePosRefCh As MdePositionRefCh, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer)
        Dim reader As IGenericReader = Nothing
        Try
            ' Removing from the last index down keeps the remaining indexes valid. Existing
            ' entries are dropped even when no rows are found.
            For index As Integer = mdePosRefCh.MdePosRefChargenAnalysen.Count - 1 To 0 Step -1
                mdePosRefCh.MdePosRefChargenAnalysen.RemoveAt(index)
            Next
            Dim rowCount As Integer = 0
            ' The count does not take aenderungsNummer; it only decides whether a reader is opened
            ' at all.
            rowCount = man.MainDevice.GenericConnection.Lookup.RowCount(SqlMdeBelegPositionReferenzChAnalyse.getTableName(saveMode), SqlMdeBelegPositionReferenzCh.getClauseMdePosRefChargenAnalysen(man, mdePosRefCh, saveMode).ToString())
            If rowCount > 0 Then
                reader = man.MainDevice.GenericConnection.ExecuteReader(SqlMdeBelegPositionReferenzChAnalyse.MdeBelPosRefChargenAnalysenSelect(man, mdePosRefCh, saveMode, aenderungsNummer))
                Do While reader.Read()
                    ' MdePositionRefChAnalyse anlegen
                    Dim mdePosRefChAnalyse As MdePositionRefChAnalyse = Nothing
                    ' Each row yields the entry added under its AnalyseID, which data2Object then
                    ' fills.
                    mdePosRefChAnalyse = mdePosRefCh.addMdePositionChargeAnalyse(reader.GetInt32("AnalyseID"))
                    data2Object(man, mdePosRefChAnalyse, saveMode, reader)
                    ' Dirty is reset after filling so that a freshly loaded analysis counts as
                    ' unchanged.
                    mdePosRefChAnalyse.Dirty = False
                Loop
            End If
        Catch ex As Exception
            Throw
        Finally
            ' The reader is released here whether loading succeeds or throws.
            ToolsErrors.DisposeReader(reader)
        End Try
    End Sub

    Public Shared Sub Save(man As Mandant, ByVal mdePosRefChAnalyse As MdePositionRefChAnalyse, ByVal saveMode As MdeEnum.MDE_SAVE_MODE)
        Try
            ' An ID of 0 or below marks a new analysis. It gets a number from GetBelnetorTan for
            ' this table before the save command is built.
            If mdePosRefChAnalyse.AnalyseID <= 0 Then
                mdePosRefChAnalyse.AnalyseID = BasicFunctions.GetBelnetorTan(man, "abaMdeBelegePositionenReferenzChAnalysen", 1)
            End If
            Dim cmd As IGenericCommand = SqlMdeBelegPositionReferenzChAnalyse.SaveCommand(man, mdePosRefChAnalyse, saveMode)
            cmd.ExecuteNonQuery()
            ' The RowGuid is read back using the analysis key clause, so the object holds the
            ' value stored for this row.
            mdePosRefChAnalyse.RowGuid = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("RowGuid", SqlMdeBelegPositionReferenzChAnalyse.getTableName(saveMode), SqlMdeBelegPositionReferenzChAnalyse.getClause(man, mdePosRefChAnalyse, saveMode).ToString(), DBNull.Value))
            mdePosRefChAnalyse.Dirty = False
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub

    Private Shared Sub data2Object(ByVal man As Mandant, ByVal mdeposRefChAnalyse As MdePositionRefChAnalyse, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal reader As IGenericReader)
        mdeposRefChAnalyse.ReadKeys(reader, saveMode)
        mdeposRefChAnalyse.MerkmalID = reader.GetInt32("MerkmalID")
        mdeposRefChAnalyse.Bemerkungen = reader.GetString("Bemerkungen")
        mdeposRefChAnalyse.Bearbeiter = reader.GetString("Bearbeiter")
        mdeposRefChAnalyse.Datum = reader.GetDateTime("Datum")
        mdeposRefChAnalyse.Istwert = reader.GetNullableDecimal("Istwert")
        mdeposRefChAnalyse.Sollwert = reader.GetNullableDecimal("Sollwert")
        mdeposRefChAnalyse.ToleranzAbsolutMin = reader.GetNullableDecimal("ToleranzAbsolutMin")
        mdeposRefChAnalyse.ToleranzAbsolutMax = reader.GetNullableDecimal("ToleranzAbsolutMax")
        ' Stored MDE error and warning texts are restored into the Errors collection under code
        ' 5400. Empty texts add nothing.
        Dim fehler As String = reader.GetString("MdeFehler")
        If Not String.IsNullOrEmpty(fehler) Then
            mdeposRefChAnalyse.Errors.AppendError(5400, fehler)
        End If
        Dim warnungen As String = reader.GetString("MdeWarnungen")
        If Not String.IsNullOrEmpty(warnungen) Then
            mdeposRefChAnalyse.Errors.AppendWarning(5400, warnungen)
        End If
        mdeposRefChAnalyse.RowGuid = reader.GetValue("RowGuid").ToString
    End Sub


End Class
