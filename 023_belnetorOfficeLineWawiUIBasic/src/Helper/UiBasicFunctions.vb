' Shared helper routines for the import screens. They check text length against the database
' schema, parse numbers with a given decimal sign, assign text to object members by reflection and
' build SQL filter fragments. They also encode and decode typed option values, check and archive
' files, convert a processing log into a UI protocol, allocate import ids, and create and release
' batch (Charge) records. The class holds no state, so the methods can be called in any order.
' GetOptionValueString writes a "::Typ::" marker that GetOptionListValue splits off again to
' restore the value's type. CreateCharge chains ChargeExist or ChargenItemDataProvider, then
' FreigabeStatusCharge, ArtikelChargeSofortFreigeben and ChargeFreigeben, and
' ChargeMitArtikelVarianten decides whether the variant id takes part in the lookup.
Imports System.Reflection
Imports System.Text

Imports log4net

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.abaEnum
Imports belnetor.OfficeLine.Shared
Imports belnetor.OfficeLine.Erweiterungen.Chargen

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared


Namespace Helper


''' <summary>
''' Holds only Shared members and no fields. Two generations of batch handling sit side by side: one
''' works through ChargenFactory and a direct row lookup in ELBELORChargen, the other through
''' ChargenItemDataProvider and ChargenItem objects.
''' </summary>
Public Class UiBasicFunctions


#Region "Shared"

    ''' <summary>
    ''' Compares the character count of value with the column size that the schema provider reports
    ''' for table.field. It returns True when the text is too long, and fills fehlerString with a
    ''' readable message in that case.
    ''' </summary>
    Public Shared Function OverFieldSize(man As Mandant, table As String, field As String, value As String, ByRef fehlerString As String, raiseErr As Boolean) As Boolean
        Try
            Dim valueLen As Integer
            Dim maxLen As Integer
            Dim ret As Boolean = False

            ' Len yields 0 for Nothing, so a missing value counts as zero characters and never
            ' exceeds the limit.
            valueLen = Len(value)
            maxLen = man.MainDevice.SchemaInfoProvider.TryGetDefinedColumnSize(table, field)

            ' The message is cleared before the comparison, so a caller always sees an empty
            ' string when the value fits, even if it passed in old text.
            fehlerString = String.Empty
            ' Only a strictly longer value fails. With a column size of 10, a 10-character value
            ' passes, while 11 characters give True and a message naming the field and 10.
            If valueLen > maxLen Then
                ret = True
                fehlerString = String.Format(My.Resources.errWertX0MaximalX1ZeichenZulaessig, field, maxLen)
                ' With raiseErr set, an oversize value throws OfficeLineException 250203210
                ' carrying the same message, so the method then never returns True.
                If raiseErr Then
                    Throw New OfficeLineException(250203210, fehlerString)
                End If
            End If

            Return ret
        Catch ex As Exception
            ' A bare Throw rethrows the caught exception with its original stack trace. Most
            ' methods below wrap their body in this same pass-through Catch.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Val always reads "." as the decimal point, whatever the culture, and stops at the first
    ''' character it cannot read. So any other decimal sign is first swapped for "." in the text.
    ''' Example: "12,75" with sign "," becomes "12.75" and yields 12.75. "abc" yields 0 instead of
    ''' an error.
    ''' </summary>
    Public Shared Function ConvertToDecimal(sExpr As String, sDecimalSign As String) As Decimal
        If sDecimalSign = "." Then
            ConvertToDecimal = CDec(Val(sExpr))
        Else
            ' Start position 1 and count -1 replace every occurrence of the sign.
            ' CompareMethod.Text makes the match case-insensitive for letter signs.
            sExpr = Replace(sExpr, sDecimalSign, ".", 1, -1, CompareMethod.Text)
            ConvertToDecimal = CDec(Val(sExpr))
        End If
    End Function

    ''' <summary>
    ''' Same parsing path as ConvertToDecimal, but the Val result is converted to Double.
    ''' </summary>
    Public Shared Function ConvertToDouble(sExpr As String, sDecimalSign As String) As Double
        If sDecimalSign = "." Then
            ConvertToDouble = CDbl(Val(sExpr))
        Else
            sExpr = Replace(sExpr, sDecimalSign, ".", 1, -1, CompareMethod.Text)
            ConvertToDouble = CDbl(Val(sExpr))
        End If
    End Function

    ''' <summary>
    ''' Prefers the RecordID column when the recordset has it and its value is above 0; otherwise
    ''' the row's ID is used. Example: RecordID 0 and ID 17 put 17 into the resource text together
    ''' with msg. The fallback reads ID without checking that the column exists.
    ''' </summary>
    Public Shared Function FormatUiMessage(msg As String, rsUI As IGenericRecordset) As String
        If rsUI.Contains("RecordID") AndAlso rsUI.GetInt32("RecordID") > 0 Then
            Return String.Format(My.Resources.recordText_X0__X1, rsUI.GetInt32("RecordID"), msg)
        Else
            Return String.Format(My.Resources.recordText_X0__X1, rsUI.GetInt32("ID"), msg)
        End If
    End Function

    ''' <summary>
    ''' Same message layout as the recordset overload, with the id given directly.
    ''' </summary>
    Public Shared Function FormatUiMessage(msg As String, id As Integer) As String
        Return String.Format(My.Resources.recordText_X0__X1, id, msg)
    End Function

#End Region

    ''' <summary>
    ''' Assigns a value to a field or property found by name, converting text to the member's
    ''' primitive type. Returns True once the value is assigned, False when the text does not parse.
    ''' </summary>
    Public Shared Function SetPublicValue(zielObject As Object, zielEigenschaft As String, zielWert As Object) As Boolean
        Try
            Dim zielTyp As Type = zielObject.GetType
            Dim foundMember As MemberInfo
            Dim infos As MemberInfo()
            ' Looks only at public instance members first. If none match, GetMember is called with
            ' its default binding, which also returns public static members.
            infos = zielTyp.GetMember(zielEigenschaft, BindingFlags.Public Or BindingFlags.Instance)
            If infos Is Nothing OrElse infos.Length = 0 Then
                infos = zielTyp.GetMember(zielEigenschaft)
            End If
            ' Only a single match continues. Zero matches or several matches (for example
            ' overloaded members) raise the not-found exception at the Else branch.
            If Not infos Is Nothing AndAlso infos.Length = 1 Then
                foundMember = infos(0)
                ' Fields and properties share the same conversion table below. Any other member
                ' kind, such as a method or event, returns False without assigning.
                Select Case foundMember.MemberType
                    Case MemberTypes.Field
                        ' The field lookup retries with looser binding flags. If every attempt
                        ' yields Nothing, control falls past this branch to the final Return
                        ' False.
                        Dim fldInfo As FieldInfo = zielTyp.GetField(zielEigenschaft, BindingFlags.Public Or BindingFlags.SetField Or BindingFlags.Instance)
                        If fldInfo Is Nothing Then
                            fldInfo = zielTyp.GetField(zielEigenschaft, BindingFlags.Public Or BindingFlags.Instance)
                        End If
                        If fldInfo Is Nothing Then
                            fldInfo = zielTyp.GetField(zielEigenschaft)
                        End If

                        Dim fieldType As String
                        If Not fldInfo Is Nothing Then
                            fieldType = fldInfo.FieldType.Name
                            ' The field's TypeCode picks the conversion. Every branch except
                            ' Object calls zielWert.ToString(), so a Nothing value raises
                            ' NullReferenceException there. Each TryParse uses the current culture
                            ' and returns False without touching the field on failure. Example:
                            ' for an Int32 field, "42" assigns 42 and returns True, while "4.2"
                            ' returns False.
                            Select Case System.Type.GetTypeCode(fldInfo.FieldType)
                                ' TypeCode.Object covers every non-primitive type, including
                                ' Nullable types, enums' wrappers aside, and classes. Here
                                ' zielWert is passed through unconverted and must already match
                                ' the field type, or reflection's SetValue throws
                                ' ArgumentException.
                                Case System.TypeCode.Object
                                    fldInfo.SetValue(zielObject, zielWert)
                                ' Boolean.TryParse accepts only "True" or "False" in any letter
                                ' case, so inputs like "1" or "ja" return False.
                                Case System.TypeCode.Boolean
                                    Dim bln As Boolean
                                    If Boolean.TryParse(zielWert.ToString(), bln) Then
                                        fldInfo.SetValue(zielObject, bln)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Byte
                                    Dim byt As Byte
                                    If Byte.TryParse(zielWert.ToString(), byt) Then
                                        fldInfo.SetValue(zielObject, byt)
                                    Else
                                        Return False
                                    End If
                                ' Char.TryParse succeeds only for a string of exactly one
                                ' character. Both "" and "ab" return False.
                                Case System.TypeCode.Char
                                    Dim ch As Char
                                    If Char.TryParse(zielWert.ToString(), ch) Then
                                        fldInfo.SetValue(zielObject, ch)
                                    Else
                                        Return False
                                    End If
                                ' Date text is read in the current culture's date format, so the
                                ' same string can parse differently on machines with other
                                ' regional settings.
                                Case System.TypeCode.DateTime
                                    Dim dat As Date
                                    If Date.TryParse(zielWert.ToString(), dat) Then
                                        fldInfo.SetValue(zielObject, dat)
                                    Else
                                        Return False
                                    End If
                                ' DBNull and Empty type codes throw an OfficeLineException instead
                                ' of returning False. A caller therefore sees an exception here,
                                ' not a parse failure.
                                Case System.TypeCode.DBNull
                                    Throw New OfficeLineException(String.Format("Datentyp '{0}' wird nicht unterstützt", fldInfo.FieldType.Name))
                                Case System.TypeCode.Decimal
                                    Dim dec As Decimal
                                    If Decimal.TryParse(zielWert.ToString(), dec) Then
                                        fldInfo.SetValue(zielObject, dec)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Double
                                    Dim dbl As Double
                                    If Double.TryParse(zielWert.ToString(), dbl) Then
                                        fldInfo.SetValue(zielObject, dbl)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Empty
                                    Throw New OfficeLineException(String.Format("Datentyp '{0}' wird nicht unterstützt", fldInfo.FieldType.Name))
                                Case System.TypeCode.Int16
                                    Dim i16 As Int16
                                    If Int16.TryParse(zielWert.ToString(), i16) Then
                                        fldInfo.SetValue(zielObject, i16)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Int32
                                    Dim i32 As Int32
                                    If Int32.TryParse(zielWert.ToString(), i32) Then
                                        fldInfo.SetValue(zielObject, i32)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Int64
                                    Dim i64 As Int64
                                    If Int64.TryParse(zielWert.ToString(), i64) Then
                                        fldInfo.SetValue(zielObject, i64)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.SByte
                                    Dim sByt As SByte
                                    If SByte.TryParse(zielWert.ToString(), sByt) Then
                                        fldInfo.SetValue(zielObject, sByt)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Single
                                    Dim sng As Single
                                    If Single.TryParse(zielWert.ToString(), sng) Then
                                        fldInfo.SetValue(zielObject, sng)
                                    Else
                                        Return False
                                    End If
                                ' Strings are assigned from ToString without parsing, so this
                                ' branch cannot return False for a non-Nothing value.
                                Case System.TypeCode.String
                                    fldInfo.SetValue(zielObject, zielWert.ToString)
                                Case System.TypeCode.UInt16
                                    Dim ui16 As UInt16
                                    If UInt16.TryParse(zielWert.ToString(), ui16) Then
                                        fldInfo.SetValue(zielObject, ui16)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.UInt32
                                    Dim ui32 As UInt32
                                    If UInt32.TryParse(zielWert.ToString(), ui32) Then
                                        fldInfo.SetValue(zielObject, ui32)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.UInt64
                                    Dim ui64 As UInt64
                                    If UInt64.TryParse(zielWert.ToString(), ui64) Then
                                        fldInfo.SetValue(zielObject, ui64)
                                    Else
                                        Return False
                                    End If
                                Case Else
                                    Throw New OfficeLineException(String.Format("Datentyp '{0}' wird nicht unterstützt", fldInfo.FieldType.Name))
                            End Select

                            ' Reached only after a branch has assigned the value; every failed
                            ' parse has already returned False.
                            Return True
                        End If

                    Case MemberTypes.Property
                        ' Like the field path, the property lookup tries public instance first and
                        ' then the default binding. Nothing here also falls through to Return
                        ' False.
                        Dim propInfo As PropertyInfo = zielTyp.GetProperty(zielEigenschaft, BindingFlags.Public Or BindingFlags.Instance)
                        If propInfo Is Nothing Then
                            propInfo = zielTyp.GetProperty(zielEigenschaft)
                        End If

                        Dim propType As String
                        If Not propInfo Is Nothing Then
                            propType = propInfo.PropertyType.Name
                            ' Same conversion table as for fields, with the same rules on parse
                            ' failure and Nothing. SetValue gets Nothing as the index, which
                            ' targets a non-indexed property.
                            Select Case System.Type.GetTypeCode(propInfo.PropertyType)
                                Case System.TypeCode.Object
                                    propInfo.SetValue(zielObject, zielWert, Nothing)
                                Case System.TypeCode.Boolean
                                    Dim bln As Boolean
                                    If Boolean.TryParse(zielWert.ToString(), bln) Then
                                        propInfo.SetValue(zielObject, bln, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Byte
                                    Dim byt As Byte
                                    If Byte.TryParse(zielWert.ToString(), byt) Then
                                        propInfo.SetValue(zielObject, byt, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Char
                                    Dim ch As Char
                                    If Char.TryParse(zielWert.ToString(), ch) Then
                                        propInfo.SetValue(zielObject, ch, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.DateTime
                                    Dim dat As Date
                                    If Date.TryParse(zielWert.ToString(), dat) Then
                                        propInfo.SetValue(zielObject, dat, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.DBNull
                                    Throw New OfficeLineException(String.Format("Datentyp '{0}' wird nicht unterstützt", propInfo.PropertyType.Name))
                                Case System.TypeCode.Decimal
                                    Dim dec As Decimal
                                    If Decimal.TryParse(zielWert.ToString(), dec) Then
                                        propInfo.SetValue(zielObject, dec, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Double
                                    Dim dbl As Double
                                    If Double.TryParse(zielWert.ToString(), dbl) Then
                                        propInfo.SetValue(zielObject, dbl, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Empty
                                    Throw New OfficeLineException(String.Format("Datentyp '{0}' wird nicht unterstützt", propInfo.PropertyType.Name))
                                Case System.TypeCode.Int16
                                    Dim i16 As Int16
                                    If Int16.TryParse(zielWert.ToString(), i16) Then
                                        propInfo.SetValue(zielObject, i16, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Int32
                                    Dim i32 As Int32
                                    If Int32.TryParse(zielWert.ToString(), i32) Then
                                        propInfo.SetValue(zielObject, i32, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Int64
                                    Dim i64 As Int64
                                    If Int64.TryParse(zielWert.ToString(), i64) Then
                                        propInfo.SetValue(zielObject, i64, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.SByte
                                    Dim sByt As SByte
                                    If SByte.TryParse(zielWert.ToString(), sByt) Then
                                        propInfo.SetValue(zielObject, sByt, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.Single
                                    Dim sng As Single
                                    If Single.TryParse(zielWert.ToString(), sng) Then
                                        propInfo.SetValue(zielObject, sng, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.String
                                    propInfo.SetValue(zielObject, zielWert.ToString, Nothing)
                                Case System.TypeCode.UInt16
                                    Dim ui16 As UInt16
                                    If UInt16.TryParse(zielWert.ToString(), ui16) Then
                                        propInfo.SetValue(zielObject, ui16, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.UInt32
                                    Dim ui32 As UInt32
                                    If UInt32.TryParse(zielWert.ToString(), ui32) Then
                                        propInfo.SetValue(zielObject, ui32, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case System.TypeCode.UInt64
                                    Dim ui64 As UInt64
                                    If UInt64.TryParse(zielWert.ToString(), ui64) Then
                                        propInfo.SetValue(zielObject, ui64, Nothing)
                                    Else
                                        Return False
                                    End If
                                Case Else
                                    Throw New OfficeLineException(String.Format("Datentyp '{0}' wird nicht unterstützt", propInfo.PropertyType.Name))
                            End Select

                            Return True
                        End If

                    Case Else
                        ' Methods, events, nested types and other member kinds cannot take a
                        ' value, so they are reported as False rather than as an error.
                        Return False

                End Select
            Else
                ' The message names both the requested member and the target type name, for the
                ' zero-match and multi-match cases.
                Throw New OfficeLineException(String.Format(My.Resources.errPropertyX0ForTypeX1NotFound, zielEigenschaft, zielTyp.Name))
            End If

            ' Reached when GetMember found one member but the narrower GetField or GetProperty
            ' lookup then returned Nothing.
            Return False
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Shared Function ImportDefinitionExport(man As Mandant, programmID As UIEnum.SECURITY_APPS, definition As String, filename As String, errors As ApplicationStateInfo) As String
        Try
            If man Is Nothing Then
                Throw New ArgumentNullException("man")
            End If

            If errors Is Nothing Then
                Throw New ArgumentNullException("errors")
            End If

            ' An empty filename is reported through ArgumentNullException too, the same as
            ' Nothing.
            If String.IsNullOrEmpty(filename) Then
                Throw New ArgumentNullException("filename")
            End If

            Throw New NotImplementedException

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Shared Function ImportDefinitionImport(man As Mandant, programmID As UIEnum.SECURITY_APPS, definition As String, filename As String, errors As ApplicationStateInfo) As String
        Try
            If man Is Nothing Then
                Throw New ArgumentNullException("man")
            End If

            If errors Is Nothing Then
                Throw New ArgumentNullException("errors")
            End If

            ' Arguments are checked in the same order as in ImportDefinitionExport: man, then
            ' errors, then filename.
            If String.IsNullOrEmpty(filename) Then
                Throw New ArgumentNullException("filename")
            End If

            Throw New NotImplementedException

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Splits a comma-separated list via Expression.Count and Expression.Parse and trims each
    ''' piece. Each piece is turned into an SQL literal with SqlStrings.ToSqlString and the literals
    ''' are joined with commas, for use inside an IN list.
    ''' </summary>
    Public Shared Function PrepareSqlStringValues(values As String) As String
        Dim sqlValues As String = ""

        Dim n As Short = Expression.Count(values, ",")
        For i As Short = 1 To n
            Dim v As String = Expression.Parse(values, i, ",")
            v = Trim(v)
            ' Blank pieces are dropped. Pieces "A", "" and "B" therefore give two literals,
            ' ToSqlString("A") and ToSqlString("B"), with no empty entry between them.
            If Not Info.IsNullOrEmpty(v) Then
                ' The separator is written only before the second and later literals, so the
                ' result never starts or ends with a comma. An input with no usable pieces returns
                ' "".
                If sqlValues.Length > 0 Then
                    sqlValues &= ","
                End If
                sqlValues &= SqlStrings.ToSqlString(v)
            End If
        Next

        Return sqlValues
    End Function

    ''' <summary>
    ''' Builds a WHERE fragment that is true when the column equals wert or holds wert as one
    ''' element of a comma-separated list. spaltenName is inserted into the SQL exactly as given.
    ''' </summary>
    Public Shared Function GetClauseForValueInValuelist(wert As String, spaltenName As String) As String

        Dim sb As New StringBuilder
        ' Single quotes are doubled because wert goes straight into the LIKE literals below. The
        ' equality test uses SqlStrings.ToSqlString instead.
        Dim likeWert As String = Replace(wert, "'", "''")
        '(PK_ID = 1) OR (Belegarten LIKE '%,1')  OR (Belegarten LIKE '1,%') OR (Belegarten LIKE '%,1,%')
        sb.Append("(")

        ' The exact-match test compares the column as stored, without removing spaces.
        sb.AppendFormat(" ({0} = {1})", spaltenName, SqlStrings.ToSqlString(wert))
        ' REPLACE strips every space from the column before matching, so for wert "1" a value "3,
        ' 1" matches as "3,1". "21" does not match, because a comma must stand before the 1.
        sb.AppendFormat(" OR (REPLACE({0}, ' ', '') LIKE '%,{1}')", spaltenName, likeWert)
        ' Matches wert as the first list element. "1,4" matches for wert "1", but "11,4" does not,
        ' because "1," must be the start of the column.
        sb.AppendFormat(" OR (REPLACE({0}, ' ', '') LIKE '{1},%')", spaltenName, likeWert)
        ' Matches wert between two commas. For wert "1", "3,1,4" matches.
        sb.AppendFormat(" OR (REPLACE({0}, ' ', '') LIKE '%,{1},%')", spaltenName, likeWert)

        sb.Append(")")
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Maps the classic Visual Basic type enum to a .NET type, using the classic sizes: Integer is
    ''' 16-bit and Long is 32-bit.
    ''' </summary>
    Public Shared Function GetSystemTypeOfNumber(datentyp As UIEnum.VisualBasicType) As System.Type
        Select Case datentyp
            ' Integer maps to Int16 and Long to Int32, following the classic type widths rather
            ' than .NET's Integer and Long.
            Case UIEnum.VisualBasicType.Integer
                Return GetType(Int16)
            Case UIEnum.VisualBasicType.Long
                Return GetType(Int32)
            Case UIEnum.VisualBasicType.Single
                Return GetType(Single)
            Case UIEnum.VisualBasicType.Double
                Return GetType(Double)
            ' Currency has no .NET counterpart and maps to Decimal, the same as Decimal itself.
            Case UIEnum.VisualBasicType.Currency
                Return GetType(Decimal)
            Case UIEnum.VisualBasicType.Date
                Return GetType(Date)
            Case UIEnum.VisualBasicType.String
                Return GetType(String)
            ' Object, Error, Variant, DataObject and UserDefinedType all map to Object.
            Case UIEnum.VisualBasicType.Object
                Return GetType(Object)
            Case UIEnum.VisualBasicType.Error
                Return GetType(Object)
            Case UIEnum.VisualBasicType.Boolean
                Return GetType(Boolean)
            Case UIEnum.VisualBasicType.Variant
                Return GetType(Object)
            Case UIEnum.VisualBasicType.DataObject
                Return GetType(Object)
            Case UIEnum.VisualBasicType.Decimal
                Return GetType(Decimal)
            Case UIEnum.VisualBasicType.Byte
                Return GetType(Byte)
            Case UIEnum.VisualBasicType.UserDefinedType
                Return GetType(Object)
        End Select
        ' Enum values not listed above return Nothing, so callers must allow for a missing type.
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns a value into option text. The value is first normalised through the ConversionHelper
    ''' conversion for datentyp and then formatted as text. With includeType, the type code is
    ''' appended after a "::Typ::" marker so GetOptionListValue can restore the type later.
    ''' </summary>
    Public Shared Function GetOptionValueString(value As Object, datentyp As UIEnum.VisualBasicType, includeType As Boolean) As String

        Dim typ As System.Type = GetSystemTypeOfNumber(datentyp)

        Dim wert As String = String.Empty
        Dim sRet As String = String.Empty

        Try
            ' wert holen
            Select Case datentyp
                ' Each case converts value to the declared type before formatting, so the stored
                ' text reflects datentyp rather than the runtime type of value.
                Case UIEnum.VisualBasicType.Integer
                    wert = ConversionHelper.ToString(ConversionHelper.ToInt16(value), True)
                Case UIEnum.VisualBasicType.Long
                    wert = ConversionHelper.ToString(ConversionHelper.ToInt32(value), True)
                Case UIEnum.VisualBasicType.Single
                    wert = ConversionHelper.ToString(ConversionHelper.ToSingle(value, True), True)
                Case UIEnum.VisualBasicType.Double
                    wert = ConversionHelper.ToString(ConversionHelper.ToDouble(value, True), True)
                Case UIEnum.VisualBasicType.Currency
                    wert = ConversionHelper.ToString(ConversionHelper.ToDecimal(value, True), True)
                Case UIEnum.VisualBasicType.Date
                    wert = ConversionHelper.ToString(ConversionHelper.ToDateTime(value), True)
                Case UIEnum.VisualBasicType.String
                    wert = ConversionHelper.ToString(value, True)
                Case UIEnum.VisualBasicType.Boolean
                    wert = ConversionHelper.ToString(ConversionHelper.ToBoolean(value), True)
                Case UIEnum.VisualBasicType.Decimal
                    wert = ConversionHelper.ToString(ConversionHelper.ToDecimal(value, True), True)
                Case UIEnum.VisualBasicType.Byte
                    wert = ConversionHelper.ToString(ConversionHelper.ToByte(value), True)
                ' Object, Error, Variant, DataObject and UserDefinedType are formatted directly
                ' from value without a type conversion.
                Case Else
                    wert = ConversionHelper.ToString(value, True)
            End Select

            ' The check runs on the formatted text whatever includeType is. A value containing
            ' ":=" raises OfficeLineException 25020 before any output is built.
            If InStr(wert, ":=", vbTextCompare) > 0 Then
                Throw New OfficeLineException(25020, String.Format("Die Zeichenfolge '{0}' darf nicht im Optionswert enthalten sein.", ":="))
            End If

            ' ausgabe wert erzeugen
            If includeType Then
                ' The marker itself is forbidden only when a type suffix is appended, because the
                ' reader splits at the first marker it finds.
                If InStr(wert, "::Typ::", vbTextCompare) > 0 Then
                    Throw New OfficeLineException(25020, String.Format("Die Zeichenfolge '{0}' darf nicht im Optionswert enthalten sein.", "::Typ::"))
                End If
                ' Text T with includeType gives "T::Typ::n", where n is the integer value of
                ' datentyp. For example, T "7" gives "7::Typ::" followed by that number.
                sRet = String.Format("{0}::Typ::{1}", wert, CInt(datentyp))
            Else
                sRet = wert
            End If

            Return sRet

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads one named entry from an option list with Expression.GetParameter, then splits off an
    ''' optional "::Typ::" suffix. It returns the value converted to the encoded type, or as text
    ''' when no suffix is present.
    ''' </summary>
    Public Shared Function GetOptionListValue(optionList As String, optionName As String) As Object
        Dim wert As String = String.Empty
        Dim zahl As String = String.Empty
        Dim datentyp As String = String.Empty
        Dim hasType As Boolean = False
        Dim dataType As UI.Basic.UIEnum.VisualBasicType = UIEnum.VisualBasicType.String
        Dim typpos As Integer = 0
        Dim sRet As Object = String.Empty

        Try
            ' wert holen
            wert = Expression.GetParameter(optionList, optionName, String.Empty)

            ' Typ Info suchen
            typpos = InStr(wert, "::Typ::", vbTextCompare)
            ' InStr is 1-based and returns 0 when the marker is absent. vbTextCompare also finds
            ' "::typ::" in any letter case.
            If typpos > 0 Then hasType = True

            If hasType Then
                ' Example: "7::Typ::3" has the marker at position 2. Left takes "7" and Mid starts
                ' at 2+7=9, taking "3". Only the first marker counts.
                zahl = Left(wert, typpos - 1)
                datentyp = Mid(wert, typpos + Len("::Typ::"))
                ' A non-numeric suffix makes CInt throw, and the Catch rethrows it. The Integer is
                ' assigned to the enum through implicit conversion.
                dataType = CInt(datentyp)
            Else
                ' Without a marker, dataType keeps its default of String, so the whole entry comes
                ' back as text.
                zahl = wert
            End If

            ' konvertieren 
            Select Case dataType
                ' These conversions mirror those in GetOptionValueString, so a value written with
                ' includeType comes back as the same .NET type.
                Case UIEnum.VisualBasicType.Integer
                    sRet = ConversionHelper.ToInt16(zahl)
                Case UIEnum.VisualBasicType.Long
                    sRet = ConversionHelper.ToInt32(zahl)
                Case UIEnum.VisualBasicType.Single
                    sRet = ConversionHelper.ToSingle(zahl, True)
                Case UIEnum.VisualBasicType.Double
                    sRet = ConversionHelper.ToDouble(zahl, True)
                Case UIEnum.VisualBasicType.Currency
                    sRet = ConversionHelper.ToDecimal(zahl, True)
                Case UIEnum.VisualBasicType.Date
                    sRet = ConversionHelper.ToDateTime(zahl)
                Case UIEnum.VisualBasicType.String
                    sRet = ConversionHelper.ToString(zahl, True)
                ' A value stored with type Object is read back as the raw text, as the writer
                ' stored it.
                Case UIEnum.VisualBasicType.Object
                    sRet = ConversionHelper.ToString(zahl, True)
                Case UIEnum.VisualBasicType.Boolean
                    sRet = ConversionHelper.ToBoolean(zahl)
                Case UIEnum.VisualBasicType.Decimal
                    sRet = ConversionHelper.ToDecimal(zahl, True)
                Case UIEnum.VisualBasicType.Byte
                    sRet = ConversionHelper.ToByte(zahl)
                ' Error, Variant, DataObject, UserDefinedType and any code not listed return the
                ' text unconverted.
                Case Else
                    sRet = ConversionHelper.ToString(zahl, True)
            End Select

            Return sRet

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Decides by file name extension alone; the file itself is never opened.
    ''' </summary>
    Public Shared Function IsExcelFile(filename As String) As Boolean
        ' VB's Trim turns Nothing into "", which then fails the length test below instead of
        ' throwing.
        filename = Trim(filename)
        filename = System.IO.Path.GetFileName(filename).ToUpperInvariant()

        ' Names shorter than four characters cannot end in ".xls" and return False at once.
        If Len(filename) < 4 Then
            Return False
        ElseIf String.Equals(Right(filename, 4), ".xls".ToUpperInvariant, StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        ElseIf String.Equals(Right(filename, 5), ".xlsx".ToUpperInvariant, StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Copies every entry of a processing log into a new UI protocol. The log type is chosen from
    ''' the program id, and the result is returned to the caller.
    ''' </summary>
    Public Shared Function ProtokollToUiProtokoll(man As Mandant, protokoll As belnetor.OfficeLine.Shared.Protokoll, programmId As UIEnum.SECURITY_APPS, importId As Integer, appendSource As Boolean) As belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic.UiProtokoll
        Try
            Dim protokollTyp As UIEnum.UIProtokollTypen
            Dim uiProto As belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic.UiProtokoll
            ' protokoll definition
            protokollTyp = UIEnum.UIProtokollTypen.UIProtokollTypNone
            ' Absatz, Adressen, Belege, Paletten and Pelriro map to their own log types. Any other
            ' program id gets UIProtokollTypNone rather than an error.
            Select Case programmId
                Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_ABSATZ
                    protokollTyp = UIEnum.UIProtokollTypen.UIProtokollTypAbsatz
                Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_ADRESSEN
                    protokollTyp = UIEnum.UIProtokollTypen.UIProtokollTypAdressen
                Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_BELEGE
                    protokollTyp = UIEnum.UIProtokollTypen.UIProtokollTypBelege
                Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_PALETTEN
                    protokollTyp = UIEnum.UIProtokollTypen.UIProtokollTypPaletten
                Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_PELRIRO
                    protokollTyp = UIEnum.UIProtokollTypen.UIProtokollTypPelriro
                Case Else
                    protokollTyp = UIEnum.UIProtokollTypen.UIProtokollTypNone
            End Select

            ' uiprotokoll anlegen und initialisieren
            uiProto = New belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic.UiProtokoll()
            ' Initialize is called before any entry is added, so the protocol carries the client,
            ' log type and import id from the start.
            uiProto.Initialize(man, protokollTyp, importId)

            ' protokoll items kopieren und schreiben
            For Each item In protokoll.Items()
                Dim key As String = item.Key
                Dim msg As String = item.Message

                ' With appendSource, the entry's source is added on a new line after the message,
                ' as "Source: ...". The key is kept unchanged.
                If appendSource Then
                    msg = String.Format("{0}{1}Source: {2}", item.Message, System.Environment.NewLine, item.Source)
                End If

                ' Warning and Error keep their level. Info, Verbose, Off and any other level are
                ' recorded as info entries.
                Select Case item.Severity
                    Case TraceLevel.Warning
                        uiProto.AddWarning(key, msg)
                    Case TraceLevel.Error
                        uiProto.AddError(key, msg)
                    Case Else
                        uiProto.AddInfo(key, msg)
                End Select

            Next

            Return uiProto

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Moves a file into a subfolder of its own directory. The subfolder name is also appended to
    ''' the file's base name.
    ''' </summary>
    Public Shared Sub MoveFileToArchiv(fileName As String, subDir As String)
        Try
            If String.IsNullOrWhiteSpace(fileName) Then
                Throw New ArgumentNullException("fileName")
            End If

            If String.IsNullOrWhiteSpace(subDir) Then
                Throw New ArgumentNullException("subDir")
            End If

            Dim archivFileName As String = ""

            Dim inFileInfo As New System.IO.FileInfo(fileName)
            Dim fName As String = inFileInfo.Name
            Dim dirName As String = inFileInfo.DirectoryName

            If Not String.IsNullOrWhiteSpace(subDir) Then
                ' Example: fileName "C:\in\a.csv" and subDir "done" give "C:\in\done\a_done.csv".
                archivFileName = System.IO.Path.Combine(dirName, subDir, System.IO.Path.GetFileNameWithoutExtension(fName) & "_" & subDir & inFileInfo.Extension)
                inFileInfo = New System.IO.FileInfo(archivFileName)
                ' The subfolder is created on first use, so File.Move always has an existing
                ' target directory.
                If Not System.IO.Directory.Exists(inFileInfo.DirectoryName) Then
                    System.IO.Directory.CreateDirectory(inFileInfo.DirectoryName)
                End If

                ' File.Move raises an IOException if a file with the archive name already exists,
                ' so a second archive of the same name fails.
                System.IO.File.Move(fileName, archivFileName)
            End If

            inFileInfo = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Sub

#Region "Chargen"

    ''' <summary>
    ''' Reports whether batches are keyed by article variant as well. ChargeFreigeben and
    ''' FreigabeStatusCharge use it to choose between the variant and non-variant forms.
    ''' </summary>
    Public Shared Function ChargeMitArtikelVarianten(man As Mandant) As Boolean
        Return ChargenItemDataProvider.ChargeMitArtikelVarianten(man)
    End Function

    ''' <summary>
    ''' Checks for a batch row in ELBELORChargen by client, article and batch only, whatever the
    ''' variant mode.
    ''' </summary>
    Public Shared Function ChargeExist(man As Mandant, artikel As String, charge As String) As Boolean
        If String.IsNullOrEmpty(artikel) Then
            Throw New ArgumentNullException("artikel")
        End If
        If String.IsNullOrEmpty(charge) Then
            Throw New ArgumentNullException("charge")
        End If

        Dim where As New StringBuilder
        ' The client id is inserted as a bare number, while article and batch go through
        ' SqlStrings.ToSqlString as literals.
        where.AppendFormat("(Mandant = {0})", man.Id)
        where.AppendFormat(" AND (Artikel = {0})", SqlStrings.ToSqlString(artikel))
        where.AppendFormat(" AND (Charge = {0})", SqlStrings.ToSqlString(charge))

        ' When no row matches, the function ends without a Return statement, so VB yields the
        ' default False.
        If man.MainDevice.GenericConnection.Lookup.RowExists("Charge", "ELBELORChargen", where.ToString) Then
            Return True
        Else
        End If
    End Function

#Region "Chargen < Renlarex 140, beta <= beta19"

    ''' <summary>
    ''' Creates a batch through ChargenFactory, collecting messages in a local state object.
    ''' Reservation fields are passed as empty text, zero ids and Date.MinValue.
    ''' </summary>
    Public Shared Function InsertCharge(man As Mandant, artikel As String, charge As String, verfallsdatum As Date, errors As ApplicationStateInfo) As Boolean
        If String.IsNullOrEmpty(artikel) Then
            Throw New ArgumentNullException("artikel")
        End If
        If String.IsNullOrEmpty(charge) Then
            Throw New ArgumentNullException("charge")
        End If

        Dim ret As Boolean = False
        ' Passing Nothing for errors switches the method to exception mode. Otherwise the messages
        ' are handed back through errors.
        Dim throwExc As Boolean = errors Is Nothing

        Try
            Dim udfs = man.UserDefinedFieldManager.GetUserDefinedFields("Charge")
            Dim state As New ApplicationStateInfo
            Dim lad As String = ""
            Dim reservaddr As String = ""
            Dim reservtypeID As Integer = 0
            Dim reservCustomSegmentID As Integer
            Dim reservDate As Date = Date.MinValue

            ret = ChargenFactory.ChargenFunctionsInsertCharge(man, artikel, charge, verfallsdatum, lad, reservaddr, reservtypeID, reservCustomSegmentID, reservDate, udfs, state)

            ' In exception mode, any error in the state raises OfficeLineException 25020 with the
            ' batch name and the state's summary.
            If throwExc AndAlso state.NumberOfErrors > 0 Then
                Throw New OfficeLineException(25020, String.Format(My.Resources.errCharge_X0_anlegen_fehlgeschlagen__X1, charge, state.GetDescriptionSummary()))
            End If

            ' Entries are copied only when the caller supplied errors and the state holds
            ' something.
            If Not errors Is Nothing AndAlso Not state Is Nothing AndAlso state.Count > 0 Then
                state.CopyTo(errors)
            End If

            Return ret
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates a batch if none exists yet for the article, then may release it at once. Release
    ''' follows the article's own setting first and falls back to client property 250203910.
    ''' </summary>
    Public Shared Function CreateCharge(man As Mandant, artikel As String, charge As String, verfallsdatum As Date, errors As ApplicationStateInfo) As Boolean
        If String.IsNullOrEmpty(artikel) Then
            Throw New ArgumentNullException("artikel")
        End If
        If String.IsNullOrEmpty(charge) Then
            Throw New ArgumentNullException("charge")
        End If

        Dim statusCharge As abaFREIGABE_STATUS = Nothing
        Dim setChargeFreigegeben As Boolean = False

        ' errors is always non-Nothing from here on. InsertCharge therefore never takes its
        ' exception path, and failures land only in errors, which the caller sees only if it
        ' passed its own object.
        If errors Is Nothing Then
            errors = New ApplicationStateInfo
        End If

        Try
            ' An existing batch is left as it is, with no status check, and the method returns
            ' True.
            If Not ChargeExist(man, artikel, charge) Then
                ' A failed insert returns False before any status lookup or release.
                If Not InsertCharge(man, artikel, charge, verfallsdatum, errors) Then
                    Return False
                End If

                ' Variant id 0 is used, so in variant mode the status is read for the row with
                ' AuspraegungID 0.
                statusCharge = FreigabeStatusCharge(man, artikel, 0, charge)
                ' Release is considered only for a blocked or unknown status. A batch that is
                ' already released is not touched.
                If statusCharge = abaFREIGABE_STATUS.Gesperrt _
                    OrElse statusCharge = abaFREIGABE_STATUS.Unbekannt Then

                    ' feststellen ob es auf CustomSegment „ArtikelChargeSofortFreigeben“ folgenden Wert gibt:
                    ' „1“ bedeutet Charge maschinell sofort freigeben  bei Anlage
                    ' „0“, „Leer“ bedeutet keine sofortige Freigabe bei Anlage des Chargenstammsatzes.
                    ' gibt dieses CS nicht dann: oder „1“ bedeutet Charge maschinell sofort freigeben: Ja oder nein:
                    If ArtikelChargeSofortFreigeben(man, artikel) Then
                        setChargeFreigegeben = True

                    Else
                        ' property „ChargeSofFreigeben“ von 250203910 auswerten
                        If ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203910, 0)) Then
                            setChargeFreigegeben = True
                        End If

                    End If

                    ' Messages from the release go into errors. The method returns True whether or
                    ' not the release took place.
                    If setChargeFreigegeben Then
                        ChargeFreigeben(man, artikel, 0, charge, errors)
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Any exception from the factory turns into False. Callers then fall back to client property
    ''' 250203910 instead of failing.
    ''' </summary>
    Public Shared Function ArtikelChargeSofortFreigeben(man As Mandant, artikel As String) As Boolean
        If String.IsNullOrEmpty(artikel) Then
            Throw New ArgumentNullException("artikel")
        End If

        Dim ret As Boolean
        Try
            ret = ChargenFactory.ChargenFunctionsArtikelChargeSofortFreigeben(man, artikel)
        Catch ex As Exception
            ret = False
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Releases a batch through ChargenFactory. The overload with the variant id is used only when
    ''' batches are keyed by variant.
    ''' </summary>
    Public Shared Sub ChargeFreigeben(man As Mandant, artikel As String, auspraegungId As Integer, charge As String, errors As ApplicationStateInfo)
        If String.IsNullOrEmpty(artikel) Then
            Throw New ArgumentNullException("artikel")
        End If
        If String.IsNullOrEmpty(charge) Then
            Throw New ArgumentNullException("charge")
        End If

        If ChargeMitArtikelVarianten(man) Then
            ChargenFactory.ChargenFunctionsChargeFreigeben(man, artikel, auspraegungId, charge, errors)

        Else
            ' In non-variant mode auspraegungId is ignored and the batch is released by article
            ' and batch alone.
            ChargenFactory.ChargenFunctionsChargeFreigeben(man, artikel, charge, errors)

        End If
    End Sub

    ''' <summary>
    ''' Reads the release status of one batch straight from ELBELORChargen.
    ''' </summary>
    Public Shared Function FreigabeStatusCharge(man As Mandant, artikel As String, auspraegungId As Integer, charge As String) As abaFREIGABE_STATUS
        If String.IsNullOrEmpty(artikel) Then
            Throw New ArgumentNullException("artikel")
        End If
        If String.IsNullOrEmpty(charge) Then
            Throw New ArgumentNullException("charge")
        End If

        Dim ret As abaFREIGABE_STATUS
        Dim where As String

        ' The AuspraegungID condition is added only in variant mode, matching how ChargeFreigeben
        ' picks its overload.
        If ChargeMitArtikelVarianten(man) Then
            where = String.Format("Mandant = {0} AND Artikel = {1} AND AuspraegungID = {2} AND Charge = {3}",
                                  man.Id, SqlStrings.ToSqlString(artikel), auspraegungId, SqlStrings.ToSqlString(charge))
        Else
            where = String.Format("Mandant = {0} AND Artikel = {1} AND Charge = {2}",
                                  man.Id, SqlStrings.ToSqlString(artikel), SqlStrings.ToSqlString(charge))
        End If

        ' The abaFreigabeStatus column is read as Int16 and converted to the status enum on
        ' return.
        ret = man.MainDevice.Lookup.GetInt16("abaFreigabeStatus", "ELBELORChargen", where.ToString)

        Return ret
    End Function

#End Region

#Region "Chargen >= Renlarex 150, beta >= beta20"

    ''' <summary>
    ''' Newer form of the existence check, delegating entirely to ChargenItemDataProvider with the
    ''' variant id.
    ''' </summary>
    Public Shared Function ChargeExist(man As Mandant, artikel As String, auspraegungId As Integer, charge As String) As Boolean
        Return ChargenItemDataProvider.ItemExists(man, artikel, auspraegungId, charge)
    End Function

    ''' <summary>
    ''' Newer form of CreateCharge. It loads and saves ChargenItem objects through
    ''' ChargenItemDataProvider and uses the real variant id for the status lookup and release.
    ''' </summary>
    Public Shared Function CreateCharge(man As Mandant, artikel As String, auspraegungId As Integer, charge As String, verfallsdatum As Date, errors As ApplicationStateInfo) As Boolean
        If String.IsNullOrEmpty(artikel) Then
            Throw New ArgumentNullException("artikel")
        End If
        If String.IsNullOrEmpty(charge) Then
            Throw New ArgumentNullException("charge")
        End If

        Dim statusCharge As abaFREIGABE_STATUS = Nothing
        Dim setChargeFreigegeben As Boolean = False

        If errors Is Nothing Then
            errors = New ApplicationStateInfo
        End If

        Try
            ' The variant flag is read once and passed to GetItem, so the lookup includes the
            ' variant id only when the client uses variants.
            Dim hasAuspraegungID As Boolean = ChargeMitArtikelVarianten(man)
            ' check if charge exists
            Dim item As ChargenItem = Nothing
            ' Any exception while loading is swallowed and treated as "not found", so the code
            ' goes on to create a new batch.
            Try
                item = ChargenItemDataProvider.GetItem(man, artikel, auspraegungId, charge, hasAuspraegungID)
            Catch ex As Exception

            End Try

            ' An existing batch returns True without any status check or release.
            If Not item Is Nothing Then
                Return True
            End If

            ' charge anlegen
            item = New ChargenItem(man, artikel, auspraegungId, charge)
            ' The expiry date is set before Save, so it is stored with the new record.
            item.Verfallsdatum = verfallsdatum
            ChargenItemDataProvider.Save(man, item)

            ' status der charge ermitteln
            statusCharge = FreigabeStatusCharge(man, artikel, auspraegungId, charge)
            ' Same release rule as the older CreateCharge: blocked or unknown status, then the
            ' article setting, then property 250203910. Here the status is read and released with
            ' the given variant id.
            If statusCharge = abaFREIGABE_STATUS.Gesperrt _
                OrElse statusCharge = abaFREIGABE_STATUS.Unbekannt Then

                ' feststellen ob es auf CustomSegment „ArtikelChargeSofortFreigeben“ folgenden Wert gibt:
                ' „1“ bedeutet Charge maschinell sofort freigeben  bei Anlage
                ' „0“, „Leer“ bedeutet keine sofortige Freigabe bei Anlage des Chargenstammsatzes.
                ' gibt dieses CS nicht dann: oder „1“ bedeutet Charge maschinell sofort freigeben: Ja oder nein:
                If ArtikelChargeSofortFreigeben(man, artikel) Then
                    setChargeFreigegeben = True

                Else
                    ' property „ChargeSofFreigeben“ von 250203910 auswerten
                    If ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203910, 0)) Then
                        setChargeFreigegeben = True
                    End If

                End If

                If setChargeFreigegeben Then
                    ChargeFreigeben(man, artikel, auspraegungId, charge, errors)
                End If
            End If

            ' True covers both an existing batch and a newly created one, whether or not it was
            ' released.
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Allocates a new import id from a separate counter for each program, through
    ''' BasicFunctions.GetBelnetorTan.
    ''' </summary>
    Public Shared Function GetNewImportId(man As Mandant, programmId As UIEnum.SECURITY_APPS) As Integer
        Dim id As Integer = 0

        ' Each program passes its own counter name, so ids from different programs never share a
        ' sequence.
        Select Case programmId
            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_ABSATZ
                id = Integration.BasicFunctions.GetBelnetorTan(man, "abaUIAbsatzplanung", 1)

            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_ADRESSEN
                id = Integration.BasicFunctions.GetBelnetorTan(man, "abaUIAdressen", 1)

            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_BELEGE
                id = Integration.BasicFunctions.GetBelnetorTan(man, "abaUIBelege", 1)

            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_PALETTEN
                id = Integration.BasicFunctions.GetBelnetorTan(man, "abaUIPaletten", 1)

            ' Pelriro has no counter, so the method returns 0 for it.
            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_PELRIRO
                ' reserviert

            Case Else
                ' Unlike ProtokollToUiProtokoll, which maps unknown program ids to
                ' UIProtokollTypNone, this method throws NotSupportedException for them.
                Throw New NotSupportedException(String.Format("ProgrammID '{0}' wird derzeit nicht unterstützt.", programmId))

        End Select

        Return id
    End Function


End Class

End Namespace
