' Reads and updates the data behind document import and pallet handling for one Mandant, as shared
' helpers that keep no state of their own. The mapping helpers turn the import-column rows
' produced by SqlUIBelege into one comma-separated column list, and UpdateImportDatum runs the
' statement SqlUIBelege builds for one import row. The article and recipient helpers resolve an
' EAN, external article numbers, an external recipient number or an ILN into an entity item or an
' open reader. The pallet helpers fit together. GetMaxNveBelegjahr yields a Belegjahr for a
' shipping unit, and GetNvePosKey turns unit, year and article into the StID and ReferenzStID of a
' pallet position. LookupPalettePosArtikel and ReadPalettePosLagerposition take that year and key
' to read the position's article, quantities, stock place, batches and serial numbers.
Imports System.Text
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Namespace DataAccess

    ''' <summary>SQL-Code für die Belegbearbeitung</summary>
    Public Class UIBelegDataProvider

#Region "UIBeleg"

        ''' <summary>
        ''' Ermittelt alle Spalten des ersten Datensatzes der definierten Tabelle
        ''' für MappableZielfeldName1 (UI_Beleg-Tabelle)
        ''' </summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="tabellenName">Tabellennae</param>
        ''' <returns>ermittelte Spalten (Komma-getrennt)</returns>
        ''' <remarks>TFS 4531; CR 5798; CR 6188</remarks>
        Friend Shared Function UiBelegMappingGetBelegImportSpalten _
            (ByVal man As Mandant, ByVal tabellenName As String) As String

            ' The list is built row by row, and a separator is written only when the builder
            ' already holds text, so the result never starts or ends with a comma.
            Dim importSpalten As System.Text.StringBuilder
            Dim reader As IGenericReader

            importSpalten = New System.Text.StringBuilder()
            ' Each row of the SqlUIBelege select adds its ImportSpalte value. Example:
            ' tabellenName "t" with rows A and B gives "t.A, t.B". With an empty tabellenName the
            ' same rows give "A, B". No rows at all give an empty string.
            reader = man.MainDevice.GenericConnection _
                     .ExecuteReader(SqlUIBelege.UIBelegMappingBelegImportSpaltenSelect(man))
            Do While reader.Read
                If importSpalten.Length > 0 Then importSpalten.Append(", ")
                ' A null or empty table name leaves the column names without any prefix.
                If Not String.IsNullOrEmpty(tabellenName) Then
                    importSpalten.Append(tabellenName)
                    importSpalten.Append(".")
                End If
                importSpalten.Append(reader.GetString("ImportSpalte"))
            Loop

            ' The reader is handed to ToolsErrors for disposal once every row has been consumed,
            ' before the finished string is returned.
            ToolsErrors.DisposeReader(reader)
            Return importSpalten.ToString
        End Function

        ''' <summary>
        ''' Ermittelt alle Spalten des ersten Datensatzes der definierten Tabelle
        ''' für MappableZielfeldName1 (UI_Beleg-Tabelle)
        ''' </summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="tabellenName">Tabellennae</param>
        ''' <param name="uiEntityNames">Umsetzung in UI_Beleg-Entity</param>
        ''' <returns>ermittelte Spalten (Komma-getrennt)</returns>
        Friend Shared Function UiBelegMappingGetBelegImportSpalten _
            (ByVal man As Mandant, ByVal tabellenName As String, ByVal uiEntityNames As String) As String

            Dim importSpalten As System.Text.StringBuilder
            Dim reader As IGenericReader

            importSpalten = New System.Text.StringBuilder()
            ' This works like the overload above, except that uiEntityNames is passed into the SQL
            ' builder, so it decides which import rows come back; the prefix and separator rules
            ' are the same.
            Dim sql = SqlUIBelege.UIBelegMappingBelegImportSpaltenSelect(man, uiEntityNames)
            reader = man.MainDevice.GenericConnection.ExecuteReader(sql)
            Do While reader.Read
                If importSpalten.Length > 0 Then importSpalten.Append(", ")
                If Not String.IsNullOrEmpty(tabellenName) Then
                    importSpalten.Append(tabellenName)
                    importSpalten.Append(".")
                End If
                importSpalten.Append(reader.GetString("ImportSpalte"))
            Loop

            ToolsErrors.DisposeReader(reader)
            Return importSpalten.ToString
        End Function

        ''' <summary>Aktualisert Import-Datum in UI_Beleg</summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="importId">interne Key UI_Beleg-ID</param>
        Friend Shared Sub UpdateImportDatum(ByVal man As Mandant, ByVal importId As Integer)

            ' Runs the single statement SqlUIBelege builds for this importId; the affected-row
            ' count is discarded, so the caller learns nothing about whether a row was changed.
            man.MainDevice.GenericConnection _
                .ExecuteNonQuery(SqlUIBelege.UpdateImportDatum(man, importId))
        End Sub

#End Region 'UIBeleg

#Region "Artikel"

        ''' <summary>Ermittelt den Artikel aus der Variante (EAN-Nummer)</summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="eanNummer">EAN-Nummer</param>
        ''' <returns>Artikel-Item oder null, wenn diese hier nicht ermittelt wurden</returns>
        Friend Shared Function GetArtikelVariantenItemByEannummer _
           (ByVal man As Mandant, ByVal eanNummer As String) As ArtikelVariantenItem

            ' The clause parameters name entity columns, and GetItem looks for the variant that
            ' matches all of them.
            Dim sqlParams As QueryParameterList = New QueryParameterList()
            Dim vitem As ArtikelVariantenItem

            ' Mandant is part of the filter, so an EAN is only found among variants of the current
            ' Mandant.
            sqlParams.AddClauseParameter("Mandant", man.Id)
            sqlParams.AddClauseParameter("EANNummer", eanNummer)
            vitem = man.MainDevice.Entities.ArtikelVarianten.GetItem(sqlParams)

            Return vitem
        End Function

        ''' <summary>Ermittelt einen Artikel aus der Artikel und Variante (extern)-Nummer</summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="artikelnummerExtern">Artikelnummer (extern)</param>
        ''' <param name="artikelVarianteExtern">Ausprägungsnummer oder Variantennummer</param>
        ''' <returns>Artikel-Item oder null, wenn diese hier nicht ermittelt wurden</returns>
        Friend Shared Function GetArtikelItemByArtikelnummerExtern _
           (ByVal man As Mandant, ByVal artikelnummerExtern As String,
            ByVal artikelVarianteExtern As String) As ArtikelItem

            Dim sqlParams As QueryParameterList = New QueryParameterList()
            Dim item As ArtikelItem

            sqlParams.AddClauseParameter("Mandant", man.Id)
            ' Each external number joins the filter only when it is non-empty, so either one may
            ' be omitted. If both are empty, only the Mandant restricts the lookup.
            If Not String.IsNullOrEmpty(artikelnummerExtern) _
            Then sqlParams.AddClauseParameter("USER_ArtikelnummerExtern", artikelnummerExtern)
            If Not String.IsNullOrEmpty(artikelVarianteExtern) _
            Then sqlParams.AddClauseParameter("USER_ArtikelVarianteExtern", artikelVarianteExtern)
            item = man.MainDevice.Entities.Artikel.GetItem(sqlParams)

            Return item
        End Function

#End Region 'Artikel

#Region "Empfänger"

        ''' <summary>Ermittelt den aktuellsten Empfänger Datenreader</summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="ktoArt">Kontoart: Debitoren-, Kreditoren-(1/2)</param>
        ''' <param name="empfaengerExtern">Empfängernummer (extern)</param>
        ''' <returns>Datenreader</returns>
        ''' <remarks>TFS 4532</remarks>
        Friend Shared Function GetEmpfaengerExternReader _
         (ByVal man As Mandant, ByVal empfaengerExtern As String, ByVal ktoArt As String) _
         As IGenericReader

            ' SqlUIBelege builds the command, which is executed at once. The reader is returned
            ' open and is not disposed here, so the caller must read it and dispose it.
            GetEmpfaengerExternReader = SqlUIBelege.GetEmpfaengerExternSelectCommand(man, empfaengerExtern, ktoArt).ExecuteReader()
        End Function

        ''' <summary>Ermittelt den aktuellsten Empfänger Datenreader</summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="ktoArt">Kontoart: Debitoren-, Kreditoren-(1/2)</param>
        ''' <param name="iln">Internationale Lokalisierungsnummer</param>
        ''' <returns>Datenreader</returns>
        Friend Shared Function GetEmpfaengerIlnReader _
            (ByVal man As Mandant, ByVal iln As String, ByVal ktoArt As String) _
            As IGenericReader

            ' Same pattern as GetEmpfaengerExternReader, but keyed by ILN instead of the external
            ' recipient number; the caller again owns the returned reader.
            GetEmpfaengerIlnReader = SqlUIBelege.GetEmpfaengerIlnSelectCommand(man, iln, ktoArt).ExecuteReader()
        End Function

#End Region 'Empfänger

#Region "Palette"

        ''' <summary>Ermittelt das letzte Belegjahr einer Variante (für einsunternehmen)</summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="nve">Paletten-Nummer</param>
        ''' <returns>Höchstes Belegjahr</returns>
        ''' <remarks>TFS 5795</remarks>
        Friend Shared Function GetMaxNveBelegjahr(ByVal man As Mandant, ByVal nve As Long) As Int16

            Dim sqlWhere As System.Text.StringBuilder

            sqlWhere = New System.Text.StringBuilder()
            ' Mandant and unit number are numeric and are written straight into the where text as
            ' numbers.
            sqlWhere.AppendFormat(" (Mandant={0})", man.Id)
            sqlWhere.AppendFormat(" AND (Versandeinheit={0})", nve)

            ' Takes the highest Belegjahr among the abaPaletten rows for this unit, so when the
            ' unit number appears in several years the latest year wins. Convert.ToInt16 throws an
            ' OverflowException for values outside the Int16 range.
            Return Convert.ToInt16(man.MainDevice.GenericConnection _
            .Lookup.Max("Belegjahr", "abaPaletten", sqlWhere.ToString))

        End Function

        ''' <summary>Ermittelt Keys einer Paletten-Position</summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="nve">Paletten-Nummer</param>
        ''' <param name="belegjahr">Belegjahr</param>
        ''' <param name="stIdOut">Zeilensortierung Key </param>
        ''' <param name="referenzStIdOut">referenzZeilensortierung Key </param>
        ''' <returns>Palettenstapel-Positionen</returns>
        ''' <remarks>TFS 5795</remarks>
        Friend Shared Function GetNvePosKey(ByVal man As Mandant, ByVal nve As Long, ByVal belegjahr As Int16,
                                            ByRef stIdOut As Integer, ByRef referenzStIdOut As Integer) As Boolean

            ' The same condition serves three Lookup calls, so it is built once as a parameterised
            ' command, and its DynamicSql text becomes the filter string for all of them.
            Dim sqlGetCount As System.Text.StringBuilder
            Dim sqlParams As IGenericCommand

            sqlGetCount = New System.Text.StringBuilder()
            sqlGetCount.Append("Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND Belegjahr = @Belegjahr")
            sqlParams = man.MainDevice.GenericConnection _
            .CreateSqlStringCommand(sqlGetCount.ToString)
            sqlParams.AppendInParameter("Mandant", GetType(Int16), man.Id)
            sqlParams.AppendInParameter("Versandeinheit", GetType(Long), nve)
            sqlParams.AppendInParameter("Belegjahr", GetType(Int16), belegjahr)
            ' The builder is refilled with the command's DynamicSql, which is the form of the
            ' condition the Lookup calls below receive.
            sqlGetCount.Clear()
            sqlGetCount.Append(sqlParams.DynamicSql)
            ' Keys are read only when exactly one position matches. Example: a unit with two
            ' positions in that year returns False.
            If man.MainDevice.GenericConnection _
            .Lookup.RowCount("abaPalettenPos", sqlGetCount.ToString) = 1 Then
                stIdOut = man.MainDevice.GenericConnection _
                    .Lookup.GetInt32("StID", "abaPalettenPos", sqlGetCount.ToString)
                referenzStIdOut = man.MainDevice.GenericConnection _
                    .Lookup.GetInt32("ReferenzStID", "abaPalettenPos", sqlGetCount.ToString)
                Return True
            End If
            ' Both out parameters are set on every path, so callers may read them after a False
            ' result and see 0.
            stIdOut = 0
            referenzStIdOut = 0
            Return False
        End Function

        ''' <summary>Ermittelt Key einer Paletten-Position</summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="nve">Paletten-Nummer</param>
        ''' <param name="belegjahr">Belegjahr</param>
        ''' <param name="artikelnummer">Artikel-Nummer</param>
        ''' <param name="auspraegungId">Ausprägung-ID</param>
        ''' <param name="stIdOut">Zeilensortierung Key </param>
        ''' <param name="referenzStIdOut">referenzZeilensortierung Key </param>
        ''' <param name="allowMultiPos">Erlaube Multi-Position</param>
        ''' <returns>Palettenstapel-Positionen</returns>
        ''' <remarks>TFS 5795; CR 4930</remarks>
        Friend Shared Function GetNvePosKey(ByVal man As Mandant, ByVal nve As Long, ByVal belegjahr As Int16,
                                            ByVal artikelnummer As String, ByVal auspraegungId As Integer,
                                            ByRef stIdOut As Integer, ByRef referenzStIdOut As Integer,
                                            ByVal allowMultiPos As Boolean) As Boolean

            Dim sqlWhere As System.Text.StringBuilder
            Dim sqlParams As IGenericCommand
            Dim rowCount As Integer

            ' The keys start at 0, so every path that ends in False leaves them reset.
            stIdOut = 0
            referenzStIdOut = 0
            rowCount = 0

            'Anzahl der Datensätze für Parameter abfragen
            sqlWhere = New System.Text.StringBuilder()
            ' Unlike the overload above, the count also narrows by article number and Ausprägung.
            sqlWhere.Append("Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND Belegjahr = @Belegjahr")
            sqlWhere.Append(" AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID")
            sqlParams = man.MainDevice.GenericConnection _
            .CreateSqlStringCommand(sqlWhere.ToString)
            sqlParams.AppendInParameter("Mandant", GetType(Int16), man.Id)
            sqlParams.AppendInParameter("Versandeinheit", GetType(Long), nve)
            sqlParams.AppendInParameter("Belegjahr", GetType(Int16), belegjahr)
            sqlParams.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
            sqlParams.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
            sqlWhere.Clear()
            sqlWhere.Append(sqlParams.DynamicSql)
            rowCount = man.MainDevice.GenericConnection _
            .Lookup.RowCount("abaPalettenPos", sqlWhere.ToString)
            ' Single-line If. No match returns False, and more than one match returns False unless
            ' allowMultiPos is set. Example: three matching positions continue to the select when
            ' allowMultiPos is True, and end here with False when it is False.
            If rowCount = 0 _
            Then Return False _
                 Else If rowCount > 1 AndAlso allowMultiPos = False _
                      Then Return False

            'CR 4930: Falls Multi-Position --> Reserviere die 1. Position
            sqlWhere.Clear()
            ' The where text comes again from the same command, so the select uses exactly the
            ' condition that was counted.
            sqlWhere.Append(sqlParams.DynamicSql)

            Dim sqlSelect As System.Text.StringBuilder
            sqlSelect = New System.Text.StringBuilder()
            ' Sorting by StID, then ReferenzStID, means that with several matches the position
            ' with the lowest StID is the one returned.
            sqlSelect.Append("SELECT StID, ReferenzStID")
            sqlSelect.Append(" FROM abaPalettenPos WITH (ReadUncommitted)")
            sqlSelect.AppendFormat(" WHERE {0}", sqlWhere.ToString)
            sqlSelect.Append(" ORDER BY StID, ReferenzStID")

            ' Only the first row is read. The Using block disposes the reader on every exit,
            ' including the Return inside it.
            Using palReader As IGenericReader = man.MainDevice.GenericConnection _
            .ExecuteReader(sqlSelect.ToString)
                If palReader.Read Then
                    stIdOut = palReader.GetInt32("StID")
                    referenzStIdOut = palReader.GetInt32("ReferenzStID")
                    Return True
                End If
            End Using

            'Beleg-Position nicht gefunden
            Return False
        End Function

        ''' <summary>Ermittelt Key einer Paletten-Position</summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="nve">Paletten-Nummer</param>
        ''' <param name="belegjahr">Belegjahr</param>
        ''' <param name="artikelnummer">Artikel-Nummer</param>
        ''' <param name="auspraegungId">Ausprägung-ID</param>
        ''' <param name="chargenNr">Chargen-Nummer (optional); vprChargennummer</param>
        ''' <param name="serienNr">Serien-Nummer (optional); vprSeriennummer</param>
        ''' <param name="stIdOut">Zeilensortierung Key </param>
        ''' <param name="referenzStIdOut">referenzZeilensortierung Key </param>
        ''' <param name="allowMultiPos">Erlaube Multi-Position</param>
        ''' <returns>Palettenstapel-Positionen</returns>
        ''' <remarks>TFS 5795; CR 4930</remarks>
        Friend Shared Function GetNvePosKey(ByVal man As Mandant, ByVal nve As Long, ByVal belegjahr As Int16,
                                            ByVal artikelnummer As String, ByVal auspraegungId As Integer,
                                            ByVal chargenNr As String, ByVal serienNr As String,
                                            ByRef stIdOut As Integer, ByRef referenzStIdOut As Integer,
                                            ByVal allowMultiPos As Boolean) As Boolean

            Dim sqlWhere As System.Text.StringBuilder
            Dim sqlParams As IGenericCommand
            Dim rowCount As Integer
            stIdOut = 0
            referenzStIdOut = 0
            rowCount = 0

            'Anzahl der Datensätze für Parameter abfragen
            sqlWhere = New System.Text.StringBuilder()
            ' The count uses unit, year, article and Ausprägung only; batch and serial number do
            ' not take part yet.
            sqlWhere.Append("Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND Belegjahr = @Belegjahr")
            sqlWhere.Append(" AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID")
            sqlParams = Nothing
            sqlParams = man.MainDevice.GenericConnection _
            .CreateSqlStringCommand(sqlWhere.ToString)
            sqlParams.AppendInParameter("Mandant", GetType(Int16), man.Id)
            sqlParams.AppendInParameter("Versandeinheit", GetType(Long), nve)
            sqlParams.AppendInParameter("Belegjahr", GetType(Int16), belegjahr)
            sqlParams.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
            sqlParams.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
            sqlWhere.Clear()
            sqlWhere.Append(sqlParams.DynamicSql)
            rowCount = man.MainDevice.GenericConnection _
            .Lookup.RowCount("abaPalettenPos", sqlWhere.ToString)
            ' Unlike the previous overload, a count above one does not end the call here. The
            ' decision about several positions is made in the read loop, after the batch and
            ' serial filters have narrowed the set.
            If rowCount = 0 Then _
            Return False

            'CR 4930: Falls Multi-Position --> Reserviere die 1. Position
            sqlWhere.Clear()
            ' The condition is rebuilt with the tpp alias because the select joins
            ' abaPalettenPosChargen as tppc and abaPalettenPosSerienNr as tpps. Batch and serial
            ' conditions appear only when a value is given, in step with the joins added below.
            sqlWhere.Append("tpp.Mandant = @Mandant AND tpp.Versandeinheit = @Versandeinheit AND tpp.Belegjahr = @Belegjahr")
            sqlWhere.Append(" AND tpp.Artikelnummer = @Artikelnummer AND tpp.AuspraegungID = @AuspraegungID")
            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(chargenNr) Then
                sqlWhere.Append(" AND tppc.Charge = @Charge")
            End If
            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(serienNr) Then
                sqlWhere.Append(" AND tpps.Seriennummer = @Seriennummer")
            End If
            ' A new command is created for the new condition. Charge and Seriennummer are appended
            ' as parameters whether or not their conditions were added to the text.
            sqlParams = man.MainDevice.GenericConnection _
                .CreateSqlStringCommand(sqlWhere.ToString)
            sqlParams.AppendInParameter("Mandant", GetType(Int16), man.Id)
            sqlParams.AppendInParameter("Versandeinheit", GetType(Long), nve)
            sqlParams.AppendInParameter("Belegjahr", GetType(Int16), belegjahr)
            sqlParams.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
            sqlParams.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
            sqlParams.AppendInParameter("Charge", GetType(String), chargenNr)
            sqlParams.AppendInParameter("Seriennummer", GetType(String), serienNr)
            sqlWhere.Clear()
            sqlWhere.Append(sqlParams.DynamicSql)

            'Beleg-Position mit weiteren Parametern prüfen
            Dim sqlSelect As System.Text.StringBuilder
            sqlSelect = New System.Text.StringBuilder()
            sqlSelect.Append("SELECT tpp.StID, tpp.ReferenzStID")
            sqlSelect.Append(" FROM abaPalettenPos tpp WITH (ReadUncommitted)")
            ' The inner joins appear only for given values. Without a batch or serial number,
            ' positions that have no batch or serial rows still qualify. With one, only positions
            ' holding that exact batch or serial number remain.
            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(chargenNr) Then
                sqlSelect.Append(" INNER JOIN abaPalettenPosChargen tppc WITH (ReadUncommitted)")
                sqlSelect.Append(" ON tppc.Mandant = tpp.Mandant AND tppc.Versandeinheit = tpp.Versandeinheit AND tppc.Belegjahr = tpp.Belegjahr AND tppc.StID = tpp.StID")
            End If
            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(serienNr) Then
                sqlSelect.Append(" INNER JOIN abaPalettenPosSerienNr tpps WITH (ReadUncommitted)")
                sqlSelect.Append(" ON tpps.Mandant = tpp.Mandant AND tpps.Versandeinheit = tpp.Versandeinheit AND tpps.Belegjahr = tpp.Belegjahr AND tpps.StID = tpp.StID")
            End If

            sqlSelect.AppendFormat(" WHERE {0}", sqlWhere.ToString)
            sqlSelect.Append(" ORDER BY tpp.StID, tpp.ReferenzStID")

            ' rowCount is reset here and from now on counts rows of this select, not the earlier
            ' count.
            rowCount = 0
            Using palReader As IGenericReader = man.MainDevice.GenericConnection _
              .ExecuteReader(sqlSelect.ToString)
                ' The loop needs at most two rows: the first supplies the keys, and a second one
                ' shows that several positions match.
                Do While palReader.Read
                    rowCount += 1

                    'erste Position nehmen
                    If rowCount = 1 Then
                        stIdOut = palReader.GetInt32("StID")
                        referenzStIdOut = palReader.GetInt32("ReferenzStID")

                    ElseIf rowCount > 1 Then
                        ' A second row without allowMultiPos sets both keys to Nothing, which is 0
                        ' for Integer, and returns False. Example: two positions with the same
                        ' batch and allowMultiPos True keep the lower StID and return True.
                        If allowMultiPos = False Then
                            stIdOut = Nothing
                            referenzStIdOut = Nothing
                            Return False
                        End If
                        Exit Do

                    End If
                Loop
            End Using

            ' True whenever at least one row was read, which is only reachable here with a single
            ' row or with allowMultiPos set.
            If rowCount > 0 _
                Then Return True _
                Else Return False
        End Function

        ''' <summary>Lookup zu einer Paletten-ID den Lagerplatz-ID ermitteln</summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="nve">Paletten-Nummer</param>
        ''' <param name="belegjahr">Belegjahr</param>
        ''' <returns>Lagerplatz-ID</returns>
        ''' <remarks>TFS 5795</remarks>
        Friend Shared Function LookupPaletteLagerplatzId _
            (ByVal man As Mandant, ByVal nve As Long, ByVal belegjahr As Int16) As Integer

            Dim sqlParams As System.Text.StringBuilder

            sqlParams = New System.Text.StringBuilder()
            ' All three values are numeric and go straight into the filter text. The LagerplatzID
            ' is read from abaPaletten with the ReadUnCommitted table hint, so uncommitted changes
            ' by other transactions are visible.
            sqlParams.AppendFormat("Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2}",
                                   man.Id, nve, belegjahr)

            Return man.MainDevice.GenericConnection _
                .Lookup.GetInt32("LagerplatzID", "abaPaletten WITH (ReadUnCommitted)",
                                 sqlParams.ToString)
        End Function

        ''' <summary>
        ''' Lookup: Ermittelt Artikelnummer und Auspragung
        ''' </summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="nve">Nve</param>
        ''' <param name="belegjahr">Belegjahr</param>
        ''' <param name="stId">StID</param>
        ''' <param name="referenzStId">ReferenzStID</param>
        ''' <param name="artikelnummer">Artikelnummer</param>
        ''' <param name="auspraegungId">AuspraegungID</param>
        ''' <returns>True wenn gefunden</returns>
        ''' <remarks>TFS 5795; CR 4930</remarks>
        Friend Shared Function LookupPalettePosArtikel(ByVal man As Mandant,
                                                       ByVal nve As Long, ByVal belegjahr As Int16,
                                                       ByVal stId As Integer, ByVal referenzStId As Integer,
                                                       ByRef artikelnummer As String, ByRef auspraegungId As Integer) As Boolean

            Dim sqlParams As System.Text.StringBuilder

            'Position ermitteln
            sqlParams = New System.Text.StringBuilder()
            ' The position is addressed by unit, year and StID. ReferenzStID narrows the filter
            ' only when it is above 0, so 0 matches any ReferenzStID.
            sqlParams.AppendFormat("Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2} AND StID = {3}",
                                   man.Id, nve, belegjahr, stId)
            If referenzStId > 0 _
               Then sqlParams.AppendFormat(" AND ReferenzStID = {0} ", referenzStId)

            ' RowExists guards the two value lookups, so the ByRef outputs change only when a row
            ' exists; on False they keep whatever the caller passed in.
            If man.MainDevice.GenericConnection _
               .Lookup.RowExists("Artikelnummer", "abaPalettenPos WITH (ReadUnCommitted)",
                                 sqlParams.ToString) Then

                artikelnummer = man.MainDevice.GenericConnection _
                 .Lookup.GetString("Artikelnummer", "abaPalettenPos WITH (ReadUnCommitted)",
                                   sqlParams.ToString)
                auspraegungId = man.MainDevice.GenericConnection _
                 .Lookup.GetInt32("AuspraegungID", "abaPalettenPos WITH (ReadUnCommitted)",
                                  sqlParams.ToString)
                Return True
            End If

            'Nichts gefunden!
            Return False
        End Function

        ''' <summary>Einlesen des Inhalts einer Palettenposition</summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="nve">Nve</param>
        ''' <param name="belegjahr">Belegjahr</param>
        ''' <param name="stId">StID</param>
        ''' <param name="referenzStId">ReferenzStID</param>
        ''' <param name="inBestand">Im Bestand Verbucht</param>
        ''' <returns></returns>
        ''' <remarks>TFS 5795; CR 4930</remarks>
        Friend Shared Function ReadPalettePosLagerposition _
            (ByVal man As Mandant, ByVal nve As Long, ByVal belegjahr As Int16,
             ByVal stId As Integer, ByVal referenzStId As Integer, ByRef inBestand As Boolean) _
             As LagerPositionWithArtikel

            Dim sqlParams As System.Text.StringBuilder
            Dim palPos As LagerPositionWithArtikel

            Try
                'Palette ermitteln
                palPos = Nothing
                sqlParams = New System.Text.StringBuilder()
                ' The filter uses the tpp alias so the same text can serve all three selects
                ' below, each of which names abaPalettenPos as tpp. As in LookupPalettePosArtikel,
                ' a ReferenzStID of 0 or less does not filter.
                sqlParams.AppendFormat("tpp.Mandant = {0} AND tpp.Versandeinheit = {1} AND tpp.Belegjahr = {2} AND tpp.StID = {3}",
                                       man.Id, nve, belegjahr, stId)
                If referenzStId > 0 Then _
                sqlParams.AppendFormat(" AND tpp.ReferenzStID = {0} ", referenzStId)

                ' Palette mit Paletten-Position lese
                ' und als LagerPosition casten
                Dim sqlSelect As System.Text.StringBuilder
                sqlSelect = New System.Text.StringBuilder()
                ' The stock flag and the place come from the pallet head; article and quantities
                ' come from the position.
                sqlSelect.Append("SELECT  tp.IstInBestand, tp.LagerplatzID")
                sqlSelect.Append(", tpp.Artikelnummer, tpp.AuspraegungID")
                sqlSelect.Append(", tpp.Menge, tpp.MengeArt, tpp.MengeBasis")
                sqlSelect.Append(" FROM abaPaletten tp WITH (ReadUncommitted)")
                sqlSelect.Append(" INNER JOIN abaPalettenPos tpp WITH (ReadUncommitted)")
                sqlSelect.Append(" ON tpp.Mandant = tp.Mandant AND tpp.Versandeinheit = tp.Versandeinheit AND tpp.Belegjahr = tp.Belegjahr")
                sqlSelect.AppendFormat(" WHERE {0}", sqlParams.ToString)

                Using palReader As IGenericReader = man.MainDevice.GenericConnection _
                  .ExecuteReader(sqlSelect.ToString)
                    ' Only the first row is used. If none is found, palPos stays Nothing,
                    ' inBestand keeps the caller's value, and the method returns Nothing before
                    ' the batch and serial queries run.
                    If palReader.Read Then
                        palPos = New LagerPositionWithArtikel()
                        palPos.Artikelnummer = palReader.GetString("Artikelnummer")
                        palPos.AuspraegungId = palReader.GetInt32("AuspraegungID")
                        ' PlatzHandle holds the LagerplatzID and is checked right below to choose
                        ' the short label.
                        palPos.PlatzHandle = palReader.GetInt32("LagerplatzID")
                        inBestand = palReader.GetDBBoolean("IstInBestand")
                        palPos.MengeBasis = palReader.GetDecimal("MengeBasis")
                        palPos.Menge = palReader.GetDecimal("Menge")
                        ' A LagerplatzID of 0 is shown as "*" without asking LagerHelper; any
                        ' other place gets its Lagerkennung.
                        If palPos.PlatzHandle = 0 _
                            Then palPos.Kurzbezeichnung = "*" _
                            Else palPos.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, palPos.PlatzHandle)

                    End If
                End Using
                If palPos Is Nothing _
                Then Return Nothing

                'Palettenposition lesen
                sqlSelect = New System.Text.StringBuilder()
                ' Each batch row of the position becomes one ChargenEintrag with its own quantity.
                ' A position without batches adds nothing to ChargenCollection.
                sqlSelect.Append("SELECT  tppc.Charge, tppc.Menge AS ChargeMenge")
                sqlSelect.Append(" FROM abaPalettenPos tpp WITH (ReadUncommitted)")
                sqlSelect.Append(" INNER JOIN abaPalettenPosChargen tppc WITH (ReadUncommitted)")
                sqlSelect.Append(" ON tppc.Mandant = tpp.Mandant AND tppc.Versandeinheit = tpp.Versandeinheit AND tppc.Belegjahr = tpp.Belegjahr AND tppc.StID = tpp.StID")
                sqlSelect.AppendFormat(" WHERE {0}", sqlParams.ToString)

                Using palPosCharge As IGenericReader = man.MainDevice.GenericConnection _
                 .ExecuteReader(sqlSelect.ToString)
                    Do While palPosCharge.Read
                        Dim charge As New ChargenEintrag
                        charge.Charge = palPosCharge.GetString("Charge")
                        charge.Menge = palPosCharge.GetDecimal("ChargeMenge")
                        palPos.ChargenCollection.Add(charge)
                    Loop
                End Using

                'Seriennummern ermitteln
                sqlSelect = New System.Text.StringBuilder()
                ' Each serial row adds one SeriennummernEintrag that holds only the serial number.
                sqlSelect.Append("SELECT  tpps.Seriennummer, tpps.Menge AS SeriennummerMenge")
                sqlSelect.Append(" FROM abaPalettenPos tpp WITH (ReadUncommitted)")
                sqlSelect.Append(" INNER JOIN abaPalettenPosSerienNr tpps WITH (ReadUncommitted)")
                sqlSelect.Append(" ON tpps.Mandant = tpp.Mandant AND tpps.Versandeinheit = tpp.Versandeinheit AND tpps.Belegjahr = tpp.Belegjahr AND tpps.StID = tpp.StID")
                sqlSelect.AppendFormat(" WHERE {0}", sqlParams.ToString)

                Using palPosSerien As IGenericReader = man.MainDevice.GenericConnection _
                 .ExecuteReader(sqlSelect.ToString)
                    Do While palPosSerien.Read
                        Dim seriennummernEintrag As New SeriennummernEintrag
                        seriennummernEintrag.Seriennummer = palPosSerien.GetString("Seriennummer")
                        palPos.SeriennummernEintraege.Add(seriennummernEintrag)
                    Loop
                End Using

                'fertige Palettenposition abliefern
                Return palPos

            Catch ex As Exception
                ' The exception is rethrown unchanged, keeping its original stack trace.
                Throw
            End Try

        End Function

        ''' <summary>Ermittelt SQL-Code für einer Paletten-Position (Bestand)</summary>
        ''' <param name="man">Mandant</param>
        ''' <param name="nve">Paletten-Nummer</param>
        ''' <param name="belegjahr">Belegjahr; z.B. vprBelegjahr</param>
        ''' <param name="artikelnummer">Artikel-Nummer</param>
        ''' <param name="auspraegungId">Ausprägung-ID</param>
        ''' <param name="chargenNr">Chargen-Nummer (optional); vprChargennummer</param>
        ''' <param name="serienNr">Serien-Nummer (optional); vprSeriennummer</param>
        ''' <param name="mindestmenge">Mindestmenge</param>
        ''' <param name="inBestand">Nur Bestandspositionen berücksichtigen?</param>
        ''' <returns>SQL-Command für Reader</returns>
        ''' <remarks>TFS 5795; CR 4930</remarks>
        Friend Shared Function GetPalettePosBestandSelectCommand _
            (ByVal man As Mandant, ByVal nve As Long, ByVal belegjahr As Int16,
             ByVal artikelnummer As String, ByVal auspraegungId As Integer,
             ByVal chargenNr As String, ByVal serienNr As String,
             ByVal mindestmenge As Decimal, ByVal inBestand As Boolean) As IGenericCommand

            Dim sqlSelect As System.Text.StringBuilder
            Dim sqlParams As IGenericCommand
            Try
                ' The query is built but not executed. The caller runs the returned command and
                ' owns any reader it produces.
                sqlSelect = New System.Text.StringBuilder()
                sqlSelect.Append("SELECT tpp.StID, tpp.ReferenzStID")
                sqlSelect.Append(", tp.IstInBestand, tp.LagerplatzID")
                sqlSelect.Append(", tpp.MengeBasis")
                sqlSelect.Append(", tppc.Charge, tppc.Menge AS ChargeMenge")
                sqlSelect.Append(", tpps.Seriennummer, tpps.Menge AS SeriennummerMenge")
                sqlSelect.Append(" FROM abaPaletten tp WITH (ReadUncommitted)")
                sqlSelect.Append(" INNER JOIN abaPalettenPos tpp WITH (ReadUncommitted)")
                sqlSelect.Append(" ON tpp.Mandant = tp.Mandant AND tpp.Versandeinheit = tp.Versandeinheit AND tpp.Belegjahr = tp.Belegjahr")
                ' Batches and serial numbers are left-joined, so a position without them still
                ' returns one row with null batch and serial columns. A position with two batches
                ' and three serial numbers returns six rows, one for each combination.
                sqlSelect.Append(" LEFT JOIN abaPalettenPosChargen tppc WITH (ReadUncommitted)")
                sqlSelect.Append(" ON tppc.Mandant = tpp.Mandant AND tppc.Versandeinheit = tpp.Versandeinheit AND tppc.Belegjahr = tpp.Belegjahr AND tppc.StID = tpp.StID")
                sqlSelect.Append(" LEFT JOIN abaPalettenPosSerienNr tpps WITH (ReadUncommitted)")
                sqlSelect.Append(" ON tpps.Mandant = tpp.Mandant AND tpps.Versandeinheit = tpp.Versandeinheit AND tpps.Belegjahr = tpp.Belegjahr AND tpps.StID = tpp.StID")
                sqlSelect.Append(" WHERE tpp.Mandant = @Mandant AND tpp.Versandeinheit = @Versandeinheit AND tpp.Belegjahr = @Belegjahr")
                sqlSelect.Append(" AND tpp.Artikelnummer = @Artikelnummer AND tpp.AuspraegungID = @AuspraegungID")
                ' When a batch or serial number is given, only rows whose joined batch or serial
                ' number matches stay in, so positions without one drop out.
                If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(chargenNr) Then
                    sqlSelect.Append(" AND tppc.Charge = @Charge")
                End If
                If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(serienNr) Then
                    sqlSelect.Append(" AND tpps.Seriennummer = @Seriennummer")
                End If
                ' With inBestand set, only pallets whose IstInBestand column equals -1 are kept.
                If inBestand _
                Then sqlSelect.Append(" AND tp.IstInBestand = -1")
                ' A Mindestmenge of 0 turns the quantity filter off. Otherwise the position's base
                ' quantity must reach it, and with a batch the batch quantity must too. Example:
                ' Mindestmenge 5 and positions with MengeBasis 3, 8 and 12 leave 8 and 12.
                If mindestmenge <> 0 Then
                    sqlSelect.Append(" AND tpp.MengeBasis >= @Mindestmenge")
                    If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(chargenNr) Then
                        sqlSelect.Append(" AND tppc.Menge >= @Mindestmenge")
                    End If
                End If
                ' The sort is ascending by batch quantity or base quantity, then by StID and
                ' ReferenzStID, so the smallest quantity that still qualifies comes first. In the
                ' example above, the position with 8 comes first.
                If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(chargenNr) Then
                    sqlSelect.Append(" ORDER BY tppc.Menge, tpp.StID, tpp.ReferenzStID")
                Else
                    sqlSelect.Append(" ORDER BY tpp.MengeBasis, tpp.StID, tpp.ReferenzStID")
                End If

                sqlParams = man.MainDevice.GenericConnection _
                .CreateSqlStringCommand(sqlSelect.ToString)
                ' All eight parameters are appended every time, whether or not the optional
                ' conditions in the text refer to them.
                sqlParams.AppendInParameter("Mandant", GetType(Int16), man.Id)
                sqlParams.AppendInParameter("Versandeinheit", GetType(Long), nve)
                sqlParams.AppendInParameter("Belegjahr", GetType(Int16), belegjahr)
                sqlParams.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
                sqlParams.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
                sqlParams.AppendInParameter("Charge", GetType(String), chargenNr)
                sqlParams.AppendInParameter("Seriennummer", GetType(String), serienNr)
                sqlParams.AppendInParameter("Mindestmenge", GetType(Decimal), mindestmenge)

                Return sqlParams

            Catch ex As Exception
                Throw
            End Try

        End Function

#End Region 'Palette

    End Class

End Namespace
