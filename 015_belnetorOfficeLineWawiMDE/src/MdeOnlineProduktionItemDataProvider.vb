''' <summary>
''' Writes each item in the list to the database in turn, one save command per item built by SqlMde
''' and disposed after execution; an empty list writes nothing.
''' </summary>
Public Class MdeOnlineProduktionItemDataProvider

    Public Shared Sub Save(man As Renlarex.OfficeLine.Engine.Mandant, mdeOnlineProduktionCollection As List(Of MdeOnlineProduktionItem))
        For Each mdeOnlineProduktionItem As MdeOnlineProduktionItem In mdeOnlineProduktionCollection
            Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = SqlMde.MdeOnlineProduktionItemSaveCommand(man, mdeOnlineProduktionItem)
            Using cmd.DbCommand
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

End Class
