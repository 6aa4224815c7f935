' Carries the data one price calculation needs through a GarritixContextEngine subclass: a
' Mandant, a BelegPosition and a unit price, all supplied to the constructor. Mandant and position
' are read-only afterwards, while the price can be replaced so a calculation step can write back
' its result.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Public Class GarritixContextChargenPreisCalculator
    Inherits GarritixContextEngine

    Private _man As Renlarex.OfficeLine.Engine.Mandant
    Private _pos As BelegPosition
    Private _einzelPreisEw As Decimal

    Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pos As BelegPosition, ByVal einzelPreisEw As Decimal)
        _man = man
        _einzelPreisEw = einzelPreisEw
        _pos = pos
    End Sub

    Public ReadOnly Property Mandant() As Renlarex.OfficeLine.Engine.Mandant
        Get
            Return _man
        End Get
    End Property
    Public ReadOnly Property Pos() As BelegPosition
        Get
            Return _pos
        End Get
    End Property
    ''' <summary>
    ''' The only writable member, so the price can be changed while Mandant and Pos stay the ones
    ''' given at construction.
    ''' </summary>
    Public Property EinzelPreisEw() As Decimal
        Get
            Return _einzelPreisEw
        End Get
        Set(ByVal value As Decimal)
            _einzelPreisEw = value
        End Set
    End Property
End Class
