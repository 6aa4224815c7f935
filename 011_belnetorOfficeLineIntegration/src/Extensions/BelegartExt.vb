Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.Core.Tools

Namespace Extensions
''' <summary>
''' defines extensions for class <see cref="Belegart"/>
''' </summary>
Public Module BelegartExt

    ''' <summary>
    ''' add UserDefinedFields to <see cref="Belegart"/>
    ''' </summary>
    Public Function UserProperties(aBelegart As Belegart, man As Mandant) As UserDefinedFieldCollection
        ' The first call of a client for an Erfassungsart and Kennzeichen fills the cache; later
        ' calls of that client return that same collection and do not query the table again.
        Return BelegartenCache.GetUserDefinedFields(man, aBelegart)
    End Function

    Private Class UserDefinedFieldsHelper

        ''' <summary>
        ''' Only purchase and sales document types are supported; any other Erfassungsart throws an
        ''' ArgumentException.
        ''' </summary>
        Private Shared Function getClassName(belegart As Belegart) As String
            If belegart.Erfassungsart = ErfassungsartEnum.ELBELOREinkauf Then
                Return "EKBelegart"
            ElseIf belegart.Erfassungsart = ErfassungsartEnum.ELBELORVerkauf Then
                Return "VKBelegart"
            Else
                Throw New ArgumentException("Belegart")
            End If
        End Function

        ''' <summary>
        ''' Must map each Erfassungsart to the table that holds the fields of the class returned by
        ''' getClassName.
        ''' </summary>
        Private Shared Function getTableName(belegart As Belegart) As String
            If belegart.Erfassungsart = ErfassungsartEnum.ELBELOREinkauf Then
                Return "KHKEKBelegarten"
            ElseIf belegart.Erfassungsart = ErfassungsartEnum.ELBELORVerkauf Then
                Return "KHKVKBelegarten"
            Else
                Throw New ArgumentException("Belegart")
            End If
        End Function

        Public Shared Function GetUserDefinedFields(man As Mandant, belegart As Belegart) As UserDefinedFieldCollection
            Dim className = getClassName(belegart)
            Dim userDefinedFields = man.UserDefinedFieldManager.GetUserDefinedFields(className)
            If Not userDefinedFields.Any() Then Return userDefinedFields

            Dim sqlBuilder As New Text.StringBuilder
            sqlBuilder.AppendFormat("SELECT {0} ", String.Join(",", userDefinedFields.Select(Function(x) x.Name)))
            sqlBuilder.AppendFormat(" FROM {0}", getTableName(belegart))
            sqlBuilder.AppendFormat(" WHERE Kennzeichen = {0}", SqlStrings.ToSqlString(belegart.Kennzeichen))

            Using oDataReader = man.MainDevice.GenericConnection.ExecuteReader(sqlBuilder.ToString())
                ' Only the first row is used. When no row matches the Kennzeichen, the fields keep
                ' the values delivered by the UserDefinedFieldManager.
                If oDataReader.Read Then

                    For Each aUserDefinedField In userDefinedFields
                        ' A field without a matching column in the result is left unchanged.
                        If oDataReader.Contains(aUserDefinedField.Name) Then
                            aUserDefinedField.Value = oDataReader.Item(aUserDefinedField.Name)
                        End If
                    Next

                End If
            End Using

            Return userDefinedFields
        End Function

    End Class

    ''' <summary>
    ''' Implements a kind of cache for Belegart's UserDefinedFields
    ''' </summary>
    Private NotInheritable Class BelegartenCache

        ' stores already fetched UserDefinedFields for each Belegart
        Private Shared ReadOnly _belegartenUserDefinedFieldsCache As New Dictionary(Of String, UserDefinedFieldCollection)

        Private Shared Function collectionKey(man As Mandant, belegart As Belegart) As String
            ' For example, client data set "Firma;1" with Erfassungsart ELBELOREinkauf and Kennzeichen "ABC"
            ' gives "Firma;1_ELBELOREinkauf_ABC", so clients, and purchase and sales types with the same
            ' Kennzeichen, stay apart.
            Return String.Format("{0}_{1}_{2}", man.DatasetName, belegart.Erfassungsart, belegart.Kennzeichen)
        End Function

        Public Shared Function GetUserDefinedFields(man As Mandant, belegart As Belegart) As UserDefinedFieldCollection
            Dim cKey = collectionKey(man, belegart)

            If _belegartenUserDefinedFieldsCache.ContainsKey(cKey) Then
                Return _belegartenUserDefinedFieldsCache(cKey)
            Else
                _belegartenUserDefinedFieldsCache.Add(cKey, UserDefinedFieldsHelper.GetUserDefinedFields(man, belegart))
                Return _belegartenUserDefinedFieldsCache(cKey)
            End If

        End Function

    End Class

End Module
End Namespace
