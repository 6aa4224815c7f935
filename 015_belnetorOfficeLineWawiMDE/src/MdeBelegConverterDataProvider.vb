' Reads values the MDE document conversion needs: header fields of the source purchase or sales
' document, batch stock already reserved for target documents, production order quantities and
' per-article lot size settings. The source document lookups use the KHKEK tables for
' Erfassungsart.Einkauf and the KHKVK tables for every other value, each with the row filter from
' SqlMdeBelegConverter.GetAbfBelegClause. Functions returning an IGenericReader hand over an open
' reader that the caller must dispose. The rest read one scalar and return a default when no row
' matches.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Imports belnetor.Shared

Public Class MdeBelegConverterDataProvider

    ' ! Mixed-Mode (MDE-Pocket)
    Public Shared Function LookupAbfBelegA0Konto(ByVal man As Mandant, ByVal belId As Integer, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As String

        ' Reads the A0 recipient account of the source document; the last Lookup argument is the
        ' result when no row matches, here an empty string.
        Select Case erfassungsart
            Case Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf
                Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("A0Empfaenger", "KHKEKBelege", SqlMdeBelegConverter.GetAbfBelegClause(man, belId), "")
            Case Else
                Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("A0Empfaenger", "KHKVKBelege", SqlMdeBelegConverter.GetAbfBelegClause(man, belId), "")
        End Select

    End Function

    ' ! Mixed-Mode (MDE-Pocket)
    Public Shared Function LookupAbfBelegVorgangId(ByVal man As Mandant, ByVal belId As Integer, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As Integer

        ' Reads the process ID from the document process table of the chosen side; the result is 0
        ' when no row matches.
        Select Case erfassungsart
            Case Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf
                Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetInt32("VorID", "KHKEKBelegeVorgaenge", SqlMdeBelegConverter.GetAbfBelegClause(man, belId), 0)
            Case Else
                Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetInt32("VorID", "KHKVKBelegeVorgaenge", SqlMdeBelegConverter.GetAbfBelegClause(man, belId), 0)
        End Select

    End Function

    ' ! Mixed-Mode (MDE-Pocket)
    Public Shared Function LookupAbfBelegLiefertermin(ByVal man As Mandant, ByVal belId As Integer, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As DateTime

        ' Unlike the other lookups, no default is passed here, so the no-row result is whatever
        ' Lookup.GetDateTime gives without one.
        Select Case erfassungsart
            Case Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf
                Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetDateTime("Liefertermin", "KHKEKBelege", SqlMdeBelegConverter.GetAbfBelegClause(man, belId))
            Case Else
                Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetDateTime("Liefertermin", "KHKVKBelege", SqlMdeBelegConverter.GetAbfBelegClause(man, belId))
        End Select

    End Function

    ' ! Mixed-Mode (MDE-Pocket)
    Public Shared Function LookupAbfBelegReferenzzeichen(ByVal man As Mandant, ByVal belId As Integer, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As String

        ' Reference sign and reference number come from the same header table as the recipient
        ' account, with an empty string when no row matches.
        Select Case erfassungsart
            Case Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf
                Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("Referenzzeichen", "KHKEKBelege", SqlMdeBelegConverter.GetAbfBelegClause(man, belId), "")
            Case Else
                Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("Referenzzeichen", "KHKVKBelege", SqlMdeBelegConverter.GetAbfBelegClause(man, belId), "")
        End Select

    End Function

    ' ! Mixed-Mode (MDE-Pocket)
    Public Shared Function LookupAbfBelegReferenznummer(ByVal man As Mandant, ByVal belId As Integer, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As String

        Select Case erfassungsart
            Case Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf
                Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("Referenznummer", "KHKEKBelege", SqlMdeBelegConverter.GetAbfBelegClause(man, belId), "")
            Case Else
                Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("Referenznummer", "KHKVKBelege", SqlMdeBelegConverter.GetAbfBelegClause(man, belId), "")
        End Select

    End Function

    ''' <summary>
    ''' Retourniert alle Kennzeichen und Namen der Belegarten, deren Belegkennzeichen-Ziel im Modul Wareneingang
    ''' oder Faktura nicht in dem in Sage 100 integrierten Standard-Modulen genutzt wird, beginnend mit x/, y/ oder z/.
    ''' </summary>
    ''' <param name="man"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReadBelegkennzeichenZielInMdeBeleg(man As Mandant, mdeBeleg As MdeBeleg, beleg As Beleg) As IGenericReader
        ' Returns the open reader, which the caller must dispose; the Catch rethrows the exception
        ' unchanged.
        Try
            Dim command As IGenericCommand = SqlMdeBelegConverter.BelegkennzeichenZielInMdeBelegSelectCommand(man, mdeBeleg, beleg)
            Return command.ExecuteReader()
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Liest alle Chargen zu einem Soll-Beleg bzw. einer Soll-Belegposition für einen Artikel ein. D.h., es
    ''' wird ein bereits reservierter Bestand zurückgegeben.
    ''' </summary>
    ''' <param name="man">Der Mandantendatenbereich.</param>
    ''' <param name="artikel">Die Artikelnummer.</param>
    ''' <param name="auspraegungId">Die ID der Artikelausprägung.</param>
    ''' <returns>Die Collection mit den Chargenbeständen.</returns>
    ''' <remarks></remarks>
    Public Shared Function ReadMdeSollbelegeChargen(ByVal [man] As Mandant, ByVal [artikel] As String, ByVal [auspraegungId] As Integer) As MengePositionItemCollection
        ' Each non-zero row becomes one stock item for its storage place with a single batch
        ' entry, and Menge fills both the item quantity and the batch quantity. A row with Menge 5
        ' and PlatzID 3 adds an item of 5 on place 3 carrying one batch of 5, while a row with
        ' Menge 0 is dropped. Items go through the collection's Merge rather than Add.
        Dim myChargenPositionen = New MengePositionItemCollection
        ' Make sure reader is disposed
        Using rd = SqlMdeBelegConverter.MdeSollbelegeChargenSelectCommand(man, artikel, auspraegungId).ExecuteReader
            ' Read till the end of datareader
            While rd.Read()
                ' Read a position
                Dim positionItem = New MengePositionItem With {.MengeBasis = rd.GetDecimal("Menge"), .LagerPlatzId = rd.GetInt32("PlatzID")}
                If positionItem.MengeBasis <> 0 Then
                    positionItem.Chargen.Add(New ChargePositionItem With {.Charge = rd.GetString("Charge"), .Menge = rd.GetDecimal("Menge")})
                    myChargenPositionen.Merge(positionItem)
                End If
            End While
        End Using
        Return myChargenPositionen
    End Function

    ''' <summary>
    ''' Returns an open reader over the production order's quantities; disposing it is left to the
    ''' caller.
    ''' </summary>
    Public Shared Function FfBestellmengenReader(man As Mandant, faBelId As Integer) As IGenericReader
        Return SqlMdeBelegConverter.FfBestellmengenReader(man, faBelId).ExecuteReader()
    End Function

    ''' <summary>
    ''' The article number is quoted with ToSqlString and the client ID formatted in as a number.
    ''' The result is 0 when the article has no row, which cannot be told apart from a stored 0.
    ''' </summary>
    Public Shared Function LookupArtikelMinimaleLosgroesse(ByVal man As Mandant, ByVal artikelnummer As String) As Decimal
        Dim where As String = String.Format("Artikelnummer={0} AND Mandant={1}", Renlarex.Core.Tools.SqlStrings.ToSqlString(artikelnummer), man.Id)
        Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetDecimal("MinimaleLosgroesse", "ELBELORArtikel", where, 0.0D)
    End Function

    ''' <summary>
    ''' Uses the same filter as the minimum lot size lookup but reads the maximum instead.
    ''' </summary>
    Public Shared Function LookupArtikelMaximaleLosgroesse(ByVal man As Mandant, ByVal artikelnummer As String) As Decimal
        Dim where As String = String.Format("Artikelnummer={0} AND Mandant={1}", Renlarex.Core.Tools.SqlStrings.ToSqlString(artikelnummer), man.Id)
        Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetDecimal("MaximaleLosgroesse", "ELBELORArtikel", where, 0.0D)
    End Function

    ''' <summary>
    ''' Reads the factor for converting to the storage unit of measure from the same article row; 0
    ''' also means no row was found.
    ''' </summary>
    Public Shared Function LookupArtikelUmrechnungsFaktorLagermengeneinheit(ByVal man As Mandant, ByVal artikelnummer As String) As Decimal
        Dim where As String = String.Format("Artikelnummer={0} AND Mandant={1}", Renlarex.Core.Tools.SqlStrings.ToSqlString(artikelnummer), man.Id)
        Return DirectCast(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetDecimal("UmrechnungsFaktorLME", "ELBELORArtikel", where, 0.0D)
    End Function

End Class
