' Saves the pallet managers' tracking queue (defined by no folder; 019 names it): each queued event, parsed, becomes a
' row of abaTrackingEvent (026/sql), as 026's TrackingEventData stores the events of the C# pallets.
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

''' <summary>
''' Holds only shared members, so callers use Save and Progress without an instance; Save drains the
''' given queue and raises Progress once for each row it writes.
''' </summary>
Public Class TrackingQueueDataProvider

    ''' <summary>
    ''' Sender is always Nothing; the args carry the rows written so far and the queue size taken at
    ''' the start, so a queue of 3 events raises 1 of 3, 2 of 3, then 3 of 3, and an empty queue
    ''' raises nothing.
    ''' </summary>
    Public Shared Event Progress As EventHandler(Of ProgressEventArgs)

    ''' <summary>Empties the queue into abaTrackingEvent, in the caller's transaction.</summary>
    Public Shared Sub Save(ByVal man As Mandant, ByVal queue As TrackingQueue)
        ' A missing queue is a no-op: no row is written and no Progress is raised.
        If queue Is Nothing Then Return
        ' The total is taken before the loop because each Dequeue lowers queue.Count.
        Dim count As Integer = queue.Count
        Dim done As Integer = 0
        While queue.Count > 0
            ' Each event leaves the queue before it is written, so if the insert throws, that
            ' event is already gone and the rows written before it remain in the caller's
            ' transaction.
            Dim evt As TrackingEvent = queue.Dequeue()
            ' Parse runs against the company before any of the event's fields are read into
            ' parameters.
            evt.Parse(man)
            ' A new command is built and executed for each event, giving one INSERT per dequeued
            ' event.
            Dim com As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(
                "INSERT INTO abaTrackingEvent (Mandant, EventTyp, EventTypDetaliert, EventHauptId, EventDetailiertId, IstReverced, LagerWirkung, QuellLagerPlatzId, ZielLagerPlatzId, Benutzer, Datum, AppDatum, VerursacherTyp, VerursacherTypDetaliert, VerursacherHauptId, VerursacherMaschineId)" &
                " VALUES (@Mandant, @EventTyp, @EventTypDetaliert, @EventHauptId, @EventDetailiertId, @IstReverced, @LagerWirkung, @QuellLagerPlatzId, @ZielLagerPlatzId, @Benutzer, @Datum, @AppDatum, @VerursacherTyp, @VerursacherTypDetaliert, @VerursacherHauptId, @VerursacherMaschineId)")
            com.AppendInParameter("Mandant", GetType(Int32), CInt(man.Id))
            com.AppendInParameter("EventTyp", GetType(Int32), CInt(evt.EventType))
            ' A Nothing text is stored as an empty string, here and for Benutzer.
            com.AppendInParameter("EventTypDetaliert", GetType(String), If(evt.EventTypDetaliert, ""))
            com.AppendInParameter("EventHauptId", GetType(Int32), evt.EventHauptId)
            com.AppendInParameter("EventDetailiertId", GetType(Int32), evt.EventDetailiertId)
            ' The flag is stored as a short: True becomes -1 and False becomes 0.
            com.AppendInParameter("IstReverced", GetType(Int16), CShort(If(evt.EventReverced, -1, 0)))
            com.AppendInParameter("LagerWirkung", GetType(Int16), CShort(evt.LagerWirkung))
            com.AppendInParameter("QuellLagerPlatzId", GetType(Int32), evt.QuellLagerPlatzId)
            com.AppendInParameter("ZielLagerPlatzId", GetType(Int32), evt.ZielLagerPlatzId)
            com.AppendInParameter("Benutzer", GetType(String), If(evt.Benutzer, ""))
            ' Datum is the time of saving, while AppDatum is the date carried by the event.
            com.AppendInParameter("Datum", GetType(DateTime), DateTime.Now)
            com.AppendInParameter("AppDatum", GetType(DateTime), evt.AppDatum)
            ' An event cause of 0 falls back to the queue's cause, so an event with 0 in a queue
            ' with 5 stores 5.
            com.AppendInParameter("VerursacherTyp", GetType(Int32), CInt(If(evt.VerursacherTyp = 0, queue.VerursacherTyp, evt.VerursacherTyp)))
            ' The event's text wins, then the queue's, and an empty string is used when both are
            ' Nothing.
            com.AppendInParameter("VerursacherTypDetaliert", GetType(String), If(evt.VerursacherTypDetaliert, If(queue.VerursacherTypDetaliert, "")))
            ' This is the only Int64 parameter, and an id of 0 takes the queue's VerursacherId.
            com.AppendInParameter("VerursacherHauptId", GetType(Int64), If(evt.VerursacherHauptId = 0, queue.VerursacherId, evt.VerursacherHauptId))
            ' Same fallback as above: the event's machine id, then the queue's, then an empty
            ' string.
            com.AppendInParameter("VerursacherMaschineId", GetType(String), If(evt.VerursacherMaschineId, If(queue.MachineId, "")))
            com.ExecuteNonQuery()
            done += 1
            RaiseEvent Progress(Nothing, New ProgressEventArgs(0, 0, done, count, ""))
        End While
    End Sub

End Class
