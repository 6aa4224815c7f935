' Builds the SQL text and commands for the release state of one serial number, always keyed by
' client (Mandant), article number, variant id (AuspraegungID) and serial number.
' SeriennummernBaseClause produces that four-part condition, and many selects and UPDATE commands
' here splice its text in, so a change to it reaches all of them. The selects list a serial's
' active blocking reasons or special releases and the pallets that carry the serial: all of them,
' those in a given pallet status, or those sharing a reason or special release. The commands set
' the USER_ release columns on abaSeriennummern and write reason and special-release rows.
' SeriennummerAbaFreigabestatusSetzenCommand then recomputes abaFreigabeStatus from the row's
' stored flag.
Option Strict Off
Option Explicit On

Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration.abaEnum


Partial Public Class SeriennummernFreigabeSql

#Region "Sql-Statements"
#Region "Basisklauseln"
    ''' <summary>
    ''' Erzeugt die Basis-WHERE-Klausel für Seriennummerntabellen
    ''' </summary>
    Friend Shared Function SeriennummernBaseClause(ByVal man As Mandant, _
               ByVal artikel As String, ByVal auspraegungId As Integer, _
               ByVal seriennummer As String) As String

        Dim sqlknz As New StringBuilder

        ' The fragment has no leading WHERE or AND, so callers prefix it themselves, either after
        ' "WHERE" or as the first condition before further "AND" terms.
        sqlknz.Append("Mandant = @Mandant ")
        sqlknz.Append("AND Artikelnummer = @Artikelnummer ")
        sqlknz.Append("AND AuspraegungID = @AuspraegungID ")
        sqlknz.Append("AND Seriennummer = @Seriennummer")

        ' The four values are attached to a command built on the client's main device only to
        ' obtain its DynamicSql text; the command itself is dropped after that.
        Dim cmd As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sqlknz.ToString)
        ' Mandant is passed as Short and AuspraegungID as Integer; the same types are used
        ' wherever these names are attached again below.
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        cmd.AppendInParameter("Seriennummer", GetType(String), seriennummer)

        ' Callers embed what DynamicSql returns, not sqlknz, so that property decides how the four
        ' values appear in every statement built on this clause.
        Return cmd.DynamicSql
    End Function

#End Region
#Region "Sperrgründe"
    ''' <summary>
    ''' Erzeugt den Select für die Sperrgründe der Seriennummer
    ''' </summary>
    Friend Shared Function SeriennummernSperrgruendeSelect(ByVal man As Mandant, _
            ByVal artikel As String, ByVal auspraegungId As Integer, _
            ByVal seriennummer As String) As String

        'Sperrgründe
        Dim sqlknz As New StringBuilder
        ' Reuses the four-key fragment, so only rows of this one serial are read.
        sqlknz.Append(SeriennummernBaseClause(man, artikel, auspraegungId, seriennummer))
        ' Only reasons still in force: the commands below write -1 (CInt(True)) when blocked and 0
        ' when released, so "<> 0" keeps the blocked ones and drops released rows.
        sqlknz.Append(" AND (IstGesperrt <> 0)")

        Dim sql As New System.Text.StringBuilder

        ' The table name goes in through a format slot; the result is a complete SELECT of the
        ' Sperrgrund column only.
        sql.AppendFormat("SELECT Sperrgrund FROM {0} WHERE {1}", _
            "abaSeriennummernSperrgruende", sqlknz.ToString)
        Return sql.ToString
    End Function


    ''' <summary>
    ''' Erzeugt die Where-Klausel, um festzustellen, ob eine Seriennummer einen
    ''' bestimmten Sperrgrund hat
    ''' </summary>
    Friend Shared Function SeriennummerSperrgrundExistsClause(ByVal man As Mandant, _
             ByVal artikel As String, ByVal auspraegungId As Integer, _
             ByVal seriennummer As String, ByVal sperrgrund As Integer) As String
        Dim sb As New StringBuilder
        sb.Append(SeriennummernBaseClause(man, artikel, auspraegungId, seriennummer))
        ' No IstGesperrt filter here, so a reason row matches whether it is currently blocked or
        ' already released; e.g. Sperrgrund 3 released earlier still matches when sperrgrund is 3.
        sb.AppendFormat(" AND Sperrgrund = {0}", sperrgrund)
        Return sb.ToString
    End Function
#End Region

#Region "Sonderfreigaben"
    ''' <summary>
    ''' Erzeugt den Select für die Sonderfreigaben der Seriennummer
    ''' </summary>
    Friend Shared Function SeriennummernSonderfreigabenSelect(ByVal man As Mandant, _
          ByVal artikel As String, ByVal auspraegungId As Integer, _
          ByVal seriennummer As String) As String

        'Sonderfreigaben
        Dim sqlknz As New StringBuilder
        sqlknz.Append(SeriennummernBaseClause(man, artikel, auspraegungId, seriennummer))
        ' As with blocking reasons, Aktiv is written as -1 or 0 below, so only active special
        ' releases are selected.
        sqlknz.Append(" AND (Aktiv <> 0)")

        Dim sql As New StringBuilder
        sql.AppendFormat("SELECT Sonderfreigabe FROM {0} WHERE {1}", _
            "abaSeriennummernSonderfreigaben", sqlknz.ToString)
        Return sql.ToString
    End Function


    ''' <summary>
    ''' Erzeugt die Where-Klausel, um festzustellen, ob eine Seriennummer eine
    ''' bestimmte Sonderfreigabe hat
    ''' </summary>
    Friend Shared Function SeriennummerSonderfreigabeExistsClause(ByVal man As Mandant, _
             ByVal artikel As String, ByVal auspraegungId As Integer, _
             ByVal seriennummer As String, ByVal sonderfreigabe As Integer) As String
        Dim sb As New StringBuilder
        sb.Append(SeriennummernBaseClause(man, artikel, auspraegungId, seriennummer))
        ' No Aktiv filter, so deactivated special releases still count as present.
        sb.AppendFormat(" AND Sonderfreigabe = {0}", sonderfreigabe)
        Return sb.ToString
    End Function
#End Region

#Region "über Paletten"
    ''' <summary>
    ''' Erzeugt den SELECT für die Paletten der Seriennummer je nach Freigabestatus
    ''' (true = SN gesperrt/freigegeben!)
    ''' </summary>
    Friend Shared Function SeriennummerGetPalettenSelect(ByVal man As Mandant, _
         ByVal artikel As String, ByVal auspraegungId As Integer, _
         ByVal seriennummer As String) As String

        ' Without a status filter the FreigabeStatus value does not affect which pallets are
        ' selected, since that condition is added only when mitStatus is True.
        Return SeriennummerPalettenSelectIntern( _
          man, artikel, auspraegungId, seriennummer, False, _
          False, abaFREIGABE_STATUS.NichtGepreuft).ToString

    End Function
    ''' <summary>
    ''' Erzeugt den SELECT für die Paletten der Seriennummer je nach Freigabestatus
    ''' (Count = Anzahl der zugehörigen Paletten; gesperrt/freigegeben/ungeprüft)
    ''' </summary>
    Friend Shared Function SeriennummerCountPalettenSelect(ByVal man As Mandant, _
ByVal artikel As String, ByVal auspraegungId As Integer, _
ByVal seriennummer As String) As String

        ' Same as the list variant but with count set, so the statement returns a single Anz value
        ' instead of pallet keys.
        Return SeriennummerPalettenSelectIntern( _
          man, artikel, auspraegungId, seriennummer, True, _
          False, abaFREIGABE_STATUS.NichtGepreuft).ToString

    End Function

    ''' <summary>
    ''' Erzeugt den SELECT für die Paletten der Seriennummer je nach Freigabestatus
    ''' (true = SN gesperrt/freigegeben!)
    ''' </summary>
    Friend Shared Function SeriennummerGetPalettenSelect(ByVal man As Mandant, _
         ByVal artikel As String, ByVal auspraegungId As Integer, _
         ByVal seriennummer As String, _
         ByVal freigabeStatus As abaFREIGABE_STATUS) As String

        ' mitStatus set adds the FreigabeStatus condition, so only pallets in the given state are
        ' listed.
        Return SeriennummerPalettenSelectIntern( _
          man, artikel, auspraegungId, seriennummer, False, _
          True, freigabeStatus).ToString

    End Function
    ''' <summary>
    ''' Erzeugt den SELECT für die Paletten der Seriennummer je nach Freigabestatus
    ''' (Count = Anzahl der zugehörigen Paletten; gesperrt/freigegeben/ungeprüft)
    ''' </summary>
    Friend Shared Function SeriennummerCountPalettenSelect(ByVal man As Mandant, _
ByVal artikel As String, ByVal auspraegungId As Integer, _
ByVal seriennummer As String, _
ByVal freigabeStatus As abaFREIGABE_STATUS) As String

        ' Counting variant with the status filter; e.g. freigabeStatus Gesperrt gives the number
        ' of blocked pallets that carry the serial.
        Return SeriennummerPalettenSelectIntern( _
          man, artikel, auspraegungId, seriennummer, True, _
          True, freigabeStatus).ToString

    End Function

    ''' <summary>
    ''' The pallets holding the serial number on a position (Versandeinheit, Belegjahr), or their
    ''' number (Anz) when count is set; with mitStatus only those whose FreigabeStatus is
    ''' freigabeStatus. The values are filled in as in SeriennummernBaseClause.
    ''' </summary>
    Private Shared Function SeriennummerPalettenSelectIntern(ByVal man As Mandant, _
         ByVal artikel As String, ByVal auspraegungId As Integer, _
         ByVal seriennummer As String, ByVal count As Boolean, _
         ByVal mitStatus As Boolean, ByVal freigabeStatus As abaFREIGABE_STATUS) As StringBuilder

        ' Count mode returns one row with column Anz; list mode returns the pallet key pair
        ' Versandeinheit, Belegjahr.
        Dim sql As New StringBuilder(If(count, "SELECT COUNT(*) AS Anz", "SELECT abaPaletten.Versandeinheit, abaPaletten.Belegjahr"))
        ' WITH(ReadUncommitted) is the SQL Server hint that reads without waiting for locks and
        ' may see rows other transactions have not committed yet; every table in these pallet
        ' queries uses it.
        sql.Append(" FROM abaPaletten WITH(ReadUncommitted) WHERE abaPaletten.Mandant = @Mandant AND EXISTS(")
        ' EXISTS tests for at least one matching position instead of joining, so a pallet is
        ' returned or counted once even if the serial sits on several of its positions; e.g. two
        ' positions of one pallet with the serial still give Anz = 1.
        sql.Append(" SELECT 1 FROM abaPalettenPos WITH(ReadUncommitted) INNER JOIN abaPalettenPosSerienNr WITH(ReadUncommitted)")
        ' Serial-number rows belong to a position through Mandant, Versandeinheit, Belegjahr and
        ' StID together; leaving one out would match serials of other positions.
        sql.Append(" ON abaPalettenPosSerienNr.Mandant = abaPalettenPos.Mandant AND abaPalettenPosSerienNr.Versandeinheit = abaPalettenPos.Versandeinheit")
        sql.Append(" AND abaPalettenPosSerienNr.Belegjahr = abaPalettenPos.Belegjahr AND abaPalettenPosSerienNr.StID = abaPalettenPos.StID")
        ' Correlates the subquery with the outer pallet by client, Versandeinheit and Belegjahr.
        sql.Append(" WHERE abaPalettenPos.Mandant = abaPaletten.Mandant AND abaPalettenPos.Versandeinheit = abaPaletten.Versandeinheit")
        sql.Append(" AND abaPalettenPos.Belegjahr = abaPaletten.Belegjahr AND abaPalettenPos.Artikelnummer = @Artikelnummer")
        sql.Append(" AND abaPalettenPos.AuspraegungID = @AuspraegungID AND abaPalettenPosSerienNr.Seriennummer = @Seriennummer)")
        ' Appended only when mitStatus is set; the FreigabeStatus parameter below is attached
        ' either way.
        If mitStatus Then sql.Append(" AND abaPaletten.FreigabeStatus = @FreigabeStatus")

        ' As in SeriennummernBaseClause, the command serves to fill in the values; its DynamicSql
        ' is wrapped in a new StringBuilder and the public wrappers take ToString.
        Dim cmd As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sql.ToString)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        cmd.AppendInParameter("Seriennummer", GetType(String), seriennummer)
        cmd.AppendInParameter("FreigabeStatus", GetType(Short), CShort(freigabeStatus))
        Return New StringBuilder(cmd.DynamicSql)
    End Function

    ''' <summary>
    ''' Erzeugt den SELECT für die Paletten der Seriennummer mit genau diesem
    ''' Sperrgrund
    ''' </summary>
    Friend Shared Function SeriennummerGetPalettenMitSperrgrundSelect( _
        ByVal man As Mandant, ByVal artikel As String, _
        ByVal auspraegungId As Integer, ByVal seriennummer As String, _
        ByVal sperrgrund As Integer) As String

        Dim sql As New StringBuilder
        ' DISTINCT collapses repeats of the same pallet key that the joins yield when several
        ' matching rows exist for one pallet.
        sql.Append("SELECT DISTINCT abaPalettenSperrgruende.Versandeinheit")
        sql.Append(", abaPalettenSperrgruende.Belegjahr")

        sql.Append(" FROM abaPalettenSperrgruende WITH(ReadUncommitted)")
        ' Joining on Mandant and Sperrgrund ties each pallet reason to the serial's reason with
        ' the same code; the serial key itself is restricted in the WHERE below.
        sql.Append(" INNER JOIN abaSeriennummernSperrgruende WITH(ReadUncommitted)")
        sql.Append(" 	ON abaSeriennummernSperrgruende.Mandant = abaPalettenSperrgruende.Mandant")
        sql.Append(" 	AND abaSeriennummernSperrgruende.Sperrgrund = abaPalettenSperrgruende.Sperrgrund ")

        ' The pallet table is joined so the EXISTS check below can correlate with the pallet row.
        sql.Append(" INNER JOIN abaPaletten WITH(ReadUncommitted)")
        sql.Append(" 	ON abaPaletten.Mandant = abaPalettenSperrgruende.Mandant")
        sql.Append(" 	AND abaPaletten.Versandeinheit = abaPalettenSperrgruende.Versandeinheit")
        sql.Append(" 	AND abaPaletten.Belegjahr = abaPalettenSperrgruende.Belegjahr")

        ' Unlike SeriennummerPalettenSelectIntern, the values are written straight into the text,
        ' strings via SqlStrings.ToSqlString, so the returned string carries no parameters.
        sql.AppendFormat(" WHERE abaSeriennummernSperrgruende.Mandant = {0}", man.Id)
        sql.AppendFormat(" 	AND abaSeriennummernSperrgruende.Artikelnummer = {0}", SqlStrings.ToSqlString(artikel))
        sql.AppendFormat(" 	AND abaSeriennummernSperrgruende.AuspraegungID = {0}", auspraegungId)
        sql.AppendFormat(" 	AND abaSeriennummernSperrgruende.Seriennummer = {0}", SqlStrings.ToSqlString(seriennummer))
        sql.AppendFormat(" 	AND abaSeriennummernSperrgruende.Sperrgrund = {0}", sperrgrund)

        ' Both sides must still be blocked: a reason released on the serial or on the pallet drops
        ' that pallet from the result.
        sql.Append(" AND abaSeriennummernSperrgruende.IstGesperrt <> 0")
        sql.Append(" AND abaPalettenSperrgruende.IstGesperrt <> 0")

        'Es muss zusätzlich geprüft werden, ob Posten mit der SN vorhanden sind.
        'Davon ausgehen, daß jede SN nur auf einer PNr pro Palette vorhanden ist und
        'genau _einmal_ je Palette erfasst wurde.
        sql.Append(" AND EXISTS(")
        ' The subquery compares with the reason row's article, variant and serial, which equal the
        ' arguments through the WHERE above; it keeps only pallets that really hold the serial,
        ' not every pallet that merely has the same reason.
        sql.Append(" 	SELECT 1 FROM abaPalettenPos WITH(ReadUncommitted)")
        sql.Append(" 	INNER JOIN abaPalettenPosSerienNr WITH(ReadUncommitted)")
        sql.Append(" 		ON abaPalettenPosSerienNr.Mandant = abaPalettenPos.Mandant")
        sql.Append(" 		AND abaPalettenPosSerienNr.Versandeinheit = abaPalettenPos.Versandeinheit")
        sql.Append(" 		AND abaPalettenPosSerienNr.Belegjahr = abaPalettenPos.Belegjahr")
        sql.Append(" 		AND abaPalettenPosSerienNr.StID = abaPalettenPos.StID")
        sql.Append("             WHERE(abaPalettenPos.Mandant = abaPaletten.Mandant)")
        sql.Append(" 	AND abaPalettenPos.Versandeinheit = abaPaletten.Versandeinheit")
        sql.Append(" 	AND abaPalettenPos.Belegjahr = abaPaletten.Belegjahr")
        sql.Append(" 	AND abaPalettenPos.Artikelnummer = abaSeriennummernSperrgruende.Artikelnummer")
        sql.Append(" 	AND abaPalettenPos.AuspraegungID = abaSeriennummernSperrgruende.AuspraegungID")
        sql.Append(" 	AND abaPalettenPosSerienNr.Seriennummer = abaSeriennummernSperrgruende.seriennummer")
        sql.Append(" )")

        Return sql.ToString

    End Function
    ''' <summary>
    ''' Erzeugt den SELECT für die Paletten der Seriennummer mit genau dieser
    ''' Sonderfreigabe
    ''' </summary>
    Friend Shared Function SeriennummerGetPalettenMitSonderfreigabeSelect( _
        ByVal man As Mandant, ByVal artikel As String, _
        ByVal auspraegungId As Integer, ByVal seriennummer As String, _
        ByVal sonderfreigabe As Integer) As String

        Dim sql As New StringBuilder
        ' Mirrors SeriennummerGetPalettenMitSperrgrundSelect with the special-release tables and
        ' the Aktiv flag in place of IstGesperrt.
        sql.Append("SELECT DISTINCT abaPalettenSonderfreigaben.Versandeinheit")
        sql.Append(", abaPalettenSonderfreigaben.Belegjahr")

        sql.Append(" FROM abaPalettenSonderfreigaben WITH(ReadUncommitted)")
        sql.Append(" INNER JOIN abaSeriennummernSonderfreigaben WITH(ReadUncommitted)")
        sql.Append(" 	ON abaSeriennummernSonderfreigaben.Mandant = abaPalettenSonderfreigaben.Mandant")
        sql.Append(" 	AND abaSeriennummernSonderfreigaben.Sonderfreigabe = abaPalettenSonderfreigaben.Sonderfreigabe ")

        sql.Append(" INNER JOIN abaPaletten WITH(ReadUncommitted)")
        sql.Append(" 	ON abaPaletten.Mandant = abaPalettenSonderfreigaben.Mandant")
        sql.Append(" 	AND abaPaletten.Versandeinheit = abaPalettenSonderfreigaben.Versandeinheit")
        sql.Append(" 	AND abaPaletten.Belegjahr = abaPalettenSonderfreigaben.Belegjahr")

        sql.AppendFormat(" WHERE abaSeriennummernSonderfreigaben.Mandant = {0}", man.Id)
        sql.AppendFormat(" 	AND abaSeriennummernSonderfreigaben.Artikelnummer = {0}", SqlStrings.ToSqlString(artikel))
        sql.AppendFormat(" 	AND abaSeriennummernSonderfreigaben.AuspraegungID = {0}", auspraegungId)
        sql.AppendFormat(" 	AND abaSeriennummernSonderfreigaben.Seriennummer = {0}", SqlStrings.ToSqlString(seriennummer))
        sql.AppendFormat(" 	AND abaSeriennummernSonderfreigaben.Sonderfreigabe = {0}", sonderfreigabe)
        ' Both the serial's and the pallet's special release must be active.
        sql.Append(" AND abaSeriennummernSonderfreigaben.Aktiv <> 0")
        sql.Append(" AND abaPalettenSonderfreigaben.Aktiv <> 0")

        'Es muss zusätzlich geprüft werden, ob Posten mit der SN vorhanden sind.
        'Davon ausgehen, daß jede SN nur auf einer PNr pro Palette vorhanden ist und
        'genau _einmal_ je Palette erfasst wurde.
        sql.Append(" AND EXISTS(")
        ' Same presence check as in the blocking-reason query: the pallet must carry the serial on
        ' a position of the same article and variant.
        sql.Append(" 	SELECT 1 FROM abaPalettenPos WITH(ReadUncommitted)")
        sql.Append(" 	INNER JOIN abaPalettenPosSerienNr WITH(ReadUncommitted)")
        sql.Append(" 		ON abaPalettenPosSerienNr.Mandant = abaPalettenPos.Mandant")
        sql.Append(" 		AND abaPalettenPosSerienNr.Versandeinheit = abaPalettenPos.Versandeinheit")
        sql.Append(" 		AND abaPalettenPosSerienNr.Belegjahr = abaPalettenPos.Belegjahr")
        sql.Append(" 		AND abaPalettenPosSerienNr.StID = abaPalettenPos.StID")
        sql.Append("             WHERE(abaPalettenPos.Mandant = abaPaletten.Mandant)")
        sql.Append(" 	AND abaPalettenPos.Versandeinheit = abaPaletten.Versandeinheit")
        sql.Append(" 	AND abaPalettenPos.Belegjahr = abaPaletten.Belegjahr")
        sql.Append(" 	AND abaPalettenPos.Artikelnummer = abaSeriennummernSonderfreigaben.Artikelnummer")
        sql.Append(" 	AND abaPalettenPos.AuspraegungID = abaSeriennummernSonderfreigaben.AuspraegungID")
        sql.Append(" 	AND abaPalettenPosSerienNr.Seriennummer = abaSeriennummernSonderfreigaben.seriennummer")
        sql.Append(" )")

        Return sql.ToString

    End Function
#End Region
#End Region

#Region "Commands"
#Region "Freigabe Seriennummer"
    ''' <summary>
    ''' Erzeugt den COMMAND, um den abaFreigabestatus einer Seriennummer
    ''' zu setzen
    ''' </summary>
    Friend Shared Function SeriennummerFreigabestatusSetzenCommand _
        (ByVal man As Mandant, ByVal artikel As String, _
        ByVal auspraegungId As Integer, ByVal seriennummer As String, _
        ByVal sperrgrund As Integer, ByVal freigabeDatum As Date, _
        ByVal freigabeStatus As abaFREIGABE_STATUS) As IGenericCommand

        ' Dispatches on the requested state; sperrgrund is used only for Gesperrt and
        ' freigabeDatum only for the release branch.
        Select Case freigabeStatus
            Case abaFREIGABE_STATUS.Gesperrt
                'Sperren
                Return SeriennummerSperrenCommand(man, artikel, auspraegungId, seriennummer, _
                    sperrgrund)
            ' A special release is stored on the serial the same way as a normal release.
            Case abaFREIGABE_STATUS.Freigegeben, abaFREIGABE_STATUS.Sonderfreigabe
                'Freigeben
                Return SeriennummerFreigebenCommand(man, artikel, auspraegungId, seriennummer, _
                                        freigabeDatum)
            ' Any other value, NichtGepreuft included, resets the serial to unchecked.
            Case Else
                'Zurücksetzen
                Return SeriennummerUngeprueftCommand(man, artikel, auspraegungId, seriennummer)
        End Select
    End Function

    ''' <summary>
    ''' Erzeugt den Command zum Freigeben einer Seriennummer
    ''' </summary>
    Friend Shared Function SeriennummerFreigebenCommand(ByVal man As Mandant, _
        ByVal artikel As String, ByVal auspraegungId As Integer, _
        ByVal seriennummer As String, ByVal freigabeDatum As Date) As IGenericCommand

        Dim sql As New StringBuilder
        ' The release flag is written as CInt(True), that is -1; together with 0 from
        ' SeriennummerSperrenCommand and NULL from SeriennummerUngeprueftCommand these are the
        ' three states the flag takes here.
        sql.AppendFormat("UPDATE {0}", "abaSeriennummern")
        'Begin HS2007R2-1894 ------------------------------------------------
        'Bugfix 1818!
        'Ursprünglich wurde hier ein Identifier ohne @ verwendet. Das führt zum Abbruchf der Transaktion
        sql.AppendFormat(" SET {0} = {1}", "USER_IstFreigegeben", CInt(True))
        ' The date goes in as a literal from DateTimeHelper.DateToAdo, and the releasing user is
        ' the current user's name from the client object, not an argument.
        sql.AppendFormat(", {0} = {1}", "USER_Freigabedatum", DateTimeHelper.DateToAdo(freigabeDatum, True))
        sql.AppendFormat(", {0} = {1}", "USER_FreigegebenVon", SqlStrings.ToSqlString(man.Benutzer.Name))
        'Ende HS2007R2-1894 ------------------------------------------------
        sql.AppendFormat(" FROM {0}", "abaSeriennummern")
        ' USER_Sperrgrund is not touched, so a reason set by an earlier block stays in the row
        ' after release.
        sql.AppendFormat(" WHERE {0}", SeriennummernBaseClause(man, artikel, auspraegungId, seriennummer))

        ' No parameters are attached here; the statement is complete text whose key values come
        ' from the fragment SeriennummernBaseClause returned.
        Dim cmd As IGenericCommand = DirectCast(man.MainDevice, GenericDevice). _
            GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        Return cmd
    End Function

    ''' <summary>
    ''' Erzeugt den Command zum Sperren einer Seriennummer
    ''' </summary>
    Friend Shared Function SeriennummerSperrenCommand(ByVal man As Mandant, _
        ByVal artikel As String, ByVal auspraegungId As Integer, _
        ByVal seriennummer As String, ByVal sperrgrund As Integer) As IGenericCommand

        Dim sql As New StringBuilder
        ' Blocking writes 0 into USER_IstFreigegeben and clears the release date and user, so a
        ' blocked serial keeps no stamp of an earlier release.
        sql.AppendFormat("UPDATE {0}", "abaSeriennummern")
        'Begin HS2007R2-1894 ------------------------------------------------
        'Bugfix 1818!
        'Ursprünglich wurde hier ein Identifier ohne @ verwendet. Das führt zum Abbruch der Transaktion
        sql.AppendFormat(" SET {0} = {1}", "USER_IstFreigegeben", CInt(False))
        sql.AppendFormat(", {0} = {1}", "USER_Freigabedatum", "NULL")
        sql.AppendFormat(", {0} = {1}", "USER_FreigegebenVon", "NULL")
        ' The reason is written as a bare integer literal.
        sql.AppendFormat(", {0} = {1}", "USER_Sperrgrund", sperrgrund)
        'Ende HS2007R2-1894 ------------------------------------------------
        sql.AppendFormat(" FROM {0}", "abaSeriennummern")
        sql.AppendFormat(" WHERE {0}", SeriennummernBaseClause(man, artikel, auspraegungId, seriennummer))

        Dim cmd As IGenericCommand = DirectCast(man.MainDevice, GenericDevice). _
            GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        Return cmd
    End Function

    ''' <summary>
    ''' Erzeugt den Command zum Zurücksetzen des Status einer Seriennummer
    ''' </summary>
    Friend Shared Function SeriennummerUngeprueftCommand(ByVal man As Mandant, _
       ByVal artikel As String, ByVal auspraegungId As Integer, _
       ByVal seriennummer As String) As IGenericCommand

        Dim sql As New StringBuilder
        ' All three release columns become NULL, the unchecked state; USER_Sperrgrund keeps its
        ' last value.
        sql.AppendFormat("UPDATE {0}", "abaSeriennummern")
        'Begin HS2007R2-1894 ------------------------------------------------
        'Bugfix 1818!
        'Ursprünglich wurde hier ein Identifier ohne @ verwendet. Das führt zum Abbruchf der Transaktion
        sql.AppendFormat(" SET {0} = {1}", "USER_IstFreigegeben", "NULL")
        sql.AppendFormat(", {0} = {1}", "USER_Freigabedatum", "NULL")
        sql.AppendFormat(", {0} = {1}", "USER_FreigegebenVon", "NULL")
        'Ende HS2007R2-1894 ------------------------------------------------
        sql.AppendFormat(" FROM {0}", "abaSeriennummern")
        sql.AppendFormat(" WHERE {0}", SeriennummernBaseClause(man, artikel, auspraegungId, seriennummer))

        Dim cmd As IGenericCommand = DirectCast(man.MainDevice, GenericDevice). _
            GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        Return cmd
    End Function

#End Region

#Region "Sperrgründe"
    ''' <summary>
    ''' Erzeugt den INSERT bzw. UPDATE für den Sperrgrund einer 
    ''' Seriennummer
    ''' </summary>
    Friend Shared Function SeriennummernSperrgrundSetzenCommand(ByVal man As Mandant, _
        ByVal artikel As String, ByVal auspraegungId As Integer, _
ByVal seriennummer As String, ByVal sperren As Boolean, _
ByVal sperrgrund As Integer, ByVal sperrgrundBezeichnung As String, _
        ByVal massnahme As String, ByVal kommentar As String, _
        ByVal freigabeDatum As Date) As IGenericCommand

        ' Builds either an UPDATE or an INSERT of one reason row, chosen by whether a row for this
        ' key and Sperrgrund already exists.
        Dim sql As New StringBuilder
        Dim bearbeiter As String = man.Benutzer.Name
        ' The existence check hits the database while the command is built, so the chosen
        ' statement reflects the table at that moment, not at execution.
        Dim exists As Boolean = SeriennummernFreigabeDataProvider.SeriennummerSperrgrundExists( _
           man, artikel, auspraegungId, seriennummer, sperrgrund)
        If exists Then
            sql.AppendFormat("UPDATE {0}", "abaSeriennummernSperrgruende")
            ' Releasing only sets IstGesperrt to 0 and stamps release date and user; block date,
            ' block user, measure, comment and label stay as they were.
            If Not sperren Then
                sql.AppendFormat(" SET IstGesperrt = 0")
                sql.Append(", FreigabeDatum = @Datum")
                sql.AppendFormat(", FreigabeBearbeiter = @Bearbeiter")
            Else
                ' Blocking again sets -1, clears the previous release stamp and overwrites all
                ' block details, so a re-blocked reason shows only its newest data.
                sql.AppendFormat(" SET IstGesperrt = -1")
                sql.Append(", FreigabeDatum = NULL")
                sql.Append(", FreigabeBearbeiter = NULL")
                sql.Append(", GesperrtDatum = @Datum")
                sql.Append(", GesperrtBearbeiter = @Bearbeiter")
                sql.Append(", Massnahme = @Massnahme")
                sql.Append(", Kommentar = @Kommentar")
                sql.Append(", Sperrgrund = @Sperrgrund")
                sql.Append(", Bezeichnung = @Bezeichnung")
            End If
            ' The WHERE combines the four-key fragment with the Sperrgrund parameter, so only this
            ' one reason row is changed.
            sql.AppendFormat(" FROM {0}", "abaSeriennummernSperrgruende")
            sql.AppendFormat(" WHERE {0}", SeriennummernBaseClause(man, artikel, auspraegungId, seriennummer))
            sql.Append(" AND Sperrgrund = @Sperrgrund")
        Else
            sql.AppendFormat("INSERT INTO {0}", "abaSeriennummernSperrgruende")
            sql.Append(" (Mandant, Artikelnummer, AuspraegungID, Seriennummer, Sperrgrund")
            sql.Append(", Massnahme")
            sql.Append(", Kommentar")
            sql.Append(", Bezeichnung")
            ' IstGesperrt gets a literal below: CInt(False) is 0 and CInt(True) is -1, the same
            ' values the UPDATE branch writes.
            sql.Append(", IstGesperrt")
            ' The single @Datum and @Bearbeiter values go into the release columns when releasing
            ' and into the block columns when blocking, so freigabeDatum serves as the block date
            ' too.
            If Not sperren Then
                sql.Append(", FreigabeDatum")
                sql.Append(", FreigabeBearbeiter")
            Else
                sql.Append(", GesperrtDatum")
                sql.Append(", GesperrtBearbeiter")
            End If
            sql.Append(")")
            sql.Append(" VALUES (")
            sql.Append("@Mandant, @Artikelnummer, @AuspraegungID, @Seriennummer, @Sperrgrund")
            sql.Append(", @Massnahme")
            sql.Append(", @Kommentar")
            sql.Append(", @Bezeichnung")
            If Not sperren Then
                sql.AppendFormat(", {0}", CInt(False))
                sql.Append(", @Datum")
                sql.Append(", @Bearbeiter")
            Else
                sql.AppendFormat(", {0}", CInt(True))
                sql.Append(", @Datum")
                sql.Append(", @Bearbeiter")
            End If
            sql.Append(")")
        End If

        Dim cmd As IGenericCommand = DirectCast(man.MainDevice, GenericDevice). _
            GenericConnection.CreateSqlStringCommand(sql.ToString, True)

        ' All ten parameters are attached on every path; which of them the text uses depends on
        ' the branch, e.g. the releasing UPDATE uses @Datum, @Bearbeiter and @Sperrgrund.
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        cmd.AppendInParameter("Seriennummer", GetType(String), seriennummer)
        cmd.AppendInParameter("Sperrgrund", GetType(Integer), sperrgrund)
        cmd.AppendInParameter("Massnahme", GetType(String), massnahme)
        cmd.AppendInParameter("Kommentar", GetType(String), kommentar)
        cmd.AppendInParameter("Bezeichnung", GetType(String), sperrgrundBezeichnung)
        cmd.AppendInParameter("Datum", GetType(Date), freigabeDatum)
        ' Bearbeiter is the current user's name, read once at the top.
        cmd.AppendInParameter("Bearbeiter", GetType(String), bearbeiter)

        Return cmd
    End Function


#End Region

#Region "Sonderfreigaben"
    ''' <summary>
    ''' Erzeugt den INSERT bzw. UPDATE für die Sonderfreigabe einer 
    ''' Seriennummer
    ''' </summary>
    Friend Shared Function SeriennummernSonderfreigabeSetzenCommand(ByVal man As Mandant, _
        ByVal artikel As String, ByVal auspraegungId As Integer, _
        ByVal seriennummer As String, _
        ByVal aktiv As Boolean, ByVal sonderfreigabe As Integer, _
        ByVal sonderfreigabeBezeichnung As String, ByVal freigabeDatum As Date) As IGenericCommand

        ' Same UPDATE-or-INSERT choice as for blocking reasons, but values are written into the
        ' text as literals; in the text built here the only parameter reference is @Sonderfreigabe
        ' in the UPDATE's WHERE.
        Dim sql As New StringBuilder
        Dim bearbeiter As String = man.Benutzer.Name
        Dim exists As Boolean = SeriennummernFreigabeDataProvider.SeriennummerSonderfreigabeExists( _
            man, artikel, auspraegungId, seriennummer, sonderfreigabe)
        If exists Then
            sql.AppendFormat("UPDATE {0}", "abaSeriennummernSonderfreigaben")
            ' Activating stamps the release date and user; deactivating clears both.
            If aktiv Then
                sql.AppendFormat(" SET Aktiv = -1")
                sql.AppendFormat(", FreigabeDatum = {0}", DateTimeHelper.DateToAdo(freigabeDatum, True))
                sql.AppendFormat(", FreigabeBearbeiter = {0}", SqlStrings.ToSqlString(bearbeiter))
            Else
                sql.AppendFormat(" SET Aktiv = 0")
                sql.Append(", FreigabeDatum = NULL")
                sql.Append(", FreigabeBearbeiter = NULL")
            End If
            ' StatusDatum and StatusBearbeiter are stamped with the current time and user on every
            ' change, active or not, and on insert as well.
            sql.AppendFormat(", StatusDatum = {0}", DateTimeHelper.DateToAdo(DateTime.Now, True))
            sql.AppendFormat(", StatusBearbeiter = {0}", SqlStrings.ToSqlString(bearbeiter))
            sql.AppendFormat(" FROM {0}", "abaSeriennummernSonderfreigaben")
            sql.AppendFormat(" WHERE {0}", SeriennummernBaseClause(man, artikel, auspraegungId, seriennummer))
            sql.Append(" AND Sonderfreigabe = @Sonderfreigabe")
        Else
            sql.AppendFormat("INSERT INTO {0}", "abaSeriennummernSonderfreigaben")
            sql.Append(" (Mandant, Artikelnummer, AuspraegungID, Seriennummer, Sonderfreigabe")
            sql.Append(", Bezeichnung")
            sql.Append(", Aktiv")
            sql.Append(", FreigabeDatum")
            sql.Append(", FreigabeBearbeiter")
            sql.Append(", StatusDatum")
            sql.Append(", StatusBearbeiter")
            sql.Append(")")
            sql.Append(" VALUES (")
            ' Order must match the column list above: Mandant, Artikelnummer, AuspraegungID,
            ' Seriennummer, Sonderfreigabe, then Bezeichnung, Aktiv, the two release columns and
            ' the two status columns.
            sql.AppendFormat("{0}, {1}, {2},{3},  {4}", man.Id, SqlStrings.ToSqlString(artikel), _
                            auspraegungId, SqlStrings.ToSqlString(seriennummer), _
            sonderfreigabe)
            sql.AppendFormat(", {0}", SqlStrings.ToSqlString(sonderfreigabeBezeichnung))

            If aktiv Then
                sql.AppendFormat(", {0}", CInt(True))
                sql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(freigabeDatum, True))
                sql.AppendFormat(", {0}", SqlStrings.ToSqlString(bearbeiter))
            Else
                ' An inactive insert stores 0 with NULL release columns, the same state the
                ' deactivating UPDATE leaves.
                sql.AppendFormat(", {0}", CInt(False))
                sql.Append(", NULL")
                sql.Append(", NULL")
            End If
            sql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(Now, True))
            sql.AppendFormat(", {0}", SqlStrings.ToSqlString(bearbeiter))
            sql.Append(")")
        End If

        Dim cmd As IGenericCommand = DirectCast(man.MainDevice, GenericDevice). _
            GenericConnection.CreateSqlStringCommand(sql.ToString, True)

        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        cmd.AppendInParameter("Seriennummer", GetType(String), seriennummer)
        cmd.AppendInParameter("Sonderfreigabe", GetType(Integer), sonderfreigabe)

        Return cmd
    End Function

#End Region
    ''' <summary>
    ''' Erzeugt den COMMAND, um den abaFreigabestatus einer Seriennummer
    ''' zu setzen
    ''' </summary>
    Friend Shared Function SeriennummerAbaFreigabestatusSetzenCommand _
        (ByVal man As Mandant, _
        ByVal artikel As String, ByVal auspraegungId As Integer, _
        ByVal serienNr As String) As IGenericCommand

        ' Recomputes the stored abaFreigabeStatus with the database function
        ' dbo.abaGetFreigabeStatusSeriennummer, fed with the key and the row's current
        ' USER_IstFreigegeben.
        Dim sql As New StringBuilder
        sql.AppendFormat("UPDATE {0}", "abaSeriennummern")
        ' Because USER_IstFreigegeben is read from the row itself, this must run after any command
        ' that changes that flag, or the status is computed from the old value.
        sql.Append(" SET abaFreigabeStatus = dbo.abaGetFreigabeStatusSeriennummer(@Mandant, @Artikel, @AuspraegungID, @Seriennummer, USER_IstFreigegeben)")
        ' The condition is written out here rather than taken from SeriennummernBaseClause; the
        ' article parameter is named @Artikel, which is why the attachments below use that name.
        sql.Append(" WHERE Mandant = @Mandant AND Artikelnummer = @Artikel AND AuspraegungID = @AuspraegungID AND Seriennummer = @Seriennummer;")

        Dim cmd As IGenericCommand = DirectCast(man.MainDevice, GenericDevice). _
            GenericConnection.CreateSqlStringCommand(sql.ToString, True)

        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikel", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        cmd.AppendInParameter("Seriennummer", GetType(String), serienNr)

        Return cmd
    End Function
#End Region


End Class
