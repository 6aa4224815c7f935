' Static helpers for the warehouse side of the integration. They look up warehouses, storage
' locations and sites for one client (Mandant) in ELBELORLagerorte and ELBELORLagerplaetze, and
' they read batch and serial-number stock. Every query is filtered by man.Id. The in-memory
' helpers work on LagerPosition collections and match entries by PlatzHandle: AddLagerPos merges
' quantities, batches and serial numbers into the matching entry, and
' SubstractLagerPositionCollection reduces them. RefreshLagerposBasisMenge recomputes base
' quantities from a unit conversion factor. WaitForSerialization obtains a handle under a fixed
' semaphore name for stock postings.
Imports Renlarex.Core.MultiUser
Imports Renlarex.OfficeLine.Engine
Imports System.Text
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Shared


Public Class LagerIntegration

    ''' <summary>
    ''' Semaphore name used by every call to WaitForSerialization, so all callers share one handle
    ''' name; changing it changes which handle they compete for.
    ''' </summary>
    Public Const SEMA_NAME_SERIALISIERUNG_LAGER As String =
                 "Lagerbuchung"

    ''' <summary>
    ''' Überprüft den Sperr- oder Freigabestatus der Lagerbuchungen
    ''' </summary>
    Public Shared Function WaitForSerialization(man As Mandant) As SerializationWaitHandle
        ' Delegates to GetLockedHandle with the client's multi-user service and the shared name;
        ' how the handle waits and is released is decided there.
        Return SerializationWaitHandle.GetLockedHandle(man.MultiUserServiceMain, SEMA_NAME_SERIALISIERUNG_LAGER)
    End Function

    ''' <summary>
    ''' Reads the warehouse code of one location; the filter is concatenated from two integers, and
    ''' a missing row falls back to the empty-string default.
    ''' </summary>
    Public Shared Function Lagerplatz2Lagerkennung(man As Mandant, platzID As Integer) As String
        Return Renlarex.Core.Tools.ConversionHelper.ToString(man.MainDevice.Lookup.GetValue("Lagerkennung", "ELBELORLagerplaetze", "PlatzID=" & platzID & " AND Mandant=" & man.Id, ""))
    End Function

    ''' <summary>
    ''' Same lookup pattern as Lagerplatz2Lagerkennung, returning the location's short name, or an
    ''' empty string when the location is not found.
    ''' </summary>
    Public Shared Function GetLagerplatzKurzbezeichnung(man As Mandant, platzID As Integer) As String
        Return Renlarex.Core.Tools.ConversionHelper.ToString(man.MainDevice.Lookup.GetValue("Kurzbezeichnung", "ELBELORLagerplaetze", "PlatzID=" & platzID & " AND Mandant=" & man.Id, ""))
    End Function

    ''' <summary>
    ''' Same lookup pattern, returning the location's long description.
    ''' </summary>
    Public Shared Function GetLagerplatzBezeichnung(man As Mandant, platzID As Integer) As String
        Return Renlarex.Core.Tools.ConversionHelper.ToString(man.MainDevice.Lookup.GetValue("Platzbezeichnung", "ELBELORLagerplaetze", "PlatzID=" & platzID & " AND Mandant=" & man.Id, ""))
    End Function

    ''' <summary>
    ''' The base location of a warehouse is the one whose three dimensions are all zero; the lookup
    ''' default makes the result 0 when no such location exists.
    ''' </summary>
    Public Shared Function GetBasisLagerplatzID(man As Mandant, lagerkennung As String) As Integer
        Dim sFilter As New StringBuilder
        ' The warehouse code is text inserted into the filter, so it goes through ToSqlString,
        ' whereas the numeric client ID is appended directly.
        sFilter.AppendFormat("Mandant={0} AND Lagerkennung={1}", man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(lagerkennung))
        sFilter.Append(" AND Dimension1=0 AND Dimension2=0 AND Dimension3=0")
        Return Renlarex.Core.Tools.ConversionHelper.ToInt32(man.MainDevice.Lookup.GetValue("PlatzID", "ELBELORLagerplaetze", sFilter.ToString, 0))
    End Function


    ''' <summary>
    ''' Returns the codes of the client's picking warehouses (IstKommissionslager = -1), sorted by
    ''' code; boolean columns are compared against -1 for true and 0 for false.
    ''' </summary>
    Public Shared Function GetKommissionierLagerorte(man As Mandant, nurAktiveLager As Boolean, gesperrteLagerZulaessig As Boolean) As List(Of String)

        Dim whereStmt As String = "Mandant = @Mandant AND IstKommissionslager = -1"
        Dim results As New List(Of String)

        ' Example: nurAktiveLager True and gesperrteLagerZulaessig False give "Mandant = @Mandant
        ' AND IstKommissionslager = -1 AND Aktiv = -1 AND IstSperrlager = 0".
        If nurAktiveLager Then whereStmt &= " AND Aktiv = -1"
        If Not gesperrteLagerZulaessig Then whereStmt &= " AND IstSperrlager = 0"

        Dim sql As String = "SELECT Lagerkennung FROM ELBELORLagerorte"
        sql &= (String.Format(" WHERE {0}", whereStmt.ToString))
        sql &= " ORDER BY Lagerkennung"

        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql)
        ' The client ID is bound as a 16-bit parameter, as in the other queries of this class.
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        Using reader As IGenericReader = cmd.ExecuteReader()
            While reader.Read()
                results.Add(reader.GetString("Lagerkennung"))
            End While
        End Using
        Return results
    End Function

    ''' <summary>
    ''' Returns PlatzID values of locations in picking warehouses, ordered by warehouse code and
    ''' then by the three dimensions; Lagerkennung is selected but only PlatzID is collected.
    ''' </summary>
    Public Shared Function GetKommissionierLagerplaetze(man As Mandant, nurAktiveLager As Boolean, gesperrteLagerZulaessig As Boolean, nurBasisLagerplaetze As Boolean, Optional lagerkennung As String() = Nothing) As List(Of Integer)

        Dim whereStmt As String = "ELBELORLagerorte.Mandant = @Mandant AND ELBELORLagerorte.IstKommissionslager = -1"
        Dim results As New List(Of Integer)

        If nurAktiveLager Then whereStmt &= " AND ELBELORLagerorte.Aktiv = -1"
        ' Excluding blocked stock checks both the warehouse flag and the per-location flag,
        ' whereas GetKommissionierLagerorte checks only the warehouse.
        If Not gesperrteLagerZulaessig Then whereStmt &= " AND ELBELORLagerorte.IstSperrlager = 0 AND ELBELORLagerplaetze.IstGesperrt = 0"
        If nurBasisLagerplaetze Then whereStmt &= " AND ELBELORLagerplaetze.Dimension1 = 0 AND ELBELORLagerplaetze.Dimension2 = 0 AND ELBELORLagerplaetze.Dimension3 = 0"

        ' A Nothing or empty array adds no warehouse filter. Otherwise each code is trimmed,
        ' quoted through ToSqlString and joined with commas, so {"A1 ", "B2"} yields two quoted
        ' entries in the IN list.
        If lagerkennung IsNot Nothing AndAlso lagerkennung.Any() Then

            Dim lagerkennungIn As String = ""

            For Each lgk In lagerkennung
                If lagerkennungIn.Length > 0 Then
                    lagerkennungIn &= ", "
                End If
                lagerkennungIn &= Renlarex.Core.Tools.SqlStrings.ToSqlString(lgk.Trim)
            Next

            whereStmt &= String.Format(" AND ELBELORLagerplaetze.Lagerkennung IN ( {0} )", lagerkennungIn)

        End If

        Dim sql As String = "SELECT ELBELORLagerplaetze.Lagerkennung, ELBELORLagerplaetze.PlatzID"
        ' The join on client and warehouse code gives each location the flags of its warehouse.
        sql &= " FROM ELBELORLagerorte INNER JOIN ELBELORLagerplaetze ON ELBELORLagerplaetze.Mandant = ELBELORLagerorte.Mandant AND ELBELORLagerplaetze.Lagerkennung = ELBELORLagerorte.Lagerkennung"
        sql &= (String.Format(" WHERE {0}", whereStmt.ToString))
        sql &= " ORDER BY ELBELORLagerplaetze.Lagerkennung, ELBELORLagerplaetze.Dimension1, ELBELORLagerplaetze.Dimension2, ELBELORLagerplaetze.Dimension3"
        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        Using reader As IGenericReader = cmd.ExecuteReader()
            While reader.Read()
                results.Add(reader.GetInt32("PlatzID"))
            End While
        End Using
        Return results

    End Function


    ''' <summary>
    ''' Subtracts each position of the second collection, in turn, from the entry with the same
    ''' PlatzHandle in the first collection; that collection is changed in place and also returned.
    ''' If a position has no match, the method throws, and positions processed before it stay
    ''' reduced.
    ''' </summary>
    Public Shared Function SubstractLagerPositionCollection(lagerPosCol As LagerPositionCollection, minusLagerPosCollection As LagerPositionCollection) As LagerPositionCollection
        For Each minusLagerPos In minusLagerPosCollection
            lagerPosCol = SubstractLagerPositionCollection(lagerPosCol, minusLagerPos)
        Next
        Return lagerPosCol
    End Function

    ''' <summary>
    ''' Only the first entry with a matching PlatzHandle is reduced. If no entry matches, an
    ''' OfficeLineException is raised that names the short name of the missing position.
    ''' </summary>
    Public Shared Function SubstractLagerPositionCollection(lagerPosCol As LagerPositionCollection, minusLagerPos As LagerPosition) As LagerPositionCollection
        For Each LPos In lagerPosCol
            If LPos.PlatzHandle = minusLagerPos.PlatzHandle Then
                SubstractLagerPosition(LPos, minusLagerPos)
                Return lagerPosCol
            End If
        Next
        Throw New OfficeLineException(String.Format(My.Resources.ErrorLagerPosNotExists, minusLagerPos.Kurzbezeichnung))
    End Function

    ''' <summary>
    ''' Mutates lagerPos and returns that same object.
    ''' </summary>
    Public Shared Function SubstractLagerPosition(lagerPos As LagerPosition, minusLagerPos As LagerPosition) As LagerPosition
        Try
            ' A quantity is reduced only while it is positive, and the result may go negative:
            ' Menge 3 minus 5 gives -2, while Menge 0 stays 0.
            If lagerPos.Menge > 0 Then lagerPos.Menge = lagerPos.Menge - minusLagerPos.Menge
            If lagerPos.MengeBasis > 0 Then lagerPos.MengeBasis = lagerPos.MengeBasis - minusLagerPos.MengeBasis
            ' Empty collections are set on the subtrahend so the serial and batch subtraction
            ' below has input; this changes minusLagerPos as a side effect.
            If minusLagerPos.SeriennummernEintraege Is Nothing Then minusLagerPos.SeriennummernEintraege = New SeriennummernEintragCollection
            If minusLagerPos.ChargenCollection Is Nothing Then minusLagerPos.ChargenCollection = New ChargenEintragCollection
            ' Serial numbers and batches are subtracted through helper collections, and the
            ' results are written back as new entry collections.
            Dim snCol As New SeriennummernCollection(lagerPos.SeriennummernEintraege)
            snCol.Substruct(minusLagerPos.SeriennummernEintraege)
            lagerPos.SeriennummernEintraege = snCol.ToSeriennummernEintragCollection()
            Dim chCol As New ChargenCollection(lagerPos.ChargenCollection)
            chCol.Substract(minusLagerPos.ChargenCollection)
            lagerPos.ChargenCollection = chCol.ToChargenEintragCollection()

        Catch ex As Exception
            ' Any failure is rethrown as an OfficeLineException whose message carries the
            ' position's short name and the original message.
            Throw New OfficeLineException(String.Format("LagerPos {0}: {1}", lagerPos.Kurzbezeichnung, ex.Message))
        End Try

        Return lagerPos
    End Function

    ''' <summary>
    ''' If an entry with the same PlatzHandle exists, lagerPos is merged into it. Otherwise a new
    ''' entry with that handle is added, keyed by the short name when one is present, and lagerPos
    ''' is then merged into it.
    ''' </summary>
    Public Shared Sub AddLagerPos(lagerPositionen As LagerPositionCollection, lagerPos As LagerPosition)
        Try
            If lagerPos Is Nothing Then Exit Sub
            If lagerPositionen Is Nothing Then lagerPositionen = New LagerPositionCollection
            Dim iLagerPos As LagerPosition
            For Each iLagerPos In lagerPositionen
                If iLagerPos.PlatzHandle = lagerPos.PlatzHandle Then
                    AddLagerPos(iLagerPos, lagerPos)
                    Exit Sub
                End If
            Next
            ' A fresh entry is created instead of adding lagerPos itself, so later merges into the
            ' collection do not modify the caller's object.
            iLagerPos = New LagerPosition
            iLagerPos.PlatzHandle = lagerPos.PlatzHandle
            If Not String.IsNullOrEmpty(lagerPos.Kurzbezeichnung) Then
                iLagerPos.Kurzbezeichnung = lagerPos.Kurzbezeichnung
                lagerPositionen.Add(iLagerPos, lagerPos.Kurzbezeichnung)
            Else
                lagerPositionen.Add(iLagerPos)
            End If
            AddLagerPos(iLagerPos, lagerPos)

        Catch ex As Exception
            Throw New OfficeLineException(String.Format("LagerPos {0}: {1}", lagerPos.Kurzbezeichnung, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Adds both quantities onto lPos, and the batches and serial numbers of lagerPos are merged
    ''' into those of lPos.
    ''' </summary>
    Public Shared Sub AddLagerPos(lPos As LagerPosition, lagerPos As LagerPosition)
        lPos.MengeBasis += lagerPos.MengeBasis
        lPos.Menge += lagerPos.Menge
        ' Batches are merged through ChargenCollection and serial numbers through
        ' SeriennummernCollection; the merged results replace the collections on lPos.
        Dim chCol As New ChargenCollection(lPos.ChargenCollection)
        chCol.Merge(lagerPos.ChargenCollection)
        lPos.ChargenCollection = chCol.ToChargenEintragCollection
        Dim snCol As New SeriennummernCollection(lPos.SeriennummernEintraege)
        snCol.Merge(New SeriennummernCollection(lagerPos.SeriennummernEintraege))
        lPos.SeriennummernEintraege = snCol.ToSeriennummernEintragCollection
    End Sub

    ''' <summary>
    ''' Applies the single-position overload to each entry; a Nothing collection is ignored.
    ''' </summary>
    Public Shared Sub RefreshLagerposBasisMenge(lagerPositionen As LagerPositionCollection, umrechnungsfaktorLme As Decimal, nksBasis As Short)
        If lagerPositionen Is Nothing Then Exit Sub

        For Each lagerPos In lagerPositionen
            RefreshLagerposBasisMenge(lagerPos, umrechnungsfaktorLme, nksBasis)
        Next
    End Sub

    Public Shared Sub RefreshLagerposBasisMenge(lagerPos As LagerPosition, umrechnungsfaktorLme As Decimal, nksBasis As Short)

        If lagerPos Is Nothing Then Exit Sub

        ' A factor of 0 is treated as 1, which means no conversion.
        If umrechnungsfaktorLme = 0 Then umrechnungsfaktorLme = 1
        ' With a real factor, MengeBasis is derived from Menge by ArtikelMengen.Transform, with
        ' nksBasis passed as the base decimal places. With factor 1, Menge 5 and MengeBasis 4,
        ' MengeBasis simply becomes 5.
        If umrechnungsfaktorLme <> 1 Then
            lagerPos.MengeBasis = ArtikelMengen.Transform(lagerPos.Menge, umrechnungsfaktorLme, True, nksBasis, 0)
        ElseIf lagerPos.Menge <> lagerPos.MengeBasis Then
            lagerPos.MengeBasis = lagerPos.Menge
        End If

    End Sub

    ''' <summary>
    ''' Joins all warehouse codes of a site with the delimiter. For example, codes A and B with the
    ''' default ";" give "A;B", and an unknown site gives an empty string.
    ''' </summary>
    Public Shared Function Lagerstandort2LagerkennungenList(man As Mandant, standort As String, Optional del As String = ";") As String
        Dim sql As StringBuilder

        Dim results As String = String.Empty
        sql = New StringBuilder
        sql.Append("SELECT Lagerkennung FROM ELBELORLagerorte")
        sql.Append(" WHERE Mandant = @MANDANT AND USER_Standort = @ZIELSTANDORT")
        sql.Append(" ORDER BY USER_Standort")

        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
        cmd.AppendInParameter("MANDANT", GetType(Int16), man.Id)
        cmd.AppendInParameter("ZIELSTANDORT", GetType(String), standort)

        Using reader = cmd.ExecuteReader()
            While reader.Read()
                If Len(results) > 0 Then results &= del
                results &= reader.GetString("LagerKennung")
            End While
        End Using

        Return results
    End Function

    ''' <summary>
    ''' Looks up a warehouse's site through the generic Lookup, passing the condition built on the
    ''' parameterised command; an unknown code yields the empty-string default.
    ''' </summary>
    Public Shared Function GetLagerstandort(man As Mandant, lagerkennung As String) As String
        Dim sql As StringBuilder

        sql = New StringBuilder
        sql.Append("Mandant = @Mandant AND Lagerkennung = @Lagerkennung")

        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Lagerkennung", GetType(String), lagerkennung)
        Return man.MainDevice.GenericConnection.Lookup.GetString("USER_Standort", "ELBELORLagerorte", cmd.DynamicSql, "")
    End Function

    ''' <summary>
    ''' Finds a location's site by joining the location to its warehouse; returns String.Empty when
    ''' no row is found.
    ''' </summary>
    Public Shared Function GetLagerstandort(man As Mandant, platzID As Integer) As String
        Dim sql As New StringBuilder

        sql.Append("SELECT o.USER_Standort")
        sql.Append(" FROM ELBELORLagerorte o")
        sql.Append(" INNER JOIN ELBELORLagerplaetze p")
        sql.Append("     ON o.Mandant = p.Mandant AND o.Lagerkennung = p.Lagerkennung")
        sql.Append(" WHERE p.Mandant = @Mandant AND p.PlatzID = @PlatzID")

        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("PlatzID", GetType(Int32), platzID)

        Using dataReader As IGenericReader = cmd.ExecuteReader()
            If dataReader.Read() Then
                Return dataReader.GetString("USER_Standort")
            End If
        End Using

        Return String.Empty

    End Function

    ''' <summary>
    ''' Sums an article's quantity for one batch across stock records. When platzID &gt; 0 the sum
    ''' covers that one location; 0 or less covers all locations. The ReadUnCommitted hint lets the
    ''' query read rows without waiting for locks.
    ''' </summary>
    Public Shared Function GetChargenBestand(man As Mandant, artikel As String, charge As String, platzID As Integer) As Decimal

        Dim sql As New StringBuilder

        sql.Append("SELECT SUM(ELBELORLagerplatzbestaendeChargen.Menge) AS Menge")
        sql.Append(" FROM ELBELORLagerplatzbestaendeChargen WITH (ReadUnCommitted)")
        sql.Append("  INNER JOIN ELBELORLagerplatzbestaende WITH (ReadUnCommitted)")
        sql.Append("   ON ELBELORLagerplatzbestaende.Mandant = ELBELORLagerplatzbestaendeChargen.Mandant")
        sql.Append("   AND ELBELORLagerplatzbestaende.BestandsID = ELBELORLagerplatzbestaendeChargen.BestandsID")
        sql.Append("  WHERE ELBELORLagerplatzbestaende.Mandant = @Mandant")
        sql.Append("   AND ELBELORLagerplatzbestaende.Artikelnummer = @Artikelnummer")
        sql.Append("   AND ELBELORLagerplatzbestaendeChargen.Charge = @Charge")

        If platzID > 0 Then sql.Append("   AND ELBELORLagerplatzbestaende.PlatzID = @PlatzID")

        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        If platzID > 0 Then cmd.AppendInParameter("PlatzID", GetType(Integer), platzID)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("Charge", GetType(String), charge)

        Try
            Using dataReader As IGenericReader = cmd.ExecuteReader()
                ' An aggregate query returns a single row, so the first row's sum is returned.
                While dataReader.Read()
                    Return dataReader.GetDecimal("Menge")
                End While
            End Using
        Catch ex As Exception
            Throw
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns 1 if the serial number is recorded in the article's stock, at the given location
    ''' when platzID &gt; 0, and 0 otherwise.
    ''' </summary>
    Public Shared Function GetSerienNrBestand(man As Mandant, artikel As String, serienNr As String, platzID As Integer) As Short

        Dim sql As New StringBuilder
        sql.Append("SELECT ELBELORLagerplatzbestaendeSerienNr.Seriennummer")
        sql.Append(" FROM ELBELORLagerplatzbestaendeSerienNr WITH (ReadUnCommitted)")
        sql.Append("  INNER JOIN ELBELORLagerplatzbestaende WITH (ReadUnCommitted)")
        sql.Append("   ON ELBELORLagerplatzbestaende.Mandant = ELBELORLagerplatzbestaendeSerienNr.Mandant")
        sql.Append("   AND ELBELORLagerplatzbestaende.BestandsID = ELBELORLagerplatzbestaendeSerienNr.BestandsID")
        sql.Append("  WHERE ELBELORLagerplatzbestaende.Mandant = @Mandant")
        sql.Append("   AND ELBELORLagerplatzbestaende.Artikelnummer = @Artikelnummer")
        sql.Append("   AND ELBELORLagerplatzbestaendeSerienNr.Seriennummer = @Seriennummer")

        If platzID > 0 Then sql.Append("   AND ELBELORLagerplatzbestaende.PlatzID = @PlatzID")

        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        If platzID > 0 Then cmd.AppendInParameter("PlatzID", GetType(Integer), platzID)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("Seriennummer", GetType(String), serienNr)

        Try
            Using dataReader As IGenericReader = cmd.ExecuteReader()
                While dataReader.Read()
                    ' Wenn der Datensatz gefunden wird, reicht das.
                    Return 1
                End While
            End Using
        Catch ex As Exception
            Throw
        End Try
        Return 0

    End Function


End Class
