Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools.Info

''' <summary>
''' Bereitstellung Methoden zum Laden und Speichern von Versandarten aus einem anderen
''' Mandanten als dem aktuellen
''' </summary>

Public Class VersandartenDataProvider

  ''' <summary>
  ''' Laden einer bestimmten Versandart
  ''' </summary>
  ''' <param name="man">Bestimmung des aktuellen Mandanten</param>
  ''' <param name="key">Schlüssel der Versandart</param>
  ''' <returns>Gefundene Versandart bzw. Nothing</returns>
  Public Shared Function LoadVersandart(ByVal man As Mandant, ByVal key As String) As abaVersandart

    Try
      Dim cmd As IGenericCommand

      ' The key check runs inside VersandartSelectCommand, so a null or empty key throws
      ' ArgumentNullException before any query is sent.
      cmd = VersandartSelectCommand(man, key)

      Using reader = cmd.ExecuteReader()
        ' Only the first row is read. If no row matches, the function returns Nothing rather than
        ' throwing.
        If reader.Read Then
          Dim versandart As New abaVersandart(man)
          versandart.Clear()
          With versandart
            .Versandart = reader.GetString("Versandart")
            .Versender = reader.GetString("Versender")
            ' Versendungsart is read as a 16-bit value and cast to the enum. The cast does not
            ' check that the value is a defined member.
            .Versendungsart = CType(reader.GetInt16("Versendungsart"), Konstanten.Versandarten)
            For Each up As UserDefinedField In .UserProperties
              ' A user field whose column is absent from the result, or NULL in this row, keeps
              ' the value it had after Clear. A missing column therefore does not raise.
              If reader.Contains(up.Name) AndAlso Not reader.IsDBNull(up.Name) Then
                up.Value = reader.GetValue(up.Name)
              End If
            Next
          End With
          Return versandart
        End If
        Return Nothing
      End Using

    Catch ex As Exception
      Throw

    End Try
  End Function

  ''' <summary>
  ''' Die übergebene Versandart in der Tabelle abaVersandarten speichern (UPDATE if exists)
  ''' </summary>
  ''' <param name="man">Bestimmung des aktuellen Mandanten</param>
  ''' <param name="versandart">Zu speichernde Versandart</param>
  Public Shared Sub SaveVersandart(ByVal man As Mandant, ByVal versandart As abaVersandart)

    Try
      Dim cmd As IGenericCommand

      cmd = VersandartenSql.SaveCommand(man, versandart)
      cmd.ExecuteNonQuery()

    Catch ex As Exception
      Throw

    End Try
  End Sub

  ''' <summary>
  ''' Versandart über Mandant und Versandart eindeutig identifiziert löschen
  ''' </summary>
  ''' <param name="man">Bestimmung des aktuellen Mandanten</param>
  ''' <param name="key">Schlüssel der Versandart</param>
  ''' <remarks>
  ''' Versandart über Mandant und Versandart eindeutig identifiziert löschen
  ''' </remarks>
  Public Shared Sub DeleteVersandart(ByVal man As Mandant, ByVal key As String)

    ' No key check here. If no row matches, nothing is deleted and nothing is reported.
    VersandartenSql.DeleteCommand(man, key).ExecuteNonQuery()

  End Sub

  ''' <summary>
  ''' Überprüfen, ob Versand bereits vorhanden 
  ''' </summary>
  ''' <param name="man">Bestimmung des aktuellen Mandanten</param>
  ''' <param name="key">Schlüssel der Versandart</param>
  Public Shared Function VersandartExists(ByVal man As Mandant, ByVal key As String) As Boolean

    Dim clause = VersandartenSql.GetClause(man, key)
    ' The clause already has the Mandant and key values rendered into its text, so it can be
    ' passed to RowExists as plain SQL.
    Return man.MainDevice.GenericConnection.Lookup.RowExists("Versandart", "abaVersandarten", clause)

  End Function

  Public Shared Function VersandartSelectCommand(ByVal man As Mandant, ByVal key As String) As IGenericCommand

    If IsNullOrEmpty(key) Then Throw New ArgumentNullException(NameOf(key), My.Resources.Resources.err_Schluessel_fuer_Versandart_nicht_angegeben)

    Return VersandartenSql.VersandartSelectCommand(man, key)
  End Function

End Class
