Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration


''' <summary>
''' Erfasst die Verursacher der Events sowie Events bzw. die Abarbeittungsreihenfolge
''' </summary>
''' <remarks></remarks>
Public Class TrackingQueue
    Inherits Queue(Of TrackingEvent)
    ''' <summary>
    ''' Definiert den Lösser der Aktion
    ''' </summary>
    ''' <remarks></remarks>
    Public VerursacherTyp As TrackingEventType
    Public VerursacherTypDetaliert As String
    Public VerursacherId As Long
    Public MachineId As String

    ''' <summary>
    ''' Overloads the base Enqueue. The item is parsed with the company and this queue's causer,
    ''' then goes to the end, so events are handled in the order they were added.
    ''' </summary>
    Public Sub enqueue(ByVal man As Mandant, ByVal item As TrackingEvent)
        item.Parse(man, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, MachineId)
        MyBase.Enqueue(item)

    End Sub
End Class
