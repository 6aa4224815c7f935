' Reads, fills and writes rows of table abaKomBelege for one client (Mandant), always filtered by
' Mandant and BelId. GetKomBeleg runs a SELECT, turns the first row into a KomBeleg through
' data2Object and then attaches the result pallet loaded by PalettenDataProvider. SetAdresse
' copies the fields of a stored address into a KomBeleg in memory, and Save writes it back later.
' Save opens a transaction on man.MainDevice.GenericConnection, inserts or updates the header row,
' saves every position and the result pallet, and then commits. On any failure it rolls back and
' rethrows.
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' All members are Shared and the class holds no fields, so the only state the methods share is the
''' client's connection, whose transaction Save opens and closes.
''' </summary>
Public Class KomBelegDataProvider

#Region " Methods "

#Region " SetAdresse "

    ''' <summary>
    ''' Setzt die Adresse in einem Beleg
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="komBeleg">Kommissionierbeleg</param>
    ''' <param name="adr">Adressnummer</param>
    ''' <param name="Errors">Fehlerbehandlung</param>
    ''' <returns>Erfüllt?</returns>
    ''' <remarks>Created 26.06.2012</remarks>
    Public Shared Function SetAdresse(ByVal man As Mandant, _
                                      ByVal komBeleg As KomBeleg, _
                                      ByVal adr As Integer, _
                                      ByVal Errors As ApplicationStateInfo) As Boolean
        ' Returns False in two cases: the address is missing (error 5215) or an exception is
        ' thrown (logged into Errors). In the second case komBeleg may already be partly
        ' overwritten.
        Try
            Dim adrItem As Renlarex.OfficeLine.Data.Entities.Main.AdressenItem = man.MainDevice.Entities.Adressen.GetItem(adr, man.Id, True)

            If (adrItem Is Nothing) Then
                Errors.AppendError(5215, _
                           LoadResString(5215))
                Return False
            End If

            ' The same number goes into both A0AdressNummer and A0EinmalkundeAdrNummer.
            komBeleg.A0AdressNummer = adr
            komBeleg.A0Matchcode = adrItem.Matchcode
            komBeleg.A0Anrede = adrItem.Anrede
            komBeleg.A0Name1 = adrItem.Name1
            komBeleg.A0Name2 = adrItem.Name2
            ' Only when both PostPLZ and PostOrt are empty are the delivery fields used. For
            ' example, an empty PostPLZ with PostOrt "X" still takes the whole postal address.
            If String.IsNullOrEmpty(adrItem.PostPLZ) And String.IsNullOrEmpty(adrItem.PostOrt) Then
                'Falls Postanschrift nicht weiter spezifiziert, nehmen wir die Lieferanschrift, sonst die Postanschrift
                komBeleg.A0Zusatz = adrItem.LieferZusatz
                komBeleg.A0Strasse = adrItem.LieferStrasse
                komBeleg.A0Land = adrItem.LieferLand
                komBeleg.A0Plz = adrItem.LieferPLZ
                komBeleg.A0Ort = adrItem.LieferOrt
            Else
                komBeleg.A0Zusatz = adrItem.PostZusatz
                komBeleg.A0Strasse = adrItem.PostStrasse
                komBeleg.A0Land = adrItem.PostLand
                komBeleg.A0Plz = adrItem.PostPLZ
                komBeleg.A0Ort = adrItem.PostOrt
            End If
            komBeleg.A0EinmalkundeAdrNummer = adr
            ' The empty Catch makes a missing USER_ILN field or a failed conversion harmless:
            ' EmpfaengerILN keeps its earlier value and the method still returns True.
            Try
                komBeleg.EmpfaengerILN = ConversionHelper.ToString(adrItem.UserDefinedFields("USER_ILN").Value)
            Catch
            End Try
            Return True

        Catch ex As Exception
            Global.belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            Return False
        End Try
    End Function

#End Region

#Region " GetKomBeleg "

    ''' <summary>
    ''' Selektiert einen Kommissionierbeleg und erzeugt ihn als Objekt
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="belId">Nummer des Belegs</param>
    ''' <returns>Beleg als Objekt</returns>
    ''' <remarks></remarks>
    Public Shared Function GetKomBeleg(ByVal man As Mandant, ByVal belId As Integer, ByVal errors As ApplicationStateInfo) As KomBeleg
        ' Declared outside the Try so that Finally can dispose the reader on every exit path,
        ' including the early Return Nothing.
        Dim rs As IGenericReader = Nothing
        Dim resultKomBeleg As KomBeleg = Nothing

        Try
            Dim sb As New System.Text.StringBuilder
            ' The ReadUncommitted hint lets the query see rows that another transaction has
            ' written but not yet committed.
            sb.Append("SELECT * FROM abaKomBelege WITH(ReadUncommitted) ")
            ' Both values are integers written straight into the SQL text.
            sb.AppendFormat(" WHERE (Mandant = {0})", man.Id)
            sb.AppendFormat("  AND (BelId = {0})", belId)

            rs = man.MainDevice.GenericConnection.ExecuteReader(sb.ToString)

            ' Only the first row is read, so Mandant and BelId together are treated as identifying
            ' one document.
            If rs.Read Then
                ' data2Object fills only the header columns. The result pallet is then loaded with
                ' the finished object, and if that load throws, the Catch returns Nothing.
                resultKomBeleg = data2Object(man, rs)

                'Resultpalette dieses Belegs lesen
                resultKomBeleg.ResultPalette = PalettenDataProvider.GetPalette(man, resultKomBeleg)

            Else
                ' A missing row gives error 1000 and Nothing, so callers must check the return
                ' value as well as errors.
                errors.AppendError(1000, String.Format(My.Resources.ErrorObjectInit, "KomBeleg", belId))
                Return Nothing
            End If
            Return resultKomBeleg
        Catch ex As Exception
            Global.belnetor.OfficeLine.Integration.Tools.LogError(ex, errors)
            Return Nothing
        Finally
            DisposeReader(rs)
        End Try
    End Function

#End Region

#Region " data2Object "

    ''' <summary>
    ''' Erzeugt ein Objekt von Typ KomBeleg aus den aktuellen Daten in rs
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="rs">Datenreader</param>
    ''' <returns>Initialisiertes KomBeleg-Objekt</returns>
    ''' <remarks></remarks>
    Private Shared Function data2Object(ByVal man As Mandant, ByVal rs As IGenericReader) As KomBeleg
        Try
            ' Maps the reader's current row without advancing it, converting each column through
            ' ConversionHelper. Positionen and ResultPalette are not filled here.
            Dim komBeleg As New KomBeleg(man)
            komBeleg.BelID = ConversionHelper.ToInt32(rs("BelId"))
            komBeleg.BelegKennzeichen = ConversionHelper.ToString(rs("Belegkennzeichen"))
            komBeleg.Belegjahr = ConversionHelper.ToInt16(rs("Belegjahr"))
            komBeleg.Belegdatum = ConversionHelper.ToDateTime(rs("Belegdatum"))
            komBeleg.A0AdressNummer = ConversionHelper.ToInt32(rs("A0AdressNr"))
            komBeleg.A0Empfaenger = ConversionHelper.ToString(rs("A0Empfaenger"))
            komBeleg.A0Anrede = ConversionHelper.ToString(rs("A0Anrede"))
            komBeleg.A0Name1 = ConversionHelper.ToString(rs("A0Name1"))
            komBeleg.A0Name2 = ConversionHelper.ToString(rs("A0Name2"))
            komBeleg.A0Zusatz = ConversionHelper.ToString(rs("A0Zusatz"))
            komBeleg.A0EinmalkundeAdrNummer = ConversionHelper.ToInt32(rs("A0EinmalkundeAdrNr"))
            komBeleg.A0Matchcode = ConversionHelper.ToString(rs("A0Matchcode"))
            komBeleg.A0Strasse = ConversionHelper.ToString(rs("A0Strasse"))
            komBeleg.A0Land = ConversionHelper.ToString(rs("A0Land"))
            komBeleg.A0Plz = ConversionHelper.ToString(rs("A0Plz"))
            komBeleg.A0Ort = ConversionHelper.ToString(rs("A0Ort"))
            komBeleg.EmpfaengerILN = ConversionHelper.ToString(rs("EmpfaengerILN"))
            komBeleg.Bestellnummer = ConversionHelper.ToString(rs("Bestellnummer"))
            komBeleg.FaBelID = ConversionHelper.ToInt32(rs("FaBelID"))
            komBeleg.VerursacherTyp = ConversionHelper.ToString(rs("VerursacherTyp"))
            komBeleg.VerursacherID = ConversionHelper.ToInt32(rs("VerursacherID"))
            komBeleg.VerursacherBelegnummer = ConversionHelper.ToInt32(rs("VerursacherBelegnummer"))
            ' This value is only read here. Save always overwrites Bearbeiter with the current
            ' user's name.
            komBeleg.Bearbeiter = ConversionHelper.ToString(rs("Bearbeiter"))
            Return komBeleg
        Catch
            ' Rethrows unchanged, so GetKomBeleg's handler logs the original exception.
            Throw
        End Try
    End Function

#End Region

#Region " Save "

    ''' <summary>Speichert die Kommissionierbelege</summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="komBeleg">Kommissionierbeleg</param>
    ''' <remarks>Created 02.05.2012</remarks>
    Public Shared Sub Save(ByVal man As Mandant, ByVal komBeleg As KomBeleg)

        ' True only while this Sub has an open transaction that it has not yet committed or rolled
        ' back. Catch and Finally check it, so a rollback runs only while the flag is still set.
        Dim tempIsInTransaction As Boolean

        Try
            Dim where As String
            Dim sbColumns As System.Text.StringBuilder
            Dim sbValues As System.Text.StringBuilder
            Dim sb As System.Text.StringBuilder

            Dim i As Integer
            Dim bln As Boolean = False


            ' The date and year defaults are written into komBeleg itself, before the transaction
            ' starts, so the caller sees them even if the save fails.
            If Not DateTimeHelper.IsValidDate(komBeleg.Belegdatum) Then komBeleg.Belegdatum = Today
            Dim belDate As Date = komBeleg.Belegdatum.Date
            If komBeleg.Belegjahr <= 0 Then
                ' Integer division of the period value by 1000 gives the year. For example, a
                ' period value of 2012005 yields 2012.
                komBeleg.Belegjahr = CShort(man.PeriodenManager.Perioden.Date2Periode(komBeleg.Belegdatum).Value \ 1000)
            End If
            ' The ID is drawn and every write below is issued after this point, so a commit or
            ' rollback covers the header, the positions and the pallet saves that run on this
            ' connection.
            man.MainDevice.GenericConnection.BeginTransaction()
            tempIsInTransaction = True

            If komBeleg.BelID <= 0 Then
                ' The new ID is stored on the object and stays there even if the transaction is
                ' later rolled back.
                komBeleg.BelID = BasicFunctions.GetPalettenTan(man, "abaKomBelege", 1)
            End If

            ' The same filter is used for the existence check and as the WHERE clause of the
            ' UPDATE.
            where = String.Format("(Mandant = {0}) AND (BelId = {1}) ", man.Id, komBeleg.BelID)

            ' An existing row is updated; otherwise a new row is inserted with the same values.
            If man.MainDevice.Lookup.RowExists("BelId", "abaKomBelege", where) Then

                sb = New System.Text.StringBuilder
                sb.Append(" UPDATE abaKomBelege")
                ' Text values go through SqlStrings.ToSqlString, while integer values are
                ' formatted directly into the statement.
                sb.AppendFormat(" SET Belegkennzeichen = {0}", SqlStrings.ToSqlString(komBeleg.BelegKennzeichen))
                sb.AppendFormat(", Belegjahr = {0}", komBeleg.Belegjahr)
                If DateTimeHelper.IsValidDate(komBeleg.Belegdatum) Then
                    sb.AppendFormat(", Belegdatum = {0}", DateTimeHelper.DateToAdo(komBeleg.Belegdatum))
                Else
                    ' An invalid date is stored as NULL rather than as a placeholder date.
                    sb.Append(", Belegdatum = NULL ")
                End If
                sb.AppendFormat(", A0AdressNr = {0}", SqlStrings.ToSqlString(CObj(komBeleg.A0AdressNummer)))
                sb.AppendFormat(", A0Empfaenger = {0}", SqlStrings.ToSqlString(komBeleg.A0Empfaenger))
                sb.AppendFormat(", A0Anrede = {0}", SqlStrings.ToSqlString(komBeleg.A0Anrede))
                sb.AppendFormat(", A0Name1 = {0}", SqlStrings.ToSqlString(komBeleg.A0Name1))
                sb.AppendFormat(", A0Name2 = {0}", SqlStrings.ToSqlString(komBeleg.A0Name2))
                sb.AppendFormat(", A0Zusatz = {0}", SqlStrings.ToSqlString(komBeleg.A0Zusatz))
                sb.AppendFormat(", A0EinmalkundeAdrNr = {0}", SqlStrings.ToSqlString(CObj(komBeleg.A0EinmalkundeAdrNummer)))
                sb.AppendFormat(", A0Matchcode = {0}", SqlStrings.ToSqlString(komBeleg.A0Matchcode))
                sb.AppendFormat(", A0Strasse = {0}", SqlStrings.ToSqlString(komBeleg.A0Strasse))
                sb.AppendFormat(", A0Land = {0}", SqlStrings.ToSqlString(komBeleg.A0Land))
                sb.AppendFormat(", A0Plz = {0}", SqlStrings.ToSqlString(komBeleg.A0Plz))
                sb.AppendFormat(", A0Ort = {0}", SqlStrings.ToSqlString(komBeleg.A0Ort))
                ' Records the current user as editor on every save, whatever komBeleg.Bearbeiter
                ' holds.
                sb.AppendFormat(", Bearbeiter = {0}", SqlStrings.ToSqlString(man.Benutzer.Name))
                sb.AppendFormat(", EmpfaengerILN = {0}", SqlStrings.ToSqlString(komBeleg.EmpfaengerILN))
                sb.AppendFormat(", Bestellnummer = {0}", SqlStrings.ToSqlString(komBeleg.Bestellnummer))
                sb.AppendFormat(", FaBelID = {0}", komBeleg.FaBelID)
                sb.AppendFormat(", VerursacherTyp = {0}", SqlStrings.ToSqlString(komBeleg.VerursacherTyp))
                sb.AppendFormat(", VerursacherID = {0}", komBeleg.VerursacherID)
                sb.AppendFormat(", VerursacherBelegnummer = {0}", komBeleg.VerursacherBelegnummer)

                sb.AppendFormat(" WHERE {0}", where)
                man.MainDevice.GenericConnection.ExecuteNonQuery(sb.ToString, True, False)

            Else
                'Insert

                sbColumns = New System.Text.StringBuilder

                ' The column list and the value list are built separately and must stay in the
                ' same order with the same count. Adding a column means changing both.
                sbColumns.Append("Mandant, BelId")
                sbColumns.Append(", Belegkennzeichen")
                sbColumns.Append(", Belegjahr")
                sbColumns.Append(", Belegdatum")
                sbColumns.Append(", A0AdressNr")
                sbColumns.Append(", A0Empfaenger")
                sbColumns.Append(", A0Anrede")
                sbColumns.Append(", A0Name1")
                sbColumns.Append(", A0Name2")
                sbColumns.Append(", A0Zusatz")
                sbColumns.Append(", A0EinmalkundeAdrNr")
                sbColumns.Append(", A0Matchcode")
                sbColumns.Append(", A0Strasse")
                sbColumns.Append(", A0Land")
                sbColumns.Append(", A0Plz")
                sbColumns.Append(", A0Ort")
                sbColumns.Append(", Bearbeiter")
                sbColumns.Append(", EmpfaengerILN")
                sbColumns.Append(", Bestellnummer")
                sbColumns.Append(", FaBelID")
                sbColumns.Append(", VerursacherTyp")
                sbColumns.Append(", VerursacherID")
                sbColumns.Append(", VerursacherBelegnummer")

                sbValues = New System.Text.StringBuilder
                ' Client and ID come first, matching the first two names in sbColumns.
                sbValues.AppendFormat("{0}", man.Id)
                sbValues.AppendFormat(", {0}", komBeleg.BelID)
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.BelegKennzeichen))
                sbValues.AppendFormat(", {0}", komBeleg.Belegjahr)
                If DateTimeHelper.IsValidDate(komBeleg.Belegdatum) Then
                    sbValues.AppendFormat(", {0}", DateTimeHelper.DateToAdo(komBeleg.Belegdatum))
                Else
                    ' The NULL keeps its place in the value list, so the later values stay aligned
                    ' with their columns.
                    sbValues.Append(", NULL ")
                End If
                sbValues.AppendFormat(", {0}", komBeleg.A0AdressNummer)
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.A0Empfaenger))
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.A0Anrede))
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.A0Name1))
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.A0Name2))
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.A0Zusatz))
                sbValues.AppendFormat(", {0}", komBeleg.A0EinmalkundeAdrNummer)
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.A0Matchcode))
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.A0Strasse))
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.A0Land))
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.A0Plz))
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.A0Ort))
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(man.Benutzer.Name))
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.EmpfaengerILN))
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.Bestellnummer))
                sbValues.AppendFormat(", {0}", komBeleg.FaBelID)
                sbValues.AppendFormat(", {0}", SqlStrings.ToSqlString(komBeleg.VerursacherTyp))
                sbValues.AppendFormat(", {0}", komBeleg.VerursacherID)
                sbValues.AppendFormat(", {0}", komBeleg.VerursacherBelegnummer)

                sb = New System.Text.StringBuilder
                sb.AppendFormat("INSERT INTO abaKomBelege ({0}) VALUES ({1})", sbColumns.ToString, sbValues.ToString)
                man.MainDevice.GenericConnection.ExecuteNonQuery(sb.ToString, True, False)

            End If

            ' Positions are saved after the header row exists, inside the same transaction.
            For i = 0 To (komBeleg.Positionen.Count - 1)
                ' Each position saves itself through KomBelegPositionDataProvider, and an
                ' exception there reaches the Catch below and rolls everything back.
                Dim komBelegPos As KomBelegPosition = komBeleg.Positionen(i)
                KomBelegPositionDataProvider.Save(man, komBelegPos)
            Next

            'Resultpalette erstellen
            PalettenDataProvider.Save(man, komBeleg.ResultPalette)

            'ResultPalette mit Komm-Beleg verknüpfen: abaPaletteToRef
            PalettenDataProvider.Save(man, komBeleg.ResultPalette, komBeleg)

            'PalPosMenge auf 0 setzen
            For i = 0 To (komBeleg.Positionen.Count - 1)
                ' After the pallet is stored and linked, positions flagged with resetPalPosMenge
                ' reset the quantity of their target pallet position.
                Dim komBelegPos As KomBelegPosition = komBeleg.Positionen(i)
                If komBelegPos.resetPalPosMenge Then komBelegPos.ZielPalettePosition.ResetMenge()
            Next

            ' Saving the pallet a second time writes the reset quantities. Without this call the
            ' resets would stay in memory only.
            PalettenDataProvider.Save(man, komBeleg.ResultPalette)

            If tempIsInTransaction Then
                ' Clearing the flag after the commit keeps Finally from rolling back a committed
                ' transaction.
                man.MainDevice.GenericConnection.CommitTransaction()
                tempIsInTransaction = False
            End If

        Catch
            ' Unlike GetKomBeleg and SetAdresse, Save does not log the error. It undoes the writes
            ' and passes the exception to the caller.
            If tempIsInTransaction Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                tempIsInTransaction = False
            End If
            Throw
        Finally
            ' Runs if the flag is still set on the way out, for example when the rollback in the
            ' Catch throws before the flag is cleared.
            If tempIsInTransaction Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                tempIsInTransaction = False
            End If
        End Try

    End Sub

#End Region

#End Region

End Class
