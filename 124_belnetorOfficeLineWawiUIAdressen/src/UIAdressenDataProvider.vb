''' <summary>
''' Runs the lookup commands from SqlUiAdressen on the Mandant's main connection and reduces each
''' result to one value. Each method reads only the first row, so the query's ORDER BY decides which
''' match wins when several exist. No row yields 0, or an empty string for the account number. The
''' Using block disposes the reader on both return paths.
''' </summary>
Public Class UIAdressenDataProvider

    Public Shared Function getAdresseIdByEmpfaengerExtern(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal empfaengerExtern As String) As Integer

        Using rdr As Renlarex.OfficeLine.Data.IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(SqlUiAdressen.selectAdresseIdByEmpfaengerExternCommand(man, empfaengerExtern).DynamicSql)
            If rdr.Read = True Then
                Return rdr.GetInt32("Adresse")
            End If
            Return 0
        End Using

    End Function

    ''' <summary>
    ''' Runs the same query as getKontokorrentAdresseIdByEmpfaengerExtern but returns Kto instead of
    ''' Adresse from the first row.
    ''' </summary>
    Public Shared Function getKontokorrentIdByEmpfaengerExtern(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal empfaengerExtern As String, ByVal ktoArt As String) As String

        Using rdr As Renlarex.OfficeLine.Data.IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(SqlUiAdressen.selectKontokorrentIdByEmpfaengerExternCommand(man, empfaengerExtern, ktoArt).DynamicSql)
            If rdr.Read = True Then
                Return rdr.GetString("Kto")
            End If
            Return ""
        End Using

    End Function

    Public Shared Function getKontokorrentAdresseIdByEmpfaengerExtern(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal empfaengerExtern As String, ByVal ktoArt As String) As Integer

        Using rdr As Renlarex.OfficeLine.Data.IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(SqlUiAdressen.selectKontokorrentIdByEmpfaengerExternCommand(man, empfaengerExtern, ktoArt).DynamicSql)
            If rdr.Read = True Then
                Return rdr.GetInt32("Adresse")
            End If
            Return 0
        End Using

    End Function

    ''' <summary>
    ''' kto and blz are passed on unchanged here; the command builder strips their spaces.
    ''' </summary>
    Public Shared Function getBankverbindungIdByEmpfaengerExtern(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal empfaengerExtern As String, ByVal kto As String, ByVal blz As String) As Integer

        Using rdr As Renlarex.OfficeLine.Data.IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(SqlUiAdressen.selectBankverbindungIdByEmpfaengerExternCommand(man, empfaengerExtern, kto, blz).DynamicSql)
            If rdr.Read = True Then
                Return rdr.GetInt32("ID")
            End If
            Return 0
        End Using

    End Function

End Class
