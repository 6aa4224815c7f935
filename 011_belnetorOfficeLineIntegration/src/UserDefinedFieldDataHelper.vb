Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

''' <summary>
''' Contains helper methods to work with DB records of OfficeLine user defined fields (Sterne-Felder).
''' </summary>
Public Class UserDefinedFieldDataHelper

    ''' <summary>
    ''' Generates a SQL code string that is suitable for an UPDATE statement.
    ''' </summary>
    ''' <example>Customer| ELBELORKunden.Eigenschaft1 = @Eigenschaft1, ELBELORKunden.Stern2 = @Stern2</example>
    ''' <param name="userFields">List of OfficeLine user defined fields</param>
    ''' <returns>SQL string</returns>
    Public Shared Function GetUpdateSqlFields(ByVal userFields As UserDefinedFieldCollection) As String
        ' With no fields an empty string comes back, so callers can test for it before adding a
        ' separator.
        If userFields.Count = 0 Then Return ""

        ' The separator has no space, so Eigenschaft1 and Stern2 give "Eigenschaft1 =
        ' @Eigenschaft1,Stern2 = @Stern2" with no table prefix.
        Const sep As String = ","
        ' The @Name placeholders must match the parameter names that AppendInParameter adds from
        ' the same field names.
        Return String.Join(sep, userFields.Select(Function(x) String.Format("{0} = @{0}", x.Name)))
    End Function

    ''' <summary>
    ''' Generates a SQL code string that is suitable for an INSERT statement.
    ''' </summary>
    ''' <example>Customer| Eigenschaft1, Stern2</example>
    ''' <param name="userFields">List of OfficeLine user defined fields</param>
    ''' <returns>SQL string</returns>
    Public Shared Function GetInsertSqlFields(ByVal userFields As UserDefinedFieldCollection, ByVal param As String) As String
        If userFields.Count = 0 Then Return ""

        ' With param "@", Eigenschaft1 and Stern2 give "@Eigenschaft1,@Stern2".
        Return String.Join(",", userFields.Select(Function(x) String.Format("{0}{1}", param, x.Name)))
    End Function

    ''' <summary>
    ''' Appends all user defined fields as parameters to a Renlarex command object.
    ''' </summary>
    ''' <param name="userFields">List of OfficeLine user defined fields</param>
    ''' <param name="cmd">Renlarex command object</param>
    Public Shared Sub AppendInParameters(ByVal userFields As UserDefinedFieldCollection, ByVal cmd As IGenericCommand)
        ' Adds one parameter per field, in collection order.
        For Each userField In userFields
            AppendInParameter(userField, cmd)
        Next
    End Sub

    ''' <summary>
    ''' Appends a user defined field to a command object as a parameter.
    ''' </summary>
    ''' <param name="userProperty">User defined field</param>
    ''' <param name="cmd">Renlarex command object</param>
    Public Shared Sub AppendInParameter(ByVal userProperty As UserDefinedField, ByVal cmd As IGenericCommand)
        ' Check the user defined type against the internal .NET type and
        ' convert the value to the internal .NET type.

        Select Case userProperty.Typ
            ' Flag and SmallNumber both go to the command as Int16.
            Case UserDefinedFieldType.Flag, UserDefinedFieldType.SmallNumber
                ' Both a DBNull and a Nothing value become DBNull, so the parameter is always
                ' added under the field name.
                If userProperty.Value Is DBNull.Value Or userProperty.Value Is Nothing Then
                    cmd.AppendInParameter(userProperty.Name, GetType(Int16), DBNull.Value)
                Else
                    cmd.AppendInParameter(userProperty.Name, GetType(Int16), ConversionHelper.ToInt16(userProperty.Value))
                End If

            Case UserDefinedFieldType.Number
                If userProperty.Value Is DBNull.Value Or userProperty.Value Is Nothing Then
                    cmd.AppendInParameter(userProperty.Name, GetType(Int32), DBNull.Value)
                Else
                    cmd.AppendInParameter(userProperty.Name, GetType(Int32), ConversionHelper.ToInt32(userProperty.Value))
                End If

            Case UserDefinedFieldType.Price
                If userProperty.Value Is DBNull.Value Or userProperty.Value Is Nothing Then
                    cmd.AppendInParameter(userProperty.Name, GetType(Decimal), DBNull.Value)
                Else
                    cmd.AppendInParameter(userProperty.Name, GetType(Decimal), ConversionHelper.ToDecimal(userProperty.Value))
                End If

            Case UserDefinedFieldType.Dates
                ' Any value that DateTimeHelper does not accept as a date is written as DBNull
                ' instead of being converted.
                If Not DateTimeHelper.IsValidDate(userProperty.Value) Then
                    cmd.AppendInParameter(userProperty.Name, GetType(DateTime), DBNull.Value)
                Else
                    cmd.AppendInParameter(userProperty.Name, GetType(DateTime), ConversionHelper.ToDateTime(userProperty.Value))
                End If

            ' Any other field type adds no parameter, so an SQL string built from the same
            ' collection would name a parameter the command does not have.
            Case UserDefinedFieldType.Text
                If userProperty.Value Is DBNull.Value Or userProperty.Value Is Nothing Then
                    cmd.AppendInParameter(userProperty.Name, GetType(String), DBNull.Value)
                Else
                    cmd.AppendInParameter(userProperty.Name, GetType(String), ConversionHelper.ToString(userProperty.Value))
                End If
        End Select
    End Sub
End Class
