' Copies surcharge records onto a given Beleg, singly or as a whole collection, by building new
' objects bound to that Beleg and copying property values across. The collection overload calls
' the single overload for each element, so both copy the same properties.
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Namespace Extensions
    Public Module BelegZuschlagExt
        <System.Runtime.CompilerServices.Extension> _
        Public Function Clone(ByVal aZuschlag As BelegZuschlag, ByVal beleg As Beleg) As BelegZuschlag
            ' The copy is built on the passed beleg rather than the source's, so it belongs to the
            ' target document; only the properties set below are carried over.
            Dim result As New BelegZuschlag(beleg)
            result.Besteuerungsart = aZuschlag.Besteuerungsart
            result.Kontocode = aZuschlag.Kontocode
            result.ReverseCharge = aZuschlag.ReverseCharge
            result.Sachkonto = aZuschlag.Sachkonto
            result.Sortierung = aZuschlag.Sortierung
            result.StaffelWert = aZuschlag.StaffelWert
            result.Steuerbetrag = aZuschlag.Steuerbetrag
            result.Steuercode = aZuschlag.Steuercode
            result.SteuercodeKennzeichen = aZuschlag.SteuercodeKennzeichen
            result.SteuercodeOld = aZuschlag.SteuercodeOld
            result.Steuerklasse = aZuschlag.Steuerklasse
            result.SteuerPeriode = aZuschlag.SteuerPeriode
            result.VKGleichgewichtsstatistikBerechnet = aZuschlag.VKGleichgewichtsstatistikBerechnet
            result.VKIstSchlussrechnungGleichgewichtsstatistikErfuellt = aZuschlag.VKIstSchlussrechnungGleichgewichtsstatistikErfuellt
            result.Zuschlagsart = aZuschlag.Zuschlagsart
            result.Zuschlagsbetrag = aZuschlag.Zuschlagsbetrag
            result.ZuschlagsbetragIntern = aZuschlag.ZuschlagsbetragIntern

            Return result
        End Function

        <System.Runtime.CompilerServices.Extension> _
        Public Function Clone(ByVal aZuschlagCol As BelegZuschlagCollection, ByVal beleg As Beleg) As BelegZuschlagCollection
            ' Filled in enumeration order; an empty source gives an empty collection.
            Dim res As New BelegZuschlagCollection
            For Each col As BelegZuschlag In aZuschlagCol
                res.Add(Clone(col, beleg))
            Next
            Return res
        End Function
    End Module
End Namespace
