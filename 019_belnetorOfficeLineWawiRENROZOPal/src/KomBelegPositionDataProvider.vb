' Loads, stores and removes the positions of a KomBeleg in table abaKomBelegePositionen, together
' with their rows in the Pal, Chargen and SerienNr child tables. getPositionen runs one query per
' Beleg and turns each result row into a KomBelegPosition through data2Object. SetArtikel fills a
' position's article fields from the article, storage-place and variant tables. Save clears an
' existing position's row and child rows, writes the main row, then re-inserts the child rows from
' the object's Versandeinheit, Chargen and SerienNummern. Every method takes the Mandant, uses its
' MainDevice connection and scopes each statement to its Id.
Imports belnetor.OfficeLine.Integration.Paletten.PalettenEnum
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions
Imports Renlarex.Core.Tools
Imports Renlarex.Licensing.OfficeLine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

''' <summary>
''' Has only Shared members and no fields, so it keeps no state between calls; the Mandant and the
''' objects are passed in on every call.
''' </summary>
Friend Class KomBelegPositionDataProvider

    ''' <summary>
    ''' Returns one KomBelegPosition per row matching the Mandant and the Beleg's BelID. On any
    ''' failure inside the Try it logs to errors and returns Nothing instead of a partial
    ''' collection.
    ''' </summary>
    Friend Shared Function getPositionen(ByVal man As Mandant, ByVal beleg As KomBeleg, ByVal errors As ApplicationStateInfo) As KomBelegPositionenCollection

        Dim reader As IGenericReader = Nothing
        Dim strSql As New Text.StringBuilder

        ' This check sits before the Try, so a missing Mandant reaches the caller as an exception
        ' rather than being logged into errors.
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")

        Try
            strSql.Append(" SELECT * FROM abaKomBelegePositionen WHERE ")
            strSql.AppendFormat(" Mandant = {0}", man.Id)
            ' A Nothing beleg fails here inside the Try, so it is logged and the function returns
            ' Nothing.
            strSql.AppendFormat(" AND BelId = {0}", beleg.BelID)

            Dim retVal As New KomBelegPositionenCollection()

            reader = man.MainDevice.GenericConnection.ExecuteReader(strSql.ToString())
            Do While reader.Read
                Dim komPosition As KomBelegPosition = data2Object(man, beleg, reader)
                retVal.Add(komPosition)
            Loop
            ' A Beleg with no positions yields an empty collection, not Nothing, so callers can
            ' tell "no rows" from "failed".
            Return retVal
        Catch ex As Exception
            LogError(ex, errors)
            Return Nothing
        Finally
            ' Runs on success and on failure alike; reader is still Nothing if ExecuteReader
            ' itself threw.
            DisposeReader(reader)
        End Try
    End Function

    ''' <summary>
    ''' Maps the current reader row onto a new KomBelegPosition bound to the Mandant and Beleg.
    ''' Reading the row leaves the reader's position unchanged, so getPositionen controls the
    ''' advancing.
    ''' </summary>
    Private Shared Function data2Object(ByVal man As Mandant, ByVal beleg As KomBeleg, ByVal reader As IGenericReader) As KomBelegPosition

        Try
            Dim komPosition As New KomBelegPosition(man, beleg)

            komPosition.BelID = ConversionHelper.ToInt32(reader("BelID"))
            komPosition.BelPosID = ConversionHelper.ToInt32(reader("BelPosID"))
            komPosition.Artikelnummer = ConversionHelper.ToString(reader("Artikelnummer"))
            komPosition.AuspraegungID = ConversionHelper.ToInt32(reader("AuspraegungID"))
            komPosition.Bezeichnung1 = ConversionHelper.ToString(reader("Bezeichnung1"))
            komPosition.Bezeichnung2 = ConversionHelper.ToString(reader("Bezeichnung2"))
            komPosition.Menge = ConversionHelper.ToDecimal(reader("Menge"))
            komPosition.Mengeneinheit = ConversionHelper.ToString(reader("Mengeneinheit"))
            ' The column holds the enum's numeric value, read as Int16 and cast back to
            ' ArtikelMengenart.
            komPosition.Mengeart = CType(ConversionHelper.ToInt16(reader("Mengeart")), ArtikelMengenart)
            komPosition.MengeBasis = ConversionHelper.ToDecimal(reader("MengeBasis"))
            komPosition.MengeBasisEinheit = ConversionHelper.ToString(reader("MengeBasisEinheit"))
            komPosition.MengeBasisNKS = ConversionHelper.ToInt16(reader("MengeBasisNKS"))
            komPosition.Chargenpflicht = ConversionHelper.ToInt16(reader("Chargenpflicht"))
            komPosition.Nachweispflicht = ConversionHelper.ToInt16(reader("Nachweispflicht"))
            komPosition.PosIndex = ConversionHelper.ToInt32(reader("PosIndex"))
            komPosition.LangText = ConversionHelper.ToString(reader("Langtext"))

            Return komPosition

        Catch
            ' Rethrows unchanged, so a bad column fails the whole getPositionen call, which logs
            ' it and drops every row read so far.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Copies article master data into komPosition and picks its quantity unit from Mengeart.
    ''' Returns True when the article/variant row is found, and False otherwise. Errors go to the
    ''' parent Beleg's Errors, not to the caller.
    ''' </summary>
    Public Shared Function SetArtikel(ByVal man As Mandant, ByVal komPosition As KomBelegPosition, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal Mengeart As ArtikelMengenart) As Boolean

        Dim sb As New System.Text.StringBuilder
        Dim reader As IGenericReader = Nothing

        Try
            ' Without the variant-module license, the variant ID is forced to 0, so the lookup
            ' always targets the variant row with AuspraegungID 0.
            If Not LicenseService.LicenseInfo.OptionAvailable(LicenseOptionsWawi.VarianteModul) Then
                auspraegungId = 0
            End If

            ' The LEFT JOIN keeps articles that have no storage place. The INNER JOIN drops any
            ' article without a variant row for the requested AuspraegungID, which then ends in
            ' the "not found" branch below.
            sb.Append("SELECT ELBELORArtikel.*, ELBELORLagerplaetze.Kurzbezeichnung, ELBELORArtikelVarianten.* FROM ")
            sb.Append(" (ELBELORArtikel WITH(ReadUncommitted) LEFT JOIN ELBELORLagerplaetze WITH(ReadUncommitted) ")
            sb.Append(" ON (ELBELORArtikel.PlatzID = ELBELORLagerplaetze.PlatzID AND ELBELORArtikel.Mandant = ELBELORLagerplaetze.Mandant)) ")
            sb.Append(" INNER JOIN ELBELORArtikelVarianten WITH(ReadUncommitted) ON (ELBELORArtikel.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer AND ELBELORArtikel.Mandant = ELBELORArtikelVarianten.Mandant) ")
            sb.AppendFormat(" WHERE ELBELORArtikel.Artikelnummer = {0} AND ELBELORArtikel.Mandant = {1} AND ELBELORArtikelVarianten.AuspraegungID = {2} ", SqlStrings.ToSqlString(artikelnummer), man.Id, auspraegungId)

            reader = man.MainDevice.GenericConnection.ExecuteReader(sb.ToString())

            ' When no row is found, the position is left untouched. Error 1000 is recorded on the
            ' parent and False is returned.
            If Not reader.Read Then
                komPosition.Parent.Errors.AppendError(1000, String.Format(My.Resources.ErrorObjectInit, "Artikel", artikelnummer))
                Return False
            End If

            komPosition.Artikelnummer = artikelnummer
            komPosition.AuspraegungID = auspraegungId
            komPosition.Bezeichnung1 = ConversionHelper.ToString(reader("Bezeichnung1"))
            komPosition.Bezeichnung2 = ConversionHelper.ToString(reader("Bezeichnung2"))
            komPosition.MengeBasisEinheit = ConversionHelper.ToString(reader("Basismengeneinheit"))
            komPosition.MengeBasisNKS = ConversionHelper.ToInt16(reader("DezimalstellenBasis"))
            komPosition.Lagermengeneinheit = ConversionHelper.ToString(reader("Lagermengeneinheit"))
            komPosition.MengeLagerNks = ConversionHelper.ToInt16(reader("DezimalstellenLager"))
            komPosition.Nachweispflicht = ConversionHelper.ToInt16(reader("Nachweispflicht"))
            komPosition.Chargenpflicht = ConversionHelper.ToInt16(reader("Chargenpflicht"))
            komPosition.Mengeart = Mengeart

            ' Mengeneinheit follows the chosen quantity type. For example, Lagermengeneinheit
            ' copies the stock unit read just above. A Mengeart outside these four cases leaves
            ' Mengeneinheit as it was.
            Select Case komPosition.Mengeart

                Case ArtikelMengenart.Basismenge
                    komPosition.Mengeneinheit = komPosition.MengeBasisEinheit
                Case ArtikelMengenart.Verkaufsmengeneinheit
                    komPosition.Mengeneinheit = ConversionHelper.ToString(reader("Verkaufsmengeneinheit"))
                Case ArtikelMengenart.Lagermengeneinheit
                    komPosition.Mengeneinheit = komPosition.Lagermengeneinheit
                Case ArtikelMengenart.VerpackungseinheitVK
                    komPosition.Mengeneinheit = ConversionHelper.ToString(reader("VerpackungseinheitVK"))

            End Select

            Return True

        Catch ex As Exception
            ' After logging, the function reaches its end without a Return, so an exception makes
            ' it yield False.
            LogError(ex, komPosition.Parent.Errors)
        Finally
            DisposeReader(reader)
        End Try

    End Function

    ''' <summary>
    ''' Saves positions in index order through the single-position Save. An exception stops the
    ''' loop, and positions saved earlier stay written.
    ''' </summary>
    Public Shared Sub Save(ByVal man As Mandant, ByVal komPositionen As KomBelegPositionenCollection)

        For i As Integer = 0 To komPositionen.Count - 1
            Dim komPos As KomBelegPosition = komPositionen.Item(i)
            Save(man, komPos)
        Next

    End Sub

    ''' <summary>
    ''' Writes one position and its child rows. Exceptions are rethrown to the caller instead of
    ''' being logged here.
    ''' </summary>
    Public Shared Sub Save(ByVal man As Mandant, ByVal komPos As KomBelegPosition)

        Try

            ' A BelPosID of zero or less marks a new position, which draws its ID from
            ' GetPalettenTan. An existing position has its row and child rows deleted first.
            If komPos.BelPosID <= 0 Then
                komPos.BelPosID = GetPalettenTan(man, "abaKomBelegePositionen", 1)
            Else
                ' Delete matches on the position's own BelID, while deleteChildRows and the
                ' statements below use the parent's BelID.
                Delete(man, komPos)
                deleteChildRows(man, komPos)
            End If

            Dim strSql As Text.StringBuilder
            Dim whereClauses As New System.Text.StringBuilder()
            whereClauses.AppendFormat("(Mandant = {0}) AND (BelId = {1})", man.Id, komPos.Parent.BelID)
            whereClauses.AppendFormat(" AND (BelPosId = {0})", komPos.BelPosID)

            ' Whether an UPDATE or an INSERT runs depends on whether a row with this Mandant,
            ' parent BelID and BelPosID still exists at this point.
            If man.MainDevice.Lookup.RowExists("BelPosID", "abaKomBelegePositionen", whereClauses.ToString()) Then

                strSql = New Text.StringBuilder
                strSql.Append(" UPDATE abaKomBelegePositionen")
                strSql.AppendFormat(" SET PosIndex = {0}", komPos.PosIndex)
                strSql.AppendFormat(", Artikelnummer = {0}", SqlStrings.ToSqlString(komPos.Artikelnummer))
                strSql.AppendFormat(", AuspraegungID = {0}", komPos.AuspraegungID)
                strSql.AppendFormat(", Bezeichnung1 = {0}", SqlStrings.ToSqlString(ConversionHelper.EmptyStringToNull(komPos.Bezeichnung1)))
                strSql.AppendFormat(", Bezeichnung2 = {0}", SqlStrings.ToSqlString(ConversionHelper.EmptyStringToNull(komPos.Bezeichnung2)))
                strSql.AppendFormat(", Chargenpflicht = {0}", komPos.Chargenpflicht)
                strSql.AppendFormat(", Nachweispflicht = {0}", komPos.Nachweispflicht)
                ' Str always formats with a period as decimal separator, whatever the culture, so
                ' the literal stays valid SQL; 2.5 becomes " 2.5".
                strSql.AppendFormat(", Menge = {0}", Str(komPos.Menge))
                ' Format "d" writes the enum's numeric value, matching how data2Object reads it
                ' back.
                strSql.AppendFormat(", MengeArt = {0}", komPos.Mengeart.ToString("d"))
                strSql.AppendFormat(", MengeBasis = {0}", Str(komPos.MengeBasis))
                strSql.AppendFormat(", MengeBasiseinheit = {0}", SqlStrings.ToSqlString(ConversionHelper.EmptyStringToNull(komPos.MengeBasisEinheit)))
                strSql.AppendFormat(", MengeBasisNKS = {0}", komPos.MengeBasisNKS)
                strSql.AppendFormat(", Mengeneinheit = {0}", SqlStrings.ToSqlString(ConversionHelper.EmptyStringToNull(komPos.Mengeneinheit)))
                strSql.AppendFormat(", Langtext = {0}", SqlStrings.ToSqlString(ConversionHelper.EmptyStringToNull(komPos.LangText)))
                strSql.Append(" WHERE ")
                strSql.Append(whereClauses.ToString())
                man.MainDevice.GenericConnection.ExecuteNonQuery(strSql.ToString(), True, False)

            Else

                Dim strFelder As New Text.StringBuilder
                strFelder.Append("Mandant, BelId, BelPosID")
                strFelder.Append(", PosIndex")
                strFelder.Append(", Artikelnummer")
                strFelder.Append(", AuspraegungID")
                strFelder.Append(", Bezeichnung1")
                strFelder.Append(", Bezeichnung2")
                strFelder.Append(", Chargenpflicht")
                strFelder.Append(", Nachweispflicht")
                strFelder.Append(", Menge")
                strFelder.Append(", MengeArt")
                strFelder.Append(", MengeBasis")
                strFelder.Append(", MengeBasiseinheit")
                strFelder.Append(", MengeBasisNKS")
                strFelder.Append(", Mengeneinheit")
                strFelder.Append(", Langtext")

                Dim strWerte As New Text.StringBuilder
                ' The values must stay in the same order as the column list in strFelder; adding a
                ' column means appending to both at the same position.
                strWerte.AppendFormat("{0}, {1}, {2}", man.Id, komPos.Parent.BelID, komPos.BelPosID)
                strWerte.AppendFormat(", {0}", komPos.PosIndex)
                strWerte.AppendFormat(", {0}", SqlStrings.ToSqlString(komPos.Artikelnummer))
                strWerte.AppendFormat(", {0}", komPos.AuspraegungID)
                strWerte.AppendFormat(", {0}", SqlStrings.ToSqlString(ConversionHelper.EmptyStringToNull(komPos.Bezeichnung1)))
                strWerte.AppendFormat(", {0}", SqlStrings.ToSqlString(ConversionHelper.EmptyStringToNull(komPos.Bezeichnung2)))
                strWerte.AppendFormat(", {0}", komPos.Chargenpflicht)
                strWerte.AppendFormat(", {0}", komPos.Nachweispflicht)
                strWerte.AppendFormat(", {0}", Str(komPos.Menge))
                strWerte.AppendFormat(", {0}", komPos.Mengeart.ToString("d"))
                strWerte.AppendFormat(", {0}", Str(komPos.MengeBasis))
                strWerte.AppendFormat(", {0}", SqlStrings.ToSqlString(ConversionHelper.EmptyStringToNull(komPos.MengeBasisEinheit)))
                strWerte.AppendFormat(", {0}", komPos.MengeBasisNKS)
                strWerte.AppendFormat(", {0}", SqlStrings.ToSqlString(ConversionHelper.EmptyStringToNull(komPos.Mengeneinheit)))
                strWerte.AppendFormat(", {0}", SqlStrings.ToSqlString(ConversionHelper.EmptyStringToNull(komPos.LangText)))

                strSql = New Text.StringBuilder
                strSql.AppendFormat("INSERT INTO abaKomBelegePositionen ({0}) VALUES ({1})", strFelder.ToString(), strWerte.ToString())

                man.MainDevice.GenericConnection.ExecuteNonQuery(strSql.ToString(), True, False)

            End If

            ' Child rows are written after the main row from the object's current state. For
            ' existing positions, the old child rows were already removed above.
            saveSourcePaletteReference(man, komPos)
            saveChargen(man, komPos)
            saveSerienNr(man, komPos)

        Catch
            ' raise error to throw to main calling routine
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Removes only the main row; child rows are removed separately by deleteChildRows.
    ''' </summary>
    Public Shared Sub Delete(ByVal man As Mandant, ByVal komPos As KomBelegPosition)

        Dim strSql As New Text.StringBuilder
        strSql.Append("DELETE FROM abaKomBelegePositionen ")
        strSql.AppendFormat(" WHERE (Mandant = {0}) AND (BelId = {1})", man.Id, komPos.BelID)
        strSql.AppendFormat(" AND (BelPosId = {0})", komPos.BelPosID)

        man.MainDevice.GenericConnection.ExecuteNonQuery(strSql.ToString())

    End Sub

    ''' <summary>
    ''' Clears the Pal, Chargen and SerienNr rows of the position with one parameterized DELETE per
    ''' table, keyed by Mandant, parent BelID and BelPosID.
    ''' </summary>
    Private Shared Sub deleteChildRows(ByVal man As Mandant, ByVal komPos As KomBelegPosition)

        For Each tabelle As String In New String() {"abaKomBelegePositionenPal", "abaKomBelegePositionenChargen", "abaKomBelegePositionenSerienNr"}
            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand("DELETE FROM " & tabelle & " WHERE (Mandant = @Mandant) AND (BelID = @BelID) AND (BelPosID = @BelPosID)", True)
            cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
            cmd.AppendInParameter("BelID", GetType(Integer), komPos.Parent.BelID)
            cmd.AppendInParameter("BelPosID", GetType(Integer), komPos.BelPosID)
            cmd.ExecuteNonQuery()
        Next

    End Sub

    ''' <summary>
    ''' Inserts at most one pallet reference. A Nothing or empty Versandeinheit writes nothing, and
    ''' the text is bound as a Long parameter.
    ''' </summary>
    Private Shared Sub saveSourcePaletteReference(ByVal man As Mandant, ByVal komPos As KomBelegPosition)

        Dim strSql As New Text.StringBuilder

        If String.IsNullOrEmpty(komPos.Versandeinheit) Then Return

        strSql.Append("INSERT INTO abaKomBelegePositionenPal ")
        strSql.Append("(Mandant, BelID, BelPosID, Versandeinheit, Belegjahr, StID)")
        strSql.Append(" VALUES (@Mandant, @BelID, @BelPosID, @Versandeinheit, @Belegjahr, @StID)")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(strSql.ToString(), True)

        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("BelID", GetType(Integer), komPos.Parent.BelID)
        cmd.AppendInParameter("BelPosID", GetType(Integer), komPos.BelPosID)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), komPos.Versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(Short), komPos.Belegjahr)
        cmd.AppendInParameter("StID", GetType(Integer), komPos.StID)

        cmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Inserts one row per entry in Chargen, with Menge formatted through Str; an empty collection
    ''' writes nothing.
    ''' </summary>
    Private Shared Sub saveChargen(ByVal man As Mandant, ByVal komPos As KomBelegPosition)

        Dim strSql As Text.StringBuilder

        Try

            For Each lCharge As Charge In komPos.Chargen

                strSql = New Text.StringBuilder
                strSql.Append("INSERT INTO abaKomBelegePositionenChargen")
                strSql.Append(" (Mandant, BelID, BelPosID, Charge, Menge)")
                strSql.AppendFormat(" VALUES ({0}, {1}, {2}, {3}, {4})", man.Id, komPos.Parent.BelID, komPos.BelPosID, SqlStrings.ToSqlString(lCharge.Charge), Str(lCharge.Menge))

                man.MainDevice.GenericConnection.ExecuteNonQuery(strSql.ToString())

            Next

        Catch
            ' raise error to throw to main calling routine
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Inserts one row per entry in SerienNummern; an empty collection writes nothing.
    ''' </summary>
    Private Shared Sub saveSerienNr(ByVal man As Mandant, ByVal komPos As KomBelegPosition)

        Dim strSql As Text.StringBuilder

        Try

            For Each lSeriennr As SeriennummernEintrag In komPos.SerienNummern

                strSql = New Text.StringBuilder
                strSql.Append("INSERT INTO abaKomBelegePositionenSerienNr")
                strSql.Append(" (Mandant, BelID, BelPosID, Seriennummer)")
                strSql.AppendFormat(" VALUES ({0}, {1}, {2}, {3})", man.Id, komPos.Parent.BelID, komPos.BelPosID, SqlStrings.ToSqlString(lSeriennr.Seriennummer))

                man.MainDevice.GenericConnection.ExecuteNonQuery(strSql.ToString())

            Next

        Catch
            ' raise error to throw to main calling routine
            Throw
        End Try

    End Sub

End Class
