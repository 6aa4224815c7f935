' Extension methods on a Beleg that clear all quantities and copy header data from one Beleg into
' another. ResetMenge hands each position to the position-level ResetMenge in BelegPositionExt, so
' every position's quantities, storage locations and parts-list quantities are cleared. CopyTo
' copies header, discount, tax, payment, surcharge, scaled-discount, commission and address data
' from a source to a target Beleg. Tax lines, payment conditions and scaled discounts are rebuilt
' as new objects, surcharges go through their own clone helper, and none of these collections is
' shared. CopyTo does not touch Positionen, so callers fill or reset them separately.
Imports System
Imports System.Linq
Imports Renlarex.OfficeLine.Data.Devices.Main
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.Shared.Core

Namespace Extensions

    Public Module BelegExt

        ''' <summary>
        ''' Only Positionen are visited, and each is delegated to BelegPositionExt.ResetMenge;
        ''' header fields are not changed here. An empty Positionen collection makes this a no-op.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension> _
        Public Sub ResetMenge(ByVal aBeleg As BelegEngine.Beleg)

            For Each lPos As BelegPosition In aBeleg.Positionen
                lPos.ResetMenge()
            Next

        End Sub

        ''' <summary>
        ''' Overwrites the listed target header fields with source values, while the target keeps
        ''' its own Positionen and every field not listed. Both arguments must be non-null, since
        ''' each is dereferenced on the first statement.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension> _
        Public Sub CopyTo(ByVal quellBeleg As BelegEngine.Beleg, ByVal zielBeleg As BelegEngine.Beleg)

            ' The invoice recipient is applied through the engine's setter method rather than a
            ' property assignment, with False as its second argument.
            zielBeleg.SetAbweichendesRechnungsKonto(quellBeleg.VKRechnungsempfaenger, False)
            zielBeleg.Matchcode = quellBeleg.Matchcode
            zielBeleg.HatVorgangsUpdate = quellBeleg.HatVorgangsUpdate
            zielBeleg.HauptvorgangsMatchcode = quellBeleg.HauptvorgangsMatchcode
            zielBeleg.Kopftext = quellBeleg.Kopftext
            zielBeleg.KopftextHtml = quellBeleg.KopftextHtml
            zielBeleg.Fusstext = quellBeleg.Fusstext
            zielBeleg.FusstextHtml = quellBeleg.FusstextHtml
            zielBeleg.Memo = quellBeleg.Memo
            zielBeleg.Wkz = quellBeleg.Wkz
            zielBeleg.Fremdwaehrungskurs = quellBeleg.Fremdwaehrungskurs
            zielBeleg.Sprache = quellBeleg.Sprache

            ' Each of the three discount slots copies its percentage, amount, text and
            ' absolute-discount flag together, so a slot's kind and value match the source.
            zielBeleg.Rabatt1 = quellBeleg.Rabatt1
            zielBeleg.Rabatt2 = quellBeleg.Rabatt2
            zielBeleg.Rabatt3 = quellBeleg.Rabatt3
            zielBeleg.Rabattbetrag1 = quellBeleg.Rabattbetrag1
            zielBeleg.Rabattbetrag2 = quellBeleg.Rabattbetrag2
            zielBeleg.Rabattbetrag3 = quellBeleg.Rabattbetrag3
            zielBeleg.Rabatttext1 = quellBeleg.Rabatttext1
            zielBeleg.Rabatttext2 = quellBeleg.Rabatttext2
            zielBeleg.Rabatttext3 = quellBeleg.Rabatttext3
            zielBeleg.HatAbsolutrabatt1 = quellBeleg.HatAbsolutrabatt1
            zielBeleg.HatAbsolutrabatt2 = quellBeleg.HatAbsolutrabatt2
            zielBeleg.HatAbsolutrabatt3 = quellBeleg.HatAbsolutrabatt3



            zielBeleg.Kostenstelle = quellBeleg.Kostenstelle
            zielBeleg.Kostentraeger = quellBeleg.Kostentraeger
            zielBeleg.Referenznummer = quellBeleg.Referenznummer
            zielBeleg.Referenzzeichen = quellBeleg.Referenzzeichen
            zielBeleg.Verkehrszweig = quellBeleg.Verkehrszweig
            zielBeleg.Geschaeftsart = quellBeleg.Geschaeftsart

            zielBeleg.XmlExport = quellBeleg.XmlExport
            zielBeleg.XmlIstExportiert = quellBeleg.XmlIstExportiert
            zielBeleg.Versand = quellBeleg.Versand
            zielBeleg.Lieferbedingung = quellBeleg.Lieferbedingung
            zielBeleg.Liefertermin = quellBeleg.Liefertermin
            zielBeleg.Lieferwoche = quellBeleg.Lieferwoche

            zielBeleg.VKTour = quellBeleg.VKTour

            ' Replaces the target's tax collection with a fresh one and adds a new BelegSteuer per
            ' source line carrying only Basisbetrag, Steuerbetrag, Steuercode and Umsatzsteuer, so
            ' the two Belege hold separate collections and line objects.
            zielBeleg.Steuern = New BelegSteuerCollection()
            For Each lStfr As BelegSteuer In quellBeleg.Steuern
                zielBeleg.Steuern.Add(New BelegSteuer() With {.Basisbetrag = lStfr.Basisbetrag, .Steuerbetrag = lStfr.Steuerbetrag, .Steuercode = lStfr.Steuercode, .Umsatzsteuer = lStfr.Umsatzsteuer})
            Next

            ' Payment conditions are copied entry by entry into a new collection through
            ' BelegZkd.Clone.
            zielBeleg.ZKDs = Integration.Extensions.BelegZkd.Clone(quellBeleg.ZKDs)

            ' User-defined fields are matched by Name: a source field whose name the target lacks
            ' is skipped, and target fields absent from the source keep their values.
            For Each lUp As Renlarex.OfficeLine.Engine.UserDefinedField In quellBeleg.UserProperties
                If zielBeleg.UserProperties.Contains(lUp.Name) Then
                    zielBeleg.UserProperties(lUp.Name).Value = lUp.Value
                End If
            Next


            ' Both helpers receive zielBeleg; for scaled discounts each clone is constructed with
            ' it, so the copies belong to the target rather than the source.
            zielBeleg.Zuschlaege = Integration.Extensions.BelegZuschlagExt.Clone(quellBeleg.Zuschlaege, zielBeleg)
            zielBeleg.Staffelrabatte = Integration.Extensions.BelegStaffelrabatt.Clone(quellBeleg.Staffelrabatte, zielBeleg)
            zielBeleg.EULand = quellBeleg.EULand
            zielBeleg.EUUmsatzsteuerId = quellBeleg.EUUmsatzsteuerId
            zielBeleg.Besteuerung = quellBeleg.Besteuerung
            zielBeleg.BesteuerungReverseCharge = quellBeleg.BesteuerungReverseCharge
            zielBeleg.AutoReverseCharge = quellBeleg.AutoReverseCharge
            zielBeleg.HatBruttopreise = quellBeleg.HatBruttopreise
            zielBeleg.VKVertreter = quellBeleg.VKVertreter
            zielBeleg.VKIstProvisionsfaehig = quellBeleg.VKIstProvisionsfaehig
            zielBeleg.VKIstProvisionUmsatzbezogen = quellBeleg.VKIstProvisionUmsatzbezogen
            zielBeleg.VKProvision = quellBeleg.VKProvision
            zielBeleg.VKProvisionsgruppe = quellBeleg.VKProvisionsgruppe
            zielBeleg.VKProvisionssatz = quellBeleg.VKProvisionssatz

            zielBeleg.Wkz = quellBeleg.Wkz
            zielBeleg.Fremdwaehrungskurs = quellBeleg.Fremdwaehrungskurs
            zielBeleg.Auswertungskennzeichen = quellBeleg.Auswertungskennzeichen
            zielBeleg.VKGueltigkeitsdauer = quellBeleg.VKGueltigkeitsdauer
            zielBeleg.Sprache = quellBeleg.Sprache


            zielBeleg.Kostenstelle = quellBeleg.Kostenstelle
            zielBeleg.Kostentraeger = quellBeleg.Kostentraeger
            zielBeleg.VKAbladestelle = quellBeleg.VKAbladestelle
            zielBeleg.VKWerkschluessel = quellBeleg.VKWerkschluessel
            zielBeleg.VKGewicht = quellBeleg.VKGewicht
            zielBeleg.VKGewichtDifferenzbeleg = quellBeleg.VKGewichtDifferenzbeleg
            zielBeleg.Kontocode = quellBeleg.Kontocode
            zielBeleg.Kontogruppe = quellBeleg.Kontogruppe


            zielBeleg.EKLieferschein = quellBeleg.EKLieferschein
            zielBeleg.EKBudgetperiode = quellBeleg.EKBudgetperiode

            zielBeleg.Formularvariante = quellBeleg.Formularvariante
            zielBeleg.Periode = quellBeleg.Periode
            zielBeleg.Journal = quellBeleg.Journal
            zielBeleg.Bearbeiter = quellBeleg.Bearbeiter

            ' Address blocks A0 to A4 are copied field by field; only A0 also carries a Matchcode
            ' and only A1 a Besteuerung value.
            zielBeleg.A0Anrede = quellBeleg.A0Anrede
            zielBeleg.A0Land = quellBeleg.A0Land
            zielBeleg.A0Matchcode = quellBeleg.A0Matchcode
            zielBeleg.A0Name1 = quellBeleg.A0Name1
            zielBeleg.A0Name2 = quellBeleg.A0Name2
            zielBeleg.A0Ort = quellBeleg.A0Ort
            zielBeleg.A0Postleitzahl = quellBeleg.A0Postleitzahl
            zielBeleg.A0Strasse = quellBeleg.A0Strasse
            zielBeleg.A0Zusatz = quellBeleg.A0Zusatz

            zielBeleg.A1Anrede = quellBeleg.A1Anrede
            zielBeleg.A1Besteuerung = quellBeleg.A1Besteuerung
            zielBeleg.A1Land = quellBeleg.A1Land
            zielBeleg.A1Name1 = quellBeleg.A1Name1
            zielBeleg.A1Name2 = quellBeleg.A1Name2
            zielBeleg.A1Ort = quellBeleg.A1Ort
            zielBeleg.A1Postleitzahl = quellBeleg.A1Postleitzahl
            zielBeleg.A1Strasse = quellBeleg.A1Strasse
            zielBeleg.A1Zusatz = quellBeleg.A1Zusatz

            zielBeleg.A2Anrede = quellBeleg.A2Anrede
            zielBeleg.A2Land = quellBeleg.A2Land
            zielBeleg.A2Name1 = quellBeleg.A2Name1
            zielBeleg.A2Name2 = quellBeleg.A2Name2
            zielBeleg.A2Ort = quellBeleg.A2Ort
            zielBeleg.A2Postleitzahl = quellBeleg.A2Postleitzahl
            zielBeleg.A2Strasse = quellBeleg.A2Strasse
            zielBeleg.A2Zusatz = quellBeleg.A2Zusatz

            zielBeleg.A3Anrede = quellBeleg.A3Anrede
            zielBeleg.A3Land = quellBeleg.A3Land
            zielBeleg.A3Name1 = quellBeleg.A3Name1
            zielBeleg.A3Name2 = quellBeleg.A3Name2
            zielBeleg.A3Ort = quellBeleg.A3Ort
            zielBeleg.A3Postleitzahl = quellBeleg.A3Postleitzahl
            zielBeleg.A3Strasse = quellBeleg.A3Strasse
            zielBeleg.A3Zusatz = quellBeleg.A3Zusatz

            zielBeleg.A4Anrede = quellBeleg.A4Anrede
            zielBeleg.A4Land = quellBeleg.A4Land
            zielBeleg.A4Name1 = quellBeleg.A4Name1
            zielBeleg.A4Name2 = quellBeleg.A4Name2
            zielBeleg.A4Ort = quellBeleg.A4Ort
            zielBeleg.A4Postleitzahl = quellBeleg.A4Postleitzahl
            zielBeleg.A4Strasse = quellBeleg.A4Strasse
            zielBeleg.A4Zusatz = quellBeleg.A4Zusatz

        End Sub

    End Module

End Namespace
