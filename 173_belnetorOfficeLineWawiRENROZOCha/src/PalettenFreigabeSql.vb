' Builds SQL text and IGenericCommand objects that read and change the release state, block
' reasons (Sperrgruende) and special releases (Sonderfreigaben) of pallets, each identified by
' Mandant, Versandeinheit and Belegjahr. The clause and select helpers return plain strings with
' the key values written into the text, while the command builders create a command on
' man.MainDevice.GenericConnection and bind @Mandant, @Versandeinheit and @Belegjahr, plus
' @Sperrgrund or @Sonderfreigabe where the text uses them. Most changes come in a flat form that
' touches only the addressed pallet and a recursive form that puts the Paletten CTE from
' palettenCTE in front of the statement, so child pallets are reached too. Building any recursive
' command, or either flat Setzen command, already runs a query, so the SQL produced depends on the
' data at build time. paletteFreigabestatusSetzenCommand is the single switch that maps a status
' value to one of the recursive builders.
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Core
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Data.Devices.Wawi
Imports belnetor.OfficeLine.Integration.abaEnum

''' <summary>
''' Holds only Shared builders and keeps no state, so every result depends only on the arguments
''' and, where a query runs, on the database at the moment of the call.
''' </summary>
Public Class PalettenFreigabeSql


#Region "Where Clause Methods"

    ''' <summary>
    ''' Gives the three-part pallet key as a StringBuilder rather than a String, so callers can
    ''' append more conditions before turning it into text; with man.Id 3 it yields "Mandant = 3 AND
    ''' Versandeinheit = " followed by the ToSqlString form of versandeinheit and " AND Belegjahr =
    ''' " followed by the year.
    ''' </summary>
    Friend Shared Function palettenClause(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16) As StringBuilder
        Dim clause As New StringBuilder
        clause.AppendFormat("Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2}", man.Id, Core.Tools.SqlStrings.ToSqlString(versandeinheit), belegjahr)
        Return clause
    End Function

    ''' <summary>
    ''' Returns only a condition (no SELECT or WHERE keyword) that narrows the pallet key to one
    ''' block reason number, so the caller supplies the rest of the statement.
    ''' </summary>
    Friend Shared Function paletteSperrgrundExistsClause(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16, ByVal sperrgrund As Int32) As String
        Dim clause As StringBuilder = palettenClause(man, versandeinheit, belegjahr)
        clause.AppendFormat(" AND Sperrgrund = {0}", sperrgrund)
        Return clause.ToString
    End Function

    ''' <summary>
    ''' Lists the block reason numbers of one pallet, keeping only rows whose IstGesperrt is
    ''' nonzero, so reasons that were lifted (set to 0 by the Setzen commands) are left out.
    ''' </summary>
    Friend Shared Function palettenSperrgruendeSelect(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16) As String
        Dim clause As StringBuilder = palettenClause(man, versandeinheit, belegjahr)
        clause.Append(" AND (IstGesperrt <> 0)")
        Dim sql As New StringBuilder
        sql.AppendFormat("SELECT Sperrgrund FROM {0} WHERE {1}", "abaPalettenSperrgruende", clause.ToString)
        Return sql.ToString

    End Function

    ''' <summary>
    ''' Same shape as paletteSperrgrundExistsClause, but narrows the key to one special release
    ''' number.
    ''' </summary>
    Friend Shared Function paletteSonderfreigabeExistsClause(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16, ByVal sonderfreigabe As Int32) As String
        Dim clause As StringBuilder = palettenClause(man, versandeinheit, belegjahr)
        clause.AppendFormat(" AND Sonderfreigabe = {0}", sonderfreigabe)
        Return clause.ToString
    End Function

    ''' <summary>
    ''' Lists the special release numbers of one pallet whose Aktiv flag is nonzero; entries
    ''' switched off by the Setzen commands (Aktiv = 0) stay in the table but are not returned.
    ''' </summary>
    Friend Shared Function palettenSonderfreigabenSelect(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16) As String
        Dim clause As StringBuilder = palettenClause(man, versandeinheit, belegjahr)
        clause.Append(" AND (Aktiv <> 0)")
        Dim sql As New StringBuilder
        sql.AppendFormat("SELECT Sonderfreigabe FROM {0} WHERE {1}", "abaPalettenSonderfreigaben", clause.ToString)
        Return sql.ToString
    End Function

    ''' <summary>
    ''' Returns article, variant and batch for a pallet only when the pallet has a single batch row,
    ''' joining positions to batch rows on the full key plus StID; both tables are read with
    ''' ReadUncommitted, so rows of open transactions can show up.
    ''' </summary>
    Friend Shared Function palettenArtikelChargeSingleSelect(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16) As String
        Dim sql As New StringBuilder
        sql.Append("SELECT abaPalettenPos.Mandant, abaPalettenPos.Versandeinheit, abaPalettenPos.Belegjahr")
        sql.AppendFormat(", abaPalettenPos.Artikelnummer, abaPalettenPos.AuspraegungID, abaPalettenPosChargen.Charge")
        sql.Append(" FROM abaPalettenPos WITH(ReadUncommitted)")
        sql.Append("	INNER JOIN abaPalettenPosChargen WITH(ReadUncommitted)")
        sql.Append("	ON abaPalettenPosChargen.Mandant = abaPalettenPos.Mandant")
        sql.Append("	AND abaPalettenPosChargen.Versandeinheit = abaPalettenPos.Versandeinheit")
        sql.Append("	AND abaPalettenPosChargen.Belegjahr = abaPalettenPos.Belegjahr")
        sql.Append("	AND abaPalettenPosChargen.StID = abaPalettenPos.StID")
        sql.AppendFormat(" WHERE abaPalettenPos.Mandant = {0} AND abaPalettenPos.Versandeinheit = {1} AND abaPalettenPos.Belegjahr = {2}", man.Id, Core.Tools.SqlStrings.ToSqlString(versandeinheit), belegjahr)
        ' The correlated count counts every batch row of the same pallet; if it is not exactly 1
        ' the whole result is empty, so a pallet with two batch rows, even of one article, returns
        ' no rows.
        sql.Append(" AND (SELECT COUNT(1) FROM abaPalettenPosChargen tPPCh")
        sql.Append("        WHERE(tPPCh.Mandant = abaPalettenPosChargen.Mandant)")
        sql.Append("	AND tPPCh.Versandeinheit=abaPalettenPosChargen.Versandeinheit")
        sql.Append("	AND tPPCh.Belegjahr=abaPalettenPosChargen.Belegjahr) = 1")
        ' Grouping over all selected columns collapses identical rows, so one article, variant and
        ' batch comes back once however many positions carry it.
        sql.Append(" GROUP BY abaPalettenPos.Mandant, abaPalettenPos.Versandeinheit, abaPalettenPos.Belegjahr")
        sql.Append(", abaPalettenPos.Artikelnummer, abaPalettenPos.AuspraegungID, abaPalettenPosChargen.Charge")
        Return sql.ToString
    End Function

    ''' <summary>
    ''' Same query as the batch variant, but for serial numbers: it returns article, variant and
    ''' serial number only when the pallet has exactly one serial number row.
    ''' </summary>
    Friend Shared Function palettenArtikelSeriennummerSingleSelect(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16) As String
        Dim sql As New StringBuilder
        sql.Append("SELECT abaPalettenPos.Mandant, abaPalettenPos.Versandeinheit, abaPalettenPos.Belegjahr")
        sql.AppendFormat(", abaPalettenPos.Artikelnummer, abaPalettenPos.AuspraegungID, abaPalettenPosSerienNr.Seriennummer")
        sql.Append(" FROM abaPalettenPos WITH(ReadUncommitted)")
        sql.Append("	INNER JOIN abaPalettenPosSerienNr WITH(ReadUncommitted)")
        sql.Append("	ON abaPalettenPosSerienNr.Mandant = abaPalettenPos.Mandant")
        sql.Append("	AND abaPalettenPosSerienNr.Versandeinheit = abaPalettenPos.Versandeinheit")
        sql.Append("	AND abaPalettenPosSerienNr.Belegjahr = abaPalettenPos.Belegjahr")
        sql.Append("	AND abaPalettenPosSerienNr.StID = abaPalettenPos.StID")
        sql.AppendFormat(" WHERE abaPalettenPos.Mandant = {0} AND abaPalettenPos.Versandeinheit = {1} AND abaPalettenPos.Belegjahr = {2}", man.Id, Core.Tools.SqlStrings.ToSqlString(versandeinheit), belegjahr)
        ' As in the batch query, more than one serial number row on the pallet makes the result
        ' empty; with zero rows the inner join already yields nothing.
        sql.Append(" AND (SELECT COUNT(1) FROM abaPalettenPosSerienNr tPPCh")
        sql.Append("        WHERE(tPPCh.Mandant = abaPalettenPosSerienNr.Mandant)")
        sql.Append("	AND tPPCh.Versandeinheit=abaPalettenPosSerienNr.Versandeinheit")
        sql.Append("	AND tPPCh.Belegjahr=abaPalettenPosSerienNr.Belegjahr) = 1")
        sql.Append(" GROUP BY abaPalettenPos.Mandant, abaPalettenPos.Versandeinheit, abaPalettenPos.Belegjahr")
        sql.Append(", abaPalettenPos.Artikelnummer, abaPalettenPos.AuspraegungID, abaPalettenPosSerienNr.Seriennummer")
        Return sql.ToString
    End Function

#End Region

#Region "Commands"

#Region "Freigabestatus"

    ''' <summary>
    ''' Maps a status to one recursive update, so the pallet and all pallets found by palettenCTE
    ''' get the same status; sperrgrund is used only for gesperrt, freigabeDatum only for
    ''' freigegeben and sonderfreigabe.
    ''' </summary>
    Friend Shared Function paletteFreigabestatusSetzenCommand(ByVal man As Mandant, ByVal versandeinheit As String,
                                                                ByVal belegjahr As Int16, ByVal sperrgrund As Int32, ByVal freigabeDatum As Date, ByVal freigabeStatus As abaFREIGABE_STATUS) As IGenericCommand
        Select Case freigabeStatus
            Case abaFREIGABE_STATUS.gesperrt
                Return paletteSperrenCommandRecursive(man, versandeinheit, belegjahr, sperrgrund)
            Case abaFREIGABE_STATUS.freigegeben, abaFREIGABE_STATUS.sonderfreigabe
                Return PaletteFreigebenCommandRecursive(man, versandeinheit, belegjahr, freigabeDatum)
            ' Every status other than gesperrt, freigegeben and sonderfreigabe falls through to
            ' the unchecked state, so a new enum value would silently reset IstFreigegeben to
            ' NULL.
            Case Else
                Return paletteUngeprueftCommandRecursive(man, versandeinheit, belegjahr)
        End Select
    End Function

#End Region

#Region "Freigabestatus Flat"

    ''' <summary>
    ''' Releases only the one pallet row, with no CTE and no query at build time; the release date
    ''' and the current user's name are written into the text, while the key is bound as parameters.
    ''' </summary>
    Friend Shared Function paletteFreigebenCommandFlat(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16, ByVal freigabeDatum As Date) As IGenericCommand
        Dim sql As New StringBuilder
        sql.AppendFormat("UPDATE {0}", "abaPaletten")
        ' IstFreigegeben uses three values in this class: -1 for released, 0 for blocked and NULL
        ' for unchecked.
        sql.Append(" SET IstFreigegeben = -1")
        sql.AppendFormat(", Freigabedatum = {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
        sql.AppendFormat(", FreigegebenVon = {0}", Core.Tools.SqlStrings.ToSqlString(man.Benutzer.Name))
        sql.AppendFormat(" FROM {0}", "abaPaletten")
        sql.Append(" WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND Belegjahr = @Belegjahr")
        ' The three parameters appended below are the ones the WHERE text names; the remaining
        ' builders follow the same pattern, so any new @-name in the text needs a matching
        ' AppendInParameter.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(String), belegjahr)
        Return cmd
    End Function

#End Region

#Region "Freigabestatus Recursive"

    ''' <summary>
    ''' Releases the addressed pallet and, when the Mandant has nested pallets, every pallet below
    ''' it, because the UPDATE joins abaPaletten to the Paletten CTE returned by palettenCTE.
    ''' </summary>
    Friend Shared Function PaletteFreigebenCommandRecursive(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16, ByVal freigabeDatum As Date) As IGenericCommand
        Dim sql As New StringBuilder
        ' Update der Kopfdaten setzt Freigabestatus der Kopfdaten immer direkt mir dem Update der Unterpaletten
        sql.Append(palettenCTE(man))
        ' The CTE has to come first in the statement, so the UPDATE text is appended only after
        ' palettenCTE has written its WITH clause.
        sql.AppendFormat("UPDATE {0}", "abaPaletten")
        sql.Append(" SET IstFreigegeben = -1")
        sql.AppendFormat(", Freigabedatum = {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
        sql.AppendFormat(", FreigegebenVon = {0}", Core.Tools.SqlStrings.ToSqlString(man.Benutzer.Name))
        sql.AppendFormat(" FROM {0}", "abaPaletten")
        ' The join on Mandant, Versandeinheit and BelegJahr limits the update to pallets listed in
        ' the CTE; a child found twice by the recursive CTE is still one target row.
        sql.Append(" INNER JOIN Paletten")
        sql.AppendFormat(" ON Paletten.Mandant = {0}.Mandant", "abaPaletten")
        sql.AppendFormat(" AND Paletten.Versandeinheit = {0}.Versandeinheit", "abaPaletten")
        sql.AppendFormat(" AND Paletten.BelegJahr = {0}.BelegJahr", "abaPaletten")
        sql.AppendFormat(" WHERE {0}.Mandant = Paletten.Mandant AND {0}.Versandeinheit = Paletten.Versandeinheit AND {0}.Belegjahr = Paletten.Belegjahr", "abaPaletten")

        ' palettenCTE already ran its check query while the text was built, so the choice between
        ' flat and recursive CTE is fixed at this point even if pallets are nested later.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(String), belegjahr)
        Return cmd
    End Function

    ''' <summary>
    ''' Recomputes the FreigabeStatus column for the pallet and all pallets in the CTE by calling
    ''' dbo.abaGetFreigabeStatusPalette once per row.
    ''' </summary>
    Friend Shared Function PaletteAbaFreigabestatusSetzenCommand(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16) As IGenericCommand
        Dim sql As New StringBuilder
        sql.Append(palettenCTE(man))
        sql.AppendFormat("UPDATE {0}", "abaPaletten")
        ' The function gets the bound key of the addressed pallet, not the key of the row being
        ' updated, together with that row's own IstFreigegeben, so child rows are judged with the
        ' root's key and their own flag.
        sql.AppendFormat(" SET FreigabeStatus = dbo.abaGetFreigabeStatusPalette(@Mandant, @Versandeinheit, @Belegjahr, {0}.IstFreigegeben)", "abaPaletten")
        sql.AppendFormat(" FROM {0}", "abaPaletten")
        sql.Append(" INNER JOIN Paletten")
        sql.AppendFormat(" ON Paletten.Mandant = {0}.Mandant", "abaPaletten")
        sql.AppendFormat(" AND Paletten.Versandeinheit = {0}.Versandeinheit", "abaPaletten")
        sql.AppendFormat(" AND Paletten.BelegJahr = {0}.BelegJahr", "abaPaletten")
        sql.AppendFormat(" WHERE {0}.Mandant = Paletten.Mandant AND {0}.Versandeinheit = Paletten.Versandeinheit AND {0}.Belegjahr = Paletten.Belegjahr", "abaPaletten")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(String), belegjahr)
        Return cmd
    End Function

#End Region

#Region "Sperrung Flat"

    ''' <summary>
    ''' Blocks only the one pallet row: the flag becomes 0, the release date and releasing user are
    ''' cleared, and the given block reason number is written into the text.
    ''' </summary>
    Friend Shared Function paletteSperrenCommandFlat(ByVal man As Mandant, ByVal versandeinheit As String,
                                                                ByVal belegjahr As Int16, ByVal sperrgrund As Int32) As IGenericCommand
        Dim sql As New StringBuilder
        sql.AppendFormat("UPDATE {0}", "abaPaletten")
        ' Clearing Freigabedatum and FreigegebenVon together with the flag keeps a blocked pallet
        ' from still showing the data of its last release.
        sql.Append(" SET IstFreigegeben = 0")
        sql.Append(", Freigabedatum = NULL")
        sql.Append(", FreigegebenVon = NULL")
        sql.AppendFormat(", Sperrgrund = {0}", sperrgrund)
        sql.AppendFormat(" FROM {0}", "abaPaletten")
        sql.Append(" WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND Belegjahr = @Belegjahr")
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(String), belegjahr)
        Return cmd
    End Function

#End Region

#Region "Sperrung Recursive"

    ''' <summary>
    ''' Recursive form of paletteSperrenCommandFlat: the same SET list is applied to every pallet
    ''' returned by the CTE, so all child pallets get the same block reason.
    ''' </summary>
    Friend Shared Function paletteSperrenCommandRecursive(ByVal man As Mandant, ByVal versandeinheit As String,
                                                                ByVal belegjahr As Int16, ByVal sperrgrund As Int32) As IGenericCommand
        Dim sql As New StringBuilder
        ' Update der Kopfdaten setzt Freigabestatus der Kopfdaten immer direkt mir dem Update der Unterpaletten
        sql.Append(palettenCTE(man))
        sql.AppendFormat("UPDATE {0}", "abaPaletten")
        sql.Append(" SET IstFreigegeben = 0")
        sql.Append(", Freigabedatum = NULL")
        sql.Append(", FreigegebenVon = NULL")
        sql.AppendFormat(", Sperrgrund = {0}", sperrgrund)
        sql.AppendFormat(" FROM {0}", "abaPaletten")
        ' Without this join the UPDATE would have no condition tying it to the CTE and its WHERE
        ' would not resolve Paletten, so the join is what limits the rows.
        sql.Append(" INNER JOIN Paletten")
        sql.AppendFormat(" ON Paletten.Mandant = {0}.Mandant", "abaPaletten")
        sql.AppendFormat(" AND Paletten.Versandeinheit = {0}.Versandeinheit", "abaPaletten")
        sql.AppendFormat(" AND Paletten.BelegJahr = {0}.BelegJahr", "abaPaletten")
        sql.AppendFormat(" WHERE {0}.Mandant = Paletten.Mandant AND {0}.Versandeinheit = Paletten.Versandeinheit AND {0}.Belegjahr = Paletten.Belegjahr", "abaPaletten")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(String), belegjahr)
        Return cmd
    End Function

#End Region

#Region "Ungeprüft Flat"

    ''' <summary>
    ''' Puts one pallet back to unchecked: IstFreigegeben becomes NULL and release date and user are
    ''' cleared; unlike blocking, the Sperrgrund column is left as it was.
    ''' </summary>
    Friend Shared Function paletteUngeprueftCommandFlat(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16) As IGenericCommand
        Dim sql As New StringBuilder
        sql.AppendFormat("UPDATE {0}", "abaPaletten")
        ' NULL, not 0, marks the unchecked state, so readers that test IstFreigegeben <> 0 treat
        ' it as neither released nor blocked only if they handle NULL.
        sql.Append(" SET IstFreigegeben = NULL")
        sql.Append(", Freigabedatum = NULL")
        sql.Append(", FreigegebenVon = NULL")
        sql.AppendFormat(" FROM {0}", "abaPaletten")
        sql.Append(" WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND Belegjahr = @Belegjahr")
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(String), belegjahr)
        Return cmd
    End Function

#End Region

#Region "Ungeprüft Recursive"

    ''' <summary>
    ''' Recursive form of paletteUngeprueftCommandFlat, resetting the pallet and every pallet the
    ''' CTE finds below it.
    ''' </summary>
    Friend Shared Function paletteUngeprueftCommandRecursive(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16) As IGenericCommand
        Dim sql As New StringBuilder
        sql.Append(palettenCTE(man))
        sql.AppendFormat("UPDATE {0}", "abaPaletten")
        sql.Append(" SET IstFreigegeben = NULL")
        sql.Append(", Freigabedatum = NULL")
        sql.Append(", FreigegebenVon = NULL")
        sql.AppendFormat(" FROM {0}", "abaPaletten")
        sql.Append(" INNER JOIN Paletten")
        sql.AppendFormat(" ON Paletten.Mandant = {0}.Mandant", "abaPaletten")
        sql.AppendFormat(" AND Paletten.Versandeinheit = {0}.Versandeinheit", "abaPaletten")
        sql.AppendFormat(" AND Paletten.BelegJahr = {0}.BelegJahr", "abaPaletten")
        sql.AppendFormat(" WHERE {0}.Mandant = Paletten.Mandant AND {0}.Versandeinheit = Paletten.Versandeinheit AND {0}.Belegjahr = Paletten.Belegjahr", "abaPaletten")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(String), belegjahr)
        Return cmd
    End Function

#End Region

    ''' <summary>
    ''' Writes one block reason row for one pallet, choosing UPDATE or INSERT from whether the row
    ''' already exists; the existence check runs now, while the command is built, so a row added
    ''' before execution is not seen.
    ''' </summary>
    Friend Shared Function PaletteSperrgrundSetzenCommandFlat(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16, ByVal sperren As Boolean, ByVal sperrgrund As Int32,
                                                               ByVal sperrgrundBezeichnung As String, ByVal massnahme As String, ByVal freigabeDatum As Date) As IGenericCommand
        Dim sql As New StringBuilder
        Dim datenbankBenutzer = man.Benutzer.Name
        ' The check uses the same key and reason number that are later bound as @Mandant,
        ' @Versandeinheit, @Belegjahr and @Sperrgrund.
        Dim existsSperrgrund As Boolean = PalettenFreigabeDataProvider.PalettenSperrgrundExists(man, versandeinheit, belegjahr, sperrgrund)
        If existsSperrgrund Then

            sql.AppendFormat("UPDATE {0}", "abaPalettenSperrgruende")

            ' Lifting a reason sets IstGesperrt to 0 and records date and user of the release, but
            ' leaves the earlier GesperrtDatum, GesperrtBearbeiter, Bezeichnung and Massnahme
            ' untouched.
            If Not sperren Then
                sql.AppendFormat(" SET IstGesperrt = 0")
                sql.AppendFormat(", FreigabeDatum = {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
                sql.AppendFormat(", FreigabeBearbeiter = {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
            Else
                ' Blocking again clears the release data and rewrites block date, user, text and
                ' measure, so a row that was lifted and blocked again carries only the newest
                ' block data.
                sql.AppendFormat(" SET IstGesperrt = -1")
                sql.Append(", FreigabeDatum = NULL")
                sql.Append(", FreigabeBearbeiter = NULL")

                sql.AppendFormat(", GesperrtDatum = {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
                sql.AppendFormat(", GesperrtBearbeiter = {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
                sql.AppendFormat(", Sperrgrund = {0}", sperrgrund)
                sql.AppendFormat(", Bezeichnung = {0}", Core.Tools.SqlStrings.ToSqlString(sperrgrundBezeichnung))
                sql.AppendFormat(", Massnahme = {0}", Core.Tools.SqlStrings.ToSqlString(massnahme))
            End If

            sql.AppendFormat(" FROM {0}", "abaPalettenSperrgruende")
            sql.Append(" WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND Belegjahr = @Belegjahr AND Sperrgrund = @Sperrgrund")

        Else

            ' A new row always stores Massnahme and Bezeichnung; only the date and user columns
            ' differ by sperren, so the other pair stays empty on insert.
            sql.AppendFormat("INSERT INTO {0}", "abaPalettenSperrgruende")
            sql.Append(" (Mandant, Versandeinheit, Belegjahr, Sperrgrund")
            sql.Append(", Massnahme")
            sql.Append(", Bezeichnung")
            sql.Append(", IstGesperrt")

            ' The column list built here and the value list built further down have to switch on
            ' the same flag in the same order, otherwise the INSERT gets mismatched columns.
            If Not sperren Then
                sql.Append(", FreigabeDatum")
                sql.Append(", FreigabeBearbeiter")
            Else
                sql.Append(", GesperrtDatum")
                sql.Append(", GesperrtBearbeiter")
            End If

            sql.Append(")")
            sql.Append(" VALUES (")
            sql.Append(" @Mandant, @Versandeinheit, @Belegjahr, @Sperrgrund")
            sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(massnahme))
            sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(sperrgrundBezeichnung))

            ' For both branches the same freigabeDatum and current user name are stored; only the
            ' IstGesperrt value (0 or -1) and the target columns differ.
            If Not sperren Then
                sql.AppendFormat(", {0}", 0)
                sql.AppendFormat(", {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
                sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
            Else
                sql.AppendFormat(", {0}", -1)
                sql.AppendFormat(", {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
                sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
            End If

            sql.Append(")")

        End If
        ' Belegjahr is bound as Short here, while the status commands above bind it as String; the
        ' text refers only to @Mandant, @Versandeinheit, @Belegjahr and @Sperrgrund.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(Short), belegjahr)
        cmd.AppendInParameter("Sperrgrund", GetType(Int32), sperrgrund)
        cmd.AppendInParameter("Massnahme", GetType(String), massnahme)
        Return cmd
    End Function

    ''' <summary>
    ''' Sets one block reason for the pallet and every pallet in its CTE as two statements: first an
    ''' UPDATE of rows that already carry this reason, then an INSERT for pallets that do not yet
    ''' have it, so each pallet ends with exactly one row for the reason.
    ''' </summary>
    Friend Shared Function PaletteSperrgrundSetzenCommandRecursive(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16, ByVal sperren As Boolean, ByVal sperrgrund As Int32,
                                                               ByVal sperrgrundBezeichnung As String, ByVal massnahme As String, ByVal kommentar As String, ByVal freigabeDatum As Date) As IGenericCommand
        Dim sql As New StringBuilder
        Dim datenbankBenutzer = man.Benutzer.Name
        sql.Append(palettenCTE(man))
        ' The UPDATE runs first; doing the INSERT first would make the UPDATE also rewrite the
        ' freshly inserted rows.
        sql.AppendFormat("UPDATE {0}", "abaPalettenSperrgruende")

        If Not sperren Then
            sql.AppendFormat(" SET IstGesperrt = 0")
            sql.AppendFormat(", FreigabeDatum = {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
            sql.AppendFormat(", FreigabeBearbeiter = {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
        Else
            sql.AppendFormat(" SET IstGesperrt = -1")
            sql.Append(", FreigabeDatum = NULL")
            sql.Append(", FreigabeBearbeiter = NULL")
            sql.AppendFormat(", GesperrtDatum = {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
            sql.AppendFormat(", GesperrtBearbeiter = {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
            sql.AppendFormat(", Sperrgrund = {0}", sperrgrund)
            sql.AppendFormat(", Bezeichnung = {0}", Core.Tools.SqlStrings.ToSqlString(sperrgrundBezeichnung))
            sql.AppendFormat(", Massnahme = {0}", Core.Tools.SqlStrings.ToSqlString(massnahme))
            sql.AppendFormat(", Kommentar = {0}", Core.Tools.SqlStrings.ToSqlString(kommentar))
        End If
        ' Kommentar is written only when blocking in this UPDATE, while the INSERT below always
        ' stores it.
        sql.AppendFormat(" FROM {0}", "abaPalettenSperrgruende")

        ' Update der Kopfdaten setzt Freigabestatus der Kopfdaten als auch der Unterpaletten
        sql.Append("        INNER JOIN Paletten ")
        ' Only the join ties the UPDATE to the CTE; the WHERE itself filters only on the reason
        ' number, so without the join every pallet of every Mandant with this reason would change.
        sql.AppendFormat(" ON Paletten.Mandant = {0}.Mandant", "abaPalettenSperrgruende")
        sql.AppendFormat(" AND Paletten.Versandeinheit = {0}.Versandeinheit", "abaPalettenSperrgruende")
        sql.AppendFormat(" AND Paletten.BelegJahr = {0}.BelegJahr", "abaPalettenSperrgruende")
        sql.AppendFormat(" WHERE {0}.Sperrgrund = @Sperrgrund", "abaPalettenSperrgruende")
        ' The semicolon ends the first statement so that the second WITH can start a new one; a
        ' CTE is visible only inside the one statement it precedes, which is why palettenCTE is
        ' appended again.
        sql.AppendLine(" ;")

        ' Insert der Kopfdaten setzt Werte der Kopfdaten als auch der Unterpaletten
        sql.Append(palettenCTE(man))
        ' palettenCTE is called a second time here and runs its check query again, so one build
        ' sends two check queries.
        sql.AppendFormat("INSERT INTO {0}", "abaPalettenSperrgruende")
        sql.Append(" (Mandant, Versandeinheit, Belegjahr, Sperrgrund")
        sql.Append(", Massnahme")
        sql.Append(", Kommentar")
        sql.Append(", Bezeichnung")
        sql.Append(", IstGesperrt")

        If Not sperren Then
            sql.Append(", FreigabeDatum")
            sql.Append(", FreigabeBearbeiter")
        Else
            sql.Append(", GesperrtDatum")
            sql.Append(", GesperrtBearbeiter")
        End If

        sql.Append(")")
        ' DISTINCT is needed because the recursive CTE can list a pallet twice: a direct child C
        ' of root R matches the anchor (its parent is R) and is found again by the recursive part
        ' from R, which without DISTINCT would insert two rows for C.
        sql.Append(" SELECT DISTINCT ")
        sql.AppendFormat(" {0}, versandeinheit, belegjahr, {1}", man.Id, sperrgrund)
        sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(massnahme))
        sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(kommentar))
        sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(sperrgrundBezeichnung))

        If Not sperren Then
            sql.AppendFormat(", {0}", 0)
            sql.AppendFormat(", {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
            sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
        Else
            sql.AppendFormat(", {0}", -1)
            sql.AppendFormat(", {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
            sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
        End If
        ' Mandant and reason number are written as literals while Versandeinheit and Belegjahr
        ' come from each CTE row, so every pallet in the tree gets its own row.
        sql.Append(" FROM Paletten ")
        sql.AppendFormat("WHERE NOT EXISTS(SELECT 1 FROM {0} ", "abaPalettenSperrgruende")
        sql.AppendFormat(" WHERE {0}.Mandant = Paletten.Mandant", "abaPalettenSperrgruende")
        sql.AppendFormat(" AND {0}.Versandeinheit = Paletten.Versandeinheit AND {0}.Belegjahr = Paletten.Belegjahr ", "abaPalettenSperrgruende")
        sql.AppendFormat(" AND {0}.Sperrgrund = @Sperrgrund)", "abaPalettenSperrgruende")
        sql.AppendLine(" ;")

        ' Kommentar is bound as a parameter as well, together with the key, @Sperrgrund and
        ' Massnahme.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(Short), belegjahr)
        cmd.AppendInParameter("Sperrgrund", GetType(Int32), sperrgrund)
        cmd.AppendInParameter("Massnahme", GetType(String), massnahme)
        cmd.AppendInParameter("Kommentar", GetType(String), kommentar)
        Return cmd
    End Function

    ''' <summary>
    ''' Writes one special release row for one pallet, choosing UPDATE or INSERT from an existence
    ''' check that runs while the command is built; StatusDatum and StatusBearbeiter are set in both
    ''' branches.
    ''' </summary>
    Friend Shared Function PaletteSonderfreigabeSetzenCommandFlat(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16, ByVal aktiv As Boolean, ByVal sonderfreigabe As Int32,
                                                               ByVal sonderfreigabeBezeichnung As String, ByVal freigabeDatum As Date) As IGenericCommand
        Dim sql As New StringBuilder
        Dim datenbankBenutzer = man.Benutzer.Name
        ' The same four values are later bound as @Mandant, @Versandeinheit, @Belegjahr and
        ' @Sonderfreigabe for the chosen statement.
        Dim existsSonderfreigabe As Boolean = PalettenFreigabeDataProvider.PalettenSonderfreigabeExists(man, versandeinheit, belegjahr, sonderfreigabe)
        If existsSonderfreigabe Then

            sql.AppendFormat("UPDATE {0}", "abaPalettenSonderfreigaben")

            ' Activating sets Aktiv to -1 and records date, user and text; deactivating changes
            ' only the Aktiv flag plus the status stamp.
            If aktiv Then
                sql.AppendFormat(" SET Aktiv = -1")
                sql.AppendFormat(", FreigabeDatum = {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
                sql.AppendFormat(", FreigabeBearbeiter = {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
                sql.AppendFormat(", Sonderfreigabe = {0}", sonderfreigabe)
                sql.AppendFormat(", Bezeichnung = {0}", Core.Tools.SqlStrings.ToSqlString(sonderfreigabeBezeichnung))
            Else
                sql.AppendFormat(" SET Aktiv = 0")
            End If
            ' StatusDatum takes the current time through DateToSqlServer, not freigabeDatum, so it
            ' records when the change was built even if a different release date is passed.
            sql.AppendFormat(", StatusDatum = {0}", Core.Tools.DateTimeHelper.DateToSqlServer(Date.Now))
            sql.AppendFormat(", StatusBearbeiter = {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
            sql.AppendFormat(" FROM {0}", "abaPalettenSonderfreigaben")
            sql.Append(" WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND Belegjahr = @Belegjahr AND Sonderfreigabe = @Sonderfreigabe")

        Else

            ' On insert the column list and value list must agree: when inactive neither
            ' FreigabeDatum nor FreigabeBearbeiter appears in either list.
            sql.AppendFormat("INSERT INTO {0}", "abaPalettenSonderfreigaben")
            sql.Append(" (Mandant, Versandeinheit, Belegjahr, Sonderfreigabe")
            sql.Append(", Bezeichnung")
            sql.Append(", Aktiv")

            If aktiv Then
                sql.Append(", FreigabeDatum")
                sql.Append(", FreigabeBearbeiter")
            Else
                ' beim Inaktiv setzen der Sonderfreigabe bleiben da die Datene erhalten
                ' zB: FreigabeDatum, FreigabeBearbeiter bzw. SperrDatum, SperrBearbeiter
            End If
            sql.Append(", StatusDatum")
            sql.Append(", StatusBearbeiter")
            sql.Append(")")
            sql.Append(" VALUES (")
            sql.Append(" @Mandant, @Versandeinheit, @Belegjahr, @Sonderfreigabe")
            sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(sonderfreigabeBezeichnung))

            ' The values here follow the column order above: Aktiv, then the release date and user
            ' only when active, then the two status columns.
            If aktiv Then
                sql.AppendFormat(", {0}", -1)
                sql.AppendFormat(", {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
                sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
            Else

                sql.AppendFormat(", {0}", 0)

            End If
            sql.AppendFormat(", {0}", Core.Tools.DateTimeHelper.DateToSqlServer(Date.Now))
            sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
            sql.Append(")")

        End If
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(Short), belegjahr)
        cmd.AppendInParameter("Sonderfreigabe", GetType(Int32), sonderfreigabe)
        Return cmd
    End Function

    ''' <summary>
    ''' Recursive form of the special release command: an UPDATE of rows already holding this number
    ''' for every pallet in the CTE, then an INSERT for the pallets still lacking it, each statement
    ''' with its own copy of the CTE.
    ''' </summary>
    Friend Shared Function PaletteSonderfreigabeSetzenCommandRecursive(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegjahr As Int16, ByVal aktiv As Boolean, ByVal sonderfreigabe As Int32,
                                                               ByVal sonderfreigabeBezeichnung As String, ByVal freigabeDatum As Date) As IGenericCommand
        Dim sql As New StringBuilder
        Dim datenbankBenutzer = man.Benutzer.Name

        ' Update der Kopfdaten setzt Werte der Kopfdaten als auch der Unterpaletten
        sql.Append(palettenCTE(man))
        ' As in the flat form, deactivation sets only Aktiv = 0 and keeps the earlier release
        ' date, user and text.
        sql.AppendFormat("UPDATE {0}", "abaPalettenSonderfreigaben")

        If aktiv Then
            sql.AppendFormat(" SET Aktiv = -1")
            sql.AppendFormat(", FreigabeDatum = {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
            sql.AppendFormat(", FreigabeBearbeiter = {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
            sql.AppendFormat(", Sonderfreigabe = {0}", sonderfreigabe)
            sql.AppendFormat(", Bezeichnung = {0}", Core.Tools.SqlStrings.ToSqlString(sonderfreigabeBezeichnung))
        Else
            sql.AppendFormat(" SET Aktiv = 0")
        End If
        sql.AppendFormat(", StatusDatum = {0}", Core.Tools.DateTimeHelper.DateToSqlServer(Date.Now))
        sql.AppendFormat(", StatusBearbeiter = {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
        sql.AppendFormat(" FROM {0}", "abaPalettenSonderfreigaben")
        ' The join limits the UPDATE to pallets of the CTE; the WHERE matches only the special
        ' release number.
        sql.Append("        INNER JOIN Paletten ")
        sql.AppendFormat(" ON Paletten.Mandant = {0}.Mandant", "abaPalettenSonderfreigaben")
        sql.AppendFormat(" AND Paletten.Versandeinheit = {0}.Versandeinheit", "abaPalettenSonderfreigaben")
        sql.AppendFormat(" AND Paletten.BelegJahr = {0}.BelegJahr", "abaPalettenSonderfreigaben")
        sql.AppendFormat(" WHERE {0}.Sonderfreigabe = @Sonderfreigabe", "abaPalettenSonderfreigaben")
        sql.AppendLine(" ;")

        ' Insert der Kopfdaten setzt Werte der Kopfdaten als auch der Unterpaletten
        sql.Append(palettenCTE(man))
        ' A second palettenCTE call, and so a second check query, is needed because the CTE of the
        ' first statement ends at its semicolon.
        sql.AppendFormat(" INSERT INTO {0}", "abaPalettenSonderfreigaben")
        sql.Append(" (Mandant, Versandeinheit, Belegjahr, Sonderfreigabe")
        sql.Append(", Bezeichnung")
        sql.Append(", Aktiv")

        If aktiv Then
            sql.Append(", FreigabeDatum")
            sql.Append(", FreigabeBearbeiter")
        Else
            ' beim Inaktiv setzen der Sonderfreigabe bleiben da die Datene erhalten
            ' zB: FreigabeDatum, FreigabeBearbeiter bzw. SperrDatum, SperrBearbeiter
        End If
        sql.Append(", StatusDatum")
        sql.Append(", StatusBearbeiter")
        sql.Append(")")
        ' DISTINCT again guards against pallets that the recursive CTE returns more than once, so
        ' each pallet gets at most one new row.
        sql.Append(" SELECT DISTINCT ")
        sql.AppendFormat(" {0}, versandeinheit, belegjahr, {1}", man.Id, sonderfreigabe)
        sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(sonderfreigabeBezeichnung))
        If aktiv Then
            sql.AppendFormat(", {0}", -1)
            sql.AppendFormat(", {0}", Core.Tools.DateTimeHelper.DateToAdo(freigabeDatum, True))
            sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
        Else

            sql.AppendFormat(", {0}", 0)

        End If
        sql.AppendFormat(", {0}", Core.Tools.DateTimeHelper.DateToSqlServer(Date.Now))
        sql.AppendFormat(", {0}", Core.Tools.SqlStrings.ToSqlString(datenbankBenutzer))
        ' NOT EXISTS skips pallets that already had this number, which were handled by the UPDATE,
        ' so the INSERT adds no duplicate rows.
        sql.Append(" FROM Paletten ")
        sql.AppendFormat("WHERE NOT EXISTS(SELECT 1 FROM {0} ", "abaPalettenSonderfreigaben")
        sql.AppendFormat(" WHERE {0}.Mandant = Paletten.Mandant", "abaPalettenSonderfreigaben")
        sql.AppendFormat(" AND {0}.Versandeinheit = Paletten.Versandeinheit AND {0}.Belegjahr = Paletten.Belegjahr ", "abaPalettenSonderfreigaben")
        sql.AppendFormat(" AND {0}.Sonderfreigabe = @Sonderfreigabe)", "abaPalettenSonderfreigaben")
        sql.AppendLine(" ;")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(Short), belegjahr)
        cmd.AppendInParameter("Sonderfreigabe", GetType(Int32), sonderfreigabe)
        Return cmd
    End Function

#End Region

#Region "CTE"

    Private Shared Function palettenCTE(man As Mandant) As String
        Dim sql As New StringBuilder

        ' Looks for any pallet of this Mandant that has a parent; one row is enough, so TOP 1
        ' keeps the check short, and man.Id is written into the text rather than bound.
        Dim tzCheck = $"select top 1 Versandeinheit from abaPaletten where Mandant = {man.Id} and Vaterversandeinheit is not null"
        Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(tzCheck)
            ' Without nested pallets the CTE is a plain, non-recursive select of the one addressed
            ' pallet at NestedLevel 0, so the recursive commands then act like their flat forms.
            If Not reader.HasRows Then
                sql.Append("With Paletten(Mandant, Versandeinheit, BelegJahr, VaterVersandeinheit, VaterBelegJahr, KundeMatchcode, NestedLevel)")
                sql.Append(" AS ")
                sql.Append("(")
                sql.Append("    SELECT p.Mandant, p.Versandeinheit, p.BelegJahr, p.VaterVersandeinheit, p.VaterBelegJahr, p.KundeMatchcode, 0 AS NestedLevel")
                sql.Append("    FROM abaPaletten AS p WHERE p.Mandant = @Mandant And p.Versandeinheit = @Versandeinheit AND p.Belegjahr = @BelegJahr")
                sql.Append(")")
            Else
                ' The recursive form is chosen as soon as any pallet of the Mandant has a parent,
                ' even if the addressed pallet itself has no children.
                sql.Append("With Paletten(Mandant, Versandeinheit, BelegJahr, VaterVersandeinheit, VaterBelegJahr, KundeMatchcode, NestedLevel)")
                sql.Append(" AS ")
                sql.Append("(")
                sql.Append("    SELECT p.Mandant, p.Versandeinheit, p.BelegJahr, p.VaterVersandeinheit, p.VaterBelegJahr, p.KundeMatchcode, ")
                sql.Append("        0 AS NestedLevel")
                sql.Append("    FROM abaPaletten AS p")
                ' The anchor takes the addressed pallet and its direct children at level 0; with
                ' root R, child C and grandchild G, it yields R and C.
                sql.Append("        WHERE Mandant = @Mandant AND ((VaterVersandeinheit = @Versandeinheit And VaterBelegjahr = @BelegJahr)")
                sql.Append("			OR (Versandeinheit = @Versandeinheit AND Belegjahr = @BelegJahr))")
                ' The recursive part adds children of rows already found, raising NestedLevel by
                ' 1: from R it yields C again at level 1 and from C it yields G, so C appears
                ' twice and callers must tolerate duplicates.
                sql.Append("        UNION ALL")
                sql.Append("    SELECT p.Mandant, p.Versandeinheit, p.BelegJahr, p.VaterVersandeinheit, p.VaterBelegJahr, p.KundeMatchcode,")
                sql.Append("        NestedLevel + 1")
                sql.Append("    FROM abaPaletten AS p")
                sql.Append("    INNER JOIN Paletten  ")
                sql.Append("        ON Paletten.Versandeinheit = p.VaterVersandeinheit")
                sql.Append("        AND Paletten.BelegJahr = p.VaterBelegJahr")
                sql.Append("        AND Paletten.Mandant = p.Mandant")
                ' Only rows with a parent can join here, and the walk stops when no further
                ' children are found; SQL Server's default recursion limit of 100 stops deeper
                ' nesting with an error.
                sql.Append("    WHERE p.VaterVersandeinheit is not null")
                sql.Append(") ")
            End If
        End Using

        ' The reader is disposed by the Using block before the text is returned, so the connection
        ' is free for the command the caller builds next.
        Return sql.ToString

    End Function

#End Region

End Class
