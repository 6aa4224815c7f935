Imports System

Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Shared

Public Class belnetorLagerplatzBuchung
    Inherits LagerplatzBuchung

    ''' <summary>
    ''' Source and target bins for a rebooking, in addition to the base booking.
    ''' </summary>
    Public ZielLagerPlatz As Renlarex.OfficeLine.Wawi.LagerEngine.Lagerplatz ' Der LagerplatzBuchung.Lagerplatz ist für Umbuchungen nicht zulässig.
    Public HerkunftsLagerPlatz As Renlarex.OfficeLine.Wawi.LagerEngine.Lagerplatz ' Aus der LagerplatzBuchung muss der S. Nr.Manager entfernt werden, da es kein Artikelmanager ist sondern für eine Buchung steht.
    ''' <summary>
    ''' Each booking gets its own ParameterBag instance.
    ''' </summary>
    Public Bag As New ParameterBag
    ''' <summary>
    ''' Key of the booking in its collection; callers give each booking its own.
    ''' </summary>
    Public CollectionKey As String

    Public Sub New(ByVal initialerMandant As Mandant, ByVal initialesApplikationsDatum As Date, ByVal initialesMandantenJahr As Int16)
        MyBase.New(initialerMandant, initialesApplikationsDatum, initialesMandantenJahr)
    End Sub
End Class
