' Builds the SQL commands that read, delete and insert-or-update rows of the abaSeriennummern
' table for one serial number of an article. Every command keys on Mandant, Artikelnummer and
' Seriennummer, plus AuspraegungID when variants are in use. SeriennummernItemClause produces that
' key text once, and the delete, select and save commands paste it after WHERE. The save command
' also lists the fixed columns and the item's user-defined fields, and
' SeriennummernItemFillCommand must then add one parameter for each @name that text contains.
' SeriennummerMitArtikelVarianten checks the schema for the AuspraegungID column that the variant
' key needs.
Imports System.Text
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration


Public Class SeriennummernItemSql

    ''' <summary>
    ''' Queries the database's column catalogue rather than the data, so the answer reflects the
    ''' table layout: True as soon as abaSeriennummern has a column named AuspraegungID, and False
    ''' otherwise, including when the table itself is absent.
    ''' </summary>
    Friend Shared Function SeriennummerMitArtikelVarianten(ByVal man As Mandant) As Boolean
        Dim sb As New StringBuilder()
        sb.AppendFormat("SELECT c.COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS AS c")
        sb.AppendFormat(" WHERE c.TABLE_NAME = @TABLE_NAME AND c.COLUMN_NAME = @COLUMN_NAME")

        ' Table and column names are passed as parameters because they are compared against
        ' catalogue values, not used as SQL identifiers.
        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        command.AppendInParameter("TABLE_NAME", GetType(String), "abaSeriennummern")
        command.AppendInParameter("COLUMN_NAME", GetType(String), "AuspraegungID")

        ' Only the presence of a row matters and no value is read; the Using block disposes the
        ' reader on both return paths.
        Using reader As IGenericReader = command.ExecuteReader()
            If reader.HasRows Then
                Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Takes the variant flag from the item itself, so an item flagged without variants gets a key
    ''' that lacks AuspraegungID.
    ''' </summary>
    Friend Shared Function SeriennummernItemClause(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem) As String
        Return SeriennummernItemClause(man, seriennummernItem.Artikelnummer, seriennummernItem.AuspraegungID, seriennummernItem.Seriennummer, seriennummernItem.SeriennummerMitArtikelVarianten)
    End Function
    ''' <summary>
    ''' Shorthand that always includes AuspraegungID in the key.
    ''' </summary>
    Public Shared Function SeriennummernItemClause(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal seriennummer As String) As String
        Return SeriennummernItemClause(man, artikelnummer, auspraegungId, seriennummer, True)
    End Function

    ''' <summary>
    ''' Builds the key condition as a throwaway command so its parameters are bound, then returns
    ''' the command's DynamicSql text instead of the command. With mitArtikelVarianten False the
    ''' text has three conditions and auspraegungId is ignored; with True it has four. Mandant
    ''' always comes from man.Id, so a key never matches rows of another client.
    ''' </summary>
    Public Shared Function SeriennummernItemClause(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal mitArtikelVarianten As Boolean) As String
        Dim whereClause As New StringBuilder
        If mitArtikelVarianten Then
            whereClause.Append("Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND Seriennummer = @Seriennummer")
        Else
            whereClause.Append("Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND Seriennummer = @Seriennummer")
        End If
        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(whereClause.ToString)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        ' The parameter is added only when the condition text names it, which keeps text and
        ' parameters in step.
        If mitArtikelVarianten Then
            command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        End If
        command.AppendInParameter("Seriennummer", GetType(String), seriennummer)

        ' The delete and select commands append no parameters of their own, so whatever the key
        ' needs must already be carried in this string.
        Return command.DynamicSql
    End Function


    ''' <summary>
    ''' Deletes every row matching the key; with mitArtikelVarianten False this covers rows of any
    ''' AuspraegungID that share article and serial number.
    ''' </summary>
    Friend Shared Function SeriennummernItemDeleteCommand(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal mitArtikelVarianten As Boolean) As IGenericCommand
        Dim whereClause As String = SeriennummernItemClause(man, artikelnummer, auspraegungId, seriennummer, mitArtikelVarianten)

        Dim sb As New StringBuilder
        sb.AppendFormat("DELETE FROM abaSeriennummern WHERE {0}", whereClause.ToString)

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)

        Return command
    End Function


    ''' <summary>
    ''' Emits one T-SQL batch that inserts the row when no row matches the key and otherwise updates
    ''' it, so saving the same item twice leaves a single row.
    ''' </summary>
    Friend Shared Function SeriennummernItemSaveCommand(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem) As IGenericCommand
        Dim sb As New StringBuilder

        Dim whereClause As String = SeriennummernItemClause(man, seriennummernItem)

        ' The same key text guards the insert and restricts the update.
        sb.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", "abaSeriennummern", whereClause)
        sb.Append(" BEGIN ")
        sb.AppendFormat(" INSERT INTO {0} ( ", "abaSeriennummern")
        ' The template is formatted twice: with "" it yields the column list and with "@" the
        ' parameter list. For example, "{0}Mandant , {0}Artikelnummer" becomes "Mandant ,
        ' Artikelnummer" and "@Mandant , @Artikelnummer", so columns and values line up by
        ' position.
        sb.Append(String.Format(SeriennummernItemSqlInsertCommandTemplate(man, seriennummernItem), ""))
        sb.Append(") VALUES (")
        sb.Append(String.Format(SeriennummernItemSqlInsertCommandTemplate(man, seriennummernItem), "@"))
        sb.Append(")")
        sb.Append(" END ")
        sb.Append(" ELSE ")
        sb.Append(" BEGIN ")
        sb.AppendFormat(" UPDATE {0} SET  ", "abaSeriennummern")
        ' The update leaves the key columns untouched and rewrites only Langtext, Charge and the
        ' user fields.
        sb.Append(SeriennummernItemSqlUpdateCommandText(man, seriennummernItem))
        sb.AppendFormat(" WHERE {0}", whereClause)
        sb.Append(" END ")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        ' Parameters are added after the text is built and must cover every @name used in both the
        ' insert and the update parts.
        SeriennummernItemFillCommand(man, seriennummernItem, command)

        Return command
    End Function


    ''' <summary>
    ''' Reads all columns of the matching rows. The ReadUncommitted hint lets SQL Server read
    ''' without waiting on locks, so rows from transactions not yet committed can be returned.
    ''' </summary>
    Friend Shared Function SeriennummernItemSelectCommand(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal mitArtikelVarianten As Boolean) As IGenericCommand
        Dim whereClause As New StringBuilder
        whereClause.Append(SeriennummernItemClause(man, artikelnummer, auspraegungId, seriennummer, mitArtikelVarianten))

        Dim sb As New StringBuilder
        sb.AppendFormat("SELECT * FROM abaSeriennummern WITH (ReadUncommitted) WHERE {0}", whereClause.ToString)

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)

        Return command
    End Function


    ''' <summary>
    ''' Produces a list with a {0} slot before each name, filled by the caller with "" or "@".
    ''' AuspraegungID is listed only for items with variants, matching both the key and the
    ''' parameters added by SeriennummernItemFillCommand.
    ''' </summary>
    Private Shared Function SeriennummernItemSqlInsertCommandTemplate(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem) As String
        Dim sbTemplate As New StringBuilder

        sbTemplate.Append("{0}Mandant ")
        sbTemplate.Append(", {0}Artikelnummer")
        If seriennummernItem.SeriennummerMitArtikelVarianten Then
            sbTemplate.Append(", {0}AuspraegungID")
        End If
        sbTemplate.Append(", {0}Seriennummer")
        sbTemplate.Append(", {0}Langtext")
        sbTemplate.Append(", {0}Charge")

        ' User field names go into the SQL verbatim as column names; fields the database
        ' calculates are skipped.
        For Each userProperty As UserDefinedField In seriennummernItem.UserProperties
            If DbFieldIsCalculated(userProperty.Name) Then Continue For

            sbTemplate.Append(", {0}")
            sbTemplate.Append(userProperty.Name)
        Next userProperty

        Return sbTemplate.ToString

    End Function

    Private Shared Function SeriennummernItemSqlUpdateCommandText(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem) As String
        Dim sbUpdate As New StringBuilder

        sbUpdate.Append(" Langtext = @Langtext")
        sbUpdate.Append(", Charge = @Charge")
        For Each userProperty As UserDefinedField In seriennummernItem.UserProperties
            If DbFieldIsCalculated(userProperty.Name) Then Continue For

            sbUpdate.AppendFormat(", {0} = @{0}", userProperty.Name)
        Next userProperty

        Return sbUpdate.ToString
    End Function


    Private Shared Sub SeriennummernItemFillCommand(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem, ByVal command As IGenericCommand)

        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), seriennummernItem.Artikelnummer)
        If seriennummernItem.SeriennummerMitArtikelVarianten Then
            command.AppendInParameter("AuspraegungID", GetType(Integer), seriennummernItem.AuspraegungID)
        End If
        command.AppendInParameter("Seriennummer", GetType(String), seriennummernItem.Seriennummer)
        command.AppendInParameter("Langtext", GetType(String), seriennummernItem.Langtext)
        command.AppendInParameter("Charge", GetType(String), seriennummernItem.Charge)

        For Each userProperty As UserDefinedField In seriennummernItem.UserProperties
            If DbFieldIsCalculated(userProperty.Name) Then Continue For
            ' USER_IstFreigegeben is skipped here because its value is set from FreigabeStatus
            ' below, not from the user field.
            If DbFieldIsSpecialValue(userProperty.Name) Then Continue For

            ' Each field type maps to a database type, and a missing value (Nothing or DBNull)
            ' becomes a typed DBNull parameter.
            Select Case userProperty.Typ
                Case UserDefinedFieldType.Boolean, _
                    UserDefinedFieldType.OneOutOfMany
                    ' Boolean and OneOutOfMany values are stored as Short numbers.
                    If userProperty.Value Is DBNull.Value Or userProperty.Value Is Nothing Then
                        command.AppendInParameter(userProperty.Name, GetType(Short), DBNull.Value)
                    Else
                        command.AppendInParameter(userProperty.Name, GetType(Short), ConversionHelper.ToInt16(userProperty.Value))
                    End If
                Case UserDefinedFieldType.NumberWithoutDecimals
                    If userProperty.Value Is DBNull.Value Or userProperty.Value Is Nothing Then
                        command.AppendInParameter(userProperty.Name, GetType(Short), DBNull.Value)
                    Else
                        command.AppendInParameter(userProperty.Name, GetType(Int32), ConversionHelper.ToInt32(userProperty.Value))
                    End If
                Case UserDefinedFieldType.NumberWithDecimals
                    If userProperty.Value Is DBNull.Value Or userProperty.Value Is Nothing Then
                        command.AppendInParameter(userProperty.Name, GetType(Decimal), DBNull.Value)
                    Else
                        command.AppendInParameter(userProperty.Name, GetType(Decimal), ConversionHelper.ToDecimal(userProperty.Value))
                    End If
                Case UserDefinedFieldType.Date
                    ' Dates are checked with IsValidDate rather than for null, so any value it
                    ' rejects is stored as NULL.
                    If Not DateTimeHelper.IsValidDate(userProperty.Value) Then
                        command.AppendInParameter(userProperty.Name, GetType(Date), DBNull.Value)
                    Else
                        command.AppendInParameter(userProperty.Name, GetType(Date), ConversionHelper.ToDateTime(userProperty.Value))
                    End If
                Case UserDefinedFieldType.Text
                    If userProperty.Value Is DBNull.Value Or userProperty.Value Is Nothing Then
                        command.AppendInParameter(userProperty.Name, GetType(String), DBNull.Value)
                    Else
                        command.AppendInParameter(userProperty.Name, GetType(String), ConversionHelper.ToString(userProperty.Value))
                    End If
            End Select

        Next userProperty


        ' The status is written as 0 for not released, -1 for released to print, and NULL for any
        ' other status.
        If seriennummernItem.FreigabeStatus = abaEnum.abaFREIGABE_STATUS.NichtFreigegeben Then
            command.AppendInParameter("USER_IstFreigegeben", GetType(Short), CShort(0))
        ElseIf seriennummernItem.FreigabeStatus = abaEnum.abaFREIGABE_STATUS.FreigegebenZumDruck Then
            command.AppendInParameter("USER_IstFreigegeben", GetType(Short), CShort(-1))
        Else
            command.AppendInParameter("USER_IstFreigegeben", GetType(Short), DBNull.Value)
        End If

    End Sub

    ''' <summary>
    ''' Both sides are upper-cased, so the match ignores case; for example, "ABAFREIGABESTATUS" also
    ''' counts.
    ''' </summary>
    Private Shared Function DbFieldIsCalculated(ByVal fieldName As String) As Boolean
        Select Case fieldName.ToUpperInvariant

            Case "abaFreigabeStatus".ToUpperInvariant _
                , "abaArtikelSeriennummer".ToUpperInvariant

                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Uses the same case-insensitive match. Fields listed here stay in the column lists but get
    ''' their parameter from a dedicated source.
    ''' </summary>
    Private Shared Function DbFieldIsSpecialValue(ByVal fieldName As String) As Boolean
        Select Case fieldName.ToUpperInvariant

            Case "USER_IstFreigegeben".ToUpperInvariant

                Return True
        End Select

        Return False
    End Function


End Class
