Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Wawi.LagerEngine

''' <summary>
''' The material usages of a production order (and with mitUnterbaugruppen of its sub-assembly
''' orders) for menge units produced.
''' </summary>
Public Class abaRueckmeldungenSn
    Inherits List(Of abaRueckmeldungSn)

    Private ReadOnly _man As Mandant
    Private ReadOnly _faBelID As Integer
    Private ReadOnly _menge As Decimal
    Private ReadOnly _mengeBasis As Decimal
    Private ReadOnly _mitUnterbaugruppen As Boolean

    Public Sub New(ByVal man As Mandant, ByVal faBelID As Integer, ByVal menge As Decimal, ByVal mengeBasis As Decimal, ByVal mitUnterbaugruppen As Boolean)
        _man = man
        _faBelID = faBelID
        _menge = menge
        _mengeBasis = mengeBasis
        _mitUnterbaugruppen = mitUnterbaugruppen
    End Sub

    ''' <summary>
    ''' One entry per material position: quantity per unit times menge (once-only quantities as
    ''' they are), taken from the position's storage place.
    ''' </summary>
    Public Sub InitRueckmeldungenFromFA()
        Clear()
        Dim fa As New Beleg(_man)
        fa.Initialize()
        If Not fa.Load(_faBelID, _mitUnterbaugruppen) Then Throw New OfficeLineException(25020, fa.Errors.GetDescriptionSummary)
        addPositionen(fa)
    End Sub

    Private Sub addPositionen(ByVal fa As Beleg)
        For Each pos As BelegPosition In fa.Positionen
            If pos.PositionType <> PositionstypBelegposition.ArtikelMaterial Then Continue For
            Dim rm As New abaRueckmeldungSn()
            rm.FaBelId = fa.BelegHandle
            rm.FaBelPosId = pos.BelegPositionsHandle
            rm.Artikelnummer = pos.Artikelnummer
            rm.AuspraegungID = pos.AuspraegungsHandle
            rm.MengeLager = If(pos.IstEinmalmenge <> 0, pos.Menge, pos.Menge * _menge)
            Dim lp As New LagerPosition()
            lp.PlatzHandle = pos.PlatzHandle
            lp.Menge = rm.MengeLager
            lp.MengeBasis = rm.MengeLager
            rm.Lagerplaetze.Add(lp)
            Add(rm)
        Next
        If _mitUnterbaugruppen Then
            For Each unterFa As Beleg In fa.Belege
                addPositionen(unterFa)
            Next
        End If
    End Sub

End Class
