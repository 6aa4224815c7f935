' Looks up one article joined to one of its variant rows for a client. It returns an open reader
' positioned on that row, or Nothing after recording error 25020 in the passed state object. The
' two overridable members do nothing in this class.
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.Licensing.OfficeLine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Settings.OfficeLine

''' <summary>
''' Represents a helper to retrieve items (Artikel) from the OfficeLine database using IGenericReader.
''' </summary>
Public Class ArtikelHelperOLDataProvider

    Public Shared Function GetArtikelRecordset(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungsHandle As Integer, ByVal errors As ApplicationStateInfo) As IGenericReader
        Dim sql As New StringBuilder
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")

        ' Without the licensed variant option the requested handle is ignored and forced to 0, so
        ' only the variant row with AuspraegungId 0 can match.
        If Not LicenseService.LicenseInfo.OptionAvailable(LicenseOptionsWawi.LimitiertVariantesEin) Then
            auspraegungsHandle = 0
        End If

        sql.Append("SELECT * FROM ELBELORArtikel WITH (ReadUncommitted)")
        sql.Append(" INNER JOIN ELBELORArtikelVarianten WITH (ReadUncommitted)")
        sql.Append(" ON ELBELORArtikel.Mandant = ELBELORArtikelVarianten.Mandant")
        sql.Append(" AND ELBELORArtikel.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer")
        sql.AppendFormat(" WHERE (ELBELORArtikel.Mandant={0})", man.Id)
        ' The article number goes through SqlStrings.ToSqlString, while the client id and the
        ' handle are formatted in as numbers.
        sql.AppendFormat(" AND (ELBELORArtikel.Artikelnummer={0})", SqlStrings.ToSqlString(artikelnummer))
        sql.AppendFormat(" AND (ELBELORArtikelVarianten.AuspraegungId={0})", auspraegungsHandle)

        Try
            Dim rs As IGenericReader = man.MainDevice.GenericConnection.OpenRecordset(sql.ToString(), True)

            ' On success the reader is returned already advanced to its first row and still open,
            ' so the caller reads fields without calling Read again and closes it.
            If Not rs.Read() Then
                rs.Close()
                errors.AppendError(25020, StringHelper.ReplaceString(My.Resources.ErrorArtikelNotFound, artikelnummer))
                Return Nothing
            End If

            Return rs
        Catch ex As Exception
            Dim errText As String = String.Empty

            ' Debug mode adds the stack trace to the recorded message; the same error code 25020
            ' is used as for a missing article.
            If ConfigurationService.CommonSettings.IsDebugMode Then
                errText = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                errText = ex.Message
            End If

            errors.AppendError(25020, errText)
            Return Nothing
        End Try
    End Function


    Protected Overridable Sub FillArtikelHelper(ByVal reader As IGenericReader, ByVal artikel As ArtikelHelperOL)

    End Sub

    Public Overridable Function GetArtikelHelper(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungsHandle As Integer, ByVal errors As ApplicationStateInfo) As ArtikelHelperOL

        Return Nothing
    End Function

End Class
