' Reports whether a user-defined field collection contains a field with the given name, comparing
' names after ToLower so that case does not matter.
Imports Renlarex.OfficeLine.Data.Entities

Namespace Extensions
    Public Module MainEntitiesExt
        <System.Runtime.CompilerServices.Extension()> _
        Public Function ContainsField(ByVal aUserFields As UserDefinedFieldValueCollection, ByVal fieldName As String) As Boolean
            Return aUserFields.Any(Function(x) x.Name.ToLower = fieldName.ToLower)
        End Function
    End Module
End Namespace
