' Collects the production orders below a top-level production order that are flagged for
' combining, groups them by article number, characteristic handle and variant, and passes each
' group to an ArtikelFertigungsauftrag, which is executed with the end, delete and dispatch
' settings read from a mandant property. Execute is the entry point: it calls
' GetFAs4Zusammenfassen, which recursively fills the shared _faList, then SumFAs4Zusammenfassen,
' which reads that list and sets _sumFehler. Deletion of the collected orders then runs only if
' summing did not fail. Exceptions are caught and logged into Errors instead of being thrown, so
' callers must inspect Errors to detect problems.
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools

Public Class AutoFaZusammenfassen
    Implements IDisposable
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    Private _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
    Private _faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg
    Private _einlastenSofort As Boolean
    Private _alteFaLoeschen As Boolean
    Private _alteFaBeenden As Boolean
    Private _faList As New List(Of Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)

    Private _faSemaphore As Renlarex.Core.MultiUser.Semaphore
    Private _sumFehler As Boolean


    Public ReadOnly Property Man() As Renlarex.OfficeLine.Engine.Mandant
        Get
            Return _man
        End Get
    End Property

    Public ReadOnly Property Errors() As Renlarex.OfficeLine.Shared.ApplicationStateInfo
        Get
            ' Created on first access so LogError always has a target; Dispose clears and drops it
            ' again.
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal Man As Mandant, ByVal FaBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)
        If Man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If FaBeleg Is Nothing Then Throw New ArgumentNullException("Fertigungsauftrag - BelID")
        _man = Man
        _faBeleg = FaBeleg

        ' Value 1 selects ending the old orders and 2 selects deleting them; any other value
        ' leaves both flags False.
        Select Case CInt(Man.PropertyManager.GetValue(250207818))
            Case 1
                _alteFaBeenden = True : _alteFaLoeschen = False
            Case 2
                _alteFaBeenden = False : _alteFaLoeschen = True
        End Select
        ' CBool turns any nonzero property value into True.
        _einlastenSofort = CBool(Man.PropertyManager.GetValue(250207818))
    End Sub

    Public ReadOnly Property FaBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg
        Get
            ' Without a constructor argument, a new Beleg bound to Man is created on first access.
            If _faBeleg Is Nothing Then _faBeleg = New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(Man)
            Return _faBeleg
        End Get
    End Property

    Public ReadOnly Property EinlastenSofort As Boolean
        Get
            Return _einlastenSofort
        End Get
    End Property

    Public ReadOnly Property AlteFaLoeschen As Boolean
        Get
            Return _alteFaLoeschen
        End Get
    End Property

    Public ReadOnly Property AlteFaBeenden As Boolean
        Get
            Return _alteFaBeenden
        End Get
    End Property

    Public Sub Execute()
        ' Property nicht vorhanden 
        If Not FaBeleg.GarritixProperties.ExistParameter("belnetorUnterFaNichtZusammenfassen") Then
            ' The parameter is created with 0 if it is absent, so the read that follows always
            ' finds a value; any nonzero value ends Execute without combining anything.
            FaBeleg.GarritixProperties.ShortValues("belnetorUnterFaNichtZusammenfassen") = 0
        End If
        ' dieser Artikel wird nicht zusammengefasst 
        If ConversionHelper.ToBoolean(FaBeleg.GarritixProperties.ShortValues("belnetorUnterFaNichtZusammenfassen")) Then Exit Sub
        ' Orders that have a ParentBeleg end here, so only a top-level order starts the work. The
        ' steps must run in this order: summing reads the list that collection fills, and deletion
        ' depends on the _sumFehler flag that summing sets.
        Try
            ' Nur obere FA "Hauptauftrag" anzeigen, nicht "Unterauftraäge"
            If Not FaBeleg.ParentBeleg Is Nothing Then Exit Sub
            ' Liste mit zusammenzufassenden Fertigungsaufträgen füllen
            GetFAs4Zusammenfassen(FaBeleg)

            ' Wenn es zusammenzufassende Fertigungsaufträge gibt, diese zusammenfassen. 
            SumFAs4Zusammenfassen()

            ' Alte Aufträge nach dem Zusammenfassen löschen
            If AlteFaLoeschen AndAlso Not _sumFehler Then
                ' Every order gathered by GetFAs4Zusammenfassen is deleted, including orders that
                ' sat alone in their group.
                For Each fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg In _faList
                    fa.Delete(False, True)
                Next
            End If


        Catch ex As Exception
            ' The error is logged rather than rethrown, so Execute returns normally even when it
            ' fails.
            LogError(ex, Errors)
        End Try

    End Sub

    Public Sub SumFAs4Zusammenfassen()
        Dim nxArtNr As String = Nothing
        ' Nothing assigned to a Long gives 0.
        Dim nxAusprHnd As Long = Nothing
        Dim nxVariante As String = ""
        Dim listCount As Integer = 1
        Dim zusammengefasst As New List(Of Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)
        ' Reset on every call, so a failure in an earlier run does not block deletion in a later
        ' one.
        _sumFehler = False
        Try
            ' Schleife über Fertigungsaufträge in faList
            For Each fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg In _faList
                ' listCount starts at 1 and grows once per marked order. Orders that already
                ' belonged to an earlier group are skipped. Example: three orders share one
                ' key, so the first pass marks 3, and the next two passes
                ' are skipped.
                If zusammengefasst.Contains(fa) Then Continue For

                ' Variablen für nächsten Fertigungsauftrag laden
                nxArtNr = fa.Artikelnummer
                ' Article number, characteristic handle and variant together form the grouping key
                ' for this pass.
                nxAusprHnd = fa.AuspraegungsHandle
                nxVariante = fa.Variante
                ' Each group gets its own ArtikelFertigungsauftrag, which loads the orders of the
                ' given article and characteristic.
                Dim afa As New ArtikelFertigungsauftrag(Man, nxArtNr, nxAusprHnd)


                ' Fertigungsaufträge laden nach BelID
                afa.ReadFertigungsauftraege("BelId")

                ' Aufträge zum Zusammenfassen markieren
                For Each sa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg In _faList
                    ' kein gleicher Artikel -> weiter zu nächstem Fertigungsauftrag 
                    If sa.Artikelnummer <> nxArtNr Then Continue For
                    ' keine gleiche Musterkennung -> weiter 
                    If sa.AuspraegungsHandle <> nxAusprHnd Then Continue For
                    ' keine gleiche Variante -> weiter 
                    If sa.Variante <> nxVariante Then Continue For
                    ' The current order always matches its own key, so it is recorded here too.
                    ' Example: with _faList = A1, B, A2, where A1 and A2 share a key, the A1 pass
                    ' records A1 and A2, the B pass records B, and A2 is then skipped.
                    zusammengefasst.Add(sa)
                    ' Gleiche Fertigungsaufträge markieren -> wird eingelastet 
                    For Each ff As abaFertigungsauftrag In afa.Fertigungsauftraege
                        ' An entry in the article's list is selected when its FaBelID equals the
                        ' handle of a matching order from _faList.
                        If ff.FaBelID = sa.BelegHandle Then ff.SetSelected(True, False) : listCount += 1
                    Next
                Next

                ' The settings must be set before Execute; Execute runs once per distinct key
                ' group.
                afa.AlteFaBeenden = AlteFaBeenden
                afa.EinlastenSofort = EinlastenSofort
                afa.Execute()
            Next

        Catch ex As Exception
            ' Any exception ends the loop, so groups after the failing one are not processed. The
            ' flag also stops Execute from deleting the old orders.
            _sumFehler = True
            LogError(ex, Errors)
        End Try

    End Sub

    ''' <summary>
    ''' Walks the Unterauftrag positions depth first. An unflagged position is descended into
    ''' without being collected, while a flagged one is collected and its own sub-orders are not
    ''' visited.
    ''' </summary>
    Public Sub GetFAs4Zusammenfassen(ByVal fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)
        Dim subFa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg
        Try
            For Each pos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition In fa.Positionen
                If pos.PositionType <> Renlarex.OfficeLine.Pps.Fertigungsauftrag.PositionstypBelegposition.Unterauftrag Then Continue For
                If Not ConversionHelper.ToBoolean(pos.UserDefinedProperty("USER_MitUnterAuftragZusammenfassen")) Then
                    ' A handle of 0 or less means there is no follow-up order to descend into.
                    If pos.BelegHandleNachfolger > 0 Then
                        subFa = New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(Man)
                        subFa.Load(pos.BelegHandleNachfolger)
                        GetFAs4Zusammenfassen(subFa)
                    End If
                Else
                    subFa = New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(Man)
                    subFa.Load(pos.BelegHandleNachfolger)
                    ' A fresh Beleg is loaded on every visit, so List.Contains relies on Beleg's
                    ' equality to reject duplicates.
                    If _faList.Contains(subFa) = False Then _faList.Add(subFa)
                End If
            Next

        Catch ex As Exception
            ' Logged without rethrowing; the orders collected up to the failure stay in _faList
            ' and are still summed by Execute.
            LogError(ex, Errors)
        End Try

    End Sub

    Public ReadOnly Property FaSemaphore() As Renlarex.Core.MultiUser.Semaphore
        Get
            Return _faSemaphore
        End Get
    End Property

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Repeated calls do nothing. The semaphore is released, the order reference is dropped,
        ' and the error collection is cleared before it is released.
        If Not Me.disposedValue Then
            If disposing Then
                If _faSemaphore IsNot Nothing Then
                    DisposeSemaphore(_faSemaphore)
                    _faSemaphore = Nothing
                End If
                If Not _faBeleg Is Nothing Then
                    _faBeleg = Nothing
                End If
                If Not _errors Is Nothing Then
                    _errors.Clear()
                    _errors = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(disposing As Boolean) weiter oben ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
