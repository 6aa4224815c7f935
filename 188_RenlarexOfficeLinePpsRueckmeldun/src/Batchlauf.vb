' Collects feedback records (Rueckmeldung) into two dictionaries, one to delete and one to save,
' keyed by the string form of each record's handle, and commits them as one batch run. Init must
' be called first because it creates both dictionaries and stores the Mandant. Save first runs
' Delete and stops if any deletion fails. It then takes two named multi-user locks, saves pending
' stock jobs and the global stock-booking batch, maps booking errors back onto the owning records,
' writes the records, updates dispo and finally runs LagerzugangDispoUpdate once for each
' BelegHandle that has split records. Failures are gathered in the shared Errors object.
Imports System.Collections.Generic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' Collection aller Rückmeldungen eines Batchlaufs aufgrund der Verdichtung je Beleg
''' Aufbau für die Verdichtung: BelegHandle | BelegAuftragsHandle | Personalnummer | Zeitart | Zeitstufe
'''                             BelegHandle | BelegFaBewVzgHandle | Serialnummer
''' </summary>
Public Class Batchlauf

    'Properties
    ''' <summary>
    ''' Alle aufgrund der Vorgabewerte gesammelte und erstellte Rückmeldungen (entsprechens einer Rückmeldedialogzeile)
    ''' Pseudo-Key
    '''  Mit Beleg:  BelegHandle | BelegAuftragsHandle | Personalnummer | Zeitart | Zeitstufe | Serialnummer
    '''  Preset kein Beleg:  BelegFaBewVzgHandle | Serialnummer
    ''' </summary>
    Public ReadOnly Property RueckmeldungenSaved() As RueckmeldungDictionary
        Get
            Return _rueckmeldungenSaved
        End Get
    End Property
    ''' <summary>
    ''' Both dictionaries stay Nothing until Init runs, so DeletedAdd and SavedAdd must not be
    ''' called before Init.
    ''' </summary>
    Private _rueckmeldungenDeleted As RueckmeldungDictionary
    Private _rueckmeldungenSaved As RueckmeldungDictionary

    Public ReadOnly Property RueckmeldungenDeleted() As RueckmeldungDictionary
        Get
            Return _rueckmeldungenDeleted
        End Get
    End Property

    Private _mandant As Engine.Mandant

    ''' <summary>
    ''' Shared error sink for the whole run; Delete creates it on demand, and Save's exception
    ''' handler creates it too if it is still Nothing.
    ''' </summary>
    Private _errors As ApplicationStateInfo
    Public Property Errors() As ApplicationStateInfo
        Get
            Return _errors
        End Get
        Set(ByVal Value As ApplicationStateInfo)
            _errors = Value
        End Set
    End Property

    ''' <summary>
    ''' Alleinit Für die Void-Rückmeldung
    ''' </summary>
    ''' <param name="mandant"></param>
    Public Sub Init(ByVal mandant As Engine.Mandant)
        ' Replacing both collections and clearing Errors lets the same instance be reused for a
        ' new batch run without carrying over old records or messages.
        _rueckmeldungenDeleted = New RueckmeldungDictionary
        _rueckmeldungenSaved = New RueckmeldungDictionary
        _mandant = mandant
        _errors = Nothing
    End Sub

    Public Sub DeletedAdd(ByVal rueckmeldung As Rueckmeldung)
        ' A Nothing record is silently ignored rather than stored under an empty key.
        If rueckmeldung Is Nothing Then Exit Sub

        ' Dictionary.Add throws on a duplicate key, so the same RueckmeldungsHandle cannot be
        ' queued twice for deletion.
        _rueckmeldungenDeleted.Add(CStr(rueckmeldung.RueckmeldungsHandle), rueckmeldung)
    End Sub
    Public Sub SavedAdd(ByVal rueckmeldung As Rueckmeldung)
        If rueckmeldung Is Nothing Then Exit Sub

        ' Save later looks up records by this same string key when it maps stock bookings back to
        ' them, so the key format must match CStr of the handle.
        _rueckmeldungenSaved.Add(CStr(rueckmeldung.RueckmeldungsHandle), rueckmeldung)
    End Sub

    Public Function Save() As Boolean
        ' Deletions come first; if any one fails, nothing is saved and neither lock is taken.
        If Not Delete() Then Return False

        Try
            ' The locks are taken in the order MEK-Berechnung, then Lagerbuchung, and the nested
            ' Using blocks release them in reverse order, even when an exception leaves the block.
            Using mekLock As Renlarex.Core.MultiUser.SerializationWaitHandle = Renlarex.Core.MultiUser.SerializationWaitHandle.GetLockedHandle(_mandant.MultiUserServiceMain, "MEK-Berechnung") ' Semaphore für Lagerauflösung und  Abgleich LagerbuchungBatchlauf.GrpInfoLagerauflösung
                Using lagerLock As Renlarex.Core.MultiUser.SerializationWaitHandle = Renlarex.Core.MultiUser.SerializationWaitHandle.GetLockedHandle(_mandant.MultiUserServiceMain, "Lagerbuchung") ' Semaphore für LagerPlatzbuchung.Lagerbuchung oder LagerJob.Lagerbuchung
                    'Jobs und LagerJobs aufzeichnen
                    For Each rm As Rueckmeldung In Me.RueckmeldungenSaved.Values
                        ' Only jobs with JobHandleNew > 0 are saved. The resulting JobHandle is
                        ' copied to the record, and for split records also to Split, before any
                        ' record is written, so the written data references the saved job.
                        If rm.LagerJob IsNot Nothing AndAlso rm.LagerJob.JobHandleNew > 0 Then
                            rm.LagerJob.SaveJob()
                            rm.LagerJobHandle = rm.LagerJob.JobHandle
                            If rm.RueckmeldungTyp = EnumRuecksper.BelegpositionSplit Then
                                If rm.Split IsNot Nothing Then
                                    rm.Split.LagerjobHandle = rm.LagerJobHandle
                                End If
                            End If
                        End If
                    Next

                    'Lagerbuchungen herausvertracken, wenn Kommisionier-Lagerbuchung-Protokollierung eingeschaltet ist
                    If Globals.LagerbuchungBatchlauf IsNot Nothing AndAlso Globals.LagerbuchungBatchlauf.Lagerbuchungen.Count <> 0 Then
                        Globals.LagerbuchungBatchlauf.SaveBatch(False, False, False)

                        For Each buchung As LagerplatzBuchung In Globals.LagerbuchungBatchlauf.Lagerbuchungen
                            ' The indexer throws if a booking's RueckmeldungHandle is not among
                            ' the saved records; the Catch below then turns this into error 4858.
                            Dim rm As Rueckmeldung = Me.RueckmeldungenSaved(CStr(buchung.LagerPosition.RueckmeldungHandle))
                            If Not buchung.IstGespeichert AndAlso buchung.Errors IsNot Nothing Then
                                Dim err As ApplicationStateInfoItem
                                For Each err In buchung.Errors
                                    ' Only the first error added to a record that has none yet
                                    ' gets the full ErrorLagerbuchungFormat text with BelegHandle
                                    ' and RueckmeldungsHandle. Later ones are appended as they
                                    ' are. A Kurzbezeichnung of "*" adds no prefix; for example
                                    ' "L01" with description "X" gives "L01 X".
                                    If rm.Errors.Count = 0 Then 'Lagerauflösung
                                        If buchung.LagerPosition.Kurzbezeichnung = "*" Then
                                            rm.Errors.AppendError(err.Number, My.Resources.Resources.ErrorLagerbuchungFormat(rm.BelegHandle, rm.RueckmeldungsHandle, err.Description))
                                        Else
                                            rm.Errors.AppendError(err.Number, My.Resources.Resources.ErrorLagerbuchungFormat(rm.BelegHandle, rm.RueckmeldungsHandle, buchung.LagerPosition.Kurzbezeichnung & " " & err.Description))
                                        End If
                                    Else
                                        If buchung.LagerPosition.Kurzbezeichnung = "*" Then
                                            rm.Errors.AppendError(err.Number, err.Description)
                                        Else
                                            rm.Errors.AppendError(err.Number, buchung.LagerPosition.Kurzbezeichnung & " " & err.Description)
                                        End If
                                    End If
                                Next
                                ' Resetting the booking handle to 0 keeps UpdateDispo from
                                ' counting this position's quantity, because it only sums
                                ' positions whose LagerbuchungHandle is nonzero.
                                buchung.LagerPosition.LagerbuchungHandle = 0
                                ' Marks the record by setting the bit value 2048 in its Status.
                                rm.Status = Renlarex.Core.Tools.BitOperations.SetBit(rm.Status, 2048, True)
                            End If
                        Next

                        'Das Protokoll wurde bei SaveBatch gespeichert!
                        BasicFunctions.UpdateDatumLagerBewegungsProtokoll(_mandant, 0, Globals.LagerbuchungBatchlauf.LagerBewegungProtokollDatum)
                    End If

                    'Rückmeldungen speichern
                    For Each RM As Rueckmeldung In Me.RueckmeldungenSaved.Values.Where(Function(RM_) RM_.RueckmeldungTyp <> EnumRuecksper.BelegpositionSplit).Select(Function(RM_) RM_)
                        RM.Write()
                    Next

                    ' The order matters: non-split records are written first, then dispo is
                    ' updated from them, and only afterwards are the split records written.
                    UpdateDispo()
                    For Each RM As Rueckmeldung In Me.RueckmeldungenSaved.Values.Where(Function(RM_) RM_.RueckmeldungTyp = EnumRuecksper.BelegpositionSplit).Select(Function(RM_) RM_)
                        RM.Write()
                    Next


                    'LagerzugangDispoUpdate für Lagerjob Position muß als letztes passieren
                    Dim letzteRueckmeldung As Rueckmeldung = Nothing
                    ' Split records are sorted by BelegHandle, and the call is made when the
                    ' handle changes, using the first record of each group. For example, handles
                    ' 5, 5, 7 give a call for 5 inside the loop and one for 7 after it.
                    For Each RM As Rueckmeldung In _
                     (From RM_ In Me.RueckmeldungenSaved.Values
                      Where RM_.RueckmeldungTyp = EnumRuecksper.BelegpositionSplit
                      Select RM_
                      Order By RM_.BelegHandle)
                        If letzteRueckmeldung Is Nothing Then letzteRueckmeldung = RM
                        If RM.BelegHandle <> letzteRueckmeldung.BelegHandle Then
                            Tools.LagerzugangDispoUpdate(_mandant, letzteRueckmeldung.BelegHandle, 0, letzteRueckmeldung.NksBasis, letzteRueckmeldung.UmrechnungsfaktorLme)
                            letzteRueckmeldung = RM
                        End If
                    Next
                    ' This covers the last group, which the loop never closes; with no split
                    ' records letzteRueckmeldung stays Nothing and no call is made.
                    If letzteRueckmeldung IsNot Nothing Then
                        Tools.LagerzugangDispoUpdate(_mandant, letzteRueckmeldung.BelegHandle, 0, letzteRueckmeldung.NksBasis, letzteRueckmeldung.UmrechnungsfaktorLme)
                    End If
                End Using
            End Using
            Return True
        Catch ex As Exception
            ' This guard covers the case where Errors was set to Nothing through the public
            ' setter.
            If Errors Is Nothing Then Errors = New ApplicationStateInfo
            Errors.AppendError(4858, "RueckmeldungenBatchlauf.bSave " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Updates position dispo for Beleg and Preset records that have a position handle. For
    ''' stock-managed records whose first place has a PlatzHandle, only booked places are summed.
    ''' Otherwise the record's Menge is used. For example, places with 3 (booked) and 2 (booking
    ''' reset) give 3. The sum only gates the call; UpdatePositionDispo receives the record itself.
    ''' </summary>
    Private Sub UpdateDispo()
        For Each Rueckmeldung As Rueckmeldung In _
                    (From r In Me.RueckmeldungenSaved.Values
                     Where (r.RueckmeldungTyp = EnumRuecksper.BelegpositionBeleg OrElse r.RueckmeldungTyp = EnumRuecksper.BelegpositionPreset) _
                            AndAlso r.BelegPositionsHandle <> 0
                     Select r)

            Dim summeMengenVerwendung As Decimal = Decimal.Zero

            If Rueckmeldung.MitLagerfuehrung AndAlso Rueckmeldung.Lagerplaetze IsNot Nothing AndAlso Rueckmeldung.Lagerplaetze.Count > 0 AndAlso _
               (CType(Rueckmeldung.Lagerplaetze(0), LagerPosition)).PlatzHandle <> 0 Then
                For Each LagerPosition As LagerPosition In Rueckmeldung.Lagerplaetze
                    If LagerPosition.LagerbuchungHandle <> 0 Then
                        summeMengenVerwendung = summeMengenVerwendung + LagerPosition.Menge
                    End If
                Next
            Else
                summeMengenVerwendung = summeMengenVerwendung + Rueckmeldung.Menge
            End If
            ' Records with any Entnahmeverfahren set are skipped, as are those whose summed
            ' quantity is zero.
            If summeMengenVerwendung <> Decimal.Zero AndAlso Rueckmeldung.Entnahmeverfahren = String.Empty Then
                Tools.UpdatePositionDispo(_mandant, Rueckmeldung)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deletes non-split records before split ones and stops at the first failure, so records
    ''' deleted earlier stay deleted. A record's own errors are copied into Errors unless it is an
    ''' external call. If Init has not run or nothing is queued, it returns True.
    ''' </summary>
    Friend Function Delete() As Boolean

        If Me.Errors Is Nothing Then Me.Errors = New ApplicationStateInfo

        If Me.RueckmeldungenDeleted IsNot Nothing Then

            For Each Rueckmeldung As Rueckmeldung In _
                (From RM In Me.RueckmeldungenDeleted.Values
                 Where RM.RueckmeldungTyp <> EnumRuecksper.BelegpositionSplit
                 Select RM)
                If Not Rueckmeldung.Delete Then
                    If Not Rueckmeldung.IstExternerAufruf Then
                        If Rueckmeldung.Errors IsNot Nothing AndAlso Rueckmeldung.Errors.Count > 0 Then
                            For Each [error] As ApplicationStateInfoItem In Rueckmeldung.Errors
                                Me.Errors.AppendError([error].Number, [error].Description)
                            Next
                        End If
                    End If
                    Return False
                End If
            Next

            For Each Rueckmeldung As Rueckmeldung In _
                (From RM In Me.RueckmeldungenDeleted.Values
                 Where RM.RueckmeldungTyp = EnumRuecksper.BelegpositionSplit
                 Select RM)
                If Not Rueckmeldung.Delete Then
                    If Not Rueckmeldung.IstExternerAufruf Then
                        If Rueckmeldung.Errors IsNot Nothing AndAlso Rueckmeldung.Errors.Count > 0 Then
                            For Each [error] As ApplicationStateInfoItem In Rueckmeldung.Errors
                                Me.Errors.AppendError([error].Number, [error].Description)
                            Next
                        End If
                    End If
                    Return False
                End If
            Next

        End If
        Return True
    End Function

    Public Sub New()

    End Sub
End Class

''' <summary>
''' A Dictionary(Of String, Rueckmeldung) marked Serializable, so that batch collections can be
''' serialized.
''' </summary>
<System.Serializable()> _
Public Class RueckmeldungDictionary
    Inherits Dictionary(Of String, Rueckmeldung)

    ''' <summary>
    ''' Dictionary deserializes through this (info, context) constructor, so a serializable subclass
    ''' has to forward it to the base class.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub
End Class
