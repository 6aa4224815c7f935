' Rebuilds the quantities and storage places of a document's positions from the pallets that
' earlier documents of the same Vorgang still hold in stock.
' SynchMitPalettenVonVorkommissionierung drives the flow: it looks up which source document kinds
' apply, loads a map from Vorgang position ID to pallet keys, then clears each position and
' refills it from the pallets' positions through the PalettenManager. The map in _palVorPositionen
' is shared state, so initVorgangPositionPaletten must run before addPalettenWithMenge. Unless a
' license option is present, positions left with several storage places are then split into one
' position per place.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Core.Tools
Imports Renlarex.Licensing.OfficeLine

Public Class BelegTransformVorkommisionierungHandler
    ''' <summary>
    ''' Maps a Vorgang position ID (VorPosID) to the distinct pallets found for it; it is Nothing
    ''' until initVorgangPositionPaletten runs and is replaced on every run.
    ''' </summary>
    Private _palVorPositionen As Dictionary(Of Int32, PaletteKeyCollection)
    Private _man As Mandant

    Public Sub New(man As Mandant)
        _man = man
    End Sub

    ''' <summary>
    ''' Reads, for the document kind given by belegKennzeichen, the configured source document kinds
    ''' whose pallets are taken over.
    ''' </summary>
    Private Function getSourcePalettenBelegArten(man As Mandant, belegKennzeichen As String, erfassungsart As Erfassungsart) As String
        Dim belegFilter = $"Kennzeichen = {belegKennzeichen.ToSqlString()}"
        Dim belegartenSprache As String
        ' Erfassungsart 4000 reads from the VK kind table; every other value reads from the EK
        ' kind table.
        If erfassungsart = CType(4000, Erfassungsart) Then
            'Quellbelegart aus Sprachtabelle lesen
            belegartenSprache = "KHKVKBelegarten"
        Else
            'Quellbelegart aus Sprachtabelle lesen
            belegartenSprache = "KHKEKBelegarten"
        End If
        ' The caller splits the result at commas, and an empty result ends the sync before
        ' anything is changed.
        Return ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("USER_PalettenEinlagerungsBelegarten", belegartenSprache,
                                                                       belegFilter))
    End Function

    ''' <summary>
    ''' Fills _palVorPositionen with the in-stock pallets that documents of the given kinds within
    ''' Vorgang vorId carry, keyed by Vorgang position.
    ''' </summary>
    Private Sub initVorgangPositionPaletten(vorId As Int32, belegarten As String())

        Dim sql As New Text.StringBuilder()
        sql.Append("SELECT DISTINCT b.Belegkennzeichen, b.BelID, b.VorID, bp.VorPosID, vp.Versandeinheit, vp.Belegjahr FROM KHKVKBelege b WITH (readuncommitted)")
        sql.Append(" INNER JOIN KHKVKBelegePositionen bp WITH (readuncommitted) ")
        sql.Append("    on b.Mandant = bp.Mandant")
        sql.Append("    and b.BelID = bp.BelID")
        sql.Append(" INNER JOIN abaVKPaletten vp WITH (readuncommitted)")
        sql.Append("    on vp.Mandant = bp.Mandant")
        sql.Append("    and vp.BelID = bp.BelID")
        sql.Append("    and vp.BelPosID = bp.BelPosID")
        sql.Append(" INNER JOIN abaPaletten p")
        sql.Append("    on vp.Mandant = p.Mandant")
        sql.Append("    and vp.Versandeinheit = p.Versandeinheit")
        sql.Append("    and vp.Belegjahr = p.Belegjahr")
        ' Only pallets whose IstInBestand flag is -1 are returned; the kinds pass through
        ' ToSqlString before joining the IN list.
        sql.AppendFormat(" WHERE b.Mandant = {0} AND b.VorId = {1} AND p.IstInBestand = -1", _man.Id, vorId)
        sql.AppendFormat(" AND b.Belegkennzeichen IN ({0})", String.Join(", ", belegarten.Select(Function(s) s.ToSqlString()).ToArray()))
        ' Newest documents come first, so pallet keys are appended to each position in that order.
        sql.Append(" ORDER BY b.belid DESC")
        _palVorPositionen = New Dictionary(Of Int32, PaletteKeyCollection)
        Using rd = _man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
            Dim vorPosId As Int32
            Dim palPos = New PaletteKeyCollection()
            While rd.Read()
                vorPosId = ConversionHelper.ToInt32(rd("VorPosID"))
                ' A VorPosID seen for the first time gets an empty collection, so two rows with
                ' the same VorPosID but different Versandeinheit end up as one entry holding two
                ' keys.
                If Not _palVorPositionen.ContainsKey(vorPosId) Then
                    _palVorPositionen.Add(vorPosId, New PaletteKeyCollection())
                End If
                Dim paleKey = New PaletteKey() With {
                        .Versandeinheit = ConversionHelper.ToString(rd("Versandeinheit")),
                        .BelegJahr = ConversionHelper.ToInt16(rd("Belegjahr"))
                    }
                ' The same pallet reached through several documents is kept once, compared by its
                ' combined key string.
                If Not _palVorPositionen(vorPosId).ContainsKey(paleKey.PalettenKey()) Then
                    _palVorPositionen(vorPosId).Add(paleKey)
                End If
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Adds the quantity of every pallet linked to the position's Vorgang position, reading pallets
    ''' through palManager.
    ''' </summary>
    Private Sub addPalettenWithMenge(pos As BelegPosition, palManager As PalettenManager)
        ' A handle of 0 has no Vorgang link and cannot be in the map.
        If pos.VorgangspositionsHandle = 0 Then Return

        If Not _palVorPositionen.ContainsKey(pos.VorgangspositionsHandle) Then Return
        If pos.Stuecklistentyp = Stuecklistentyp.Stuecklistenkopf Then Return
        Dim palKeys = _palVorPositionen(pos.VorgangspositionsHandle)
        For Each palKey As PaletteKey In palKeys
            Dim pal = palManager.GetPalette(palKey.Versandeinheit, palKey.BelegJahr)
            For Each palPos As PalettePosition In pal.Positionen
                ' Pallet positions with zero or negative base quantity are skipped and add
                ' nothing.
                If palPos.MengeBasis > 0 Then
                    AddPalPos2BelegPosWithMenge(pos, palPos, palManager)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Raises the position's base quantity by the pallet position's and records the pallet's
    ''' storage place on it.
    ''' </summary>
    Public Sub AddPalPos2BelegPosWithMenge(belPos As BelegPosition, palPos As PalettePosition, palManager As PalettenManager)
        belPos.MengeBasis += palPos.MengeBasis
        If belPos.Lagerplatz Is Nothing Then
            belPos.Lagerplatz = New LagerPositionCollection()
        End If
        Dim lagPos As LagerPosition = palPos.ToLagerPosition
        ' An existing storage entry is matched by the pallet's LagerplatzID, so pallets on the
        ' same place share one entry.
        Dim lagPos1 As LagerPosition = belPos.Lagerplatz.FirstOrDefault(Function(l As LagerPosition) l.PlatzHandle = palPos.ParentPalette.LagerplatzID)
        If lagPos1 Is Nothing Then
            belPos.Lagerplatz.Add(lagPos)
        Else
            If lagPos.ChargenCollection Is Nothing Then
                lagPos.ChargenCollection = New ChargenEintragCollection
            End If
            ' With batch entries only the batches are merged into the existing entry; otherwise
            ' the whole converted entry is merged.
            If lagPos.ChargenCollection.Count > 0 Then
                belnetor.OfficeLine.Integration.Extensions.LagerPosition.Merge(lagPos1, lagPos.ChargenCollection)
            Else
                lagPos1 = lagPos1.Merge(lagPos)
            End If
        End If
        ' Quantities are recalculated after MengeBasis changed.
        belPos.RefreshMenge(True, 0)
        ' The manager receives the newly converted storage entry, also when its content was merged
        ' into an existing one.
        palManager.AddPaletteOffline(palPos, lagPos, Nothing, belPos)
    End Sub

    ''' <summary>
    ''' Same as the position overload, for a parts list, but without recalculating quantities
    ''' afterwards.
    ''' </summary>
    Public Sub AddPalPos2BelegPosWithMenge(stueckliste As BelegStueckliste, palPos As PalettePosition, palManager As PalettenManager)
        stueckliste.MengeBasis += palPos.MengeBasis
        If stueckliste.Lagerplatz Is Nothing Then
            stueckliste.Lagerplatz = New LagerPositionCollection()
        End If
        Dim lagPos As LagerPosition = palPos.ToLagerPosition
        Dim lagPos1 As LagerPosition = stueckliste.Lagerplatz.FirstOrDefault(Function(l As LagerPosition) l.PlatzHandle = palPos.ParentPalette.LagerplatzID)
        If lagPos1 Is Nothing Then
            stueckliste.Lagerplatz.Add(lagPos)
        Else
            If lagPos.ChargenCollection Is Nothing Then
                lagPos.ChargenCollection = New ChargenEintragCollection
            End If
            If lagPos.ChargenCollection.Count > 0 Then
                belnetor.OfficeLine.Integration.Extensions.LagerPosition.Merge(lagPos1, lagPos.ChargenCollection)
            Else
                lagPos1 = lagPos1.Merge(lagPos)
            End If
        End If
        palManager.AddPaletteOffline(palPos, lagPos, Nothing, stueckliste)
    End Sub

    ''' <summary>
    ''' Sets the position's quantities to zero and empties every storage entry, dropping batches,
    ''' serial numbers and booking handles so the entries can be refilled.
    ''' </summary>
    Public Sub ResetMenge(belPos As BelegPosition)
        belPos.Menge = 0
        belPos.MengeBasis = 0
        If belPos.Lagerplatz Is Nothing Then
            Exit Sub
        End If

        For Each lp As LagerPosition In belPos.Lagerplatz
            lp.Menge = 0
            lp.MengeBasis = 0
            lp.ChargenCollection = New ChargenEintragCollection
            lp.SeriennummernEintraege = New SeriennummernEintragCollection
            lp.LagerbuchungHandle = 0
            lp.LagerHandleOld = 0
            lp.BestandBuchen = False
        Next
    End Sub

    ''' <summary>
    ''' Only MengeBasis of the parts list itself is cleared; its storage entries are reset as in the
    ''' position overload.
    ''' </summary>
    Public Sub ResetMenge(stueckliste As BelegStueckliste)
        stueckliste.MengeBasis = 0
        If stueckliste.Lagerplatz Is Nothing Then
            Exit Sub
        End If

        For Each lp As LagerPosition In stueckliste.Lagerplatz
            lp.Menge = 0
            lp.MengeBasis = 0
            lp.ChargenCollection = New ChargenEintragCollection
            lp.SeriennummernEintraege = New SeriennummernEintragCollection
            lp.LagerbuchungHandle = 0
            lp.LagerHandleOld = 0
            lp.BestandBuchen = False
        Next
    End Sub

    ''' <summary>
    ''' Splits each position with several storage places into one position per place, moving the
    ''' matching pallets along.
    ''' </summary>
    Private Sub SplitBelegPositionenByLagerPlatz(beleg As Beleg)
        ' Runs backwards so clones inserted at index i do not move positions still to be visited.
        For i As Integer = beleg.Positionen.Count - 1 To 0 Step -1
            Dim pos As BelegPosition = beleg.Positionen.Item(i)
            If pos.Lagerplatz Is Nothing Then
                Continue For
            End If
            Me.removeLagerPlatz0(pos)
            ' A position with exactly one storage place stays as it is.
            If pos.Lagerplatz.Count <> 1 Then
                ' Entry 0 stays with the original; each other entry moves to a clone.
                For j As Integer = pos.Lagerplatz.Count - 1 To 1 Step -1
                    Dim belPos As BelegPosition = pos.Clone()
                    belPos.Lagerplatz = New LagerPositionCollection
                    belPos.Lagerplatz.Add(pos.Lagerplatz.Item(j))
                    belPos.MengeBasis = pos.Lagerplatz.Item(j).MengeBasis
                    ' Pallets whose LagerplatzID equals the clone's storage place move from the
                    ' original's collection to the clone's.
                    Dim palettenCollection = PalettenDataProvider.GetPaletten(_man, pos)
                    For k As Integer = palettenCollection.Count - 1 To 0 Step -1
                        Dim pal As Palette = palettenCollection.Item(k)
                        If pal.LagerplatzID = belPos.Lagerplatz.Item(0).PlatzHandle Then
                            PalettenDataProvider.GetPaletten(_man, belPos).Add(pal)
                            palettenCollection.RemoveAt(k)
                        End If
                    Next
                    pos.Lagerplatz.RemoveAt(j)
                    belPos.RefreshMenge(True, 0)
                    beleg.Positionen.Insert(belPos, i, False)
                Next
                ' For places A (5), B (3) and C (2), clones get 2 and 3, and the original keeps A
                ' with MengeBasis 5.
                pos.MengeBasis = pos.Lagerplatz.Item(0).MengeBasis
                pos.RefreshMenge(True, 0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Drops storage entries with no place handle or no base quantity, iterating backwards so
    ''' RemoveAt skips nothing.
    ''' </summary>
    Private Sub removeLagerPlatz0(belpos As BelegPosition)
        If belpos.Lagerplatz Is Nothing Then
            Exit Sub
        End If
        For i As Integer = belpos.Lagerplatz.Count - 1 To 0 Step -1
            Dim lp As LagerPosition = belpos.Lagerplatz.Item(i)
            If lp.PlatzHandle = 0 Or lp.MengeBasis = 0 Then
                belpos.Lagerplatz.RemoveAt(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Entry point: refills every non-head position from the pallets of the Vorgang's source
    ''' documents.
    ''' </summary>
    Public Sub SynchMitPalettenVonVorkommissionierung(beleg As Beleg)
        Dim sourceBelegart = getSourcePalettenBelegArten(_man, beleg.Kennzeichen, beleg.Erfassungsart)
        If String.IsNullOrEmpty(sourceBelegart) Then
            Return
        End If
        ' Must precede addPalettenWithMenge, which reads the map this builds.
        initVorgangPositionPaletten(beleg.VorgangsHandle, sourceBelegart.Split(","c))
        Dim palManager = BasicFunctions.GetPalettenManager(_man, beleg)
        For Each belpos As BelegPosition In beleg.Positionen
            ' Parts list heads are neither reset nor filled.
            If belpos.Stuecklistentyp = Stuecklistentyp.Stuecklistenkopf Then
                Continue For
            End If
            ResetMenge(belpos)
            ' Since ResetMenge set every MengeBasis to zero, this empties the storage collection
            ' before pallets refill it.
            Me.removeLagerPlatz0(belpos)
            Me.addPalettenWithMenge(belpos, palManager)
        Next
        ' With license option 32768 the positions are left unsplit.
        If LicenseService.LicenseInfo.OptionAvailable(CType(32768, LicenseOptionsWawi)) Then
            Exit Sub
        End If
        SplitBelegPositionenByLagerPlatz(beleg)
    End Sub

    ''' <summary>
    ''' List of pallet keys with a linear lookup by combined key string.
    ''' </summary>
    Private Class PaletteKeyCollection
        Inherits List(Of PaletteKey)

        Public Function ContainsKey(palKey As String) As Boolean
            Return Me.FirstOrDefault(Function(x) x.PalettenKey() = palKey) IsNot Nothing
        End Function
    End Class

    Private Class PaletteKey
        Public Property Versandeinheit As String
        Public Property BelegJahr As Int16

        ''' <summary>
        ''' Combines Versandeinheit and BelegJahr through PalettenCollectionBase.PalettenKey, the
        ''' value used to detect duplicates.
        ''' </summary>
        Public Function PalettenKey() As String
            Return PalettenCollectionBase.PalettenKey(Versandeinheit, CInt(BelegJahr))
        End Function
    End Class
End Class
