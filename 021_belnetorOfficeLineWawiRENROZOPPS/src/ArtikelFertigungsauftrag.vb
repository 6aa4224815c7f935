' Gathers the production orders of one article and characteristic, lets callers mark some of them,
' and merges the marked ones into one newly created production order. ReadFertigungsauftraege
' fills the Fertigungsauftraege collection from a query. SelectFertigungsauftrag and
' DeselectFertigungsauftrag toggle the IsSelected flag that Fertigungsmenge, Sollstarttermin,
' Materialien and Execute all filter on. Execute builds the new order, records and zeroes the
' source quantities in its memo, copies their causers, then saves the new order and the sources
' inside one connection transaction and points successor references at the new order. ArtikelRM
' holds one feedback's storage position and keeps its target-unit quantity derived from its base
' quantity.
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.GenericDevice
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine

''' <summary>
''' Call ReadFertigungsauftraege before selecting orders or calling Execute, because selection,
''' totals and the merge all work only on the loaded collection.
''' </summary>
Public Class ArtikelFertigungsauftrag
Implements IDisposable

#Region "Members"
    Private _man As Mandant
    Private _errors As ApplicationStateInfo
    Private _artikelnummer As String
    Private _bezeichnung1 As String
    Private _bezeichnung2 As String
    Private _auspraegungID As Int32
    Private _matchcode As String
    Private _fertigungsmengeNeuDirty As Boolean
    Private _fertigungsmengeNeu As Decimal
    ''' <summary>
    ''' Once the setter has stored a different date, this flag stops the SollstartterminNeu getter
    ''' from recomputing the date from the selected orders.
    ''' </summary>
    Private _sollstartterminNeuDirty As Boolean
    Private _sollstartterminNeu As Date
    Private _dezimalstellenLager As Int16
    Private _lagermengeneinheit As String
    Private _fertigungsauftraege As FertigungsauftragCol
    Private _variante As String
    Private _mitunterauftraege As Boolean
    Private _einlastenSofort As Boolean
    Private _alteFaBeenden As Boolean
    Private _mitBegonneneFa As Boolean
    Private _verursacherCol As BelegVerursacherCollection
    Private _faBelegDest As Beleg
#End Region

#Region "Properties"
    Public ReadOnly Property Man() As Renlarex.OfficeLine.Engine.Mandant
        Get
            Return Me._man
        End Get
    End Property

    ''' <summary>
    ''' Created on first use, so Execute's error logging and callers reading errors always have an
    ''' object to work with.
    ''' </summary>
    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            If Me._errors Is Nothing Then
                Me._errors = New ApplicationStateInfo()
            End If
            Return Me._errors
        End Get
    End Property

    Public ReadOnly Property Artikelnummer() As String
        Get
            Return Me._artikelnummer
        End Get
    End Property

    Public ReadOnly Property Bezeichnung1() As String
        Get
            ' The value is cached after the first lookup, but an empty lookup result leaves the
            ' cache empty, so the query then runs again on every read.
            If System.String.IsNullOrEmpty(Me._bezeichnung1) Then
                Dim where As String = System.String.Format("Mandant={0} and Artikelnummer={1}", Me._man.Id, SqlStrings.ToSqlString(Me._artikelnummer))
                Me._bezeichnung1 = Me._man.MainDevice.GenericConnection.Lookup.GetString("Bezeichnung1", "Khkartikel With (ReadUncommitted)", where)
            End If
            Return Me._bezeichnung1
        End Get
    End Property

    Public ReadOnly Property Bezeichnung2() As String
        Get
            If System.String.IsNullOrEmpty(Me._bezeichnung2) Then
                Dim where As String = System.String.Format("Mandant={0} and Artikelnummer={1}", Me._man.Id, SqlStrings.ToSqlString(Me._artikelnummer))
                Me._bezeichnung2 = Me._man.MainDevice.GenericConnection.Lookup.GetString("Bezeichnung2", "Khkartikel With (ReadUncommitted)", where)
            End If
            Return Me._bezeichnung2
        End Get
    End Property

    Public ReadOnly Property AuspraegungID() As Int32
        Get
            Return Me._auspraegungID
        End Get
    End Property

    Public ReadOnly Property Matchcode() As String
        Get
            Return Me._matchcode
        End Get
    End Property

    'Summe alle markierten (ausgewählten) Fertigungsaufträge
    Public ReadOnly Property Fertigungsmenge() As Decimal
        Get
            ' Starts at zero, so with no order selected the sum is 0. For example, selected orders
            ' with 10 and 5.5 give 15.5.
            Dim result As Decimal = New Decimal()
            For Each fertigungsauftrag As abaFertigungsauftrag In Me.Fertigungsauftraege
                If fertigungsauftrag.IsSelected Then
                    result = Decimal.Add(result, fertigungsauftrag.Fertigungsmenge)
                End If
            Next
            Return result
        End Get
    End Property

    Public Property FertigungsmengeNeuDirty() As Boolean
        Get
            Return Me._fertigungsmengeNeuDirty
        End Get

        Set(ByVal value As Boolean)
            Me._fertigungsmengeNeuDirty = value
        End Set
    End Property

    ''' <summary>
    ''' Execute uses this value for the new order when it is not zero. Leaving it at 0 makes Execute
    ''' fall back to the sum in Fertigungsmenge.
    ''' </summary>
    Public Property FertigungsmengeNeu() As Decimal
        Get
            Return Me._fertigungsmengeNeu
        End Get

        Set(ByVal value As Decimal)
            If Not Decimal.Equals(Me._fertigungsmengeNeu, value) Then
                Me._fertigungsmengeNeu = value
            End If
        End Set
    End Property

    Public Property SollstartterminNeu() As Date
        Get
            ' Until a caller sets a new date, the getter follows the current selection and
            ' overwrites the stored value on each read.
            If Not Me._sollstartterminNeuDirty Then
                Me._sollstartterminNeu = Me.Sollstarttermin
            End If
            Return Me._sollstartterminNeu
        End Get

        Set(ByVal value As Date)
            If Not Date.Equals(Me._sollstartterminNeu, value) Then
                Me._sollstartterminNeu = value
                Me._sollstartterminNeuDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property Sollstarttermin() As Date
        Get
            ' Starts at the current time, so only start dates earlier than now can lower it. For
            ' example, with selected orders starting yesterday and next week the result is
            ' yesterday, and with no selection or only future orders the result is now.
            Dim result As Date = New Date()
            result = Date.Now
            For Each fertigungsauftrag As abaFertigungsauftrag In Me.Fertigungsauftraege
                If fertigungsauftrag.IsSelected Then
                    If (fertigungsauftrag.FaBeleg.SollStarttermin < result) Then
                        result = fertigungsauftrag.FaBeleg.SollStarttermin
                    End If
                End If
            Next
            Return result
        End Get
    End Property

    Public ReadOnly Property DezimalstellenLager() As Int16
        Get
            ' Unlike the other lookups this one is not cached and queries on every read; CShort
            ' throws if the looked-up text cannot be converted to Short.
            Dim where As String = System.String.Format("Mandant={0} and Artikelnummer={1}", Me._man.Id, SqlStrings.ToSqlString(Me._artikelnummer))
            Me._dezimalstellenLager = CShort(Me._man.MainDevice.GenericConnection.Lookup.GetString("Dezimalstellenlager", "Khkartikel With (ReadUncommitted)", where))
            Return Me._dezimalstellenLager
        End Get
    End Property

    Public ReadOnly Property Lagermengeneinheit() As String
        Get
            If System.String.IsNullOrEmpty(Me._lagermengeneinheit) Then
                Dim where As String = System.String.Format("Mandant={0} and Artikelnummer={1}", Me._man.Id, SqlStrings.ToSqlString(Me._artikelnummer))
                Me._lagermengeneinheit = Me._man.MainDevice.GenericConnection.Lookup.GetString("Lagermengeneinheit", "Khkartikel With (ReadUncommitted)", where)
            End If
            Return Me._lagermengeneinheit
        End Get
    End Property

    Public ReadOnly Property Fertigungsauftraege() As FertigungsauftragCol
        Get
            ' Created lazily, so the collection is never Nothing until Dispose clears it.
            If (Me._fertigungsauftraege Is Nothing) Then
                Me._fertigungsauftraege = New FertigungsauftragCol()
            End If
            Return Me._fertigungsauftraege
        End Get
    End Property

    Public Property Variante() As String
        Get
            Return Me._variante
        End Get

        Set(ByVal value As String)
            Me._variante = value
        End Set
    End Property

    Public Property MitUnterauftraege() As Boolean
        Get
            Return Me._mitunterauftraege
        End Get

        Set(ByVal value As Boolean)
            Me._mitunterauftraege = value
        End Set
    End Property

    Public Property EinlastenSofort() As Boolean
        Get
            Return Me._einlastenSofort
        End Get

        Set(ByVal value As Boolean)
            Me._einlastenSofort = value
        End Set
    End Property

    Public Property AlteFaBeenden() As Boolean
        Get
            Return Me._alteFaBeenden
        End Get

        Set(ByVal value As Boolean)
            Me._alteFaBeenden = value
        End Set
    End Property

    Public Property MitBegonneneFa() As Boolean
        Get
            Return Me._mitBegonneneFa
        End Get

        Set(ByVal value As Boolean)
            Me._mitBegonneneFa = value
        End Set
    End Property

    Public ReadOnly Property VerursacherCol() As BelegVerursacherCollection
        Get
            If (Me._verursacherCol Is Nothing) Then
                Me._verursacherCol = New BelegVerursacherCollection()
            End If
            Return Me._verursacherCol
        End Get
    End Property

    Public Property FaBelegDest() As Beleg
        Get
            Return Me._faBelegDest
        End Get

        Set(ByVal value As Beleg)
            Me._faBelegDest = value
        End Set
    End Property

    Public ReadOnly Property Materialien() As FertigungsauftragMaterialCol
        Get
            ' Builds a new collection on every read, so changes made to the returned materials are
            ' not kept. Positions of type "MA" from the selected orders are grouped by the text
            ' "RessourceNummer::AuspraegungsHandle::PlatzHandle", and quantities with the same key
            ' are summed. For example, 4 and 6 of one material at one place give 10.
            Dim materiallienList As FertigungsauftragMaterialCol = New FertigungsauftragMaterialCol()
            Dim material As FertigungsauftragMaterial
            For Each fertigungsauftrag As abaFertigungsauftrag In Me.Fertigungsauftraege
                If Not fertigungsauftrag.IsSelected Then
                    Continue For
                End If
                For Each position As BelegPosition In fertigungsauftrag.FaBeleg.Positionen
                    If position.RessourceTyp <> "MA" Then
                        Continue For
                    End If
                    If materiallienList.Contains(System.String.Format("{0}::{1}::{2}", position.RessourceNummer, position.AuspraegungsHandle, position.PlatzHandle)) Then
                        material = materiallienList.Item(System.String.Format("{0}::{1}::{2}", position.RessourceNummer, position.AuspraegungsHandle, position.PlatzHandle))
                        material.Menge += position.Fertigungsmenge
                    Else
                        material = New FertigungsauftragMaterial(position.RessourceNummer, position.AuspraegungsHandle, position.PlatzHandle, Me)
                        material.Menge = position.Fertigungsmenge
                        material.Bezeichnung = position.Matchcode
                        material.LagerplatzHandle = position.PlatzHandle
                        materiallienList.Add(material)
                    End If
                Next
            Next
            Return materiallienList
        End Get
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Leaves the Mandant unset, so every member that uses _man fails until an instance is built
    ''' with the other constructor.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only the Mandant is checked for Nothing; the article number and characteristic are stored as
    ''' given and feed every later lookup and query.
    ''' </summary>
    Public Sub New(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungID As Int32)
        If man Is Nothing Then
            Throw New System.ArgumentNullException("Mandant")
        End If
        Me._man = man
        Me._artikelnummer = artikelnummer
        Me._auspraegungID = auspraegungID
    End Sub
#End Region

#Region "Public Methods"
    'Fertigungsauftrag in die Auswahl miteinbeziehen
    Public Sub SelectFertigungsauftrag(ByVal faBelID As Int32)
        ' Works only on orders already loaded by ReadFertigungsauftraege.
        Dim fertigungsauftrag As abaFertigungsauftrag = Me.Fertigungsauftraege.GetFaBeleg(faBelID)
        fertigungsauftrag.SetSelected(True, True)
    End Sub

    'Fertigungsauftrag aus der Auswahl ausschliessen
    Public Sub DeselectFertigungsauftrag(ByVal faBelID As Int32)
        Dim fertigungsauftrag As abaFertigungsauftrag = Me.Fertigungsauftraege.GetFaBeleg(faBelID)
        fertigungsauftrag.SetSelected(False, True)
    End Sub

    Public Sub ReadFertigungsauftraege()
        ' Every overload ends in the four-argument version. The default sort is "BelId", and the
        ' id-list overloads without a list pass Nothing.
        ReadFertigungsauftraege("BelId")

    End Sub

    Public Sub ReadFertigungsauftraege(ByVal belIdList As IList(Of Integer))
        ReadFertigungsauftraege(belIdList, "BelId")
    End Sub

    Public Sub ReadFertigungsauftraege(ByVal order As String)
        ReadFertigungsauftraege(Nothing, order)
    End Sub

    Public Sub ReadFertigungsauftraege(ByVal belIdList As IList(Of Integer), ByVal order As String)
        ' Rereading replaces the whole collection with new objects, so any earlier selection is
        ' lost.
        If Me.Fertigungsauftraege.Count > 0 Then
            Me.Fertigungsauftraege.Clear()
        End If
        Try
            ' MitBegonneneFa is passed into the query, so it must be set before reading for it to
            ' take effect.
            Using reader As IGenericReader = SqlPps.FertigungsauftraegeSelect(Me._man, Me._artikelnummer, Me._auspraegungID, order, Me.MitBegonneneFa, belIdList).ExecuteReader()
                While reader.Read()
                    Dim fertigungsauftrag As abaFertigungsauftrag = New abaFertigungsauftrag(Me._man, reader.GetInt32("BelID"))
                    fertigungsauftrag.FaBelID = reader.GetInt32("BelID")
                    fertigungsauftrag.SollStarttermin = reader.GetDateTime("Sollstarttermin")
                    fertigungsauftrag.SollEndtermin = reader.GetDateTime("Sollendtermin")
                    fertigungsauftrag.Fertigungsmenge = reader.GetDecimal("Fertigungmenge")
                    fertigungsauftrag.IstMenge = reader.GetDecimal("Istmenge")
                    fertigungsauftrag.Verursacher = reader.GetString("VerursacherVerkauf")
                    ' A comma is added only when both the sales and the production causer have
                    ' text. For example, "A" and "B" give "A, B", while "B" alone stays "B".
                    If fertigungsauftrag.Verursacher.Length > 0 _
                       And Not Info.IsNullOrEmpty(reader.GetString("VerursacherProduktion")) Then
                        fertigungsauftrag.Verursacher = fertigungsauftrag.Verursacher & ", "
                    End If
                    fertigungsauftrag.Verursacher = fertigungsauftrag.Verursacher & reader.GetString("VerursacherProduktion")
                    ' The running number is 1-based and taken from the count before the add. A
                    ' skipped duplicate does not increase the count, so numbers stay without gaps.
                    fertigungsauftrag.LfdNr = Me.Fertigungsauftraege.Count + 1
                    If Me.Fertigungsauftraege.Contains(fertigungsauftrag) Then
                    Else
                        Me.Fertigungsauftraege.Add(fertigungsauftrag)
                    End If
                End While
            End Using
        Catch ex As System.Exception
            Throw
        End Try
    End Sub

    Public Sub Execute()
        ' Tracks whether a transaction is open, so that the Finally block rolls back only a
        ' transaction that was begun and not committed.
        Dim inTransaction As Boolean = False
        Try
            'Neuen Fertigungsauftrag anlegen
            Me.FaBelegDest = Me.getNewFaBeleg()
            Me.FaBelegDest.EinlastenBelegungDispo = True
            ' For example, with FertigungsmengeNeu 0 and selected orders of 10 and 5, the new
            ' order gets 15; with FertigungsmengeNeu 12 it gets 12 whatever is selected.
            If Me.FertigungsmengeNeu <> Decimal.Zero Then
                Me.FaBelegDest.Fertigungsmenge = Me.FertigungsmengeNeu
            Else
                Me.FaBelegDest.Fertigungsmenge = Me.Fertigungsmenge
            End If
            Me.FaBelegDest.Sollmenge = Me.FaBelegDest.Fertigungsmenge
            ' A newline separates any existing memo text from the origin list that is appended
            ' next.
            If Not Info.IsNullOrEmpty(Me.FaBelegDest.Memo) Then
                Me.FaBelegDest.Memo = Me.FaBelegDest.Memo & Environment.NewLine
            End If
            ' UpdateFertigungsmenge reads each selected source document's quantity and then sets
            ' it to zero. Those zeroed documents are saved later in saveFaBelegeSource.
            Me.FaBelegDest.Memo = Me.FaBelegDest.Memo & Me.UpdateFertigungsmenge()

            ' Without a set date, the new order starts at the earliest selected start date, or now
            ' if none is earlier.
            Me.FaBelegDest.SollStarttermin = Me.SollstartterminNeu
            Me.FaBelegDest.Terminieren()
            Me.FaBelegDest.Recalc(Me._mitunterauftraege)
            Me.AddVerursacher()
            Me._man.MainDevice.GenericConnection.BeginTransaction()
            inTransaction = True
            ' A failed Einlasten throws error 25020 with the order's error summary, and the
            ' Finally block then rolls back.
            If Me.EinlastenSofort Then
                If Not Me.FaBelegDest.Einlasten(Me._mitunterauftraege) Then
                    Throw New OfficeLineException(25020, Me.FaBelegDest.Errors.GetDescriptionSummary())
                End If
            End If

            ' The same GARRITIX value is set on each source order before its save, and here before
            ' the new order's save.
            Me.FaBelegDest.GarritixProperties.ShortValues("belnetorUnterFaNichtZusammenfassen") = CShort(-1)
            If Not Me.FaBelegDest.Save(Me._mitunterauftraege) Then
                Throw New OfficeLineException(25020, Me.FaBelegDest.Errors.GetDescriptionSummary())
            End If

            ' The sources are saved after the new order because its BelegHandle is needed as the
            ' new successor id.
            Me.saveFaBelegeSource(Me.FaBelegDest.BelegHandle)

            If (inTransaction) Then
                Me._man.MainDevice.GenericConnection.CommitTransaction()
                ' The flag is cleared here so that the Finally block does not roll back a
                ' committed transaction.
                inTransaction = False
            End If
        Catch ex As System.Exception
            ' Exceptions are not passed on but logged into Errors, so Execute always returns
            ' normally and callers must check Errors to see whether it failed.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Me.Errors)
        Finally
            If inTransaction Then
                Me._man.MainDevice.GenericConnection.RollbackTransaction()
                inTransaction = False
            End If
        End Try
    End Sub
#End Region

#Region "Private methods"

    Private Function getNewFaBeleg() As Beleg
        ' Passes this object's Errors, so creation problems appear in the same place as Execute's
        ' errors.
        Dim bel As Beleg = PPSIntegration.CreateFertigungsauftrag(Me._man, Me._artikelnummer, Me._auspraegungID, Me._variante, Me._mitunterauftraege, Me.Errors)
        Return bel
    End Function

    Private Sub AddVerursacher()
        For Each auftrag As abaFertigungsauftrag In Me.Fertigungsauftraege
            If Not auftrag.IsSelected Then
                Continue For
            End If
            ' Each causer of each selected source order is added to the new order's collection;
            ' the class's own VerursacherCol is not involved.
            For Each verursacher As BelegVerursacher In auftrag.FaBeleg.VerursacherCollection
                Me.FaBelegDest.VerursacherCollection.Add(verursacher)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs inside Execute's open transaction. Any exception thrown here goes up to Execute, whose
    ''' Finally block rolls back.
    ''' </summary>
    Private Sub saveFaBelegeSource(ByVal faBelIDDestination As Integer)
        For Each auftrag As abaFertigungsauftrag In Me.Fertigungsauftraege
            If auftrag.IsSelected Then
                auftrag.FaBeleg.EinlastenBelegungDispo = True
                If Me.AlteFaBeenden Then
                    ' When AlteFaBeenden is set, each selected source order is ended before it is
                    ' recalculated and saved.
                    If Not auftrag.FaBeleg.BelegBeenden(auftrag.FaBeleg.BelegHandle, Me.Man) Then
                        Throw New OfficeLineException(25020, auftrag.FaBeleg.Errors.GetDescriptionSummary())
                    End If
                End If

                auftrag.FaBeleg.Recalc(Me._mitunterauftraege)
                auftrag.FaBeleg.GarritixProperties.ShortValues("belnetorUnterFaNichtZusammenfassen") = CShort(-1)
                If Not auftrag.FaBeleg.Save(Me._mitunterauftraege) Then
                    Throw New OfficeLineException(25020, auftrag.FaBeleg.Errors.GetDescriptionSummary())
                End If
                ' Points rows that named the old order as successor at the new order. For example,
                ' with new handle 500, old handle 120 and Mandant 1 the text is "UPDATE
                ' ELBELORPpsFaBelegePositionen SET BelIDNachfolger = 500 WHERE Mandant = 1  AND
                ' BelIDNachfolger = 120".
                Dim sql As System.Text.StringBuilder = New System.Text.StringBuilder()
                sql.Append("UPDATE ELBELORPpsFaBelegePositionen")
                sql.AppendFormat(" SET BelIDNachfolger = {0}", faBelIDDestination)
                sql.AppendFormat(" WHERE Mandant = {0}", Me.Man.Id)
                sql.AppendFormat("  AND BelIDNachfolger = {0}", auftrag.FaBeleg.BelegHandle)

                Try
                    Me.Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString())
                Catch ex As System.Exception
                    Throw
                End Try
            End If
            ' Dispose is called on every loaded order, selected or not, so the entries in
            ' Fertigungsauftraege should not be used after Execute reaches this loop.
            auftrag.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Builds the origin memo and, as a side effect, sets each selected source document's quantity
    ''' to zero after reading it. For example, orders 101 with 10 and 102 with 5 give the lines
    ''' "Ursprung: ", "101 (10);", "Ursprung: ", "102 (5);". The number format follows the current
    ''' culture.
    ''' </summary>
    Private Function UpdateFertigungsmenge() As String
        Dim memosb As System.Text.StringBuilder = New System.Text.StringBuilder()
        For Each auftrag As abaFertigungsauftrag In Me.Fertigungsauftraege
            If Not auftrag.IsSelected Then
                Continue For
            End If

            If memosb.Length > 0 Then
                memosb.AppendLine()
            End If
            memosb.Append("Ursprung: ")
            memosb.AppendLine()
            memosb.AppendFormat("{0} (", auftrag.FaBelID)
            memosb.AppendFormat("{0});", auftrag.FaBeleg.Fertigungsmenge)
            auftrag.FaBeleg.Fertigungsmenge = Decimal.Zero
        Next
        Return memosb.ToString()
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' So ermitteln Sie redundante Aufrufe

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' A second call does nothing. Collections are cleared, while the Mandant and the
        ' destination document are only released, not disposed.
        If Not Me.disposedValue Then
            If disposing Then
                If Not Me._fertigungsauftraege Is Nothing Then
                    ' Clearing removes the orders from the collection without calling Dispose on
                    ' them.
                    Me._fertigungsauftraege.Clear()
                    Me._fertigungsauftraege = Nothing
                End If
                If Not Me._verursacherCol Is Nothing Then
                    Me._verursacherCol.Clear()
                    Me._verursacherCol = Nothing
                End If
                If Not Me._faBelegDest Is Nothing Then
                    Me._faBelegDest = Nothing
                End If
                If Not Me._errors Is Nothing Then
                    Me._errors.Clear()
                    Me._errors = Nothing
                End If
                If Not Me._man Is Nothing Then
                    Me._man = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster bestmöglich zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Setzen Sie oben Bereinigungscode in Dispose(ByVal disposing As Boolean) ein.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
End Class

''' <summary>
''' Holds the ids of one feedback and a storage position whose Menge is always recalculated from
''' MengeBasis after every quantity change made through this class.
''' </summary>
Public Class ArtikelRM
    Public Artikel As String
    Public AuspraegungId As Integer
    Public PlatzId As Integer
    Public FaBelId As Integer
    Public RueckmeldungId As Integer
    Public RueckmeldungTyp As Integer

    ' the feedback types (ELBELORPpsRueckmeldungen.Typ) ArtikelRMList asks for: scrap is 7
    Public Enum RueckmeldungTypEnum
        Verschrottung = 7
    End Enum
    Public DatumZeitStart As Date
    Private _umrechnungsFaktorZielME As Decimal
    Private _nksBasis As Short
    Private _nksZielME As Short
    Private _lagerPos As LagerPosition

    ''' <summary>
    ''' A factor of zero or below is replaced by 1, and the target decimals by the base decimals, so
    ''' the target quantity then mirrors the base quantity. For example, factor 0 with nksBasis 3
    ''' gives factor 1 and 3 target decimals.
    ''' </summary>
    Public Sub New(ByVal nksBasis As Short, ByVal nksZielME As Short, ByVal umrechnungsFaktorZielMe As Decimal)
        Me._nksZielME = nksZielME
        Me._nksBasis = nksBasis
        Me._umrechnungsFaktorZielME = umrechnungsFaktorZielMe
        If Me._umrechnungsFaktorZielME <= 0 Then
            Me._umrechnungsFaktorZielME = 1
            Me._nksZielME = Me._nksBasis
        End If
    End Sub

    Public ReadOnly Property LagerPosition() As LagerPosition
        Get
            ' PlatzHandle is taken from PlatzId on first access only; changing PlatzId afterwards
            ' does not update an existing position.
            If Me._lagerPos Is Nothing Then
                Me._lagerPos = New LagerPosition With {
                    .PlatzHandle = Me.PlatzId,
                    .ChargenCollection = New ChargenEintragCollection(),
                    .SeriennummernEintraege = New SeriennummernEintragCollection()
                    }
            End If
            Return Me._lagerPos
        End Get
    End Property

    ''' <summary>
    ''' Reading Me.LagerPosition here creates the source's position if it does not exist yet, so
    ''' cloning always gives the copy a position.
    ''' </summary>
    Public Shadows Function Clone() As ArtikelRM
        Dim result As New ArtikelRM(Me._nksBasis, Me._nksZielME, Me._umrechnungsFaktorZielME) With {
        .Artikel = Me.Artikel,
        .AuspraegungId = Me.AuspraegungId,
        .PlatzId = Me.PlatzId,
        .FaBelId = Me.FaBelId,
        .RueckmeldungId = Me.RueckmeldungId,
        .RueckmeldungTyp = Me.RueckmeldungTyp,
        .DatumZeitStart = Me.DatumZeitStart,
        ._lagerPos = belnetor.OfficeLine.Integration.Extensions.LagerPosition.Clone(Me.LagerPosition)
        }
        Return result
    End Function

    Public Function ContainsCharge(ByVal charge As String) As Boolean
        ' Compares batch names case-insensitively through ToLower; a Nothing argument throws a
        ' NullReferenceException.
        Return Me.LagerPosition.ChargenCollection.Exists(Function(c As ChargenEintrag) c.Charge.ToLower = charge.ToLower)
    End Function

    ''' <summary>
    ''' Clears both quantities and the batch and serial number lists, so the position starts over
    ''' with nothing assigned.
    ''' </summary>
    Public Sub ResetMenge()
        Me.LagerPosition.Menge = Decimal.Zero
        Me.LagerPosition.MengeBasis = Decimal.Zero
        Me.LagerPosition.ChargenCollection.Clear()
        Me.LagerPosition.SeriennummernEintraege.Clear()
    End Sub

    Public Sub SetMenge(ByVal mengebasis As Decimal)
        ' Decimal.Round rounds halves to the nearest even digit. For example, with nksBasis 2,
        ' 1.005 becomes 1.00 and 1.015 becomes 1.02.
        mengebasis = Decimal.Round(mengebasis, Me._nksBasis)
        Me.ResetMenge()
        Me.LagerPosition.MengeBasis += mengebasis
        recalcMenge()
    End Sub

    Public Sub SetMenge(ByVal charge As ChargenEintrag)
        Me.ResetMenge()
        ' A zero-quantity batch leaves the position reset and empty. This overload does not round
        ' the batch quantity.
        If Decimal.Compare(charge.Menge, Decimal.Zero) = 0 Then
            Return
        End If
        Dim lagerpos As New LagerPosition With {
            .ChargenCollection = New ChargenEintragCollection(),
            .SeriennummernEintraege = New SeriennummernEintragCollection()
            }
        Me.LagerPosition.MengeBasis += charge.Menge
        recalcMenge()
        Me.LagerPosition.ChargenCollection.Add(belnetor.OfficeLine.Integration.Extensions.ChargenEintrag.Clone(charge))
    End Sub

    Friend Sub AddMenge(ByVal mengeBasis As Decimal)
        ' The rounded amount is added to the base quantity and, if batches exist, only to the
        ' first batch. For example, with two batches, adding 2 raises only the first batch by 2.
        mengeBasis = Decimal.Round(mengeBasis, Me._nksBasis)
        Me.LagerPosition.MengeBasis += mengeBasis
        recalcMenge()
        If Me.LagerPosition.ChargenCollection.Count > 0 Then
            Me.LagerPosition.ChargenCollection(0).Menge += mengeBasis
        End If
    End Sub

    Friend Sub AddMenge(ByVal charge As ChargenEintrag)
        ' Zero quantities are skipped. Otherwise the unrounded batch quantity is added to the base
        ' quantity, and a clone of the entry is merged into the batch list.
        If Decimal.Compare(charge.Menge, Decimal.Zero) = 0 Then
            Return
        End If
        Me.LagerPosition.MengeBasis += charge.Menge
        recalcMenge()
        belnetor.OfficeLine.Integration.Extensions.ChargenEintragCollection.Merge(Me.LagerPosition.ChargenCollection, belnetor.OfficeLine.Integration.Extensions.ChargenEintrag.Clone(charge))
    End Sub

    Private Sub recalcMenge()
        ' Derives Menge from MengeBasis with the conversion factor and the target-unit decimals.
        ' Every method here that changes MengeBasis calls this afterwards, so the two values stay
        ' in step.
        Me.LagerPosition.Menge = ArtikelMengen.Transform(Me.LagerPosition.MengeBasis, Me._umrechnungsFaktorZielME, False, Me._nksZielME, 0S)
    End Sub
End Class
