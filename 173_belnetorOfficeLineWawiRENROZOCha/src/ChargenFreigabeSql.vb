' Builds the SQL used to read and change the release state of a batch, identified by Mandant,
' article, AuspraegungID and Charge. Read builders return plain SQL text: WHERE fragments, selects
' of active block reasons (dalnoViaSperrgruende) and active special releases
' (dalnoViaSonderfreigaben), and pallet lookups. Write builders return an IGenericCommand with
' named parameters that updates ELBELORChargen or upserts a reason or special-release row. Most
' write builders first read the current status through ChargenFreigabeDataProvider, so the
' "before" value reflects the moment the command is built, not when it runs. When tracking is
' requested, an INSERT into dalnoViaFreigabeStatusTracking is appended to the same command text
' and reuses its @Mandant, @Artikel, @AuspraegungID and @Charge parameters.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration

Partial Public Class ChargenFreigabeSql
    ''' <summary>
    ''' Returns the four-column key condition as text, not as a command. The parameters are attached
    ''' to a throwaway command and only its DynamicSql string leaves the method. Callers paste this
    ''' text after WHERE or extend it with AND.
    ''' </summary>
    Friend Shared Function ChargenBaseClause(ByVal man As Mandant, ByVal artikel As String,
                                             ByVal auspraegungId As Integer, ByVal charge As String) _
        As String
        Dim dyn As New Text.StringBuilder()

        ' The column here is Artikelnummer, as in the dalnoVia tables; ELBELORChargen, used by the
        ' write builders below, names the same value Artikel.
        dyn.Append("Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND Charge = @Charge")

        Dim result As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(dyn.ToString())
        ' Mandant is typed as Short to match man.Id; the other three types mirror the method's
        ' parameters.
        result.AppendInParameter("Mandant", GetType(Short), man.Id)
        result.AppendInParameter("Artikelnummer", GetType(String), artikel)
        result.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        result.AppendInParameter("Charge", GetType(String), charge)

        Return result.DynamicSql
    End Function

    ''' <summary>
    ''' Lists the block reasons that are currently active for one batch. A reason row stays in the
    ''' table after release and only has IstGesperrt set to 0, so the filter on IstGesperrt is what
    ''' separates current from past reasons.
    ''' </summary>
    Friend Shared Function chargenSperrgruendeSelect(ByVal man As Mandant, ByVal artikel As String,
                                                     ByVal auspraegungId As Integer, ByVal charge As String) _
        As String
        Dim sb1 As New Text.StringBuilder()
        sb1.Append(ChargenBaseClause(man, artikel, auspraegungId, charge))
        ' The "<> 0" test matches the -1 that ChargenSperrgrundSetzenCommand writes when blocking
        ' and excludes the 0 it writes when releasing.
        sb1.Append(" AND (IstGesperrt <> 0)")

        Dim sb As New Text.StringBuilder()
        sb.AppendFormat("SELECT Sperrgrund FROM {0} WHERE {1}", "dalnoViaSperrgruende", sb1.ToString())
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Same shape as chargenSperrgruendeSelect, but for special releases; Aktiv is -1 or 0 as
    ''' written by ChargenSonderfreigabeSetzenCommand, and only active ones are returned.
    ''' </summary>
    Friend Shared Function chargenSonderfreigabenSelect(ByVal man As Mandant, ByVal artikel As String,
                                                        ByVal auspraegungId As Integer, ByVal charge As String) _
        As String
        Dim undercaluse As New Text.StringBuilder()
        undercaluse.Append(ChargenBaseClause(man, artikel, auspraegungId, charge))
        undercaluse.Append(" AND (Aktiv <> 0)")

        Dim sb As New Text.StringBuilder()
        sb.AppendFormat("SELECT Sonderfreigabe FROM {0} WHERE {1}", "dalnoViaSonderfreigaben", undercaluse.ToString())
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns a condition only, with no SELECT or table name; it matches one reason number for the
    ''' batch whether or not that reason is currently active. For sperrgrund = 7 the tail of the
    ''' text is " AND Sperrgrund = 7".
    ''' </summary>
    Friend Shared Function chargeSperrgrundExistsClause(ByVal man As Mandant, ByVal artikel As String,
                                                        ByVal auspraegungId As Integer, ByVal charge As String,
                                                        ByVal sperrgrund As Integer) As String
        Dim sb As New Text.StringBuilder()
        sb.Append(ChargenBaseClause(man, artikel, auspraegungId, charge))
        ' The integer is formatted straight into the text, so it needs no quoting and no
        ' parameter.
        sb.AppendFormat(" AND Sperrgrund = {0}", sperrgrund)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Counterpart of chargeSperrgrundExistsClause for one special-release number, again regardless
    ''' of Aktiv.
    ''' </summary>
    Friend Shared Function chargeSonderfreigabeExistsClause(ByVal man As Mandant, ByVal artikel As String,
                                                            ByVal auspraegungId As Integer, ByVal charge As String,
                                                            ByVal sonderfreigabe As Integer) As String
        Dim sb As New Text.StringBuilder()
        sb.Append(ChargenBaseClause(man, artikel, auspraegungId, charge))
        sb.AppendFormat(" AND Sonderfreigabe = {0}", sonderfreigabe)
        Return sb.ToString()
    End Function

    Friend Shared Function chargeGetPalettenSelect(ByVal man As Mandant, ByVal artikel As String,
                                                   ByVal auspraegungId As Integer, ByVal charge As String) As String
        Return chargePalettenSelectIntern(man, artikel, auspraegungId, charge, False, False, Nothing).ToString()
    End Function

    ''' <summary>
    ''' Count form of the unfiltered pallet query: one row with column Anz.
    ''' </summary>
    Friend Shared Function chargeCountPalettenSelect(ByVal man As Mandant, ByVal artikel As String,
                                                     ByVal auspraegungId As Integer, ByVal charge As String) As String
        Return chargePalettenSelectIntern(man, artikel, auspraegungId, charge, True, False, Nothing).ToString()
    End Function

    ''' <summary>
    ''' Overload that restricts the pallets to those whose FreigabeStatus equals the given value.
    ''' </summary>
    Friend Shared Function chargeGetPalettenSelect(ByVal man As Mandant, ByVal artikel As String,
                                                   ByVal auspraegungId As Integer, ByVal charge As String,
                                                   ByVal freigabeStatus As abaEnum.abaFREIGABE_STATUS) As String
        Return chargePalettenSelectIntern(man, artikel, auspraegungId, charge, False, True, freigabeStatus).ToString()
    End Function

    Friend Shared Function chargeCountPalettenSelect(ByVal man As Mandant, ByVal artikel As String,
                                                     ByVal auspraegungId As Integer, ByVal charge As String,
                                                     ByVal freigabeStatus As abaEnum.abaFREIGABE_STATUS) As String
        Return chargePalettenSelectIntern(man, artikel, auspraegungId, charge, True, True, freigabeStatus).ToString()
    End Function

    ''' <summary>
    ''' The pallets holding the batch on a position (Versandeinheit, Belegjahr), or their number (Anz) when count is set; with
    ''' mitStatus only those whose FreigabeStatus is freigabeStatus. The values are filled in as in ChargenBaseClause.
    ''' </summary>
    Private Shared Function chargePalettenSelectIntern(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer,
                                                       ByVal charge As String, ByVal count As Boolean, ByVal mitStatus As Boolean,
                                                       ByVal freigabeStatus As abaEnum.abaFREIGABE_STATUS) As Text.StringBuilder
        ' The count flag only swaps the select list; FROM, WHERE and EXISTS are identical in both
        ' forms, so the count always equals the number of rows the list form returns.
        Dim sql As New Text.StringBuilder(If(count, "SELECT COUNT(*) AS Anz", "SELECT abaPaletten.Versandeinheit, abaPaletten.Belegjahr"))
        ' EXISTS is used instead of a join so that a pallet holding the batch on several positions
        ' still appears once in the list and is counted once.
        sql.Append(" FROM abaPaletten WITH(ReadUncommitted) WHERE abaPaletten.Mandant = @Mandant AND EXISTS(")
        sql.Append(" SELECT 1 FROM abaPalettenPos WITH(ReadUncommitted) INNER JOIN abaPalettenPosChargen WITH(ReadUncommitted)")
        ' Position and position-batch rows are matched on Mandant, Versandeinheit, Belegjahr and
        ' StID, which links each batch entry to the position that carries it.
        sql.Append(" ON abaPalettenPosChargen.Mandant = abaPalettenPos.Mandant AND abaPalettenPosChargen.Versandeinheit = abaPalettenPos.Versandeinheit")
        sql.Append(" AND abaPalettenPosChargen.Belegjahr = abaPalettenPos.Belegjahr AND abaPalettenPosChargen.StID = abaPalettenPos.StID")
        sql.Append(" WHERE abaPalettenPos.Mandant = abaPaletten.Mandant AND abaPalettenPos.Versandeinheit = abaPaletten.Versandeinheit")
        sql.Append(" AND abaPalettenPos.Belegjahr = abaPaletten.Belegjahr AND abaPalettenPos.Artikelnummer = @Artikelnummer")
        sql.Append(" AND abaPalettenPos.AuspraegungID = @AuspraegungID AND abaPalettenPosChargen.Charge = @Charge)")
        ' Only this branch references @FreigabeStatus; the parameter below is added in every case,
        ' and when the text does not use it, it has no effect on the result.
        If mitStatus Then sql.Append(" AND abaPaletten.FreigabeStatus = @FreigabeStatus")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString())
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        cmd.AppendInParameter("Charge", GetType(String), charge)
        ' The enum is narrowed to Short to match the FreigabeStatus column type passed here.
        cmd.AppendInParameter("FreigabeStatus", GetType(Short), CShort(freigabeStatus))
        ' Wrapped in a new StringBuilder only because of the return type; every caller here calls
        ' ToString on it at once.
        Return New Text.StringBuilder(cmd.DynamicSql)
    End Function

    ''' <summary>
    ''' Finds pallets that hold the batch and carry the given block reason, where both the pallet's
    ''' reason row and the batch's reason row are still blocked. Unlike the methods above, the
    ''' values are formatted into the text with SqlStrings.ToSqlString, and no command is created.
    ''' </summary>
    Friend Shared Function chargeGetPalettenMitSperrgrundSelect(ByVal man As Mandant, ByVal artikel As String,
                                                                ByVal auspraegungId As Integer, ByVal charge As String,
                                                                ByVal sperrgrund As Integer) As String
        Dim sbChargenPaletten As New Text.StringBuilder()
        ' DISTINCT keeps one row per pallet, since the joins below can return several rows for the
        ' same Versandeinheit and Belegjahr.
        sbChargenPaletten.Append("SELECT DISTINCT abaPalettenSperrgruende.Versandeinheit")
        sbChargenPaletten.Append(", abaPalettenSperrgruende.Belegjahr")
        sbChargenPaletten.Append(" FROM abaPalettenSperrgruende WITH(ReadUncommitted)")

        ' The join uses only Mandant and Sperrgrund; the article, AuspraegungID and Charge filter
        ' on dalnoViaSperrgruende comes from the WHERE clause that follows.
        sbChargenPaletten.Append(" INNER JOIN dalnoViaSperrgruende WITH(ReadUncommitted)")
        sbChargenPaletten.Append(" 	ON dalnoViaSperrgruende.Mandant = abaPalettenSperrgruende.Mandant")
        sbChargenPaletten.Append(" 	AND dalnoViaSperrgruende.Sperrgrund = abaPalettenSperrgruende.Sperrgrund ")

        sbChargenPaletten.Append(" INNER JOIN abaPaletten WITH(ReadUncommitted)")
        sbChargenPaletten.Append(" 	ON abaPaletten.Mandant = abaPalettenSperrgruende.Mandant")
        sbChargenPaletten.Append(" 	AND abaPaletten.Versandeinheit = abaPalettenSperrgruende.Versandeinheit")
        sbChargenPaletten.Append(" 	AND abaPaletten.Belegjahr = abaPalettenSperrgruende.Belegjahr")

        sbChargenPaletten.AppendFormat(" WHERE dalnoViaSperrgruende.Mandant = {0}", man.Id)
        sbChargenPaletten.AppendFormat(" 	AND dalnoViaSperrgruende.Artikelnummer = {0}", SqlStrings.ToSqlString(artikel))
        sbChargenPaletten.AppendFormat(" 	AND dalnoViaSperrgruende.AuspraegungID = {0}", auspraegungId)
        sbChargenPaletten.AppendFormat(" 	AND dalnoViaSperrgruende.Charge = {0}", SqlStrings.ToSqlString(charge))
        ' Example: sperrgrund 3 yields the pallets with an active reason 3 that hold the batch,
        ' but only if the batch's own reason 3 is active as well.
        sbChargenPaletten.AppendFormat(" 	AND dalnoViaSperrgruende.Sperrgrund = {0}", sperrgrund)

        sbChargenPaletten.Append(" AND dalnoViaSperrgruende.IstGesperrt <> 0")
        sbChargenPaletten.Append(" AND abaPalettenSperrgruende.IstGesperrt <> 0")

        ' The EXISTS is correlated to dalnoViaSperrgruende rather than to literals, so the pallet
        ' must contain exactly the batch selected in the WHERE clause.
        sbChargenPaletten.Append(" AND EXISTS(")
        sbChargenPaletten.Append(" 	SELECT 1 FROM abaPalettenPos WITH(ReadUncommitted)")
        sbChargenPaletten.Append(" 	INNER JOIN abaPalettenPosChargen WITH(ReadUncommitted)")
        sbChargenPaletten.Append(" 		ON abaPalettenPosChargen.Mandant = abaPalettenPos.Mandant")
        sbChargenPaletten.Append(" 		AND abaPalettenPosChargen.Versandeinheit = abaPalettenPos.Versandeinheit")
        sbChargenPaletten.Append(" 		AND abaPalettenPosChargen.Belegjahr = abaPalettenPos.Belegjahr")
        sbChargenPaletten.Append(" 		AND abaPalettenPosChargen.StID = abaPalettenPos.StID")
        sbChargenPaletten.Append("             WHERE(abaPalettenPos.Mandant = abaPaletten.Mandant)")
        sbChargenPaletten.Append(" 	AND abaPalettenPos.Versandeinheit = abaPaletten.Versandeinheit")
        sbChargenPaletten.Append(" 	AND abaPalettenPos.Belegjahr = abaPaletten.Belegjahr")
        sbChargenPaletten.Append(" 	AND abaPalettenPos.Artikelnummer = dalnoViaSperrgruende.Artikelnummer")
        sbChargenPaletten.Append(" 	AND abaPalettenPos.AuspraegungID = dalnoViaSperrgruende.AuspraegungID")
        sbChargenPaletten.Append(" 	AND abaPalettenPosChargen.Charge = dalnoViaSperrgruende.Charge")
        sbChargenPaletten.Append(" )")

        Return sbChargenPaletten.ToString
    End Function

    ''' <summary>
    ''' Counterpart of chargeGetPalettenMitSperrgrundSelect for special releases: pallets that hold
    ''' the batch and share an active special-release number with it, with Aktiv in place of
    ''' IstGesperrt.
    ''' </summary>
    Friend Shared Function chargeGetPalettenMitSonderfreigabeSelect(ByVal man As Mandant, ByVal artikel As String,
                                                                    ByVal auspraegungId As Integer,
                                                                    ByVal charge As String, ByVal sonderfreigabe As Integer) _
        As String
        Dim sbChargenPaletten As New Text.StringBuilder()
        sbChargenPaletten.Append("SELECT DISTINCT abaPalettenSonderfreigaben.Versandeinheit")
        sbChargenPaletten.Append(", abaPalettenSonderfreigaben.Belegjahr")
        sbChargenPaletten.Append(" FROM abaPalettenSonderfreigaben WITH(ReadUncommitted)")

        sbChargenPaletten.Append(" INNER JOIN dalnoViaSonderfreigaben WITH(ReadUncommitted)")
        sbChargenPaletten.Append(" 	ON dalnoViaSonderfreigaben.Mandant = abaPalettenSonderfreigaben.Mandant")
        sbChargenPaletten.Append(" 	AND dalnoViaSonderfreigaben.Sonderfreigabe = abaPalettenSonderfreigaben.Sonderfreigabe ")

        sbChargenPaletten.Append(" INNER JOIN abaPaletten WITH(ReadUncommitted)")
        sbChargenPaletten.Append(" 	ON abaPaletten.Mandant = abaPalettenSonderfreigaben.Mandant")
        sbChargenPaletten.Append(" 	AND abaPaletten.Versandeinheit = abaPalettenSonderfreigaben.Versandeinheit")
        sbChargenPaletten.Append(" 	AND abaPaletten.Belegjahr = abaPalettenSonderfreigaben.Belegjahr")

        ' As in the block-reason query, the values are formatted into the text and strings are
        ' quoted with SqlStrings.ToSqlString.
        sbChargenPaletten.AppendFormat(" WHERE dalnoViaSonderfreigaben.Mandant = {0}", man.Id)
        sbChargenPaletten.AppendFormat(" 	AND dalnoViaSonderfreigaben.Artikelnummer = {0}", SqlStrings.ToSqlString(artikel))
        sbChargenPaletten.AppendFormat(" 	AND dalnoViaSonderfreigaben.AuspraegungID = {0}", auspraegungId)
        sbChargenPaletten.AppendFormat(" 	AND dalnoViaSonderfreigaben.Charge = {0}", SqlStrings.ToSqlString(charge))
        sbChargenPaletten.AppendFormat(" 	AND dalnoViaSonderfreigaben.Sonderfreigabe = {0}", sonderfreigabe)

        sbChargenPaletten.Append(" AND dalnoViaSonderfreigaben.Aktiv <> 0")
        sbChargenPaletten.Append(" AND abaPalettenSonderfreigaben.Aktiv <> 0")

        ' The subquery takes the article, AuspraegungID and Charge from the matched
        ' dalnoViaSonderfreigaben row.
        sbChargenPaletten.Append(" AND EXISTS(")
        sbChargenPaletten.Append(" 	SELECT 1 FROM abaPalettenPos WITH(ReadUncommitted)")
        sbChargenPaletten.Append(" 	INNER JOIN abaPalettenPosChargen WITH(ReadUncommitted)")
        sbChargenPaletten.Append(" 		ON abaPalettenPosChargen.Mandant = abaPalettenPos.Mandant")
        sbChargenPaletten.Append(" 		AND abaPalettenPosChargen.Versandeinheit = abaPalettenPos.Versandeinheit")
        sbChargenPaletten.Append(" 		AND abaPalettenPosChargen.Belegjahr = abaPalettenPos.Belegjahr")
        sbChargenPaletten.Append(" 		AND abaPalettenPosChargen.StID = abaPalettenPos.StID")
        sbChargenPaletten.Append("             WHERE(abaPalettenPos.Mandant = abaPaletten.Mandant)")
        sbChargenPaletten.Append(" 	AND abaPalettenPos.Versandeinheit = abaPaletten.Versandeinheit")
        sbChargenPaletten.Append(" 	AND abaPalettenPos.Belegjahr = abaPaletten.Belegjahr")
        sbChargenPaletten.Append(" 	AND abaPalettenPos.Artikelnummer = dalnoViaSonderfreigaben.Artikelnummer")
        sbChargenPaletten.Append(" 	AND abaPalettenPos.AuspraegungID = dalnoViaSonderfreigaben.AuspraegungID")
        sbChargenPaletten.Append(" 	AND abaPalettenPosChargen.Charge = dalnoViaSonderfreigaben.Charge")
        sbChargenPaletten.Append(" )")

        Return sbChargenPaletten.ToString
    End Function

    ''' <summary>
    ''' Picks the write builder for the target status. Only GESPERRT uses sperrgrund, and only the
    ''' release branch uses freigabeDatum. Every status not named here, including UNGEPRÜFT, resets
    ''' the batch to unchecked.
    ''' </summary>
    Friend Shared Function ChargeFreigabestatusSetzenCommand(ByVal man As Mandant, ByVal artikel As String,
                                                             ByVal auspraegungId As Integer, ByVal charge As String,
                                                             ByVal sperrgrund As Integer, ByVal freigabeDatum As Date,
                                                             ByVal freigabeStatus As abaEnum.abaFREIGABE_STATUS,
                                                             ByVal mitPaletten As Boolean, ByVal addTracking As Boolean) _
        As IGenericCommand
        Select Case freigabeStatus
            Case abaEnum.abaFREIGABE_STATUS.GESPERRT
                Return ChargeSperrenCommand(man, artikel, auspraegungId, charge, sperrgrund, mitPaletten, addTracking)
            ' SONDERFREIGEGEBEN shares the plain release path, so the batch row and any tracking
            ' entry record FREIGEGEBEN for it.
            Case abaEnum.abaFREIGABE_STATUS.FREIGEGEBEN,
                 abaEnum.abaFREIGABE_STATUS.SONDERFREIGEGEBEN
                Return ChargeFreigebenCommand(man, artikel, auspraegungId, charge, freigabeDatum, mitPaletten, addTracking)
            Case Else
                Return ChargeUngeprueftCommand(man, artikel, auspraegungId, charge, mitPaletten, addTracking)
        End Select
    End Function

    ''' <summary>
    ''' Recomputes abaFreigabeStatus from the row's current USER_IstFreigegeben value; it writes no
    ''' tracking entry.
    ''' </summary>
    Friend Shared Function ChargeAbaFreigabestatusSetzenCommand(ByVal man As Mandant, ByVal artikel As String,
                                                                ByVal auspraegungId As Integer, ByVal charge As String,
                                                                ByVal mitPaletten As Boolean) As IGenericCommand
        Dim sbSql As New Text.StringBuilder()

        sbSql.AppendFormat("UPDATE {0}", "ELBELORChargen")
        ' Here the function receives the stored column, unlike the block and unchecked updates
        ' below, which pass their new value as a literal.
        sbSql.Append(" SET abaFreigabeStatus = dbo.abaGetFreigabeStatusCharge(@Mandant, @Artikel, @AuspraegungID, @Charge, USER_IstFreigegeben)")
        sbSql.Append(" WHERE Mandant = @Mandant AND Artikel = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge;")

        Dim result As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString(), True)

        result.AppendInParameter("Mandant", GetType(Short), man.Id)
        result.AppendInParameter("Artikel", GetType(String), artikel)
        result.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        result.AppendInParameter("Charge", GetType(String), charge)

        Return result
    End Function

    ''' <summary>
    ''' Marks the batch as released on ELBELORChargen. The prior status is read before the command
    ''' is built, so it must be called while the row still has its old state if the tracking entry
    ''' is to show the real transition.
    ''' </summary>
    Friend Shared Function ChargeFreigebenCommand(ByVal man As Mandant, ByVal artikel As String,
                                                  ByVal auspraegungId As Integer, ByVal charge As String,
                                                  ByVal freigabeDatum As Date, ByVal mitPaletten As Boolean,
                                                  ByVal addtracking As Boolean) _
        As IGenericCommand
        Dim freigabeStatusBefore As abaEnum.abaFREIGABE_STATUS =
                ChargenFreigabeDataProvider.getChargenFreigabeStatus(man, artikel, auspraegungId, charge)

        Dim sbSql As New Text.StringBuilder()
        sbSql.AppendFormat("UPDATE {0}", "ELBELORChargen")
        ' USER_IstFreigegeben is three-valued across these builders: -1 released, 0 blocked, NULL
        ' unchecked.
        sbSql.AppendFormat(" SET {0} = {1}", "USER_IstFreigegeben", -1)
        sbSql.AppendFormat(", {0} = {1}", "USER_Freigabedatum", DateTimeHelper.DateToAdo(freigabeDatum, True))
        ' The user name and date are inlined as literals; only the four key columns go through
        ' parameters.
        sbSql.AppendFormat(", {0} = {1}", "USER_FreigegebenVon", SqlStrings.ToSqlString(man.Benutzer.Name))
        sbSql.AppendFormat(" FROM {0}", "ELBELORChargen")
        ' This update leaves abaFreigabeStatus as it is; ChargeAbaFreigabestatusSetzenCommand is
        ' the builder here that recomputes it from USER_IstFreigegeben.
        sbSql.Append(" WHERE Mandant = @Mandant AND Artikel = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge")

        Dim result As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString(), True)
        result.AppendInParameter("Mandant", GetType(Short), man.Id)
        result.AppendInParameter("Artikel", GetType(String), artikel)
        result.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        result.AppendInParameter("Charge", GetType(String), charge)

        If addtracking Then
            ' The tracking entry uses freigabeDatum as its status date, whereas the other builders
            ' stamp Now.
            result = AddChargenFreigabeStatusTrackingCommand(result, freigabeStatusBefore, abaEnum.abaFREIGABE_STATUS.FREIGEGEBEN, freigabeDatum,
                                                             Nothing, mitPaletten, Nothing, Nothing, man.Benutzer.Name)

        End If
        Return result
    End Function

    ''' <summary>
    ''' Blocks the batch: clears the release date and user, stores the reason number and recomputes
    ''' abaFreigabeStatus in the same UPDATE.
    ''' </summary>
    Friend Shared Function ChargeSperrenCommand(ByVal man As Mandant, ByVal artikel As String,
                                                ByVal auspraegungId As Integer, ByVal charge As String,
                                                ByVal sperrgrund As Integer, ByVal mitPaletten As Boolean,
                                                ByVal addtracking As Boolean) _
        As IGenericCommand
        Dim freigabeStatusBefore As abaEnum.abaFREIGABE_STATUS =
                ChargenFreigabeDataProvider.getChargenFreigabeStatus(man, artikel, auspraegungId, charge)

        Dim sbSql As New Text.StringBuilder()
        sbSql.AppendFormat("UPDATE {0}", "ELBELORChargen")
        sbSql.AppendFormat(" SET {0} = {1}", "USER_IstFreigegeben", 0)
        sbSql.AppendFormat(", {0} = {1}", "USER_Freigabedatum", "NULL")
        sbSql.AppendFormat(", {0} = {1}", "USER_FreigegebenVon", "NULL")
        sbSql.AppendFormat(", {0} = {1}", "USER_Sperrgrund", sperrgrund)
        ' The literal 0 is the value being written to USER_IstFreigegeben; in an UPDATE, a
        ' reference to the column would still read the pre-update value.
        sbSql.Append(", abaFreigabeStatus = dbo.abaGetFreigabeStatusCharge(@Mandant,@Artikel,@AuspraegungID,@Charge,0)")
        sbSql.AppendFormat(" FROM {0}", "ELBELORChargen")
        sbSql.Append(" WHERE Mandant = @Mandant AND Artikel = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge")

        Dim result As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString(), True)
        result.AppendInParameter("Mandant", GetType(Short), man.Id)
        result.AppendInParameter("Artikel", GetType(String), artikel)
        result.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        result.AppendInParameter("Charge", GetType(String), charge)

        If addtracking Then
            result = AddChargenFreigabeStatusTrackingCommand(result, freigabeStatusBefore,
                                                             abaEnum.abaFREIGABE_STATUS.GESPERRT, Now, Nothing, mitPaletten,
                                                             sperrgrund, Nothing, man.Benutzer.Name)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Resets the batch to unchecked by setting the release flag, date and user to NULL and
    ''' recomputing abaFreigabeStatus.
    ''' </summary>
    Friend Shared Function ChargeUngeprueftCommand(ByVal man As Mandant, ByVal artikel As String,
                                                   ByVal auspraegungId As Integer, ByVal charge As String,
                                                   ByVal mitPaletten As Boolean, ByVal addtracking As Boolean) _
        As IGenericCommand
        Dim freigabeStatusBefore As abaEnum.abaFREIGABE_STATUS =
                ChargenFreigabeDataProvider.getChargenFreigabeStatus(man, artikel, auspraegungId, charge)

        Dim sbSql As New Text.StringBuilder()
        sbSql.AppendFormat("UPDATE {0}", "ELBELORChargen")
        sbSql.AppendFormat(" SET {0} = {1}", "USER_IstFreigegeben", "NULL")
        sbSql.AppendFormat(", {0} = {1}", "USER_Freigabedatum", "NULL")
        sbSql.AppendFormat(", {0} = {1}", "USER_FreigegebenVon", "NULL")
        ' The literal null again hands the function the new USER_IstFreigegeben value rather than
        ' the old one still stored in the row.
        sbSql.Append(", abaFreigabeStatus = dbo.abaGetFreigabeStatusCharge(@Mandant,@Artikel,@AuspraegungID,@Charge,null)")
        sbSql.AppendFormat(" FROM {0}", "ELBELORChargen")
        sbSql.Append(" WHERE Mandant = @Mandant AND Artikel = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge")

        Dim result As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString(), True)
        result.AppendInParameter("Mandant", GetType(Short), man.Id)
        result.AppendInParameter("Artikel", GetType(String), artikel)
        result.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        result.AppendInParameter("Charge", GetType(String), charge)

        If addtracking Then
            result = AddChargenFreigabeStatusTrackingCommand(result, freigabeStatusBefore,
                                                             abaEnum.abaFREIGABE_STATUS.UNGEPRÜFT, Now, Nothing, mitPaletten,
                                                             Nothing, Nothing, man.Benutzer.Name)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Sets or clears one block reason for the batch in dalnoViaSperrgruende, updating the row when
    ''' ChargeSperrgrundExists finds it and inserting it otherwise. The existence check and status
    ''' read both run now, while the command is being built. This command does not touch
    ''' ELBELORChargen.
    ''' </summary>
    Friend Shared Function ChargenSperrgrundSetzenCommand(ByVal man As Mandant, ByVal artikel As String,
                                                          ByVal auspraegungId As Integer, ByVal charge As String,
                                                          ByVal sperren As Boolean,
                                                          ByVal sperrgrund As Integer, ByVal sperrgrundBezeichnung As String,
                                                          ByVal massnahme As String, ByVal kommentar As String,
                                                          ByVal freigabeDatum As Date, ByVal mitPaletten As Boolean,
                                                          ByVal addtracking As Boolean) _
        As IGenericCommand
        Dim freigabeStatusBefore As abaEnum.abaFREIGABE_STATUS =
                ChargenFreigabeDataProvider.getChargenFreigabeStatus(man, artikel, auspraegungId, charge)
        Dim sbSql As New Text.StringBuilder()

        Dim bearbeiter As String = man.Benutzer.Name
        Dim sperrgrundExists As Boolean = ChargenFreigabeDataProvider.ChargeSperrgrundExists(man, artikel, auspraegungId,
                                                                                             charge, sperrgrund)

        If sperrgrundExists Then
            sbSql.AppendFormat("UPDATE {0}", "dalnoViaSperrgruende")
            ' Releasing only flips IstGesperrt and records when and by whom; Massnahme, Kommentar
            ' and Bezeichnung keep their values from the last block.
            If Not sperren Then
                sbSql.AppendFormat(" SET IstGesperrt = 0")
                sbSql.AppendFormat(", FreigabeDatum = {0}", DateTimeHelper.DateToAdo(freigabeDatum, True))
                sbSql.AppendFormat(", FreigabeBearbeiter = {0}", SqlStrings.ToSqlString(bearbeiter))
            Else
                sbSql.AppendFormat(" SET IstGesperrt = -1")
                sbSql.AppendFormat(", GesperrtDatum = {0}", DateTimeHelper.DateToAdo(freigabeDatum, True))
                sbSql.AppendFormat(", GesperrtBearbeiter = {0}", SqlStrings.ToSqlString(bearbeiter))
                sbSql.AppendFormat(", Massnahme = {0}", SqlStrings.ToSqlString(massnahme))
                sbSql.AppendFormat(", Kommentar = {0}", SqlStrings.ToSqlString(kommentar))
                ' Sperrgrund is set to the same value the WHERE clause matches on, so the key does
                ' not change.
                sbSql.AppendFormat(", Sperrgrund = {0}", sperrgrund)
                sbSql.AppendFormat(", Bezeichnung = {0}", SqlStrings.ToSqlString(sperrgrundBezeichnung))
            End If
            sbSql.AppendFormat(" FROM {0}", "dalnoViaSperrgruende")
            ' Of the parameters added below, the UPDATE text uses @Mandant, @Artikel,
            ' @AuspraegungID, @Charge and @Sperrgrund.
            sbSql.Append(" WHERE Mandant = @Mandant AND Artikelnummer = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge AND Sperrgrund = @Sperrgrund")
        Else
            ' The INSERT carries all values as literals; the column list and the VALUES list must
            ' keep the same order, including the IstGesperrt, date and user triple chosen by
            ' sperren.
            sbSql.AppendFormat("INSERT INTO {0}", "dalnoViaSperrgruende")
            sbSql.Append(" (Mandant, Artikelnummer, AuspraegungID, Charge, Sperrgrund")
            sbSql.Append(", Massnahme")
            sbSql.Append(", Kommentar")
            sbSql.Append(", Bezeichnung")
            sbSql.Append(", IstGesperrt")
            If Not sperren Then
                sbSql.Append(", FreigabeDatum")
                sbSql.Append(", FreigabeBearbeiter")
            Else
                sbSql.Append(", GesperrtDatum")
                sbSql.Append(", GesperrtBearbeiter")
            End If
            sbSql.Append(")")
            sbSql.Append(" VALUES (")
            sbSql.AppendFormat("{0}, {1}, {2}, {3}, {4}", man.Id, SqlStrings.ToSqlString(artikel), auspraegungId,
                               SqlStrings.ToSqlString(charge), sperrgrund)
            sbSql.AppendFormat(", {0}", SqlStrings.ToSqlString(massnahme))
            sbSql.AppendFormat(", {0}", SqlStrings.ToSqlString(kommentar))
            sbSql.AppendFormat(", {0}", SqlStrings.ToSqlString(sperrgrundBezeichnung))

            If Not sperren Then
                sbSql.AppendFormat(", {0}", 0)
                sbSql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(freigabeDatum, True))
                sbSql.AppendFormat(", {0}", SqlStrings.ToSqlString(bearbeiter))
            Else
                sbSql.AppendFormat(", {0}", -1)
                ' When blocking, freigabeDatum is written into GesperrtDatum, so the same date
                ' argument serves both directions.
                sbSql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(freigabeDatum, True))
                sbSql.AppendFormat(", {0}", SqlStrings.ToSqlString(bearbeiter))
            End If
            sbSql.Append(")")
        End If

        Dim result As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString(), True)
        result.AppendInParameter("Mandant", GetType(Short), man.Id)
        result.AppendInParameter("Artikel", GetType(String), artikel)
        result.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        result.AppendInParameter("Charge", GetType(String), charge)
        result.AppendInParameter("Sperrgrund", GetType(Integer), sperrgrund)
        result.AppendInParameter("Massnahme", GetType(String), massnahme)
        result.AppendInParameter("Kommentar", GetType(String), kommentar)

        ' The tracking entry follows the sperren flag: GESPERRT with the reason and its label, or
        ' FREIGEGEBEN with no reason.
        If addtracking Then
            If sperren Then
                result = AddChargenFreigabeStatusTrackingCommand(result, freigabeStatusBefore,
                                                                 abaEnum.abaFREIGABE_STATUS.GESPERRT, Now, Nothing, mitPaletten,
                                                                 sperrgrund, sperrgrundBezeichnung, man.Benutzer.Name)
            Else
                result = AddChargenFreigabeStatusTrackingCommand(result, freigabeStatusBefore,
                                                                 abaEnum.abaFREIGABE_STATUS.FREIGEGEBEN, Now, Nothing, mitPaletten,
                                                                 Nothing, Nothing, man.Benutzer.Name)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Sets or clears one special release in dalnoViaSonderfreigaben, updating the existing row or
    ''' inserting a new one. StatusDatum and StatusBearbeiter are stamped with the current time and
    ''' user on every path.
    ''' </summary>
    Friend Shared Function ChargenSonderfreigabeSetzenCommand(ByVal man As Mandant, ByVal artikel As String,
                                                              ByVal auspraegungId As Integer, ByVal charge As String,
                                                              ByVal aktiv As Boolean, ByVal sonderfreigabe As Integer,
                                                              ByVal sonderfreigabeBezeichnung As String, ByVal freigabeDatum As Date,
                                                              ByVal mitPaletten As Boolean, ByVal addtracking As Boolean) _
        As IGenericCommand
        Dim sbSql As New Text.StringBuilder()
        Dim bearbeiter As String = man.Benutzer.Name

        Dim freigabeStatusBefore As abaEnum.abaFREIGABE_STATUS =
                ChargenFreigabeDataProvider.getChargenFreigabeStatus(man, artikel, auspraegungId, charge)
        Dim sonderfreigabeExists As Boolean =
                ChargenFreigabeDataProvider.ChargeSonderfreigabeExists(man, artikel, auspraegungId, charge, sonderfreigabe)

        If sonderfreigabeExists Then
            sbSql.AppendFormat("UPDATE {0}", "dalnoViaSonderfreigaben")

            If aktiv Then
                sbSql.AppendFormat(" SET Aktiv = -1")
                sbSql.AppendFormat(", FreigabeDatum = {0}", DateTimeHelper.DateToAdo(freigabeDatum, True))
                sbSql.AppendFormat(", FreigabeBearbeiter = {0}", SqlStrings.ToSqlString(bearbeiter))
            Else
                ' Deactivating leaves FreigabeDatum and FreigabeBearbeiter untouched; only the
                ' Status columns record the change.
                sbSql.AppendFormat(" SET Aktiv = 0")
            End If
            sbSql.AppendFormat(", StatusDatum = {0}", DateTimeHelper.DateToAdo(Date.Now, True))
            sbSql.AppendFormat(", StatusBearbeiter = {0}", SqlStrings.ToSqlString(bearbeiter))

            sbSql.AppendFormat(" FROM {0}", "dalnoViaSonderfreigaben")
            sbSql.Append(
                " WHERE Mandant = @Mandant AND Artikelnummer = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge AND Sonderfreigabe = @Sonderfreigabe")
        Else
            sbSql.AppendFormat("INSERT INTO {0}", "dalnoViaSonderfreigaben")
            sbSql.Append(" (Mandant, Artikelnummer, AuspraegungID, Charge, Sonderfreigabe")
            sbSql.Append(", Bezeichnung")
            sbSql.Append(", Aktiv")
            sbSql.Append(", FreigabeDatum")
            sbSql.Append(", FreigabeBearbeiter")
            sbSql.Append(", StatusDatum")
            sbSql.Append(", StatusBearbeiter")
            sbSql.Append(")")
            sbSql.Append(" VALUES (")
            sbSql.AppendFormat("{0}, {1}, {2}, {3}, {4}", man.Id, SqlStrings.ToSqlString(artikel), auspraegungId,
                               SqlStrings.ToSqlString(charge), sonderfreigabe)
            sbSql.AppendFormat(", {0}", SqlStrings.ToSqlString(sonderfreigabeBezeichnung))

            If aktiv Then
                sbSql.AppendFormat(", {0}", -1)
                sbSql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(freigabeDatum, True))
                sbSql.AppendFormat(", {0}", SqlStrings.ToSqlString(bearbeiter))
            Else
                sbSql.AppendFormat(", {0}", 0)
                ' A new inactive row has no release yet, so its release date and user start as
                ' NULL.
                sbSql.Append(", NULL")
                sbSql.Append(", NULL")
            End If
            ' These two values fill StatusDatum and StatusBearbeiter, the last two columns of the
            ' list.
            sbSql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(Now, True))
            sbSql.AppendFormat(", {0}", SqlStrings.ToSqlString(bearbeiter))
            sbSql.Append(")")
        End If

        Dim result As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString(), True)
        result.AppendInParameter("Mandant", GetType(Short), man.Id)
        result.AppendInParameter("Artikel", GetType(String), artikel)
        result.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        result.AppendInParameter("Charge", GetType(String), charge)
        result.AppendInParameter("Sonderfreigabe", GetType(Integer), sonderfreigabe)

        If addtracking Then
            If aktiv Then
                ' An active special release is tracked as SONDERFREIGEGEBEN, with its number
                ' stored in Grund; deactivating it is tracked as FREIGEGEBEN.
                result = AddChargenFreigabeStatusTrackingCommand(result, freigabeStatusBefore,
                                                                 abaEnum.abaFREIGABE_STATUS.SONDERFREIGEGEBEN, Now, Nothing, mitPaletten,
                                                                 sonderfreigabe, sonderfreigabeBezeichnung, man.Benutzer.Name)
            Else
                result = AddChargenFreigabeStatusTrackingCommand(result, freigabeStatusBefore,
                                                                 abaEnum.abaFREIGABE_STATUS.FREIGEGEBEN, Now, Nothing, mitPaletten,
                                                                 Nothing, Nothing, man.Benutzer.Name)
            End If
        End If

        Return result
    End Function

    Private Shared Function AddChargenFreigabeStatusTrackingCommand(ByVal command As IGenericCommand,
                                                                    ByVal freigabestatus As abaEnum.abaFREIGABE_STATUS?,
                                                                    ByVal freigabestatusNeu As abaEnum.abaFREIGABE_STATUS?,
                                                                    ByVal statusDatum As DateTime?, ByVal comments As String,
                                                                    ByVal mitPaletten As Boolean?, ByVal grund As Integer?,
                                                                    ByVal grundBezeichnung As String,
                                                                    ByVal benutzer As String) As IGenericCommand
        ' The leading semicolon turns the appended INSERT into a second statement in the same
        ' command text, so both run when the command is executed. @Benutzer fills both
        ' StatusBenutzer and Benutzer.
        Dim dyn As String =
                ";insert into dalnoViaFreigabeStatusTracking(Mandant,Artikelnummer,AuspraegungId,Charge,FreigabeStatus,FreigabeStatusNeu,StatusDatum,StatusBenutzer,Kommentar,MitPaletten,Grund,GrundBezeichnung,Benutzer) " &
                " values (@Mandant,@Artikel,@AuspraegungID,@Charge,@FreigabeStatus,@FreigabeStatusNeu,@StatusDatum,@Benutzer,@Comments,@MitPaletten,@Grund,@GrundBezeichnung,@Benutzer)"
        command.CommandText += dyn
        Dim withPaletten As Int16 = 0
        ' mitPaletten is a nullable Boolean; the If treats Nothing as False, so the stored flag is
        ' -1 only for True and 0 for both False and Nothing.
        If mitPaletten Then
            withPaletten = -1
        End If
        command.AppendInParameter("FreigabeStatus", GetType(Int16), freigabestatus)
        command.AppendInParameter("FreigabeStatusNeu", GetType(Int16), freigabestatusNeu)
        command.AppendInParameter("StatusDatum", GetType(DateTime), statusDatum)
        command.AppendInParameter("Comments", GetType(String), comments)
        command.AppendInParameter("MitPaletten", GetType(Int16), withPaletten)
        ' Grund takes either a block-reason number or a special-release number, depending on the
        ' caller.
        command.AppendInParameter("Grund", GetType(Integer), grund)
        command.AppendInParameter("GrundBezeichnung", GetType(String), grundBezeichnung)
        command.AppendInParameter("Benutzer", GetType(String), benutzer)
        Return command
    End Function
End Class
