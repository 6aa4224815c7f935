' Finds the accounts linked to a given account for the current client, after a non-silent license
' check. It returns them as comma-separated SQL string literals. A client property decides whether
' kto is matched against USER_Verbandskonto as text or against Sammelkto as a number.
' DisposeReader releases the reader on every path.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports System.Text

Public Class clsMain

    Public Function ErmittelnKonten(ByVal oMandant As Mandant, ByVal kto As String) As String

        Dim stb As New StringBuilder
        Dim ktoVerb As String
        Dim licErrors As ApplicationStateInfo = New ApplicationStateInfo()
        Dim lSecurityApp As abaEnum.SECURITY_APPS = abaEnum.SECURITY_APPS.SECURITY_APP_Zahlungsavis
        Dim strSQL As String
        Dim oReader As IGenericReader


        ' The license check runs before the empty-input test, so a failed check can show a message
        ' box even when kto is empty. Either failure returns an empty string.
        If Security.bLicValid(oMandant, lSecurityApp, Nothing, False, licErrors) = False Then Return String.Empty
        If Info.IsNullOrEmpty(kto) Then Return String.Empty

        If ConversionHelper.ToBoolean(oMandant.PropertyManager().GetValue(abaEnum.abaZahlungsavisManProp.VerbandskontoVerwendung)) Then
            strSQL = String.Format("SELECT Kto FROM ELBELORKontokorrent WHERE Mandant={0} And USER_Verbandskonto ={1}", oMandant.Id, SqlStrings.ToSqlString(kto))
        Else
            ' kto is converted to a 16-bit number and inserted without quotes, unlike the string
            ' branch.
            strSQL = String.Format("SELECT Kto FROM ELBELORKontokorrent WHERE Mandant = {0} AND Sammelkto = {1}", oMandant.Id, ConversionHelper.ToInt16(kto))
        End If

        oReader = Nothing

        Try
            oReader = (oMandant.MainDevice.GenericConnection.ExecuteReader(strSQL))

            While oReader.Read

                ktoVerb = oReader.GetString("Kto")
                ' Null or empty Kto values are skipped, so the list gets no empty literal.
                If Info.IsNullOrEmpty(ktoVerb) Then Continue While

                ' The comma is written before every value except the first. For example, two rows
                ' give "A,B" with each value quoted by ToSqlString and no trailing comma.
                If stb.Length > 0 Then stb.Append(",")
                stb.AppendFormat("{0}", SqlStrings.ToSqlString(ktoVerb))

            End While

        Catch ex As System.Exception
            Throw
        Finally
            ' Runs on success and when the exception is rethrown.
            DisposeReader(oReader)
        End Try

        Return stb.ToString()

    End Function

    ''' <summary>
    ''' A failing Close is ignored so that Dispose still runs.
    ''' </summary>
    Public Sub DisposeReader(ByVal reader As IGenericReader)
        If reader Is Nothing Then Return
        Try
            reader.Close()
        Catch ex As System.Exception
        Finally
            reader.Dispose()
        End Try
    End Sub

End Class
