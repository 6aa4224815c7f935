' Reconciles pallet stock with one inventory count list and books the difference as tracking
' events. The constructor binds the manager to a count list and reads from its header the
' inventory method and whether pallets are synchronised at all. Execute first books out the
' in-stock pallets on the counted storage places, both scanned and unscanned, within the method's
' filters. It then books the scanned pallets back in at their counted places and lets the base
' manager process the queued events. Before the intake, prepareZugang cuts scanned pallets loose
' from unscanned parents. Separately, AddPalette collects scanned positions per count-list
' position in a cache that SaveState writes back.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.Verleihung
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
''' <summary>
''' Most interface members are Shadows wrappers that forward to PalettenManagerBase, so callers of
''' IPalettenManagerInventur and the base class work on the same state.
''' </summary>
Public Class PalettenManagerInventur
    Inherits belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenManagerBase
    Implements IPalettenManagerInventur

    ''' <summary>
    ''' Count list id passed to the constructor; it is the parameter of every query here and the
    ''' EventHauptId of every tracking event.
    ''' </summary>
    Private _zaehlListeId As Integer
    ''' <summary>
    ''' Keyed by ZaehllisteID; the constructor stores the one header it found, and
    ''' ProcessZugangPalette reads its Zaehlliste text from here.
    ''' </summary>
    Private _ivBelegItems As Dictionary(Of Integer, IVBelegeItem)
    ''' <summary>
    ''' Set by initInventurType from USER_MDEInventurmethode; it decides which table and extra
    ''' conditions the two ProcessEntnahme queries use.
    ''' </summary>
    Private _intventurMethod As abaEnum.abaInventurMethodEnum
    ''' <summary>
    ''' True unless USER_OhneNVEBehandlung is set on the count list header; when False, Execute
    ''' skips all booking and only archives.
    ''' </summary>
    Private _mitPalettenSynch As Boolean
    Private _palettenAdded As PalettenCollection
    ''' <summary>
    ''' Pallet collections keyed "ZaehllisteID:Position"; GetPaletten fills it, AddPalette edits the
    ''' collections in place, and SaveState writes every entry back.
    ''' </summary>
    Private _ivBelPosPalettenCache As Dictionary(Of String, PalettenCollection)
    ReadOnly Property PalettenAdded As PalettenCollection
        Get
            Return _palettenAdded
        End Get
    End Property

    ' Archive the abaIVPaletten rows after booking (set by the constructor).
    Public Property MitArchivierung As Boolean

    ''' <summary>
    ''' Throws OfficeLineException when the count list exists in neither the current nor the
    ''' previous fiscal year. initInventurType runs last because its lookups need _zaehlListeId.
    ''' </summary>
    Sub New(ByVal man As Mandant, zaehlListeId As Integer, verursacherTyp As TrackingEventType, verursacherTypDetailiert As String, verursacherId As Long, machineId As String, silentMode As Boolean)
        MyBase.New(man, New BehaviorConfiguration, silentMode)
        ' On by default; a caller can switch it off before Execute so the abaIVPaletten rows are
        ' kept.
        MitArchivierung = True
        MyBase.Initialize(man, Errors, verursacherTyp, verursacherTypDetailiert, verursacherId, machineId, silentMode)
        _palettenAdded = New PalettenCollection(_man, Nothing, Errors)

        ' A count list opened in the previous fiscal year is still found: the current ManJahr is
        ' tried first, then ManJahr - 1.
        Dim ivBel As IVBelegeItem = _man.MainDevice.Entities.IVBelege.GetItem(BasicFunctions.ManJahr, _man.Id, zaehlListeId)
        If ivBel Is Nothing Then
            ivBel = _man.MainDevice.Entities.IVBelege.GetItem(CShort(BasicFunctions.ManJahr - 1), _man.Id, zaehlListeId)
        End If
        If ivBel Is Nothing Then
            Throw New OfficeLineException(String.Format(My.Resources.ErrorInventurNotInitialized, zaehlListeId))
        End If
        _zaehlListeId = zaehlListeId
        _ivBelegItems = New Dictionary(Of Integer, IVBelegeItem)
        _ivBelegItems.Add(ivBel.ZaehllisteID, ivBel)
        _ivBelPosPalettenCache = New Dictionary(Of String, PalettenCollection)
        initInventurType()
    End Sub

    Private Sub ProcessEntnahme()

        ' One case-insensitive set for both steps, so a main pallet booked out in step one is not
        ' booked out again in step two.
        Dim usedPalIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim sb As New System.Text.StringBuilder
        Dim cmdSql As IGenericCommand

        ' abaMdeIVLagerplaetze is joined only when sysobjects shows that table exists; otherwise
        ' the count list positions supply the storage places.
        Dim lookUpTable As String = "abaMdeIVLagerplaetze"
        Dim filter As String = "sysobjects.name = '" & lookUpTable & "'"
        'tabelle vorhanden (Das Feld MDEErstezaehlung ist vorhanden)?
        If Not _man.MainDevice.GenericConnection.Lookup.RowExists("name", "sysobjects", filter) Then
            lookUpTable = "KHKIVBelegePositionen"
        End If

        If _intventurMethod = abaEnum.abaInventurMethodEnum.Rolling Then
            'bei rolling wird jeder Tag inventiert
            lookUpTable = "KHKIVBelegePositionen"
        End If

        '1. Schritt Entnahmen
        sb.Clear()
        ' Step one selects pallets scanned for this count list that are still in stock
        ' (IstInBestand = -1) on a storage place listed in the lookup table for the same count
        ' list.
        sb.Append("SELECT DISTINCT abaIVPaletten.Versandeinheit, abaIVPaletten.BelegJahr")
        sb.Append(" FROM abaIVPaletten WITH (ReadUncommitted)")
        sb.Append(" INNER JOIN abaPaletten")
        sb.Append("  ON (abaPaletten.Mandant = abaIVPaletten.Mandant) AND (abaPaletten.Versandeinheit = abaIVPaletten.Versandeinheit) AND (abaPaletten.BelegJahr = abaIVPaletten.BelegJahr)")
        sb.Append(" INNER JOIN ELBELORLagerplaetze WITH (ReadUncommitted)")
        sb.Append("  ON (ELBELORLagerplaetze.Mandant = abaIVPaletten.Mandant) AND (ELBELORLagerplaetze.PlatzID = abaIVPaletten.LagerplatzID)")
        sb.Append(" INNER JOIN $table$ WITH (ReadUncommitted)")
        sb.Append("  ON ($table$.Mandant = ELBELORLagerplaetze.Mandant) AND ($table$.PlatzID = ELBELORLagerplaetze.PlatzID)")
        sb.Append("  AND ($table$.ZaehllisteID = abaIVPaletten.ZaehllisteID)")
        ' For TableBased, places whose LetztesInventurjahr equals the count list's year are left
        ' out.
        If _intventurMethod = abaEnum.abaInventurMethodEnum.TableBased Then
            sb.Append(" INNER JOIN KHKIVBelege WITH (READUNCOMMITTED) ON KHKIVBelege.Mandant = abaIVPaletten.Mandant AND KHKIVBelege.ZaehllisteID = abaIVPaletten.ZaehllisteID AND KHKIVBelege.Jahr != ELBELORLagerplaetze.LetztesInventurjahr")
        End If
        sb.Append(" WHERE (abaIVPaletten.Mandant = @Mandant) AND ($table$.ZaehllisteID = @ZaehllisteID)")
        sb.Append("  AND (abaPaletten.IstInBestand = -1)")
        'die Deltabildung nur wenn PalettenArtikelAusspraegungsDetails vorhanden sind ...
        If _intventurMethod = abaEnum.abaInventurMethodEnum.TableBasedMitPalDetalils Then
            sb.Append(" AND EXISTS(")
            sb.Append("  SELECT 1 FROM abaPalettenPos tPPos WITH (ReadUncommitted)")
            sb.Append("   INNER JOIN KHKIVBelegePositionen WITH (ReadUncommitted)")
            sb.Append("    ON KHKIVBelegePositionen.Mandant = @Mandant")
            sb.Append("    AND KHKIVBelegePositionen.ZaehllisteID = @ZaehllisteID")
            sb.Append("    AND KHKIVBelegePositionen.Artikelnummer = tPPos.Artikelnummer")
            sb.Append("    AND KHKIVBelegePositionen.AuspraegungID = tPPos.AuspraegungID")
            sb.Append("    WHERE tPPos.Mandant = abaPaletten.Mandant")
            sb.Append("    AND tPPos.Versandeinheit = abaPaletten.Versandeinheit")
            sb.Append("    AND tPPos.Belegjahr = abaPaletten.Belegjahr")
            sb.Append("    AND tPPos.MengeBasis <> 0")
            sb.Append(")")
        End If
        ' The placeholder is replaced after the whole statement is built, so the joins and the
        ' WHERE clause all name the same table.
        sb.Replace("$table$", lookUpTable)
        cmdSql = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        cmdSql.AppendInParameter("Mandant", GetType(Int16), _man.Id)
        cmdSql.AppendInParameter("ZaehllisteID", GetType(Integer), _zaehlListeId)

        Try
            Using dr As IGenericReader = cmdSql.ExecuteReader
                Do While dr.Read
                    Dim versandeinheit As String = ConversionHelper.ToString(dr("Versandeinheit"))
                    Dim belegjahr As Int16 = ConversionHelper.ToInt16(dr("BelegJahr"))
                    ' Work is done on the main pallet: if two children of one main pallet are
                    ' scanned, the second row hits usedPalIds and the hierarchy is booked out
                    ' once.
                    Dim palHS As Palette = MyBase.GetPalette(versandeinheit, belegjahr)
                    If usedPalIds.Contains(palHS.HauptPalette.CollectionKey) Then
                        'pal wurde schon verarbeitet
                        Continue Do
                    End If
                    usedPalIds.Add(palHS.HauptPalette.CollectionKey)
                    ProcessEntnahme(palHS.HauptPalette)
                Loop
            End Using
        Catch ex As Exception
            Throw
        Finally
        End Try

        ' In step two, Rolling and TableBased always read the places from KHKIVBelegePositionen;
        ' other methods keep the table chosen above.
        If _intventurMethod = abaEnum.abaInventurMethodEnum.Rolling OrElse
        _intventurMethod = abaEnum.abaInventurMethodEnum.TableBased Then
            lookUpTable = "KHKIVBelegePositionen"
        End If
        '2. Schritt Palletten die durch die Inventur nicht mehr auf dem Lagerplatz gefunden wurden (aber nicht mehr gefunden wurden)
        sb.Clear()
        '2. Schritt -> als Inventurwirkung nur die hauptpaletten aufnehmen
        sb.Append("SELECT DISTINCT abaPaletten.Versandeinheit, abaPaletten.BelegJahr")
        ' Step two selects in-stock pallets on counted places that have no abaIVPaletten row for
        ' this count list, meaning the count did not find them. Unlike step one, it has no
        ' TableBased year join.
        sb.Append(" FROM abaPaletten WITH (ReadUncommitted)")
        sb.Append(" INNER JOIN ELBELORLagerplaetze WITH (ReadUncommitted)")
        sb.Append("  ON (ELBELORLagerplaetze.Mandant = abaPaletten.Mandant) AND (ELBELORLagerplaetze.PlatzID = abaPaletten.LagerplatzID)")
        sb.Append(" INNER JOIN $table$ WITH (ReadUncommitted)")
        sb.Append("  ON ($table$.Mandant = ELBELORLagerplaetze.Mandant) AND ($table$.PlatzID = ELBELORLagerplaetze.PlatzID)")
        sb.Append(" WHERE (abaPaletten.Mandant = @Mandant) AND ($table$.ZaehllisteID = @ZaehllisteID)")
        sb.Append("  AND (abaPaletten.IstInBestand = -1)")
        sb.Append(" AND NOT EXISTS(")
        sb.Append("     SELECT abaIVPaletten.Versandeinheit FROM abaIVPaletten")
        sb.Append("     WHERE (abaIVPaletten.Mandant = abaPaletten.Mandant)")
        sb.Append("     AND (abaIVPaletten.Versandeinheit = abaPaletten.Versandeinheit)")
        sb.Append("     AND (abaIVPaletten.BelegJahr = abaPaletten.BelegJahr)")
        sb.Append("     AND (abaIVPaletten.ZaehllisteID = $table$.ZaehllisteID)")
        sb.Append(" )")

        'die Deltabildung nur wenn PalettenArtikelAusspraegungsDetails vorhanden sind ...
        If _intventurMethod = abaEnum.abaInventurMethodEnum.TableBasedMitPalDetalils Then
            sb.Append(" AND EXISTS(")
            sb.Append("  SELECT 1 FROM abaPalettenPos tPPos WITH (ReadUncommitted)")
            sb.Append("   INNER JOIN KHKIVBelegePositionen WITH (ReadUncommitted)")
            sb.Append("    ON KHKIVBelegePositionen.Mandant = @Mandant")
            sb.Append("    AND KHKIVBelegePositionen.ZaehllisteID = @ZaehllisteID")
            sb.Append("    AND KHKIVBelegePositionen.Artikelnummer = tPPos.Artikelnummer")
            sb.Append("    AND KHKIVBelegePositionen.AuspraegungID = tPPos.AuspraegungID")
            sb.Append("    WHERE tPPos.Mandant = abaPaletten.Mandant")
            sb.Append("    AND tPPos.Versandeinheit = abaPaletten.Versandeinheit")
            sb.Append("    AND tPPos.Belegjahr = abaPaletten.Belegjahr")
            sb.Append("    AND tPPos.MengeBasis <> 0")
            sb.Append(")")
        End If

        sb.Replace("$table$", lookUpTable)
        cmdSql = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        cmdSql.AppendInParameter("Mandant", GetType(Int16), _man.Id)
        cmdSql.AppendInParameter("ZaehllisteID", GetType(Integer), _zaehlListeId)

        Try
            Using dr As IGenericReader = cmdSql.ExecuteReader
                Do While dr.Read
                    Dim versandeinheit As String = ConversionHelper.ToString(dr("Versandeinheit"))
                    Dim belegjahr As Int16 = ConversionHelper.ToInt16(dr("BelegJahr"))
                    Dim palHS As Palette = MyBase.GetPalette(versandeinheit, belegjahr)
                    ' A main pallet already handled in step one, or earlier in this loop, is
                    ' skipped.
                    If usedPalIds.Contains(palHS.HauptPalette.CollectionKey) Then
                        'pal wurde schon verarbeitet
                        Continue Do
                    End If
                    usedPalIds.Add(palHS.HauptPalette.CollectionKey)
                    ProcessEntnahme(palHS.HauptPalette)
                Loop
            End Using
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' The clone is taken before any quantity is reset, so the EntnahmeAbbuchen event carries the
    ''' stock as it stood before the inventory. Child pallets recurse first and each queues its own
    ''' event if it was in stock.
    ''' </summary>
    Private Sub ProcessEntnahme(palStamm As Palette)
        Dim palRef As Palette = palStamm.Clone()

        ' Every position of this pallet is zeroed; the later intake rebuilds quantities only from
        ' what was scanned.
        For indPos As Int32 = palStamm.Positionen.Count - 1 To 0 Step -1
            Dim lapos As PalettePosition = palStamm.Positionen(indPos)
            palStamm.Positionen(indPos).ResetMenge()
        Next

        For Each childPal As Palette In palStamm.ChildPaletten
            ProcessEntnahme(childPal)
        Next

        If palRef.IstInBestand Then
            Dim te As New TrackingEvent(False)
            te.EventType = TrackingEventType.Inventur
            te.EventHauptId = _zaehlListeId
            te.Palette = palRef
            te.LagerWirkung = PalettenEnum.PalLagerWirkung.EntnahmeAbbuchen
            TrackingQueue.enqueue(_man, te)
        End If
    End Sub

    ''' <summary>
    ''' prepareZugang must run first so that unscanned parents are detached before scanned pallets
    ''' are booked in.
    ''' </summary>
    Private Sub ProcessZugang()
        ' alle als Zugänge aufnehmen vorbereiten -> Abteilung !!! 
        prepareZugang()
        ' alle nach Abteilung sortieren
        Dim paletten As PalettenCollection
        Dim sb As New System.Text.StringBuilder
        ' Count-list positions are visited in descending order, and each one's scanned pallets are
        ' loaded from abaIVPaletten.
        sb.AppendFormat("SELECT DISTINCT Position FROM abaIVPaletten WHERE Mandant = {0} AND ZaehllisteID = {1} ORDER BY Position DESC", _man.Id, _zaehlListeId)
        Using dr As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sb.ToString)
            Do While dr.Read
                Dim pos As Integer = ConversionHelper.ToInt32(dr("Position"))
                paletten = PalettenDataProvider.GetPalettenInventur(_man, _zaehlListeId, pos)
                For Each pal As Palette In paletten
                    ' A scanned pallet with positions is booked position by position; one without
                    ' positions is booked as an empty header.
                    If pal.Positionen.Count > 0 Then
                        For Each palPos As PalettePosition In pal.Positionen
                            ProcessZugang(palPos)
                        Next
                    Else
                        ProcessZugang(pal)
                    End If
                Next
            Loop
        End Using
    End Sub
    ''' <summary>
    ''' Alle gescannten Paletten mit Kopfdaten holen "Versandeinheit:Belegjahr"
    ''' </summary>
    ''' <returns></returns>
    Private Function getScannedPalettenKeys() As HashSet(Of String)
        ' Each key is built as "Versandeinheit:Belegjahr", e.g. Versandeinheit A1 with Belegjahr 7
        ' gives "A1:7"; the set collapses duplicates across count-list positions.
        Dim sb As New System.Text.StringBuilder
        sb.AppendFormat("select distinct Versandeinheit, Belegjahr from abaIVPaletten WHERE Mandant = {0} AND ZaehllisteID = {1} ", _man.Id, _zaehlListeId)
        Dim res As New HashSet(Of String)
        Using dr As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sb.ToString)
            Do While dr.Read
                res.Add($"{ConversionHelper.ToString(dr("Versandeinheit"))}:{ConversionHelper.ToInt16(dr("Belegjahr"))}")
            Loop
        End Using
        Return res
    End Function
    ''' <summary>
    ''' Decides which scanned pallets must be booked as an intake rather than a move, by detaching
    ''' them from parent pallets that the count did not find.
    ''' </summary>
    Private Sub prepareZugang()
        'Wennn alle Palette ohne Positionen nach oben in die Hierarchie ausgebucht wurden:
        'Problem: welche paletten müssen als zugang verbucht werden und nicht als Wandering (wegen dem Wert gilt natürlich auch das andere)

        Dim scanned As HashSet(Of String) = getScannedPalettenKeys()
        For Each paleKey As String In scanned
            ' Parsing the key back takes the text before the first colon as Versandeinheit and the
            ' rest as Belegjahr; this assumes the Versandeinheit contains no colon.
            Dim pal() As String = paleKey.Split(New Char() {":"c})
            Dim palStamm As Palette = MyBase.GetPaletteStamm(pal(0), CShort(pal(1)))
            If palStamm Is Nothing Then
                Continue For
            End If
            ' The stored quantity is cleared so the intake in ProcessZugang starts from zero and
            ' adds only the scanned positions.
            palStamm.ResetMenge()
            If palStamm.VaterPalette Is Nothing Then
                'Wenn die Stammpalette gescannt wurde: das wird hier aber nicht erkannt
                ' hier kann nichts mehr getan werden
            ElseIf palStamm.VaterPalette Is Me Then
                'Nicht entfernen wenn VaterPal = this!!!
                ' hier kann nichts mehr getan werden
            Else
                'Wenn die vaterPalette nicht gescannt wurde, dann muss diese aus der hierarchie entfernt und auch als Zugang gebucht werden.
                RemoveChildPalettenNotScanned(palStamm.VaterPalette.ChildPaletten, scanned)
                ' The key set is compared with the parent's CollectionKey; a parent that was not
                ' scanned loses this pallet as a child.
                If Not scanned.Contains(palStamm.VaterPalette.CollectionKey) Then
                    ' Davor (während dem GetPalette) die Palletten explizit von der Vaterpalette entfernen,
                    ' damit beim AddPalette die nr korrekt rein kommt
                    ' Der Vater wurde nicht mehr gescannt sonst wäre das Flag schon gesetzt.
                    RemovePaletteFromVater(palStamm)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks backwards because RemovePaletteFromVater removes items from the collection being
    ''' iterated. Grandchildren are handled before their own parent is checked.
    ''' </summary>
    Private Sub RemoveChildPalettenNotScanned(childPaletten As PalettenCollection, pals As HashSet(Of String))
        For i As Int32 = childPaletten.Count - 1 To 0 Step -1
            Dim pal As Palette = childPaletten(i)
            RemoveChildPalettenNotScanned(pal.ChildPaletten, pals)
            If Not pals.Contains(pal.CollectionKey) Then
                RemovePaletteFromVater(pal)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Merges one scanned position into the stored pallet, creating the pallet and position when
    ''' missing, then books the pallet in at the parent's counted storage place.
    ''' </summary>
    Private Sub ProcessZugang(palPos As PalettePosition)
        Dim pal As Palette = MyBase.GetPaletteStamm(palPos.Versandeinheit, palPos.Belegjahr)
        If pal Is Nothing Then
            ' A pallet unknown in stock is created with the machine number of the scanned parent
            ' pallet.
            pal = GetNewPalette(palPos.Versandeinheit, palPos.Belegjahr, ConversionHelper.ToInt16(palPos.ParentPalette.MaschinenNummer))
        End If
        Dim palPosStamm As PalettePosition = GetPalettePosStamm(palPos.Versandeinheit, palPos.Belegjahr, palPos.StID)

        ' A new position gets a full copy of the scanned data; an existing one has the scanned
        ' quantity and Collis merged in.
        If palPosStamm Is Nothing Then
            palPosStamm = pal.AddPosition(palPos.StID)
            palPos.CopyTo(palPosStamm)
        Else
            palPosStamm.Merge(palPos.ToLagerPosition, palPos.Collis)
        End If
        ' Only a positive base quantity marks the pallet as in stock here; a zero line leaves the
        ' flag as it was.
        If palPos.MengeBasis > 0 Then
            pal.IstInBestand = True
        End If

        ' Called once per scanned position, so a pallet with three scanned positions queues up to
        ' three ZugangEinbuchen events, each carrying the state merged so far.
        ProcessZugangPalette(pal, palPos.ParentPalette.LagerplatzID)
    End Sub

    ''' <summary>
    ''' Books in a scanned pallet that has no positions, creating its stock record if needed, at the
    ''' place it was counted on.
    ''' </summary>
    Private Sub ProcessZugang(pal As Palette)
        Dim palStamm As Palette = MyBase.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr)
        If palStamm Is Nothing Then
            palStamm = GetNewPalette(pal.Versandeinheit, pal.Belegjahr, ConversionHelper.ToInt16(pal.MaschinenNummer))
        End If
        ProcessZugangPalette(palStamm, pal.LagerplatzID)
    End Sub

    ''' <summary>
    ''' Recalc runs before the IstInBestand check, so the booking decision uses the recalculated
    ''' pallet. Only pallets still in stock get the new place, the count list id, undelete, activate
    ''' and an event.
    ''' </summary>
    Private Sub ProcessZugangPalette(palstamm As Palette, ziellagerplatzID As Int32)
        palstamm.Recalc(True)
        If palstamm.IstInBestand Then
            palstamm.LagerplatzID = ziellagerplatzID
            palstamm.LetzteInventurBelegId = _zaehlListeId
            palstamm.IstGeloescht = False
            palstamm.Aktiv = True
            Dim te As New TrackingEvent(False)
            te.EventType = TrackingEventType.Inventur
            te.EventHauptId = _zaehlListeId

            ' This lookup relies on the header the constructor stored under the same id.
            te.EventTypDetaliert = _ivBelegItems(_zaehlListeId).Zaehlliste
            ' The event gets a clone, so later changes to the stored pallet (e.g. the next merged
            ' position) do not alter this event's pallet.
            te.Palette = palstamm.Clone
            te.LagerWirkung = PalettenEnum.PalLagerWirkung.ZugangEinbuchen
            TrackingQueue.enqueue(_man, te)
        End If
    End Sub

    Private Sub initInventurType()
        Dim r As IGenericRecordset = Nothing
        Try
            Dim kriterium As String = $"(Mandant = {_man.Id}) AND (ZaehllisteID = {_zaehlListeId})"
            _intventurMethod = CType(ConversionHelper.ToInt32(_man.MainDevice.GenericConnection.Lookup.GetValue("USER_MDEInventurmethode", "KHKIVBelege", kriterium)), abaEnum.abaInventurMethodEnum)
            ' The header flag is negated: USER_OhneNVEBehandlung set means no pallet
            ' synchronisation.
            _mitPalettenSynch = Not ConversionHelper.ToBoolean(_man.MainDevice.GenericConnection.Lookup.GetValue("USER_OhneNVEBehandlung", "KHKIVBelege", kriterium))
        Catch
            Throw
        Finally
            Tools.DisposeRecordset(r)
        End Try
    End Sub

    ''' <summary>
    ''' Pallets created by the inventory are marked undeleted and active, and get the application
    ''' date as production date and a note naming the count list and user. The caller receives a
    ''' clone, not the base's instance.
    ''' </summary>
    Public Overrides Function GetNewPalette(versandeinheit As String, belegjahr As Short, machineNummer As Short) As Palette
        Dim pal As Palette = MyBase.GetNewPalette(versandeinheit, belegjahr, machineNummer)
        If pal Is Nothing Then
            Return Nothing
        Else

            pal.IstGeloescht = False
            pal.Aktiv = True
            '2017-07-24 Herstellungsdatum wird immer auf den ersten Zugang gesetzt und
            '8290
            pal.Herstellungsdatum = BasicFunctions.AppDate
            pal.Langtext = $"Erstellt durch Inventurübernahme (InventurBelID={_zaehlListeId}) . Benutzer {_man.Benutzer.Name}"
            Return pal.Clone
        End If

    End Function


    Public Sub ResetInventurData()

    End Sub

    ''' <summary>
    ''' Records one scanned position in the cached collection of its count-list position. A null
    ''' ivPosItem puts it in the bucket for pallets without a count-list position.
    ''' </summary>
    Public Sub AddPalette(palettePos As IPalettePosition, lagerPosition As LagerPosition, ivPosItem As IVBelegePositionenItem) Implements IPalettenManagerInventur.AddPalette
        Dim palColl As PalettenCollection = GetPaletten(ivPosItem)
        Dim palPos As PalettePosition = palettePos
        ' prüfen, ob Palette vorhanden ist.
        If palColl.Contains(palPos.ParentPalette.CollectionKey) Then
            Dim palStamm As Palette = palColl(palPos.ParentPalette.CollectionKey)
            For Each pPos As PalettePosition In palStamm.Positionen
                If pPos.StID = palPos.StID Then
                    pPos.Merge(palPos.ToLagerPosition, Nothing)
                    Exit Sub
                End If
            Next
        End If
        'Palette Clonen, damit nur mit alten Positionsdaten  ( wichtig weil sonst die zuschläge zweimal dazuaddiert werden)
        ' Palette + die PalPos erstellen
        Dim palToAdd As Palette = palPos.ParentPalette.Clone(False)
        If Not palPos.ParentPalette.Ladungstraeger Is Nothing Then
            ' The load carrier is cloned with the new pallet as its owner.
            palToAdd.Ladungstraeger = palPos.ParentPalette.Ladungstraeger.Clone(palToAdd)
        End If
        Dim palPosToAdd As PalettePosition = palToAdd.AddPosition(palPos.StID)
        palPos.CopyTo(palPosToAdd)
        ' PalPos hinzufügen/mergen
        If palColl.Contains(palPos.ParentPalette) Then
            palColl(palPos.ParentPalette.CollectionKey).Merge(palToAdd)
        Else
            palColl.Add(palToAdd)
        End If
    End Sub

    ''' <summary>
    ''' Forwards to the base property, so the interface and the base class read and write the same
    ''' ApplicationStateInfo.
    ''' </summary>
    Public Shadows Property Errors As ApplicationStateInfo Implements IPalettenManagerInventur.Errors
        Get
            Return MyBase.Errors
        End Get
        Set(value As ApplicationStateInfo)
            MyBase.Errors = value
        End Set
    End Property

    ''' <summary>
    ''' Order: book-outs, then book-ins, then base Execute to process the queue, then optional
    ''' archiving. Any exception is logged into Errors and turns into False.
    ''' </summary>
    Public Overrides Function Execute() As Boolean Implements IPalettenManagerInventur.Execute
        Dim tLevel As Integer = _man.MainDevice.CurrentTransactionLevel
        Try
            If _mitPalettenSynch Then
                ProcessEntnahme()
                ProcessZugang()
                If Not MyBase.Execute Then
                    ' A base failure that left no error entry is turned into an exception, so the
                    ' catch still records a message in Errors.
                    If Errors.Count = 0 Then
                        Throw New OfficeLineException($"'{Me.GetType().Name}.{NameOf(Execute)}' fehlgeschlagen.")
                    End If
                    Return False
                End If
            End If
            ' Archiving also runs when synchronisation is off, but not after a failed base
            ' Execute.
            If MitArchivierung Then
                ArchiveIvPaletten()
            End If
            Return True
        Catch exc As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(exc, Errors)
            Return False
        Finally
            'setzt auf die urprüngliche transationslevel zurück!
            For i As Integer = tLevel To _man.MainDevice.CurrentTransactionLevel - 1
                If _man.MainDevice.GenericConnection.PendingRollback Then
                    _man.MainDevice.GenericConnection.RollbackTransaction()
                End If
            Next
        End Try
    End Function

    Public Shadows Function GetPalette(versandeinheit As String, belegjahr As Short) As IPalette Implements IPalettenManagerInventur.GetPalette
        ' Returns a clone of the base pallet instead of the instance the base holds.
        Return MyBase.GetPalette(versandeinheit, belegjahr).Clone(True)
    End Function


    Public Shadows Function GetPalettePos(versandeinheit As String, belegjahr As Short, stId As Integer) As IPalettePosition Implements IPalettenManagerInventur.GetPalettePos
        Return MyBase.GetPalettePos(versandeinheit, belegjahr, stId)
    End Function


    Public Shadows Function GetPaletteStamm(versandeinheit As String, belegjahr As Short) As IPalette Implements IPalettenManagerInventur.GetPaletteStamm
        Return MyBase.GetPaletteStamm(versandeinheit, belegjahr)
    End Function

    Public Shadows ReadOnly Property PalettenPrint As PalettenCollectionBase Implements IPalettenManagerInventur.PalettenPrint
        Get
            Return MyBase.PalettenPrint
        End Get
    End Property

    ''' <summary>
    ''' Getting the ID of InventurePosition
    ''' </summary>
    ''' <param name="versandeinheit">NVE</param>
    ''' <param name="belegjahr">Jahr</param>
    ''' <param name="artikel">Valid Artikelnummer</param>
    ''' <returns>Index of the IVPosition list</returns>
    ''' <remarks></remarks>
    Public Function GetIVPosId(versandeinheit As String, belegjahr As Short, artikel As String) As Integer Implements IPalettenManagerInventur.GetIVPosId
        Return PalettenDataProvider.GetIVPositionId(_man, versandeinheit, belegjahr, artikel, _zaehlListeId)
    End Function

    Public Function GetInventurePositionenMitPalette(versandeinheit As String, belegjahr As Short) As List(Of IVBelegePositionenItem) Implements IPalettenManagerInventur.GetInventurePositionenMitPalette
        Return PalettenDataProvider.GetInventurePositionenMitPalette(_man, versandeinheit, belegjahr)
    End Function

    ''' <summary>
    ''' The first call for a key loads the pallets from the data provider; later calls return the
    ''' same cached collection, so AddPalette changes accumulate until SaveState.
    ''' </summary>
    Public Function GetPaletten(ivPosItem As IVBelegePositionenItem) As PalettenCollectionBase Implements IPalettenManagerInventur.GetPaletten
        Dim key As String
        Dim ivPos As Integer
        Dim ivBel As Integer = _zaehlListeId
        If ivPosItem Is Nothing Then
            ' alle Paletten auf der Inventur, die sonst kein Bezug zu einer Inventurposition haben!!!
            key = $"{ivBel}:{0}"
            ivPos = 0
        Else
            key = $"{ivPosItem.ZaehllisteID}:{ivPosItem.Position}"
            ivPos = ivPosItem.Position
            ivBel = ivPosItem.ZaehllisteID
        End If

        If _ivBelPosPalettenCache.ContainsKey(key) Then
            Return _ivBelPosPalettenCache(key)
        Else
            Dim pc As PalettenCollection = PalettenDataProvider.GetPalettenInventur(_man, ivBel, ivPos)
            ' Both branches cache the loaded collection the same way.
            If ivPosItem Is Nothing Then
                ' vorhandene Zuordnungen nicht kopieren
                _ivBelPosPalettenCache.Add(key, pc)
            Else
                ' vorhandene Zuordnungen kopieren
                _ivBelPosPalettenCache.Add(key, pc)
            End If

            Return pc
        End If
    End Function

    ''' <summary>
    ''' Rewrites each cached count-list position: key "12:3" deletes the stored assignments of count
    ''' list 12, position 3, then saves each collected pallet for it. Returns True once the loop
    ''' ends.
    ''' </summary>
    Public Function SaveState() As Boolean Implements IPalettenManagerInventur.SaveState
        ' Alle in _ivBelPosPalettenCache vorhandenen Zuordnungen speichern
        For Each pkey As String In _ivBelPosPalettenCache.Keys
            Dim rk() As String = pkey.Split(New Char() {":"c})
            Dim ivBel As Integer = ConversionHelper.ToInt32(rk(0))
            Dim pos As Integer = ConversionHelper.ToInt16(rk(1))

            ' The delete comes first so that pallets removed from a cached collection disappear
            ' from storage too.
            PalettenDataProvider.DeletePalettenFromInventurPosition(_man, ivBel, pos)
            Dim ivPalettenCache As PalettenCollection = _ivBelPosPalettenCache(pkey)
            For Each pal As Palette In ivPalettenCache
                PalettenDataProvider.SaveInventur(_man, pal, ivBel, pos)
            Next
        Next
        Return True
    End Function

    Public Sub ArchiveIvPaletten()
        PalettenDataProvider.ArchiveIVPaletten(_man, _zaehlListeId)
    End Sub

    Public Shadows Property SilentMode As Boolean Implements IPalettenManagerInventur.SilentMode
        Get
            Return MyBase.SilentMode
        End Get
        Set(value As Boolean)
            MyBase.SilentMode = value
        End Set
    End Property
End Class
