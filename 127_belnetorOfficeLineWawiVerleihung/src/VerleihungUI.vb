' Fills the local print table of lending stock for one document before printing.
' bPrintPrepareBeleg first gets the latest tblPrintMain ID through lGetCurrentPositionIndex and
' the next free DruckIndex for the current connection. It then queries the client's lending stock
' with non-zero quantity for one recipient through the generic connection. Each result row is
' copied into the DAO print table. Rows are keyed by connection ID, and each row gets the shared
' ID and its own running DruckIndex.
Imports Renlarex.Core.Exceptions
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Public Class VerleihungUI

    ''' <summary>
    ''' Returns False when an argument is Nothing or the stock copy fails. The DruckIndex query runs
    ''' outside the Try, so an error there is raised to the caller instead.
    ''' </summary>
    Friend Function bPrintPrepareBeleg(
        man As Mandant,
        dbTarget As DAO.Database,
        beleg As Beleg
    ) As Boolean

        Dim iDruckIndex As Integer
        Dim rs As DAO.Recordset
        Dim rsGE As IGenericRecordset = Nothing
        Dim strSQL As New Text.StringBuilder()
        Dim bReturn As Boolean
        Dim DB As DAO.Database
        Dim CurrentIndex As Integer

        If man Is Nothing Or dbTarget Is Nothing Or beleg Is Nothing Then
            Return False
        End If
        ' Every row written below carries this same ID, which ties it to the newest tblPrintMain
        ' record of the connection.
        CurrentIndex = lGetCurrentPositionIndex(man, dbTarget)
        DB = dbTarget
        bReturn = True
        iDruckIndex = 0

        ' Numbering continues after the highest DruckIndex already written for this connection:
        ' with a maximum of 4, the first new row gets 5 and the next gets 6.
        strSQL.AppendFormat("SELECT max(DruckIndex) AS MaxID FROM {0}",
                            Constants.TableNamePrintVerleihbestand)
        strSQL.AppendFormat(" WHERE ConnID = {0}", man.MultiUserServiceMain.ConnectionId.ToString())

        rs = dbTarget.OpenRecordset(strSQL.ToString())

        If Not (rs.BOF And rs.EOF) Then _
            iDruckIndex = ConversionHelper.ToInt32(rs.Fields("MaxID").Value)

        iDruckIndex += 1
        rs.Close()
        rs = Nothing

        Try
            strSQL = New Text.StringBuilder()
            strSQL.Append("SELECT DISTINCT abaVerleihbestaende.Empfaenger")
            strSQL.Append(", abaVerleihbestaende.Artikelnummer")
            strSQL.Append(", abaVerleihbestaende.Bestand")
            strSQL.Append(", abaVerleihbestaende.LetzteBewegung")
            strSQL.Append(", ELBELORArtikel.Matchcode")
            strSQL.Append(", ELBELORArtikel.Basismengeneinheit")
            strSQL.Append(", abaLadungstraeger.Ladungstraeger")
            strSQL.Append(", abaLadungstraeger.Bezeichnung")
            strSQL.Append(" FROM abaVerleihbestaende WITH (ReadUncommitted)")
            strSQL.Append("  INNER JOIN ELBELORArtikel WITH (ReadUncommitted)")
            strSQL.Append("   ON (abaVerleihbestaende.Artikelnummer = ELBELORArtikel.Artikelnummer")
            strSQL.Append("   AND abaVerleihbestaende.Mandant = ELBELORArtikel.Mandant)")
            strSQL.Append("  INNER JOIN abaLadungstraeger WITH (ReadUncommitted)")
            strSQL.Append("   ON (abaVerleihbestaende.Artikelnummer = abaLadungstraeger.Artikelnummer")
            strSQL.Append("   AND abaVerleihbestaende.Mandant = abaLadungstraeger.Mandant)")
            strSQL.AppendFormat(" WHERE abaVerleihbestaende.Mandant = {0}",
                                man.Id.ToString())
            ' The recipient comes from setting 250200084 when it is filled, otherwise from the
            ' document's A0Konto.
            If String.IsNullOrEmpty(ConversionHelper.ToString(man.PropertyManager.GetValue(250200084))) = True Then
                strSQL.AppendFormat("  AND abaVerleihbestaende.Empfaenger = {0}",
                                    SqlStrings.ToSqlString(beleg.A0Konto))
            Else
                strSQL.AppendFormat("  AND abaVerleihbestaende.Empfaenger = {0}",
                                    SqlStrings.ToSqlString(ConversionHelper.ToString(man.PropertyManager.GetValue(250200084))))
            End If

            ' Items with zero stock are left out of the printout.
            strSQL.Append("  AND abaVerleihbestaende.Bestand <> 0")

            rsGE = man.MainDevice.GenericConnection.OpenRecordset(strSQL.ToString())

            strSQL = New Text.StringBuilder()
            ' WHERE 1=2 returns no rows, giving an empty recordset with the table's columns that
            ' only serves AddNew.
            strSQL.AppendFormat("SELECT * FROM {0} WHERE 1=2",
                            Constants.TableNamePrintVerleihbestand)
            rs = DB.OpenRecordset(strSQL.ToString())

            ' Each stock row becomes one print row, and DruckIndex rises by one per row so rows
            ' stay distinct within the connection.
            Do Until rsGE.EOF Or rsGE.BOF
                rs.AddNew()
                rs.Fields("ID").Value = CurrentIndex
                rs.Fields("ConnId").Value = man.MultiUserServiceMain.ConnectionId
                rs.Fields("DruckIndex").Value = iDruckIndex
                rs.Fields("Artikelnummer").Value = rsGE("Artikelnummer")
                rs.Fields("Matchcode").Value = rsGE("Matchcode")
                rs.Fields("Ladungstraeger").Value = rsGE("Ladungstraeger")
                rs.Fields("Bezeichnung").Value = rsGE("Bezeichnung")
                rs.Fields("Bestand").Value = rsGE("Bestand")
                rs.Fields("letzteBewegung").Value = rsGE("LetzteBewegung")
                rs.Update()

                iDruckIndex += 1

                rsGE.MoveNext()
            Loop
            rsGE.Close()
            rs.Close()
        Catch ex As Exception
            bReturn = False
            If rs IsNot Nothing Then rs.Close()
        Finally
            Bfct.DisposeRecordset(rsGE)
        End Try


        Return bReturn

    End Function

    ''' <summary>
    ''' Returns the highest tblPrintMain ID for the current connection, or 0 when the query yields
    ''' no row.
    ''' </summary>
    Function lGetCurrentPositionIndex(oMan As Mandant, dbTarget As DAO.Database) As Integer

        Dim rs As DAO.Recordset
        Dim strSQL As New Text.StringBuilder()

        lGetCurrentPositionIndex = 0

        strSQL.AppendFormat("SELECT max(ID) AS MaxID FROM tblPrintMain WHERE ConnID = {0}", oMan.MultiUserServiceMain.ConnectionId.ToString())

        rs = dbTarget.OpenRecordset(strSQL.ToString())

        If Not (rs.BOF Or rs.EOF) Then
            lGetCurrentPositionIndex = ConversionHelper.ToInt32(rs.Fields("MaxID").Value)
        End If

        lGetCurrentPositionIndex += 0

        rs.Close()

    End Function

End Class
