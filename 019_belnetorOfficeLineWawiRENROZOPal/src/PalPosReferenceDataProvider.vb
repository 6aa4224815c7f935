' Reads pallet stock of one article variant at one storage place through an SQL query built at run
' time, and turns the rows into PalettePosReference objects held in a
' PalettePosReferenceCollection. GetBestand builds the query with getSelectCommand, then passes
' the reader to read. For each row, read calls getPalPosReference to find or create the reference,
' adds up quantities, and stops once the required base quantity is reached. The
' GetPalPosReferencen overloads build, cache and in part reserve reference collections for
' production reports, document lines, parts lists and storage bookings. The Reset overloads drop
' the cached collection, and Renew chains Get, Reset and Get. The instance methods pass interface
' calls on to the shared overloads.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Print
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools

''' <summary>
''' Finds pallet stock for an article at a storage place, and keeps the pallet reference
''' collections of production reports, document lines, parts lists and storage bookings in their
''' GarritixProperties under the key "belnetorPalettePositionReferencen". All overloads of the same
''' method must use this exact key, or reset and renew will miss the cached collection.
''' </summary>
Public Class PalPosReferenceDataProvider
    Implements IPalPosReferenceDataProvider


#Region "IPalPosReferenceDataProvider Implementations"
    ''' <summary>
    ''' Builds one query for the stock of an article variant at a storage place. Mandant, place,
    ''' article, variant and reservation type are bound as parameters. Charges and serial numbers
    ''' are put into the text through ToSqlString, so the IN lists grow with the collection sizes.
    ''' faBelId chooses the reservation filter: when positive, only pallets with a non-deleted
    ''' reservation of the given type for that document qualify; when zero or less, only pallets
    ''' without any such reservation qualify.
    ''' </summary>
    Private Shared Function getSelectCommand(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer _
       , ByVal platzId As Integer, ByVal chargen As ChargenEintragCollection, ByVal serienNrn As SeriennummernEintragCollection _
       , ByVal sort As abaEnumPal.PalettenPosRefSortEnum, ByVal freigabeStatus As abaEnum.abaFREIGABE_STATUS _
       , Optional ByVal faBelId As Int32 = 0) As IGenericCommand
        ' The ORDER BY keys are gathered apart from the main text so they can be appended after
        ' every WHERE condition has been added.
        Dim sqlString As New System.Text.StringBuilder
        Dim order As New System.Text.StringBuilder

        sqlString.Append(" select p.Mandant, p.BewegungsId, p.IstInBestand, p.FreigabeStatus, p.IstFreigegeben, p.Sperrgrund, p.LagerplatzID, p.Versandeinheit, p.Belegjahr, pp.StID")
        sqlString.Append("     , pp.Artikelnummer, pp.AuspraegungID, pp.MengeBasis")
        sqlString.Append("     , pp.MengeBasisNKS , pp.MengeLagerNKS , pp.MengeVKNKS , pp.MengeVPNKS ")
        sqlString.Append("     , pp.MengeBasisEinheit , pp.MengeLagerEinheit , pp.MengeVKEinheit , pp.MengeVPEinheit ")
        sqlString.Append("     , pp.MengeLagerUmrechnung , pp.MengeVKUmrechnung , pp.MengeVPUmrechnung ")
        ' The left joins give one row per position, charge and serial number. Charge rows with
        ' no quantity or a null quantity are not joined. Verfallsdatum is null where the
        ' charge has no ELBELORChargen row.
        sqlString.Append("     , ppc.Charge, ppc.Menge chargeMenge, c.Verfallsdatum, pps.Seriennummer")
        ' The readuncommitted hints stop the query from waiting on locks, but rows written by
        ' transactions that are not yet committed can appear in the result.
        sqlString.Append(" from abaPaletten p with (readuncommitted)")
        sqlString.Append(" inner join abaPalettenPos pp with (readuncommitted)")
        sqlString.Append("     on p.Mandant = pp.Mandant")
        sqlString.Append("     and p.Versandeinheit = pp.Versandeinheit")
        sqlString.Append("     and p.Belegjahr = pp.Belegjahr")

        sqlString.Append(" left join abaPalettenPosChargen ppc with (readuncommitted)")
        sqlString.Append("     on pp.Mandant = ppc.Mandant")
        sqlString.Append("     and pp.Versandeinheit = ppc.Versandeinheit")
        sqlString.Append("     and pp.Belegjahr = ppc.Belegjahr")
        sqlString.Append("     and pp.StID = ppc.StID")
        ' The quantity test sits in the ON clause rather than in WHERE, so a position with no
        ' positive charge rows still comes back once, with null charge columns, instead of being
        ' dropped.
        sqlString.Append("     and ISNULL(ppc.Menge, 0) > 0")

        sqlString.Append(" left join ELBELORChargen c with (readuncommitted)")
        sqlString.Append("     on pp.Mandant = c.Mandant")
        sqlString.Append("     and pp.Artikelnummer = c.Artikel")
        sqlString.Append("     and pp.AuspraegungID = c.AuspraegungID")
        sqlString.Append("     and ppc.Charge = c.Charge")

        sqlString.Append(" left join abaPalettenPosSerienNr pps with (readuncommitted)")
        sqlString.Append("     on pp.Mandant = pps.Mandant")
        sqlString.Append("     and pp.Versandeinheit = pps.Versandeinheit")
        sqlString.Append("     and pp.Belegjahr = pps.Belegjahr")
        sqlString.Append("     and pp.StID = pps.StID")

        ' Only positions on pallets in stock at the given place with both MengeBasis and Menge
        ' above zero are returned. The @ names are bound after the text is complete.
        sqlString.Append(" WHERE p.Mandant = @Mandant ")
        sqlString.Append(" AND p.IstInBestand = @istInBestand ")
        sqlString.Append(" AND p.LagerplatzID = @LagerplatzID ")
        sqlString.Append(" AND pp.Artikelnummer = @Artikelnummer ")
        sqlString.Append(" AND pp.AuspraegungID = @AuspraegungID ")
        sqlString.Append(" AND pp.MengeBasis > 0 ")
        sqlString.Append(" AND pp.Menge > 0 ")
        ' NOT_SPECIFIED adds no condition, so every release status passes. The other two listed
        ' cases limit p.FreigabeStatus to the codes shown. Enum values not listed also add no
        ' condition.
        Select Case freigabeStatus
            Case abaEnum.abaFREIGABE_STATUS.NOT_SPECIFIED
            Case abaEnum.abaFREIGABE_STATUS.NOT_FREIGOEGEBEN
                sqlString.Append(" AND p.FreigabeStatus IN (3)")
            Case abaEnum.abaFREIGABE_STATUS.FREIGEGEBEN
                sqlString.Append(" AND p.FreigabeStatus IN (3, 4)")
        End Select

        ' Testing ppc.Charge in WHERE drops rows whose charge columns are null, so once a charge
        ' is given, positions without a matching charge row are excluded even though the join is a
        ' left join.
        If chargen.Count = 1 Then
            sqlString.AppendFormat(" AND ppc.Charge = {0} ", Renlarex.Core.Tools.SqlStrings.ToSqlString(chargen.Item(0).Charge))
        ElseIf chargen.Count > 1 Then
            Dim SqlChargen As New System.Text.StringBuilder
            For Each eintr In chargen
                If SqlChargen.Length > 0 Then SqlChargen.Append(", ")
                SqlChargen.Append(Renlarex.Core.Tools.SqlStrings.ToSqlString(eintr.Charge))
            Next
            sqlString.AppendFormat(" AND ppc.Charge IN ({0}) ", SqlChargen.ToString)
        End If
        ' Serial numbers are filtered the same way. An empty collection adds no condition, so
        ' positions with and without serial numbers both pass.
        If serienNrn.Count > 0 Then
            Dim SqlSerien As New System.Text.StringBuilder
            For Each eintr In serienNrn
                If SqlSerien.Length > 0 Then SqlSerien.Append(", ")
                SqlSerien.Append(Renlarex.Core.Tools.SqlStrings.ToSqlString(eintr.Seriennummer))
            Next
            sqlString.AppendFormat(" AND pps.Seriennummer IN ({0}) ", SqlSerien.ToString)
        End If
        ' The reservation must match the pallet, the article variant, the fixed type and this
        ' document id, and it must not be deleted.
        If faBelId > 0 Then
            sqlString.Append(" AND EXISTS (SELECT 1 FROM abaReservierungen WITH (ReadUnCommitted)")
            sqlString.Append("  WHERE p.Mandant = abaReservierungen.Mandant")
            sqlString.Append("   AND p.Versandeinheit = abaReservierungen.Versandeinheit")
            sqlString.Append("   AND p.Belegjahr = abaReservierungen.Belegjahr")
            sqlString.Append("   AND pp.Artikelnummer = abaReservierungen.Artikelnummer")
            sqlString.Append("   AND pp.AuspraegungID = abaReservierungen.AuspraegungID")
            sqlString.Append("   AND abaReservierungen.Type = @ReservierungType")
            ' ISNULL turns a missing BelID into 0. This branch only runs for faBelId > 0, so a
            ' reservation without BelID never matches here.
            sqlString.Append("   AND ISNULL(abaReservierungen.BelID, 0) = @FaBelID")
            sqlString.Append("   AND ISNULL(abaReservierungen.IstGeloescht, 0) = 0)")
        Else
            ' Without a document id, a pallet is excluded as soon as it has any non-deleted
            ' reservation of this type, whatever document that reservation belongs to.
            sqlString.Append(" AND NOT EXISTS (SELECT 1 FROM abaReservierungen WITH (ReadUnCommitted)")
            sqlString.Append("  WHERE p.Mandant = abaReservierungen.Mandant")
            sqlString.Append("   AND p.Versandeinheit = abaReservierungen.Versandeinheit")
            sqlString.Append("   AND p.Belegjahr = abaReservierungen.Belegjahr")
            sqlString.Append("   AND pp.Artikelnummer = abaReservierungen.Artikelnummer")
            sqlString.Append("   AND pp.AuspraegungID = abaReservierungen.AuspraegungID")
            sqlString.Append("   AND abaReservierungen.Type = @ReservierungType")
            sqlString.Append("   AND ISNULL(abaReservierungen.IstGeloescht, 0) = 0)")
        End If

        ' Each case adds one key. The comma guards matter only if keys are already in order when
        ' the case runs. None adds nothing, so no ORDER BY is written and the database returns
        ' rows in no set order.
        Select Case sort
            Case abaEnumPal.PalettenPosRefSortEnum.None
            Case abaEnumPal.PalettenPosRefSortEnum.FIFO
                If order.Length > 0 Then order.Append(", ")
                order.Append(" p.BewegungsId ")
            Case abaEnumPal.PalettenPosRefSortEnum.LIFO
                If order.Length > 0 Then order.Append(", ")
                order.Append(" p.BewegungsId DESC ")
            Case abaEnumPal.PalettenPosRefSortEnum.NVE
                If order.Length > 0 Then order.Append(", ")
                order.Append(" p.Versandeinheit, p.Belegjahr ")
            ' Ascending order on Verfallsdatum puts null values first in SQL Server, so charges
            ' without an expiry row come before dated ones.
            Case abaEnumPal.PalettenPosRefSortEnum.OldestMHD
                If order.Length > 0 Then order.Append(", ")
                order.Append(" c.Verfallsdatum ")
            Case abaEnumPal.PalettenPosRefSortEnum.Charge
                If order.Length > 0 Then order.Append(", ")
                order.Append(" ppc.Charge ")
            Case abaEnumPal.PalettenPosRefSortEnum.ChargeDESC
                If order.Length > 0 Then order.Append(", ")
                order.Append(" ppc.Charge DESC ")
            Case abaEnumPal.PalettenPosRefSortEnum.ProductionDateASC
                If order.Length > 0 Then order.Append(", ")
                order.Append(" Herstellungsdatum ")
            Case abaEnumPal.PalettenPosRefSortEnum.ProductionDateDESC
                If order.Length > 0 Then order.Append(", ")
                order.Append(" Herstellungsdatum DESC ")
        End Select

        If order.Length > 0 Then
            sqlString.Append(" ORDER BY ")
            sqlString.Append(order.ToString())
        End If

        ' FaBelID is appended only when faBelId > 0, which is exactly when the text contains
        ' @FaBelID.
        Dim com As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlString.ToString)
        com.AppendInParameter("Mandant", GetType(Int16), man.Id)
        com.AppendInParameter("IstInBestand", GetType(Int16), CShort(-1))
        com.AppendInParameter("LagerplatzID", GetType(Int32), platzId)
        com.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        com.AppendInParameter("AuspraegungID", GetType(Int32), auspraegungId)
        com.AppendInParameter("ReservierungType", GetType(Int32), 70)
        If faBelId > 0 Then com.AppendInParameter("FaBelID", GetType(Int32), faBelId)

        Return com
    End Function

    ''' <summary>
    ''' Null collections are replaced by empty ones so getSelectCommand can read Count. When charges
    ''' are given, one query runs per charge and every result goes into the same collection. Each
    ''' charge has its own stop limit, equal to that charge's Menge, or no limit when mengeBasis is
    ''' 0. Example: charge A has Menge 5, charge B has Menge 3, and mengeBasis is 8; the A query
    ''' stops at 5 and the B query stops at 3. Without charges, one query runs and stops at
    ''' mengeBasis.
    ''' </summary>
    Public Shared Function GetBestand(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal platzId As Integer _
       , ByVal mengeBasis As Decimal _
       , ByVal chargen As ChargenEintragCollection, ByVal serienNrn As SeriennummernEintragCollection _
       , ByVal sortOrder As abaEnumPal.PalettenPosRefSortEnum _
       , ByVal freigabeStatus As abaEnum.abaFREIGABE_STATUS _
       , Optional ByVal fabelId As Int32 = 0 _
       ) As PalettePosReferenceCollection
        If serienNrn Is Nothing Then
            serienNrn = New SeriennummernEintragCollection
        End If
        If chargen Is Nothing Then
            chargen = New ChargenEintragCollection
        End If
        Dim coll As New PalettePosReferenceCollection
        If chargen.Count > 0 Then
            For Each chrg In chargen
                ' A one-entry collection makes getSelectCommand write the equality filter for
                ' exactly this charge.
                Dim subChargen As New ChargenEintragCollection()
                subChargen.Add(chrg)
                Dim com = getSelectCommand(man, artikelnummer, auspraegungId, platzId, subChargen, serienNrn, sortOrder, freigabeStatus, fabelId)
                Using reader As IGenericReader = com.ExecuteReader()
                    ' mengeBasis 0 means no limit, so every row of every charge is read and the
                    ' charges' own Menge values are ignored.
                    If mengeBasis = 0 Then
                        read(coll, reader, UseChargeInKey(sortOrder), 0)
                    Else
                        read(coll, reader, UseChargeInKey(sortOrder), chrg.Menge)
                    End If
                End Using
            Next
        Else
            Dim com = getSelectCommand(man, artikelnummer, auspraegungId, platzId, chargen, serienNrn, sortOrder, freigabeStatus, fabelId)
            Using reader As IGenericReader = com.ExecuteReader()
                read(coll, reader, UseChargeInKey(sortOrder), mengeBasis)
            End Using
        End If

        Return coll
    End Function

    ''' <summary>
    ''' For each row, read gets the matching reference and then adds to a running total. A row with
    ''' neither charge nor serial number adds the reference's whole MengeBasisBestand. A charge row
    ''' records the charge and adds chargeMenge. A serial number row records the number and adds 1.
    ''' A positive mengeBasisRequired stops reading once the total reaches it, leaving the remaining
    ''' rows unread. Example: required 10 and charge quantities 4, 4, 3 give totals 4, 8, 11, so
    ''' reading stops after the third row with 11 gathered.
    ''' </summary>
    Private Shared Sub read(palPosRefCollection As PalettePosReferenceCollection, reader As IGenericReader, useChargeInKey As Boolean, mengeBasisRequired As Decimal)
        Dim palPosRef As PalettePosReference
        ' The total is local, so each call starts from zero even when the collection already holds
        ' references from an earlier call by GetBestand.
        Dim aggregiertMenge As Decimal = 0
        Do While reader.Read
            palPosRef = getPalPosReference(palPosRefCollection, reader, useChargeInKey)

            Dim charge As String = ConversionHelper.ToString(reader.Item("Charge"))
            Dim seriennr As String = ConversionHelper.ToString(reader.Item("Seriennummer"))
            'Eine PalPosRef kann ohne Seriennr + Charge oder eingetragen am Platz vorliegen - oder eben nur mit Charge bzw nuir mit Seriennr. Man kann aber nicht beides kombinieren.
            If String.IsNullOrEmpty(charge) And String.IsNullOrEmpty(seriennr) Then
                aggregiertMenge += palPosRef.MengeBasisBestand
            End If
            If Not String.IsNullOrEmpty(charge) Then
                palPosRef.Chargen.Add(New ChargenEintrag() With {.Charge = charge, .Menge = ConversionHelper.ToDecimal(reader.Item("chargeMenge"))})
                aggregiertMenge += ConversionHelper.ToDecimal(reader.Item("chargeMenge"))
            End If
            If Not String.IsNullOrEmpty(seriennr) Then
                palPosRef.SerienNrEintraege.Add(New SeriennummernEintrag() With {.Seriennummer = seriennr})
                ' Each serial number counts as one base unit.
                aggregiertMenge += 1
            End If
            ' The check runs after a row has been fully added, so the row that crosses the limit
            ' is counted in full and the result may exceed the requirement.
            If mengeBasisRequired > 0 And aggregiertMenge >= mengeBasisRequired Then
                Return
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Sorts by charge or by charge expiry return True, so each charge of a position gets its own
    ''' reference and keeps its place in the sorted result. All other sorts merge the charges of a
    ''' position into one reference.
    ''' </summary>
    Private Shared Function UseChargeInKey(sort As abaEnumPal.PalettenPosRefSortEnum) As Boolean
        Select Case sort
            Case abaEnumPal.PalettenPosRefSortEnum.OldestMHD
                Return True
            Case abaEnumPal.PalettenPosRefSortEnum.Charge
                Return True
            Case abaEnumPal.PalettenPosRefSortEnum.ChargeDESC
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' The key is Versandeinheit:Belegjahr:StID:charge. For example, unit U, year Y, position 7 and
    ''' charge C give "U:Y:7:C", and without charge in the key the result is "U:Y:7:". When the key
    ''' already exists, the stored reference is returned unchanged, so later rows of the same key
    ''' never update its units or quantity. A new reference starts at the row's chargeMenge when the
    ''' key holds a charge. Otherwise it starts at the position's full MengeBasis, even if the row
    ''' carries a charge.
    ''' </summary>
    Private Shared Function getPalPosReference(palPosRefCollection As PalettePosReferenceCollection, reader As IGenericReader, useChargeInKey As Boolean) As PalettePosReference
        Dim charge = ""
        If useChargeInKey Then
            charge = ConversionHelper.ToString(reader.Item("Charge"))
        End If
        ' When useChargeInKey is False, charge stays empty, so every charge row of a position maps
        ' to the same key and the same reference.
        Dim key = $"{ConversionHelper.ToString(reader.Item("Versandeinheit"))}:{ConversionHelper.ToInt16(reader.Item("Belegjahr"))}:{ConversionHelper.ToInt32(reader.Item("StID"))}:{charge}"
        If palPosRefCollection.Contains(key) Then
            Return palPosRefCollection.Item(key)
        End If
        Dim palPosRef As New PalettePosReference(
             ConversionHelper.ToString(reader.Item("Versandeinheit")) _
             , ConversionHelper.ToInt16(reader.Item("Belegjahr")) _
             , ConversionHelper.ToInt32(reader.Item("StID")) _
             , ConversionHelper.ToString(reader.Item("Artikelnummer")) _
             , ConversionHelper.ToInt32(reader.Item("AuspraegungID")) _
             , charge
             )
        ' Decimal places, units and conversion factors come from the first row seen for this key.
        ' Rows that come later with the same key do not change them.
        palPosRef.MengeCalculator.DezimalstellenBasis = ConversionHelper.ToInt16(reader.Item("MengeBasisNKS"))
        palPosRef.MengeCalculator.DezimalstellenLager = ConversionHelper.ToInt16(reader.Item("MengeLagerNKS"))
        palPosRef.MengeCalculator.DezimalstellenVK = ConversionHelper.ToInt16(reader.Item("MengeVKNKS"))
        palPosRef.MengeCalculator.Basismengeneinheit = ConversionHelper.ToString(reader.Item("MengeBasisEinheit"))
        palPosRef.MengeCalculator.Lagermengeneinheit = ConversionHelper.ToString(reader.Item("MengeLagerEinheit"))
        palPosRef.MengeCalculator.Verkaufsmengeneinheit = ConversionHelper.ToString(reader.Item("MengeVKEinheit"))
        palPosRef.MengeCalculator.VerpackungseinheitVK = ConversionHelper.ToString(reader.Item("MengeVPEinheit"))
        palPosRef.MengeCalculator.UmrechnungsfaktorLME = ConversionHelper.ToDecimal(reader.Item("MengeLagerUmrechnung"))
        palPosRef.MengeCalculator.UmrechnungsfaktorVK = ConversionHelper.ToDecimal(reader.Item("MengeVKUmrechnung"))
        palPosRef.MengeCalculator.UmrechnungsfaktorVPVK = ConversionHelper.ToDecimal(reader.Item("MengeVPUmrechnung"))
        palPosRef.BewegungsId = ConversionHelper.ToInt32(reader.Item("BewegungsId"))
        palPosRef.PlatzId = ConversionHelper.ToInt32(reader.Item("LagerplatzID"))
        If Not String.IsNullOrEmpty(charge) Then
            palPosRef.MengeBasisBestand += ConversionHelper.ToDecimal(reader.Item("chargeMenge"))
        Else
            palPosRef.MengeBasisBestand = ConversionHelper.ToDecimal(reader.Item("MengeBasis"))
        End If
        ' Adding the reference before returning it lets later rows with the same key find this
        ' instance through Contains.
        palPosRefCollection.Add(palPosRef)
        Return palPosRef
    End Function

    ''' <summary>
    ''' Returns the collection cached on the report. On the first call, an empty collection is
    ''' stored before anything is loaded. A report without a positive RueckmeldungsHandle, or of a
    ''' type other than the three handled, therefore keeps an empty cached collection until
    ''' ResetPalPosReferencen removes it. For handled reports, the configuration of that report type
    ''' selects the Merge mode, and every reference is then reserved against its own storage
    ''' position.
    ''' </summary>
    Public Shared Function GetPalPosReferencen(ByVal man As Mandant, ByVal rm As Rueckmeldung) As PalettePosReferenceCollection
        If rm Is Nothing Then
            Throw New ArgumentNullException("rm")
        End If
        ' Creating the bag lets ExistParameter and ObjectValues be called without a null check.
        If rm.GarritixProperties Is Nothing Then rm.GarritixProperties = New ParameterBag


        Dim coll As PalettePosReferenceCollection
        Dim propertyKey As String = "belnetorPalettePositionReferencen"
        If rm.GarritixProperties.ExistParameter(propertyKey) Then
            coll = rm.GarritixProperties.ObjectValues(propertyKey)
        Else
            coll = New PalettePosReferenceCollection
            ' The instance is stored before it is filled, so the Merge and Reserve calls below
            ' work on the cached collection itself.
            rm.GarritixProperties.ObjectValues(propertyKey) = coll

            If rm.RueckmeldungsHandle > 0 Then
                ' Konfiguration prüfen ob Paletten verwendet werden sollen (Fertigungsmeldung bzw. Materialausgabe)
                Dim eventTypeIDCode As String
                If rm.RueckmeldungTyp = abaEnum.abaRUECKMELDUNG_TYP.FERTIGUNGSMELDUNG Then
                    eventTypeIDCode = "FM"
                ElseIf rm.RueckmeldungTyp = abaEnum.abaRUECKMELDUNG_TYP.MATERIALAUSGABE Then
                    eventTypeIDCode = "MA"
                ElseIf rm.RueckmeldungTyp = abaEnum.abaRUECKMELDUNG_TYP.VOLLSTARTMELDUNG Then
                    eventTypeIDCode = "VS"
                Else
                    ' This returns the empty collection, which is already cached, so later calls
                    ' skip loading too.
                    Return coll
                End If
                Dim config As BehaviorConfiguration = BehaviourConfigurationDataProvider.Create(man, belnetor.OfficeLine.Integration.TrackingEventType.Rueckmeldung, eventTypeIDCode, Nothing, "")
                Dim pals As PalettenCollection = PalettenDataProvider.GetPaletten(man, rm)
                ' Merge gets True only when the configured storage effect is DoNothing. What the
                ' flag changes is decided inside Merge.
                If config.LagerWirkung = abaEnum.abaCHECK_STATE.DoNothing Then
                    coll.Merge(pals.ToPalPosReferenceCollection(abaEnumPal.PalettenPosRefSortEnum.None), True)
                Else
                    coll.Merge(pals.ToPalPosReferenceCollection(abaEnumPal.PalettenPosRefSortEnum.None), False)
                End If
                ' Each reference is reserved against the storage position it converts to, after
                ' all pallets have been merged in.
                For Each palPosRef As PalettePosReference In coll
                    palPosRef.Reserve(palPosRef.ToLagerPos)
                Next
            End If
        End If
        Return coll
    End Function

    ''' <summary>
    ''' Unlike the report overload, this one treats an empty cached collection as missing, so every
    ''' call rebuilds it while there are no references. Outgoing lines use the pre-picking event
    ''' configuration, and all other lines use goods receipt, with the parent document's Kennzeichen
    ''' as code. The collection is cached only after ReserveAll, so the cache always holds a
    ''' reserved collection.
    ''' </summary>
    Public Shared Function GetPalPosReferencen(man As Mandant, belPos As BelegPosition) As PalettePosReferenceCollection
        ' This empty collection stands in when no parameter exists, so coll.Any is False and the
        ' build below runs.
        Dim coll As New PalettePosReferenceCollection

        If belPos Is Nothing Then
            Throw New ArgumentNullException("belPos")
        End If
        If belPos.GARRITIXProperties Is Nothing Then belPos.GARRITIXProperties = New ParameterBag()

        Dim propertyKey = "belnetorPalettePositionReferencen"
        If belPos.GARRITIXProperties.ExistParameter(propertyKey) Then
            coll = belPos.GARRITIXProperties.ObjectValues(propertyKey)
        End If

        If coll.Any Then
            Return coll
        Else
            coll = New PalettePosReferenceCollection

            'Regel
            Dim config As BehaviorConfiguration
            If belPos.Erfassungsart = abaEnumBE.BelegErfassungsartPos.Ausgang Then
                config = BehaviourConfigurationDataProvider.Create(man, belnetor.OfficeLine.Integration.TrackingEventType.VorkommissionierungErstellung _
                                                                   , belPos.Parent.Kennzeichen, Nothing, "")
            Else
                config = BehaviourConfigurationDataProvider.Create(man, belnetor.OfficeLine.Integration.TrackingEventType.Wareneingang _
                                                                   , belPos.Parent.Kennzeichen, Nothing, "")
            End If
            Dim pals As PalettenCollection = PalettenDataProvider.GetPaletten(man, belPos)
            If config.LagerWirkung = abaEnum.abaCHECK_STATE.DoNothing Then
                coll.Merge(pals.ToPalPosReferenceCollection(abaEnumPal.PalettenPosRefSortEnum.None), True)
            Else
                coll.Merge(pals.ToPalPosReferenceCollection(abaEnumPal.PalettenPosRefSortEnum.None), False)
            End If
            ' ReserveAll runs before storing, so a caller that finds the collection in the cache
            ' gets references that are already reserved.
            coll.ReserveAll()
            belPos.GARRITIXProperties.ObjectValues(propertyKey) = coll
            Return coll
        End If
    End Function

    ''' <summary>
    ''' This follows the document line overload, but the Kennzeichen comes from the document two
    ''' Parent levels up, and the entry kind is compared with the abaEnumBEP enum.
    ''' </summary>
    Public Shared Function GetPalPosReferencen(man As Mandant, stueckliste As BelegStueckliste) As PalettePosReferenceCollection
        Dim coll As New PalettePosReferenceCollection

        If stueckliste Is Nothing Then
            Throw New ArgumentNullException("stueckliste")
        End If
        If stueckliste.GARRITIXProperties Is Nothing Then stueckliste.GARRITIXProperties = New ParameterBag()

        Dim propertyKey = "belnetorPalettePositionReferencen"
        If stueckliste.GARRITIXProperties.ExistParameter(propertyKey) Then
            coll = stueckliste.GARRITIXProperties.ObjectValues(propertyKey)
        End If

        If coll.Any Then
            Return coll
        Else
            coll = New PalettePosReferenceCollection

            'Regel
            Dim config As BehaviorConfiguration
            If stueckliste.Erfassungsart = abaEnumBEP.BelegErfassungsartPos.Ausgang Then
                config = BehaviourConfigurationDataProvider.Create(man, belnetor.OfficeLine.Integration.TrackingEventType.VorkommissionierungErstellung _
                                                                   , stueckliste.Parent.Parent.Kennzeichen, Nothing, "")
            Else
                config = BehaviourConfigurationDataProvider.Create(man, belnetor.OfficeLine.Integration.TrackingEventType.Wareneingang _
                                                                   , stueckliste.Parent.Parent.Kennzeichen, Nothing, "")
            End If
            Dim pals As PalettenCollection = PalettenDataProvider.GetPaletten(man, stueckliste)
            If config.LagerWirkung = abaEnum.abaCHECK_STATE.DoNothing Then
                coll.Merge(pals.ToPalPosReferenceCollection(abaEnumPal.PalettenPosRefSortEnum.None), True)
            Else
                coll.Merge(pals.ToPalPosReferenceCollection(abaEnumPal.PalettenPosRefSortEnum.None), False)
            End If
            coll.ReserveAll()
            stueckliste.GARRITIXProperties.ObjectValues(propertyKey) = coll
            Return coll
        End If
    End Function

    ''' <summary>
    ''' This follows the report overload: the empty collection is cached first, and loading happens
    ''' only for a positive BuchungsHandle, using Bewegungsart as the configuration code. The
    ''' references are not reserved here.
    ''' </summary>
    Public Shared Function GetPalPosReferencen(man As Mandant, lagerBuchung As LagerplatzBuchung) As PalettePosReferenceCollection
        If lagerBuchung Is Nothing Then
            Throw New ArgumentNullException("lagerBuchung")
        End If
        If lagerBuchung.GarritixProperties Is Nothing Then lagerBuchung.GarritixProperties = New ParameterBag()
        Dim coll As PalettePosReferenceCollection
        Dim propertyKey As String = "belnetorPalettePositionReferencen"
        If lagerBuchung.GarritixProperties.ExistParameter(propertyKey) Then
            coll = lagerBuchung.GarritixProperties.ObjectValues(propertyKey)
        Else
            coll = New PalettePosReferenceCollection
            lagerBuchung.GarritixProperties.ObjectValues(propertyKey) = coll
            If lagerBuchung.BuchungsHandle > 0 Then

                Dim config As BehaviorConfiguration = BehaviourConfigurationDataProvider.Create(man, belnetor.OfficeLine.Integration.TrackingEventType.LagerplatzBuchung _
                                                                                                , lagerBuchung.Bewegungsart, Nothing, "")
                Dim pals As PalettenCollection = PalettenDataProvider.GetPaletten(man, lagerBuchung)
                If config.LagerWirkung = abaEnum.abaCHECK_STATE.DoNothing Then
                    coll.Merge(pals.ToPalPosReferenceCollection(abaEnumPal.PalettenPosRefSortEnum.None), True)
                Else
                    coll.Merge(pals.ToPalPosReferenceCollection(abaEnumPal.PalettenPosRefSortEnum.None), False)
                End If
            End If
        End If
        Return coll
    End Function


    ''' <summary>
    ''' Clears the cached collection before removing it, so any caller still holding the old
    ''' instance sees it empty. When no parameter exists, there is nothing to drop.
    ''' </summary>
    Public Shared Sub ResetPalPosReferencen(man As Mandant, belPos As BelegPosition)

        If belPos Is Nothing Then
            Throw New ArgumentNullException("belPos")
        End If
        If belPos.GARRITIXProperties Is Nothing Then belPos.GARRITIXProperties = New ParameterBag()

        Dim propertyKey = "belnetorPalettePositionReferencen"
        If Not belPos.GARRITIXProperties.ExistParameter(propertyKey) Then
            Return
        End If
        Dim coll As PalettePosReferenceCollection = belPos.GARRITIXProperties.ObjectValues(propertyKey)
        If coll IsNot Nothing Then
            coll.Clear()
        End If
        belPos.GARRITIXProperties.RemoveParameter(propertyKey)
    End Sub

    ''' <summary>
    ''' Behaves like the document line overload, on the parts list's own property bag.
    ''' </summary>
    Public Shared Sub ResetPalPosReferencen(man As Mandant, stueckliste As BelegStueckliste)

        If stueckliste Is Nothing Then
            Throw New ArgumentNullException("stueckliste")
        End If
        If stueckliste.GARRITIXProperties Is Nothing Then stueckliste.GARRITIXProperties = New ParameterBag()

        Dim propertyKey = "belnetorPalettePositionReferencen"
        If Not stueckliste.GARRITIXProperties.ExistParameter(propertyKey) Then
            Return
        End If
        Dim coll As PalettePosReferenceCollection = stueckliste.GARRITIXProperties.ObjectValues(propertyKey)
        If coll IsNot Nothing Then
            coll.Clear()
        End If
        stueckliste.GARRITIXProperties.RemoveParameter(propertyKey)
    End Sub

    ''' <summary>
    ''' Behaves like the other Reset overloads, on the storage booking's property bag.
    ''' </summary>
    Public Shared Sub ResetPalPosReferencen(man As Mandant, lagerBuchung As LagerplatzBuchung)
        If lagerBuchung Is Nothing Then
            Throw New ArgumentNullException("lagerBuchung")
        End If
        If lagerBuchung.GarritixProperties Is Nothing Then lagerBuchung.GarritixProperties = New ParameterBag()

        Dim coll As PalettePosReferenceCollection
        Dim propertyKey As String = "belnetorPalettePositionReferencen"
        If Not lagerBuchung.GarritixProperties.ExistParameter(propertyKey) Then
            Return
        End If
        coll = lagerBuchung.GarritixProperties.ObjectValues(propertyKey)
        If coll IsNot Nothing Then
            coll.Clear()
        End If
        lagerBuchung.GarritixProperties.RemoveParameter(propertyKey)
    End Sub

    ''' <summary>
    ''' Behaves like the other Reset overloads, on the report's property bag. Afterwards, the next
    ''' Get call loads the report's pallets again.
    ''' </summary>
    Public Shared Sub ResetPalPosReferencen(man As Mandant, rm As Rueckmeldung)
        If rm Is Nothing Then
            Throw New ArgumentNullException("rm")
        End If
        If rm.GarritixProperties Is Nothing Then rm.GarritixProperties = New ParameterBag


        Dim coll As PalettePosReferenceCollection
        Dim propertyKey As String = "belnetorPalettePositionReferencen"
        If Not rm.GarritixProperties.ExistParameter(propertyKey) Then
            Return
        End If
        coll = rm.GarritixProperties.ObjectValues(propertyKey)
        If coll IsNot Nothing Then
            coll.Clear()
        End If
        rm.GarritixProperties.RemoveParameter(propertyKey)
    End Sub


    ''' <summary>
    ''' The first Get may build and cache a collection just to read its flag. Reset then clears that
    ''' same instance, and the second Get reloads from the database. IstManuell is carried over: if
    ''' the old collection or the parameter is True, the new collection gets True. This method never
    ''' sets it to False.
    ''' </summary>
    Public Shared Sub RenewPalPosReferencen(man As Mandant, belPos As BelegPosition, setIstManuell As Boolean)
        If belPos Is Nothing Then
            Throw New ArgumentNullException("belPos")
        End If

        Dim palPosRefs As PalettePosReferenceCollection = PalPosReferenceDataProvider.GetPalPosReferencen(man, belPos)

        'Falls die alte Sammlung 'manuell modifiziert' wurde, diese nun nicht einfach löschen sondern neueaufbauen
        If palPosRefs.IstManuell Then setIstManuell = True

        PalPosReferenceDataProvider.ResetPalPosReferencen(man, belPos)
        ' GetPalPosReferencen stores the rebuilt collection in GARRITIXProperties, so setting the
        ' flag on it also sets it on the cached instance.
        palPosRefs = PalPosReferenceDataProvider.GetPalPosReferencen(man, belPos)

        If setIstManuell Then palPosRefs.IstManuell = True
    End Sub

    ''' <summary>
    ''' Works like the document line Renew. Because Get stores the instance it returns, setting
    ''' IstManuell here also marks the cached collection.
    ''' </summary>
    Public Shared Sub RenewPalPosReferencen(man As Mandant, stueckliste As BelegStueckliste, setIstManuell As Boolean)
        If stueckliste Is Nothing Then
            Throw New ArgumentNullException("stueckliste")
        End If

        Dim palPosRefs As PalettePosReferenceCollection = PalPosReferenceDataProvider.GetPalPosReferencen(man, stueckliste)

        'Falls die alte Sammlung 'manuell modifiziert' wurde, diese nun nicht einfach löschen sondern neueaufbauen
        If palPosRefs.IstManuell Then setIstManuell = True

        PalPosReferenceDataProvider.ResetPalPosReferencen(man, stueckliste)
        palPosRefs = PalPosReferenceDataProvider.GetPalPosReferencen(man, stueckliste)

        If setIstManuell Then palPosRefs.IstManuell = True
    End Sub

#End Region

#Region "IPalPosReferenceDataProvider Implementations"
    ''' <summary>
    ''' The instance methods satisfy the interface by passing calls to the shared overloads. The
    ''' suffix 1 keeps their names apart from the shared methods with the same parameter lists.
    ''' </summary>
    Public Function GetPalPosReferencen1(man As Mandant, rm As Rueckmeldung) As PalettePosReferenceCollectionBase Implements IPalPosReferenceDataProvider.GetPalPosReferencen
        Return PalPosReferenceDataProvider.GetPalPosReferencen(man, rm)
    End Function

    Public Function GetPalPosReferencen1(man As Mandant, belPos As BelegPosition) As PalettePosReferenceCollectionBase Implements IPalPosReferenceDataProvider.GetPalPosReferencen
        Return PalPosReferenceDataProvider.GetPalPosReferencen(man, belPos)
    End Function

    Public Function GetPalPosReferencen1(man As Mandant, lagerBuchung As LagerplatzBuchung) As PalettePosReferenceCollectionBase Implements IPalPosReferenceDataProvider.GetPalPosReferencen
        Return PalPosReferenceDataProvider.GetPalPosReferencen(man, lagerBuchung)
    End Function

#End Region


End Class
