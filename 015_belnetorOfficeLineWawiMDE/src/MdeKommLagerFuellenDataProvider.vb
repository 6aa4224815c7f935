' Two data-access classes. MdeKommLagerFuellenDataProvider gets its SQL from
' SqlMdeKommLagerFuellen. It runs that SQL through the Mandant's main device connection in one of
' three ways: as a non-query, as a recordset opened from the command text, or as readers whose
' rows are summed or merged into collections. MdeBelegHelperDataProvider works with pallet data.
' It finds the highest Belegjahr stored for an NVE, then builds the position query that needs that
' Belegjahr as a parameter. Recordsets and the reader returned by
' GetKommLagerFuellenBedarfMengeKleinerMaximalmengeReader stay open when returned, so the caller
' must close them. Readers used inside a method are disposed before it returns.
Option Strict On
Option Explicit On

Imports Renlarex.OfficeLine.Data

Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports System.Text
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports System.Linq
Imports Renlarex.Core.Tools

#Region " Class MdeKommLagerFuellenDataProvider "

''' <summary>
''' Stateless shared helpers. Each method takes a Mandant, and most also take a connectionId that is
''' passed through unchanged to the SqlMdeKommLagerFuellen builder. This class only runs the SQL and
''' shapes the results.
''' </summary>
Public Class MdeKommLagerFuellenDataProvider

#Region " Methods "

    ''' <summary>
    ''' Shorthand for the three-argument overload with an empty clause string. What the resulting
    ''' command deletes is decided entirely by GetClearTablesCommand.
    ''' </summary>
    Friend Shared Sub ClearTables(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal connectionId As Integer)
        MdeKommLagerFuellenDataProvider.ClearTables(man, connectionId, "")
    End Sub

    Friend Shared Sub ClearTables(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal connectionId As Integer, ByVal clause As String)
        ' Runs as a non-query, so neither a row count nor a result is read back.
        Dim sql As IGenericCommand = SqlMdeKommLagerFuellen.GetClearTablesCommand(man, connectionId, clause)
        sql.ExecuteNonQuery()
    End Sub

    Friend Shared Function OpenKommLagerFuellenBedarfRecordset(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal connectionId As Integer, ByVal mdeLagerMode As MdeKommLagerFuellen.MdeLagerMode) As IGenericRecordset
        Dim sql As IGenericCommand = SqlMdeKommLagerFuellen.GetKommLagerFuellenBedarfSelectCommand(man, connectionId, mdeLagerMode)

        ' Only the command's DynamicSql text is handed to OpenRecordset, so the recordset comes
        ' from that text and not from the command object. The recordset is returned open and the
        ' caller must close it.
        Dim rst As IGenericRecordset = man.MainDevice.GenericConnection.OpenRecordset(sql.DynamicSql, False)
        Return rst
    End Function

    ''' <summary>
    ''' orderByLager is not used here; only the select builder reads it, to decide the row order.
    ''' </summary>
    Friend Shared Function OpenKommLagerFuellenBestandRecordset(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal connectionId As Integer, ByVal orderByLager As Boolean) As IGenericRecordset
        Dim sql As IGenericCommand = SqlMdeKommLagerFuellen.GetKommLagerFuellenBestandSelectCommand(man, connectionId, orderByLager)
        Dim rst As IGenericRecordset = man.MainDevice.GenericConnection.OpenRecordset(sql.DynamicSql, False)
        Return rst
    End Function

    ''' <summary>
    ''' Overload without filters. The builder's connectionId-based SQL decides which rows come back.
    ''' </summary>
    Friend Shared Function OpenKommLagerFuellenBestandChargenRecordset(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal connectionId As Integer) As IGenericRecordset
        Dim sql As IGenericCommand = SqlMdeKommLagerFuellen.GetKommLagerFuellenBestandChargenSelectCommand(man, connectionId)
        Dim rst As IGenericRecordset = man.MainDevice.GenericConnection.OpenRecordset(sql.DynamicSql, False)
        Return rst
    End Function

    ''' <summary>
    ''' Narrows the recordset to one article, one Auspraegung and one storage place, using the same
    ''' open-and-return pattern as the other recordset methods.
    ''' </summary>
    Friend Shared Function OpenKommLagerFuellenBestandChargenRecordset(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal connectionId As Integer, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal platzId As Integer) As IGenericRecordset
        Dim sql As IGenericCommand = SqlMdeKommLagerFuellen.GetKommLagerFuellenBestandChargenSelectCommand(man, connectionId, artikel, auspraegungId, platzId)
        Dim rst As IGenericRecordset = man.MainDevice.GenericConnection.OpenRecordset(sql.DynamicSql, False)
        Return rst
    End Function

    ''' <summary>
    ''' Same open-and-return pattern. The returned rows are whatever the summing select from the
    ''' builder produces.
    ''' </summary>
    Friend Shared Function OpenKommLagerFuellenBedarfMengenSummeRecordset(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal connectionId As Integer) As IGenericRecordset
        Dim sql As IGenericCommand = SqlMdeKommLagerFuellen.GetKommLagerFuellenBedarfSelectMengenSummeCommand(man, connectionId)
        Dim rst As IGenericRecordset = man.MainDevice.GenericConnection.OpenRecordset(sql.DynamicSql, False)
        Return rst
    End Function

    ''' <summary>
    ''' Same open-and-return pattern, with the command built for all articles.
    ''' </summary>
    Friend Shared Function OpenKommLagerFuellenBedarfAlleArtikelRecordset(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal connectionId As Integer) As IGenericRecordset
        Dim sql As IGenericCommand = SqlMdeKommLagerFuellen.GetKommLagerFuellenBedarfSelectAlleArtikelCommand(man, connectionId)
        Dim rst As IGenericRecordset = man.MainDevice.GenericConnection.OpenRecordset(sql.DynamicSql, False)
        Return rst
    End Function
    ''' <summary>
    ''' Variant of the all-articles recordset whose select comes from a separate builder method.
    ''' </summary>
    Friend Shared Function OpenKommLagerFuellenBedarfAlleArtikelMitChargenpflichtRecordset(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal connectionId As Integer) As IGenericRecordset
        Dim sql As IGenericCommand = SqlMdeKommLagerFuellen.GetKommLagerFuellenBedarfSelectAlleArtikelMitChargenpflichtCommand(man, connectionId)
        Dim rst As IGenericRecordset = man.MainDevice.GenericConnection.OpenRecordset(sql.DynamicSql, False)
        Return rst
    End Function

    ''' <summary>
    ''' Pure pass-through that returns the builder's clause string unchanged. Its parameter list
    ''' matches GetRecordSourceByBedarf except for the extra bLagerplatzFilterAllePositionen flag.
    ''' The optional target arguments default to 0 and empty strings when omitted.
    ''' </summary>
    Friend Shared Function GetRecordsourceClauseByBedarf(ByVal man As Renlarex.OfficeLine.Engine.Mandant _
                                        , ByVal bEk As Boolean, ByVal bVk As Boolean, ByVal bLager As Boolean _
                                        , ByVal bKom As Boolean, ByVal bPps As Boolean _
                                        , ByVal sUserFilterMdeBelegarten As String _
                                        , ByVal lMdeKommLagerPropertyId As Integer _
                                        , ByVal nMdeQuellbelegartenLieferterminZeitraumTage As Short _
                                        , ByVal bMitTabName As Boolean _
                                        , ByVal istModusKommissionierlagerFuellenMitPickplatz As Boolean _
                                        , ByVal bLagerplatzFilterAllePositionen As Boolean _
                                        , Optional ByVal lZielLp As Integer = 0 _
                                        , Optional ByVal sZiellager As String = "" _
                                        , Optional ByVal sZielStandort As String = "" _
                                        , Optional ByVal sZielKommissionierzone As String = "") As String
        Return SqlMdeKommLagerFuellen.GetRecordsourceClauseByBedarf(man _
                                                                , bEk, bVk, bLager _
                                                                , bKom, bPps _
                                                                , sUserFilterMdeBelegarten _
                                                                , lMdeKommLagerPropertyId _
                                                                , nMdeQuellbelegartenLieferterminZeitraumTage _
                                                                , bMitTabName _
                                                                , istModusKommissionierlagerFuellenMitPickplatz _
                                                                , bLagerplatzFilterAllePositionen _
                                                                , lZielLp _
                                                                , sZiellager _
                                                                , sZielStandort _
                                                                , sZielKommissionierzone)
    End Function
    ''' <summary>
    ''' Pass-through like GetRecordsourceClauseByBedarf, but without
    ''' bLagerplatzFilterAllePositionen. Callers pick this method when that flag is not needed.
    ''' </summary>
    Friend Shared Function GetRecordSourceByBedarf(ByVal man As Renlarex.OfficeLine.Engine.Mandant _
                                        , ByVal bEk As Boolean, ByVal bVk As Boolean, ByVal bLager As Boolean _
                                        , ByVal bKom As Boolean, ByVal bPps As Boolean _
                                        , ByVal sUserFilterMdeBelegarten As String _
                                        , ByVal lMdeKommLagerPropertyId As Integer _
                                        , ByVal nMdeQuellbelegartenLieferterminZeitraumTage As Short _
                                        , ByVal bMitTabName As Boolean _
                                        , ByVal istModusKommissionierlagerFuellenMitPickplatz As Boolean _
                                        , Optional ByVal lZielLp As Integer = 0 _
                                        , Optional ByVal sZiellager As String = "" _
                                        , Optional ByVal sZielStandort As String = "" _
                                        , Optional ByVal sZielKommissionierzone As String = "") As String
        Return SqlMdeKommLagerFuellen.GetRecordSourceByBedarf(man _
                                                                , bEk, bVk, bLager _
                                                                , bKom, bPps _
                                                                , sUserFilterMdeBelegarten _
                                                                , lMdeKommLagerPropertyId _
                                                                , nMdeQuellbelegartenLieferterminZeitraumTage _
                                                                , bMitTabName _
                                                                , istModusKommissionierlagerFuellenMitPickplatz _
                                                                , lZielLp _
                                                                , sZiellager _
                                                                , sZielStandort _
                                                                , sZielKommissionierzone)
    End Function

    ''' <summary>
    ''' Runs the builder's delete as a non-query. Which rows go away is defined only by
    ''' DeleteMengeNullCommand.
    ''' </summary>
    Friend Shared Sub DeleteMengeNull(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal connectionId As Integer)
        Dim sql As IGenericCommand = SqlMdeKommLagerFuellen.DeleteMengeNullCommand(man, connectionId)
        sql.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Reads only the first row's SumBestand column. When the query returns no row, the result is
    ''' 0.
    ''' </summary>
    Friend Shared Function GetArtikelLagerplatzBestand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal platzId As Integer) As Decimal
        Dim bestand As Decimal
        Using rdr As IGenericReader = SqlMdeKommLagerFuellen.GetArtikelLagerplatzBestandSelectCommand(man, artikel, auspraegungId, platzId).ExecuteReader
            ' Only one Read call is made, so any further rows the select might return are ignored.
            If rdr.Read Then
                bestand = rdr.GetDecimal("SumBestand")
            Else : bestand = 0
            End If
        End Using
        Return bestand
    End Function
    ''' <summary>
    ''' Builds one ChargenEintrag per distinct Charge, comparing charges case-insensitively. For
    ''' example, rows ("A1", 5) and ("a1", 3) become a single entry "A1" with Menge 8, because the
    ''' spelling of the first row is kept. The duplicate search is linear, so the work grows with
    ''' the square of the number of distinct charges.
    ''' </summary>
    Friend Shared Function GetArtikelLagerplatzBestandChargen(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal platzId As Integer) As ChargenEintragCollection
        Dim coll As New ChargenEintragCollection
        Using rdr As IGenericReader = SqlMdeKommLagerFuellen.GetArtikelLagerplatzBestandChargenSelectCommand(man, artikel, auspraegungId, platzId).ExecuteReader
            Do While rdr.Read
                Dim ce As New ChargenEintrag()
                ce.Charge = rdr.GetString("Charge")
                ce.Menge = rdr.GetDecimal("SumMenge")
                ' Merge chargen data... 
                Dim existiereceintrag As ChargenEintrag = coll.FirstOrDefault(Function(c) String.Equals(c.Charge, ce.Charge, StringComparison.InvariantCultureIgnoreCase))
                ' A new Charge is appended. A repeated one adds its quantity to the entry already
                ' stored, and the new object is discarded.
                If existiereceintrag Is Nothing Then
                    coll.Add(ce)
                Else : existiereceintrag.Menge += ce.Menge
                End If
            Loop
        End Using
        Return coll
    End Function

    ''' <summary>
    ''' Same single-row read as GetArtikelLagerplatzBestand, but filtered by lager instead of a
    ''' place id. It also returns 0 when no row is found.
    ''' </summary>
    Friend Shared Function GetArtikelLagerBestand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal lager As String) As Decimal
        Dim bestand As Decimal
        Using rdr As IGenericReader = SqlMdeKommLagerFuellen.GetArtikelLagerBestandSelectCommand(man, artikel, auspraegungId, lager).ExecuteReader
            If rdr.Read Then
                bestand = rdr.GetDecimal("SumBestand")
            Else : bestand = 0
            End If
        End Using
        Return bestand
    End Function
    ''' <summary>
    ''' Same case-insensitive merge as GetArtikelLagerplatzBestandChargen, filtered by lager. Rows
    ''' whose Charge differs only by letter case are added together.
    ''' </summary>
    Friend Shared Function GetArtikelLagerBestandChargen(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal lager As String) As ChargenEintragCollection
        Dim coll As New ChargenEintragCollection
        Using rdr As IGenericReader = SqlMdeKommLagerFuellen.GetArtikelLagerBestandChargenSelectCommand(man, artikel, auspraegungId, lager).ExecuteReader
            Do While rdr.Read
                Dim ce As New ChargenEintrag()
                ce.Charge = rdr.GetString("Charge")
                ce.Menge = rdr.GetDecimal("SumMenge")
                ' Merge chargen data... 
                Dim existiereceintrag As ChargenEintrag = coll.FirstOrDefault(Function(c) String.Equals(c.Charge, ce.Charge, StringComparison.InvariantCultureIgnoreCase))
                If existiereceintrag Is Nothing Then
                    coll.Add(ce)
                Else : existiereceintrag.Menge += ce.Menge
                End If
            Loop
        End Using
        Return coll
    End Function

    ''' <summary>
    ''' Groups stock rows by place, article, Auspraegung and Charge. The exclude arguments go only
    ''' to the select builder. chargeMitArtikelvarianten goes only to the expiry and Freigabe
    ''' lookup.
    ''' </summary>
    Friend Shared Function ReadArtikelLagerBestandChargen(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal auspraegungId As Integer _
                                                         , ByVal excludeStandort As String, ByVal excludeKommissionierzone As String, ByVal excludeLager As String, ByVal excludePlatzId As Integer, ByVal chargeMitArtikelvarianten As Boolean) As System.Collections.Generic.IDictionary(Of String, ChargenBestandsItem)

        ' Uses the default Dictionary comparer, so keys are case-sensitive. Unlike the
        ' ChargenEintragCollection methods above, "A1" and "a1" stay separate items here.
        Dim coll As New System.Collections.Generic.Dictionary(Of String, ChargenBestandsItem)
        Using rdr As IGenericReader = SqlMdeKommLagerFuellen.GetArtikelLagerBestandChargenSelectCommand(man, artikel, auspraegungId, excludeStandort, excludeKommissionierzone, excludeLager, excludePlatzId).ExecuteReader
            Do While rdr.Read
                Dim charge As String = rdr.GetString("Charge")
                ' Schluessel = PlatzID::Artikelnummer::AuspraegungID::Charge
                Dim platzID As Integer = rdr.GetInt32("PlatzID")
                ' The key includes PlatzID, so the same Charge at two places gives two items. For
                ' example, place 12, article "4711", Auspraegung 0 and Charge "A1" give
                ' "12::4711::0::A1". The artikel and auspraegungId parts are the method arguments,
                ' so they are the same in every key of one call.
                Dim schluessel As String = String.Format("{0}::{1}::{2}::{3}", platzID, artikel, auspraegungId, charge)

                ' Merge chargen data... 
                If coll.ContainsKey(schluessel) Then
                    ' For an existing key only the quantity is added. The expiry date and release
                    ' status fetched for the first row are kept.
                    coll(schluessel).Menge += rdr.GetDecimal("SumMenge")
                Else
                    Dim chargenVerfallsUndEinlagerDatum As DateTime
                    Dim chargenFreigabestatus As System.Nullable(Of Boolean)
                    ' The Charge lookup runs once per new key, while the outer reader is still
                    ' open. It is keyed by article, Auspraegung, Charge and the variant flag, not
                    ' by place.
                    Using rdrChargen As IGenericReader = SqlMdeKommLagerFuellen.GetChargenVerfallsdatumUndFreigabeStatusSelectCommand(man, artikel, auspraegungId, charge, chargeMitArtikelvarianten).ExecuteReader
                        If rdrChargen.Read Then
                            ' The Verfallsdatum column fills the item's date argument, and
                            ' USER_IstFreigegeben is read as a nullable Boolean, so a database
                            ' NULL stays Nothing.
                            chargenVerfallsUndEinlagerDatum = rdrChargen.GetDateTime("Verfallsdatum")
                            chargenFreigabestatus = rdrChargen.GetNullableDBBoolean("USER_IstFreigegeben")
                            Dim cbi As New ChargenBestandsItem(platzID, artikel, auspraegungId, charge, rdr.GetDecimal("SumMenge"), chargenVerfallsUndEinlagerDatum, chargenFreigabestatus)
                            coll.Add(schluessel, cbi)
                        Else
                            ' With no Charge row, Nothing gives the DateTime its default value
                            ' DateTime.MinValue, and the release status has no value. The item is
                            ' still added with the row's quantity.
                            chargenVerfallsUndEinlagerDatum = Nothing
                            chargenFreigabestatus = Nothing
                            Dim cbi As New ChargenBestandsItem(platzID, artikel, auspraegungId, charge, rdr.GetDecimal("SumMenge"), chargenVerfallsUndEinlagerDatum, chargenFreigabestatus)
                            coll.Add(schluessel, cbi)
                        End If

                    End Using
                End If

            Loop
        End Using
        Return coll
    End Function


    ''' <summary>
    ''' Returns the reader without reading or disposing it. The caller must read and close it,
    ''' otherwise the reader stays open on the connection.
    ''' </summary>
    Friend Shared Function GetKommLagerFuellenBedarfMengeKleinerMaximalmengeReader(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal connectionId As Integer) As Renlarex.OfficeLine.Data.IGenericReader
        Dim rdr As IGenericReader
        rdr = SqlMdeKommLagerFuellen.GetKommLagerFuellenBedarfMengeKleinerMaximalmengeSelectCommand(man, connectionId).ExecuteReader
        Return rdr
    End Function

#End Region

End Class

#End Region

#Region " Class MdeBelegHelperDataProvider "

''' <summary>
''' Shared helpers for pallet (abaPaletten) lookups. GetMaxNveBelegjahr supplies the Belegjahr that
''' GetPalettePosBestandSelectCommand needs as a parameter.
''' </summary>
Public Class MdeBelegHelperDataProvider

#Region " Methods "

    ''' <summary>
    ''' Holt die höchste Belegjahr-Nummer zu einer NVE aus der Palettenauszeichnung.
    ''' </summary>
    ''' <param name="man">Mandant.</param>
    ''' <param name="nve">Nummer der Nve.</param>
    ''' <returns>Die Belegjahr-Nummer zur NVE.</returns>
    Friend Shared Function GetMaxNveBelegjahr(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal nve As Int64) As Int16
        ' The filter is built by formatting text, not with parameters. Both inserted values are
        ' numeric, so they appear unquoted, for example " (Mandant=1) AND (Versandeinheit=123)".
        Dim where As New Text.StringBuilder

        where.AppendFormat(" (Mandant={0})", man.Id)
        where.AppendFormat(" AND (Versandeinheit={0})", nve)

        ' The lookup's Max result is converted with Convert.ToInt16, so a Belegjahr outside the
        ' Int16 range throws OverflowException.
        Dim belegjahr As Int16 = Convert.ToInt16(man.MainDevice.GenericConnection.Lookup.Max("Belegjahr", "abaPaletten", where.ToString()))

        Return belegjahr
    End Function

    ''' <summary>
    ''' Builds, without running it, a command that returns one row per pallet position of the NVE
    ''' and Belegjahr for one article and Auspraegung. The row also holds the joined charge and
    ''' serial-number columns. Optional filters cover charges, serial numbers, stock status and
    ''' minimum quantity.
    ''' </summary>
    Friend Shared Function GetPalettePosBestandSelectCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal nve As Int64, belegjahr As Int16, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal chargenNrList As IList(Of String), ByVal serienNrList As IList(Of String), ByVal mindestmenge As Decimal, ByVal inBestand As Boolean) As Renlarex.OfficeLine.Data.IGenericCommand
        Try

            ' A list that is Nothing becomes an empty list, so it adds no filter. Later Any()
            ' calls then never see Nothing.
            If chargenNrList Is Nothing Then chargenNrList = New List(Of String)()
            If serienNrList Is Nothing Then serienNrList = New List(Of String)()

            ' Joins the charge numbers as SQL literals from ToSqlString, separated by ", ", to
            ' fill the IN list. Two charges give "lit1, lit2".
            Dim sqlChargenNr As New StringBuilder()
            For Each chgNr As String In chargenNrList
                If sqlChargenNr.Length > 0 Then
                    sqlChargenNr.Append(", ")
                End If
                ' Charges are inserted as literals and not as parameters, so the number of items
                ' in the list sets the length of the SQL text.
                sqlChargenNr.Append(chgNr.ToSqlString())
            Next

            ' Serial numbers are joined the same way as the charges, for the second IN list.
            Dim sqlSerienNr As New StringBuilder()
            For Each serNr As String In serienNrList
                If sqlSerienNr.Length > 0 Then
                    sqlSerienNr.Append(", ")
                End If
                sqlSerienNr.Append(serNr.ToSqlString())
            Next

            Dim sql As New StringBuilder()

            sql.Append("SELECT tpp.StID, tpp.ReferenzStID")
            sql.Append(", tp.IstInBestand, tp.LagerplatzID")
            sql.Append(", tpp.MengeBasis")
            sql.Append(", tppc.Charge, tppc.Menge AS ChargeMenge")
            sql.Append(", tpps.Seriennummer, tpps.Menge AS SeriennummerMenge")

            ' The ReadUncommitted hint on every table means the query takes no shared locks, so it
            ' can see rows from transactions that are not yet committed.
            sql.Append(" FROM abaPaletten tp WITH (ReadUncommitted)")
            sql.Append(" INNER JOIN abaPalettenPos tpp WITH (ReadUncommitted)")
            sql.Append(" ON tpp.Mandant = tp.Mandant AND tpp.Versandeinheit = tp.Versandeinheit AND tpp.Belegjahr = tp.Belegjahr")
            ' The LEFT JOINs keep positions that have no charge or serial rows, with NULL in those
            ' columns. A position with 2 charge rows and 3 serial rows yields 6 result rows.
            sql.Append(" LEFT JOIN abaPalettenPosChargen tppc WITH (ReadUncommitted)")
            sql.Append(" ON tppc.Mandant = tpp.Mandant AND tppc.Versandeinheit = tpp.Versandeinheit AND tppc.Belegjahr = tpp.Belegjahr AND tppc.StID = tpp.StID")
            sql.Append(" LEFT JOIN abaPalettenPosSerienNr tpps WITH (ReadUncommitted)")
            sql.Append(" ON tpps.Mandant = tpp.Mandant AND tpps.Versandeinheit = tpp.Versandeinheit AND tpps.Belegjahr = tpp.Belegjahr AND tpps.StID = tpp.StID")
            sql.Append(" WHERE tpp.Mandant = @Mandant AND tpp.Versandeinheit = @Versandeinheit AND tpp.Belegjahr = @Belegjahr")
            sql.Append(" AND tpp.Artikelnummer = @Artikelnummer AND tpp.AuspraegungID = @AuspraegungID")

            ' The filter on tppc.Charge sits in WHERE, so when a charge list is given, positions
            ' without a matching charge row drop out, just as with an inner join. The
            ' serial-number filter behaves the same way.
            If chargenNrList.Any() Then
                sql.AppendFormat(" AND tppc.Charge IN ( {0} )", sqlChargenNr)
            End If
            If serienNrList.Any() Then
                sql.AppendFormat(" AND tpps.Seriennummer IN ( {0} )", sqlSerienNr)
            End If
            If inBestand Then
                ' The stock filter compares IstInBestand with -1, so only rows holding that exact
                ' value pass.
                sql.Append(" AND tp.IstInBestand = -1")
            End If
            ' A Mindestmenge of 0 switches the quantity filter off entirely. Any other value,
            ' including a negative one, adds the comparison.
            If mindestmenge <> 0 Then
                sql.Append(" AND tpp.MengeBasis >= @Mindestmenge")
                If chargenNrList.Any() Then
                    ' With charges selected, the per-charge quantity must reach the minimum too,
                    ' not just the position's base quantity.
                    sql.Append(" AND tppc.Menge >= @Mindestmenge")
                End If
            End If
            ' Orders ascending, so the smallest quantity comes first: by charge quantity when
            ' charges are filtered, otherwise by MengeBasis. StID and ReferenzStID give a fixed
            ' order among equal quantities.
            If chargenNrList.Any() Then
                sql.Append(" ORDER BY tppc.Menge, tpp.StID, tpp.ReferenzStID")
            Else
                sql.Append(" ORDER BY tpp.MengeBasis, tpp.StID, tpp.ReferenzStID")
            End If

            Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString())

            ' Mandant and Belegjahr are typed Short and Versandeinheit Long, matching the Int16
            ' and Int64 values passed in.
            cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
            cmd.AppendInParameter("Versandeinheit", GetType(Long), nve)
            cmd.AppendInParameter("Belegjahr", GetType(Short), belegjahr)
            cmd.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
            cmd.AppendInParameter("AuspraegungID", GetType(Int32), auspraegungId)
            ' Mindestmenge is always added, even when the filter above is off and the SQL never
            ' references @Mindestmenge.
            cmd.AppendInParameter("Mindestmenge", GetType(Decimal), mindestmenge)

            Return cmd
        Catch ex As Exception
            ' Throw with no argument rethrows the same exception and keeps its original stack
            ' trace, so the Try block does not change how errors reach the caller.
            Throw
        End Try
    End Function

#End Region

End Class

#End Region
