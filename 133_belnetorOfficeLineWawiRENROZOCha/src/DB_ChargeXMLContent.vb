' Moves lot data between the database and XML files in both directions. On export, ExportXml
' writes each cached lot that has no export date yet as an uploadType file, in a folder per
' supplier code below the configured export path, and logs the file as a row in
' abaChargeXMLExport. GetExportsToUpload later reads the newest pending row of each group, and
' UpdateUploadStatus marks a row by its ExportId. On import, Import resolves the folder and reads
' every *.xml file in it, maps each lot to an own article through the supplier code and order
' number, stores one abaChargeXML row per lot or an error row for a failed file, and then backs
' the file up. getXMLContentImport reads back the newest stored import for an article, variant and
' lot, and falls back to the lot's external number if needed.
Imports Renlarex.OfficeLine.Wawi.Basic
Imports System.Text
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared
Imports System.Xml.Serialization
Imports System.IO
Imports belnetor.OfficeLine.Integration.Extensions

''' Database operations for import/export of lot information in xml files
Public Class XMLContentExportData

    ''' <summary>
    ''' Key of the all-users Mandant property that holds the root folder for exported XML files.
    ''' ExportXml reads it and throws when it is empty.
    ''' </summary>
    Public Const ManPropExportXMLPath As Integer = &HEE9CEBD '250203837

    ''' <summary>
    ''' Builds the INSERT that logs one exported file but does not run it; ExportXmlContent runs it
    ''' only after the file is written. ExportDatumUhrzeit comes from the local clock when the
    ''' command is built, and UploadDatumUhrzeit is always NULL. The lot is stored as serialized XML
    ''' so that GetXMLContentExport and GetExportsToUpload can rebuild it.
    ''' </summary>
    Public Shared Function GetXMLContenExportInsertCommand(ByVal man As Engine.Mandant, xContent As XMLContentExport) As IGenericCommand
        Dim sb As New StringBuilder("INSERT INTO abaChargeXMLExport (ExportDateiname, ExportDatumUhrzeit, ExportBenutzer, Mandant, SupplierCode, Artikel, AuspraegungId, Charge, WEArtikel, WEAuspraegungId, WECharge, XMLInhalt, UploadDatumUhrzeit, UploadStatus)")
        sb.Append(" VALUES (@ExportDateiname, @ExportDatumUhrzeit, @ExportBenutzer, @Mandant, @SupplierCode, @Artikel, @AuspraegungId, @Charge, @WEArtikel, @WEAuspraegungId, @WECharge, @XMLInhalt, @UploadDatumUhrzeit, @UploadStatus)")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)

        cmd.AppendInParameter("ExportDateiname", GetType(String), xContent.FileName)
        cmd.AppendInParameter("ExportDatumUhrzeit", GetType(DateTime), DateTime.Now)
        cmd.AppendInParameter("ExportBenutzer", GetType(String), man.Benutzer.Name)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("SupplierCode", GetType(String), xContent.SupplierCode)
        cmd.AppendInParameter("Artikel", GetType(String), xContent.Artikel)
        cmd.AppendInParameter("AuspraegungId", GetType(Integer), xContent.AuspraegungId)
        cmd.AppendInParameter("Charge", GetType(String), xContent.Charge)
        cmd.AppendInParameter("WEArtikel", GetType(String), xContent.WEArtikel)
        cmd.AppendInParameter("WEAuspraegungId", GetType(Integer), xContent.WEAuspraegungId)
        cmd.AppendInParameter("WECharge", GetType(String), xContent.WECharge)
        cmd.AppendInParameter("XMLInhalt", GetType(String), XMLHelper.SerializeObject(Of lotType)(xContent.LotType, Nothing))
        cmd.AppendInParameter("UploadDatumUhrzeit", GetType(DateTime), Nothing)
        ' GetExportsToUpload only picks rows where UploadStatus IS NULL, so a non-null status here
        ' keeps the row out of the upload queue.
        cmd.AppendInParameter("UploadStatus", GetType(String), xContent.UploadStatus)

        Return cmd
    End Function

    ''' <summary>
    ''' Returns the newest export row of each WE article/variant/lot combination for one supplier,
    ''' article, variant and lot of the current Mandant. The derived table takes
    ''' MAX(ExportDatumUhrzeit) per group, and the join keeps only rows with that timestamp. Two
    ''' rows that share the newest timestamp in a group are both returned. An empty list means
    ''' nothing was exported for this key.
    ''' </summary>
    Public Shared Function GetXMLContentExport(ByVal man As Engine.Mandant, ByVal supplierCode As String, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String) As List(Of XMLContentExport)
        Dim inhalte As New List(Of XMLContentExport)
        Dim sb As New StringBuilder

        ' readuncommitted lets the query read rows from transactions that are not yet committed,
        ' so an export that is still running can already show up.
        sb.Append("select * from abaChargeXMLExport with (readuncommitted) ")
        sb.Append("inner join (select t.Mandant, t.SupplierCode, t.Artikel, t.AuspraegungId, t.Charge, t.WEArtikel, t.WEAuspraegungId, t.WECharge, MAX(ExportDatumUhrzeit) LastExportDatumUhrZeit")
        sb.Append("			from abaChargeXMLExport t with (readuncommitted)")
        sb.Append("            WHERE t.Mandant = @Mandant AND t.Artikel = @Artikel AND t.AuspraegungId = @AuspraegungId AND t.Charge = @Charge AND t.SupplierCode = @SupplierCode")
        sb.Append("				 GROUP BY t.Mandant, t.SupplierCode, t.Artikel, t.AuspraegungId, t.Charge, t.WEArtikel, t.WEAuspraegungId, t.WECharge) lastExport")
        sb.Append("	ON abaChargeXMLExport.Mandant = lastExport.Mandant")
        sb.Append("	AND abaChargeXMLExport.SupplierCode = lastExport.SupplierCode")
        sb.Append("	AND abaChargeXMLExport.Artikel = lastExport.Artikel")
        sb.Append("	AND abaChargeXMLExport.AuspraegungId = lastExport.AuspraegungId")
        sb.Append("	AND abaChargeXMLExport.Charge = lastExport.Charge")
        sb.Append("	AND abaChargeXMLExport.WEArtikel = lastExport.WEArtikel")
        sb.Append("	AND abaChargeXMLExport.WEAuspraegungId = lastExport.WEAuspraegungId")
        sb.Append("	AND abaChargeXMLExport.WECharge = lastExport.WECharge")
        sb.Append("	AND abaChargeXMLExport.ExportDatumUhrzeit = lastExport.LastExportDatumUhrZeit")
        sb.Append(" WHERE abaChargeXMLExport.Mandant = @Mandant AND abaChargeXMLExport.Artikel = @Artikel AND abaChargeXMLExport.AuspraegungId = @AuspraegungId AND abaChargeXMLExport.Charge = @Charge ")
        sb.Append(" AND abaChargeXMLExport.SupplierCode = @SupplierCode ")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)

        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikel", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungId", GetType(Integer), auspraegungId)
        cmd.AppendInParameter("Charge", GetType(String), charge)
        cmd.AppendInParameter("SupplierCode", GetType(String), supplierCode)

        Using rdr As IGenericReader = cmd.ExecuteReader

            While rdr.Read
                Dim fileName As String = ConversionHelper.ToString(rdr.Item("ExportDateiname"))

                Dim entry As XMLContentExport
                entry = New XMLContentExport
                ' The key fields are copied from the arguments rather than read from the row,
                ' while the WE fields, the export date and the lot come from the row. FileName and
                ' ExportId are not filled in here.
                entry.Artikel = artikel
                entry.AuspraegungId = auspraegungId
                ' Keeps only the part of the lot number before the first dot: "4711.02" gives
                ' "4711", and a value without a dot stays the same. charge must not be Nothing,
                ' since Split is called on it.
                entry.Charge = ConversionHelper.ToString(charge.Split("."c)(0))
                entry.SupplierCode = supplierCode
                entry.WEArtikel = ConversionHelper.ToString(rdr.Item("WEArtikel"))
                entry.WEAuspraegungId = ConversionHelper.ToInt32(rdr.Item("WEAuspraegungId"))
                entry.WECharge = ConversionHelper.ToString(rdr.Item("WECharge"))
                entry.ExportDate = ConversionHelper.ToDateTime(rdr.Item("ExportDatumUhrzeit"))
                entry.LotType = XMLHelper.DeserializeObject(Of lotType)(ConversionHelper.ToString(rdr.Item("XMLInhalt")))

                inhalte.Add(entry)
            End While

        End Using

        Return inhalte

    End Function

    ''' <summary>
    ''' Writes a file only for cached entries whose ExportDate is still the default Date value.
    ''' GetXMLContentExport and GetExportsToUpload both fill ExportDate from the row, so entries
    ''' read back from the log are skipped. The path check runs before any file is written, so an
    ''' unset path throws OfficeLineException without side effects.
    ''' </summary>
    Public Shared Sub ExportXml(ByVal man As Engine.Mandant, contents As XMLContentCacheExport)
        Dim exportPath = man.PropertyManager.PropertiesAllUsers.GetString(ManPropExportXMLPath)

        If String.IsNullOrEmpty(exportPath) Then
            Throw New OfficeLineException(String.Format(My.Resources.Resources.errExportPathNotLegal, "<leer>"))
        End If

        For Each lst In contents.Values
            For Each entry In lst
                If entry.ExportDate = Nothing Then
                    ExportXmlContent(man, exportPath, entry)
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Writes one entry as an uploadType document holding a single lot to &lt;export
    ''' path&gt;\&lt;SupplierCode&gt;\&lt;FileName&gt;, then logs it. The file is written before the
    ''' INSERT runs, so a failed write leaves no log row, and a failed INSERT leaves the file on
    ''' disk with no row. Any exception goes up to ExportXml, which then stops handling the
    ''' remaining entries.
    ''' </summary>
    Private Shared Sub ExportXmlContent(ByVal man As Engine.Mandant, exportPath As String, content As XMLContentExport)

        Try

            Dim fileName As String = content.FileName

            Dim xmlExport As uploadType = New uploadType With {.SupplierCode = content.SupplierCode,
                                                               .Lot = {content.LotType}}
            'fill in missing picture, multipicture and video keys
            xmlExport.Lot(0).ArticlePictureKey = ChargeXMLData.GetXMLArtikelPictureKey(man, content.Artikel)
            ' Picture and video keys are always replaced from the article. Multi-picture keys
            ' already on the lot are kept and are only looked up when there are none.
            If xmlExport.Lot(0).MultiPictureKeys Is Nothing Then
                xmlExport.Lot(0).MultiPictureKeys = ChargeXMLData.GetXMLArtikelMultiPictureKeys(man, content.Artikel)
            End If
            xmlExport.Lot(0).ArticleVideoKey = ChargeXMLData.GetXMLArtikelVideoKey(man, content.Artikel)

            ' The supplier code becomes a subfolder. CreateDirectory creates any missing folders
            ' along the path and does nothing if they exist, and StreamWriter overwrites a file of
            ' the same name in that folder.
            Dim path = System.IO.Path.Combine(exportPath, xmlExport.SupplierCode)
            Dim targetDir = System.IO.Directory.CreateDirectory(path)
            Using stream = New StreamWriter(System.IO.Path.Combine(path, fileName))
                Dim serializer As XmlSerializer = New XmlSerializer(GetType(uploadType))
                serializer.Serialize(stream, xmlExport)
                stream.Close()
            End Using

            ' Because logging happens only after a successful write, abaChargeXMLExport lists only
            ' files that reached the disk.
            GetXMLContenExportInsertCommand(man, content).ExecuteNonQuery()

        Catch ex As Exception
            Throw
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Maps an account (Kto) to its supplier code through ELBELORKontokorrent, the reverse of
    ''' GetLieferantBySupplierCode in XMLContentImportData. The account is quoted with
    ''' SqlStrings.ToSqlString because the filter is built as text, not with parameters.
    ''' </summary>
    Public Shared Function GetSupplierCodeByKontokorrent(ByVal man As Engine.Mandant, ByVal kto As String) As String

        Dim filter As New StringBuilder

        filter.AppendFormat("Mandant = {0} AND Kto = {1}", man.Id, SqlStrings.ToSqlString(kto))
        Return man.MainDevice.GenericConnection.Lookup.GetString("USER_SupplierCode", "ELBELORKontokorrent", filter.ToString())

    End Function

    ''' <summary>
    ''' Passing Nothing gives the default Date, which the overload below treats as no lower bound,
    ''' so every pending export is returned.
    ''' </summary>
    Public Shared Function GetExportsToUpload(ByVal man As Engine.Mandant) As List(Of XMLContentExport)
        Return GetExportsToUpload(man, Nothing)
    End Function

    ''' <summary>
    ''' Returns export rows still waiting for upload (UploadStatus IS NULL) and keeps, per group,
    ''' the row with the newest export time. MAX is taken only over pending rows, so if a group's
    ''' newest row is already uploaded, an older pending row of that group is still returned. The WE
    ''' columns are matched NULL-safely, so groups whose WE columns are NULL are found as well.
    ''' </summary>
    Public Shared Function GetExportsToUpload(ByVal man As Engine.Mandant, ByVal exportDatumVon As Date) As List(Of XMLContentExport)
        Dim sb As New StringBuilder
        sb.Append("select * from abaChargeXMLExport with (readuncommitted) ")
        sb.Append("inner join (select t.Mandant, t.SupplierCode, t.Artikel, t.AuspraegungId, t.Charge, t.WEArtikel, t.WEAuspraegungId, t.WECharge, MAX(ExportDatumUhrzeit) LastExportDatumUhrZeit")
        sb.Append("			from abaChargeXMLExport t with (readuncommitted)")
        sb.Append("            WHERE t.Mandant = @Mandant AND UploadStatus IS NULL")
        ' The date bound goes into both the inner grouping and the outer filter, so only rows
        ' exported at or after exportDatumVon count toward the MAX and can be returned. For
        ' example, a group whose only pending row is from 08:00 returns nothing when
        ' exportDatumVon is 09:00.
        If exportDatumVon <> Nothing Then
            sb.Append("            AND ExportDatumUhrzeit >= @ExportDatumVon")
        End If
        sb.Append("				 GROUP BY t.Mandant, t.SupplierCode, t.Artikel, t.AuspraegungId, t.Charge, t.WEArtikel, t.WEAuspraegungId, t.WECharge) lastExport")
        sb.Append("	ON abaChargeXMLExport.Mandant = lastExport.Mandant")
        sb.Append("	AND abaChargeXMLExport.SupplierCode = lastExport.SupplierCode")
        sb.Append("	AND abaChargeXMLExport.Artikel = lastExport.Artikel")
        sb.Append("	AND abaChargeXMLExport.AuspraegungId = lastExport.AuspraegungId")
        sb.Append("	AND abaChargeXMLExport.Charge = lastExport.Charge")
        sb.Append("	AND (abaChargeXMLExport.WEArtikel = lastExport.WEArtikel OR (abaChargeXMLExport.WEArtikel IS NULL AND lastExport.WEArtikel IS NULL))")
        sb.Append("	AND (abaChargeXMLExport.WEAuspraegungId = lastExport.WEAuspraegungId OR (abaChargeXMLExport.WEAuspraegungId IS NULL AND lastExport.WEAuspraegungId IS NULL))")
        sb.Append("	AND (abaChargeXMLExport.WECharge = lastExport.WECharge OR (abaChargeXMLExport.WECharge IS NULL AND lastExport.WECharge IS NULL))")
        sb.Append("	AND abaChargeXMLExport.ExportDatumUhrzeit = lastExport.LastExportDatumUhrZeit")
        sb.Append(" WHERE abaChargeXMLExport.Mandant = @Mandant AND UploadStatus IS NULL ")
        If exportDatumVon <> Nothing Then
            sb.Append("  AND ExportDatumUhrzeit >= @ExportDatumVon")
        End If

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        ' The parameter is added only when the SQL text uses it, which keeps the placeholders and
        ' the parameters in step.
        If exportDatumVon <> Nothing Then
            cmd.AppendInParameter("ExportDatumVon", GetType(DateTime), exportDatumVon)
        End If

        Dim list As New List(Of XMLContentExport)

        Using rdr As IGenericReader = cmd.ExecuteReader
            While rdr.Read
                Dim entry As New XMLContentExport
                ' ExportId is read so that UpdateUploadStatus can later address this exact row.
                ' The WE fields are not loaded here.
                entry.ExportId = ConversionHelper.ToInt32(rdr.Item("ExportId"))
                entry.FileName = ConversionHelper.ToString(rdr.Item("ExportDateiname"))
                entry.Artikel = ConversionHelper.ToString(rdr.Item("Artikel"))
                entry.AuspraegungId = ConversionHelper.ToInt32(rdr.Item("AuspraegungId"))
                entry.Charge = ConversionHelper.ToString(rdr.Item("Charge"))
                entry.SupplierCode = ConversionHelper.ToString(rdr.Item("SupplierCode"))
                entry.ExportDate = ConversionHelper.ToDateTime(rdr.Item("ExportDatumUhrzeit"))
                entry.LotType = XMLHelper.DeserializeObject(Of lotType)(ConversionHelper.ToString(rdr.Item("XMLInhalt")))
                list.Add(entry)
            End While
        End Using

        Return list

    End Function

    ''' <summary>
    ''' Records the result of an upload on the log row given by content.ExportId. In this file only
    ''' GetExportsToUpload fills ExportId. Writing a non-NULL UploadStatus removes the row from
    ''' later GetExportsToUpload results.
    ''' </summary>
    Public Shared Sub UpdateUploadStatus(ByVal man As Engine.Mandant, content As XMLContentExport)
        Dim sb As New StringBuilder
        sb.Append("UPDATE abaChargeXMLExport SET UploadDatumUhrzeit = @UploadDatumUhrzeit, UploadStatus = @UploadStatus WHERE ExportId = @ExportId")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)

        cmd.AppendOaDateTimeInParameter("UploadDatumUhrzeit", content.UploadDate)
        cmd.AppendInParameter("UploadStatus", GetType(String), content.UploadStatus)
        cmd.AppendInParameter("ExportId", GetType(Integer), content.ExportId)

        cmd.ExecuteNonQuery()

    End Sub

End Class

''' <summary>
''' Imports supplier lot XML files into abaChargeXML and reads the stored lots back for an article,
''' variant and lot.
''' </summary>
Public Class XMLContentImportData


#Region "Properties"

    ''' <summary>
    ''' Key of the all-users Mandant property holding the folder that Import scans when no folder is
    ''' passed in.
    ''' </summary>
    Public Const ManPropImportXMLPath As Integer = &HEE9CEBE '250203838

#End Region

#Region "Subs"


#Region "Import"

    ''' <summary>
    ''' Imports one file: each lot becomes one abaChargeXML row, then the file is backed up with
    ''' True. Lots that fail mapping do not reach the Catch, because getXMLContentImport stores
    ''' their error in Status. The Catch handles file-level failures such as unreadable XML, a
    ''' missing Lot list or a failed INSERT. Rows inserted before such a failure remain, and one
    ''' extra error row with no article or lot data is added before the backup with False.
    ''' </summary>
    Private Shared Sub importXML(ByVal man As Engine.Mandant, ByVal importPath As String, ByVal file As String)

        Try

            ' parse file and get the contents
            Dim xContents As List(Of XMLContentImport) = getXMLContents(man, file)

            ' write the contents to the database
            For Each xContent As XMLContentImport In xContents

                getXMLContentInsertCommand(man, xContent).ExecuteNonQuery()

            Next

            ' save file
            Call XMLHelper.BackUp(importPath, file, True)

        Catch ex As Exception
            ' The inner message is appended with no separator: an outer "A." and an inner "B."
            ' give "A.B.".
            Dim message As String = ex.Message
            If ex.InnerException IsNot Nothing Then
                message += ex.InnerException.Message
            End If

            ' write to database
            getXMLContentInsertCommand(man, getXMLContentImportFromException(man, file, message)).ExecuteNonQuery()

            ' save file
            Call XMLHelper.BackUp(importPath, file, False)

        End Try

    End Sub

#End Region

#End Region

#Region "Functions"

#Region "Import"

    ''' <summary>
    ''' Reads the whole file as text and deserializes it as uploadType; a missing Lot list throws,
    ''' and importXML turns that into an error row. An empty Lot array does not throw and gives an
    ''' empty list, so no rows are written and the file is backed up as a success. The supplier code
    ''' is read once from the document root and used for every lot.
    ''' </summary>
    Private Shared Function getXMLContents(ByVal man As Engine.Mandant, ByVal fileName As String) As List(Of XMLContentImport)

        Dim xContents As New List(Of XMLContentImport)
        Dim uploadType As uploadType = XMLHelper.DeserializeObject(Of uploadType)(XMLHelper.GetStringFileContent(fileName))

        If uploadType.Lot Is Nothing Then
            Throw New Exception(My.Resources.Resources.errNoLotProvided)
        Else
            For Each lst As lotType In uploadType.Lot
                ' source item
                xContents.Add(getXMLContentImport(man, fileName, uploadType.SupplierCode, lst))
            Next
        End If

        Return xContents

    End Function

    ''' <summary>
    ''' Builds the INSERT for one import row but does not run it, stamped with the current local
    ''' time and user. ImportStatus carries the error text from Status. XMLInhalt is NULL when no
    ''' lot was mapped, as for error rows from getXMLContentImportFromException or for failed
    ''' mappings.
    ''' </summary>
    Private Shared Function getXMLContentInsertCommand(ByVal man As Engine.Mandant, xContent As XMLContentImport) As IGenericCommand

        Dim sb As New StringBuilder("INSERT INTO abaChargeXML (ImportDateiname, ImportDatumUhrzeit, SupplierCode, ImportBenutzer, Mandant, Artikel, AuspraegungId, Charge, XMLInhalt, ImportStatus)")
        sb.Append(" VALUES (@ImportDateiname, @ImportDatumUhrzeit, @SupplierCode, @ImportBenutzer, @Mandant, @Artikel, @AuspraegungId, @Charge, @XMLInhalt, @ImportStatus)")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)

        cmd.AppendInParameter("ImportDateiname", GetType(String), xContent.FileName)
        cmd.AppendInParameter("ImportDatumUhrzeit", GetType(DateTime), DateTime.Now)
        cmd.AppendInParameter("SupplierCode", GetType(String), xContent.SupplierCode)
        cmd.AppendInParameter("ImportBenutzer", GetType(String), man.Benutzer.Name)
        cmd.AppendInParameter("ImportStatus", GetType(String), xContent.Status)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikel", GetType(String), xContent.Artikel)
        cmd.AppendInParameter("AuspraegungId", GetType(Integer), xContent.AuspraegungId)
        cmd.AppendInParameter("Charge", GetType(String), xContent.Charge)
        If xContent.LotType Is Nothing Then
            cmd.AppendInParameter("XMLInhalt", GetType(String), Nothing)
        Else
            cmd.AppendInParameter("XMLInhalt", GetType(String), XMLHelper.SerializeObject(Of lotType)(xContent.LotType, Nothing))
        End If

        Return cmd

    End Function

    ''' <summary>
    ''' Maps one lot to an own article: the supplier code gives the account, then the order number
    ''' gives the article number. Any failure, including a lot without products where Products(0)
    ''' throws, is caught and its message stored in Status. Fields after the failing step stay
    ''' unset, so LotType is filled only when mapping succeeds. AuspraegungId is always 0 for
    ''' imported lots.
    ''' </summary>
    Private Shared Function getXMLContentImport(ByVal man As Engine.Mandant, ByVal fileName As String, ByVal supplierCode As String, ByVal lot As lotType) As XMLContentImport

        Dim xContent As New XMLContentImport With {.FileName = fileName}

        Try

            xContent.SupplierCode = supplierCode
            Dim lieferant As String = GetLieferantBySupplierCode(man, xContent.SupplierCode)
            If String.IsNullOrEmpty(lieferant) Then
                Throw New Exception(String.Format(My.Resources.Resources.errUnknownSupplier, xContent.SupplierCode))
            End If

            ' ProductNumber is preferred, and a blank or whitespace-only one falls back to
            ' ContractNumber. Only the first product of the lot is used.
            Dim bestellnummer As String = lot.Products(0).ProductNumber
            If String.IsNullOrWhiteSpace(bestellnummer) Then bestellnummer = lot.Products(0).ContractNumber
            Dim artikel As String = GetArtikelnummerByLieferantBestellnummer(man, lieferant, bestellnummer)
            If String.IsNullOrEmpty(artikel) Then
                Throw New Exception(String.Format(My.Resources.Resources.errUnknownBestellnummerFromSupplier, bestellnummer, lieferant))
            End If

            Dim charge As String = lot.LotNo

            xContent.Artikel = artikel
            xContent.AuspraegungId = 0
            xContent.Charge = charge
            xContent.LotType = lot

        Catch ex As Exception
            xContent.Status = ex.Message

        End Try

        Return xContent

    End Function

    ''' <summary>
    ''' Builds the error row for a failed file. Only FileName and Status are set, and man is not
    ''' used.
    ''' </summary>
    Private Shared Function getXMLContentImportFromException(ByVal man As Engine.Mandant, ByVal fileName As String, ByVal message As String) As XMLContentImport

        Dim xContent As New XMLContentImport
        xContent.FileName = fileName
        xContent.Status = message
        Return xContent

    End Function

    ''' Get Supplier by Suppliercode
    Private Shared Function GetLieferantBySupplierCode(ByVal man As Engine.Mandant, ByVal supplierCode As String) As String

        Dim filter As New StringBuilder

        ' Returns the account (Kto) whose USER_SupplierCode matches. A null or empty result makes
        ' getXMLContentImport reject the lot with errUnknownSupplier.
        filter.AppendFormat("Mandant = {0} AND USER_SupplierCode = {1}", man.Id, SqlStrings.ToSqlString(supplierCode))
        Return man.MainDevice.GenericConnection.Lookup.GetString("Kto", "ELBELORKontokorrent", filter.ToString())

    End Function

    ''' Get Artikelnummer by Lieferant and Bestellnummer
    Private Shared Function GetArtikelnummerByLieferantBestellnummer(ByVal man As Engine.Mandant, ByVal lieferant As String, ByVal bestellnummer As String) As String

        ' First tries the supplier's order number in ELBELORArtikelLieferant. If that fails, it
        ' accepts the number as an own article number when it exists in ELBELORArtikel. An empty
        ' result makes the caller reject the lot.
        Dim filter As New StringBuilder

        filter.AppendFormat("Mandant = {0} AND Lieferant = {1} AND Bestellnummer = {2}", man.Id, SqlStrings.ToSqlString(lieferant), SqlStrings.ToSqlString(bestellnummer))
        Dim artikel As String = man.MainDevice.GenericConnection.Lookup.GetString("Artikelnummer", "ELBELORArtikelLieferant", filter.ToString())

        If Not String.IsNullOrEmpty(artikel) Then Return artikel

        filter = New StringBuilder
        filter.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", man.Id, SqlStrings.ToSqlString(bestellnummer))

        If man.MainDevice.GenericConnection.Lookup.RowExists("Artikelnummer", "ELBELORArtikel", filter.ToString()) Then
            Return bestellnummer
        Else
            Return String.Empty
        End If

    End Function

#End Region

#End Region

#Region "Subs"

#Region "Import"

    ''' <summary>
    ''' Search pattern for GetFiles. String.Format with no arguments returns the text unchanged.
    ''' </summary>
    Private Shared Function GetImportXMLFilesSearchPattern() As String

        Return String.Format("*.xml")

    End Function

    ''' <summary>
    ''' Imports every matching file directly in importPath, without searching subfolders, and moves
    ''' the progress meter once per file when a Message is given. importXML handles per-file errors,
    ''' so this Catch mostly sees errors from listing the folder or from importXML's own error
    ''' handling. It rethrows with the method name as a prefix and the original as the inner
    ''' exception. The Finally removes the meter even when an exception escapes.
    ''' </summary>
    Private Shared Sub ImportXMLs(ByVal man As Engine.Mandant, ByVal importPath As String, ByVal message As Message)
        Dim filter As String = GetImportXMLFilesSearchPattern()
        Try

            Dim files As String() = IO.Directory.GetFiles(importPath, filter)
            If message IsNot Nothing Then message.DoMeterInit(My.Resources.Resources.msgImportingXMLs, files.Length)

            For Each f As String In files

                ' get file information
                Dim fileName As String = Path.GetFileName(f)

                ' do the import process
                importXML(man, importPath, f)

                If message IsNot Nothing Then message.DoMeterUpdate()

            Next
        Catch ex As Exception
            Throw New Exception(String.Format("{0}: {1}", "ImportXMLs", ex.Message), ex)
        Finally
            If message IsNot Nothing Then message.DoMeterRemove()
        End Try


    End Sub


    ''' <summary>
    ''' Lets callers store a prepared import row directly, with the same columns and timestamp as
    ''' the file import.
    ''' </summary>
    Public Shared Sub SaveImportContent(ByVal man As Engine.Mandant, content As XMLContentImport)

        getXMLContentInsertCommand(man, content).ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' An empty path makes the overload below fall back to the configured import folder.
    ''' </summary>
    Public Shared Sub Import(ByVal man As Engine.Mandant, message As Message)
        Import(man, String.Empty, message)
    End Sub

    ''' <summary>
    ''' An explicit path wins; only a null, empty or whitespace argument is replaced by the property
    ''' value. If the property is also unset, OfficeLineException is thrown before any file is
    ''' touched.
    ''' </summary>
    Public Shared Sub Import(ByVal man As Engine.Mandant, ByVal xmlImportPath As String, message As Message)
        If String.IsNullOrWhiteSpace(xmlImportPath) Then
            xmlImportPath = man.PropertyManager.PropertiesAllUsers.GetString(ManPropImportXMLPath)
        End If

        If String.IsNullOrEmpty(xmlImportPath) Then
            Throw New OfficeLineException(String.Format(My.Resources.Resources.errImportPathNotLegal, "<leer>"))
        End If

        Call ImportXMLs(man, xmlImportPath, message)

    End Sub

#End Region

#End Region

#Region "Functions"

    ''' <summary>
    ''' Returns the newest stored import for the article, variant and lot, or Nothing. If no row
    ''' matches the own lot number, the lot's USER_ChargeExtern value from KHKchargen is tried
    ''' instead, and on a hit Charge is set back to the own number. For example, for lot "C100" with
    ''' external number "EXT-9", the lookup for "C100" misses, the one for "EXT-9" finds a row, and
    ''' the result reports Charge "C100".
    ''' </summary>
    Public Shared Function getXMLContentImport(ByVal man As Engine.Mandant, artikel As String, auspraegungId As Integer, charge As String) As XMLContentImport

        Dim xImportContent As XMLContentImport = getXmlContentImportInternal(man, artikel, auspraegungId, charge)

        If xImportContent Is Nothing Then
            Dim chargeNummerExtern As String = GetChargeNummerExtern(man, artikel, auspraegungId, charge)
            If String.IsNullOrEmpty(chargeNummerExtern) Then Return Nothing

            xImportContent = getXmlContentImportInternal(man, artikel, auspraegungId, chargeNummerExtern)
            If xImportContent IsNot Nothing Then
                xImportContent.Charge = charge
            End If
        End If

        Return xImportContent

    End Function

    ''' <summary>
    ''' Reads the abaChargeXML row with the highest ImportId for the key and rebuilds the import
    ''' from it. Artikel, AuspraegungId and Charge come from the arguments, not the row, which is
    ''' why the caller can report the own lot number after searching by the external one.
    ''' </summary>
    Private Shared Function getXmlContentImportInternal(ByVal man As Engine.Mandant, artikel As String, auspraegungId As Integer, charge As String) As XMLContentImport

        Dim sb As New StringBuilder
        ' In case we change the XMLInhalt in the abaChargeXML in the future this will require changes in the following select statement
        sb.Append("SELECT TOP 1 * FROM abaChargeXML WHERE Mandant = @Mandant AND Artikel = @Artikel AND AuspraegungId = @AuspraegungId AND Charge = @Charge")
        sb.Append(" ORDER BY ImportId DESC")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikel", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungId", GetType(Int32), auspraegungId)
        cmd.AppendInParameter("Charge", GetType(String), charge)

        Using rdr As IGenericReader = cmd.ExecuteReader

            If rdr.Read Then
                Dim xml As New XMLContentImport With {.FileName = ConversionHelper.ToString(rdr.Item("ImportDateiname")),
                                                      .SupplierCode = ConversionHelper.ToString(rdr.Item("SupplierCode")),
                                                      .Artikel = artikel,
                                                      .AuspraegungId = auspraegungId,
                                                      .Charge = charge,
                                                      .LotType = XMLHelper.DeserializeObject(Of lotType)(ConversionHelper.ToString(rdr.Item("XMLInhalt"))),
                                                      .ImportDate = ConversionHelper.ToDateTime(rdr.Item("ImportDatumUhrzeit"))}
                Return xml
            Else
                Return Nothing
            End If

        End Using

    End Function

#End Region

    ''' <summary>
    ''' Looks up the lot's external number. Any exception from the lookup becomes an empty string,
    ''' which getXMLContentImport treats as no external number, and it then returns Nothing.
    ''' </summary>
    Public Shared Function GetChargeNummerExtern(man As Engine.Mandant, artikel As String, auspraegungId As Integer, charge As String) As String
        Dim filter As New StringBuilder

        filter.AppendFormat("Mandant = {0} AND Artikel = {1} AND AuspraegungId = {2} AND Charge = {3}", man.Id, SqlStrings.ToSqlString(artikel), auspraegungId, SqlStrings.ToSqlString(charge))
        Try
            Return man.MainDevice.GenericConnection.Lookup.GetString("USER_ChargeExtern", "KHKchargen", filter.ToString())
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
