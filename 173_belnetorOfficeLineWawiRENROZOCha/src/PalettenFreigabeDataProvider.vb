' Reads and changes the block reasons, special releases and release status of one pallet, which is
' keyed by Mandant, Versandeinheit and Belegjahr. Every method gets its SQL text or WHERE clause
' from PalettenFreigabeSql and runs it on the Mandant's MainDevice, either as a reader, as a
' lookup or as a command. The command builders execute nothing: each returns a list of two
' commands, and the abaPaletten status command from PaletteAbaFreigabestatusSetzenCommand is
' always the second entry, after the change it belongs to. Readers handed to callers stay open,
' while the two count methods dispose the reader they open.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Extensions
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports belnetor.Sage100.Wawi.RENROZO.Chargen
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration

Public Class PalettenFreigabeDataProvider


#Region "Palletten Sperrgründe"
    ''' <summary>
    ''' Liefert alle aktiven Palettensperrgründe aus abaPalettenSperrgruende für eine Versandeinheit und das Belegjahr
    ''' </summary>
    Public Shared Function getPalettenSperrgruendeReader(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short) As IGenericReader

        ' The reader is returned open and positioned before the first row, so the caller must read
        ' it and dispose it.
        Dim sqlString = PalettenFreigabeSql.palettenSperrgruendeSelect(man, versandeinheit, belegjahr)

        Return man.MainDevice.GenericConnection.ExecuteReader(sqlString)

    End Function

    ''' <summary>
    ''' RowExists checks whether any abaPalettenSperrgruende row matches the clause built for this
    ''' pallet and this reason. "Versandeinheit" is only the column the lookup reads, so the result
    ''' is false when no matching row exists.
    ''' </summary>
    Public Shared Function PalettenSperrgrundExists(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal sperrgrund As Integer) As Boolean

        Dim clause = PalettenFreigabeSql.paletteSperrgrundExistsClause(man, versandeinheit, belegjahr, sperrgrund)

        Return man.MainDevice.Lookup.RowExists("Versandeinheit", "abaPalettenSperrgruende", clause)
    End Function


#End Region


#Region "Palletten Sonderfreigaben"

    ''' <summary>
    ''' Liefert alle aktiven Palettensonderfreigaben aus abaPalettenSonderfreigaben für eine Versandeinheit und das Belegjahr
    ''' </summary>
    Public Shared Function getPalettenSonderfreigabenReader(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short) As IGenericReader

        Dim sqlString As String = PalettenFreigabeSql.palettenSonderfreigabenSelect(man, versandeinheit, belegjahr)

        Return man.MainDevice.GenericConnection.ExecuteReader(sqlString)

    End Function

    ''' <summary>
    ''' Works like PalettenSperrgrundExists, but against abaPalettenSonderfreigaben and a special
    ''' release number.
    ''' </summary>
    Public Shared Function PalettenSonderfreigabeExists(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal sonderfreigabe As Int32) As Boolean

        Dim clause = PalettenFreigabeSql.paletteSonderfreigabeExistsClause(man, versandeinheit, belegjahr, sonderfreigabe)

        Return man.MainDevice.Lookup.RowExists("Versandeinheit", "abaPalettenSonderfreigaben", clause)

    End Function

    ''' <summary>
    ''' Both commands are built here and none is run. The special release row change for the given
    ''' activation state comes first, then the abaPaletten status update, so running the list in
    ''' order updates the status after the release rows have changed.
    ''' </summary>
    Public Shared Function PaletteSonderfreigabeSetzenCommand(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal aktiv As Boolean, ByVal sonderfreigabe As Int32, ByVal sonderfreigabeBezeichnung As String, ByVal freigabeDatum As Date) As List(Of IGenericCommand)

        Dim retVal = New List(Of IGenericCommand)

        ' abaPalettenSonderfreigaben
        retVal.Add(PalettenFreigabeSql.PaletteSonderfreigabeSetzenCommandRecursive(man, versandeinheit, belegjahr, aktiv, sonderfreigabe, sonderfreigabeBezeichnung, freigabeDatum))

        ' abaPaletten
        retVal.Add(PalettenFreigabeSql.PaletteAbaFreigabestatusSetzenCommand(man, versandeinheit, belegjahr))

        Return retVal

    End Function

    ''' <summary>
    ''' Counts by stepping through the whole result of the same select that
    ''' getPalettenSonderfreigabenReader uses. No rows gives 0, and three returned rows give 3.
    ''' </summary>
    Public Shared Function PaletteCountSonderfreigaben(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short) As Int32

        Dim retVal = 0

        Dim sqlString As String = PalettenFreigabeSql.palettenSonderfreigabenSelect(man, versandeinheit, belegjahr)

        Dim reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sqlString)

        While reader.Read
            retVal += 1
        End While

        ' The reader is released here because, unlike the reader getters, this method does not
        ' hand it to a caller.
        DisposeReader(reader)

        Return retVal

    End Function

    ''' <summary>
    ''' The FreigabeStatus column is read as a 16-bit integer and cast to abaFREIGABE_STATUS without
    ''' a range check, so a stored value outside the enum still comes back as that raw number.
    ''' </summary>
    Public Shared Function GetPalettenFreigabeStatus(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short) As abaEnum.abaFREIGABE_STATUS

        Dim clause As String = PalettenFreigabeSql.palettenClause(man, versandeinheit, belegjahr).ToString

        Return CType(man.MainDevice.Lookup.GetInt16("FreigabeStatus", "abaPaletten", clause.ToString), abaEnum.abaFREIGABE_STATUS)

    End Function

    Public Shared Function GetPalettenSperrgrund(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short) As Int32

        Dim clause As String = PalettenFreigabeSql.palettenClause(man, versandeinheit, belegjahr).ToString


        ' The Int32 lookup result is passed through ConversionHelper.ToInt32 before it is returned
        ' as the pallet's current Sperrgrund.
        Return ConversionHelper.ToInt32(man.MainDevice.Lookup.GetInt32("Sperrgrund", "abaPaletten", clause.ToString))

    End Function
#End Region

#Region "Commands zum Sperren/Freigeben und Setzen des Status"
    ''' <summary>
    ''' Pairs the command that releases the pallet's block reasons as of freigabeDatum with the
    ''' abaPaletten status update, in that order.
    ''' </summary>
    Public Shared Function PaletteFreigebenCommand(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal freigabeDatum As Date) As List(Of IGenericCommand)

        Dim retVal = New List(Of IGenericCommand)

        ' abaPalettenSperrgruende
        retVal.Add(PalettenFreigabeSql.PaletteFreigebenCommandRecursive(man, versandeinheit, belegjahr, freigabeDatum))

        ' abaPaletten
        retVal.Add(PalettenFreigabeSql.PaletteAbaFreigabestatusSetzenCommand(man, versandeinheit, belegjahr))

        Return retVal

    End Function

    ''' <summary>
    ''' Both entries target abaPaletten: the first writes the given Sperrgrund, date and status
    ''' directly, and the second is the same status command that all the builders here append last.
    ''' </summary>
    Public Shared Function PaletteFreigabestatusSetzenCommand(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal sperrgrund As Int32, ByVal freigabeDatum As Date, ByVal freigabeStatus As abaEnum.abaFREIGABE_STATUS) As List(Of IGenericCommand)

        Dim retVal = New List(Of IGenericCommand)

        ' abaPaletten
        retVal.Add(PalettenFreigabeSql.paletteFreigabestatusSetzenCommand(man, versandeinheit, belegjahr, sperrgrund, freigabeDatum, freigabeStatus))

        ' abaPaletten
        retVal.Add(PalettenFreigabeSql.PaletteAbaFreigabestatusSetzenCommand(man, versandeinheit, belegjahr))

        Return retVal

    End Function


    ''' <summary>
    ''' Pairs the command that blocks the pallet with the given reason in abaPalettenSperrgruende
    ''' with the trailing abaPaletten status update.
    ''' </summary>
    Public Shared Function PaletteSperrenCommand(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal sperrgrund As Int32) As List(Of IGenericCommand)

        Dim retVal = New List(Of IGenericCommand)

        ' abaPalettenSperrgruende
        retVal.Add(PalettenFreigabeSql.paletteSperrenCommandRecursive(man, versandeinheit, belegjahr, sperrgrund))

        ' abaPaletten
        retVal.Add(PalettenFreigabeSql.PaletteAbaFreigabestatusSetzenCommand(man, versandeinheit, belegjahr))

        Return retVal

    End Function


    ''' <summary>
    ''' The sperren flag, name, measure, comment and date all go to a single block reason command,
    ''' and the status update is appended after it as in the other builders.
    ''' </summary>
    Public Shared Function PaletteSperrgrundSetzenCommand(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal sperren As Boolean, ByVal sperrgrund As Int32, ByVal sperrgrundBezeichnung As String, ByVal massnahme As String, ByVal kommentar As String, ByVal freigabeDatum As Date) As List(Of IGenericCommand)
        Dim retVal = New List(Of IGenericCommand)

        ' abaPalettenSperrgruende
        retVal.Add(PalettenFreigabeSql.PaletteSperrgrundSetzenCommandRecursive(man, versandeinheit, belegjahr, sperren, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, freigabeDatum))

        ' abaPaletten
        retVal.Add(PalettenFreigabeSql.PaletteAbaFreigabestatusSetzenCommand(man, versandeinheit, belegjahr))

        Return retVal

    End Function

#End Region


#Region "Query zur Ermittlung der Sperrgründe zu einer Palette"

    ''' <summary>
    ''' Counting mirrors PaletteCountSonderfreigaben but uses the block reason select, so it matches
    ''' the number of rows that getPalettenSperrgruendeReader would return.
    ''' </summary>
    Public Shared Function PaletteCountSperrgruende(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short) As Int32

        Dim retVal = 0

        Dim sqlString As String = PalettenFreigabeSql.palettenSperrgruendeSelect(man, versandeinheit, belegjahr)

        Dim reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sqlString)

        While reader.Read
            retVal += 1
        End While

        DisposeReader(reader)

        Return retVal

    End Function

#End Region


    ''' <summary>
    ''' Friend visibility keeps this reader inside the assembly. The reader is returned open and the
    ''' caller disposes it.
    ''' </summary>
    Friend Shared Function PaletteGetArtikelChargeSingleReader(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short) As IGenericReader

        Dim sqlString As String = PalettenFreigabeSql.palettenArtikelChargeSingleSelect(man, versandeinheit, belegjahr)

        Dim retVal = man.MainDevice.GenericConnection.ExecuteReader(sqlString)

        Return retVal

    End Function

    ''' <summary>
    ''' Same pattern as the charge reader, but over the serial number select, and public.
    ''' </summary>
    Public Shared Function PaletteGetArtikelSeriennummerSingleReader(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short) As IGenericReader

        Dim sqlString As String = PalettenFreigabeSql.palettenArtikelSeriennummerSingleSelect(man, versandeinheit, belegjahr)

        Dim retVal = man.MainDevice.GenericConnection.ExecuteReader(sqlString)

        Return retVal

    End Function

    Friend Shared Function ChildPalettenCommand(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Short) As IGenericCommand

        ' Selects the direct children of a pallet, meaning the rows whose VaterVersandeinheit and
        ' VaterBelegJahr point to the given pallet. WITH(readuncommitted) lets the query see rows
        ' from transactions that have not committed yet.
        Dim sqlText As String = "SELECT Versandeinheit, BelegJahr from abaPaletten WITH(readuncommitted)" & " WHERE Mandant = @Mandant AND VaterVersandeinheit = @Versandeinheit and VaterBelegJahr = @BelegJahr"

        ' The command is only created here, and the caller executes it.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateCommand(GenericCommandType.Text, sqlText, True)

        ' The Mandant filter uses the Mandant's Id, so only children within the same Mandant are
        ' returned.
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("BelegJahr", GetType(Short), belegjahr)

        Return cmd

    End Function

End Class
