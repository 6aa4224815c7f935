' Imports the counts of an MDE document into an inventory counting list. Initialize finds the
' target list from the document's recipient field and sets up the caches and the two pallet
' managers. Execute then validates the document and folds every article position into cached
' counting-position items. It saves those items inside one transaction, together with pallet
' state, inventory locks on the bins and queued stock withdrawals. Pallets and serial numbers
' already counted elsewhere are first put to the user as ignore, replace or abort. The answers are
' kept in two lists that AddPosition applies in a fixed order: replace first, then subtract the
' ignored parts, then add the counts.
Imports belnetor.OfficeLine.Integration
Imports belnetor.Shared
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Utilities
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Chargen
Imports Renlarex.OfficeLine.Data.Devices.Main

''' <summary>
''' Each instance handles one MDE document. Initialize must succeed before Execute is called,
''' because Execute and every helper it reaches rely on the counting list header, the caches and the
''' decision lists that Initialize creates. Only the shared methods at the end of the class work
''' without an instance.
''' </summary>
Public Class MdeBuildInventur
    Inherits MdeBuildBase

#Region "members"
    ''' <summary>
    ''' Created in Initialize from the document date and the fiscal year. ArtikelHinzufuegen uses it
    ''' to write a correction record and the access and proof entries for each counting position it
    ''' creates.
    ''' </summary>
    Private _inventur As Inventur
    ''' <summary>
    ''' Header of the target counting list. Its ZaehllisteID scopes every position lookup, every key
    ''' built for the caches, the insert of new positions and the status written back to the MDE
    ''' document.
    ''' </summary>
    Private _ivBeleg As IVBelegeItem
    ''' <summary>
    ''' Position cache. The key is "list:ARTICLE:variant:bin" with the article number upper-cased,
    ''' so list 12, article "ab-1", variant 0 and bin 7 give "12:AB-1:0:7". Execute saves every
    ''' value in this dictionary. Edits only reach the database when they are made on the object
    ''' held here, which is why the extract and replace helpers first route items through
    ''' GetIvPosItemFromCache.
    ''' </summary>
    Private _ivBelPositionenCache As Dictionary(Of String, IVBelegePositionenItem)
    ''' <summary>
    ''' Serial-number cache. Its key is the position key plus ":" and the upper-cased serial, for
    ''' example "12:AB-1:0:7:SN9". GetIvPosSnParentItem depends on this layout when it strips the
    ''' last segment to find the parent position.
    ''' </summary>
    Private _ivBelPositionenSerienNrCache As Dictionary(Of String, IVBelegePositionenSerienNrItem)
    ''' <summary>
    ''' Pallet manager bound to the target counting list. It stays Nothing if creation throws in
    ''' Initialize, and every pallet step checks for that first.
    ''' </summary>
    Private _palManagerInventur As IPalettenManagerInventur
    ''' <summary>
    ''' General pallet manager, configured in Initialize with no stock effect. It only receives the
    ''' pallets behind withdrawal bookings and runs its before and after steps when
    ''' SaveEntnahmeBuchungen posts them.
    ''' </summary>
    Private _palManager As IPalettenManager
    ''' <summary>
    ''' Withdrawal bookings collected while positions are added. They are posted under one job
    ''' inside Execute's transaction, and only when the list is not empty.
    ''' </summary>
    Private _lagerEntnahmen As List(Of belnetorLagerplatzBuchung)
    ''' <summary>
    ''' Bin stock read once per key of article helper and bin ID, so several pallet positions on the
    ''' same bin share one database read during the import.
    ''' </summary>
    Private _lagerBestaende As Dictionary(Of Tuple(Of ArtikelHelperOL, Integer), LagerPosition)
    ''' <summary>
    ''' Filled by AddPaletten and cleared again by ReplacePalette. Because of it, a pallet that this
    ''' import has already attached to a counting position is still found as a conflict when the
    ''' same shipping unit is scanned again in a later MDE position.
    ''' </summary>
    Private _verarbeitetePalettePositionen As Dictionary(Of String, IVBelegePositionenItem) ' key: PalettePosition.CollectionKey -> IVBelegePositionenItem
    ''' <summary>
    ''' Decisions taken in IgnorePaletteErfassung, one record per dialog answer. They are consumed
    ''' by reference equality on the MDE pallet reference.
    ''' </summary>
    Private _ignoreMdePaletten As List(Of MdeInventurIgnoreReplacePalette)
    ''' <summary>
    ''' Decisions taken in IgnoreSeriennummerErfassung, one record per conflicting counted serial
    ''' row.
    ''' </summary>
    Private _ignoreMdeSeriennummern As List(Of MdeInventurIgnoreReplaceSerienNr)

#End Region

#Region "public interface"
    Public ReadOnly Property Inventur As Inventur
        Get
            Return _inventur
        End Get
    End Property

    Public ReadOnly Property PalettenManagerInventur() As IPalettenManagerInventur
        Get
            Return _palManagerInventur
        End Get
    End Property
#End Region

#Region "private functions"

    ''' <summary>
    ''' One user decision for an MDE pallet reference whose shipping unit is already counted on a
    ''' counting position. IgnorePal True means the MDE quantity is dropped. False, with
    ''' ReplaceIvPos and ReplacePalPos set, means the old count is taken out of that position before
    ''' the MDE count is added. IgnoreDone and ReplaceDone make each decision take effect only once,
    ''' even though the filters that find it run again for every position.
    ''' </summary>
    Private Class MdeInventurIgnoreReplacePalette
        Public MdePosPal As MdePositionRefPal
        Public ReplaceIvPos As IVBelegePositionenItem
        Public ReplacePalPos As IPalettePosition
        Public IgnorePal As Boolean
        Public IgnoreDone As Boolean
        Public ReplaceDone As Boolean
    End Class

    ''' <summary>
    ''' Same as the pallet decision, for a serial number already counted on an unposted list.
    ''' ReplacePalPos stays Nothing when no pallet of the old position holds the serial. In that
    ''' case replacing only lowers the old position's count and clears its counted flag.
    ''' </summary>
    Private Class MdeInventurIgnoreReplaceSerienNr
        Public MdePosSn As MdePositionRefSn
        Public ReplaceIvPosSn As IVBelegePositionenSerienNrItem
        Public ReplacePalPos As IPalettePosition
        Public IgnoreSn As Boolean
        Public IgnoreDone As Boolean
        Public ReplaceDone As Boolean
    End Class

    ''' <summary>
    ''' Runs once per Execute, before any position is folded in. The order is: errors already
    ''' present, then warnings in automatic mode, then the licence, then whether the document was
    ''' already handled, then whether articles exist and bins are set, then duplicate article and
    ''' bin pairs within the document, then the same article and bin on another counting list. Any
    ''' failure makes Execute return before a transaction is opened.
    ''' </summary>
    Private Function Validate() As Boolean
        If Errors.NumberOfErrors > 0 Then Return False
        If AutoVerarbeiten And Errors.NumberOfWarnings > 0 Then Return False
        If Not Security.Lizenzpruefung(Man, MdeEnum.SECURITY_APPS.Inventur, Nothing, AutoVerarbeiten, Errors) Then
            Return False
        End If

        ' AddPosition adds to Istbestand rather than overwriting it, so importing a document a
        ' second time would count its quantities twice. A document flagged as edited or processed
        ' is therefore refused.
        If MdeBeleg.IstBearbeitet Or MdeBeleg.IstVerarbeitet Then
            Errors.AppendError(25020, My.Resources.ErrBelegBereitsVerarbeitet)
            Return False
        End If

        If Not CheckMdeBelegArtikelLagerPlaetze() Then
            Return False
        End If

        ' The findings go into a separate collection so that an interactive user can confirm them
        ' in a dialog. They are copied into Errors only when the import stops, either
        ' automatically or because the user declines.
        Dim messages As New ApplicationStateInfo
        If Not CheckMdeBelegArtikelLagerplatz(messages) Then
            If AutoVerarbeiten Then
                messages.CopyTo(Errors)
                Return False
            End If
            ' A Yes answer continues the import despite the findings, and any other answer ends it
            ' with the findings as errors.
            Select Case Message.DoMessageBox(250207030, messages.GetDescriptionSummary)
                Case MessageBoxResultEnum.Yes
                Case Else
                    messages.CopyTo(Errors)
                    Return False
            End Select
        End If
        ' A fresh collection, so that the second dialog lists only conflicts with other counting
        ' lists and not the duplicates already confirmed.
        messages = New ApplicationStateInfo
        If Not CheckMdeBelegArtikelZaehlliste(messages) Then
            If AutoVerarbeiten Then
                messages.CopyTo(Errors)
                Return False
            End If
            Select Case Message.DoMessageBox(250207030, messages.GetDescriptionSummary)
                Case MessageBoxResultEnum.Yes
                Case Else
                    messages.CopyTo(Errors)
                    Return False
            End Select
        End If

        Return True
    End Function

    Private Function ValidatePalettenArtikelInvetur() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns the counting positions that may already hold this shipping unit. These are the ones
    ''' the inventory pallet manager reports for the unit and year, plus the position this import
    ''' itself attached the pallet position to earlier. The two sources are merged by list ID and
    ''' position number, not by object identity, so one row appears only once even when the two
    ''' sources return different objects for it.
    ''' </summary>
    Private Function GetIvPositionenItemsWithPalette(mdePosPal As MdePositionRefPal) As List(Of IVBelegePositionenItem)
        Dim result As New List(Of IVBelegePositionenItem)
        'IV-Positionen mit Verdacht auf gleicher Palette
        result.AddRange(_palManagerInventur.GetInventurePositionenMitPalette(mdePosPal.Versandeinheit, mdePosPal.Belegjahr))

        'IV-Positionen die bereits mit Hilfe der MDE-Palette kreiert wurden, werden hier ebenfalls berücksichtigt ansonsten wäre es möglich nur ein einziges Mal eine MDE-Palette für eine Inventurposition anzugeben 
        If _verarbeitetePalettePositionen.ContainsKey(mdePosPal.PalettePosition.CollectionKey) Then
            Dim tmp = _verarbeitetePalettePositionen(mdePosPal.PalettePosition.CollectionKey)
            Dim found = result.FirstOrDefault(Function(x) x.Position = tmp.Position And x.ZaehllisteID = tmp.ZaehllisteID)
            If found Is Nothing Then
                result.Add(tmp)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Takes article number and variant from the MDE position two levels above the serial reference
    ''' and delegates to the query overload.
    ''' </summary>
    Private Function GetIvPositionenItemsWithSeriennummer(man As Mandant, mdePosSn As MdePositionRefSn) As List(Of IVBelegePositionenSerienNrItem)
        Return GetIvPositionenItemsWithSeriennummer(man, mdePosSn.Parent.Parent.Artikelnummer, mdePosSn.Parent.Parent.AuspraegungID, mdePosSn.Seriennummer)
    End Function

    ''' <summary>
    ''' Finds counted serial rows (Gezaehlt = 1) for this article, variant and serial on all
    ''' counting lists of the client that are not yet posted, including the target list itself. Each
    ''' hit is resolved through the position and serial caches, so the returned items are the same
    ''' objects that later replace steps change and Execute saves.
    ''' </summary>
    Private Function GetIvPositionenItemsWithSeriennummer(man As Mandant, artikelnummer As String, auspraegungId As Integer, seriennummer As String) As List(Of IVBelegePositionenSerienNrItem)
        Dim sql As New Text.StringBuilder
        sql.Append("SELECT tPosSn.ZaehllisteID, tPosSn.Position")
        ' READUNCOMMITTED is a SQL Server table hint that reads without taking shared locks and
        ' may return rows from transactions that have not committed.
        sql.Append(" FROM KHKIVBelegePositionenSerienNr tPosSn  WITH (READUNCOMMITTED)")
        sql.Append(" INNER JOIN KHKIVBelegePositionen tPos  WITH (READUNCOMMITTED)")
        sql.Append("   ON tPos.Mandant = tPosSn.Mandant AND tPos.ZaehllisteID = tPosSn.ZaehllisteID AND tPos.Position = tPosSn.Position")
        sql.Append(" INNER JOIN KHKIVBelege tBel  WITH (READUNCOMMITTED)")
        sql.Append("   ON tBel.Mandant = tPos.Mandant AND tBel.ZaehllisteID = tPos.ZaehllisteID ")
        sql.Append(" WHERE tPos.Mandant = @Mandant AND tPos.Artikelnummer = @Artikelnummer AND tPos.AuspraegungID = @AuspraegungID")
        sql.Append(" AND tPosSn.Seriennummer = @Seriennummer AND tPosSn.Gezaehlt = 1")
        sql.Append(" AND tBel.IstVerbucht = 0")
        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        cmd.AppendInParameter("Seriennummer", GetType(String), seriennummer)

        Dim result As New List(Of IVBelegePositionenSerienNrItem)
        Using reader = cmd.ExecuteReader()
            While reader.Read()
                Dim item As IVBelegePositionenSerienNrItem = Nothing
                ' Nothing comes back when the position row cannot be loaded or has no serial with
                ' that number; such rows are left out of the result.
                item = GetRelatedSnItemFromCache(reader.GetInt32("ZaehllisteID"), reader.GetInt32("Position"), seriennummer)
                If item IsNot Nothing Then result.Add(item)
            End While
        End Using
        Return result
    End Function

    Private Function IsLagerPlatzInInventur(platzId As Integer) As Boolean
        Return InventurHelper.IsLagerPlatzInInventur(Man, platzId)
    End Function

    ''' <summary>
    ''' Memoised bin stock. The first call for a helper and bin reads the stock through the library
    ''' helper. Later calls with the same key, for example further pallet positions of the same
    ''' article on the same bin, return the stored result without a new read.
    ''' </summary>
    Private Function GetLagerBestand(artikelHelper As ArtikelHelperOL, platzId As Integer) As LagerPosition
        Dim key As Tuple(Of ArtikelHelperOL, Integer) = Tuple.Create(artikelHelper, platzId)
        If _lagerBestaende.ContainsKey(key) Then
            Return _lagerBestaende(key)
        End If

        Dim lpBestand As LagerPosition = belnetor.OfficeLine.Integration.LagerHelper.GetLagerPosBestand(Man, artikelHelper, platzId)
        ' Bin stock is read once per article helper and bin ID and reused for the rest of the import.
        _lagerBestaende.Add(key, lpBestand)
        Return _lagerBestaende(key)
    End Function

    ''' <summary>
    ''' Builds withdrawal bookings for a pallet that is in stock but counted on a bin outside any
    ''' inventory. For each pallet position it takes bin stock at the MDE position's bin, intersects
    ''' it with the pallet position's quantity, and books that amount with type "EM" from the
    ''' pallet's own bin. Each booking is also registered with the general pallet manager, which
    ''' processes it in SaveEntnahmeBuchungen.
    ''' </summary>
    Private Function GetLagerBuchungen(mdePosPal As MdePositionRefPal) As List(Of belnetorLagerplatzBuchung)
        Dim result As New List(Of belnetorLagerplatzBuchung)
        Dim palette As IPalette = _palManager.GetPalette(mdePosPal.Versandeinheit, mdePosPal.Belegjahr)
        For Each palPos As IPalettePosition In palette.Positionen
            Dim arhelper As ArtikelHelperOL
            ' The MDE position's article helper is reused when the pallet position holds the same
            ' article and variant. Other articles on a mixed pallet get a helper of their own.
            If palPos.Artikelnummer = mdePosPal.Parent.Parent.Artikelnummer And palPos.AuspraegungID = mdePosPal.Parent.Parent.AuspraegungID Then
                arhelper = mdePosPal.Parent.Parent.ArtikelHelper
            Else
                arhelper = New ArtikelHelperOL(Man, palPos.Artikelnummer, palPos.AuspraegungID, Errors)
            End If
            Dim lpBestand = GetLagerBestand(arhelper, mdePosPal.Parent.Parent.LagerplatzID)
            ' The booking quantity is whatever the library's intersection returns for the bin
            ' stock and the pallet position. Its bin is then overwritten with the pallet's bin,
            ' which is the source of the withdrawal.
            Dim buchungsMenge As LagerPosition = belnetor.OfficeLine.Integration.Extensions.LagerPosition.GetIntersection(lpBestand, palPos.ToLagerPosition)
            buchungsMenge.PlatzHandle = palette.LagerplatzID
            ' A zero intersection means there is nothing to take out. No booking is created, and
            ' the pallet position is not handed to the pallet manager either.
            If buchungsMenge.MengeBasis = 0 Then
            Else
                Dim buchung = belnetor.OfficeLine.Integration.LagerHelper.CreateLagerPlatzBuchung(Man, arhelper, buchungsMenge, "EM", "Inventur-Entnahme (MDE-Beleg)", palette.LagerplatzID, 0)
                result.Add(buchung)
                _palManager.AddPalette(palPos, palPos.ToLagerPosition, Nothing, Nothing, buchung, 0)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Only shipping units the inventory manager reports as in stock can need a withdrawal. If the
    ''' MDE position's bin is itself in an inventory, nothing is queued, since that bin's stock is
    ''' settled by the inventory. Otherwise the pallet's stock is withdrawn from where it currently
    ''' lies.
    ''' </summary>
    Private Sub HandlePaletteLagerBestand(mdePosPal As MdePositionRefPal)
        Dim palette = _palManagerInventur.GetPalette(mdePosPal.Versandeinheit, mdePosPal.Belegjahr)
        If palette.IstInBestand Then
            If IsLagerPlatzInInventur(mdePosPal.Parent.Parent.LagerplatzID) Then
            Else
                _lagerEntnahmen.AddRange(GetLagerBuchungen(mdePosPal))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks once for every match of MDE shipping unit and year, pallet position StID and counting
    ''' position. No replaces, Yes ignores, and any other answer records an ignore and then throws,
    ''' which ends Execute with an error. In automatic mode the first match adds a warning and an
    ''' error and returns without asking, and ValidatePaletten then stops on that error.
    ''' </summary>
    Private Sub IgnorePaletteErfassung(mdePosPal As MdePositionRefPal)
        Try
            Dim palPositionen As List(Of IVBelegePositionenItem) = GetIvPositionenItemsWithPalette(mdePosPal)
            ' Per-call cache, so several conflicts on the same counting list read its header only
            ' once.
            Dim ivZaehllistenCache As New Dictionary(Of Integer, IVBelegeItem)

            For Each ivPosItem In palPositionen
                Dim ivPalettenCollection As PalettenCollectionBase = _palManagerInventur.GetPaletten(ivPosItem)
                Dim ivPalette = ivPalettenCollection.FirstOrDefault(Function(x) x.Versandeinheit = mdePosPal.Versandeinheit And x.Belegjahr = mdePosPal.Belegjahr)
                If ivPalette Is Nothing Then Continue For
                For Each palPos As IPalettePosition In ivPalette.Positionen
                    If palPos.StID <> mdePosPal.StID Then Continue For
                    Dim ivZaehlliste As IVBelegeItem = GetZaehllisteItem(ivPosItem.ZaehllisteID, ivZaehllistenCache)
                    If ivZaehlliste Is Nothing Then Continue For
                    Dim arhelper As ArtikelHelperOL = mdePosPal.Parent.Parent.ArtikelHelper
                    ' Both quantities are converted from base unit to stock unit with the MDE
                    ' article's factor and stock decimals, so the dialog shows them in the unit
                    ' the user works with.
                    Dim ivPaletteMenge As Decimal = ArtikelMengen.Transform(palPos.MengeBasis, arhelper.UmrechnungsfaktorLME, , arhelper.DezimalstellenLager)
                    Dim mdeMenge As Decimal = ArtikelMengen.Transform(mdePosPal.MengeBasis, arhelper.UmrechnungsfaktorLME, , arhelper.DezimalstellenLager)
                    ' The dialog text is a list of key:=value pairs separated by semicolons.
                    ' Semicolons inside the bin identifier are turned into commas so the
                    ' identifier cannot split a pair.
                    Dim mdeInfos As String = String.Format("ReplacePalettePos:={0};Zahlliste:={1};Menge:={2};Menge2:={3};Artikel:={4};Lagerplatz:={5}", mdePosPal.PalettePosition.CollectionKey, ivZaehlliste.Zaehlliste, ivPaletteMenge, mdeMenge, mdePosPal.Parent.Parent.Artikelnummer, Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(Man, mdePosPal.Parent.Parent.LagerplatzID).Replace(";", ","))

                    Dim messageResult As MessageBoxResultEnum
                    If AutoVerarbeiten Then
                        messageResult = MessageBoxResultEnum.Abort
                        Errors.AppendWarning(25020, "Manuelle Verarbeitung erforderlich!")
                        Errors.AppendError(25020, "Versandeinheit '{0}' bereits importiert.", mdePosPal.Palette.CollectionKey)
                        Return
                    End If

                    messageResult = Message.DoMessageBox(250209999, mdeInfos)
                    ' The record is added before the answer is examined, so even an abort leaves
                    ' an entry. Several conflicts for one MDE pallet produce several records, and
                    ' each of them is applied later.
                    Dim ignorePal As New MdeInventurIgnoreReplacePalette
                    ignorePal.MdePosPal = mdePosPal
                    _ignoreMdePaletten.Add(ignorePal)
                    If messageResult = MessageBoxResultEnum.No Then
                        'Handle Replace
                        ignorePal.ReplaceIvPos = ivPosItem
                        ignorePal.ReplacePalPos = palPos
                        ignorePal.IgnorePal = False
                    ElseIf messageResult = MessageBoxResultEnum.Yes Then
                        ignorePal.IgnorePal = True
                    Else
                        'Handle Abort
                        ignorePal.IgnorePal = True
                        Dim errmsg = String.Format("Abbruch durch Benutzer. Versandeinheit '{0}' wurde ignoriert", mdePosPal.Palette.CollectionKey)
                        Throw New OfficeLineException(25020, errmsg)
                    End If
                Next
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Works like IgnorePaletteErfassung, for one scanned serial. Each counted row of the serial on
    ''' an unposted list is one conflict. The method also tries to find the shipping unit of the old
    ''' position that holds the serial, so the dialog can name it and a replace can take the serial
    ''' off that pallet.
    ''' </summary>
    Private Sub IgnoreSeriennummerErfassung(mdePosSn As MdePositionRefSn)
        Try

            Dim ignoreSn As MdeInventurIgnoreReplaceSerienNr

            Dim ivPosList As List(Of IVBelegePositionenSerienNrItem) = GetIvPositionenItemsWithSeriennummer(Man, mdePosSn)
            Dim ivZaehllistenCache As New Dictionary(Of Integer, IVBelegeItem)

            For Each ivPosSnItem As IVBelegePositionenSerienNrItem In ivPosList
                Dim palPosMatchedWithIVPos As IPalettePosition = Nothing
                Dim palette As IPalette = Nothing

                Dim ivZaehlliste As IVBelegeItem = GetZaehllisteItem(ivPosSnItem.ZaehllisteID, ivZaehllistenCache)
                If ivZaehlliste Is Nothing Then Continue For

                Dim versandeinheitAktu As String = String.Empty
                Dim versandeinheitNeu As String = String.Empty
                Dim logging As String
                Dim messageResult As MessageBoxResultEnum
                Dim seriennummerGefunden As Boolean = True
                ' The parent position is looked up in the serial cache first, then in the position
                ' cache and finally in the database. The result is registered in the position
                ' cache, so a later replace edits the object that Execute saves.
                Dim ivPosParentItem As IVBelegePositionenItem = GetIvPosSnParentItem(ivPosSnItem)

                If ivPosParentItem IsNot Nothing AndAlso _palManagerInventur IsNot Nothing Then
                    'aktuelle ve anhand des artikels und der sn zu identifizieren
                    Dim ivPalettenCollection As PalettenCollectionBase = _palManagerInventur.GetPaletten(ivPosParentItem)
                    ' Each condition is tested with its own Any over the pallet's positions, so a
                    ' pallet matches when some position has the article, some position has the
                    ' variant and some position has the serial, not necessarily the same one. The
                    ' stricter search on the next lines requires all of them on one position and
                    ' can therefore still return Nothing.
                    palette = ivPalettenCollection.FirstOrDefault(Function(x) x.Positionen.Any AndAlso x.Positionen.Where(Function(p) p.Artikelnummer = mdePosSn.Parent.Parent.Artikelnummer).Any AndAlso x.Positionen.Where(Function(p) p.AuspraegungID = mdePosSn.Parent.Parent.AuspraegungID).Any AndAlso x.Positionen.Where(Function(p) p.Seriennummern.Any).Any AndAlso x.Positionen.Where(Function(p) p.Seriennummern.Where(Function(q) q.Seriennummer = mdePosSn.Seriennummer).Any).Any)
                    If palette IsNot Nothing Then
                        versandeinheitAktu = palette.Versandeinheit
                        palPosMatchedWithIVPos = palette.Positionen.FirstOrDefault(Function(x) x.Artikelnummer = mdePosSn.Parent.Parent.Artikelnummer AndAlso x.AuspraegungID = mdePosSn.Parent.Parent.AuspraegungID AndAlso x.Seriennummern.Any AndAlso x.Seriennummern.Where(Function(q) q.Seriennummer = mdePosSn.Seriennummer).Any)
                    End If
                End If

                ' Shown as the new shipping unit: the single unit of the MDE position when it has
                ' exactly one pallet, "<diverse>" for several, and empty when it has none.
                If mdePosSn.Parent.MdePosRefPaletten.Any Then
                    If mdePosSn.Parent.MdePosRefPaletten.Count = 1 Then
                        versandeinheitNeu = mdePosSn.Parent.MdePosRefPaletten.FirstOrDefault().PalettePosition.Versandeinheit
                    Else
                        versandeinheitNeu = "<diverse>"
                    End If
                End If

                ' Same semicolon-separated key:=value layout as the pallet dialog, with semicolons
                ' in the bin identifier turned into commas.
                logging = String.Format("ReplaceSeriennummer:={0};Zaehlliste:={1};Versandeinheit:={2};VersandeinheitNeu:={3};Artikel:={4};Lagerplatz:={5}", mdePosSn.Seriennummer, ivZaehlliste.Zaehlliste, versandeinheitAktu, versandeinheitNeu, mdePosSn.Parent.Parent.Artikelnummer, Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(Man, mdePosSn.Parent.Parent.LagerplatzID).Replace(";", ","))

                If AutoVerarbeiten Then
                    messageResult = MessageBoxResultEnum.Abort
                    Errors.AppendWarning(25020, "Manuelle Verarbeitung erforderlich!")
                    Errors.AppendError(25020, "Seriennummer '{0}' bereits importiert.", mdePosSn.Seriennummer)
                    Return
                End If

                ' Same answer mapping as for pallets: No replaces, Yes ignores, and anything else
                ' records an ignore and throws.
                messageResult = Message.DoMessageBox(250209998, logging)
                ignoreSn = New MdeInventurIgnoreReplaceSerienNr
                ignoreSn.MdePosSn = mdePosSn
                _ignoreMdeSeriennummern.Add(ignoreSn)
                If messageResult = MessageBoxResultEnum.No Then
                    'Handle Replace
                    ignoreSn.ReplaceIvPosSn = ivPosSnItem
                    ' Can be Nothing. ReplaceSeriennummer then skips removing the serial from a
                    ' pallet and only corrects the position.
                    ignoreSn.ReplacePalPos = palPosMatchedWithIVPos
                    ignoreSn.IgnoreSn = False
                ElseIf messageResult = MessageBoxResultEnum.Yes Then
                    ignoreSn.IgnoreSn = True
                Else
                    'Handle Abort
                    ignoreSn.IgnoreSn = True
                    Dim errmsg = String.Format("Abbruch durch Benutzer. Seriennummer '{0}' wurde ignoriert", mdePosSn.Seriennummer)
                    Throw New OfficeLineException(25020, errmsg)
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Loads a counting list header by client and ID and memoises it in the dictionary supplied by
    ''' the caller. A missing header is not stored, so repeated misses query again; callers skip
    ''' conflicts whose header returns Nothing.
    ''' </summary>
    Private Function GetZaehllisteItem(zaehllisteId As Integer, ivZaehllisten As Dictionary(Of Integer, IVBelegeItem)) As IVBelegeItem
        If ivZaehllisten.ContainsKey(zaehllisteId) Then
            Return ivZaehllisten(zaehllisteId)
        End If

        Dim zaehllisteParams As New QueryParameterList
        zaehllisteParams.AddClauseParameter("Mandant", Man.Id)
        zaehllisteParams.AddClauseParameter("ZaehllisteID", zaehllisteId)
        Dim ivBeleg As IVBelegeItem = Man.MainDevice.Entities.IVBelege.GetItem(zaehllisteParams)
        If ivBeleg Is Nothing Then Return Nothing
        ivZaehllisten.Add(zaehllisteId, ivBeleg)
        Return ivBeleg
    End Function

    ''' <summary>
    ''' Runs the pallet conflict dialogs for article positions only. In automatic mode
    ''' IgnorePaletteErfassung records an error instead of asking, so the loop checks Errors after
    ''' each pallet and reports failure at the first conflict. Without an inventory pallet manager
    ''' there is nothing to compare against, and the method passes.
    ''' </summary>
    Private Function ValidatePaletten(mdePosRef As MdePositionReferenz) As Boolean
        If _palManagerInventur Is Nothing Then Return True
        If mdePosRef.MdePosRefPaletten.Count = 0 Then Return True

        'palettenerfassung ignorieren
        If (mdePosRef.Parent.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel) Then
            For Each mdePosPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                IgnorePaletteErfassung(mdePosPal)
                If AutoVerarbeiten Then
                    If Errors.NumberOfErrors > 0 Then Return False
                End If
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Counterpart for serials. The conflicts come from a database query rather than from the
    ''' pallet manager, so the method does not need the manager to be present. It stops at the first
    ''' error in automatic mode.
    ''' </summary>
    Private Function ValidateSeriennummern(mdePosRef As MdePositionReferenz) As Boolean
        If mdePosRef.MdePosRefSeriennummern.Count = 0 Then Return True
        If mdePosRef.Parent.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then Return True

        'seriennummernerfassung ignorieren
        For Each mdePosSn As MdePositionRefSn In mdePosRef.MdePosRefSeriennummern
            IgnoreSeriennummerErfassung(mdePosSn)
            If AutoVerarbeiten Then
                If Errors.NumberOfErrors > 0 Then Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Must run after the conflict decisions have been applied. For each MDE pallet it sets the
    ''' pallet position's quantity from the reference's stock position and collis, moves the pallet
    ''' to the MDE position's bin, and queues withdrawals where needed. It then attaches the pallet
    ''' to the counting position's pallet collection and records the attachment. Dictionary.Add
    ''' throws if the same pallet position key is recorded twice in one import, and that exception
    ''' ends Execute with an error.
    ''' </summary>
    Private Function AddPaletten(mdePosRef As MdePositionReferenz) As Boolean
        If _palManagerInventur Is Nothing Then Return True
        Dim ivPos As IVBelegePositionenItem
        For Each mdePosPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
            mdePosPal.PalettePosition.SetMenge(mdePosRef.ToLagerPos, mdePosPal.MdePosRefPalCollis.ToColliCollection)
            mdePosPal.Palette.LagerplatzID = mdePosRef.Parent.LagerplatzID

            HandlePaletteLagerBestand(mdePosPal)
            ' Creates the counting position in the database when it does not exist yet, so the
            ' pallet always has a position to hang on.
            ivPos = GetIvBelPosItem(mdePosRef.Parent)
            Dim coll As PalettenCollectionBase = _palManagerInventur.GetPaletten(ivPos)
            coll.Add(mdePosPal.Palette)
            _verarbeitetePalettePositionen.Add(mdePosPal.PalettePosition.CollectionKey, ivPos)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Processes one MDE position in four steps that must keep this order. First the conflict
    ''' dialogs run for article positions. Then replace decisions take the old counts out of
    ''' existing positions. Then ignored pallets and serials are subtracted from the MDE quantities.
    ''' Finally the counts are added. Positions of any type other than article or pallet are
    ''' skipped.
    ''' </summary>
    Private Sub AddPosition(mdePos As MdeBelegPosition)
        If (mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel) _
        And (mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette) Then Return

        ' A failed validation returns without importing this position. The error remains in
        ' Errors, and Execute then does not commit.
        If (mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel) Then
            'erst validieren
            For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
                If mdePosRef.MdePosRefPaletten.Count > 0 Then
                    If Not ValidatePaletten(mdePosRef) Then
                        Return
                    End If
                End If
                If mdePosRef.MdePosRefSeriennummern.Count > 0 Then
                    If Not ValidateSeriennummern(mdePosRef) Then
                        Return
                    End If
                End If
            Next
        End If

        If (mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel) Then
            For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
                If mdePosRef.MdePosRefPaletten.Count > 0 Then
                    'Paletten mit Bearbeitunshinweis anfangen zu behandeln 

                    If _ignoreMdePaletten.Any Then
                        For Each mdePosPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                            ' Only decisions made for exactly this pallet reference apply, matched
                            ' by object identity. ReplaceDone is tested again here because the
                            ' filter runs for every pallet and every position, and an old count
                            ' must be taken out only once.
                            For Each ignorePal In _ignoreMdePaletten.Where(Function(p) p.ReplaceIvPos IsNot Nothing AndAlso Not p.ReplaceDone AndAlso Object.ReferenceEquals(p.MdePosPal, mdePosPal))
                                If ignorePal.ReplaceIvPos IsNot Nothing Then ReplacePalette(ignorePal)
                            Next
                        Next
                    End If
                End If

                If mdePosRef.MdePosRefSeriennummern.Count > 0 Then
                    'Seriennummern mit Bearbeitungshinweis anfangen zu behandeln 

                    If _ignoreMdeSeriennummern.Any Then
                        For Each mdePosSn As MdePositionRefSn In mdePosRef.MdePosRefSeriennummern
                            For Each ignoreSn In _ignoreMdeSeriennummern.Where(Function(p) p.ReplaceIvPosSn IsNot Nothing AndAlso Not p.ReplaceDone AndAlso Object.ReferenceEquals(p.MdePosSn, mdePosSn))
                                If ignoreSn.ReplaceIvPosSn IsNot Nothing Then ReplaceSeriennummer(ignoreSn)
                            Next
                        Next
                    End If
                End If
            Next
        End If

        ' Ignored quantities are removed only after the replacements have run and before anything
        ' is added, so an ignored pallet or serial never reaches Istbestand.
        SubstractIgnorePositionen(mdePos)

        For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
            ' Pallet-only positions change no counts. Their shipping unit is added to the
            ' list-wide pallet collection, which GetPaletten returns for Nothing, unless a pallet
            ' with the same key is already there. It gets the bin of its MDE position.
            If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette Then
                If (_palManagerInventur Is Nothing) Then
                    Continue For
                End If
                For Each mdePosPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                    Dim ivPalettenCollection = _palManagerInventur.GetPaletten(Nothing)
                    If Not ivPalettenCollection.Contains(mdePosPal.Palette.CollectionKey) Then
                        mdePosPal.Palette.LagerplatzID = mdePosPal.Parent.Parent.LagerplatzID
                        ivPalettenCollection.Add(mdePosPal.Palette)
                    End If
                Next
            End If

            If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                ' Only references brought to zero by an applied ignore are skipped here. A
                ' reference that had zero from the start is still imported, which creates its
                ' counting position and adds nothing to Istbestand.
                If mdePosRef.MengeBasis = 0 AndAlso (_ignoreMdePaletten.Any(Function(p) p.IgnorePal AndAlso p.IgnoreDone AndAlso Object.ReferenceEquals(p.MdePosPal.Parent, mdePosRef)) OrElse _ignoreMdeSeriennummern.Any(Function(p) p.IgnoreSn AndAlso p.IgnoreDone AndAlso Object.ReferenceEquals(p.MdePosSn.Parent, mdePosRef))) Then
                    'Positionen mit Menge=0 und Paletten oder Seriennummern mit Bearbeitungshinteweis ignorieren und ohne Errormeldungen ignorieren und nicht importieren
                    Debug.Print(String.Format("MDE-Pos.{0}: {1}", mdePos.PosIndex, "Menge=0 nicht importiert, da VE und/oder SN ignoriert"))
                    Continue For
                End If

                If mdePosRef.MdePosRefPaletten.Count > 0 Then
                    ' Paletten handelshandhabung
                    If Not AddPaletten(mdePosRef) Then
                        Return
                    End If
                End If

                AddPosition(mdePosRef)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds one MDE reference to its counting position. The quantity is converted from base to
    ''' stock unit and added to Istbestand. Batch counts are added to an existing batch row with the
    ''' same trimmed, case-insensitive name, or a new row is created. Each serial is marked as
    ''' counted. Before that, the method checks that the serial is not counted anywhere else in the
    ''' client and throws if it is.
    ''' </summary>
    Private Sub AddPosition(mdePosRef As MdePositionReferenz)
        Dim ivBelPos As IVBelegePositionenItem
        ivBelPos = GetIvBelPosItem(mdePosRef.Parent)

        Dim arhelper As ArtikelHelperOL = mdePosRef.Parent.ArtikelHelper
        Dim bestandsmenge As Decimal = ArtikelMengen.Transform(mdePosRef.MengeBasis, arhelper.UmrechnungsfaktorLME, , arhelper.DezimalstellenLager)
        ivBelPos.Istbestand += bestandsmenge
        ivBelPos.EditFlag = True

        If ivBelPos.Chargenpflichtig Then
            For Each mdePosCh As MdePositionRefCh In mdePosRef.MdePosRefChargen
                Dim ivPosCharge As IVBelegePositionenChargenItem = GetIvPosCharge(ivBelPos, mdePosCh.Charge)
                If ivPosCharge Is Nothing Then
                    'neue Charge hinzufügen
                    ivPosCharge = ivBelPos.RelatedIVBelegePositionenChargen.AddNew
                    ivPosCharge.ZaehllisteID = _ivBeleg.ZaehllisteID
                    ivPosCharge.Mandant = Man.Id
                    ivPosCharge.IVBestandsID = 0
                    ivPosCharge.BestandsID = 0
                    ivPosCharge.Charge = mdePosCh.Charge
                    ivPosCharge.Gezaehlt = mdePosCh.Menge
                Else
                    'bestehende Charge updaten
                    ivPosCharge.Gezaehlt += mdePosCh.Menge
                End If
            Next
        End If
        If ivBelPos.Seriennrpflichtig Then
            For Each mdePosSn As MdePositionRefSn In mdePosRef.MdePosRefSeriennummern
                'Prüfen ob SerienNr bereits erfasst wurde mit anderer positionszuordung
                Dim sernNrAlreadyExists As Boolean = False
                Dim errTxt As New text.StringBuilder
                ' A variant that is not set is passed as 0 to the query.
                Using reader As IGenericReader = GetSerienNrErfasstReader(ivBelPos.Artikelnummer, ivBelPos.AuspraegungID.GetValueOrDefault, mdePosSn.Seriennummer)
                    While reader.Read
                        Dim serienNrAlreadyReplaced As Boolean = False
                        If _ignoreMdeSeriennummern.Any Then
                            ' Rows chosen for replacement in this import are still marked as
                            ' counted in the database, because nothing is saved until Execute's
                            ' transaction. They must be skipped here, or every replace would end
                            ' in this error.
                            If _ignoreMdeSeriennummern.Any(Function(p) p.ReplaceIvPosSn IsNot Nothing AndAlso p.ReplaceIvPosSn.ZaehllisteID = reader.GetInt32("ZaehllisteID") AndAlso p.ReplaceIvPosSn.Position = reader.GetInt32("Position")) Then
                                serienNrAlreadyReplaced = True
                            End If
                        End If
                        If Not serienNrAlreadyReplaced Then
                            sernNrAlreadyExists = True
                            If errTxt.Length > 0 Then errTxt.Append(", ")
                            errTxt.AppendFormat("'{0}' (ID {1}, Pos. {2})", reader.GetString("Zaehlliste"), reader.GetInt32("ZaehllisteID"), reader.GetInt32("Position"))
                        End If
                    End While
                End Using
                If sernNrAlreadyExists Then
                    ' The exception names the MDE position index, the serial and every conflicting
                    ' list with its ID and position. It propagates out of Execute's loop, so the
                    ' whole document is rejected.
                    Throw New OfficeLineException(String.Format(My.Resources.errInventurSerienNrVorhanden, mdePosRef.Parent.PosIndex, mdePosSn.Seriennummer, errTxt.ToString))
                End If

                Dim ivPosSn As IVBelegePositionenSerienNrItem = GetIvPosSerienNr(ivBelPos, mdePosSn.Seriennummer)
                If ivPosSn IsNot Nothing Then
                    ivPosSn.Gezaehlt = 1
                Else
                    ' New serial rows are not saved until Execute, so a row created earlier in
                    ' this run under the same key is found through the cache instead of being
                    ' created twice.
                    Dim key As String = GetKeyForIvPosSnItem(_ivBeleg.ZaehllisteID, ivBelPos.ArtikelnummerValue, ivBelPos.AuspraegungIDValue, ivBelPos.PlatzID, mdePosSn.Seriennummer)
                    If _ivBelPositionenSerienNrCache.ContainsKey(key) Then
                        ivPosSn = _ivBelPositionenSerienNrCache(key)
                    Else
                        ivPosSn = ivBelPos.RelatedIVBelegePositionenSerienNr.AddNew
                        ivPosSn.ZaehllisteID = _ivBeleg.ZaehllisteID
                        ivPosSn.Seriennummer = mdePosSn.Seriennummer
                        ivPosSn.Mandant = Man.Id
                        ivPosSn.IVBestandsID = 0
                        ivPosSn.BestandsID = 0
                    End If
                    ' Registers the row in the serial cache, or returns the instance already
                    ' cached under its key, so later extract steps and Execute work on the same
                    ' object.
                    ivPosSn = GetIvPosSnItemFromCache(ivPosSn)
                    ivPosSn.Gezaehlt = 1
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies the ignore decisions to the MDE quantities. Both loops run backwards because they
    ''' remove items from the collection they walk. For an ignored pallet the reference must have
    ''' exactly one pallet. The whole reference quantity then comes off the MDE position: a position
    ''' of 10 with a reference of 4 drops to 6, and the reference to 0. Its batches, serials and
    ''' pallet are also cleared. With several pallets it is unclear which part belongs to the
    ''' ignored one, so the method throws.
    ''' </summary>
    Private Sub SubstractIgnorePositionen(mdePos As MdeBelegPosition)
        If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then Return

        For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
            If mdePosRef.MdePosRefPaletten.Count > 0 AndAlso _ignoreMdePaletten.Any Then
                'Palette or Seriennummer
                For i = mdePosRef.MdePosRefPaletten.Count - 1 To 0 Step -1
                    Dim mdePosPal = mdePosRef.MdePosRefPaletten(i)
                    If mdePosPal Is Nothing Then Continue For
                    Dim ignorePal As MdeInventurIgnoreReplacePalette = _ignoreMdePaletten.FirstOrDefault(Function(p) p.IgnorePal AndAlso Not p.IgnoreDone AndAlso Object.ReferenceEquals(p.MdePosPal, mdePosPal))
                    If ignorePal IsNot Nothing Then
                        'Palette anfangen zu ignorieren
                        If mdePosRef.MdePosRefPaletten.Count = 1 Then
                            'bei einer Versandeinheit
                            mdePos.MengeBasis -= mdePosRef.MengeBasis
                            mdePos.Menge = mdePos.ConvertBasisMenge(mdePos.MengeBasis, mdePos.MengeArt)
                            mdePosRef.MengeBasis = 0
                            mdePosRef.Menge = 0
                            If mdePosRef.MdePosRefChargen.Any Then mdePosRef.MdePosRefChargen.Clear()
                            If mdePosRef.MdePosRefSeriennummern.Any Then mdePosRef.MdePosRefSeriennummern.Clear()
                            mdePosRef.MdePosRefPaletten.Remove(mdePosPal)
                            ignorePal.IgnoreDone = True
                        Else
                            'bei mehreren Versandeinheiten
                            'Fehlermeldung
                            Dim errMsg = String.Format("MDE-Pos.{0}: {1}", mdePos.PosIndex, "Das Ignorieren von Versandeinheiten ist fehlgeschlagen. Es ist nur eine VE je MDE-Positionsreferenz zulässig.")
                            Throw New OfficeLineException(25020, errMsg)
                        End If
                    End If
                Next
            End If

            ' Each ignored serial counts as one base unit. A reference of 3 serials with one batch
            ' of 3 drops to 2 serials, quantity 2 and batch 2. With several batches or several
            ' pallets the piece cannot be assigned, so the method throws. A single pallet is
            ' dropped once the reference reaches 0.
            If mdePosRef.MdePosRefSeriennummern.Count > 0 AndAlso _ignoreMdeSeriennummern.Any Then
                'Seriennummer ignorieren
                For i = mdePosRef.MdePosRefSeriennummern.Count - 1 To 0 Step -1
                    Dim mdePosSn = mdePosRef.MdePosRefSeriennummern(i)
                    If mdePosSn Is Nothing Then Continue For
                    Dim ignoreSn As MdeInventurIgnoreReplaceSerienNr = _ignoreMdeSeriennummern.FirstOrDefault(Function(p) p.IgnoreSn AndAlso Not p.IgnoreDone AndAlso Object.ReferenceEquals(p.MdePosSn, mdePosSn))
                    If ignoreSn IsNot Nothing Then
                        mdePos.MengeBasis -= 1
                        mdePos.Menge = mdePos.ConvertBasisMenge(mdePos.MengeBasis, mdePos.MengeArt)
                        mdePosRef.MengeBasis -= 1
                        ' The reference quantity is converted with the parent position's
                        ' conversion and unit type, the same ones used for the position total
                        ' above.
                        mdePosRef.Menge = mdePos.ConvertBasisMenge(mdePosRef.MengeBasis, mdePos.MengeArt)
                        If mdePosRef.MdePosRefChargen.Any Then
                            If mdePosRef.MdePosRefChargen.Count = 1 Then
                                Dim charge As MdePositionRefCh = mdePosRef.MdePosRefChargen.First
                                charge.Menge -= 1
                            Else
                                'Fehlermeldung
                                Dim errMsg = String.Format("MDE-Pos.{0}: {1}", mdePos.PosIndex, "Das Ignorieren von Seriennummern ist fehlgeschlagen. Die Zuordnung der Chargen zu den Seriennummern der MDE-Positionsreferenz ist nicht eindeutig.")
                                Throw New OfficeLineException(25020, errMsg)
                            End If
                        End If
                        mdePosRef.MdePosRefSeriennummern.Remove(mdePosSn)

                        If mdePosRef.MdePosRefPaletten.Any Then
                            If mdePosRef.MdePosRefPaletten.Count = 1 Then
                                If mdePosRef.MengeBasis = 0 Then
                                    mdePosRef.MdePosRefPaletten.Clear()
                                End If
                            Else
                                Dim errMsg = String.Format("MDE-Pos.{0}: {1}", mdePos.PosIndex, "Das Ignorieren von Seriennummern ist fehlgeschlagen. Die Zuordnung der Versandeinheiten zu den Seriennummern der MDE-Positionsreferenz ist nicht eindeutig.")
                                Throw New OfficeLineException(25020, errMsg)
                            End If
                        End If
                        ignoreSn.IgnoreDone = True
                    End If
                Next
            End If

        Next
    End Sub

    ''' <summary>
    ''' Takes the old count out of the counting position chosen in the dialog. It subtracts the
    ''' pallet position's quantity, batches and serials, removes the shipping unit from that
    ''' position's pallets, and forgets its processed key, so AddPaletten can attach the MDE pallet
    ''' anew. A failure is logged with the shipping unit key and rethrown.
    ''' </summary>
    Private Sub ReplacePalette(ignorePal As MdeInventurIgnoreReplacePalette)
        Try
            If ignorePal.ReplaceDone Then Return
            If ignorePal.ReplaceIvPos Is Nothing Then Return

            Dim ivPalItems As PalettenCollectionBase = _palManagerInventur.GetPaletten(ignorePal.ReplaceIvPos)
            Dim newArtHelper As ArtikelHelperOL = ignorePal.MdePosPal.Parent.Parent.ArtikelHelper
            ' Matching is by the StID of the old pallet position, and quantities are converted
            ' with the MDE article's helper.
            ExtractPalette(ignorePal.ReplaceIvPos, ignorePal.ReplacePalPos.ParentPalette, ignorePal.ReplacePalPos.StID, newArtHelper)
            If ivPalItems.Contains(ignorePal.ReplacePalPos.ParentPalette.CollectionKey) Then
                ivPalItems.Remove(ignorePal.ReplacePalPos.ParentPalette.CollectionKey)
            End If

            If _verarbeitetePalettePositionen.ContainsKey(ignorePal.ReplacePalPos.CollectionKey) Then
                _verarbeitetePalettePositionen.Remove(ignorePal.ReplacePalPos.CollectionKey)
            End If

            ignorePal.ReplaceDone = True
        Catch ex As Exception
            Errors.AppendError(25020, "Fehler beim Ersetzen der Versandeinheit {0}. Grund:{1}", ignorePal.MdePosPal.Palette.CollectionKey, ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reverses an old serial count. When the old shipping unit is known, the serial comes off that
    ''' pallet position first. Then the parent position loses one unit and the serial's counted flag
    ''' is cleared. ReplaceDone prevents a second reversal of the same decision.
    ''' </summary>
    Private Sub ReplaceSeriennummer(ignoreSn As MdeInventurIgnoreReplaceSerienNr)
        Try
            If ignoreSn.ReplaceDone Then Return
            If ignoreSn.ReplaceIvPosSn Is Nothing Then Return

            If ignoreSn.ReplacePalPos IsNot Nothing Then
                'palette
                Debug.Print("Seriennummer aus IV-Palette entfernen")
                ExtractSeriennummerFromIvPalette(ignoreSn.ReplaceIvPosSn, ignoreSn.ReplacePalPos)
            End If

            ExtractSeriennummer(ignoreSn.ReplaceIvPosSn)
            ignoreSn.ReplaceDone = True
        Catch ex As Exception
            Errors.AppendError(25020, "Fehler beim Ersetzen der Seriennummer {0}. Grund:{1}", ignoreSn.MdePosSn.Seriennummer, ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The position is swapped for its cached instance, so the subtraction lands on the object that
    ''' Execute saves. Then the shipping unit is looked up by key in that position's pallet
    ''' collection; if it is not there, nothing changes. For each pallet position with the given
    ''' StID, the converted quantity comes off Istbestand, and matching batch and serial counts are
    ''' reduced as well.
    ''' </summary>
    Private Sub ExtractPalette(ivPosItem As IVBelegePositionenItem, palette As IPalette, stId As Integer, artHelper As ArtikelHelperOL)
        ivPosItem = GetIvPosItemFromCache(ivPosItem)
        Dim ivPalettenCollection = _palManagerInventur.GetPaletten(ivPosItem)
        Dim ivPalette = ivPalettenCollection(palette.CollectionKey)
        If ivPalette Is Nothing Then Return

        Try
            For Each palPos In ivPalette.Positionen
                If palPos.StID <> stId Then Continue For
                Dim ivPaletteMenge As Decimal = ArtikelMengen.Transform(palPos.MengeBasis, artHelper.UmrechnungsfaktorLME, , artHelper.DezimalstellenLager)
                ivPosItem.Istbestand -= ivPaletteMenge
                If ivPosItem.Chargenpflichtig Then
                    ExtractChargen(palPos.Chargen, ivPosItem.RelatedIVBelegePositionenChargen)
                End If
                If ivPosItem.Seriennrpflichtig Then
                    ExtractSerienNr(palPos.Seriennummern, ivPosItem.RelatedIVBelegePositionenSerienNr)
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Removes one serial from a pallet position. Starting from its stock position, the method
    ''' lowers the base quantity by 1, recomputes the stock-unit quantity, drops the serial entry
    ''' and lowers a single batch by 1. It then clears the pallet position's serials and batches and
    ''' sets them again from the adjusted values, so a pallet of 5 pieces with serials A to E ends
    ''' with 4 pieces and A, B, D, E.
    ''' </summary>
    Private Sub ExtractSeriennummerFromIvPalette(ivPosSnItem As IVBelegePositionenSerienNrItem, ivPalettePos As IPalettePosition)
        Dim serienNr As SeriennummernEintrag
        ' Checked outside the Try, because the Catch message reads the shipping unit from this
        ' argument.
        If ivPalettePos Is Nothing Then Throw New ArgumentNullException("ivPalettePos")
        Try
            ' Verified before anything changes, so a serial missing from the pallet leaves the
            ' pallet position untouched.
            serienNr = ivPalettePos.Seriennummern.FirstOrDefault(Function(p) String.Equals(p.Seriennummer, ivPosSnItem.Seriennummer, StringComparison.InvariantCultureIgnoreCase))
            If serienNr Is Nothing Then
                Throw New OfficeLineException(25020, String.Format("Seriennummer '{0}' nicht vorhanden.", ivPosSnItem.Seriennummer))
            End If

            Dim artHelper As ArtikelHelperOL = New ArtikelHelperOL(Man, ivPalettePos.Artikelnummer, ivPalettePos.AuspraegungID, Errors)
            Dim palBestand As LagerPosition = ivPalettePos.ToLagerPosition
            palBestand.MengeBasis -= 1
            palBestand.Menge = ArtikelMengen.Transform(palBestand.MengeBasis, artHelper.UmrechnungsfaktorLME, , artHelper.DezimalstellenLager)

            If palBestand.SeriennummernEintraege IsNot Nothing Then
                Dim serNrEintrag = palBestand.SeriennummernEintraege.FirstOrDefault(Function(p) String.Equals(p.Seriennummer, ivPosSnItem.Seriennummer, StringComparison.InvariantCultureIgnoreCase))
                If serNrEintrag IsNot Nothing Then
                    palBestand.SeriennummernEintraege.Remove(serNrEintrag)
                End If
            End If

            If palBestand.ChargenCollection IsNot Nothing Then
                If palBestand.ChargenCollection.Count = 1 Then
                    Dim charge = palBestand.ChargenCollection.First
                    charge.Menge -= 1
                ElseIf palBestand.ChargenCollection.Count > 1 Then
                    ' With several batches it is unknown which one held the serial, so the method
                    ' throws before the pallet position is reset.
                    Throw New OfficeLineException("Die Zuordnung der Chargen zu den Seriennummern ist nicht eindeutig.")
                End If
            End If

            'palette reset
            ivPalettePos.Seriennummern.Clear()
            ivPalettePos.Chargen.Clear()
            ivPalettePos.SetMenge(palBestand, Nothing)
        Catch ex As Exception
            Errors.AppendError(25020, String.Format("Entfernen der Seriennummer '{0}' aus Versandeinheit '{1}' fehlgeschlagen. {2}", ivPosSnItem.Seriennummer, ivPalettePos.Versandeinheit, ex.Message))
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Both items are replaced by their cached instances before being changed, so Execute saves
    ''' these changes. The counted flag is cleared only on positions that require serials.
    ''' </summary>
    Private Sub ExtractSeriennummer(ivPosSnItem As IVBelegePositionenSerienNrItem)
        ivPosSnItem = GetIvPosSnItemFromCache(ivPosSnItem)
        Dim ivBelPos As IVBelegePositionenItem = GetIvPosSnParentItem(ivPosSnItem)
        ivBelPos = GetIvPosItemFromCache(ivBelPos)

        Try
            ivBelPos.Istbestand -= 1
            If ivBelPos.Seriennrpflichtig Then
                ivPosSnItem.Gezaehlt = 0
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' For each batch row of the position, walking backwards, the first pallet batch with the same
    ''' case-insensitive name is subtracted. A row of 5 minus 3 gives 2. A row of 5 minus 7 gives
    ''' -2, and then the method throws after the row has already been lowered; that change is not
    ''' committed, because the exception ends Execute with an error.
    ''' </summary>
    Private Sub ExtractChargen(chargen As ChargenCollection, ivChargen As IVBelegePositionenChargenSet)
        For chargenPos = ivChargen.Count - 1 To 0 Step -1
            Dim ivPosCharge = ivChargen(chargenPos)
            For Each extractedChargenItem As belnetor.OfficeLine.Integration.Charge In chargen
                If String.Equals(extractedChargenItem.Charge, ivPosCharge.Charge, StringComparison.InvariantCultureIgnoreCase) Then
                    ivPosCharge.Gezaehlt -= extractedChargenItem.Menge
                    If ivPosCharge.Gezaehlt < 0 Then
                        Throw New OfficeLineException(String.Format("unzureichende Chargenmenge in Charge {0}", extractedChargenItem.Charge))
                    End If
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Every serial on the pallet must exist on the position. Matching rows get the counted flag
    ''' cleared through the cached instance, and an unknown serial throws and ends the replace.
    ''' </summary>
    Private Sub ExtractSerienNr(serienNr As SeriennummernEintragCollection, ivSerien As IVBelegePositionenSerienNrSet)
        Dim serienFound As Boolean
        For Each extractedSerienNrItem As SeriennummernEintrag In serienNr
            serienFound = False
            For serienPos = ivSerien.Count - 1 To 0 Step -1
                If String.Equals(ivSerien(serienPos).Seriennummer, extractedSerienNrItem.Seriennummer, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim ivPosSerienNr As IVBelegePositionenSerienNrItem = ivSerien(serienPos)
                    ivPosSerienNr = GetIvPosSnItemFromCache(ivPosSerienNr)
                    ivPosSerienNr.Gezaehlt = 0
                    serienFound = True
                    Exit For
                End If
            Next

            If Not serienFound Then
                Throw New OfficeLineException(String.Format("unerwartete SerienNr: {0}", extractedSerienNrItem.Seriennummer))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Description written with the correction record when a counting position is created for an
    ''' MDE position.
    ''' </summary>
    Private Function GetKorrekturText(mdePos As MdeBelegPosition) As String
        Return String.Format("MdeBeleg: {0} MachineId: {1} MdePosId: {2}", mdePos.MdeBelID, mdePos.MachineID, mdePos.MdeBelPosId)
    End Function

    ''' <summary>
    ''' Batch names are compared trimmed and case-insensitively, so " ch1" and "CH1" address the
    ''' same row.
    ''' </summary>
    Private Function GetIvPosCharge(ivPosItem As IVBelegePositionenItem, charge As String) As IVBelegePositionenChargenItem
        For Each ivChargItem As IVBelegePositionenChargenItem In ivPosItem.RelatedIVBelegePositionenChargen
            If String.Equals(ivChargItem.Charge.Trim, charge.Trim, StringComparison.InvariantCultureIgnoreCase) Then Return ivChargItem
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the cached instance rather than the collection's own object, so the counted flag set
    ''' by the caller reaches the object that Execute saves.
    ''' </summary>
    Private Function GetIvPosSerienNr(ivPosItem As IVBelegePositionenItem, serienNr As String) As IVBelegePositionenSerienNrItem
        For Each ivPosSnItem As IVBelegePositionenSerienNrItem In ivPosItem.RelatedIVBelegePositionenSerienNr
            If String.Equals(ivPosSnItem.Seriennummer.Trim, serienNr.Trim, StringComparison.InvariantCultureIgnoreCase) Then
                ivPosSnItem = GetIvPosSnItemFromCache(ivPosSnItem)
                Return ivPosSnItem
            End If
        Next
        Return Nothing
    End Function

    Private Function GetKeyForIvPosItem(item As IVBelegePositionenItem) As String
        Return GetKeyForIvPosItem(item.ZaehllisteID, item.Artikelnummer, item.AuspraegungIDValue, item.PlatzID)
    End Function

    ''' <summary>
    ''' Upper-casing the article number makes keys for "ab-1" and "AB-1" the same, for example
    ''' "12:AB-1:0:7".
    ''' </summary>
    Private Function GetKeyForIvPosItem(zaehllisteId As Integer, artikelnummer As String, auspraegungId As Integer, platzId As Integer) As String
        Return String.Format("{0}:{1}:{2}:{3}", zaehllisteId, artikelnummer.ToUpperInvariant(), auspraegungId, platzId)
    End Function

    ''' <summary>
    ''' The first object registered under a key wins. A later object for the same row is replaced by
    ''' the cached one, and callers must continue with the returned instance.
    ''' </summary>
    Private Function GetIvPosItemFromCache(item As IVBelegePositionenItem) As IVBelegePositionenItem
        Dim key As String = GetKeyForIvPosItem(item)
        If _ivBelPositionenCache.ContainsKey(key) Then
            Return _ivBelPositionenCache(key)
        End If
        _ivBelPositionenCache.Add(key, item)
        Return _ivBelPositionenCache(key)
    End Function

    ''' <summary>
    ''' Makes sure the counting position exists. A missing row is created and saved by
    ''' ArtikelHinzufuegen immediately. That happens during the position loop, before Execute opens
    ''' its transaction, so a later rollback does not remove such rows.
    ''' </summary>
    Private Function GetIvBelPosItem(mdePos As MdeBelegPosition) As IVBelegePositionenItem
        If Man.MainDevice.GenericConnection.Lookup.RowExists("Artikelnummer", "KHKIVBelegePositionen", "Mandant = " & Man.Id & " AND ZaehllisteID = " & _ivBeleg.ZaehllisteID & " AND Artikelnummer = " & SqlStrings.ToSqlString(mdePos.Artikelnummer) & " AND AuspraegungID = " & mdePos.AuspraegungID & " AND PlatzID = " & mdePos.LagerplatzID) = False Then
            ArtikelHinzufuegen(mdePos.Artikelnummer, mdePos.AuspraegungID, mdePos.EANNummer, mdePos.LagerplatzID, GetKorrekturText(mdePos))
        End If
        Return GetIvBelPosItem(_ivBeleg.ZaehllisteID, mdePos.Artikelnummer, mdePos.AuspraegungID, mdePos.LagerplatzID)
    End Function

    ''' <summary>
    ''' Returns the cached item for the key or loads it from the database. A row that is not found
    ''' is cached as Nothing too, so the same key is not queried again.
    ''' </summary>
    Private Function GetIvBelPosItem(zaehllisteId As Integer, artikelnummer As String, auspraegungId As Integer, platzId As Integer) As IVBelegePositionenItem
        Dim key As String = GetKeyForIvPosItem(zaehllisteId, artikelnummer, auspraegungId, platzId)
        If _ivBelPositionenCache.ContainsKey(key) Then
            Return _ivBelPositionenCache(key)
        End If

        Dim cols As New QueryParameterList
        cols.AddClauseParameter("Mandant", Man.Id)
        cols.AddClauseParameter("ZaehllisteID", _ivBeleg.ZaehllisteID)
        cols.AddClauseParameter("Artikelnummer", artikelnummer)
        cols.AddClauseParameter("AuspraegungID", auspraegungId)
        cols.AddClauseParameter("PlatzID", platzId)
        Dim ivPos As IVBelegePositionenItem = Man.MainDevice.Entities.IVBelegePositionen.GetItem(cols)
        _ivBelPositionenCache.Add(key, ivPos)
        Return ivPos
    End Function

    ''' <summary>
    ''' Finds the counting position of a serial row in three steps. First it looks up the serial
    ''' item by identity in the serial cache and strips the key's last segment: "12:AB-1:0:7:SN9"
    ''' gives "12:AB-1:0:7". If the serial itself contains a colon, the stripped key does not match
    ''' and the next step takes over. Second, it searches the position cache by list ID and position
    ''' number. Third, it loads the row and registers it in the cache.
    ''' </summary>
    Private Function GetIvPosSnParentItem(item As IVBelegePositionenSerienNrItem) As IVBelegePositionenItem

        'zuerst in ivPos-Sn-Objekten suchen
        Dim key As String = (From kvp In _ivBelPositionenSerienNrCache Where kvp.Value Is item Select kvpKey = kvp.Key).FirstOrDefault
        If Not String.IsNullOrWhiteSpace(key) Then
            key = key.Left(key.LastIndexOf(":", StringComparison.InvariantCultureIgnoreCase))
            If Not String.IsNullOrWhiteSpace(key) Then
                If _ivBelPositionenCache.ContainsKey(key) Then
                    Return _ivBelPositionenCache(key)
                End If
            End If
        End If

        'dann in ivPos-Objekten suchen
        key = (From kvp In _ivBelPositionenCache Where kvp.Value.ZaehllisteID = item.ZaehllisteID AndAlso kvp.Value.Position = item.Position Select kvpKey = kvp.Key).FirstOrDefault
        If Not String.IsNullOrWhiteSpace(key) Then
            If _ivBelPositionenCache.ContainsKey(key) Then
                Return _ivBelPositionenCache(key)
            End If
        End If

        Dim ivPosItem = Man.MainDevice.Entities.IVBelegePositionen.GetItem(item.Mandant, item.ZaehllisteID, item.Position)
        ivPosItem = GetIvPosItemFromCache(ivPosItem)
        Return ivPosItem

    End Function

    ''' <summary>
    ''' The serial key needs the article, variant and bin, which only the parent position holds, so
    ''' the parent is resolved first.
    ''' </summary>
    Private Function GetKeyForIvPosSnItem(item As IVBelegePositionenSerienNrItem) As String
        Dim ivPosItem = GetIvPosSnParentItem(item)
        Return GetKeyForIvPosSnItem(item.ZaehllisteID, ivPosItem.Artikelnummer, ivPosItem.AuspraegungIDValue, ivPosItem.PlatzID, item.Seriennummer)
    End Function

    Private Function GetKeyForIvPosSnItem(zaehllisteId As Integer, artikelnummer As String, auspraegungId As Integer, platzId As Integer, seriennummer As String) As String
        Return String.Format("{0}:{1}:{2}:{3}:{4}", zaehllisteId, artikelnummer.ToUpperInvariant(), auspraegungId, platzId, seriennummer.ToUpperInvariant())
    End Function

    ''' <summary>
    ''' The first object registered for a key wins, and callers must continue with the returned
    ''' instance so that all edits reach the same object.
    ''' </summary>
    Private Function GetIvPosSnItemFromCache(item As IVBelegePositionenSerienNrItem) As IVBelegePositionenSerienNrItem
        'zuerst in ivPosSn-Objekten suchen
        Dim key As String = GetKeyForIvPosSnItem(item)
        If _ivBelPositionenSerienNrCache.ContainsKey(key) Then
            Return _ivBelPositionenSerienNrCache(key)
        End If

        Dim ivPosItem = GetIvPosSnParentItem(item)
        _ivBelPositionenSerienNrCache.Add(key, item)
        Return _ivBelPositionenSerienNrCache(key)
    End Function

    Private Function GetRelatedSnItemFromCache(zaehllisteId As Integer, artikelnummer As String, auspraegungId As Integer, platzId As Integer, seriennummer As String) As IVBelegePositionenSerienNrItem
        Dim ivPosKey As String = GetKeyForIvPosItem(zaehllisteId, artikelnummer, auspraegungId, platzId)

        Dim ivPosItem As IVBelegePositionenItem = Nothing
        Dim ivPosSnItem As IVBelegePositionenSerienNrItem = Nothing
        If _ivBelPositionenCache.ContainsKey(ivPosKey) Then
            ivPosItem = _ivBelPositionenCache(ivPosKey)
        Else
            GetIvBelPosItem(zaehllisteId, artikelnummer, auspraegungId, platzId)
        End If
        If ivPosItem Is Nothing Then Return Nothing
        If ivPosItem.RelatedIVBelegePositionenSerienNr.Any Then
            ivPosSnItem = ivPosItem.RelatedIVBelegePositionenSerienNr.FirstOrDefault(Function(p) String.Equals(p.Seriennummer, seriennummer, StringComparison.InvariantCultureIgnoreCase))
        End If

        Dim ivPosSnKey As String = GetKeyForIvPosSnItem(zaehllisteId, artikelnummer, auspraegungId, platzId, seriennummer)
        If ivPosSnItem IsNot Nothing Then
            If _ivBelPositionenSerienNrCache.ContainsKey(ivPosSnKey) Then
            Else
                _ivBelPositionenSerienNrCache.Add(ivPosSnKey, ivPosSnItem)
            End If
        End If
        Return ivPosSnItem
    End Function

    ''' <summary>
    ''' Resolves the position by list ID and position number, first from the cache, otherwise from
    ''' the database and then cached. It finds the serial row case-insensitively. The row is added
    ''' to the serial cache only when its key is not there yet; if the key exists, the cached entry
    ''' stays and the collection's object is returned.
    ''' </summary>
    Private Function GetRelatedSnItemFromCache(zaehllisteId As Integer, position As Integer, seriennummer As String) As IVBelegePositionenSerienNrItem

        Dim ivPosItem As IVBelegePositionenItem = Nothing
        Dim ivPosSnItem As IVBelegePositionenSerienNrItem = Nothing

        Dim ivPosKey As String = (From kvp In _ivBelPositionenCache Where kvp.Value.ZaehllisteID = zaehllisteId AndAlso kvp.Value.Position = position Select kvp.Key).FirstOrDefault
        If Not String.IsNullOrWhiteSpace(ivPosKey) AndAlso _ivBelPositionenCache.ContainsKey(ivPosKey) Then
            ivPosItem = _ivBelPositionenCache(ivPosKey)
        Else
            ivPosItem = Man.MainDevice.Entities.IVBelegePositionen.GetItem(Man.Id, zaehllisteId, position)
            If ivPosItem IsNot Nothing Then
                ivPosKey = GetKeyForIvPosItem(ivPosItem)
                _ivBelPositionenCache.Add(ivPosKey, ivPosItem)
            End If
        End If

        If ivPosItem Is Nothing Then Return Nothing

        If ivPosItem.RelatedIVBelegePositionenSerienNr.Any Then
            ivPosSnItem = ivPosItem.RelatedIVBelegePositionenSerienNr.FirstOrDefault(Function(p) String.Equals(p.Seriennummer, seriennummer, StringComparison.InvariantCultureIgnoreCase))
        End If

        Dim ivPosSnKey As String = GetKeyForIvPosSnItem(zaehllisteId, ivPosItem.Artikelnummer, ivPosItem.AuspraegungIDValue, ivPosItem.PlatzID, seriennummer)
        If ivPosSnItem IsNot Nothing Then
            If _ivBelPositionenSerienNrCache.ContainsKey(ivPosSnKey) Then
                Dim bisDato As Boolean = True
            Else
                _ivBelPositionenSerienNrCache.Add(ivPosSnKey, ivPosSnItem)
            End If
        End If
        Return ivPosSnItem

    End Function

    ''' <summary>
    ''' The inventory method is read from the list header. Only for a permanent inventory are all
    ''' stocked articles of every counted bin added as positions. Articles lying on a scanned bin
    ''' but not scanned themselves therefore also appear on the list. This runs before Validate and
    ''' outside the transaction, so the positions are written even if the import is later refused.
    ''' </summary>
    Private Sub PreparePermanent()
        Dim invTyp As MdeEnum.aoMdeInventurTyp = ConversionHelper.ToInt16(Man.MainDevice.GenericConnection.Lookup.GetValue("USER_MDEInventurmethode", "KHKIVBelege", "Mandant = " & Man.Id & " AND ZaehllisteID = " & _ivBeleg.ZaehllisteID))
        If invTyp <> MdeEnum.aoMdeInventurTyp.MdeInventurTypPermanent Then Return

        For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionenAll
            If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then Continue For
            LagerPlaetzeHinzufuegen(mdePos.LagerplatzID, GetKorrekturText(mdePos))
        Next
    End Sub

    ''' <summary>
    ''' Reads each distinct article and variant with stock on the bin and creates the counting
    ''' positions that are still missing, with an empty EAN.
    ''' </summary>
    Private Sub LagerPlaetzeHinzufuegen(platzId As Integer, beschreibung As String)
        Dim sql As New Text.StringBuilder
        sql.Append("SELECT Distinct Artikelnummer, AuspraegungID FROM ELBELORLagerplatzbestaende WHERE ")
        sql.AppendFormat(" Mandant = {0}", Man.Id)
        sql.AppendFormat(" AND PlatzID = {0}", platzId)

        Using reader = Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
            While reader.Read
                If Man.MainDevice.GenericConnection.Lookup.RowExists("Artikelnummer", "KHKIVBelegePositionen", "Mandant = " & Man.Id & " AND ZaehllisteID = " & _ivBeleg.ZaehllisteID & " AND Artikelnummer = " & SqlStrings.ToSqlString(ConversionHelper.ToString(reader("Artikelnummer"))) & " AND AuspraegungID = " & ConversionHelper.ToInt32(reader("AuspraegungID")) & " AND PlatzID = " & platzId) Then
                Else
                    ArtikelHinzufuegen(ConversionHelper.ToString(reader("Artikelnummer")), ConversionHelper.ToInt32(reader("AuspraegungID")), "", platzId, beschreibung)
                End If
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Creates and saves one counting position. Book stock is the summed bin stock. The position
    ''' number is one above the highest number in both the history and the current positions, so a
    ''' number is never reused: history 40 and current 35 give 41. The lock status is the highest
    ''' found among existing positions. When stock is positive, access entries and batch or serial
    ''' proof entries are written for the new position.
    ''' </summary>
    Private Sub ArtikelHinzufuegen(artikel As String, auspraegungId As Integer, eanNummer As String, platzId As Integer, beschreibung As String)
        Dim sql As New Text.StringBuilder
        sql.Append("SELECT SUM(Bestand) AS SumBestand FROM ELBELORLagerplatzbestaende WHERE ")
        sql.AppendFormat(" Mandant = {0}", Man.Id)
        sql.AppendFormat(" AND Artikelnummer = {0}", SqlStrings.ToSqlString(artikel))
        sql.AppendFormat(" AND AuspraegungID = {0}", auspraegungId)
        sql.AppendFormat(" AND PlatzID = {0}", platzId)
        Dim bestand As Decimal = 0
        Using reader = Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
            If reader.Read Then
                bestand = ConversionHelper.ToDecimal(reader("SumBestand"))
            End If
        End Using

        'get correct position in IvHeaderSet
        'correct position in KHKIVBelegePositionenHistorie)
        Dim lastHisPosition As Integer = 0
        sql.Length = 0
        sql.Append("SELECT Max(Position) AS MaxPos FROM KHKIVBelegePositionenHistorie ")
        sql.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", Man.Id, _ivBeleg.ZaehllisteID)
        Using reader = Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
            If reader.Read Then lastHisPosition = ConversionHelper.ToInt32(reader("MaxPos"))
        End Using

        Dim lastIvPosition As Integer = 0
        Dim sperrStatus As Int16
        sql.Length = 0
        sql.Append("SELECT Max(Position) AS MaxPos, MAX(Sperrstatus) Sperrstatus FROM KHKIVBelegePositionen ")
        sql.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", Man.Id, _ivBeleg.ZaehllisteID)
        Using reader = Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
            If reader.Read Then
                lastIvPosition = ConversionHelper.ToInt32(reader("MaxPos"))
                sperrStatus = ConversionHelper.ToInt16(reader("Sperrstatus"))
            End If
        End Using
        lastIvPosition = Math.Max(lastHisPosition, lastIvPosition)

        Dim artItem As ArtikelItem = Man.MainDevice.Entities.Artikel.GetItem(artikel, Man.Id, True)
        Dim artVarItem As ArtikelVariantenItem = Man.MainDevice.Entities.ArtikelVarianten.GetItem(artikel, Man.Id, auspraegungId, True)
        Dim lagerplatzItem As LagerplaetzeItem = Man.MainDevice.Entities.Lagerplaetze.GetItem(platzId, Man.Id, True)
        Dim ivPosItem As IVBelegePositionenItem = Man.MainDevice.Entities.IVBelegePositionen.Create(Man.Id, _ivBeleg.ZaehllisteID, lastIvPosition + 1)
        ' The correction record uses the same new position number as the entity created above;
        ' both must stay in step.
        _inventur.KorrekturenInsert(lastIvPosition + 1, 5, beschreibung, _ivBeleg.ZaehllisteID)
        ivPosItem.Artikelnummer = artikel
        ivPosItem.AuspraegungID = auspraegungId
        ivPosItem.Lagerkennung = lagerplatzItem.Lagerkennung
        ivPosItem.Dimension1 = lagerplatzItem.Dimension1
        ivPosItem.Dimension2 = lagerplatzItem.Dimension2
        ivPosItem.Dimension3 = lagerplatzItem.Dimension3

        Dim lEntnahmeflag As Boolean = Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(Renlarex.Licensing.OfficeLine.LicenseOptionsWawi.Entnahmeverfahren)

        ivPosItem.InventurmethodePos = _ivBeleg.InventurmethodeValue
        ivPosItem.Artikelgruppe = artItem.Artikelgruppe
        ivPosItem.Hauptartikelgruppe = artItem.Hauptartikelgruppe
        ivPosItem.Vaterartikelgruppe = artItem.Vaterartikelgruppe
        ivPosItem.Buchbestand = bestand
        ivPosItem.Matchcode = artItem.Matchcode
        ivPosItem.Lagermengeneinheit = artItem.Lagermengeneinheit
        ivPosItem.LetzterEK = artVarItem.LetzterEK
        ivPosItem.MittlererEK = artVarItem.MittlererEK
        ivPosItem.KalkulatorischerEK = artVarItem.KalkulatorischerEK
        ivPosItem.PlatzID = platzId
        ivPosItem.Bewertungssatz = 0
        ivPosItem.Chargenpflichtig = artItem.ChargenpflichtValue = 3
        ivPosItem.Seriennrpflichtig = artItem.NachweispflichtValue = 3
        ivPosItem.EANNummer = eanNummer
        ivPosItem.Sperrstatus = sperrStatus
        ivPosItem.Entnahmeverfahren = artItem.Entnahmeverfahren
        ' A fresh position starts unedited; AddPosition sets the flag once counts are added.
        ivPosItem.EditFlag = False

        'für MDE-Integration
        ivPosItem.Save(Renlarex.OfficeLine.Data.Entities.EntitySaveOptions.NoFire)

        ' Batch- and serial-managed articles get proof entries in both branches. The issue method
        ' only decides whether access entries are written first.
        If bestand > 0 Then
            ' EK-PreisZugang eintragen, Seriennummern etc.
            If Not String.IsNullOrEmpty(ivPosItem.Entnahmeverfahren) Then
                _inventur.InsertZugangskennung(artikel, auspraegungId, platzId, _ivBeleg.ZaehllisteID, lastIvPosition + 1)
                If ivPosItem.Chargenpflichtig = True Or ivPosItem.Seriennrpflichtig = True Then
                    _inventur.InsertEntnahmeverfahrenNachweispflicht(artikel, auspraegungId, platzId, _ivBeleg.ZaehllisteID, lastIvPosition + 1)
                End If
            Else
                If ivPosItem.Chargenpflichtig = True Or ivPosItem.Seriennrpflichtig = True Then
                    _inventur.InsertEntnahmeverfahrenNachweispflicht(artikel, auspraegungId, platzId, _ivBeleg.ZaehllisteID, lastIvPosition + 1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets missing purchase prices to zero for all article variants and all counting positions of
    ''' the client, with a status text shown meanwhile. It runs before Validate, so it takes effect
    ''' even when the document is refused. The status is reset in Finally whether or not a statement
    ''' fails.
    ''' </summary>
    Private Sub MdeInventurKorrokturArtikelEkPreise()
        Try
            Message.DoStatusSet(My.Resources.statusInventurNullwerte)
            Dim sql As New System.Text.StringBuilder
            sql.Append("UPDATE ELBELORArtikelVarianten SET KalkulatorischerEK = 0")
            sql.AppendFormat(" WHERE (Mandant = {0}) AND (KalkulatorischerEK IS NULL)", Man.Id)
            Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
            sql.Append("UPDATE ELBELORArtikelVarianten SET LetzterEK = 0")
            sql.AppendFormat(" WHERE (Mandant = {0}) AND (LetzterEK IS NULL)", Man.Id)
            Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
            sql.Append("UPDATE ELBELORArtikelVarianten SET MittlererEK = 0")
            sql.AppendFormat(" WHERE (Mandant = {0}) AND (MittlererEK IS NULL)", Man.Id)
            Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

            sql.Append("UPDATE KHKIVBelegePositionen SET KalkulatorischerEK = 0")
            sql.AppendFormat(" WHERE (Mandant = {0}) AND (KalkulatorischerEK IS NULL)", Man.Id)
            Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
            sql.Append("UPDATE KHKIVBelegePositionen SET LetzterEK = 0")
            sql.AppendFormat(" WHERE (Mandant = {0}) AND (LetzterEK IS NULL)", Man.Id)
            Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
            sql.Append("UPDATE KHKIVBelegePositionen SET MittlererEK = 0")
            sql.AppendFormat(" WHERE (Mandant = {0}) AND (MittlererEK IS NULL)", Man.Id)
            Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
        Catch ex As Exception
            Throw
        Finally
            Message.DoStatusReset()
        End Try
    End Sub

    ''' <summary>
    ''' Flags article positions without pallets that share article, variant and bin within the
    ''' document. The second occurrence adds a warning and an error naming both position indexes;
    ''' "AB-1:0:7" found twice is one finding. Positions carrying pallets are exempt. Visual Basic
    ''' names are case-insensitive, so the parameter errors hides the class's Errors here, and all
    ''' findings go to the caller's collection.
    ''' </summary>
    Private Function CheckMdeBelegArtikelLagerplatz(errors As ApplicationStateInfo) As Boolean
        Message.DoStatusSet(My.Resources.statusBelegPruefen)
        Dim mdePosCache As Dictionary(Of String, MdeBelegPosition)
        Try
            ' When the caller passes Nothing a local collection is used, and the findings then
            ' reach only the protocol entry and the return value.
            If errors Is Nothing Then
                errors = New ApplicationStateInfo
            End If
            mdePosCache = New Dictionary(Of String, MdeBelegPosition)
            For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionenAll
                If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then Continue For

                If mdePos.CountPaletten = 0 Then
                    Dim scanKey As String = String.Format("{0}:{1}:{2}", mdePos.Artikelnummer, mdePos.AuspraegungID, mdePos.LagerplatzID)
                    If mdePosCache.ContainsKey(scanKey) Then
                        Dim mdePos1 As MdeBelegPosition = mdePosCache(scanKey)

                        errors.AppendWarning(25020, "Manuelle Verarbeitung erforderlich!")
                        errors.AppendError(25020, String.Format(My.Resources.errInventurMultidefinitionArtikelLagerplatz, mdePos.PosIndex, mdePos.Artikelnummer, mdePos1.PosIndex, LagerIntegration.Lagerplatz2Lagerkennung(Man, mdePos.LagerplatzID)))
                    Else
                        mdePosCache.Add(scanKey, mdePos)
                    End If
                End If
            Next
            mdePosCache.Clear()

            If errors.Count > 0 Then
                MdeProtokoll.AddItem(MdeBeleg, "", 0, 0, 0, 0, BasicFunctions.ManJahr, MdeBeleg.Belegdatum, _ivBeleg.ZaehllisteID, _ivBeleg.Zaehlliste, errors.GetDescriptionSummary)
            End If
        Catch ex As Exception
            Throw
        Finally
            Message.DoStatusReset()
        End Try
        Return errors.Count = 0
    End Function

    ''' <summary>
    ''' Flags article positions whose article, variant and bin already have a position on any other
    ''' counting list of the client, posted or not. The parameter hides the class's Errors in the
    ''' same way as in the duplicate check. Findings are written to the protocol, and the result is
    ''' True only when there are none.
    ''' </summary>
    Private Function CheckMdeBelegArtikelZaehlliste(errors As ApplicationStateInfo) As Boolean
        Try
            Message.DoStatusSet(My.Resources.statusBelegPruefen)
            If errors Is Nothing Then
                errors = New ApplicationStateInfo
            End If
            For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionenAll
                If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then Continue For
                Dim sql As New System.Text.StringBuilder

                sql.AppendFormat("Mandant = {0}", Man.Id)
                sql.AppendFormat(" AND ZaehllisteID != {0}", _ivBeleg.ZaehllisteID)
                sql.AppendFormat(" AND Artikelnummer = {0}", SqlStrings.ToSqlString(mdePos.Artikelnummer))
                sql.AppendFormat(" AND AuspraegungID = {0}", mdePos.AuspraegungID)
                sql.AppendFormat(" AND PlatzID = {0}", mdePos.LagerplatzID)

                If Man.MainDevice.GenericConnection.Lookup.RowExists("Artikelnummer", "KHKIVBelegePositionen", sql.ToString) Then
                    errors.AppendWarning(25020, "manuelle Verarbeitung erforderlich!")
                    errors.AppendError(25020, String.Format(My.Resources.errInventurMultidefinitionArtikelLagerplatzAndereZaehlliste, mdePos.PosIndex, mdePos.Artikelnummer, LagerIntegration.Lagerplatz2Lagerkennung(Man, mdePos.LagerplatzID)))
                End If
            Next

            If errors.Count > 0 Then
                MdeProtokoll.AddItem(MdeBeleg, "", 0, 0, 0, 0, BasicFunctions.ManJahr, MdeBeleg.Belegdatum, _ivBeleg.ZaehllisteID, _ivBeleg.Zaehlliste, errors.GetDescriptionSummary)
            End If

            Return errors.Count = 0
        Catch ex As Exception
            Throw
        Finally
            Message.DoStatusReset()
        End Try
    End Function

    ''' <summary>
    ''' Checks every position that is not a pallet position: the article must exist and a bin must
    ''' be set. Findings go straight to the class's Errors. The flag starts True and turns False at
    ''' the first finding, so True means no findings.
    ''' </summary>
    Private Function CheckMdeBelegArtikelLagerPlaetze() As Boolean

        Dim errorsOccured As Boolean = True
        For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionenAll
            If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette Then Continue For
            If Not Man.MainDevice.GenericConnection.Lookup.RowExists("Artikelnummer", "ELBELORArtikel", "Mandant = " & Man.Id & " AND Artikelnummer = " & SqlStrings.ToSqlString(mdePos.Artikelnummer)) Then
                Errors.AppendError(25020, String.Format("MdePos {0}: Ungültige Artikelnummer", mdePos.PosIndex))
                errorsOccured = False
            End If
            If mdePos.LagerplatzID = 0 Then
                Errors.AppendError(25020, String.Format("MdePos {0}: Lagerplatz nicht angegeben", mdePos.PosIndex))
                errorsOccured = False
            End If
        Next

        Return errorsOccured
    End Function

    ''' <summary>
    ''' Marks every distinct bin used by an article position as locked for inventory, using -1 for
    ''' set as the status flags elsewhere do. It runs inside Execute's transaction, so a rollback
    ''' also lifts the locks.
    ''' </summary>
    Private Sub SperrLagerPlaetze()
        Dim posList = MdeBeleg.MdePositionenAll.Where(Function(p) p.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel)
        Dim lagerPlaetze As IList(Of Integer) = posList.Select(Function(x) x.LagerplatzID).Distinct.ToList
        For Each lagerplatzId In lagerPlaetze
            Dim sqlSperrStatus As New System.Text.StringBuilder
            sqlSperrStatus.Append("UPDATE ELBELORLagerplaetze SET IstGesperrtInventur= -1 ")
            sqlSperrStatus.AppendFormat(" WHERE Mandant = {0} ", Man.Id)
            sqlSperrStatus.AppendFormat(" AND PlatzID = {0} ", lagerplatzId)
            Man.MainDevice.GenericConnection.ExecuteNonQuery(sqlSperrStatus.ToString)
        Next
    End Sub
#End Region

#Region "public functions"

    ''' <summary>
    ''' The recipient field of the MDE document must hold the counting list ID. If it is not a
    ''' number, an error is logged and 0 is used. The method returns False only when the list header
    ''' is not found. Otherwise it returns True even when errors were logged, and Validate then
    ''' stops the import on those errors.
    ''' </summary>
    Public Overrides Function Initialize(man As Mandant, belegjahr As Short, mdeBeleg As MdeBeleg, errors As ApplicationStateInfo, autoVerarbeiten As Boolean) As Boolean
        MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)
        MdeBelegVorbereiten()
        Dim cancel As Boolean

        Dim zaehllisteId As Integer = 0
        If Not Integer.TryParse(mdeBeleg.Empfaenger, zaehllisteId) Then
            Me.Errors.AppendError(25020, String.Format(My.Resources.errInventurInvalidZaehllisteId, mdeBeleg.Empfaenger))
        End If

        _ivBeleg = man.MainDevice.Entities.IVBelege.GetItem(belegjahr, man.Id, zaehllisteId)

        If _ivBeleg Is Nothing Then
            Me.Errors.AppendError(25020, String.Format(My.Resources.MDEBelegInventurZiellisteInvalid, mdeBeleg.Empfaenger, belegjahr))
            cancel = False
            Return cancel
        End If

        ' The caches and decision lists exist only after the list header was found. Execute must
        ' not run after a False result, because its helpers use them without checking.
        _inventur = New Inventur(man, mdeBeleg.Belegdatum.Date, belegjahr)
        _inventur.Mandant = man
        _ivBelPositionenCache = New Dictionary(Of String, IVBelegePositionenItem)
        _ivBelPositionenSerienNrCache = New Dictionary(Of String, IVBelegePositionenSerienNrItem)
        _verarbeitetePalettePositionen = New Dictionary(Of String, IVBelegePositionenItem)
        _lagerEntnahmen = New List(Of belnetorLagerplatzBuchung)
        _lagerBestaende = New Dictionary(Of Tuple(Of ArtikelHelperOL, Integer), LagerPosition)
        _ignoreMdePaletten = New List(Of MdeInventurIgnoreReplacePalette)
        _ignoreMdeSeriennummern = New List(Of MdeInventurIgnoreReplaceSerienNr)

        ' Exceptions while creating the pallet managers are swallowed. The managers then stay
        ' Nothing or are only partly set, and the pallet steps check the inventory manager for
        ' Nothing.
        Try
            _palManagerInventur = PalettenIntegrationFactory.CreatePalettenManagerInventur(man, _ivBeleg.ZaehllisteID,
                                                                               TrackingEventType.MdeInventurZaehllistePalette,
                                                                               mdeBeleg.MdeBelegKennzeichen, mdeBeleg.MdeBelID, mdeBeleg.MachineID, Me.AutoVerarbeiten)
            ' The inventory pallet manager writes into the same error collection, so its problems
            ' also prevent the commit.
            _palManagerInventur.Errors = Me.Errors
            _palManager = PalettenIntegrationFactory.CreatePalettenManager(man, TrackingEventType.MdeInventurZaehllistePalette,
                                                                           mdeBeleg.MdeBelegKennzeichen, mdeBeleg.Belegkennzeichen, Me.Errors,
                                                                           TrackingEventType.MdeInventurZaehllistePalette, mdeBeleg.MdeBelegKennzeichen,
                                                                           mdeBeleg.MdeBelID, mdeBeleg.MachineID, Me.AutoVerarbeiten)
            ' Set to keine, so that the pallets registered for withdrawals move no stock through
            ' this manager; stock moves only through the bookings posted in SaveEntnahmeBuchungen.
            _palManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.keine
        Catch ex As Exception
        End Try

        Return True
    End Function

    ''' <summary>
    ''' A hook can cancel first. Then come PreparePermanent, the price correction and Validate. All
    ''' positions are then folded in memory, and the transaction is opened. Inside it, every cached
    ''' position is saved and stamped, pallet state is saved, bins are locked and withdrawals are
    ''' posted. A second hook can cancel before the commit, and the commit happens only with no
    ''' errors. Exceptions become errors, Finally rolls back an open transaction, and the document
    ''' status and protocol are always written.
    ''' </summary>
    Public Overrides Sub Execute()
        Dim inTrans As Boolean = False
        Try
            Dim garritixExecute As New GarritixContextMdeBuildEngine(Me, Errors)
            ' A GARRITIX hook can cancel before anything is changed.
            Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildEngineBeforeExecute), garritixExecute)
            If garritixExecute.Cancel Then
                If Errors.NumberOfErrors = 0 Then Errors.AppendError(25020, "Verarbeitung durch GARRITIX abgebrochen.")
                Return
            End If

            OnMeterInit(New TaskMeterInitEventArgs(My.Resources.MDEBelegWirdImportiert, MdeBeleg.MdePositionenAll.Count))
            ' Both steps write outside the transaction and before validation.
            PreparePermanent()
            MdeInventurKorrokturArtikelEkPreise()

            If Not Validate() Then Return

            For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionenAll
                OnMeterUpdate(New TaskMeterUpdateEventArgs)
                ' Apart from counting positions created on the fly, this loop changes only
                ' in-memory items. An aborted dialog throws and ends the loop.
                AddPosition(mdePos)
            Next

            Man.MainDevice.GenericConnection.BeginTransaction()
            inTrans = True

            ' Every cached position is saved. That includes positions on other lists that were
            ' loaded or changed while resolving conflicts and replacements.
            For Each ivPosItem As Renlarex.OfficeLine.Data.Entities.Main.IVBelegePositionenItem In _ivBelPositionenCache.Values
                Debug.Print(String.Format("ivPosItem Pos: {0}; Artikel: {1}; PlatzID: {2}; Entnahmeverfahren: {3} ", ivPosItem.Position.ToString, ivPosItem.ArtikelnummerValue.ToString, ivPosItem.PlatzID.ToString, ivPosItem.EntnahmeverfahrenValue.ToString))
                ivPosItem.Save()

                Dim sql As New System.Text.StringBuilder
                ' After saving, each row is stamped by a direct update with the document's
                ' capturer and device.
                sql.AppendFormat("UPDATE KHKIVBelegePositionen SET USER_MDEBearbeiter = {0}, USER_MDEGeraetName = {1}", SqlStrings.ToSqlString(MdeBeleg.MdeErfasser), SqlStrings.ToSqlString(MdeBeleg.MachineID))
                sql.AppendFormat(" WHERE ZaehllisteID = {0} AND Mandant = {1} AND Position = {2}", ivPosItem.ZaehllisteID, ivPosItem.Mandant, ivPosItem.Position)
                Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

            Next
            If _palManagerInventur IsNot Nothing Then
                _palManagerInventur.SaveState()
            End If

            SperrLagerPlaetze()

            If _lagerEntnahmen.Count > 0 Then SaveEntnahmeBuchungen()
            Dim terminate As Boolean = True
            Dim garritixExecuting As New GarritixContextMdeBuildEngine(Me, Errors)
            Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildEngineExecuting), garritixExecuting)
            ' Returning here leaves inTrans set, so the Finally block rolls the transaction back
            ' when the GARRITIX hook cancels.
            If garritixExecuting.Cancel Then
                If Errors.NumberOfErrors = 0 Then Errors.AppendError(25020, "Verarbeitung durch GARRITIX abgebrochen.")
                Return
            End If

            ' When errors exist, inTrans stays True and the Finally block rolls everything back.
            ' The after-execute hook runs only after a successful commit.
            If Errors.NumberOfErrors = 0 Then
                Man.MainDevice.GenericConnection.CommitTransaction()
                inTrans = False
                Dim terminateAfterExecute As Boolean = True
                Dim garritixExecuteAfter As New GarritixContextMdeBuildEngine(Me, Errors)
                Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildEngineAfterExecute), garritixExecuteAfter)
            End If


        Catch ex As Exception
            ' Only the message is kept. The exception does not propagate, and the status update in
            ' Finally records the failure.
            Errors.AppendError(25020, ex.Message)
        Finally
            If inTrans Then Man.MainDevice.GenericConnection.RollbackTransaction()
            ' In automatic mode warnings also count as failure, matching the stricter checks in
            ' Validate.
            If AutoVerarbeiten Then
                UpdateStatusAndProtokoll(Errors.NumberOfErrors > 0 OrElse Errors.NumberOfWarnings > 0)
            Else
                UpdateStatusAndProtokoll(Errors.NumberOfErrors > 0)
            End If

            Debug.Print(String.Format("{0} Methode '{1}' beendet. ({2} Fehler, {3} Warnungen)", MdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::" & System.Reflection.MethodInfo.GetCurrentMethod.Name, Errors.NumberOfErrors, Errors.NumberOfWarnings))
            OnMeterRemove(New EventArgs)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the errors into the document's own collection unless both are the same object. It
    ''' then sets the status flags and adds a protocol entry that counts all positions as processed
    ''' on success and all as failed otherwise. Status and protocol are saved last.
    ''' </summary>
    Private Sub UpdateStatusAndProtokoll(cancel As Boolean)
        If Errors.Count > 0 Then
            If Not MdeBeleg.Errors Is Errors Then Errors.CopyTo(MdeBeleg.Errors)
        End If

        UpdateBelegStatus(Not cancel)

        MdeProtokoll.AddItem(MdeBeleg, "", 0, 0, IIf(Not cancel, MdeBeleg.MdePositionen.Count, 0), IIf(Not cancel, 0, MdeBeleg.MdePositionen.Count), _ivBeleg.Jahr, _ivBeleg.Erfassungsdatum.GetValueOrDefault, MdeBeleg.BelIdELBELOR, MdeBeleg.BelegnummerELBELOR, Errors.GetDescriptionSummary)
        SaveBelegStatus()
        MdeProtokoll.Save()
    End Sub

    ''' <summary>
    ''' Both flags become True only when there are no errors, and in automatic mode only when there
    ''' are also no warnings. The list number is cut to its first 20 characters.
    ''' </summary>
    Public Sub UpdateBelegStatus(istVerarbeitet As Boolean)
        Try
            MdeBeleg.BelIdELBELOR = _ivBeleg.ZaehllisteID
            MdeBeleg.BelegnummerELBELOR = Left(_ivBeleg.Zaehlliste, 20)
            MdeBeleg.IstBearbeitet = (Errors.NumberOfErrors = 0)
            MdeBeleg.IstVerarbeitet = (Errors.NumberOfErrors = 0)
            If AutoVerarbeiten Then
                If MdeBeleg.IstBearbeitet Then MdeBeleg.IstBearbeitet = Errors.NumberOfWarnings = 0
                If MdeBeleg.IstVerarbeitet Then MdeBeleg.IstVerarbeitet = Errors.NumberOfWarnings = 0
            End If
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Creates one booking job with a new number and saves it, then posts all queued withdrawals
    ''' under it. The general pallet manager's before and after steps run afterwards, so the pallets
    ''' registered in GetLagerBuchungen are processed once their bookings exist.
    ''' </summary>
    Private Sub SaveEntnahmeBuchungen()
        Dim lJob As New LagerJob(Man, BasicFunctions.AppDate, BasicFunctions.ManJahr)
        lJob.JobHandleNew = Man.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", Man.Id)
        lJob.Erfassungsdatum = Today
        lJob.Benutzer = Man.Benutzer.Name
        lJob.Standardtext = "Inventur Korrektur Entnahme."
        lJob.Memo = ""

        lJob.SaveJob()

        Dim palJobNr = 0
        Dim palPositionsNr = 0
        belnetor.OfficeLine.Integration.LagerHelper.SaveBuchungen(Man, lJob, _lagerEntnahmen, Errors, TrotzWarnungSpeichern, palJobNr, palPositionsNr)

        _palManager.ExecuteBeforeOL()
        _palManager.ExecuteAfterOL()
    End Sub

    ''' <summary>
    ''' Writes the status flags and the target list ID and number to the MDE document header. The
    ''' header is matched by client, device, session and document ID. The target position ID of
    ''' every reference is written as well. Only for a processed document are the temporary scan and
    ''' ignore-stock rows of this device and document deleted; failures in that clean-up are
    ''' swallowed.
    ''' </summary>
    Public Overrides Sub SaveBelegStatus()
        MyBase.MdeBeleg.SaveFehler(True, True)

        Dim sql As New Text.StringBuilder
        sql.AppendFormat("UPDATE {0}", "abaMdeBelege")
        sql.AppendFormat(" SET BelegnummerELBELOR = {0}", SqlStrings.ToSqlString(MdeBeleg.BelegnummerELBELOR))
        sql.AppendFormat(", BelIdELBELOR = {0}", MdeBeleg.BelIdELBELOR)
        sql.AppendFormat(", IstBearbeitet = {0}", IIf(MdeBeleg.IstBearbeitet, -1, 0))
        sql.AppendFormat(", IstVerarbeitet = {0}", IIf(MdeBeleg.IstVerarbeitet, -1, 0))
        sql.AppendFormat(" WHERE (Mandant = {0})", Man.Id)
        sql.AppendFormat(" AND (MachineID = {0})", SqlStrings.ToSqlString(MdeBeleg.MachineID))
        sql.AppendFormat(" AND (SessionID = {0})", MdeBeleg.SessionId)
        sql.AppendFormat(" AND (MdeBelID = {0})", MdeBeleg.MdeBelID)
        Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

        'set verarbeitete posdaten
        For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionenAll
            For mdePosRefIdx = 0 To mdePos.MdePosReferenzen.Count - 1
                Dim mdePosRef As MdePositionReferenz = mdePos.MdePosReferenzen(mdePosRefIdx)
                sql.Length = 0
                sql.AppendFormat("UPDATE {0}", "abaMdeBelegePositionenReferenz")
                sql.AppendFormat(" SET BelPosIdELBELOR = {0}", mdePosRef.BelPosIdELBELOR)
                sql.AppendFormat(" WHERE (Mandant = {0})", Man.Id)
                sql.AppendFormat(" AND (MachineID = {0})", SqlStrings.ToSqlString(MdeBeleg.MachineID))
                sql.AppendFormat(" AND (SessionID = {0})", MdeBeleg.SessionId)
                sql.AppendFormat(" AND (MdeBelID = {0})", MdeBeleg.MdeBelID)
                sql.AppendFormat(" AND (MdeBelPosId = {0})", mdePosRef.MdeBelPosId)
                sql.AppendFormat(" AND (ReferenzBelPosId = {0})", mdePosRef.ReferenzBelPosId)
                Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
            Next
        Next

        Try
            If Not MdeBeleg.IstVerarbeitet Then Return

            ' Tracingtabelle leeren
            sql = New System.Text.StringBuilder
            sql.AppendFormat("DELETE FROM {0} WHERE ", "abaTmpMDEGescanntePositionen")
            sql.AppendFormat("Mandant = {0}", Man.Id)
            sql.AppendFormat(" AND MachineId = {0}", SqlStrings.ToSqlString(MdeBeleg.MachineID))
            sql.AppendFormat(" AND MdeBelId = {0}", MdeBeleg.MdeBelID)
            Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

            sql = New System.Text.StringBuilder
            sql.AppendFormat("DELETE FROM {0} WHERE ", "abaTmpMDEIgnoreLagerBestand")
            sql.AppendFormat("Mandant = {0}", Man.Id)
            sql.AppendFormat(" AND MachineId = {0}", SqlStrings.ToSqlString(MdeBeleg.MachineID))
            sql.AppendFormat(" AND MdeBelId = {0}", MdeBeleg.MdeBelID)
            Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Lists every counted row of the serial for this article and variant on all counting lists of
    ''' the client, posted or not, with the list name. The caller owns the reader and must dispose
    ''' it, as AddPosition does with Using.
    ''' </summary>
    Private Function GetSerienNrErfasstReader(artikel As String, auspraegungId As Integer, serienNr As String) As IGenericReader
        Dim sql As New Text.StringBuilder
        sql.Append("select p.ZaehllisteID, p.Position, b.Zaehlliste")
        sql.Append(" from KHKIVBelegePositionen p ")
        sql.Append(" inner join KHKIVBelege b")
        sql.Append(" on p.Mandant = b.Mandant")
        sql.Append(" and p.ZaehllisteID = b.ZaehllisteID")
        sql.Append(" inner join KHKIVBelegePositionenSerienNr ps")
        sql.Append(" on p.Mandant = ps.Mandant")
        sql.Append(" and p.ZaehllisteID = ps.ZaehllisteID")
        sql.Append(" and p.Position = ps.Position")

        sql.AppendFormat(" where p.Mandant = {0} and p.Artikelnummer = {1} and p.AuspraegungID = {2} ", Man.Id, SqlStrings.ToSqlString(artikel), auspraegungId)
        sql.AppendFormat(" and ps.Gezaehlt = 1 and ps.Seriennummer = {0}", SqlStrings.ToSqlString(serienNr))

        Return Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
    End Function

    ''' <summary>
    ''' Deletes the uncounted rows of the serial (Gezaehlt = 0) on one list's positions for this
    ''' article and variant; counted rows are not touched.
    ''' </summary>
    Private Shared Sub DeleteSerienNrInventurBestand(man As Mandant, zaehlisteId As Integer, artikel As String, auspraegungId As Integer, serNr As String)
        Dim sql As New Text.StringBuilder
        sql.Append(" delete KHKIVBelegePositionenSerienNr")
        sql.Append(" from KHKIVBelegePositionenSerienNr")
        sql.Append(" inner join KHKIVBelegePositionen")
        sql.Append(" on KHKIVBelegePositionenSerienNr.Mandant = KHKIVBelegePositionen.Mandant")
        sql.Append(" and KHKIVBelegePositionenSerienNr.ZaehllisteID = KHKIVBelegePositionen.ZaehllisteID")
        sql.Append(" and KHKIVBelegePositionenSerienNr.Position = KHKIVBelegePositionen.Position")

        sql.AppendFormat(" where KHKIVBelegePositionen.Mandant = {0} and KHKIVBelegePositionen.Artikelnummer = {1} and KHKIVBelegePositionen.AuspraegungID = {2} ", man.Id, SqlStrings.ToSqlString(artikel), auspraegungId)
        sql.AppendFormat(" and KHKIVBelegePositionenSerienNr.Gezaehlt = 0 and KHKIVBelegePositionenSerienNr.Seriennummer = {0}", SqlStrings.ToSqlString(serNr))
        sql.AppendFormat(" and KHKIVBelegePositionen.ZaehllisteID = {0} ", zaehlisteId)

        man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
    End Sub

    ''' <summary>
    ''' For each counted serial on the list, this finds bin stock of the same article and variant
    ''' that holds the same serial, compared trimmed and upper-cased, on a bin other than the
    ''' counted position's. For each hit it builds a one-piece booking of type "EV" out of that
    ''' source bin. A serial counted on bin 7 but stocked on bin 3 yields one booking of 1 from bin
    ''' 3.
    ''' </summary>
    Private Shared Function GetSerienNrEntnahmeBuchungen(man As Mandant, zaehlisteId As Integer) As List(Of belnetorLagerplatzBuchung)
        Dim sql As New Text.StringBuilder

        sql.Append(" SELECT p.Mandant, p.Artikelnummer, p.AuspraegungID, p.PlatzID, vBestand.PlatzID quellPlatz, vBestand.Seriennummer AS Seriennummer")
        sql.Append(" FROM KHKIVBelegePositionen p with (readuncommitted)")
        sql.Append(" INNER JOIN KHKIVBelegePositionenSerienNr ps with (readuncommitted)")
        sql.Append(" 	ON p.Mandant = ps.Mandant")
        sql.Append(" 	AND p.ZaehllisteID = ps.ZaehllisteID")
        sql.Append(" 	AND p.Position = ps.Position")
        sql.Append(" INNER JOIN ")
        sql.Append(" (select lb.Mandant, lb.Artikelnummer, lb.AuspraegungID, lb.PlatzID, lbs.Seriennummer from ELBELORLagerplatzbestaende lb with (readuncommitted)")
        sql.Append(" inner join ELBELORLagerplatzbestaendeSerienNr lbs with (readuncommitted)")
        sql.Append(" 	on lb.Mandant = lbs.Mandant")
        sql.Append(" 	and lb.BestandsID = lbs.BestandsID) vBestand ")
        sql.Append(" 	ON p.Mandant = vBestand.Mandant")
        sql.Append(" 	and p.Artikelnummer = vBestand.Artikelnummer")
        sql.Append(" 	and p.AuspraegungID = vBestand.AuspraegungID")
        sql.Append(" 	and RTRIM(LTRIM(UPPER(ps.Seriennummer))) = RTRIM(LTRIM(UPPER(vBestand.Seriennummer)))")
        sql.Append(" 	and p.PlatzID != vBestand.PlatzID")

        sql.AppendFormat(" WHERE (p.Mandant = {0} And p.ZaehllisteID = {1} And ps.Gezaehlt = 1)", man.Id, zaehlisteId)
        sql.Append(" order by p.Artikelnummer, p.AuspraegungID, vBestand.PlatzID ")

        Dim result As New List(Of belnetorLagerplatzBuchung)
        Using reader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
            Dim posMenge As LagerPosition
            Dim korrekturBuchung As belnetorLagerplatzBuchung
            While reader.Read
                posMenge = New LagerPosition
                posMenge.PlatzHandle = ConversionHelper.ToInt32(reader("quellPlatz"))
                posMenge.Menge = 1
                posMenge.MengeBasis = 1
                posMenge.ChargenCollection = New ChargenEintragCollection
                posMenge.SeriennummernEintraege = New SeriennummernEintragCollection
                posMenge.SeriennummernEintraege.Add(New SeriennummernEintrag With {.Seriennummer = ConversionHelper.ToString(reader("Seriennummer"))})

                ' Quantity and base quantity are both 1, with no batches and exactly the one
                ' serial entry.
                korrekturBuchung = BasicFunctions.CreateLagerPlatzBuchung(man, ConversionHelper.ToString(reader("Artikelnummer")), ConversionHelper.ToInt32(reader("AuspraegungID")), posMenge, "EV", "", posMenge.PlatzHandle, 0)
                result.Add(korrekturBuchung)
            End While
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Shared, so it can run without an import instance. It returns without creating a job when
    ''' there is nothing to book; otherwise all bookings share one job. It opens no transaction
    ''' itself, so bookings saved before a failing one stay saved unless the caller wraps the call.
    ''' </summary>
    Public Shared Sub ProcessSerienNrEntnahme(man As Mandant, zaehllisteId As Integer)
        Dim bestandsBuchungen As List(Of belnetorLagerplatzBuchung) = GetSerienNrEntnahmeBuchungen(man, zaehllisteId)
        If bestandsBuchungen.Count = 0 Then Return
        Dim bestandsFunctions As New LagerFunctions(man, Now, BasicFunctions.ManJahr)
        Dim bestandsJob As New LagerJob(man, BasicFunctions.AppDate, BasicFunctions.ManJahr)
        bestandsJob.JobHandleNew = man.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", man.Id)
        bestandsJob.Erfassungsdatum = Today
        bestandsJob.Benutzer = man.Benutzer.Name
        bestandsJob.Standardtext = "Inventur Korrektur Entnahme."
        bestandsJob.Memo = ""
        bestandsJob.SaveJob()

        Try
            For Each buchung As belnetorLagerplatzBuchung In bestandsBuchungen
                'vorhandenen Bestand aufgrund von SN-Entnahme zurückbuchen
                DeleteSerienNrInventurBestand(man, zaehllisteId, buchung.Artikelnummer, buchung.AuspraegungsHandle, buchung.SerienNummernCollection(0).Seriennummer)

                'Korrekturbuchung vor Inventur
                buchung.GarritixProperties.IntegerValues.Item("belnetorLagerJobID") = bestandsJob.JobHandle
                ' A failed save throws with the serial and the booking's own error summary, and
                ' the remaining bookings are not attempted.
                If buchung.Save(buchung.HerkunftsLagerPlatz, buchung.ZielLagerPlatz, bestandsJob, False, False, True, True, False) = False Then
                    Throw New OfficeLineException(String.Format(My.Resources.ErrSerienNrKorrekturBuchungVorInventur, buchung.SerienNummernCollection(0).Seriennummer, buchung.Errors.GetDescriptionSummary))
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region
End Class
