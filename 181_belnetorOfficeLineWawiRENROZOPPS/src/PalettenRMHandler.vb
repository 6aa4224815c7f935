' Before a production feedback is saved, this code assigns the quantity of a sales return to the
' pallet positions already booked for the same order document, article, variant and storage place.
' HandleRMBeforeSave is the entry point. It stops when the pallet manager says to ignore pallet
' handling, fills missing collections, and only for sales returns calls handleRMVSBeforeSave. That
' method loads net pallet stock per storage position with GetPalettenBestand4VS. It passes that
' stock, per charge or as a whole, to referencePaletten, which takes quantity pallet by pallet and
' registers each pallet position with the manager.
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Public Class PalettenRMHandler

    Public Shared Sub HandleRMBeforeSave(man As Mandant, rm As Rueckmeldung)
        'falls im Prioritaetenmanagement zugegeben, kann Palettenhandling ignoriert werden.
        Dim mgr As PalettenManager = Paletten.BasicFunctions.GetPalettenManager(man, rm)
        If mgr.IgnoreGARRITIX Then Return

        ' This must run before handleRMVSBeforeSave, which enumerates Lagerplaetze and reads
        ' ChargenCollection.Count without null checks.
        initLagerplaetzeDefaults(rm)

        ' Einlagerung deliberately does nothing here, and other feedback types also get only the
        ' defaults above.
        If rm.RueckmeldungTyp = Renlarex.OfficeLine.Pps.Pelriro.RueckmeldungTypEnum.Einlagerung Then
        ElseIf rm.RueckmeldungTyp = Renlarex.OfficeLine.Pps.Pelriro.RueckmeldungTypEnum.VertrieblicheRetoure Then
            handleRMVSBeforeSave(man, rm)
        End If

    End Sub

    Private Shared Sub initLagerplaetzeDefaults(rm As Rueckmeldung)
        'Falls Lagerplaetze bereits ChargenCollection hat, was beim Suchplanen der Fall ist, passiert nichts. 
        If rm.Lagerplaetze Is Nothing Then rm.Lagerplaetze = New LagerPositionCollection
        For Each lagerPosition As LagerPosition In rm.Lagerplaetze
            If lagerPosition.ChargenCollection Is Nothing Then lagerPosition.ChargenCollection = New ChargenEintragCollection
            If lagerPosition.SeriennummernEintraege Is Nothing Then lagerPosition.SeriennummernEintraege = New SeriennummernEintragCollection
        Next
    End Sub

#Region "VS"

    Private Shared Sub handleRMVSBeforeSave(man As Mandant, rm As Rueckmeldung)
        ' The ignore flag is checked again, so this method also does nothing when it is reached
        ' without HandleRMBeforeSave.
        Dim palMgr As PalettenManager = Paletten.BasicFunctions.GetPalettenManager(man, rm)
        If palMgr.IgnoreGARRITIX Then Return


        Dim artHelper As New ArtikelHelperOL(man, rm.Artikelnummer, rm.AuspraegungsHandle, New ApplicationStateInfo())
        For Each lagerPosition As LagerPosition In rm.Lagerplaetze
            'Primäre Suche nach ChargenEintrag nach Lagerplatz + Charge.
            'Stellplatz für die Charge innerhalb Palette suche, Einpacken, Möglich mehrere Stellplätze, FIFO abarbeiten, bis Menge abgebucht.

            Dim palBestand As List(Of PPSPalettenBestand) = GetPalettenBestand4VS(man, rm.BelegHandle, rm.Artikelnummer, rm.AuspraegungsHandle, lagerPosition)

            ' Each charge is matched case-insensitively against rows with positive charge
            ' quantity. Because the list is shared, a later charge sees what earlier charges
            ' already used.
            If lagerPosition.ChargenCollection.Count > 0 Then
                lagerPosition.ChargenCollection.ForEach(Sub(chg As ChargenEintrag)
                                                            referencePaletten(man, rm, palMgr, chg.Menge, palBestand.Where(Function(p) p.ChargeMenge > 0 And p.Charge.ToLower = chg.Charge.ToLower))
                                                        End Sub)
            Else
                ' Without charges, the position quantity is converted to the base unit as real
                ' quantity, because the pallet rows are compared by MengeBasis.
                Dim menge As Decimal = artHelper.GetMengeBasis(lagerPosition.Menge, ArtikelMengenart.Realmenge)

                referencePaletten(man, rm, palMgr, menge, palBestand.Where(Function(p) p.MengeBasis > 0))

            End If

        Next

    End Sub


    ''' <summary>
    ''' Takes up to mengeBasis from the rows in their given order and stops once it reaches zero.
    ''' Each step takes the smaller of the remaining quantity and the row's MengeBasis. Example:
    ''' with 10 to assign and rows of 6 and 8, the first row gives 6 and the second gives 4, leaving
    ''' 4 on that row.
    ''' </summary>
    Private Shared Sub referencePaletten(man As Mandant, rm As Rueckmeldung, palManager As PalettenManager, mengeBasis As Decimal, palList As IEnumerable(Of PPSPalettenBestand))
        For Each pal As PPSPalettenBestand In palList
            If mengeBasis = 0 Then Exit Sub

            Dim abzuziehendeMenge As Decimal = pal.MengeBasis
            If mengeBasis < abzuziehendeMenge Then abzuziehendeMenge = mengeBasis
            ' A row with a charge is also capped by its charge quantity. For example, remaining
            ' 10, MengeBasis 6 and ChargeMenge 4 gives 4.
            If Not String.IsNullOrEmpty(pal.Charge) AndAlso pal.ChargeMenge < abzuziehendeMenge Then abzuziehendeMenge = pal.ChargeMenge
            ' Rows already used up, or rows with a negative net quantity, are skipped.
            If abzuziehendeMenge <= 0 Then Continue For


            Dim palPos As PalettePosition = palManager.GetPalettePos(pal.Versandeinheit, CShort(pal.Belegjahr), pal.StId)
            ' The position's charges are rebuilt, so that it carries only the quantity taken in
            ' this step.
            palPos.Chargen.Clear()
            palPos.SetMenge(abzuziehendeMenge)
            If Not String.IsNullOrEmpty(pal.Charge) Then
                palPos.Chargen.Add(New Charge With {.Charge = pal.Charge, .Menge = abzuziehendeMenge})
            End If

            'rm setzen, falls Palette nicht neu.
            palManager.AddPalette(palPos, palPos.ToLagerPosition, Nothing, Nothing, rm)

            ' Reducing the row itself keeps the rows correct for later calls that use the same
            ' palBestand list.
            pal.ChargeMenge -= abzuziehendeMenge
            pal.MengeBasis -= abzuziehendeMenge

            mengeBasis -= abzuziehendeMenge
        Next
    End Sub


    Private Shared Sub handleRMMABeforeSave(man As Mandant, rm As Rueckmeldung)
        'hier kann künftig geprüft werden, ob Originalnummer gedruckt und ausgetauscht werden soll.
    End Sub

    ''' <summary>
    ''' Holds one aggregated stock row per storage place, shipping unit, document year, position and
    ''' charge, with net quantities taken from the query.
    ''' </summary>
    Private Class PPSPalettenBestand
        Public RueckmeldungID As Integer
        Public PlatzID As Integer
        Public Versandeinheit As String
        Public Belegjahr As String
        Public StId As Integer
        Public Charge As String
        Public ChargeMenge As Decimal
        Public MengeBasis As Decimal
        Public Function Clone() As PPSPalettenBestand
            Dim copy As New PPSPalettenBestand
            copy.RueckmeldungID = Me.RueckmeldungID
            copy.PlatzID = Me.PlatzID
            copy.Versandeinheit = Me.Versandeinheit
            copy.Belegjahr = Me.Belegjahr
            copy.StId = Me.StId
            copy.Charge = Me.Charge
            copy.ChargeMenge = Me.ChargeMenge
            copy.MengeBasis = Me.MengeBasis
            Return copy
        End Function

    End Class

    ''' <summary>
    ''' Builds one SQL statement with the filter values written directly into the text. The
    ''' statement is read without locks because of the readuncommitted hints.
    ''' </summary>
    Private Shared Function GetPalettenBestand4VS(man As Mandant, faBelId As Integer, artikelnummer As String, auspraegungId As Integer, lagerPos As LagerPosition) As List(Of PPSPalettenBestand)
        Dim sb As New Text.StringBuilder

        sb.Append(" select min(r.RueckmeldungID) RueckmeldungID, rl.PlatzID, p.Versandeinheit, p.Belegjahr, pp.StId ")
        ' Feedback of type 2 adds its pallet quantity, and the other admitted type subtracts it,
        ' so the sum is the net quantity still on the pallet position.
        sb.Append(" , sum(case r.typ when 2 then pp.MengeBasis else -1 * pp.MengeBasis end) MengeBasis ")
        sb.Append(" , ppc.Charge")
        sb.Append(" , sum(case r.typ when 2 then ppc.Menge else -1 * ppc.Menge end) ChargeMenge")

        sb.Append(" from khkppsrueckmeldungen r with (readuncommitted)")
        sb.Append(" inner join ELBELORPpsRueckmeldungenLager rl with (readuncommitted)")
        sb.Append("    on r.Mandant = rl.Mandant")
        sb.Append("    and r.RueckmeldungID = rl.RueckmeldungID")
        sb.Append(" inner join abaPpsPaletten p with (readuncommitted)")
        sb.Append("    on rl.Mandant = p.Mandant")
        sb.Append("    and rl.RueckmeldungID = p.RueckmeldungID")
        sb.Append("    and rl.PlatzID = p.LagerplatzID")

        sb.Append(" inner join abaPpsPalettenPos pp with (readuncommitted)")
        sb.Append("    on p.Mandant = pp.Mandant")
        sb.Append("    and p.RueckmeldungID = pp.RueckmeldungID")
        sb.Append("    and p.Versandeinheit = pp.Versandeinheit")
        sb.Append("    and p.Belegjahr = pp.Belegjahr")

        ' This is a left join, so pallet positions without charge rows still appear, with an empty
        ' charge.
        sb.Append(" left join abaPpsPalettenPosChargen ppc with (readuncommitted)")
        sb.Append("    on pp.Mandant = ppc.Mandant")
        sb.Append("    and pp.Versandeinheit = ppc.Versandeinheit")
        sb.Append("    and pp.Belegjahr = ppc.Belegjahr")
        sb.Append("    and pp.StID = ppc.StID")

        sb.AppendFormat(" where r.Mandant = {0} and r.Typ in ({1}, {2}) ", man.Id, CShort(Renlarex.OfficeLine.Pps.Pelriro.RueckmeldungTypEnum.Einlagerung), CShort(Renlarex.OfficeLine.Pps.Pelriro.RueckmeldungTypEnum.VertrieblicheRetoure))


        sb.AppendFormat(" and r.BelId = {0} ", faBelId)

        sb.AppendFormat(" and r.Artikelnummer = {0} and r.AuspraegungID = {1} ", SqlStrings.ToSqlString(artikelnummer), auspraegungId)

        sb.AppendFormat("    and rl.PlatzId = {0} ", lagerPos.PlatzHandle)

        ' Because this filter sits in the WHERE clause, it also drops rows without a charge
        ' whenever the position has charges.
        If lagerPos.ChargenCollection.Count > 0 Then sb.AppendFormat(" and ppc.Charge in ({0}) ", String.Join(", ", lagerPos.ChargenCollection.Select(Function(c) SqlStrings.ToSqlString(c.Charge))))


        sb.Append(" group by rl.PlatzID, p.Versandeinheit, p.Belegjahr, pp.StId, ppc.Charge ")

        ' Rows are sorted so that those whose earliest feedback ID is highest come first, and
        ' referencePaletten consumes them in that order.
        sb.Append(" order by min(r.RueckmeldungID) desc")


        Dim palletten As New List(Of PPSPalettenBestand)

        Using rd = man.MainDevice.GenericConnection.ExecuteReader(sb.ToString)
            Dim pa As New PPSPalettenBestand
            While rd.Read
                pa.RueckmeldungID = ConversionHelper.ToInt32(rd.Item("RueckmeldungID"))
                pa.PlatzID = ConversionHelper.ToInt32(rd.Item("PlatzID"))
                pa.Versandeinheit = ConversionHelper.ToString(rd.Item("Versandeinheit"))
                ' The year is read as a short and stored as text. referencePaletten converts it
                ' back with CShort.
                pa.Belegjahr = CStr(CInt(ConversionHelper.ToInt16(rd.Item("Belegjahr"))))
                pa.StId = ConversionHelper.ToInt32(rd.Item("StId"))
                pa.MengeBasis = ConversionHelper.ToDecimal(rd.Item("MengeBasis"))
                pa.Charge = ConversionHelper.ToString(rd.Item("Charge"))
                pa.ChargeMenge = ConversionHelper.ToDecimal(rd.Item("ChargeMenge"))

                palletten.Add(pa)

                ' A new instance is created after each Add, so that every list entry is its own
                ' object and is not overwritten by the next row.
                pa = New PPSPalettenBestand
            End While
        End Using

        Return palletten
    End Function
#End Region

End Class
