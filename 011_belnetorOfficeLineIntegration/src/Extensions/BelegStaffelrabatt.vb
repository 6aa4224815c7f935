' Clones scaled discounts for a target Beleg. Each discount is rebuilt through the
' BelegStaffelrabatt constructor with the target Beleg, and its six settings are copied. The
' collection overload does this entry by entry in source order and is the one BelegExt.CopyTo
' calls.
Imports System.Runtime.CompilerServices
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Namespace Extensions

    Public Module BelegStaffelrabatt

        ''' <summary>
        ''' The engine type is fully qualified because this module has the same name.
        ''' </summary>
        <Extension()>
        Public Function Clone(ByVal aRabatt As BelegEngine.BelegStaffelrabatt, ByVal beleg As BelegEngine.Beleg) As BelegEngine.BelegStaffelrabatt
            Dim zielRabatt As BelegEngine.BelegStaffelrabatt = New BelegEngine.BelegStaffelrabatt(beleg)

            zielRabatt.Rabattart = aRabatt.Rabattart
            zielRabatt.Rabattbasis = aRabatt.Rabattbasis
            zielRabatt.RabattProzent = aRabatt.RabattProzent
            zielRabatt.Rabattwert = aRabatt.Rabattwert
            zielRabatt.Sortierung = aRabatt.Sortierung
            zielRabatt.StaffelWert = aRabatt.StaffelWert

            Return zielRabatt
        End Function

        <Extension()>
        Public Function Clone(ByVal aStaffelrabattCollection As BelegEngine.BelegStaffelrabattCollection, ByVal beleg As BelegEngine.Beleg) As BelegEngine.BelegStaffelrabattCollection
            ' An empty source yields an empty new collection.
            Dim retStaffelrabattCollection As BelegEngine.BelegStaffelrabattCollection = New BelegEngine.BelegStaffelrabattCollection()

            For Each lStaffelrabatt As BelegEngine.BelegStaffelrabatt In aStaffelrabattCollection
                retStaffelrabattCollection.Add(BelegStaffelrabatt.Clone(lStaffelrabatt, beleg))
            Next

            Return retStaffelrabattCollection
        End Function

    End Module

End Namespace
