' Builds parameterised SQL Server commands for palette data of a Mandant and returns them
' unexecuted as IGenericCommand objects created on the Mandant's main connection. The save methods
' each emit one IF NOT EXISTS … INSERT … ELSE … UPDATE statement, so a row is created on the first
' call and overwritten on later calls with the same key. The
' PaletteLadungstraegerDeleteNotExistingCommand family removes load-carrier rows that the palette
' no longer carries. That family is scoped per owner: the palette alone, one Beleg position, a
' whole Beleg, a PPS Rueckmeldung, a stock booking or an inventory count line. Column lists,
' update text and most parameter values come from the shared paletteLadungstraeger and
' palettePositionColliCharge helpers, and each method here appends only the key columns specific
' to its owner. A separate delete clears the abaDruckPaletten print rows of the current
' connection.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports System.Text

Partial Public Class SqlPaletten

    ''' <summary>
    ''' Returns an upsert command for one colli/charge entry of a palette position linked to a Beleg
    ''' position. The INSERT and UPDATE share one key, so calling it twice with the same key leaves
    ''' a single row. Columns, values, update text and the palette, colli and charge parameters come
    ''' from the palettePositionColliCharge helpers. This method adds only the Beleg linkage (BelId,
    ''' BelPosID and, for Lager, BelPosStID).
    ''' </summary>
    Public Shared Function PalettePositionColliChargeSaveCommand(ByVal man As Mandant, ByVal palPos As PalettePosition, ByVal colli As Colli, ByVal charge As Charge, ByVal belPos As BelegPosition, ByVal belPosStId As Integer) As IGenericCommand
        Dim sqlCommand As New StringBuilder
        Dim whereClause As String
        Dim tablename As String
        Dim dbcmd As IGenericCommand

        ' Only EingangRechnungseingang selects the EK table; every other Erfassungsart, Lager
        ' included, writes to the VK table.
        If belPos.Erfassungsart = BelegPositionErfassungsartEnum.EingangRechnungseingang Then
            tablename = TABLE_PALETTENPOSCOLLISCHARGEN_EK
        Else
            tablename = TABLE_PALETTENPOSCOLLISCHARGEN_VK
        End If

        ' This key decides between insert and update and is reused verbatim in the existence check
        ' and in the UPDATE's WHERE, so both address the same rows. @Mandant, @Versandeinheit,
        ' @BelegJahr, @StId, @ColliID and @Charge are not appended in this method and have to be
        ' bound by the fill call.
        whereClause = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND ColliID = @ColliID AND Charge = @Charge AND BelId = @BelID AND BelPosID = @BelPosID"

        ' For Lager positions the stock sub-id becomes part of the key, so rows that differ only
        ' in BelPosStId are kept apart; for other kinds the column is neither matched nor written.
        If belPos.Erfassungsart = BelegPositionErfassungsartEnum.Lager Then
            whereClause += " AND BelPosStId = @BelPosStId"
        End If
        sqlCommand.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", tablename, whereClause)
        sqlCommand.Append(" BEGIN ")
        sqlCommand.AppendFormat(" INSERT INTO {0} ( ", tablename)
        sqlCommand.Append(palettePositionColliChargeSqlInsertCommandFields())
        sqlCommand.Append(", BelId")
        sqlCommand.Append(", BelPosID")
        ' The same Lager test is repeated for the column list, the value list and the parameter
        ' binding, so the INSERT always has as many columns as values and every referenced
        ' parameter is bound.
        If belPos.Erfassungsart = BelegPositionErfassungsartEnum.Lager Then
            sqlCommand.Append(", BelPosStID")
        End If
        sqlCommand.Append(") VALUES (")
        sqlCommand.Append(palettePositionColliChargeSqlInsertCommandValues())
        sqlCommand.Append(", @BelId")
        sqlCommand.Append(", @BelPosID")
        If belPos.Erfassungsart = BelegPositionErfassungsartEnum.Lager Then
            sqlCommand.Append(", @BelPosStID")
        End If
        sqlCommand.Append(")")
        sqlCommand.Append(" END ")
        sqlCommand.Append(" ELSE ")
        sqlCommand.Append(" BEGIN ")
        sqlCommand.AppendFormat(" UPDATE {0} SET  ", tablename)
        sqlCommand.AppendFormat(palettePositionColliChargeSqlUpdateCommandText)
        sqlCommand.AppendFormat(" WHERE {0}", whereClause)
        sqlCommand.Append(" END ")

        ' The command is created from the finished text; parameters are attached afterwards, and
        ' every name used in the text must be bound before execution.
        dbcmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)

        ' The fill helper receives the command together with the palette position, colli and
        ' charge; the Beleg-link parameters follow below.
        palettePositionColliChargeFillCommand(man, palPos, colli, charge, dbcmd)

        ' BelID carries the Beleg handle and BelPosID the position handle. Example: a Lager
        ' position with belPosStId 3 gets three parameters here (handle, position handle, 3); any
        ' other kind gets two, and belPosStId is ignored.
        dbcmd.AppendInParameter("BelID", GetType(Integer), belPos.BelegHandle)
        dbcmd.AppendInParameter("BelPosID", GetType(Integer), belPos.Handle)
        If belPos.Erfassungsart = BelegPositionErfassungsartEnum.Lager Then
            dbcmd.AppendInParameter("BelPosStID", GetType(Integer), belPosStId)
        End If
        Return dbcmd
    End Function

    ''' <summary>
    ''' Deletes the print staging rows in abaDruckPaletten for this Mandant and for the ConnectionId
    ''' of the multi-user service only, so rows written under other connection ids are left in
    ''' place.
    ''' </summary>
    Public Shared Function PalettenPrintDeleteCommand(ByVal man As Mandant) As IGenericCommand
        Dim sqlCommand As New StringBuilder
        Dim dbCmd As IGenericCommand

        sqlCommand.Append("DELETE FROM abaDruckPaletten")
        sqlCommand.Append(" WHERE Mandant = @Mandant AND ConnID = @ConnID")
        dbCmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)

        dbCmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        dbCmd.AppendInParameter("ConnID", GetType(Integer), man.MultiUserServiceMain.ConnectionId)

        Return dbCmd
    End Function

    ''' <summary>
    ''' Palette-level overload, keyed only by Mandant, Versandeinheit and BelegJahr on the plain
    ''' Ladungstraeger table. Two DELETE variants are prepared and one is returned: the Beleg
    ''' variant covers Typ 0 rows and keeps only the palette's own Ladungstraeger, while the
    ''' LagerBuchung variant covers Typ 1 rows and keeps only the Kennzeichen of its Lagentrenner.
    ''' </summary>
    Public Shared Function PaletteLadungstraegerDeleteNotExistingCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal typ As PalettenEnum.Ladungstraegertyp) As IGenericCommand
        Dim sqlCommand As New StringBuilder
        Dim sqlFromBeleg As New StringBuilder
        Dim sqlFromLagerBuchung As New StringBuilder
        Dim sqlWhereLadungstraeger As New StringBuilder
        Dim sqlWhereLagentrenner As New StringBuilder
        Dim dbcmd As IGenericCommand
        Dim ladungstraeger As Ladungstraeger

        'Gilt für Beleg (um Daten aus LagerBuchung gekürzt) und LagerBuchung
        sqlFromBeleg.AppendFormat("DELETE FROM {0}", TABLE_PALETTENLADUNGSTRAEGER)
        ' This base filter is shared by both variants. It is copied into sqlFromLagerBuchung
        ' before either variant receives its Typ and NOT IN conditions, so later appends to one
        ' builder do not leak into the other.
        sqlFromBeleg.Append(" WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")

        sqlFromLagerBuchung.Append(sqlFromBeleg)

        'für Beleg: Ladungsträger und Typ darf NICHT mehr gespeichert sein (unabhängig von BelPosId)
        If Not palette.Ladungstraeger Is Nothing AndAlso Not Info.IsNullOrEmpty(palette.Ladungstraeger.Kennzeichen) Then
            ladungstraeger = palette.Ladungstraeger
            If sqlWhereLadungstraeger.Length > 0 Then
                sqlWhereLadungstraeger.Append(", ")
            End If
            ' Kennzeichen values enter the statement text as literals through
            ' SqlStrings.ToSqlString, not as bound parameters, since the NOT IN list is assembled
            ' as text.
            sqlWhereLadungstraeger.Append(SqlStrings.ToSqlString(ladungstraeger.Kennzeichen))
        End If

        ' Example: a palette whose Ladungstraeger has Kennzeichen X yields "… AND Typ = @Typ0 AND
        ' Ladungstraeger NOT IN (literal of X)", which removes every other Typ 0 carrier of the
        ' palette.
        sqlFromBeleg.Append(" AND Typ = @Typ0")
        If sqlWhereLadungstraeger.Length > 0 Then
            sqlFromBeleg.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlWhereLadungstraeger.ToString)
        End If

        'für LagerBuchung: Ladungsträger kann gespeichert sein, aber nicht als Lagentrenner
        If Not palette.Lagentrenner Is Nothing Then
            ' Every Lagentrenner with a non-empty Kennzeichen joins the keep list, separated by ",
            ' ". Example: Kennzeichen A, empty, B gives two literals, A and B. A duplicate
            ' Kennzeichen is listed twice, which NOT IN treats like one entry.
            For Each ladungstraeger In palette.Lagentrenner
                If Not Info.IsNullOrEmpty(ladungstraeger.Kennzeichen) Then
                    If sqlWhereLagentrenner.Length > 0 Then
                        sqlWhereLagentrenner.Append(", ")
                    End If
                    sqlWhereLagentrenner.Append(SqlStrings.ToSqlString(ladungstraeger.Kennzeichen))
                End If
            Next
        End If

        ' With no usable Lagentrenner the NOT IN part is omitted, so all Typ 1 rows for the key
        ' are deleted.
        sqlFromLagerBuchung.Append(" AND Typ = @Typ1")
        If sqlWhereLagentrenner.Length > 0 Then
            sqlFromLagerBuchung.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlWhereLagentrenner.ToString)
        End If

        ' Any typ other than Beleg selects the LagerBuchung variant.
        If typ = PalettenEnum.Ladungstraegertyp.Beleg Then
            sqlCommand.Append(sqlFromBeleg)
        Else
            sqlCommand.Append(sqlFromLagerBuchung)
        End If

        dbcmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)
        ' Typ0 and Typ1 are always bound with 0 and 1, although the returned statement references
        ' only one of them.
        dbcmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        dbcmd.AppendInParameter("Versandeinheit", GetType(Long), palette.Versandeinheit)
        dbcmd.AppendInParameter("Belegjahr", GetType(Short), palette.Belegjahr)
        dbcmd.AppendInParameter("Typ0", GetType(Short), CShort(0))
        dbcmd.AppendInParameter("Typ1", GetType(Short), CShort(1))

        Return dbcmd
    End Function

    ''' <summary>
    ''' Position-level overload with the same two-variant scheme. The table follows the position's
    ''' Erfassungsart, and the rows are narrowed to one Beleg position, so carriers of other
    ''' positions on the same palette are not touched.
    ''' </summary>
    Public Shared Function PaletteLadungstraegerDeleteNotExistingCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal belpos As BelegPosition, ByVal belPosStId As Integer, ByVal typ As PalettenEnum.Ladungstraegertyp) As IGenericCommand
        Dim sqlCommand As New StringBuilder
        Dim sqlFromBeleg As New StringBuilder
        Dim sqlFromLagerBuchung As New StringBuilder
        Dim sqlWhereLadungstraeger As New StringBuilder
        Dim sqlWhereLagentrenner As New StringBuilder
        Dim dbcmd As IGenericCommand
        Dim ladungstraeger As Ladungstraeger
        Dim tablename As String

        ' EingangRechnungseingang selects the EK table; all other kinds, Lager included, use the
        ' VK table, matching the choice in PalettePositionColliChargeSaveCommand.
        If belpos.Erfassungsart = BelegPositionErfassungsartEnum.EingangRechnungseingang Then
            tablename = TABLE_PALETTENLADUNGSTRAEGER_EK
        Else
            tablename = TABLE_PALETTENLADUNGSTRAEGER_VK
        End If

        'Gilt für Beleg (um Daten aus LagerBuchung gekürzt) und LagerBuchung
        sqlFromBeleg.AppendFormat("DELETE FROM {0}", tablename)
        ' BelId and BelPosID restrict the base filter to the given Beleg position before the
        ' variant-specific conditions are added.
        sqlFromBeleg.Append(" WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND BelId = @BelId AND BelPosID = @BelPosID")
        ' For Lager positions BelPosStId narrows the rows further. This condition is appended
        ' before the copy below, so both variants carry it.
        If belpos.Erfassungsart = BelegPositionErfassungsartEnum.Lager Then
            sqlFromBeleg.Append(" AND BelPosStId = @BelPosStId")
        End If

        sqlFromLagerBuchung.Append(sqlFromBeleg)

        'für Beleg: Ladungsträger und Typ darf NICHT mehr gespeichert sein
        If Not palette.Ladungstraeger Is Nothing AndAlso Not Info.IsNullOrEmpty(palette.Ladungstraeger.Kennzeichen) Then
            ladungstraeger = palette.Ladungstraeger
            If sqlWhereLadungstraeger.Length > 0 Then
                sqlWhereLadungstraeger.Append(", ")
            End If
            sqlWhereLadungstraeger.Append(SqlStrings.ToSqlString(ladungstraeger.Kennzeichen))
        End If

        sqlFromBeleg.Append(" AND Typ = @Typ0")
        If sqlWhereLadungstraeger.Length > 0 Then
            sqlFromBeleg.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlWhereLadungstraeger.ToString)
        End If

        'für LagerBuchung: Ladungsträger kann gespeichert sein, aber nicht als Lagentrenner
        If Not palette.Lagentrenner Is Nothing Then
            For Each ladungstraeger In palette.Lagentrenner
                If Not Info.IsNullOrEmpty(ladungstraeger.Kennzeichen) Then
                    If sqlWhereLagentrenner.Length > 0 Then
                        sqlWhereLagentrenner.Append(", ")
                    End If
                    sqlWhereLagentrenner.Append(SqlStrings.ToSqlString(ladungstraeger.Kennzeichen))
                End If
            Next
        End If

        sqlFromLagerBuchung.Append(" AND Typ = @Typ1")
        If sqlWhereLagentrenner.Length > 0 Then
            sqlFromLagerBuchung.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlWhereLagentrenner.ToString)
        End If

        If typ = PalettenEnum.Ladungstraegertyp.Beleg Then
            sqlCommand.Append(sqlFromBeleg)
        Else
            sqlCommand.Append(sqlFromLagerBuchung)
        End If

        dbcmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)
        dbcmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        dbcmd.AppendInParameter("Versandeinheit", GetType(Long), palette.Versandeinheit)
        dbcmd.AppendInParameter("Belegjahr", GetType(Short), palette.Belegjahr)
        dbcmd.AppendInParameter("Typ0", GetType(Short), CShort(0))
        dbcmd.AppendInParameter("Typ1", GetType(Short), CShort(1))
        ' BelID and BelPosID come from the position's handles; BelPosStId is bound only for Lager,
        ' in step with the SQL text.
        dbcmd.AppendInParameter("BelID", GetType(Integer), belpos.BelegHandle)
        dbcmd.AppendInParameter("BelPosID", GetType(Integer), belpos.Handle)
        If belpos.Erfassungsart = BelegPositionErfassungsartEnum.Lager Then
            dbcmd.AppendInParameter("BelPosStId", GetType(Integer), belPosStId)
        End If

        Return dbcmd
    End Function

    ''' <summary>
    ''' Beleg-level overload. The table is chosen from the Beleg's own Erfassungsart
    ''' (BelegErfassungsartEnum) rather than from a position, and BelPosID is fixed to 0, so only
    ''' rows of this Beleg stored with BelPosID 0 can be deleted.
    ''' </summary>
    Public Shared Function PaletteLadungstraegerDeleteNotExistingCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal beleg As Beleg, ByVal typ As PalettenEnum.Ladungstraegertyp) As IGenericCommand
        Dim sqlCommand As New StringBuilder
        Dim sqlFromBeleg As New StringBuilder
        Dim sqlFromLagerBuchung As New StringBuilder
        Dim sqlWhereLadungstraeger As New StringBuilder
        Dim sqlWhereLagentrenner As New StringBuilder
        Dim dbcmd As IGenericCommand
        Dim ladungstraeger As Ladungstraeger
        Dim tablename As String

        If beleg.Erfassungsart = BelegErfassungsartEnum.EingangRechnungseingang Then
            tablename = TABLE_PALETTENLADUNGSTRAEGER_EK
        Else
            tablename = TABLE_PALETTENLADUNGSTRAEGER_VK
        End If

        'Gilt für Beleg (um Daten aus LagerBuchung gekürzt) und LagerBuchung
        sqlFromBeleg.AppendFormat("DELETE FROM {0}", tablename)
        ' Unlike the position overload, no BelPosStId condition is added here, whatever the
        ' Erfassungsart.
        sqlFromBeleg.Append(" WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND BelId = @BelId AND BelPosID = @BelPosID")

        sqlFromLagerBuchung.Append(sqlFromBeleg)

        'für Beleg: Ladungsträger und Typ darf NICHT mehr gespeichert sein
        If Not palette.Ladungstraeger Is Nothing AndAlso Not Info.IsNullOrEmpty(palette.Ladungstraeger.Kennzeichen) Then
            ladungstraeger = palette.Ladungstraeger
            If sqlWhereLadungstraeger.Length > 0 Then
                sqlWhereLadungstraeger.Append(", ")
            End If
            sqlWhereLadungstraeger.Append(SqlStrings.ToSqlString(ladungstraeger.Kennzeichen))
        End If

        sqlFromBeleg.Append(" AND Typ = @Typ0")
        If sqlWhereLadungstraeger.Length > 0 Then
            sqlFromBeleg.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlWhereLadungstraeger.ToString)
        End If

        'für LagerBuchung: Ladungsträger kann gespeichert sein, aber nicht als Lagentrenner
        If Not palette.Lagentrenner Is Nothing Then
            For Each ladungstraeger In palette.Lagentrenner
                If Not Info.IsNullOrEmpty(ladungstraeger.Kennzeichen) Then
                    If sqlWhereLagentrenner.Length > 0 Then
                        sqlWhereLagentrenner.Append(", ")
                    End If
                    sqlWhereLagentrenner.Append(SqlStrings.ToSqlString(ladungstraeger.Kennzeichen))
                End If
            Next
        End If

        sqlFromLagerBuchung.Append(" AND Typ = @Typ1")
        If sqlWhereLagentrenner.Length > 0 Then
            sqlFromLagerBuchung.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlWhereLagentrenner.ToString)
        End If

        If typ = PalettenEnum.Ladungstraegertyp.Beleg Then
            sqlCommand.Append(sqlFromBeleg)
        Else
            sqlCommand.Append(sqlFromLagerBuchung)
        End If

        dbcmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)
        dbcmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        dbcmd.AppendInParameter("Versandeinheit", GetType(Long), palette.Versandeinheit)
        dbcmd.AppendInParameter("Belegjahr", GetType(Short), palette.Belegjahr)
        dbcmd.AppendInParameter("Typ0", GetType(Short), CShort(0))
        dbcmd.AppendInParameter("Typ1", GetType(Short), CShort(1))
        dbcmd.AppendInParameter("BelID", GetType(Integer), beleg.Handle)
        ' Example: Beleg handle 42 limits the delete to rows with BelId 42 and BelPosID 0; rows of
        ' its positions (BelPosID ≠ 0) survive.
        dbcmd.AppendInParameter("BelPosID", GetType(Integer), 0)

        Return dbcmd
    End Function


    ''' <summary>
    ''' Overload for a PPS Rueckmeldung. It writes to the fixed PPS table, with no Erfassungsart
    ''' switch, and the Rueckmeldung replaces the Beleg and position columns in the key.
    ''' </summary>
    Public Shared Function PaletteLadungstraegerDeleteNotExistingCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal typ As PalettenEnum.Ladungstraegertyp) As IGenericCommand
        Dim sqlCommand As New StringBuilder
        Dim sqlFromBeleg As New StringBuilder
        Dim sqlFromLagerBuchung As New StringBuilder
        Dim sqlWhereLadungstraeger As New StringBuilder
        Dim sqlWhereLagentrenner As New StringBuilder
        Dim dbcmd As IGenericCommand
        Dim ladungstraeger As Ladungstraeger

        'Gilt für Beleg (um Daten aus LagerBuchung gekürzt) und LagerBuchung
        sqlFromBeleg.AppendFormat("DELETE FROM {0}", TABLE_PALETTENLADUNGSTRAEGER_PPS)
        ' RueckmeldungID is the only owner column in the filter, so rows of other Rueckmeldungen
        ' on the same palette are untouched.
        sqlFromBeleg.Append(" WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND RueckmeldungID = @RueckmeldungID")

        sqlFromLagerBuchung.Append(sqlFromBeleg)

        'für Beleg: Ladungsträger und Typ darf NICHT mehr gespeichert sein (unabhängig von BelPosId)
        If Not palette.Ladungstraeger Is Nothing AndAlso Not Info.IsNullOrEmpty(palette.Ladungstraeger.Kennzeichen) Then
            ladungstraeger = palette.Ladungstraeger
            If sqlWhereLadungstraeger.Length > 0 Then
                sqlWhereLadungstraeger.Append(", ")
            End If
            sqlWhereLadungstraeger.Append(SqlStrings.ToSqlString(ladungstraeger.Kennzeichen))
        End If

        sqlFromBeleg.Append(" AND Typ = @Typ0")
        If sqlWhereLadungstraeger.Length > 0 Then
            sqlFromBeleg.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlWhereLadungstraeger.ToString)
        End If

        'für LagerBuchung: Ladungsträger kann gespeichert sein, aber nicht als Lagentrenner
        If Not palette.Lagentrenner Is Nothing Then
            For Each ladungstraeger In palette.Lagentrenner
                If Not Info.IsNullOrEmpty(ladungstraeger.Kennzeichen) Then
                    If sqlWhereLagentrenner.Length > 0 Then
                        sqlWhereLagentrenner.Append(", ")
                    End If
                    sqlWhereLagentrenner.Append(SqlStrings.ToSqlString(ladungstraeger.Kennzeichen))
                End If
            Next
        End If

        sqlFromLagerBuchung.Append(" AND Typ = @Typ1")
        If sqlWhereLagentrenner.Length > 0 Then
            sqlFromLagerBuchung.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlWhereLagentrenner.ToString)
        End If

        If typ = PalettenEnum.Ladungstraegertyp.Beleg Then
            sqlCommand.Append(sqlFromBeleg)
        Else
            sqlCommand.Append(sqlFromLagerBuchung)
        End If

        dbcmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)
        dbcmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        dbcmd.AppendInParameter("Versandeinheit", GetType(Long), palette.Versandeinheit)
        dbcmd.AppendInParameter("Belegjahr", GetType(Short), palette.Belegjahr)
        dbcmd.AppendInParameter("Typ0", GetType(Short), CShort(0))
        dbcmd.AppendInParameter("Typ1", GetType(Short), CShort(1))
        ' RueckmeldungID is bound from RueckmeldungsHandle of the passed Rueckmeldung.
        dbcmd.AppendInParameter("RueckmeldungID", GetType(Integer), rueckmeldung.RueckmeldungsHandle)

        Return dbcmd
    End Function

    ''' <summary>
    ''' Overload for a stock-place booking. It uses the fixed Lager table and is keyed by the
    ''' booking instead of a Beleg.
    ''' </summary>
    Public Shared Function PaletteLadungstraegerDeleteNotExistingCommand(man As Mandant, palette As Palette, lagerBuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung, typ As belnetor.OfficeLine.Integration.Paletten.PalettenEnum.Ladungstraegertyp) As IGenericCommand
        Dim sqlCommand As New StringBuilder
        Dim sqlFromBeleg As New StringBuilder
        Dim sqlFromLagerBuchung As New StringBuilder
        Dim sqlWhereLadungstraeger As New StringBuilder
        Dim sqlWhereLagentrenner As New StringBuilder
        Dim dbcmd As IGenericCommand
        Dim ladungstraeger As Ladungstraeger

        'Gilt für Beleg (um Daten aus LagerBuchung gekürzt) und LagerBuchung
        sqlFromBeleg.AppendFormat("DELETE FROM {0}", TABLE_PALETTENLADUNGSTRAEGER_LAGER)
        ' BuchungsId limits the delete to rows of this one booking within the palette key.
        sqlFromBeleg.Append(" WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND BuchungsId = @BuchungsId")

        sqlFromLagerBuchung.Append(sqlFromBeleg)

        'für Beleg: Ladungsträger und Typ darf NICHT mehr gespeichert sein (unabhängig von BelPosId)
        If Not palette.Ladungstraeger Is Nothing AndAlso Not Info.IsNullOrEmpty(palette.Ladungstraeger.Kennzeichen) Then
            ladungstraeger = palette.Ladungstraeger
            If sqlWhereLadungstraeger.Length > 0 Then
                sqlWhereLadungstraeger.Append(", ")
            End If
            sqlWhereLadungstraeger.Append(SqlStrings.ToSqlString(ladungstraeger.Kennzeichen))
        End If

        sqlFromBeleg.Append(" AND Typ = @Typ0")
        If sqlWhereLadungstraeger.Length > 0 Then
            sqlFromBeleg.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlWhereLadungstraeger.ToString)
        End If

        'für LagerBuchung: Ladungsträger kann gespeichert sein, aber nicht als Lagentrenner
        If Not palette.Lagentrenner Is Nothing Then
            For Each ladungstraeger In palette.Lagentrenner
                If Not Info.IsNullOrEmpty(ladungstraeger.Kennzeichen) Then
                    If sqlWhereLagentrenner.Length > 0 Then
                        sqlWhereLagentrenner.Append(", ")
                    End If
                    sqlWhereLagentrenner.Append(SqlStrings.ToSqlString(ladungstraeger.Kennzeichen))
                End If
            Next
        End If

        sqlFromLagerBuchung.Append(" AND Typ = @Typ1")
        If sqlWhereLagentrenner.Length > 0 Then
            sqlFromLagerBuchung.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlWhereLagentrenner.ToString)
        End If

        If typ = PalettenEnum.Ladungstraegertyp.Beleg Then
            sqlCommand.Append(sqlFromBeleg)
        Else
            sqlCommand.Append(sqlFromLagerBuchung)
        End If

        dbcmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)
        dbcmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        dbcmd.AppendInParameter("Versandeinheit", GetType(Long), palette.Versandeinheit)
        dbcmd.AppendInParameter("Belegjahr", GetType(Short), palette.Belegjahr)
        dbcmd.AppendInParameter("Typ0", GetType(Short), CShort(0))
        dbcmd.AppendInParameter("Typ1", GetType(Short), CShort(1))
        ' BuchungsId is bound from BuchungsHandle of the passed LagerplatzBuchung.
        dbcmd.AppendInParameter("BuchungsId", GetType(Integer), lagerBuchung.BuchungsHandle)

        Return dbcmd
    End Function


    ''' <summary>
    ''' Inventory overload. It uses the fixed IV table and is keyed by count list and line, which
    ''' are passed as plain integers rather than as an owner object.
    ''' </summary>
    Public Shared Function PaletteLadungstraegerDeleteNotExistingCommandInventur(ByVal man As Mandant, ByVal palette As Palette, ByVal zaehllisteId As Integer, ByVal position As Integer, ByVal typ As PalettenEnum.Ladungstraegertyp) As IGenericCommand
        Dim sqlCommand As New StringBuilder
        Dim sqlFromBeleg As New StringBuilder
        Dim sqlFromLagerBuchung As New StringBuilder
        Dim sqlWhereLadungstraeger As New StringBuilder
        Dim sqlWhereLagentrenner As New StringBuilder
        Dim dbcmd As IGenericCommand
        Dim ladungstraeger As Ladungstraeger

        'Gilt für Beleg (um Daten aus LagerBuchung gekürzt) und LagerBuchung
        sqlFromBeleg.AppendFormat("DELETE FROM {0}", TABLE_PALETTENLADUNGSTRAEGER_IV)
        ' ZaehllisteID and position together select a single count-list line; the same pair is
        ' part of the key in PaletteLadungstraegerSaveCommandInventur.
        sqlFromBeleg.Append(" WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND ZaehllisteID = @ZaehllisteID AND position = @position")

        sqlFromLagerBuchung.Append(sqlFromBeleg)

        'für Beleg: Ladungsträger und Typ darf NICHT mehr gespeichert sein (unabhängig von BelPosId)
        If Not palette.Ladungstraeger Is Nothing AndAlso Not Info.IsNullOrEmpty(palette.Ladungstraeger.Kennzeichen) Then
            ladungstraeger = palette.Ladungstraeger
            If sqlWhereLadungstraeger.Length > 0 Then
                sqlWhereLadungstraeger.Append(", ")
            End If
            sqlWhereLadungstraeger.Append(SqlStrings.ToSqlString(ladungstraeger.Kennzeichen))
        End If

        sqlFromBeleg.Append(" AND Typ = @Typ0")
        If sqlWhereLadungstraeger.Length > 0 Then
            sqlFromBeleg.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlWhereLadungstraeger.ToString)
        End If

        'für LagerBuchung: Ladungsträger kann gespeichert sein, aber nicht als Lagentrenner
        If Not palette.Lagentrenner Is Nothing Then
            For Each ladungstraeger In palette.Lagentrenner
                If Not Info.IsNullOrEmpty(ladungstraeger.Kennzeichen) Then
                    If sqlWhereLagentrenner.Length > 0 Then
                        sqlWhereLagentrenner.Append(", ")
                    End If
                    sqlWhereLagentrenner.Append(SqlStrings.ToSqlString(ladungstraeger.Kennzeichen))
                End If
            Next
        End If

        sqlFromLagerBuchung.Append(" AND Typ = @Typ1")
        If sqlWhereLagentrenner.Length > 0 Then
            sqlFromLagerBuchung.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlWhereLagentrenner.ToString)
        End If

        If typ = PalettenEnum.Ladungstraegertyp.Beleg Then
            sqlCommand.Append(sqlFromBeleg)
        Else
            sqlCommand.Append(sqlFromLagerBuchung)
        End If

        dbcmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)
        dbcmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        dbcmd.AppendInParameter("Versandeinheit", GetType(Long), palette.Versandeinheit)
        dbcmd.AppendInParameter("Belegjahr", GetType(Short), palette.Belegjahr)
        dbcmd.AppendInParameter("Typ0", GetType(Short), CShort(0))
        dbcmd.AppendInParameter("Typ1", GetType(Short), CShort(1))
        ' ZaehllisteID and position are bound exactly as passed; no range check is made, and
        ' values that match no row simply delete nothing.
        dbcmd.AppendInParameter("ZaehllisteID", GetType(Integer), zaehllisteId)
        dbcmd.AppendInParameter("position", GetType(Integer), position)


        Return dbcmd
    End Function

    ''' <summary>
    ''' Upsert into the plain Ladungstraeger table. Every parameter, key included, is bound by
    ''' paletteLadungstraegerFillCommand. Because Typ is part of the key, the same Kennzeichen can
    ''' be stored once as Typ 0 and once as Typ 1 for one palette.
    ''' </summary>
    Public Shared Function PaletteLadungstraegerSaveCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal ladungstraeger As Ladungstraeger) As IGenericCommand
        Dim sqlCommand As New StringBuilder
        Dim whereClause As String
        Dim dbcmd As IGenericCommand

        ' Mandant, Versandeinheit and BelegJahr match the filter used by the palette-level delete
        ' overload, so rows saved here are the ones that overload can later prune.
        whereClause = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND Ladungstraeger = @Ladungstraeger AND Typ = @Typ"

        sqlCommand.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENLADUNGSTRAEGER, whereClause)
        sqlCommand.Append(" BEGIN ")
        sqlCommand.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENLADUNGSTRAEGER)
        sqlCommand.Append(paletteLadungstraegerSqlInsertCommandFields())
        sqlCommand.Append(") VALUES (")
        sqlCommand.Append(paletteLadungstraegerSqlInsertCommandValues())
        sqlCommand.Append(")")
        sqlCommand.Append(" END ")
        sqlCommand.Append(" ELSE ")
        sqlCommand.Append(" BEGIN ")
        sqlCommand.AppendFormat(" UPDATE {0} SET ", TABLE_PALETTENLADUNGSTRAEGER)
        sqlCommand.Append(paletteLadungstraegerSqlUpdateCommandText)
        sqlCommand.AppendFormat(" WHERE {0}", whereClause)
        sqlCommand.Append(" END ")

        dbcmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)
        paletteLadungstraegerFillCommand(man, palette, ladungstraeger, dbcmd)
        Return dbcmd
    End Function

    ''' <summary>
    ''' Print variant: it upserts into the print table, keyed by print job and sub-id instead of
    ''' Versandeinheit and BelegJahr, and adds the druckJobId and ID columns to the shared field and
    ''' value lists.
    ''' </summary>
    Public Shared Function PaletteLadungstraegerSaveCommand(man As Mandant, palette As Palette, ladungstraeger As Ladungstraeger, druckJobId As Integer, druckJobIdSubID As Integer) As IGenericCommand
        Dim sqlCommand As New StringBuilder
        Dim whereClause As String
        Dim dbcmd As IGenericCommand

        ' Rows are matched by Mandant, print job, sub-id, Typ and Ladungstraeger only.
        whereClause = "Mandant = @Mandant AND DruckJobId = @DruckJobId AND ID = @ID AND Typ = @Typ AND Ladungstraeger = @Ladungstraeger"

        sqlCommand.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENLADUNGSTRAEGER_PRINT, whereClause)
        sqlCommand.Append(" BEGIN ")
        sqlCommand.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENLADUNGSTRAEGER_PRINT)
        sqlCommand.Append(paletteLadungstraegerSqlInsertCommandFields())
        sqlCommand.Append(", druckJobId")
        sqlCommand.Append(", ID")
        sqlCommand.Append(") VALUES (")
        sqlCommand.Append(paletteLadungstraegerSqlInsertCommandValues())
        sqlCommand.Append(", @druckJobId")
        sqlCommand.Append(", @ID")
        sqlCommand.Append(")")
        sqlCommand.Append(" END ")
        sqlCommand.Append(" ELSE ")
        sqlCommand.Append(" BEGIN ")
        sqlCommand.AppendFormat(" UPDATE {0} SET ", TABLE_PALETTENLADUNGSTRAEGER_PRINT)
        sqlCommand.Append(paletteLadungstraegerSqlUpdateCommandText)
        ' The UPDATE writes druckJobId and ID back with the same values they were matched on, so
        ' they stay unchanged while the shared fields are refreshed.
        sqlCommand.Append(", druckJobId = @druckJobId")
        sqlCommand.Append(", ID = @ID")
        sqlCommand.AppendFormat(" WHERE {0}", whereClause)
        sqlCommand.Append(" END ")

        dbcmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)
        paletteLadungstraegerFillCommand(man, palette, ladungstraeger, dbcmd)
        dbcmd.AppendInParameter("druckJobId", GetType(Integer), druckJobId)
        ' druckJobIdSubID is bound under the name Id and fills the ID column used in the key.
        dbcmd.AppendInParameter("Id", GetType(Integer), druckJobIdSubID)
        Return dbcmd
    End Function

    ''' <summary>
    ''' Inventory variant: it upserts into the IV table, with count list and line added to the key
    ''' and to the shared column and value lists.
    ''' </summary>
    Public Shared Function PaletteLadungstraegerSaveCommandInventur(ByVal man As Mandant, ByVal palette As Palette, ByVal ladungstraeger As Ladungstraeger, ByVal zaehllisteID As Integer, ByVal position As Integer) As IGenericCommand
        Dim sqlCommand As New StringBuilder
        Dim whereClause As String
        Dim dbcmd As IGenericCommand

        ' This key matches the filter of PaletteLadungstraegerDeleteNotExistingCommandInventur
        ' plus Typ and Ladungstraeger, so each carrier is one row per count-list line.
        whereClause = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND ZaehllisteID = @ZaehllisteID AND position = @position AND Typ = @Typ AND Ladungstraeger = @Ladungstraeger"

        sqlCommand.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENLADUNGSTRAEGER_IV, whereClause)
        sqlCommand.Append(" BEGIN ")
        sqlCommand.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENLADUNGSTRAEGER_IV)
        sqlCommand.Append(paletteLadungstraegerSqlInsertCommandFields())
        sqlCommand.Append(", ZaehllisteID")
        sqlCommand.Append(", position")
        sqlCommand.Append(") VALUES (")
        sqlCommand.Append(paletteLadungstraegerSqlInsertCommandValues())
        sqlCommand.Append(", @ZaehllisteID")
        sqlCommand.Append(", @position")
        sqlCommand.Append(")")
        sqlCommand.Append(" END ")
        sqlCommand.Append(" ELSE ")
        sqlCommand.Append(" BEGIN ")
        sqlCommand.AppendFormat(" UPDATE {0} SET ", TABLE_PALETTENLADUNGSTRAEGER_IV)
        sqlCommand.Append(paletteLadungstraegerSqlUpdateCommandText)
        ' As in the print variant, ZaehllisteID and position are rewritten with the values they
        ' were matched on.
        sqlCommand.Append(", ZaehllisteID = @ZaehllisteID")
        sqlCommand.Append(", position = @position")
        sqlCommand.AppendFormat(" WHERE {0}", whereClause)
        sqlCommand.Append(" END ")

        dbcmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)
        paletteLadungstraegerFillCommand(man, palette, ladungstraeger, dbcmd)
        ' ZaehllisteID and position are bound after the fill call and complete the parameters
        ' referenced by the key and by the added columns.
        dbcmd.AppendInParameter("ZaehllisteID", GetType(Integer), zaehllisteID)
        dbcmd.AppendInParameter("position", GetType(Integer), position)
        Return dbcmd
    End Function

End Class
